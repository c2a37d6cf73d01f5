<%@ Page AutoEventWireup="false" Inherits="SimpleSend.WebForm1" %>
<html>
<head><title>SimpleSend</title></head>
<body>
<form id="form1" runat="server">
<p>SMTP server <asp:TextBox id="textSmtpServer" runat="server" /></p>
<p>Port <asp:TextBox id="textSmtpPort" runat="server" Text="25" /></p>
<p><asp:CheckBox id="chkSmtpSSL" runat="server" Text="SSL" /></p>
<p>User name <asp:TextBox id="textSmtpUsername" runat="server" /></p>
<p>Password <asp:TextBox id="textSmtpPassword" runat="server" TextMode="Password" /></p>
<p><asp:CheckBox id="chkSmtpSPA" runat="server" Text="SPA" /></p>
<p>From <asp:TextBox id="textFrom" runat="server" /></p>
<p>To <asp:TextBox id="textTo" runat="server" /></p>
<p>Subject <asp:TextBox id="textSubject" runat="server" /></p>
<p>Message<br /><asp:TextBox id="textMessage" runat="server" TextMode="MultiLine" Rows="8" Columns="60" /></p>
<p><asp:Button id="buttonSend" runat="server" Text="Send" /></p>
<p><asp:Label id="labelStatus" runat="server" /></p>
<p><asp:CustomValidator id="validator1" runat="server" /></p>
</form>
</body>
</html>
