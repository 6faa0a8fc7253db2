Imports System.Diagnostics

''' <summary>The analysis of recovered message pages: kind, contact, candidates and chains.</summary>
Public Class AnalysisTests
    ''' <summary>
    ''' Tests that fill a RecoveryResult with carved message pages and build a small account
    ''' database, then run wcIntelligientAnalysis, either whole through Analysis() or one step at a
    ''' time, and check each page's kind, contact, candidate lists and chain links, and the users it
    ''' registers. Every fixture time is an offset from T, so a friend's LastChatTime or a message's
    ''' CreateTime can fall before, inside or after a page's time range. The step tests call
    ''' typeAnalysis first, then contactAnalysis1, or commercialAnalysis and then contactAnalysis3.
    ''' contactAnalysis4 runs on page analyses written by hand.
    ''' </summary>
    Private Const T As Long = 1500000000

    ''' <summary>A recovered page (table "Chat_", as a freelist page is) holding (time, message) pairs as the carving lays them out.</summary>
    Private Sub AddPage(ByVal rr As RecoveryResult, ByVal pg_nbr As Long, ParamArray timesAndMessages() As Object)
        ' The page must exist before addRecord is called on it; no user name is given.
        rr.addNewPage(pg_nbr, "Chat_", "")
        For k As Integer = 0 To timesAndMessages.Length - 1 Step 2
            ' Values follow wc_message_header in order, with CreateTime 4th and Message 5th;
            ' Status "4" and a time above 1300000000 (T is 1500000000) are what carve's keep rule
            ' asks of a real message.
            rr.addRecord(pg_nbr, Record(schemas.wc_message_header, "1", "0", "0", CStr(timesAndMessages(k)), timesAndMessages(k + 1), "4", "1", "1", "1"))
        Next
    End Sub

    ''' <summary>
    ''' An account: alice (messages only long after T), bob (one at T+10), carl (last chat before T),
    ''' chatrooms 111 (dave, at T+7000), 222 (erin, at T+7500), 333 (last chat before T), and the
    ''' commercial newsapp and shop.
    ''' </summary>
    Private Function MakeAccount() As String
        Dim db As String = Path.Combine(NewDir(), "mm.sqlite")
        Using cn = OpenDb(db)
            ' Each entry is "UsrName,NickName,LastChatTime offset,message offset,message text";
            ' e.g. carl has LastChatTime T-100 and one message at T-100, before every page below.
            For Each f In {"alice,Alice,9000,8000,later", "bob,Bob,9000,10,kept", "carl,Carl,-100,-100,old",
                           "111@chatroom,Family,9000,7000,dave:" & vbLf & "kept", "222@chatroom,Work,9000,7500,erin:" & vbLf & "kept",
                           "333@chatroom,Old,-100,-100,ivy:" & vbLf & "old", "newsapp,News,9000,8000,news", "shop,Shop,9000,8000,<msg><appmsg/></msg>"}
                Dim v() As String = f.Split(","c)
                AddFriend(cn, v(0), v(1), lastChatTime:=T + CLng(v(2)))
                ' Each friend gets exactly one message; chatroom messages start with "speaker:"
                ' and a line feed, as in group pages.
                AddMessage(cn, v(0), T + CLng(v(3)), v(4))
            Next
        End Using
        Return db
    End Function

    ''' <summary>The registered users, each "name@chain_entry(record_count)".</summary>
    Private Function Users(ByVal rr As RecoveryResult, ByVal name As Func(Of String, String)) As String
        Dim list As New List(Of String)
        For Each user As XmlElement In rr.xmlWCValidUsers.SelectNodes("/users/user")
            ' The result keeps the order of the user nodes in xmlWCValidUsers.
            list.Add(name(user.InnerText) & "@" & user.GetAttribute("chain_entry") & "(" & user.GetAttribute("record_count") & ")")
        Next
        Return String.Join(" ", list)
    End Function

    Private Function Analysed(ByVal rr As RecoveryResult, ByVal pg_nbr As Long) As wcPageAnalysis
        ' First throws when no analysis has this page number, which fails the test.
        Return rr.wcPgAnalysis.First(Function(a) a.pg_nbr = pg_nbr)
    End Function

    <Fact>
    Public Sub AnalysisRegistersEachDeletedConversationUnderItsContactsNickname()
        Dim db As String = MakeAccount()
        Dim rr As New RecoveryResult
        AddPage(rr, 9, T + 2000, "dave:" & vbLf & "hello", T + 2010, "dave:" & vbLf & "again")
        AddPage(rr, 3, T, "hi", T + 20, "how are you")
        AddPage(rr, 4, T + 100, "fine", T + 110, "good")
        AddPage(rr, 12, T + 4000, "erin:" & vbLf & "meeting")
        ' The pages are added out of time order, with page 9 first.
        Call New wcIntelligientAnalysis(rr, db).Analysis()
        ' Pages 3 and 4 are alice's alone and 80 seconds apart; each group page finds its chatroom by its speaker.
        Using frm As New mainFrm
            ' Finalizers run first so handles left by earlier connections are closed before
            ' counting, and the count after getNickName must be the same, so the lookup leaves no
            ' file open on db.
            GC.Collect()
            GC.WaitForPendingFinalizers()
            Dim before As Integer = OpenHandles(db)
            ' Alice's chain starts at entry 0 and holds 2+2 records from pages 3 and 4.
            Assert.Equal("Alice@0(4) Family@2(2) Work@3(1)", Users(rr, Function(u) CStr(CallPrivate(frm, "getNickName", u, db))))
            Assert.Equal(before, OpenHandles(db))
        End Using
    End Sub

    ''' <summary>How many of this process's file descriptors are open on file.</summary>
    Private Function OpenHandles(ByVal file As String) As Integer
        ' Lists /proc/<pid>/fd entries whose link points at file, so this works only where /proc
        ' exists.
        Using find As Process = Process.Start(New ProcessStartInfo("find", "/proc/" & Process.GetCurrentProcess().Id & "/fd -lname " & file) With {.UseShellExecute = False, .RedirectStandardOutput = True})
            Return find.StandardOutput.ReadToEnd().Split({vbLf}, StringSplitOptions.RemoveEmptyEntries).Length
        End Using
    End Function

    <Fact>
    Public Sub ADamagedDatabaseIsReportedAndTheWindowStaysUsable()
        Dim documents As String = Path.Combine(NewDir(), "Documents")
        ' 4096 'x' bytes lack the SQLite file header, so opening the account's database fails.
        File.WriteAllText(Path.Combine(ModeTests.MakeAccount(documents, "wxid_bad"), "DB", "mm.sqlite"), StrDup(4096, "x"))
        Dim shown As New List(Of String)
        Dim timer As New Timer With {.Interval = 100}
        ' Runs on each tick: it records and closes every open form other than mainFrm, so a dialog
        ' from the failed analysis cannot block the test.
        AddHandler timer.Tick, Sub()
                                   For Each dialog As Form In Application.OpenForms.Cast(Of Form)().Where(Function(f) Not TypeOf f Is mainFrm).ToList()
                                       shown.Add(dialog.GetType().Name)
                                       dialog.Close()
                                   Next
                               End Sub
        Using frm As New mainFrm
            ShowFirstAccount(frm, documents)
            timer.Start()
            Try
                frm.btnAnalysis.PerformClick()
                ' Usable means btnBack is enabled again after the error was shown.
                WaitFor(Function() frm.btnBack.Enabled AndAlso shown.Count > 0, "the analysis did not end usably with a message")
                ' Exactly one dialog is expected, and no friend is added to the tree.
                Assert.Equal({"MessageBoxForm"}, shown)
                Assert.Equal(0, frm.tvFriends.Nodes.Count)
            Finally
                ' Disposed even when an assertion fails, so the timer does not go on closing
                ' forms.
                timer.Dispose()
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub XmlOtherThanMediaInAPagesFirstRecordMakesItCommercialWithCommercialCandidates()
        Dim rr As New RecoveryResult
        ' Only page 3 has appmsg XML in its first record; page 4's XML is an image, and page 5's
        ' XML is in its second record.
        AddPage(rr, 3, T, "<msg><appmsg><title>sale</title></appmsg></msg>", T + 1, "hi")
        AddPage(rr, 4, T + 500, "<msg><img src=""a""/></msg>")
        AddPage(rr, 5, T + 1000, "hi", T + 1001, "<msg><appmsg/></msg>")
        Dim analyser As New wcIntelligientAnalysis(rr, MakeAccount())
        analyser.typeAnalysis()
        analyser.commercialAnalysis()
        analyser.contactAnalysis3()
        Assert.True(Analysed(rr, 3).isCommercial And Analysed(rr, 3).no_time_success_guess)
        ' A commercial page's candidates are the friends whose messages are commercial, newsapp
        ' and shop, and not the ordinary friends of page 5.
        Assert.Equal("newsapp;shop;", Analysed(rr, 3).possible_contacts)
        Assert.False(Analysed(rr, 4).isCommercial Or Analysed(rr, 5).isCommercial)
        Assert.Equal("alice;bob;carl;", Analysed(rr, 5).possible_contacts)
        Assert.True(wcIntelligientAnalysis.isXML("<msg><img src=""a""/></msg>"))
        Assert.False(wcIntelligientAnalysis.isXML("a<b"))
    End Sub

    <Fact>
    Public Sub AnySpeakerPrefixedRecordMakesAGroupPageWhoseChatroomIsFoundBySpeakerOrToUserName()
        Dim rr As New RecoveryResult
        ' One speaker prefix in any record makes the page a group page; its chatroom comes from
        ' tousername, here 444@chatroom.
        AddPage(rr, 3, T, "hello", T + 1, "zed:" & vbLf & "<msg><appmsg tousername=""444@chatroom""/></msg>")
        ' "x:y" inside XML is not a speaker prefix, so the page stays one-to-one with no contact.
        AddPage(rr, 4, T + 500, "<msg><a>x:y</a></msg>")
        AddPage(rr, 5, T + 1000, "me", T + 1001, "erin:" & vbLf & "hi")
        Dim analyser As New wcIntelligientAnalysis(rr, MakeAccount())
        analyser.typeAnalysis()
        analyser.contactAnalysis1()
        Assert.Equal({1, 0, 1}, rr.wcPgAnalysis.Select(Function(a) a.pg_type))
        Assert.Equal({"444@chatroom", "", "222@chatroom"}, rr.wcPgAnalysis.Select(Function(a) a.contact))
    End Sub

    <Fact>
    Public Sub OneToOneContactComesFromFromUserNameCdataNameAndAddedFriendText()
        Dim rr As New RecoveryResult
        AddPage(rr, 3, T, "<msg fromusername = ""frank""><appmsg/></msg>")
        AddPage(rr, 4, T + 1, "hi", T + 2, "<msg><fromusername><![CDATA[gina]]></fromusername></msg>")
        AddPage(rr, 5, T + 3, "<msg><name><![CDATA[Alice]]></name></msg>")
        AddPage(rr, 6, T + 4, "你已添加了Bob，你们现在可以对话啦！")
        AddPage(rr, 7, T + 5, "你已添加了Stranger，你们现在可以对话啦！")
        AddPage(rr, 8, T + 6, "<msg><pushmail><content>mail</content></pushmail></msg>")
        Dim analyser As New wcIntelligientAnalysis(rr, MakeAccount())
        analyser.typeAnalysis()
        analyser.contactAnalysis1()
        ' The CDATA name "Alice" and the added-friend text with "Bob" resolve to the UsrNames
        ' alice and bob; "Stranger" matches no friend, so the page gets the unknown-contact name
        ' and keeps the nickname.
        Assert.Equal({"frank", "gina", "alice", "bob", "未已知", "<pushmail>"}, rr.wcPgAnalysis.Select(Function(a) a.contact))
        Assert.Equal("Stranger", Analysed(rr, 7).nick_name_contact)
        Assert.Equal({False, False, True, False, False, True}, rr.wcPgAnalysis.Select(Function(a) a.no_time_success_guess))
    End Sub

    <Fact>
    Public Sub CandidatesWhoseLastChatIsEarlierOrWhoseTableHasMessagesInThePagesTimeRangeAreExcluded()
        Dim rr As New RecoveryResult
        AddPage(rr, 3, T, "hi", T + 20, "how are you")
        AddPage(rr, 4, T + 7000, "nobody:" & vbLf & "hi", T + 7005, "nobody:" & vbLf & "bye")
        Dim db As String = MakeAccount()
        ' dan's table is empty and eve has none: neither has messages in any time range.
        Using cn = OpenDb(db)
            AddFriend(cn, "dan", "Dan", lastChatTime:=T + 9000)
            AddFriend(cn, "eve", "Eve", lastChatTime:=T + 9000)
            Exec(cn, "CREATE TABLE " & ChatTable("dan") & " (" & ChatColumns & ")")
        End Using
        Call New wcIntelligientAnalysis(rr, db).Analysis()
        ' On page 3 (T to T+20), bob has a message at T+10, inside the range, and carl's last chat
        ' is T-100, earlier. alice's only message, at T+8000, lies outside the range, so alice
        ' stays possible.
        Assert.Equal("bob;carl;", Analysed(rr, 3).exclusive_contacts)
        Assert.Equal("alice;dan;eve;", Analysed(rr, 3).possible_contacts)
        ' On page 4 (T+7000 to T+7005), 111@chatroom has a message at T+7000 and 333's last chat
        ' is earlier. 222's message at T+7500 is outside, so only group chats are weighed for a
        ' group page.
        Assert.Equal("111@chatroom;333@chatroom;", Analysed(rr, 4).exclusive_contacts)
        Assert.Equal("222@chatroom;", Analysed(rr, 4).possible_contacts)
    End Sub

    <Fact>
    Public Sub PagesChainWhenTheGapIsUnder150SecondsWithACommonCandidateOrWhenTheyShareAContentContact()
        Dim rr As New RecoveryResult
        Dim analyser As New wcIntelligientAnalysis(rr, "")
        ' Each entry is "min offset,max offset,contact,candidates"; a page's record_count is its
        ' index plus one.
        Dim pages() As String = {"0,10,,bob;", "159,170,,bob;carl;", "320,330,,bob;", "400,410,,dan;fay;", "480,490,,erin;",
                                 "500,510,<pushmail>,", "90000,90010,<pushmail>,"}
        rr.wcPgAnalysis = pages.Select(Function(p, i)
                                           Dim v() As String = p.Split(","c)
                                           Return New wcPageAnalysis With {.pg_nbr = i, .table_name = "Chat_", .record_count = i + 1, .min_time = T + CLng(v(0)), .max_time = T + CLng(v(1)),
                                               .contact = v(2), .possible_contacts = v(3), .no_time_success_guess = v(2) <> ""}
                                       End Function).ToArray()
        ' The last page's contact is a nickname that no friend has.
        rr.wcPgAnalysis = rr.wcPgAnalysis.Concat({New wcPageAnalysis With {.pg_nbr = 7, .table_name = "Chat_", .record_count = 2, .min_time = T + 95000, .max_time = T + 95010, .contact = "未已知", .nick_name_contact = "Stranger"}}).ToArray()
        analyser.contactAnalysis4()
        ' Pages 0 and 1 are 149 seconds apart and share bob, so they form one chain of 1+2=3
        ' records. Page 2 starts 150 seconds after page 1 and begins a new chain. Page 3 shares no
        ' candidate with its neighbours and has two candidates, so it gets a numbered unknown
        ' name. Pages 5 and 6 share <pushmail> despite a gap of 89490 seconds, giving 6+7=13
        ' records.
        Assert.Equal("bob@0(3) bob@2(3) 未知联系人 1@3(4) erin@4(5) <pushmail>@5(13) 未已知 1@7(2)", Users(rr, Function(u) u))
        Assert.Equal("Stranger", rr.xmlWCValidUsers.SelectSingleNode("/users/user[.='未已知 1']/@nick_name").Value)
        ' Linked pages point forward (0 to 1, 5 to 6). Every page that is not linked forward holds
        ' -1, the end of a chain, including single pages.
        Assert.Equal({1, -1, -1, -1, -1, 6, -1, -1}, rr.wcPgAnalysis.Select(Function(a) a.chain_next))
    End Sub
End Class
