Imports System.Text.RegularExpressions
Imports Xunit

' Scores, the home page's top ten, and self-test papers, through the site as run.sh starts it.
Public Class ScoreTests

    ' An exam that ended yesterday with three scored candidates.
    Private Shared Sub EndedExam(ByVal code As String)
        Db.UseBravania()
        ' Both the exam and its chengji rows are cleared, so reruns start from the same three
        ' rows.
        Db.Execute(Db.Bravania, "DELETE FROM exam WHERE dh = '" & code & "'")
        Db.Execute(Db.Bravania, "DELETE FROM chengji WHERE examid = '" & code & "'")
        ' kksj is one day back and jssj one hour after it, both formatted as yyyy-MM-dd HH:mm.
        Db.Execute(Db.Bravania, "INSERT exam (dh, zz, dwid, kksj, jssj) VALUES ('" & code & "', 'ksman', 1, '" & DateTime.Now.AddDays(-1).ToString("yyyy-MM-dd HH:mm") & "', '" & DateTime.Now.AddDays(-1).AddHours(1).ToString("yyyy-MM-dd HH:mm") & "')")
        ' top0 gets 80, top1 gets 95 and top2 gets 60, so the descending order is top1, top0,
        ' top2.
        Dim score As String() = {"80", "95", "60"}
        Dim i As Integer
        For i = 0 To 2
            Db.Execute(Db.Bravania, "DELETE FROM [user] WHERE id = 'top" & i & "'")
            ' Password 'x' is not a hash these candidates sign in with; they only carry names and
            ' scores.
            Db.Execute(Db.Bravania, "INSERT [user] (id, password, dwid, name, cjks) VALUES ('top" & i & "', 'x', 1, N'学生" & i & "', 1)")
            Db.Execute(Db.Bravania, "INSERT chengji (examid, ksid, cj, jiaojuan) VALUES ('" & code & "', 'top" & i & "', " & score(i) & ", 1)")
        Next
    End Sub

    <Fact>
    Public Sub TheScoresOfAnEndedExamAreListedInOrder()
        EndedExam("C1")
        Dim visitor As New Site()
        Dim list As String = visitor.GetPage("/lcks.aspx")
        ' Captures the postback target of the scores link in the row whose next cell is C1.
        Dim row As String = Regex.Match(list, "__doPostBack\(&#39;(DataGrid2\$ctl\d+\$ctl\d+)&#39;,&#39;&#39;\)"">成绩</a></td><td>C1<").Groups(1).Value
        Dim scores As String = visitor.Post("/lcks.aspx", "__EVENTTARGET", row)
        Assert.Equal("/ckcj.aspx", visitor.Url)
        ' Position in the page gives the order: 95 before 80, and 80 before 60.
        Assert.True(scores.IndexOf("top1") < scores.IndexOf("top0") AndAlso scores.IndexOf("top0") < scores.IndexOf("top2"))
        visitor.GetPage("/ckcj.aspx")
        ' Opened directly, without the postback's data, ckcj.aspx sends the visitor to the error
        ' page.
        Assert.Equal("/error.aspx", visitor.Url)
        Assert.Contains("数据不完整", visitor.Page)
    End Sub

    <Fact>
    Public Sub TheHomePageShowsTheTopTenOfTheLatestExam()
        EndedExam("C2")
        ' Moving jssj to a minute ago makes C2 the latest exam for the home page.
        Db.Execute(Db.Bravania, "UPDATE exam SET jssj = '" & DateTime.Now.AddMinutes(-1).ToString("yyyy-MM-dd HH:mm") & "' WHERE dh = 'C2'")
        Dim home As String = New Site().GetPage("/Default.aspx")
        Assert.Contains("C2考试状元榜", home)
        ' 学生1 (95) is listed before 学生0 (80).
        Assert.True(home.IndexOf("学生1") < home.IndexOf("学生0"))
    End Sub

    <Fact>
    Public Sub AnExportedExercisePaperIsListedByYearAndOpened()
        Dim author As Site = ExamTests.Manager()
        Dim paper As String = Db.Scalar(Db.Bravania, "SELECT MAX(id) FROM exam_paper").ToString()
        ' kcid 33 and a title carrying the paper's id make the exported file easy to find in the
        ' list.
        Db.Execute(Db.Bravania, "UPDATE exam_paper SET kcid = 33, biaoti = N'练习" & paper & "' WHERE id = " & paper)
        Dim list As String = author.GetPage("/secure/yysj.aspx")
        Dim row As String = Regex.Match(list, "<td>" & paper & "</td>.*?__doPostBack\(&#39;(DataGrid1\$ctl\d+)\$", RegexOptions.Singleline).Groups(1).Value
        ' The row's $ctl01 postback exports the paper.
        Assert.Contains("操作成功", author.Post("/secure/yysj.aspx", "__EVENTTARGET", row & "$ctl01"))
        Dim year As String = DateTime.Now.Year.ToString()
        Dim visitor As New Site()
        Assert.Contains("exlist.aspx", visitor.GetPage("/lianxi.htm"))
        ' The year link's query ends in %5c, an encoded backslash, followed by the year.
        Assert.Contains("epaperlist.aspx?id=33%5c" & year & ">" & year & "年</a>", visitor.GetPage("/exlist.aspx?id=33"))
        Dim link As String = Regex.Match(visitor.GetPage("/epaperlist.aspx?id=33%5c" & year), "<A href =(exercise/[^>]+)>练习" & paper & "_").Groups(1).Value
        ' A browser reads the backslash of the link as a slash.
        Dim exported As String = visitor.GetPage("/" & link.Replace("\", "/"))
        Assert.Contains("<title>练习" & paper & "_", exported)
        Assert.Equal(3, Regex.Matches(exported, "<describe>").Count)
    End Sub

End Class
