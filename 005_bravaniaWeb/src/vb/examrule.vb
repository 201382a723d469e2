Imports System.Data.SqlClient
Imports System.Text
Imports bravania.BusinessFacade
Imports System.Xml
Imports System.IO
Namespace vb
''' <summary>
''' Holds the exam routines: scoring a student against a grade-rule document, rendering question
''' HTML, copying questions into a paper and its structure XML, editing or reading that structure,
''' and building random papers with their grading groups. The structure XML is always loaded through
''' paperStru and written back whole through upPaperStru. Positions inside it are slash-separated
''' child indexes counted from 0, such as 1/4/0: child 1 of main, then child 4 of that, then child
''' 0.
''' </summary>
Public Class examrule
    ''' <summary>
    ''' One scoring slot for a blank or question in a grading group. stid holds the QuestionSerial,
    ''' kskey the student's answer text, point the value from the rule's Key, and IfRight whether
    ''' the slot currently counts as correct. chekkey fills the slots from the rule file and lets
    ''' the group's rules flip IfRight. It then adds point to the total only for slots still marked
    ''' right.
    ''' </summary>
    Public Structure check
        Public stid As String
        Public kskey As String
        Public point As Single
        Public IfRight As Boolean
    End Structure

#Region "部分客观题计分方法"
    ''' <summary>
    ''' Scores one student and returns True only when the final Storepoints call completes; a
    ''' SqlException there leaves the result False. totalpoint is reset and rebuilt from the rule
    ''' file. keynode, a KeyList of StuKey elements keyed by KeyId, is edited in place: each answer
    ''' that earns credit gets a Point attribute. Every slot left wrong is reported through
    ''' StoredTotalError. keypath decides both which rule file is read and whether keynode is
    ''' written back to disk.
    ''' </summary>
    Public Function chekkey(ByVal paperPath As String, ByVal examid As String, ByVal student As String, ByRef totalpoint As Single, ByVal cnt As SqlConnection, ByVal keynode As XmlNode, ByVal keypath As String) As Boolean
        Dim result As Boolean = False
        totalpoint = 0
        Dim cmd As New SqlCommand
        cmd.Connection = cnt

        Dim paperrule As New XmlDocument
        paperrule.XmlResolver = Nothing
        ' An empty keypath means the student has a personal rule file,
        ' paperPath.examid\student.kml, which is the file randomxml writes. Otherwise every
        ' student shares paperPath & examid & .kml. VB treats Nothing and an empty string as equal
        ' in this comparison, so both cases take the first branch.
        If keypath = Nothing Or keypath = "" Then
            paperrule.Load(paperPath & "." & examid & "\" & student & ".kml")
        Else
            paperrule.Load(paperPath & examid & ".kml")
        End If
        Dim tests As XmlNodeList

        ' Each TestQuestions element is one grading group: a single question for the a, b, d, e
        ' and f serial prefixes, or all blanks of one c question, together with that group's
        ' Rules.
        tests = paperrule.SelectNodes("/GradeRule/TestQuestions")
        Dim gz As XmlNode
        Dim test As XmlNodeList
        Dim testcount As Int16
        Dim tmptest As XmlNode
        Dim c As check()
        Dim ives As XmlElement
        Dim tx As String
        Dim stid As String
        Dim stkey As String
        Dim point As Single
        Dim skey As String
        Dim mutiAnswer As XmlNodeList
        Dim mutiAnswerRule As XmlNode
        Dim ruleObjects As XmlNodeList
        Dim ruleskey(,) As String
        Dim metrol As Byte
        Dim gzobject As Byte
        Dim i, j As Int16
        Dim k, n As Byte
        Dim xiugai As String
        Dim l, p As Byte
        Dim mutiAppend As XmlNodeList
        Dim q, m As Byte
        Dim xiugai1 As XmlElement
        Dim xiugai2 As String
        Dim Ifcontain As Boolean
        Dim yiticked As XmlElement
        Dim writepaper As XmlTextWriter

        ' Groups are scored independently. The c array is re-dimensioned for each group, so
        ' IfRight changes made by one group's rules never reach another group.
        For i = 0 To tests.Count - 1
            gz = tests(CInt(i))
            test = gz.SelectNodes("TestQuestion")
            testcount = test.Count - 1
            ' Allocates one slot more than the group's TestQuestion count. When the rule 1 search
            ' below finds no slot with the object's serial, its For loop leaves the index one past
            ' the last question, and this spare slot keeps that index inside the array. An empty
            ' group gives testcount -1 and a single slot.
            ReDim c(testcount + 1)
            For j = 0 To testcount
                tmptest = test(CInt(j))
                stid = tmptest("QuestionSerial").InnerText
                skey = ""
                ' The student's answer is located by serial. A missing StuKey leaves skey empty,
                ' so the slot stays wrong with point 0 and adds nothing to the total.
                ives = keynode.SelectSingleNode("/KeyList/StuKey[@KeyId='" & stid & "']")
                If Not ives Is Nothing Then
                    skey = ives.InnerText
                End If

                c(j).stid = stid

                ' Credit needs the student's text to equal the Key's InnerXml exactly. A match
                ' also stamps the Key's Point value on the StuKey; the rule steps below may later
                ' reset that attribute to 0 or set it again.
                If skey <> "" Then
                    stkey = tmptest("Key").InnerXml
                    point = CSng(tmptest("Key").Attributes("Point").Value)
                    c(j).kskey = skey
                    c(j).point = point
                    If skey = stkey Then
                        ives.SetAttribute("Point", point)
                        c(j).IfRight = True
                    Else
                        c(j).IfRight = False
                    End If
                Else
                    c(j).IfRight = False
                End If
            Next

            ' The class letter of the whole group comes from the first slot's serial prefix, so
            ' c57_1 gives c. Only c groups have their Rules applied, and tx is also the value sent
            ' to StoredTotalError. In an empty group c(0).stid is unset, so tx is empty and the
            ' group contributes nothing.
            tx = Left(c(0).stid, 1)
            Select Case tx
                Case "c"
                    ' Rules run in document order, and each one sees the IfRight values that
                    ' earlier rules left behind, so reordering Rule elements can change the score.
                    ' A group without rules is left as matched above.
                    mutiAnswer = gz.SelectNodes("Rules/Rule")
                    If mutiAnswer.Count = 0 Then Exit Select
                    metrol = mutiAnswer.Count - 1

                    For j = 0 To metrol
                        mutiAnswerRule = mutiAnswer(CInt(j))
                        ' RuleNo selects the behaviour below. Rule 1 lets the listed alternative
                        ' answers earn credit, rule 2 withdraws credit from repeated answers, and
                        ' rule 3 makes each object depend on the object before it.
                        gzobject = CByte(mutiAnswerRule.SelectSingleNode("RuleNo").InnerXml)
                        ' ruleskey is rebuilt for every rule, but only rule 2 fills it. Row k
                        ' holds slot k's serial in column 0, and, for each later slot n whose
                        ' answer equals slot k's, that slot's serial in column n. Example with
                        ' answers x, y, x for c5_1, c5_2, c5_3: row 0 gets c5_1 in column 0 and
                        ' c5_3 in column 2.
                        ReDim ruleskey(testcount, testcount)
                        If gzobject = 2 Then
                            For k = 0 To testcount
                                ruleskey(CInt(k), 0) = c(CInt(k)).stid
                                For n = k + 1 To testcount
                                    ' Unanswered slots have kskey Nothing, which compares equal to
                                    ' another unanswered slot. Those slots are already wrong, so
                                    ' listing them changes nothing in the score.
                                    If c(CInt(k)).kskey = c(CInt(n)).kskey Then
                                        ruleskey(CInt(k), CInt(n)) = c(CInt(n)).stid
                                    End If
                                Next
                            Next
                        End If

                        ' metrol is reused here for the object count. The enclosing rule loop is
                        ' unaffected because a VB For loop evaluates its upper bound only once, on
                        ' entry.
                        ruleObjects = mutiAnswerRule.SelectNodes("Apply/Object")
                        metrol = ruleObjects.Count - 1
                        For k = 0 To metrol
                            xiugai = ruleObjects(CInt(k)).InnerXml
                            Select Case gzobject
                                Case 1 '设置答案可并列
                                    ' Rule 1: finds the slot whose serial equals the object text.
                                    ' Only a slot that is still wrong is reconsidered, so a direct
                                    ' Key match is never overridden.
                                    For l = 0 To testcount
                                        If c(CInt(l)).stid = xiugai Then Exit For
                                    Next
                                    If Not c(CInt(l)).IfRight Then
                                        mutiAppend = mutiAnswerRule.SelectNodes("Appends/Append")
                                        For p = 0 To mutiAppend.Count - 1
                                            ' The slot becomes right when the student's answer
                                            ' equals any Append text exactly. It keeps the point
                                            ' taken from its own Key, and that value is written
                                            ' onto the StuKey. For example, a blank worth 2 with
                                            ' Appends p and q earns 2 if the student wrote q.
                                            If mutiAppend(CInt(p)).InnerXml = c(CInt(l)).kskey Then
                                                c(CInt(l)).IfRight = True
                                                yiticked = keynode.SelectSingleNode("/KeyList/StuKey[@KeyId='" & xiugai & "']")
                                                yiticked.SetAttribute("Point", c(CInt(l)).point)
                                                Exit For
                                            End If
                                        Next
                                    End If

                                Case 2 '设置答案不得重复
                                    ' Rule 2: the object loses credit only if it appears in column
                                    ' 1 or later of some row, that is, when it repeats an answer
                                    ' given in an earlier slot. Column 0 is skipped, so the first
                                    ' occurrence keeps its credit. In the x, y, x example, objects
                                    ' c5_1 to c5_3 zero only c5_3. The matching slot is marked
                                    ' wrong and its StuKey Point, if the StuKey exists, is set to
                                    ' 0.
                                    For q = 0 To testcount
                                        For m = 1 To testcount
                                            If xiugai = ruleskey(CInt(q), CInt(m)) Then
                                                For n = 0 To testcount
                                                    If c(CInt(n)).stid = xiugai Then
                                                        c(CInt(n)).IfRight = False
                                                        xiugai1 = keynode.SelectSingleNode("/KeyList/StuKey[@KeyId='" & xiugai & "']")
                                                        If Not xiugai1 Is Nothing Then xiugai1.SetAttribute("Point", 0)
                                                        ' Leaves all three nested loops at once. aaa sits at
                                                        ' the end of the object loop's body, so processing
                                                        ' resumes with the next object.
                                                        GoTo aaa
                                                    End If
                                                Next
                                            End If
                                        Next
                                    Next
                                Case 3 '连环式答案 执行应用之后判断 之前的一个
                                    ' Rule 3 pairs each object with the object after it, so the
                                    ' last object has no successor and is skipped. Pairs are
                                    ' handled in order and each step writes IfRight, so wrongness
                                    ' cascades. With objects c8_1, c8_2 and c8_3 and only c8_1
                                    ' wrong, all three end up wrong.
                                    If k >= metrol Then Continue For
                                    xiugai2 = ruleObjects(CInt(k + 1)).InnerXml
                                    For m = 0 To testcount
                                        If c(CInt(m)).stid = xiugai Then
                                            Ifcontain = c(CInt(m)).IfRight
                                            Exit For
                                        End If
                                    Next
                                    ' Only a wrong predecessor has an effect. A right predecessor
                                    ' leaves its successor as it was, so this rule can remove
                                    ' credit but never grant it.
                                    If Not Ifcontain Then
                                        For m = 0 To testcount
                                            If c(CInt(m)).stid = xiugai2 Then
                                                c(CInt(m)).IfRight = False
                                                xiugai1 = keynode.SelectSingleNode("/KeyList/StuKey[@KeyId='" & xiugai2 & "']")
                                                If Not xiugai1 Is Nothing Then xiugai1.SetAttribute("Point", 0)
                                                Exit For
                                            End If
                                        Next

                                    End If

                            End Select
aaa:
                        Next
                    Next

            End Select

            ' Final pass over the real slots only; the spare slot is excluded. Each wrong slot is
            ' reported to StoredTotalError and each right slot adds its point to totalpoint. The
            ' parameter collection is rebuilt on every report because the same command object is
            ' reused for Storepoints at the end.
            For j = 0 To testcount
                If Not c(CInt(j)).IfRight Then
                    cmd.Parameters.Clear()
                    cmd.CommandText = "dbo.[StoredTotalError]"
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.Parameters.Add("@examid", SqlDbType.NVarChar, 50)
                    cmd.Parameters("@examid").Direction = ParameterDirection.Input
                    cmd.Parameters.Add("@tx", SqlDbType.Char, 1)
                    cmd.Parameters("@tx").Direction = ParameterDirection.Input
                    cmd.Parameters.Add("@stid", SqlDbType.BigInt)
                    cmd.Parameters("@stid").Direction = ParameterDirection.Input

                    cmd.Parameters("@examid").Value = examid
                    cmd.Parameters("@tx").Value = tx

                    ' Cuts the numeric id out of the serial. For c groups the id lies between the
                    ' prefix letter and the underscore: c123_2 gives an underscore position of 5,
                    ' and Mid from 2 for 3 characters gives 123. Other prefixes keep everything
                    ' after the letter, so a45 gives 45. An id part that is not numeric makes CLng
                    ' throw.
                    If tx = "c" Then
                        Dim stidlastnet As Int16 = InStr(c(CInt(j)).stid, "_")
                        cmd.Parameters("@stid").Value = CLng(Mid(c(CInt(j)).stid, 2, stidlastnet - 2))
                    Else
                        cmd.Parameters("@stid").Value = CLng(Mid(c(CInt(j)).stid, 2))
                    End If

                    ' The connection is opened only when it is closed and is closed after each
                    ' report, so every wrong slot costs a separate open and close.
                    If cnt.State = ConnectionState.Closed Then cnt.Open()
                    cmd.ExecuteNonQuery()
                    cnt.Close()
                Else
                    totalpoint += c(CInt(j)).point
                End If
            Next
        Next
        ' With a shared key folder, keynode, now carrying Point attributes on credited answers,
        ' overwrites paperPath & keypath\student.xml in GB2312. That is the same file chekzero
        ' loads for each student.
        If keypath <> "" And keypath <> Nothing Then
            writepaper = New XmlTextWriter(paperPath & keypath & "\" & student & ".xml", System.Text.Encoding.GetEncoding("gb2312"))
            keynode.WriteContentTo(writepaper)
            writepaper.Flush()
            writepaper.Close()
        End If

        ' The total is stored last, so it includes every rule adjustment. It is sent as Decimal
        ' with precision 5 and scale 2: three right slots worth 2, 2 and 1.5 store 5.50.
        cmd.Parameters.Clear()
        cmd.CommandText = "dbo.[Storepoints]"
        cmd.CommandType = CommandType.StoredProcedure
        cmd.Parameters.Add("@examid", SqlDbType.NVarChar, 50)
        cmd.Parameters("@examid").Direction = ParameterDirection.Input
        cmd.Parameters("@examid").Value = examid

        cmd.Parameters.Add("@userid", SqlDbType.NVarChar, 20)
        cmd.Parameters("@userid").Direction = ParameterDirection.Input
        cmd.Parameters("@userid").Value = student

        cmd.Parameters.Add("@points", SqlDbType.Decimal, 5)
        cmd.Parameters("@points").Precision = 5
        cmd.Parameters("@points").Scale = 2
        cmd.Parameters("@points").Direction = ParameterDirection.Input
        cmd.Parameters("@points").Value = totalpoint
        ' Opened without a state check, so the connection has to be closed at this point. Each
        ' StoredTotalError call above closes it after use.
        cnt.Open()
        ' Only a SqlException is caught, and it makes the method return False. Any other exception
        ' reaches the caller.
        Try
            cmd.ExecuteNonQuery()
            cnt.Close()
            result = True
        Catch ex As SqlException
        End Try

        Return result
    End Function

#End Region

#Region "测试题写题方法"
    ''' <summary>
    ''' Renders a question that has a stem and a free-text reference answer. The output is the
    ''' displayed number, the stem in span nrxx, the point text in span pointin and the answer in
    ''' span axx. When stkey is empty, only the right-aligned NO. tag carrying the original serial
    ''' is returned.
    ''' </summary>
    Public Function typetest4(ByVal serial As String, ByVal stnr As String, ByVal stkey As String, ByVal pointstr As String) As String
        Dim orgserial As String = serial
        Dim html As String
        If stkey <> "" Then
            Dim index As Byte
            ' The displayed number is the last segment of the slash path plus one, because
            ' structure positions count from 0. Serial 0/2/3 keeps 3 and shows 4. Val turns a
            ' non-numeric segment into 0, which shows as 1.
            Do
                index = InStr(serial, "/")
                If index = 0 Then Exit Do
                serial = Mid(serial, index + 1)
            Loop
            serial = Val(serial) + 1
            Dim answer As New StringBuilder


            With answer
                .Append(serial & ".")
                .Append("<span id=nrxx>" & stnr & "</span>(<span id=pointin>" & pointstr & "</span>分)<br>")
                .Append("参考答案：<br>")
                .Append("<span id=axx>" & stkey & "</span><br>")
            End With

            html = answer.ToString
        End If

        ' The NO. tag always carries the untouched path in orgserial, not the displayed number, so
        ' the block stays tied to its position in the structure.
        html = html & "<table align='right'><tr><td align='right'><font color=#c0c0c0>NO." & orgserial & "</font></td></tr></table>"

        typetest4 = html
    End Function
    ''' <summary>
    ''' Variant of typetest4 without a number or point text. Its footer adds the RANGE pair from
    ''' mink and maxk in spans min and max, plus a read-only input named serial holding the path.
    ''' </summary>
    Public Function storetypetest4(ByVal serial As String, ByVal mink As Int16, ByVal maxk As Int16, ByVal stnr As String, ByVal stkey As String) As String
        Dim html As String

        If stkey <> "" Then
            'show answer
            Dim answer As New StringBuilder

            With answer
                .Append("<span id=nrxx>" & stnr & "</span><br>")
                .Append("参考答案：<br>")
                .Append("<span id=axx>" & stkey & "</span><br>")
            End With

            html = answer.ToString
        End If

        storetypetest4 = html & "<table align='right'><tr><td align='right'><font color=#c0c0c0>RANGE:<span id=min>" & mink & "</span>-<span id=max>" & maxk & "</span></font></td><td align='right'><font color=#c0c0c0>NO.<input name=serial class=testno readonly value=" & serial & "></font></td></tr></table>"
    End Function
    ''' <summary>
    ''' Renders up to four options, with a red tick before each option whose lower-case letter
    ''' appears in stkey; stkey ac ticks A and C. Options nest: C appears only if xxc is non-empty,
    ''' and D only if C appeared too. With xxa empty, only the hidden keys span and the footer are
    ''' produced.
    ''' </summary>
    Public Function storetypetest5(ByVal serial As String, ByVal mink As Int16, ByVal maxk As Int16, ByVal xxa As String, ByVal xxb As String, ByVal xxc As String, ByVal xxd As String, ByVal stkey As String) As String
        'Option (a)
        Dim html As String

        If xxa <> "" Then
            Dim answer As New StringBuilder
            With answer
                ' InStr returns a position, and any non-zero position converts to True, so the
                ' letter may stand anywhere in stkey.
                If InStr(stkey, "a") Then
                    .Append("<font color=red>√</font>")
                Else
                    .Append("&nbsp;&nbsp;&nbsp;&nbsp;")
                End If

                .Append("&nbsp;A.<span id=axx>" & xxa & "</span><br>")
                .Append("&nbsp;")

                If InStr(stkey, "b") Then
                    .Append("<font color=red>√</font>")
                Else
                    .Append("&nbsp;&nbsp;&nbsp;&nbsp;")
                End If

                .Append("B.<span id=bxx>" & xxb & "</span>")
                If xxc <> "" Then
                    .Append("<br>&nbsp;")
                    If InStr(stkey, "c") Then
                        .Append("<font color=red>√</font>")
                    Else
                        .Append("&nbsp;&nbsp;&nbsp;&nbsp;")
                    End If

                    .Append("C.<span id=cxx>" & xxc & "</span>")
                    If xxd <> "" Then
                        .Append("<br>&nbsp;")
                        If InStr(stkey, "d") Then
                            .Append("<font color=red>√</font>")
                        Else
                            .Append("&nbsp;&nbsp;&nbsp;&nbsp;")
                        End If

                        .Append("D.<span id=dxx>" & xxd & "</span>")
                    End If
                End If
            End With

            html = answer.ToString
        End If

        ' stkey is written into a hidden span as well, so the page carries the answer letters next
        ' to the rendered options.
        html = html & "<span id=keys style='VISIBILITY: hidden;'>" & stkey & "</span>"
        storetypetest5 = html & "<table align='right'><tr><td align='right'><font color=#c0c0c0>RANGE:<span id=min>" & mink & "</span>-<span id=max>" & maxk & "</span></font></td><td align='right'><font color=#c0c0c0>NO.<input name=serial class=testno readonly value=" & serial & "></font></td></tr></table>"
    End Function
    ''' <summary>
    ''' Renders a fill-in stem followed by a readable list of its rules. rules uses the compact text
    ''' that readtest builds: segments end with #, each segment is blanks&amp;RuleNo, and for rule 1
    ''' an @ and a URL-encoded GB2312 list of alternative answers follow.
    ''' </summary>
    Public Function storetypetest2(ByVal serial As String, ByVal rules As String, ByVal mink As Int16, ByVal maxk As Int16, ByVal stnr As String) As String
        Dim answer As New StringBuilder
        Dim html As String
        With answer
            .Append("<span id=lblep2>" & stnr & "</span>")
            .Append("<br>")
            Dim leftlike As String = "规则"
            Dim srt1, srt2, rulelen, resrt As Int16
            Dim gzanwser, rightanswer As String
            Dim gzobject As Byte
            Dim gzList As String
            Dim httpcode As System.Web.HttpUtility
            Dim leftpoint, gzstrtend, rightpoint As Int16
            srt1 = 1
            rulelen = Len(rules)
            resrt = 0
            .Append("<table align='right'><tr><td align='right'><font color=#c0c0c0>")
            ' Splits rules at each #. A missing final # is tolerated because srt2 falls back to
            ' the length plus one. Example: rules 2,3&2#4&3 gives the segment 2,3&2; srt1 then
            ' moves past the # and the segment 4&3 runs to the end.
            Do While srt1 <= rulelen
                srt2 = InStr(srt1 + 1, rules, "#")
                If srt2 = 0 Then srt2 = rulelen + 1
                gzanwser = Mid(rules, srt1, srt2 - srt1)
                srt1 = srt2 + 1
                resrt += 1
                gzstrtend = Len(gzanwser)

                ' leftpoint is the & that ends the blank list, and rightpoint is the @ that starts
                ' the alternatives, or one past the end when there is no @. For 2,3&2: leftpoint
                ' is 4 and rightpoint is 6, so rightanswer is 2,3 and the rule number is Mid from
                ' 5 for 1, that is 2. A segment without & gives Left a length of -1, which throws.
                leftpoint = InStr(gzanwser, "&")
                rightpoint = InStr(gzanwser, "@")
                If rightpoint = 0 Then rightpoint = gzstrtend + 1
                gzList = ""
                rightanswer = Left(gzanwser, leftpoint - 1)
                gzobject = CByte(Mid(gzanwser, leftpoint + 1, (rightpoint - leftpoint) - 1))
                httpcode = New System.Web.HttpUtility()

                ' Only rule 1 carries alternatives. They are URL-decoded with GB2312, the encoding
                ' readtest uses when it builds this text, so the textarea shows one answer per
                ' line.
                If gzobject = 1 Then
                    gzList = httpcode.UrlDecode(Mid(gzanwser, rightpoint + 1, gzstrtend - rightpoint), System.Text.Encoding.GetEncoding("gb2312"))
                End If
                ' resrt numbers the rules from 1, and the gzid, sydx and dda ids carry that
                ' number, so each rule's fields can be found individually in the page.
                .Append(leftlike & "<span id=gzid" & resrt & ">" & gzobject & "</span>")

                Select Case gzobject

                    Case 1 '选项并列
                        .Append("多答案")
                    Case 2
                        .Append("答案不得重复")
                    Case 3
                        .Append("连环答案")
                End Select
                .Append("，适用于第<span id=sydx" & resrt & ">" & rightanswer & "</span>个空")

                If gzobject = 1 Then
                    .Append("，答案列表<textarea readonly=true class='content' id=dda" & resrt & ">" & gzList & "</textarea>")
                End If
                .Append("<br>")
            Loop

            ' Closes only the first row. The RANGE and NO. row and the closing table tag are added
            ' on return, so both rows share one table.
            .Append("</font></td></tr>")
        End With

        html = answer.ToString

        ' The footer is always appended, even when rules is empty and the loop never ran.
        Return html & "<tr><td align='right'><font color=#c0c0c0>RANGE:<span id=min>" & mink & "</span>-<span id=max>" & maxk & "</span></font></td><td align='right'><font color=#c0c0c0>NO.<input name=serial class=testno readonly value=" & serial & "></font></td></tr></table>"
    End Function

    ''' <summary>
    ''' Like storetypetest5, but the stem comes first and there are up to six options. Each of C to
    ''' F appears only when it and every earlier option are non-empty; with xxa empty, only the
    ''' hidden keys span and the footer remain.
    ''' </summary>
    Public Function storetypetest0(ByVal serial As String, ByVal mink As Int16, ByVal maxk As Int16, ByVal stnr As String, ByVal xxa As String, ByVal xxb As String, ByVal xxc As String, ByVal xxd As String, ByVal xxe As String, ByVal xxf As String, ByVal stkey As String) As String
        'Option (a)
        Dim html As String

        If xxa <> "" Then
            Dim answer As New StringBuilder
            With answer
                .Append("<span id=nrxx>" & stnr & "</span><br>&nbsp;")
                If InStr(stkey, "a") Then
                    .Append("<font color=red>√</font>")
                Else
                    .Append("&nbsp;&nbsp;&nbsp;&nbsp;")
                End If

                .Append("A.<span id=axx>" & xxa & "</span><br>")
                .Append("&nbsp;")

                If InStr(stkey, "b") Then
                    .Append("<font color=red>√</font>")
                Else
                    .Append("&nbsp;&nbsp;&nbsp;&nbsp;")
                End If

                .Append("B.<span id=bxx>" & xxb & "</span>")
                ' The nesting means a gap stops the list. With xxd empty, E and F are not shown
                ' even if they have text.
                If xxc <> "" Then
                    .Append("<br>&nbsp;")
                    If InStr(stkey, "c") Then
                        .Append("<font color=red>√</font>")
                    Else
                        .Append("&nbsp;&nbsp;&nbsp;&nbsp;")
                    End If

                    .Append("C.<span id=cxx>" & xxc & "</span>")
                    If xxd <> "" Then
                        .Append("<br>&nbsp;")
                        If InStr(stkey, "d") Then
                            .Append("<font color=red>√</font>")
                        Else
                            .Append("&nbsp;&nbsp;&nbsp;&nbsp;")
                        End If

                        .Append("D.<span id=dxx>" & xxd & "</span>")
                        If xxe <> "" Then
                            .Append("<br>&nbsp;")
                            If InStr(stkey, "e") Then
                                .Append("<font color=red>√</font>")
                            Else
                                .Append("&nbsp;&nbsp;&nbsp;&nbsp;")
                            End If

                            .Append("E.<span id=exx>" & xxe & "</span>")
                            If xxf <> "" Then
                                .Append("<br>&nbsp;")
                                If InStr(stkey, "f") Then
                                    .Append("<font color=red>√</font>")
                                Else
                                    .Append("&nbsp;&nbsp;&nbsp;&nbsp;")
                                End If

                                .Append("F.<span id=fxx>" & xxf & "</span>")
                            End If
                        End If
                    End If
                End If
            End With

            html = answer.ToString
        End If

        html = html & "<span id=keys style='VISIBILITY: hidden;'>" & stkey & "</span>"
        storetypetest0 = html & "<table align='right'><tr><td align='right'><font color=#c0c0c0>RANGE:<span id=min>" & mink & "</span>-<span id=max>" & maxk & "</span></font></td><td align='right'><font color=#c0c0c0>NO.<input name=serial class=testno readonly value=" & serial & "></font></td></tr></table>"

    End Function
    ''' <summary>
    ''' Display form of storetypetest0. The block is numbered, the point text follows the stem, and
    ''' the output ends with the hidden keys span and a NO. tag holding the original path.
    ''' </summary>
    Public Function typetest0(ByVal serial As String, ByVal stnr As String, ByVal xxa As String, ByVal xxb As String, ByVal xxc As String, ByVal xxd As String, ByVal xxe As String, ByVal xxf As String, ByVal stkey As String, ByVal pointstr As String) As String
        Dim orgserial As String = serial
        Dim html As String
        If xxa <> "" Then  'Option (a)
            Dim index As Byte
' Label-based loop that drops everything up to each / in turn, leaving the last path segment. 2/7
' leaves 7.
In_stem:
            index = InStr(serial, "/")
            If index <> 0 Then
                serial = Mid(serial, index + 1)
                GoTo In_stem
            End If
            ' Numbering rule as in typetest4: 7 is shown as 8.
            serial = Val(serial) + 1
            Dim answer As New StringBuilder

            With answer
                .Append(serial & ".")
                .Append("<span id=nrxx>" & stnr & "</span>(<span id=pointin>" & pointstr & "</span>分)<br>&nbsp;&nbsp;&nbsp;")
                If InStr(stkey, "a") Then
                    .Append("<font color=red>√</font>")
                Else
                    .Append("&nbsp;&nbsp;&nbsp;&nbsp;")
                End If

                .Append("A.<span id=axx>" & xxa & "</span><br>")
                .Append("&nbsp;&nbsp;&nbsp;")

                If InStr(stkey, "b") Then
                    .Append("<font color=red>√</font>")
                Else
                    .Append("&nbsp;&nbsp;&nbsp;&nbsp;")
                End If

                .Append("B.<span id=bxx>" & xxb & "</span>")
                If xxc <> "" Then
                    .Append("<br>&nbsp;&nbsp;&nbsp;")
                    If InStr(stkey, "c") Then
                        .Append("<font color=red>√</font>")
                    Else
                        .Append("&nbsp;&nbsp;&nbsp;&nbsp;")
                    End If

                    .Append("C.<span id=cxx>" & xxc & "</span>")
                    If xxd <> "" Then
                        .Append("<br>&nbsp;&nbsp;&nbsp;")
                        If InStr(stkey, "d") Then
                            .Append("<font color=red>√</font>")
                        Else
                            .Append("&nbsp;&nbsp;&nbsp;&nbsp;")
                        End If

                        .Append("D.<span id=dxx>" & xxd & "</span>")
                        If xxe <> "" Then
                            .Append("<br>&nbsp;&nbsp;&nbsp;")
                            If InStr(stkey, "e") Then
                                .Append("<font color=red>√</font>")
                            Else
                                .Append("&nbsp;&nbsp;&nbsp;&nbsp;")
                            End If

                            .Append("E.<span id=exx>" & xxe & "</span>")
                            If xxf <> "" Then
                                .Append("<br>&nbsp;&nbsp;&nbsp;")
                                If InStr(stkey, "f") Then
                                    .Append("<font color=red>√</font>")
                                Else
                                    .Append("&nbsp;&nbsp;&nbsp;&nbsp;")
                                End If

                                .Append("F.<span id=fxx>" & xxf & "</span>")
                            End If
                        End If
                    End If
                End If
            End With

            html = answer.ToString

        End If
        ' The keys span and the NO. tag are appended even when xxa is empty and no options were
        ' rendered.
        Return html & "<span id=keys style='VISIBILITY: hidden;'>" & stkey & "</span><table align='right'><tr><td align='right'><font color=#c0c0c0>NO." & orgserial & "</font></td></tr></table>"
    End Function
    ''' <summary>
    ''' Display form of storetypetest2: numbered, with the point text after the stem and the same
    ''' rule parsing. An empty pointstr skips the whole body.
    ''' </summary>
    Public Function typetest2(ByVal serial As String, ByVal stnr As String, ByVal gz As String, ByVal pointstr As String) As String
        Dim orgserial As String = serial
        Dim html As String
        If pointstr <> "" Then
            Dim index As Byte
In_stem:
            index = InStr(serial, "/")
            If index <> 0 Then
                serial = Mid(serial, index + 1)
                GoTo In_stem
            End If
            serial = Val(serial) + 1
            Dim answer As New StringBuilder
            With answer
                .Append(serial & ".<span id=lblep2>" & stnr & "</span>")
                .Append("(<span id=pointin>" & pointstr & "</span>分)")
                .Append("<br>")
                Dim leftlike As String = "规则"
                Dim srt1, srt2, rulelen, resrt As Int16
                Dim gzanwser, rightanswer As String
                Dim gzobject As Byte
                Dim gzList As String
                Dim httpcode As System.Web.HttpUtility
                Dim leftpoint, gzstrtend, rightpoint As Int16

                srt1 = 1
                rulelen = Len(gz)
                resrt = 0
                .Append("<table align='right'><tr><td align='right'><font color=#c0c0c0>")
                ' Same splitting of the rule text at #, &, and @ as in storetypetest2, with the
                ' rule text taken from gz.
                Do While srt1 <= rulelen
                    srt2 = InStr(srt1 + 1, gz, "#")
                    If srt2 = 0 Then srt2 = rulelen + 1
                    gzanwser = Mid(gz, srt1, srt2 - srt1)
                    srt1 = srt2 + 1
                    resrt += 1
                    gzstrtend = Len(gzanwser)

                    leftpoint = InStr(gzanwser, "&")
                    rightpoint = InStr(gzanwser, "@")

                    If rightpoint = 0 Then rightpoint = gzstrtend + 1
                    gzList = ""
                    rightanswer = Left(gzanwser, leftpoint - 1)
                    gzobject = CByte(Mid(gzanwser, leftpoint + 1, (rightpoint - leftpoint) - 1))
                    httpcode = New System.Web.HttpUtility()

                    If gzobject = 1 Then
                        gzList = httpcode.UrlDecode(Mid(gzanwser, rightpoint + 1, gzstrtend - rightpoint), System.Text.Encoding.GetEncoding("gb2312"))
                    End If
                    .Append(leftlike & "<span id=gzid" & resrt & ">" & gzobject & "</span>")

                    Select Case gzobject

                        Case 1 '选项并列
                            .Append("多答案")
                        Case 2
                            .Append("答案不得重复")
                        Case 3
                            .Append("连环答案")
                    End Select
                    .Append("，适用于第<span id=sydx" & resrt & ">" & rightanswer & "</span>个空")

                    If gzobject = 1 Then
                        .Append("，答案列表<textarea readonly=true class='content' id=dda" & resrt & ">" & gzList & "</textarea>")
                    End If
                    .Append("<br>")
                Loop

                .Append("</font></td></tr>")
            End With

            html = answer.ToString
        Else
            ' Opens a bare table, so the closing row and table tag appended below still form a
            ' balanced table when the body is skipped.
            html = "<table>"
        End If

        ' When the body ran, the table was opened inside it and its first row closed, so this row
        ' becomes the table's second row.
        Return html & "<tr><td align='right'><font color=#c0c0c0>NO." & orgserial & "</font></td></tr></table>"
    End Function
    ''' <summary>
    ''' Renders a true/false question. stkey True shows a tick and False a cross; any other text,
    ''' including an empty string, leaves the mark empty. With stnr empty, only the footer is
    ''' produced.
    ''' </summary>
    Public Function storetypetest3(ByVal serial As String, ByVal mink As Int16, ByVal maxk As Int16, ByVal stnr As String, ByVal stkey As String) As String
        Dim html As String
        If stnr <> "" Then


            Dim ansc As String
            Select Case stkey
                Case "True"
                    ansc = "√"
                Case "False"
                    ansc = "×"
            End Select

            Dim answer As New StringBuilder
            With answer
                .Append("<span id=lblep2>" & stnr & "</span>")
                .Append("<span id=keyin><font color=red>" & ansc & "</font></span>")
                .Append("<br>")
                .Append("&nbsp;&nbsp;")

            End With

            html = answer.ToString

        End If

        storetypetest3 = html & "<table align='right'><tr><td align='right'><font color=#c0c0c0>RANGE:<span id=min>" & mink & "</span>-<span id=max>" & maxk & "</span></font></td><td align='right'><font color=#c0c0c0>NO.<input name=serial class=testno readonly value=" & serial & "></font></td></tr></table>"
    End Function
    ''' <summary>
    ''' Numbered display form of storetypetest3, with the point text after the mark and a NO. tag
    ''' holding the original path.
    ''' </summary>
    Public Function typetest3(ByVal serial As String, ByVal stnr As String, ByVal stkey As String, ByVal pointstr As String) As String
        Dim orgserial As String = serial
        Dim html As String
        If stnr <> "" Then
            Dim index As Byte
