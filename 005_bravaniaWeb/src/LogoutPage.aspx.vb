Public Class LogoutPage
    Inherits PageBase

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
    End Sub

    'NOTE: The following procedure is required by the Web Form Designer
    'Do not modify it using the code editor.
    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Session.Abandon()
        Response.Cookies.Clear()
        System.Web.Security.FormsAuthentication.SignOut()
        If Application.Item("reg") <> True Then
            Dim localip, dwmc, localadd As String
            localadd = Request.ServerVariables.Item("LOCAL_ADDR").ToString()
            dwmc = Application.Item("dwmc")
            Dim check As New bravania.Web.vb.Security
            Dim fromurl As String = Request.RawUrl
            localip = Application("localip")
            bravania.Web.vb.Security.sendip(Server.UrlEncode(Application("dwmc")), fromurl, localip)
            Application("localip") = localip
            Application("newver") = bravania.Web.vb.Security.newver("http://www.updates.example/newver/ver.htm")
        End If
        Response.Redirect("Default.aspx")
    End Sub

End Class
