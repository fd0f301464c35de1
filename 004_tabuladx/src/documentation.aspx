<%@ Page Language="C#" Inherits="documentation" %>
<html><head><title>Documentation</title></head><body><h3>Tabula DX</h3>
<p>Collections: create a collection, give its folders and file pattern, save, then Index Now. Settings: licence key, admin password, index user, default collection.</p>
<p>Search: search.aspx?collectionid=N&amp;query=WORDS (resultstart, resultsperpage, sortorder, sorttype, sortasc, resultfields, thumbnails, add_ fields, collectionlist).</p></body></html>