In_stem:
            index = InStr(serial, "/")
            If index <> 0 Then
                serial = Mid(serial, index + 1)
                GoTo In_stem
            End If
            serial = Val(serial) + 1
            Dim ansc As String
            Select Case stkey
                Case "True"
                    ansc = "√"
                Case "False"
                    ansc = "×"
            End Select

            Dim answer As New StringBuilder
            With answer
                .Append(serial & ".<span id=lblep2>" & stnr & "</span>")
                .Append("<span id=keyin><font color=red>" & ansc & "</font></span>(<span id=pointin>" & pointstr & "</span>分)")
                .Append("<br>")
                .Append("&nbsp;&nbsp;")

            End With

            html = answer.ToString

        End If

        Return html & "<table align='right'><tr><td align='right'><font color=#c0c0c0>NO." & orgserial & "</font></td></tr></table>"
    End Function
    ''' <summary>
    ''' Numbered display form of storetypetest5. There is no stem parameter, so the point text is
    ''' appended after the last option instead.
    ''' </summary>
    Public Function typetest5(ByVal serial As String, ByVal xxa As String, ByVal xxb As String, ByVal xxc As String, ByVal xxd As String, ByVal stkey As String, ByVal pointstr As String) As String
        Dim orgserial As String = serial
        Dim html As String
        If xxa <> "" Then  'Option (a)
            Dim index As Byte
In_stem:
            index = InStr(serial, "/")
            If index <> 0 Then
                serial = Mid(serial, index + 1)
                GoTo In_stem
            End If
            serial = Val(serial) + 1
            Dim answer As New StringBuilder
            With answer
                .Append(serial & ".")
                If InStr(stkey, "a") Then
                    .Append("<font color=red>√</font>")
                Else
                    .Append("&nbsp;&nbsp;&nbsp;&nbsp;")
                End If

                .Append("A.<span id=axx>" & xxa & "</span><br>")
                .Append("&nbsp;&nbsp;&nbsp;")

                If InStr(stkey, "b") Then
                    .Append("<font color=red>√</font>")
                Else
                    .Append("&nbsp;&nbsp;&nbsp;&nbsp;")
                End If

                .Append("B.<span id=bxx>" & xxb & "</span>")
                If xxc <> "" Then
                    .Append("<br>&nbsp;&nbsp;&nbsp;")
                    If InStr(stkey, "c") Then
                        .Append("<font color=red>√</font>")
                    Else
                        .Append("&nbsp;&nbsp;&nbsp;&nbsp;")
                    End If

                    .Append("C.<span id=cxx>" & xxc & "</span>")
                    If xxd <> "" Then
                        .Append("<br>&nbsp;&nbsp;&nbsp;")
                        If InStr(stkey, "d") Then
                            .Append("<font color=red>√</font>")
                        Else
                            .Append("&nbsp;&nbsp;&nbsp;&nbsp;")
                        End If

                        .Append("D.<span id=dxx>" & xxd & "</span>")
                    End If
                End If
            End With

            ' The point span is added only when options were rendered; an empty xxa leaves just
            ' the hidden keys span and the NO. tag.
            html = answer.ToString & "(<span id=pointin>" & pointstr & "</span>分)"
        End If

        Return html & "<span id=keys style='VISIBILITY: hidden;'>" & stkey & "</span><table align='right'><tr><td align='right'><font color=#c0c0c0>NO." & orgserial & "</font></td></tr></table>"
    End Function
    ''' <summary>
    ''' Renders only the displayed number and the stem text in span lblep2. An empty stnr leaves
    ''' just the NO. tag.
    ''' </summary>
    Public Function typetest8(ByVal serial As String, ByVal stnr As String) As String
        '阅读理解
        Dim orgserial As String = serial
        Dim html As String
        If stnr <> "" Then

            Dim index As Byte

In_stem:
            index = InStr(serial, "/")
            If index <> 0 Then
                serial = Mid(serial, index + 1)
                GoTo In_stem
            End If
            serial = Val(serial) + 1

            html = serial & ".<span id=lblep2>" & stnr & "</span>"

        End If

        Return html & "<table align='right'><tr><td align='right'><font color=#c0c0c0>NO." & orgserial & "</font></td></tr></table>"
    End Function

