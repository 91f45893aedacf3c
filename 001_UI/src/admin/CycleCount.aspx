<%@ Page Language="VB" MasterPageFile="~/admin.Master" AutoEventWireup="false" CodeBehind="../CycleCount.aspx.vb" Inherits="UI.CycleCount" %>
<asp:Content ContentPlaceHolderID="ContentPlaceHolder1" runat="server">
    <h2>Cycle count</h2>
    <telerik:RadAjaxManagerProxy ID="rampBuilding" runat="server" />
    <telerik:RadAjaxLoadingPanel ID="ralpRefresh" runat="server" />
    Keywords: <asp:TextBox ID="txtKeywords" runat="server" />
    Brand: <asp:DropDownList ID="ddlBrands" runat="server" DataSourceID="odsBrands" DataTextField="BrandName" DataValueField="BrandID" AppendDataBoundItems="True"><asp:ListItem Value="">All</asp:ListItem></asp:DropDownList>
    <asp:ObjectDataSource ID="odsBrands" runat="server" TypeName="UI.BL.Brands" SelectMethod="GetBrands">
        <SelectParameters>
            <asp:Parameter Name="searchFor" Type="String" DefaultValue="" />
            <asp:Parameter Name="criteria" Type="String" DefaultValue="" />
            <asp:Parameter Name="startRowIndex" Type="Int32" DefaultValue="0" />
            <asp:Parameter Name="maximumRows" Type="Int32" DefaultValue="-1" />
            <asp:Parameter Name="SortBy" Type="String" DefaultValue="BrandName" />
        </SelectParameters>
    </asp:ObjectDataSource>
    <asp:CheckBox ID="chkFrozen" runat="server" Text="Frozen" />
    <asp:CheckBox ID="chkProcessed" runat="server" Text="Processed" />
    <asp:Button ID="btnSearch" runat="server" Text="Search" />
    <asp:Button ID="btnPostAll" runat="server" Text="Post All" />
    <telerik:RadGrid ID="rgProductInventory" runat="server" DataSourceID="odsStock" AllowPaging="True" PageSize="50" AutoGenerateColumns="False">
        <MasterTableView DataKeyNames="InventorySessionID,ProductID,DetailID">
            <Columns>
                <telerik:GridBoundColumn DataField="InventorySessionID" HeaderText="Session" />
                <telerik:GridBoundColumn DataField="ProductName" HeaderText="Product" />
                <telerik:GridTemplateColumn HeaderText="Stock">
                    <ItemTemplate><asp:Label ID="lbStock" runat="server" Text='<%# Eval("OriginalQuantity") %>' /></ItemTemplate>
                </telerik:GridTemplateColumn>
                <telerik:GridTemplateColumn HeaderText="Counted">
                    <ItemTemplate>
                        <telerik:RadNumericTextBox ID="txtFrozen" runat="server" AutoPostBack="true" OnTextChanged="txtFrozen_TextChanged" Text='<%# Eval("CountedQuantity") %>' />
                    </ItemTemplate>
                </telerik:GridTemplateColumn>
                <telerik:GridBoundColumn DataField="Difference" HeaderText="Difference" />
                <telerik:GridBoundColumn DataField="IsPosted" HeaderText="Posted" />
            </Columns>
        </MasterTableView>
    </telerik:RadGrid>
    <asp:ObjectDataSource ID="odsStock" runat="server" TypeName="UI.BL.InventoryAdjustments" SelectMethod="GetInventoryAdjustmentDetails" SelectCountMethod="GetInventoryAdjustmentDetailsCount"
        EnablePaging="True" StartRowIndexParameterName="startRowIndex" MaximumRowsParameterName="maximumRows" SortParameterName="SortBy">
        <SelectParameters>
            <asp:Parameter Name="SearchFor" Type="String" DefaultValue="" />
            <asp:Parameter Name="Criteria" Type="String" DefaultValue="" />
        </SelectParameters>
    </asp:ObjectDataSource>
    <h3>Add a count</h3>
    Product: <asp:DropDownList ID="ddlProducts" runat="server" DataSourceID="odsProducts" DataTextField="ProductName" DataValueField="ProductID" />
    Quantity: <asp:TextBox ID="txtQuantity" runat="server" />
    <asp:Button ID="btnSave" runat="server" Text="Save" />
    <asp:Button ID="btnCancel" runat="server" Text="Cancel" CausesValidation="false" />
    <asp:ObjectDataSource ID="odsProducts" runat="server" TypeName="UI.BL.Products" SelectMethod="GetAllProducts" />
</asp:Content>
