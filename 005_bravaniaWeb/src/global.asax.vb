Imports bravania.DataAccess

Public Class [Global]
    Inherits System.Web.HttpApplication

#Region " Component Designer Generated Code "

    Public Sub New()
        MyBase.New()

        'This call is required by the Component Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call

    End Sub

    'Required by the Component Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Component Designer
    'It can be modified using the Component Designer. 
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
    End Sub

#End Region

    Sub Application_Start(ByVal sender As Object, ByVal e As EventArgs)
        bravania.SystemFramework.ApplicationConfiguration.OnApplicationStart(Context.Server.MapPath(Context.Request.ApplicationPath))

        Dim __remoteclientconfig As String = System.IO.Path.Combine(Context.Server.MapPath(Context.Request.ApplicationPath), "remotingclient.cfg")
        If (System.IO.File.Exists(__remoteclientconfig)) Then
            System.Runtime.Remoting.RemotingConfiguration.Configure(__remoteclientconfig)
        End If

        ' Fires when the application is started
        If Application("paper_path") = "" Then
            Application("paper_path") = System.Configuration.ConfigurationSettings.AppSettings("paper_path")
        End If
        If Application("cntstr") = "" Then
            Application("cntstr") = bravania.Common.bravaniaConfiguration.ConnectionString
        End If

        If Application("dwmc") = "" Or Application("dwmc") = Nothing Then
            Dim _un As bravania.DataAccess.Units = New bravania.DataAccess.Units
            Dim _unname As String = _un.LoadUnitName
            Application("dwmc") = _unname
        End If
        Dim securityCheck As bravania.Web.vb.Security = New bravania.Web.vb.Security
        If Application("reg") <> True Then
            If securityCheck.CheckRegistration(Application("dwmc")) Then
                Application("reg") = True
            End If
        End If
        Application("onlinefk") = 0
    End Sub

    Sub Session_Start(ByVal sender As Object, ByVal e As EventArgs)
        ' Fires when the session is started
        Session.Timeout = 20
        Application.Lock()
        Application("onlinefk") = Application("onlinefk") + 1
        Application.UnLock()
    End Sub

    Sub Application_BeginRequest(ByVal sender As Object, ByVal e As EventArgs)
        ' Fires at the beginning of each request
    End Sub

    Sub Application_AuthenticateRequest(ByVal sender As Object, ByVal e As EventArgs)
        ' Fires upon attempting to authenticate the use
    End Sub

    Sub Application_Error(ByVal sender As Object, ByVal e As EventArgs)
        ' Fires when an error occurs
    End Sub

    Sub Session_End(ByVal sender As Object, ByVal e As EventArgs)
        ' Fires when the session ends
        Application.Lock()
        Application("onlinefk") = Application("onlinefk") - 1
        Application.UnLock()
    End Sub

    Sub Application_End(ByVal sender As Object, ByVal e As EventArgs)
        ' Fires when the application ends
    End Sub


    Private Sub SqlConnection1_InfoMessage(ByVal sender As Object, ByVal e As System.Data.SqlClient.SqlInfoMessageEventArgs)

    End Sub
End Class
