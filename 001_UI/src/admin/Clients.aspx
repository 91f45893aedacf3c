<%@ Page Language="VB" MasterPageFile="~/admin.Master" AutoEventWireup="false" CodeBehind="../Clients.aspx.vb" Inherits="UI.Clients" %>
<asp:Content ContentPlaceHolderID="ContentPlaceHolder1" runat="server">
    <h2>Clients</h2>
</asp:Content>
