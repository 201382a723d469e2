Imports Xunit

' Sign-in, menu, password change, sign-out and the unregistered limit, through the site as run.sh starts it.
Public Class SignInTests

    ''' <summary>
    ''' Sets kcgl and cjks to 1, the rights whose pages the menu test expects to see.
    ''' </summary>
    Private Shared Sub AddUser(ByVal id As String, ByVal password As String)
        Db.UseBravania()
        Db.Execute(Db.Bravania, "DELETE FROM [user] WHERE id = '" & id & "'")
        Db.Execute(Db.Bravania, "INSERT [user] (id, password, dwid, name, kcgl, cjks) VALUES ('" & id & "', '" & Global.bravania.Common.Security.EncryptPassword(password, "md5") & "', 1, '" & id & "', 1, 1)")
    End Sub

    <Fact>
    Public Sub TheRightPasswordSignsInAndTheMenuFollowsTheRights()
        AddUser("kc", "pw1")
        Dim browser As Site = Site.SignedIn("kc", "pw1")
        Assert.Equal("/Default.aspx", browser.Url)
        Dim menu As String = browser.GetPage("/menu.aspx")
        Assert.Contains("退出登录", menu)
        ' kc gets the kcgl.aspx and cjks.aspx links, but not tkgl.aspx or dwmc.aspx.
        Assert.Contains("/secure/kcgl.aspx", menu)
        Assert.Contains("/secure/cjks.aspx", menu)
        Assert.DoesNotContain("/secure/tkgl.aspx", menu)
        Assert.DoesNotContain("/secure/dwmc.aspx", menu)
    End Sub

    <Fact>
    Public Sub PagesServeABrowserThatNamesNoLanguageOrOneWithItsQualityOrOneUnknown()
        AddUser("lang", "pw1")
        Dim browser As Site = Site.SignedIn("lang", "pw1")
        ' Nothing sends no Accept-Language header at all, the second value carries a quality, and
        ' the third is unknown. Language affects only GETs, since Post always sends zh-CN.
        For Each language As String In {Nothing, "zh-CN;q=0.9", "xx-unknown"}
            browser.Language = language
            Assert.Contains("UserNameInput", browser.GetPage("/secure/logon.aspx"))
            Assert.Contains("menu.aspx", browser.GetPage("/Default.aspx"))
            Assert.Contains("CourseTree", browser.GetPage("/secure/kcgl.aspx"))
        Next
    End Sub

    <Fact>
    Public Sub AWrongPasswordStaysOnTheLogOnPageAndTheMenuIsAVisitors()
        AddUser("kc2", "pw1")
        ' A plain SignIn bypasses SignedIn's check, so the sign-in left is ensured here.
        Site.EnsureSignInLeft()
        Dim browser As New Site()
        browser.SignIn("kc2", "nope")
        Assert.Equal("/secure/logon.aspx", browser.Url)
        Assert.Contains("MismatchLabel", browser.Page)
        Dim menu As String = browser.GetPage("/menu.aspx")
        Assert.Contains("/secure/logon.aspx", menu)
        Assert.DoesNotContain("退出登录", menu)
        ' Without a session, a secure page redirects to the log-on page.
        browser.GetPage("/secure/kcgl.aspx")
        Assert.Equal("/secure/logon.aspx", browser.Url)
    End Sub

    <Fact>
    Public Sub ThePasswordIsChangedAndTheNewOneSignsIn()
        AddUser("pc", "old")
        Dim browser As New Site()
        ' The password is changed without signing in. Success is reported on error.aspx.
        browser.GetPage("/xgmm.aspx")
        browser.Post("/xgmm.aspx", "Txtboxid", "pc", "OldPasswordBox", "old", "NewPasswordBox", "new", "NewPasswordConfirmBox", "new", "SubmitButton", "提交")
        Assert.Equal("/error.aspx", browser.Url)
        Assert.Contains("操作成功", browser.Page)
        Assert.Equal("/Default.aspx", Site.SignedIn("pc", "new").Url)
    End Sub

    <Fact>
    Public Sub SigningOutLeavesAVisitorsMenu()
        AddUser("so", "pw")
        Dim browser As Site = Site.SignedIn("so", "pw")
        ' yhtc.aspx ends the session and redirects home.
        browser.GetPage("/yhtc.aspx")
        Assert.Equal("/Default.aspx", browser.Url)
        Assert.Contains("/secure/logon.aspx", browser.GetPage("/menu.aspx"))
    End Sub

    <Fact>
    Public Sub TheEleventhSignInSinceTheSiteStartedIsRefusedWhileUnregistered()
        AddUser("many", "pw")
        ' Restart sets signIns to 0, so the ten sign-ins below use the limit exactly.
        Site.Restart()
        Dim i As Integer
        For i = 1 To 10
            Assert.Equal("/Default.aspx", Site.SignedIn("many", "pw").Url)
        Next
        Dim browser As New Site()
        ' The eleventh attempt uses a plain Site, because SignedIn would restart the site first.
        browser.SignIn("many", "pw")
        Assert.Equal("/error.aspx", browser.Url)
        Assert.Contains("未注册版本只允许十次登录", browser.Page)
        ' Sets the counter to 10, so the next SignedIn restarts the site before signing in.
        Site.UseUpSignIns()
    End Sub

End Class
