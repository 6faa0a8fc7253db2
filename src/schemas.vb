Option Explicit On

''' <summary>One table's record layout.</summary>
Public Class schema
    Public column_names() As String
    ' The serial type each column is expected to hold: 0 NULL, 1 to 9 an integer, 13 text. It
    ' also stands in for a serial type that the freeblock header overwrote.
    Public serial_types() As Long
    ' The bytes of serial types in a record header, one for each column. The header-length
    ' varint before them is not counted.
    Public header_len As Short
End Class

''' <summary>The record layouts the program knows, and the carving of freed cells.</summary>
Public Class schemas
    Public Shared wc_message_header() As String = {"TableVer", "MesLocalID", "MesSvrID", "CreateTime", "Message", "Status", "ImgStatus", "Type", "Des"}
    ' Index 0 is the Friend table and index 1 a Chat_ table. TableVer holds 1, stored as
    ' serial type 9, and MesLocalID is the integer primary key, stored as NULL.
    Private Shared layouts() As schema = {
        New schema With {.column_names = {"UsrName", "NickName", "Uin", "Email", "Mobile", "Sex", "FullPY", "ShortPY", "Img", "Type", "LastChatTime", "Draft"}, .serial_types = {13, 13, 1, 13, 13, 1, 13, 13, 13, 1, 1, 13}, .header_len = 12},
        New schema With {.column_names = wc_message_header, .serial_types = {9, 0, 1, 1, 13, 1, 1, 1, 1}, .header_len = 9}}

    Public Function check_Wc_Friend_Freeblock(ByVal fb() As Byte, ByVal freeblock_offset As Integer, ByVal freeblock_size As Integer, ByVal rr As RecoveryResult, ByVal pg_nbr As Integer, ByVal usr_name As String)
        carve(0, "Friend", fb, freeblock_offset, freeblock_size, rr, pg_nbr, usr_name)
    End Function

    Public Function check_Wc_Message_Freeblock(ByVal fb() As Byte, ByVal freeblock_offset As Integer, ByVal freeblock_size As Integer, ByVal rr As RecoveryResult, ByVal pg_nbr As Integer, ByVal usr_name As String)
        carve(1, "Chat_", fb, freeblock_offset, freeblock_size, rr, pg_nbr, usr_name)
    End Function

    ''' <summary>
    ''' The layout that the first cell of the freeblock at start fits, or -1 when none does.
    ''' header_offset is then where the cell's serial types begin.
    ''' </summary>
    Public Function check_schemas_freeblock_1st(ByVal start As Long, ByVal fb() As Byte, ByRef header_offset As Integer) As Short
        Dim serials(15) As Long
        For st As Short = 0 To UBound(layouts)
            If readHeader(st, fb, start, start + fileByteProcessor.eval_byte_int(fb, start + 2, 2), serials, header_offset) <> -1 Then Return st
        Next
        Return -1
    End Function

    Public Function getHeaderLen(ByVal st As Short) As Short
        Return layouts(st).header_len
    End Function

    Public Function getSerial(ByVal st As Short, ByVal i As Integer) As Long
        Return layouts(st).serial_types(i)
    End Function

    Public Function getSerialLen(ByVal st As Short, ByVal i As Integer) As Short
        Return fileByteProcessor.Decode_varint_len(layouts(st).serial_types(i))
    End Function

    ''' <summary>
    ''' Adjacent freed cells merge into one freeblock, so records are carved one after another
    ''' until one fits no more. Messages are kept under the rule of Process_record_freeblock.
    ''' </summary>
    Private Sub carve(ByVal st As Short, ByVal table_name As String, ByVal fb() As Byte, ByVal freeblock_offset As Integer, ByVal freeblock_size As Integer, ByVal rr As RecoveryResult, ByVal pg_nbr As Integer, ByVal usr_name As String)
        Dim block_end As Integer = freeblock_offset + freeblock_size
        Dim cell_start As Integer = freeblock_offset
        Dim serials(15), next_serials(15) As Long
        Dim header_offset, body, record_end, text_len As Integer
        Do While cell_start < block_end
            ' The first cell lost its first 4 bytes to the freeblock header. A later cell lost them
            ' to an older freeblock header if it was freed before the cell ahead of it, and else
            ' keeps them; either way they are read as lost.
            body = readHeader(st, fb, cell_start, block_end, serials, header_offset)
            If body = -1 Then Exit Do
            ' A text serial type that was lost has lost its length too. The right length ends the
            ' record at the freeblock's end, or where the next record fits.
            If header_offset < 4 And getSerial(st, 0) >= 13 Then
                record_end = body
                For i As Integer = 2 To layouts(st).header_len
                    record_end = record_end + bodyLen(serials(i))
                Next
                ' The next record's header is sought closest to its cell's start first: found
                ' further in, it would be the same header seen from a cell start too early.
                For next_h As Integer = 2 To 6
                    For text_len = 0 To 57
                        If record_end + text_len = block_end Then Exit For
                        If record_end + text_len < block_end AndAlso headerAt(st, fb, record_end + text_len, next_h, block_end, next_serials) <> -1 Then Exit For
                    Next
                    If text_len <= 57 Then Exit For
                Next
                If text_len > 57 Then Exit Do
                serials(1) = 13 + 2 * text_len
            End If
            Dim Row As New clsRecord(15)
            For i As Integer = 1 To layouts(st).header_len
                Row.sHeader(i) = layouts(st).column_names(i - 1)
                Row.sColumn(i) = columnValue(fb, body, serials(i))
                body = body + bodyLen(serials(i))
            Next
            cell_start = body
            Dim keep As Boolean = (st = 0)
            If Not keep AndAlso IsNumeric(Row.sColumn(4)) AndAlso IsNumeric(Row.sColumn(6)) Then
                keep = CLng(Row.sColumn(4)) > 1300000000 AndAlso (CLng(Row.sColumn(6)) = 2 OrElse CLng(Row.sColumn(6)) = 4)
            End If
            If keep Then
                If rr.getPage(pg_nbr) Is Nothing Then rr.addNewPage(pg_nbr, table_name, usr_name)
                rr.addRecord(pg_nbr, Row)
            End If
        Loop
    End Sub

    ''' <summary>
    ''' Finds the record header of the cell at cell_start and fills serials (from index 1).
    ''' Returns where the record body begins, or -1 when the cell fits no header of layout st.
    ''' The header follows the payload-length and rowid varints, which are lost, so it may begin
    ''' at any of bytes 2 to 6.
    ''' </summary>
    Private Function readHeader(ByVal st As Short, ByVal fb() As Byte, ByVal cell_start As Integer, ByVal block_end As Integer, ByVal serials() As Long, ByRef header_offset As Integer) As Integer
        Dim body As Integer
        For h As Integer = 2 To 6
            body = headerAt(st, fb, cell_start, h, block_end, serials)
            If body <> -1 Then
                header_offset = h + 1
                Return body
            End If
        Next
        Return -1
    End Function

    ''' <summary>
    ''' Reads a record header that begins h bytes into the cell. Its header-length varint is one
    ''' byte for these layouts. A serial type in the cell's first 4 bytes comes from the layout.
    ''' Returns where the body begins, or -1 when the serial types do not fit the layout or the
    ''' body runs past the freeblock.
    ''' </summary>
    Private Function headerAt(ByVal st As Short, ByVal fb() As Byte, ByVal cell_start As Integer, ByVal h As Integer, ByVal block_end As Integer, ByVal serials() As Long) As Integer
        Dim pos As Integer = h + 1
        Dim body_len As Long = 0
        For i As Integer = 1 To layouts(st).header_len
            If cell_start + pos >= block_end Then Return -1
            If pos < 4 Then
                serials(i) = getSerial(st, i - 1)
                pos = pos + getSerialLen(st, i - 1)
            Else
                serials(i) = fileByteProcessor.Eval_varint(fb, cell_start + pos)
                pos = pos + fileByteProcessor.len_varint(fb, cell_start + pos)
            End If
            ' Integer or NULL where the layout expects an integer, text where it expects text.
            If getSerial(st, i - 1) < 12 Then
                If serials(i) = 7 Or serials(i) > 9 Then Return -1
            ElseIf serials(i) < 13 Or serials(i) Mod 2 = 0 Then
                Return -1
            End If
            body_len = body_len + bodyLen(serials(i))
        Next
        If h >= 4 AndAlso fb(cell_start + h) <> pos - h Then Return -1
        If cell_start + pos + body_len > block_end Then Return -1
        Return cell_start + pos
    End Function

    ' The bytes a serial type takes in the record body.
    Private Function bodyLen(ByVal serial As Long) As Long
        Select Case serial
            Case 1 To 4
                Return serial
            Case 5
                Return 6
            Case 6, 7
                Return 8
            Case Is >= 12
                Return (serial - 12) \ 2
        End Select
        Return 0
    End Function

    ' A column's value, written as Process_record writes it.
    Private Function columnValue(ByVal fb() As Byte, ByVal at As Integer, ByVal serial As Long) As String
        Select Case serial
            Case 0
                Return "null"
            Case 1 To 6
                Return fileByteProcessor.eval_byte_int(fb, at, bodyLen(serial))
            Case 7
                Return ""
            Case 8
                Return "0"
            Case 9
                Return "1"
        End Select
        Return System.Text.Encoding.UTF8.GetString(fb, at, bodyLen(serial))
    End Function
End Class
