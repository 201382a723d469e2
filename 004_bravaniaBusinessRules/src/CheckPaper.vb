' Checks each row of the CheckPaper table in a CheckPaperData set and, only when every row passes,
' passes the whole set to CheckPapers.InsertCheckPaperGroup. Insert drives the loop, Validate
' resets and checks one row, and IsValidField tests one column's trimmed length. Failures are left
' as column and row errors on the DataRow.
Imports bravania.Common.Data
Imports bravania.DataAccess
Imports bravania.SystemFramework

Public Class CheckPaper


    Private Function IsValidField(ByVal CheckPaperRow As System.Data.DataRow, ByVal fieldName As String, ByVal maxLen As Int16) As Boolean

        Dim fieldLen As Int16

        ' Get length of field
        fieldLen = Len(Trim(CheckPaperRow(fieldName)))
        ' The trimmed length must be 1 to maxLen, so "  abc " gives 3 and passes, while a blank
        ' value gives 0 and fails.
        If fieldLen < 1 Or fieldLen > maxLen Then
            ' If invalid length then set error and return false

            CheckPaperRow.SetColumnError(fieldName, "Invalid Field")
            Return False

        Else
            ' Else return true
            Return True

        End If
    End Function

    Private Function Validate(ByVal CheckPaperRow As System.Data.DataRow) As Boolean

        CheckPaperRow.ClearErrors()

        Validate = IsValidField(CheckPaperRow, "KeyId", 50)
        ' IsValidField comes before And, so ExamId is still checked and marked even when KeyId
        ' already failed.
        Validate = IsValidField(CheckPaperRow, "ExamId", 50) And Validate

        If Not Validate Then CheckPaperRow.RowError = "Invalid Fields"


    End Function


    Public Function Insert(ByVal CheckPaper As CheckPaperData) As Boolean

        ApplicationAssert.CheckCondition(Not (CheckPaper Is Nothing), "CheckPaper Parameter cannot be null", ApplicationAssert.LineNumber)
        ApplicationAssert.CheckCondition(CheckPaper.Tables("CheckPaper").Rows.Count >= 1, "CheckPaper Parameter can not contain 0 row", ApplicationAssert.LineNumber)

        Dim i As Integer
        For i = 0 To (CheckPaper.Tables("CheckPaper").Rows.Count - 1)
            Insert = Validate(CheckPaper.Tables("CheckPaper").Rows(i))
            ' Stops at the first bad row, so later rows are neither validated nor cleared.
            If Not Insert Then Exit For
        Next

        If (Insert = True) Then

            Dim CheckPapersDB As New CheckPapers

            Insert = CheckPapersDB.InsertCheckPaperGroup(CheckPaper)

            CheckPapersDB = Nothing

        End If
    End Function

End Class
