' Builds the tree view of a stored exam paper for a user whose zjgl value starts with "T". The
' paper XML comes from examrule.paperStru, using the paperid cookie, and Page_Load passes each
' theme element under /paper/main to initTree. initTree adds one tree node per XML node and
' recurses into the node's children. While it recurses it carries the theme class, a
' slash-separated position address and ByRef score counters, and it labels each node with a score
' once its children are done. Nodes open in the fraRightFrame frame, and "newclass" nodes link to
' xjyq.aspx at the address where a new item would go.
Imports bravania.Common
Imports bravania.SystemFramework.PresentationFramework
Imports Microsoft.Web.UI.WebControls
Imports System.Data.SqlClient
Imports System.Threading
Imports System.Xml


Public Class paperstru
Inherits PageBase

#Region " Web 窗体设计器生成的代码 "

    '该调用是 Web 窗体设计器所必需的。
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: Web 窗体设计器要求该方法调用
        '不要使用代码编辑器修改它。
        InitializeComponent()
    End Sub

#End Region

    Protected LocalStrings As System.Resources.ResourceManager
    Protected WithEvents pTree As Microsoft.Web.UI.WebControls.TreeView

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Culture is set before LocalStrings is read, so GetString returns text in the user's
        ' language.
        System.Threading.Thread.CurrentThread.CurrentCulture = System.Globalization.CultureInfo.CreateSpecificCulture(PageBase.UserLanguage())
        System.Threading.Thread.CurrentThread.CurrentUICulture = New System.Globalization.CultureInfo(PageBase.UserLanguage())
        LocalStrings = New System.Resources.ResourceManager("strings", GetType(paperstru).Assembly)


        Dim sdlTm As Boolean
        Dim SqlCnt As New SqlClient.SqlConnection
        SqlCnt.ConnectionString = Application("cntstr")
        Try
            ' A missing Customer throws here and sends the user to logon, and Redirect ends the
            ' request. Only the first character of zjgl is compared, so any value starting with
            ' "T" grants access.
            sdlTm = Customer.Tables("Users").Rows(0).Item("zjgl").ToString.Chars(0) = "T"
        Catch ex As System.NullReferenceException
            Response.Redirect("logon.aspx")
        End Try


        If sdlTm Then
            Dim ex As New vb.examrule
            Dim docPaper As New XmlDocument
            docPaper = ex.paperStru(SqlCnt, CLng(Request.Cookies("paperid").Value))

            Dim xnPaperMain, xn As XmlNode
            xnPaperMain = docPaper.SelectSingleNode("/paper/main")

            Dim xnlThemes As XmlNodeList = xnPaperMain.SelectNodes("theme")
            ' themeCount counts the themes handled so far and gives each theme its serial and
            ' address.
            Dim themeCount As Object = 0
            Dim totalScore As Single = 0
            For Each xn In xnlThemes
                Dim themeTotal As Single = 0

                ' Each theme starts with literal zeros for point, ljfs and ljzs, and with its own
                ' themeTotal, so the counters start fresh for every theme. The serial is 1-based
                ' and the address is 0-based, so the third theme shows "3." and has address "2".
                initTree(pTree.Nodes, 0, "", 0, xn, themeCount + 1, CStr(themeCount), 0, 0, themeTotal)

                totalScore = totalScore + themeTotal
                themeCount = themeCount + 1
            Next

            ' If the paper has no themes, a single newclass link with address -1 is shown so a
            ' first item can be added.
            If themeCount = 0 Then
                Dim tn As New TreeNode
                tn.Text = LocalStrings.GetString("newclass")
                tn.NavigateUrl = "xjyq.aspx?adr=-1"
                tn.Target = "fraRightFrame"
                pTree.Nodes.Add(tn)
            End If
            Dim tc As New TreeNode
            ' The final node shows the sum of every number found in every test's point attribute.
            tc.Text = LocalStrings.GetString("zf") & CStr(totalScore)
            pTree.Nodes.Add(tc)
        End If
    End Sub

    ''' <summary>
    ''' Adds a node for xnode to tree, then recurses into its children. point, ljfs, ljzs and total
    ''' are ByRef counters shared down the recursion. explation, txclass and addr are passed by
    ''' value, so each subtree inherits them without changing what its siblings see.
    ''' </summary>
    Private Sub initTree(ByVal tree As TreeNodeCollection, ByRef point As Single, ByVal explation As String, ByVal txclass As Byte, ByVal xnode As XmlNode, ByVal serial As Short, ByVal addr As String, ByRef ljfs As Single, ByRef ljzs As Single, ByRef total As Single)


        If xnode Is Nothing Then Exit Sub
        Dim tc As New TreeNode
        Dim id As Long

        Dim pr As String
        Dim url As String

        Select Case xnode.Name
            Case "theme"
                Dim themeElt As XmlElement = CType(xnode, XmlElement)
                ' A theme sets the class that all its descendants use to pick their edit page and
                ' their scoring mode.
                txclass = CByte(themeElt.GetAttribute("class"))
                tc.Text = "." & themeElt.GetAttribute("explation")
                explation = CStr(serial) & tc.Text

            Case "test"
                Dim themeElt As XmlElement = CType(xnode, XmlElement)

                id = CLng(themeElt.GetAttribute("id"))
                pr = themeElt.GetAttribute("point")
                Dim match As System.Text.RegularExpressions.Match
                Dim regex As System.Text.RegularExpressions.Regex

                ' Every number in the point attribute is added to ljfs, point and total. For
                ' example, "2,3.5" matches 2 and 3.5 and adds 5.5. The first alternative also
                ' catches values such as ".5".
                regex = New System.Text.RegularExpressions.Regex("(\.\d{1,}|\d{1,}\.\d{1,}|\d{1,})")
                match = regex.Match(pr)

                While match.Success
                    Dim temp As Single = CType(Val(match.Groups(1).Value), Single)
                    ljfs = ljfs + temp
                    point = point + temp
                    total = total + temp
                    match = match.NextMatch
                End While

        End Select

        ' Themes read "serial.explation", for example "2.Reading", while tests show only their
        ' serial.
        tc.Text = CStr(serial) & tc.Text


        ' Class 0 links to bjsj.aspx and class N links to bjsjN.aspx. Themes carry id 0 and no
        ' point value in the link.
        Select Case txclass
            Case "0"
                url = "bjsj.aspx?t=" & CStr(id)

            Case Else
                url = "bjsj" & CStr(txclass) & ".aspx?t=" & CStr(id)
        End Select
        tc.NavigateUrl = url & "&adr=" & addr & "&p=" & pr & "&e=" & Server.UrlEncode(explation)

        tc.Target = "fraRightFrame"
        tree.Add(tc)
        Dim hasChildren As Boolean = False

        If xnode.HasChildNodes Then

            Dim pdc As Short = 1

            For Each xn As XmlNode In xnode.ChildNodes
                ' tree(tree.Count - 1) is tc, which was just added, so the children nest under it.
                ' Children get serials 1, 2, … and addresses addr/0, addr/1, …, so the second
                ' child of theme "0" has address "0/1".
                initTree(tree(tree.Count - 1).Nodes, point, explation, txclass, xn, pdc, addr & "/" & CStr(pdc - 1), ljfs, ljzs, total)
                pdc = pdc + 1
                hasChildren = True

            Next
        End If

        ' Labels are finished after the recursion so the counters include all descendants. In
        ' class 8, a test shows ljfs (its own points plus its descendants'), adds it to ljzs, and
        ' the theme then shows ljzs. In other classes, the theme shows point and a test shows its
        ' raw point text. Each counter is reset so the next sibling starts from zero.
        Select Case xnode.Name
            Case "theme"
                If txclass = 8 Then
                    tc.Text = tc.Text & "(" & LocalStrings.GetString("zf") & CStr(ljzs) & ")"
                    ljzs = 0
                Else
                    tc.Text = tc.Text & "(" & LocalStrings.GetString("zf") & CStr(point) & ")"
                    point = 0
                End If

            Case "test"
                If txclass = 8 Then
                    tc.Text = tc.Text & "(" & LocalStrings.GetString("zf") & CStr(ljfs) & ")"
                    ljzs = ljzs + ljfs
                    ljfs = 0
                Else
                    tc.Text = tc.Text & "(" & LocalStrings.GetString("df") & pr & ")"
                End If

        End Select

        Dim parent As XmlElement = CType(xnode.ParentNode, XmlElement)


        ' A childless node directly under a class-8 theme gets its own newclass child, addressed
        ' addr/-1. It is attached to the node at position serial - 1 in the collection.
        If hasChildren = False Then

            If Not (parent Is Nothing) Then
                If (parent.Name = "theme") Then
                    If parent.GetAttribute("class") = "8" Then
                        Dim tn As New TreeNode
                        tn.Text = LocalStrings.GetString("newclass")
                        tn.NavigateUrl = "xjyq.aspx?adr=" & addr & "/-1"
                        tn.Target = "fraRightFrame"
                        tree(serial - 1).Nodes.Add(tn)
                    End If
                End If
            End If
        End If

        ' After the last theme among its siblings, a newclass node with the same address is
        ' appended at that level.
        If xnode.ParentNode.LastChild Is xnode Then
            If xnode.Name = "theme" Then
                Dim tn As New TreeNode
                tn.Text = LocalStrings.GetString("newclass")
                tn.NavigateUrl = "xjyq.aspx?adr=" & addr
                tn.Target = "fraRightFrame"
                tree.Add(tn)

            End If
        End If

    End Sub

End Class
