<%@ Page Language="C#" AutoEventWireup="false" Inherits="RalsaVia.Licensing.ActivationPage" %>
<!DOCTYPE html>
<html>
<head><title>Licence activation</title></head>
<body>
  <p id="state"><%: Session["state"] %></p>
  <p id="error"><%: Session["error"] %></p>
  <% if ((Session["state"] as string) == "ok") { %><p><a href="ActivationDownload.aspx">Download the licence file</a></p><% } %>
</body>
</html>
