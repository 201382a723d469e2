Option Strict On
Option Explicit On 

Public Class exlist
    Inherits PageBase

    Protected WithEvents Lblmu As System.Web.UI.WebControls.Label

    Protected WithEvents Lbl As System.Web.UI.WebControls.Label
    Protected LocRM As System.Resources.ResourceManager

    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
    End Sub

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' Lists the year subfolders of exercise\id as links to epaperlist.aspx, which in turn lists
    ''' the XML files in one of them.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        System.Threading.Thread.CurrentThread.CurrentCulture = System.Globalization.CultureInfo.CreateSpecificCulture(PageBase.UserLanguage())
        System.Threading.Thread.CurrentThread.CurrentUICulture = New System.Globalization.CultureInfo(PageBase.UserLanguage())
        LocRM = New System.Resources.ResourceManager("strings", GetType(exlist).Assembly)

        Dim path As String = Request.QueryString.Item("id")
        ' Nothing from a missing id compares equal to "" in VB, so no links are written.
        If path <> "" Then
            Dim w As vb.writefile = New vb.writefile
            Dim nowpath As String = Server.MapPath(".") + "\"
            Dim mappath As String = nowpath + "exercise\" + path
            Try
                ' Out-of-folder ids such as "..\bin" raise DirectoryNotFoundException, which the
                ' empty Catch absorbs exactly like a missing folder.
                If Not IsInsideFolder(nowpath + "exercise\", mappath) Then
                    Throw New System.IO.DirectoryNotFoundException
                End If
                Dim dirs() As String = System.IO.Directory.GetDirectories(mappath)
                Dim Dir As String
                Dim yr As String
                ' Cleared once so the loop can append one link per subfolder; with no subfolders
                ' it stays empty.
                Lblmu.Text = ""
                For Each Dir In dirs
                    ' Only the last four characters of each full folder path are kept, e.g.
                    ' "...\exercise\math\2004" gives "2004"; this becomes both the label and the
                    ' folder name in the link.
                    yr = Microsoft.VisualBasic.Right(Dir, 4)
                    ' The link id "math\2004" is URL-encoded as one query value and read back by
                    ' epaperlist; the text is the year followed by the localized "year" string.
                    Lblmu.Text &= "<A href =epaperlist.aspx?id=" & Server.UrlEncode(path & "\" & yr) & ">" & yr & LocRM.GetString("year") & "</a>" + vbCrLf
                Next
            Catch e1 As System.IO.DirectoryNotFoundException

            End Try
        End If

    End Sub

    ''' <summary>
    ''' Same check as in epaperlist: full-path resolution, a trailing separator on the root, then a
    ''' case-insensitive prefix comparison; a target shorter than the root cannot be inside it.
    ''' </summary>
    Private Function IsInsideFolder(ByVal basePath As String, ByVal fullPath As String) As Boolean
        Dim root As String = System.IO.Path.GetFullPath(basePath.Replace("\"c, System.IO.Path.DirectorySeparatorChar))
        If Not root.EndsWith(System.IO.Path.DirectorySeparatorChar.ToString()) Then
            root &= System.IO.Path.DirectorySeparatorChar.ToString()
        End If
        Dim target As String = System.IO.Path.GetFullPath(fullPath.Replace("\"c, System.IO.Path.DirectorySeparatorChar))
        If target.Length < root.Length Then
            Return False
        End If
        Return String.Compare(target, 0, root, 0, root.Length, True, System.Globalization.CultureInfo.InvariantCulture) = 0
    End Function

End Class
