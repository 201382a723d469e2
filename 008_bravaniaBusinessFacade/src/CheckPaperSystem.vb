Imports bravania.Common.Data

Public Class CheckPaperSystem

    ' One subjective question of an exam given to a checker group.
    Public Structure CheckPaperClass
        Public ExamId As String
        Public GroupNo As Int32
        Public KeyId As String
    End Structure

    ' Hands the questions of the queue to their groups, only for the exam's author, in place of the
    ' exam's earlier ranges and unmarked papers, and puts the paper of every candidate who handed in
    ' before each of those groups to mark.
    Public Function InsertCheckPaperUser(ByVal uid As String, ByVal examId As String, ByVal checkers As Queue) As Boolean
        If Not IsExamAuthor(uid, examId) Then Return False
        Call New DataAccess.CheckPapers().DelCheckPaperByExamId(examId)
        Dim data As New CheckPaperData
        Dim papers As New CheckedPaperData
        Dim candidates As DataTable = New DataAccess.Scores().loadScore(examId).Tables(ScoreData.CHENGJI_TABLE)
        Dim groups As New ArrayList
        Dim item As CheckPaperClass
        For Each item In checkers
            data.Tables(CheckPaperData.CHECKPAPER_TABLE).Rows.Add(New Object() {item.ExamId, item.GroupNo, item.KeyId})
            If Not groups.Contains(item.GroupNo) Then
                groups.Add(item.GroupNo)
                Dim candidate As DataRow
                For Each candidate In candidates.Select("cj IS NOT NULL")
                    papers.Tables(CheckedPaperData.CHECKEDPAPER_TABLE).Rows.Add(New Object() {examId, candidate(ScoreData.UID_FIELD), item.GroupNo, False})
                Next
            End If
        Next
        If Not New BusinessRules.CheckPaper().Insert(data) Then Return False
        If papers.Tables(CheckedPaperData.CHECKEDPAPER_TABLE).Rows.Count = 0 Then Return True
        Return New BusinessRules.CheckedPaper().Insert(papers)
    End Function

    ' Only the exam's author gives its questions to checker groups.
    Public Function IsExamAuthor(ByVal uid As String, ByVal examId As String) As Boolean
        Dim exam As DataTable = New DataAccess.Exams().LoadExamById(examId).Tables(ExamData.EXAMS_TABLE)
        Return exam.Rows.Count > 0 AndAlso CStr(exam.Rows(0)(ExamData.EXAMADM_FIELD)) = uid
    End Function

End Class
