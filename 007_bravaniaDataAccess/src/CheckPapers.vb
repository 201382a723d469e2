Imports bravania.Common.Data

''' <summary>
''' Data access for CheckPaper, where each row gives one question (KeyId) of an exam to a checker
''' group (GroupNo). Every method goes through Db, which builds a new connection for each call.
''' </summary>
Public Class CheckPapers

    ' The exam's ranges go with the papers still queued for them.
    Public Sub DelCheckPaperByExamId(ByVal examId As String)
        ' Both statements run in one batch on one connection and share the single @examId
        ' parameter. Only rows with Finished = 0 go, so papers that are already marked keep their
        ' CheckedPaper record.
        Db.Execute("DELETE FROM CheckPaper WHERE ExamId = @examId; DELETE FROM CheckedPaper WHERE ExamId = @examId AND Finished = 0", "@examId", examId)
    End Sub

    Public Function InsertCheckPaperGroup(ByVal checkPaper As CheckPaperData) As Boolean
        ' Runs one INSERT per row. Every column of the table is passed as a parameter named after
        ' it, so the table's columns must supply ExamId, GroupNo and KeyId. Returns False on a
        ' SqlException.
        Return Db.ExecuteRows(checkPaper.Tables(CheckPaperData.CHECKPAPER_TABLE), "INSERT CheckPaper (ExamId, GroupNo, KeyId) VALUES (@ExamId, @GroupNo, @KeyId)")
    End Function

    Public Function LoadCheckRangByExamId(ByVal examId As String) As CheckPaperData
        Dim data As New CheckPaperData
        ' An exam with no ranges gives an empty table, not Nothing. Rows come back in GroupNo
        ' order.
        Db.Fill(data, CheckPaperData.CHECKPAPER_TABLE, "SELECT ExamId, GroupNo, KeyId FROM CheckPaper WHERE ExamId = @examId ORDER BY GroupNo", "@examId", examId)
        Return data
    End Function

    Public Function LoadCheckRangByGroupNoAndExamId(ByVal groupNo As Integer, ByVal examId As String) As CheckPaperData
        Dim data As New CheckPaperData
        ' Usually returns at most the rows of one group. An empty table means the group has no
        ' question of this exam.
        Db.Fill(data, CheckPaperData.CHECKPAPER_TABLE, "SELECT ExamId, GroupNo, KeyId FROM CheckPaper WHERE ExamId = @examId AND GroupNo = @groupNo", "@examId", examId, "@groupNo", groupNo)
        Return data
    End Function

End Class
