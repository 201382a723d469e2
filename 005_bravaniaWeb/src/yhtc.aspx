<%@ Page Language="C#" Inherits="bravania.Web.LogoutPage" %>
