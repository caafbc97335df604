<%@ Page Inherits="Liste_Article" %>
<html><body></body></html>
