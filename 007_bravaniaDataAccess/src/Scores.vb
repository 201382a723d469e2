Imports bravania.Common.Data

Public Class Scores

    Public Function loadScore(ByVal examId As String) As ScoreData
        Dim data As New ScoreData
        ' Returns every candidate row of the exam, including those with a NULL cj.
        ' InsertCheckPaperUser counts only cj IS NOT NULL as handed in.
        Db.Fill(data, ScoreData.CHENGJI_TABLE, "SELECT examid, ksid, cj FROM chengji WHERE examid = @examId", "@examId", examId)
        Return data
    End Function

    Public Function updateScore(ByVal score As ScoreData) As Boolean
        ' Only updates. A candidate with no chengji row gets none, yet the call still returns
        ' True.
        Return Db.ExecuteRows(score.Tables(ScoreData.CHENGJI_TABLE), "UPDATE chengji SET cj = @cj WHERE examid = @examid AND ksid = @ksid")
    End Function

End Class
