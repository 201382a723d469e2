<%@ Page Language="C#" Inherits="bravania.Web.examkey" %>
