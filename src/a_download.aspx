<%@ Page Language="VB" Inherits="streaming_a_download" %>
<!DOCTYPE html>
<html><head><meta charset="utf-8" /></head>
<body>
<h1><%= name %></h1>
<p><%= cps %></p>
<ul class="list-group"><%= fileListOrigi %></ul>
<div <%= tabStyle %>><ul class="list-group"><%= fileListMP3 %></ul></div>
</body></html>
