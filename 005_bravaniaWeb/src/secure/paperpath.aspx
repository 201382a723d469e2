<%@ Page Language="C#" Inherits="bravania.Web.paperpath" %>
