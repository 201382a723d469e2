<%@ Page Language="C#" Inherits="bravania.Web.ExamPage" %>
