' Builds the site's navigation menu as an XML document and writes it straight to the response
' instead of rendering a page. The signed-in user's row from the session dataset is reduced to a
' seven-character T/F string. Each position of that string decides whether one top-level menu item
' is added. With no user, a single logon entry replaces the role-based items. Entries shown to
' everyone follow, then the XML is sent as GB2312 text/xml and the response is ended.
Imports System.Resources
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Xml
Imports bravania.DataAccess
Imports bravania.Web.vb

Public Class menu
    Inherits PageBase

    Protected Localizer As System.Resources.ResourceManager

    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Localizer = New System.Resources.ResourceManager("strings", GetType(menu).Assembly)
        Dim link, linkAbout, smsDetail, systemsmsUrl As String
        Dim yysjUrl, xjsjUrl, tkglUrl, dwglUrl, kcglUrl, apksUrl, ddzzUrl, zzksUrl, jsksUrl, ranksUrl As String
        Dim cjksUrl, logoutUrl, jsdlUrl, xgmmUrl, bzmlUrl, lcksUrl, unlockUrl As String
        Dim urole As String
        Dim urow As DataRow
        ' All work happens on the first request only; a postback writes nothing here.
        If Not IsPostBack Then
            Try
                ' Any failure, such as no customer in session, no Users table or no rows, is
                ' swallowed and leaves urow as Nothing. That case is treated as not signed in.
                urow = Customer.Tables("Users").Rows(0)
            Catch
            End Try
            Dim isReader As Boolean = (Request.QueryString("p") = "p")
            ' Each URL is wrapped in double quotes so it becomes a JavaScript string literal after
            ' javascript:top.location=. With UrlBase "/app", this gives
            ' javascript:top.location="/app/secure/dwmc.aspx".
            link = """" & UrlBase & "/secure/dwmc.aspx" & """"
            smsDetail = UrlBase & "/tupian/mail.gif"
            systemsmsUrl = """" & UrlBase & "/secure/mysms.aspx" & """"
            jsdlUrl = """" & UrlBase & "/secure/logon.aspx" & """"
            bzmlUrl = """" & UrlBase & "/lianxi.htm" & """"
            xgmmUrl = """" & UrlBase & "/xgmm.aspx" & """"
            linkAbout = """" & UrlBase & "/gybrj.aspx" & """"
            logoutUrl = """" & UrlBase & "/yhtc.aspx" & """"
            yysjUrl = """" & UrlBase & "/secure/yysj.aspx" & """"
            xjsjUrl = """" & UrlBase & "/secure/xjsj.aspx" & """"
            tkglUrl = """" & UrlBase & "/secure/tkgl.aspx" & """"
            dwglUrl = """" & UrlBase & "/secure/dwgl.aspx" & """"
            kcglUrl = """" & UrlBase & "/secure/kcgl.aspx" & """"
            apksUrl = """" & UrlBase & "/secure/apks.aspx" & """"
            ddzzUrl = """" & UrlBase & "/secure/ddzz.aspx" & """"
            zzksUrl = """" & UrlBase & "/secure/zzks.aspx" & """"
            jsksUrl = """" & UrlBase & "/secure/jsks.aspx" & """"
            ranksUrl = """" & UrlBase & "/secure/ranks.aspx" & """"
            cjksUrl = """" & UrlBase & "/secure/cjks.aspx" & """"
            unlockUrl = """" & UrlBase & "/secure/unlock.aspx" & """"
            lcksUrl = """" & UrlBase & "/lcks.aspx" & """"
            ' An empty urole marks an anonymous visitor and selects the logon-only branch below.
            If urow Is Nothing Then
                urole = ""
            Else
                ' Position 0 is T when AdmUnit's AdmTable has any rows. Positions 1 to 5 take the
                ' first character of the kcgl, tkgl, ksgl, zjgl and cjks fields in that order.
                If AdmUnit.Tables("AdmTable").Rows.Count > 0 Then urole = "T" Else urole = "F"
                ' Only the first character counts. A field whose text is True contributes T, and
                ' one reading False contributes F. For example, admin rows present, fields True,
                ' False, True, False, True and a non-system id give "TTFTFTF".
                urole &= urow.Item("kcgl").ToString().Chars(0)
                urole &= urow.Item("tkgl").ToString().Chars(0)
                urole &= urow.Item("ksgl").ToString().Chars(0)
                urole &= urow.Item("zjgl").ToString().Chars(0)
                urole &= urow.Item("cjks").ToString().Chars(0)
                ' Position 6 is T only for the user whose id is exactly "system".
                If urow.Item("id").ToString() = "system" Then
                    urole &= "T"
                Else
                    urole &= "F"
                End If
            End If

            Dim Xdoc As XmlDocument = New System.Xml.XmlDocument
            ' The declared encoding matches the GB2312 charset set on the response at the end.
            Xdoc.LoadXml("<?xml version='1.0' encoding='GB2312' ?><menus></menus>")
            Dim xpmenu As XmlNode = Xdoc.SelectSingleNode("/menus")
            Dim mnode, mn As XmlElement
            ' Every top-level item added below is a child of the single menus root.
            If urole <> "" Then

                mnode = Xdoc.CreateElement("menu")
                mnode.SetAttribute("caption", Localizer.GetString("logout"))
                mnode.SetAttribute("url", "javascript:top.location=" & logoutUrl)
                xpmenu.AppendChild(mnode)

                '注册
                If urole.Chars(6) = "T" Then
                    ' Position 6, the system user, adds the zc entry linking to secure/dwmc.aspx.
                    mnode = Xdoc.CreateElement("menu")
                    mnode.SetAttribute("caption", Localizer.GetString("zc"))
                    mnode.SetAttribute("url", "javascript:top.location=" & link)
                    xpmenu.AppendChild(mnode)
                End If
                '单位管理
                If urole.Chars(0) = "T" Then
                    ' Position 0, from the AdmTable row count, adds dwgl.
                    mnode = Xdoc.CreateElement("menu")
                    mnode.SetAttribute("caption", Localizer.GetString("dwgl"))
                    mnode.SetAttribute("url", "javascript:top.location=" & dwglUrl)
                    xpmenu.AppendChild(mnode)
                End If

                '课程管理菜单
                If urole.Chars(1) = "T" Then
                    ' Position 1, the kcgl field, adds kcgl.
                    mnode = Xdoc.CreateElement("menu")
                    mnode.SetAttribute("caption", Localizer.GetString("kcgl"))
                    mnode.SetAttribute("url", "javascript:top.location=" & kcglUrl)
                    xpmenu.AppendChild(mnode)
                End If
                '管理题库菜单
                If urole.Chars(2) = "T" Then
                    ' Position 2, the tkgl field, adds tkgl.
                    mnode = Xdoc.CreateElement("menu")
                    mnode.SetAttribute("caption", Localizer.GetString("tkgl"))
                    mnode.SetAttribute("url", "javascript:top.location=" & tkglUrl)
                    xpmenu.AppendChild(mnode)
                End If

                '管理试的菜单
                If urole.Chars(3) = "T" Then
                    ' Position 3, the ksgl field, adds a nested ks menu with three children. The
                    ' apks submenu links apks and ranks. The yyks submenu links ddzz, zzks and
                    ' jsks. The last child is a direct unlock link.
                    mnode = Xdoc.CreateElement("menu")
                    mnode.SetAttribute("caption", Localizer.GetString("ks"))
                    mn = Xdoc.CreateElement("menu")
                    mn.SetAttribute("caption", Localizer.GetString("apks"))

                    Dim srnode As XmlElement = Xdoc.CreateElement("menu")
                    srnode.SetAttribute("caption", Localizer.GetString("zdsj"))
                    srnode.SetAttribute("url", "javascript:top.location=" & apksUrl)
                    mn.AppendChild(srnode)
                    srnode = Xdoc.CreateElement("menu")
                    srnode.SetAttribute("caption", Localizer.GetString("ranks"))
                    srnode.SetAttribute("url", "javascript:top.location=" & ranksUrl)
                    mn.AppendChild(srnode)
                    mnode.AppendChild(mn)

                    mn = Xdoc.CreateElement("menu")
                    mn.SetAttribute("caption", Localizer.GetString("yyks"))

                    srnode = Xdoc.CreateElement("menu")
                    srnode.SetAttribute("caption", Localizer.GetString("ddzz"))
                    srnode.SetAttribute("url", "javascript:top.location=" & ddzzUrl)
                    mn.AppendChild(srnode)
                    srnode = Xdoc.CreateElement("menu")
                    srnode.SetAttribute("caption", Localizer.GetString("zzks"))
                    srnode.SetAttribute("url", "javascript:top.location=" & zzksUrl)
                    mn.AppendChild(srnode)
                    srnode = Xdoc.CreateElement("menu")
                    srnode.SetAttribute("caption", Localizer.GetString("jsks"))
                    srnode.SetAttribute("url", "javascript:top.location=" & jsksUrl)
                    mn.AppendChild(srnode)
                    srnode = Nothing
                    mnode.AppendChild(mn)
                    mn = Xdoc.CreateElement("menu")
                    mn.SetAttribute("caption", Localizer.GetString("unlock"))
                    mn.SetAttribute("url", "javascript:top.location=" & unlockUrl)
                    mnode.AppendChild(mn)
                    xpmenu.AppendChild(mnode)
                End If
                '试卷菜单
                If urole.Chars(4) = "T" Then
                    ' Position 4, the zjgl field, adds the sj menu with xj and yy links.
                    mnode = Xdoc.CreateElement("menu")
                    mnode.SetAttribute("caption", Localizer.GetString("sj"))
                    mn = Xdoc.CreateElement("menu")
                    mn.SetAttribute("caption", Localizer.GetString("xj"))
                    mn.SetAttribute("url", "javascript:top.location=" & xjsjUrl)
                    mnode.AppendChild(mn)
                    mn = Xdoc.CreateElement("menu")
                    mn.SetAttribute("caption", Localizer.GetString("yy"))
                    mn.SetAttribute("url", "javascript:top.location=" & yysjUrl)
                    mnode.AppendChild(mn)
                    xpmenu.AppendChild(mnode)

                End If
                '考试管理
                If urole.Chars(5) = "T" Then
                    ' Position 5, the cjks field, adds ksgl, which links to cjks.aspx.
                    mnode = Xdoc.CreateElement("menu")
                    mnode.SetAttribute("caption", Localizer.GetString("ksgl"))
                    mnode.SetAttribute("url", "javascript:top.location=" & cjksUrl)
                    xpmenu.AppendChild(mnode)
                End If

                Dim smsCount As Integer
                Dim urid As String
                ' Reaching this line means urow was found, so row 0 of Users exists here.
                urid = Customer.Tables("Users").Rows(0)("id").ToString
                Dim sms As smses = New smses
                Dim smsDs As DataSet = sms.loadNotReadSms(urid)
                smsCount = smsDs.Tables("Smses").Rows.Count
                sms = Nothing
                mnode = Xdoc.CreateElement("menu")
                ' With no unread messages the item shows the localized systemSms caption.
                ' Otherwise the caption is blank spaces and the mail image stands in for the text;
                ' both link to mysms.aspx.
                If (smsCount = 0) Then
                    mnode.SetAttribute("caption", Localizer.GetString("systemSms"))
                Else
                    mnode.SetAttribute("caption", "  ")
                    mnode.SetAttribute("image", smsDetail)
                End If
                mnode.SetAttribute("url", "javascript:top.location=" & systemsmsUrl)
                xpmenu.AppendChild(mnode)
            Else
                ' Anonymous visitors get only the logon link in place of the role-based items and
                ' the message entry.
                mnode = Xdoc.CreateElement("menu")
                mnode.SetAttribute("caption", Localizer.GetString("jsdl"))
                mnode.SetAttribute("url", "javascript:top.location=" & jsdlUrl)
                xpmenu.AppendChild(mnode)
            End If

            ' The entries from here on are added for every visitor, signed in or not.
            mnode = Xdoc.CreateElement("menu")
            mnode.SetAttribute("caption", Localizer.GetString("kscj"))
            mnode.SetAttribute("url", "javascript:top.location=" & lcksUrl)
            xpmenu.AppendChild(mnode)

            '自测
            mnode = Xdoc.CreateElement("menu")
            mnode.SetAttribute("caption", Localizer.GetString("zczl"))
            mnode.SetAttribute("url", "javascript:top.location=" & bzmlUrl)
            xpmenu.AppendChild(mnode)

            mnode = Xdoc.CreateElement("menu")
            mnode.SetAttribute("caption", Localizer.GetString("xgmm"))
            mnode.SetAttribute("url", "javascript:top.location=" & xgmmUrl)
            xpmenu.AppendChild(mnode)

            mnode = Xdoc.CreateElement("menu")
            mnode.SetAttribute("caption", Localizer.GetString("xtbz"))
            mn = Xdoc.CreateElement("menu")
            mn.SetAttribute("caption", Localizer.GetString("bzml"))
            mn.SetAttribute("url", "javascript:window.open(""http://www.help-center.example"")")
            mnode.AppendChild(mn)
            mn = Xdoc.CreateElement("menu")
            mn.SetAttribute("caption", Localizer.GetString("about"))
            ' Opens the about page in a modal dialog. The arguments are the quoted URL, an empty
            ' string and a 255 by 170 pixel feature string with scroll, status and help off.
            mn.SetAttribute("url", "javascript:window.showModalDialog(" & linkAbout & ",""""" & ",""dialogHeight:170px;dialogWidth:255px;scroll:no;Status:no;help:no"")")
            mnode.AppendChild(mn)
            xpmenu.AppendChild(mnode)
            ' Content type and charset tell the client to parse the body as GB2312-encoded XML.
            Response.ContentType = "text/xml"
            Response.Charset = "GB2312"
            Dim xstr As String = Xdoc.OuterXml
            Response.Write(xstr)
            ' Ending the response stops the page's own markup from being appended after the XML.
            Response.End()
        End If

    End Sub


End Class
