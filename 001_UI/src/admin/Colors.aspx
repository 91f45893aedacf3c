<%@ Page Language="VB" MasterPageFile="~/admin.Master" AutoEventWireup="false" CodeBehind="../Colors.aspx.vb" Inherits="UI.Colors" %>
<asp:Content ContentPlaceHolderID="ContentPlaceHolder1" runat="server">
    <h2>Colors</h2>
    Color: <asp:TextBox ID="txtColor" runat="server" />
    <asp:Button ID="btnSave" runat="server" Text="Save" />
    <asp:Button ID="btnCancel" runat="server" Text="Cancel" CausesValidation="false" />
    <telerik:RadGrid ID="rgColors" runat="server" DataSourceID="odsColors" AllowPaging="True" PageSize="50" AutoGenerateColumns="False">
        <MasterTableView DataKeyNames="ColorID">
            <Columns>
                <telerik:GridBoundColumn DataField="ColorID" HeaderText="ID" />
                <telerik:GridBoundColumn DataField="Color" HeaderText="Color" />
                <telerik:GridBoundColumn DataField="CreatedDate" HeaderText="Created" />
            </Columns>
        </MasterTableView>
    </telerik:RadGrid>
    <asp:ObjectDataSource ID="odsColors" runat="server" TypeName="UI.BL.Colors" SelectMethod="GetColors" SelectCountMethod="ColorsCount"
        EnablePaging="True" StartRowIndexParameterName="startRowIndex" MaximumRowsParameterName="maximumRows" SortParameterName="SortBy">
        <SelectParameters>
            <asp:Parameter Name="searchFor" Type="String" DefaultValue="" />
            <asp:Parameter Name="criteria" Type="String" DefaultValue="" />
        </SelectParameters>
    </asp:ObjectDataSource>
</asp:Content>
