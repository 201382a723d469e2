Imports System.Text.RegularExpressions
Imports Xunit

' Marking: checker groups and the subjective answers, through the site as run.sh starts it.
Public Class MarkingTests

    <Fact>
    Public Sub GroupsAreAssignedAndAPaperIsMarkedIntoTheCandidatesScore()
        ' Three sign-ins follow. Under EnsureSignInLeft's rule (restart when signIns + 3 > 10),
        ' any restart happens here and never between them, so no session opened below is lost.
        Site.EnsureSignInLeft(3)
        Dim owner As Site = ExamTests.Manager()
        ' Takes the highest exam_paper id. The next lines give that paper one tt4 question, so the
        ' exam holds a single answer to mark by hand.
        Dim paper As String = Db.Scalar(Db.Bravania, "SELECT MAX(id) FROM exam_paper").ToString()
        Db.Execute(Db.Bravania, "INSERT tt4 (sjid, timu, da) VALUES (" & paper & ", N'植物如何制造养分', N'光合作用')")
        Dim essay As String = Db.Scalar(Db.Bravania, "SELECT MAX(id) FROM tt4").ToString()
        ' Rewrites sjjg to one class 4 theme holding only the new row, worth 10 points. The
        ' candidate's textarea is then named "e" plus that id, the key used by the groups and
        ' scores below.
        Db.Execute(Db.Bravania, "UPDATE exam_paper SET sjjg = '<paper><main><theme class=""4"" explation=""问答""><test id=""" & essay & """ point=""10"" /></theme></main></paper>' WHERE id = " & paper)
        ExamTests.Schedule(owner, "M1")
        Db.Execute(Db.Bravania, "UPDATE exam SET kksj = '2000-01-01 08:00' WHERE dh = 'M1'")
        Db.Execute(Db.Bravania, "DELETE FROM [user] WHERE id = 'checker1'")
        ' checker1 is recreated on each run with a password hashed by EncryptPassword, so
        ' Site.SignedIn can sign in as it further down.
        Db.Execute(Db.Bravania, "INSERT [user] (id, password, dwid, name) VALUES ('checker1', '" & Global.bravania.Common.Security.EncryptPassword("pw", "md5") & "', 301, N'阅卷人')")
        ' Clears checker1's sms rows, so the message read after the assignment is the one that
        ' assignment sent.
        Db.Execute(Db.Bravania, "DELETE FROM sms WHERE uid = 'checker1'")

        Dim candidate As Site = Site.SignedIn("stu1", "pw")
        ' jxks.aspx is given the exam through the examid cookie, set here directly.
        candidate.Cookies("examid") = "M1"
        Dim sitting As String = candidate.GetPage("/secure/jxks.aspx")
        Assert.Contains("<textarea name=""e" & essay & """ rows=""4"" cols=""60""></textarea>", sitting)
        ' _keyp does not match Site's hidden-field pattern (two underscores, capitals), so Post
        ' would not send it on its own. It is read here and passed by hand to submit.aspx,
        ' checkedpaper.aspx (URL-escaped) and checkpaper.aspx.
        Dim keypath As String = Regex.Match(sitting, "name=""_keyp"" value=""([^""]*)""").Groups(1).Value
        candidate.Post("/secure/submit.aspx?op=sm", "_keyp", keypath, "e" & essay, Encoded("用阳光"))
        ' Moves jssj to a past time only after the answer has been posted.
        Db.Execute(Db.Bravania, "UPDATE exam SET jssj = '2000-01-01 09:00' WHERE dh = 'M1'")

        ' Post builds its body from the hidden fields of Page, so each postback here is preceded
        ' by a GET of the same page.
        owner.GetPage("/secure/GroupCheckerAssignPage.aspx?id=M1")
        ' keyid_e<id> = 1 puts the question in group 1, and ul_1 makes checker1 that group's
        ' member. btnconfirm is raised through __EVENTTARGET.
        Assert.Contains("操作成功", owner.Post("/secure/GroupCheckerAssignPage.aspx?id=M1", "keyid_e" & essay, "1", "ul_1", "checker1", "__EVENTTARGET", "btnconfirm"))
        Assert.Contains("checkpaper.aspx?id=M1", CStr(Db.Scalar(Db.Bravania, "SELECT msg FROM sms WHERE uid = 'checker1'")))
        Assert.Contains("<KeyId>e" & essay & "</KeyId>", owner.GetPage("/secure/groupassign.aspx?id=M1"))

        Dim checker As Site = Site.SignedIn("checker1", "pw")
        ' Once checker1 has an sms row, its menu shows mail.gif.
        Assert.Contains("/tupian/mail.gif", checker.GetPage("/menu.aspx"))
        Assert.Contains("<KeyId>e" & essay & "</KeyId>", checker.GetPage("/secure/checkrange.aspx?id=M1"))
        Dim page As String = checker.GetPage("/secure/checkpaper.aspx?id=M1")
        Assert.Contains("id=""lbtotal"">2<", page)
        Assert.Contains("id=""lbchecked"">1<", page)
        ' Opening paper 0 of the queue also sets the checkedPaper cookie to the candidate being
        ' marked.
        Dim answers As String = checker.GetPage("/secure/checkedpaper.aspx?id=M1&no=0&kp=" & Uri.EscapeDataString(keypath))
        Assert.Contains("KeyId=""e" & essay & """", answers)
        Assert.Equal("stu1", checker.Cookies("checkedPaper"))
        ' Reloads checkpaper.aspx so Page holds its form again, because the last page read was
        ' checkedpaper.aspx.
        checker.GetPage("/secure/checkpaper.aspx?id=M1")
        ' Scoring the only question 7 leaves no paper queued, so lbchecked shows 0.
        Assert.Contains("id=""lbchecked"">0<", checker.Post("/secure/checkpaper.aspx?id=M1", "keypath", keypath, "score_e" & essay, "7", "__EVENTTARGET", "Button1"))
        Assert.Equal(7.0F, CSng(Db.Scalar(Db.Bravania, "SELECT cj FROM chengji WHERE examid = 'M1' AND ksid = 'stu1'")))
        ' With nothing queued, the same kp now yields the no-papers message.
        Assert.Contains("没有待批阅的试卷", checker.GetPage("/secure/checkedpaper.aspx?id=M1&no=0&kp=" & Uri.EscapeDataString(keypath)))
    End Sub

    <Fact>
    Public Sub AssigningGroupsAgainReplacesTheirRangesAndQueuedPapers()
        Dim owner As Site = ExamTests.Manager()
        ExamTests.Schedule(owner, "M3")
        ' Sets cj 0 and jiaojuan 1 on every M3 chengji row before any assignment.
        Db.Execute(Db.Bravania, "UPDATE chengji SET cj = 0, jiaojuan = 1 WHERE examid = 'M3'")
        owner.GetPage("/secure/GroupCheckerAssignPage.aspx?id=M3")
        owner.Post("/secure/GroupCheckerAssignPage.aspx?id=M3", "keyid_e1", "1", "keyid_e2", "1", "ul_1", "stu1", "__EVENTTARGET", "btnconfirm")
        owner.GetPage("/secure/GroupCheckerAssignPage.aspx?id=M3")
        ' The second assignment moves e1 to group 2 with stu2 and keeps e2 in group 1 with stu1.
        Assert.Contains("操作成功", owner.Post("/secure/GroupCheckerAssignPage.aspx?id=M3", "keyid_e1", "2", "keyid_e2", "1", "ul_1", "stu1", "ul_2", "stu2", "__EVENTTARGET", "btnconfirm"))
        Dim ranges As String = ""
        For Each range As DataRow In New bravania.DataAccess.CheckPapers().LoadCheckRangByExamId("M3").Tables(0).Rows
            ranges &= range("GroupNo").ToString() & range("KeyId").ToString() & " "
        Next
        ' Each range reads as GroupNo then KeyId. Getting exactly "1e2 2e1 " shows the first
        ' assignment's 1e1 range did not survive next to the new ones.
        Assert.Equal("1e2 2e1 ", ranges)
        Assert.Equal(2, New bravania.DataAccess.CheckedPapers().LoadCheckedPaper("M3", 1).Tables(0).Rows.Count)
    End Sub

    <Fact>
    Public Sub OnlyTheExamsAuthorAssignsCheckersAndARefusalKeepsTheirPapers()
        Dim owner As Site = ExamTests.Manager()
        ExamTests.Schedule(owner, "M2")
        Db.Execute(Db.Bravania, "UPDATE chengji SET cj = 0, jiaojuan = 1 WHERE examid = 'M2'")
        owner.GetPage("/secure/GroupCheckerAssignPage.aspx?id=M2")
        ' The author's first assignment succeeds and queues papers for group 1.
        owner.Post("/secure/GroupCheckerAssignPage.aspx?id=M2", "keyid_e1", "1", "ul_1", "stu2", "__EVENTTARGET", "btnconfirm")
        Dim queued As Integer = New bravania.DataAccess.CheckedPapers().LoadCheckedPaper("M2", 1).Tables(0).Rows.Count
        Assert.True(queued > 0)
        ' With zz changed, the same signed-in owner is refused on the next assignment.
        Db.Execute(Db.Bravania, "UPDATE exam SET zz = 'someone' WHERE dh = 'M2'")
        owner.GetPage("/secure/GroupCheckerAssignPage.aspx?id=M2")
        Assert.Contains("分配阅卷组失败", owner.Post("/secure/GroupCheckerAssignPage.aspx?id=M2", "keyid_e1", "2", "ul_2", "stu2", "__EVENTTARGET", "btnconfirm"))
        ' After the refusal, the earlier range, group membership and queue count all stand, and no
        ' group 2 range exists.
        Assert.Equal(1, CInt(Db.Scalar(Db.Bravania, "SELECT COUNT(*) FROM CheckPaper WHERE ExamId = 'M2' AND GroupNo = 1 AND KeyId = 'e1'")))
        Assert.Equal(0, CInt(Db.Scalar(Db.Bravania, "SELECT COUNT(*) FROM CheckPaper WHERE ExamId = 'M2' AND GroupNo = 2")))
        Assert.Equal("1", Db.Scalar(Db.Bravania, "SELECT groupNo FROM [group] WHERE examid = 'M2' AND userid = 'stu2'").ToString())
        Assert.Equal(queued, New bravania.DataAccess.CheckedPapers().LoadCheckedPaper("M2", 1).Tables(0).Rows.Count)
    End Sub

End Class
