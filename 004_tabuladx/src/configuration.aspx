<%@ Page Language="C#" Inherits="configuration" %>
<body><form method="post" action="configuration.aspx"><input type="hidden" name="action" value="update" />
<p>Tabula DX <%= productVersion %></p>
<p>Licence Key <input name="licensekey" value="<%= licenseKey %>" /> <b><%= keyMessage %></b></p>
<p>Admin Password <input type="password" name="adminpassword" value="<%= adminPassword %>" /></p>
<p>Index Username <input name="indexusername" value="<%= indexUsername %>" /> Password <input type="password" name="indexuserpassword" value="<%= indexUserPassword %>" /></p>
<p>Default Collection <input name="defaultcollection" value="<%= defaultCollection %>" /></p>
<input type="submit" value="Save Settings" /></form></body></html>
