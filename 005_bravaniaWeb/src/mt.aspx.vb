Imports System
Imports System.Data
Imports System.Data.SqlClient
Imports System.Drawing
Imports System.Web
Imports System.Web.SessionState
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports System.IO
Imports System.Windows.Forms
Imports System.Data.SqlTypes
Imports System.Data.SqlClient.SqlDataReader
'试卷所属媒体资源文件管理页面
Public Class MediaUploadPage
    Inherits PageBase
    ''' <summary>
    ''' Lets a user list and upload media files for one exam paper, kept under
    ''' examroot\medium\&lt;id&gt;\ in the web root, where &lt;id&gt; is the numeric id query-string
    ''' value. Page_Load sets the thread culture and loads the resource manager before any click
    ''' handler runs. Each handler reads its category subfolder names and messages from that
    ''' resource manager, so the folder names are localized resource strings. Four list handlers
    ''' each scan one category folder and write a table of links into FileListLabel. The upload
    ''' handler picks the category from the posted file's extension, saves the file there and
    ''' reports the result in Span1.
    ''' </summary>
    Protected Resources As System.Resources.ResourceManager
    Protected WithEvents ImageButton As System.Web.UI.WebControls.Button
    Protected WithEvents CartoonButton As System.Web.UI.WebControls.Button
    ''' <summary>
    ''' Base name for an upload; the extension is always taken from the posted file, so this box
    ''' must not hold a dot.
    ''' </summary>
    Protected WithEvents FileNameBox As System.Web.UI.WebControls.TextBox
    Protected WithEvents FileListLabel As System.Web.UI.WebControls.Label
    Protected WithEvents MessageLabel As System.Web.UI.WebControls.Label
    Protected WithEvents Span1 As System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents AudioButton As System.Web.UI.WebControls.Button
    Protected WithEvents Btnmovie As System.Web.UI.WebControls.Button
    ''' <summary>
    ''' File input whose PostedFile gives both the bytes saved and, through its client file name,
    ''' the extension that picks the category folder.
    ''' </summary>
    Protected WithEvents Fpath As System.Web.UI.HtmlControls.HtmlInputFile
    Protected WithEvents Button1 As System.Web.UI.WebControls.Button

#Region " Web 窗体设计器生成的代码 "

    '该调用是 Web 窗体设计器所必需的。
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    ''' <summary>
    ''' Runs in the Init stage, before Load and before any click handler; InitializeComponent has an
    ''' empty body here.
    ''' </summary>
    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        '不要删除或移动下面这行!!!
        InitializeComponent()
    End Sub

