<%@ Application Language="C#" Inherits="bravania.Web.Global" %>
