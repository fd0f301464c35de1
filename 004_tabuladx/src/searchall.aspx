<%@ Page Language="C#" Inherits="tabuladx.searchall" %>
<html><body><form action="search.aspx"><input type="hidden" name="collectionlist" value="all" /><input name="query" /> <input type="submit" value="Search" /></form></body></html>
