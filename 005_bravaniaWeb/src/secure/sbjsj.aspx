<%@ Page Language="C#" Inherits="bravania.Web.ExamPaperRedirectPage" %>
