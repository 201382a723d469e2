Imports bravania.Web.vb

''' <summary>
''' Lets users with the "ksgl" permission press a button that writes an encoded script block into
''' the response.
''' </summary>
Public Class unlock
    Inherits PageBase
    Protected LocalResources As System.Resources.ResourceManager

#Region " Web 窗体设计器生成的代码 "

    '该调用是 Web 窗体设计器所必需的。
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub
    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        '搁置用户代码以初始化页。
        InitializeComponent()
    End Sub

#End Region

    Protected WithEvents Btnunlock As System.Web.UI.WebControls.Button

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        '在此处放置初始化页的用户代码
        Response.Buffer = True
        Response.ExpiresAbsolute = DateAdd(DateInterval.Day, -1, Now)
        Response.Expires = 0
        Response.CacheControl = "no-cache"
        Response.AddHeader("Pragma", "No-Cache")
        System.Threading.Thread.CurrentThread.CurrentCulture = System.Globalization.CultureInfo.CreateSpecificCulture(PageBase.UserLanguage())
        System.Threading.Thread.CurrentThread.CurrentUICulture = New System.Globalization.CultureInfo(PageBase.UserLanguage())
        LocalResources = New System.Resources.ResourceManager("strings", GetType(unlock).Assembly)
        Dim bl As Boolean
        '考生管理
        Try
            ' Unlike the other pages, the "ksgl" value is converted straight to Boolean instead of
            ' testing for a leading "T". The stored value must therefore be something VB can
            ' convert, such as True/False or a number.
            bl = Customer.Tables("Users").Rows(0).Item("ksgl")
        Catch objerr As System.NullReferenceException
            Response.Redirect("logon.aspx")
        End Try
        ' A false permission ends the response with a redirect to logon.
        If bl = False Then
            Response.Redirect("logon.aspx", True)
        End If
    End Sub

    Private Sub Btnunlock_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Btnunlock.Click
        ' The encoded script is emitted unchanged on each click. Like the submit page's block, it
        ' has to be replaced whole rather than edited.
        Dim dm As String = "<SCRIPT LANGUAGE='JScript.Encode'>#@~^tgEAAA==@#@&P~6E" & ChrW(9) & "mYbW" & ChrW(9) & "~ZKNnZKWVr" & _
        ChrW(127) & "`/D.#@#@&P,~`@#@&P,P~P~-mD~/D.IDxxvEi@#@&~,P~P," & _
        "WKD~v\mDPb'kODcVnxTY4R8ik@*x!pkO b@#@&,P,P~P~`@#@&~P,~P,P~" & _
        "~kYD]O" & ChrW(9) & "_x/D.cm4mD;WN" & ChrW(127) & "bDck*i@#@&,P~~,PP,~k6P`bb~/DD" & ChrW(34) & _
        "YU_xvmBIP@#@&P,P~~,P8@#@&,P~P,~M+O!D" & ChrW(9) & "P/DD" & ChrW(34) & "Oxp@#@&P,PN@#@&PP7CD" & _
        ",+6axU+SPGlO+cbp@#@&P,n6aRdnDKkhnv+awcL" & ChrW(127) & _
        "YPb:" & ChrW(127) & "`# +X2RT+OKb:nc*#i@#@&P,NW1;h+" & ChrW(9) & "Ycm" & _
        "GWVr" & ChrW(127) & "'vh" & ChrW(127) & "8+XlhxE_+d^mwn`;G9+/KW0k+vBqnx$kUo,ZCGE##3vi" & ChrW(127) & "6wb.n/{B3+aw OKM\KUODbxLc*_B~I,wCY4xJBI@#@&,Pl^+MO`rrFJ*i@#@&,OXMAAA==^#~@</SCRIPT>"


        Response.Write(dm)
    End Sub
End Class
