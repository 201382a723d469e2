Imports System.Xml
Imports bravania.Web.vb

''' <summary>
''' Handles posted answers. op=sm submits for grading and signs the user out, op=sv saves a draft
''' file, and any other op does nothing.
''' </summary>
Public Class submit
    Inherits PageBase
    Protected LocalResources As System.Resources.ResourceManager

#Region " Web Form 设计器生成的代码 "

    '该调用是 Web 窗体设计器所必需的。
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.SqlCommand1 = New System.Data.SqlClient.SqlCommand
        Me.SqlConnection1 = New System.Data.SqlClient.SqlConnection

        '
        'SqlCommand1
        '
        Me.SqlCommand1.Connection = Me.SqlConnection1

    End Sub

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        '搁置用户代码以初始化页。
        InitializeComponent()
    End Sub

#End Region

    Protected WithEvents SqlConnection1 As System.Data.SqlClient.SqlConnection
    Protected WithEvents SqlCommand1 As System.Data.SqlClient.SqlCommand

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        '在此处放置用户代码以初始化页面
        Dim type As String = Request.QueryString.Item("op")
        If type = "sv" Or type = "sm" Then
            ' Caching is disabled by setting the expiry a day in the past, Expires to 0, and
            ' no-cache headers.
            Response.Buffer = True
            Response.ExpiresAbsolute = DateAdd(DateInterval.Day, -1, Now)
            Response.Expires = 0
            Response.CacheControl = "no-cache"
            Response.AddHeader("Pragma", "No-Cache")
            System.Threading.Thread.CurrentThread.CurrentCulture = System.Globalization.CultureInfo.CreateSpecificCulture(PageBase.UserLanguage())
            System.Threading.Thread.CurrentThread.CurrentUICulture = New System.Globalization.CultureInfo(PageBase.UserLanguage())
            LocalResources = New System.Resources.ResourceManager("strings", GetType(submit).Assembly)

            SqlConnection1.ConnectionString = Application.Item("cntstr")
            Dim errHead As New System.Web.HttpCookie("error")
            Dim ExamID As String
            Try
                ' A missing "examid" cookie gives Nothing here, so reading Value throws. The
                ' handler answers with the "sjbwz" error message.
                ExamID = Request.Cookies.Get("examid").Value
            Catch objerr As System.NullReferenceException
                errHead.Value = LocalResources.GetString("sjbwz")
                Response.Cookies.Add(errHead)
                Response.Redirect("../error.aspx", True)
                Exit Sub
            End Try

            Dim userid, keyPlace As String
            ' The "_keyp" field selects the draft subfolder under paper_path and is also passed to
            ' chekkey.
            keyPlace = Request.Form.Item("_keyp")
            Try
                ' If the "user" cookie is missing, the exception leaves userid as Nothing and the
                ' user is sent to cjks.aspx.
                userid = Request.Cookies.Get("user").Value

            Catch
                If userid = Nothing Then
                    Response.Redirect("cjks.aspx")
                    Exit Sub
                End If
            End Try
            ' The command field is reused, so its parameters are cleared before @examid and
            ' @userid are added as inputs and the @jiaojuan bit is added as the output.
            SqlCommand1.Parameters.Clear()
            SqlCommand1.CommandText = "dbo.[submit]"
            SqlCommand1.CommandType = CommandType.StoredProcedure
            '添加参数
            SqlCommand1.Parameters.Add("@examid", SqlDbType.NVarChar, 50)
            SqlCommand1.Parameters.Item("@examid").Direction = ParameterDirection.Input

            SqlCommand1.Parameters.Add("@userid", SqlDbType.NVarChar, 20)
            SqlCommand1.Parameters.Item("@userid").Direction = ParameterDirection.Input

            SqlCommand1.Parameters.Add("@jiaojuan", SqlDbType.Bit, 1)
            SqlCommand1.Parameters.Item("@jiaojuan").Direction = ParameterDirection.Output

            '给参数赋值
            SqlCommand1.Parameters.Item("@examid").Value = ExamID
            SqlCommand1.Parameters.Item("@userid").Value = userid

            '交卷时标记考号是否存在
            If SqlConnection1.State = ConnectionState.Closed Then SqlConnection1.Open()
            SqlCommand1.ExecuteNonQuery()

            SqlConnection1.Close()

            ' When @jiaojuan comes back 0, the error text names the exam id and the user, and no
            ' answers are processed.
            If SqlCommand1.Parameters.Item("@jiaojuan").Value = 0 Then
                errHead.Value = LocalResources.GetString("zccj") & "<br>" & LocalResources.GetString("ksdh1") & ExamID & LocalResources.GetString("user") & userid
                Response.Cookies.Add(errHead)
                Response.Redirect("../error.aspx", True)
            Else
                Dim xmDoc As New XmlDocument

                ' The answer document starts as an empty KeyList root declared as GB2312.
                xmDoc.LoadXml("<?xml version='1.0' encoding='GB2312' ?><KeyList></KeyList>")

                Dim count, j As Short
                count = Request.Form.Count - 1
                ' Every posted field with a non-empty value becomes a StuKey element, including
                ' "_keyp" and any other form fields. For example, a1=B gives <StuKey Point="0"
                ' KeyId="a1">B</StuKey>. Temp is computed but not read.
                For j = 0 To count
                    Dim KeyNO, KeyValue As String
                    KeyNO = Request.Form.GetKey(j)
                    KeyValue = Request.Form.Item(KeyNO).ToString
                    If KeyValue = "" Then Continue For
                    Dim objElem As XmlElement
                    objElem = xmDoc.CreateElement("StuKey")
                    objElem.SetAttribute("Point", 0)
                    objElem.SetAttribute("KeyId", KeyNO)

                    Dim Temp As String
                    Temp = Left(KeyNO, 1)

                    objElem.InnerText = KeyValue
                    Dim root As XmlNode
                    root = xmDoc.SelectSingleNode("/KeyList")
                    root.AppendChild(objElem)
                Next
                Dim myScore As Single
                Select Case type
                    Case "sm"
                        Dim exam As New examrule
                        ' If chekkey returns False, the "mdferror" message is shown and nothing
                        ' further happens. Otherwise myScore is used for the message shown after
                        ' sign-out.
                        If exam.chekkey(Application.Item("paper_path").ToString, ExamID, userid, myScore, SqlConnection1, xmDoc, keyPlace) = False Then
                            errHead.Value = LocalResources.GetString("mdferror")
                            Response.Cookies.Add(errHead)
                            Response.Redirect("../error.aspx", True)
                            Exit Sub
                        End If
                        ' The session ends, all cookies are cleared, and the user is signed out.
                        ' The "error" cookie is set only after the clear, so it survives to tell
                        ' the user their objective-question score.
                        Session.Abandon()
                        Response.Cookies.Clear()
                        System.Web.Security.FormsAuthentication.SignOut()

                        Response.Cookies.Item("error").Value = "您的客观题成绩是" & myScore & "分"
                        ' The encoded script block is written to the response as is. It must be
                        ' handled as an opaque whole and not edited piece by piece.
                        Dim str As String = "<SCRIPT LANGUAGE='JScript.Encode'>#@~^3QEAAA==@#@&P~6E" & ChrW(9) & "mYbW" & ChrW(9) & "~ZKNnZKWVr" & _
                  ChrW(127) & "`/D.#@#@&P,~`@#@&P,P~P~-mD~/D.IDxxvEi@#@&~,P~P," & _
                  "WKD~v\mDPb'kODcVnxTY4R8ik@*x!pkO b@#@&,P,P~P~`@#@&~P,~P,P~" & _
                  "~kYD]O" & ChrW(9) & "_x/D.cm4mD;WN" & ChrW(127) & "bDck*i@#@&,P~~,PP,~k6P`bb~/DD" & ChrW(34) & _
                  "YU_xvmBIP@#@&P,P~~,P8@#@&,P~P,~M+O!D" & ChrW(9) & "P/DD" & ChrW(34) & "Oxp@#@&P,PN@#@&PP7CD" & _
                  ",+6axU+SPGlO+cbp@#@&P,n6aRdnDKkhnv+awcL" & ChrW(127) & _
                  "YPb:" & ChrW(127) & "`# +X2RT+OKb:nc*#i@#@&P,NW1;h+" & ChrW(9) & "Ycm" & _
                  "GWVr" & ChrW(127) & "'vh" & ChrW(127) & "8+XlhxE_+d^mwn`;G9+/KW0k+vBqnx$kUo,ZCGE##3vi" & ChrW(127) & "6wb.n/{B3+aw OKM\KUODbxLc*_B~I,wCY4xJBI@#@&,PzJl^nDD`ErnJbI@#@&P,Ak" & ChrW(9) & _
                  "NWS sW1lDkGxxEcR&+M.WMRCda6J@#@&,LX8AAA==^#~@</SCRIPT>"
                        Response.Write(str)

                    Case "sv"

                        Dim paperPath As String = Application.Item("paper_path").ToString
                        ' The draft path is paper_path + keyPlace + "\" + userid + ".xml". Because
                        ' keyPlace and userid come from the request, IsUnderFolder must confirm
                        ' that the path stays under paper_path before anything is written.
                        Dim draftFile As String = paperPath + keyPlace + "\" + userid + ".xml"
                        If Not IsUnderFolder(paperPath, draftFile) Then
                            errHead.Value = LocalResources.GetString("sjbwz")
                            Response.Cookies.Add(errHead)
                            Response.Redirect("../error.aspx", True)
                            Exit Sub
                        End If
                        ' The writer uses GB2312 to match the declaration. WriteContentTo emits
                        ' the document's children, which are the declaration and KeyList, and the
                        ' user is then returned to jxks.aspx.
                        Dim wr As New XmlTextWriter(draftFile, System.Text.Encoding.GetEncoding("gb2312"))
                        xmDoc.WriteContentTo(wr)
                        wr.Flush()
                        wr.Close()
                        Response.Redirect("jxks.aspx")

                End Select
            End If
        End If

    End Sub

    ''' <summary>
    ''' Both paths are resolved with GetFullPath, and the target must start with the root, compared
    ''' case-insensitively. An empty base falls back to the current directory plus a separator. For
    ''' example, with base D:\papers\, the path D:\papers\..\x.xml resolves to D:\x.xml and is
    ''' rejected.
    ''' </summary>
    Private Shared Function IsUnderFolder(ByVal baseFolder As String, ByVal filePath As String) As Boolean
        Dim root As String
        If baseFolder = "" Then
            root = System.IO.Directory.GetCurrentDirectory()
            If Not root.EndsWith(System.IO.Path.DirectorySeparatorChar.ToString()) Then
                root &= System.IO.Path.DirectorySeparatorChar
            End If
        Else
            root = System.IO.Path.GetFullPath(baseFolder)
        End If
        Return System.IO.Path.GetFullPath(filePath).StartsWith(root, StringComparison.OrdinalIgnoreCase)
    End Function

End Class
