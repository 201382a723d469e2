Imports bravania.Web.vb

Public Class AboutPage
    Inherits PageBase

    Protected WithEvents Lblver As System.Web.UI.WebControls.Label


#Region " Web Form Designer Generated Code "

    'NOTE: The following procedure is required by the Web Form Designer
    'It can be modified using the Web Form Designer.
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        InitializeComponent()
    End Sub

#End Region

    ''' <summary>
    ''' Shows the file version of the compiled assembly, read from the file at its load location.
    ''' This is not the assembly version.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim executingAssembly As System.Reflection.Assembly = System.Reflection.Assembly.GetExecutingAssembly()
        Dim versionInfo As FileVersionInfo = FileVersionInfo.GetVersionInfo(executingAssembly.Location)
        Lblver.Text = versionInfo.FileVersion
    End Sub


End Class
