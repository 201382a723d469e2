<%@ Page Language="C#" Inherits="bravania.Web.checkedpaper" %>
