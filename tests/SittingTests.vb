Imports System.Text.RegularExpressions
Imports System.Xml
Imports System.Xml.Xsl
Imports OpenQA.Selenium
Imports OpenQA.Selenium.Chrome
Imports Xunit

' Sitting an exam, handing it in, and random exams, through the site as run.sh starts it.
Public Class SittingTests

    ''' <summary>
    ''' Each test that signs the candidate in again calls this afresh and then sets the examid
    ''' cookie on the returned Site itself.
    ''' </summary>
    Private Shared Function Candidate() As Site
        Dim browser As Site = Site.SignedIn("stu1", "pw")
        Return browser
    End Function

    <Fact>
    Public Sub ACandidateSitsAnExamSavesADraftAndHandsIn()
        ' The argument 3 equals the number of sign-ins this test makes: the manager once and stu1
        ' twice.
        Site.EnsureSignInLeft(3)
        Dim manager As Site = ExamTests.Manager()
        ' The highest ids in tt0, tt1 and tt3 name the questions answered below, as the fields
        ' a<id>, b<id> and d<id>.
        Dim one As String = Db.Scalar(Db.Bravania, "SELECT MAX(id) FROM tt0").ToString()
        Dim many As String = Db.Scalar(Db.Bravania, "SELECT MAX(id) FROM tt1").ToString()
        Dim wrong As String = Db.Scalar(Db.Bravania, "SELECT MAX(id) FROM tt3").ToString()
        ExamTests.Schedule(manager, "S1")
        ' Setting kksj in the past opens the exam; the S2 test shows that jxks.aspx answers 考试时间未到
        ' until this update is made.
        Db.Execute(Db.Bravania, "UPDATE exam SET kksj = '2000-01-01 08:00' WHERE dh = 'S1'")

        Dim browser As Site = Candidate()
        Dim list As String = browser.GetPage("/secure/cjks.aspx")
        ' Finds the 开始考试 postback target in the grid row whose next cell is S1; &#39; is the
        ' page's HTML-encoded apostrophe. With no match, Groups(1).Value is an empty string.
        Dim start As String = Regex.Match(list, "__doPostBack\(&#39;(DataGrid1\$ctl\d+\$ctl\d+)&#39;,&#39;&#39;\)"">开始考试</a></td><td>S1<").Groups(1).Value
        Dim xml As String = browser.Post("/secure/cjks.aspx", "__EVENTTARGET", start)
        Assert.Equal("/secure/jxks.aspx", browser.Url)
        Assert.Contains("exam.start('abcdef')", xml)
        ' Once the sitting has started, countdown.aspx answers with an EndTime element.
        Assert.Contains("<EndTime>", browser.GetPage("/secure/countdown.aspx"))
        ' The hidden _keyp value is the paper's key path, with backslashes as in stukey\1; it is
        ' sent back with every save and hand-in.
        Dim keypath As String = Regex.Match(xml, "name=""_keyp"" value=""([^""]*)""").Groups(1).Value

        ' op=sv keeps the browser on jxks.aspx and writes stu1.xml into the folder named by the
        ' key path, with backslashes turned into slashes under ExamTests.Folder.
        browser.Post("/secure/submit.aspx?op=sv", "_keyp", keypath, "a" & one, Encoded("b"))
        Assert.Equal("/secure/jxks.aspx", browser.Url)
        Assert.True(IO.File.Exists(ExamTests.Folder & keypath.Replace("\", "/") & "/stu1.xml"))

        ' The single-choice and multiple-choice answers are right (5 + 3 points), the true/false one wrong.
        browser.Post("/secure/submit.aspx?op=sm", "_keyp", keypath, "a" & one, Encoded("a"), "b" & many, Encoded("ac"), "d" & wrong, Encoded("False"))
        ' 5 points for the single-choice answer plus 3 for the multiple-choice one gives 8; the
        ' false true/false answer adds nothing.
        Assert.Equal(8.0F, CSng(Db.Scalar(Db.Bravania, "SELECT cj FROM chengji WHERE examid = 'S1' AND ksid = 'stu1'")))
        ' The hand-in reports the objective score to the browser through the error cookie.
        Assert.Equal("您的客观题成绩是8分", browser.Cookies("error"))
        ' Signed in again, the browser still holds the exam's cookie; a second hand-in is refused.
        browser = Candidate()
        browser.Cookies("examid") = "S1"
        ' jxks.aspx is opened first, as a candidate would before handing in.
        browser.GetPage("/secure/jxks.aspx")
        browser.Post("/secure/submit.aspx?op=sm", "_keyp", keypath, "a" & one, Encoded("a"), "b" & many, Encoded("ac"), "d" & wrong, Encoded("True"))
        Assert.Contains("暂存成绩出错", browser.Cookies("error"))
        Assert.Equal(8.0F, CSng(Db.Scalar(Db.Bravania, "SELECT cj FROM chengji WHERE examid = 'S1' AND ksid = 'stu1'")))
    End Sub

    <Fact>
    Public Sub TheExamStylesheetTurnsThePaperIntoTheAnswerForm()
        Dim paper As New XmlDocument()
        ' Three themes, of class 0, 1 and 2, hold tests 7, 8 and 9; contentc of test 7 is empty,
        ' and the blank of test 9 is escaped inside its content.
        paper.LoadXml("<paper><title>T</title><keypath>stukey\1</keypath><main><theme class=""0"" explation=""单选""><test id=""7"" point=""5""><describe><content>一加一</content><contenta>2</contenta><contentb>3</contentb><contentc></contentc></describe></test></theme>" &
                      "<theme class=""1"" explation=""多选""><test id=""8"" point=""2""><describe><content>偶数</content><contenta>2</contenta><contentb>4</contentb></describe></test></theme>" &
                      "<theme class=""2"" explation=""填空""><test id=""9"" point=""1""><describe><content>(&lt;input name='c9_1' class='sjtk' type='text' /&gt;)是首都</content></describe></test></theme></main></paper>")
        Dim transform As New XslCompiledTransform()
        transform.Load(IO.Path.Combine(Db.Root, "005_bravaniaWeb", "src", "examroot", "css", "4.xsl"))
        Dim html As New IO.StringWriter()
        ' No stylesheet arguments are passed; the HTML is written into the StringWriter.
        transform.Transform(paper, Nothing, html)
        Dim form As String = html.ToString()
        Assert.Contains("name=""_keyp"" value=""stukey\1""", form)
        Assert.Contains("name=""a7"" value=""a""", form)
        Assert.DoesNotContain("value=""c""", form)
        ' Multiple-choice test 8 gets a field named b8 with the class letters.
        Assert.Contains("name=""b8"" class=""letters""", form)
        Assert.Contains("name='c9_1'", form)
        Assert.Contains("exam.start('abcdef')", form)
    End Sub

    <Fact>
    Public Sub ARandomExamIsPlannedAndEachCandidateSitsTheirOwnPaper()
        Dim manager As Site = ExamTests.Manager()
        ' One t0 question in kemu 31, with answer b and mink and maxk of 1 and 2, which the plan
        ' below bounds exactly.
        Db.Execute(Db.Bravania, "INSERT t0 (kemu, timu, a, b, da, mink, maxk) VALUES (31, N'随机题', '1', '2', 'b', 1, 2)")
        ' Clearing R1's exam row, scores and plan file lets the later file check prove that this
        ' run wrote the plan.
        Db.Execute(Db.Bravania, "DELETE FROM exam WHERE dh = 'R1'")
        Db.Execute(Db.Bravania, "DELETE FROM chengji WHERE examid = 'R1'")
        If IO.File.Exists(ExamTests.Folder & ".R1/R1.ran") Then IO.File.Delete(ExamTests.Folder & ".R1/R1.ran")
        ' Planned in the browser: the page's script turns the chosen kinds into the plan.
        Using chromium As ChromeDriver = manager.Chromium()
            ' The plan is made in Chrome, because ranks.aspx builds it with the page's script.
            chromium.Navigate().GoToUrl(Site.Address & "/secure/ranks.aspx")
            chromium.FindElement(By.Name("use")).Click()
            chromium.FindElement(By.Id("subject")).SendKeys("31")
            Site.Fill(chromium, "examid", "R1", "mink", "1", "maxk", "2", "total", "1", "source", "3", "TextBoxkssj", "30")
            Site.ClickAndWait(chromium.FindElement(By.Id("btnsave")))
        End Using
        ' The plan is stored as R1.ran in the folder .R1 under ExamTests.Folder.
        Assert.True(IO.File.Exists(ExamTests.Folder & ".R1/R1.ran"))
        Db.Execute(Db.Bravania, "UPDATE exam SET kksj = '2000-01-01 08:00' WHERE dh = 'R1'")

        Dim browser As Site = Candidate()
        browser.Cookies("examid") = "R1"
        Dim xml As String = browser.GetPage("/secure/jxks.aspx")
        Assert.Contains("exam.start('abcdef')", xml)
        ' The random paper has one question; its id is taken from the first field named a followed
        ' by digits.
        Dim question As String = Regex.Match(xml, "name=""a(\d+)""").Groups(1).Value
        ' Answer b matches da of the inserted row. The expected 3 points is the same value typed
        ' into the plan's source field.
        browser.Post("/secure/submit.aspx?op=sm", "a" & question, Encoded("b"))
        Assert.Equal(3.0F, CSng(Db.Scalar(Db.Bravania, "SELECT cj FROM chengji WHERE examid = 'R1' AND ksid = 'stu1'")))
    End Sub

    <Fact>
    Public Sub ARandomPracticePaperIsMadeForACourse()
        Dim browser As Site = ExamTests.Manager()
        Db.Execute(Db.Bravania, "INSERT t0 (kemu, timu, a, b, da, mink, maxk) VALUES (32, N'练习题', '1', '2', 'a', 1, 2)")
        ' The form is fetched before each post, so that the post is a postback of that page.
        browser.GetPage("/secure/random.aspx?id=32")
        Dim xml As String = browser.Post("/secure/random.aspx?id=32", "mode", "0", "Ddlnd0", "-1", "mink0", "1", "maxk0", "2", "total0", "1", "source0", "2", "Button1", "生成练习")
        ' The practice paper comes back as XML that names r4.xsl and holds the inserted question.
        Assert.Contains("r4.xsl", xml)
        Assert.Contains("练习题", xml)
        browser.GetPage("/secure/random.aspx?id=32")
        ' A post with only the button and none of the plan's fields lands on error.aspx with
        ' 数据不完整.
        browser.Post("/secure/random.aspx?id=32", "Button1", "生成练习")
        Assert.Equal("/error.aspx", browser.Url)
        Assert.Contains("数据不完整", browser.Page)
    End Sub

    <Fact>
    Public Sub OnlyASittingRunsTheExamClockAndHandsIn()
        ' 3 sign-ins again: the manager, then stu1 before and after the hand-in.
        Site.EnsureSignInLeft(3)
        Dim manager As Site = ExamTests.Manager()
        ExamTests.Schedule(manager, "期中3")
        Db.Execute(Db.Bravania, "UPDATE exam SET kksj = '2000-01-01 08:00' WHERE dh = N'期中3'")
        ' Gives kemu 32 a question, so the practice paper opened below has something to show.
        Db.Execute(Db.Bravania, "INSERT t0 (kemu, timu, a, b, da, mink, maxk) VALUES (32, N'练习题', '1', '2', 'a', 1, 2)")
        Dim browser As Site = Candidate()
        browser.Cookies("examid") = "期中3"
        ' The score of an exam handed in earlier, which a save must not take for a refusal.
        browser.Cookies("error") = "8"
        ' Counts the page's resource-timing entries whose URL contains countdown.aspx, meaning the
        ' requests the page made for the exam clock.
        Dim countdowns As String = "return performance.getEntriesByType('resource').filter(function (e) { return e.name.indexOf('countdown.aspx') >= 0; }).length"
        Using chromium As ChromeDriver = browser.Chromium()
            ' A random practice, opened while the browser still holds the exam's cookie.
            chromium.Navigate().GoToUrl(Site.Address & "/secure/random.aspx?id=32")
            Site.Fill(chromium, "kind", "0", "mink0", "1", "maxk0", "2", "total0", "1", "source0", "2")
            Site.ClickAndWait(chromium.FindElement(By.Id("Button1")))
            Assert.Contains("练习题", chromium.FindElement(By.TagName("body")).Text)
            ' ExecuteScript returns a JavaScript number as Long, hence 0L. The practice page has
            ' neither the #remaining clock nor any button input.
            Assert.Equal(0L, chromium.ExecuteScript("return document.querySelectorAll('#remaining, input[type=button]').length"))
            Assert.Equal(0L, chromium.ExecuteScript(countdowns))
            ' The exam's own sitting keeps its clock and its buttons.
            chromium.Navigate().GoToUrl(Site.Address & "/secure/jxks.aspx")
            ' FindElement throws when nothing matches, so this line alone requires the 交卷 button
            ' to be present.
            chromium.FindElement(By.CssSelector("input[value=交卷]"))
            Dim until As DateTime = DateTime.Now.AddSeconds(10)
            ' Polls every 100 ms, for at most 10 seconds, until the page's script fills
            ' #remaining.
            Do While chromium.FindElement(By.Id("remaining")).Text = "" AndAlso DateTime.Now < until
                Threading.Thread.Sleep(100)
            Loop
            Assert.Contains("分", chromium.FindElement(By.Id("remaining")).Text)
            ' 保存 keeps the page and its answers, and writes the draft into the exam's own folder.
            Dim draft As String = ExamTests.Folder & chromium.FindElement(By.Name("_keyp")).GetAttribute("value").Replace("\", "/") & "/stu1.xml"
            ' File.Delete does nothing if the file is absent. Deleting here means whatever is read
            ' below can only come from this save.
            IO.File.Delete(draft)
            Dim answer As IWebElement = chromium.FindElement(By.CssSelector("input[type=radio][value=a]"))
            answer.Click()
            chromium.FindElement(By.CssSelector("input[value=保存]")).Click()
            until = DateTime.Now.AddSeconds(10)
            Dim saved As String = ""
            Do While Not saved.EndsWith("</KeyList>") AndAlso DateTime.Now < until
                Threading.Thread.Sleep(100)
                If IO.File.Exists(draft) Then saved = IO.File.ReadAllText(draft)
            Loop
            ' The radio is still selected, so the save did not reload the page with its answers
            ' cleared.
            Assert.True(answer.Selected)
            Assert.Contains(">" & Encoded("a") & "</StuKey>", saved)
            Site.ClickAndWait(chromium.FindElement(By.CssSelector("input[value=交卷]")))
        End Using
        ' Signed in again after the hand-in, 保存 is refused and error.aspx says why.
        browser = Candidate()
        browser.Cookies("examid") = "期中3"
        Using chromium As ChromeDriver = browser.Chromium()
            chromium.Navigate().GoToUrl(Site.Address & "/secure/jxks.aspx")
            ' After the hand-in, the page that 保存 leads to reports 暂存成绩出错.
            Site.ClickAndWait(chromium.FindElement(By.CssSelector("input[value=保存]")))
            Assert.Contains("暂存成绩出错", chromium.FindElement(By.TagName("body")).Text)
        End Using
    End Sub

    <Fact>
    Public Sub ExamsThatAreNotOpenOrHaveNoPaperAreRefusedAndArchivesReviewed()
        Dim manager As Site = ExamTests.Manager()
        ExamTests.Schedule(manager, "S2")
        Dim browser As Site = Candidate()
        browser.Cookies("examid") = "S2"
        ' Before kksj is moved into the past, jxks.aspx answers 考试时间未到.
        Assert.Contains("考试时间未到", browser.GetPage("/secure/jxks.aspx"))
        Db.Execute(Db.Bravania, "UPDATE exam SET kksj = '2000-01-01 08:00' WHERE dh = 'S2'")
        ' Without its paper file S2.xml, the open exam answers 试卷文件找不到.
        IO.File.Delete(ExamTests.Folder & "S2.xml")
        Assert.Contains("试卷文件找不到", browser.GetPage("/secure/jxks.aspx"))
        ' Before path is set, paperpath.aspx answers 无权查看; after it is set, the browser is sent to
        ' the matching file under /exercise.
        Assert.Contains("无权查看", browser.GetPage("/secure/paperpath.aspx?ei=S2"))
        Db.Execute(Db.Bravania, "UPDATE exam SET path = '32\2026\S2_ksman20261' WHERE dh = 'S2'")
        browser.GetPage("/secure/paperpath.aspx?ei=S2")
        ' The URL is unescaped and its backslashes turned into slashes, so the path stored with
        ' backslashes compares as a plain URL.
        Assert.Equal("/exercise/32/2026/S2_ksman20261.xml", Uri.UnescapeDataString(browser.Url).Replace("\", "/"))
    End Sub

End Class
