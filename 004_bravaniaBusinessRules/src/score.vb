' Checks each row of the "chengji" table in a ScoreData set, requiring ksid of 1 to 20 trimmed
' characters and examid of 1 to 50. It updates through Scores.updateScore only if all rows pass.
' The result is False after the first failing row, whose errors are left on the DataRow.
Imports bravania.Common.Data
Imports bravania.DataAccess
Imports bravania.SystemFramework

Public Class score

    Private Function IsValidField(ByVal ScoreRow As System.Data.DataRow, ByVal fieldName As String, ByVal maxLen As Int16) As Boolean

        Dim fieldLen As Int16

        ' Get length of field
        fieldLen = Len(Trim(ScoreRow(fieldName)))
        If fieldLen < 1 Or fieldLen > maxLen Then
            ' If invalid length then set error and return false

            ScoreRow.SetColumnError(fieldName, "Invalid Field")
            Return False

        Else
            ' Else return true
            Return True

        End If
    End Function

    Private Function Validate(ByVal ScoreRow As System.Data.DataRow) As Boolean

        ' Clearing first means any errors seen afterwards come only from this check.
        ScoreRow.ClearErrors()

        Validate = IsValidField(ScoreRow, "ksid", 20)
        Validate = IsValidField(ScoreRow, "examid", 50) And Validate

        If Not Validate Then ScoreRow.RowError = "Invalid Fields"


    End Function


    Public Function update(ByVal scoreTable As ScoreData) As Boolean

        ApplicationAssert.CheckCondition(Not (scoreTable Is Nothing), "CheckPaper Parameter cannot be null", ApplicationAssert.LineNumber)
        ApplicationAssert.CheckCondition(scoreTable.Tables("chengji").Rows.Count >= 1, "CheckPaper Parameter can not contain 0 row", ApplicationAssert.LineNumber)

        Dim i As Integer
        For i = 0 To (scoreTable.Tables("chengji").Rows.Count - 1)
            ' Each row overwrites the result, and the loop exits as soon as one is False.
            update = Validate(scoreTable.Tables("chengji").Rows(i))
            If Not update Then Exit For
        Next

        If (update = True) Then

            Dim ScoresDB As New Scores

            ' The whole ScoreData set is passed rather than single rows, and its return value
            ' becomes the result.
            update = ScoresDB.updateScore(scoreTable)

            ScoresDB = Nothing

        End If
    End Function
End Class
