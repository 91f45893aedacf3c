<%@ Page Language="VB" MasterPageFile="~/admin.Master" AutoEventWireup="false" CodeBehind="../ProductInventory.aspx.vb" Inherits="UI.ProductInventory" %>
<asp:Content ContentPlaceHolderID="ContentPlaceHolder1" runat="server">
    <h2>Product inventory</h2>
    <telerik:RadAjaxManagerProxy ID="rampBuilding" runat="server" />
    <telerik:RadAjaxLoadingPanel ID="ralpRefresh" runat="server" />
    Product: <asp:DropDownList ID="ddlProducts" runat="server" DataSourceID="odsProducts" DataTextField="ProductName" DataValueField="ProductID" />
    Quantity: <asp:TextBox ID="txtQuantity" runat="server" />
    <asp:Button ID="btnSave" runat="server" Text="Save" />
    <asp:Button ID="btnCancel" runat="server" Text="Cancel" CausesValidation="false" />
    <asp:ObjectDataSource ID="odsProducts" runat="server" TypeName="UI.BL.Products" SelectMethod="GetAllProducts" />
    <telerik:RadGrid ID="rgProductInventory" runat="server" DataSourceID="odsStock" AllowPaging="True" PageSize="50" AutoGenerateColumns="False">
        <MasterTableView DataKeyNames="ProductID">
            <Columns>
                <telerik:GridBoundColumn DataField="ProductName" HeaderText="Product" />
                <telerik:GridBoundColumn DataField="BrandName" HeaderText="Brand" />
                <telerik:GridBoundColumn DataField="CategoryName" HeaderText="Category" />
                <telerik:GridBoundColumn DataField="Stock" HeaderText="Stock" />
            </Columns>
        </MasterTableView>
    </telerik:RadGrid>
    <asp:ObjectDataSource ID="odsStock" runat="server" TypeName="UI.BL.Inventory" SelectMethod="GetStock" SelectCountMethod="GetStockCount"
        EnablePaging="True" StartRowIndexParameterName="startRowIndex" MaximumRowsParameterName="maximumRows" SortParameterName="SortBy">
        <SelectParameters>
            <asp:Parameter Name="searchFor" Type="String" DefaultValue="" />
            <asp:Parameter Name="criteria" Type="String" DefaultValue="" />
        </SelectParameters>
    </asp:ObjectDataSource>
</asp:Content>
