''' <summary>
''' Assigns marking groups and checkers for the exam named in the query string, using the posted
''' form. The confirm handler reads every "keyid_…" field as a key with its group number, queued as
''' a checker entry. It reads every "ul_&lt;group&gt;" field as comma-separated user ids, each
''' becoming a group row plus a queued message linking to checkpaper.aspx. Nothing is written unless
''' at least one keyid field arrived and the current user is the exam's author. After that, the
''' exam's groups are deleted and re-inserted, the checker entries are inserted, and the messages
''' are sent last.
''' </summary>
Public Class GroupCheckerAssignPage
    Inherits PageBase
    Protected WithEvents btnconfirm As System.Web.UI.HtmlControls.HtmlInputButton

    Protected LocRM As System.Resources.ResourceManager

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub
    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        LocRM = New System.Resources.ResourceManager("strings", GetType(GroupCheckerAssignPage).Assembly)
    End Sub

    Private Sub btnconfirm_ServerClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnconfirm.ServerClick
        Dim formcount As Int16 = Request.Form.Count - 1
        Dim eid As String = Request.QueryString("id")
        If eid Is Nothing Then
            Exit Sub
        End If
        Dim uid As String
        Try
            uid = Customer.Tables("Users").Rows(0)("id")
        Catch nexp As System.NullReferenceException
            Response.Redirect("logon.aspx")
        End Try
        Dim smsq As New Queue
        Dim cpq As New Queue
        Dim gd As New bravania.Common.Data.GroupData
        Dim dr As DataRow
        Dim i As Int16
        Dim st As Boolean = False
        ' A zero or non-numeric group number in any keyid_ or ul_ field leaves the handler at
        ' once; all writes come after this loop, so nothing is stored.
        For i = 0 To formcount
            Dim str As String = Request.Form.GetKey(i)
            If Mid(str, 1, 6) = "keyid_" Then
                Dim gno As Int32 = Val(Request.Form(str).ToString)
                If gno = 0 Then
                    Exit Sub
                End If

                Dim newchecker As bravania.BusinessFacade.CheckPaperSystem.CheckPaperClass
                newchecker.ExamId = eid
                newchecker.GroupNo = gno
                ' Extracts the key: "keyid_12_3" becomes "12_3" after Substring(6), IndexOf("_",
                ' 1) finds 2, and the key is "12". Without a further underscore the whole
                ' remainder is kept.
                Dim t1 As Int32 = str.IndexOf("_", 1)
                str = str.Substring(6)
                t1 = str.IndexOf("_", 1)
                If t1 <> -1 Then
                    str = str.Substring(0, t1)
                End If
                newchecker.KeyId = str
                cpq.Enqueue(newchecker)
                st = True
            End If
            If Mid(str, 1, 3) = "ul_" Then
                Dim uarr() As String
                ' Empty entries from ",," or a trailing comma are skipped; the group number comes
                ' from the field name, so "ul_4" gives 4.
                uarr = Split(Request.Form(str).ToString, ",", , vbBinaryCompare)
                Dim ii As Int32
                For ii = 0 To uarr.Length - 1
                    If uarr(ii) <> "" Then
                        dr = gd.Tables("group").NewRow
                        dr("examid") = eid
                        dr("userid") = uarr(ii)
                        Dim gn As Int32 = Val((str.Substring(3)))
                        If gn = 0 Then
                            Exit Sub
                        End If

                        dr("groupNo") = gn
                        gd.Tables("group").Rows.Add(dr)
                        Dim msg1 As bravania.BusinessFacade.SmsSystem.smsMsg
                        msg1.fromUid = uid
                        ' The exam id is URL-encoded inside the link and HTML-encoded in the
                        ' visible text.
                        msg1.msg = "<a href=" & PageBase.UrlBase & "/secure/checkpaper.aspx?id=" & Server.UrlEncode(eid) & ">" & LocRM.GetString("checker1") & Server.HtmlEncode(eid) & LocRM.GetString("checker2") & "</a>"
                        msg1.toUid = uarr(ii)
                        smsq.Enqueue(msg1)
                    End If
                Next
            End If
        Next
        ' Only keyid_ fields set st, so a post with ul_ fields alone changes nothing.
        If st Then
            Dim cc As New bravania.BusinessFacade.CheckPaperSystem
            If Not cc.IsExamAuthor(uid, eid) Then
                Response.Write("<script language='javascript'>alert('" & LocRM.GetString("assignCheckerError") & "')</script>")
                Exit Sub
            End If
            Dim g As New bravania.DataAccess.Groups
            ' Deleting the exam's groups before inserting gd makes each submission replace the
            ' whole grouping rather than add to it.
            g.DelGroupByExamId(eid)
            Dim gs As New bravania.BusinessFacade.GroupSystem
            gs.InsertGroup(gd)
            gs = Nothing
            g = Nothing
            If Not cc.InsertCheckPaperUser(uid, eid, cpq) Then
                Response.Write("<script language='javascript'>alert('" & LocRM.GetString("assignCheckerError") & "')</script>")
                Exit Sub
            End If

            Dim sms As New bravania.BusinessFacade.SmsSystem
            ' Messages go out only after both the group and the checker inserts have succeeded.
            If Not sms.SendSmsToAnothers(smsq) Then
                Response.Write("<script language='javascript'>alert('" & LocRM.GetString("optionFail") & "')</script>")
                Exit Sub
            End If
            Response.Write("<script language='javascript'>alert('" & LocRM.GetString("czcg") & "')</script>")
        End If
    End Sub

End Class
