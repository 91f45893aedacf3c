<%@ Page Language="VB" MasterPageFile="~/Black.Master" AutoEventWireup="false" CodeBehind="Default.aspx.vb" Inherits="UI._default" %>
<asp:Content ContentPlaceHolderID="ContentPlaceHolder1" runat="server">
    <h1>Shop</h1>
    <p><a href="Home.aspx">Shop front</a> | <a href="admin/brands.aspx">Admin</a></p>
</asp:Content>
