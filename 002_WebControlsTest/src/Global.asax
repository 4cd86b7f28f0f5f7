<%@ Application Inherits="WebControlsTest.Global" %>
