''' <summary>A friend with a chat, and the time range of the messages still in its table.</summary>
Public Class wcUserInfo
    Public UsrName As String
    Public NickName As String
    Public LastChatTime As Long
    Public MinChatTime As Long
    Public MaxChatTime As Long
End Class
