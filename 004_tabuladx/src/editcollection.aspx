<%@ Page Language="C#" Inherits="editcollection" %>
<body><form method="post" action="editcollection.aspx?collectionid=<%= collectionid %>"><input type="hidden" name="collectionid" value="<%= collectionid %>" />
<table>
<tr><td>Name</td><td><input name="collectionName" value="<%: collectionName %>" /></td></tr>
<tr><td>Description</td><td><input name="collectionDescription" value="<%: collectionDescription %>" /></td></tr>
<tr><td>Folders (one a line)</td><td><textarea name="folderPaths" rows="3" cols="60"><%: folderPaths %></textarea></td></tr>
<tr><td>File Pattern</td><td><input name="filePattern" value="<%: filePattern %>" /></td></tr>
<tr><td>Index Folder</td><td><input name="indexFolder" size="60" value="<%: indexFolder %>" /></td></tr>
<tr><td>Index Batch Size</td><td><input name="indexBatchSize" value="<%: indexBatchSize %>" /></td></tr>
<tr><td>Results Per Page</td><td><input name="resultsPerPage" value="<%: resultsPerPage %>" /></td></tr>
<tr><td>XSL File</td><td><input name="XSLFile" value="<%: XSLFile %>" /></td></tr>
<tr><td>Thumbnail Folder</td><td><input name="thumbnailFolder" size="60" value="<%: thumbnailFolder %>" /></td></tr>
<tr><td>Index Log File</td><td><input name="indexLogFile" size="60" value="<%: indexLogFile %>" /></td></tr>
<tr><td>Sort Fields, Types (string/int), Ascending (true/false)</td><td><input name="sortorder" value="<%: sortOrder %>" /> <input name="sorttype" value="<%: sortType %>" /> <input name="sortasc" value="<%: sortAsc %>" /></td></tr>
<tr><td>XMP Fields (one a line)</td><td><textarea name="XMPFields" rows="3" cols="60"><%: XMPFields %></textarea></td></tr>
<tr><td>Options</td><td><input type="checkbox" name="alwaysOptimize" <%= alwaysOptimize %> />Always Optimize <input type="checkbox" name="checkDeleted" <%= checkDeleted %> />Check Deleted
<input type="checkbox" name="thumbnails" <%= thumbnails %> />Thumbnails <input type="checkbox" name="indexLogging" <%= indexLogging %> />Index Logging
<input type="checkbox" name="indexDocInfo" <%= indexDocInfo %> />Document Info <input type="checkbox" name="indexBookmarks" <%= indexBookmarks %> />Bookmarks
<input type="checkbox" name="indexAnnotations" <%= indexAnnotations %> />Annotations <input type="checkbox" name="indexXMP" <%= indexXMP %> />XMP</td></tr>
</table>
<input type="submit" name="collectionupdate" value="Save" /> <input type="submit" name="collectiondelete" value="Delete" onclick="return confirm('Delete this collection?')" />
</form>
<a href="indexcollection.aspx?collectionid=<%= collectionid %>">Index and Schedule</a> | <a href="main.aspx?mode=collections" target="_parent">Collections</a></body></html>
