<%@ Page Language="C#" Inherits="bravania.Web.menu" %>
