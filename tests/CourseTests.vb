Imports System.Text
Imports System.Text.RegularExpressions
Imports Xunit

' Courses and course media, through the site as run.sh starts it.
Public Class CourseTests

    ''' <summary>
    ''' Returns a browser signed in as kcman, which has the kcgl right. It also recreates plain
    ''' without that right, storing "pw" as its MD5 hash, as the site checks it. The root course row
    ''' with id 1 is created if missing, because courses added at tree node "0" are stored under it.
    ''' </summary>
    Private Shared Function Manager() As Site
        Db.UseBravania()
        Db.Execute(Db.Bravania, "DELETE FROM [user] WHERE id IN ('kcman', 'plain')")
        Db.Execute(Db.Bravania, "INSERT [user] (id, password, dwid, name, kcgl) VALUES ('kcman', '" & Global.bravania.Common.Security.EncryptPassword("pw", "md5") & "', 1, 'k', 1)")
        Db.Execute(Db.Bravania, "INSERT [user] (id, password, dwid, name) VALUES ('plain', '" & Global.bravania.Common.Security.EncryptPassword("pw", "md5") & "', 1, 'p')")
        If CInt(Db.Scalar(Db.Bravania, "SELECT COUNT(*) FROM kcxx WHERE id = 1")) = 0 Then Db.Execute(Db.Bravania, "INSERT kcxx (id, dwmc, bdwdm) VALUES (1, N'科目信息', 0)")
        Return Site.SignedIn("kcman", "pw")
    End Function

    ' The tree index ("0.1") of the node showing the text.
    Friend Shared Function NodeIndex(ByVal page As String, ByVal text As String) As String
        ' Captures the data-index of the anchor whose text is exactly the given name, optionally
        ' followed by " adm:" and an administrator id. The name is regex-escaped so it matches
        ' literally. When no such node is on the page, the result is an empty string.
        Return Regex.Match(page, "data-index=""([0-9.]+)""[^>]*>" & Regex.Escape(text) & "( adm:[^<]*)?</a>").Groups(1).Value
    End Function

    Private Shared Function CourseId(ByVal name As String) As Object
        ' ExecuteScalar gives Nothing when no course has the name, which the Null assertions rely
        ' on.
        Return Db.Scalar(Db.Bravania, "SELECT id FROM kcxx WHERE dwmc = N'" & name & "'")
    End Function

    <Fact>
    Public Sub ACourseIsAddedRenamedGivenAnAdministratorAndDeleted()
        Dim browser As Site = Manager()
        Db.Execute(Db.Bravania, "DELETE FROM kcxx WHERE dwmc IN (N'物理', N'化学')")
        Dim page As String = browser.GetPage("/secure/kcgl.aspx")
        ' Posting tree index "0" with AddButton adds the name under the root node, so the new row
        ' gets bdwdm 1.
        page = browser.Post("/secure/kcgl.aspx", "CourseTree", "0", "TBcr", "物理", "__EVENTTARGET", "AddButton")
        Assert.Equal(1L, Db.Scalar(Db.Bravania, "SELECT bdwdm FROM kcxx WHERE dwmc = N'物理'"))
        ' Each index is read from the page returned by the previous post, because every change
        ' redraws the tree.
        page = browser.Post("/secure/kcgl.aspx", "CourseTree", NodeIndex(page, "物理"), "TBcr", "化学", "__EVENTTARGET", "RenameButton")
        Assert.NotNull(CourseId("化学"))
        ' Assigning an administrator appends " adm:kcman" to the node text. This is why NodeIndex
        ' accepts that suffix.
        page = browser.Post("/secure/kcgl.aspx", "CourseTree", NodeIndex(page, "化学"), "TBcr", "kcman", "__EVENTTARGET", "AdminButton")
        Assert.Contains("化学 adm:kcman", page)
        page = browser.Post("/secure/kcgl.aspx", "CourseTree", NodeIndex(page, "化学"), "__EVENTTARGET", "btndel")
        Assert.Null(CourseId("化学"))
    End Sub

    <Fact>
    Public Sub TheCoursePagesRefuseMistakes()
        Dim browser As Site = Manager()
        Db.Execute(Db.Bravania, "DELETE FROM kcxx WHERE dwmc IN (N'生物', N'植物')")
        Db.Execute(Db.Bravania, "INSERT kcxx (dwmc, bdwdm) VALUES (N'生物', 1)")
        ' 植物 is stored as a child of 生物, so deleting 生物 must be refused while it has a child.
        Db.Execute(Db.Bravania, "INSERT kcxx (dwmc, bdwdm) SELECT N'植物', id FROM kcxx WHERE dwmc = N'生物'")
        Dim page As String = browser.GetPage("/secure/kcgl.aspx")
        ' An administrator id with no user row is answered with the not-found message on the same
        ' page.
        Assert.Contains("用户不存在", browser.Post("/secure/kcgl.aspx", "CourseTree", NodeIndex(page, "生物"), "TBcr", "nobody", "__EVENTTARGET", "AdminButton"))
        page = browser.GetPage("/secure/kcgl.aspx")
        browser.Post("/secure/kcgl.aspx", "CourseTree", NodeIndex(page, "生物"), "__EVENTTARGET", "btndel")
        ' The refused delete ends on the error page, and the course row is still present
        ' afterwards.
        Assert.Equal("/error.aspx", browser.Url)
        Assert.Contains("不能删除", browser.Page)
        Assert.NotNull(CourseId("生物"))
        ' plain lacks kcgl, so the management page sends it to /Default.aspx instead of showing
        ' the tree.
        Dim plain As Site = Site.SignedIn("plain", "pw")
        plain.GetPage("/secure/kcgl.aspx")
        Assert.Equal("/Default.aspx", plain.Url)
    End Sub

    <Fact>
    Public Sub TheCourseTreesLeadToTheMediaAndPracticeOfACourse()
        Dim browser As Site = Manager()
        Db.Execute(Db.Bravania, "DELETE FROM kcxx WHERE dwmc = N'地理'")
        Db.Execute(Db.Bravania, "INSERT kcxx (dwmc, bdwdm) VALUES (N'地理', 1)")
        Dim id As String = CourseId("地理").ToString()
        ' All three tree pages must show the course. lj.aspx links its media page into the right
        ' frame, CourseTreePage2 calls display with the id in HTML-encoded quotes, and subjectTree
        ' shows the name.
        Assert.Contains("href=""secure/mt.aspx?id=" & id & """ target=""right""", browser.GetPage("/lj.aspx"))
        Assert.Contains("javascript:display(&#39;" & id & "&#39;)", browser.GetPage("/secure/CourseTreePage2.aspx"))
        Assert.Contains(">地理</a>", browser.GetPage("/secure/subjectTree.aspx"))
    End Sub

    <Fact>
    Public Sub AFileIsUploadedIntoItsKindAndListedAndMistakesAreRefused()
        Dim browser As Site = Manager()
        ' Uploads for course 77 go under examroot/medium/77 in the web source tree, with one
        ' subfolder per kind. The folder is removed first so that an earlier run's file cannot
        ' satisfy the existence check.
        Dim folder As String = IO.Path.Combine(Db.Root, "005_bravaniaWeb", "src", "examroot", "medium", "77")
        If IO.Directory.Exists(folder) Then IO.Directory.Delete(folder, True)
        Dim gif() As Byte = Convert.FromBase64String("R0lGODlhAQABAIAAAP///wAAACH5BAEAAAAALAAAAAABAAEAAAICRAEAOw==")
        browser.GetPage("/secure/mt.aspx?id=77")
        ' The client path includes a drive and backslashes, yet the file is stored under the 图片
        ' folder as dot.gif.
        Assert.Contains("javascript:cobylink(Form1.upload1)", browser.Upload("/secure/mt.aspx?id=77", "Fpath", "c:\pics\dot.gif", gif, "FileNameBox", "dot", "Button1", "上传"))
        Assert.True(IO.File.Exists(IO.Path.Combine(folder, "图片", "dot.gif")))
        ' Posting ImageButton with the kind lists that folder's files as links under
        ' /examroot/medium/77.
        Dim list As String = browser.Post("/secure/mt.aspx?id=77", "ImageButton", "图片")
        Assert.Contains("href =/examroot/medium/77/图片/dot.gif>dot.gif</a>", list)
        ' Uploading the same name again is refused with the already-exists message.
        Assert.Contains("文件已存在", browser.Upload("/secure/mt.aspx?id=77", "Fpath", "dot.gif", gif, "FileNameBox", "dot", "Button1", "上传"))
        ' An empty upload with no file name is refused with the wrong-type message.
        Assert.Contains("文件类型不正确", browser.Upload("/secure/mt.aspx?id=77", "Fpath", "", New Byte() {}, "FileNameBox", "none", "Button1", "上传"))
    End Sub

End Class
