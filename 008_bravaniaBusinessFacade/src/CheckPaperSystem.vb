Imports bravania.Common.Data

Public Class CheckPaperSystem

    ' One subjective question of an exam given to a checker group.
    Public Structure CheckPaperClass
        Public ExamId As String
        Public GroupNo As Int32
        Public KeyId As String
    End Structure

    ' Hands the questions of the queue to their groups; only the exam's author may.
    Public Function InsertCheckPaperUser(ByVal uid As String, ByVal examId As String, ByVal checkers As Queue) As Boolean
        Dim exam As DataTable = New DataAccess.Exams().LoadExamById(examId).Tables(ExamData.EXAMS_TABLE)
        If exam.Rows.Count = 0 OrElse CStr(exam.Rows(0)("zz")) <> uid Then Return False
        Dim data As New CheckPaperData
        Dim item As CheckPaperClass
        For Each item In checkers
            data.Tables(CheckPaperData.CHECKPAPER_TABLE).Rows.Add(New Object() {item.ExamId, item.GroupNo, item.KeyId})
        Next
        Return New BusinessRules.CheckPaper().Insert(data)
    End Function

End Class
