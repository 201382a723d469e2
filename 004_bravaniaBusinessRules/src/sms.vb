' Validates every row of the "Smses" table in an SmsData set and, when all pass, sends the set
' through smses.SendSms, returning its result. Each row needs uid and fromUid of 1 to 20 trimmed
' characters and msg of 1 to 900. Failing columns are marked, and the row gets "Invalid Fields".
Imports System.Text.RegularExpressions

Imports bravania.Common.Data
Imports bravania.DataAccess
Imports bravania.SystemFramework
Public Class sms

    Const REGEXP_ISVALIDEMAIL As String = "^\w+((-\w+)|(\.\w+))*\@\w+((\.|-)\w+)*\.\w+$"
    Private Function IsValidField(ByVal smsRow As System.Data.DataRow, ByVal fieldName As String, ByVal maxLen As Int16) As Boolean

        Dim fieldLen As Int16

        ' Get length of field
        fieldLen = Len(Trim(smsRow(fieldName)))
        If fieldLen < 1 Or fieldLen > maxLen Then
            ' If invalid length then set error and return false

            smsRow.SetColumnError(fieldName, "Invalid Field")
            Return False

        Else
            ' Else return true
            Return True

        End If

    End Function
    Private Function IsValidEmail(ByVal smsRow As System.Data.DataRow) As Boolean

        ' Check length
        IsValidEmail = IsValidField(smsRow, "Email", 50)

        ' If field valid then validate email format
        If IsValidEmail Then

            ' Email format validate using a regular expression object
            Dim exp As New Regex(REGEXP_ISVALIDEMAIL)

            IsValidEmail = exp.IsMatch(CType(smsRow("Email"), String))

            ' If email format invalid then set column error
            If Not IsValidEmail Then smsRow.SetColumnError("Email", "Email Invalid Format")

        End If

    End Function

    Private Function Validate(ByVal smsRow As System.Data.DataRow) As Boolean

        smsRow.ClearErrors()

        Validate = IsValidField(smsRow, "uid", 20)
        ' msg allows up to 900 characters after Trim, so leading and trailing spaces do not count
        ' toward the limit.
        Validate = IsValidField(smsRow, "msg", 900) And Validate

        ' fromUid is checked even if an earlier field failed, so every bad column is marked in one
        ' pass.
        Validate = IsValidField(smsRow, "fromUid", 20) And Validate

        If Not Validate Then smsRow.RowError = "Invalid Fields"


    End Function


    Public Function SendSms(ByVal sms As SmsData) As Boolean

        ApplicationAssert.CheckCondition(Not (sms Is Nothing), "sms Parameter cannot be null", ApplicationAssert.LineNumber)
        ApplicationAssert.CheckCondition(sms.Tables("Smses").Rows.Count >= 1, "sms Parameter can only contain 1 row", ApplicationAssert.LineNumber)

        Dim i As Integer
        For i = 0 To (sms.Tables("Smses").Rows.Count - 1)
            SendSms = Validate(sms.Tables("Smses").Rows(i))
            ' The first invalid row ends the loop with False, and nothing is sent for any row of
            ' the set.
            If Not SendSms Then Exit For
        Next

        If (SendSms = True) Then

            ' A new smses object is created for each send and released after the call.
            Dim smsService As New smses

            SendSms = smsService.SendSms(sms)

            smsService = Nothing

        End If
    End Function

End Class
