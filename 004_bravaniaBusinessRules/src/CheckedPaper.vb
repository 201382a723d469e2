' Applies the same row checks (UserId of 1 to 20 trimmed characters, ExamId of 1 to 50) before
' both inserting and updating CheckedPaperData through the CheckedPapers data-access object.
' Insert and update share Validate and IsValidField and differ only in the final call. A set
' reaches the database only when every CheckedPaper row passes; otherwise the result is False and
' the errors stay on the failing row.
Imports bravania.Common.Data
Imports bravania.DataAccess
Imports bravania.SystemFramework

Public Class CheckedPaper


    Private Function IsValidField(ByVal CheckedPaperRow As System.Data.DataRow, ByVal fieldName As String, ByVal maxLen As Int16) As Boolean

        Dim fieldLen As Int16

        ' Get length of field
        fieldLen = Len(Trim(CheckedPaperRow(fieldName)))
        ' For example, a UserId of 21 characters after Trim exceeds maxLen 20, so the column is
        ' marked "Invalid Field" and False is returned.
        If fieldLen < 1 Or fieldLen > maxLen Then
            ' If invalid length then set error and return false

            CheckedPaperRow.SetColumnError(fieldName, "Invalid Field")
            Return False

        Else
            ' Else return true
            Return True

        End If
    End Function

    Private Function Validate(ByVal CheckedPaperRow As System.Data.DataRow) As Boolean

        ' ClearErrors runs first so that errors from an earlier validation of the same row do not
        ' survive a passing check.
        CheckedPaperRow.ClearErrors()

        Validate = IsValidField(CheckedPaperRow, "UserId", 20)
        Validate = IsValidField(CheckedPaperRow, "ExamId", 50) And Validate

        If Not Validate Then CheckedPaperRow.RowError = "Invalid Fields"


    End Function


    Public Function Insert(ByVal CheckedPaper As CheckedPaperData) As Boolean

        ApplicationAssert.CheckCondition(Not (CheckedPaper Is Nothing), "CheckedPaper Parameter cannot be null", ApplicationAssert.LineNumber)
        ApplicationAssert.CheckCondition(CheckedPaper.Tables("CheckedPaper").Rows.Count >= 1, "CheckedPaper Parameter can not contain 0 row", ApplicationAssert.LineNumber)

        Dim i As Integer
        For i = 0 To (CheckedPaper.Tables("CheckedPaper").Rows.Count - 1)
            Insert = Validate(CheckedPaper.Tables("CheckedPaper").Rows(i))
            ' Exit For leaves the result False and skips the remaining rows, so the database call
            ' below runs only when all rows passed.
            If Not Insert Then Exit For
        Next

        If (Insert = True) Then

            Dim CheckedPapersDB As New CheckedPapers

            Insert = CheckedPapersDB.InsertCheckedPaper(CheckedPaper)

            CheckedPapersDB = Nothing

        End If
    End Function


    Public Function update(ByVal CheckedPaper As CheckedPaperData) As Boolean

        ApplicationAssert.CheckCondition(Not (CheckedPaper Is Nothing), "CheckedPaper Parameter cannot be null", ApplicationAssert.LineNumber)
        ApplicationAssert.CheckCondition(CheckedPaper.Tables("CheckedPaper").Rows.Count >= 1, "CheckedPaper Parameter can not contain 0 row", ApplicationAssert.LineNumber)

        Dim i As Integer
        For i = 0 To (CheckedPaper.Tables("CheckedPaper").Rows.Count - 1)
            ' This is the same per-row loop as Insert, and the row it stops at keeps its errors
            ' for the caller.
            update = Validate(CheckedPaper.Tables("CheckedPaper").Rows(i))
            If Not update Then Exit For
        Next

        If (update = True) Then

            Dim CheckedPapersDB As New CheckedPapers

            update = CheckedPapersDB.updateCheckedPaper(CheckedPaper)

            CheckedPapersDB = Nothing

        End If
    End Function
End Class
