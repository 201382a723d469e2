Imports bravania.Common.Xml

Public Class paper
    Inherits PageBase

#Region " Web 窗体设计器生成的代码 "

    '该调用是 Web 窗体设计器所必需的。
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        '不要删除或移动下面的行！
        InitializeComponent()
    End Sub

#End Region

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim paperid As String
        paperid = Request.QueryString("id")

        ' In VB, Nothing = "" is True, so a missing or empty id both exit here.
        If paperid = "" Or paperid Is Nothing Then
            Exit Sub
        End If

        Dim dsExam As bravania.Common.Data.ExamData
        dsExam = New bravania.Common.Data.ExamData

        Dim exams As bravania.DataAccess.Exams
        exams = New bravania.DataAccess.Exams

        ' LoadExamById replaces the empty ExamData created just above.
        dsExam = exams.LoadExamById(paperid)
        exams = Nothing

        Dim finishtime As DateTime
        Try
            ' Takes jssj from the first Exams row. When no exam matches, the row index throws, and
            ' the data is disposed and the page returns empty.
            finishtime = dsExam.Tables("Exams").Rows(0).Item("jssj")
        Catch oor As System.IndexOutOfRangeException
            dsExam.Dispose()
            Exit Sub
        End Try

        ' The paper is served only once its finish time has passed. For example, jssj 10:00 with
        ' the clock at 09:30 exits with an empty body.
        If finishtime > Now() Then
            Exit Sub
        End If


        Dim doc As New System.Xml.XmlDocument
        Try
            ' The file is paper_path + id + ".xml", and a missing file ends the page silently.
            doc.Load(Application("paper_path").ToString & paperid & ".xml")
        Catch onf As System.IO.IOException
            Exit Sub
        End Try

        Response.ContentType = "text/xml"
        Response.Charset = "GB2312"
        Response.Write(doc.OuterXml)
        ' Ending here keeps the page markup out of the XML output.
        Response.End()

    End Sub

End Class
