<%@ Page Language="VB" MasterPageFile="~/admin.Master" AutoEventWireup="false" CodeBehind="../AdjustmentSessions.aspx.vb" Inherits="UI.AdjustmentSessions" %>
<asp:Content ContentPlaceHolderID="ContentPlaceHolder1" runat="server">
    <h2>Count sessions</h2>
    Description: <asp:TextBox ID="txtDescription" runat="server" />
    <asp:Button ID="btnSave" runat="server" Text="Save" />
    <asp:Button ID="btnCancel" runat="server" Text="Cancel" CausesValidation="false" />
    <telerik:RadGrid ID="rgSessions" runat="server" DataSourceID="odsSessions" AllowPaging="True" PageSize="50" AutoGenerateColumns="False">
        <MasterTableView DataKeyNames="InventorySessionID">
            <Columns>
                <telerik:GridBoundColumn DataField="InventorySessionID" HeaderText="Session" />
                <telerik:GridBoundColumn DataField="SessionDescription" HeaderText="Description" />
                <telerik:GridBoundColumn DataField="CreatedDate" HeaderText="Created" />
                <telerik:GridTemplateColumn>
                    <ItemTemplate>
                        <asp:LinkButton ID="lbShowDetails" runat="server" CommandName="ShowDetails" CommandArgument='<%# Eval("InventorySessionID") %>' Text="Details" />
                    </ItemTemplate>
                </telerik:GridTemplateColumn>
            </Columns>
        </MasterTableView>
    </telerik:RadGrid>
    <asp:ObjectDataSource ID="odsSessions" runat="server" TypeName="UI.BL.InventoryAdjustments" SelectMethod="GetAllInventorySessions" SelectCountMethod="GetAllInventorySessionCount"
        EnablePaging="True" StartRowIndexParameterName="startRowIndex" MaximumRowsParameterName="maximumRows" SortParameterName="SortBy">
        <SelectParameters>
            <asp:Parameter Name="searchFor" Type="String" DefaultValue="" />
            <asp:Parameter Name="criteria" Type="String" DefaultValue="" />
        </SelectParameters>
    </asp:ObjectDataSource>
</asp:Content>
