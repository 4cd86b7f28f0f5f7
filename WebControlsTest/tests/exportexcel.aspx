<%@ Page %>
<%@ Register TagPrefix="fw" Namespace="Framework.Web.ServerControls" Assembly="FrameworkWebServerControls" %>
<html><body><p>Page text</p>
<fw:ExportPanel id="ExportPanel1" runat="server" ExportApplication="EXCEL" FileName=" Report "><table><tr><td>42</td></tr></table></fw:ExportPanel>
<p>More page text</p></body></html>
