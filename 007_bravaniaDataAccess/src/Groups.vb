Imports bravania.Common.Data

Public Class Groups

    Public Sub DelGroupByExamId(ByVal examId As String)
        ' Square brackets are needed because group is a reserved word. This removes every group
        ' assignment of the exam.
        Db.Execute("DELETE FROM [group] WHERE examid = @examId", "@examId", examId)
    End Sub

    Public Function InsertGroup(ByVal group As GroupData) As Boolean
        ' One INSERT per row, with parameters named after the columns examid, userid and groupNo.
        Return Db.ExecuteRows(group.Tables(GroupData.GROUP_TABLE), "INSERT [group] (examid, userid, groupNo) VALUES (@examid, @userid, @groupNo)")
    End Function

    Public Function seekGroupByUIdExamId(ByVal examId As String, ByVal userId As String) As GroupData
        Dim data As New GroupData
        ' Normally one row, since storeCheckedScore reads only the first row as the checker's
        ' group. No row means the user checks nothing in this exam.
        Db.Fill(data, GroupData.GROUP_TABLE, "SELECT examid, userid, groupNo FROM [group] WHERE examid = @examId AND userid = @userId", "@examId", examId, "@userId", userId)
        Return data
    End Function

    Public Function loadExamGroupByExamId(ByVal examId As String) As GroupData
        Dim data As New GroupData
        ' Rows come back ordered by groupNo, so the rows of each group are adjacent.
        Db.Fill(data, GroupData.GROUP_TABLE, "SELECT examid, userid, groupNo FROM [group] WHERE examid = @examId ORDER BY groupNo", "@examId", examId)
        Return data
    End Function

End Class
