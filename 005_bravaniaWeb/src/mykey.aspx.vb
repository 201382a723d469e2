Imports bravania.Common.Xml
Imports bravania.Common
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Text

Public Class mykey
    Inherits PageBase

    Protected LocRM As System.Resources.ResourceManager
    '此处代码由 Web 窗体设计器所必需。
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        '不要删除或移动下面的行！
        InitializeComponent()
    End Sub


    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        LocRM = New System.Resources.ResourceManager("strings", GetType(mykey).Assembly)


        ' Passing True ends the request, so everything below runs only for a logged-in customer.
        If Customer Is Nothing Then Response.Redirect("logon.aspx", True)

        Dim ud As String = Request.QueryString("ud")
        ' With no ud in the query, the file name falls back to the current customer's own id,
        ' taken from the first Users row.
        If ud = "" Then ud = Customer.Tables("Users").Rows(0).Item("id").ToString
        Dim kp As String = Request.QueryString("kp")
        ' Type and GB2312 encoding are set before any output so the XML body is written in that
        ' encoding.
        Response.ContentType = "text/xml"
        Response.Charset = "GB2312"
        Response.ContentEncoding = Encoding.GetEncoding("GB2312")
        If Not IsPostBack Then
            Dim doc As New System.Xml.XmlDocument
            ' Path is paper_path + kp + "\" + ud + ".xml", e.g. "D:\papers\" + "e1" + "\" + "42" +
            ' ".xml". GetFullPath resolves any ".." segments so the prefix check below compares
            ' real locations.
            Dim file As String = System.IO.Path.GetFullPath((Application("paper_path").ToString & kp & "\" & ud & ".xml").Replace("\", "/"))
            ' Only the answer sheets under paper_path are served.
            If Not file.StartsWith(System.IO.Path.GetFullPath(Application("paper_path").ToString.Replace("\", "/"))) Then Exit Sub
            Try
                doc.Load(file)
            Catch onf As System.IO.IOException
                ' A missing or unreadable file ends the page with an empty body.
                Exit Sub
            End Try
            Response.Write(doc.OuterXml)
            ' Ending here keeps the page's own markup out of the XML.
            Response.End()

        End If
    End Sub
End Class
