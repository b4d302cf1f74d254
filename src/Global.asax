<%@ Application Codebehind="Global.asax.vb" Inherits="mvcLocation.WebApiApplication" Language="VB" %>
