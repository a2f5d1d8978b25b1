<%@ Application Inherits="Example.WebApiApplication" %>
