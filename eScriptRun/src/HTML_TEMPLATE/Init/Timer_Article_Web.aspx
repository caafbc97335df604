<%@ Page Inherits="Timer_Article_Web" %>
<html><body></body></html>
