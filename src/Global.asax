<%@ Application Inherits="PasswordstateAPI.WebApiApplication" Language="C#" %>
