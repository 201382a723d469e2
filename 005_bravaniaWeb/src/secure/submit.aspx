<%@ Page Language="C#" Inherits="bravania.Web.submit" %>
