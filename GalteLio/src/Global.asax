<%@ Application Codebehind="Global.asax.vb" Inherits="GalteLio.WebApiApplication" %>
