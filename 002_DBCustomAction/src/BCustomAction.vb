Imports System.ComponentModel
Imports System.Configuration.Install
Imports System.Data.SqlClient
Imports System.IO
Imports System.Reflection

<RunInstaller(True)> Public Class BCustomAction
    Inherits System.Configuration.Install.Installer

#Region " Component Designer Generated Code "

    Public Sub New()
        MyBase.New()
        InitializeComponent()
    End Sub

    'Installer overrides Dispose to clean up the component list.
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Component Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Component Designer
    'It can be modified using the Component Designer.
    'Do not modify it using the code editor.
    Friend WithEvents SqlConnection1 As System.Data.SqlClient.SqlConnection
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.SqlConnection1 = New System.Data.SqlClient.SqlConnection
        '
        'SqlConnection1
        '
        Me.SqlConnection1.ConnectionString = "data source=(local);initial catalog=master;integrated security=SSPI;persist secu" & _
            "rity info=False;packet size=4096"

    End Sub

#End Region


    Private Function GetSql(ByVal Name As String) As String
        Try
            Dim Ass As Assembly = System.Reflection.Assembly.GetExecutingAssembly()
            ' The resource name is the assembly name, a dot, then Name; a missing resource gives
            ' Nothing and StreamReader then throws.
            Dim Inp As Stream = Ass.GetManifestResourceStream(Ass.GetName.Name & "." & Name)

            Dim rd As New StreamReader(Inp)

            Return rd.ReadToEnd


        Catch ex As Exception

            MsgBox("In GetSQL: " + ex.Message)
            Throw ex

        End Try

    End Function


    Private Sub ExecuteSql(ByVal DatabaseName As String, ByVal Sql As String)


        Dim Cmd As New System.Data.SqlClient.SqlCommand(Sql, SqlConnection1)
        Cmd.Connection.Open()


        Try
            Cmd.Connection.ChangeDatabase(DatabaseName)
            Cmd.ExecuteNonQuery()
        Finally
            ' Closing in Finally lets the next call reopen the shared SqlConnection1, even when
            ' the statement fails.
            Cmd.Connection.Close()
        End Try


    End Sub

    Protected Sub AddDBTable(ByVal strDBName As String)


        ' Errors from the next three calls are ignored and execution moves on to the following
        ' call.
        On Error Resume Next

        ExecuteSql("master", "sp_attach_db @dbname = N'bravania18',@filename1 = N'c:\sql\bravania18_data.mdf',@filename2 = N'c:\sql\bravania18_log.ldf'")
        ExecuteSql("master", "sp_addlogin  @loginame = 'bravania',  @passwd = '<password>',  @defdb = 'bravania18'")
        ' Must follow the attach and login steps, since it runs inside bravania18 and names the
        ' bravania login.
        ExecuteSql("bravania18", "sp_changedbowner 'bravania'")

        ' From here a failure in sp_password propagates and aborts Install.
        On Error GoTo 0

        ExecuteSql("master", "sp_password NULL, '<password>','bravania'")

    End Sub

    Public Overrides Sub Install(ByVal stateSaver As System.Collections.IDictionary)
        MyBase.Install(stateSaver)
        ' Mono's installutil hands in no context; the setup's parameters are then empty.
        If Context Is Nothing Then Context = New InstallContext()

        AddDBTable(Context.Parameters("dbname"))

    End Sub
End Class
