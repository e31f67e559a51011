<%@ Application Language="C#" Inherits="X9Web.global_asax" %>
