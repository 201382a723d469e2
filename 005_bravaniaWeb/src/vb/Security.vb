Imports System.Reflection
Imports System.Web.Security
Imports System.Configuration

Namespace vb

    ''' <summary>
    ''' Groups shared helpers with instance members. The shared helpers look up the local IP, post
    ''' to a remote URL, check for a newer version and hash passwords. The instance members derive a
    ''' machine serial and validate a registration code from the "reg" app setting against it.
    ''' </summary>
    Public Class Security

        Public Shared Function getlocalip() As String
            Dim hostinfo As System.Net.IPAddress()
            Dim localIP As String = ""
            Dim i As Integer
            Dim ip1 As String
            Dim ip As String

            hostinfo = System.Net.Dns.GetHostByName(System.Net.Dns.GetHostName).AddressList
            For i = 0 To hostinfo.Length - 1
                localIP = hostinfo(i).ToString

                ' Seven characters of a dotted address is exactly the "192.168" prefix.
                ip1 = Left(localIP, 7)
                If Not (ip1 = "192.168") And Not (localIP = "127.0.0.1") Then
                    ip = localIP
                End If
            Next
            Return ip

        End Function

        ''' <summary>
        ''' Posts the username and address to a fixed URL unless the current local IP equals
        ''' localip. On success it returns True and writes the current IP back into localip, so
        ''' later calls from the same address skip the post.
        ''' </summary>
        Public Shared Function sendip(ByVal username As String, ByVal addr As String, ByRef localip As String) As Boolean

            Dim ip As String

            ip = getlocalip()
            ' Leaving here keeps the result at its default, False.
            If ip = localip Then
                Exit Function
            End If

            sendip = False

            Dim client2 As New System.Net.WebClient()
            Dim data2 As New System.Collections.Specialized.NameValueCollection()
            data2.Add("bravania", "vendor.example")
            data2.Add("username", username)
            data2.Add("rawurl", addr)
            Dim byt As Byte()
            Dim url As String = "http://www.vendor.example/list/chklogin.asp"
            ' Any failure in the upload jumps to L0, so sendip stays False and localip is
            ' unchanged.
            On Error GoTo L0
            byt = client2.UploadValues(url, "post", data2)
            sendip = True
            localip = ip

