' Returns an exam's stored .kml paper as XML, but only to users whose ksgl flag is set and only
' after the exam's jssj time has passed. A missing id writes the "sjbwz" message, and an anonymous
' user is sent to logon.aspx. Any other failed check leaves the page without writing the paper.
Imports System.Xml
Imports bravania.SystemFramework
Imports bravania.Common

Public Class examkey
    Inherits PageBase

#Region " Web 窗体设计器生成的代码 "

    '该调用是 Web 窗体设计器所必需的。
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: Web 窗体设计器所必需的方法调用
        '不要使用代码编辑器修改它。
        InitializeComponent()
    End Sub

#End Region
    Protected LocRM As System.Resources.ResourceManager

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        LocRM = New System.Resources.ResourceManager("strings", GetType(examkey).Assembly)

        Dim examid As String
        examid = Request.QueryString("id")
        If examid = Nothing Then
            Response.Write(LocRM.GetString("sjbwz"))
            Response.End()
            Exit Sub
        End If

        Dim iskml As Boolean
        Try
            iskml = Customer.Tables("Users").Rows(0)("ksgl")
        Catch ex As NullReferenceException
            Response.Redirect("logon.aspx")
        End Try
        If iskml = False Then
            Exit Sub
        End If

        If IsPostBack = False Then
            Dim KmlExam As New bravania.DataAccess.Exams
            Dim KmlData As DataTable = KmlExam.LoadExamById(examid).Tables("Exams")
            KmlExam = Nothing
            If KmlData.Rows.Count = 0 Then Exit Sub

            Dim jssj As Date = KmlData.Rows(0)("jssj")
            ' For example, a jssj one hour from now exits here, and the paper is served once Now
            ' reaches jssj.
            If jssj > Now Then
                Exit Sub
            End If

            ' The id becomes part of the file path, so any character not allowed in a file name
            ' stops the request before loading.
            If examid.IndexOfAny(System.IO.Path.GetInvalidFileNameChars()) >= 0 Then
                Exit Sub
            End If

            Dim kml As New XmlDocument
            kml.XmlResolver = Nothing
            Try
                ' The path is Application("paper_path") followed directly by the id and ".kml", so
                ' paper_path must end with its own separator.
                kml.Load(Application("paper_path").ToString & examid & ".kml")
            Catch ex As System.IO.IOException
                Exit Sub
            End Try
            Response.ContentType = "text/xml"
            Response.Charset = "GB2312"
            Response.Write(kml.OuterXml)
            Response.End()
        End If
    End Sub
End Class
