Imports System.Configuration.Install
Imports System.Data.SqlClient
Imports System.IO
Imports System.Text.RegularExpressions

' The databases on the SQL Server stand-in that test.sh starts.
Public Module Db

    Public Const Master As String = "data source=(local);initial catalog=master;integrated security=SSPI;Pooling=false"
    Public Const Bravania As String = "server=localhost;User ID=bravania;Password=<password>;database=bravania18;Pooling=false"

    Public ReadOnly Property Root() As String
        Get
            Return Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", ".."))
        End Get
    End Property

    ' Runs the installer custom action as the setup does, with its /dbname parameter.
    Public Sub Install()
        Dim action As New DBCustomAction.BCustomAction()
        action.Context = New InstallContext(Nothing, New String() {"/dbname=bravania18"})
        action.Install(New Hashtable())
    End Sub

    Private installed As Boolean

    Public Sub EnsureInstalled()
        If Not installed Then Install()
        installed = True
    End Sub

    ' Installs the database and points bravaniaConfiguration at it, as web.config does for the site.
    Public Sub UseBravania()
        EnsureInstalled()
        Dim doc As New Xml.XmlDocument()
        doc.LoadXml("<bravaniaConfiguration><add key=""bravania.DataAccess.ConnectionString"" value=""" & Security.SecurityElement.Escape(Bravania) & """ /></bravaniaConfiguration>")
        Call New bravania.Common.bravaniaConfiguration().Create(Nothing, Nothing, doc.DocumentElement)
    End Sub

    ' An answer as exam.js sends it and the key file holds it (writefile.encodUtf).
    Public Function Encoded(ByVal text As String) As String
        Return New Global.bravania.Web.vb.writefile().encodUtf(text)
    End Function

    Public Function Scalar(ByVal connection As String, ByVal sql As String) As Object
        Using cn As New SqlConnection(connection)
            cn.Open()
            Return New SqlCommand(sql, cn).ExecuteScalar()
        End Using
    End Function

    Public Sub Execute(ByVal connection As String, ByVal sql As String)
        Using cn As New SqlConnection(connection)
            cn.Open()
            Dim cmd As New SqlCommand(sql, cn)
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    ' Runs a T-SQL file of GO-separated batches on one connection.
    Public Sub RunScript(ByVal connection As String, ByVal file As String)
        Using cn As New SqlConnection(connection)
            cn.Open()
            For Each batch As String In Regex.Split(IO.File.ReadAllText(Path.Combine(Root, file)), "^\s*GO\s*$", RegexOptions.Multiline)
                If batch.Trim().Length > 0 Then Call New SqlCommand(batch, cn).ExecuteNonQuery()
            Next
        End Using
    End Sub

End Module
