<%@ Page Language="C#" AutoEventWireup="false" Inherits="RalsaVia.Licensing.ActivationDownloadPage" %>
<!DOCTYPE html>
<html>
<head><title>Licence download</title></head>
<body>
  <p>There is no licence file to download.</p>
</body>
</html>
