' Turns a stored exam paper into two XML files, a display paper (.xml) and a grading key (.kml),
' and later moves that pair into an exercise archive while loading each question into the
' database. exampaperxml reads the paper header through a stored procedure, checks the owner, then
' hands the paper body to the recursive paperxml. paperxml fetches every test's text and answer
' through a per-class procedure, adds a describe block to the test and builds a matching
' TestQuestions entry under a GradeRule root. ExerciseXml reads both files back, checks the
' participant count, copies them into exercise\<subject>\<year>, records the path and calls
' enterstor, which matches each test to its key entry by a class letter plus the test id and
' inserts it through a per-class procedure. Answers sit in the key in encodUtf form and decodUtf
' turns them back into text, and all methods share the caller's SqlConnection, opening and closing
' it around each command.
Imports System
Imports System.IO
Imports System.Security.Permissions
Imports System.Text
Imports Microsoft.VisualBasic
Imports System.Data
Imports System.data.sqlclient
Imports System.Data.OleDb

Imports Microsoft.Web.UI
Imports Microsoft.Web.UI.WebControls
Imports System.Xml
Imports System.Xml.Xsl
Imports System.Web
Imports System.Web.UI.Page
Imports System.Web.HttpUtility
Imports System.Web.httprequest
Imports bravania.DataAccess
Imports bravania.Common
Imports bravania.BusinessFacade

