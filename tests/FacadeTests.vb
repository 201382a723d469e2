Imports bravania.BusinessFacade
Imports bravania.Common.Data
Imports bravania.DataAccess
Imports Xunit

Public Class FacadeTests

    <Fact>
    Public Sub AValidGroupReachesTheDatabaseAndIsReadBack()
        Db.UseBravania()
        Dim group As New GroupData
        ' Values go in column order: exam id, user id, group number. The lookup then passes the
        ' exam id first.
        group.Tables("group").Rows.Add(New Object() {"g-exam", "checker", 2})
        Assert.True(New GroupSystem().InsertGroup(group))
        Dim found As DataTable = New Groups().seekGroupByUIdExamId("g-exam", "checker").Tables("group")
        Assert.Equal(2, CInt(found.Rows(0)("groupNo")))
    End Sub

    <Fact>
    Public Sub AnInvalidFieldMarksItsRowStopsTheLoopAndWritesNothing()
        Db.UseBravania()
        Dim group As New GroupData
        Dim rows As DataRowCollection = group.Tables("group").Rows
        rows.Add(New Object() {"bad-exam", "fine", 1})
        ' 21 characters is too long for userid, so this row gets the row error and that column's
        ' error.
        rows.Add(New Object() {"bad-exam", New String("x"c, 21), 1})
        ' The blank user id is never checked: validation stops at the first invalid row, so this
        ' row carries no error.
        rows.Add(New Object() {"bad-exam", " ", 1})
        Assert.False(New GroupSystem().InsertGroup(group))
        Assert.False(rows(0).HasErrors)
        Assert.Equal("Invalid Fields", rows(1).RowError)
        Assert.Equal("Invalid Field", rows(1).GetColumnError("userid"))
        Assert.False(rows(2).HasErrors)
        ' Nothing reaches the table, not even the valid first row, because the insert happens only
        ' after every row has passed.
        Assert.Equal(0, New Groups().loadExamGroupByExamId("bad-exam").Tables("group").Rows.Count)
    End Sub

    <Fact>
    Public Sub ASignInFindsTheUserOnlyWithTheRightPassword()
        Db.UseBravania()
        ' The password is stored as its MD5 hash. The lookup below takes the plain text and must
        ' match it against that hash.
        Db.Execute(Db.Bravania, "INSERT [user] (id, password, dwid, name, zjgl) VALUES ('reader', '" & Global.bravania.Common.Security.EncryptPassword("secret", "md5") & "', 3, 'r', 1)")
        Dim user As UserData = New UsersSystem().GetUserByUid("reader", "secret")
        Assert.Equal(3L, user.Tables("Users").Rows(0)("dwid"))
        Assert.True(CBool(user.Tables("Users").Rows(0)("zjgl")))
        ' A wrong password gives Nothing rather than an empty data set.
        Assert.Null(New UsersSystem().GetUserByUid("reader", "wrong"))
    End Sub

    <Fact>
    Public Sub AMessageIsSentReadAsUnreadMarkedReadAndDeleted()
        Db.UseBravania()
        ' Declared without New and filled field by field, so smsMsg is a structure.
        Dim message As SmsSystem.smsMsg
        message.fromUid = "teacher"
        ' The markup is stored and read back unchanged, as the assertion on the read message
        ' shows.
        message.msg = "<a href=x>mark</a>"
        message.toUid = "pupil"
        Dim queue As New Queue
        queue.Enqueue(message)
        Assert.True(New SmsSystem().SendSmsToAnothers(queue))

        Dim messages As New smses
        Dim unread As DataSet = messages.loadNotReadSms("pupil")
        Assert.Equal("teacher", unread.Tables("Smses").Rows(0)("fromUid"))
        ' setSmsRead writes the changed ifRead back, moving the message from the unread list to
        ' the read list.
        unread.Tables("Smses").Rows(0)("ifRead") = 1
        messages.setSmsRead(unread)
        Assert.Equal(0, messages.loadNotReadSms("pupil").Tables("Smses").Rows.Count)
        Dim read As DataTable = messages.loadReadSms("pupil").Tables("Smses")
        Assert.Equal("<a href=x>mark</a>", read.Rows(0)("msg"))

        ' Deletion takes both the recipient and the message id.
        messages.delSms("pupil", CLng(read.Rows(0)("id")))
        Assert.Equal(0, messages.loadReadSms("pupil").Tables("Smses").Rows.Count)
    End Sub

End Class
