Imports System.Text.RegularExpressions
Imports Xunit

' Scheduling and managing exams, through the site as run.sh starts it.
Public Class ExamTests

    ''' <summary>
    ''' Scheduling writes each exam's files here, named by its code: the paper as .xml and the key
    ''' as .kml. Key paths read from a paper are also resolved against this folder.
    ''' </summary>
    Public Const Folder As String = "/tmp/bravania/exam_paper/"
    ''' <summary>
    ''' Id of the paper made by the latest Manager call. It is shared so that Schedule and the tests
    ''' can find that paper's row in the apks.aspx grid.
    ''' </summary>
    Private Shared paper As String

    ' An exam manager of unit 301 with two candidates, and a paper of a single-choice (5 points, key a), a
    ' multiple-choice (3 points, key ac) and a true/false question (2 points, key True); a candidate can
    ' sign in after the manager without a restart.
    Public Shared Function Manager() As Site
        Site.EnsureSignInLeft(2)
        Db.UseBravania()
        Dim pw As String = Global.bravania.Common.Security.EncryptPassword("pw", "md5")
        ' Unit 301 is recreated at the top level (bdwdm 0), so every candidate and unit below it
        ' starts from a known state.
        Db.Execute(Db.Bravania, "DELETE FROM dw WHERE id = 301")
        Db.Execute(Db.Bravania, "INSERT dw (id, dwmc, bdwdm) VALUES (301, N'考试中心', 0)")
        Db.Execute(Db.Bravania, "DELETE FROM [user] WHERE id IN ('ksman', 'stu1', 'stu2')")
        Db.Execute(Db.Bravania, "INSERT [user] (id, password, dwid, name, ksgl, zjgl) VALUES ('ksman', '" & pw & "', 301, 'k', 1, 1)")
        Db.Execute(Db.Bravania, "INSERT [user] (id, password, dwid, name, cjks) VALUES ('stu1', '" & pw & "', 301, N'甲', 1)")
        Db.Execute(Db.Bravania, "INSERT [user] (id, password, dwid, name, cjks) VALUES ('stu2', '" & pw & "', 301, N'乙', 1)")
        ' The paper is inserted with an empty structure first, because its id is needed by the
        ' question rows and its structure needs their ids. The tick count keeps the title unique
        ' on every call.
        Db.Execute(Db.Bravania, "INSERT exam_paper (biaoti, zz, kcid, mink, maxk, sjjg) VALUES (N'考卷" & DateTime.Now.Ticks & "', 'ksman', 1, 1, 2, '<paper><main></main></paper>')")
        ' Taken as the highest id right after the insert, i.e. the row just added.
        paper = Db.Scalar(Db.Bravania, "SELECT MAX(id) FROM exam_paper").ToString()
        ' The digit of each question table matches the theme class used below: tt0 single choice
        ' keyed a, tt1 multiple choice keyed ac, tt3 true/false stored as 1.
        Db.Execute(Db.Bravania, "INSERT tt0 (sjid, timu, a, b, c, d, e, f, da) VALUES (" & paper & ", N'一加一', '2', '3', '', '', '', '', 'a')")
        Db.Execute(Db.Bravania, "INSERT tt1 (sjid, timu, a, b, c, d, e, f, da) VALUES (" & paper & ", N'偶数', '2', '3', '4', '', '', '', 'ac')")
        Db.Execute(Db.Bravania, "INSERT tt3 (sjid, timu, da) VALUES (" & paper & ", N'水是湿的', 1)")
        Dim sjjg As String = "<paper><main>"
        For Each question As String() In {New String() {"0", "单选", "5"}, New String() {"1", "多选", "3"}, New String() {"3", "判断", "2"}}
            ' For each question, the theme class is its table digit and the test id is that
            ' table's highest id, i.e. the row just inserted. For example, {"0", "单选", "5"} yields
            ' a class-0 theme whose single test is worth 5 points.
            sjjg &= "<theme class=""" & question(0) & """ explation=""" & question(1) & """><test id=""" & Db.Scalar(Db.Bravania, "SELECT MAX(id) FROM tt" & question(0)).ToString() & """ point=""" & question(2) & """ /></theme>"
        Next
        ' Written as an N'' literal so that the Chinese explation texts survive in the stored XML.
        Db.Execute(Db.Bravania, "UPDATE exam_paper SET sjjg = N'" & sjjg & "</main></paper>' WHERE id = " & paper)
        Return Site.SignedIn("ksman", "pw")
    End Function

    ' Schedules an exam of the paper through apks.aspx.
    Public Shared Sub Schedule(ByVal browser As Site, ByVal code As String)
        ' Rows left by an earlier run with the same code are removed from exam and chengji first.
        ' Otherwise scheduling would meet the code-exists message.
        Db.Execute(Db.Bravania, "DELETE FROM exam WHERE dh = '" & code & "'")
        Db.Execute(Db.Bravania, "DELETE FROM chengji WHERE examid = '" & code & "'")
        Dim list As String = browser.GetPage("/secure/apks.aspx")
        ' Finds the paper's row by its id cell and takes the first DataGrid1 postback target after
        ' it, which selects that paper. Singleline lets .*? cross line breaks, and laziness picks
        ' the nearest link.
        Dim row As String = Regex.Match(list, "<td>" & paper & "</td>.*?__doPostBack\(&#39;(DataGrid1\$ctl\d+\$ctl\d+)", RegexOptions.Singleline).Groups(1).Value
        ' The paper must be selected before the form is posted. Without it, the page answers with
        ' the choose-a-paper message, as the refusal test shows.
        browser.Post("/secure/apks.aspx", "__EVENTTARGET", row)
        ' Starts tomorrow in the yyyy-MM-dd HH:mm form the page accepts, and lasts 60 (the
        ' TextBoxkssj field).
        browser.Post("/secure/apks.aspx", "TextBoxid", code, "TextBoxkksj", DateTime.Now.AddDays(1).ToString("yyyy-MM-dd HH:mm"), "TextBoxkssj", "60", "Button1", "安排考试")
    End Sub

    Private Shared Function Grid(ByVal browser As Site, ByVal page As String, ByVal code As String, ByVal command As Integer) As String
        ' The group is repeated command times, and Groups(1) keeps its last capture, so the result
        ' is the command-th DataGrid2 postback target after the exam's code cell. For example,
        ' command 2 skips the first link and returns the second. Here 1 opens editing and 2
        ' deletes.
        Return Regex.Match(browser.GetPage(page), "<td>" & code & "</td>.*?(?:__doPostBack\(&#39;(DataGrid2\$ctl\d+\$ctl\d+)&#39;.*?){" & command & "}", RegexOptions.Singleline).Groups(1).Value
    End Function

    ' Edits an exam's start and end in the grid of the page.
    Private Shared Sub ChangeTimes(ByVal browser As Site, ByVal page As String, ByVal code As String, ByVal start As DateTime, ByVal finish As DateTime)
        ' Opening the row for editing makes the grid render its text boxes and the save link.
        browser.Post(page, "__EVENTTARGET", Grid(browser, page, code, 1))
        ' The first two text boxes found are taken as start and end, in that order.
        Dim boxes As MatchCollection = Regex.Matches(browser.Page, "<input type=""text"" value=""[^""]*"" name=""(DataGrid2\$ctl\d+\$ctl\d+)""")
        Dim update As String = Regex.Match(browser.Page, "__doPostBack\(&#39;(DataGrid2\$ctl\d+\$ctl\d+)&#39;,&#39;&#39;\)"">保存").Groups(1).Value
        ' The save target is posted together with both box names and their new values, so a single
        ' post stores both times.
        browser.Post(page, "__EVENTTARGET", update, boxes(0).Groups(1).Value, start.ToString("yyyy-MM-dd HH:mm"), boxes(1).Groups(1).Value, finish.ToString("yyyy-MM-dd HH:mm"))
    End Sub

    <Fact>
    Public Sub AnExamIsScheduledWithItsFilesAndCandidatesThenRetimedAndDeleted()
        Dim browser As Site = Manager()
        ' A candidate two units below the manager's unit is enrolled too.
        Db.Execute(Db.Bravania, "DELETE FROM dw WHERE id IN (303, 304)")
        ' Unit 304 sits under 303, which sits under 301, so stu3 is two levels below the manager's
        ' unit and must still be enrolled.
        Db.Execute(Db.Bravania, "INSERT dw (id, dwmc, bdwdm) VALUES (303, N'一系', 301)")
        Db.Execute(Db.Bravania, "INSERT dw (id, dwmc, bdwdm) VALUES (304, N'一班', 303)")
        Db.Execute(Db.Bravania, "DELETE FROM [user] WHERE id = 'stu3'")
        Db.Execute(Db.Bravania, "INSERT [user] (id, password, dwid, name, cjks) VALUES ('stu3', 'x', 304, N'丙', 1)")
        Schedule(browser, "E1")
        ' stu3's user row is removed right after scheduling. Its chengji row stays, so all three
        ' candidates are counted below.
        Db.Execute(Db.Bravania, "DELETE FROM [user] WHERE id = 'stu3'")
        Assert.Contains("操作成功", browser.Page)
        Assert.Contains(">3<", browser.Page)
        Assert.True(IO.File.Exists(Folder & "E1.xml"))
        ' One describe element is written per question, giving three for this paper.
        Assert.Equal(3, Regex.Matches(IO.File.ReadAllText(Folder & "E1.xml"), "<describe>").Count)
        Dim keys As String = ""
        ' For each key entry, collects the serial's leading letter and its point. The expected "a5
        ' b3 d2 " shows letters a, b and d for classes 0, 1 and 3, each with the point set in the
        ' paper structure.
        For Each key As Match In Regex.Matches(IO.File.ReadAllText(Folder & "E1.kml"), "<QuestionSerial>(\w)\d+</QuestionSerial><Key Point=""(\d+)""")
            keys &= key.Groups(1).Value & key.Groups(2).Value & " "
        Next
        Assert.Equal("a5 b3 d2 ", keys)
        Assert.Equal(3, CInt(Db.Scalar(Db.Bravania, "SELECT COUNT(*) FROM chengji WHERE examid = 'E1'")))
        ' It starts tomorrow: listed among the manager's exams, not among the running ones.
        Assert.DoesNotContain("<td>E1</td>", browser.GetPage("/secure/zzks.aspx"))
        ' Three days ahead at 09:00, so the exam stays in the future. The minutes-only format
        ' loses nothing, which lets the stored start compare equal.
        Dim start As DateTime = DateTime.Today.AddDays(3).AddHours(9)
        ChangeTimes(browser, "/secure/ddzz.aspx", "E1", start, start.AddHours(2))
        Assert.Equal(start, CDate(Db.Scalar(Db.Bravania, "SELECT kksj FROM exam WHERE dh = 'E1'")))
        ' Command 2 of the row deletes the exam. The exam row and its paper file are both gone
        ' afterwards.
        browser.Post("/secure/ddzz.aspx", "__EVENTTARGET", Grid(browser, "/secure/ddzz.aspx", "E1", 2))
        Assert.Equal(0, CInt(Db.Scalar(Db.Bravania, "SELECT COUNT(*) FROM exam WHERE dh = 'E1'")))
        Assert.False(IO.File.Exists(Folder & "E1.xml"))
    End Sub

    <Fact>
    Public Sub SchedulingRefusesAMissingPaperCodeOrDateAndACodeThatExists()
        Dim browser As Site = Manager()
        browser.GetPage("/secure/apks.aspx")
        ' The form is posted without first selecting a paper, so it is refused before the code or
        ' date is checked.
        Assert.Contains("请选择试卷", browser.Post("/secure/apks.aspx", "TextBoxid", "E2", "TextBoxkksj", "2030-01-01", "TextBoxkssj", "60", "Button1", "安排考试"))
        Schedule(browser, "E2")
        browser.GetPage("/secure/apks.aspx")
        ' The paper row's target is read once and reused. Before each attempt the list is reloaded
        ' and the paper selected again.
        Dim row As String = Regex.Match(browser.Page, "<td>" & paper & "</td>.*?__doPostBack\(&#39;(DataGrid1\$ctl\d+\$ctl\d+)", RegexOptions.Singleline).Groups(1).Value
        browser.Post("/secure/apks.aspx", "__EVENTTARGET", row)
        Assert.Contains("考试代号已存在", browser.Post("/secure/apks.aspx", "TextBoxid", "E2", "TextBoxkksj", "2030-01-01", "TextBoxkssj", "60", "Button1", "安排考试"))
        browser.GetPage("/secure/apks.aspx")
        browser.Post("/secure/apks.aspx", "__EVENTTARGET", row)
        ' "a.b" is refused with the same message as a missing code.
        Assert.Contains("请输入考试代号", browser.Post("/secure/apks.aspx", "TextBoxid", "a.b", "TextBoxkksj", "2030-01-01", "TextBoxkssj", "60", "Button1", "安排考试"))
        browser.GetPage("/secure/apks.aspx")
        browser.Post("/secure/apks.aspx", "__EVENTTARGET", row)
        ' A start that is not a date is refused with the start-date message.
        Assert.Contains("请输入开始日期", browser.Post("/secure/apks.aspx", "TextBoxid", "E3", "TextBoxkksj", "明天", "TextBoxkssj", "60", "Button1", "安排考试"))
    End Sub

    <Fact>
    Public Sub TheManagersPapersPastTheFirstPageAreListedToo()
        Dim browser As Site = Manager()
        Dim i As Integer
        ' Tops up the manager's papers to 21. With 3 existing, i runs from 3 to 20, inserting 18
        ' rows, and the last title is 翻页卷20, which must appear on the second page.
        For i = CInt(Db.Scalar(Db.Bravania, "SELECT COUNT(*) FROM exam_paper WHERE zz = 'ksman'")) To 20
            Db.Execute(Db.Bravania, "INSERT exam_paper (biaoti, zz, kcid, mink, maxk, sjjg) VALUES (N'翻页卷" & i & "', 'ksman', 1, 1, 2, '<paper><main></main></paper>')")
        Next
        ' The pager's next link is the DataGrid1 postback whose text is the HTML-encoded ">".
        Dim nextPage As String = Regex.Match(browser.GetPage("/secure/apks.aspx"), "__doPostBack\(&#39;(DataGrid1\$ctl\d+\$ctl\d+)&#39;,&#39;&#39;\)"">&gt;<").Groups(1).Value
        Dim second As String = browser.Post("/secure/apks.aspx", "__EVENTTARGET", nextPage)
        ' The extra papers are removed before asserting, so they do not remain even if the
        ' assertion fails.
        Db.Execute(Db.Bravania, "DELETE FROM exam_paper WHERE biaoti LIKE N'翻页卷%'")
        Assert.Contains(">翻页卷20<", second)
    End Sub

    <Fact>
    Public Sub TwoBlanksWithOneAnswerAreTwoInputsEachWithItsKey()
        Dim browser As Site = Manager()
        ' kuohao 2 gives two blanks, and the point "2,3" in the structure below gives each blank
        ' its own point.
        Db.Execute(Db.Bravania, "INSERT tt2 (sjid, timu, kuohao) VALUES (" & paper & ", N'(水)是液体，冰化成(水)', 2)")
        Dim blank As String = Db.Scalar(Db.Bravania, "SELECT MAX(id) FROM tt2").ToString()
        Db.Execute(Db.Bravania, "UPDATE exam_paper SET sjjg = N'<paper><main><theme class=""2"" explation=""填空""><test id=""" & blank & """ point=""2,3"" /></theme></main></paper>' WHERE id = " & paper)
        Schedule(browser, "E8")
        ' The second blank becomes its own input named c<id>_2 in the paper, with a key entry
        ' worth 3 points.
        Assert.Contains("name='c" & blank & "_2'", IO.File.ReadAllText(Folder & "E8.xml"))
        Assert.Contains("<QuestionSerial>c" & blank & "_2</QuestionSerial><Key Point=""3"">", IO.File.ReadAllText(Folder & "E8.kml"))
    End Sub

    <Fact>
    Public Sub ARunningExamIsRetimed()
        Dim browser As Site = Manager()
        Schedule(browser, "E4")
        ' A window from the past into the future makes the exam running, so it is listed on
        ' zzks.aspx and can be edited there.
        Db.Execute(Db.Bravania, "UPDATE exam SET kksj = '2000-01-01 08:00', jssj = '2099-01-01 08:00' WHERE dh = 'E4'")
        Dim start As DateTime = DateTime.Today.AddDays(1).AddHours(8)
        ChangeTimes(browser, "/secure/zzks.aspx", "E4", start, start.AddHours(1))
        Assert.Equal(start.AddHours(1), CDate(Db.Scalar(Db.Bravania, "SELECT jssj FROM exam WHERE dh = 'E4'")))
    End Sub

    <Fact>
    Public Sub AnEndedExamIsArchivedItsScoresOpenedAndItsKeyAndPaperServed()
        Dim browser As Site = Manager()
        Schedule(browser, "E5")
        ' Clears the statistics row of the single-choice question for course 1, so archiving
        ' leaves a count of exactly 1.
        Db.Execute(Db.Bravania, "DELETE FROM t0 WHERE kemu = 1 AND timu = N'一加一'")
        ' A window wholly in the past makes the exam ended, so it is listed on jsks.aspx.
        Db.Execute(Db.Bravania, "UPDATE exam SET kksj = '2000-01-01 08:00', jssj = '2000-01-01 09:00' WHERE dh = 'E5'")
        ' stu1 never answered; stu2 saved a draft with the single-choice question right and never handed in.
        Dim keypath As String = Folder & Regex.Match(IO.File.ReadAllText(Folder & "E5.xml"), "<keypath>([^<]*)<").Groups(1).Value.Replace("\", "/")
        IO.Directory.CreateDirectory(keypath)
        ' Writes stu2's saved answers: a single StuKey for the single-choice question, KeyId "a"
        ' plus its id, with the answer encoded as exam.js sends it.
        IO.File.WriteAllText(keypath & "/stu2.xml", "<KeyList><StuKey Point=""0"" KeyId=""a" & Db.Scalar(Db.Bravania, "SELECT MAX(id) FROM tt0").ToString() & """>" & Encoded("a") & "</StuKey></KeyList>")
        Assert.Contains("<QuestionSerial>", browser.GetPage("/secure/examkey.aspx?id=E5"))
        Assert.Contains("<keypath>stukey", browser.GetPage("/secure/paper.aspx?id=E5"))
        ' Command 1 on jsks.aspx archives the exam and redirects to the score page /ckcj.aspx.
        browser.Post("/secure/jsks.aspx", "__EVENTTARGET", Grid(browser, "/secure/jsks.aspx", "E5", 1))
        Assert.Equal("/ckcj.aspx", browser.Url)
        Dim archive As String = CStr(Db.Scalar(Db.Bravania, "SELECT path FROM exam WHERE dh = 'E5'"))
        ' The archived paper is stored under exercise, named by the exam's path column.
        Assert.True(IO.File.Exists(IO.Path.Combine(Db.Root, "005_bravaniaWeb", "src", "exercise", archive.Replace("\", "/") & ".xml")))
        ' stu2's draft is marked, scoring the 5 points of the single-choice question.
        Assert.Equal(5.0F, CSng(Db.Scalar(Db.Bravania, "SELECT cj FROM chengji WHERE examid = 'E5' AND ksid = 'stu2'")))
        Assert.Equal(1, CInt(Db.Scalar(Db.Bravania, "SELECT zrenshu FROM t0 WHERE kemu = 1 AND timu = N'一加一'")))
        ' Command 2 deletes the exam row and also the key folder with stu2's answers.
        browser.Post("/secure/jsks.aspx", "__EVENTTARGET", Grid(browser, "/secure/jsks.aspx", "E5", 2))
        Assert.Equal(0, CInt(Db.Scalar(Db.Bravania, "SELECT COUNT(*) FROM exam WHERE dh = 'E5'")))
        Assert.False(IO.Directory.Exists(keypath))
    End Sub

    <Fact>
    Public Sub ACandidateIsRemovedOrAllowedToSitAgainOnlyByTheExamsAuthor()
        Dim browser As Site = Manager()
        Schedule(browser, "E6")
        ' Every candidate is marked as handed in with a score, so that the reset to 0 for stu1 can
        ' be seen.
        Db.Execute(Db.Bravania, "UPDATE chengji SET cj = 3, jiaojuan = 1 WHERE examid = 'E6'")
        Assert.Contains("value='stu1'", browser.GetPage("/secure/examuserlist.aspx?id=E6"))
        ' The selected candidate's hand-in flag is reset, which lets stu1 sit the exam again.
        browser.Post("/secure/examuserlist.aspx?id=E6", "select", "stu1", "__EVENTTARGET", "ReexamButton")
        Assert.Equal(0, CInt(Db.Scalar(Db.Bravania, "SELECT jiaojuan FROM chengji WHERE examid = 'E6' AND ksid = 'stu1'")))
        browser.GetPage("/secure/examuserlist.aspx?id=E6")
        browser.Post("/secure/examuserlist.aspx?id=E6", "select", "stu2", "__EVENTTARGET", "Btndel")
        Assert.Equal(0, CInt(Db.Scalar(Db.Bravania, "SELECT COUNT(*) FROM chengji WHERE examid = 'E6' AND ksid = 'stu2'")))
        ' With another author on the exam, the manager is refused, and the one remaining
        ' enrollment stays.
        Db.Execute(Db.Bravania, "UPDATE exam SET zz = 'someone' WHERE dh = 'E6'")
        browser.GetPage("/secure/examuserlist.aspx?id=E6")
        Assert.Contains("无权访问", browser.Post("/secure/examuserlist.aspx?id=E6", "select", "stu1", "__EVENTTARGET", "Btndel"))
        Assert.Equal(1, CInt(Db.Scalar(Db.Bravania, "SELECT COUNT(*) FROM chengji WHERE examid = 'E6'")))
    End Sub

    <Fact>
    Public Sub TheUnitTreeOfAnExamAndTheUnlockScriptAreShown()
        Dim browser As Site = Manager()
        Db.Execute(Db.Bravania, "DELETE FROM dw WHERE id = 302")
        ' Unit 302 is placed under unit 1, so the exam's unit tree shows it with its id.
        Db.Execute(Db.Bravania, "INSERT dw (id, dwmc, bdwdm) VALUES (302, N'一班', 1)")
        ' E7 is never scheduled, and the page still renders a display call for the exam code and
        ' unit.
        Assert.Contains("javascript:display(&#39;E7&#39;,302)", browser.GetPage("/secure/kslist.aspx?id=E7"))
        browser.GetPage("/secure/unlock.aspx")
        ' The unlock button answers with a script that contains the JScript.Encode marker.
        Assert.Contains("JScript.Encode", browser.Post("/secure/unlock.aspx", "Btnunlock", "解除考试锁定"))
    End Sub

End Class
