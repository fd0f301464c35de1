<%@ Page Language="C#" Inherits="_Default" %>
<html><head><meta http-equiv="refresh" content="0;url=main.aspx" /><title>Tabula DX</title></head><body><a href="main.aspx">Tabula DX</a></body></html>
