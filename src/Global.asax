<%@ Application Inherits="BELROTEC.WebApiApplication" Language="C#" %>
