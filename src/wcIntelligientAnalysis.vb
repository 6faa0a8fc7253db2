' Works out, for each recovered page of chat records in the RecoveryResult's XML page set, which
' contact or chatroom it belongs to, and links pages of one conversation into chains. Analysis
' runs seven passes in a fixed order. Each pass fills fields of the shared wcPgAnalysis array that
' later passes read: page type, commercial flag, time span, contacts from message content,
' candidate lists from the Friend table, exclusion by time, then sorting and chaining. Several
' passes reopen the SQLite database at the constructor's path, and a contact's chat table is named
' Chat_ plus the MD5 hex of its user name. Option Compare Text makes the file's = and <> string
' comparisons ignore case.
Option Compare Text

Public Class wcIntelligientAnalysis
    ''' <summary>
    ''' Expected shape: a pageset root whose page elements carry pg_nbr, table_name and user_name
    ''' attributes and hold one element per record. In each record, child 3's second child gives the
    ''' time text and child 4's second child gives the message text.
    ''' </summary>
    Public xmlPageSet As System.Xml.XmlDocument
    ''' <summary>
    ''' Its wcPgAnalysis array is shared by every pass: the constructor sizes it and the passes fill
    ''' it in place.
    ''' </summary>
    Public wcRecover As RecoveryResult
    ''' <summary>
    ''' Path of the SQLite database; each method that queries opens its own connection from it.
    ''' </summary>
    Private FilePath As String
    ''' <summary>
    ''' User names listed here count as commercial in isTableCommercial without their chat table
    ''' being read; the match ignores case.
    ''' </summary>
    Private commercial_id As String() = {"newsapp"}
    Private commercial_signature As String() = {"<mmreader>"}
    ''' <summary>
    ''' Raised after each pass of Analysis with steps 1 to 7, so a listener can follow progress.
    ''' </summary>
    Event AnalysisEvent(ByVal steps As Integer)
    ''' <summary>
    ''' Only pages with at least one record get a slot, so the array length equals that count;
    ''' typeAnalysis keeps to this by advancing its index only for non-empty pages. With no such
    ''' page, ReDim to -1 leaves an empty array and every pass loop is skipped.
    ''' </summary>
    Public Sub New(ByVal RR As RecoveryResult, ByVal DB As String)
        Dim rcrdCnt As Integer
        xmlPageSet = RR.xmlPgSet
        wcRecover = RR
        For Each xmlPg As System.Xml.XmlElement In xmlPageSet.SelectSingleNode("pageset").ChildNodes
            If xmlPg.HasChildNodes Then rcrdCnt = rcrdCnt + 1
        Next
        ReDim wcRecover.wcPgAnalysis(rcrdCnt - 1)
        FilePath = DB
    End Sub

    ''' <summary>
    ''' The order carries data between passes. typeAnalysis creates the entries the others read, and
    ''' commercialAnalysis sets isCommercial for contactAnalysis3. contactAnalysis1 sets contacts
    ''' that contactAnalysis3 appends to candidate lists. contactAnalysis3 must fill
    ''' possible_contacts before contactAnalysis2 removes names from them, and timeAnalysis must run
    ''' before contactAnalysis4 sorts by time.
    ''' </summary>
    Public Function Analysis()
        typeAnalysis()
        RaiseEvent AnalysisEvent(1)
        commercialAnalysis()
        RaiseEvent AnalysisEvent(2)
        timeAnalysis()
        RaiseEvent AnalysisEvent(3)
        contactAnalysis1()
        RaiseEvent AnalysisEvent(4)
        contactAnalysis3()
        RaiseEvent AnalysisEvent(5)
        contactAnalysis2()
        RaiseEvent AnalysisEvent(6)
        contactAnalysis4()
        RaiseEvent AnalysisEvent(7)

    End Function
    ''' <summary>
    ''' Creates each page's entry on its first record and marks it a group page (pg_type 1) when a
    ''' message begins with a speaker prefix. The index advances once per non-empty page, matching
    ''' the constructor's sizing.
    ''' </summary>
    Public Function typeAnalysis()
        Dim recrdCnt As Integer
        Try
            ' Matches text like "alice: hi": a run with no <, > or colon, then a colon. A message
            ' beginning with < fails at its first character.
            Dim contact_reg As New System.Text.RegularExpressions.Regex("^[^<>:]+:.*")
            Dim lstItem As String
            recrdCnt = 0
            For Each xmlPg As System.Xml.XmlElement In xmlPageSet.SelectSingleNode("pageset").ChildNodes
                For Each xmlRcrd As System.Xml.XmlElement In xmlPg.ChildNodes
                    If wcRecover.wcPgAnalysis(recrdCnt) Is Nothing Then
                        wcRecover.wcPgAnalysis(recrdCnt) = New wcPageAnalysis
                        ' A missing attribute throws, and the catch below shows the message and
                        ' ends the pass for all remaining pages.
                        wcRecover.wcPgAnalysis(recrdCnt).pg_nbr = xmlPg.Attributes.ItemOf("pg_nbr").Value
                        wcRecover.wcPgAnalysis(recrdCnt).table_name = xmlPg.Attributes.ItemOf("table_name").Value
                        ' An empty user_name leaves contact untouched for the later passes to
                        ' fill.
                        If xmlPg.Attributes.ItemOf("user_name").Value <> "" Then wcRecover.wcPgAnalysis(recrdCnt).contact = xmlPg.Attributes.ItemOf("user_name").Value
                    End If

                    lstItem = xmlRcrd.ChildNodes(4).ChildNodes.Item(1).InnerText
                    If contact_reg.IsMatch(lstItem) Then
                        wcRecover.wcPgAnalysis(recrdCnt).pg_type = 1
                        ' Exit For stops at the first speaker line; the remaining records are
                        ' still counted below.
                        getChatRoomUserName(recrdCnt)
                        Exit For
                    End If
                Next
                If xmlPg.HasChildNodes Then
                    ' record_count is every record element of the page, whether or not the loop
                    ' above exited early.
                    wcRecover.wcPgAnalysis(recrdCnt).record_count = xmlPg.ChildNodes.Count
                    recrdCnt = recrdCnt + 1
                End If
            Next
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Function
    Private Sub getChatRoomUserName(ByVal ai As Integer)
        ' pg_nbr goes into the XPath unquoted, so the attribute is compared as a number.
        Dim pageNode As System.Xml.XmlElement = xmlPageSet.SelectSingleNode("/pageset/page[@pg_nbr=" & wcRecover.wcPgAnalysis(ai).pg_nbr & "]")
        For Each xmlRcrd As System.Xml.XmlElement In pageNode.ChildNodes
            ' The leading greedy .* makes a match take the last tousername on its line, since .
            ' stops at line breaks.
            Dim contact_reg As New System.Text.RegularExpressions.Regex(".*tousername *= *""([^""]+)@chatroom"".*")
            Dim lstItem As String
            lstItem = xmlRcrd.ChildNodes(4).ChildNodes.Item(1).InnerText
            Dim matches As System.Text.RegularExpressions.MatchCollection = contact_reg.Matches(lstItem)
            For Each match As System.Text.RegularExpressions.Match In matches
                Dim fullMatch As String = match.Groups(1).Value
                wcRecover.wcPgAnalysis(ai).contact = (fullMatch & "@chatroom")
                Exit Sub
            Next
        Next


    End Sub
    ''' <summary>
    ''' For Chat_ pages, keeps the smallest and largest record time in min_time and max_time. A
    ''' min_time of 0 counts as not yet set, so the first record always takes it; times 100, 50, 200
    ''' give min 50 and max 200.
    ''' </summary>
    Public Function timeAnalysis()
        Try
            Dim ai As Integer
            Dim xmlPg As System.Xml.XmlElement
            Dim xmlRcrd As System.Xml.XmlElement
            For ai = 0 To UBound(wcRecover.wcPgAnalysis)
                If wcRecover.wcPgAnalysis(ai).table_name.StartsWith("Chat_") Then
                    xmlPg = xmlPageSet.SelectSingleNode("/pageset/page[@pg_nbr=" & wcRecover.wcPgAnalysis(ai).pg_nbr & "]")
                    For Each xmlRcrd In xmlPg.ChildNodes
                        ' A record without the expected children throws, and the catch shows the
                        ' message and stops the pass for all remaining pages.
                        If xmlRcrd.ChildNodes(3).ChildNodes(1).InnerText >= wcRecover.wcPgAnalysis(ai).max_time Then wcRecover.wcPgAnalysis(ai).max_time = xmlRcrd.ChildNodes(3).ChildNodes(1).InnerText
                        If xmlRcrd.ChildNodes(3).ChildNodes(1).InnerText <= wcRecover.wcPgAnalysis(ai).min_time Or wcRecover.wcPgAnalysis(ai).min_time = 0 Then wcRecover.wcPgAnalysis(ai).min_time = xmlRcrd.ChildNodes(3).ChildNodes(1).InnerText
                    Next
                End If
            Next
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Judges each Chat_ page by its first record only, since Exit For leaves after one message.
    ''' The same result goes into no_time_success_guess, so commercial pages are chained by equal
    ''' contact, with no time test, in contactAnalysis4. There is no Try here, so an exception
    ''' leaves Analysis.
    ''' </summary>
    Public Function commercialAnalysis()
        Dim ai As Integer
        Dim xmlPg As System.Xml.XmlElement
        Dim xmlRcrd As System.Xml.XmlElement
        Dim msg As String

        For ai = 0 To UBound(wcRecover.wcPgAnalysis)
            If wcRecover.wcPgAnalysis(ai).table_name.StartsWith("Chat_") Then
                xmlPg = xmlPageSet.SelectSingleNode("/pageset/page[@pg_nbr=" & wcRecover.wcPgAnalysis(ai).pg_nbr & "]")
                For Each xmlRcrd In xmlPg.ChildNodes
                    msg = xmlRcrd.ChildNodes(4).ChildNodes(1).InnerText
                    wcRecover.wcPgAnalysis(ai).isCommercial = isCommercial(msg)
                    wcRecover.wcPgAnalysis(ai).no_time_success_guess = isCommercial(msg)
                    Exit For
                Next
            End If
        Next

    End Function

    ''' <summary>
    ''' A message counts as commercial when it parses as one XML document and is not an image,
    ''' emoji, voice or video message. Plain text such as "hi" fails LoadXml and gives False;
    ''' "&lt;msg&gt;&lt;appmsg/&gt;&lt;/msg&gt;" gives True.
    ''' </summary>
    Function isCommercial(ByVal wcMsg As String) As Boolean
        Dim returnValue As Boolean
        Dim wcMsg_xml As New System.Xml.XmlDocument
        Try
            ' Checked before parsing, so these kinds give False even when their XML is well
            ' formed.
            If wcMsg.StartsWith("<msg><img") Or wcMsg.StartsWith("<msg><emoj") Or wcMsg.StartsWith("<msg><voicemsg") Or wcMsg.StartsWith("<msg><videomsg") Then
                Return False
            End If
            wcMsg_xml.LoadXml(wcMsg)
            returnValue = True
        Catch ex As Exception
            returnValue = False
        End Try
        Return returnValue

    End Function

    ''' <summary>
    ''' Same parse test as isCommercial without the prefix exclusions; it is Shared, so it needs no
    ''' instance.
    ''' </summary>
    Shared Function isXML(ByVal wcMsg As String) As Boolean
        Dim returnValue As Boolean
        Dim wcMsg_xml = New System.Xml.XmlDocument
        Try
            wcMsg_xml.LoadXml(wcMsg)
            returnValue = True
        Catch ex As Exception
            returnValue = False
        End Try
        Return returnValue

    End Function

    ''' <summary>
    ''' Fills contact from message content. Group pages ask the database. Other pages try patterns
    ''' on each record in turn until one gives a name, and then GoTo NextPage skips the rest of that
    ''' page.
    ''' </summary>
    Public Function contactAnalysis1()
        Dim ai As Integer
        Dim xmlPg As System.Xml.XmlElement
        Dim xmlRcrd As System.Xml.XmlElement
        Try
            For ai = 0 To UBound(wcRecover.wcPgAnalysis)
                ' Group pages: the speaker prefix is looked up in every chatroom's own table. The
                ' first chatroom that has a message starting with it becomes the contact, and the
                ' pass goes on with the next page.
                If wcRecover.wcPgAnalysis(ai).pg_type = 1 Then
                    xmlPg = xmlPageSet.SelectSingleNode("/pageset/page[@pg_nbr=" & wcRecover.wcPgAnalysis(ai).pg_nbr & "]")
                    For Each xmlRcrd In xmlPg.ChildNodes
                        Dim msg As String = xmlRcrd.ChildNodes(4).ChildNodes(1).InnerText
                        ' Unanchored, so it takes the first colon-ended run with no <, > or colon;
                        ' "bob:hi" gives "bob".
                        Dim reg As New System.Text.RegularExpressions.Regex("([^<>:]+):.*")
                        Dim speaker As String = reg.Match(msg).Groups(1).Value
                        If speaker <> "" Then
                            ' A new connection and chatroom query are made for each record that
                            ' has a speaker, until one chatroom matches.
                            Dim tb_chatroom As New System.Data.SQLite.SQLiteCommand
                            Dim db = New System.Data.SQLite.SQLiteConnection("Data Source=" & FilePath)
                            db.Open()
                            tb_chatroom.Connection = db
                            tb_chatroom.CommandText = "select * from Friend where UsrName like '%@chatroom' and LastChatTime>0"
                            Dim chatrooms As System.Data.SQLite.SQLiteDataReader = tb_chatroom.ExecuteReader
                            While chatrooms.Read
                                Dim get_contact As New System.Data.SQLite.SQLiteCommand
                                get_contact.Connection = db
                                ' The chatroom's table is Chat_ plus the MD5 hex of its name. The
                                ' speaker is passed as a parameter and the pattern becomes
                                ' speaker:%, so only messages starting with that prefix count. A
                                ' missing table throws to the outer catch, which ends the pass for
                                ' all remaining pages.
                                get_contact.CommandText = "select count(*) from Chat_" & GetMd5Hash(chatrooms.GetString(chatrooms.GetOrdinal("UsrName"))) & " where Message Like @speaker || ':%'"
                                get_contact.Parameters.AddWithValue("@speaker", speaker)
                                ' Resources are released here because GoTo NextPage skips the
                                ' cleanup below.
                                If get_contact.ExecuteScalar > 0 Then
                                    wcRecover.wcPgAnalysis(ai).contact = chatrooms.GetString(chatrooms.GetOrdinal("UsrName"))
                                    get_contact.Dispose()
                                    chatrooms.Close()
                                    tb_chatroom.Dispose()
                                    db.Close()
                                    GoTo NextPage
                                End If
                                get_contact.Dispose()
                            End While
                            chatrooms.Close()
                            tb_chatroom.Dispose()
                            db.Close()
                            db.Dispose()
                        End If
                    Next
                Else
                    xmlPg = xmlPageSet.SelectSingleNode("/pageset/page[@pg_nbr=" & wcRecover.wcPgAnalysis(ai).pg_nbr & "]")
                    For Each xmlRcrd In xmlPg.ChildNodes
                        Dim msg As String = xmlRcrd.ChildNodes(4).ChildNodes(1).InnerText

                        ' A pushmail page gets a fixed marker contact and is flagged for chaining
                        ' by contact. Exit For ends this page's records and falls through to
                        ' NextPage.
                        If msg.StartsWith("<msg><pushmail>") Then

                            wcRecover.wcPgAnalysis(ai).contact = "<pushmail>"
                            wcRecover.wcPgAnalysis(ai).no_time_success_guess = True
                            Exit For
                        End If
                        ' First tried: a fromusername="..." attribute, whose value is taken as it
                        ' stands.
                        Dim reg As New System.Text.RegularExpressions.Regex(".*fromusername *= *""([^""]+)"".*")


                        Dim matches As System.Text.RegularExpressions.MatchCollection = reg.Matches(msg)
                        For Each match As System.Text.RegularExpressions.Match In matches
                            Dim fullMatch As String = match.Groups(1).Value
                            wcRecover.wcPgAnalysis(ai).contact = fullMatch
                            GoTo NextPage
                        Next


                        ' Next tried: a fromusername element; the greedy .+ runs to the last
                        ' closing tag on the line.
                        reg = New System.Text.RegularExpressions.Regex(".*<fromusername>(.+)</fromusername>.*")

                        matches = reg.Matches(msg)

                        For Each match As System.Text.RegularExpressions.Match In matches
                            ' Sender names may be wrapped in CDATA. The inner text is used when
                            ' the element contains CDATA, and the plain name otherwise.
                            Dim reg2 As New System.Text.RegularExpressions.Regex(".*<!\[CDATA\[(.+)\]\]>.*|.+")
                            Dim fullMatch As String = match.Groups(1).Value
                            Dim matches2 As System.Text.RegularExpressions.MatchCollection = reg2.Matches(fullMatch)
                            For Each match2 As System.Text.RegularExpressions.Match In matches2
                                ' The CDATA branch puts the inner name in group 1, while the .+
                                ' branch leaves group 1 empty, so the whole element text is used.
                                ' For example, <![CDATA[wxid]]> gives wxid, and a plain wxid gives
                                ' wxid.
                                If StrComp(match2.Groups(1).Value, "", vbTextCompare) = 0 Then
                                    wcRecover.wcPgAnalysis(ai).contact = fullMatch
                                Else
                                    wcRecover.wcPgAnalysis(ai).contact = match2.Groups(1).Value
                                End If
                                GoTo NextPage
                            Next

                        Next


                        ' A CDATA name element holds a nickname, which is turned into a user name
                        ' through Friend. If no friend has that nickname the contact is empty, but
                        ' no_time_success_guess is still set.
                        reg = New System.Text.RegularExpressions.Regex(".*<name><!\[CDATA\[(.+)\]\]></name>.*")

                        matches = reg.Matches(msg)
                        For Each match As System.Text.RegularExpressions.Match In matches
                            Dim fullMatch As String = match.Groups(1).Value
                            wcRecover.wcPgAnalysis(ai).contact = getUserName(fullMatch)
                            wcRecover.wcPgAnalysis(ai).no_time_success_guess = True
                            GoTo NextPage
                        Next
                        ' The group of this fixed notice text is a nickname. If Friend has it, the
                        ' user name becomes the contact. Otherwise the nickname is kept in
                        ' nick_name_contact and contact gets the 未已知 marker, which
                        ' contactAnalysis4 uses to chain pages by nickname.
                        reg = New System.Text.RegularExpressions.Regex("你已添加了(.+)，你们现在可以对话啦！")

                        matches = reg.Matches(msg)
                        For Each match As System.Text.RegularExpressions.Match In matches
                            Dim fullMatch As String = getUserName(match.Groups(1).Value)
                            If StrComp(fullMatch, "", vbTextCompare) = 0 Then
                                wcRecover.wcPgAnalysis(ai).nick_name_contact = match.Groups(1).Value
                                wcRecover.wcPgAnalysis(ai).contact = "未已知"

                            Else
                                wcRecover.wcPgAnalysis(ai).contact = fullMatch
                            End If
                            GoTo NextPage
                        Next
                    Next
                End If
' Target of every GoTo above; Next goes on with the following page.
NextPage:
            Next
            ' Any exception ends the whole pass without a message; contacts found so far stay.
            GC.Collect()
        Catch ex As Exception
            GC.Collect()
        End Try
    End Function

    ''' <summary>
    ''' Returns the UsrName of the first Friend row whose NickName equals the argument, or "" when
    ''' none does. Exit Try leaves through Finally, which closes the connection, and then the found
    ''' name reaches the Return. An error leaves userName unassigned.
    ''' </summary>
    Public Function getUserName(ByVal NickName As String) As String

        Dim tb_friend As New System.Data.SQLite.SQLiteCommand
        Dim userName As String
        Dim db As System.Data.SQLite.SQLiteConnection
        Try
            db = New System.Data.SQLite.SQLiteConnection("Data Source=" & FilePath)
            tb_friend.CommandText = "select UsrName from Friend where NickName=@NickName"
            tb_friend.Parameters.AddWithValue("@NickName", NickName)
            db.Open()
            tb_friend.Connection = db
            Dim users As System.Data.SQLite.SQLiteDataReader = tb_friend.ExecuteReader
            While users.Read
                userName = users.GetString(users.GetOrdinal("UsrName"))
                users.Close()
                Exit Try
            End While
            users.Close()
            userName = ""
        Catch ex As Exception
        Finally
            tb_friend.Dispose()
            db.Close()
            db.Dispose()
            db = Nothing
            GC.Collect()
        End Try
        Return userName
    End Function
    ''' <summary>
    ''' A user counts as commercial when the name is in commercial_id, ignoring case, or when the
    ''' first message of its Chat_ table passes isCommercial. An empty or missing table leaves the
    ''' return value at its default, False.
    ''' </summary>
    Public Function isTableCommercial(ByVal usr_name As String) As Boolean
        For i As Integer = 0 To UBound(commercial_id)
            If StrComp(commercial_id(i), usr_name, vbTextCompare) = 0 Then
                Return True
            End If
        Next
        Dim tb_username As New System.Data.SQLite.SQLiteCommand
        Dim db As System.Data.SQLite.SQLiteConnection
        Try
            db = New System.Data.SQLite.SQLiteConnection("Data Source=" & FilePath)
            tb_username.CommandText = "select Message from Chat_" & GetMd5Hash(usr_name)
            db.Open()
            tb_username.Connection = db
            Dim msgs As System.Data.SQLite.SQLiteDataReader = tb_username.ExecuteReader
            While msgs.Read
                ' Only the first row read decides.
                isTableCommercial = isCommercial(msgs.GetString(msgs.GetOrdinal("Message")))
                Exit While
            End While
            msgs.Close()
            tb_username.Dispose()
            db.Close()
            db.Dispose()
            db = Nothing
            GC.Collect()
        Catch ex As Exception
            tb_username.Dispose()
            db.Close()
            db.Dispose()
            db = Nothing
            GC.Collect()
        End Try

    End Function

    ''' <summary>
    ''' Sorts every Friend row with LastChatTime&gt;0 into three ;-terminated lists: chatrooms,
    ''' commercial users and the rest. Each page whose possible_contacts is empty gets the list that
    ''' fits it. Group pages get chatrooms, and other pages get commercial or other users according
    ''' to isCommercial from commercialAnalysis.
    ''' </summary>
    Public Function contactAnalysis3()
        Dim tb_friend As New System.Data.SQLite.SQLiteCommand
        Dim db As System.Data.SQLite.SQLiteConnection
        Try
            db = New System.Data.SQLite.SQLiteConnection("Data Source=" & FilePath)
            tb_friend.CommandText = "select * from Friend where LastChatTime>0"
            db.Open()
            tb_friend.Connection = db
            Dim users As System.Data.SQLite.SQLiteDataReader = tb_friend.ExecuteReader
            Dim users_possible As String = ""
            Dim users_commercial As String = ""
            Dim users_chatroom As String = ""
            Dim rowUser As String
            While users.Read
                rowUser = users.GetString(users.GetOrdinal("UsrName"))
                ' The chatroom test comes first, so chatrooms never have their table read by
                ' isTableCommercial.
                If rowUser.Contains("@chatroom") Then
                    users_chatroom = users_chatroom & rowUser & ";"
                ElseIf isTableCommercial(rowUser) Then
                    users_commercial = users_commercial & rowUser & ";"
                Else : users_possible = users_possible & rowUser & ";"
                End If
            End While
            For i As Integer = 0 To UBound(wcRecover.wcPgAnalysis)
                If StrComp(wcRecover.wcPgAnalysis(i).possible_contacts, "", vbTextCompare) = 0 Then
                    If wcRecover.wcPgAnalysis(i).pg_type = 1 Then
                        wcRecover.wcPgAnalysis(i).possible_contacts = users_chatroom
                    Else
                        If wcRecover.wcPgAnalysis(i).isCommercial Then
                            wcRecover.wcPgAnalysis(i).possible_contacts = users_commercial
                        Else
                            wcRecover.wcPgAnalysis(i).possible_contacts = users_possible
                        End If
                    End If
                    ' A known contact not found in the list is appended without a trailing ;, so
                    ' "a;b;" plus c gives "a;b;c".
                    If wcRecover.wcPgAnalysis(i).contact <> "" And Not wcRecover.wcPgAnalysis(i).possible_contacts.Contains(wcRecover.wcPgAnalysis(i).contact) Then
                        wcRecover.wcPgAnalysis(i).possible_contacts = wcRecover.wcPgAnalysis(i).possible_contacts & wcRecover.wcPgAnalysis(i).contact
                    End If

                End If
            Next
            tb_friend.Dispose()
            db.Close()
            db.Dispose()
            db = Nothing
            GC.Collect()
        Catch ex As Exception
            tb_friend.Dispose()
            db.Close()
            db.Dispose()
            db = Nothing
            GC.Collect()
        End Try
    End Function

    ''' <summary>
    ''' Narrows candidates for pages that still have no contact by comparing times. It loads each
    ''' chatting Friend with its LastChatTime, then moves users ruled out by time from
    ''' possible_contacts to exclusive_contacts. Non-group pages check non-chatroom users, and group
    ''' pages check chatrooms.
    ''' </summary>
    Public Function contactAnalysis2()
        Dim tb_friend As New System.Data.SQLite.SQLiteCommand
        Dim tb_chat As New System.Data.SQLite.SQLiteCommand
        Dim db As System.Data.SQLite.SQLiteConnection
        Try
            db = New System.Data.SQLite.SQLiteConnection("Data Source=" & FilePath)
            tb_friend.CommandText = "select Count(*) from Friend where LastChatTime>0"
            db.Open()
            tb_friend.Connection = db
            ' The array is sized from a count taken first; with no rows its upper bound is -1 and
            ' the page loops below do nothing.
            Dim lex_users(tb_friend.ExecuteScalar - 1) As wcUserInfo
            tb_friend.CommandText = "select * from Friend where LastChatTime>0"
            Dim users As System.Data.SQLite.SQLiteDataReader = tb_friend.ExecuteReader
            Dim users_cntr As Integer = 0
            While users.Read
                If lex_users(users_cntr) Is Nothing Then lex_users(users_cntr) = New wcUserInfo
                lex_users(users_cntr).UsrName = users.GetString(users.GetOrdinal("UsrName"))
                lex_users(users_cntr).NickName = users.GetString(users.GetOrdinal("NickName"))
                lex_users(users_cntr).LastChatTime = Convert.ToInt64(users.GetDecimal(users.GetOrdinal("LastChatTime")))
                tb_chat.Connection = db
                ' Each user's MinChatTime and MaxChatTime come from its own chat table, found by
                ' the MD5 of its name.
                tb_chat.CommandText = "select min(CreateTime) as min_time, max(CreateTime) as max_time from Chat_" & GetMd5Hash(users.GetString(users.GetOrdinal("UsrName")))
                ' An empty table gives NULL times and a missing one fails: either has no messages.
                Try
                    Dim chats As System.Data.SQLite.SQLiteDataReader = tb_chat.ExecuteReader
                    While chats.Read AndAlso Not chats.IsDBNull(chats.GetOrdinal("min_time"))
                        lex_users(users_cntr).MinChatTime = Convert.ToInt64(chats.GetDecimal(chats.GetOrdinal("min_time")))
                        lex_users(users_cntr).MaxChatTime = Convert.ToInt64(chats.GetDecimal(chats.GetOrdinal("max_time")))
                    End While
                    chats.Close()
                Catch ex As System.Data.SQLite.SQLiteException
                End Try
                users_cntr = users_cntr + 1
            End While
            For i As Integer = 0 To UBound(wcRecover.wcPgAnalysis)
                If StrComp(wcRecover.wcPgAnalysis(i).contact, "", vbTextCompare) = 0 Then
                    If wcRecover.wcPgAnalysis(i).pg_type = 0 Then
                        Dim j As Integer = 0
                        Dim reg2 = New System.Text.RegularExpressions.Regex(".*@chatroom")
                        For j = 0 To UBound(lex_users)
                            If Not reg2.IsMatch(lex_users(j).UsrName) Then
                                ' A user whose last chat is earlier than the page's latest message
                                ' is ruled out. For example, with page times 1000 to 2000 and
                                ' LastChatTime 1500, 1500 < 2000, so the user is excluded.
                                If lex_users(j).LastChatTime < wcRecover.wcPgAnalysis(i).max_time Then
                                    wcRecover.wcPgAnalysis(i).exclusive_contacts = wcRecover.wcPgAnalysis(i).exclusive_contacts & lex_users(j).UsrName & ";"
                                    ' Replace needs the ";" on both sides to remove a whole entry
                                    ' from the list.
                                    wcRecover.wcPgAnalysis(i).possible_contacts = (";" & wcRecover.wcPgAnalysis(i).possible_contacts).Replace(";" & lex_users(j).UsrName & ";", ";").Substring(1)
                                Else
                                    ' Otherwise the user is ruled out when its own table already
                                    ' holds messages inside the page's span; a row at 1200 within
                                    ' 1000 to 2000 gives a count above 0. A missing table is
                                    ' skipped by the inner catch.
                                    tb_chat.CommandText = "select count(*) from Chat_" & GetMd5Hash(lex_users(j).UsrName) & " where CreateTime between " & wcRecover.wcPgAnalysis(i).min_time & " and " & wcRecover.wcPgAnalysis(i).max_time
                                    Try
                                        If tb_chat.ExecuteScalar() > 0 Then
                                            wcRecover.wcPgAnalysis(i).exclusive_contacts = wcRecover.wcPgAnalysis(i).exclusive_contacts & lex_users(j).UsrName & ";"
                                            wcRecover.wcPgAnalysis(i).possible_contacts = (";" & wcRecover.wcPgAnalysis(i).possible_contacts).Replace(";" & lex_users(j).UsrName & ";", ";").Substring(1)
                                        End If
                                    Catch ex As System.Data.SQLite.SQLiteException
                                    End Try
                                End If
                            End If
                        Next
                    Else
                        ' Same rules as above, applied to chatroom users for group pages.
                        Dim j As Integer = 0
                        Dim reg2 = New System.Text.RegularExpressions.Regex(".*@chatroom")
                        For j = 0 To UBound(lex_users)
                            If reg2.IsMatch(lex_users(j).UsrName) Then
                                If lex_users(j).LastChatTime < wcRecover.wcPgAnalysis(i).max_time Then
                                    wcRecover.wcPgAnalysis(i).exclusive_contacts = wcRecover.wcPgAnalysis(i).exclusive_contacts & lex_users(j).UsrName & ";"
                                    wcRecover.wcPgAnalysis(i).possible_contacts = (";" & wcRecover.wcPgAnalysis(i).possible_contacts).Replace(";" & lex_users(j).UsrName & ";", ";").Substring(1)
                                Else
                                    tb_chat.CommandText = "select count(*) from Chat_" & GetMd5Hash(lex_users(j).UsrName) & " where CreateTime between " & wcRecover.wcPgAnalysis(i).min_time & " and " & wcRecover.wcPgAnalysis(i).max_time
                                    Try
                                        If tb_chat.ExecuteScalar() > 0 Then
                                            wcRecover.wcPgAnalysis(i).exclusive_contacts = wcRecover.wcPgAnalysis(i).exclusive_contacts & lex_users(j).UsrName & ";"
                                            wcRecover.wcPgAnalysis(i).possible_contacts = (";" & wcRecover.wcPgAnalysis(i).possible_contacts).Replace(";" & lex_users(j).UsrName & ";", ";").Substring(1)
                                        End If
                                    Catch ex As System.Data.SQLite.SQLiteException
                                    End Try
                                End If
                            End If
                        Next
                    End If
                End If
            Next

            users.Close()
            tb_friend.Dispose()
            tb_chat.Dispose()
            db.Close()
            db.Dispose()
            db = Nothing
            GC.Collect()
        Catch ex As Exception
            tb_friend.Dispose()
            tb_chat.Dispose()
            db.Close()
            db.Dispose()
            db = Nothing
            GC.Collect()
        End Try
    End Function


    ''' <summary>
    ''' Sorts pages by start time, then builds chains. Each unchained Chat_ page starts one, later
    ''' pages are linked to it through chain_next, and each finished chain is registered once with
    ''' addUser, passing the head index and the summed record count. chain_next 0 means unvisited
    ''' and -1 ends a chain; links always point to a later index, so 0 is never a real target.
    ''' </summary>
    Public Function contactAnalysis4()
        Try

            Dim front_rcrd As Integer    'Record the position of front node of the sorted list
            Dim rear_rcrd As Integer     'Record the position of rear node of the sorted list to be located to insert
            Dim iCnt As Integer         'Loop Counter
            ' Selection sort on min_time over pages that have a time. Pages with min_time 0 never
            ' move, and the rest are sorted into the remaining slots; [0,30,10,0,20] becomes
            ' [0,10,20,0,30].
            For iCnt = 0 To UBound(wcRecover.wcPgAnalysis)
                If wcRecover.wcPgAnalysis(iCnt).min_time > 0 Then
                    rear_rcrd = iCnt
                    For jCnt As Integer = iCnt To UBound(wcRecover.wcPgAnalysis)
                        If wcRecover.wcPgAnalysis(jCnt).min_time > 0 And wcRecover.wcPgAnalysis(rear_rcrd).min_time > wcRecover.wcPgAnalysis(jCnt).min_time Then rear_rcrd = jCnt
                    Next
                    If rear_rcrd <> iCnt Then
                        swapAnalysis(iCnt, rear_rcrd)
                    End If
                End If
            Next
            Dim ind_unknown_contact As Integer = 0
            Dim ind_no_time As Integer = 0
            For iCnt = 0 To UBound(wcRecover.wcPgAnalysis)
                Dim nick_name_contact As String = ""
                ' Pages already linked into an earlier chain have a nonzero chain_next and are
                ' skipped.
                If wcRecover.wcPgAnalysis(iCnt).table_name.StartsWith("Chat_") And wcRecover.wcPgAnalysis(iCnt).chain_next = 0 Then
                    front_rcrd = iCnt
                    Dim rcd_Cnt As Integer = wcRecover.wcPgAnalysis(iCnt).record_count
                    If Not wcRecover.wcPgAnalysis(iCnt).no_time_success_guess Then
                        Dim time_span As Long
                        Dim gap_threshold As Integer = 150
                        Dim possible_contacts As String = ""
                        rcd_Cnt = wcRecover.wcPgAnalysis(iCnt).record_count
                        ' Seeds the candidate set: a known contact alone; with no contact, the
                        ' page's possible_contacts; with the 未已知 marker, its nickname instead.
                        If wcRecover.wcPgAnalysis(iCnt).contact <> "" And wcRecover.wcPgAnalysis(iCnt).contact <> "未已知" Then
                            possible_contacts = wcRecover.wcPgAnalysis(iCnt).contact & ";"
                        ElseIf wcRecover.wcPgAnalysis(iCnt).contact <> "未已知" Then
                            possible_contacts = wcRecover.wcPgAnalysis(iCnt).possible_contacts
                        Else
                            nick_name_contact = wcRecover.wcPgAnalysis(iCnt).nick_name_contact
                        End If
                        For jCnt As Integer = iCnt + 1 To UBound(wcRecover.wcPgAnalysis)
                            If wcRecover.wcPgAnalysis(jCnt).table_name.StartsWith("Chat_") AndAlso (Not wcRecover.wcPgAnalysis(jCnt).no_time_success_guess And wcRecover.wcPgAnalysis(jCnt).chain_next = 0) Then

                                ' Gap from the end of the chain's last page to the start of this
                                ' one.
                                time_span = wcRecover.wcPgAnalysis(jCnt).min_time - wcRecover.wcPgAnalysis(front_rcrd).max_time

                                ' Links the page when the gap is strictly between 0 and 150 and
                                ' the two pages share a candidate, when the chain's set is exactly
                                ' this page's contact, or when both carry the same non-empty
                                ' nickname. For example, a front max of 1000 and a next min of
                                ' 1100 give a gap of 100, which qualifies if a candidate is
                                ' shared.
                                If ((time_span > 0) And (time_span < gap_threshold) And ((common_contacts(possible_contacts, wcRecover.wcPgAnalysis(jCnt).possible_contacts)) <> "")) Or ((possible_contacts <> "") And (possible_contacts = wcRecover.wcPgAnalysis(jCnt).contact & ";")) Or (wcRecover.wcPgAnalysis(jCnt).nick_name_contact = nick_name_contact And nick_name_contact <> "") Then
                                    wcRecover.wcPgAnalysis(front_rcrd).chain_next = jCnt
                                    ' A page with a contact fixes the set to that contact.
                                    ' Otherwise the set is cut to the shared entries only when
                                    ' this page's nickname differs from the chain's.
                                    If wcRecover.wcPgAnalysis(jCnt).contact <> "" Then
                                        possible_contacts = wcRecover.wcPgAnalysis(jCnt).contact & ";"
                                    ElseIf wcRecover.wcPgAnalysis(jCnt).nick_name_contact <> nick_name_contact Then
                                        possible_contacts = common_contacts(possible_contacts, wcRecover.wcPgAnalysis(jCnt).possible_contacts)
                                    End If
                                    rcd_Cnt = rcd_Cnt + wcRecover.wcPgAnalysis(jCnt).record_count
                                    front_rcrd = jCnt
                                End If
                            End If
                        Next
                        wcRecover.wcPgAnalysis(front_rcrd).chain_next = -1                     'No Chain Next
                        If (possible_contacts <> "") Or (nick_name_contact <> "") Then
                            ' A single "name;" entry has no ";" before its terminator, so the
                            ' chain is registered under that name. More candidates, or a nickname
                            ' alone, get a numbered placeholder name, with the candidates passed
                            ' along.
                            If possible_contacts <> "" AndAlso Not possible_contacts.Substring(0, possible_contacts.Length - 1).Contains(";") Then
                                wcRecover.addUser(possible_contacts.Substring(0, possible_contacts.Length - 1), "", iCnt, "", rcd_Cnt)
                            Else
                                If nick_name_contact = "" Then
                                    ind_unknown_contact = ind_unknown_contact + 1
                                    wcRecover.addUser("未知联系人 " & ind_unknown_contact, possible_contacts, iCnt, "", rcd_Cnt)
                                Else
                                    ind_no_time = ind_no_time + 1
                                    wcRecover.addUser("未已知 " & ind_no_time, possible_contacts, iCnt, nick_name_contact, rcd_Cnt)
                                End If

                            End If
                        Else
                            ' With no candidates and no nickname, the chain is still registered,
                            ' under a numbered placeholder.
                            ind_unknown_contact = ind_unknown_contact + 1
                            wcRecover.addUser("未知联系人 " & ind_unknown_contact, possible_contacts, iCnt, "", rcd_Cnt)
                        End If

                    Else
                        ' Pages flagged by commercialAnalysis or contactAnalysis1 chain with every
                        ' later unchained Chat_ page that has the same contact, with no time test.
                        ' Under Option Compare Text that comparison ignores case.
                        For jCnt As Integer = iCnt + 1 To UBound(wcRecover.wcPgAnalysis)
                            If wcRecover.wcPgAnalysis(jCnt).table_name.StartsWith("Chat_") And wcRecover.wcPgAnalysis(jCnt).chain_next = 0 And wcRecover.wcPgAnalysis(iCnt).contact = wcRecover.wcPgAnalysis(jCnt).contact Then
                                wcRecover.wcPgAnalysis(front_rcrd).chain_next = jCnt
                                rcd_Cnt = rcd_Cnt + wcRecover.wcPgAnalysis(jCnt).record_count
                                front_rcrd = jCnt
                            End If
                        Next
                        wcRecover.wcPgAnalysis(front_rcrd).chain_next = -1
                        ' front_rcrd's contact equals the head's, since only equal contacts were
                        ' linked.
                        wcRecover.addUser(wcRecover.wcPgAnalysis(front_rcrd).contact, "", iCnt, "", rcd_Cnt)
                    End If
                End If
            Next
        Catch ex As Exception
            ' Any failure shows a generic message and leaves the chains built so far.
            MsgBox("Exception thrown")
        End Try
    End Function

    ''' <summary>
    ''' Intersects two ;-terminated lists, keeping the order of the first; "a;b;c;" and "c;a;" give
    ''' "a;c;". contacts1 must end in ; because its last character is cut before splitting.
    ''' contacts2 is wrapped in ; so its last entry matches even without one.
    ''' </summary>
    Private Function common_contacts(ByVal contacts1 As String, ByVal contacts2 As String) As String
        Dim shared_contacts As String
        If contacts1 = "" Or contacts2 = "" Then Return ""
        Dim contacts1_colla() As String = contacts1.Substring(0, contacts1.Length - 1).Split(";"c)
        For i As Integer = 0 To UBound(contacts1_colla)
            If (";" & contacts2 & ";").Contains(";" & contacts1_colla(i) & ";") Then shared_contacts = shared_contacts & contacts1_colla(i) & ";"
        Next
        Return shared_contacts
    End Function
    ''' <summary>
    ''' Exchanges two entries through Clone; used by the sort in contactAnalysis4.
    ''' </summary>
    Private Function swapAnalysis(ByVal i As Integer, ByVal k As Integer)
        Dim tmp_wcAnalysis As wcPageAnalysis = wcRecover.wcPgAnalysis(i).Clone()
        wcRecover.wcPgAnalysis(i) = wcRecover.wcPgAnalysis(k).Clone()
        wcRecover.wcPgAnalysis(k) = tmp_wcAnalysis
    End Function

    ''' <summary>
    ''' Gives the suffix of a user's chat table name: 32 lowercase hex characters of the MD5 of the
    ''' UTF-8 name.
    ''' </summary>
    Private Function GetMd5Hash(ByVal input As String) As String


        ' Convert the input string to a byte array and compute the hash.
        Dim data As Byte()
        Dim md5Hash As System.Security.Cryptography.MD5 = System.Security.Cryptography.MD5.Create()
        data = md5Hash.ComputeHash(System.Text.Encoding.UTF8.GetBytes(input))

        ' Create a new Stringbuilder to collect the bytes
        ' and create a string.
        Dim sBuilder As New System.Text.StringBuilder()

        ' Loop through each byte of the hashed data 
        ' and format each one as a hexadecimal string.
        Dim i As Integer
        For i = 0 To data.Length - 1
            ' x2 pads to two lowercase digits, so byte 10 gives 0a.
            sBuilder.Append(data(i).ToString("x2"))
        Next i

        ' Return the hexadecimal string.
        Return sBuilder.ToString()


    End Function 'GetMd5Hash
End Class