Namespace vb
''' <summary>
''' Has no fields, so an instance carries no state; the shared methods create one only to reach
''' paperxml, decodUtf and encodUtf, which are instance methods.
''' </summary>
Public Class writefile
    Public Shared Function Newexam(ByVal local As Boolean, ByRef rv As Integer, ByVal examid As String, ByVal author As String, ByVal dwid As Int64, ByVal kksj As DateTime, ByVal kssc As Int16, ByVal jc As Boolean, ByVal cnt As SqlConnection, ByVal kh1 As String, ByVal kh2 As String, ByVal dsh As String) As Boolean
        Dim cmd As New SqlCommand
        Dim result As Boolean = False
        cmd.CommandText = "dbo.[newexam]"
        cmd.CommandType = CommandType.StoredProcedure
        cmd.Connection = cnt
        ' The procedure's return code is bound here but never read; the caller sees only the
        ' @afect output.
        cmd.Parameters.Add(New SqlParameter("@RETURN_VALUE", SqlDbType.Int, 4, ParameterDirection.ReturnValue, False, CType(10, Byte), CType(0, Byte), "", DataRowVersion.Current, Nothing))
        cmd.Parameters.Add(New SqlParameter("@ksid", SqlDbType.NVarChar, 50))
        cmd.Parameters.Add(New SqlParameter("@zz", SqlDbType.NVarChar, 20))
        cmd.Parameters.Add(New SqlParameter("@dwid", SqlDbType.BigInt, 8, ParameterDirection.Input, False, CType(19, Byte), CType(0, Byte), "", DataRowVersion.Current, Nothing))
        cmd.Parameters.Add(New SqlParameter("@jc", SqlDbType.Bit, 1))
        cmd.Parameters.Add(New SqlParameter("@kksj", SqlDbType.DateTime, 8))
        ' The end time is sent as smalldatetime, which SQL Server keeps to the minute, so seconds
        ' in the computed end time are rounded while @kksj keeps full datetime precision.
        cmd.Parameters.Add(New SqlParameter("@jssj", SqlDbType.SmallDateTime, 4, ParameterDirection.Input, False, CType(10, Byte), CType(0, Byte), "", DataRowVersion.Current, Nothing))
        cmd.Parameters.Add(New SqlParameter("@kh1", SqlDbType.NVarChar, 20))
        cmd.Parameters.Add(New SqlParameter("@kh2", SqlDbType.NVarChar, 20))
        cmd.Parameters.Add(New SqlParameter("@afect", SqlDbType.Int))
        cmd.Parameters.Add(New SqlParameter("@dsh", SqlDbType.Char, 1))
        cmd.Parameters.Add(New SqlParameter("@local", SqlDbType.Bit, 1))
        ' Only @afect is an output; its value becomes readable once ExecuteNonQuery returns and is
        ' copied into rv below.
        cmd.Parameters("@afect").Direction = ParameterDirection.Output
        cmd.Parameters("@dsh").Value = dsh
        cmd.Parameters("@ksid").Value = examid
        cmd.Parameters("@local").Value = local
        cmd.Parameters("@kh1").Value = kh1
        cmd.Parameters("@kh2").Value = kh2
        cmd.Parameters("@zz").Value = author
        cmd.Parameters("@dwid").Value = dwid
        cmd.Parameters("@kksj").Value = kksj
        ' End time is start plus kssc minutes: a kksj of 09:00 with kssc 90 gives 10:30. kssc is
        ' an Int16, so lengths reach at most 32767 minutes.
        cmd.Parameters("@jssj").Value = DateAdd(DateInterval.Minute, kssc, kksj)
        cmd.Parameters("@jc").Value = jc
        ' Opening only when closed lets a caller pass either an open or a closed connection.
        If cnt.State = ConnectionState.Closed Then cnt.Open()
        Try
            ' Retrieving the result from the stored procedure
            cmd.ExecuteNonQuery()

        Catch objException As SqlException
            ' Error path: nothing has set the result yet, so Exit Function returns False and rv
            ' keeps whatever value the caller passed in. Only SqlException is handled here.
            If cnt.State = ConnectionState.Open Then
                cnt.Close()

            End If
            Exit Function
        End Try
        ' Closing before reading the output is fine, because output values are held in the
        ' parameter object once the command has completed.
        cnt.Close()
        ' rv receives @afect through late conversion from Object, so the procedure is expected to
        ' set it to a number.
        rv = cmd.Parameters("@afect").Value
        result = True
        Return result
    End Function
    ''' <summary>
    ''' Exports paper sjid as a pair of files named after examid, a display paper (.xml) and a
    ''' grading key (.kml). Returns True only when both were written. Returns False when author is
    ''' not the paper's owner, when a directory cannot be created for lack of rights, or when any
    ''' test fails inside paperxml. An empty examid means an exercise export, which picks a
    ''' different folder and file name.
    ''' </summary>
    Public Shared Function exampaperxml(ByVal filepath As String, ByVal sjid As Int64, ByVal author As String, ByVal examid As String, ByVal cnt As SqlConnection) As Boolean
        Dim cmd As New SqlCommand
        cmd.CommandText = "dbo.sjmsg"
        cmd.CommandType = CommandType.StoredProcedure
        cmd.Parameters.Add("@sjid", SqlDbType.BigInt)
        cmd.Parameters("@sjid").Direction = ParameterDirection.Input
        cmd.Parameters("@sjid").Value = sjid
        cmd.Connection = cnt
        ' Opened without a state check, so the connection must be closed on entry or Open throws;
        ' it is closed again as soon as the header is read.
        cnt.Open()
        ' Sequential access requires columns to be read in ascending ordinal order, which the
        ' reads below follow from 0 to 5.
        Dim reader As SqlDataReader = cmd.ExecuteReader(CommandBehavior.SequentialAccess)
        Dim kcid As Int64
        Dim times As Date
        Dim sjtm, namesign, xmltext As String
        Dim minrange, maxrange As Int16
        Dim result As Boolean = False
        ' Columns map as 0 subject id, 1 paper title, 2 owner sign, 3 the paper XML body, 4 and 5
        ' the lower and upper range. Without a row every field keeps its default, and the owner
        ' check below decides what happens next.
        If reader.Read Then
            kcid = reader.GetSqlInt64(0).Value
            sjtm = reader.GetSqlString(1).Value
            namesign = reader.GetSqlString(2).Value
            xmltext = reader.GetSqlString(3).Value
            minrange = reader.GetSqlInt16(4).Value
            maxrange = reader.GetSqlInt16(5).Value

        End If
        reader.Close()
        cnt.Close()

        ' Owner check: only the account recorded on the paper may export it. A mismatch returns
        ' False before anything touches the disk.
        If author <> namesign Then Exit Function
        Dim sb As New StringBuilder
        Dim keypath As String
        ' times is read once and supplies the year and month in the generated exam id and in the
        ' key path.
        times = Now
        ' Exercise export: files go to exercise\<subject>\<year>\ under filepath, and the name is
        ' title, underscore, author, year, month. Title U3 and author t01 in March give U3_t01,
        ' then the year digits, then 3; the month is not zero-padded. keypath stays unset, so the
        ' key directory below resolves to filepath itself.
        If examid = "" Then
            sb.Append("exercise\" & kcid & "\" & Year(Now) & "\")
            examid = sjtm & "_" & author & Year(times) & Month(times)


        Else
            ' Named exam: sb stays empty, so both files land directly in filepath, while a folder
            ' stukey\<year>\<month>\<examid> is created and its relative path is recorded in the
            ' paper.
            keypath = "stukey\" & Year(times) & "\" & Month(times) & "\" & examid

        End If

        ' The path ends with a backslash and FullName keeps it, which is why the file name below
        ' is built by plain concatenation with examid.
        Dim dir As New DirectoryInfo(filepath & "\" & sb.ToString)
        ' Only missing rights are handled, and they become a False result; other IO errors reach
        ' the caller.
        Try
            If Not dir.Exists Then
                dir.Create()
            End If
        Catch err As UnauthorizedAccessException
            Exit Function
        End Try
        Dim tempxml As New XmlDocument
        ' The stored body is wrapped in an XML declaration and a stylesheet instruction so the
        ' saved paper opens styled through 4.xsl. The body must have a paper root with a main
        ' child, which is selected next.
        tempxml.LoadXml("<?xml version='1.0' encoding='GB2312' ?><?xml-stylesheet type='text/xsl' href='/examroot/css/4.xsl'?>" & xmltext)
        Dim xml As New XmlDocument
        ' The recursion starts at main with class 0, and each theme below main sets the class for
        ' its own tests.
        Dim paperroot As XmlNode = tempxml.SelectSingleNode("/paper/main")
        ' The key document starts as an empty GradeRule root, and paperxml appends one
        ' TestQuestions entry per test to it.
        xml.LoadXml("<?xml version='1.0' encoding='GB2312' ?><GradeRule></GradeRule>")

        ' total goes ByRef through every recursive call and ends as the sum of all points. Tests
        ' worth 2 and 3.5 plus a fill-in test with points 1,1 give 7.5.
        Dim total As Single = 0
        Dim ws As New writefile
        Dim result2 = ws.paperxml(total, cnt, sjid, tempxml, paperroot, xml, 0)
        ' A failure anywhere in the tree abandons the export; folders created above remain, but no
        ' file is written.
        If result2 = False Then Exit Function
        ' Base name without extension; .xml and .kml are appended when the writers are opened.
        Dim filename As String = dir.FullName & examid

        Dim titlenode As XmlElement = tempxml.CreateElement("title")
        titlenode.InnerText = examid
        Dim totalnode As XmlElement = tempxml.CreateElement("total")
        ' The Single total becomes text through VB conversion, so 7.5 is written as 7.5 and 7 as
        ' 7.
        totalnode.InnerText = total
        Dim minrangenode As XmlElement = tempxml.CreateElement("rangestart")
        Dim maxrangenode As XmlElement = tempxml.CreateElement("rangeend")

        Dim kcidnode As XmlElement = tempxml.CreateElement("subject")
        kcidnode.InnerText = kcid
        minrangenode.InnerText = minrange
        maxrangenode.InnerText = maxrange
        Dim keypathnode As XmlElement = tempxml.CreateElement("keypath")
        Dim keyDir As New DirectoryInfo(filepath & "\" & keypath)

        ' In the exercise case keypath is Nothing, so this points at filepath itself, which
        ' normally exists already.
        Try
            If Not keyDir.Exists Then
                keyDir.Create()
            End If
        Catch err As UnauthorizedAccessException
            Exit Function
        End Try
        keypathnode.InnerText = keypath
        Dim relativepath As XmlNode = tempxml.DocumentElement
        ' The absolute XPath finds main whatever the context node is; main has to be a direct
        ' child of the root for InsertBefore to accept it.
        Dim previousNode As XmlNode = relativepath.SelectSingleNode("/paper/main")
        ' Each insert goes directly before main, so the header ends up in insertion order: total,
        ' title, subject, rangestart, rangeend, keypath, then ver. ExerciseXml later reads subject
        ' and both ranges from here and replaces title.
        relativepath.InsertBefore(totalnode, previousNode)
        relativepath.InsertBefore(titlenode, previousNode)
        relativepath.InsertBefore(kcidnode, previousNode)
        relativepath.InsertBefore(minrangenode, previousNode)
        relativepath.InsertBefore(maxrangenode, previousNode)
        relativepath.InsertBefore(keypathnode, previousNode)
        Dim verNode As XmlElement = tempxml.CreateElement("ver")
        verNode.InnerText = "1.0"
        relativepath.InsertBefore(verNode, previousNode)
        ' Both writers use gb2312 to match the declarations in the two documents, and
        ' WriteContentTo emits the declaration and the stylesheet instruction along with the
        ' elements.
        Dim paperwriter As New XmlTextWriter(filename & ".xml", System.Text.Encoding.GetEncoding("gb2312"))
        tempxml.WriteContentTo(paperwriter)
        Dim keywriter As New XmlTextWriter(filename & ".kml", System.Text.Encoding.GetEncoding("gb2312"))
        xml.WriteContentTo(keywriter)
        ' A file is complete on disk only after its writer is flushed and closed.
        paperwriter.Flush()
        paperwriter.Close()
        keywriter.Flush()
        keywriter.Close()


        result = True
        Return (result)

    End Function

    ''' <summary>
    ''' Moves a finished exam's paper and key from paperPath into the exercise archive and loads its
    ''' questions into the database. The result is "error" only when the archive year folder cannot
    ''' be created; every other path returns Nothing. paperPath must end with a separator, because
    ''' the file names are built by concatenation.
    ''' </summary>
    Public Shared Function ExerciseXml(ByVal paperPath As String, ByVal examid As String, ByVal cnt As SqlConnection, ByVal rootpath As String, ByVal author As String) As String
        Dim filePath As String = paperPath & examid
        ' A sibling directory whose name is examid with a leading dot marks a run that stopped
        ' midway. paperPath D:\p\ with examid E1 gives D:\p\.E1.
        Dim fileProcessFlag As String = paperPath & "." & examid
        Dim dir As New DirectoryInfo(fileProcessFlag)

        '判断上一次是是否正确处理了文件已经出现错误，如果存在fileProcessFlag路径则应该清空其中的内容（以供下次处理）

        If dir.Exists Then
            ' After the marker is removed this call returns Nothing without touching the paper or
            ' the key, so those files wait for the next call.
            dir.Delete(True)
            Exit Function
        End If

        '保存exam过程中路径
        Dim PXmlName As String = filePath & ".xml"
        Dim KXmlName As String = filePath & ".kml"
        Dim xmlPath As New FileInfo(PXmlName)
        Dim xmlKPath As New FileInfo(KXmlName)
        ' If either file is missing, the whole block is skipped and the clean-up at the end
        ' deletes whichever one does exist.
        If xmlPath.Exists And xmlKPath.Exists Then
            Dim ReKey As New examrule
            Call ReKey.chekzero(paperPath, cnt, examid)

            Dim RXmlKReader As New XmlDocument
            RXmlKReader.Load(KXmlName)
            '下载试卷xml读取器
            Dim RXmlReader As New XmlDocument
            RXmlReader.Load(PXmlName)

            Dim xmlSubject As XmlNodeList = RXmlReader.SelectNodes("/paper/subject")

            ' The header values that exampaperxml wrote are converted implicitly from text, so
            ' each element must hold a plain number; only the first match is used.
            Dim kcidStr As Int64 = xmlSubject(0).InnerXml
            Dim xmlrangestart As XmlNodeList = RXmlReader.SelectNodes("/paper/rangestart")
            ' minRange and maxRange are Int16 here but enterstor takes them as Byte, so both must
            ' lie between 0 and 255 when they are passed on.
            Dim minRange As Int16 = xmlrangestart(0).InnerXml
            Dim xmlrangend As XmlNodeList = RXmlReader.SelectNodes("/paper/rangeend")
            Dim maxRange As Int16 = xmlrangend(0).InnerXml
            ' This exit comes before the clean-up at the end, so both files stay in paperPath.
            If kcidStr = 0 Then
                '用于在迁移旧系统中，如果没读取到科目，则不保存

                Exit Function
            Else
                ' The GradeRule root goes to enterstor, which removes entries from it as tests are
                ' matched.
                Dim RXmlKRechecknum As XmlNode = RXmlKReader.SelectSingleNode("/GradeRule")
                '检查考试中realname是否为0，若为0则中断程序
                Dim cmd As New SqlCommand
                cmd.Connection = cnt
                cmd.CommandText = "dbo.examrenshu"
                cmd.CommandType = CommandType.StoredProcedure
                cmd.Parameters.Add("@examid", SqlDbType.NVarChar, 50)
                cmd.Parameters("@examid").Direction = ParameterDirection.Input
                cmd.Parameters.Add("@renshu", SqlDbType.Int)
                cmd.Parameters("@renshu").Direction = ParameterDirection.Output
                cmd.Parameters("@examid").Value = examid
                cnt.Open()
                cmd.ExecuteNonQuery()
                cnt.Close()
                ' @renshu is read from the output parameter after the connection closes. It is
                ' later passed as enterstor's Int16 count, so it must stay within 32767.
                Dim renshu As Integer = cmd.Parameters("@renshu").Value
                ' Zero participants drops the exam entirely: both files are deleted and nothing is
                ' archived or loaded.
                If renshu = 0 Then
                    If xmlPath.Exists Then
                        xmlPath.Delete()
                    End If
                    If xmlKPath.Exists Then
                        xmlKPath.Delete()
                    End If

                    Exit Function
                End If
                Dim RMain As XmlNode = RXmlReader.SelectSingleNode("/paper/main")

                ' rootpath must end with a separator; rootpath D:\w\ with subject 12 gives
                ' D:\w\exercise\12\<year>.
                Dim pathRoot As String = rootpath & "exercise\"
                Dim sPath As String = kcidStr & "\" & Year(Now)
                Dim yearsPath As String = pathRoot & sPath

                Dim ypath As New DirectoryInfo(yearsPath)
                Try
                    If Not ypath.Exists Then
                        ypath.Create()
                    End If

                Catch err As UnauthorizedAccessException
                    ' The only result other than Nothing; the paper and key stay in paperPath.
                    Return "error"
                End Try
                '得到考题xml名称固定命名方式“考题编号_出题人账号_出题年月.xml”
                Dim xmlName As String = examid & "_" & author & Year(Now) & Month(Now)


                '将考题名写入数据库
                cmd.Parameters.Clear()
                ' The command is reused with a new procedure, so its parameters were cleared first
                ' to keep the examrenshu ones from being sent along.
                cmd.CommandText = "dbo.paperpath"
                cmd.CommandType = CommandType.StoredProcedure
                cmd.Parameters.Add("@examid", SqlDbType.NVarChar, 50)
                cmd.Parameters("@examid").Direction = ParameterDirection.Input
                cmd.Parameters.Add("@path", SqlDbType.NVarChar, 150)
                cmd.Parameters("@path").Direction = ParameterDirection.Input
                cmd.Parameters("@examid").Value = examid
                ' The stored path is relative to the exercise root and has no extension, for
                ' example 12\<year>\E1_t01<year>3.
                cmd.Parameters("@path").Value = sPath & "\" & xmlName
                cnt.Open()
                cmd.ExecuteNonQuery()
                cnt.Close()
                '特地在xms文件修改考题名称(考题路径+发布日期+发布批次)
                Dim previousNode As XmlNode = RXmlReader.DocumentElement
                Dim newTitleNode As XmlElement = RXmlReader.CreateElement("title")
                newTitleNode.InnerText = xmlName
                Dim oldtitleNode As XmlNode = previousNode.SelectSingleNode("/paper/title")
                previousNode.ReplaceChild(newTitleNode, oldtitleNode)
                ' The archived pair keeps gb2312 encoding and shares one base name, differing only
                ' in extension.
                Dim RPaperOut As New XmlTextWriter(ypath.FullName & "\" & xmlName & ".xml", System.Text.Encoding.GetEncoding("gb2312"))
                RXmlReader.WriteTo(RPaperOut)
                RPaperOut.Flush()
                RPaperOut.Close()
                ' The key is saved before enterstor runs, so enterstor's removals of matched
                ' entries change only the in-memory copy and the archived .kml keeps every entry.
                Dim RKeyOut As New XmlTextWriter(ypath.FullName & "\" & xmlName & ".kml", System.Text.Encoding.GetEncoding("gb2312"))
                RXmlKReader.WriteTo(RKeyOut)
                RKeyOut.Flush()
                RKeyOut.Close()

                '执行xml录入数据库方法
                Call enterstor(examid, cnt, RMain, renshu, minRange, maxRange, kcidStr, RXmlKRechecknum)
            End If
        End If
        ' Reached after a full archive and load, or when the pair was incomplete; in both cases
        ' the source files in paperPath are removed.
        If xmlPath.Exists Then
            xmlPath.Delete()
        End If
        If xmlKPath.Exists Then
            xmlKPath.Delete()
        End If
        Exit Function
    End Function
    ''' <summary>
    ''' Inserts every test under papernode into the database through one shitiruku procedure per
    ''' class and looks up each test's error count through stcwrs. mink, maxk, kcid and zrenshu are
    ''' copied onto each insert. Every test of classes 0 to 5 needs a matching entry in keyNode,
    ''' because the search loops stop only on a match; without one the index runs past the list and
    ''' an exception ends the call.
    ''' </summary>
    Public Shared Sub enterstor(ByVal examid As String, ByVal cnt As SqlConnection, ByVal papernode As XmlNode, ByVal zrenshu As Int16, ByVal mink As Byte, ByVal maxk As Byte, ByVal kcid As Int64, ByVal keyNode As XmlNode)
        ' The absolute path selects every TestQuestions in the key document. The list is selected
        ' again after each removal so its indexes match the entries still present.
        Dim keyTests As XmlNodeList = keyNode.SelectNodes("/GradeRule/TestQuestions")
        Dim kecmd As SqlCommand
        Dim stastcmd As SqlCommand
        kecmd = New SqlCommand
        kecmd.Connection = cnt
        stastcmd = New SqlCommand
        stastcmd.Connection = cnt
        ' stcwrs is prepared once and reused. Per test only @tx, the class as a digit, and @stid
        ' change, and its @cwrenshu output becomes the insert's @crenshu.
        stastcmd.CommandText = "dbo.stcwrs"
        stastcmd.CommandType = CommandType.StoredProcedure
        stastcmd.Parameters.Add("@examid", SqlDbType.NVarChar, 50)
        stastcmd.Parameters("@examid").Direction = ParameterDirection.Input
        stastcmd.Parameters.Add("@tx", SqlDbType.Char, 1)
        stastcmd.Parameters("@tx").Direction = ParameterDirection.Input
        stastcmd.Parameters.Add("@stid", SqlDbType.BigInt)
        stastcmd.Parameters("@stid").Direction = ParameterDirection.Input
        stastcmd.Parameters.Add("@cwrenshu", SqlDbType.BigInt)
        stastcmd.Parameters("@cwrenshu").Direction = ParameterDirection.Output
        Dim ws As New writefile
        ' Every child of main, and every child of each theme, is cast to XmlElement, so both
        ' levels must contain only elements; XmlDocument drops whitespace-only text when loading
        ' with default settings.
        For Each teststyle As XmlElement In papernode
            If teststyle.Name = "theme" Then
                ' Classes 0 to 5 and 8 have branches below; a test of any other class passes
                ' through without a database call.
                Dim tcls As Byte = teststyle.GetAttribute("class")
                For Each testnode As XmlElement In teststyle
                    If testnode.Name = "test" Then

                        ' The id is combined with a class letter to find the key entry: a for
                        ' class 0, b for 1, c for 2, d for 3, e for 4 and f for 5.
                        Dim sid As Int64 = testnode.GetAttribute("id")
                        stastcmd.Parameters("@examid").Value = examid
                        Dim key As String
                        Dim a, b, c, d, e, f, content As String
                        Select Case tcls
                            Case 0
                                ' The parameters are rebuilt for every test, because each class
                                ' uses a different procedure and parameter set on the same command
                                ' object.
                                kecmd.Parameters.Clear()
                                kecmd.CommandText = "dbo.shitiruku"
                                kecmd.CommandType = CommandType.StoredProcedure
                                kecmd.Parameters.Add("@timu", SqlDbType.NVarChar, 450)
                                kecmd.Parameters("@timu").Direction = ParameterDirection.Input
                                kecmd.Parameters.Add("@kemu", SqlDbType.BigInt)
                                kecmd.Parameters("@kemu").Direction = ParameterDirection.Input
                                kecmd.Parameters.Add("@a", SqlDbType.NVarChar, 450)
                                kecmd.Parameters("@a").Direction = ParameterDirection.Input
                                kecmd.Parameters.Add("@b", SqlDbType.NVarChar, 450)
                                kecmd.Parameters("@b").Direction = ParameterDirection.Input
                                kecmd.Parameters.Add("@c", SqlDbType.NVarChar, 450)
                                kecmd.Parameters("@c").Direction = ParameterDirection.Input
                                kecmd.Parameters.Add("@d", SqlDbType.NVarChar, 450)
                                kecmd.Parameters("@d").Direction = ParameterDirection.Input
                                kecmd.Parameters.Add("@e", SqlDbType.NVarChar, 450)
                                kecmd.Parameters("@e").Direction = ParameterDirection.Input
                                kecmd.Parameters.Add("@f", SqlDbType.NVarChar, 450)
                                kecmd.Parameters("@f").Direction = ParameterDirection.Input
                                kecmd.Parameters.Add("@key", SqlDbType.Char, 1)
                                kecmd.Parameters("@key").Direction = ParameterDirection.Input
                                kecmd.Parameters.Add("@mink", SqlDbType.SmallInt)
                                kecmd.Parameters("@mink").Direction = ParameterDirection.Input
                                kecmd.Parameters.Add("@maxk", SqlDbType.SmallInt)
                                kecmd.Parameters("@maxk").Direction = ParameterDirection.Input
                                kecmd.Parameters.Add("@zrenshu", SqlDbType.Int)
                                kecmd.Parameters("@zrenshu").Direction = ParameterDirection.Input
                                kecmd.Parameters.Add("@crenshu", SqlDbType.Int)
                                kecmd.Parameters("@crenshu").Direction = ParameterDirection.Input
                                kecmd.Parameters("@kemu").Value = kcid
                                kecmd.Parameters("@mink").Value = mink
                                kecmd.Parameters("@maxk").Value = maxk
                                kecmd.Parameters("@zrenshu").Value = zrenshu
                                ' Question text and options come from the describe block that
                                ' paperxml appended to the test, so each of these children must
                                ' exist.
                                content = testnode.SelectSingleNode("describe/content").InnerText
                                a = testnode.SelectSingleNode("describe/contenta").InnerText
                                b = testnode.SelectSingleNode("describe/contentb").InnerText
                                c = testnode.SelectSingleNode("describe/contentc").InnerText
                                d = testnode.SelectSingleNode("describe/contentd").InnerText
                                e = testnode.SelectSingleNode("describe/contente").InnerText
                                f = testnode.SelectSingleNode("describe/contentf").InnerText

                                ' Linear search for the entry whose first QuestionSerial is a plus
                                ' the id, for example a57 for test 57.
                                Dim p As Int16 = 0
                                Do
                                    Dim KeyNodeID As String = keyTests.Item(p).SelectSingleNode("descendant::TestQuestion/QuestionSerial").InnerXml
                                    If KeyNodeID = "a" & sid Then
                                        key = keyTests.Item(p).SelectSingleNode("descendant::TestQuestion/Key").InnerXml

                                        '&此处要以删除的方法而不是标记删除
                                        keyNode.RemoveChild(keyTests.Item(p))
                                        ' Removing the matched entry shortens later searches;
                                        ' RemoveChild works because each TestQuestions is a direct
                                        ' child of the GradeRule node passed in.
                                        keyTests = keyNode.SelectNodes("/GradeRule/TestQuestions")
                                        Exit Do
                                    End If
                                    p = p + 1
                                Loop

                                stastcmd.Parameters("@tx").Value = "0"

                                stastcmd.Parameters("@stid").Value = sid

                                cnt.Open()
                                stastcmd.ExecuteNonQuery()
                                cnt.Close()
                                ' The output is read after the connection is closed and converted
                                ' implicitly to Int32, so the procedure must return a number.
                                Dim crenshu As Int32 = stastcmd.Parameters("@cwrenshu").Value
                                kecmd.Parameters("@crenshu").Value = crenshu
                                kecmd.Parameters("@timu").Value = content

                                kecmd.Parameters("@a").Value = a

                                kecmd.Parameters("@b").Value = b

                                kecmd.Parameters("@c").Value = c

                                kecmd.Parameters("@d").Value = d

                                kecmd.Parameters("@e").Value = e

                                kecmd.Parameters("@f").Value = f

                                ' The key is kept in the comma-separated form made by encodUtf and
                                ' is turned back into text here before it goes into the
                                ' one-character @key.
                                kecmd.Parameters("@key").Value = ws.decodUtf(key)
                                cnt.Open()
                                kecmd.ExecuteNonQuery()
                                cnt.Close()
                                Exit Select
                            ' Same flow as class 0, with serial prefix b.
                            Case 1
                                kecmd.Parameters.Clear()
                                kecmd.CommandText = "dbo.shitiruku1"
                                kecmd.CommandType = CommandType.StoredProcedure
                                kecmd.Parameters.Add("@timu", SqlDbType.NVarChar, 450)
                                kecmd.Parameters("@timu").Direction = ParameterDirection.Input
                                kecmd.Parameters.Add("@kemu", SqlDbType.BigInt)
                                kecmd.Parameters("@kemu").Direction = ParameterDirection.Input
                                kecmd.Parameters.Add("@a", SqlDbType.NVarChar, 450)
                                kecmd.Parameters("@a").Direction = ParameterDirection.Input
                                kecmd.Parameters.Add("@b", SqlDbType.NVarChar, 450)
                                kecmd.Parameters("@b").Direction = ParameterDirection.Input
                                kecmd.Parameters.Add("@c", SqlDbType.NVarChar, 450)
                                kecmd.Parameters("@c").Direction = ParameterDirection.Input
                                kecmd.Parameters.Add("@d", SqlDbType.NVarChar, 450)
                                kecmd.Parameters("@d").Direction = ParameterDirection.Input
                                kecmd.Parameters.Add("@e", SqlDbType.NVarChar, 450)
                                kecmd.Parameters("@e").Direction = ParameterDirection.Input
                                kecmd.Parameters.Add("@f", SqlDbType.NVarChar, 450)
                                kecmd.Parameters("@f").Direction = ParameterDirection.Input
                                ' Unlike class 0, the key parameter here takes up to six
                                ' characters, so a key of several letters fits.
                                kecmd.Parameters.Add("@key", SqlDbType.VarChar, 6)
                                kecmd.Parameters("@key").Direction = ParameterDirection.Input
                                kecmd.Parameters.Add("@mink", SqlDbType.SmallInt)
                                kecmd.Parameters("@mink").Direction = ParameterDirection.Input
                                kecmd.Parameters.Add("@maxk", SqlDbType.SmallInt)
                                kecmd.Parameters("@maxk").Direction = ParameterDirection.Input
                                kecmd.Parameters.Add("@zrenshu", SqlDbType.Int)
                                kecmd.Parameters("@zrenshu").Direction = ParameterDirection.Input
                                kecmd.Parameters.Add("@crenshu", SqlDbType.Int)
                                kecmd.Parameters("@crenshu").Direction = ParameterDirection.Input
                                kecmd.Parameters("@kemu").Value = kcid
                                kecmd.Parameters("@mink").Value = mink
                                kecmd.Parameters("@maxk").Value = maxk
                                kecmd.Parameters("@zrenshu").Value = zrenshu
                                Dim content1, a1, b1, c1, d1, e1, f1 As String
                                content1 = testnode.SelectSingleNode("describe/content").InnerText
                                a1 = testnode.SelectSingleNode("describe/contenta").InnerText
                                b1 = testnode.SelectSingleNode("describe/contentb").InnerText
                                c1 = testnode.SelectSingleNode("describe/contentc").InnerText
                                d1 = testnode.SelectSingleNode("describe/contentd").InnerText
                                e1 = testnode.SelectSingleNode("describe/contente").InnerText
                                f1 = testnode.SelectSingleNode("describe/contentf").InnerText
                                Dim p As Int16 = 0
                                Do
                                    Dim KeyNodeID As String = keyTests.Item(p).SelectSingleNode("descendant::TestQuestion/QuestionSerial").InnerXml
                                    If KeyNodeID = "b" & sid Then
                                        key = keyTests.Item(p).SelectSingleNode("descendant::TestQuestion/Key").InnerXml

                                        '&此处要以删除的方法而不是标记删除
                                        keyNode.RemoveChild(keyTests.Item(p))
                                        keyTests = keyNode.SelectNodes("/GradeRule/TestQuestions")
                                        Exit Do
                                    End If
                                    p = p + 1
                                Loop

                                stastcmd.Parameters("@tx").Value = "1"
                                stastcmd.Parameters("@stid").Value = sid
                                cnt.Open()
                                stastcmd.ExecuteNonQuery()
                                cnt.Close()
                                Dim crenshu As Int32 = stastcmd.Parameters("@cwrenshu").Value
                                kecmd.Parameters("@crenshu").Value = crenshu
                                kecmd.Parameters("@timu").Value = content1

                                kecmd.Parameters("@a").Value = a1

                                kecmd.Parameters("@b").Value = b1

                                kecmd.Parameters("@c").Value = c1

                                kecmd.Parameters("@d").Value = d1

                                kecmd.Parameters("@e").Value = e1

                                kecmd.Parameters("@f").Value = f1

                                kecmd.Parameters("@key").Value = ws.decodUtf(key)

                                cnt.Open()
                                kecmd.ExecuteNonQuery()
                                cnt.Close()
                                Exit Select
                            ' Fill-in tests: paperxml stored one TestQuestions entry per test
                            ' holding a Rules block and one TestQuestion per blank. This branch
                            ' rebuilds the rule string and the original question text from them.
                            Case 2
                                kecmd.Parameters.Clear()
                                kecmd.CommandText = "dbo.shitiruku2"
                                kecmd.CommandType = CommandType.StoredProcedure
                                kecmd.Parameters.Add("@timu", SqlDbType.NVarChar, 450)
                                kecmd.Parameters("@timu").Direction = ParameterDirection.Input
                                kecmd.Parameters.Add("@rule", SqlDbType.VarChar, 1000)
                                kecmd.Parameters("@rule").Direction = ParameterDirection.Input
                                kecmd.Parameters.Add("@kemu", SqlDbType.BigInt)
                                kecmd.Parameters("@kemu").Direction = ParameterDirection.Input
                                kecmd.Parameters.Add("@tnxz", SqlDbType.Int)
                                kecmd.Parameters("@tnxz").Direction = ParameterDirection.Input
                                kecmd.Parameters.Add("@mink", SqlDbType.SmallInt)
                                kecmd.Parameters("@mink").Direction = ParameterDirection.Input
                                kecmd.Parameters.Add("@maxk", SqlDbType.SmallInt)
                                kecmd.Parameters("@maxk").Direction = ParameterDirection.Input
                                kecmd.Parameters.Add("@zrenshu", SqlDbType.Int)
                                kecmd.Parameters("@zrenshu").Direction = ParameterDirection.Input
                                kecmd.Parameters.Add("@crenshu", SqlDbType.Int)
                                kecmd.Parameters("@crenshu").Direction = ParameterDirection.Input
                                kecmd.Parameters("@kemu").Value = kcid
                                kecmd.Parameters("@mink").Value = mink
                                kecmd.Parameters("@maxk").Value = maxk
                                kecmd.Parameters("@zrenshu").Value = zrenshu
                                Dim content2 As String
                                content2 = testnode.SelectSingleNode("describe/content").InnerText
                                ' tnxz counts the blanks filled back into the text and is sent as
                                ' @tnxz; rulekey collects the rule string in the layout that
                                ' paperxml parses.
                                Dim tnxz As Int32 = 0
                                Dim rulekey As String = ""
                                Dim quesnum As XmlNodeList
                                Dim z As Int16 = 0
                                ' Search by prefix: a blank serial such as c57_2 is cut before the
                                ' underscore to c57 and compared with c plus the id. Only the
                                ' first TestQuestion of each entry is checked.
                                Do
                                    Dim qzstr As String = keyTests.Item(z).SelectSingleNode("descendant::TestQuestion/QuestionSerial").InnerXml
                                    ' Serials without an underscore, such as those of other
                                    ' classes, are passed over.
                                    Dim po As Byte = InStr(qzstr, "_")
                                    If po <> 0 Then
                                        qzstr = Left(qzstr, po - 1)
                                        If qzstr = "c" & sid Then

                                            ' All blanks of the entry, in document order, are held
                                            ' in quesnum before the entry is removed; the detached
                                            ' nodes stay readable for the loop below.
                                            quesnum = keyTests.Item(z).SelectNodes("descendant::TestQuestion")
                                            Dim ruleset As XmlNodeList = keyTests.Item(z).SelectNodes("descendant::Rules/Rule")

                                            '&此处要以删除的方法而不是标记删除
                                            keyNode.RemoveChild(keyTests.Item(z))
                                            keyTests = keyNode.SelectNodes("/GradeRule/TestQuestions")

                                            Dim i, k, runum As Byte
                                            Dim ruleset2 As XmlNodeList

                                            If ruleset.Count > 0 Then

                                                For i = 0 To ruleset.Count - 1
                                                    ruleset2 = ruleset.Item(i).SelectNodes("descendant::Apply/Object")

                                                    For k = 0 To ruleset2.Count - 1
                                                        Dim orr As String = ruleset2.Item(k).InnerXml
                                                        ' Each Object names a blank such as c57_3, and the
                                                        ' part after the underscore is collected, so objects
                                                        ' c57_1 and c57_3 give 1,3, with a trailing comma.
                                                        rulekey = rulekey + Mid(orr, InStr(orr, "_") + 1) & ","

                                                    Next k
                                                    Dim rulestable2 As String = ruleset.Item(i).SelectSingleNode("descendant::RuleNo").InnerXml

                                                    ' The trailing comma is dropped, then & and the rule
                                                    ' number are added, so 1,3 with rule 2 becomes
                                                    ' 1,3&2. Each Rule needs at least one Object here,
                                                    ' or Left receives a negative length.
                                                    rulekey = Left(rulekey, Len(rulekey) - 1) & "&" & rulestable2
                                                    ' When appends exist they follow an @, each decoded
                                                    ' from encodUtf form, ended with a line break and
                                                    ' url-encoded in gb2312.
                                                    If ruleset.Item(i).SelectSingleNode("descendant::Appends").InnerXml <> "" Then
                                                        rulekey = rulekey & "@"
                                                        Dim Appends As XmlNodeList = ruleset.Item(i).SelectNodes("descendant::Appends/Append")
                                                        For runum = 0 To Appends.Count - 1
                                                            Dim uft As New HttpUtility
                                                            ' vbNewLine is CR LF, which UrlEncode writes as
                                                            ' %0d%0a, six characters long.
                                                            rulekey = rulekey & urlencode(ws.decodUtf(Appends.Item(runum).InnerXml) & vbNewLine, System.Text.Encoding.GetEncoding("gb2312"))

                                                        Next runum
                                                        ' Cutting those six characters leaves the last
                                                        ' append without a trailing line break, so appends x
                                                        ' and y give x%0d%0ay.
                                                        rulekey = Left(rulekey, Len(rulekey) - 6)
                                                    End If
                                                    ' # closes each rule, so two rules read
                                                    ' 1,3&2@x%0d%0ay#2&1#, the same layout paperxml
                                                    ' splits on # and &.
                                                    rulekey = rulekey & "#"
                                                Next i

                                            End If
                                            Exit Do
                                        End If
                                    End If
                                    z = z + 1
                                Loop
                                ' Restores the question text: each blank tag is replaced in order
                                ' by its answer in parentheses, and the loop ends once no tag
                                ' remains.
                                While True
                                    Dim locConKey As Int32 = InStr(1, content2, "<input name='c")
                                    Dim xrConKey As Int32 = InStr(1, content2, "' class='sjtk' type='text' />")
                                    ' Both searches start at position 1, so every pass takes the
                                    ' first remaining tag and its closing part.
                                    If locConKey = 0 Or xrConKey = 0 Then Exit While
                                    ' Answers are consumed in order, so the text must not hold
                                    ' more tags than quesnum has blanks.
                                    Dim oneKey As String = quesnum.Item(tnxz).SelectSingleNode("descendant::Key").InnerXml
                                    tnxz = tnxz + 1

                                    ' 29 is the length of the closing part ' class='sjtk'
                                    ' type='text' />, so the text resumes right after the tag.
                                    ' Water is <input name='c57_1' class='sjtk' type='text' />.
                                    ' becomes Water is (H2O). when the first key decodes to H2O.
                                    content2 = Mid(content2, 1, locConKey - 1) & "(" & ws.decodUtf(oneKey) & ")" & Mid(content2, xrConKey + 29)
                                End While
                                stastcmd.Parameters("@tx").Value = "2"
                                stastcmd.Parameters("@stid").Value = sid
                                cnt.Open()
                                stastcmd.ExecuteNonQuery()
                                cnt.Close()
                                Dim crenshu As Int32 = stastcmd.Parameters("@cwrenshu").Value
                                kecmd.Parameters("@crenshu").Value = crenshu
                                kecmd.Parameters("@timu").Value = content2
                                kecmd.Parameters("@tnxz").Value = tnxz
                                ' Concatenating with an empty string leaves rulekey as it is; a
                                ' test without rules sends an empty string.
                                kecmd.Parameters("@rule").Value = String.Concat(rulekey, "")
                                cnt.Open()
                                kecmd.ExecuteNonQuery()
                                cnt.Close()
                                Exit Select
                            ' Boolean key: the text decoded here is the True or False that
                            ' paperxml wrote from the bit column, and it goes to the bit
                            ' parameter.
                            Case 3
                                kecmd.Parameters.Clear()
                                kecmd.CommandText = "dbo.shitiruku3"
                                kecmd.CommandType = CommandType.StoredProcedure
                                kecmd.Parameters.Add("@timu", SqlDbType.NVarChar, 450)
                                kecmd.Parameters("@timu").Direction = ParameterDirection.Input
                                kecmd.Parameters.Add("@kemu", SqlDbType.BigInt)
                                kecmd.Parameters("@kemu").Direction = ParameterDirection.Input
                                kecmd.Parameters.Add("@key", SqlDbType.Bit)
                                kecmd.Parameters("@key").Direction = ParameterDirection.Input
                                kecmd.Parameters.Add("@mink", SqlDbType.SmallInt)
                                kecmd.Parameters("@mink").Direction = ParameterDirection.Input
                                kecmd.Parameters.Add("@maxk", SqlDbType.SmallInt)
                                kecmd.Parameters("@maxk").Direction = ParameterDirection.Input
                                kecmd.Parameters.Add("@zrenshu", SqlDbType.Int)
                                kecmd.Parameters("@zrenshu").Direction = ParameterDirection.Input
                                kecmd.Parameters.Add("@crenshu", SqlDbType.Int)
                                kecmd.Parameters("@crenshu").Direction = ParameterDirection.Input
                                kecmd.Parameters("@kemu").Value = kcid
                                kecmd.Parameters("@mink").Value = mink
                                kecmd.Parameters("@maxk").Value = maxk
                                kecmd.Parameters("@zrenshu").Value = zrenshu
                                Dim content3 As String
                                content3 = testnode.SelectSingleNode("describe/content").InnerText
                                Dim key3 As String
                                Dim p As Int16 = 0
                                Do
                                    Dim KeyNodeID As String = keyTests.Item(p).SelectSingleNode("descendant::TestQuestion/QuestionSerial").InnerXml
                                    If KeyNodeID = "d" & sid Then
                                        key3 = keyTests.Item(p).SelectSingleNode("descendant::TestQuestion/Key").InnerXml
                                        '&此处要以删除的方法而不是标记删除
                                        keyNode.RemoveChild(keyTests.Item(p))
                                        keyTests = keyNode.SelectNodes("/GradeRule/TestQuestions")
                                        Exit Do
                                    End If
                                    p = p + 1
                                Loop
                                stastcmd.Parameters("@tx").Value = "3"
                                stastcmd.Parameters("@stid").Value = sid
                                cnt.Open()
                                stastcmd.ExecuteNonQuery()
                                cnt.Close()
                                Dim crenshu As Int32 = stastcmd.Parameters("@cwrenshu").Value
                                kecmd.Parameters("@crenshu").Value = crenshu
                                kecmd.Parameters("@timu").Value = content3
                                kecmd.Parameters("@key").Value = ws.decodUtf(key3)
                                cnt.Open()
                                kecmd.ExecuteNonQuery()
                                cnt.Close()
                                Exit Select
                            ' Class 4 sends its key as ntext and uses serial prefix e.
                            Case 4
                                kecmd.Parameters.Clear()
                                kecmd.CommandText = "dbo.shitiruku4"
                                kecmd.CommandType = CommandType.StoredProcedure
                                kecmd.Parameters.Add("@timu", SqlDbType.NVarChar, 450)
                                kecmd.Parameters("@timu").Direction = ParameterDirection.Input
                                kecmd.Parameters.Add("@kemu", SqlDbType.BigInt)
                                kecmd.Parameters("@kemu").Direction = ParameterDirection.Input
                                kecmd.Parameters.Add("@key", SqlDbType.NText)
                                kecmd.Parameters("@key").Direction = ParameterDirection.Input
                                kecmd.Parameters.Add("@mink", SqlDbType.SmallInt)
                                kecmd.Parameters("@mink").Direction = ParameterDirection.Input
                                kecmd.Parameters.Add("@maxk", SqlDbType.SmallInt)
                                kecmd.Parameters("@maxk").Direction = ParameterDirection.Input
                                kecmd.Parameters.Add("@zrenshu", SqlDbType.Int)
                                kecmd.Parameters("@zrenshu").Direction = ParameterDirection.Input
                                kecmd.Parameters.Add("@crenshu", SqlDbType.Int)
                                kecmd.Parameters("@crenshu").Direction = ParameterDirection.Input
                                kecmd.Parameters("@kemu").Value = kcid
                                kecmd.Parameters("@mink").Value = mink
                                kecmd.Parameters("@maxk").Value = maxk
                                kecmd.Parameters("@zrenshu").Value = zrenshu
                                Dim content4 As String
                                Dim key4 As String
                                content4 = testnode.SelectSingleNode("describe/content").InnerText
                                Dim p As Int16 = 0
                                Do
                                    Dim KeyNodeID As String = keyTests.Item(p).SelectSingleNode("descendant::TestQuestion/QuestionSerial").InnerXml
                                    If KeyNodeID = "e" & sid Then
                                        key4 = keyTests.Item(p).SelectSingleNode("descendant::TestQuestion/Key").InnerXml
                                        '&此处要以删除的方法而不是标记删除
                                        keyNode.RemoveChild(keyTests.Item(p))
                                        keyTests = keyNode.SelectNodes("/GradeRule/TestQuestions")
                                        Exit Do
                                    End If
                                    p = p + 1
                                Loop
                                stastcmd.Parameters("@tx").Value = "4"
                                stastcmd.Parameters("@stid").Value = sid
                                cnt.Open()
                                stastcmd.ExecuteNonQuery()
                                cnt.Close()
                                Dim crenshu As Int32 = stastcmd.Parameters("@cwrenshu").Value
                                kecmd.Parameters("@crenshu").Value = crenshu
                                kecmd.Parameters("@timu").Value = content4
                                kecmd.Parameters("@key").Value = ws.decodUtf(key4)
                                cnt.Open()
                                kecmd.ExecuteNonQuery()
                                cnt.Close()
                                Exit Select
                            ' Class 5 has four options and no stem text, with serial prefix f and
                            ' a one-character key.
                            Case 5
                                kecmd.Parameters.Clear()
                                kecmd.CommandText = "dbo.shitiruku5"
                                kecmd.CommandType = CommandType.StoredProcedure
                                kecmd.Parameters.Add("@kemu", SqlDbType.BigInt)
                                kecmd.Parameters("@kemu").Direction = ParameterDirection.Input
                                kecmd.Parameters.Add("@a", SqlDbType.NVarChar, 450)
                                kecmd.Parameters("@a").Direction = ParameterDirection.Input
                                kecmd.Parameters.Add("@b", SqlDbType.NVarChar, 450)
                                kecmd.Parameters("@b").Direction = ParameterDirection.Input
                                kecmd.Parameters.Add("@c", SqlDbType.NVarChar, 450)
                                kecmd.Parameters("@c").Direction = ParameterDirection.Input
                                kecmd.Parameters.Add("@d", SqlDbType.NVarChar, 450)
                                kecmd.Parameters("@d").Direction = ParameterDirection.Input
                                kecmd.Parameters.Add("@key", SqlDbType.Char, 1)
                                kecmd.Parameters("@key").Direction = ParameterDirection.Input
                                kecmd.Parameters.Add("@mink", SqlDbType.SmallInt)
                                kecmd.Parameters("@mink").Direction = ParameterDirection.Input
                                kecmd.Parameters.Add("@maxk", SqlDbType.SmallInt)
                                kecmd.Parameters("@maxk").Direction = ParameterDirection.Input
                                kecmd.Parameters.Add("@zrenshu", SqlDbType.Int)
                                kecmd.Parameters("@zrenshu").Direction = ParameterDirection.Input
                                kecmd.Parameters.Add("@crenshu", SqlDbType.Int)
                                kecmd.Parameters("@crenshu").Direction = ParameterDirection.Input
                                kecmd.Parameters("@kemu").Value = kcid
                                kecmd.Parameters("@mink").Value = mink
                                kecmd.Parameters("@maxk").Value = maxk
                                kecmd.Parameters("@zrenshu").Value = zrenshu
                                Dim ca, cb, cc, cd As String
                                ca = testnode.SelectSingleNode("describe/contenta").InnerText
                                cb = testnode.SelectSingleNode("describe/contentb").InnerText
                                cc = testnode.SelectSingleNode("describe/contentc").InnerText
                                cd = testnode.SelectSingleNode("describe/contentd").InnerText
                                Dim KeyX As String
                                Dim p As Int16 = 0
                                Do
                                    Dim KeyNodeID As String = keyTests.Item(p).SelectSingleNode("descendant::TestQuestion/QuestionSerial").InnerXml
                                    If KeyNodeID = "f" & sid Then
                                        KeyX = keyTests.Item(p).SelectSingleNode("descendant::TestQuestion/Key").InnerXml
                                        '&此处要以删除的方法而不是标记删除
                                        keyNode.RemoveChild(keyTests.Item(p))
                                        keyTests = keyNode.SelectNodes("/GradeRule/TestQuestions")
                                        Exit Do
                                    End If
                                    p = p + 1
                                Loop
                                stastcmd.Parameters("@tx").Value = "5"
                                stastcmd.Parameters("@stid").Value = sid
                                cnt.Open()
                                stastcmd.ExecuteNonQuery()
                                cnt.Close()
                                Dim crenshu As Int32 = stastcmd.Parameters("@cwrenshu").Value
                                kecmd.Parameters("@crenshu").Value = crenshu
                                kecmd.Parameters("@a").Value = ca
                                kecmd.Parameters("@b").Value = cb
                                kecmd.Parameters("@c").Value = cc
                                kecmd.Parameters("@d").Value = cd
                                kecmd.Parameters("@key").Value = ws.decodUtf(KeyX)
                                cnt.Open()
                                kecmd.ExecuteNonQuery()
                                cnt.Close()
                                Exit Select
                            ' Class 8 has no key entry of its own and no stcwrs lookup. The whole
                            ' test element, describe block included, is stored together with the
                            ' GradeRule as it stands at this point.
                            Case 8
                                Dim emxml As XmlElement
                                emxml = testnode
                                If Not emxml Is Nothing Then
                                    kecmd.Parameters.Clear()
                                    kecmd.CommandText = "dbo.shitiruku8"
                                    kecmd.CommandType = CommandType.StoredProcedure

                                    kecmd.Parameters.Add("@kemu", SqlDbType.BigInt)
                                    kecmd.Parameters("@kemu").Direction = ParameterDirection.Input
                                    kecmd.Parameters.Add("@nrzy", SqlDbType.NVarChar, 200)
                                    kecmd.Parameters("@nrzy").Direction = ParameterDirection.Input
                                    kecmd.Parameters.Add("@key", SqlDbType.NText)
                                    kecmd.Parameters("@key").Direction = ParameterDirection.Input
                                    kecmd.Parameters.Add("@text", SqlDbType.NText)
                                    kecmd.Parameters("@text").Direction = ParameterDirection.Input
                                    kecmd.Parameters.Add("@mink", SqlDbType.SmallInt)
                                    kecmd.Parameters("@mink").Direction = ParameterDirection.Input
                                    kecmd.Parameters.Add("@maxk", SqlDbType.SmallInt)
                                    kecmd.Parameters("@maxk").Direction = ParameterDirection.Input
                                    kecmd.Parameters("@kemu").Value = kcid
                                    kecmd.Parameters("@mink").Value = mink
                                    kecmd.Parameters("@maxk").Value = maxk
                                    Dim text, key8 As String
                                    text = emxml.OuterXml
                                    kecmd.Parameters("@text").Value = text
                                    ' The summary is the first 440 characters of the content text.
                                    kecmd.Parameters("@nrzy").Value = Left(emxml.SelectSingleNode("describe/content").InnerText, 440)
                                    ' keyNode.OuterXml already reflects the removals made for
                                    ' earlier tests, so it holds only the entries not yet matched
                                    ' at this point in the loop.
                                    key8 = keyNode.OuterXml
                                    kecmd.Parameters("@key").Value = key8

                                    cnt.Open()
                                    kecmd.ExecuteNonQuery()
                                    cnt.Close()
                                End If
                                Exit Select
                        End Select


                    End If
                Next
            End If

        Next

    End Sub

    ''' <summary>
    ''' Walks the paper tree depth first, carrying the current class down from the nearest theme.
    ''' For each test it calls selectst plus the class digit with sjid and the test id, appends a
    ''' describe block with the question text to the test, and adds the answers to xmlkey in
    ''' encodUtf form. Returns False as soon as a test has no row or malformed fill-in text, keeping
    ''' changes already made to both documents; otherwise it returns True.
    ''' </summary>
    Public Function paperxml(ByRef total As Single, ByVal cnt As SqlConnection, ByVal sjid As Int64, ByRef paper As XmlDocument, ByRef pnode As XmlNode, ByRef xmlkey As XmlDocument, ByVal testclass As Byte) As Boolean
        Dim result As Boolean = False
        ' testclass is ByVal, so a theme's class reaches only its own descendants, and siblings
        ' keep the class their parent passed in.
        If pnode.Name = "theme" Then
            Dim xelement As XmlElement = pnode
            testclass = xelement.GetAttribute("class")
        End If
        If pnode.HasChildNodes Then
            Dim ni As Int16
            ' Children are visited before the node itself, and describe is appended only after
            ' this loop, so the new element is never walked.
            For ni = 0 To pnode.ChildNodes.Count - 1
                ' Any failing descendant stops the walk at once with False.
                If Not (paperxml(total, cnt, sjid, paper, pnode.ChildNodes.Item(ni), xmlkey, testclass)) Then Exit Function
            Next
        End If
        If pnode.Name = "test" Then
            Dim testel As XmlElement = pnode
            Dim sid As Int64 = testel.GetAttribute("id")
            Dim pointstr As String = testel.GetAttribute("point")
            ' A test outside class 2 adds its single point value, converted implicitly, so point
            ' 2.5 adds 2.5. Fill-in tests carry a comma list with one value per blank, summed in
            ' the blank loop below.
            If testclass <> 2 Then
                total = total + pointstr
            End If
            Dim titlenode As XmlNode = paper.CreateElement("describe")
            Dim kecmd As New SqlCommand
            kecmd.Connection = cnt
            ' The procedure name comes from the class: class 3 calls dbo.[selectst3].
            Dim strcmd As String = "dbo.[selectst" & testclass & "]"
            kecmd.CommandText = strcmd
            kecmd.CommandType = CommandType.StoredProcedure
            kecmd.Parameters.Add("@sjid", SqlDbType.BigInt)
            kecmd.Parameters("@sjid").Direction = ParameterDirection.Input
            kecmd.Parameters("@sjid").Value = sjid
            kecmd.Parameters.Add("@stid", SqlDbType.BigInt)
            kecmd.Parameters("@stid").Direction = ParameterDirection.Input
            kecmd.Parameters("@stid").Value = sid

            ' Key entry skeleton: TestQuestions holds a Rules block and a TestQuestion with
            ' QuestionSerial and Key; fill-in tests add one TestQuestion per blank.
            Dim testnode As XmlNode = xmlkey.CreateElement("TestQuestions")
            Dim rulenode As XmlNode = xmlkey.CreateElement("Rules")
            Dim questionNode As XmlElement = xmlkey.CreateElement("QuestionSerial")
            Dim keynode As XmlElement = xmlkey.CreateElement("Key")
            ' Opened per test and closed once its row is read, so the caller may pass a closed
            ' connection.
            If cnt.State = ConnectionState.Closed Then cnt.Open()
            Dim reader As SqlDataReader
            ' Classes 4 and 8 use sequential access, which requires ascending column reads; their
            ' branches read column 0 then 1, and column 0 only.
            Select Case testclass
                Case 4
                    reader = kecmd.ExecuteReader(CommandBehavior.SequentialAccess)
                    Exit Select
                Case 5
                    reader = kecmd.ExecuteReader
                    Exit Select
                Case 7
                    reader = kecmd.ExecuteReader
                    Exit Select
                Case 8
                    reader = kecmd.ExecuteReader(CommandBehavior.SequentialAccess)
                    Exit Select
                Case Else
                    reader = kecmd.ExecuteReader
                    Exit Select
            End Select
            ' No row for this test returns False and abandons the export.
            If reader.Read Then


                Dim tm, c, key As String
                Select Case testclass
                    ' Columns are 0 the question text, 1 to 6 the options and 7 the key. Column 0
                    ' goes to content, column 1 to contenta, and so on up to column 6 in contentf.
                    Case 0
                        Dim om, oa, ob, oc, od, oe As String
                        tm = reader.GetSqlString(0).Value
                        om = reader.GetSqlString(1).Value
                        oa = reader.GetSqlString(2).Value
                        ' A null option column throws on .Value and is caught. The reads after it
                        ' are skipped too, so those variables stay Nothing, which means options
                        ' are expected to run without gaps.
                        Try
                            ob = reader.GetSqlString(3).Value
                            oc = reader.GetSqlString(4).Value
                            od = reader.GetSqlString(5).Value
                            oe = reader.GetSqlString(6).Value
                        Catch
                        End Try
                        ' The key enters the .kml only in encodUtf form, and enterstor reverses it
                        ' with decodUtf.
                        key = encodUtf(reader.GetSqlString(7).Value)
                        ' Serial prefix a marks class 0, the same prefix enterstor searches for.
                        questionNode.InnerText = "a" & sid
                        keynode.InnerText = key
                        keynode.SetAttribute("Point", pointstr)
                        Dim tXmlnode As XmlNode = xmlkey.CreateElement("TestQuestion")
                        tXmlnode.AppendChild(questionNode)
                        tXmlnode.AppendChild(keynode)
                        testnode.AppendChild(rulenode)
                        testnode.AppendChild(tXmlnode)
                        Dim titlenode1 As XmlElement = paper.CreateElement("content")
                        Dim titlenode2 As XmlElement = paper.CreateElement("contenta")
                        Dim titlenode3 As XmlElement = paper.CreateElement("contentb")
                        Dim titlenode4 As XmlElement = paper.CreateElement("contentc")
                        Dim titlenode5 As XmlElement = paper.CreateElement("contentd")
                        Dim titlenode6 As XmlElement = paper.CreateElement("contente")
                        Dim titlenode7 As XmlElement = paper.CreateElement("contentf")
                        titlenode1.InnerText() = tm
                        titlenode2.InnerText() = om
                        titlenode3.InnerText() = oa
                        titlenode4.InnerText() = ob
                        titlenode5.InnerText() = oc
                        titlenode6.InnerText() = od
                        titlenode7.InnerText() = oe
                        titlenode.AppendChild(titlenode1)
                        titlenode.AppendChild(titlenode2)
                        titlenode.AppendChild(titlenode3)
                        titlenode.AppendChild(titlenode4)
                        titlenode.AppendChild(titlenode5)
                        titlenode.AppendChild(titlenode6)
                        titlenode.AppendChild(titlenode7)
                        Exit Select
                    ' Same columns and layout as class 0, with serial prefix b.
                    Case 1
                        Dim om, oa, ob, oc, od, oe1 As String
                        tm = reader.GetSqlString(0).Value
                        om = reader.GetSqlString(1).Value
                        oa = reader.GetSqlString(2).Value
                        Try
                            ob = reader.GetSqlString(3).Value
                            oc = reader.GetSqlString(4).Value
                            od = reader.GetSqlString(5).Value
                            oe1 = reader.GetSqlString(6).Value
                        Catch
                        End Try
                        key = encodUtf(reader.GetSqlString(7).Value)
                        questionNode.InnerText = "b" & sid
                        keynode.InnerText = key
                        keynode.SetAttribute("Point", pointstr)
                        Dim tXmlnode As XmlNode = xmlkey.CreateElement("TestQuestion")
                        tXmlnode.AppendChild(questionNode)
                        tXmlnode.AppendChild(keynode)
                        testnode.AppendChild(rulenode)
                        testnode.AppendChild(tXmlnode)
                        Dim titlenode1 As XmlElement = paper.CreateElement("content")
                        Dim titlenode2 As XmlElement = paper.CreateElement("contenta")
                        Dim titlenode3 As XmlElement = paper.CreateElement("contentb")
                        Dim titlenode4 As XmlElement = paper.CreateElement("contentc")
                        Dim titlenode5 As XmlElement = paper.CreateElement("contentd")
                        Dim titlenode6 As XmlElement = paper.CreateElement("contente")
                        Dim titlenode7 As XmlElement = paper.CreateElement("contentf")
                        titlenode1.InnerText() = tm
                        titlenode2.InnerText() = om
                        titlenode3.InnerText() = oa
                        titlenode4.InnerText() = ob
                        titlenode5.InnerText() = oc
                        titlenode6.InnerText() = od
                        titlenode7.InnerText() = oe1
                        titlenode.AppendChild(titlenode1)
                        titlenode.AppendChild(titlenode2)
                        titlenode.AppendChild(titlenode3)
                        titlenode.AppendChild(titlenode4)
                        titlenode.AppendChild(titlenode5)
                        titlenode.AppendChild(titlenode6)
                        titlenode.AppendChild(titlenode7)
                        Exit Select
                    ' Fill-in tests: column 1 holds the grading rules and column 0 the question
                    ' text with each answer in parentheses.
                    Case 2
                        Dim inrule As String
                        Try
                            ' A null rules column becomes an empty string, which yields an empty
                            ' Rules block.
                            inrule = reader.GetSqlString(1).Value
                        Catch err As SqlTypes.SqlNullValueException
                            inrule = ""
                        End Try

                        ' Rules are separated by #, each shaped as objects&N@appends, and text
                        ' after the last # is ignored. For test 57, 1,3&2@x%0d%0ay# gives Objects
                        ' c57_1 and c57_3, RuleNo 2 and Appends x and y.
                        Dim locdes As Int16 = 1
                        Dim poone As Int16
                        While True
                            poone = InStr(locdes, inrule, "#")
                            If poone = 0 Then Exit While
                            Dim temprule As String = Mid(inrule, locdes, poone - locdes)
                            locdes = poone + 1
                            ' Each rule must contain &; the part before it is the comma list of
                            ' blank numbers.
                            Dim locc As Int16 = InStr(1, temprule, "&")
                            Dim lefroot As String = Mid(temprule, 1, locc - 1)
                            Dim oindex As Int16 = 1
                            Dim tlen As Int16 = Len(lefroot)
                            Dim applyNode As XmlNode = xmlkey.CreateElement("Apply")

                            While True
                                Dim loca As Int16
                                ' Comma split of 1,3, length 3: the first pass finds the comma at
                                ' 2 and takes 1; the second finds none, uses 4 as the end and
                                ' takes 3; oindex 5 then passes 3 and the loop ends.
                                loca = InStr(oindex, lefroot, ",")
                                If loca = 0 Then
                                    loca = tlen + 1
                                End If
                                Dim str1 As String = Mid(lefroot, oindex, (loca - oindex))
                                Dim objectNode As XmlElement = xmlkey.CreateElement("Object")

                                objectNode.InnerText = "c" & sid & "_" & str1
                                applyNode.AppendChild(objectNode)
                                objectNode = Nothing
                                oindex = loca + 1
                                If oindex > tlen Then Exit While
                            End While
                            ' The rule number is exactly the one character after &.
                            Dim rur As String = Mid(temprule, locc + 1, 1)
                            Dim ruleNo As XmlElement = xmlkey.CreateElement("RuleNo")
                            ruleNo.InnerText = rur
                            Dim v As New HttpUtility
                            ' Skips &, the rule number and @, then url-decodes the rest in gb2312.
                            ' With no appends this is empty and no Append is made.
                            Dim rightXmlstr As String = urldecode(Mid(temprule, locc + 3), System.Text.Encoding.GetEncoding("gb2312"))
                            Dim appendNode As XmlNode = xmlkey.CreateElement("Appends")
                            Dim locd As Int16 = 1
                            Dim tsechelen2 As Int16 = Len(rightXmlstr)
                            While True
                                Dim loca As Int16
                                loca = InStr(locd, rightXmlstr, vbNewLine)
                                If loca = 0 Then
                                    loca = tsechelen2 + 1
                                End If
                                ' Empty pieces between line breaks are dropped, and each kept
                                ' piece is stored in encodUtf form.
                                Dim str1 As String = Mid(rightXmlstr, locd, loca - locd)
                                If str1 <> "" Then
                                    Dim Xmlappend As XmlElement = xmlkey.CreateElement("Append")
                                    Xmlappend.InnerText = encodUtf(str1)
                                    appendNode.AppendChild(Xmlappend)
                                    Xmlappend = Nothing
                                End If
                                ' Adding 2 steps over CR LF: for x CR LF y the first piece ends at
                                ' 2 and the next one starts at 4.
                                locd = loca + 2

                                If locd > tsechelen2 Then Exit While
                            End While
                            Dim ruleElem As XmlElement = xmlkey.CreateElement("Rule")
                            ruleElem.AppendChild(applyNode)
                            applyNode = Nothing
                            ruleElem.AppendChild(ruleNo)
                            ruleNo = Nothing
                            ruleElem.AppendChild(appendNode)
                            appendNode = Nothing
                            rulenode.AppendChild(ruleElem)
                            ruleElem = Nothing
                        End While

                        ' Appended once per test, after all rules and ahead of the per-blank
                        ' TestQuestion nodes.
                        testnode.AppendChild(rulenode)

                        c = reader.GetSqlString(0).Value
                        ' Each (answer) in the text becomes a blank, numbered from 1: the answer
                        ' goes into the key and an input tag takes its place. A ( with no later ),
                        ' or an empty (), returns False.
                        Dim keyfirstposition As Int16 = InStr(1, c, "(")
                        Dim howkey As Int16 = 0
                        Dim trialnum As Byte = 1
                        While keyfirstposition <> 0
                            Dim keysecPosition As Int16
                            keysecPosition = InStr(keyfirstposition + 1, c, ")")
                            If keysecPosition = 0 Then Exit Function
                            Dim ans As String = Mid(c, keyfirstposition + 1, keysecPosition - keyfirstposition - 1)
                            If ans = "" Then Exit Function
                            howkey = howkey + 1
                            Dim mul As String = sid & "_" & howkey
                            questionNode.InnerText = "c" & mul
                            ' Points are taken from the comma list in step with the blanks: point
                            ' 2,3 gives 2 to the first blank and 3 to the second, and each is
                            ' added to total. The list needs a value for every blank.
                            Dim ChkPoitpos As Byte = InStr(trialnum, pointstr, ",")
                            If ChkPoitpos = 0 Then
                                ChkPoitpos = Len(pointstr) + 1
                            End If
                            Dim thiskey As String = Mid(pointstr, trialnum, ChkPoitpos - trialnum)
                            total = total + thiskey
                            If thiskey = "" Then Exit Function
                            trialnum = ChkPoitpos + 1
                            keynode.SetAttribute("Point", thiskey)
                            keynode.InnerText = encodUtf(ans)
                            Dim tXmlnode As XmlNode = xmlkey.CreateElement("TestQuestion")
                            tXmlnode.AppendChild(questionNode)
                            tXmlnode.AppendChild(keynode)
                            testnode.AppendChild(tXmlnode)
                            tXmlnode = Nothing
                            ' New QuestionSerial and Key nodes are made for the next blank,
                            ' because the ones just appended now belong to this TestQuestion.
                            questionNode = xmlkey.CreateElement("QuestionSerial")
                            keynode = xmlkey.CreateElement("Key")
                            ' Only the first occurrence of this exact (answer) is replaced. For A
                            ' (x) and (y) with id 57 the text becomes A <input name='c57_1' .../>
                            ' and <input name='c57_2' .../>.
                            c = Replace(c, "(" & ans & ")", "<input name='c" & mul & "' class='sjtk' type='text' />", 1, 1)
                            ' The search restarts where the tag was inserted; the tag holds no (,
                            ' so the next match is the following answer.
                            keyfirstposition = InStr(keyfirstposition, c, "(")
                        End While

                        Dim content As XmlElement = paper.CreateElement("content")
                        content.InnerText = c
                        titlenode.AppendChild(content)
                        Exit Select
                    ' Column 0 is the text and column 1 a bit, turned into the text True or False
                    ' before encoding; serial prefix d.
                    Case 3

                        Dim reda As String = reader.GetSqlString(0).Value
                        Dim redtitle As XmlElement = paper.CreateElement("content")
                        redtitle.InnerText = reda
                        Dim reds As String = reader.GetSqlBoolean(1).Value
                        questionNode.InnerText = "d" & sid
                        keynode.InnerText = encodUtf(reds)
                        keynode.SetAttribute("Point", pointstr)
                        Dim tXmlnode As XmlNode = xmlkey.CreateElement("TestQuestion")

                        tXmlnode.AppendChild(questionNode)
                        tXmlnode.AppendChild(keynode)
                        testnode.AppendChild(rulenode)
                        testnode.AppendChild(tXmlnode)
                        titlenode.AppendChild(redtitle)
                        Exit Select
                    ' Column 0 is the question text and column 1 the key; serial prefix e.
                    Case 4
                        tm = reader.GetSqlString(0).Value
                        key = reader.GetSqlString(1).Value
                        questionNode.InnerText = "e" & sid
                        keynode.InnerText = encodUtf(key)
                        keynode.SetAttribute("Point", pointstr)
                        Dim tXmlnode As XmlNode = xmlkey.CreateElement("TestQuestion")

                        tXmlnode.AppendChild(questionNode)
                        tXmlnode.AppendChild(keynode)
                        testnode.AppendChild(rulenode)
                        testnode.AppendChild(tXmlnode)
                        Dim titlenode1 As XmlElement = paper.CreateElement("content")

                        titlenode1.InnerText = tm

                        titlenode.AppendChild(titlenode1)

                        Exit Select
                    ' Columns 0 to 3 are options, of which 2 and 3 may be null, and column 4 is
                    ' the key. No content element is written, and the serial prefix is f.
                    Case 5
                        Dim oa, ob, oc, od As String
                        oa = reader.GetSqlString(0).Value
                        ob = reader.GetSqlString(1).Value
                        Try
                            oc = reader.GetSqlString(2).Value
                            od = reader.GetSqlString(3).Value
                        Catch
                        End Try
                        key = reader.GetSqlString(4).Value
                        questionNode.InnerText = "f" & sid
                        keynode.InnerText = encodUtf(key)
                        keynode.SetAttribute("Point", pointstr)
                        Dim tXmlnode As XmlNode = xmlkey.CreateElement("TestQuestion")
                        tXmlnode.AppendChild(questionNode)
                        tXmlnode.AppendChild(keynode)
                        testnode.AppendChild(rulenode)
                        testnode.AppendChild(tXmlnode)
                        Dim titlenode2 As XmlElement = paper.CreateElement("contenta")
                        Dim titlenode3 As XmlElement = paper.CreateElement("contentb")
                        Dim titlenode4 As XmlElement = paper.CreateElement("contentc")
                        Dim titlenode5 As XmlElement = paper.CreateElement("contentd")

                        titlenode2.InnerText() = oa
                        titlenode3.InnerText() = ob
                        titlenode4.InnerText() = oc
                        titlenode5.InnerText() = od

                        titlenode.AppendChild(titlenode2)
                        titlenode.AppendChild(titlenode3)
                        titlenode.AppendChild(titlenode4)
                        titlenode.AppendChild(titlenode5)

                        Exit Select
                    ' Only the content is written; no key entry is added for this class.
                    Case 8
                        Dim kecn As String = reader.GetSqlString(0).Value
                        Dim titlenode1 As XmlElement = paper.CreateElement("content")
                        titlenode1.InnerText = kecn
                        titlenode.AppendChild(titlenode1)

                        Exit Select
                End Select


            Else
                'if read false
                Exit Function
            End If

            ' Closing here lets the next test and the caller reopen the shared connection.
            reader.Close()
            cnt.Close()
            ' describe is added last, after the recursion over the test's children, so it is never
            ' visited.
            pnode.AppendChild(titlenode)

            ' Class 8 gets no key entry; for such tests enterstor stores the whole remaining
            ' GradeRule instead.
            If testclass <> 8 Then
                Dim keytestnode As XmlNode = xmlkey.SelectSingleNode("/GradeRule")
                keytestnode.AppendChild(testnode)
            End If


        End If

        result = True
        Return (result)
    End Function

    ''' <summary>
    ''' Inverse of encodUtf: each comma-separated number n becomes the character with code 65535
    ''' minus n, so 65470,65469 gives AB. Val reads a non-numeric piece as 0, which becomes code
    ''' 65535.
    ''' </summary>
    Public Function decodUtf(ByVal str As String) As String
        Dim decodeLoca As Int64
        Dim del As String() = Split(str, ",")
        Dim keyend As String
        For decodeLoca = 0 To del.Length - 1
            keyend += ChrW(65535 - Val(del(decodeLoca)))
        Next
        Return (keyend)
    End Function

    ''' <summary>
    ''' Writes each character as 65535 minus its code, separated by commas: A (65) gives 65470, so
    ''' AB becomes 65470,65469. Every piece gets a leading comma, and Substring(1) drops the first
    ''' one.
    ''' </summary>
    Public Function encodUtf(ByVal str As String) As String
        Dim locA As Int64
        Dim strEncode As String
        For locA = 0 To str.Length - 1
            strEncode = strEncode + "," & 65535 - AscW(str.Substring(locA, 1))

        Next
        ' The result is assigned to the function name, and that value is what the function
        ' returns.
        encodUtf = strEncode.Substring(1)
        Dim sfs As String = decodUtf(encodUtf)
    End Function


End Class
End Namespace
