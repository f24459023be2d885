<%@ Application Inherits="Weltavel_Web_Server_ASP.Global_asax" Language="C#" %>
