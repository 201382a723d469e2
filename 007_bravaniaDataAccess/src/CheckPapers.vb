Imports bravania.Common.Data

Public Class CheckPapers

    Public Function InsertCheckPaperGroup(ByVal checkPaper As CheckPaperData) As Boolean
        Return Db.ExecuteRows(checkPaper.Tables(CheckPaperData.CHECKPAPER_TABLE), "INSERT CheckPaper (ExamId, GroupNo, KeyId) VALUES (@ExamId, @GroupNo, @KeyId)")
    End Function

    Public Function LoadCheckRangByExamId(ByVal examId As String) As CheckPaperData
        Dim data As New CheckPaperData
        Db.Fill(data, CheckPaperData.CHECKPAPER_TABLE, "SELECT ExamId, GroupNo, KeyId FROM CheckPaper WHERE ExamId = @examId ORDER BY GroupNo", "@examId", examId)
        Return data
    End Function

    Public Function LoadCheckRangByGroupNoAndExamId(ByVal groupNo As Integer, ByVal examId As String) As CheckPaperData
        Dim data As New CheckPaperData
        Db.Fill(data, CheckPaperData.CHECKPAPER_TABLE, "SELECT ExamId, GroupNo, KeyId FROM CheckPaper WHERE ExamId = @examId AND GroupNo = @groupNo", "@examId", examId, "@groupNo", groupNo)
        Return data
    End Function

End Class