#End Region

    ''' <summary>
    ''' Copies up to shuliang questions of class tx into paper sjid and appends each one to the
    ''' theme that serial addresses; returns how many were added. sjxx supplies kcid, mink and maxk,
    ''' sl_t&lt;tx&gt;_Ranid returns candidate ids for those values and nandu, and each id is copied
    ''' into a new row whose id appendtest records. serial is passed through ByRef, so afterwards it
    ''' addresses the last appended question.
    ''' </summary>
    Function autoGenerate(ByVal cnt As SqlConnection, ByRef serial As String, ByVal sjid As Long, ByVal tx As Byte, ByVal shuliang As Byte, ByVal nandu As Byte, ByVal fz As Single, ByRef laststid As String) As Integer
        Dim k As Byte
        Dim kcid As Long
        Dim mink As Int16
        Dim maxk As Int16
        Dim dr1 As SqlDataReader

        Dim cmd As New SqlCommand
        cmd.CommandType = CommandType.StoredProcedure
        cmd.Connection = cnt
        cmd.Parameters.Clear()
        ' Reads only output values for the paper; @title is requested but its value is not used.
        cmd.CommandText = "dbo.[sjxx]"
        cmd.CommandType = CommandType.StoredProcedure
        cmd.Parameters.Add("@sjid", SqlDbType.BigInt)
        cmd.Parameters("@sjid").Direction = ParameterDirection.Input
        cmd.Parameters("@sjid").Value = sjid
        cmd.Parameters.Add("@title", SqlDbType.NVarChar, 50)
        cmd.Parameters("@title").Direction = ParameterDirection.Output

        cmd.Parameters.Add("@kcid", SqlDbType.BigInt)
        cmd.Parameters("@kcid").Direction = ParameterDirection.Output
        cmd.Parameters.Add("@mink", SqlDbType.SmallInt)
        cmd.Parameters("@mink").Direction = ParameterDirection.Output
        cmd.Parameters.Add("@maxk", SqlDbType.SmallInt)
        cmd.Parameters("@maxk").Direction = ParameterDirection.Output
        If cnt.State = ConnectionState.Closed Then cnt.Open()
        cmd.ExecuteNonQuery()
        cnt.Close()
        ' Output parameters are read after the connection has been closed; their values are
        ' already set once ExecuteNonQuery returns.
        kcid = CLng(cmd.Parameters("@kcid").Value)
        mink = CShort(cmd.Parameters("@mink").Value)
        maxk = CShort(cmd.Parameters("@maxk").Value)

        Dim stid As Long
        ' Fixed at shuliang slots. Ids the procedure does not return stay 0 and are skipped below,
        ' so fewer matches simply mean fewer questions. With shuliang 0 the bounds are 0 to -1 and
        ' the array is empty.
        Dim answer(shuliang - 1) As Long

        cmd.Parameters.Clear()
        ' The procedure name is built from tx, so each class needs its own procedure: tx 0 calls
        ' dbo.sl_t0_Ranid.
        cmd.CommandText = "dbo.sl_t" & tx & "_Ranid"
        cmd.CommandType = CommandType.StoredProcedure
        cmd.Parameters.Add("@count", SqlDbType.BigInt)
        cmd.Parameters("@count").Value = shuliang
        cmd.Parameters("@count").Direction = ParameterDirection.Input

        cmd.Parameters.Add("@nandu", SqlDbType.TinyInt)
        cmd.Parameters("@nandu").Direction = ParameterDirection.Input
        cmd.Parameters("@nandu").Value = nandu
        cmd.Parameters.Add("@mink", SqlDbType.SmallInt)
        cmd.Parameters("@mink").Direction = ParameterDirection.Input
        cmd.Parameters("@mink").Value = mink
        cmd.Parameters.Add("@maxk", SqlDbType.SmallInt)
        cmd.Parameters("@maxk").Direction = ParameterDirection.Input
        cmd.Parameters("@maxk").Value = maxk
        cmd.Parameters.Add("@kcid", SqlDbType.BigInt)
        cmd.Parameters("@kcid").Direction = ParameterDirection.Input
        cmd.Parameters("@kcid").Value = kcid

        ' Opened without a state check, which holds because the sjxx call above always closes the
        ' connection first.
        cnt.Open()
        dr1 = cmd.ExecuteReader()
        k = 0
        ' Ids are stored in the order the procedure returns them, and the copies are appended to
        ' the theme in that same order.
        Do While dr1.Read
            answer(k) = dr1.GetSqlInt64(0).Value
            k += 1
        Loop
        dr1.Close()
        cnt.Close()
        k = 0

        Dim defaultPoint As String
        Select Case tx
            ' Class 4 is copied in two steps. sl_t4_More1 reads the stem and key of the source
            ' row, then in_tt4 inserts them under sjid and returns the new id through @stid.
            Case 4

                Dim mykbot As String
                Dim myskey As String
                Dim mykey As examrule
                For Each stid In answer
                    If stid = 0 Then Continue For

                    cmd.Parameters.Clear()
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "dbo.sl_t4_More1"
                    cmd.Parameters.Add("@id", SqlDbType.BigInt)
                    cmd.Parameters("@id").Value = stid
                    cnt.Open()
                    ' SequentialAccess requires columns to be read in ascending order, which the
                    ' reads of column 0 and then column 1 follow.
                    dr1 = cmd.ExecuteReader(CommandBehavior.SequentialAccess)
                    If dr1.Read() Then
                        mykbot = dr1.GetSqlString(0).Value
                        myskey = dr1.GetSqlString(1).Value
                    End If
                    dr1.Close()
                    cnt.Close()

                    cmd.Parameters.Clear()
                    cmd.CommandText = "dbo.in_tt4"
                    cmd.Parameters.Add("@sjid", SqlDbType.BigInt)
                    cmd.Parameters("@sjid").Value = sjid
                    cmd.Parameters.Add("@timu", SqlDbType.NVarChar, 450)
                    cmd.Parameters("@timu").Value = mykbot
                    cmd.Parameters.Add("@key", SqlDbType.NText)
                    cmd.Parameters("@key").Value = myskey

                    cmd.Parameters.Add("@stid", SqlDbType.BigInt)
                    cmd.Parameters("@stid").Direction = ParameterDirection.Output
                    cnt.Open()
                    cmd.ExecuteNonQuery()
                    cnt.Close()
                    ' appendtest rewrites serial to the new question's path, so the next call
                    ' walks to the same theme and appends after it.
                    mykey = New examrule
                    mykey.appendtest(cnt, serial, sjid, CLng(cmd.Parameters("@stid").Value), CStr(fz), tx)
                    k += 1
                Next
            ' Every other class is copied in one call: autoinsertst<tx> takes the source id in
            ' @rnid and returns the new id in @stid. The parameter set is built once and only
            ' @rnid changes per question, so each execution overwrites the output values.
            Case Else
                cmd.Parameters.Clear()
                cmd.CommandText = "dbo.[autoinsertst" & tx & "]"
                cmd.Parameters.Add("@stid", SqlDbType.BigInt)
                cmd.Parameters("@stid").Direction = ParameterDirection.Output
                cmd.Parameters.Add("@sjid", SqlDbType.BigInt)
                cmd.Parameters("@sjid").Direction = ParameterDirection.Input
                cmd.Parameters("@sjid").Value = sjid
                cmd.Parameters.Add("@rnid", SqlDbType.BigInt)
                cmd.Parameters("@rnid").Direction = ParameterDirection.Input
                ' tx is compared with the string 2 through numeric conversion. Class 2 also
                ' returns @kuohao, which the loop below uses to build one point entry per blank.
                If tx = "2" Then
                    cmd.Parameters.Add("@kuohao", SqlDbType.SmallInt)
                    cmd.Parameters("@kuohao").Direction = ParameterDirection.Output
                End If
                Dim mykey As New examrule
                For Each stid In answer
                    If stid = 0 Then Continue For
                    cmd.Parameters("@rnid").Value = stid
                    cnt.Open()
                    cmd.ExecuteNonQuery()
                    cnt.Close()
                    k += 1
                    defaultPoint = CStr(fz)
                    ' The class 2 point text is fz repeated @kuohao times, separated by commas.
                    ' @kuohao 3 and fz 2 give 2,2,2, and @kuohao 1 gives just 2. updatepoint later
                    ' rewrites every number in such a list at once.
                    If tx = "2" Then
                        Dim gg1, gg2 As Byte
                        gg1 = CByte(cmd.Parameters("@kuohao").Value - 1)
                        For gg2 = 1 To gg1
                            defaultPoint = defaultPoint & "," & CStr(fz)
                        Next gg2
                    End If

                    mykey.appendtest(cnt, serial, sjid, CLng(cmd.Parameters("@stid").Value), defaultPoint, tx)
                Next
        End Select
        ' laststid is read from the last executed command's @stid output, and only when at least
        ' one question was added; otherwise it keeps the caller's value.
        If k > 0 Then laststid = CStr(cmd.Parameters("@stid").Value)
        Return k
    End Function
    ''' <summary>
    ''' Counterpart of autoGenerate for class 8 items that carry their own themes. For each
    ''' candidate id, readtextkey supplies a text document and a key document. The content text is
    ''' inserted with autoinsertst8 and appended to the theme at serial with point 0. readtest then
    ''' creates the nested themes and questions under it. Returns the number of items copied.
    ''' </summary>
    Function autoGenerate8(ByVal cnt As SqlConnection, ByRef serial As String, ByVal sjid As Long, ByVal shuliang As Byte, ByRef laststid As String) As Integer
        Dim k As Byte
        Dim kcid As Long
        Dim mink As Int16
        Dim maxk As Int16
        Dim dr1 As SqlDataReader

        Dim cmd As New SqlCommand
        cmd.Connection = cnt
        cmd.Parameters.Clear()

        cmd.CommandText = "dbo.[sjxx]"
        cmd.CommandType = CommandType.StoredProcedure
        cmd.Parameters.Add("@sjid", SqlDbType.BigInt)
        cmd.Parameters("@sjid").Direction = ParameterDirection.Input
        cmd.Parameters("@sjid").Value = sjid
        cmd.Parameters.Add("@title", SqlDbType.NVarChar, 50)
        cmd.Parameters("@title").Direction = ParameterDirection.Output

        cmd.Parameters.Add("@kcid", SqlDbType.BigInt)
        cmd.Parameters("@kcid").Direction = ParameterDirection.Output
        cmd.Parameters.Add("@mink", SqlDbType.SmallInt)
        cmd.Parameters("@mink").Direction = ParameterDirection.Output
        cmd.Parameters.Add("@maxk", SqlDbType.SmallInt)
        cmd.Parameters("@maxk").Direction = ParameterDirection.Output
        If cnt.State = ConnectionState.Closed Then cnt.Open()
        cmd.ExecuteNonQuery()
        cnt.Close()
        kcid = CLng(cmd.Parameters("@kcid").Value)
        mink = CShort(cmd.Parameters("@mink").Value)
        maxk = CShort(cmd.Parameters("@maxk").Value)

        Dim stid As Long
        Dim answer(shuliang - 1) As Long


        cmd.Parameters.Clear()
        ' sl_t8_Ranid takes no difficulty value, unlike the per-class procedures in autoGenerate.
        cmd.CommandText = "dbo.sl_t8_Ranid"
        cmd.CommandType = CommandType.StoredProcedure
        cmd.Parameters.Add("@count", SqlDbType.BigInt)
        cmd.Parameters("@count").Direction = ParameterDirection.Input
        cmd.Parameters("@count").Value = shuliang

        cmd.Parameters.Add("@mink", SqlDbType.SmallInt)
        cmd.Parameters("@mink").Direction = ParameterDirection.Input
        cmd.Parameters("@mink").Value = mink
        cmd.Parameters.Add("@maxk", SqlDbType.SmallInt)
        cmd.Parameters("@maxk").Direction = ParameterDirection.Input
        cmd.Parameters("@maxk").Value = maxk
        cmd.Parameters.Add("@kcid", SqlDbType.BigInt)
        cmd.Parameters("@kcid").Direction = ParameterDirection.Input
        cmd.Parameters("@kcid").Value = kcid
        cnt.Open()
        dr1 = cmd.ExecuteReader()
        k = 0
        Do While dr1.Read
            answer(k) = dr1.GetSqlInt64(0).Value
            k += 1
        Loop
        dr1.Close()
        cnt.Close()
        k = 0

        Dim mykey As New examrule

        For Each stid In answer
            If stid = 0 Then Continue For

            cmd.Parameters.Clear()
            cmd.CommandText = "dbo.[readtextkey]"
            cmd.CommandType = CommandType.StoredProcedure
            cmd.Parameters.Add("@stid", SqlDbType.BigInt)
            cmd.Parameters("@stid").Direction = ParameterDirection.Input
            cmd.Parameters("@stid").Value = stid
            ' Both documents load with no XmlResolver, so DTDs or external resources they
            ' reference are not fetched.
            Dim keydoc As New XmlDocument
            Dim textdoc As New XmlDocument
            keydoc.XmlResolver = Nothing
            textdoc.XmlResolver = Nothing
            cnt.Open()
            dr1 = cmd.ExecuteReader(CommandBehavior.SequentialAccess)
            ' A candidate without a readtextkey row is skipped after its reader and connection are
            ' released, and it is not counted.
            If dr1.Read() Then
                textdoc.LoadXml(dr1.GetSqlString(0).Value)
                keydoc.LoadXml(dr1.GetSqlString(1).Value)
            Else
                dr1.Close()
                cnt.Close()
                Continue For
            End If
            dr1.Close()
            cnt.Close()

            cmd.Parameters.Clear()
            cmd.CommandText = "dbo.[autoinsertst8]"
            cmd.CommandType = CommandType.StoredProcedure
            cmd.Parameters.Add("@sjid", SqlDbType.BigInt)
            cmd.Parameters("@sjid").Direction = ParameterDirection.Input
            cmd.Parameters("@sjid").Value = sjid
            cmd.Parameters.Add("@text", SqlDbType.NText)
            cmd.Parameters("@text").Direction = ParameterDirection.Input
            ' The stored text is /test/describe/content from the text document. A document without
            ' that node makes SelectSingleNode return Nothing, and reading InnerText then throws.
            cmd.Parameters("@text").Value = textdoc.SelectSingleNode("/test/describe/content").InnerText
            cmd.Parameters.Add("@stid", SqlDbType.BigInt)
            cmd.Parameters("@stid").Direction = ParameterDirection.Output


            cnt.Open()
            cmd.ExecuteNonQuery()
            cnt.Close()
            ' Appended with point 0 and class 8. serial then addresses the new item, which is what
            ' newtheme inside readtest needs to place the first nested theme within it.
            mykey.appendtest(cnt, serial, sjid, CLng(cmd.Parameters("@stid").Value), "0", 8)

            Dim themes As XmlNodeList
            ' themes are the key document's TestQuestions groups and themenodes are the text
            ' document's theme elements; readtest matches questions to groups by serial.
            themes = keydoc.SelectNodes("/GradeRule/TestQuestions")

            Dim themenodes As XmlNodeList
            themenodes = textdoc.SelectNodes("/test/theme")
            readtest(cnt, serial, sjid, themenodes, themes)

            k += 1
        Next
        ' Same rule as autoGenerate: laststid comes from the command's last @stid value when
        ' anything was copied.
        If k > 0 Then laststid = CStr(cmd.Parameters("@stid").Value)
        Return k
    End Function

    ''' <summary>
    ''' Recreates the nested themes of one copied item. For each theme element it adds a theme to
    ''' the structure with newtheme, inserts each of its questions with the procedure for its class,
    ''' and appends the new id under that theme with appendtest. Answer keys and points come from
    ''' the TestQuestions group whose serial is the class prefix plus the question's id attribute.
    ''' Keys pass through writefile.decodUtf before they are stored.
    ''' </summary>
    Sub readtest(ByVal cnt As SqlConnection, ByRef serial As String, ByVal sjid As Long, ByVal themelist As XmlNodeList, ByVal keylist As XmlNodeList)
        Dim count As Byte = CByte(themelist.Count - 1)
        Dim decod As New writefile
        Dim i As Int16
        Dim cmd As New SqlCommand
        cmd.Connection = cnt
        Dim themefirstser As String = ""
        For i = 0 To count

            Dim theme As XmlElement = themelist(CInt(i))
            Dim explation As String = theme.GetAttribute("explation")
            ' The class attribute selects the insert procedure below, and appendtest checks it
            ' against the class of the new theme.
            Dim tx As Byte = CByte(theme.GetAttribute("class"))
            ' themefirstser pins every new theme to the same parent. After the first newtheme it
            ' holds that theme's path, say 1/4/0. Before each later theme serial is reset to it,
            ' which undoes the deeper path appendtest left behind, say 1/4/0/2, so newtheme
            ' computes 1/4/1 for the second theme.
            If themefirstser <> "" Then serial = themefirstser
            ' newtheme sets serial to the new theme's path, and every appendtest call for this
            ' theme's questions starts from there.
            newtheme(cnt, tx, explation, sjid, serial)
            If themefirstser = "" Then themefirstser = serial
            Select Case tx
                Case 0


                    cmd.Parameters.Clear()
                    '添加所读试题到数据库
                    cmd.CommandText = "dbo.entertt0"
                    cmd.CommandType = CommandType.StoredProcedure

                    cmd.Parameters.Add("@timu", SqlDbType.NVarChar, 450)
                    cmd.Parameters("@timu").Direction = ParameterDirection.Input

                    cmd.Parameters.Add("@a", SqlDbType.NVarChar, 450)
                    cmd.Parameters("@a").Direction = ParameterDirection.Input

                    cmd.Parameters.Add("@b", SqlDbType.NVarChar, 450)
                    cmd.Parameters("@b").Direction = ParameterDirection.Input

                    cmd.Parameters.Add("@c", SqlDbType.NVarChar, 450)
                    cmd.Parameters("@c").Direction = ParameterDirection.Input

                    cmd.Parameters.Add("@d", SqlDbType.NVarChar, 450)
                    cmd.Parameters("@d").Direction = ParameterDirection.Input

                    cmd.Parameters.Add("@e", SqlDbType.NVarChar, 450)
                    cmd.Parameters("@e").Direction = ParameterDirection.Input

                    cmd.Parameters.Add("@f", SqlDbType.NVarChar, 450)
                    cmd.Parameters("@f").Direction = ParameterDirection.Input

                    cmd.Parameters.Add("@key", SqlDbType.Char, 1)
                    cmd.Parameters("@key").Direction = ParameterDirection.Input

                    cmd.Parameters.Add("@sjid", SqlDbType.BigInt)
                    cmd.Parameters("@sjid").Direction = ParameterDirection.Input

                    cmd.Parameters.Add("@stid", SqlDbType.BigInt)
                    cmd.Parameters("@stid").Direction = ParameterDirection.Output
                    cmd.Parameters("@sjid").Value = sjid
                    Dim myst0, myst1, myst2, myst3, myst4, myst5, myst6 As String
                    Dim itemEle As XmlElement
                    Dim itemKey As String
                    Dim stid As Long
                    Dim gcode As Single
                    Dim mykey As examrule
                    Dim mytem As XmlElement
                    Dim tmpnode As XmlElement
                    ' Each child element of the theme is one question. An absent describe child
                    ' makes SelectSingleNode return Nothing, and the call then throws.
                    For Each itemEle In theme
                        myst0 = itemEle.SelectSingleNode("describe/content").InnerText
                        cmd.Parameters("@timu").Value = myst0
                        myst1 = itemEle.SelectSingleNode("describe/contenta").InnerText
                        cmd.Parameters("@a").Value = myst1
                        myst2 = itemEle.SelectSingleNode("describe/contentb").InnerText
                        cmd.Parameters("@b").Value = myst2
                        myst3 = itemEle.SelectSingleNode("describe/contentc").InnerText
                        cmd.Parameters("@c").Value = myst3
                        myst4 = itemEle.SelectSingleNode("describe/contentd").InnerText
                        cmd.Parameters("@d").Value = myst4
                        myst5 = itemEle.SelectSingleNode("describe/contente").InnerText
                        cmd.Parameters("@e").Value = myst5
                        myst6 = itemEle.SelectSingleNode("describe/contentf").InnerText
                        cmd.Parameters("@f").Value = myst6
                        stid = CLng(itemEle.GetAttribute("id"))
                        ' Finds the group whose first QuestionSerial is a followed by the
                        ' question's id.
                        For j As Int16 = 0 To keylist.Count - 1
                            mytem = CType(keylist(CInt(j)), XmlElement)
                            itemKey = mytem.SelectSingleNode("TestQuestion/QuestionSerial").InnerText
                            If itemKey = "a" & stid Then
                                Exit For
                            End If
                        Next
                        itemKey = mytem.SelectSingleNode("TestQuestion/Key").InnerText
                        tmpnode = mytem.SelectSingleNode("TestQuestion/Key")
                        gcode = CSng(tmpnode.GetAttribute("Point"))
                        ' The group's key passes through writefile.decodUtf before it goes into
                        ' the one-character @key column.
                        cmd.Parameters("@key").Value = decod.decodUtf(itemKey)

                        cnt.Open()
                        cmd.ExecuteNonQuery()
                        cnt.Close()
                        mykey = New examrule
                        mykey.appendtest(cnt, serial, sjid, CLng(cmd.Parameters("@stid").Value), CStr(gcode), tx)

                    Next
                Case 1
                    cmd.Parameters.Clear()
                    '添加所读试题到数据库
                    cmd.CommandText = "dbo.entertt1"
                    cmd.CommandType = CommandType.StoredProcedure

                    cmd.Parameters.Add("@timu", SqlDbType.NVarChar, 450)
                    cmd.Parameters("@timu").Direction = ParameterDirection.Input

                    cmd.Parameters.Add("@a", SqlDbType.NVarChar, 450)
                    cmd.Parameters("@a").Direction = ParameterDirection.Input

                    cmd.Parameters.Add("@b", SqlDbType.NVarChar, 450)
                    cmd.Parameters("@b").Direction = ParameterDirection.Input

                    cmd.Parameters.Add("@c", SqlDbType.NVarChar, 450)
                    cmd.Parameters("@c").Direction = ParameterDirection.Input

                    cmd.Parameters.Add("@d", SqlDbType.NVarChar, 450)
                    cmd.Parameters("@d").Direction = ParameterDirection.Input

                    cmd.Parameters.Add("@e", SqlDbType.NVarChar, 450)
                    cmd.Parameters("@e").Direction = ParameterDirection.Input

                    cmd.Parameters.Add("@f", SqlDbType.NVarChar, 450)
                    cmd.Parameters("@f").Direction = ParameterDirection.Input

                    ' Up to six characters, one per possible option, where class 0 uses a single
                    ' Char.
                    cmd.Parameters.Add("@key", SqlDbType.VarChar, 6)
                    cmd.Parameters("@key").Direction = ParameterDirection.Input

                    cmd.Parameters.Add("@sjid", SqlDbType.BigInt)
                    cmd.Parameters("@sjid").Direction = ParameterDirection.Input

                    cmd.Parameters.Add("@stid", SqlDbType.BigInt)
                    cmd.Parameters("@stid").Direction = ParameterDirection.Output
                    cmd.Parameters("@sjid").Value = sjid

                    Dim myst0, myst1, myst2, myst3, myst4, myst5, myst6 As String
                    Dim itemEle As XmlElement
                    Dim itemKey As String
                    Dim stid As Long
                    Dim gcode As Single
                    Dim mykey As examrule
                    Dim mytem As XmlElement
                    Dim tmpnode As XmlElement
                    For Each itemEle In theme

                        myst0 = itemEle.SelectSingleNode("describe/content").InnerText
                        cmd.Parameters("@timu").Value = myst0
                        myst1 = itemEle.SelectSingleNode("describe/contenta").InnerText
                        cmd.Parameters("@a").Value = myst1
                        myst2 = itemEle.SelectSingleNode("describe/contentb").InnerText
                        cmd.Parameters("@b").Value = myst2
                        myst3 = itemEle.SelectSingleNode("describe/contentc").InnerText
                        cmd.Parameters("@c").Value = myst3
                        myst4 = itemEle.SelectSingleNode("describe/contentd").InnerText
                        cmd.Parameters("@d").Value = myst4
                        myst5 = itemEle.SelectSingleNode("describe/contente").InnerText
                        cmd.Parameters("@e").Value = myst5
                        myst6 = itemEle.SelectSingleNode("describe/contentf").InnerText
                        cmd.Parameters("@f").Value = myst6

                        stid = CLng(itemEle.GetAttribute("id"))

                        For j As Int16 = 0 To keylist.Count - 1
                            mytem = CType(keylist(CInt(j)), XmlElement)
                            itemKey = mytem.SelectSingleNode("TestQuestion/QuestionSerial").InnerText
                            ' Class 1 groups carry the b prefix.
                            If itemKey = "b" & stid Then
                                Exit For
                            End If
                        Next
                        itemKey = mytem.SelectSingleNode("TestQuestion/Key").InnerText
                        tmpnode = mytem.SelectSingleNode("TestQuestion/Key")
                        gcode = CSng(tmpnode.GetAttribute("Point"))
                        cmd.Parameters("@key").Value = decod.decodUtf(itemKey)

                        cnt.Open()
                        cmd.ExecuteNonQuery()
                        cnt.Close()
                        mykey = New examrule
                        mykey.appendtest(cnt, serial, sjid, CLng(cmd.Parameters("@stid").Value), CStr(gcode), tx)
                    Next
                Case 2
                    ' Class 2 is stored as a stem with its answers restored in parentheses, the
                    ' compact rule text, and the count of restored blanks. The point text is taken
                    ' unchanged from the question element.
                    Dim leftIndex, rightIndex, trueIndex, iaa As Integer
                    cmd.Parameters.Clear()
                    '添加所读试题到数据库
                    cmd.CommandText = "dbo.entertt2"
                    cmd.CommandType = CommandType.StoredProcedure

                    cmd.Parameters.Add("@timu", SqlDbType.NVarChar, 450)
                    cmd.Parameters("@timu").Direction = ParameterDirection.Input

                    cmd.Parameters.Add("@sjid", SqlDbType.BigInt)
                    cmd.Parameters("@sjid").Direction = ParameterDirection.Input

                    cmd.Parameters.Add("@stid", SqlDbType.BigInt)
                    cmd.Parameters("@stid").Direction = ParameterDirection.Output
                    cmd.Parameters("@sjid").Value = sjid

                    cmd.Parameters.Add("@rule", SqlDbType.NVarChar, 1000)
                    cmd.Parameters("@rule").Direction = ParameterDirection.Input

                    cmd.Parameters.Add("@kuohao", SqlDbType.Int)
                    cmd.Parameters("@kuohao").Direction = ParameterDirection.Input

                    Dim myst0 As String
                    Dim itemEle As XmlElement
                    Dim itemKey As String
                    Dim stid As Long
                    Dim gcode As String
                    Dim mykey As examrule
                    Dim ruleNodes, teacherkey As XmlNodeList
                    Dim testnumber As Integer
                    Dim rulematerial As String
                    Dim keyinside As String
                    Dim httpcode As System.Web.HttpUtility

                    Dim xuhao As Byte

                    For Each itemEle In theme
                        stid = CLng(itemEle.GetAttribute("id"))

                        myst0 = itemEle.SelectSingleNode("describe/content").InnerText
                        testnumber = 0
                        Dim kk As Int16 = 0

                        ' Scans keylist for the group whose first QuestionSerial, cut at the
                        ' underscore, equals c plus the id; serials without an underscore are
                        ' passed over. The loop has no bound of its own, so when no group matches
                        ' it runs past the end of keylist and throws.
                        Do
                            itemKey = keylist.Item(CInt(kk)).SelectSingleNode("descendant::TestQuestion/QuestionSerial").InnerXml
                            leftIndex = InStr(itemKey, "_")
                            If leftIndex = 0 Then

                                kk += 1
                                Continue Do
                            End If
                            itemKey = Left(itemKey, leftIndex - 1)

                            If itemKey = "c" & stid Then
                                ' teacherkey lists the group's TestQuestion nodes in document
                                ' order, one per blank, and the restore loop below indexes it by
                                ' blank number.
                                teacherkey = keylist.Item(CInt(kk)).SelectNodes("descendant::TestQuestion")
                                ruleNodes = keylist.Item(CInt(kk)).SelectNodes("descendant::Rules/Rule")
                                Exit Do
                            End If
                            kk += 1
                        Loop
                        ' Rebuilds the compact rule text that storetypetest2 and typetest2 parse.
                        ' For each Rule: the blank numbers after the underscore joined by commas,
                        ' then & and RuleNo. When Appends has content, @ follows with each Append
                        ' URL-encoded in GB2312 with a CR LF after it. Each rule ends with #.
                        ' Objects c57_1 and c57_3 with RuleNo 2 and no appends give 1,3&2#.
                        rulematerial = ""
                        If ruleNodes.Count > 0 Then
                            For xuhao = 0 To ruleNodes.Count - 1
                                Dim ruleMutiObject As XmlNodeList = ruleNodes(CInt(xuhao)).SelectNodes("descendant::Apply/Object")
                                Dim ii As Byte

                                For ii = 0 To ruleMutiObject.Count - 1
                                    Dim myjue As String = ruleMutiObject(CInt(ii)).InnerXml
                                    rulematerial &= Mid(myjue, InStr(myjue, "_") + 1) & ","
                                Next
                                Dim ruleNo As String = ruleNodes(CInt(xuhao)).SelectSingleNode("descendant::RuleNo").InnerXml
                                ' Left with the length minus one drops the comma written after the
                                ' last object.
                                rulematerial = Left(rulematerial, Len(rulematerial) - 1) & "&" & ruleNo
                                ' Appends is tested by its InnerXml, so an empty Appends element
                                ' adds no @ section.
                                If ruleNodes(CInt(xuhao)).SelectSingleNode("descendant::Appends").InnerXml <> "" Then
                                    rulematerial &= "@"
                                    Dim Appended As XmlNodeList = ruleNodes(CInt(xuhao)).SelectNodes("descendant::Appends/Append")
                                    For iaa = 0 To Appended.Count - 1
                                        httpcode = New System.Web.HttpUtility()
                                        rulematerial &= httpcode.UrlEncode(Appended(iaa).InnerXml & ControlChars.CrLf, System.Text.Encoding.GetEncoding("gb2312"))
                                    Next
                                    ' Drops the six characters of the final encoded CR LF, %0d%0a,
                                    ' so the separator stands only between alternatives.
                                    rulematerial = Left(rulematerial, Len(rulematerial) - 6)
                                End If
                                rulematerial &= "#"
                            Next
                        End If

                        ' Turns each editable blank back into (answer). The tag starts at
                        ' trueIndex, its fixed 29-character tail ' class='sjtk' type='text' />
                        ' starts at rightIndex, and text from rightIndex + 29 onward is kept. The
                        ' nth tag takes the Key of the nth TestQuestion, so tag order must match
                        ' TestQuestion order. Read-only inputs do not begin with <input name='c
                        ' and are left as they are.
                        Do
                            trueIndex = InStr(1, myst0, "<input name='c")
                            rightIndex = InStr(1, myst0, "' class='sjtk' type='text' />")
                            If trueIndex = 0 Or rightIndex = 0 Then
                                Exit Do
                            End If
                            gcode = teacherkey.Item(testnumber).SelectSingleNode("descendant::Key").InnerXml
                            testnumber += 1
                            myst0 = Mid(myst0, 1, trueIndex - 1) & "(" & decod.decodUtf(gcode) & ")" & Mid(myst0, rightIndex + 29)

                        Loop

                        ' The question element's own point text is passed to appendtest unchanged.
                        keyinside = itemEle.GetAttribute("point")

                        ' testnumber is the count of blanks restored above, so @kuohao counts only
                        ' editable blanks.
                        cmd.Parameters("@kuohao").Value = testnumber
                        cmd.Parameters("@rule").Value = rulematerial
                        cmd.Parameters("@timu").Value = myst0
                        cnt.Open()
                        cmd.ExecuteNonQuery()
                        cnt.Close()
                        mykey = New examrule
                        mykey.appendtest(cnt, serial, sjid, CLng(cmd.Parameters("@stid").Value), keyinside, tx)
                    Next
                Case 3
                    cmd.Parameters.Clear()
                    '添加所读试题到数据库
                    cmd.CommandText = "dbo.entertt3"
                    cmd.CommandType = CommandType.StoredProcedure

                    cmd.Parameters.Add("@timu", SqlDbType.NVarChar, 450)
                    cmd.Parameters("@timu").Direction = ParameterDirection.Input
                    cmd.Parameters.Add("@key", SqlDbType.Bit)
                    cmd.Parameters("@key").Direction = ParameterDirection.Input

                    cmd.Parameters.Add("@sjid", SqlDbType.BigInt)
                    cmd.Parameters("@sjid").Direction = ParameterDirection.Input

                    cmd.Parameters.Add("@stid", SqlDbType.BigInt)
                    cmd.Parameters("@stid").Direction = ParameterDirection.Output
                    cmd.Parameters("@sjid").Value = sjid

                    Dim myst0 As String = ""
                    Dim itemKey As String
                    Dim itemEle As XmlElement
                    Dim pointsk As String
                    Dim keyelement As XmlElement
                    Dim stid As Long
                    Dim mykey As examrule
                    Dim keyinside As Single
                    Dim tmpnode As XmlElement

                    For Each itemEle In theme
                        myst0 = itemEle.SelectSingleNode("describe/content").InnerText

                        cmd.Parameters("@timu").Value = myst0

                        stid = CLng(itemEle.GetAttribute("id"))
                        For j As Int16 = 0 To keylist.Count - 1
                            keyelement = CType(keylist(CInt(j)), XmlElement)
                            itemKey = keyelement.SelectSingleNode("TestQuestion/QuestionSerial").InnerText
                            ' Class 3 groups carry the d prefix. The key's Point attribute
                            ' supplies the question's point.
                            If itemKey = "d" & stid Then
                                Exit For
                            End If
                        Next

                        pointsk = keyelement.SelectSingleNode("TestQuestion/Key").InnerText
                        tmpnode = keyelement.SelectSingleNode("TestQuestion/Key")
                        keyinside = CSng(tmpnode.GetAttribute("Point"))

                        cmd.Parameters("@key").Value = decod.decodUtf(pointsk)

                        cnt.Open()
                        cmd.ExecuteNonQuery()
                        cnt.Close()
                        mykey = New examrule
                        mykey.appendtest(cnt, serial, sjid, CLng(cmd.Parameters("@stid").Value), CStr(keyinside), tx)
                    Next
                Case 4
                    cmd.Parameters.Clear()
                    '添加所读试题到数据库
                    cmd.CommandText = "dbo.in_tt4"
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.Parameters.Add("@timu", SqlDbType.NVarChar, 450)
                    cmd.Parameters("@timu").Direction = ParameterDirection.Input
                    cmd.Parameters.Add("@key", SqlDbType.NText)
                    cmd.Parameters("@key").Direction = ParameterDirection.Input
                    cmd.Parameters.Add("@sjid", SqlDbType.BigInt)
                    cmd.Parameters("@sjid").Direction = ParameterDirection.Input
                    cmd.Parameters.Add("@stid", SqlDbType.BigInt)
                    cmd.Parameters("@stid").Direction = ParameterDirection.Output
                    cmd.Parameters("@sjid").Value = sjid
                    Dim myst0 As String
                    Dim itemKey As String
                    Dim itemEle As XmlElement
                    Dim pointsk As String
                    Dim stid As Long
                    Dim mykey As examrule
                    Dim keyinside As Single
                    Dim tmpnode As XmlElement
                    Dim mytem As XmlElement
                    For Each itemEle In theme
                        myst0 = itemEle.SelectSingleNode("describe/content").InnerText
                        cmd.Parameters("@timu").Value = myst0
                        stid = CLng(itemEle.GetAttribute("id"))
                        For j As Int16 = 0 To keylist.Count - 1
                            mytem = CType(keylist(CInt(j)), XmlElement)
                            itemKey = mytem.SelectSingleNode("TestQuestion/QuestionSerial").InnerText
                            ' Class 4 groups carry the e prefix, and the key goes in as NText.
                            If itemKey = "e" & stid Then
                                Exit For
                            End If
                        Next
                        pointsk = mytem.SelectSingleNode("TestQuestion/Key").InnerText
                        tmpnode = mytem.SelectSingleNode("TestQuestion/Key")
                        keyinside = CSng(tmpnode.GetAttribute("Point"))
                        cmd.Parameters("@key").Value = decod.decodUtf(pointsk)
                        cnt.Open()
                        cmd.ExecuteNonQuery()
                        cnt.Close()

                        mykey = New examrule
                        mykey.appendtest(cnt, serial, sjid, CLng(cmd.Parameters("@stid").Value), CStr(keyinside), tx)
                    Next
                Case 5
                    cmd.Parameters.Clear()
                    '添加所读试题到数据库
                    cmd.CommandText = "dbo.entertt5"
                    cmd.CommandType = CommandType.StoredProcedure

                    cmd.Parameters.Add("@a", SqlDbType.NVarChar, 450)
                    cmd.Parameters("@a").Direction = ParameterDirection.Input

                    cmd.Parameters.Add("@b", SqlDbType.NVarChar, 450)
                    cmd.Parameters("@b").Direction = ParameterDirection.Input

                    cmd.Parameters.Add("@c", SqlDbType.NVarChar, 450)
                    cmd.Parameters("@c").Direction = ParameterDirection.Input

                    cmd.Parameters.Add("@d", SqlDbType.NVarChar, 450)
                    cmd.Parameters("@d").Direction = ParameterDirection.Input

                    cmd.Parameters.Add("@key", SqlDbType.Char, 1)
                    cmd.Parameters("@key").Direction = ParameterDirection.Input

                    cmd.Parameters.Add("@sjid", SqlDbType.BigInt)
                    cmd.Parameters("@sjid").Direction = ParameterDirection.Input

                    cmd.Parameters.Add("@stid", SqlDbType.BigInt)
                    cmd.Parameters("@stid").Direction = ParameterDirection.Output
                    cmd.Parameters("@sjid").Value = sjid
                    Dim myst0 As String
                    Dim myst1 As String
                    Dim myst2 As String
                    Dim myst3 As String
                    Dim itemEle As XmlElement
                    Dim itemKey As String
                    Dim stid As Long
                    Dim gcode As Single
                    Dim mykey As examrule
                    Dim tmpnode As XmlElement
                    Dim mytem As XmlElement
                    ' Class 5 has four options and no stem; its groups carry the f prefix.
                    For Each itemEle In theme
                        myst0 = itemEle.SelectSingleNode("describe/contenta").InnerText
                        cmd.Parameters("@a").Value = myst0

                        myst1 = itemEle.SelectSingleNode("describe/contentb").InnerText
                        cmd.Parameters("@b").Value = myst1
                        myst2 = itemEle.SelectSingleNode("describe/contentc").InnerText
                        cmd.Parameters("@c").Value = myst2
                        myst3 = itemEle.SelectSingleNode("describe/contentd").InnerText
                        cmd.Parameters("@d").Value = myst3

                        stid = CLng(itemEle.GetAttribute("id"))

                        For j As Int16 = 0 To keylist.Count - 1
                            mytem = CType(keylist(CInt(j)), XmlElement)
                            itemKey = mytem.SelectSingleNode("TestQuestion/QuestionSerial").InnerText
                            If itemKey = "f" & stid Then
                                Exit For
                            End If
                        Next
                        itemKey = mytem.SelectSingleNode("TestQuestion/Key").InnerText
                        tmpnode = mytem.SelectSingleNode("TestQuestion/Key")
                        gcode = CSng(tmpnode.GetAttribute("Point"))

                        cmd.Parameters("@key").Value = decod.decodUtf(itemKey)

                        cnt.Open()
                        cmd.ExecuteNonQuery()
                        cnt.Close()
                        mykey = New examrule
                        mykey.appendtest(cnt, serial, sjid, CLng(cmd.Parameters("@stid").Value), CStr(gcode), tx)


                    Next
            End Select
        Next
    End Sub

