<%@ Page Language="C#" Inherits="bravania.Web.mykey" %>
