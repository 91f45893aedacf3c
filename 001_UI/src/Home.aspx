<%@ Page Language="VB" MasterPageFile="~/Main.Master" AutoEventWireup="false" CodeBehind="Home.aspx.vb" Inherits="UI.Home" %>
<asp:Content ContentPlaceHolderID="ContentPlaceHolder1" runat="server">
    <div class="product-carousel" id="divProducts_curosel" runat="server"></div>
</asp:Content>
