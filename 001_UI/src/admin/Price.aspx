<%@ Page Language="VB" MasterPageFile="~/admin.Master" AutoEventWireup="false" CodeBehind="../Price.aspx.vb" Inherits="UI.Price" %>
<asp:Content ContentPlaceHolderID="ContentPlaceHolder1" runat="server">
    <h2>Price ranges</h2>
    Price range: <asp:TextBox ID="txtPriceRange" runat="server" />
    <asp:Button ID="btnSave" runat="server" Text="Save" />
    <asp:Button ID="btnCancel" runat="server" Text="Cancel" CausesValidation="false" />
    <telerik:RadGrid ID="rgPriceRanges" runat="server" DataSourceID="odsPriceRanges" AllowPaging="True" PageSize="50" AutoGenerateColumns="False">
        <MasterTableView DataKeyNames="PriceRangeID">
            <Columns>
                <telerik:GridBoundColumn DataField="PriceRangeID" HeaderText="ID" />
                <telerik:GridBoundColumn DataField="PriceRange" HeaderText="Price range" />
                <telerik:GridBoundColumn DataField="CreatedDate" HeaderText="Created" />
            </Columns>
        </MasterTableView>
    </telerik:RadGrid>
    <asp:ObjectDataSource ID="odsPriceRanges" runat="server" TypeName="UI.BL.PriceRanges" SelectMethod="GetPriceRanges" SelectCountMethod="PriceRangesCount"
        EnablePaging="True" StartRowIndexParameterName="startRowIndex" MaximumRowsParameterName="maximumRows" SortParameterName="SortBy">
        <SelectParameters>
            <asp:Parameter Name="searchFor" Type="String" DefaultValue="" />
            <asp:Parameter Name="criteria" Type="String" DefaultValue="" />
        </SelectParameters>
    </asp:ObjectDataSource>
</asp:Content>