L0:

        End Function

        ''' <summary>
        ''' Downloads a text file whose first line is read as a version and whose second line is
        ''' read as a download URL. It returns an HTML link when that version exceeds this
        ''' assembly's file version; otherwise, or on any error, it returns an empty string.
        ''' </summary>
        Public Shared Function newver(ByVal url As String) As String
            Dim strUrl As String
            Dim strBuffer As String

            newver = ""
            On Error GoTo L0
            ''取得网上版本号，文件下载地址
            Dim uriObj As New System.Uri(url)
            Dim myReq As System.Net.WebRequest = System.Net.WebRequest.Create(uriObj)
            If TypeOf myReq Is System.Net.HttpWebRequest Then
                CType(myReq, System.Net.HttpWebRequest).UserAgent = ".NET Framework"
            End If
            Dim myResp As System.Net.WebResponse = myReq.GetResponse()
            Dim streamResp As System.IO.Stream = myResp.GetResponseStream()
            Dim ReadStream As New System.IO.StreamReader(streamResp, System.Text.Encoding.ASCII)
            strBuffer = ReadStream.ReadLine()
            strUrl = ReadStream.ReadLine()
            myResp.Close()

            ''取得本版本号
            Dim myFileVersionInfo As FileVersionInfo = FileVersionInfo.GetVersionInfo(System.Reflection.Assembly.GetExecutingAssembly.Location)
            ' Both versions are compared as strings, not as parsed version numbers.
            If strBuffer > myFileVersionInfo.FileVersion Then
                Return "<a href='" + strUrl + "' target=_new>网上有最新版" + strBuffer + "，请在此下载</a>"
            End If

L0:

        End Function

        ''' <summary>
        ''' FormsAuthentication returns the digest as an uppercase hex string. Any format other than
        ''' "sha1" or "md5" yields an empty string.
        ''' </summary>
        Public Shared Function EncryptPassword(ByVal password As String, ByVal passwordformate As String) As String
            If passwordformate = "sha1" Then
                Return FormsAuthentication.HashPasswordForStoringInConfigFile(password, "sha1")
            ElseIf passwordformate = "md5" Then
                Return FormsAuthentication.HashPasswordForStoringInConfigFile(password, "md5")
            Else
                Return ""
            End If
        End Function

        ''' <summary>
        ''' The serial is the MD5 hash of the first fixed drive's serial number, so it stays
        ''' constant on one machine while that drive is unchanged.
        ''' </summary>
        Public Function softserial() As String
            Dim did As String = GetDiskid()
            Return EncryptPassword(did, "md5")
        End Function

        ''' <summary>
        ''' Builds an expected string from the serial followed by the decimal character code of each
        ''' character in dwmc. It returns True only when that string equals the text decoded from
        ''' the "reg" setting.
        ''' </summary>
        Public Function CheckRegistration(ByVal dwmc As String) As Boolean

            Dim now4 As Date
            Dim now1 As Date

            Dim cfgstring, index1, Pstring, c62 As String
            Dim tmp1 As Short
            Dim tmp2 As Short
            Dim nowtime As Date
            Dim tmp3, tmp4 As Integer
            Dim index2 As String
            Dim tmp5 As Single
            Dim tmp6 As Single
            Dim tmp7 As Integer
            Dim a As Single

            nowtime = Now

            Dim hsid As String = ""
            index1 = softserial()

            ' The values computed in these Rnd loops are discarded; they only use time and advance
            ' the random sequence.
            For tmp4 = 0 To 800
                a = 3.1514 + Rnd()
            Next

            CheckRegistration = False

            hsid = ConfigurationSettings.AppSettings("reg")

            now4 = Now

            ' A missing or empty "reg" setting leaves the result False.
            If hsid = "" Then
                Exit Function
            Else
                ' If more than one second passed between the two timestamps, the loop below never
                ' ends and the method never returns.
                If DateAdd(DateInterval.Second, 1, nowtime) < now4 Then
                    Do
                        EncryptPassword(CStr(Rnd()), "sha1")
                    Loop
                End If
                For tmp1 = 0 To 80
                    tmp6 = 0.1514 + Rnd()
                Next
                ' The setting is first decoded from base 62 by l62, then passed through Decipher
                ' with a fixed key.
                c62 = l62(hsid)
                now1 = Now
                If DateAdd(DateInterval.Second, 2, now4) < now1 Then
                    Do
                        EncryptPassword(CStr(Rnd()), "sha1")
                    Loop
                End If

                ' Pstring starts unset and Decipher appends to it, so Pstring ends up holding
                ' exactly the decoded text.
                Decipher("d@@Ta5$xjcw", c62, Pstring)

                For tmp2 = 0 To 80
                    tmp5 = 0.1514 + Rnd()
                Next

                tmp3 = dwmc.Length
                index2 = index1
                For tmp7 = 1 To tmp3
                    ' Codes are appended without separators; for example, dwmc "AB" appends
                    ' "6566".
                    index2 = index2 & Asc(Mid(dwmc, tmp7, 1))
                Next
                If index2 = Pstring Then
                    CheckRegistration = True
                End If
            End If

        End Function

        ''' <summary>
        ''' Uses the COM Scripting FileSystemObject to return the serial number of the first drive
        ''' reported as fixed. With no fixed drive, nothing is returned.
        ''' </summary>
        Function GetDiskid() As String
            Dim fso As New Scripting.FileSystemObject()
            Dim d As Scripting.Drive

            For Each d In fso.Drives
                Dim dt As Scripting.DriveTypeConst = d.DriveType
                Select Case dt
                    Case Scripting.DriveTypeConst.Fixed
                        Return d.SerialNumber
                End Select
            Next

        End Function

        ''' <summary>
        ''' Splits text at each "-" and reads every piece as a base-62 number, then reads the joined
        ''' decimal string in three-digit groups, turning each group into one character.
        ''' </summary>
        Private Function l62(ByVal text As String) As String
            Dim t62 As Double
            Dim l62index As Integer
            Dim index As Integer
            Dim dtext As String
            Dim result As String
            Dim c As String
            Dim c62 As String
            Dim ttext As String
            l62index = 1

            ttext = text

            Do
                Dim pos As Integer = InStr(1, ttext, "-", CompareMethod.Text)
                If pos = 0 Then
                    c62 = ttext
                Else
                    c62 = Mid(ttext, 1, pos - 1)
                End If
                t62 = 0

                Dim k62 As Integer
                Dim i62 As Double
                For index = 1 To Len(c62)
                    c = Mid(c62, index, 1)
                    k62 = Asc(c)

                    ' Digits map 0-9 to 0-9, A-Z to 10-35 and a-z to 36-61. For example, "1A"
                    ' gives 1*62+10 = 72.
                    Select Case k62
                        Case Is < 58
                            i62 = k62 - 48
                        Case Is < 91
                            i62 = k62 - 55
                        Case Else
                            i62 = k62 - 61
                    End Select
                    i62 = i62 * 62 ^ (Len(c62) - index)
                    t62 = t62 + i62
                Next
                ' Prepending reverses the piece order: "1A-2" gives "72", then "2" & "72" = "272".
                dtext = Trim(Str(t62)) & dtext
                If pos = 0 Then
                    Exit Do
                Else
                    l62index = pos + 1
                    ttext = Mid(ttext, l62index)
                End If
            Loop

            l62index = 1
            Do
                c = Mid(dtext, l62index, 3)
                l62index = l62index + 3
                If Mid(CStr(1), CInt(c), 2) = "77" Then
                    c = Right(c, 1)
                End If
                ' A three-digit group starting with "7" keeps only its last two digits, so "765"
                ' becomes "65", which Chr turns into "A".
                If Len(c) = 3 And Mid(c, 1, 1) = "7" Then
                    c = Right(c, 2)
                End If
                result = result & Chr(Val(c))
                If l62index > Len(dtext) Then
                    Exit Do
                End If
            Loop

            Return result

        End Function

        ''' <summary>
        ''' Folds each character code into a Long by XORing it in twice with two rotating shift
        ''' amounts. s1 steps by 7 mod 19 and s2 by 13 mod 23. For the first character both shifts
        ''' are 0, so the two XORs cancel: 'A' gives 65 Xor 65 = 0.
        ''' </summary>
        Private Function NumericPassword(ByVal password As String) As Long
            Dim i As Integer
            Dim a As Long
            Dim s1 As Long
            Dim s2 As Long
            For i = 1 To Len(password)
                a = Asc(Mid(password, i, 1))
                NumericPassword = NumericPassword Xor (a * (2 ^ s1))
                NumericPassword = NumericPassword Xor (a * (2 ^ s2))
                s1 = (s1 + 7) Mod 19
                s2 = (s2 + 13) Mod 23
            Next
        End Function

        ''' <summary>
        ''' Calling Rnd(-1) before Randomize(r) reseeds VB's generator deterministically from the
        ''' password, so the same password replays the same offsets. Each printable character
        ''' (32-126) is shifted back by one offset modulo 95, and all other characters are dropped
        ''' from the output.
        ''' </summary>
        Private Sub Decipher(ByVal password As String, ByVal from_text As String, ByRef to_text As String)
            Dim i As Integer
            Dim a As Integer
            Dim r As Long
            ' Get the randomization number.
            r = NumericPassword(password)

            ' Use the password to initialize the random
            ' number generator.
            Rnd(-1)
            Randomize(r)
            For i = 1 To Len(from_text)
                ' Get the next character.
                a = Asc(Mid$(from_text, i, 1))

                ' If it is between 32 and 126, reverse the rotation.
                If a >= 32 And a <= 126 Then
                    a = a - 32
                    ' r is reused here for the per-character offset, a whole number from 0 to 95.
                    r = Int(96 * Rnd())
                    a = (a - r) Mod 95
                    ' VB's Mod keeps the sign of the dividend, so a negative result is wrapped
                    ' back. For example, a=3 and r=10 give -7, which wraps to 88, then 120, which
                    ' is "x".
                    If a < 0 Then a = a + 95
                    a = a + 32
                    to_text = to_text & Chr(a)
                End If
            Next i

        End Sub

    End Class

End Namespace
