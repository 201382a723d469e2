Imports bravania.Common.Data

''' <summary>
''' Data access for CheckedPaper: one row per exam, candidate (UserId) and group, with a Finished
''' flag that the group's marking sets.
''' </summary>
Public Class CheckedPapers

    Public Function InsertCheckedPaper(ByVal checkedPaper As CheckedPaperData) As Boolean
        ' Each row becomes one INSERT. Any SqlException, such as a row that already exists, turns
        ' the result into False.
        Return Db.ExecuteRows(checkedPaper.Tables(CheckedPaperData.CHECKEDPAPER_TABLE), "INSERT CheckedPaper (ExamId, UserId, GroupNo, Finished) VALUES (@ExamId, @UserId, @GroupNo, @Finished)")
    End Function

    Public Function updateCheckedPaper(ByVal checkedPaper As CheckedPaperData) As Boolean
        ' Only Finished changes, and the three other columns pick the row. A row with no match
        ' updates nothing but still returns True.
        Return Db.ExecuteRows(checkedPaper.Tables(CheckedPaperData.CHECKEDPAPER_TABLE), "UPDATE CheckedPaper SET Finished = @Finished WHERE ExamId = @ExamId AND UserId = @UserId AND GroupNo = @GroupNo")
    End Function

    ' The papers that the group has still to mark.
    Public Function LoadCheckedPaper(ByVal examId As String, ByVal groupNo As Integer) As CheckedPaperData
        Dim data As New CheckedPaperData
        ' Rows come back in UserId order. Finished papers never come back, so an empty table means
        ' the group has nothing left or was never given the exam.
        Db.Fill(data, CheckedPaperData.CHECKEDPAPER_TABLE, "SELECT ExamId, UserId, GroupNo, Finished FROM CheckedPaper WHERE ExamId = @examId AND GroupNo = @groupNo AND Finished = 0 ORDER BY UserId", "@examId", examId, "@groupNo", groupNo)
        Return data
    End Function

End Class
