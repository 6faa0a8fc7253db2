''' <summary>
''' Checks the HTML mainFrm writes into its browser text boxes for live chats, recovered friends and
''' recovered messages. Each test builds data either as an mm.sqlite through TestData or as a
''' RecoveryResult filled page by page. It places that data in the form's private fields, then
''' selects a tree node through ShowNode and waits for a marker in the browser text. In trial mode,
''' texts keep two characters followed by asterisks and time lines read x/xx/xx xx:xx:xx, so the
''' 2014 year of the timestamps never appears.
''' </summary>
Public Class ViewTests
    Private Shared ReadOnly FriendHeaders() As String = {"UsrName", "NickName", "Uin", "Email", "Mobile", "Sex", "FullPY", "ShortPY", "Img", "Type", "LastChatTime", "Draft"}

    ''' <summary>
    ''' chain_next leads to another entry of wcPgAnalysis: Chained(7, 1) leads to the entry at index
    ''' 1, page 9, whose -1 ends the chain, so page 9's "Next page" is shown after page 7's
    ''' messages.
    ''' </summary>
    Private Shared Function Chained(ByVal pg_nbr As Long, ByVal chain_next As Integer) As wcPageAnalysis
        Return New wcPageAnalysis With {.pg_nbr = pg_nbr, .table_name = "Chat_", .chain_next = chain_next}
    End Function

    Private Shared Function BrowserText(ByVal frm As mainFrm, ByVal browser As String) As String
        ' Each browser text box is a private field named with a leading underscore, for example
        ' _chromeBrowser.
        Return CType(GetPrivate(frm, "_" & browser), TextBox).Text
    End Function

    ''' <summary>
    ''' The tree's parent is its tab page, so that tab is selected first. The default marker
    ''' "bubbled" appears in both bubble classes, so any shown message ends the wait.
    ''' </summary>
    Private Shared Function ShowNode(ByVal frm As mainFrm, ByVal tree As TreeView, ByVal node As TreeNode, ByVal browser As String, Optional ByVal shows As String = "bubbled") As String
        frm.Panel2.Visible = True
        frm.existTab.SelectedTab = tree.Parent
        tree.SelectedNode = node
        WaitFor(Function() BrowserText(frm, browser).Contains(shows))
        Return BrowserText(frm, browser)
    End Function

    <Fact>
    Public Sub FriendsChatHasTimeLinesBubblesByDesTrialMaskingAndGroupSpeakersNickname()
        Dim documents As String = Path.Combine(NewDir(), "Documents")
        Dim db As String = Path.Combine(ModeTests.MakeAccount(documents, "wxid_me"), "DB", "mm.sqlite")
        Using cn = OpenDb(db)
            AddFriend(cn, "wxid_amy", "Amy")
            AddFriend(cn, "9@chatroom", "Club")
            AddMessage(cn, "wxid_amy", 1400000000, "Hello Amy", des:=0)
            AddMessage(cn, "wxid_amy", 1400000060, "Hi there", des:=1)
            AddMessage(cn, "wxid_amy", 1400000300, "Bye now", des:=1)
            AddMessage(cn, "9@chatroom", 1400000000, "wxid_amy:hello club")
        End Using
        Using frm As New mainFrm
            ShowFirstAccount(frm, documents)
            ' What the analysis leaves for this view: the copy's name and the friends' nodes.
            SetPrivate(frm, "mmFilePath", db.Replace(".sqlite", "_copy.sqlite"))
            frm.tvFriends.Nodes.AddRange(CallPrivate(frm, "showExistedInfo", db))

            Dim html As String = ShowNode(frm, frm.tvFriends, frm.tvFriends.Nodes(0), "chromeBrowser")
            ' Des 0 gives bubbledRight and Des 1 gives bubbledLeft. Hi follows Hello by 60
            ' seconds, so no time line separates them.
            Assert.Contains("<div class='bubbledRight'>He******</div><div class='bubbledLeft'>Hi******</div><div class='send_receive_time'>", html)
            Assert.Contains("x/xx/xx xx:xx:xx</div><div class='bubbledLeft'>By******</div>", html)
            ' Worked count: one time line comes before Hello, none before Hi 60 s later, and one
            ' before Bye 300 s after Hello, giving 2.
            Assert.Equal(2, html.Split({"send_receive_time'>"}, StringSplitOptions.None).Length - 1)
            Assert.DoesNotContain("2014", html)

            ' Registered mode shows group text unmasked and replaces the wxid_amy: prefix with the
            ' nickname Amy.
            SetPrivate(frm, "isRegistered", True)
            html = ShowNode(frm, frm.tvFriends, frm.tvFriends.Nodes(1), "chromeBrowser")
            Assert.Contains("<div class='bubbledLeft'>Amy:hello club</div>", html)
        End Using
    End Sub

    <Fact>
    Public Sub DeletedFriendsListTheValidRecordsMaskedWithTheirSexIcon()
        NewDir()
        Dim recovered As New RecoveryResult
        recovered.addNewPage(5, "Friend", "")
        ' Values fill columns from 1 in FriendHeaders order, so "2" lands in Sex.
        recovered.addRecord(5, Record(FriendHeaders, "wxid_gone", "Carol", "0", "", "", "2"))
        recovered.addRecord(5, Record(FriendHeaders, "", ""))
        Using frm As New mainFrm
            frm.Show()
            SetPrivate(frm, "wcRecover", recovered)
            ' The friend listing has no bubbles, so the wait uses its box class instead.
            Dim html As String = ShowNode(frm, frm.tvRecycle, frm.tvRecycle.Nodes("ndContacts"), "recycleBrowser", "class='box'")
            Assert.Contains("/pages/pix/nv1.png' class='attachment-wt-medium-thumb wp-post-image'/></div><div class='right'><div>Ca********</div><div class='date'>wx********</div><div class='number'>1</div>", html)
            ' The record with an empty UsrName and NickName must not be listed, so no second entry
            ' is numbered.
            Assert.DoesNotContain("'number'>2<", html)
        End Using
    End Sub

    <Fact>
    Public Sub DeletedMessagesFollowTheChainWithTimeLinesBubblesByDesAndTrialMasking()
        NewDir()
        Dim recovered As New RecoveryResult
        recovered.addNewPage(7, "Chat_", "")
        recovered.addRecord(7, Record(schemas.wc_message_header, "1", "1", "0", "1400000000", "Mine deleted", "2", "1", "1", "0"))
        recovered.addRecord(7, Record(schemas.wc_message_header, "1", "2", "0", "1400000060", "Theirs deleted", "4", "1", "1", "1"))
        recovered.addRecord(7, Record(schemas.wc_message_header, "1", "3", "0", "1400000300", "Later deleted", "4", "1", "1", "1"))
        recovered.addNewPage(9, "Chat_", "")
        recovered.addRecord(9, Record(schemas.wc_message_header, "1", "4", "0", "1400000900", "Next page", "2", "1", "1", "0"))
        recovered.wcPgAnalysis = {Chained(7, 1), Chained(9, -1)}
        ' The contact node added below uses wxid_amy as its key, matching this user.
        recovered.addUser("wxid_amy", "", 0, "", 4)
        Using frm As New mainFrm
            frm.Show()
            SetPrivate(frm, "wcRecover", recovered)
            Dim contact As TreeNode = frm.tvRecycle.Nodes("ndMessage").Nodes.Add("wxid_amy", "Amy(4)")

            Dim html As String = ShowNode(frm, frm.tvRecycle, contact, "recycleBrowser")
            Assert.Contains("<div class='bubbledRight'>Mi******</div><div class='bubbledLeft'>Th******</div><div class='send_receive_time'>", html)
            Assert.Contains("x/xx/xx xx:xx:xx</div><div class='bubbledLeft'>La******</div>", html)
            Assert.Contains("<div class='bubbledRight'>Ne******</div>", html)
            Assert.DoesNotContain("2014", html)
        End Using
    End Sub

    <Fact>
    Public Sub NothingRecoveredShowsTheRecoverFailPage()
        Using frm As New mainFrm
            frm.Show()
            SetPrivate(frm, "wcRecover", New RecoveryResult)
            SetPrivate(frm, "isRegistered", True) ' in trial a MsgBox follows
            CallPrivate(frm, "Processrecovery")
            ' With nothing recovered, the recycle browser holds exactly the recover_fail resource
            ' and nothing else.
            Assert.Equal(Global.melroVel.My.Resources.recover_fail, BrowserText(frm, "recycleBrowser"))
        End Using
    End Sub
End Class
