<%@ Page Language="VB" MasterPageFile="~/admin.Master" AutoEventWireup="false" CodeBehind="../CoreDiameters.aspx.vb" Inherits="UI.CoreDiameters" %>
<asp:Content ContentPlaceHolderID="ContentPlaceHolder1" runat="server">
    <h2>Core diameters</h2>
    Core diameter: <asp:TextBox ID="txtCoreDiameter" runat="server" />
    <asp:Button ID="btnSave" runat="server" Text="Save" />
    <asp:Button ID="btnCancel" runat="server" Text="Cancel" CausesValidation="false" />
    <telerik:RadGrid ID="rgCoreDiameter" runat="server" DataSourceID="odsCoreDiameter" AllowPaging="True" PageSize="50" AutoGenerateColumns="False">
        <MasterTableView DataKeyNames="CoreDiameterID">
            <Columns>
                <telerik:GridBoundColumn DataField="CoreDiameterID" HeaderText="ID" />
                <telerik:GridBoundColumn DataField="CoreDiameter" HeaderText="Core diameter" />
                <telerik:GridBoundColumn DataField="CreatedDate" HeaderText="Created" />
            </Columns>
        </MasterTableView>
    </telerik:RadGrid>
    <asp:ObjectDataSource ID="odsCoreDiameter" runat="server" TypeName="UI.BL.CoreDiameters" SelectMethod="GetCoreDiameters" SelectCountMethod="CoreDiametersCount"
        EnablePaging="True" StartRowIndexParameterName="startRowIndex" MaximumRowsParameterName="maximumRows" SortParameterName="SortBy">
        <SelectParameters>
            <asp:Parameter Name="searchFor" Type="String" DefaultValue="" />
            <asp:Parameter Name="criteria" Type="String" DefaultValue="" />
        </SelectParameters>
    </asp:ObjectDataSource>
</asp:Content>
