<%@ Application Codebehind="Global.asax.vb" Inherits="RGPD_MVC.MvcApplication" Language="VB" %>
