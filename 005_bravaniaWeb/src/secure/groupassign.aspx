<%@ Page Language="C#" Inherits="bravania.Web.groupassign" %>
