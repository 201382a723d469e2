' Writes a small XML document for the exam whose id is in the "examid" cookie. The document holds
' the server's current time and the exam's end time, both as DateTime ticks. The end time is read
' from the first row of the "Exams" table that Exams.LoadExamById returns. Without that cookie the
' page writes nothing.
Imports System.Xml

Public Class countDown
    Inherits PageBase

#Region " Web Form 设计器生成的代码 "

    '该调用是 Web 窗体设计器所必需的。
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: Web 窗体设计器要求该调用。
        InitializeComponent()
    End Sub

#End Region

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        If Request.Cookies("examid") Is Nothing Then
        Else
            Dim xmlDoc As New XmlDocument
            Dim EndTimeApp As Date
            Dim id As String
            id = ""
            Try
                id = Request.Cookies("examid").Value
            Catch
                If id = "" Then
                    Exit Sub
                End If
            End Try
            Dim exam As New bravania.DataAccess.Exams()
            ' Needs the lookup to return at least one row.
            EndTimeApp = CDate(CType(exam.LoadExamById(id), DataSet).Tables("Exams").Rows(0)("jssj"))
            exam = Nothing

            ' Ticks count 100 ns units, so a client can subtract ServerTime from EndTime; one
            ' minute left gives 600,000,000.
            xmlDoc.LoadXml("<Time>" _
            & "<ServerTime>" & Now.Ticks & "</ServerTime>" _
            & "<EndTime>" & EndTimeApp.Ticks & "</EndTime>" _
            & "</Time>")
            Response.ContentType = "text/xml"
            ' Only the response header names the charset; the XML string carries no declaration.
            Response.Charset = "GB2312"
            Response.Write(xmlDoc.OuterXml)
        End If
    End Sub

End Class
