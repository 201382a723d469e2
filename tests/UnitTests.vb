Imports Xunit

' Units, users, the unit name and messages, through the site as run.sh starts it.
Public Class UnitTests

    ''' <summary>
    ''' Deletes before inserting, so reruns do not collide. The password is hashed with
    ''' EncryptPassword and md5, as the later password check expects. rights is a column fragment
    ''' that starts with a comma; ", tkgl" gives the columns cjks, tkgl and the values 1, 1, while
    ''' an empty string sets only cjks. Only one extra right can be set this way.
    ''' </summary>
    Private Shared Sub AddUser(ByVal id As String, ByVal unit As Integer, Optional ByVal rights As String = "")
        Db.Execute(Db.Bravania, "DELETE FROM [user] WHERE id = '" & id & "'")
        Db.Execute(Db.Bravania, "INSERT [user] (id, password, dwid, name, cjks" & rights & ") VALUES ('" & id & "', '" & Global.bravania.Common.Security.EncryptPassword("pw", "md5") & "', " & unit & ", '" & id & "', 1" & If(rights = "", "", ", 1") & ")")
    End Sub

    ' Units 201 (administered by uadmin) and its sub-unit 202, with a member each.
    Private Shared Sub AddUnits()
        Db.UseBravania()
        ' Units 201 and 202 are deleted first, so the fixed ids can be inserted again.
        Db.Execute(Db.Bravania, "DELETE FROM dw WHERE id IN (201, 202)")
        Db.Execute(Db.Bravania, "INSERT dw (id, dwmc, bdwdm, adm) VALUES (201, N'教务处', 1, 'uadmin')")
        Db.Execute(Db.Bravania, "INSERT dw (id, dwmc, bdwdm) VALUES (202, N'考务科', 201)")
        AddUser("uadmin", 201)
        AddUser("member", 201)
        AddUser("other", 202)
    End Sub

    ''' <summary>
    ''' Units made through dwgl.aspx get their ids from the database, so the tests find them by
    ''' name.
    ''' </summary>
    Private Shared Function UnitId(ByVal name As String) As String
        Return Db.Scalar(Db.Bravania, "SELECT id FROM dw WHERE dwmc = N'" & name & "'").ToString()
    End Function

    ' Adds a user through newuser.aspx into the unit.
    Private Shared Sub NewUser(ByVal browser As Site, ByVal unit As String, ByVal id As String)
        ' The form is fetched first and then posted back with the btcr target; CheckBoxcjks is the
        ' only right given.
        browser.GetPage("/secure/newuser.aspx?id=" & unit)
        browser.Post("/secure/newuser.aspx?id=" & unit, "TBuser", id, "Tbpwd", "pw", "CheckBoxcjks", "on", "__EVENTTARGET", "btcr")
    End Sub

    <Fact>
    Public Sub TheOwnerBuildsUnitsAndGivesThemAdministratorsWhoAddUsersOnlyInTheirOwn()
        ' The argument 2 equals the number of sign-ins here: the owner and ua1.
        Site.EnsureSignInLeft(2)
        Db.UseBravania()
        AddUser("system", 1)
        ' Makes system the administrator of unit 1, the top of the tree.
        Db.Execute(Db.Bravania, "UPDATE dw SET adm = 'system' WHERE id = 1")
        Db.Execute(Db.Bravania, "DELETE FROM [user] WHERE id IN ('ua1', 'ua2', 'ua3', 'ua4')")
        Db.Execute(Db.Bravania, "DELETE FROM dw WHERE dwmc IN (N'教学一部', N'教学二部', N'教学三部')")
        Dim owner As Site = Site.SignedIn("system", "pw")
        Dim page As String = owner.GetPage("/secure/dwgl.aspx")
        ' The UnitTree value for unit 1, found in the page by that unit's name.
        Dim top As String = CourseTests.NodeIndex(page, CStr(Db.Scalar(Db.Bravania, "SELECT dwmc FROM dw WHERE id = 1")))
        owner.Post("/secure/dwgl.aspx", "UnitTree", top, "TBcr", "教学一部", "__EVENTTARGET", "AddButton")
        page = owner.Post("/secure/dwgl.aspx", "UnitTree", top, "TBcr", "教学二部", "__EVENTTARGET", "AddButton")
        ' With 教学二部 selected, RenameButton takes the new name from TBcr. bdwdm stays 1, the top
        ' unit's id, so the renamed unit keeps its place.
        page = owner.Post("/secure/dwgl.aspx", "UnitTree", CourseTests.NodeIndex(page, "教学二部"), "TBcr", "教学三部", "__EVENTTARGET", "RenameButton")
        Assert.Equal(1L, Db.Scalar(Db.Bravania, "SELECT bdwdm FROM dw WHERE dwmc = N'教学三部'"))
        page = owner.Post("/secure/dwgl.aspx", "UnitTree", CourseTests.NodeIndex(page, "教学一部"), "TBcr", "system", "__EVENTTARGET", "AdminButton")
        Assert.Contains("教学一部 adm:system", page)
        NewUser(owner, UnitId("教学一部"), "ua1")
        NewUser(owner, UnitId("教学一部"), "ua2")
        owner.GetPage("/secure/dwgl.aspx")
        ' owner.Page is the dwgl.aspx page just fetched; ua1 is made administrator of 教学三部.
        page = owner.Post("/secure/dwgl.aspx", "UnitTree", CourseTests.NodeIndex(owner.Page, "教学三部"), "TBcr", "ua1", "__EVENTTARGET", "AdminButton")
        ' 教学一部 still holds ua1 and ua2, so its deletion is refused with 不能删除, and the count below
        ' shows both users kept.
        owner.Post("/secure/dwgl.aspx", "UnitTree", CourseTests.NodeIndex(page, "教学一部"), "__EVENTTARGET", "btndel")
        Assert.Contains("不能删除", owner.Page)
        Assert.Equal(2, CInt(Db.Scalar(Db.Bravania, "SELECT COUNT(*) FROM [user] WHERE id IN ('ua1', 'ua2') AND dwid = " & UnitId("教学一部"))))

        Dim admin As Site = Site.SignedIn("ua1", "pw")
        Assert.Contains("单位管理", admin.GetPage("/menu.aspx"))
        ' ua1 administers only 教学三部, so ua3 is added there while ua4 in 教学一部 is not created.
        NewUser(admin, UnitId("教学三部"), "ua3")
        NewUser(admin, UnitId("教学一部"), "ua4")
        Assert.Equal(UnitId("教学三部"), Db.Scalar(Db.Bravania, "SELECT dwid FROM [user] WHERE id = 'ua3'").ToString())
        Assert.Equal(0, CInt(Db.Scalar(Db.Bravania, "SELECT COUNT(*) FROM [user] WHERE id = 'ua4'")))
        ' The units' ids are the database's own: none stays behind for tests that number their units.
        Db.Execute(Db.Bravania, "DELETE FROM [user] WHERE id IN ('ua1', 'ua2', 'ua3')")
        ' 教学二部 no longer exists under that name, since it was renamed.
        Db.Execute(Db.Bravania, "DELETE FROM dw WHERE dwmc IN (N'教学一部', N'教学三部')")
    End Sub

    <Fact>
    Public Sub AUnitAdministratorSeesTheUnitTreeAndAUnitsUsers()
        AddUnits()
        Dim browser As Site = Site.SignedIn("uadmin", "pw")
        Dim tree As String = browser.GetPage("/secure/userlist.aspx")
        Assert.Contains("data-id=""201""", tree)
        Assert.Contains(">考务科</a>", tree)
        ' The list for unit 201 shows member but not other, who belongs to sub-unit 202.
        Dim users As String = browser.GetPage("/secure/UserManagePage.aspx?id=201")
        Assert.Contains("value='member'", users)
        Assert.DoesNotContain("value='other'", users)
        Assert.Contains(">member<", browser.GetPage("/secure/UserListPage.aspx?id=201"))
    End Sub

    <Fact>
    Public Sub AUnitAdministratorEditsAUsersDataAndRights()
        AddUnits()
        Dim browser As Site = Site.SignedIn("uadmin", "pw")
        browser.GetPage("/secure/UserManagePage.aspx?id=201")
        ' Takes the DataGriduser row id from member's row. The first post opens the row for
        ' editing and the second saves its fields.
        Dim row As String = System.Text.RegularExpressions.Regex.Match(browser.Page, "value='member' /></td><td><a href=""javascript:__doPostBack\(&#39;(DataGriduser\$ctl\d+)\$ctl00").Groups(1).Value
        browser.Post("/secure/UserManagePage.aspx?id=201", "__EVENTTARGET", row & "$ctl00")
        browser.Post("/secure/UserManagePage.aspx?id=201", "__EVENTTARGET", row & "$ctl00", row & "$zjgl", "on", row & "$name", "王五", row & "$sj", "13800000000", row & "$email", "w@example.com", row & "$business", "科长")
        Assert.Equal("王五", Db.Scalar(Db.Bravania, "SELECT name FROM [user] WHERE id = 'member'"))
        Assert.Equal("科长", Db.Scalar(Db.Bravania, "SELECT business FROM [user] WHERE id = 'member'"))
        Assert.True(CBool(Db.Scalar(Db.Bravania, "SELECT zjgl FROM [user] WHERE id = 'member'")))
        Assert.False(CBool(Db.Scalar(Db.Bravania, "SELECT cjks FROM [user] WHERE id = 'member'")))
    End Sub

    <Fact>
    Public Sub AUnitAdministratorResetsPasswordsAndDeletesUsersOnlyOfTheirOwnUnits()
        AddUnits()
        Dim browser As Site = Site.SignedIn("uadmin", "pw")
        browser.GetPage("/secure/UserManagePage.aspx?id=201")
        ' btnpw sets the selected user's password from pwd; the stored value must equal the md5
        ' hash of fresh.
        browser.Post("/secure/UserManagePage.aspx?id=201", "select", "member", "pwd", "fresh", "__EVENTTARGET", "btnpw")
        Assert.Equal(Global.bravania.Common.Security.EncryptPassword("fresh", "md5"), Db.Scalar(Db.Bravania, "SELECT password FROM [user] WHERE id = 'member'"))
        browser.GetPage("/secure/UserManagePage.aspx?id=201")
        ' Both ids are selected, but only member, in unit 201 itself, is deleted; other in unit
        ' 202 remains.
        browser.Post("/secure/UserManagePage.aspx?id=201", "select", "member,other", "__EVENTTARGET", "btndel")
        Assert.Equal(0, CInt(Db.Scalar(Db.Bravania, "SELECT COUNT(*) FROM [user] WHERE id = 'member'")))
        Assert.Equal(1, CInt(Db.Scalar(Db.Bravania, "SELECT COUNT(*) FROM [user] WHERE id = 'other'")))
    End Sub

    <Fact>
    Public Sub AUnitAdministratorAddsAUserOnceOnly()
        AddUnits()
        Db.Execute(Db.Bravania, "DELETE FROM [user] WHERE id = 'newbie'")
        Dim browser As Site = Site.SignedIn("uadmin", "pw")
        browser.GetPage("/secure/newuser.aspx?id=201")
        ' The checked CheckBoxks shows up as ksgl set on the new user.
        browser.Post("/secure/newuser.aspx?id=201", "TBuser", "newbie", "Tbpwd", "pw", "Textboxnm", "新人", "CheckBoxks", "on", "__EVENTTARGET", "btcr")
        Assert.Equal(201L, Db.Scalar(Db.Bravania, "SELECT dwid FROM [user] WHERE id = 'newbie'"))
        Assert.True(CBool(Db.Scalar(Db.Bravania, "SELECT ksgl FROM [user] WHERE id = 'newbie'")))
        browser.GetPage("/secure/newuser.aspx?id=201")
        ' Adding the same id again is refused with 用户已存在, and a post without Tbpwd with 请输入密码.
        Assert.Contains("用户已存在", browser.Post("/secure/newuser.aspx?id=201", "TBuser", "newbie", "Tbpwd", "pw", "__EVENTTARGET", "btcr"))
        browser.GetPage("/secure/newuser.aspx?id=201")
        Assert.Contains("请输入密码", browser.Post("/secure/newuser.aspx?id=201", "TBuser", "nopass", "__EVENTTARGET", "btcr"))
    End Sub

    <Fact>
    Public Sub UnitPagesSendVisitorsToSignInAndUsersWithoutTheRightHome()
        AddUnits()
        ' A Site that has not signed in is sent to logon.aspx, while member, without the right, is
        ' sent to Default.aspx.
        Dim visitor As New Site()
        visitor.GetPage("/secure/UserManagePage.aspx?id=201")
        Assert.Equal("/secure/logon.aspx", visitor.Url)
        Dim member As Site = Site.SignedIn("member", "pw")
        member.GetPage("/secure/UserManagePage.aspx?id=201")
        Assert.Equal("/Default.aspx", member.Url)
        member.GetPage("/secure/dwmc.aspx")
        Assert.Equal("/Default.aspx", member.Url)
    End Sub

    <Fact>
    Public Sub TheSiteOwnerSeesTheSerialAndRenamesTheUnitButNotToBlank()
        Db.UseBravania()
        Db.Execute(Db.Bravania, "DELETE FROM dw WHERE id = 1")
        ' Unit 1 is recreated with system as its adm; AddUser gives system tkgl as well as cjks.
        Db.Execute(Db.Bravania, "INSERT dw (id, dwmc, bdwdm, adm) VALUES (1, N'单位', 0, 'system')")
        AddUser("system", 1, ", tkgl")
        Dim owner As Site = Site.SignedIn("system", "pw")
        Dim page As String = owner.GetPage("/secure/dwmc.aspx")
        ' The serial is 32 hexadecimal characters in upper case.
        Assert.Matches("id=""Lblserial"">[0-9A-F]{32}<", page)
        ' A name of only spaces is not stored; the unit keeps 单位.
        owner.Post("/secure/dwmc.aspx", "UnitNameTextBox", "   ", "Buttongg", "更改")
        Assert.Equal("单位", Db.Scalar(Db.Bravania, "SELECT dwmc FROM dw WHERE id = 1"))
        Assert.Contains("id=""UnitNameLabel"">第一中学<", owner.Post("/secure/dwmc.aspx", "UnitNameTextBox", "第一中学", "Buttongg", "更改"))
    End Sub

    <Fact>
    Public Sub MessagesAreReadMarkedReadAndDeletedAndTheMenuShowsTheMailWhileUnread()
        AddUnits()
        Db.Execute(Db.Bravania, "DELETE FROM sms WHERE uid = 'member'")
        Db.Execute(Db.Bravania, "INSERT sms (uid, fromUid, msg) VALUES ('member', 'uadmin', N'请阅卷')")
        Dim member As Site = Site.SignedIn("member", "pw")
        ' The mail icon shows while a message is unread. Opening mysms.aspx once marks it read, so
        ' the plain list and the menu no longer show it, but rd=1 still lists it until dl deletes
        ' it by id.
        Assert.Contains("/tupian/mail.gif", member.GetPage("/menu.aspx"))
        Assert.Contains("请阅卷", member.GetPage("/secure/mysms.aspx"))
        Assert.DoesNotContain("请阅卷", member.GetPage("/secure/mysms.aspx"))
        Assert.DoesNotContain("/tupian/mail.gif", member.GetPage("/menu.aspx"))
        Assert.Contains("请阅卷", member.GetPage("/secure/mysms.aspx?rd=1"))
        Dim id As Long = CLng(Db.Scalar(Db.Bravania, "SELECT id FROM sms WHERE uid = 'member'"))
        Assert.DoesNotContain("请阅卷", member.GetPage("/secure/mysms.aspx?rd=1&dl=" & id))
    End Sub

End Class
