<%@ Page Language="VB" %>
<html><body><p>The record you asked for could not be found.</p></body></html>
