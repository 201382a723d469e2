Imports bravania.Web.vb

Public Class CommentPage
    Inherits PageBase
    Protected LocalResources As System.Resources.ResourceManager

#Region " Web Form 设计器生成的代码 "

    '该调用是 Web 窗体设计器所必需的。
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.SqlConnection1 = New System.Data.SqlClient.SqlConnection

    End Sub

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        '搁置用户代码以初始化页。
        InitializeComponent()
    End Sub

#End Region

    Protected WithEvents SubmitButton As System.Web.UI.WebControls.Button
    Protected WithEvents Btncan As System.Web.UI.WebControls.Button
    Protected WithEvents SqlConnection1 As System.Data.SqlClient.SqlConnection
    Protected WithEvents PaperNoLabel As System.Web.UI.WebControls.Label
    Protected WithEvents CommentBox As System.Web.UI.WebControls.TextBox

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        '在此处放置用户代码以初始化页面
        System.Threading.Thread.CurrentThread.CurrentCulture = System.Globalization.CultureInfo.CreateSpecificCulture(PageBase.UserLanguage())
        System.Threading.Thread.CurrentThread.CurrentUICulture = New System.Globalization.CultureInfo(PageBase.UserLanguage())
        LocalResources = New System.Resources.ResourceManager("strings", GetType(CommentPage).Assembly)
        Dim bl As Boolean

        Try
            ' The permission test passes only when the first character of the "zjgl" column in the
            ' first Users row is "T". A missing Customer or table raises NullReferenceException,
            ' which sends the user to the logon page.
            bl = Customer.Tables("Users").Rows(0).Item("zjgl").ToString.Chars(0) = "T"
        Catch objerr As System.NullReferenceException
            Response.Redirect("logon.aspx")
        End Try
        If bl = True Then
            SqlConnection1.ConnectionString = Application.Item("cntstr")
            Dim tx As Byte
            ' The "theme" cookie holds "paperNo.text" and is split at its first dot. For "12.Some
            ' text", InStr returns 3, so the label gets Left(…, 2) = "12" and the box gets Mid(…,
            ' 4) = "Some text".
            Dim jyj As String = Request.Cookies.Get("theme").Value
            tx = InStr(jyj, ".")
            PaperNoLabel.Text = Left(jyj, tx - 1)
            CommentBox.Text = Mid(jyj, tx + 1)
        End If
    End Sub

    Private Sub Btnsub_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles SubmitButton.Click
        ' The cookies and the posted "Tbtmyq" field are read before anything is checked. A missing
        ' cookie therefore fails here, and pid is converted from text even when the request is
        ' later rejected.
        Dim tx As String = Request.Cookies.Get("tx").Value
        Dim mtnr As String = Request.Form.Item("Tbtmyq")
        Dim pid As Long = CLng(Request.Cookies.Get("paperid").Value)
        Dim adr As String = Request.Cookies.Get("adr").Value

        ' Any empty value is reported through the "error" cookie, using the "sjbwz" resource text,
        ' and the response ends at the error page.
        If tx = "" Or mtnr = "" Or adr = "" Then
            Response.Cookies.Item("error").Value = LocalResources.GetString("sjbwz")
            Response.Redirect("../error.aspx", True)
        Else
            Dim xmldoc As New System.Xml.XmlDocument
            Dim exrul As New examrule
            xmldoc = exrul.paperStru(SqlConnection1, pid)
            Dim xmStartPos, xmEndPos, xmValue As Short
            Dim obj As Xml.XmlElement
            Dim root As Xml.XmlElement
            ' The "adr" value is a slash-separated list of child indexes, walked down from
            ' /paper/main. For "2/0/3", the loop descends into child 2 and then child 0, and
            ' leaves 3 in xmValue without descending.
            root = xmldoc.SelectSingleNode("/paper/main")
            xmStartPos = 0
            While (1)
                xmEndPos = InStr(xmStartPos + 1, adr, "/")
                If xmEndPos = 0 Then
                    xmEndPos = Len(adr) + 1
                    xmValue = Mid(adr, xmStartPos + 1, xmEndPos - xmStartPos - 1)
                    Exit While
                End If
                xmValue = Mid(adr, xmStartPos + 1, xmEndPos - xmStartPos - 1)
                obj = root.ChildNodes.Item(xmValue)
                root = obj
                xmStartPos = xmEndPos
            End While

            ' The last index is applied here: once if the current node is "test", and once more if
            ' the node is then "main". When "adr" has no slash, root is still "main" and only that
            ' second step descends.
            If root.Name = "test" Then
                root = root.ChildNodes.Item(xmValue)
            End If
            If root.Name = "main" Then
                root = root.ChildNodes.Item(xmValue)
            End If
            ' Only "theme" elements are edited. Any other node ends the handler quietly, and
            ' nothing is saved.
            If root.Name <> "theme" Then
                Return
            End If
            ' The new text goes into the "explation" attribute, and the whole document is written
            ' back through upPaperStru.
            root.SetAttribute("explation", mtnr)
            exrul.upPaperStru(SqlConnection1, pid, xmldoc.OuterXml)
            Dim str As New System.Text.StringBuilder(PageBase.UrlBase & "/secure/")
            ' A "tx" value of "0" selects bjsj.aspx. Any other value is inserted into the name, so
            ' "2" gives bjsj2.aspx. The "e" parameter rebuilds the "paperNo.text" form that
            ' Page_Load splits.
            Select Case tx
                Case 0
                    str.Append("bjsj.aspx")
                Case Else
                    str.Append("bjsj" & tx & ".aspx")
            End Select
            str.Append("?adr=" & adr)
            str.Append("&t=" & Request.Cookies.Get("stid").Value)
            str.Append("&e=" & Server.UrlEncode(PaperNoLabel.Text + "." + mtnr))
            Response.Redirect(str.ToString)
        End If
    End Sub

    ''' <summary>
    ''' Cancel builds the same return URL without saving. It still carries the posted text, and here
    ''' "tx" must convert to a Byte.
    ''' </summary>
    Private Sub Btncan_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Btncan.Click
        Dim tx As Byte = CByte(Request.Cookies.Get("tx").Value)
        Dim str As New System.Text.StringBuilder(PageBase.UrlBase & "/secure/")
        Select Case tx
            Case 0
                str.Append("bjsj.aspx")
            Case Else
                str.Append("bjsj" & tx & ".aspx")
        End Select
        str.Append("?adr=" & Request.Cookies.Get("adr").Value)
        str.Append("&t=" & Request.Cookies.Get("stid").Value)
        str.Append("&e=" & Server.UrlEncode(PaperNoLabel.Text + "." + Request.Form.Item("Tbtmyq")))
        Response.Redirect(str.ToString)
    End Sub


End Class
