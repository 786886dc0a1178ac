<%@ Page Language="C#" AutoEventWireup="false" Inherits="GALVENO.Archive.LogoutPage" %>
<!DOCTYPE html>
<html>
<head><meta charset="utf-8" /><title>Sign out</title></head>
<body><p><a href="logon.aspx?logoff=true">Sign in again</a></p></body>
</html>
