<%@ Page %>
<%@ Register TagPrefix="fw" Namespace="Framework.Web.ServerControls" Assembly="FrameworkWebServerControls" %>
<html><body><form id="Form1" runat="server">
<fw:ExportPanel id="ExportPanel1" runat="server" ExportApplication="HTML"><b>Child</b></fw:ExportPanel>
<fw:ErrorCheckTextBox id="ErrorCheckTextBox1" runat="server" />
<fw:ExportPanel id="ExportPanel2" runat="server" ExportApplication="HTML"><fw:GoBackButton id="GoBackButton1" runat="server" BackQueryParameters="QID=2" /></fw:ExportPanel>
<asp:Button id="Button1" runat="server" Text="Post" />
</form></body></html>
