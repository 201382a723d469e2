Imports bravania.Common.Data

Public Class SmsSystem

    ''' <summary>
    ''' One message to send: the sender, the text and the recipient.
    ''' </summary>
    Public Structure smsMsg
        Public fromUid As String
        Public msg As String
        Public toUid As String
    End Structure

    ' Sends every message of the queue; an empty queue has nothing to send.
    Public Function SendSmsToAnothers(ByVal messages As Queue) As Boolean
        If messages.Count = 0 Then Return True
        Dim data As New SmsData
        Dim table As DataTable = data.Tables(SmsData.SMSES_TABLE)
        Dim message As smsMsg
        For Each message In messages
            ' NewRow gives the table's column set. Only uid, fromUid and msg are filled, so the
            ' other columns keep their defaults.
            Dim row As DataRow = table.NewRow()
            row(SmsData.UID_FIELD) = message.toUid
            row(SmsData.FROMUID_FIELD) = message.fromUid
            row(SmsData.MSG_FIELD) = message.msg
            table.Rows.Add(row)
        Next
        ' All queued messages go in one call, and its result is returned as is.
        Return New BusinessRules.sms().SendSms(data)
    End Function

End Class
