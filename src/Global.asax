<%@ Application Language="VB" CodeBehind="Global.asax.vb" Inherits="GlobalApplication" %>
