Public Class CarveTests
    ''' <summary>Runs freeBlock as Processfile does: on a _copy.sqlite file, for Friend and the user's Chat_ table.</summary>
    Private Function Carve(ByVal db As String, ByVal usrName As String) As RecoveryResult
        Dim copy As String = db.Replace(".sqlite", "_copy.sqlite")
        File.Copy(db, copy, True)
        Dim rr As New RecoveryResult
        ' Another program may hold the file open for reading and writing.
        Using holder As New FileStream(copy, FileMode.Open, FileAccess.ReadWrite, FileShare.ReadWrite)
            Dim reader As New fileByteProcessor(copy)
            Dim processor As New freeBlock(copy, rr, reader, 0)
            processor.readFreeblocks("Friend", "")
            processor.readFreeblocks(ChatTable(usrName), usrName)
            reader.close()
        End Using
        Return rr
    End Function

    Private Function Values(ByVal rr As RecoveryResult, ByVal page As String, ByVal header As String) As String()
        Return rr.xmlPgSet.SelectNodes("/pageset/page[" & page & "]/record/column[header='" & header & "']/data").Cast(Of XmlNode).Select(Function(n) n.InnerText).ToArray()
    End Function

    <Fact>
    Public Sub DeletedFriendsAndMessagesAreCarvedFromFreeblocks()
        Dim db As String = Path.Combine(NewDir(), "mm.sqlite")
        ' Message 2 is long enough that its payload-length varint takes 2 bytes.
        Dim long2 As String = StrDup(60, "话")
        Using cn = OpenDb(db)
            For Each name In {"alice", "bob", "carol", "dave", "erin", "frank", "gina", "hugo", "ivan"}
                AddFriend(cn, name, name.ToUpper(), If(name = "erin", 2, 1))
            Next
            For i As Integer = 1 To 6
                AddMessage(cn, "alice", 1500000000 + i, "message " & i & If(i = 2, long2, ""), des:=i Mod 2)
            Next
            ' Cells lie in reverse order of insertion. Freeing dave before erin leaves an older
            ' freeblock header on dave's cell; freeing hugo before gina leaves gina its cell header, to
            ' be found where hugo's lost UsrName ends; freeing message 5 before 4 leaves 4 its cell header.
            For Each sql In {"DELETE FROM Friend WHERE UsrName='bob'", "DELETE FROM Friend WHERE UsrName='dave'", "DELETE FROM Friend WHERE UsrName='erin'", "DELETE FROM Friend WHERE UsrName='hugo'", "DELETE FROM Friend WHERE UsrName='gina'"}
                Exec(cn, sql)
            Next
            For Each id In {2, 5, 4}
                Exec(cn, "DELETE FROM " & ChatTable("alice") & " WHERE MesLocalID=@p0", id)
            Next
        End Using

        Dim rr As RecoveryResult = Carve(db, "alice")

        Assert.Equal({"hugo", "gina", "erin", "dave", "bob"}, Values(rr, "@table_name='Friend' and @user_name=''", "UsrName"))
        Assert.Equal({"HUGO", "GINA", "ERIN", "DAVE", "BOB"}, Values(rr, "@table_name='Friend'", "NickName"))
        Assert.Equal({"1", "1", "2", "1", "1"}, Values(rr, "@table_name='Friend'", "Sex"))
        Assert.Equal({"IMG_NO", "IMG_NO", "IMG_NO", "IMG_NO", "IMG_NO"}, Values(rr, "@table_name='Friend'", "Img"))
        Assert.Equal({"message 5", "message 4", "message 2" & long2}, Values(rr, "@table_name='Chat_' and @user_name='alice'", "Message"))
        Assert.Equal({"1500000005", "1500000004", "1500000002"}, Values(rr, "@table_name='Chat_'", "CreateTime"))
        Assert.Equal({"1", "0", "0"}, Values(rr, "@table_name='Chat_'", "Des"))
        Assert.Equal({"null", "null", "null"}, Values(rr, "@table_name='Chat_'", "MesLocalID"))
    End Sub

    <Fact>
    Public Sub CellsFittingNoLayoutOrTheMessageRuleAreNotKept()
        Dim db As String = Path.Combine(NewDir(), "mm.sqlite")
        Dim insert As String = " (CreateTime, Message, Status, Type, Des) VALUES (@p0, @p1, @p2, 1, 1)"
        Using cn = OpenDb(db)
            AddMessage(cn, "bob", 1500000001, "live")
            Exec(cn, "INSERT INTO " & ChatTable("bob") & insert, 1500000002, DBNull.Value, 4)
            AddMessage(cn, "bob", 1500000003, "live")
            AddMessage(cn, "bob", 1500000004, "kept")
            Exec(cn, "INSERT INTO " & ChatTable("bob") & insert, 1500000005, "bad status", 3)
            Exec(cn, "INSERT INTO " & ChatTable("bob") & insert, 1000, "too old", 4)
            AddMessage(cn, "bob", 1500000007, StrDup(150, "x"))
            AddMessage(cn, "bob", 1500000008, "live")
            ' A new cell takes the tail of the freeblock it goes into, so message 7's body no
            ' longer fits inside its freeblock.
            Exec(cn, "DELETE FROM " & ChatTable("bob") & " WHERE MesLocalID=7")
            AddMessage(cn, "bob", 1500000009, "live")
            ' Message 2 has no text where the layout wants it. 4, 5 and 6 merge into one freeblock, kept
            ' last since cells lie in reverse order of insertion.
            Exec(cn, "DELETE FROM " & ChatTable("bob") & " WHERE MesLocalID IN (2, 4, 5, 6)")
        End Using

        Assert.Equal({"kept"}, Values(Carve(db, "bob"), "@table_name='Chat_'", "Message"))
    End Sub

    <Fact>
    Public Sub FreelistPagesOfDeletedMessagesAreReadWhole()
        Dim db As String = Path.Combine(NewDir(), "mm.sqlite")
        ' Message 50 spills onto two overflow pages, and its text's serial type takes a 3-byte varint.
        Dim long50 As String = "message 50 " & StrDup(8400, "y")
        Using cn = OpenDb(db)
            AddFriend(cn, "alice", "Alice", lastChatTime:=1500000100)
            For i As Integer = 1 To 100
                AddMessage(cn, "alice", 1500000000 + i, If(i = 50, long50, "message " & i & " " & StrDup(90, "x")))
            Next
            Exec(cn, "DELETE FROM " & ChatTable("alice") & " WHERE MesLocalID BETWEEN 10 AND 90")
        End Using

        Using frm As New mainFrm
            CallPrivate(frm, "Processfile", db)
            Dim rr As RecoveryResult = GetPrivate(frm, "wcRecover")
            Assert.Contains("message 60 " & StrDup(90, "x"), Values(rr, "@table_name='Chat_' and @user_name=''", "Message"))
            Assert.Contains(long50, Values(rr, "@table_name='Chat_' and @user_name=''", "Message"))
        End Using
    End Sub
End Class
