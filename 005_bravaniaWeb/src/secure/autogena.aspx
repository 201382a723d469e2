<%@ Page Language="C#" Inherits="bravania.Web.autogena" %>
<html>
<head><title>查找试题</title></head>
<body>
<form id="SeekForm" method="post" runat="server">
<input type="hidden" name="kcid" id="kcid" />
<p>关键字 <asp:TextBox id="Tbgjc" runat="server" /></p>
<p>范围 <asp:TextBox id="Tbmink" runat="server" Columns="4" /> - <asp:TextBox id="Tbmaxk" runat="server" Columns="4" /></p>
<p>难度 <asp:DropDownList id="Ddlnd" runat="server"><asp:ListItem Value="-1">任意</asp:ListItem><asp:ListItem>0</asp:ListItem><asp:ListItem>1</asp:ListItem><asp:ListItem>2</asp:ListItem><asp:ListItem>3</asp:ListItem><asp:ListItem>4</asp:ListItem><asp:ListItem>5</asp:ListItem><asp:ListItem>6</asp:ListItem><asp:ListItem>7</asp:ListItem><asp:ListItem>8</asp:ListItem><asp:ListItem>9</asp:ListItem><asp:ListItem>10</asp:ListItem></asp:DropDownList></p>
<p><asp:Button id="Btnseek" runat="server" Text="查找" /></p>
</form>
<script type="text/javascript">
// The course comes with the address (autogena.aspx?kd=<course>).
document.getElementById("kcid").value = new URLSearchParams(location.search).get("kd") || "";
</script>
</body>
</html>
