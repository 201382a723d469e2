Imports bravania.Web.vb

Public Class ExamPaperRedirectPage
    Inherits PageBase
    Protected WithEvents SqlConnection1 As System.Data.SqlClient.SqlConnection

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.SqlConnection1 = New System.Data.SqlClient.SqlConnection()

    End Sub

    'NOTE: The following procedure is required by the Web Form Designer
    'Do not modify it using the code editor.
    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    ''' <summary>
    ''' Takes the paper id from a cookie and adr from the query string, asks examrule.themetest for
    ''' the remaining values, and redirects to a bjsj page under PageBase.UrlBase/secure/.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        SqlConnection1.ConnectionString = Application("cntstr")
        ' Val turns a missing or non-numeric cookie into 0, which sends the user to yysj.aspx; a
        ' leading number is kept, so "12abc" gives 12.
        Dim paperId As Long = Val(Request.Cookies("paperid")?.Value)
        If paperId = 0 Then
            Response.Redirect("yysj.aspx", True)
            Exit Sub
        End If

        Dim trule As New examrule()
        Dim adr As String
        adr = Request.QueryString("adr")
        ' When adr is empty or absent, the adr cookie is set to that same value and the page ends
        ' without a redirect.
        If adr = ("") Or adr = Nothing Then

            Response.Cookies("adr").Value = adr
            Exit Sub
        End If
        Dim t As Long
        Dim exam As String
        Dim ht As String, icount As Byte
        ' icount, ht, t and exam start unset here and are read only after this call.
        Call trule.themetest(SqlConnection1, adr, paperId, icount, ht, t, exam)
        Dim sbjstr As New System.Text.StringBuilder(bravania.Web.vb.PageBase.UrlBase & "/secure/")
        With sbjstr
            ' An icount of 0 picks bjsj.aspx; any other count is put into the name, so 3 gives
            ' bjsj3.aspx.
            Select Case icount
                Case 0
                    .Append("bjsj.aspx")
                Case Else
                    .Append("bjsj" & icount & ".aspx")
            End Select
            .Append("?adr=" & adr)
            .Append("&t=" & t)
            .Append("&p=" & exam)
            ' Only ht is URL-encoded; adr, t and exam go into the query string as they are.
            .Append("&e=" & Server.UrlEncode(ht))
        End With
        Response.Redirect(sbjstr.ToString())
    End Sub

    ''' <summary>
    ''' Walks down through the last child at each level and builds a path of child indexes. It
    ''' returns Nothing for a missing or empty node. On each theme element it passes, tx is set from
    ''' that element's class attribute. For example, a root whose third child is a theme ending in
    ''' an empty theme gives "/2/1". tx then holds the outer theme's class, because the empty theme
    ''' returns before it is read.
    ''' </summary>
    Private Function lasttest(ByVal papertree As System.Xml.XmlNode, ByRef tx As Byte) As String
        Dim found As Boolean = True
        If papertree Is Nothing Then
            Return Nothing
        ElseIf papertree.InnerXml = "" Then
            Return Nothing
        Else
            If papertree.Name = "theme" Then
                Dim xe As System.Xml.XmlElement
                xe = papertree
                tx = xe.GetAttribute("class")
            End If
            If papertree.HasChildNodes = found Then
                Dim iclildnodes As Byte, j As Short
                iclildnodes = papertree.ChildNodes.Count
                j = 0
                Dim node As System.Xml.XmlNode
                node = papertree.ChildNodes.Item(iclildnodes - 1)
                If node.InnerXml <> "" Or node.Name = "theme" Then
                    lasttest = "/" & CStr(iclildnodes - 1) & lasttest(node, tx)
                    j = j + 1
                End If
            End If
        End If
    End Function

End Class
