Imports bravania.Common.Data

''' <summary>
''' Data access for the sms table of user-to-user messages, split by the ifRead flag into read and
''' unread.
''' </summary>
Public Class smses

    Public Function SendSms(ByVal sms As SmsData) As Boolean
        Return Db.ExecuteRows(sms.Tables(SmsData.SMSES_TABLE), "INSERT sms (uid, fromUid, msg) VALUES (@uid, @fromUid, @msg)")
    End Function

    Public Sub delSms(ByVal uid As String, ByVal id As Int64)
        ' The uid in the WHERE clause keeps a user from deleting a message addressed to someone
        ' else.
        Db.Execute("DELETE FROM sms WHERE id = @id AND uid = @uid", "@id", id, "@uid", uid)
    End Sub

    Private Function LoadSms(ByVal uid As String, ByVal read As Boolean) As DataSet
        Dim data As New SmsData
        ' Newest messages come first. The read flag is passed as a Boolean parameter, so it
        ' matches the bit column.
        Db.Fill(data, SmsData.SMSES_TABLE, "SELECT id, uid, ifRead, fromUid, msg, sendTime FROM sms WHERE uid = @uid AND ifRead = @ifRead ORDER BY sendTime DESC", "@uid", uid, "@ifRead", read)
        Return data
    End Function

    Public Function loadReadSms(ByVal uid As String) As DataSet
        Return LoadSms(uid, True)
    End Function

    Public Function loadNotReadSms(ByVal uid As String) As DataSet
        Return LoadSms(uid, False)
    End Function

    Public Function setSmsRead(ByVal sms As DataSet) As Boolean
        ' Every column of the table is sent as a parameter, but only ifRead and id are used. Each
        ' row's id picks the message that is marked.
        Return Db.ExecuteRows(sms.Tables(SmsData.SMSES_TABLE), "UPDATE sms SET ifRead = @ifRead WHERE id = @id")
    End Function

End Class
