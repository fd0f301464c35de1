<%@ Page Language="C#" Inherits="indexcollection" %>
<body><a href="indexcollection.aspx?collectionid=<%= collectionid %>&amp;indexaction=indexnow">Index Now</a> | <a href="indexcollection.aspx?collectionid=<%= collectionid %>&amp;indexaction=clearnow">Clear Now</a> | <a href="editcollection.aspx?collectionid=<%= collectionid %>">Back</a>
<form name="f" method="post" action="indexcollection.aspx?collectionid=<%= collectionid %>&amp;indexaction=save">
Schedule <select name="scheduletype"><option>none</option><option>once</option><option>daily</option><option>weekly</option><option>monthly</option><option value="minute">every minute</option><option value="hour">every hour</option></select>
Date <input name="scheduledate" value="<%= scheduledate %>" /> <a href="calendar.aspx" target="_blank">Calendar</a>
Time <input name="hour" size="2" value="<%= schedulehour %>" />:<input name="minute" size="2" value="<%= scheduleminute %>" /> <select name="ampm"><option>AM</option><option>PM</option></select>
<input type="submit" value="Save Schedule" /></form>
<script>document.f.scheduletype.value = '<%= scheduletype %>'; document.f.ampm.value = '<%= scheduleampm %>';</script></body></html>
