Option Strict Off
Option Explicit On 
Imports System.Data.SqlClient
Public Class PaperThemeAddPage
    Inherits PageBase
#Region " Web 窗体设计器生成的代码 "

    '该调用是 Web 窗体设计器所必需的。
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.SqlConnection1 = New System.Data.SqlClient.SqlConnection
        Me.SqlCommand1 = New System.Data.SqlClient.SqlCommand
        Me.SqlCommand2 = New System.Data.SqlClient.SqlCommand
        '
        'SqlCommand1
        '
        Me.SqlCommand1.CommandText = "dbo.[paperstru]"
        Me.SqlCommand1.CommandType = System.Data.CommandType.StoredProcedure
        Me.SqlCommand1.Connection = Me.SqlConnection1
        Me.SqlCommand1.Parameters.Add(New System.Data.SqlClient.SqlParameter("@RETURN_VALUE", System.Data.SqlDbType.Int, 4, System.Data.ParameterDirection.ReturnValue, False, 10, 0, "", System.Data.DataRowVersion.Current, Nothing))
        Me.SqlCommand1.Parameters.Add(New System.Data.SqlClient.SqlParameter("@sjid", System.Data.SqlDbType.BigInt, 8, System.Data.ParameterDirection.Input, False, 19, 0, "", System.Data.DataRowVersion.Current, Nothing))
        '
        'SqlCommand2
        '
        Me.SqlCommand2.CommandText = "dbo.[updatesjjg]"
        Me.SqlCommand2.CommandType = System.Data.CommandType.StoredProcedure
        Me.SqlCommand2.Connection = Me.SqlConnection1
        Me.SqlCommand2.Parameters.Add(New System.Data.SqlClient.SqlParameter("@RETURN_VALUE", System.Data.SqlDbType.Int, 4, System.Data.ParameterDirection.ReturnValue, False, 10, 0, "", System.Data.DataRowVersion.Current, Nothing))
        Me.SqlCommand2.Parameters.Add(New System.Data.SqlClient.SqlParameter("@sjjg", System.Data.SqlDbType.NVarChar, 1073741823))
        Me.SqlCommand2.Parameters.Add(New System.Data.SqlClient.SqlParameter("@sjid", System.Data.SqlDbType.BigInt, 8, System.Data.ParameterDirection.Input, False, 19, 0, "", System.Data.DataRowVersion.Current, Nothing))

    End Sub
    Protected WithEvents SqlConnection1 As System.Data.SqlClient.SqlConnection
    Protected WithEvents SqlCommand2 As System.Data.SqlClient.SqlCommand
    Protected WithEvents SqlCommand1 As System.Data.SqlClient.SqlCommand

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        '由 CODEGEN 需要此调用。
        InitializeComponent()
    End Sub

