<%@ Page Language="C#" Inherits="main" %>
<html><head><title>Tabula DX</title><link rel="stylesheet" type="text/css" href="style.css" /></head><body>
<a href="main.aspx?mode=collections">Collections</a> | <a href="main.aspx?mode=configuration">Settings</a> | <a href="main.aspx?mode=testconfig">Test Installation</a> | <a href="main.aspx?mode=searchall">Search</a> | <a href="main.aspx?mode=documentation">Documentation</a> | <a href="main.aspx?mode=logon">Log On</a>
<br /><iframe name="page" src="<%= Request["mode"] ?? "collections" %>.aspx?collectionid=<%= Request["collectionid"] %>" width="100%" height="600" frameborder="0"></iframe>
</body></html>