#Region "add a theme to the test paper"
    ''' <summary>
    ''' Adds an empty theme element with the given class and explation text, at the top of the paper
    ''' or inside a question, and sets serial to the new theme's path. The structure is loaded and
    ''' saved through a separate examrule instance, so the new theme is stored before readtest
    ''' appends questions to it.
    ''' </summary>
    Private Sub newtheme(ByVal cnt As SqlConnection, ByVal tx As Byte, ByVal tmyq As String, ByVal paperid As Long, ByRef serial As String)
        Dim newele, tmpele As XmlElement
        Dim word, pointer As Int16
        Dim tmpTree As XmlNode
        Dim paperdoc As New XmlDocument
        Dim matrun As New examrule
        paperdoc = matrun.paperStru(cnt, paperid)
        tmpele = paperdoc.SelectSingleNode("/paper/main")

        Dim order As Int16
        word = 0
        order = 0

        ' An empty serial leaves the walk at main, so the new theme is added at the top level.
        If serial = "" Then

        Else
            ' Descends one child per segment for all segments but the last. The last segment is
            ' kept in order without descending: 1/4 descends to main's child 1 and keeps order 4.
            Do
                pointer = InStr(word + 1, serial, "/")
                If pointer = 0 Then
                    pointer = Len(serial) + 1
                    order = CShort(Mid(serial, word + 1, pointer - word - 1))
                    Exit Do
                End If

                order = CShort(Mid(serial, word + 1, pointer - word - 1))
                tmpTree = tmpele.ChildNodes.Item(order)
                tmpele = tmpTree
                word = pointer
            Loop
        End If

        ' Ending on a theme means the path named a question in it, so the new theme goes inside
        ' that question. 1/4 becomes 1/4/n, where n is the question's current child count and
        ' therefore the new theme's index.
        If tmpele.Name = "theme" Then
            tmpele = tmpele.ChildNodes(order)
            serial = serial & "/" & CStr(tmpele.ChildNodes.Count)
        Else
            ' Otherwise the walk ended at main or at a question. serial is cut after its second
            ' slash and the parent's child count is appended. An empty serial gives the count
            ' alone, such as 3 when main holds three themes. 1/4/0 gives 1/4/ plus the question's
            ' count. A single segment such as 2 has no slash and also becomes the main-level
            ' count.
            Dim tmppoint As Byte
            tmppoint = InStr(serial, "/")

            tmppoint = InStr(tmppoint + 1, serial, "/")
            serial = Left(serial, tmppoint) & CStr(tmpele.ChildNodes.Count)
        End If

        newele = paperdoc.CreateElement("theme")

        newele.SetAttribute("class", CStr(tx))
        newele.SetAttribute("explation", tmyq)
        tmpele.AppendChild(newele)

        ' The whole modified document replaces the stored structure.
        matrun.upPaperStru(cnt, paperid, paperdoc.OuterXml)
    End Sub

    ''' <summary>
    ''' Saves author, examid, kksj and jssj through updateexam. Both date values are sent as
    ''' SmallDateTime, which keeps minute precision, so seconds are rounded away.
    ''' </summary>
    Sub updateexam(ByVal cnt As SqlConnection, ByVal author As String, ByVal examid As String, ByVal kksj As DateTime, ByVal jssj As DateTime)
        Dim updok As New SqlCommand
        updok.Connection = cnt

        updok.Parameters.Clear()
        updok.CommandText = "dbo.updateexam"
        updok.CommandType = CommandType.StoredProcedure

        updok.Parameters.Add("@author", SqlDbType.NVarChar, 20)
        updok.Parameters("@author").Direction = ParameterDirection.Input
        updok.Parameters("@author").Value = author

        updok.Parameters.Add("@examid", SqlDbType.NVarChar, 50)
        updok.Parameters("@examid").Direction = ParameterDirection.Input
        updok.Parameters("@examid").Value = examid

        updok.Parameters.Add("@kksj", SqlDbType.SmallDateTime)
        updok.Parameters("@kksj").Direction = ParameterDirection.Input
        updok.Parameters("@kksj").Value = kksj

        updok.Parameters.Add("@jssj", SqlDbType.SmallDateTime)
        updok.Parameters("@jssj").Direction = ParameterDirection.Input
        updok.Parameters("@jssj").Value = jssj

        If cnt.State = ConnectionState.Closed Then cnt.Open()
        updok.ExecuteNonQuery()
        cnt.Close()
    End Sub
    ''' <summary>
    ''' Deletes an exam that author owns. It checks ownership, removes the key folder named in the
    ''' paper XML, the exam's .xml and .kml files and its dot-prefixed folder, then deletes the
    ''' database entry with dl_exam. Returns True after dl_exam runs, and False when the exam is
    ''' missing or has a different owner.
    ''' </summary>
    Function delexam(ByVal paper_path As String, ByVal cnt As SqlConnection, ByVal author As String, ByVal examid As String, ByVal MapPath As String) As Boolean
        Dim paperdoc As XmlDocument
        Dim kml_file As FileInfo
        Dim xml_file As FileInfo
        Dim sjzz, paperPath, tmsigpath As String
        Dim keysingle As String

        Dim deleread As New SqlCommand

        deleread.Connection = cnt
        deleread.CommandType = CommandType.StoredProcedure


        deleread.Parameters.Clear()
        deleread.CommandText = "dbo.sl_exam_More"
        deleread.Parameters.Add("@examid", SqlDbType.NVarChar, 50)
        deleread.Parameters("@examid").Direction = ParameterDirection.Input
        deleread.Parameters("@examid").Value = examid

        Dim dr As SqlDataReader
        Dim value As String = ""
        If cnt.State = ConnectionState.Closed Then cnt.Open()
        dr = deleread.ExecuteReader
        ' Column 0 is the owner compared with author. Column 1 is optional: a null there throws on
        ' .Value, and the empty Catch turns that into an unset paperPath.
        If dr.Read Then
            value = dr.GetSqlString(0).Value
            Try
                paperPath = dr.GetSqlString(1).Value
            Catch
            End Try
        End If
        dr.Close()
        cnt.Close()
        ' No row, an empty owner or a different owner ends the call here with the default False,
        ' before anything is deleted.
        If value = "" Or value <> author Then
            Exit Function
        End If
        ' Without a stored path, the paper XML sits beside the exam files as paper_path & examid &
        ' .xml; otherwise it is taken from MapPath\exercise.
        If paperPath = "" Or paperPath = Nothing Then
            paperPath = paper_path & examid & ".xml"
        Else
            paperPath = MapPath & "\exercise\" & paperPath & ".xml"

        End If

        paperdoc = New XmlDocument
        paperdoc.XmlResolver = Nothing
        ' Any failure in this block, such as a missing paper file or keypath node, only skips
        ' deleting the key folder; the remaining cleanup still runs.
        Try
            paperdoc.Load(paperPath)
            keysingle = paperdoc.SelectSingleNode("/paper/keypath").InnerText

            paperdoc = Nothing

            Dim keydirs As New DirectoryInfo(paper_path & keysingle)
            ' The empty check keeps paper_path itself from being deleted recursively when keypath
            ' is blank.
            If keysingle <> "" And keydirs.Exists Then keydirs.Delete(True)
        Catch
        End Try


        ' The exam's .xml and .kml files are removed only if they exist, so a partly created exam
        ' can still be deleted.
        sjzz = paper_path & examid
        xml_file = New FileInfo(sjzz & ".xml")
        kml_file = New FileInfo(sjzz & ".kml")
        If xml_file.Exists Then xml_file.Delete()
        If kml_file.Exists Then kml_file.Delete()

        ' The dot-prefixed folder holds the per-student .kml files that randomxml writes and that
        ' chekkey reads when keypath is empty.
        tmsigpath = paper_path & "." & examid
        Dim doc_file As New DirectoryInfo(tmsigpath)
        If doc_file.Exists Then doc_file.Delete(True)

        ' Files are removed before dl_exam runs, so a failing dl_exam leaves the entry without its
        ' files.
        deleread.Parameters.Clear()
        deleread.CommandText = "dbo.dl_exam"
        deleread.Parameters.Add("@examid", SqlDbType.NVarChar, 50)
        deleread.Parameters("@examid").Direction = ParameterDirection.Input
        deleread.Parameters("@examid").Value = examid

        deleread.Parameters.Add("@zz", SqlDbType.NVarChar, 20)
        deleread.Parameters("@zz").Direction = ParameterDirection.Input
        deleread.Parameters("@zz").Value = author

        cnt.Open()
        deleread.ExecuteNonQuery()
        cnt.Close()
        Return True

    End Function

    ''' <summary>
    ''' Loads a paper's structure XML, a paper element whose main child holds themes and questions,
    ''' from the paperstru procedure. Returns Nothing when no row comes back, and closes the
    ''' connection after reading.
    ''' </summary>
    Function paperStru(ByVal cnt As SqlConnection, ByVal paperid As Long) As XmlDocument
        Dim getjg As New SqlCommand
        Dim dr As SqlDataReader
        getjg.Connection = cnt
        getjg.CommandText = "dbo.paperstru"
        getjg.CommandType = CommandType.StoredProcedure
        getjg.Parameters.Add("@sjid", SqlDbType.BigInt)
        getjg.Parameters("@sjid").Direction = ParameterDirection.Input
        getjg.Parameters("@sjid").Value = paperid
        If cnt.State = ConnectionState.Closed Then cnt.Open()

        dr = getjg.ExecuteReader(CommandBehavior.SequentialAccess)
        Dim tmpskill As XmlDocument
        Dim tmpstu As String
        If dr.Read() Then
            tmpstu = dr.GetSqlString(0).Value

            tmpskill = New XmlDocument
            tmpskill.XmlResolver = Nothing
            tmpskill.LoadXml(tmpstu)
            paperStru = tmpskill
        End If
        dr.Close()
        cnt.Close()
    End Function
    ''' <summary>
    ''' Replaces the stored structure with the full serialized document passed in stru. Every caller
    ''' loads the tree, edits it and passes the whole tree back.
    ''' </summary>
    Sub upPaperStru(ByVal cnt As SqlConnection, ByVal paperid As Long, ByVal stru As String)
        Dim getjg As New SqlCommand
        getjg.Connection = cnt
        getjg.CommandText = "dbo.updatesjjg"
        getjg.CommandType = CommandType.StoredProcedure
        getjg.Parameters.Add("@sjid", SqlDbType.BigInt)
        getjg.Parameters("@sjid").Direction = ParameterDirection.Input
        getjg.Parameters("@sjid").Value = paperid
        ' 1073741823 is 2^30 - 1, the largest length SqlClient accepts for an NVarChar parameter,
        ' so the structure text is not cut short.
        getjg.Parameters.Add(New SqlParameter("@sjjg", SqlDbType.NVarChar, 1073741823))
        getjg.Parameters("@sjjg").Value = stru
        If cnt.State = ConnectionState.Closed Then cnt.Open()

        getjg.ExecuteNonQuery()
        cnt.Close()

    End Sub

    ''' <summary>
    ''' Turns a 0-based position into a display label: 0 gives 1. and 9 gives 10. The addition
    ''' widens to Integer, so 255 gives 256. without overflow.
    ''' </summary>
    Function digitalChinese(ByVal figure As Byte) As String
        Return CStr(figure + 1) & "."

    End Function
    ''' <summary>
    ''' Resolves serial against the paper's structure and reports results through the ByRef
    ''' arguments: the class and numbered explation of the deepest theme on the path, and the id and
    ''' point of the deepest question. The function's own return value is not set, so it returns
    ''' Nothing.
    ''' </summary>
    Function themetest(ByVal cnt As SqlConnection, ByVal serial As String, ByVal paperid As Long, ByRef tx As Byte, ByRef themeE As String, ByRef testid As Long, ByRef point As String) As Object
        Dim paperdoc As New XmlDocument
        paperdoc = paperStru(cnt, paperid)
        Dim mydaa As XmlNode
        mydaa = paperdoc.SelectSingleNode("/paper/main")
        selecttest(mydaa, serial, 0, tx, themeE, testid, point)

    End Function
    ''' <summary>
    ''' Recursive step, where i is the position just before the current segment. For 1/4, the first
    ''' call reads 1 from main, finds a theme and sets themeE to 2. followed by its explation and tx
    ''' to its class. The recursive call reads 4 from that theme and sets testid and point. In
    ''' 1/4/0/2 the nested theme overwrites themeE and tx. A missing or empty node stops without
    ''' changing anything.
    ''' </summary>
    Private Sub selecttest(ByVal papertree As XmlNode, ByVal serial As String, ByVal i As Int16, ByRef tx As Byte, ByRef themeE As String, ByRef testid As Long, ByRef point As String)

        If papertree Is Nothing Then
        ElseIf papertree.InnerXml = "" Then
        Else

            Dim tmpnode As XmlNode
            Dim tmpint As Int16
            Dim tmporder As Int16
            Dim tmpstr As String
            Dim judge As Boolean = False

            ' tmpint is the next slash, or one past the end at the last segment; judge marks the
            ' last segment, where recursion stops.
            tmpint = InStr(i + 1, serial, "/")
            If tmpint = 0 Then
                tmpint = Len(serial) + 1
                judge = True
            End If
            tmporder = CShort(Mid(serial, i + 1, tmpint - i - 1))

            tmpnode = papertree.ChildNodes(tmporder)
            tmpstr = tmpnode.Name
            ' Only theme and question nodes set outputs; a node with any other name is still
            ' descended into.
            If tmpstr = "theme" Then
                themeE = CStr(tmporder + 1) & "." & CType(tmpnode, XmlElement).GetAttribute("explation")
                tx = CByte(CType(tmpnode, XmlElement).GetAttribute("class"))
            ElseIf tmpstr = "test" Then
                testid = CLng(CType(tmpnode, XmlElement).GetAttribute("id"))
                point = CType(tmpnode, XmlElement).GetAttribute("point")
            End If
            If judge = False Then
                selecttest(tmpnode, serial, tmpint, tx, themeE, testid, point)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Appends a question element with id stid and the given point text to the theme that serial
    ''' leads to, saves the structure, and rewrites serial to the new question's path. Returns False
    ''' without saving when the target is not a theme or its class differs from testclass.
    ''' </summary>
    Function appendtest(ByVal cnt As SqlConnection, ByRef serial As String, ByVal paperid As Long, ByVal stid As Long, ByVal point As String, ByVal testclass As Byte) As Boolean
        Dim mynewkey As XmlElement
        Dim newkey As Boolean = False
        Dim word, pointer As Int16
        Dim tmpTree As XmlNode
        Dim paperdoc As New XmlDocument
        Dim order As Int16
        paperdoc = paperStru(cnt, paperid)

        Dim tmpele As XmlElement
        tmpele = paperdoc.SelectSingleNode("/paper/main")

        word = 0

        ' Walks every segment but the last, then cuts serial to the prefix ending in its last
        ' slash. Under a theme the last segment is only a sibling position and is ignored, so 1/4
        ' and 1/0 both append to theme 1.
        Do
            pointer = InStr(word + 1, serial, "/")
            If pointer = 0 Then
                pointer = Len(serial) + 1
                order = CShort(Mid(serial, word + 1, pointer - word - 1))
                serial = Left(serial, word)
                Exit Do
            End If
            order = CShort(Mid(serial, word + 1, pointer - word - 1))
            tmpTree = tmpele.ChildNodes(CInt(order))
            tmpele = tmpTree
            word = pointer
        Loop

        ' A single-segment path names a theme directly: 1 leads to main's child 1, and serial
        ' becomes 1/.
        If tmpele.Name = "main" Then
            tmpele = tmpele.ChildNodes(order)
            serial = CStr(order) & "/"
        End If

        ' A path that stops at a question names one of its nested themes: 1/4/0 leads to theme 0
        ' inside question 4, and serial becomes 1/4/0/.
        If tmpele.Name = "test" Then
            tmpele = tmpele.ChildNodes(order)
            serial = serial & CStr(order) & "/"
        End If

        If tmpele.Name = "theme" Then
            Dim tmpstr As String = tmpele.OuterXml
            ' A class mismatch returns False with serial already cut to its prefix, and nothing is
            ' saved.
            If CDbl(tmpele.GetAttribute("class")) <> testclass Then Exit Function
            mynewkey = paperdoc.CreateElement("test")
            mynewkey.SetAttribute("id", CStr(stid))
            mynewkey.SetAttribute("point", point)
            tmpele.AppendChild(mynewkey)
            upPaperStru(cnt, paperid, paperdoc.OuterXml)
            ' The new question is the theme's last child, so its index is the child count minus
            ' one: a theme that already held 3 questions yields 1/3.
            serial = serial & CStr(tmpele.ChildNodes.Count - 1)
            newkey = True

        End If

        Return newkey
    End Function

    ''' <summary>
    ''' Deletes the question at serial only if the node there is a question whose id equals stid.
    ''' Its row is removed with deletest&lt;testclass&gt;, and the rows of questions in its nested
    ''' themes with deletest&lt;nested class&gt;; then the node is removed from the structure.
    ''' Afterwards serial addresses the theme's last remaining question, or is empty when the theme
    ''' became empty and was removed too.
    ''' </summary>
    Sub delTest(ByVal cnt As SqlConnection, ByVal author As String, ByRef serial As String, ByVal paperid As Long, ByVal stid As Long, ByVal testclass As Byte)
        Dim sx As New SqlCommand
        sx.Connection = cnt
        sx.CommandText = "dbo.deletest" & testclass
        sx.CommandType = CommandType.StoredProcedure
        sx.Parameters.Add("@sjid", SqlDbType.BigInt)
        sx.Parameters("@sjid").Direction = ParameterDirection.Input
        sx.Parameters("@sjid").Value = paperid

        sx.Parameters.Add("@stid", SqlDbType.BigInt)
        sx.Parameters("@stid").Direction = ParameterDirection.Input
        sx.Parameters("@stid").Value = stid

        sx.Parameters.Add("@zz", SqlDbType.NVarChar, 20)
        sx.Parameters("@zz").Direction = ParameterDirection.Input
        sx.Parameters("@zz").Value = author

        Dim tmpele, tmpdaa As XmlElement
        Dim word, pointer As Int16
        Dim tmprebTree As XmlNode
        Dim paperdoc As New XmlDocument
        Dim order As Int16
        Dim reborder As Int16
        paperdoc = paperStru(cnt, paperid)
        tmpele = paperdoc.SelectSingleNode("/paper/main")
        word = 0
        ' Unlike appendtest, this walk also descends on the last segment, so tmpele is the
        ' addressed node itself and word still ends just after the last slash.
        Do
            pointer = InStr(word + 1, serial, "/")

            If pointer = 0 Then
                pointer = Len(serial) + 1
                order = CShort(Mid(serial, word + 1, pointer - word - 1))
                tmpdaa = tmpele.ChildNodes(CInt(order))
                tmpele = tmpdaa
                Exit Do
            End If

            order = CShort(Mid(serial, word + 1, pointer - word - 1))
            tmpdaa = tmpele.ChildNodes(CInt(order))
            tmpele = tmpdaa
            word = pointer
        Loop

        Dim questypes As Byte
        If tmpele.Name = "test" Then
            ' A node that is not a question, or whose id differs, ends the call with nothing
            ' deleted, so a path that no longer points at that question changes nothing.
            If CDbl(tmpele.GetAttribute("id")) <> stid Then Exit Sub

            If cnt.State = ConnectionState.Closed Then cnt.Open()
            sx.ExecuteNonQuery()
            cnt.Close()

            Dim subEle As XmlElement
            Dim tmpstr As String
            ' Only questions that contain themes have children here. For each nested theme the
            ' procedure name switches to that theme's class, and the same command runs again with
            ' only @stid changed.
            For Each subEle In tmpele
                questypes = CByte(subEle.GetAttribute("class"))
                For Each tmpdaa In subEle
                    sx.CommandText = "dbo.deletest" & questypes
                    tmpstr = tmpdaa.GetAttribute("id")
                    sx.Parameters("@stid").Value = tmpstr
                    cnt.Open()
                    sx.ExecuteNonQuery()
                    cnt.Close()
                Next
            Next

            tmprebTree = tmpele.ParentNode
            tmprebTree.RemoveChild(tmpele)
            ' Example: theme 1 held five questions and 1/4 is removed; four remain, so serial
            ' becomes 1/3. When none remain, the theme is removed from its own parent and serial
            ' becomes empty.
            reborder = CShort(tmprebTree.ChildNodes.Count)
            If reborder = 0 Then
                tmprebTree.ParentNode.RemoveChild(tmprebTree)
                serial = ""
            Else
                serial = Left(serial, word) & CStr(reborder - 1)
            End If
            upPaperStru(cnt, paperid, paperdoc.OuterXml)

        End If
    End Sub
    ''' <summary>
    ''' Removes a theme from the structure, saves, and then deletes the rows of its questions
    ''' through deleachtest using the detached node. The path may name the theme itself (1, or 1/4/0
    ''' for a nested theme) or a question inside it (1/4 removes theme 1).
    ''' </summary>
    Sub delTheme(ByVal cnt As SqlConnection, ByVal author As String, ByVal serial As String, ByVal paperid As Long)
        Dim tmpele As XmlElement
        Dim word, pointer As Int16
        Dim tmpTree As XmlNode
        Dim paperdoc As New XmlDocument
        Dim order As Int16
        paperdoc = paperStru(cnt, paperid)
        tmpele = paperdoc.SelectSingleNode("/paper/main")
        word = 0

        ' Descends all segments but the last. The last is used only when the walk ends at main or
        ' at a question, where it selects the theme child.
        Do
            pointer = InStr(word + 1, serial, "/")
            If pointer = 0 Then Exit Do

            order = CShort(Mid(serial, word + 1, pointer - word - 1))
            tmpTree = tmpele.ChildNodes(CInt(order))
            tmpele = tmpTree
            word = pointer
        Loop

        If tmpele.Name = "main" Or tmpele.Name = "test" Then
            pointer = Len(serial) + 1
            order = CShort(Mid(serial, word + 1, pointer - word - 1))
            tmpele = tmpele.ChildNodes(order)

        End If

        ' If the selected node is a question, nothing is removed.
        If tmpele.Name = "test" Then
            Exit Sub
        End If

        tmpTree = tmpele.ParentNode
        tmpTree.RemoveChild(tmpele)
        ' The structure is saved before the database rows are deleted. The removed node keeps its
        ' children after RemoveChild, so deleachtest can still read them.
        upPaperStru(cnt, paperid, paperdoc.OuterXml)
        deleachtest(cnt, author, tmpele, paperid)


    End Sub

    ''' <summary>
    ''' For a theme node, deletes the row of each question child with deletest&lt;class&gt;, using
    ''' the theme's class. Non-question children are passed back in recursively. A node that is not
    ''' a theme does nothing.
    ''' </summary>
    Sub deleachtest(ByVal cnt As SqlConnection, ByVal author As String, ByVal papertree As XmlNode, ByVal paperid As Long)
        If papertree.Name = "theme" Then
            Dim sx As New SqlCommand
            sx.Connection = cnt
            sx.Parameters.Add("@sjid", SqlDbType.BigInt)
            sx.Parameters("@sjid").Direction = ParameterDirection.Input
            sx.Parameters("@sjid").Value = paperid

            sx.Parameters.Add("@zz", SqlDbType.NVarChar, 20)
            sx.Parameters("@zz").Direction = ParameterDirection.Input
            sx.Parameters("@zz").Value = author

            sx.Parameters.Add("@stid", SqlDbType.BigInt)
            sx.Parameters("@stid").Direction = ParameterDirection.Input

            sx.CommandType = CommandType.StoredProcedure
            Dim tmpele As XmlElement
            tmpele = papertree
            Dim questypes As Byte = CByte(tmpele.GetAttribute("class"))
            sx.CommandText = "dbo.deletest" & questypes

            Dim tmpnode As XmlNode
            Dim tmpTest As XmlElement

            ' One command serves the whole theme; only @stid changes from question to question.
            For Each tmpnode In papertree

                If tmpnode.Name = "test" Then
                    tmpTest = tmpnode
                    sx.Parameters("@stid").Value = tmpTest.GetAttribute("id")
                    If cnt.State = ConnectionState.Closed Then cnt.Open()

                    sx.ExecuteNonQuery()
                    cnt.Close()
                Else
                    deleachtest(cnt, author, tmpnode, paperid)
                End If

            Next
        End If
    End Sub
    ''' <summary>
    ''' Builds the path to the deepest last node that still has content, one /index per level, and
    ''' sets tx to the class of the last theme passed through. If main's last theme is index 2 and
    ''' its last question is an empty element, the result is /2. If that question is index 4 and
    ''' holds a nested theme at index 1, the result is /2/4/1. Returns Nothing for a missing or
    ''' empty node, and the result starts with a slash.
    ''' </summary>
    Function lasttest(ByVal papertree As XmlNode, ByRef tx As Byte) As String
        Dim fllow As Boolean = True
        Dim tmpstr As String
        If papertree Is Nothing Then
        ElseIf papertree.InnerXml = "" Then

        Else
            Dim tmpnode As XmlNode
            Dim tmpele As XmlElement

            ' tx is overwritten at every theme on the way down, so it ends as the deepest theme's
            ' class.
            If papertree.Name = "theme" Then
                tmpele = papertree
                tx = CByte(tmpele.GetAttribute("class"))
            End If

            If papertree.HasChildNodes = fllow Then
                Dim ii As Byte
                Dim jj As Int16
                ii = CByte(papertree.ChildNodes.Count)
                jj = 0
                ' Only the last child is examined. An empty last child ends the path at the
                ' current level even when earlier siblings have content.
                tmpnode = papertree.ChildNodes.Item(ii - 1)
                If tmpnode.InnerXml <> "" Then
                    tmpstr = "/" & CStr(ii - 1) & lasttest(tmpnode, tx)
                    jj += 1
                End If

            End If
        End If
        Return tmpstr
    End Function
    ''' <summary>
    ''' Changes point values in the theme that serial's parent path leads to. With all set, every
    ''' question in the theme changes; otherwise only the question at the last segment does. The
    ''' structure is saved only when that parent is a theme.
    ''' </summary>
    Sub updatepoint(ByVal cnt As SqlConnection, ByRef serial As String, ByVal paperid As Long, ByVal fz As String, ByVal all As Boolean)
        Dim tmpele, subele As XmlElement
        Dim word, pointer As Int16
        Dim tmpOrder As Int16
        Dim tmpstr As String
        Dim testd As Long

        Dim paperdoc As New XmlDocument
        paperdoc = paperStru(cnt, paperid)
        tmpele = paperdoc.SelectSingleNode("/paper/main")
        word = 0
        ' Descends all segments but the last, and tmpOrder keeps the last one, so 1/3 stops at
        ' theme 1 with tmpOrder 3.
        Do
            pointer = InStr(word + 1, serial, "/")
            If pointer = 0 Then
                pointer = Len(serial) + 1
                tmpOrder = CShort(Mid(serial, word + 1, pointer - word - 1))
                Exit Do
            End If
            tmpOrder = CShort(Mid(serial, word + 1, pointer - word - 1))
            subele = tmpele.ChildNodes(tmpOrder)
            tmpele = subele
            word = pointer
        Loop

        If tmpele.Name = "theme" Then
            Dim tmpdouble As Byte = CByte(tmpele.GetAttribute("class"))

            ' With all set, the last segment is ignored and every question child of the theme is
            ' changed.
            If all Then
                For Each subele In tmpele.ChildNodes
                    testd = CLng(subele.GetAttribute("id"))
                    If Not subele.Name = "test" Then
                        Continue For
                    Else
                        ' Class 2 points are comma lists with one value per blank, and every
                        ' number in the list is replaced. 2,1.5,2 with fz 3 becomes 3,3,3. The
                        ' first alternative of the pattern takes numbers with a decimal point
                        ' before plain digit runs are tried.
                        If tmpdouble = 2 Then
                            tmpstr = subele.GetAttribute("point")
                            tmpstr = System.Text.RegularExpressions.Regex.Replace(tmpstr, "([0-9]*\.[0-9]*)|[0-9]+", fz.ToString())
                            subele.SetAttribute("point", tmpstr)
                        Else
                            subele.SetAttribute("point", fz)
                        End If
                    End If
                Next
            Else
                ' Here fz replaces the attribute as a whole, without the per-number rewrite used
                ' for class 2 above.
                subele = tmpele.ChildNodes(tmpOrder)
                If subele.Name = "test" Then
                    subele.SetAttribute("point", fz)
                End If
            End If

            ' Saved only inside the theme branch; a path whose parent is not a theme changes
            ' nothing.
            upPaperStru(cnt, paperid, paperdoc.OuterXml)
        End If
    End Sub