#End Region
    Protected LocRM As System.Resources.ResourceManager


    ''' <summary>
    ''' Sets the thread culture and UI culture from the user's language so that LocRM returns
    ''' strings in that language. It then lets the request continue only when the first character of
    ''' the user's zjgl field is "T". If the Customer data is missing, the NullReferenceException
    ''' sends the user to the logon page, and Response.Redirect with one argument ends the response
    ''' there.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        System.Threading.Thread.CurrentThread.CurrentCulture = System.Globalization.CultureInfo.CreateSpecificCulture(PageBase.UserLanguage())
        System.Threading.Thread.CurrentThread.CurrentUICulture = New  _
            System.Globalization.CultureInfo(PageBase.UserLanguage())
        LocRM = New Resources.ResourceManager("strings", GetType(PaperThemeAddPage).Assembly)
        '在此处放置用户代码以初始化页面
        SqlConnection1.ConnectionString = CStr(Application("cntstr"))
        Dim top10 As Boolean
        Try
            top10 = (Customer.Tables("Users").Rows.Item(0).Item("zjgl").ToString().Chars(0) = "T")
        Catch ex As System.NullReferenceException
            Response.Redirect("logon.aspx")
        End Try
        If Not top10 Then
            Response.Redirect("../Default.aspx", True)
        End If
    End Sub

    Protected WithEvents Submit1 As System.Web.UI.HtmlControls.HtmlInputButton

    ''' <summary>
    ''' Reads the question type (dtmode), the theme text (tmyq), the paper id from the paperid
    ''' cookie that QuestionAddPage sets, and a node address (adr). It loads the paper's XML through
    ''' examrule.paperStru and appends a theme element at the addressed level. The whole XML is
    ''' saved back with upPaperStru, and the browser is sent to the matching edit page.
    ''' </summary>
    Private Sub Submit1_ServerClick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Submit1.ServerClick
        Dim XmlDoc As System.Xml.XmlDocument
        Dim itemEl As System.Xml.XmlElement
        Dim myrule As vb.examrule
        Dim adr, dtmode, tmyq, newadr As String
        Dim lev, sublen As Int16
        Dim charpos As Int16
        Dim vpaperid As Long
        dtmode = Request.Form("dtmode")
        tmyq = Request.Form("tmyq")
        vpaperid = CLng(Request.Cookies("paperid").Value)
        adr = Request.QueryString("adr")

        If dtmode = "" Or tmyq = "" Then
            Response.Cookies("error").Value = LocRM.GetString("sjbwz")
            Response.Redirect("../error.aspx", True)
        Else
            XmlDoc = New System.Xml.XmlDocument
            myrule = New vb.examrule
            XmlDoc = myrule.paperStru(SqlConnection1, vpaperid)

            Dim mainNode As System.Xml.XmlElement
            mainNode = XmlDoc.SelectSingleNode("/paper/main")

            charpos = 0
            lev = 0
            ' adr is a slash-separated list of child indexes. Each segment before the last moves
            ' mainNode down one level, and the last segment only sets lev. For "2/0", the code
            ' descends into child 2 of /paper/main, lev becomes 0 and charpos ends at 2. An empty
            ' adr leaves mainNode at /paper/main with lev 0.
            If adr = "" Then
            Else
                Do
                    sublen = InStr(charpos + 1, adr, "/")
                    If sublen = 0 Then
                        sublen = Len(adr) + 1
                        lev = CType(Mid(adr, charpos + 1, sublen - charpos - 1), Int16)
                        Exit Do
                    Else
                        lev = CType(Mid(adr, charpos + 1, sublen - charpos - 1), Int16)
                        itemEl = mainNode.ChildNodes.Item(lev)
                        mainNode = itemEl
                    End If
                    charpos = sublen
                Loop
            End If
            ' Keeps the address prefix up to the last slash and adds the current child count. This
            ' is done before AppendChild, so the count is the index the new theme gets. For "2/0"
            ' with three children under node 2, the result is "2/3".
            newadr = Left(adr, charpos)
            adr = newadr & mainNode.ChildNodes.Count

            itemEl = XmlDoc.CreateElement("theme")
            itemEl.SetAttribute("class", dtmode)
            itemEl.SetAttribute("explation", tmyq)
            mainNode.AppendChild(itemEl)
            myrule.upPaperStru(SqlConnection1, vpaperid, XmlDoc.OuterXml)

            Dim str As New System.Text.StringBuilder(UrlBase & "/secure/")
            With str
                ' With Option Strict Off, dtmode is compared numerically, so "0" maps to bjsj.aspx
                ' and, for example, "3" maps to bjsj3.aspx.
                Select Case dtmode
                    Case 0
                        .Append("bjsj.aspx")
                    Case Else
                        .Append("bjsj" & dtmode & ".aspx")
                End Select

                .Append("?adr=" & adr)
                ' The e parameter is lev+2, a dot and the theme text, URL-encoded. For example,
                ' lev 1 with text "Grammar" gives "3.Grammar".
                .Append("&e=" & Server.UrlEncode(CStr(lev + 2) & "." & tmyq))
            End With
            Response.Cookies("stid").Value = 0
            Response.Redirect(str.ToString())
        End If
    End Sub

End Class
