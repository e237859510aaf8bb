<%@ Page Language="VB" %>
<html><body><p>Your session has timed out; please sign in again.</p></body></html>
