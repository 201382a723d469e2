<%@ Page Language="C#" Inherits="bravania.Web.groupmem" %>
