Imports System.Text.RegularExpressions
Imports OpenQA.Selenium
Imports OpenQA.Selenium.Chrome
Imports Xunit

' The question bank: its course tree, the editors of types 0, 1, 2 and 5, search, and bank questions
' added to a paper, through the site as run.sh starts it.
Public Class BankTests

    ''' <summary>
    ''' The kcxx id of the test course. Administrator sets it, and every test calls Administrator
    ''' first.
    ''' </summary>
    Private Shared course As Long

    ''' <summary>
    ''' Recreates the users tkman (bank and paper rights) and tkother (bank rights only), both with
    ''' password "pw", and the course with tkman as its administrator. Returns a browser signed in
    ''' as tkman.
    ''' </summary>
    Private Shared Function Administrator() As Site
        Db.UseBravania()
        ' Stored as the MD5 hash, because GetUserByUid compares the hash of the typed password.
        Dim pw As String = Global.bravania.Common.Security.EncryptPassword("pw", "md5")
        ' Deleting first lets reruns insert the same ids again.
        Db.Execute(Db.Bravania, "DELETE FROM [user] WHERE id IN ('tkman', 'tkother')")
        Db.Execute(Db.Bravania, "INSERT [user] (id, password, dwid, name, tkgl, zjgl) VALUES ('tkman', '" & pw & "', 1, 't', 1, 1)")
        Db.Execute(Db.Bravania, "INSERT [user] (id, password, dwid, name, tkgl) VALUES ('tkother', '" & pw & "', 1, 'o', 1)")
        Db.Execute(Db.Bravania, "DELETE FROM kcxx WHERE dwmc = N'题库课'")
        Db.Execute(Db.Bravania, "INSERT kcxx (dwmc, bdwdm, adm) VALUES (N'题库课', 1, 'tkman')")
        ' The id is read back by name, which the DELETE above keeps unique.
        course = CLng(Db.Scalar(Db.Bravania, "SELECT id FROM kcxx WHERE dwmc = N'题库课'"))
        Return Site.SignedIn("tkman", "pw")
    End Function

    Private Shared Function Serial(ByVal page As String) As String
        ' Reads the id that the editor shows in its readonly serial box after a save. Returns an
        ' empty string when the box is not on the page.
        Return Regex.Match(page, "name=serial class=testno readonly value=(\d+)").Groups(1).Value
    End Function

    Private Shared Function Count(ByVal table As String, ByVal where As String) As Integer
        ' Counts rows of a question table within the test course. where is pasted in as SQL, so "1
        ' = 1" counts the whole course.
        Return CInt(Db.Scalar(Db.Bravania, "SELECT COUNT(*) FROM " & table & " WHERE kemu = " & course & " AND " & where))
    End Function

    <Fact>
    Public Sub TheBankTreeShowsTheAdministratorsCoursesGreen()
        Dim browser As Site = Administrator()
        ' [^>]* lets other attributes follow data-id before the link text.
        Assert.Matches("javascript:dplay\(1\)"" style=""color:green"" data-id=""" & course & """[^>]*>题库课<", browser.GetPage("/secure/tkgl.aspx"))
    End Sub

    <Fact>
    Public Sub EachEditorOpensFromTheTreeAndAddsTheCoursesFirstQuestion()
        Dim browser As Site = Administrator()
        Using chromium As ChromeDriver = browser.Chromium()
            ' Element 0 is the question type, which is also the table suffix (t0, t1, t2, t5). The
            ' rest are field/value pairs for Site.Fill.
            For Each editor As String() In {New String() {"0", "tbnr", "一加一", "tbnra", "2", "tbnrb", "3", "key", "a", "tbmink", "1", "MaxKeyBox", "1"},
                                             New String() {"1", "tbnr", "偶数", "tbnra", "2", "tbnrb", "4", "key", "a,b", "tbmink", "1", "MaxKeyBox", "1"},
                                             New String() {"2", "tbnr", "(北京)是首都", "RuleTypeList1", "1", "NumberBox1", "1", "KeywordBox1", "北平", "tbmink", "1", "MaxScoreBox", "1"},
                                             New String() {"5", "tbnra", "ba", "tbnrb", "pa", "key", "b", "tbmink", "1", "MaxKeyBox", "1"}}
                chromium.Navigate().GoToUrl(Site.Address & "/secure/tkgl.aspx")
                ' The script sets the type select directly, so the course link opens this type's
                ' editor.
                chromium.ExecuteScript("document.getElementById('tx').value = arguments[0]", editor(0))
                chromium.FindElement(By.LinkText("题库课")).Click()
                chromium.SwitchTo().Frame("right")
                ' Finding tbmink confirms the editor form has loaded in the frame before it is
                ' filled.
                chromium.FindElement(By.Name("tbmink"))
                ' Skip(1) drops the type and leaves only the field/value pairs.
                Site.Fill(chromium, editor.Skip(1).ToArray())
                Site.ClickAndWait(chromium.FindElement(By.CssSelector("input[type=submit][value=保存]")))
                ' Exactly one row per table shows that each editor saved one question into its own
                ' table.
                Assert.Equal(1, Count("t" & editor(0), "1 = 1"))
            Next
            ' Reopened as the search's edit link opens it, the fill-in question keeps its rule when only its text changes.
            Dim blank As String = Db.Scalar(Db.Bravania, "SELECT id FROM t2 WHERE kemu = " & course).ToString()
            Dim rule As String = CStr(Db.Scalar(Db.Bravania, "SELECT gz FROM t2 WHERE id = " & blank))
            ' The rule is kept whole so it can be compared after the text-only edit.
            Assert.StartsWith("1&1@", rule)
            chromium.Navigate().GoToUrl(Site.Address & "/secure/tkgl.aspx?kd=" & course & "&td=" & blank & "&tx=2")
            chromium.SwitchTo().Frame("right")
            ' The serial box appears only when the editor holds an existing question.
            chromium.FindElement(By.Name("serial"))
            Site.Fill(chromium, "tbnr", "(上海)不是首都")
            Site.ClickAndWait(chromium.FindElement(By.CssSelector("input[type=submit][value=保存]")))
            Assert.Equal(1, Count("t2", "id = " & blank & " AND timu = N'(上海)不是首都'"))
            ' The stored rule must match, character for character, the one saved before the edit.
            Assert.Equal(rule, CStr(Db.Scalar(Db.Bravania, "SELECT gz FROM t2 WHERE id = " & blank)))
        End Using
        ' A range that is no number is refused with a message.
        For Each editor As String() In {New String() {"stor0", "MaxKeyBox", "SubmitButton"}, New String() {"stor1", "MaxKeyBox", "SubmitButton"},
                                         New String() {"stor2", "MaxScoreBox", "SaveButton"}, New String() {"stor5", "MaxKeyBox", "SubmitButton"}}
            ' Each entry holds the editor page, the name of its range box and the name of its save
            ' button.
            Dim page As String = "/secure/" & editor(0) & ".aspx?kd=" & course
            browser.GetPage(page)
            ' tbmink is empty and the range is "一", so the save is refused with "单科不合法".
            Assert.Contains("单科不合法", browser.Post(page, "Tbmode", "insert", "tbmink", "", editor(1), "一", editor(2), "保存"))
        Next
    End Sub

    <Fact>
    Public Sub TrueFalseQuestionsAreSoughtFromTheTreeAndAddedToThePapersSection()
        Dim browser As Site = Administrator()
        ' Two true/false questions (answers 1 and 0) give the search two results to tick.
        Db.Execute(Db.Bravania, "INSERT t3 (kemu, timu, da, mink, maxk) VALUES (" & course & ", N'水是湿的', 1, 1, 2)")
        Db.Execute(Db.Bravania, "INSERT t3 (kemu, timu, da, mink, maxk) VALUES (" & course & ", N'地球是方的', 0, 1, 2)")
        ' The paper has a single section of class 3, which takes true/false questions.
        Db.Execute(Db.Bravania, "INSERT exam_paper (biaoti, zz, kcid, mink, maxk, sjjg) VALUES (N'判断卷', 'tkman', " & course & ", 1, 2, '<paper><main><theme class=""3"" explation=""判断""/></main></paper>')")
        Dim paper As String = Db.Scalar(Db.Bravania, "SELECT MAX(id) FROM exam_paper").ToString()
        ' paperid names the paper that receives the chosen questions. The assertions below look
        ' for them under this id.
        browser.Cookies("paperid") = paper
        browser.Cookies("adr") = "0"
        Using chromium As ChromeDriver = browser.Chromium()
            chromium.Navigate().GoToUrl(Site.Address & "/secure/tkgl.aspx")
            ' Type option 3 makes the course link search for true/false questions.
            chromium.FindElement(By.CssSelector("#tx option[value='3']")).Click()
            chromium.FindElement(By.LinkText("题库课")).Click()
            chromium.SwitchTo().Frame("right")
            Site.ClickAndWait(chromium.FindElement(By.Id("Btnseek")))
            Assert.Equal("判断题", chromium.FindElement(By.Id("TypeLabel")).Text)
            ' Every result is ticked, so both questions go in.
            For Each box As IWebElement In chromium.FindElements(By.CssSelector("input[type=checkbox]"))
                box.Click()
            Next
            Site.Fill(chromium, "ScoreTextBox", "2")
            Site.ClickAndWait(chromium.FindElement(By.Id("Button1")))
        End Using
        ' Two rows in tt3 and two point="2" entries in sjjg: one per question, each with the score
        ' typed above.
        Assert.Equal(2, CInt(Db.Scalar(Db.Bravania, "SELECT COUNT(*) FROM tt3 WHERE sjid = " & paper)))
        Assert.Equal(2, Regex.Matches(CStr(Db.Scalar(Db.Bravania, "SELECT sjjg FROM exam_paper WHERE id = " & paper)), "point=""2""").Count)
    End Sub

    <Fact>
    Public Sub ASingleChoiceQuestionIsAddedEditedAndDeleted()
        Dim browser As Site = Administrator()
        Dim page As String = "/secure/stor0.aspx?kd=" & course
        browser.GetPage(page)
        ' Options c to f are posted empty. The returned page carries the new id in its serial box.
        Dim id As String = Serial(browser.Post(page, "Tbmode", "insert", "tbnr", "一加一", "tbnra", "2", "tbnrb", "3", "tbnrc", "", "tbnrd", "", "tbnre", "", "tbnrf", "", "key", "a", "tbmink", "1", "MaxKeyBox", "3", "SubmitButton", "保存"))
        Assert.Equal(1, Count("t0", "id = " & id & " AND timu = N'一加一' AND da = 'a'"))
        ' The edit is keyed by serial and changes both the text and the key.
        browser.Post(page, "Tbmode", "edit", "serial", id, "tbnr", "一加二", "tbnra", "2", "tbnrb", "3", "key", "b", "tbmink", "1", "MaxKeyBox", "3", "SubmitButton", "保存")
        Assert.Equal(1, Count("t0", "id = " & id & " AND timu = N'一加二' AND da = 'b'"))
        ' Deleting needs only the serial and the delete button, and the page confirms with "操作成功".
        Assert.Contains("操作成功", browser.Post(page, "serial", id, "Btndel", "删除"))
        Assert.Equal(0, Count("t0", "id = " & id))
    End Sub

    <Fact>
    Public Sub AMultipleChoiceQuestionKeepsAllItsKeyLettersWhenEdited()
        Dim browser As Site = Administrator()
        Dim page As String = "/secure/stor1.aspx?kd=" & course
        browser.GetPage(page)
        ' The key "a,c" is stored without commas as "ac".
        Dim id As String = Serial(browser.Post(page, "Tbmode", "insert", "tbnr", "质数", "tbnra", "2", "tbnrb", "4", "tbnrc", "5", "key", "a,c", "tbmink", "1", "MaxKeyBox", "2", "SubmitButton", "保存"))
        Assert.Equal(1, Count("t1", "id = " & id & " AND da = 'ac'"))
        ' The edit keeps every letter: "a,b,c" becomes "abc".
        browser.Post(page, "Tbmode", "edit", "serial", id, "tbnr", "质数", "tbnra", "2", "tbnrb", "3", "tbnrc", "5", "key", "a,b,c", "tbmink", "1", "MaxKeyBox", "2", "SubmitButton", "保存")
        Assert.Equal(1, Count("t1", "id = " & id & " AND da = 'abc'"))
        browser.Post(page, "serial", id, "Btndel", "删除")
        Assert.Equal(0, Count("t1", "id = " & id))
    End Sub

    <Fact>
    Public Sub AFillInQuestionIsSavedWithItsBlanksAndRulesAndNeedsABlank()
        Dim browser As Site = Administrator()
        Dim page As String = "/secure/stor2.aspx?kd=" & course
        browser.GetPage(page)
        ' The two parenthesised blanks give kuohao 2. Only blank 1 has a rule, and the others have
        ' rule type 0.
        Dim id As String = Serial(browser.Post(page, "Tbmode", "insert", "tbnr", "首都是(北京)，简称(京)", "RuleTypeList1", "1", "NumberBox1", "1", "KeywordBox1", "北平", "RuleTypeList2", "0", "RuleTypeList3", "0", "tbmink", "1", "MaxScoreBox", "2", "SaveButton", "保存"))
        Assert.Equal(2, CInt(Db.Scalar(Db.Bravania, "SELECT kuohao FROM t2 WHERE id = " & id)))
        Assert.StartsWith("1&1@", CStr(Db.Scalar(Db.Bravania, "SELECT gz FROM t2 WHERE id = " & id)))
        browser.Post(page, "Tbmode", "edit", "serial", id, "tbnr", "首都是(北京)", "RuleTypeList1", "0", "RuleTypeList2", "0", "RuleTypeList3", "0", "tbmink", "1", "MaxScoreBox", "2", "SaveButton", "保存")
        ' After the edit the text holds one blank, so kuohao drops to 1.
        Assert.Equal(1, CInt(Db.Scalar(Db.Bravania, "SELECT kuohao FROM t2 WHERE id = " & id)))
        ' Text without parentheses is refused with "题目中没有括号", and the assertion after it checks
        ' nothing was saved.
        Assert.Contains("题目中没有括号", browser.Post(page, "Tbmode", "insert", "tbnr", "没有空", "RuleTypeList1", "0", "RuleTypeList2", "0", "RuleTypeList3", "0", "tbmink", "1", "MaxScoreBox", "2", "SaveButton", "保存"))
        Assert.Equal(0, Count("t2", "timu = N'没有空'"))
        browser.Post(page, "serial", id, "Btndel", "删除")
        Assert.Equal(0, Count("t2", "id = " & id))
    End Sub

    <Fact>
    Public Sub AnOptionsOnlyQuestionIsAddedEditedAndDeleted()
        Dim browser As Site = Administrator()
        Dim page As String = "/secure/stor5.aspx?kd=" & course
        browser.GetPage(page)
        ' This type has no tbnr text, only options a to d and a key.
        Dim id As String = Serial(browser.Post(page, "Tbmode", "insert", "tbnra", "ba", "tbnrb", "pa", "tbnrc", "ma", "tbnrd", "fa", "key", "c", "tbmink", "1", "MaxKeyBox", "1", "SubmitButton", "保存"))
        Assert.Equal(1, Count("t5", "id = " & id & " AND da = 'c'"))
        browser.Post(page, "Tbmode", "edit", "serial", id, "tbnra", "ba", "tbnrb", "pa", "tbnrc", "ma", "tbnrd", "da", "key", "d", "tbmink", "1", "MaxKeyBox", "1", "SubmitButton", "保存")
        ' The edit changes option d to "da" and the key to d, and both must be stored.
        Assert.Equal(1, Count("t5", "id = " & id & " AND d = 'da' AND da = 'd'"))
        browser.Post(page, "serial", id, "Btndel", "删除")
        Assert.Equal(0, Count("t5", "id = " & id))
    End Sub

    <Fact>
    Public Sub OnlyTheCoursesAdministratorSavesOrDeletes()
        ' Called only to reset users and course: tkother has bank rights but is not this course's
        ' administrator.
        Administrator()
        Db.Execute(Db.Bravania, "INSERT t0 (kemu, timu, a, b, da, mink, maxk) VALUES (" & course & ", N'他人', '1', '2', 'a', 1, 1)")
        Dim id As String = Db.Scalar(Db.Bravania, "SELECT id FROM t0 WHERE timu = N'他人'").ToString()
        Dim other As Site = Site.SignedIn("tkother", "pw")
        Dim page As String = "/secure/stor0.aspx?kd=" & course
        other.GetPage(page)
        ' Both the insert and the delete are refused with "无权访问". The counts below confirm nothing
        ' was added and the question remains.
        Assert.Contains("无权访问", other.Post(page, "Tbmode", "insert", "tbnr", "不该有", "tbnra", "1", "tbnrb", "2", "key", "a", "tbmink", "1", "MaxKeyBox", "1", "SubmitButton", "保存"))
        Assert.Contains("无权访问", other.Post(page, "serial", id, "Btndel", "删除"))
        Assert.Equal(0, Count("t0", "timu = N'不该有'"))
        Assert.Equal(1, Count("t0", "id = " & id))
    End Sub

    <Fact>
    Public Sub TheBankIsSearchedPagedAndTheChosenQuestionsAreAddedToThePaper()
        Dim browser As Site = Administrator()
        Dim i As Integer
        ' Sixteen matches are more than the first result page shows, so the last one appears only
        ' after paging.
        For i = 1 To 16
            Db.Execute(Db.Bravania, "INSERT t0 (kemu, timu, a, b, c, d, e, f, da, mink, maxk) VALUES (" & course & ", N'搜索题" & i & "', '1', '2', '', '', '', '', 'a', 1, 2)")
        Next
        Db.Execute(Db.Bravania, "INSERT exam_paper (biaoti, zz, kcid, mink, maxk, sjjg) VALUES (N'搜索卷', 'tkman', " & course & ", 1, 2, '<paper><main><theme class=""0"" explation=""单选""/></main></paper>')")
        Dim paper As String = Db.Scalar(Db.Bravania, "SELECT MAX(id) FROM exam_paper").ToString()
        browser.GetPage("/secure/autogena.aspx?kd=" & course)
        browser.Post("/secure/autogena.aspx?kd=" & course, "kcid", course.ToString(), "Tbgjc", "搜索题", "Ddlnd", "-1", "Btnseek", "查找")
        ' A search posted right after sign-in must end on the error page. The same post succeeds
        ' only after stor0.aspx has been opened.
        Assert.Equal("/error.aspx", browser.Url)
        browser.GetPage("/secure/stor0.aspx?kd=" & course)
        browser.GetPage("/secure/autogena.aspx?kd=" & course)
        Dim found As String = browser.Post("/secure/autogena.aspx?kd=" & course, "kcid", course.ToString(), "Tbgjc", "搜索题", "Ddlnd", "-1", "Btnseek", "查找")
        Assert.Equal("/secure/result.aspx", browser.Url)
        Assert.Contains("单选题", found)
        ' "搜索题1A.1B.2" is title 1 followed directly by its options. The A after the 1 keeps it
        ' from matching the text of 搜索题16.
        Assert.Contains("搜索题1A.1B.2", found)
        Assert.DoesNotContain("搜索题16A", found)
        ' The next page is requested as a postback whose event target is NextPageButton.
        Assert.Contains("搜索题16A", browser.Post("/secure/result.aspx?s=", "__EVENTTARGET", "NextPageButton"))
        ' The first checkbox's value is the bank id of the first question on the page.
        Dim chosen As String = Regex.Match(browser.Page, "name=""Cblseek\$0"" value=""(\d+)""").Groups(1).Value
        browser.Cookies("paperid") = paper
        browser.Cookies("adr") = "0"
        ' A score of 0 must lead to the error page.
        browser.Post("/secure/result.aspx?s=", "Cblseek$0", chosen, "ScoreTextBox", "0", "Button1", "加入试卷")
        Assert.Equal("/error.aspx", browser.Url)
        browser.GetPage("/secure/result.aspx?s=")
        ' The result page is loaded again so the next post starts from a fresh page with its
        ' checkbox value.
        chosen = Regex.Match(browser.Page, "name=""Cblseek\$0"" value=""(\d+)""").Groups(1).Value
        ' Paper questions numbered past 32767, as in a database long in use.
        Db.Execute(Db.Bravania, "SET IDENTITY_INSERT tt0 ON; INSERT tt0 (id, sjid, timu) VALUES (40000, 0, N'占位'); DELETE FROM tt0 WHERE id = 40000")
        browser.Post("/secure/result.aspx?s=", "Cblseek$0", chosen, "ScoreTextBox", "3", "Button1", "加入试卷")
        ' MAX(id) picks the copy just added, whose id is above 40000 after the identity step.
        Dim added As String = Db.Scalar(Db.Bravania, "SELECT MAX(id) FROM tt0 WHERE sjid = " & paper & " AND timu = N'搜索题1'").ToString()
        ' sjjg must hold the full id of the copy, so an id past 32767 has to come through
        ' unchanged.
        Assert.Contains("<test id=""" & added & """ point=""3"" />", CStr(Db.Scalar(Db.Bravania, "SELECT sjjg FROM exam_paper WHERE id = " & paper)))
    End Sub

End Class
