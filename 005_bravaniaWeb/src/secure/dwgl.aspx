<%@ Page Language="C#" Inherits="bravania.Web.UnitManagePage" %>
<html>
<head><title>单位管理</title></head>
<frameset cols="220,*">
  <frame name="left" src="userlist.aspx" />
  <frame name="right" src="about:blank" />
</frameset>
</html>
