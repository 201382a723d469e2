Imports bravania.Web.vb
Imports bravania.Common

Public Class ChangePasswordPage
    Inherits PageBase
    Protected WithEvents SqlConnection1 As System.Data.SqlClient.SqlConnection
    Protected WithEvents SubmitButton As System.Web.UI.WebControls.Button
    Protected WithEvents Txtboxid As System.Web.UI.HtmlControls.HtmlInputText
    Protected WithEvents NewPasswordConfirmBox As System.Web.UI.HtmlControls.HtmlInputText
    Protected WithEvents NewPasswordBox As System.Web.UI.HtmlControls.HtmlInputText
    Protected WithEvents ResetButton As System.Web.UI.HtmlControls.HtmlInputButton
    Protected WithEvents OldPasswordBox As System.Web.UI.HtmlControls.HtmlInputText
    Protected WithEvents SqlCommand1 As System.Data.SqlClient.SqlCommand
    ''' <summary>
    ''' Created fresh on every Page_Load and read by SubmitButton_Click for every message it
    ''' reports, so Load must keep running before the click handler, as it does for a postback.
    ''' </summary>
    Protected LocRM As System.Resources.ResourceManager


#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.SqlCommand1 = New System.Data.SqlClient.SqlCommand
        Me.SqlConnection1 = New System.Data.SqlClient.SqlConnection
        '
        'SqlCommand1
        '
        Me.SqlCommand1.CommandText = "dbo.[updatekeyword]"
        Me.SqlCommand1.CommandType = System.Data.CommandType.StoredProcedure
        Me.SqlCommand1.Connection = Me.SqlConnection1
        Me.SqlCommand1.Parameters.Add(New System.Data.SqlClient.SqlParameter("@RETURN_VALUE", System.Data.SqlDbType.Int, 4, System.Data.ParameterDirection.ReturnValue, False, CType(10, Byte), CType(0, Byte), "", System.Data.DataRowVersion.Current, Nothing))
        Me.SqlCommand1.Parameters.Add(New System.Data.SqlClient.SqlParameter("@user", System.Data.SqlDbType.NVarChar, 50))
        Me.SqlCommand1.Parameters.Add(New System.Data.SqlClient.SqlParameter("@old", System.Data.SqlDbType.VarChar, 50))
        Me.SqlCommand1.Parameters.Add(New System.Data.SqlClient.SqlParameter("@new", System.Data.SqlDbType.VarChar, 50))
        Me.SqlCommand1.Parameters.Add(New System.Data.SqlClient.SqlParameter("@finish", System.Data.SqlDbType.Bit, 1, System.Data.ParameterDirection.Output, False, CType(0, Byte), CType(0, Byte), "", System.Data.DataRowVersion.Current, Nothing))
        '
        'SqlConnection1
        '
        Me.SqlConnection1.ConnectionString = CStr(Application("cntstr"))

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
    ''' Sets both cultures from PageBase.UserLanguage before LocRM is built, so the GetString calls
    ''' in the click handler return text in the user's language.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Threading.Thread.CurrentThread.CurrentCulture = Globalization.CultureInfo.CreateSpecificCulture(PageBase.UserLanguage())
        Threading.Thread.CurrentThread.CurrentUICulture = New Globalization.CultureInfo(PageBase.UserLanguage())
        LocRM = New Resources.ResourceManager("strings", GetType(ChangePasswordPage).Assembly)
    End Sub

    Private Sub SubmitButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles SubmitButton.Click
        ' Every outcome, success included, is reported the same way: a localized message goes into
        ' the "error" cookie and the browser is sent to error.aspx.
        Dim ck As New HttpCookie("error")
        Dim str2, oldpwd, str1, userid As String
        userid = Trim(Txtboxid.Value)
        If userid = "" Then
            ck.Value = LocRM.GetString("sryhm")
            Response.Cookies.Add(ck)
            ' Passing True ends the response after the redirect, so none of the later checks or
            ' the database call run for this request.
            Response.Redirect("error.aspx", True)
            Exit Sub
        End If
        oldpwd = OldPasswordBox.Value
        If oldpwd = "" Then
            ck.Value = LocRM.GetString("srmm")
            Response.Cookies.Add(ck)
            Response.Redirect("error.aspx", True)
            Exit Sub
        End If
        str2 = NewPasswordConfirmBox.Value
        str1 = NewPasswordBox.Value
        ' Mismatch is tested before emptiness, so two blank boxes pass here and are caught by the
        ' next check with the "srmm" message.
        If str2 <> str1 Then
            ck.Value = LocRM.GetString("mmbyz")
            Response.Cookies.Add(ck)
            Response.Redirect("error.aspx", True)
            Exit Sub
        End If
        If str2 = "" Then
            ck.Value = LocRM.GetString("srmm")
            Response.Cookies.Add(ck)
            Response.Redirect("error.aspx", True)
            Exit Sub
        End If
        ' Old and new passwords are both run through EncryptPassword with "md5", so @old and @new
        ' receive the hashed forms rather than the typed text.
        Dim tmp As New bravania.Web.vb.Security
        oldpwd = bravania.Web.vb.Security.EncryptPassword(oldpwd, "md5")
        str2 = bravania.Web.vb.Security.EncryptPassword(str2, "md5")

        SqlCommand1.Parameters.Item("@user").Value = userid
        SqlCommand1.Parameters.Item("@old").Value = oldpwd
        SqlCommand1.Parameters.Item("@new").Value = str2
        ' The connection is opened only around the single stored-procedure call.
        SqlConnection1.Open()
        SqlCommand1.ExecuteNonQuery()
        SqlConnection1.Close()
        ' @finish is an output bit filled by the call: True leads to the "czcg" message, and any
        ' other value leads to "yhmmcw".
        If SqlCommand1.Parameters.Item("@finish").Value = True Then
            ck.Value = LocRM.GetString("czcg")
            Response.Cookies.Add(ck)
            Response.Redirect("error.aspx", True)
        Else
            ck.Value = LocRM.GetString("yhmmcw")
            Response.Cookies.Add(ck)
            Response.Redirect("error.aspx", True)
        End If
    End Sub


End Class
