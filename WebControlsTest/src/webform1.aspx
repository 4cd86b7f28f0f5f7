<%@ Page AutoEventWireup="false" Inherits="WebControlsTest.WebForm1" %>
<%@ Register TagPrefix="fw" Namespace="Framework.Web.ServerControls" Assembly="FrameworkWebServerControls" %>
<html>
<head><title>WebForm1</title></head>
<body>
<form id="Form1" method="post" runat="server">
<fw:ScrollPanel id="ScrollPanel1" runat="server" Height="150px" Width="300px">
<fw:ProgressBar id="ProgressBar1" runat="server" /><br>
<asp:TextBox id="TextBox1" runat="server" />
<asp:Button id="Button1" runat="server" Text="Set percentage" /><br>
<fw:GoBackButton id="GoBackButton2" runat="server" Text="Back" />
<fw:GoBackButton id="GoBackButton1" runat="server" Text="Back with QID=1" /><br>
<fw:EmailMasker id="EmailMasker1" runat="server" Text="webmaster@example.com" Width="200px" Height="20px" />
</fw:ScrollPanel>
</form>
</body>
</html>
