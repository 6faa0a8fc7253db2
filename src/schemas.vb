Option Explicit On

''' <summary>One table's record layout.</summary>
Public Class schema
End Class

''' <summary>The record layouts the program knows, and the carving of freed cells.</summary>
Public Class schemas
    Public Shared wc_message_header() As String = {"TableVer", "MesLocalID", "MesSvrID", "CreateTime", "Message", "Status", "ImgStatus", "Type", "Des"}

    Public Function check_Wc_Friend_Freeblock(ByVal fb() As Byte, ByVal freeblock_offset As Integer, ByVal freeblock_size As Integer, ByVal rr As RecoveryResult, ByVal pg_nbr As Integer, ByVal usr_name As String)
    End Function

    Public Function check_Wc_Message_Freeblock(ByVal fb() As Byte, ByVal freeblock_offset As Integer, ByVal freeblock_size As Integer, ByVal rr As RecoveryResult, ByVal pg_nbr As Integer, ByVal usr_name As String)
    End Function

    Public Function check_schemas_freeblock_1st(ByVal start As Long, ByVal fb() As Byte, ByRef header_offset As Integer) As Short
        Return -1
    End Function

    Public Function getHeaderLen(ByVal st As Short) As Short
    End Function

    Public Function getSerial(ByVal st As Short, ByVal i As Integer) As Long
    End Function

    Public Function getSerialLen(ByVal st As Short, ByVal i As Integer) As Short
    End Function
End Class
