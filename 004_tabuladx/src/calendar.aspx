<%@ Page Language="C#" Inherits="calendar" %>
<html><body><form runat="server"><asp:Calendar ID="cal" runat="server" /></form></body></html>
