<%@ Page AutoEventWireup="false" Inherits="WebControlsTest.WebForm2" %>
<html>
<head><title>WebForm2</title></head>
<body>
<form id="Form1" method="post" runat="server">
<asp:TextBox id="TextBox1" runat="server" />
<asp:Button id="Button1" runat="server" Text="Go to WebForm1" />
</form>
</body>
</html>
