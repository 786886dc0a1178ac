<%@ Page Language="C#" AutoEventWireup="false" Inherits="GALVENO.Archive.MicrosoftLogin" %>
<!DOCTYPE html>
<html>
<head><meta charset="utf-8" /><title>Microsoft sign-in</title></head>
<body><p><a href="logon.aspx">Continue</a></p></body>
</html>
