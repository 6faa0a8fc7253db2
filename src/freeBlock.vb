' Carves remnants of deleted records from the freeblocks of an SQLite table's b-tree. The root
' page number comes from an SQL query on sqlite_master, while page bytes come from the shared
' fileByteProcessor. readFreeblocks checks the root page's type: an interior root has each child
' page and its rightmost page visited, and a leaf root is handled alone. Each leaf page's
' freeblock chain is passed to a schemas carver chosen by the table name, together with the page
' number and user name held in fields. A running page count is reported through pageProcessed.
Option Compare Text
Option Strict Off
Imports System.Text
Imports System.Data.SQLite
Public Class freeBlock
    Private dbPath As String
    Private pg_size As Integer
    Private pg_count As Integer
    Private pgInfo As clsPageInfo
    Private xmlRecovery As RecoveryResult
    Private header_offset_within_cell As Short
    Private header_length_within_cell As Short
    Private tSchema As schema
    Private tName As String
    Private current_Page_No As Integer
    Private current_User_Name As String
    Private mmFR As fileByteProcessor
    ''' <summary>
    ''' Carries the running page count so a caller can show progress.
    ''' </summary>
    Public Event pageProcessed(ByVal processed_pgs As Integer)
    ''' <summary>
    ''' Starts from the count passed to the constructor, so progress adds up across several
    ''' instances that share one total.
    ''' </summary>
    Private processed_pgs As Integer
    Public Sub New(ByVal Filename As String, ByVal xmlRec As RecoveryResult, ByVal mmFileReader As fileByteProcessor, ByVal passed_Pgs As Integer)
        ' The SQL queries use a path with the copy suffix removed, for example "msg_copy.sqlite"
        ' becomes "msg.sqlite", while page bytes are read through mmFR.
        dbPath = Filename.Replace("_copy.sqlite", ".sqlite")
        mmFR = mmFileReader
        pg_size = mmFR.getPageSize()
        pg_count = mmFR.getPageCount
        xmlRecovery = xmlRec
        processed_pgs = passed_Pgs
    End Sub
    ''' <summary>
    ''' Returns the root page of the named table, or 0 when no row matches or any step throws.
    ''' </summary>
    Public Function getRootPgNbr(ByVal table_name As String) As Integer
        Dim cmd As SQLiteCommand = New SQLiteCommand()
        Dim cn As SQLiteConnection
        Dim RootPg As Integer
        Try
            cn = New SQLiteConnection("Data Source=" & dbPath)
            cmd.CommandText = "select rootpage from sqlite_master where type='table' and tbl_name=@tbl_name"
            cmd.Parameters.AddWithValue("@tbl_name", table_name)
            cn.Open()
            cmd.Connection = cn
            Dim dtr1 As SQLiteDataReader = cmd.ExecuteReader()
            While (dtr1.Read())
                ' The first matching row wins, and its decimal value is narrowed to Integer
                ' through late conversion.
                RootPg = dtr1.GetDecimal(dtr1.GetOrdinal("rootpage"))
                Exit While
            End While
            dtr1.Close()
            cmd.Dispose()
            cn.Close()
            GC.Collect()
            Return RootPg
        Catch ex As Exception
            cmd.Dispose()
            cn.Close()
            GC.Collect()
            Return 0
        End Try
    End Function
    ''' <summary>
    ''' Sets the same two fields that readFreeblocks sets, and must be called before
    ''' readFreeblocks_Interior or readFreeblocks_Leaf is called directly, since Process_freeblock
    ''' chooses its carver from tName.
    ''' </summary>
    Public Function setTableUsrName(ByVal table_name As String, ByVal usr_name As String)
        tName = table_name
        current_User_Name = usr_name
    End Function
    ''' <summary>
    ''' Errors are swallowed, so a missing table (root 0) or an unreadable page just yields nothing.
    ''' </summary>
    Public Function readFreeblocks(ByVal table_name As String, ByVal usr_name As String)
        Try
            Dim PNo As Integer = getRootPgNbr(table_name)
            Dim Typ As Short = mmFR.getPageType(PNo)
            tName = table_name
            current_User_Name = usr_name
            ' 5 is the SQLite interior table b-tree page type and 13 the leaf table page type;
            ' other root types are ignored.
            If Typ = 5 Then
                readFreeblocks_Interior(PNo)
            End If
            If Typ = 13 Then
                readFreeblocks_Leaf(PNo)
            End If
        Catch ex As Exception
        End Try
    End Function
    Public Function readFreeblocks_Interior(ByVal pg_nbr As Integer)
        Dim StartPos As Long = 0
        Dim rightmost_pg_nbr, cell_count, page_content_start As Integer
        Dim bTarget() As Byte = mmFR.readPageBytes(pg_nbr)
        ' Interior page header fields are big-endian: cell count at byte 3, content start at byte
        ' 5, rightmost child pointer at byte 8, and cell pointers begin at byte 12.
        rightmost_pg_nbr = fileByteProcessor.eval_byte_int(bTarget, StartPos + 8, 4)
        cell_count = fileByteProcessor.eval_byte_int(bTarget, StartPos + 3, 2)
        page_content_start = fileByteProcessor.eval_byte_int(bTarget, StartPos + 5, 2)
        Dim cell_Pos, child_pg_nbr As Integer
        For j As Integer = 0 To cell_count - 1
            cell_Pos = fileByteProcessor.eval_byte_int(bTarget, StartPos + 12 + j * 2, 2)
            ' Each interior cell begins with a 4-byte child page number, and the child is handed
            ' to the leaf routine, which skips any page whose type byte is not 13.
            child_pg_nbr = fileByteProcessor.eval_byte_int(bTarget, StartPos + cell_Pos, 4)
            readFreeblocks_Leaf(child_pg_nbr)
        Next
        readFreeblocks_Leaf(rightmost_pg_nbr)
        processed_pgs = processed_pgs + 1
        ' Raised only when processed_pgs times 100 is a multiple of pg_count, for example a count
        ' of 3 with 300 pages gives 300 Mod 300 = 0.
        If processed_pgs * 100 Mod pg_count = 0 Then
            RaiseEvent pageProcessed(processed_pgs)
        End If
    End Function
    Public Function readFreeblocks_Leaf(ByVal pg_nbr As Integer)
        ' Stored so the carvers can tag recovered data with its page.
        current_Page_No = pg_nbr
        Process_freeblocks_withinapage(pg_nbr)
        processed_pgs = processed_pgs + 1
        ' Unlike the interior path, every leaf raises the event.
        RaiseEvent pageProcessed(processed_pgs)
    End Function
    Private Sub Process_freeblocks_withinapage(ByVal pg_nbr As Integer)
        Dim eachPage() As Byte = mmFR.readPageBytes(pg_nbr)
        Dim page_Type_Code As Integer = eachPage(0)
        Dim freeblock_Offset As Integer
        If page_Type_Code = 13 Then
            ' Bytes 1 and 2 of a leaf header give the first freeblock offset big-endian, for
            ' example 0x01 and 0x2C give 300, and 0 means the page has no freeblocks.
            freeblock_Offset = eachPage(1) * 256 + eachPage(2)
            If freeblock_Offset > 0 Then Process_freeblock(pg_nbr, freeblock_Offset)
        End If
        GC.Collect()
    End Sub
    Private Sub Process_freeblock(ByVal pg_nbr As Integer, ByVal freeblock_offset As Integer)
        Dim next_freeblock_Offset, freeblock_Size As Integer
        Dim bTarget() As Byte
        Dim visited_Offsets As New System.Collections.Generic.HashSet(Of Integer)
        Try
            bTarget = mmFR.readPageBytes(pg_nbr)
            ' The loop stops on a zero offset, when the 4-byte freeblock header would run past the
            ' page, or when HashSet.Add returns False for an offset already seen, which breaks
            ' cyclic chains.
            Do While freeblock_offset > 0 AndAlso freeblock_offset + 3 < bTarget.Length AndAlso visited_Offsets.Add(freeblock_offset)
                ' Each freeblock starts with a 2-byte next-freeblock offset and a 2-byte size that
                ' counts those 4 header bytes.
                next_freeblock_Offset = bTarget(freeblock_offset) * 256 + bTarget(freeblock_offset + 1)
                freeblock_Size = bTarget(freeblock_offset + 2) * 256 + bTarget(freeblock_offset + 3)
                ' Only a "Friend" table (compared case-insensitively) or a table prefixed "Chat_"
                ' is carved, and any other name only walks the chain.
                If StrComp(tName, "Friend", vbTextCompare) = 0 Then
                    Dim msgSchema As schemas = New schemas
                    Call msgSchema.check_Wc_Friend_Freeblock(bTarget, freeblock_offset, freeblock_Size, xmlRecovery, current_Page_No, "")
                ElseIf tName.StartsWith("Chat_") Then
                    Dim msgSchema As schemas = New schemas
                    Call msgSchema.check_Wc_Message_Freeblock(bTarget, freeblock_offset, freeblock_Size, xmlRecovery, current_Page_No, current_User_Name)
                End If
                freeblock_offset = next_freeblock_Offset
            Loop
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Tries to rebuild one record at Startpos from a freeblock, matched against a known schema,
    ''' and keeps it only when its fields look like a message row.
    ''' </summary>
    Private Sub Process_record_freeblock(ByVal fb() As Byte, ByVal Startpos As Long)
        Dim data_length As Integer
        Dim skip_the_other_contents_in_freeblock As Boolean
        Dim serial_Type_Length As Integer
        Dim header_length_of_freeblock_header As Integer
        Dim dataContent(15) As String
        Dim freeblock_carved_value As schemas
        freeblock_carved_value = New schemas
        Dim db_cell_startposition_withdb_InFreeb As Long
        Dim st As Short 'schema_type_index
        Dim FieldData As String

        st = freeblock_carved_value.check_schemas_freeblock_1st(Startpos, fb, header_length_of_freeblock_header)
        ' -1 means no known schema matched the bytes.
        If st = -1 Then Return
        header_length_within_cell = freeblock_carved_value.getHeaderLen(st)
        ' The header offset is reported by the schema match through its ByRef argument.
        header_offset_within_cell = header_length_of_freeblock_header
        Dim current_field_nbr As Short = 1
        Dim offset_within_cell As Short = 0
        db_cell_startposition_withdb_InFreeb = Startpos + header_offset_within_cell + header_length_within_cell
        Do While offset_within_cell < header_length_within_cell
            ' The first 4 bytes of a freeblock are overwritten by its next pointer and size, so
            ' serial types in that range come from the matched schema and only later ones are read
            ' as varints.
            If header_offset_within_cell + offset_within_cell >= 4 Then
                serial_Type_Length = fileByteProcessor.Eval_varint(fb, Startpos + header_offset_within_cell + offset_within_cell)
                offset_within_cell = offset_within_cell + fileByteProcessor.len_varint(fb, (Startpos + header_offset_within_cell + offset_within_cell))
            Else
                serial_Type_Length = freeblock_carved_value.getSerial(st, current_field_nbr - 1)
                ' here we should also plus the offset properly.
                offset_within_cell = offset_within_cell + freeblock_carved_value.getSerialLen(st, current_field_nbr - 1)
            End If
            If serial_Type_Length = 0 Then
                FieldData = "null"
            End If
            If serial_Type_Length >= 1 And serial_Type_Length <= 4 Then
                data_length = serial_Type_Length
                FieldData = fileByteProcessor.eval_byte_int(fb, db_cell_startposition_withdb_InFreeb, data_length)
                db_cell_startposition_withdb_InFreeb = db_cell_startposition_withdb_InFreeb + data_length
            End If
            If serial_Type_Length = 5 Then
                data_length = 6
                FieldData = fileByteProcessor.eval_byte_int(fb, db_cell_startposition_withdb_InFreeb, data_length)
                db_cell_startposition_withdb_InFreeb = db_cell_startposition_withdb_InFreeb + data_length
            End If
            ' Serial type 6 (8-byte integer) is not decoded, and the whole record is abandoned.
            If serial_Type_Length = 6 Then
                data_length = 8
                skip_the_other_contents_in_freeblock = True
                Exit Do
            End If
            ' Serial type 7 is an 8-byte float, skipped and stored as an empty string.
            If serial_Type_Length = 7 Then
                data_length = 8
                FieldData = ""
                db_cell_startposition_withdb_InFreeb = db_cell_startposition_withdb_InFreeb + data_length
            End If
            If serial_Type_Length = 8 Then
                data_length = 0
                FieldData = 0
                db_cell_startposition_withdb_InFreeb = db_cell_startposition_withdb_InFreeb + data_length
            End If
            If serial_Type_Length = 9 Then
                data_length = 0
                FieldData = 1
                db_cell_startposition_withdb_InFreeb = db_cell_startposition_withdb_InFreeb + data_length
            End If
            ' Even types of 12 or more are blobs of (N-12)/2 bytes, for example 20 gives 4.
            If serial_Type_Length >= 12 And serial_Type_Length Mod 2 = 0 Then
                data_length = (serial_Type_Length - 12) / 2
                Dim ib As Integer
                Dim t2(data_length) As Byte
                For ib = 0 To data_length - 1
                    t2(ib) = fb(db_cell_startposition_withdb_InFreeb + ib)
                Next
                FieldData = Encoding.UTF8.GetString(t2)
                db_cell_startposition_withdb_InFreeb = db_cell_startposition_withdb_InFreeb + data_length
            End If
            ' Odd types of 13 or more are text of (N-13)/2 bytes, for example 23 gives 5.
            If serial_Type_Length >= 13 And serial_Type_Length Mod 2 = 1 Then
                data_length = (serial_Type_Length - 13) / 2
                Dim ij As Integer
                Dim t2(data_length) As Byte
                For ij = 0 To data_length - 1
                    t2(ij) = fb(db_cell_startposition_withdb_InFreeb + ij)
                Next
                FieldData = Encoding.UTF8.GetString(t2)
                db_cell_startposition_withdb_InFreeb = db_cell_startposition_withdb_InFreeb + data_length
            End If
            ' Fields fill indexes 1 through 15, so index 0 stays empty and at most 15 fields are
            ' kept.
            dataContent(current_field_nbr) = FieldData
            current_field_nbr = current_field_nbr + 1
            If current_field_nbr > 15 Then Exit Do
        Loop
        If skip_the_other_contents_in_freeblock = True Then Return
        If IsNumeric(dataContent(4)) And IsNumeric(dataContent(6)) Then
            ' Field 4 must be a second count above 1300000000 and field 6 must be 2 or 4; anything
            ' else is treated as a false match.
            If CLng(dataContent(4)) > 1300000000 And (CLng(dataContent(6)) = 2 Or CLng(dataContent(6)) = 4) Then
            Else
                Return
            End If
        Else
            Return
        End If
        Dim cTime As String
        Dim senderTmp As String
        Dim dateTmp As DateTime
        Dim msgTmp As String
        Dim dtStart As New System.DateTime(1970, 1, 1, 0, 0, 0)
        ' Type 2 gets a fixed sender label, and type 4 gets a name taken from the text or a second
        ' fixed label.
        If dataContent(6) = 2 Then
            senderTmp = "我"
        Else
            'dataContent(6) = 4, and WX_ID found
            If CLng(dataContent(8)) = 1 And dataContent(5).IndexOf(":") > 0 Then
                ' When field 8 is 1 and field 5 holds a colon after its first character, the text
                ' before the colon is the sender, for example "abc:hello" gives "abc" plus a fixed
                ' suffix.
                senderTmp = dataContent(5).Substring(0, dataContent(5).IndexOf(":")) & "(群聊)"
            Else
                senderTmp = "对方"
            End If
        End If
        ' Field 4 is read as seconds after the 1970 epoch, with no time zone change.
        dateTmp = dtStart.AddSeconds(dataContent(4))
        cTime = dateTmp.ToString("yyyy-MM-dd HH:mm:ss")
        If CLng(dataContent(8)) = 1 And dataContent(5).IndexOf(":") > 0 Then
            ' With the same condition, the message is the text after the first colon, so
            ' "abc:hello" gives "hello".
            msgTmp = dataContent(5).Substring(dataContent(5).IndexOf(":") + 1)
        Else
            msgTmp = dataContent(5)
        End If
    End Sub

End Class
