Imports System.Data.SQLite
Imports System.Reflection

''' <summary>Made data for the tests: an account's mm.sqlite, folders, and a way into private members.</summary>
Public Module TestData
    ''' <summary>Friend's columns, in the order schemas keeps for a Friend record.</summary>
    Public Const FriendColumns As String = "UsrName TEXT PRIMARY KEY, NickName TEXT, Uin INTEGER, Email TEXT, Mobile TEXT, Sex INTEGER, FullPY TEXT, ShortPY TEXT, Img TEXT, Type INTEGER, LastChatTime INTEGER, Draft TEXT"
    Public Const ChatColumns As String = "TableVer INTEGER DEFAULT 1, MesLocalID INTEGER PRIMARY KEY AUTOINCREMENT, MesSvrID INTEGER DEFAULT 0, CreateTime INTEGER DEFAULT 0, Message TEXT, Status INTEGER DEFAULT 0, ImgStatus INTEGER DEFAULT 0, Type INTEGER, Des INTEGER"

    ''' <summary>A new empty folder, with TEMP pointed at a temp folder holding workingdir.</summary>
    Public Function NewDir() As String
        Dim dir As String = Path.Combine(Path.GetTempPath(), "melroVel-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(dir)
        Environment.SetEnvironmentVariable("TEMP", Path.GetTempPath().TrimEnd("/"c))
        Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "workingdir"))
        Return dir
    End Function

    ''' <summary>Opens (making it if needed) a database that leaves deleted content in place.</summary>
    Public Function OpenDb(ByVal file As String) As SQLiteConnection
        Dim cn As New SQLiteConnection("Data Source=" & file)
        cn.Open()
        Exec(cn, "PRAGMA secure_delete=OFF")
        Exec(cn, "CREATE TABLE IF NOT EXISTS Friend (" & FriendColumns & ")")
        Return cn
    End Function

    Public Sub Exec(ByVal cn As SQLiteConnection, ByVal sql As String, ParamArray values() As Object)
        Using cmd As New SQLiteCommand(sql, cn)
            For i As Integer = 0 To values.Length - 1
                cmd.Parameters.AddWithValue("@p" & i, values(i))
            Next
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    Public Sub AddFriend(ByVal cn As SQLiteConnection, ByVal usrName As String, ByVal nickName As String, Optional ByVal sex As Integer = 1, Optional ByVal lastChatTime As Long = 0)
        Exec(cn, "INSERT INTO Friend (UsrName, NickName, Uin, Email, Mobile, Sex, FullPY, ShortPY, Img, Type, LastChatTime, Draft) VALUES (@p0, @p1, 0, '', '', @p2, '', '', 'IMG_NO', 3, @p3, '')", usrName, nickName, sex, lastChatTime)
    End Sub

    Public Function ChatTable(ByVal usrName As String) As String
        Return "Chat_" & fileByteProcessor.GetMd5Hash(usrName)
    End Function

    ''' <summary>Adds a message to the friend's Chat_ table, making the table if needed; Status 2 sent, 4 received.</summary>
    Public Sub AddMessage(ByVal cn As SQLiteConnection, ByVal usrName As String, ByVal createTime As Long, ByVal message As String, Optional ByVal type As Integer = 1, Optional ByVal des As Integer = 1)
        Exec(cn, "CREATE TABLE IF NOT EXISTS " & ChatTable(usrName) & " (" & ChatColumns & ")")
        Exec(cn, "INSERT INTO " & ChatTable(usrName) & " (MesSvrID, CreateTime, Message, Status, ImgStatus, Type, Des) VALUES (@p0, @p1, @p2, @p3, 1, @p4, @p5)", createTime, createTime, message, If(des = 0, 2, 4), type, des)
    End Sub

    ''' <summary>A record as the carving lays it out: columns 1 on named by headers.</summary>
    Public Function Record(ByVal headers() As String, ParamArray values() As String) As clsRecord
        Dim rcd As New clsRecord(15)
        For i As Integer = 0 To values.Length - 1
            rcd.sHeader(i + 1) = headers(i)
            rcd.sColumn(i + 1) = values(i)
        Next
        Return rcd
    End Function

    ''' <summary>Shows the form in manual mode on documents, as 浏览... leaves it, with its first account selected.</summary>
    Public Sub ShowFirstAccount(ByVal frm As mainFrm, ByVal documents As String)
        frm.Show()
        frm.btnManualMode.PerformClick()
        frm.txtFolder.Text = documents
        frm.lstWCAccount.Items.AddRange(CallPrivate(frm, "show_wc_accounts", documents))
        frm.lstWCAccount.Items(0).Selected = True
    End Sub

    ''' <summary>Pumps the form's messages until done, failing after 10 seconds.</summary>
    Public Sub WaitFor(ByVal done As Func(Of Boolean), Optional ByVal failure As String = "")
        Dim until As Date = Now.AddSeconds(10)
        While Not done() AndAlso Now < until
            Application.DoEvents()
            Threading.Thread.Sleep(20)
        End While
        Assert.True(done(), failure)
    End Sub

    ''' <summary>Calls a member of obj, private or not.</summary>
    Public Function CallPrivate(ByVal obj As Object, ByVal name As String, ParamArray args() As Object) As Object
        Return obj.GetType().InvokeMember(name, BindingFlags.InvokeMethod Or BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.Public, Nothing, obj, args)
    End Function

    Public Function GetPrivate(ByVal obj As Object, ByVal name As String) As Object
        Return obj.GetType().GetField(name, BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.Public).GetValue(obj)
    End Function

    Public Sub SetPrivate(ByVal obj As Object, ByVal name As String, ByVal value As Object)
        obj.GetType().GetField(name, BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.Public).SetValue(obj, value)
    End Sub
End Module
