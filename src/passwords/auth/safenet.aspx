<%@ Page Language="VB" AutoEventWireup="false" CodeBehind="safenet.aspx.vb" Inherits="passwords_auth_safenet" %>
<!DOCTYPE html>
<html>
<head id="Head1" runat="server">
    <title>SafeNet Authentication</title>
    <asp:Literal ID="litHead" runat="server" />
    <telerik:RadCodeBlock ID="RadCodeBlock1" runat="server">
        <script type="text/javascript">
            function showLoadingImage() { document.getElementById('LoadingImage').style.display = 'inline'; }
            function hideLoadingImage() { document.getElementById('LoadingImage').style.display = 'none'; }
        </script>
    </telerik:RadCodeBlock>
</head>
<body>
    <form id="form1" runat="server">
        <telerik:RadScriptManager ID="RadScriptManager1" runat="server" />
        <asp:Timer ID="Timer1" runat="server" Interval="1000" Enabled="false" />
        <telerik:RadAjaxManager ID="RadAjaxManager1" runat="server" />
        <div id="ScreenOptions" runat="server" class="dialog">
            <img id="Logo" runat="server" alt="" />
            <p class="title"><asp:Image ID="TitleImage" runat="server" /> <asp:Label ID="TitleLabel" runat="server" /></p>
            <telerik:RadCodeBlock ID="RadCodeBlock3" runat="server">
                <span id="LoadingImage" style="display: none">Authenticating...</span>
            </telerik:RadCodeBlock>
            <p><asp:Label ID="DescriptionLabel" runat="server" /></p>
            SafeNet UserName <asp:TextBox ID="Username" runat="server" CssClass="field" />
            Passcode <asp:TextBox ID="Passcode" runat="server" CssClass="field" TextMode="Password" autocomplete="off" />
            <asp:LinkButton ID="LogonButton" runat="server" CssClass="button" OnClientClick="showLoadingImage();">Logon</asp:LinkButton>
            <p><asp:Label ID="StatusLabel" runat="server" ForeColor="#777777">Status: Awaiting Login</asp:Label></p>
        </div>
    </form>
</body>
</html>
