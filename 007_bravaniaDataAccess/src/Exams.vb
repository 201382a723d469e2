Imports bravania.Common.Data

Public Class Exams

    Public Function LoadExamById(ByVal examId As String) As ExamData
        Dim data As New ExamData
        ' A missing exam gives zero rows, so callers check the row count.
        Db.Fill(data, ExamData.EXAMS_TABLE, "SELECT dh, zz, jssj FROM exam WHERE dh = @examId", "@examId", examId)
        Return data
    End Function

End Class
