<%@ Page Language="VB" AutoEventWireup="false" CodeBehind="Default.aspx.vb" Inherits="ControlsExample._Default" %>
<!DOCTYPE html>
<html>
<head runat="server">
    <title>Web controls</title>
    <script src="scripts/jquery.js"></script>
</head>
<body>
    <form id="form1" runat="server">
        <asp:ScriptManager ID="ScriptManager1" runat="server" />

        <h2>EditPanel</h2>
        <bc:EditPanel ID="epName" runat="server" EditViewTriggerControlID="lnkEdit" ReadViewTriggerControlID="lnkCancel" SaveTriggerControlID="btnSave">
            <ReadTemplate>
                Name: <asp:Label ID="lblName" runat="server" Text="Ann" />
                <a id="lnkEdit" runat="server" href="#">Edit</a>
            </ReadTemplate>
            <EditTemplate>
                <asp:TextBox ID="txtName" runat="server" Text="Ann" />
                <asp:Button ID="btnSave" runat="server" Text="Save" />
                <a id="lnkCancel" runat="server" href="#">Cancel</a>
            </EditTemplate>
        </bc:EditPanel>

        <h2>GroupRadioButton</h2>
        <bc:TemplateContainer ID="first" runat="server">
            <bc:GroupRadioButton ID="rbSmall" runat="server" GroupName="size" Text="Small" value="S" />
        </bc:TemplateContainer>
        <bc:TemplateContainer ID="second" runat="server">
            <bc:GroupRadioButton ID="rbLarge" runat="server" GroupName="size" Text="Large" value="L" />
        </bc:TemplateContainer>
        <asp:Button ID="btnChoose" runat="server" Text="Choose" />
        <asp:Label ID="lblChosen" runat="server" />

        <h2>HoverImageButton</h2>
        <bc:HoverImageButton ID="hib" runat="server" ImageUrl="~/images/off.png" HoverImageUrl="~/images/on.png" AlternateText="hover me" />
        <bc:HoverImageButton ID="hibPlain" runat="server" ImageUrl="~/images/off.png" AlternateText="no hover image" />

        <h2>ClientCodeBlock</h2>
        <bc:ClientCodeBlock ID="ccb" runat="server" ForcePageClientScript="true" Key="greeting">
            <script type="text/javascript">var greeting = 'registered by ClientCodeBlock';</script>
        </bc:ClientCodeBlock>

        <h2>RenderToControl</h2>
        <div id="target" runat="server"></div>
        <bc:RenderToControl ID="rtc" runat="server" RenderTo="target"><b>rendered into the target</b></bc:RenderToControl>

        <h2>Code blocks</h2>
        <bc:SecureCodeBlock ID="scb" runat="server"><span>inside a SecureCodeBlock</span></bc:SecureCodeBlock>
        <bc:HTMLCodeBlock ID="hcb" runat="server"><span>inside an HTMLCodeBlock</span></bc:HTMLCodeBlock>

        <h2>View state in the cache</h2>
        <asp:Label ID="lblVisits" runat="server" />
        <asp:Button ID="btnCount" runat="server" Text="Post back" />
    </form>
</body>
</html>