#End Region


    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' The culture is set before the ResourceManager is created, so every later GetString
        ' returns strings for the user's language, including the category folder names.
        System.Threading.Thread.CurrentThread.CurrentCulture = System.Globalization.CultureInfo.CreateSpecificCulture(PageBase.UserLanguage())
        System.Threading.Thread.CurrentThread.CurrentUICulture = New System.Globalization.CultureInfo(PageBase.UserLanguage())
        ' Runs on every request before postback click events, so Resources is always set when a
        ' handler uses it; strings come from the "strings" resources in the assembly that holds
        ' exlist.
        Resources = New System.Resources.ResourceManager("strings", GetType(exlist).Assembly)
    End Sub

    Private Sub ImageButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ImageButton.Click
        ' A non-numeric id makes the handler do nothing; a numeric one becomes a folder name under
        ' examroot\medium.
        Dim strpath As String = Request.QueryString("id")
        If Not IsNumeric(strpath) Then

        Else

            ' The category subfolder name is a resource string, so id 12 maps to
            ' examroot\medium\12\ followed by the image folder name for the current culture.
            strpath = strpath & "\" & Resources.GetString("img")

            Dim file As New bravania.Web.vb.writefile
            Dim sysPath As String
            ' MapPath("/") gives the site's physical root, and the relative media path is appended
            ' to it.
            sysPath = Server.MapPath("/")
            Dim myPath As String

            myPath = sysPath & "examroot\medium\" & strpath
            Dim i As Short
            Try
                ' GetFiles returns full physical paths; a missing folder raises
                ' DirectoryNotFoundException, which is caught below and leaves FileListLabel as it
                ' was.
                Dim files() As String = Directory.GetFiles(myPath)
                FileListLabel.Text = "<TABLE border=0 cellSpacing=0 cellPadding=0 width=100% border=0>" & vbCrLf
                i = 0
                For Each file1 As String In files

                    ' Keeps only the file name. For C:\site\examroot\medium\12\x\a.gif, each pass
                    ' cuts the text after the first backslash until InStr returns 0 and only a.gif
                    ' remains.
                    file1 = file1.Replace("/", "\")
                    Dim pos As Short = InStr(file1, "\")

                    Do While pos <> 0
                        file1 = Mid(file1, pos + 1)
                        pos = InStr(file1, "\")

                    Loop
                    ' Switches to URL slashes; only the first pass changes anything, because later
                    ' passes find no backslash.
                    strpath = Replace(strpath, "\", "/")
                    Dim flnk As String = "examroot/medium/" & strpath & "/"
                    FileListLabel.Text = FileListLabel.Text & "<tr><td>"
                    ' Entries get anchors named m0, m1, … so each copy link can pass its own
                    ' anchor to the page's cobylink script; the href is root-relative to the site.
                    FileListLabel.Text += "<A name='m" & i & "' href =/" & flnk & file1 & ">" & file1 & "</a>  " & "<A href=" & """" & "javascript:cobylink(m" & i & ")" & """>" & Resources.GetString("copylink") & "</a>" & vbCrLf
                    FileListLabel.Text = FileListLabel.Text & "</td></tr>"
                    i = i + 1
                Next
                ' The table is closed only after the loop, so an empty folder still yields an
                ' empty table that replaces the previous listing.
                FileListLabel.Text = FileListLabel.Text & "</TABLE>"
            Catch ex As System.IO.DirectoryNotFoundException

            End Try

        End If
    End Sub
    ''' <summary>
    ''' Same listing as ImageButton_Click, but for the folder named by the "wav" resource string.
    ''' </summary>
    Private Sub AudioButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles AudioButton.Click
        Dim strpath As String = Request.QueryString("id")
        If Not IsNumeric(strpath) Then

        Else

            strpath = strpath & "\" & Resources.GetString("wav")

            Dim file As New bravania.Web.vb.writefile
            Dim sysPath As String
            sysPath = Server.MapPath("/")
            Dim myPath As String

            myPath = sysPath & "examroot\medium\" & strpath
            Dim i As Short
            Try
                Dim files() As String = Directory.GetFiles(myPath)
                FileListLabel.Text = "<TABLE border=0 cellSpacing=0 cellPadding=0 width=100% border=0>" & vbCrLf
                i = 0
                For Each file1 As String In files

                    file1 = file1.Replace("/", "\")
                    Dim pos As Short = InStr(file1, "\")

                    Do While pos <> 0
                        file1 = Mid(file1, pos + 1)
                        pos = InStr(file1, "\")

                    Loop
                    strpath = Replace(strpath, "\", "/")
                    Dim flnk As String = "examroot/medium/" & strpath & "/"
                    FileListLabel.Text = FileListLabel.Text & "<tr><td>"
                    FileListLabel.Text += "<A name='m" & i & "' href =/" & flnk & file1 & ">" & file1 & "</a>  " & "<A href=" & """" & "javascript:cobylink(m" & i & ")" & """>" & Resources.GetString("copylink") & "</a>" & vbCrLf
                    FileListLabel.Text = FileListLabel.Text & "</td></tr>"
                    i = i + 1
                Next
                FileListLabel.Text = FileListLabel.Text & "</TABLE>"
            Catch ex As System.IO.DirectoryNotFoundException

            End Try

        End If
    End Sub
    ''' <summary>
    ''' Same listing as ImageButton_Click, but for the folder named by the "cartoon" resource
    ''' string.
    ''' </summary>
    Private Sub CartoonButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CartoonButton.Click
        Dim strpath As String = Request.QueryString("id")
        If Not IsNumeric(strpath) Then

        Else

            strpath = strpath & "\" & Resources.GetString("cartoon")

            Dim file As New bravania.Web.vb.writefile
            Dim sysPath As String
            sysPath = Server.MapPath("/")
            Dim myPath As String

            myPath = sysPath & "examroot\medium\" & strpath
            Dim i As Short
            Try
                Dim files() As String = Directory.GetFiles(myPath)
                FileListLabel.Text = "<TABLE border=0 cellSpacing=0 cellPadding=0 width=100% border=0>" & vbCrLf
                i = 0
                For Each file1 As String In files

                    file1 = file1.Replace("/", "\")
                    Dim pos As Short = InStr(file1, "\")

                    Do While pos <> 0
                        file1 = Mid(file1, pos + 1)
                        pos = InStr(file1, "\")

                    Loop
                    strpath = Replace(strpath, "\", "/")
                    Dim flnk As String = "examroot/medium/" & strpath & "/"
                    FileListLabel.Text = FileListLabel.Text & "<tr><td>"
                    FileListLabel.Text += "<A name='m" & i & "' href =/" & flnk & file1 & ">" & file1 & "</a>  " & "<A href=" & """" & "javascript:cobylink(m" & i & ")" & """>" & Resources.GetString("copylink") & "</a>" & vbCrLf
                    FileListLabel.Text = FileListLabel.Text & "</td></tr>"
                    i = i + 1
                Next
                FileListLabel.Text = FileListLabel.Text & "</TABLE>"
            Catch ex As System.IO.DirectoryNotFoundException

            End Try

        End If
    End Sub
    ''' <summary>
    ''' Validates the name, derives the extension from the client file name, maps it to a category
    ''' folder, creates that folder if needed, and saves the upload without overwriting an existing
    ''' file.
    ''' </summary>
    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click

        ' Checks run in order and stop at the first failure: an empty name, then an ASCII space, a
        ' full-width space or a slash, then any dot, since the extension is appended later from
        ' the posted file.
        If FileNameBox.Text = "" Then
            Span1.InnerHtml = "Error: you must enter a file name"
        ElseIf InStr(FileNameBox.Text, " ") Or InStr(FileNameBox.Text, "　") Or InStr(FileNameBox.Text, "/") Or InStr(FileNameBox.Text, "\") Then
            Span1.InnerHtml = Resources.GetString("filename")
        ElseIf InStr(FileNameBox.Text, ".") Then
            Span1.InnerHtml = Resources.GetString("wjm")
        Else
            Dim objDirInfo As DirectoryInfo
            Dim fileType As String
            Dim fileExt As String
            Dim pos As Byte
            ' Only the last five characters are searched for a dot. So video.mpeg gives .mpeg, and
            ' clip.rm gives ip.rm, where the dot is at position 3, giving .rm. A name with no dot
            ' in its last five characters gets an empty extension and is rejected below.
            fileType = Right(Fpath.PostedFile.FileName, 5)
            pos = InStr(fileType, ".")
            If pos = 0 Then
                fileExt = ""
            Else
                ' Lowercased so that .JPG and .jpg fall into the same category.
                fileExt = Mid$(fileType, pos).ToLower
            End If
            Dim objFileInfo As System.IO.FileInfo
            Dim LastExtCNTime As String
            Dim strpath As String = Request.QueryString("id")
            ' A non-numeric id returns silently, before any file system access.
            If Not IsNumeric(strpath) Then Return
            Dim myPath As String

            myPath = Server.MapPath("/")
            ' Extensions map to the same resource folder names the list buttons use, so an upload
            ' shows up under the matching list; any other extension stops with an error message.
            If fileExt = ".gif" Or fileExt = ".bmp" Or fileExt = ".jpeg" Or fileExt = ".jpg" Then
                LastExtCNTime = Resources.GetString("img")
            ElseIf fileExt = ".swf" Then
                LastExtCNTime = Resources.GetString("cartoon")
            ElseIf fileExt = ".mdi" Or fileExt = ".rmi" Or fileExt = ".wav" Or fileExt = ".mp3" Then
                LastExtCNTime = Resources.GetString("wav")
            ElseIf fileExt = ".asf" Or fileExt = ".rm" Or fileExt = ".mpeg" Or fileExt = ".avi" Then
                LastExtCNTime = Resources.GetString("movie")
            Else
                Span1.InnerHtml = Resources.GetString("wjlx")

                Return
            End If
            Dim fname, fpathstr As String
            Dim flnk As String
            ' The relative path is kept apart from the physical one so it can be turned into a URL
            ' after saving.
            fpathstr = "examroot\medium\" & strpath & "\" & LastExtCNTime & "\"
            myPath &= fpathstr

            objDirInfo = New DirectoryInfo(myPath)
            Try
                ' The category folder is created on the first upload; an access error writes a
                ' message straight into the response and aborts.
                If Not objDirInfo.Exists Then
                    objDirInfo.Create()
                End If
            Catch ex As UnauthorizedAccessException
                Response.Write(Resources.GetString("ioerror"))
                Return
            End Try

            fname = FileNameBox.Text & fileExt
            objFileInfo = New System.IO.FileInfo(myPath & fname)
            ' A file with the same name and extension is reported and left untouched instead of
            ' being overwritten.
            If objFileInfo.Exists Then
                Span1.InnerHtml = Resources.GetString("wjcz")

            Else
                ' An empty client file name means no file was selected.
                If Fpath.PostedFile.FileName <> "" Then
                    Try
                        Fpath.PostedFile.SaveAs(myPath & fname)
                        ' Converted to forward slashes for the src and href values written below.
                        fpathstr = Replace(fpathstr, "\", "/")

                        ' Compares against the same resource strings that set LastExtCNTime, so
                        ' one of the four cases runs; images are previewed inline, and other
                        ' categories get a plain link.
                        Select Case LastExtCNTime
                            Case Resources.GetString("img")
                                ' The image is named upload1 so the copy link can reach it as
                                ' Form1.upload1.
                                Span1.InnerHtml = "<img name='upload1' src=/" & fpathstr & fname & ">"
                                Span1.InnerHtml += "  <A href=" & """" & "javascript:cobylink(Form1.upload1)" & """>" & Resources.GetString("copylink") & "</a><br>" & vbCrLf

                                Span1.InnerHtml += "File uploaded successfully to <b>" & myPath & fname & "</b> on the Web server"
                            Case Resources.GetString("cartoon")
                                flnk = "<OBJECT codeBase=http://download.macromedia.com/pub/shockwave/cabs/flash/swflash.cab#version=4,0,2,0 classid=clsid:D27CDB6E-AE6D-11cf-96B8-444553540000 height=72 width=755>" & _
                                   "\r\n<PARAM NAME=Src VALUE=/" & fpathstr & fname & ">" & _
                                   "\r\n</OBJECT>\r\n"
                                ' The link is named upload1 so the copy link next to it can pass
                                ' it to cobylink.
                                Span1.InnerHtml = "<a name='upload1' href=/" & fpathstr & fname & ">" & fname & "</a>"
                                Span1.InnerHtml += "  <A href=" & """" & "javascript:cobylink(upload1)" & """>" & Resources.GetString("copylink") & "</a><br>" & vbCrLf

                                Span1.InnerHtml += "File uploaded successfully to <b>" & myPath & fname & "</b> on the Web server"
                            Case Resources.GetString("wav")
                                Span1.InnerHtml = "<a name='upload1' href=/" & fpathstr & fname & ">" & fname & "</a>"
                                Span1.InnerHtml += "  <A href=" & """" & "javascript:cobylink(upload1)" & """>" & Resources.GetString("copylink") & "</a><br>" & vbCrLf

                                Span1.InnerHtml += "File uploaded successfully to <b>" & myPath & fname & "</b> on the Web server"
                            Case Resources.GetString("movie")
                                Span1.InnerHtml = "<a name='upload1' href=/" & fpathstr & fname & ">" & fname & "</a>"

                                Span1.InnerHtml += "  <A href=" & """" & "javascript:cobylink(upload1)" & """>" & Resources.GetString("copylink") & "</a><br>" & vbCrLf

                                Span1.InnerHtml += "File uploaded successfully to <b>" & myPath & fname & "</b> on the Web server"
                        End Select
                    Catch ex As Exception
                        ' Any save failure shows the target path and the full exception text in
                        ' Span1.
                        Span1.InnerHtml = "Error saving file <b>" & myPath & fname & "</b><br>" & ex.ToString()
                    End Try

                Else
                    Span1.InnerHtml = "Error: you must select a file"
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Same listing as ImageButton_Click, but for the folder named by the "movie" resource string.
    ''' </summary>
    Private Sub Btnmovie_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Btnmovie.Click
        Dim strpath As String = Request.QueryString("id")
        If Not IsNumeric(strpath) Then

        Else

            strpath = strpath & "\" & Resources.GetString("movie")

            Dim file As New bravania.Web.vb.writefile
            Dim sysPath As String
            sysPath = Server.MapPath("/")
            Dim myPath As String

            myPath = sysPath & "examroot\medium\" & strpath
            Dim i As Short
            Try
                Dim files() As String = Directory.GetFiles(myPath)
                FileListLabel.Text = "<TABLE border=0 cellSpacing=0 cellPadding=0 width=100% border=0>" & vbCrLf
                i = 0
                For Each file1 As String In files

                    file1 = file1.Replace("/", "\")
                    Dim pos As Short = InStr(file1, "\")

                    Do While pos <> 0
                        file1 = Mid(file1, pos + 1)
                        pos = InStr(file1, "\")

                    Loop
                    strpath = Replace(strpath, "\", "/")
                    Dim flnk As String = "examroot/medium/" & strpath & "/"
                    FileListLabel.Text = FileListLabel.Text & "<tr><td>"
                    FileListLabel.Text += "<A name='m" & i & "' href =/" & flnk & file1 & ">" & file1 & "</a>  " & "<A href=" & """" & "javascript:cobylink(m" & i & ")" & """>" & Resources.GetString("copylink") & "</a>" & vbCrLf
                    FileListLabel.Text = FileListLabel.Text & "</td></tr>"
                    i = i + 1
                Next
                FileListLabel.Text = FileListLabel.Text & "</TABLE>"
            Catch ex As System.IO.DirectoryNotFoundException

            End Try

        End If
    End Sub

End Class
