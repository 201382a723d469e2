Imports System.Xml
Imports bravania.Common.Data

Public Class CheckedPaperSystem

    ' A checker's marks for one candidate: each item's Point goes into the candidate's key file
    ' (<keyFile>\<candidate>.xml, /KeyList/StuKey[@KeyId]), the sum of all points becomes the score,
    ' and the paper counts as checked by the checker's group.
    Public Function storeCheckedScore(ByVal empId As String, ByVal examId As String, ByVal candidateId As String, ByVal keyFile As String, ByVal itemIds As Collection, ByVal scores As Collection) As Boolean
        ' The checker must belong to a group of this exam. Otherwise nothing is written and False
        ' is returned.
        Dim group As DataTable = New DataAccess.Groups().seekGroupByUIdExamId(examId, empId).Tables(GroupData.GROUP_TABLE)
        If group.Rows.Count = 0 Then Return False
        Dim groupNo As Integer = CInt(group.Rows(0)(GroupData.GROUPNO_FIELD))

        ' keyFile is a folder, and each candidate has one XML file in it named after the candidate
        ' id.
        Dim path As String = keyFile & "\" & candidateId & ".xml"
        Dim keys As New XmlDocument
        keys.Load(path)
        Dim i As Integer
        For i = 1 To itemIds.Count
            ' Quotes are removed from the id so that it fits inside the XPath string literal.
            Dim key As XmlElement = keys.SelectSingleNode("/KeyList/StuKey[@KeyId='" & CStr(itemIds(i)).Replace("'", "") & "']")
            If key Is Nothing Then
                key = keys.CreateElement("StuKey")
                key.SetAttribute("KeyId", CStr(itemIds(i)))
                keys.DocumentElement.AppendChild(key)
            End If
            ' Val reads the leading number of the text, so "7.5" gives 7.5 and text with no number
            ' gives 0.
            key.SetAttribute("Point", CSng(Val(scores(i))))
        Next
        ' The key file is rewritten in gb2312 before the score is saved. A failed score update
        ' therefore still leaves the new points in the file.
        Dim writer As New XmlTextWriter(path, System.Text.Encoding.GetEncoding("gb2312"))
        keys.WriteContentTo(writer)
        writer.Close()

        Dim total As Single = 0
        Dim point As XmlAttribute
        ' The total sums the Point of every StuKey in the file, including items marked in earlier
        ' calls: an earlier 3 plus 4.5 now gives 7.5.
        For Each point In keys.SelectNodes("/KeyList/StuKey/@Point")
            total += CSng(Val(point.Value))
        Next
        Dim score As New ScoreData
        score.Tables(ScoreData.CHENGJI_TABLE).Rows.Add(New Object() {examId, candidateId, total})
        If Not New BusinessRules.score().update(score) Then Return False

        Dim checkedPapers As New DataAccess.CheckedPapers
        ' LoadCheckedPaper returns only unfinished rows. A paper still queued for this group is
        ' updated to finished, and any other paper gets a new finished row. Quotes are doubled for
        ' the DataTable filter.
        Dim checkedRows() As DataRow = checkedPapers.LoadCheckedPaper(examId, groupNo).Tables(CheckedPaperData.CHECKEDPAPER_TABLE).Select("UserId = '" & candidateId.Replace("'", "''") & "'")
        Dim checkedPaper As New CheckedPaperData
        checkedPaper.Tables(CheckedPaperData.CHECKEDPAPER_TABLE).Rows.Add(New Object() {examId, candidateId, groupNo, True})
        If checkedRows.Length > 0 Then Return New BusinessRules.CheckedPaper().update(checkedPaper)
        Return New BusinessRules.CheckedPaper().Insert(checkedPaper)
    End Function

End Class
