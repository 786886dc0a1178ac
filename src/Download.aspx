<%@ Page Language="C#" AutoEventWireup="false" Inherits="GALVENO.Archive.DownloadPage" %>
<!DOCTYPE html>
<html>
<head><meta charset="utf-8" /><title>Download</title></head>
<body><p><a href="Default.aspx">Back</a></p></body>
</html>
