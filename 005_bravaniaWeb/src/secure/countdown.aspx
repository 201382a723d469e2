<%@ Page Language="C#" Inherits="bravania.Web.countDown" %>
