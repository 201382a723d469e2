<%@ Page Language="C#" Inherits="bravania.Web.paper" %>
