' Validates the rows of the "group" table in a GroupData set, requiring userid of 1 to 20 trimmed
' characters and examid of 1 to 50. It inserts the set through Groups.InsertGroup only when every
' row passes. Failures are recorded as column errors plus a row error on the DataRow rather than
' thrown.
Imports System.Text.RegularExpressions

Imports bravania.Common.Data
Imports bravania.DataAccess
Imports bravania.SystemFramework

Public Class Group


    Private Function IsValidField(ByVal GroupRow As System.Data.DataRow, ByVal fieldName As String, ByVal maxLen As Int16) As Boolean

        Dim fieldLen As Int16

        ' Get length of field
        fieldLen = Len(Trim(GroupRow(fieldName)))
        If fieldLen < 1 Or fieldLen > maxLen Then
            ' If invalid length then set error and return false

            GroupRow.SetColumnError(fieldName, "Invalid Field")
            Return False

        Else
            ' Else return true
            Return True

        End If
    End Function

    Private Function Validate(ByVal GroupRow As System.Data.DataRow) As Boolean

        GroupRow.ClearErrors()


        Validate = IsValidField(GroupRow, "userid", 20)

        ' And does not short-circuit, so both columns are checked: a row with both fields blank
        ' gets two column errors and a RowError of "Invalid Fields".
        Validate = IsValidField(GroupRow, "examid", 50) And Validate

        If Not Validate Then GroupRow.RowError = "Invalid Fields"


    End Function


    Public Function Insert(ByVal Group As GroupData) As Boolean

        ApplicationAssert.CheckCondition(Not (Group Is Nothing), "GroupPaper Parameter cannot be null", ApplicationAssert.LineNumber)
        ApplicationAssert.CheckCondition(Group.Tables("group").Rows.Count >= 1, "CheckPaper Parameter can not contain 0 row", ApplicationAssert.LineNumber)

        Dim i As Integer
        For i = 0 To (Group.Tables("group").Rows.Count - 1)
            Insert = Validate(Group.Tables("group").Rows(i))
            If Not Insert Then Exit For
        Next

        ' Insert is True here only if the last row checked, and therefore every row, passed.
        If (Insert = True) Then

            Dim GroupsDB As New Groups

            Insert = GroupsDB.InsertGroup(Group)

            GroupsDB = Nothing

        End If
    End Function

End Class
