Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Resources

Public Class autogena
    Inherits PageBase

#Region " Web 窗体设计器生成的代码 "

    Protected WithEvents Tbmink As System.Web.UI.WebControls.TextBox
    Protected WithEvents Btnseek As System.Web.UI.WebControls.Button
    Protected WithEvents Tbgjc As System.Web.UI.WebControls.TextBox
    Protected WithEvents Ddlnd As System.Web.UI.WebControls.DropDownList
    Protected WithEvents Bttj As System.Web.UI.WebControls.Button
    Protected WithEvents Tbmaxk As System.Web.UI.WebControls.TextBox

    '该调用是 Web 窗体设计器所必需的。
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: Web 窗体设计器要求此方法调用。
        '不要使用代码编辑器修改它。
        InitializeComponent()
    End Sub

#End Region
    ''' <summary>
    ''' Set in Page_Load, which runs before Btnseek_Click, so the handler can read localized error
    ''' messages.
    ''' </summary>
    Protected ResourceStrings As ResourceManager
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' The culture comes from PageBase.UserLanguage, so ResourceStrings returns strings in that
        ' language.
        System.Threading.Thread.CurrentThread.CurrentCulture = System.Globalization.CultureInfo.CreateSpecificCulture(PageBase.UserLanguage())
        System.Threading.Thread.CurrentThread.CurrentUICulture = New System.Globalization.CultureInfo(PageBase.UserLanguage())

        ResourceStrings = New ResourceManager("strings", GetType(autogena).Assembly)
    End Sub

    Private Sub Btnseek_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Btnseek.Click
        Dim gjc As String
        Dim mink As Int16
        Dim maxk As Int16
        Dim nd As String
        Dim kcid As Int64
        Dim klx As String
        ' A zero kcid leads to the error page, with the "sjbwz" message carried in the "error"
        ' cookie.
        kcid = Request.Form("kcid")
        If kcid = 0 Then
            Response.Cookies("error").Value = ResourceStrings.GetString("sjbwz")
            Response.Redirect("../error.aspx", True)
            Exit Sub
        End If
        gjc = Tbgjc.Text
        ' Val reads the leading number, so "12abc" gives 12 and empty text gives 0, which turns
        ' the range filter below off.
        mink = Val(Tbmink.Text)
        maxk = Val(Tbmaxk.Text)
        nd = Ddlnd.SelectedItem.Value

        Try
            ' A missing cookie is Nothing, so reading Value throws and leads to the error page.
            klx = Request.Cookies("tx").Value
        Catch ex As NullReferenceException
            Response.Cookies("error").Value = ResourceStrings.GetString("sjbwz")
            Response.Redirect("../error.aspx", True)
            Exit Sub
        End Try

        ' Only digits are accepted, because klx becomes part of the table name: "3" queries t3.
        If klx Is Nothing OrElse Not Regex.IsMatch(klx, "^\d+$") Then
            Response.Cookies("error").Value = ResourceStrings.GetString("sjbwz")
            Response.Redirect("../error.aspx", True)
            Exit Sub
        End If

        Dim strsql As New StringBuilder

        ' "0" and "1" join timu with options A to F, "5" joins options A to D, and "8" reads nr;
        ' each result column is named timu.
        Select Case klx
            Case "0", "1"
                strsql.Append("select id,timu+'A.'+a+'B.'+b+'C.'+c+'D.'+d+'E.'+e+'F.'+f as timu from t" & klx & " where (kemu=" & kcid & ")")
            Case "5"
                strsql.Append("select id,'A.'+a+'B.'+b+'C.'+c+'D.'+d as timu from t" & klx & " where (kemu=" & kcid & ")")
            Case "8"
                strsql.Append("select id,nr as timu from t" & klx & " where (kemu=" & kcid & ")")
            Case Else
                strsql.Append("select id,timu from t" & klx & " where (kemu=" & kcid & ")")
        End Select

        ' Quotes are doubled to keep the keyword inside the SQL literal; types 5 and 8 skip this
        ' filter.
        If gjc <> "" And klx <> "5" And klx <> "8" Then
            strsql.Append(" and (timu like '%" & gjc.Replace("'", "''") & "%')")
        End If
        ' With mink 2 and maxk 5, this keeps rows whose mink is at most 2 and whose maxk is at
        ' least 5.
        If mink <> 0 And maxk <> 0 And maxk >= mink Then
            strsql.Append(" and (mink<=" & mink & ") and (maxk>=" & maxk & ")")
        End If
        ' "-1" means any difficulty.
        If nd <> "-1" And klx <> "8" And Regex.IsMatch(nd, "^\d+$") Then
            strsql.Append(" and (difficulty=" & nd & ")")
        End If
        ' The query is handed on through the session, and the s query parameter is kept.
        Session("sql") = strsql.ToString
        Response.Redirect("result.aspx?s=" & Request.QueryString("s"), True)
    End Sub
End Class
