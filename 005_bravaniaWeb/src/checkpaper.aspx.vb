Imports bravania.Common
Imports bravania.BusinessFacade
Imports bravania.DataAccess
Imports bravania.SystemFramework
''' <summary>
''' Shows counts for an exam and takes the scores a marker submits for the paper named in the
''' checkedPaper cookie. It needs the id query string value, and it needs the group number that
''' Page_Load stores in view state.
''' </summary>
Public Class checkpaper
    Inherits PageBase

#Region " Web 窗体设计器生成的代码 "

    '该调用是 Web 窗体设计器所必需的。
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub
    Protected WithEvents Button1 As System.Web.UI.HtmlControls.HtmlInputButton
    Protected WithEvents lbtotal As System.Web.UI.WebControls.Label
    Protected WithEvents lbchecked As System.Web.UI.WebControls.Label

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        '在此处放置初始化页的用户代码
        InitializeComponent()
    End Sub

#End Region
    Protected LocRM As System.Resources.ResourceManager
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        System.Threading.Thread.CurrentThread.CurrentCulture = System.Globalization.CultureInfo.CreateSpecificCulture(PageBase.UserLanguage())
        System.Threading.Thread.CurrentThread.CurrentUICulture = New System.Globalization.CultureInfo(PageBase.UserLanguage())

        LocRM = New System.Resources.ResourceManager("strings", GetType(checkpaper).Assembly)

        ' The assertion is checked first, and then a missing Customer still signs the user out and
        ' redirects to logon.aspx.
        ApplicationAssert.Check(Not Customer Is Nothing, "No User at Account Edit", ApplicationAssert.LineNumber)
        If Customer Is Nothing Then
            System.Web.Security.FormsAuthentication.SignOut()

            Response.Redirect("logon.aspx", True)
        Else

            Dim strExamId As String
            strExamId = Request.QueryString("id")
            If strExamId = "" Or strExamId Is Nothing Then
                Exit Sub
            End If
            Dim gd As Common.Data.GroupData
            Dim strGroupNo As Integer
            Dim score As New Scores
            ' lbtotal shows the number of chengji rows for the exam.
            lbtotal.Text = score.loadScore(strExamId).Tables("chengji").Rows.Count
            score = Nothing

            Dim userId As String = Customer.Tables("Users").Rows(0)("id").ToString()
            Dim g As New Groups
            gd = g.seekGroupByUIdExamId(strExamId, userId)

            If gd.Tables("group").Rows.Count = 0 Then Exit Sub

            strGroupNo = gd.Tables("group").Rows(0)("groupNo")
            g = Nothing

            Dim paperChecker As New DataAccess.CheckPapers
            ' The group number goes into view state because Button1_ServerClick needs it on
            ' postback. When no group is found, it is never stored, and reading it later converts
            ' Nothing to 0.
            Me.ViewState("currentGroupNo") = strGroupNo
            Dim cps As New DataAccess.CheckedPapers
            ' lbchecked counts the group's CheckedPaper rows, which is the same table checkedpaper
            ' picks papers from.
            lbchecked.Text = cps.LoadCheckedPaper(strExamId, strGroupNo).Tables("CheckedPaper").Rows.Count
            cps = Nothing
        End If


    End Sub

    Private Sub Button1_ServerClick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.ServerClick
        '提交上来的成绩
        Dim ss As String
        Dim groupno As Integer
        Dim max As Integer = Request.Form.Count - 1

        groupno = Me.ViewState("currentGroupNo")
        Dim i As Integer
        Dim scoreList As New Microsoft.VisualBasic.Collection
        Dim itemid As New Microsoft.VisualBasic.Collection
        For i = 0 To max
            Dim strKey As String = Request.Form.Keys(i).ToString
            ' Score fields are posted as score_<item id>. For example, score_12 adds "12" to
            ' itemid and adds its value to scoreList at the same position, so the two collections
            ' stay parallel.
            If strKey.Substring(0, 6) = "score_" Then
                Dim strItemId As String = strKey.Substring(6)
                itemid.Add(strItemId)
                Dim strScore As String = Request.Form(i)
                scoreList.Add(strScore)
            End If
        Next
        Try
            ' When the cookie is absent, Request.Cookies gives Nothing and .Value throws. The
            ' empty Catch swallows that, ss stays Nothing, and the next check exits.
            ss = Request.Cookies("checkedPaper").Value
        Catch
        End Try
        If ss = "" Or ss Is Nothing Then
            Exit Sub
        End If
        Dim paper As New CheckedPaperSystem

        Dim strExamId As String
        Dim strKeyPath As String
        Dim empId As String
        strExamId = Request.QueryString("id")

        If strExamId Is Nothing Then
            Exit Sub
        End If
        strKeyPath = Request.Form("keypath")
        If strKeyPath Is Nothing Then
            Exit Sub
        End If
        ' keypath comes from the posted form, so it is joined to paper_path only after
        ' IsInsideFolder confirms that the result stays under that folder. The store call below
        ' uses the same concatenation.
        If Not IsInsideFolder(CStr(Application("paper_path")), strKeyPath) Then
            Exit Sub
        End If
        empId = Customer.Tables("Users").Rows(0)("id").ToString()

        ' After a successful store, the checked count is reloaded for the group number kept in
        ' view state.
        If paper.storeCheckedScore(empId, strExamId, ss, (Application("paper_path") & strKeyPath), itemid, scoreList) Then
            Dim cps As New DataAccess.CheckedPapers
            Dim cpd As Common.Data.CheckedPaperData
            cpd = cps.LoadCheckedPaper(strExamId, groupno)
            lbchecked.Text = cpd.Tables("CheckedPaper").Rows.Count
            cps = Nothing
        End If
        paper = Nothing

    End Sub

    ''' <summary>
    ''' Both paths are resolved with Path.GetFullPath, and the result is a case-insensitive prefix
    ''' test that only matches on a separator boundary. With root C:\papers, the relative path
    ''' \a\k.xml gives C:\papers\a\k.xml and returns True. \..\x resolves to C:\x, which is shorter
    ''' than the root, so it returns False. C:\papers2\a shares the prefix, but the next character
    ''' is 2 rather than a separator, so it also returns False.
    ''' </summary>
    Private Function IsInsideFolder(ByVal basePath As String, ByVal relPath As String) As Boolean
        If basePath Is Nothing Then basePath = ""
        Dim root As String = basePath
        ' An empty base is compared against "." instead, which GetFullPath resolves to the
        ' process's current directory.
        If root.Length = 0 Then root = "."
        Dim combined As String = basePath & relPath
        If combined.Length = 0 Then Return False
        Dim fullRoot As String
        Dim fullTarget As String
        Try
            fullRoot = System.IO.Path.GetFullPath(root)
            fullTarget = System.IO.Path.GetFullPath(combined)
        Catch
            Return False
        End Try
        If fullTarget.Length < fullRoot.Length Then Return False
        If String.Compare(fullTarget, 0, fullRoot, 0, fullRoot.Length, True) <> 0 Then Return False
        If fullTarget.Length = fullRoot.Length Then Return True
        Dim lastRootChar As Char = fullRoot.Chars(fullRoot.Length - 1)
        ' When the root already ends in a separator, as in C:\papers\, the prefix match alone is
        ' enough.
        If lastRootChar = System.IO.Path.DirectorySeparatorChar Or lastRootChar = System.IO.Path.AltDirectorySeparatorChar Then Return True
        Dim nextChar As Char = fullTarget.Chars(fullRoot.Length)
        Return nextChar = System.IO.Path.DirectorySeparatorChar Or nextChar = System.IO.Path.AltDirectorySeparatorChar
    End Function
End Class
