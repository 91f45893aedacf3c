<%@ Page Language="VB" MasterPageFile="~/admin.Master" AutoEventWireup="false" CodeBehind="../Categories.aspx.vb" Inherits="UI.Categories" %>
<asp:Content ContentPlaceHolderID="ContentPlaceHolder1" runat="server">
    <h2>Categorys</h2>
    Category: <asp:TextBox ID="txtCategoryName" runat="server" />
    <asp:Button ID="btnSave" runat="server" Text="Save" />
    <asp:Button ID="btnCancel" runat="server" Text="Cancel" CausesValidation="false" />
    <telerik:RadGrid ID="rgCategories" runat="server" DataSourceID="odsCategories" AllowPaging="True" PageSize="50" AutoGenerateColumns="False">
        <MasterTableView DataKeyNames="CategoryID">
            <Columns>
                <telerik:GridBoundColumn DataField="CategoryID" HeaderText="ID" />
                <telerik:GridBoundColumn DataField="CategoryName" HeaderText="Category" />
                <telerik:GridBoundColumn DataField="CreatedDate" HeaderText="Created" />
            </Columns>
        </MasterTableView>
    </telerik:RadGrid>
    <asp:ObjectDataSource ID="odsCategories" runat="server" TypeName="UI.BL.Categories" SelectMethod="GetCategories" SelectCountMethod="CategoriesCount"
        EnablePaging="True" StartRowIndexParameterName="startRowIndex" MaximumRowsParameterName="maximumRows" SortParameterName="SortBy">
        <SelectParameters>
            <asp:Parameter Name="searchFor" Type="String" DefaultValue="" />
            <asp:Parameter Name="criteria" Type="String" DefaultValue="" />
        </SelectParameters>
    </asp:ObjectDataSource>
</asp:Content>
