
Public Class _error
    Inherits PageBase

    Protected WithEvents errormsg As System.Web.UI.WebControls.Label
    Protected LocRM As System.Resources.ResourceManager

    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
    End Sub

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        System.Threading.Thread.CurrentThread.CurrentCulture = System.Globalization.CultureInfo.CreateSpecificCulture(PageBase.UserLanguage())
        System.Threading.Thread.CurrentThread.CurrentUICulture = New System.Globalization.CultureInfo(PageBase.UserLanguage())
        LocRM = New System.Resources.ResourceManager("strings", GetType(_error).Assembly)

        errormsg.Text = Request.Cookies("error").Value
    End Sub
End Class
