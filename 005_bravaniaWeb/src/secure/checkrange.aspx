<%@ Page Language="C#" Inherits="bravania.Web.checkrange" %>
