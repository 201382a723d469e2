Imports System.Collections.Generic
Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Web
Imports OpenQA.Selenium
Imports OpenQA.Selenium.Chrome

' A browser for the site that run.sh starts: cookies, GB2312 pages, and forms posted back with their
' view state and event validation fields. It keeps cookies as a browser does, including values with
' spaces, commas and UTF-8 text, which the framework's cookie container refuses or garbles.
Public Class Site

    Public Const Address As String = "http://127.0.0.1:8080"
    Private Shared ReadOnly Gb2312 As Encoding = Encoding.GetEncoding("gb2312")
    Private Shared signIns As Integer
    ' The hidden fields (view state, event validation) that a post back returns.
    Private Const HiddenField As String = "<input type=""hidden"" name=""(__[A-Z]+)"" id=""__[A-Z]+"" value=""([^""]*)"""

    Public ReadOnly Cookies As New Dictionary(Of String, String)()
    Public Page As String
    Public Url As String
    Public PathAndQuery As String
    ' The Accept-Language header of the pages this browser gets; Nothing sends none.
    Public Language As String = "zh-CN"

    ' The site counts sign-ins since it started and refuses the eleventh while unregistered.
    Public Shared Sub Restart()
        Dim start As New ProcessStartInfo("bash", Path.Combine(Db.Root, "run.sh") & " restart-site")
        start.UseShellExecute = False
        Process.Start(start).WaitForExit()
        signIns = 0
    End Sub

    Public Shared Sub UseUpSignIns()
        signIns = 10
    End Sub

    ' Restarts the site when fewer than count of its ten sign-ins are left, so that none of the next
    ' attempts is refused and no session of a test ends with a restart halfway.
    Public Shared Sub EnsureSignInLeft(Optional ByVal count As Integer = 1)
        If signIns + count > 10 Then Restart()
    End Sub

    ' Signs in through the log-on page, restarting the site first when its ten sign-ins are used up.
    Public Shared Function SignedIn(ByVal user As String, ByVal password As String) As Site
        EnsureSignInLeft()
        Dim browser As New Site()
        browser.SignIn(user, password)
        If browser.Url.EndsWith("/Default.aspx") Then signIns += 1
        Return browser
    End Function

    Public Sub SignIn(ByVal user As String, ByVal password As String)
        GetPage("/secure/logon.aspx")
        Post("/secure/logon.aspx", "UserNameInput", user, "PasswordInput", password, "SubmitButton", "提交")
    End Sub

    ' Debian's headless Chromium on the site, with this browser's cookies, for what the pages' scripts do.
    Public Function Chromium() As ChromeDriver
        Dim options As New ChromeOptions()
        options.BinaryLocation = "/usr/bin/chromium"
        options.AddArguments("--headless", "--no-sandbox", "--disable-gpu", "--disable-dev-shm-usage", "--disable-background-networking", "--disable-component-update", "--disable-sync", "--no-first-run")
        options.UnhandledPromptBehavior = UnhandledPromptBehavior.Accept
        Dim service As ChromeDriverService = ChromeDriverService.CreateDefaultService("/usr/bin", "chromedriver")
        service.SuppressInitialDiagnosticInformation = True
        Dim driver As New ChromeDriver(service, options)
        driver.Manage().Timeouts().ImplicitWait = TimeSpan.FromSeconds(10)
        driver.Navigate().GoToUrl(Address & "/lianxi.htm")
        Dim cookie As KeyValuePair(Of String, String)
        For Each cookie In Cookies
            driver.Manage().Cookies.AddCookie(New OpenQA.Selenium.Cookie(cookie.Key, cookie.Value, "/"))
        Next
        Return driver
    End Function

    ' Fills the named fields of Chromium's page (radio buttons and check boxes by their values, comma-separated).
    Public Shared Sub Fill(ByVal driver As ChromeDriver, ByVal ParamArray fields() As String)
        Dim i As Integer
        For i = 0 To fields.Length - 1 Step 2
            driver.ExecuteScript("var els = document.getElementsByName(arguments[0]); for (var i = 0; i < els.length; i++) { var e = els[i]; if (e.type == 'radio' || e.type == 'checkbox') e.checked = arguments[1].split(',').indexOf(e.value) >= 0; else e.value = arguments[1]; }", fields(i), fields(i + 1))
        Next
    End Sub

    ' Clicks the element and waits until its page has been replaced by the one the click loads.
    Public Shared Sub ClickAndWait(ByVal element As IWebElement)
        element.Click()
        Dim until As DateTime = DateTime.Now.AddSeconds(10)
        Do While DateTime.Now < until
            Try
                Dim shown As Boolean = element.Displayed
            Catch ex As StaleElementReferenceException
                Return
            Catch ex As UnknownErrorException When ex.Message.Contains("does not belong to the document")
                ' The element left the document while the page was being replaced.
                Return
            Catch ex As UnhandledAlertException
                ' The page the click loaded greets with an alert.
                Return
            End Try
            Threading.Thread.Sleep(100)
        Loop
    End Sub

    Public Function GetPage(ByVal path As String) As String
        Return Send(WebRequest.Create(Address & path))
    End Function

    ' Posts the form of the page last read, with its hidden fields and the given name/value pairs.
    Public Function Post(ByVal path As String, ByVal ParamArray fields() As String) As String
        Dim body As New StringBuilder()
        Dim given As New ArrayList()
        Dim i As Integer
        For i = 0 To fields.Length - 1 Step 2
            given.Add(fields(i))
        Next
        Dim hidden As Match
        For Each hidden In Regex.Matches(Page, HiddenField)
            If Not given.Contains(hidden.Groups(1).Value) Then body.Append(hidden.Groups(1).Value).Append("=").Append(HttpUtility.UrlEncode(HttpUtility.HtmlDecode(hidden.Groups(2).Value))).Append("&")
        Next
        For i = 0 To fields.Length - 1 Step 2
            body.Append(fields(i)).Append("=").Append(HttpUtility.UrlEncode(fields(i + 1), Gb2312)).Append("&")
        Next
        Dim request As HttpWebRequest = CType(WebRequest.Create(Address & path), HttpWebRequest)
        request.Method = "POST"
        request.ContentType = "application/x-www-form-urlencoded"
        Dim bytes() As Byte = Encoding.ASCII.GetBytes(body.ToString().TrimEnd("&"c))
        request.Headers.Add("Accept-Language", "zh-CN")
        AddCookies(request)
        Using stream As Stream = request.GetRequestStream()
            stream.Write(bytes, 0, bytes.Length)
        End Using
        Return Send(request)
    End Function

    ' Posts the form of the page last read as multipart/form-data, with one file.
    Public Function Upload(ByVal path As String, ByVal fileField As String, ByVal fileName As String, ByVal content() As Byte, ByVal ParamArray fields() As String) As String
        Dim boundary As String = "----bravania" & DateTime.Now.Ticks
        Dim body As New MemoryStream()
        Dim part = Sub(name As String, value As String)
                       Dim text As String = "--" & boundary & vbCrLf & "Content-Disposition: form-data; name=""" & name & """" & vbCrLf & vbCrLf & value & vbCrLf
                       Dim bytes() As Byte = Gb2312.GetBytes(text)
                       body.Write(bytes, 0, bytes.Length)
                   End Sub
        Dim hidden As Match
        For Each hidden In Regex.Matches(Page, HiddenField)
            part(hidden.Groups(1).Value, HttpUtility.HtmlDecode(hidden.Groups(2).Value))
        Next
        Dim i As Integer
        For i = 0 To fields.Length - 1 Step 2
            part(fields(i), fields(i + 1))
        Next
        Dim head() As Byte = Gb2312.GetBytes("--" & boundary & vbCrLf & "Content-Disposition: form-data; name=""" & fileField & """; filename=""" & fileName & """" & vbCrLf & "Content-Type: application/octet-stream" & vbCrLf & vbCrLf)
        body.Write(head, 0, head.Length)
        body.Write(content, 0, content.Length)
        Dim tail() As Byte = Encoding.ASCII.GetBytes(vbCrLf & "--" & boundary & "--" & vbCrLf)
        body.Write(tail, 0, tail.Length)
        Dim request As HttpWebRequest = CType(WebRequest.Create(Address & path), HttpWebRequest)
        request.Method = "POST"
        request.ContentType = "multipart/form-data; boundary=" & boundary
        request.Headers.Add("Accept-Language", "zh-CN")
        AddCookies(request)
        Using stream As Stream = request.GetRequestStream()
            body.WriteTo(stream)
        End Using
        Return Send(request)
    End Function

    Private Sub AddCookies(ByVal request As HttpWebRequest)
        Dim pairs As New List(Of String)
        Dim cookie As KeyValuePair(Of String, String)
        For Each cookie In Cookies
            pairs.Add(cookie.Key & "=" & cookie.Value)
        Next
        ' A browser sends UTF-8 cookie text as it is; the public setter refuses characters past ASCII.
        If pairs.Count > 0 Then GetType(WebHeaderCollection).GetMethod("ChangeInternal", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance, Nothing, New Type() {GetType(String), GetType(String)}, Nothing).Invoke(request.Headers, New Object() {"Cookie", String.Join("; ", pairs)})
    End Sub

    ' Keeps the cookies of a response: the Set-Cookie lines come joined by commas and read as Latin-1.
    Private Sub KeepCookies(ByVal response As HttpWebResponse)
        Dim joined As String = response.Headers.Get("Set-Cookie")
        If joined Is Nothing Then Return
        joined = Encoding.UTF8.GetString(Encoding.GetEncoding(28591).GetBytes(joined))
        Dim lines As New List(Of String)
        Dim piece As String
        For Each piece In Regex.Split(joined, "(?=,)")
            If lines.Count = 0 Then
                lines.Add(piece)
            ElseIf Not lines(lines.Count - 1).Contains("; path=") OrElse Not Regex.IsMatch(piece, "^, ?[^ ;,=]+=") Then
                lines(lines.Count - 1) &= piece
            Else
                lines.Add(piece.TrimStart(","c, " "c))
            End If
        Next
        Dim line As String
        For Each line In lines
            Dim nameValue As String = line.Split(New String() {"; "}, StringSplitOptions.None)(0)
            Dim name As String = nameValue.Substring(0, nameValue.IndexOf("="c))
            If line.Contains("expires=") AndAlso line.Contains(" 1999 ") Then
                Cookies.Remove(name)
            Else
                Cookies(name) = nameValue.Substring(name.Length + 1)
            End If
        Next
    End Sub

    ' Follows redirects itself, keeping the cookies of every response on the way.
    Private Function Send(ByVal request As HttpWebRequest) As String
        Dim hops As Integer
        For hops = 0 To 10
            request.AllowAutoRedirect = False
            If request.Headers("Accept-Language") Is Nothing AndAlso Language IsNot Nothing Then request.Headers.Add("Accept-Language", Language)
            If request.Headers("Cookie") Is Nothing Then AddCookies(request)
            request.Timeout = 120000
            Dim response As HttpWebResponse
            Try
                response = CType(request.GetResponse(), HttpWebResponse)
            Catch e As WebException When e.Response IsNot Nothing
                response = CType(e.Response, HttpWebResponse)
            End Try
            KeepCookies(response)
            Dim location As String = response.Headers("Location")
            Url = response.ResponseUri.AbsolutePath
            PathAndQuery = response.ResponseUri.PathAndQuery
            Using reader As New StreamReader(response.GetResponseStream(), Gb2312)
                Page = reader.ReadToEnd()
            End Using
            response.Close()
            If location Is Nothing Then Return Page
            request = CType(WebRequest.Create(New Uri(response.ResponseUri, location)), HttpWebRequest)
        Next
        Return Page
    End Function

End Class
