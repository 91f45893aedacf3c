<%@ Page Language="VB" MasterPageFile="~/admin.Master" AutoEventWireup="false" CodeBehind="../LabelSize.aspx.vb" Inherits="UI.LabelSize" %>
<asp:Content ContentPlaceHolderID="ContentPlaceHolder1" runat="server">
    <h2>Label sizes</h2>
    Label size: <asp:TextBox ID="txtLabelSizes" runat="server" />
    <asp:Button ID="btnSave" runat="server" Text="Save" />
    <asp:Button ID="btnCancel" runat="server" Text="Cancel" CausesValidation="false" />
    <telerik:RadGrid ID="rgLabelSizes" runat="server" DataSourceID="odsLabelSizes" AllowPaging="True" PageSize="50" AutoGenerateColumns="False">
        <MasterTableView DataKeyNames="LabelSizeID">
            <Columns>
                <telerik:GridBoundColumn DataField="LabelSizeID" HeaderText="ID" />
                <telerik:GridBoundColumn DataField="LabelSize" HeaderText="Label size" />
                <telerik:GridBoundColumn DataField="CreatedDate" HeaderText="Created" />
            </Columns>
        </MasterTableView>
    </telerik:RadGrid>
    <asp:ObjectDataSource ID="odsLabelSizes" runat="server" TypeName="UI.BL.LabelSizes" SelectMethod="GetLabelSizes" SelectCountMethod="LabelSizesCount"
        EnablePaging="True" StartRowIndexParameterName="startRowIndex" MaximumRowsParameterName="maximumRows" SortParameterName="SortBy">
        <SelectParameters>
            <asp:Parameter Name="searchFor" Type="String" DefaultValue="" />
            <asp:Parameter Name="criteria" Type="String" DefaultValue="" />
        </SelectParameters>
    </asp:ObjectDataSource>
</asp:Content>
