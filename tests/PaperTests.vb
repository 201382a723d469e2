Imports System.Text.RegularExpressions
Imports OpenQA.Selenium
Imports OpenQA.Selenium.Chrome
Imports Xunit

' Papers by hand and from the bank, through the site as run.sh starts it.
Public Class PaperTests

    ''' <summary>
    ''' kcxx id of the course 试卷课. Each call to Author sets it, and tests read it afterwards for
    ''' xjsj.aspx posts and bank rows.
    ''' </summary>
    Private Shared course As Long

    ' Signs in an author and creates a paper through xjsj.aspx; the paper stays open (cookie paperid).
    Private Shared Function Author(ByVal title As String) As Site
        Db.UseBravania()
        Db.Execute(Db.Bravania, "DELETE FROM [user] WHERE id = 'zjman'")
        ' zjman is recreated on each call with a known hashed password and zjgl 1, so every test
        ' signs in as the same author.
        Db.Execute(Db.Bravania, "INSERT [user] (id, password, dwid, name, zjgl) VALUES ('zjman', '" & Global.bravania.Common.Security.EncryptPassword("pw", "md5") & "', 1, 'z', 1)")
        ' The course is inserted only when missing, so repeated runs share one row and one id.
        If CInt(Db.Scalar(Db.Bravania, "SELECT COUNT(*) FROM kcxx WHERE dwmc = N'试卷课'")) = 0 Then Db.Execute(Db.Bravania, "INSERT kcxx (dwmc, bdwdm) VALUES (N'试卷课', 1)")
        course = CLng(Db.Scalar(Db.Bravania, "SELECT id FROM kcxx WHERE dwmc = N'试卷课'"))
        ' Deleting earlier papers of this title keeps xjsj.aspx from refusing the new one with its
        ' duplicate-title message.
        Db.Execute(Db.Bravania, "DELETE FROM exam_paper WHERE biaoti = N'" & title & "'")
        Dim browser As Site = Site.SignedIn("zjman", "pw")
        browser.GetPage("/secure/xjsj.aspx")
        ' sjbt carries the title and tbkc the course id. The site answers with a paperid cookie,
        ' which Site keeps and Structure_ reads.
        browser.Post("/secure/xjsj.aspx", "sjbt", title, "tbkc", course.ToString(), "mink", "1", "maxk", "3", "tj", "提交")
        Return browser
    End Function

    ''' <summary>
    ''' Reads sjjg of the paper named by the paperid cookie. The underscore is there because
    ''' Structure is a Visual Basic keyword.
    ''' </summary>
    Private Shared Function Structure_(ByVal browser As Site) As String
        Return CStr(Db.Scalar(Db.Bravania, "SELECT sjjg FROM exam_paper WHERE id = " & browser.Cookies("paperid")))
    End Function

    ' Adds a section of the type through xjyq.aspx, which opens the section's editor.
    Private Shared Sub AddSection(ByVal browser As Site, ByVal type As String, ByVal requirement As String)
        ' The GET gives Page the view state that the following Post sends back.
        browser.GetPage("/secure/xjyq.aspx?adr=-1")
        ' dtmode is the section type. Send follows the redirect, so Url and PathAndQuery end on
        ' that type's editor.
        browser.Post("/secure/xjyq.aspx?adr=-1", "dtmode", type, "tmyq", requirement, "__EVENTTARGET", "Submit1")
    End Sub

    ' A question written, edited and deleted in a new section of the type; an empty box of the
    ' section's common score (its box and button given in update) changes nothing.
    Private Shared Sub WriteEditDelete(ByVal type As String, ByVal check As String, ByVal written As String, ByVal edited As String, ByVal insert() As String, ByVal edit() As String, Optional ByVal update() As String = Nothing)
        ' A title per type keeps each type's paper apart, since Author deletes only papers of the
        ' same title.
        Dim browser As Site = Author("题型" & type)
        AddSection(browser, type, "第" & type & "类")
        ' Type 0 opens bjsj.aspx and any other type bjsj<type>.aspx; for example, type "4" gives
        ' /secure/bjsj4.aspx.
        Assert.Equal("/secure/bjsj" & If(type = "0", "", type) & ".aspx", browser.Url)
        ' PathAndQuery keeps the query the redirect added, so later posts return to the same
        ' editor.
        Dim editor As String = browser.PathAndQuery
        browser.Post(editor, insert)
        ' After a save, the stid cookie holds the new question's id.
        Dim id As String = browser.Cookies("stid")
        Assert.Contains("<test id=""" & id & """", Structure_(browser))
        ' check names the tt<type> column to compare; for example, multiple choice keys "a,b" are
        ' read back as "ab".
        Assert.Equal(written, Db.Scalar(Db.Bravania, "SELECT " & check & " FROM tt" & type & " WHERE id = " & id).ToString())
        ' The edit is posted without a fresh GET, so it carries the hidden fields of the insert's
        ' response.
        browser.Post(editor, edit)
        Assert.Equal(edited, Db.Scalar(Db.Bravania, "SELECT " & check & " FROM tt" & type & " WHERE id = " & id).ToString())
        If update IsNot Nothing Then
            Dim points As String = Structure_(browser)
            ' Posts the common-score box empty with its button. The reply still shows the button's
            ' text, and the structure must stay as it was.
            Assert.Contains("统一分值", browser.Post(editor, update(0), "", update(1), "统一分值"))
            Assert.Equal(points, Structure_(browser))
        End If
        browser.Post(editor, "Btndel", "删除试题")
        ' Deletion removes both the tt<type> row and the paper's test element.
        Assert.Equal(0, CInt(Db.Scalar(Db.Bravania, "SELECT COUNT(*) FROM tt" & type & " WHERE id = " & id)))
        Assert.DoesNotContain("<test id=""" & id & """", Structure_(browser))
    End Sub

    <Fact>
    Public Sub APaperIsCreatedShownListedExportedAndDeleted()
        Dim browser As Site = Author("期末卷")
        ' Author's post ends, after redirects, on editpaper.htm.
        Assert.Equal("/secure/editpaper.htm", browser.Url)
        Dim paper As String = browser.Cookies("paperid")
        Assert.Equal("<paper><main></main></paper>", Structure_(browser))
        Assert.Contains("xjyq.aspx?adr=-1", browser.GetPage("/secure/paperstru.aspx"))
        Dim list As String = browser.GetPage("/secure/yysj.aspx")
        Assert.Contains(">期末卷<", list)
        ' Finds the DataGrid row whose cell is this paper's id and keeps its control name. The
        ' row's first postback link is that name plus $ctl01, the second plus $ctl02.
        Dim row As String = Regex.Match(list, "<td>" & paper & "</td>.*?__doPostBack\(&#39;(DataGrid1\$ctl\d+)\$", RegexOptions.Singleline).Groups(1).Value
        browser.Post("/secure/yysj.aspx", "__EVENTTARGET", row & "$ctl01")
        Assert.Contains("操作成功", browser.Page)
        ' Reloads yysj.aspx so the second postback carries fresh view state.
        browser.GetPage("/secure/yysj.aspx")
        browser.Post("/secure/yysj.aspx", "__EVENTTARGET", row & "$ctl02")
        Assert.Equal(0, CInt(Db.Scalar(Db.Bravania, "SELECT COUNT(*) FROM exam_paper WHERE id = " & paper)))
        ' Without the paperid cookie, sbjsj.aspx sends the browser back to yysj.aspx.
        browser.Cookies.Remove("paperid")
        browser.GetPage("/secure/sbjsj.aspx?adr=0")
        Assert.Equal("/secure/yysj.aspx", browser.Url)
    End Sub

    <Fact>
    Public Sub ANewPaperNeedsATitleACourseAndATitleOfItsOwn()
        Dim browser As Site = Author("重复卷")
        ' The course name holds a quote, doubled in the SQL literal, to check that the page's
        ' script handles it.
        If CInt(Db.Scalar(Db.Bravania, "SELECT COUNT(*) FROM kcxx WHERE dwmc = N'O''Neil'")) = 0 Then Db.Execute(Db.Bravania, "INSERT kcxx (dwmc, bdwdm) VALUES (N'O''Neil', 1)")
        ' The course is picked by the page's script, so Chromium is used. Clicking the link must
        ' fill kcname with the name and tbkc with the id.
        Using chromium As ChromeDriver = browser.Chromium()
            chromium.Navigate().GoToUrl(Site.Address & "/secure/xjsj.aspx")
            chromium.FindElement(By.LinkText("O'Neil")).Click()
            Assert.Equal("O'Neil", chromium.FindElement(By.Id("kcname")).Text)
            Assert.Equal(Db.Scalar(Db.Bravania, "SELECT id FROM kcxx WHERE dwmc = N'O''Neil'").ToString(), chromium.FindElement(By.Id("tbkc")).GetAttribute("value"))
        End Using
        browser.GetPage("/secure/xjsj.aspx")
        ' Each refusal is posted after a fresh GET: empty title, then empty course, then the title
        ' Author has just created.
        Assert.Contains("请输入试卷标题", browser.Post("/secure/xjsj.aspx", "sjbt", "", "tbkc", course.ToString(), "mink", "1", "maxk", "3", "tj", "提交"))
        browser.GetPage("/secure/xjsj.aspx")
        Assert.Contains("请选择课程", browser.Post("/secure/xjsj.aspx", "sjbt", "无课程", "tbkc", "", "mink", "1", "maxk", "3", "tj", "提交"))
        browser.GetPage("/secure/xjsj.aspx")
        Assert.Contains("试卷已存在", browser.Post("/secure/xjsj.aspx", "sjbt", "重复卷", "tbkc", course.ToString(), "mink", "1", "maxk", "3", "tj", "提交"))
    End Sub

    <Fact>
    Public Sub SingleChoiceQuestionsAreWrittenEditedAndDeleted()
        WriteEditDelete("0", "da", "a", "b",
            {"Tbmode", "insert", "tbnr", "一加一", "tbnra", "2", "tbnrb", "3", "key", "a", "TextBoxfz", "2", "SubmitButton", "保存"},
            {"Tbmode", "edit", "tbnr", "一加一", "tbnra", "3", "tbnrb", "2", "key", "b", "TextBoxfz", "2", "SubmitButton", "保存"},
            {"PointsTextBox", "UpdatePointsButton"})
    End Sub

    <Fact>
    Public Sub MultipleChoiceQuestionsAreWrittenEditedAndDeleted()
        ' The key "a,b" is stored as "ab", and "a,b,c" as "abc".
        WriteEditDelete("1", "da", "ab", "abc",
            {"Tbmode", "insert", "tbnr", "偶数", "tbnra", "2", "tbnrb", "4", "tbnrc", "6", "key", "a,b", "TextBoxfz", "2", "SubmitButton", "保存"},
            {"Tbmode", "edit", "tbnr", "偶数", "tbnra", "2", "tbnrb", "4", "tbnrc", "6", "key", "a,b,c", "TextBoxfz", "2", "SubmitButton", "保存"},
            {"UpdateScoreBox", "UpdateScoreButton"})
    End Sub

    <Fact>
    Public Sub FillInQuestionsAreWrittenEditedAndDeleted()
        ' kuohao counts the bracketed blanks: one after the insert, two after the edit, with
        ' TextBoxfz giving one score per blank as "2,2".
        WriteEditDelete("2", "kuohao", "1", "2",
            {"Tbmode", "insert", "tbnr", "(北京)是首都", "RuleType1List", "0", "RuleType2List", "0", "RuleType3List", "0", "TextBoxfz", "2", "SubmitButton", "保存"},
            {"Tbmode", "edit", "tbnr", "(北京)是(首都)", "RuleType1List", "0", "RuleType2List", "0", "RuleType3List", "0", "TextBoxfz", "2,2", "SubmitButton", "保存"},
            {"PointsBox", "UpdatePointsButton"})
    End Sub

    <Fact>
    Public Sub TrueFalseQuestionsAreWrittenEditedAndDeleted()
        ' The da column reads back as True or False.
        WriteEditDelete("3", "da", "True", "False",
            {"Tbmode", "insert", "tbnr", "地球是圆的", "Ddlselect", "True", "TextBoxfz", "1", "SubmitButton", "保存"},
            {"Tbmode", "edit", "tbnr", "地球是方的", "Ddlselect", "False", "TextBoxfz", "1", "SubmitButton", "保存"},
            {"UpdatePointsBox", "UpdatePointsButton"})
    End Sub

    <Fact>
    Public Sub QuestionAndAnswerQuestionsAreWrittenEditedAndDeleted()
        WriteEditDelete("4", "da", "光合作用", "呼吸作用",
            {"Tbmode", "insert", "tbnr", "植物如何制造养分", "tbnra", "光合作用", "TextBoxfz", "5", "SubmitButton", "保存"},
            {"Tbmode", "edit", "tbnr", "植物如何制造养分", "tbnra", "呼吸作用", "TextBoxfz", "5", "SubmitButton", "保存"},
            {"UpdateScoreTextBox", "UpdateScoreButton"})
    End Sub

    <Fact>
    Public Sub OptionsOnlyQuestionsAreWrittenEditedAndDeleted()
        ' This editor has no tbnr and saves through Bttj, not SubmitButton.
        WriteEditDelete("5", "da", "c", "d",
            {"Tbmode", "insert", "tbnra", "ba", "tbnrb", "pa", "tbnrc", "ma", "tbnrd", "fa", "key", "c", "TextBoxfz", "1", "Bttj", "保存"},
            {"Tbmode", "edit", "tbnra", "ba", "tbnrb", "pa", "tbnrc", "ma", "tbnrd", "fa", "key", "d", "TextBoxfz", "1", "Bttj", "保存"},
            {"Tbfz", "Btnupp"})
    End Sub

    <Fact>
    Public Sub ReadingPassagesAreWrittenEditedAndDeleted()
        ' A passage has no score, so no common-score update is tried.
        WriteEditDelete("8", "nr", "春天来了", "秋天来了",
            {"Tbmode", "insert", "tbnr", "春天来了", "SubmitButton", "保存"},
            {"Tbmode", "edit", "tbnr", "秋天来了", "SubmitButton", "保存"})
    End Sub

    <Fact>
    Public Sub AReopenedQuestionKeepsItsRuleAndKeyWhenOnlyItsScoreIsChanged()
        Dim browser As Site = Author("重开卷")
        AddSection(browser, "2", "填空")
        ' The blank gets rule type 1 with a keyword. gz is kept so the reopened save can be
        ' compared with it.
        browser.Post(browser.PathAndQuery, "Tbmode", "insert", "tbnr", "(北京)是首都", "RuleType1List", "1", "QuestionNumbers1", "1", "Keyword1", "北平", "RuleType2List", "0", "RuleType3List", "0", "TextBoxfz", "2", "SubmitButton", "保存")
        Dim blank As String = browser.Cookies("stid")
        Dim rule As String = CStr(Db.Scalar(Db.Bravania, "SELECT gz FROM tt2 WHERE id = " & blank))
        AddSection(browser, "3", "判断")
        browser.Post(browser.PathAndQuery, "Tbmode", "insert", "tbnr", "地球是方的", "Ddlselect", "False", "TextBoxfz", "1", "SubmitButton", "保存")
        Dim truth As String = browser.Cookies("stid")
        Using chromium As ChromeDriver = browser.Chromium()
            ' Each question is opened the way a user does: from its link in the left frame of
            ' editpaper.htm, whose href begins with the editor path and "&".
            For Each editor As String In {"bjsj2.aspx?t=" & blank, "bjsj3.aspx?t=" & truth}
                chromium.Navigate().GoToUrl(Site.Address & "/secure/editpaper.htm")
                chromium.SwitchTo().Frame("fraLeftFrame").FindElement(By.CssSelector("a[href^='" & editor & "&']")).Click()
                ' Finding pointin waits, under the ten-second implicit wait, until the right frame
                ' shows the question's editor.
                chromium.SwitchTo().DefaultContent().SwitchTo().Frame("fraRightFrame").FindElement(By.Id("pointin"))
                ' Only the score changes, so any other field the reopened page did not restore
                ' would be saved wrongly.
                Site.Fill(chromium, "TextBoxfz", "3")
                Site.ClickAndWait(chromium.FindElement(By.Id("SubmitButton")))
            Next
        End Using
        ' Both questions now carry point 3, while the blank's rule and the false key stay as
        ' written.
        Assert.Equal(2, Regex.Matches(Structure_(browser), "point=""3""").Count)
        Assert.Equal(rule, CStr(Db.Scalar(Db.Bravania, "SELECT gz FROM tt2 WHERE id = " & blank)))
        Assert.False(CBool(Db.Scalar(Db.Bravania, "SELECT da FROM tt3 WHERE id = " & truth)))
    End Sub

    <Fact>
    Public Sub ASectionIsFilledFromTheBankScoredRenamedAndDeleted()
        Dim browser As Site = Author("抽题卷")
        Dim i As Integer
        For i = 1 To 3
            ' Three single-choice bank rows for the author's course, more than the two requested
            ' below.
            Db.Execute(Db.Bravania, "INSERT t0 (kemu, timu, a, b, da, mink, maxk) VALUES (" & course & ", N'库题" & i & "', '1', '2', 'a', 1, 2)")
        Next
        AddSection(browser, "0", "单选")
        Dim editor As String = browser.PathAndQuery
        ' Draws two of the three bank questions at 4 points each. The message reports the count
        ' drawn, and both test elements carry point 4.
        Assert.Contains("成功抽取了2道试题", browser.Post(editor, "QuestionCountBox", "2", "DifficultyDropDown", "0", "TextBoxfz", "4", "Btncreat", "抽题"))
        Assert.Equal(2, Regex.Matches(Structure_(browser), "point=""4""").Count)
        ' Takes the first bjsj.aspx link whose t starts with a digit 1 to 9. The href is
        ' HTML-escaped, so it is decoded before the GET.
        Dim question As String = Regex.Match(browser.GetPage("/secure/paperstru.aspx"), "href=""(bjsj\.aspx\?t=[1-9][^""]*)""").Groups(1).Value
        browser.GetPage("/secure/" & System.Web.HttpUtility.HtmlDecode(question))
        ' One common score sets both drawn questions of the section to 6.
        browser.Post(browser.PathAndQuery, "PointsTextBox", "6", "UpdatePointsButton", "统一分值")
        Assert.Equal(2, Regex.Matches(Structure_(browser), "point=""6""").Count)
        browser.GetPage("/secure/upyq.aspx")
        ' upyq.aspx rewrites the section's explation.
        browser.Post("/secure/upyq.aspx", "Tbtmyq", "新的要求", "SubmitButton", "保存")
        Assert.Contains("explation=""新的要求""", Structure_(browser))
        browser.GetPage(editor)
        ' Deleting the section leaves an empty paper structure.
        browser.Post(editor, "Btndeltheme", "删除本节")
        Assert.Equal("<paper><main></main></paper>", Structure_(browser))
        ' The bank holds no essay and no reading passage of the course.
        AddSection(browser, "4", "问答")
        ' Each editor names its count box differently, and the passage editor takes no score.
        Assert.Contains("成功抽取了0道试题", browser.Post(browser.PathAndQuery, "CountTextBox", "2", "TextBoxfz", "5", "Btncreat", "抽题"))
        AddSection(browser, "8", "阅读")
        Assert.Contains("成功抽取了0道试题", browser.Post(browser.PathAndQuery, "QuestionCountBox", "2", "Btncreat", "抽题"))
    End Sub

    <Fact>
    Public Sub AQuestionNeedsItsTextAndANonZeroScore()
        Dim browser As Site = Author("错误卷")
        AddSection(browser, "0", "单选")
        Dim editor As String = browser.PathAndQuery
        ' An empty text is refused. The GET then restores the editor's form before the next
        ' attempt.
        Assert.Contains("请输入试题内容", browser.Post(editor, "Tbmode", "insert", "tbnr", "", "tbnra", "1", "tbnrb", "2", "key", "a", "TextBoxfz", "2", "SubmitButton", "保存"))
        browser.GetPage(editor)
        Assert.Contains("分值不能为0", browser.Post(editor, "Tbmode", "insert", "tbnr", "题", "tbnra", "1", "tbnrb", "2", "key", "a", "TextBoxfz", "0", "SubmitButton", "保存"))
        ' The section exists but holds no test, so neither refused question reached the paper.
        Assert.Equal("<paper><main><theme class=""0"" explation=""单选"" /></main></paper>", Structure_(browser))
        AddSection(browser, "2", "填空")
        ' An empty middle entry in "2,,2" counts as a zero score for that blank.
        Assert.Contains("分值不能为0", browser.Post(browser.PathAndQuery, "Tbmode", "insert", "tbnr", "(北京)是(首都)", "RuleType1List", "0", "RuleType2List", "0", "RuleType3List", "0", "TextBoxfz", "2,,2", "SubmitButton", "保存"))
    End Sub

End Class