#End Region

    Function examauthor(ByVal sqlcnt As SqlConnection, ByVal examid As String) As String
        Dim tmm As New SqlCommand
        tmm.CommandType = CommandType.StoredProcedure
        tmm.Connection = sqlcnt
        tmm.CommandText = "dbo.examauthor"
        tmm.Parameters.Add("@examid", SqlDbType.NVarChar, 50)
        tmm.Parameters.Add("@author", SqlDbType.NVarChar, 20)
        tmm.Parameters("@author").Direction = ParameterDirection.Output
        tmm.Parameters("@examid").Value = examid
        sqlcnt.Open()
        tmm.ExecuteNonQuery()
        sqlcnt.Close()
        Return CStr(tmm.Parameters("@author").Value)
    End Function

    ''' <summary>
    ''' Rescores every student that sl_chengji_ksid lists for the exam. keypath is read from the
    ''' paper XML, and each student's key file, paperPath &amp; keypath\student.xml, is loaded and
    ''' passed to chekkey, which stores the new total and writes the file back. Students without a
    ''' readable key file are skipped. A missing paper file ends the run before anyone is scored.
    ''' chekkey's result and total are not used.
    ''' </summary>
    Sub chekzero(ByVal paperPath As String, ByVal sqlcnt As SqlConnection, ByVal examid As String)
        Dim i, stucount As Int16
        Dim dr As SqlDataReader
        Dim tmm As New SqlCommand
        tmm.CommandType = CommandType.StoredProcedure
        tmm.Connection = sqlcnt
        tmm.Parameters.Clear()
        tmm.CommandText = "dbo.sl_chengji_ksid"
        tmm.Parameters.Add("@examid", SqlDbType.NVarChar, 50)
        tmm.Parameters("@examid").Value = examid
        Dim students As New ArrayList
        If sqlcnt.State = ConnectionState.Closed Then sqlcnt.Open()
        dr = tmm.ExecuteReader()
        Dim student As String
        Do While dr.Read
            student = dr.GetSqlString(0).Value
            students.Add(student)
        Loop
        dr.Close()
        sqlcnt.Close()
        stucount = CShort(students.Count - 1)

        Dim paperdoc As XmlDocument
        Dim keypath As String
        Dim keydoc As XmlDocument
        Dim totalpoint As Single
        ' With no students, stucount is -1 and the paper file is never opened.
        If stucount >= 0 Then
            paperdoc = New XmlDocument
            paperdoc.XmlResolver = Nothing
            Try
                paperdoc.Load(paperPath & examid & ".xml")
            Catch ex As IOException
                Exit Sub
            End Try
            ' The same keypath goes to chekkey, so an empty value there makes chekkey read
            ' per-student .kml files instead of the shared one.
            keypath = paperdoc.SelectSingleNode("/paper/keypath").InnerText
            paperdoc = Nothing
            ' One XmlDocument is reused: each Load replaces the previous student's content, and
            ' chekkey edits and saves that same instance.
            keydoc = New XmlDocument
            keydoc.XmlResolver = Nothing
            For i = 0 To stucount
                student = CStr(students(i))
                Try
                    keydoc.Load(paperPath & keypath & "\" & student & ".xml")
                Catch ex As IOException
                    Continue For
                End Try
                chekkey(paperPath, examid, student, totalpoint, sqlcnt, keydoc, keypath)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Builds a random paper in memory. For each index of mode it adds a theme whose class is
    ''' mode(i), holding the questions that sl_t&lt;mode&gt;_Ran returns for kcid, mink(i), maxk(i),
    ''' total(i) and nandu(i), each worth source(i). The arrays are read in parallel by the same
    ''' index. Every question also gets a grading group inside a detached GradeRule element; that
    ''' element's markup is stored as text in extra, and the point sum in total.
    ''' </summary>
    Function randomPaper(ByVal sqlcnt As SqlConnection, ByVal kcid As Long, ByVal mode As String(), ByVal nandu As String(), ByVal mink As Byte(), ByVal maxk As Byte(), ByVal total As Byte(), ByVal source As Single()) As XmlDocument
        Dim tmm As New SqlCommand
        tmm.CommandType = CommandType.StoredProcedure
        tmm.Connection = sqlcnt

        Dim gzdom As New XmlDocument
        ' The paper starts from a fixed template with a stylesheet processing instruction and kcid
        ' as subject; themes are appended under main.
        gzdom.LoadXml("<?xml version='1.0' encoding='GB2312' ?><?xml-stylesheet type='text/xsl' href='/examroot/css/r4.xsl'?><paper><title>随机测试</title><subject>" & kcid & "</subject><main></main></paper>")
        Dim kmxls As XmlElement
        ' kmxls is created by the same document but never attached to it. It only collects grading
        ' groups until its OuterXml is copied into extra at the end.
        kmxls = gzdom.CreateElement("GradeRule")
        Dim sourcetotal As Single = 0
        Dim yuandiv As XmlNode
        yuandiv = gzdom.SelectSingleNode("/paper/main")

        Dim ranbi, perele As XmlElement
        Dim Arrcnt As Byte

        Dim tmsig, describe As XmlElement
        Dim nrEle, aEle, bEle, cEle, dEle, eEle, fEle As XmlElement
        Dim ksid As Long
        Dim thmkey As String
        Dim youbiao, zbiao, xia, jilin, xxsx, mminz, minz, kongjsbz As Int16
        Dim gzqbzc, gzzhinei, gzzhnei, gzishz, gzzddy, gal, timugal, daanpan As String
        Dim kmggs, tff, ggzz, zengjsj, timubiao As XmlNode
        Dim zhgd, gzishzfy, zengmm, tiekeysld, The_test_points, tongPtg, tdgtg, tm1 As XmlElement
        Dim http As System.Web.HttpUtility
        Dim zhuangying As XmlElement

        For Arrcnt = 0 To mode.Length - 1

            ' A theme is created for every mode entry even when the query returns no rows, so a
            ' theme can end up empty.
            ranbi = gzdom.CreateElement("theme")
            Dim itemTX As String = mode(Arrcnt)
            Select Case itemTX
                Case "0"
                    ranbi.SetAttribute("class", "0")
                    ranbi.SetAttribute("explation", "单项选择题")

                    ' Column layout for classes 0 and 1: 0 stem, 1 and 2 options A and B, 3 to 6
                    ' the optional options C to F, 7 the answer key, 8 the id.
                    tmm.CommandText = "dbo.sl_t0_Ran"

                    tmm.Parameters.Clear()
                    tmm.Parameters.Add("@mink", SqlDbType.SmallInt)
                    tmm.Parameters.Add("@maxk", SqlDbType.SmallInt)
                    tmm.Parameters.Add("@count", SqlDbType.Int)
                    tmm.Parameters.Add("@difficulty", SqlDbType.VarChar, 2)
                    tmm.Parameters.Add("@kcid", SqlDbType.BigInt)
                    tmm.Parameters("@mink").Value = mink(Arrcnt)
                    tmm.Parameters("@maxk").Value = maxk(Arrcnt)
                    tmm.Parameters("@count").Value = total(Arrcnt)
                    tmm.Parameters("@difficulty").Value = nandu(Arrcnt)
                    tmm.Parameters("@kcid").Value = kcid

                    ' Opened without a state check for every mode and closed after its reader, so
                    ' the connection must be closed on entry.
                    sqlcnt.Open()

                    Dim dat As SqlDataReader = tmm.ExecuteReader

                    Do While dat.Read
                        ksid = dat.GetSqlInt64(8).Value
                        tmsig = gzdom.CreateElement("test")

                        tmsig.SetAttribute("id", ksid)
                        tmsig.SetAttribute("point", source(Arrcnt))
                        describe = gzdom.CreateElement("describe")
                        nrEle = gzdom.CreateElement("content")
                        nrEle.InnerText = dat.GetSqlString(0).Value
                        describe.AppendChild(nrEle)
                        nrEle = Nothing
                        aEle = gzdom.CreateElement("contenta")
                        aEle.InnerText = dat.GetSqlString(1).Value
                        describe.AppendChild(aEle)
                        aEle = Nothing
                        bEle = gzdom.CreateElement("contentb")
                        bEle.InnerText = dat.GetSqlString(2).Value
                        describe.AppendChild(bEle)
                        bEle = Nothing
                        cEle = gzdom.CreateElement("contentc")
                        ' A null optional option makes .Value throw SqlNullValueException. The
                        ' empty Catch keeps the element but leaves it without text, so every class
                        ' 0 and 1 question has all six option elements.
                        Try
                            cEle.InnerText = dat.GetSqlString(3).Value
                        Catch
                        End Try
                        describe.AppendChild(cEle)
                        cEle = Nothing
                        dEle = gzdom.CreateElement("contentd")
                        Try
                            dEle.InnerText = dat.GetSqlString(4).Value
                        Catch
                        End Try
                        describe.AppendChild(dEle)
                        dEle = Nothing
                        eEle = gzdom.CreateElement("contente")
                        Try
                            eEle.InnerText = dat.GetSqlString(5).Value
                        Catch
                        End Try
                        describe.AppendChild(eEle)
                        eEle = Nothing

                        fEle = gzdom.CreateElement("contentf")
                        Try
                            fEle.InnerText = dat.GetSqlString(6).Value
                        Catch
                        End Try
                        describe.AppendChild(fEle)
                        fEle = Nothing
                        tmsig.AppendChild(describe)
                        describe = Nothing
                        ranbi.AppendChild(tmsig)
                        tmsig = Nothing
                        Dim dec3 As New writefile()
                        ' The key from column 7 is passed through writefile.encodUtf, and chekkey
                        ' later compares student answers with this Key text exactly as stored.
                        Dim keyfile As String = dec3.encodUtf(dat.GetSqlString(7).Value)
                        Dim rule3 As XmlElement = gzdom.CreateElement("Rules")
                        Dim order As XmlElement = gzdom.CreateElement("TestQuestions")
                        Dim serial, key As XmlElement
                        serial = gzdom.CreateElement("QuestionSerial")
                        key = gzdom.CreateElement("Key")
                        ' Serial a plus id marks class 0, and readtest finds the group by exactly
                        ' this text.
                        serial.InnerText = "a" & ksid
                        key.InnerText = keyfile
                        key.SetAttribute("Point", source(Arrcnt))
                        Dim test As XmlElement = gzdom.CreateElement("TestQuestion")
                        test.AppendChild(serial)
                        test.AppendChild(key)
                        ' Every group gets a Rules element, empty outside class 2, so all
                        ' TestQuestions share one shape for chekkey.
                        order.AppendChild(rule3)
                        order.AppendChild(test)
                        kmxls.AppendChild(order)

                        order = Nothing
                        ' Each class 0, 1, 3, 4 and 5 question adds source(i) to the total once.
                        sourcetotal = sourcetotal + source(Arrcnt)
                    Loop
                    dat.Close()
                    sqlcnt.Close()
                Case "1"


                    ranbi.SetAttribute("class", "1")
                    ranbi.SetAttribute("explation", "多项选择题")
                    tmm.CommandText = "dbo.sl_t1_Ran"
                    tmm.Parameters.Clear()

                    tmm.Parameters.Add("@mink", SqlDbType.SmallInt)
                    tmm.Parameters.Add("@maxk", SqlDbType.SmallInt)
                    tmm.Parameters.Add("@count", SqlDbType.Int)
                    tmm.Parameters.Add("@difficulty", SqlDbType.VarChar, 2)
                    tmm.Parameters.Add("@kcid", SqlDbType.BigInt)

                    tmm.Parameters("@mink").Value = mink(Arrcnt)
                    tmm.Parameters("@maxk").Value = maxk(Arrcnt)
                    tmm.Parameters("@count").Value = total(Arrcnt)
                    tmm.Parameters("@difficulty").Value = nandu(Arrcnt)
                    tmm.Parameters("@kcid").Value = kcid

                    sqlcnt.Open()

                    Dim dat As SqlDataReader = tmm.ExecuteReader

                    Do While dat.Read
                        ksid = dat.GetSqlInt64(8).Value

                        tmsig = gzdom.CreateElement("test")

                        tmsig.SetAttribute("id", ksid)
                        tmsig.SetAttribute("point", source(Arrcnt))
                        describe = gzdom.CreateElement("describe")
                        nrEle = gzdom.CreateElement("content")
                        nrEle.InnerText = dat.GetSqlString(0).Value
                        describe.AppendChild(nrEle)
                        nrEle = Nothing
                        aEle = gzdom.CreateElement("contenta")
                        aEle.InnerText = dat.GetSqlString(1).Value
                        describe.AppendChild(aEle)
                        aEle = Nothing
                        bEle = gzdom.CreateElement("contentb")
                        bEle.InnerText = dat.GetSqlString(2).Value
                        describe.AppendChild(bEle)
                        bEle = Nothing
                        cEle = gzdom.CreateElement("contentc")
                        Try
                            cEle.InnerText = dat.GetSqlString(3).Value
                        Catch
                        End Try
                        describe.AppendChild(cEle)
                        cEle = Nothing
                        dEle = gzdom.CreateElement("contentd")
                        Try
                            dEle.InnerText = dat.GetSqlString(4).Value
                        Catch
                        End Try
                        describe.AppendChild(dEle)
                        dEle = Nothing
                        eEle = gzdom.CreateElement("contente")
                        Try
                            eEle.InnerText = dat.GetSqlString(5).Value
                        Catch
                        End Try
                        describe.AppendChild(eEle)
                        eEle = Nothing

                        fEle = gzdom.CreateElement("contentf")
                        Try
                            fEle.InnerText = dat.GetSqlString(6).Value
                        Catch
                        End Try
                        describe.AppendChild(fEle)
                        fEle = Nothing
                        tmsig.AppendChild(describe)
                        describe = Nothing
                        ranbi.AppendChild(tmsig)
                        tmsig = Nothing

                        Dim dec1 As New writefile()
                        Dim keyfile As String = dec1.encodUtf(dat.GetSqlString(7).Value)

                        Dim rule1 As XmlElement = gzdom.CreateElement("Rules")


                        Dim order As XmlElement = gzdom.CreateElement("TestQuestions")

                        Dim serial, key As XmlElement
                        serial = gzdom.CreateElement("QuestionSerial")

                        key = gzdom.CreateElement("Key")


                        ' Class 1 groups use the b prefix.
                        serial.InnerText = "b" & ksid

                        key.InnerText = keyfile
                        key.SetAttribute("Point", source(Arrcnt))

                        Dim test As XmlElement = gzdom.CreateElement("TestQuestion")

                        test.AppendChild(serial)

                        test.AppendChild(key)

                        order.AppendChild(rule1)
                        order.AppendChild(test)
                        kmxls.AppendChild(order)

                        order = Nothing
                        sourcetotal = sourcetotal + source(Arrcnt)
                    Loop
                    dat.Close()
                    sqlcnt.Close()

                Case "2"

                    ranbi.SetAttribute("class", "2")
                    ranbi.SetAttribute("explation", "填空题")
                    Dim rletw As New writefile()
                    tmm.CommandText = "dbo.sl_t2_Ran"
                    tmm.Parameters.Clear()

                    tmm.Parameters.Add("@mink", SqlDbType.SmallInt)
                    tmm.Parameters.Add("@maxk", SqlDbType.SmallInt)
                    tmm.Parameters.Add("@count", SqlDbType.Int)
                    tmm.Parameters.Add("@difficulty", SqlDbType.VarChar, 2)
                    tmm.Parameters.Add("@kcid", SqlDbType.BigInt)


                    tmm.Parameters("@mink").Value = mink(Arrcnt)
                    tmm.Parameters("@maxk").Value = maxk(Arrcnt)
                    tmm.Parameters("@count").Value = total(Arrcnt)
                    tmm.Parameters("@difficulty").Value = nandu(Arrcnt)
                    tmm.Parameters("@kcid").Value = kcid

                    sqlcnt.Open()

                    Dim dat As SqlDataReader = tmm.ExecuteReader

                    Do While dat.Read
                        ' Class 2 columns: 0 the stem with answers in parentheses, 1 the compact
                        ' rule text, 2 the id.
                        ksid = dat.GetSqlInt64(2).Value
                        ' A null rule column throws SqlNullValueException on .Value and is treated
                        ' as no rules.
                        Try
                            thmkey = dat.GetSqlString(1).Value
                        Catch ex As System.Data.SqlTypes.SqlNullValueException
                            thmkey = ""
                        End Try

                        youbiao = 1
                        kmggs = gzdom.CreateElement("Rules")

                        ' Parses the compact rule text into Rule elements. Segments end at #, so
                        ' text after the last # is ignored. In each segment, the blank numbers
                        ' before & become Object elements named c<id>_<n>, and the character after
                        ' & becomes RuleNo. The rest is URL-decoded and split into Append
                        ' elements. Example: id 57 with 1,3&2# gives Objects c57_1 and c57_3 with
                        ' RuleNo 2.
                        Do
                            zbiao = InStr(youbiao, thmkey, "#")

                            If zbiao = 0 Then Exit Do
                            gzqbzc = Mid(thmkey, youbiao, zbiao - youbiao)
                            youbiao = zbiao + 1

                            xia = InStr(1, gzqbzc, "&")
                            gzzhinei = Mid(gzqbzc, 1, xia - 1)
                            jilin = 1
                            xxsx = Len(gzzhinei)
                            tff = gzdom.CreateElement("Apply")
                            ' Splits the blank list at commas. For 1,3 the first pass takes 1,
                            ' jilin moves past the comma to 3, and the loop ends once jilin passes
                            ' the end.
                            Do
                                mminz = InStr(jilin, gzzhinei, ",")
                                If mminz = 0 Then mminz = xxsx + 1
                                gzzhnei = Mid(gzzhinei, jilin, mminz - jilin)
                                zhgd = gzdom.CreateElement("Object")
                                zhgd.InnerText = "c" & ksid & "_" & gzzhnei
                                tff.AppendChild(zhgd)
                                zhgd = Nothing
                                jilin = mminz + 1
                                If jilin > xxsx Then Exit Do
                            Loop

                            ' RuleNo is taken as the single character after &, so a two-digit rule
                            ' number keeps only its first digit.
                            gzishz = Mid(gzqbzc, xia + 1, 1)
                            gzishzfy = gzdom.CreateElement("RuleNo")
                            gzishzfy.InnerText = gzishz


                            http = New System.Web.HttpUtility

                            ' Mid from xia + 3 skips the rule digit and the @ that follows it.
                            ' Without an @ the start lies past the end of the segment, and the
                            ' list is empty.
                            gzzddy = System.Web.HttpUtility.UrlDecode(Mid(gzqbzc, xia + 3), System.Text.Encoding.GetEncoding("gb2312"))
                            zengjsj = gzdom.CreateElement("Appends")

                            jilin = 1
                            xxsx = Len(gzzddy)
                            ' Each line of the decoded list becomes one Append passed through
                            ' encodUtf. jilin skips the two characters of CR LF, and empty lines
                            ' are dropped.
                            Do
                                minz = InStr(jilin, gzzddy, ControlChars.CrLf)
                                If minz = 0 Then minz = xxsx + 1

                                gzzhnei = Mid(gzzddy, jilin, minz - jilin)
                                If gzzhnei <> "" Then
                                    zengmm = gzdom.CreateElement("Append")
                                    zengmm.InnerText = rletw.encodUtf(gzzhnei)
                                    zengjsj.AppendChild(zengmm)
                                    zengmm = Nothing
                                End If
                                jilin = minz + 2
                                If jilin > xxsx Then Exit Do

                            Loop

                            ggzz = gzdom.CreateElement("Rule")
                            ggzz.AppendChild(tff)
                            tff = Nothing
                            ggzz.AppendChild(gzishzfy)
                            gzishzfy = Nothing
                            ggzz.AppendChild(zengjsj)
                            zengjsj = Nothing

                            kmggs.AppendChild(ggzz)
                            ggzz = Nothing
                        Loop

                        timubiao = gzdom.CreateElement("TestQuestions")
                        timubiao.AppendChild(kmggs)
                        kmggs = Nothing

                        ' Scans the stem for (answer) pairs from left to right. Each pair becomes
                        ' a TestQuestion c<id>_<k> with the answer as Key, where k counts from 1.
                        ' Only the first pair becomes an editable input and carries source(i),
                        ' which is also added to the total. Later pairs become read-only inputs
                        ' showing their answer, with Point 0. Example: id 9 with stem A (x) B (y)
                        ' gives c9_1 as an input worth source and c9_2 shown as y, worth 0.
                        gal = dat.GetSqlString(0).Value
                        jilin = InStr(1, gal, "(")
                        kongjsbz = 0
                        tiekeysld = gzdom.CreateElement("QuestionSerial")
                        The_test_points = gzdom.CreateElement("Key")
                        Dim mygb As Boolean = True
                        Do While jilin <> 0

                            zbiao = InStr(jilin + 1, gal, ")")
                            ' A ( with no later ), or an empty (), ends the whole function with
                            ' Nothing after closing the reader and the connection.
                            If zbiao = 0 Then dat.Close() : sqlcnt.Close() : Exit Function

                            timugal = Mid(gal, jilin + 1, zbiao - jilin - 1)
                            If timugal = "" Then dat.Close() : sqlcnt.Close() : Exit Function

                            kongjsbz += 1

                            daanpan = ksid & "_" & kongjsbz
                            tiekeysld.InnerText = "c" & daanpan
                            The_test_points.InnerText = rletw.encodUtf(timugal)
                            ' A new QuestionSerial is created after each pair because the previous
                            ' one now belongs to the appended TestQuestion. The Key reference is
                            ' kept until its Point is set below.
                            Dim order As XmlElement = gzdom.CreateElement("TestQuestion")
                            order.AppendChild(tiekeysld)
                            order.AppendChild(The_test_points)

                            timubiao.AppendChild(order)
                            tiekeysld = gzdom.CreateElement("QuestionSerial")

                            If mygb = False Then
                                Dim suki, notsuki As String
                                suki = gal
                                notsuki = "(" & timugal & ")"
                                gal = Replace(suki, notsuki, "<input readonly name='c" & daanpan & "' class='sjtk' type='text' value=" & timugal & " />", 1, 1)
                                The_test_points.SetAttribute("Point", 0)
                            Else
                                gal = Replace(gal, "(" & timugal & ")", "<input name='c" & daanpan & "' class='sjtk' type='text' />", 1, 1)
                                The_test_points.SetAttribute("Point", source(Arrcnt))
                                sourcetotal = sourcetotal + source(Arrcnt)
                            End If
                            The_test_points = gzdom.CreateElement("Key")
                            mygb = False
                            ' Searching again from the same position works because the replaced
                            ' pair no longer contains a ( at that spot.
                            jilin = InStr(jilin, gal, "(")
                        Loop
                        tongPtg = gzdom.CreateElement("describe")
                        tdgtg = gzdom.CreateElement("content")
                        tdgtg.InnerText = gal
                        tongPtg.AppendChild(tdgtg)
                        tdgtg = Nothing

                        tm1 = gzdom.CreateElement("test")
                        tm1.SetAttribute("id", ksid)
                        ' The question's own point is source(i), however many blanks it has.
                        tm1.SetAttribute("point", source(Arrcnt))
                        tm1.AppendChild(tongPtg)
                        tongPtg = Nothing
                        ranbi.AppendChild(tm1)
                        tm1 = Nothing

                        kmxls.AppendChild(timubiao)
                        timubiao = Nothing
                    Loop

                    dat.Close()
                    sqlcnt.Close()

                Case "3"
                    ranbi.SetAttribute("class", "3")
                    ranbi.SetAttribute("explation", "判断题")
                    tmm.CommandText = "dbo.sl_t3_Ran"
                    tmm.Parameters.Clear()

                    tmm.Parameters.Add("@mink", SqlDbType.SmallInt)
                    tmm.Parameters.Add("@maxk", SqlDbType.SmallInt)
                    tmm.Parameters.Add("@count", SqlDbType.Int)
                    tmm.Parameters.Add("@difficulty", SqlDbType.VarChar, 2)
                    tmm.Parameters.Add("@kcid", SqlDbType.BigInt)

                    tmm.Parameters("@mink").Value = mink(Arrcnt)
                    tmm.Parameters("@maxk").Value = maxk(Arrcnt)
                    tmm.Parameters("@count").Value = total(Arrcnt)
                    tmm.Parameters("@difficulty").Value = nandu(Arrcnt)
                    tmm.Parameters("@kcid").Value = kcid


                    sqlcnt.Open()

                    Dim dat As SqlDataReader = tmm.ExecuteReader()

                    Do While dat.Read
                        ' Class 3 columns: 0 stem, 1 the boolean key, 2 the id. The key is passed
                        ' to encodUtf, and the group uses the d prefix.
                        ksid = dat.GetSqlInt64(2).Value
                        tm1 = gzdom.CreateElement("test")
                        tm1.SetAttribute("id", CStr(ksid))
                        tm1.SetAttribute("point", source(Arrcnt))
                        The_test_points = gzdom.CreateElement("describe")
                        tiekeysld = gzdom.CreateElement("content")
                        tiekeysld.InnerText = dat.GetSqlString(0).Value
                        The_test_points.AppendChild(tiekeysld)


                        tiekeysld = Nothing
                        tm1.AppendChild(The_test_points)
                        The_test_points = Nothing
                        ranbi.AppendChild(tm1)
                        tm1 = Nothing
                        Dim dec As New writefile()
                        Dim keyfile As String = dec.encodUtf(dat.GetSqlBoolean(1).Value)
                        timubiao = gzdom.CreateElement("TestQuestions")
                        kmggs = gzdom.CreateElement("Rules")
                        tiekeysld = gzdom.CreateElement("QuestionSerial")
                        The_test_points = gzdom.CreateElement("Key")
                        tiekeysld.InnerText = "d" & ksid
                        The_test_points.InnerText = keyfile
                        The_test_points.SetAttribute("Point", source(Arrcnt))
                        tongPtg = gzdom.CreateElement("TestQuestion")
                        tongPtg.AppendChild(tiekeysld)
                        tongPtg.AppendChild(The_test_points)
                        timubiao.AppendChild(kmggs)
                        timubiao.AppendChild(tongPtg)
                        kmxls.AppendChild(timubiao)
                        timubiao = Nothing
                        sourcetotal = sourcetotal + source(Arrcnt)
                    Loop
                    dat.Close()
                    sqlcnt.Close()

                Case "4"
                    ranbi.SetAttribute("class", "4")
                    ranbi.SetAttribute("explation", "问答题")
                    tmm.CommandText = "dbo.sl_t4_Ran"
                    tmm.Parameters.Clear()

                    tmm.Parameters.Add("@mink", SqlDbType.SmallInt)
                    tmm.Parameters.Add("@maxk", SqlDbType.SmallInt)
                    tmm.Parameters.Add("@count", SqlDbType.Int)
                    tmm.Parameters.Add("@difficulty", SqlDbType.VarChar, 2)
                    tmm.Parameters.Add("@kcid", SqlDbType.BigInt)

                    tmm.Parameters("@mink").Value = mink(Arrcnt)
                    tmm.Parameters("@maxk").Value = maxk(Arrcnt)
                    tmm.Parameters("@count").Value = total(Arrcnt)
                    tmm.Parameters("@difficulty").Value = nandu(Arrcnt)
                    tmm.Parameters("@kcid").Value = kcid
                    sqlcnt.Open()

                    ' SequentialAccess requires columns in ascending order, and this layout puts
                    ' the id first: 0 id, 1 stem, 2 key. Class 4 groups use the e prefix.
                    Dim dat As SqlDataReader = tmm.ExecuteReader(CommandBehavior.SequentialAccess)
                    Do While dat.Read
                        ksid = dat.GetSqlInt64(0).Value
                        tm1 = gzdom.CreateElement("test")
                        tm1.SetAttribute("id", CStr(ksid))
                        tm1.SetAttribute("point", source(Arrcnt))
                        tongPtg = gzdom.CreateElement("describe")
                        tdgtg = gzdom.CreateElement("content")
                        tdgtg.InnerText = dat.GetSqlString(1).Value
                        tongPtg.AppendChild(tdgtg)
                        tdgtg = Nothing
                        tm1.AppendChild(tongPtg)
                        tongPtg = Nothing
                        ranbi.AppendChild(tm1)
                        tm1 = Nothing

                        Dim dec5 As New writefile()
                        Dim keyfile As String = dec5.encodUtf(dat.GetSqlString(2).Value)
                        timubiao = gzdom.CreateElement("TestQuestions")
                        kmggs = gzdom.CreateElement("Rules")

                        tiekeysld = gzdom.CreateElement("QuestionSerial")

                        The_test_points = gzdom.CreateElement("Key")

                        tiekeysld.InnerText = "e" & ksid
                        The_test_points.InnerText = keyfile
                        The_test_points.SetAttribute("Point", source(Arrcnt))
                        tongPtg = gzdom.CreateElement("TestQuestion")
                        tongPtg.AppendChild(tiekeysld)
                        tongPtg.AppendChild(The_test_points)

                        timubiao.AppendChild(kmggs)
                        timubiao.AppendChild(tongPtg)
                        kmxls.AppendChild(timubiao)
                        timubiao = Nothing
                        sourcetotal = sourcetotal + source(Arrcnt)
                    Loop
                    dat.Close()
                    sqlcnt.Close()
                Case "5"
                    ranbi.SetAttribute("class", "5")
                    ranbi.SetAttribute("explation", "语音辨析题")
                    tmm.CommandText = "dbo.sl_t5_Ran"
                    tmm.Parameters.Clear()

                    tmm.Parameters.Add("@mink", SqlDbType.SmallInt)
                    tmm.Parameters.Add("@maxk", SqlDbType.SmallInt)
                    tmm.Parameters.Add("@count", SqlDbType.Int)
                    tmm.Parameters.Add("@difficulty", SqlDbType.VarChar, 2)
                    tmm.Parameters.Add("@kcid", SqlDbType.BigInt)

                    tmm.Parameters("@mink").Value = mink(Arrcnt)
                    tmm.Parameters("@maxk").Value = maxk(Arrcnt)
                    tmm.Parameters("@count").Value = total(Arrcnt)
                    tmm.Parameters("@difficulty").Value = nandu(Arrcnt)
                    tmm.Parameters("@kcid").Value = kcid

                    sqlcnt.Open()
                    Dim dat As SqlDataReader = tmm.ExecuteReader()

                    Do While dat.Read()
                        ' Class 5 columns: 0 to 3 options A to D, with C and D optional, 4 the
                        ' key, 5 the id. There is no stem, and the group uses the f prefix.
                        ksid = dat.GetSqlInt64(5).Value
                        tm1 = gzdom.CreateElement("test")
                        tm1.SetAttribute("id", ksid)
                        tm1.SetAttribute("point", source(Arrcnt))
                        describe = gzdom.CreateElement("describe")
                        aEle = gzdom.CreateElement("contenta")
                        aEle.InnerText = dat.GetSqlString(0).Value
                        describe.AppendChild(aEle)
                        aEle = Nothing
                        bEle = gzdom.CreateElement("contentb")
                        bEle.InnerText = dat.GetSqlString(1).Value
                        describe.AppendChild(bEle)
                        bEle = Nothing
                        cEle = gzdom.CreateElement("contentc")
                        Try
                            cEle.InnerText = dat.GetSqlString(2).Value
                        Catch
                        End Try
                        describe.AppendChild(cEle)
                        cEle = Nothing
                        dEle = gzdom.CreateElement("contentd")
                        Try
                            dEle.InnerText = dat.GetSqlString(3).Value
                        Catch
                        End Try
                        describe.AppendChild(dEle)
                        dEle = Nothing

                        tm1.AppendChild(describe)
                        describe = Nothing
                        ranbi.AppendChild(tm1)
                        tm1 = Nothing

                        Dim dec As New writefile()

                        Dim keyfile As String = dec.encodUtf(dat.GetSqlString(4).Value)


                        timubiao = gzdom.CreateElement("TestQuestions")

                        kmggs = gzdom.CreateElement("Rules")


                        tiekeysld = gzdom.CreateElement("QuestionSerial")
                        The_test_points = gzdom.CreateElement("Key")

                        tiekeysld.InnerText = "f" & ksid
                        The_test_points.InnerText = keyfile

                        The_test_points.SetAttribute("Point", source(Arrcnt))

                        tongPtg = gzdom.CreateElement("TestQuestion")

                        tongPtg.AppendChild(tiekeysld)

                        tongPtg.AppendChild(The_test_points)

                        timubiao.AppendChild(kmggs)
                        timubiao.AppendChild(tongPtg)
                        kmxls.AppendChild(timubiao)
                        timubiao = Nothing
                        sourcetotal = sourcetotal + source(Arrcnt)
                    Loop
                    dat.Close()
                    sqlcnt.Close()
                ' An unrecognised mode still appends an empty theme element without class or
                ' explation.
                Case Else
            End Select

            yuandiv.AppendChild(ranbi)
            ranbi = Nothing
        Next
        perele = gzdom.DocumentElement
        zhuangying = gzdom.CreateElement("extra")

        ' The grading groups are stored as text rather than as child nodes, so the paper carries
        ' them escaped inside extra.
        zhuangying.InnerText = kmxls.OuterXml
        perele.AppendChild(zhuangying)
        Dim lnum As XmlElement
        lnum = gzdom.CreateElement("total")
        ' total is the sum counted above; for class 2 only each question's first blank
        ' contributes.
        lnum.InnerText = sourcetotal
        perele.AppendChild(lnum)
        Dim paperXml As XmlDocument
        paperXml = gzdom
        Return paperXml

    End Function
    Function randomxml(ByVal path As String, ByVal examid As String, ByVal uid As String, ByVal sqlcnt As SqlConnection, ByVal ranrules As XmlDocument) As XmlDocument
        Dim gzdom As New XmlDocument
        gzdom.LoadXml("<?xml version='1.0' encoding='GB2312' ?><GradeRule />")

        Dim tmm As New SqlCommand
        tmm.CommandType = CommandType.StoredProcedure
        tmm.Connection = sqlcnt

        Dim kmxls As XmlElement
        Dim sourcetotal As Single = 0
        Dim ranbi, perele As XmlElement
        Dim Arrcnt As Byte
        Dim tmsig, describe As XmlElement
        Dim nrEle, aEle, bEle, cEle, dEle, eEle, fEle As XmlElement
        Dim ksid As Long
        Dim thmkey As String
        Dim youbiao, zbiao, xia, jilin, xxsx, mminz, minz, kongjsbz As Int16
        Dim gzqbzc, gzzhinei, gzzhnei, gzishz, gzzddy, gal, timugal, daanpan As String
        Dim kmggs, tff, ggzz, zengjsj, timubiao As XmlNode
        Dim zhgd, gzishzfy, zengmm, tiekeysld, The_test_points, tongPtg, tdgtg, tm1 As XmlElement
        Dim http As System.Web.HttpUtility
        Dim yuandiv As XmlNode
        Dim pathdir As String
        Dim myk As XmlElement
        Dim selectbookid As Int64
        Dim selrandrule As XmlElement
        Dim bookchi As XmlNodeList
        Dim zhuangying As XmlElement

        'load random rules

        selrandrule = ranrules.SelectSingleNode("/random")

        ' A missing or non-numeric subject attribute makes CLng throw before anything is built.
        selectbookid = CLng(selrandrule.GetAttribute("subject"))

        Dim tmm1 As XmlDocument = New XmlDocument

        tmm1.LoadXml("<?xml version='1.0' encoding='GB2312' ?><?xml-stylesheet type='text/xsl' href='/examroot/css/r4.xsl'?><paper><title>随机测试</title><subject>" & selectbookid & "</subject><main></main></paper>")

        ' The GradeRule root is the collecting element here, so groups become real children of the
        ' document that is saved.
        kmxls = gzdom.SelectSingleNode("/GradeRule")

        yuandiv = tmm1.SelectSingleNode("/paper/main")
        bookchi = selrandrule.ChildNodes
        For Arrcnt = 0 To bookchi.Count - 1

            ranbi = tmm1.CreateElement("theme")
            myk = bookchi(CInt(Arrcnt))


            Dim itemTX As String = myk.GetAttribute("mode")
            Select Case itemTX
                Case "0"
                    ranbi.SetAttribute("class", "0")
                    ranbi.SetAttribute("explation", "单项选择题")
                    tmm.CommandText = "dbo.sl_t0_Ran"
                    tmm.Parameters.Clear()
                    tmm.Parameters.Add("@mink", SqlDbType.SmallInt)
                    tmm.Parameters.Add("@maxk", SqlDbType.SmallInt)
                    tmm.Parameters.Add("@count", SqlDbType.Int)
                    tmm.Parameters.Add("@difficulty", SqlDbType.VarChar, 2)
                    tmm.Parameters.Add("@kcid", SqlDbType.BigInt)
                    ' Attribute strings are passed as they are; SqlClient converts them to the
                    ' declared SmallInt and Int types when the command executes.
                    tmm.Parameters("@mink").Value = myk.GetAttribute("mink")
                    tmm.Parameters("@maxk").Value = myk.GetAttribute("maxk")
                    tmm.Parameters("@count").Value = myk.GetAttribute("total")
                    tmm.Parameters("@difficulty").Value = myk.GetAttribute("difficulty")
                    tmm.Parameters("@kcid").Value = selectbookid

                    sqlcnt.Open()

                    Dim dat As SqlDataReader = tmm.ExecuteReader
                    Do While dat.Read
                        ksid = dat.GetSqlInt64(8).Value
                        ' Paper nodes are created by tmm1 and grading nodes by gzdom. XmlDocument
                        ' only accepts nodes created by itself, so the two must not be mixed.
                        tmsig = tmm1.CreateElement("test")

                        tmsig.SetAttribute("id", ksid)
                        tmsig.SetAttribute("point", myk.GetAttribute("source"))
                        describe = tmm1.CreateElement("describe")
                        nrEle = tmm1.CreateElement("content")
                        nrEle.InnerText = dat.GetSqlString(0).Value
                        describe.AppendChild(nrEle)
                        nrEle = Nothing
                        aEle = tmm1.CreateElement("contenta")
                        aEle.InnerText = dat.GetSqlString(1).Value
                        describe.AppendChild(aEle)
                        aEle = Nothing
                        bEle = tmm1.CreateElement("contentb")
                        bEle.InnerText = dat.GetSqlString(2).Value
                        describe.AppendChild(bEle)
                        bEle = Nothing
                        cEle = tmm1.CreateElement("contentc")
                        Try
                            cEle.InnerText = dat.GetSqlString(3).Value
                        Catch
                        End Try
                        describe.AppendChild(cEle)
                        cEle = Nothing
                        dEle = tmm1.CreateElement("contentd")
                        Try
                            dEle.InnerText = dat.GetSqlString(4).Value
                        Catch
                        End Try
                        describe.AppendChild(dEle)
                        dEle = Nothing
                        eEle = tmm1.CreateElement("contente")
                        Try
                            eEle.InnerText = dat.GetSqlString(5).Value
                        Catch
                        End Try
                        describe.AppendChild(eEle)
                        eEle = Nothing

                        fEle = tmm1.CreateElement("contentf")
                        Try
                            fEle.InnerText = dat.GetSqlString(6).Value
                        Catch
                        End Try
                        describe.AppendChild(fEle)
                        fEle = Nothing
                        tmsig.AppendChild(describe)
                        describe = Nothing
                        ranbi.AppendChild(tmsig)
                        tmsig = Nothing
                        Dim dec3 As New writefile()
                        Dim keyfile As String = dec3.encodUtf(dat.GetSqlString(7).Value)
                        Dim rule3 As XmlElement = gzdom.CreateElement("Rules")
                        Dim order As XmlElement = gzdom.CreateElement("TestQuestions")
                        Dim serial, key As XmlElement
                        serial = gzdom.CreateElement("QuestionSerial")
                        key = gzdom.CreateElement("Key")
                        serial.InnerText = "a" & ksid
                        key.InnerText = keyfile
                        key.SetAttribute("Point", myk.GetAttribute("source"))
                        Dim test As XmlElement = gzdom.CreateElement("TestQuestion")
                        test.AppendChild(serial)
                        test.AppendChild(key)
                        order.AppendChild(rule3)
                        order.AppendChild(test)
                        kmxls.AppendChild(order)
                        order = Nothing
                        ' Val reads the leading number of source, so a non-numeric attribute adds
                        ' 0 to the total while its text is still written as Point.
                        sourcetotal = CSng(sourcetotal + Val(myk.GetAttribute("source")))
                    Loop
                    dat.Close()
                    sqlcnt.Close()
                Case "1"
                    ranbi.SetAttribute("class", "1")
                    ranbi.SetAttribute("explation", "多项选择题")
                    tmm.CommandText = "dbo.sl_t1_Ran"
                    tmm.Parameters.Clear()
                    tmm.Parameters.Add("@mink", SqlDbType.SmallInt)
                    tmm.Parameters.Add("@maxk", SqlDbType.SmallInt)
                    tmm.Parameters.Add("@count", SqlDbType.Int)
                    tmm.Parameters.Add("@difficulty", SqlDbType.VarChar, 2)
                    tmm.Parameters.Add("@kcid", SqlDbType.BigInt)
                    tmm.Parameters("@mink").Value = myk.GetAttribute("mink")
                    tmm.Parameters("@maxk").Value = myk.GetAttribute("maxk")
                    tmm.Parameters("@count").Value = myk.GetAttribute("total")
                    tmm.Parameters("@difficulty").Value = myk.GetAttribute("difficulty")
                    tmm.Parameters("@kcid").Value = selectbookid

                    sqlcnt.Open()

                    Dim dat As SqlDataReader = tmm.ExecuteReader


                    Do While dat.Read
                        ksid = dat.GetSqlInt64(8).Value

                        tmsig = tmm1.CreateElement("test")

                        tmsig.SetAttribute("id", ksid)
                        tmsig.SetAttribute("point", myk.GetAttribute("source"))
                        describe = tmm1.CreateElement("describe")
                        nrEle = tmm1.CreateElement("content")
                        nrEle.InnerText = dat.GetSqlString(0).Value
                        describe.AppendChild(nrEle)
                        nrEle = Nothing
                        aEle = tmm1.CreateElement("contenta")
                        aEle.InnerText = dat.GetSqlString(1).Value
                        describe.AppendChild(aEle)
                        aEle = Nothing
                        bEle = tmm1.CreateElement("contentb")
                        bEle.InnerText = dat.GetSqlString(2).Value
                        describe.AppendChild(bEle)
                        bEle = Nothing
                        cEle = tmm1.CreateElement("contentc")
                        Try
                            cEle.InnerText = dat.GetSqlString(3).Value
                        Catch
                        End Try
                        describe.AppendChild(cEle)
                        cEle = Nothing
                        dEle = tmm1.CreateElement("contentd")
                        Try
                            dEle.InnerText = dat.GetSqlString(4).Value
                        Catch
                        End Try
                        describe.AppendChild(dEle)
                        dEle = Nothing
                        eEle = tmm1.CreateElement("contente")
                        Try
                            eEle.InnerText = dat.GetSqlString(5).Value
                        Catch
                        End Try
                        describe.AppendChild(eEle)
                        eEle = Nothing

                        fEle = tmm1.CreateElement("contentf")
                        Try
                            fEle.InnerText = dat.GetSqlString(6).Value
                        Catch
                        End Try
                        describe.AppendChild(fEle)
                        fEle = Nothing
                        tmsig.AppendChild(describe)
                        describe = Nothing
                        ranbi.AppendChild(tmsig)
                        tmsig = Nothing

                        Dim dec1 As New writefile()


                        Dim keyfile As String = dec1.encodUtf(dat.GetSqlString(7).Value)

                        Dim rule1 As XmlElement = gzdom.CreateElement("Rules")


                        Dim order As XmlElement = gzdom.CreateElement("TestQuestions")

                        Dim serial, key As XmlElement
                        serial = gzdom.CreateElement("QuestionSerial")

                        key = gzdom.CreateElement("Key")


                        serial.InnerText = "b" & ksid

                        key.InnerText = keyfile
                        key.SetAttribute("Point", myk.GetAttribute("source"))

                        Dim test As XmlElement = gzdom.CreateElement("TestQuestion")

                        test.AppendChild(serial)

                        test.AppendChild(key)

                        order.AppendChild(rule1)
                        order.AppendChild(test)
                        kmxls.AppendChild(order)

                        order = Nothing
                        sourcetotal = CSng(sourcetotal + Val(myk.GetAttribute("source")))
                    Loop
                    dat.Close()
                    sqlcnt.Close()

                ' Same rule and blank parsing as in randomPaper, with the point text taken from
                ' the source attribute.
                Case "2"

                    ranbi.SetAttribute("class", "2")
                    ranbi.SetAttribute("explation", "填空题")
                    Dim rletw As New writefile()
                    tmm.CommandText = "dbo.sl_t2_Ran"
                    tmm.Parameters.Clear()
                    tmm.Parameters.Add("@mink", SqlDbType.SmallInt)
                    tmm.Parameters.Add("@maxk", SqlDbType.SmallInt)
                    tmm.Parameters.Add("@count", SqlDbType.Int)
                    tmm.Parameters.Add("@difficulty", SqlDbType.VarChar, 2)
                    tmm.Parameters.Add("@kcid", SqlDbType.BigInt)

                    tmm.Parameters("@mink").Value = myk.GetAttribute("mink")
                    tmm.Parameters("@maxk").Value = myk.GetAttribute("maxk")
                    tmm.Parameters("@count").Value = myk.GetAttribute("total")
                    tmm.Parameters("@difficulty").Value = myk.GetAttribute("difficulty")
                    tmm.Parameters("@kcid").Value = selectbookid
                    sqlcnt.Open()

                    Dim dat As SqlDataReader = tmm.ExecuteReader

                    Do While dat.Read
                        ksid = dat.GetSqlInt64(2).Value
                        Try
                            thmkey = dat.GetSqlString(1).Value
                        Catch ex As System.Data.SqlTypes.SqlNullValueException
                            thmkey = ""
                        End Try

                        youbiao = 1
                        kmggs = gzdom.CreateElement("Rules")

                        Do
                            zbiao = InStr(youbiao, thmkey, "#")

                            If zbiao = 0 Then Exit Do
                            gzqbzc = Mid(thmkey, youbiao, zbiao - youbiao)
                            youbiao = zbiao + 1

                            xia = InStr(1, gzqbzc, "&")
                            gzzhinei = Mid(gzqbzc, 1, xia - 1)
                            jilin = 1
                            xxsx = Len(gzzhinei)
                            tff = gzdom.CreateElement("Apply")
                            Do
                                mminz = InStr(jilin, gzzhinei, ",")
                                If mminz = 0 Then mminz = xxsx + 1
                                gzzhnei = Mid(gzzhinei, jilin, mminz - jilin)
                                zhgd = gzdom.CreateElement("Object")
                                zhgd.InnerText = "c" & ksid & "_" & gzzhnei
                                tff.AppendChild(zhgd)
                                zhgd = Nothing
                                jilin = mminz + 1
                                If jilin > xxsx Then Exit Do
                            Loop
                            gzishz = Mid(gzqbzc, xia + 1, 1)
                            gzishzfy = gzdom.CreateElement("RuleNo")
                            gzishzfy.InnerText = gzishz

                            http = New System.Web.HttpUtility
                            gzzddy = System.Web.HttpUtility.UrlDecode(Mid(gzqbzc, xia + 3), System.Text.Encoding.GetEncoding("gb2312"))
                            zengjsj = gzdom.CreateElement("Appends")

                            jilin = 1
                            xxsx = Len(gzzddy)
                            Do
                                minz = InStr(jilin, gzzddy, ControlChars.CrLf)
                                If minz = 0 Then minz = xxsx + 1

                                gzzhnei = Mid(gzzddy, jilin, minz - jilin)
                                If gzzhnei <> "" Then
                                    zengmm = gzdom.CreateElement("Append")
                                    zengmm.InnerText = rletw.encodUtf(gzzhnei)
                                    zengjsj.AppendChild(zengmm)
                                    zengmm = Nothing
                                End If
                                jilin = minz + 2
                                If jilin > xxsx Then Exit Do

                            Loop

                            ggzz = gzdom.CreateElement("Rule")
                            ggzz.AppendChild(tff)
                            tff = Nothing
                            ggzz.AppendChild(gzishzfy)
                            gzishzfy = Nothing
                            ggzz.AppendChild(zengjsj)
                            zengjsj = Nothing

                            kmggs.AppendChild(ggzz)
                            ggzz = Nothing
                        Loop

                        timubiao = gzdom.CreateElement("TestQuestions")
                        timubiao.AppendChild(kmggs)
                        kmggs = Nothing

                        gal = dat.GetSqlString(0).Value
                        jilin = InStr(1, gal, "(")

                        kongjsbz = 0
                        tiekeysld = gzdom.CreateElement("QuestionSerial")
                        The_test_points = gzdom.CreateElement("Key")
                        Dim mygb As Boolean = True
                        Do While jilin <> 0

                            zbiao = InStr(jilin + 1, gal, ")")
                            ' As in randomPaper, a malformed pair ends with Nothing. No .kml file
                            ' is written then, because the file is saved only after every theme is
                            ' built.
                            If zbiao = 0 Then dat.Close() : sqlcnt.Close() : Exit Function

                            timugal = Mid(gal, jilin + 1, zbiao - jilin - 1)
                            If timugal = "" Then dat.Close() : sqlcnt.Close() : Exit Function

                            kongjsbz += 1

                            daanpan = ksid & "_" & kongjsbz
                            tiekeysld.InnerText = "c" & daanpan
                            The_test_points.InnerText = rletw.encodUtf(timugal)
                            Dim order As XmlElement = gzdom.CreateElement("TestQuestion")
                            order.AppendChild(tiekeysld)
                            order.AppendChild(The_test_points)

                            timubiao.AppendChild(order)
                            tiekeysld = gzdom.CreateElement("QuestionSerial")

                            If mygb = False Then
                                Dim suki, notsuki As String
                                suki = gal
                                notsuki = "(" & timugal & ")"

                                gal = Replace(suki, notsuki, "<input readonly name='c" & daanpan & "' class='sjtk' type='text' value=" & timugal & " />", 1, 1)
                                The_test_points.SetAttribute("Point", 0)
                            Else

                                gal = Replace(gal, "(" & timugal & ")", "<input name='c" & daanpan & "' class='sjtk' type='text' />", 1, 1)
                                The_test_points.SetAttribute("Point", myk.GetAttribute("source"))
                                sourcetotal = CSng(sourcetotal + Val(myk.GetAttribute("source")))
                            End If

                            The_test_points = gzdom.CreateElement("Key")
                            mygb = False
                            jilin = InStr(jilin, gal, "(")
                        Loop

                        tongPtg = tmm1.CreateElement("describe")
                        tdgtg = tmm1.CreateElement("content")
                        tdgtg.InnerText = gal
                        tongPtg.AppendChild(tdgtg)
                        tdgtg = Nothing

                        tm1 = tmm1.CreateElement("test")
                        tm1.SetAttribute("id", ksid)
                        tm1.SetAttribute("point", myk.GetAttribute("source"))

                        tm1.AppendChild(tongPtg)
                        tongPtg = Nothing

                        ranbi.AppendChild(tm1)
                        tm1 = Nothing
                        kmxls.AppendChild(timubiao)
                        timubiao = Nothing
                    Loop

                    dat.Close()
                    sqlcnt.Close()

                Case "3"
                    ranbi.SetAttribute("class", "3")
                    ranbi.SetAttribute("explation", "判断题")
                    tmm.CommandText = "dbo.sl_t3_Ran"
                    tmm.Parameters.Clear()

                    tmm.Parameters.Add("@mink", SqlDbType.SmallInt)
                    tmm.Parameters.Add("@maxk", SqlDbType.SmallInt)
                    tmm.Parameters.Add("@count", SqlDbType.Int)
                    tmm.Parameters.Add("@difficulty", SqlDbType.VarChar, 2)
                    tmm.Parameters.Add("@kcid", SqlDbType.BigInt)

                    tmm.Parameters("@mink").Value = myk.GetAttribute("mink")
                    tmm.Parameters("@maxk").Value = myk.GetAttribute("maxk")
                    tmm.Parameters("@count").Value = myk.GetAttribute("total")
                    tmm.Parameters("@difficulty").Value = myk.GetAttribute("difficulty")
                    tmm.Parameters("@kcid").Value = selectbookid

                    sqlcnt.Open()

                    Dim dat As SqlDataReader = tmm.ExecuteReader
                    Do While dat.Read
                        ksid = dat.GetSqlInt64(2).Value
                        tm1 = tmm1.CreateElement("test")
                        tm1.SetAttribute("id", CStr(ksid))
                        tm1.SetAttribute("point", myk.GetAttribute("source"))
                        describe = tmm1.CreateElement("describe")
                        nrEle = tmm1.CreateElement("content")
                        nrEle.InnerText = dat.GetSqlString(0).Value
                        describe.AppendChild(nrEle)
                        nrEle = Nothing

                        tm1.AppendChild(describe)
                        describe = Nothing
                        ranbi.AppendChild(tm1)
                        tm1 = Nothing

                        Dim dec As New writefile()
                        ' Class 3 grading group with the d prefix and the boolean key passed to
                        ' encodUtf.
                        Dim keyfile As String = dec.encodUtf(dat.GetSqlBoolean(1).Value)
                        timubiao = gzdom.CreateElement("TestQuestions")
                        kmggs = gzdom.CreateElement("Rules")
                        tiekeysld = gzdom.CreateElement("QuestionSerial")
                        The_test_points = gzdom.CreateElement("Key")
                        tiekeysld.InnerText = "d" & ksid
                        The_test_points.InnerText = keyfile
                        The_test_points.SetAttribute("Point", myk.GetAttribute("source"))
                        tongPtg = gzdom.CreateElement("TestQuestion")
                        tongPtg.AppendChild(tiekeysld)
                        tongPtg.AppendChild(The_test_points)
                        timubiao.AppendChild(kmggs)
                        timubiao.AppendChild(tongPtg)
                        kmxls.AppendChild(timubiao)
                        timubiao = Nothing
                        sourcetotal = CSng(sourcetotal + Val(myk.GetAttribute("source")))
                    Loop
                    dat.Close()
                    sqlcnt.Close()

                Case "5"
                    ranbi.SetAttribute("class", "5")
                    ranbi.SetAttribute("explation", "语音辨析题")
                    tmm.CommandText = "dbo.sl_t5_Ran"
                    tmm.Parameters.Clear()

                    tmm.Parameters.Add("@mink", SqlDbType.SmallInt)
                    tmm.Parameters.Add("@maxk", SqlDbType.SmallInt)
                    tmm.Parameters.Add("@count", SqlDbType.Int)
                    tmm.Parameters.Add("@difficulty", SqlDbType.VarChar, 2)
                    tmm.Parameters.Add("@kcid", SqlDbType.BigInt)

                    tmm.Parameters("@mink").Value = myk.GetAttribute("mink")
                    tmm.Parameters("@maxk").Value = myk.GetAttribute("maxk")
                    tmm.Parameters("@count").Value = myk.GetAttribute("total")
                    tmm.Parameters("@difficulty").Value = myk.GetAttribute("difficulty")
                    tmm.Parameters("@kcid").Value = selectbookid
                    sqlcnt.Open()

                    Dim dat As SqlDataReader = tmm.ExecuteReader()

                    Do While dat.Read()
                        ksid = dat.GetSqlInt64(5).Value
                        tm1 = tmm1.CreateElement("test")
                        tm1.SetAttribute("id", ksid)
                        tm1.SetAttribute("point", myk.GetAttribute("source"))
                        describe = tmm1.CreateElement("describe")
                        aEle = tmm1.CreateElement("contenta")
                        aEle.InnerText = dat.GetSqlString(0).Value
                        describe.AppendChild(aEle)
                        aEle = Nothing
                        bEle = tmm1.CreateElement("contentb")
                        bEle.InnerText = dat.GetSqlString(1).Value
                        describe.AppendChild(bEle)
                        bEle = Nothing
                        cEle = tmm1.CreateElement("contentc")
                        Try
                            cEle.InnerText = dat.GetSqlString(2).Value
                        Catch
                        End Try
                        describe.AppendChild(cEle)
                        cEle = Nothing
                        dEle = tmm1.CreateElement("contentd")
                        Try
                            dEle.InnerText = dat.GetSqlString(3).Value
                        Catch
                        End Try
                        describe.AppendChild(dEle)
                        dEle = Nothing

                        tm1.AppendChild(describe)
                        describe = Nothing
                        ranbi.AppendChild(tm1)
                        tm1 = Nothing

                        Dim dec As New writefile()

                        Dim keyfile As String = dec.encodUtf(dat.GetSqlString(4).Value)


                        timubiao = gzdom.CreateElement("TestQuestions")

                        kmggs = gzdom.CreateElement("Rules")


                        tiekeysld = gzdom.CreateElement("QuestionSerial")
                        The_test_points = gzdom.CreateElement("Key")
                        tiekeysld.InnerText = "f" & ksid
                        The_test_points.InnerText = keyfile
                        The_test_points.SetAttribute("Point", myk.GetAttribute("source"))

                        tongPtg = gzdom.CreateElement("TestQuestion")

                        tongPtg.AppendChild(tiekeysld)
                        tongPtg.AppendChild(The_test_points)

                        timubiao.AppendChild(kmggs)
                        timubiao.AppendChild(tongPtg)

                        kmxls.AppendChild(timubiao)
                        timubiao = Nothing
                        sourcetotal = CSng(sourcetotal + Val(myk.GetAttribute("source")))
                    Loop

                    dat.Close()
                    sqlcnt.Close()

                ' Modes 0, 1, 2, 3 and 5 are handled here; any other value, 4 included, produces
                ' an empty theme.
                Case Else

            End Select
            yuandiv.AppendChild(ranbi)
            ranbi = Nothing

        Next
        perele = tmm1.DocumentElement
        zhuangying = tmm1.CreateElement("extra")

        ' The dot-prefixed folder is created on demand. XmlTextWriter overwrites an existing file
        ' for the same uid, so regenerating replaces the student's previous rules.
        pathdir = path & "." & examid
        Dim framp As New DirectoryInfo(pathdir)
        If framp.Exists = False Then framp.Create()

        Dim nkey As New XmlTextWriter(pathdir & "\" & uid & ".kml", System.Text.Encoding.GetEncoding("gb2312"))
        gzdom.WriteContentTo(nkey)
        nkey.Flush()
        nkey.Close()

        ' extra stays empty here, unlike randomPaper; the grading groups exist only in the .kml
        ' file.
        perele.AppendChild(zhuangying)
        Dim lnum As XmlElement

        lnum = tmm1.CreateElement("total")
        lnum.InnerText = sourcetotal
        perele.AppendChild(lnum)
        randomxml = tmm1

    End Function
End Class
End Namespace
