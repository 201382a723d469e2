Imports System.Xml

Public Class epaperlist
    Inherits PageBase

    Protected WithEvents Lbl As System.Web.UI.WebControls.Label
    Protected WithEvents Fpath As System.Web.UI.HtmlControls.HtmlInputFile
    Protected WithEvents Button1 As System.Web.UI.WebControls.Button
    Protected WithEvents Lblmu As System.Web.UI.WebControls.Label
    Protected WithEvents TBfn As System.Web.UI.WebControls.TextBox
    Protected WithEvents Span1 As System.Web.UI.HtmlControls.HtmlGenericControl
    ''' <summary>
    ''' Created on each load from the "strings" resources of the assembly that holds exlist; the
    ''' listing below does not read from it.
    ''' </summary>
    Protected LocRM As System.Resources.ResourceManager

    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub


    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Culture and UI culture both follow PageBase.UserLanguage for this request, so formatting
        ' and any resource lookups use the user's language.
        System.Threading.Thread.CurrentThread.CurrentCulture = System.Globalization.CultureInfo.CreateSpecificCulture(PageBase.UserLanguage())
        System.Threading.Thread.CurrentThread.CurrentUICulture = New System.Globalization.CultureInfo(PageBase.UserLanguage())
        LocRM = New System.Resources.ResourceManager("strings", GetType(exlist).Assembly)

        ' A missing id reads as Nothing, which VB compares as equal to "", so no list is built and
        ' the label is left unchanged.
        Dim path As String = Request.QueryString.Item("id")
        If path <> "" Then
            Dim w As vb.writefile = New vb.writefile
            Dim nowpath As String = Server.MapPath(".") + "\"
            ' id is a relative path under the exercise folder, in the form exlist builds, e.g.
            ' "math\2004".
            Dim mappath As String = nowpath + "exercise\" + path
            Try
                ' An id that climbs out of exercise, such as "..\bin", fails this check and goes
                ' through the empty Catch below just like a missing folder, leaving the label
                ' unchanged.
                If Not IsInsideFolder(nowpath + "exercise\", mappath) Then
                    Throw New System.IO.DirectoryNotFoundException
                End If
                Dim fls() As String = System.IO.Directory.GetFiles(mappath)
                Dim fl As String
                Dim newfl As String
                Lblmu.Text = "<TABLE border=0 cellSpacing=0 cellPadding=0 width=100% border=0>" + vbCrLf

                ' i counts only the XML files listed; an even count means the next cell starts a
                ' new row, so the links fill a two-column table.
                Dim i As Short
                i = 0
                For Each fl In fls
                    If i Mod 2 = 0 Then
                        Lblmu.Text += "<tr>"
                    End If


                    If Microsoft.VisualBasic.Right(fl, 4) = ".xml" Then
                        fl = fl.Replace("/", "\")
                        ' Strips everything up to the last backslash, e.g.
                        ' "...\exercise\math\2004\news.xml" becomes "news.xml".
                        Dim loc As Short = InStr(fl, "\")
                        While (loc <> 0)
                            fl = Microsoft.VisualBasic.Mid(fl, loc + 1)
                            loc = InStr(fl, "\")
                        End While
                        ' The link text drops the ".xml" extension, giving "news".
                        newfl = Microsoft.VisualBasic.Left(fl, Len(fl) - 4)
                        Lblmu.Text += "<td>"
                        ' The href is relative to this page and URL-encodes the file name in
                        ' UTF-8, while the id part is inserted as given.
                        Lblmu.Text &= "<A href =exercise/" & path & "/" & HttpUtility.UrlEncode(fl, System.Text.Encoding.UTF8) & ">" & newfl & "</a>" + vbCrLf
                        Lblmu.Text += "</td>"
                        i += 1

                        If i Mod 2 = 0 Then
                            Lblmu.Text += "</tr>"
                        End If

                    End If

                Next
                ' With an odd count, e.g. three files, the last row gets an empty second cell and
                ' is closed.
                If i Mod 2 = 1 Then
                    Lblmu.Text += "<td></td></tr>"
                End If

                Lblmu.Text += "</TABLE>"
            Catch e1 As System.IO.DirectoryNotFoundException

            End Try
        End If

    End Sub

    ''' <summary>
    ''' Resolves both paths with GetFullPath so "." and ".." segments collapse, then does a
    ''' case-insensitive prefix match against the base folder with a trailing separator, so a
    ''' sibling such as "exercise2" does not count as inside "exercise".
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
