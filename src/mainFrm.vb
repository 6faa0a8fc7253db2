Option Compare Text

Imports System.IO
Imports System.Xml
Imports System.Data.SQLite
Imports System.Text.RegularExpressions
Imports Manzana

Public Class mainFrm
    ''' <summary>
    ''' Window title passed to every message box the form shows.
    ''' </summary>
    Dim app_title As String = "iWe 微信查看恢复大师"

    ''' <summary>
    ''' Database page size in bytes. Processfile reads it from header bytes 16–17 of the copied
    ''' database file (SQLite file format). Every page offset and the overflow-page copy loop depend
    ''' on it.
    ''' </summary>
    Dim page_size As Long
    ''' <summary>
    ''' Total page count from header bytes 28–31. report_Pg_Processed divides by it to scale
    ''' progress, so it must be set before any page is processed.
    ''' </summary>
    Dim page_count As Long
    ''' <summary>
    ''' Page number of the first freelist trunk page, from header bytes 32–35. Zero means no
    ''' freelist, and then the trunk walk is skipped.
    ''' </summary>
    Dim freelist_first_page As Long
    Dim freelist_page_count As Integer
    Dim freeblock_first_page As Integer
    Dim header_offset_within_cell As Int16
    Dim header_length_within_cell As Int16
    Dim text_encoding As Int16
    ''' <summary>
    ''' Bytes reserved at the end of each page, from header byte 20. Localsize subtracts it from
    ''' page_size to get the usable page size.
    ''' </summary>
    Dim Reserv_region As Integer
    Dim strPath As String
    Dim htmlContent As String


    ''' <summary>
    ''' Number of page elements in the recovery result. Processrecovery sets it after analysis and
    ''' shows the failure page when it is zero.
    ''' </summary>
    Dim stat_Total As Integer
    ''' <summary>
    ''' Smallest and largest timestamp column seen among accepted recovered rows. Zero means nothing
    ''' has been seen yet, and btnAnalysis_Click resets both to zero before each run.
    ''' </summary>
    Dim stat_Min As Long
    Dim stat_Max As Long

    ''' <summary>
    ''' Set at load from the registration check and changed by btnReg_Click. When False, names,
    ''' times and messages are masked throughout the form.
    ''' </summary>
    Dim isRegistered As Boolean

    Dim ResourceFilePathPrefix As String

    Dim ProgressMax As Integer
    Dim ProgressIndicator As Integer
    ''' <summary>
    ''' Pages handled so far during recovery. It is increased here and overwritten by the freeBlock
    ''' pageProcessed event, and it drives the first 30 percent of the progress bar.
    ''' </summary>
    Dim Processed_Pgs As Integer

    ''' <summary>
    ''' User names from the Friend table, in the same order as the tree nodes built by
    ''' showExistedInfo. tvFriends_AfterSelect_1 indexes it by the selected node's index.
    ''' </summary>
    Dim userName() As String

    ''' <summary>
    ''' Argument for bwRecovery: carries the path of the database to analyse into the worker thread.
    ''' </summary>
    Public Class ArgumentType
        Public mmFile As String
    End Class

    ''' <summary>
    ''' Argument for bwLoginWC: carries the chosen Documents folder into the worker that lists
    ''' accounts.
    ''' </summary>
    Public Class loginWCArg
        Public dataPath As String
    End Class

    ''' <summary>
    ''' Registered as the script object "mp3player" on chromeBrowser. The onclick handlers written
    ''' by convertMsg call play, playvideo and playrotate on it.
    ''' </summary>
    Private Class amrPlayer
        Public Sub play(ByVal amrpath As String)
            ' The raw audio file cannot be played directly, so it is first rewritten and
            ' converted. An empty result from a failed conversion leaves the player with an empty
            ' URL.
            amrpath = convertAud2MP3(amrpath)


            Dim player As WMPLib.WindowsMediaPlayer = New WMPLib.WindowsMediaPlayerClass
            player.URL = amrpath
            player.controls.play()
        End Sub

        Public Sub playvideo(ByVal videoPath As String)
            ' Double quotes are removed because the path is wrapped in quotes on the ffplay
            ' command line below, and an embedded quote would split the argument.
            videoPath = videoPath.Replace(Chr(34), "")
            Dim myprocess As New Process
            ' ffplay.exe must sit in the application's startup folder. The process starts without
            ' a console window and ends when playback finishes.
            myprocess.StartInfo.FileName = Application.StartupPath & "\ffplay.exe"
            myprocess.StartInfo.Arguments = "-autoexit -i " & Chr(34) & videoPath & Chr(34) & " -window_title " & Chr(34) & "播放视频" & Chr(34)
            myprocess.StartInfo.UseShellExecute = False
            myprocess.StartInfo.CreateNoWindow = True
            myprocess.Start()
        End Sub


        Public Sub playrotate(ByVal videoPath As String)
            ' The rotation dialog supplies an angle in degrees. Nothing is played unless the user
            ' confirms with OK.
            Dim Dialog As New rotatefrm
            If Dialog.ShowDialog() = System.Windows.Forms.DialogResult.OK Then
                videoPath = videoPath.Replace(Chr(34), "")
                Dim myprocess As New Process
                myprocess.StartInfo.FileName = Application.StartupPath & "\ffplay.exe"

                ' The angle is passed to ffplay's rotate filter as degrees times PI/180. For
                ' example, 90 becomes "rotate=90*(PI/180)".
                myprocess.StartInfo.Arguments = "-autoexit -i " & Chr(34) & videoPath & Chr(34) & " -vf " & Chr(34) & "rotate=" & Dialog.degree & "*(PI/180) " & Chr(34) & " -window_title " & Chr(34) & "播放视频" & Chr(34)
                myprocess.StartInfo.UseShellExecute = False
                myprocess.StartInfo.CreateNoWindow = True
                myprocess.Start()
            End If
        End Sub


        ''' <summary>
        ''' Converts a raw audio file to an MP3 in the temp working folder and returns its path, or
        ''' "" on any failure. It first builds the intermediate file with convertAud2Amr.
        ''' </summary>
        Private Function convertAud2MP3(ByVal audPath As String) As String
            Try
                Dim newamr As String = convertAud2Amr(audPath)
                If newamr <> "" Then

                    Dim myprocess As New Process
                    myprocess.StartInfo.FileName = Application.StartupPath & "\ffmpeg.exe"


                    ' ffmpeg picks the output format from the extension, so the target path is the
                    ' intermediate file's path with .amr replaced by .mp3.
                    myprocess.StartInfo.Arguments = "-i " & Chr(34) & newamr & Chr(34) & " " & Chr(34) & newamr.Replace(".amr", ".mp3") & Chr(34)
                    myprocess.StartInfo.UseShellExecute = False
                    myprocess.StartInfo.CreateNoWindow = True
                    myprocess.Start()
                    ' Blocking until ffmpeg exits ensures the MP3 exists before play hands its
                    ' path to the media player.
                    myprocess.WaitForExit()

                    Return newamr.Replace(".amr", ".mp3")
                Else
                    Return ""
                End If

            Catch ex As Exception
                Return ""
            End Try
        End Function

        ''' <summary>
        ''' Copies the audio file into TEMP\workingdir with six fixed bytes in front, and returns
        ''' the new path. Any read, write or path error returns "".
        ''' </summary>
        Private Function convertAud2Amr(ByVal audPath As String) As String
            Try
                Dim aud As Stream = File.Open(audPath, FileMode.Open)
                ' The upper bound is Length + 6, so the array holds Length + 7 bytes: six header
                ' bytes, the file body, and one trailing zero byte that is written out too.
                Dim aud_byte(aud.Length + 6) As Byte
                aud_byte(0) = &H23
                aud_byte(1) = &H21
                aud_byte(2) = &H41
                aud_byte(3) = &H4D
                aud_byte(4) = &H52
                aud_byte(5) = &HA
                ' The file body is placed after the six header bytes.
                aud.Read(aud_byte, 6, aud.Length)
                aud.Close()
                aud = Nothing

                Dim amrpath As String = audPath
                ' This keeps the 32 characters before the last backslash plus the file name.
                ' Stripping the backslashes then makes a flat name. For example, "…\<32-char
                ' folder>\15.aud" becomes "<32-char folder>15.amr". A parent folder name shorter
                ' than 32 characters makes Substring throw, and the function returns "".
                amrpath = amrpath.Substring(amrpath.LastIndexOf("\") - 32)
                amrpath = amrpath.Replace("\", "")
                amrpath = Environment.GetEnvironmentVariable("TEMP") & "\workingdir\" & amrpath.Replace(".aud", ".amr")
                Dim tmp_file As Stream = File.Create(amrpath)
                tmp_file.Write(aud_byte, 0, aud_byte.Length)
                tmp_file.Close()
                tmp_file = Nothing

                Return amrpath
            Catch ex As Exception
                Return ""
            End Try


        End Function

    End Class

    Private Sub mainFrm_FormClosing(ByVal sender As System.Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        ' Setting this first stops the owner-drawn tree views from painting while the form tears
        ' down.
        noRedraw = True
        ' The temp working folder holds converted audio, copied images and generated HTML for this
        ' session. It is deleted recursively on close and recreated in mainFrm_Load.
        If Directory.Exists(Environment.GetEnvironmentVariable("TEMP") & "\workingdir") Then
            Directory.Delete(Environment.GetEnvironmentVariable("TEMP") & "\workingdir", True)
        End If
    End Sub
    ''' <summary>
    ''' Runs on the UI thread after the recovery worker finishes. When no page elements were
    ''' recovered it loads the failure page into the deleted-records browser, and unregistered users
    ''' get a warning.
    ''' </summary>
    Private Sub Processrecovery()
        stat_Total = wcRecover.xmlPgSet.SelectNodes("/pageset/page").Count
        If stat_Total = 0 Then
            htmlContent = My.Resources.recover_fail
            recycleBrowser.LoadHtml(htmlContent)
        End If
        Application.DoEvents()
        If Not isRegistered Then
            MsgBox("您正在使用本软件的试用版，试用版无法显示完整的微信聊天记录，请使用正式版查看完整的聊天记录！", MsgBoxStyle.Critical, app_title)
        End If
    End Sub
    ''' <summary>
    ''' Runs on the bwRecovery worker thread. It collects friend user names from the live database
    ''' and copies the database file. It then parses the copy's header, walks the freelist and scans
    ''' free blocks of the Friend table and each chat table. Finally it runs the analyser and builds
    ''' the friend tree nodes. Exceptions are re-thrown so RunWorkerCompleted sees them in e.Error.
    ''' </summary>
    Private Sub Processfile(ByVal FilePath As String)
        Try
            Dim selCommand As New SQLiteCommand
            Dim userNames() As String
            Dim userCount As Integer

            ' All byte-level scanning works on this copy. mmFilePath is also what getDBFile maps
            ' back to the original file name.
            mmFilePath = FilePath.Replace(".sqlite", "_copy.sqlite")
            File.Copy(FilePath, mmFilePath, True)

            ' The live file is opened only to read the Friend list. The connection is closed
            ' before byte scanning starts on the copy.
            Dim mmDBCon As New SQLiteConnection("Data Source=" & FilePath)
            mmDBCon.Open()
            selCommand.Connection = mmDBCon
            selCommand.CommandText = "select count(*) from Friend"
            userCount = selCommand.ExecuteScalar
            selCommand.Dispose()

            If userCount > 0 Then
                ' The array is sized from the count query, and the reader fills it in row order.
                ReDim userNames(userCount - 1)
                Dim ReaderCommand As New SQLiteCommand
                ReaderCommand.CommandText = "select UsrName from Friend"
                ReaderCommand.Connection = mmDBCon
                Dim myReader As SQLiteDataReader = ReaderCommand.ExecuteReader
                Dim UsrCount As Integer = 0
                While myReader.Read
                    userNames(UsrCount) = myReader.GetString(myReader.GetOrdinal("UsrName"))
                    UsrCount += 1
                End While
                ReaderCommand.Dispose()

            End If

            mmDBCon.Close()
            mmDBCon.Dispose()
            mmDBCon = Nothing
            ' The forced collection and DoEvents run after the SQLite connection is closed and
            ' before the copy is opened for byte reading.
            GC.Collect()
            Application.DoEvents()
            mmFileReader = New fileByteProcessor(mmFilePath)

            Dim mmByteHeader() As Byte

            mmByteHeader = mmFileReader.readBytes(0, 50)
            ' Page size is a big-endian two-byte value. For example, bytes 0x10 0x00 give 16 × 256
            ' + 0 = 4096.
            page_size = mmByteHeader(16) * 256 + mmByteHeader(17)


            ' Four-byte big-endian values, built by multiplying each byte by successive powers of
            ' 256.
            page_count = mmByteHeader(28) * 256 * 256 * 256 + mmByteHeader(29) * 256 * 256 + mmByteHeader(30) * 256 + mmByteHeader(31)
            freelist_first_page = mmByteHeader(32) * 256 * 256 * 256 + mmByteHeader(33) * 256 * 256 + mmByteHeader(34) * 256 + mmByteHeader(35)
            freelist_page_count = mmByteHeader(36) * 256 * 256 * 256 + mmByteHeader(37) * 256 * 256 + mmByteHeader(38) * 256 + mmByteHeader(39)
            Reserv_region = mmByteHeader(20)

            ' A fresh result object per run. The trunk walk, the free-block scans and the analyser
            ' all add to it.
            wcRecover = New RecoveryResult

            If freelist_first_page > 0 Then
                ' Freelist page numbers are 1-based, so the byte offset of page N is (N − 1) ×
                ' page_size. For example, page 3 with 4096-byte pages starts at 8192.
                Processtrunkpage((freelist_first_page - 1) * page_size)
            End If

            freeblockProcessor = New freeBlock(mmFilePath, wcRecover, mmFileReader, Processed_Pgs)
            freeblockProcessor.readFreeblocks("Friend", "")

            If userCount > 0 Then
                For i As Integer = 0 To UBound(userNames)
                    ' Chat tables are named "Chat_" plus GetMd5Hash of the friend's user name. The
                    ' user name is passed along so free-block rows can be tied to it.
                    freeblockProcessor.readFreeblocks("Chat_" & fileByteProcessor.GetMd5Hash(userNames(i)), userNames(i))
                Next
            End If
            mmFileReader.close()
            mmFileReader = Nothing


            Analyser = New wcIntelligientAnalysis(wcRecover, mmFilePath)
            Analyser.Analysis()

            ' Friend tree nodes are built from the original database file, not the copy. They are
            ' stored so RunWorkerCompleted can add them on the UI thread.
            array_friends = showExistedInfo(FilePath)

        Catch ex As Exception
            Throw
        End Try
    End Sub
    ''' <summary>
    ''' Adds the leaf count of each freelist trunk page in the chain to ProgressMax. fb must hold
    ''' the whole file, because the next trunk's position is computed as an absolute file offset.
    ''' </summary>
    Private Sub Predict_time_consuming(ByVal fb() As Byte, ByVal Startpos As Long)
        Dim cell_count As Integer = fb(Startpos + 4) * 256 * 256 * 256 + fb(Startpos + 5) * 256 * 256 + fb(Startpos + 6) * 256 + fb(Startpos + 7)
        For i As Integer = 0 To cell_count - 1
            ProgressMax += 1
        Next

        Dim Nexttrunkpage As Long = fb(Startpos) * 256 * 256 * 256 + fb(Startpos + 1) * 256 * 256 + fb(Startpos + 2) * 256 + fb(Startpos + 3)
        If Nexttrunkpage > 0 Then
            Predict_time_consuming(fb, page_size * (Nexttrunkpage - 1))
        End If

    End Sub

    ''' <summary>
    ''' Reads one freelist trunk page at file offset Startpos and processes every leaf page it
    ''' lists. It then follows the chain to the next trunk page.
    ''' </summary>
    Private Sub Processtrunkpage(ByVal Startpos As Long)
        Dim fb() As Byte
        fb = mmFileReader.readBytes(Startpos, page_size)
        ' After the page is loaded into its own buffer, all indexes are relative to that buffer,
        ' so the offset is reset to zero.
        Startpos = 0
        ' Trunk layout: bytes 0–3 hold the next trunk page number, bytes 4–7 the number of leaf
        ' entries, and leaf page numbers follow from byte 8, four bytes each.
        Dim cell_count As Integer = fb(Startpos + 4) * 256 * 256 * 256 + fb(Startpos + 5) * 256 * 256 + fb(Startpos + 6) * 256 + fb(Startpos + 7)
        For i As Integer = 0 To cell_count - 1

            ProgressIndicator += 1

            ' Leaf entry i sits at byte 8 + 4i. For example, entry 2 occupies bytes 16–19.
            Dim leaf_pg_nbr As Long = fb(Startpos + 8 + i * 4) * 256 * 256 * 256 + fb(Startpos + 9 + i * 4) * 256 * 256 + fb(Startpos + 10 + i * 4) * 256 + fb(Startpos + 11 + i * 4)
            Process_leaf_page(leaf_pg_nbr)

        Next

        Dim Nexttrunkpage As Long = fb(Startpos) * 256 * 256 * 256 + fb(Startpos + 1) * 256 * 256 + fb(Startpos + 2) * 256 + fb(Startpos + 3)

        ' A next-trunk value of zero ends the chain. Recursion depth grows with the number of
        ' trunk pages.
        If Nexttrunkpage > 0 Then
            Processtrunkpage(page_size * (Nexttrunkpage - 1))
        End If

        ' A trunk page counts as processed only after all its leaves and all later trunks are
        ' done.
        Processed_Pgs += 1

        report_Pg_Processed()
    End Sub

    ''' <summary>
    ''' Treats the string as seconds since 1970-01-01 and formats it with the current culture. No
    ''' time-zone conversion is applied, so the wall time is UTC.
    ''' </summary>
    Private Function timestamp2readable(ByVal uTime As String) As String
        Dim dtStart As System.DateTime = New DateTime(1970, 1, 1, 0, 0, 0)
        Dim dtResult As DateTime = dtStart.AddSeconds(CDbl(uTime))
        Return dtResult.ToString
    End Function

    ''' <summary>
    ''' Returns how many bytes of a table-leaf cell payload are stored on the page itself. The rest
    ''' goes to overflow pages. U is the usable page size. Payloads up to U − 35 stay local;
    ''' otherwise the result is K when K ≤ U − 35, else M. Example with 4096-byte pages and no
    ''' reserved bytes: U = 4096 and M = (4084 × 32 \ 255) − 23 = 489. For a 5000-byte payload, K =
    ''' 489 + (4511 mod 4092) = 908, so 908 bytes are local.
    ''' </summary>
    Private Function Localsize(ByVal payloadSize As Integer) As Integer
        Dim U = page_size - Reserv_region
        If payloadSize <= U - 35 Then
            Return payloadSize
        Else
            Dim M = ((U - 12) * 32 \ 255) - 23
            Dim K = M + ((payloadSize - M) Mod (U - 4))
            If K > U - 35 Then
                Return M
            Else
                Return K
            End If
        End If
    End Function
    ''' <summary>
    ''' Decodes every cell of a freelist leaf page that is still a table leaf (type byte 0x0D), and
    ''' may then scan its free blocks. Any exception is swallowed, and the page is then not counted
    ''' as processed.
    ''' </summary>
    Private Sub Process_leaf_page(pg_nbr As Integer)
        Dim pg_cells As Long
        Try
            Dim fb() As Byte = mmFileReader.readPageBytes(pg_nbr)
            Dim table_name As String = ""     '返回所属table

            If fb(0) = &HD Then
                ' The cell count is the big-endian value at page-header bytes 3–4.
                pg_cells = fb(3) * 256 + fb(4)
                Dim First_freeblock As Long = fb(5) * 256 + fb(6)
                For i As Long = 0 To pg_cells - 1
                    ' Cell pointers follow the eight-byte leaf header, two bytes each. table_name
                    ' keeps only the value returned for the last cell, so the free-block scan
                    ' below runs only when that last cell was accepted as a chat row.
                    table_name = Process_cell(fb, fb(8 + i * 2) * 256 + fb(9 + i * 2), pg_nbr)
                Next

                'PROCESS FREEBLOCK
                If table_name <> "" Then

                    ' A separate freeBlock instance is used for this single page, so the shared
                    ' freeblockProcessor and its progress event are not involved.
                    Dim fByteReader As New freeBlock(mmFilePath, wcRecover, mmFileReader, Processed_Pgs)
                    fByteReader.setTableUsrName(table_name, "")
                    fByteReader.readFreeblocks_Leaf(pg_nbr)

                End If

            ElseIf fb(0) = &H5 Then
            End If

            Processed_Pgs += 1
            report_Pg_Processed()
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Parses a cell header: payload length varint, rowid varint, then the payload. It works out
    ''' the local part and the first overflow page, then hands the payload to Process_record.
    ''' Returns the table tag from Process_record, or "" on error.
    ''' </summary>
    Private Function Process_cell(ByVal fb() As Byte, ByVal Startpos As Long, ByVal pg_nbr As Integer) As String
        Try
            Dim Record_len As Long
            Dim RowId As Long
            Dim Local_Size As Long
            Dim Overflow As Long

            Record_len = fileByteProcessor.Eval_varint(fb, Startpos)
            ' The varint lengths are needed to step past each varint. The payload begins after
            ' both.
            Dim bytelen_1 As Long = fileByteProcessor.len_varint(fb, Startpos)
            RowId = fileByteProcessor.Eval_varint(fb, Startpos + bytelen_1)
            Dim bytelen_2 As Long = fileByteProcessor.len_varint(fb, Startpos + bytelen_1)

            Local_Size = Localsize(Record_len)

            ' When only part of the payload is local, the four bytes right after the local part
            ' hold the first overflow page number.
            If Local_Size < Record_len Then
                Overflow = fileByteProcessor.eval_byte_int(fb, Startpos + bytelen_1 + bytelen_2 + Local_Size, 4)

            Else
                Overflow = 0
            End If
            Return Process_record(fb, Startpos + bytelen_1 + bytelen_2, Record_len, Local_Size, Overflow, pg_nbr)
        Catch ex As Exception
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' Rebuilds the full record from the local bytes and the overflow chain. It then decodes up to
    ''' 15 columns from the record header's serial types. Rows that look like messages are added to
    ''' wcRecover under pg_nbr, and the function returns "Chat_" for them; otherwise it returns "".
    ''' </summary>
    Private Function Process_record(ByVal fb1() As Byte, ByVal Startpos1 As Long, ByVal Record_len As Long, ByVal Local_size As Long, ByVal Overflow As Long, ByVal pg_nbr As Integer) As String
        Dim content(15) As String
        Dim wrtStr As String
        Dim freeblock As Boolean

        Dim Row As New clsRecord(15)
        '
        '================================================================
        'Data read out
        '================================================================
        Dim i As Long
        Dim k As Long
        Dim j As Long
        Dim l As Integer
        Dim Startposstream As Long
        Dim ColumnCount As Int16
        Dim overflow_pg_nbr As Long = Overflow
        Dim lB As Integer
        Dim lheaderlen As Integer
        Dim Checkjump As Long
        Dim Text_utf8_len As Integer
        Dim text_utf8 As String
        Dim times2readable As String
        Dim Msg As String

        ' Buffer for the whole payload. Record_len bytes in total: the local part first, then
        ' overflow content.
        Dim concat_bytes_big_than_payload(Record_len - 1) As Byte
        Dim tableName As String = ""

        For j = 0 To Local_size - 1
            concat_bytes_big_than_payload(j) = fb1(Startpos1 + j)
        Next

        ' Each overflow page has its next page number in bytes 0–3 and payload from byte 4. The
        ' loop stops at a zero next-page value, or when the buffer is full, via the jump to out. A
        ' page number above the file's page count abandons the record and returns Nothing.
        While overflow_pg_nbr <> 0                               '如果有溢出有效载荷处理
            If overflow_pg_nbr > mmFileReader.getPageCount() Then Exit Function
            Dim fb_overflow() As Byte = mmFileReader.readPageBytes(overflow_pg_nbr)
            For k = 4 To page_size - 1
                If j > UBound(concat_bytes_big_than_payload) Then GoTo out
                concat_bytes_big_than_payload(j) = fb_overflow(k)
                j = j + 1
            Next
            overflow_pg_nbr = fileByteProcessor.eval_byte_int(fb_overflow, 0, 4)
        End While

out:

        i = 0
        ColumnCount = 1

        ' The record starts with a varint giving the header length in bytes. Column values begin
        ' lB bytes from the start of the record.
        lB = fileByteProcessor.Eval_varint(concat_bytes_big_than_payload, i)
        Checkjump = i
        lheaderlen = fileByteProcessor.len_varint(concat_bytes_big_than_payload, i)
        Startposstream = i + lB
        Try
            ' Walks the serial-type varints one by one. The walk stops once the next varint would
            ' end at or beyond lB plus the size of the header-length varint.
            Do While Not (Checkjump + lheaderlen + fileByteProcessor.len_varint(concat_bytes_big_than_payload, Checkjump + lheaderlen) >= i + lB + fileByteProcessor.len_varint(concat_bytes_big_than_payload, i))
                Row.lSerial_type(ColumnCount) = fileByteProcessor.Eval_varint(concat_bytes_big_than_payload, Checkjump + lheaderlen)
                Row.lHeader_len(ColumnCount) = fileByteProcessor.len_varint(concat_bytes_big_than_payload, Checkjump + lheaderlen)
                ' Column names come from the message schema, so recovered rows are labelled as
                ' message columns whatever table they came from.
                If ColumnCount < UBound(schemas.wc_message_header) Then
                    Row.sHeader(ColumnCount) = schemas.wc_message_header(ColumnCount - 1)
                End If
                Row.sColumns = ColumnCount
                If Row.lSerial_type(ColumnCount) < 12 And ColumnCount = 5 Then

                Else
                    If Row.lSerial_type(ColumnCount) = 0 Then
                        wrtStr = "null"
                    End If
                    ' SQLite serial types: 1–4 are integers of that many bytes, 5 is six bytes, 6
                    ' is eight bytes, 7 is an eight-byte float (skipped here), 8 and 9 are the
                    ' constants 0 and 1.
                    If Row.lSerial_type(ColumnCount) >= 1 And Row.lSerial_type(ColumnCount) <= 4 Then
                        l = Row.lSerial_type(ColumnCount)
                        wrtStr = fileByteProcessor.eval_byte_int(concat_bytes_big_than_payload, Startposstream, l)
                        Startposstream = Startposstream + l
                    End If
                    If Row.lSerial_type(ColumnCount) = 5 Then
                        l = 6
                        wrtStr = fileByteProcessor.eval_byte_int(concat_bytes_big_than_payload, Startposstream, l)
                        Startposstream = Startposstream + l
                    End If
                    If Row.lSerial_type(ColumnCount) = 6 Then
                        l = 8
                        wrtStr = fileByteProcessor.eval_byte_int(concat_bytes_big_than_payload, Startposstream, l)
                        Startposstream = Startposstream + l
                    End If
                    If Row.lSerial_type(ColumnCount) = 7 Then
                        l = 8
                        wrtStr = ""
                        Startposstream = Startposstream + l
                    End If
                    If Row.lSerial_type(ColumnCount) = 8 Then
                        l = 0
                        wrtStr = 0
                        Startposstream = Startposstream + l
                    End If
                    If Row.lSerial_type(ColumnCount) = 9 Then
                        l = 0
                        wrtStr = 1
                        Startposstream = Startposstream + l
                    End If

                    'TEXT
                    If Row.lSerial_type(ColumnCount) >= 12 And Row.lSerial_type(ColumnCount) Mod 2 = 0 Then
                        ' Even serial types from 12 up are text of (N − 12) / 2 bytes. For
                        ' example, type 22 is 5 bytes.
                        l = (Row.lSerial_type(ColumnCount) - 12) / 2
                        Text_utf8_len = l
                        Dim text_bytes(l - 1) As Byte
                        Dim i_str As Integer
                        For i_str = 0 To l - 1
                            text_bytes(i_str) = concat_bytes_big_than_payload(Startposstream + i_str)
                        Next
                        wrtStr = System.Text.Encoding.UTF8.GetString(text_bytes)

                        text_utf8 = Byte2UTF8String(concat_bytes_big_than_payload, Startposstream, l + 6)

                        Startposstream = Startposstream + l
                    End If

                    'BLOB
                    If Row.lSerial_type(ColumnCount) >= 13 And Row.lSerial_type(ColumnCount) Mod 2 = 1 Then
                        ' Odd serial types from 13 up are blobs of (N − 13) / 2 bytes. They are
                        ' also decoded as UTF-8 text.
                        l = (Row.lSerial_type(ColumnCount) - 13) / 2
                        Text_utf8_len = l
                        Dim text_bytes(l - 1) As Byte
                        Dim i_str As Integer
                        For i_str = 0 To l - 1
                            text_bytes(i_str) = concat_bytes_big_than_payload(Startposstream + i_str)
                        Next

                        wrtStr = System.Text.Encoding.UTF8.GetString(text_bytes)
                        text_utf8 = Byte2UTF8String(concat_bytes_big_than_payload, Startposstream, Text_utf8_len)


                        Startposstream = Startposstream + l
                    End If
                End If

                content(ColumnCount) = wrtStr
                Row.sColumn(ColumnCount) = wrtStr

                ColumnCount = ColumnCount + 1
                ' Fifteen columns are kept at most, matching the size of content and clsRecord.
                ' Any further columns are ignored.
                If ColumnCount > 15 Then Exit Do

                Checkjump = Checkjump + lheaderlen
                lheaderlen = fileByteProcessor.len_varint(concat_bytes_big_than_payload, Checkjump)
            Loop

            ' A row is kept only if columns 4, 6 and 8 are numeric and column 4 exceeds
            ' 1300000000. Column 4 is then formatted as seconds since 1970.
            If Not freeblock AndAlso (IsNumeric(content(4)) And IsNumeric(content(6)) And IsNumeric(content(8))) AndAlso (Convert.ToInt64(content(4)) > 1300000000) Then
                If content(6) = 2 Then
                    Msg = "我"
                ElseIf Convert.ToInt64(content(8)) = 1 And content(5).IndexOf(":") > 0 Then
                    Msg = content(5).Substring(0, content(5).IndexOf(":")) & "(群聊)"
                Else
                    Msg = "对方"
                End If
                times2readable = New DateTime(1970, 1, 1, 0, 0, 0).AddSeconds(CDbl(content(4))).ToString("yyyy-MM-dd HH:mm:ss")

                '统计: 最早信息; 最新信息
                If content(4) < stat_Min Or stat_Min = 0 Then
                    stat_Min = content(4)
                End If
                If content(4) > stat_Max Or stat_Max = 0 Then
                    stat_Max = content(4)
                End If


                ' When column 8 is 1 and the text has a colon after its first character, the part
                ' before the colon is dropped. For example, "a:hello" gives "hello".
                If Convert.ToInt64(content(8)) = 1 And content(5).IndexOf(":") > 0 Then
                    Msg = content(5).Substring(content(5).IndexOf(":") + 1)
                Else
                    Msg = content(5)
                End If

                ' Unregistered users get a masked time and message: the first three characters are
                ' kept and the rest replaced.
                If Not isRegistered Then
                    times2readable = times2readable.Substring(0, 3) & "x-xx-xx xx:xx:xx"
                    Msg = trial_message(Msg)

                End If

                ' The page element is created on first use, so several rows from one leaf page
                ' share it.
                If wcRecover.getPage(pg_nbr) Is Nothing Then
                    wcRecover.addNewPage(pg_nbr, "Chat_", "")
                End If

                wcRecover.addRecord(pg_nbr, Row)

                tableName = "Chat_"

            End If
            Return tableName
        Catch ex As Exception
        End Try
    End Function


    ''' <summary>
    ''' Keeps the first three characters and replaces each remaining one with "x". For example,
    ''' "hello" becomes "helxx". Strings of three characters or fewer come back unchanged.
    ''' </summary>
    Private Function trial_message(ByVal oldmsg As String) As String
        Dim showlen As Int16
        Dim nl As String = ""
        showlen = 3
        If oldmsg.Length > showlen Then
            For i As Integer = showlen + 1 To oldmsg.Length()
                nl = nl & "x"
            Next

            nl = oldmsg.Substring(0, showlen) & nl
        Else
            nl = oldmsg
        End If

        Return nl
    End Function

#Region "Utilities like eval_int/len_int"
    ''' <summary>
    ''' Reads len_int bytes from Startpos as a little-endian unsigned number, starting with the
    ''' highest byte. For example, bytes 01 02 give 2 × 256 + 1 = 513.
    ''' </summary>
    Private Function eval_little_endian(ByVal fb() As Byte, ByVal Startpos As Long, ByVal len_int As Integer) As Long
        Dim i As Integer = 0
        Dim ByteLen As Long = 0
        For i = len_int - 1 To 0 Step -1
            ByteLen = ByteLen * 256 + fb(Startpos + i)
        Next
        Return ByteLen
    End Function
#End Region

#Region "Interpreted String read from btye()"
    ''' <summary>
    ''' Copies Bytelen bytes from Startpos and decodes them as UTF-8. An out-of-range read is caught
    ''' and the function returns Nothing.
    ''' </summary>
    Private Function Byte2UTF8String(ByVal fb() As Byte, ByVal Startpos As Long, ByVal Bytelen As Long) As String
        Try

            Dim ibuffer As Long
            Dim buffer(Bytelen - 1) As Byte
            For ibuffer = 0 To Bytelen - 1
                buffer(ibuffer) = fb(Startpos + ibuffer)
            Next

            Return System.Text.Encoding.UTF8.GetString(buffer)
        Catch ex As Exception

        End Try
    End Function

#End Region

    ''' <summary>
    ''' Worker entry point for recovery. Any exception from Processfile reaches
    ''' bwRecovery_RunWorkerCompleted through e.Error.
    ''' </summary>
    Private Sub bwRecovery_DoWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles bwRecovery.DoWork
        Dim args As ArgumentType = e.Argument
        Processfile(args.mmFile)
    End Sub
    ''' <summary>
    ''' Builds one tree node per Friend row, labelled "NickName(chat row count)" with an avatar when
    ''' one exists. It fills userName in the same order, so node index and array index match.
    ''' </summary>
    Private Function showExistedInfo(ByVal FilePath As String) As TreeNode()
        Dim selCommand As SQLiteCommand
        Dim mmDBCon As New SQLiteConnection("Data Source=" & FilePath)

        selCommand = New SQLiteCommand
        mmDBCon.Open()
        selCommand.Connection = mmDBCon


        '***********更新好友列表***********

        selCommand.CommandText = "select count(*) from Friend"
        ' The count query runs twice: once to size userName and once to size the node array.
        ReDim userName(selCommand.ExecuteScalar - 1)
        Dim tmpTreeNode(selCommand.ExecuteScalar - 1) As TreeNode
        selCommand.CommandText = "select * from Friend"
        Dim myReader As SQLiteDataReader = selCommand.ExecuteReader
        Dim FriendCount As Integer = 0

        While myReader.Read


            Try

                Dim oneFriend As New TreeNode


                Try
                    ' A missing or null NickName makes GetString throw, and the label then falls
                    ' back to just the bracketed count.
                    oneFriend.Text = myReader.GetString(myReader.GetOrdinal("NickName")) & "(" & sessionStat(myReader.GetString(myReader.GetOrdinal("UsrName")), FilePath) & ")"
                Catch ex As Exception
                    oneFriend.Text = "(" & sessionStat(myReader.GetString(myReader.GetOrdinal("UsrName")), FilePath) & ")"
                End Try

                Dim userImg As String
                Try
                    userImg = myReader.GetString(myReader.GetOrdinal("Img"))
                Catch ex As Exception
                    userImg = "IMG_NO"
                End Try


                ' Rows with no readable Img column use image index 0. Otherwise the avatar files
                ' are keyed by user name.
                If userImg = "IMG_NO" Then
                    oneFriend.ImageIndex = 0

                Else
                    If File.Exists(currentWcPath & "\Usr\" & fileByteProcessor.GetMd5Hash(myReader.GetString(myReader.GetOrdinal("UsrName"))) & ".pic_usr") Then
                        addImg(myReader.GetString(myReader.GetOrdinal("UsrName")), True)
                        oneFriend.ImageKey = myReader.GetString(myReader.GetOrdinal("UsrName"))
                        oneFriend.StateImageKey = myReader.GetString(myReader.GetOrdinal("UsrName"))
                        oneFriend.SelectedImageKey = myReader.GetString(myReader.GetOrdinal("UsrName"))
                    End If

                    ' When both avatar files exist, the .pic_hd image is added last. Both are
                    ' added under the same key.
                    If File.Exists(currentWcPath & "\Usr\" & fileByteProcessor.GetMd5Hash(myReader.GetString(myReader.GetOrdinal("UsrName"))) & ".pic_hd") Then
                        addImg(myReader.GetString(myReader.GetOrdinal("UsrName")), False)
                        oneFriend.ImageKey = myReader.GetString(myReader.GetOrdinal("UsrName"))
                        oneFriend.StateImageKey = myReader.GetString(myReader.GetOrdinal("UsrName"))
                        oneFriend.SelectedImageKey = myReader.GetString(myReader.GetOrdinal("UsrName"))
                    End If

                End If


                tmpTreeNode(FriendCount) = oneFriend

                ' Rows that throw anywhere above are skipped. The counter does not advance, so the
                ' remaining slots of both arrays stay empty.
                userName(FriendCount) = myReader.GetString(myReader.GetOrdinal("UsrName"))
                FriendCount += 1
            Catch ex As Exception

            End Try

        End While
        myReader.Close()
        selCommand.Dispose()
        mmDBCon.Close()
        Return tmpTreeNode

    End Function

    ''' <summary>
    ''' Looks up a nickname in the Friend table of Filepath. It returns the cleaned user name when
    ''' there is no match or the nickname is empty, and the raw user name when an error occurs.
    ''' </summary>
    Private Function getNickName(ByVal usr_name As String, ByVal Filepath As String) As String
        Try
            Dim selCommand As SQLiteCommand
            Dim mmDBCon As New SQLiteConnection("Data Source=" & Filepath)

            selCommand = New SQLiteCommand
            Dim nickname As String = ""
            mmDBCon.Open()
            selCommand.Connection = mmDBCon

            usr_name = removeInvisibleFromUsrName(usr_name)
            selCommand.CommandText = "select NickName from Friend where UsrName=@UsrName"
            ' The user name is bound as a parameter rather than joined into the SQL text.
            selCommand.Parameters.AddWithValue("@UsrName", usr_name)
            Dim myReader As SQLiteDataReader = selCommand.ExecuteReader
            While myReader.Read
                nickname = myReader.GetString(myReader.GetOrdinal("NickName"))
            End While
            myReader.Close()
            selCommand.Dispose()
            mmDBCon.Close()
            If nickname <> "" Then
                Return nickname
            Else
                Return usr_name
            End If
        Catch ex As Exception
            Return usr_name
        End Try
    End Function
    ''' <summary>
    ''' Removes everything from the first character outside printable ASCII 0x21–0x7E to the end of
    ''' the string. For example, "abc def" becomes "abc", because the space is outside that range.
    ''' </summary>
    Private Function removeInvisibleFromUsrName(ByVal usrName) As String
        Return System.Text.RegularExpressions.Regex.Replace(usrName, "[^\x21-\x7E].*", "")
    End Function
    ''' <summary>
    ''' Loads an avatar for the selected account from txtFolder\&lt;account folder&gt;\Usr. flag
    ''' chooses .pic_usr (True) or .pic_hd (False). The image is added to ImageFriends under
    ''' imgName, which showExistedInfo then uses as the node's image key. A missing account
    ''' selection or file throws.
    ''' </summary>
    Private Sub addImg(imgName As String, ByVal flag As Boolean)
        Dim bmp As Image
        If flag Then
            bmp = Image.FromFile(txtFolder.Text & "\" & lstWCAccount.SelectedItems.Item(0).SubItems(2).Text & "\Usr\" & fileByteProcessor.GetMd5Hash(imgName) & ".pic_usr")

        Else
            bmp = Image.FromFile(txtFolder.Text & "\" & lstWCAccount.SelectedItems.Item(0).SubItems(2).Text & "\Usr\" & fileByteProcessor.GetMd5Hash(imgName) & ".pic_hd")

        End If

        ImageFriends.Images.Add(imgName, bmp)

    End Sub

    Private Sub bwRecovery_ProgressChanged(ByVal sender As Object, ByVal e As System.ComponentModel.ProgressChangedEventArgs) Handles bwRecovery.ProgressChanged
        ' Percentages come from report_Pg_Processed (0–30) and from the analyser events (30 plus
        ' 10 per step).
        processProgressBar.Value = e.ProgressPercentage
    End Sub

    Private Sub bwRecovery_RunWorkerCompleted(ByVal sender As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles bwRecovery.RunWorkerCompleted
        ' On failure, mmSel is cleared so a later click on the Analysis button runs the analysis
        ' again instead of only switching panels.
        If e.Error IsNot Nothing Then
            MsgBox("分析失败：" & e.Error.Message, MsgBoxStyle.Critical, app_title)
            mmSel = ""
            statusBar.Text = ""
            btnBack.Enabled = True
            btnExit.Enabled = True
            Exit Sub
        End If
        processProgressBar.Value = 100
        Processrecovery()

        '在此处更新用户列表！
        Dim total_del_msg As Integer = 0
        ' The two root node names are what tvRecycle_AfterSelect checks: ndContacts opens the
        ' deleted-friends view, and children of ndMessage open a deleted chat.
        Dim newNode0 As New TreeNode
        newNode0.Text = "已删除用户"
        newNode0.Name = "ndContacts"
        newNode0.ImageKey = "ndContacts"
        newNode0.SelectedImageKey = "ndContacts"

        Me.tvRecycle.Nodes.Add(newNode0)

        Dim newNode1 As New TreeNode
        newNode1.Text = "已删除聊天记录"
        newNode1.Name = "ndMessage"
        newNode1.ImageKey = "ndMessage"
        newNode1.SelectedImageKey = "ndMessage"

        Me.tvRecycle.Nodes.Add(newNode1)

        ' One child node per recovered user. Its Name is the user element's text, which
        ' tvRecycle_AfterSelect passes back to wcRecover.getUser, and its label carries the
        ' record_count attribute in brackets for the owner-drawn count.
        For Each usr_element As XmlElement In wcRecover.xmlWCValidUsers.SelectNodes("/users/user")
            Dim newNode As New TreeNode
            newNode.Name = usr_element.InnerText
            If usr_element.InnerText.StartsWith("未知联系人") Then
                newNode.Text = usr_element.InnerText & "(" & usr_element.Attributes.ItemOf("record_count").Value & ")"
            ElseIf usr_element.InnerText.StartsWith("<pushmail>") Then
                newNode.Text = "邮件推送" & "(" & usr_element.Attributes.ItemOf("record_count").Value & ")"
            ElseIf usr_element.InnerText.StartsWith("未已知") Then
                newNode.Text = usr_element.Attributes.ItemOf("nick_name").Value & "(" & usr_element.Attributes.ItemOf("record_count").Value & ")"

            Else
                ' Other users are labelled with their nickname, looked up in the copied database.
                newNode.Text = getNickName(usr_element.InnerText, mmFilePath) & "(" & usr_element.Attributes.ItemOf("record_count").Value & ")"

            End If


            newNode.ImageKey = "ndContacts"
            newNode.SelectedImageKey = "ndContacts"

            Me.tvRecycle.Nodes.Item("ndMessage").Nodes.Add(newNode)

            Me.tvRecycle.Nodes.Item("ndMessage").Expand()
            total_del_msg += usr_element.Attributes.ItemOf("record_count").Value
        Next

        ' The friend nodes were built on the worker thread and are only attached here, on the UI
        ' thread.
        Me.tvFriends.Nodes.AddRange(array_friends)
        Me.tvFriends.Update()

        statusBar.Text = ""
        btnBack.Enabled = True
        btnExit.Enabled = True
    End Sub

    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click

        dataFolderDialog.Description = "请选择微信数据所在的 Documents 文件夹（含 Documents 文件夹）"
        If dataFolderDialog.ShowDialog = System.Windows.Forms.DialogResult.OK Then
            Dim str_dp As String = dataFolderDialog.SelectedPath
            ' The chosen folder must end with "documents", ignoring case. The account scan expects
            ' the per-account folders directly inside it.
            If Not str_dp.EndsWith("documents", StringComparison.CurrentCultureIgnoreCase) Then
                MsgBox("您选择的路径为 " & str_dp & ",不含 documents 文件夹，所选路径必须包含 documents 文件夹且必须以 documents 结尾，请重新选择！", MsgBoxStyle.Critical, app_title)
                Exit Sub
            End If
            txtFolder.Text = str_dp

            Me.Cursor = Cursors.WaitCursor

            Dim args As New loginWCArg
            args.dataPath = str_dp
            ' Account discovery reads every session file, so it runs on a background worker with a
            ' wait cursor.
            bwLoginWC.RunWorkerAsync(args)

        End If
    End Sub

    ''' <summary>
    ''' Lists subfolders whose names are 32 characters long, excluding one fixed name, as accounts.
    ''' Each row holds a 1-based index, the account id (masked when unregistered) and the folder
    ''' name. Returns Nothing when no folder qualifies.
    ''' </summary>
    Private Function show_wc_accounts(ByVal datapath As String) As ListViewItem()
        Dim counter As Int16 = 0
        Dim sin As Int16 = 0
        Dim allwcs(), dirname, realname As String
        allwcs = Directory.GetDirectories(datapath)
        ' First pass only counts matching folders, so the result array can be sized exactly. The
        ' second pass fills it in the same order.
        For sin = 0 To UBound(allwcs)
            dirname = allwcs(sin)
            dirname = Path.GetFileName(dirname)
            If dirname.Length = 32 And dirname <> "00000000000000000000000000000000" Then
                counter += 1
            End If
        Next

        If counter > 0 Then

            Dim LIW(counter - 1) As ListViewItem
            Dim lstidx As Int16 = 0
            For sin = 0 To UBound(allwcs)
                dirname = allwcs(sin)
                dirname = Path.GetFileName(dirname)
                If dirname.Length = 32 And dirname <> "00000000000000000000000000000000" Then

                    LIW(lstidx) = New ListViewItem
                    LIW(lstidx).Text = lstidx + 1
                    'weixinhao
                    realname = getRealWCAccount(dirname)
                    If isRegistered Then
                        LIW(lstidx).SubItems.Add(realname)
                    Else
                        ' Unregistered users see the first two characters followed by eight
                        ' asterisks.
                        LIW(lstidx).SubItems.Add(realname.Substring(0, 2) & "********")
                    End If

                    'jigema
                    LIW(lstidx).SubItems.Add(dirname)
                    lstidx += 1
                End If
            Next
            Return LIW
        Else
            Return Nothing

        End If
    End Function

    ''' <summary>
    ''' Finds the account id for a 32-character folder by scanning every file under session\data's
    ''' subfolders. The first string whose GetMd5Hash equals the folder name wins. Returns a fixed
    ''' placeholder text when the folder is missing or no file matches.
    ''' </summary>
    Private Function getRealWCAccount(ByVal wcMD5 As String) As String
        Dim sessionPath As String = txtFolder.Text & "\" & wcMD5 & "\session\data"

        If Directory.Exists(sessionPath) Then
            Dim alldirs() As String = Directory.GetDirectories(sessionPath)
            For i As Int16 = 0 To UBound(alldirs)
                Dim allFiles() As String = Directory.GetFiles(alldirs(i))
                For j As Int16 = 0 To UBound(allFiles)
                    Dim wcID As String = analyseSessionFile(allFiles(j), wcMD5)
                    If wcID <> "" Then
                        Return wcID
                    End If
                Next
            Next
            Return "未知微信号"
        Else
            Return "未知微信号"
        End If
    End Function

    ''' <summary>
    ''' True when the CC bytes starting at Startpos all fall in 0x30–0x7A, which covers digits,
    ''' letters and a few punctuation characters.
    ''' </summary>
    Private Function consecutiveASCII(ByVal fb() As Byte, ByVal Startpos As Long, ByVal CC As Int16) As Boolean
        For i As Int16 = 0 To CC - 1
            If Not (fb(Startpos + i) >= &H30 And fb(Startpos + i) <= &H7A) Then
                Return False
            End If
        Next
        Return True
    End Function

    Private Function ascs2string(ByVal fb() As Byte, ByVal startpos As Long, ByVal cc As Int16) As String
        Dim ascs As String = ""
        For i As Integer = 0 To cc - 1
            ascs = ascs & fb(i + cc)
        Next
        Return ascs
    End Function


    ''' <summary>
    ''' Brute-force search of one file for a run of 6 to 40 bytes in the 0x30–0x7A range whose
    ''' GetMd5Hash equals wcMD5. Returns that text, or "" when none matches.
    ''' </summary>
    Private Function analyseSessionFile(ByVal sessionFile As String, ByVal wcMD5 As String) As String
        Dim sessionStream As Stream = File.Open(sessionFile, FileMode.Open)
        ' The upper bound equals Length, so the buffer has one extra zero byte after the file
        ' content.
        Dim fb(sessionStream.Length) As Byte
        sessionStream.Read(fb, 0, sessionStream.Length)
        sessionStream.Close()
        sessionStream = Nothing

        For i As Long = 1 To UBound(fb)
            ' A candidate run must start right after a byte outside the range and continue for at
            ' least six bytes inside it.
            If (Not consecutiveASCII(fb, i - 1, 1)) And consecutiveASCII(fb, i, 6) Then
                ' Candidate lengths go from 6 up to 40, or up to the bytes left before the end.
                ' For example, with UBound 100 and i = 70, the limit is 30.
                For j As Long = 6 To IIf(i + 40 < UBound(fb), 40, UBound(fb) - i)
                    If Not consecutiveASCII(fb, i + j - 1, 1) Then
                        Exit For
                    Else

                        Dim usr_String As String = Byte2UTF8String(fb, i, j)
                        ' Every prefix of the run is hashed and compared, so a run of 20 valid
                        ' bytes costs up to 15 hash computations.
                        If fileByteProcessor.GetMd5Hash(usr_String) = wcMD5 Then
                            Return usr_String
                        End If
                    End If
                Next
            End If
        Next
        Return ""
    End Function

    ''' <summary>
    ''' Path of the database analysed last. A repeat click for the same account only switches
    ''' panels, and the recovery is not run again.
    ''' </summary>
    Private mmSel As String = ""
    Private Sub btnAnalysis_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnAnalysis.Click
        If mmSel <> txtFolder.Text & "\" & lstWCAccount.SelectedItems(0).SubItems(2).Text & "\DB\mm.sqlite" Then
            mmSel = txtFolder.Text & "\" & lstWCAccount.SelectedItems(0).SubItems(2).Text & "\DB\mm.sqlite"
        Else
            Panel1.Visible = False
            Panel2.Visible = True
            Exit Sub
        End If

        Panel1.Visible = False
        Panel2.Visible = True


        If File.Exists(txtFolder.Text & "\" & lstWCAccount.SelectedItems(0).SubItems(2).Text & "\DB\mm.sqlite") Then

            Me.tvFriends.Nodes.Clear()
            tvRecycle.Nodes.Clear()


            recycleBrowser.Load(Application.StartupPath & "\pages\blank.html")
            chromeBrowser.Load(Application.StartupPath & "\pages\blank.html")


            Application.DoEvents()



            statusBar.Text = "正在分析数据..."
            btnBack.Enabled = False
            btnExit.Enabled = False

            ' State shared with the recovery methods is reset before the worker starts, because
            ' stats and progress accumulate across calls.
            htmlContent = ""
            stat_Total = 0
            stat_Min = 0
            stat_Max = 0
            ProgressMax = 0
            ProgressIndicator = 0
            Processed_Pgs = 0
            processProgressBar.Value = 0

            Dim args As New ArgumentType
            args.mmFile = txtFolder.Text & "\" & lstWCAccount.SelectedItems(0).SubItems(2).Text & "\DB\mm.sqlite"
            Me.tvFriends.Nodes.Clear()
            bwRecovery.RunWorkerAsync(args)
        Else
            MsgBox("微信数据文件 " & txtFolder.Text & "\" & lstWCAccount.SelectedItems(0).SubItems(2).Text & "\DB\mm.sqlite 不存在，请检查后再试！", MsgBoxStyle.Critical, app_title)
        End If
    End Sub

    ''' <summary>
    ''' The Analysis button is usable only while an account row is selected.
    ''' </summary>
    Private Sub lstWCAccount_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles lstWCAccount.SelectedIndexChanged
        If lstWCAccount.SelectedItems.Count > 0 Then
            btnAnalysis.Enabled = True
            statusBar.Text = "请点击分析按钮以分析该微信号"

        Else
            btnAnalysis.Enabled = False
        End If
    End Sub

    Private Sub btnBack_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnBack.Click
        Panel1.Visible = True
        Panel2.Visible = False
        statusBar.Text = "请导入微信数据文件并选择要分析的微信号"

    End Sub

    Private Sub btnExit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnExit.Click
        Me.Close()
    End Sub

    Private Sub btnReg_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnReg.Click
        Dim regForm As New regWindow

        Me.Cursor = Cursors.WaitCursor

        If regForm.ShowDialog = System.Windows.Forms.DialogResult.OK Then
            isRegistered = True
            MsgBox("iWE 已成功激活，请重启 iWE。", MsgBoxStyle.OkOnly, app_title)
        Else
            isRegistered = False

        End If

        refreshcontent()
    End Sub

    ''' <summary>
    ''' Updates the title and registration button to match isRegistered. The same logic also runs in
    ''' mainFrm_Load.
    ''' </summary>
    Private Sub refreshcontent()
        If isRegistered Then
            Me.Text = My.Resources.App_title & " " & My.Resources.App_version & "（激活版）"
            btnReg.Visible = False

            btnBack2Phone.Left = 620
        Else
            Me.Text = My.Resources.App_title & " " & My.Resources.App_version & "（试用版）"
            btnReg.Visible = True

        End If
    End Sub
    Private Sub tvFriends_AfterSelect(ByVal sender As Object, ByVal e As System.Windows.Forms.TreeViewEventArgs)

    End Sub

    ''' <summary>
    ''' Returns the row count of the chat table "Chat_" plus GetMd5Hash of the friend's name, or 0
    ''' when that table does not exist in sqlite_master. The return value is untyped and holds a
    ''' Long.
    ''' </summary>
    Private Function sessionStat(ByVal yourFriend As String, ByVal FilePath As String)
        Dim selCommand As SQLiteCommand
        Dim mmDBCon As New SQLiteConnection("Data Source=" & FilePath)

        selCommand = New SQLiteCommand
        mmDBCon.Open()
        selCommand.Connection = mmDBCon

        selCommand.CommandText = "SELECT count(*) FROM sqlite_master WHERE type='table' AND name='Chat_" & fileByteProcessor.GetMd5Hash(yourFriend) & "'"
        Dim chatCount As Long

        If selCommand.ExecuteScalar > 0 Then

            selCommand.CommandText = "select count(*) from Chat_" & fileByteProcessor.GetMd5Hash(yourFriend)
            chatCount = selCommand.ExecuteScalar
        Else

            chatCount = 0
        End If



        selCommand.Dispose()
        mmDBCon.Close()
        mmDBCon.Dispose()
        mmDBCon = Nothing

        Return chatCount


    End Function
    ''' <summary>
    ''' Builds HTML bubbles for the deleted records of one page in the recovery chain, then recurses
    ''' along chain_next until it reads −1. Any error, for example a record with fewer child
    ''' elements, returns "" for that page and all later pages.
    ''' </summary>
    Private Function showSession_Del(ByVal chain_entry As Integer) As String
        Try
            Dim SessionBody As String = ""
            Dim celTime As Long
            Dim last_celTime As Long

            Dim returned_session As XmlElement = wcRecover.getPage(wcRecover.wcPgAnalysis(chain_entry).pg_nbr)


            For Each validrdset As XmlElement In returned_session.ChildNodes

                ' Record child 3 holds the timestamp and child 4 the message. In each child, the
                ' value is in its second child node.
                celTime = validrdset.ChildNodes(3).ChildNodes(1).InnerText

                ' A time divider is written for the first record, and again whenever a record is
                ' more than 120 seconds after the last divider. For example, times 1000, 1100 and
                ' 1130 give dividers at 1000 and 1130 only. last_celTime is local, so each page in
                ' the chain starts its own dividers.
                If last_celTime = 0 Then
                    SessionBody = SessionBody & "<div class='send_receive_time'>" & TimeStampFormat(celTime) & "</div>"
                    last_celTime = celTime

                Else
                    If celTime - last_celTime > 120 Then
                        SessionBody = SessionBody & "<div class='send_receive_time'>" & TimeStampFormat(celTime) & "</div>"
                        last_celTime = celTime
                    End If

                End If

                Dim Msgtext As String = validrdset.ChildNodes(4).ChildNodes(1).InnerText
                Dim livesend_receive As Int16
                Dim livemesLocalID As Integer

                Try
                    ' Child 8 selects the bubble side, and child 7 is passed as the message type.
                    ' When either cannot be parsed, the defaults are 0 (right side) and 1 (plain
                    ' text).
                    livesend_receive = validrdset.ChildNodes(8).ChildNodes(1).InnerText
                Catch ex As Exception
                    livesend_receive = 0
                End Try

                Try
                    livemesLocalID = validrdset.ChildNodes(7).ChildNodes(1).InnerText
                Catch ex As Exception
                    livemesLocalID = 1
                End Try
                Dim trans_msg As String = convertMsg_del(Msgtext, livemesLocalID, livesend_receive)
                If trans_msg <> "" Then
                    If livesend_receive = 0 Then
                        SessionBody = SessionBody & "<div class='bubbledRight'>" & trans_msg & "</div>"

                    Else
                        SessionBody = SessionBody & "<div class='bubbledLeft'>" & trans_msg & "</div>"

                    End If


                End If
            Next

            ' A final divider repeats the last record's time after the page's bubbles.
            If celTime <> 0 Then
                SessionBody = SessionBody & "<div class='send_receive_time'>" & TimeStampFormat(celTime) & "</div>"
            End If

            If wcRecover.wcPgAnalysis(chain_entry).chain_next = -1 Then

                Return SessionBody
            Else

                Return SessionBody & showSession_Del(wcRecover.wcPgAnalysis(chain_entry).chain_next)
            End If
        Catch ex As Exception
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' Renders the live chat table for one friend to TEMP\workingdir\tmp.html. When the table is
    ''' missing or empty, blank.html is copied there instead. Errors show a message box, and
    ''' tmp.html is left as it was.
    ''' </summary>
    Private Sub showSession(ByVal yourFriend As String, ByVal FilePath As String)
        Dim selCommand As SQLiteCommand
        Dim mmDBCon As SQLiteConnection
        Dim SessionBody As String
        Dim create_time As Long
        Dim last_time As Long

        Try
            mmDBCon = New SQLiteConnection("Data Source=" & FilePath)

            selCommand = New SQLiteCommand
            SessionBody = ""
            mmDBCon.Open()
            selCommand.Connection = mmDBCon

            selCommand.CommandText = "SELECT count(*) FROM sqlite_master WHERE type='table' AND name='Chat_" & fileByteProcessor.GetMd5Hash(yourFriend) & "'"
            If selCommand.ExecuteScalar > 0 Then

                selCommand.CommandText = "select * from Chat_" & fileByteProcessor.GetMd5Hash(yourFriend)
                Dim myReader As SQLiteDataReader = selCommand.ExecuteReader
                Dim RcdCount As Integer = 0
                While myReader.Read
                    RcdCount += 1
                    ' Dividers follow the same rule as showSession_Del: the first row, and then
                    ' any gap of more than 120 seconds since the last divider.
                    create_time = myReader("CreateTime")

                    If last_time = 0 Then
                        SessionBody = SessionBody & "<div class='send_receive_time'>" & TimeStampFormat(create_time) & "</div>"
                        last_time = create_time

                    Else
                        If create_time - last_time > 120 Then
                            SessionBody = SessionBody & "<div class='send_receive_time'>" & TimeStampFormat(create_time) & "</div>"
                            last_time = create_time
                        End If

                    End If

                    Dim trans_msg As String = convertMsg(myReader("Message"), yourFriend, myReader("MesLocalID"), myReader("Type"), myReader("Status"))
                    If trans_msg <> "" Then
                        ' Des 0 gives a right bubble and Des 1 a left bubble. Rows with any other
                        ' value are left out.
                        If myReader("Des") = 0 Then
                            SessionBody = SessionBody & "<div class='bubbledRight'>" & trans_msg & "</div>"
                        End If
                        If myReader("Des") = 1 Then
                            SessionBody = SessionBody & "<div class='bubbledLeft'>" & trans_msg & "</div>"
                        End If


                    End If

                End While
                If RcdCount > 0 Then
                    save2tmphtml(SessionBody, yourFriend)
                Else
                    File.Copy(Application.StartupPath & "\pages\blank.html", Environment.GetEnvironmentVariable("TEMP") & "\workingdir\tmp.html", True)


                End If


                myReader.Close()
            Else
                File.Copy(Application.StartupPath & "\pages\blank.html", Environment.GetEnvironmentVariable("TEMP") & "\workingdir\tmp.html", True)
            End If

            selCommand.Dispose()
            mmDBCon.Close()
            mmDBCon.Dispose()
            mmDBCon = Nothing

            GC.Collect()
        Catch ex As Exception
            MsgBox("读取记录时出错！")
        End Try




    End Sub
    ''' <summary>
    ''' Formats Unix seconds as short date plus long time, with no time-zone conversion. When
    ''' unregistered, only the first three characters are kept and a fixed mask follows.
    ''' </summary>
    Private Function TimeStampFormat(ByVal t As Long) As String
        Dim sendtime As DateTime = New DateTime(1970, 1, 1, 0, 0, 0, 0)
        sendtime = sendtime.AddSeconds(t)
        Dim st As String = sendtime.ToShortDateString & " " & sendtime.ToLongTimeString
        If Not isRegistered Then
            st = st.Substring(0, 3) & "x/xx/xx xx:xx:xx"
        End If

        Return st
    End Function
    ''' <summary>
    ''' Returns HTML for a recovered record. Images, emoticons, video and voice become placeholder
    ''' icons whose click shows an alert. Types 49, 0 and 35 use the CDATA text; types 1 and 10000
    ''' use plain or CDATA text with emoticons. Any other type returns "", which drops the record.
    ''' </summary>
    Private Function convertMsg_del(ByVal originalMsg As String, ByVal msgType As Int16, ByVal send_receive As Int16) As String
        If msgType = 3 Then
            Return "<img style='cursor:pointer' onclick='alert(" & Chr(34) & "删除的图片无法恢复！" & Chr(34) & ")' src='" & Application.StartupPath & "\img_del.gif' />"
        ElseIf msgType = 47 Then
            Return "<img style='cursor:pointer' onclick='alert(" & Chr(34) & "删除的表情无法恢复！" & Chr(34) & ")' src='" & Application.StartupPath & "\emo_del.png' />"
        ElseIf msgType = 43 Then
            ' send_receive 1 picks the left-side icon, any other value the right-side one.
            If send_receive = 1 Then

                Return "<img style='cursor:pointer' onclick='alert(" & Chr(34) & "删除的视频无法恢复！" & Chr(34) & ")' src='" & Application.StartupPath & "\video_camera_left.png' />"

            Else
                Return "<img style='cursor:pointer' onclick='alert(" & Chr(34) & "删除的视频无法恢复！" & Chr(34) & ")' src='" & Application.StartupPath & "\video_camera_right.png' />"

            End If
        ElseIf msgType = 34 Then
            If send_receive = 1 Then

                Return "<img onclick='alert(" & Chr(34) & "删除的语音无法恢复！" & Chr(34) & ")' src='" & Application.StartupPath & "\speaker_left.png' width='20px' height='20px' />"

            Else
                Return "<img onclick='alert(" & Chr(34) & "删除的语音无法恢复！" & Chr(34) & ")' src='" & Application.StartupPath & "\speaker_right.png' width='20px' height='20px' />"

            End If
        ElseIf (msgType = 49 Or msgType = 0 Or msgType = 35) Then
            Dim Msg As String = getCDATAMSG(originalMsg)
            If Not isRegistered Then
                Return trialMsg(Msg)
            Else
                Return Msg
            End If

        ElseIf msgType = 1 Or msgType = 10000 Then
            Dim Msg As String
            If wcIntelligientAnalysis.isXML(originalMsg) Then
                Msg = translateEmotion(getCDATAMSG(originalMsg))
            Else
                Msg = translateEmotion(System.Net.WebUtility.HtmlEncode(originalMsg))

            End If

            If Not isRegistered Then
                Return trialMsg(Msg)
            Else
                Return Msg
            End If
        Else
            Return ""
        End If
    End Function
    ''' <summary>
    ''' When the text starts with a sender id and a colon, the id is replaced by that sender's
    ''' nickname from the original database. For example, "wxid_a:hi" becomes "Nick:hi". The
    ''' singleline option lets the message part span several lines.
    ''' </summary>
    Private Function groupMsg(ByVal origMSG As String) As String
        Dim Orig_Msg As String
        Dim Reg_pg As New Regex("^([^:<> ]+):(.*)$", RegexOptions.Singleline)
        Dim ms As MatchCollection = Reg_pg.Matches(origMSG)
        Dim Who As String
        For Each Match As Match In ms
            Who = Match.Groups(1).Value
            Orig_Msg = Match.Groups(2).Value
            Return getNickName(Who, getDBFile(mmFilePath)) & ":" & Orig_Msg
        Next
        Return origMSG
    End Function

    ''' <summary>
    ''' Maps the working copy's path back to the original file by removing "_copy" from the name.
    ''' </summary>
    Public Function getDBFile(ByVal copy_file As String) As String
        Return copy_file.Replace("_copy.sqlite", ".sqlite")
    End Function
    ''' <summary>
    ''' Masks a message for unregistered users. An image tag at the start is kept together with at
    ''' most one following character; an image tag at index 1 is kept up to the first "&gt;"; other
    ''' text keeps its first two characters. Each case then appends "******". For example, "hello"
    ''' becomes "he******". Strings shorter than two characters are returned unchanged.
    ''' </summary>
    Private Function trialMsg(ByVal origMSG As String) As String
        If origMSG.Length() < 2 Then Return origMSG
        If origMSG.IndexOf("<img") = 0 Then
            Dim p = origMSG.IndexOf(">")
            If origMSG.IndexOf("><") = p Then
                Return origMSG.Substring(0, origMSG.IndexOf(">", p) + 1) & "******"
            Else
                If origMSG.Length > origMSG.IndexOf(">") + 1 Then
                    Return origMSG.Substring(0, origMSG.IndexOf(">") + 2) & "******"
                Else
                    Return origMSG
                End If
            End If

        ElseIf origMSG.IndexOf("<img") = 1 Then
            Return origMSG.Substring(0, origMSG.IndexOf(">") + 1) & "******"
        Else
            Return origMSG.Substring(0, 2) & "******"
        End If
    End Function
    ''' <summary>
    ''' Collects every CDATA section whose content contains no square brackets, HTML-encodes each,
    ''' and joins them with "&lt;br/&gt;". For example, sections "a" and "b&lt;c" give
    ''' "a&lt;br/&gt;b&amp;lt;c". When nothing matches it returns "".
    ''' </summary>
    Private Function getCDATAMSG(ByVal origMSG As String) As String
        Dim CDATA As New Regex("<!\[CDATA\[([^\[\]]+)\]\]>")
        Dim mcdatas As MatchCollection
        mcdatas = CDATA.Matches(origMSG)
        Dim cdataMSG As String = ""
        For Each Match As Match In mcdatas
            If cdataMSG <> "" Then
                cdataMSG = cdataMSG & "<br/>" & System.Net.WebUtility.HtmlEncode(Match.Groups(1).Value)
            Else
                cdataMSG = System.Net.WebUtility.HtmlEncode(Match.Groups(1).Value)
            End If

        Next
        Return cdataMSG
    End Function
    ''' <summary>
    ''' Returns HTML for a live message, using media files under currentWcPath that are keyed by
    ''' GetMd5Hash(userName) and msgID. When no branch returns, for example an image with no
    ''' thumbnail, the function returns Nothing. The callers' &lt;&gt; "" test treats Nothing as
    ''' empty, so such messages are skipped.
    ''' </summary>
    Private Function convertMsg(ByVal originalMsg As String, ByVal userName As String, ByVal msgID As Integer, ByVal msgType As Int16, ByVal send_receive As Int16) As String
        Try
            originalMsg = groupMsg(originalMsg)
            If msgType = 3 Then
                Dim pic_loc As String = currentWcPath & "\img\" & fileByteProcessor.GetMd5Hash(userName) & "\" & msgID
                If File.Exists(pic_loc & ".pic_thum") Then

                    ' The full image is copied into the working folder as a .jpg, and the lightbox
                    ' anchor links to that copy.
                    Dim tmpImageName As String = Environment.GetEnvironmentVariable("TEMP") & "\workingdir\" & fileByteProcessor.GetMd5Hash(userName) & msgID & ".jpg"
                    If File.Exists(pic_loc & ".pic") Then
                        File.Copy(pic_loc & ".pic", tmpImageName, True)
                        If isRegistered Then
                            Return "<a class='fancybox-effects-d' href='" & tmpImageName & "'><img style='cursor:pointer' src='" & currentWcPath & "\img\" & fileByteProcessor.GetMd5Hash(userName) & "\" & msgID & ".pic_thum' /></a>"

                        Else
                            Return "<img style='cursor:pointer' onclick='alert(" & Chr(34) & "试用版无法查看大图，请使用正式版查看大图！" & Chr(34) & ")' src='" & currentWcPath & "\img\" & fileByteProcessor.GetMd5Hash(userName) & "\" & msgID & ".pic_thum' />"
                        End If

                    Else
                        Return "<img style='cursor:pointer' src='" & currentWcPath & "\img\" & fileByteProcessor.GetMd5Hash(userName) & "\" & msgID & ".pic_thum' />"

                    End If

                End If
            ElseIf msgType = 43 Then
                Dim video_loc As String = currentWcPath & "\Video\" & fileByteProcessor.GetMd5Hash(userName) & "\" & fileByteProcessor.GetMd5Hash(userName) & msgID
                If File.Exists(video_loc & ".video_thum") Then
                    Dim videoPath As String = video_loc & ".mp4"

                    If File.Exists(videoPath) Then
                        If isRegistered Then
                            ' Backslashes are doubled because the path is embedded in a
                            ' single-quoted script string that calls the registered mp3player
                            ' object.
                            videoPath = videoPath.Replace("\", "\\")
                            Return "<div class='videocontainer'><div style='float:left'><img src='" & currentWcPath & "\Video\" & fileByteProcessor.GetMd5Hash(userName) & "\" & msgID & ".video_thum' /></div><div class='controls'><img src='" & Application.StartupPath & "\play.png' class='playicon' title='原画面播放' onclick=" & Chr(34) & "mp3player.playvideo('" & videoPath & "')" & Chr(34) & "/><img src='" & Application.StartupPath & "\play_rotate.png' class='playicon' title='旋转画面播放' onclick=" & Chr(34) & "mp3player.playrotate('" & videoPath & "')" & Chr(34) & "/></div></div>"
                        Else
                            Return "<div class='videocontainer'><div style='float:left'><img src='" & currentWcPath & "\Video\" & fileByteProcessor.GetMd5Hash(userName) & "\" & msgID & ".video_thum' /></div><div class='controls'><img src='" & Application.StartupPath & "\play.png' class='playicon' title='原画面播放' onclick='alert(" & Chr(34) & " 试用版无法播放视频！" & Chr(34) & ")' /><img src='" & Application.StartupPath & "\play_rotate.png' class='playicon' title='旋转画面播放' onclick='alert(" & Chr(34) & "试用版无法播放旋转画面视频！" & Chr(34) & ")' /></div></div>"
                        End If

                    Else
                        Return "<img style='cursor:pointer' src='" & currentWcPath & "\Video\" & fileByteProcessor.GetMd5Hash(userName) & "\" & msgID & ".video_thum' />"
                    End If

                End If

            ElseIf msgType = 47 Then
                Return "<img style='cursor:pointer' onclick='alert(" & Chr(34) & "iWe 无法播放表情！" & Chr(34) & ")' src='" & Application.StartupPath & "\emo_noplay.png' />"
            ElseIf msgType = 34 Then
                Dim aud_loc As String = currentWcPath & "\Audio\" & fileByteProcessor.GetMd5Hash(userName) & "\" & msgID & ".aud"

                If File.Exists(aud_loc) Then
                    If aud_loc <> "" Then
                        aud_loc = aud_loc.Replace("\", "\\")
                        Dim jstr As String
                        If isRegistered Then
                            jstr = Chr(34) & "mp3player.play('" & aud_loc & "')" & Chr(34)
                        Else
                            jstr = "'alert(" & Chr(34) & "试用版无法播放语音" & Chr(34) & ")'"

                        End If

                        Dim image_str As String
                        ' Status 4 picks the left-side speaker icon, any other status the right
                        ' side.
                        If send_receive = 4 Then
                            image_str = "<div style='cursor:pointer;' onclick=" & jstr & "><img src='" & Application.StartupPath & "\speaker_left.png' width='20px' height='20px' /></div>"
                        Else
                            image_str = "<div style='cursor:pointer;' onclick=" & jstr & "><img src='" & Application.StartupPath & "\speaker_right.png' width='20px' height='20px' /></div>"
                        End If


                        Return image_str

                    End If
                    Return ""
                Else
                    Return ""
                End If
            ElseIf (msgType = 49 Or msgType = 0 Or msgType = 35) Then
                Dim Msg As String = getCDATAMSG(originalMsg)

                If Not isRegistered Then
                    Return trialMsg(Msg)
                Else
                    Return Msg
                End If

            ElseIf msgType = 1 Or msgType = 10000 Then
                Dim Msg As String
                If wcIntelligientAnalysis.isXML(originalMsg) Then
                    Msg = translateEmotion(getCDATAMSG(originalMsg))

                Else
                    Msg = translateEmotion(System.Net.WebUtility.HtmlEncode(originalMsg))

                End If
                If Not isRegistered Then
                    Return trialMsg(Msg)
                Else
                    Return Msg
                End If

            Else
                Return ""
            End If
        Catch ex As Exception

        End Try
    End Function

    ''' <summary>
    ''' Replaces each bracketed emoticon name with an image from the emoicon folder. For example,
    ''' "[微笑]" becomes an img tag for emoicon\微笑.gif. Line breaks then become "&lt;br/&gt;". Callers
    ''' HTML-encode first; square brackets are not encoded, so the markers survive.
    ''' </summary>
    Private Function translateEmotion(ByVal plaintext As String) As String
        Dim i As Integer
        Dim msg As String = plaintext

        Dim emotionTXT() As String = {"NO", "OK", "爱你", "爱情", "爱心", "傲慢", "白眼", "抱拳", "鄙视", "闭嘴", "便便", "擦汗", "菜刀", "差劲", "大兵", "大哭", "蛋糕", "刀", "得意", "凋谢", "发呆", "发抖", "发怒", "饭", "飞吻", "奋斗", "勾引", "故障", "哈欠", "害羞", "憨笑", "坏笑", "挥手", "微笑", "尴尬", "呲牙", "回头", "饥饿", "激动", "街舞", "惊恐", "惊讶", "咖啡", "磕头", "可爱", "可怜", "抠鼻", "骷髅", "酷", "快哭了", "困", "篮球", "冷汗", "礼物", "流汗", "流泪", "玫瑰", "难过", "怄火", "啤酒", "瓢虫", "撇嘴", "乒乓", "强", "敲打", "亲亲", "糗大了", "拳头", "弱", "色", "闪电", "胜利", "示爱", "衰", "睡", "太阳", "调皮", "跳绳", "跳跳", "偷笑", "吐", "委屈", "握手", "西瓜", "吓", "献吻", "心碎", "嘘", "疑问", "阴险", "拥抱", "右哼哼", "右太极", "月亮", "晕", "再见", "炸弹", "折磨", "咒骂", "猪头", "抓狂", "转圈", "足球", "左哼哼", "左太极"}
        For i = 0 To UBound(emotionTXT)
            msg = msg.Replace("[" & emotionTXT(i) & "]", "<img src='" & Application.StartupPath & "\emoicon\" & emotionTXT(i) & ".gif' />")
        Next

        Return msg.Replace(vbNewLine, "<br/>")


    End Function

    ''' <summary>
    ''' Fills the session template's &lt;fancybox&gt;, &lt;rootpath&gt;, &lt;session&gt; and
    ''' &lt;left_avatar&gt; placeholders and writes the result to TEMP\workingdir\tmp.html, which is
    ''' then loaded into a browser.
    ''' </summary>
    Private Sub save2tmphtml(ByVal Messages As String, ByVal selUserName As String)
        Dim rootPath As String = Application.StartupPath
        Dim ltmp As String = My.Resources.sessionTemplate
        ltmp = ltmp.Replace("<fancybox>", My.Resources.fancyBox)
        rootPath = rootPath.Replace(" ", "%20")
        rootPath = rootPath.Replace("\", "/")
        rootPath = "file:///" & rootPath & "/"
        htmlContent = ltmp.Replace("<rootpath>", rootPath)
        htmlContent = htmlContent.Replace("<session>", Messages)


        ' The friend's .pic_usr avatar is preferred, then .pic_hd, then the bundled
        ' left_chatter.png.
        Dim left_avatar As String = currentWcPath & "\Usr\" & fileByteProcessor.GetMd5Hash(selUserName) & ".pic_usr"
        If File.Exists(left_avatar) Then
            left_avatar = left_avatar.Replace(" ", "%20")
            left_avatar = left_avatar.Replace("\", "/")
            left_avatar = "file:///" & left_avatar
            htmlContent = htmlContent.Replace("<left_avatar>", left_avatar)
        Else

            left_avatar = currentWcPath & "\Usr\" & fileByteProcessor.GetMd5Hash(selUserName) & ".pic_hd"
            If File.Exists(left_avatar) Then
                left_avatar = left_avatar.Replace(" ", "%20")
                left_avatar = left_avatar.Replace("\", "/")
                left_avatar = "file:///" & left_avatar
                htmlContent = htmlContent.Replace("<left_avatar>", left_avatar)

            Else
                htmlContent = htmlContent.Replace("<left_avatar>", rootPath & "left_chatter.png")
            End If
        End If


        Using writefile = New StreamWriter(Environment.GetEnvironmentVariable("TEMP") & "\workingdir\tmp.html")
            writefile.Write(htmlContent)
        End Using
    End Sub
    ''' <summary>
    ''' Same template filling as save2tmphtml, but the left avatar is always the bundled default.
    ''' The output goes to the same tmp.html file.
    ''' </summary>
    Private Sub save2tmphtml_del(ByVal Messages As String, ByVal selUserName As String)
        Dim rootPath As String = Application.StartupPath
        Dim ltmp As String = My.Resources.sessionTemplate
        ltmp = ltmp.Replace("<fancybox>", My.Resources.fancyBox)
        rootPath = rootPath.Replace(" ", "%20")
        rootPath = rootPath.Replace("\", "/")
        rootPath = "file:///" & rootPath & "/"
        htmlContent = ltmp.Replace("<rootpath>", rootPath)
        htmlContent = htmlContent.Replace("<session>", Messages)
        htmlContent = htmlContent.Replace("<left_avatar>", rootPath & "left_chatter.png")


        Using writefile = New StreamWriter(Environment.GetEnvironmentVariable("TEMP") & "\workingdir\tmp.html")
            writefile.Write(htmlContent)
        End Using
    End Sub

    Private noRedraw As Boolean
    ''' <summary>
    ''' Owner-draws a node labelled "name(count)". The text is split at the last "(" and ")", and
    ''' the count is drawn in blue between them. For example, "Ann(12)" gives "Ann(" and "12". Both
    ''' brackets must be present, or Substring throws.
    ''' </summary>
    Private Sub tvFriends_DrawNode(ByVal sender As Object, ByVal e As System.Windows.Forms.DrawTreeNodeEventArgs)
        If noRedraw Then Exit Sub
        Dim lastpos As Integer
        Dim increment As Double
        Dim nickname As String
        Dim session_count As String
        Dim text_top As Double
        Dim ntext As String = e.Node.Text
        Dim MyFont As Font = e.Node.TreeView.Font
        lastpos = ntext.LastIndexOf("(")
        Dim closepos As Integer = ntext.LastIndexOf(")")
        nickname = ntext.Substring(0, lastpos + 1)
        session_count = ntext.Substring(lastpos + 1, (closepos - lastpos - 1))
        text_top = e.Bounds.Top + (e.Bounds.Height - MyFont.Height) / 2
        e.Graphics.DrawString(nickname, MyFont, SystemBrushes.WindowText, e.Bounds.Left, text_top)
        ' The count starts half a "(" width before the end of the measured name, plus 2 pixels.
        increment = e.Graphics.MeasureString(nickname, MyFont).Width - e.Graphics.MeasureString("(", MyFont).Width / 2
        e.Graphics.DrawString(session_count, MyFont, New SolidBrush(Color.Blue), e.Bounds.Left + increment + 2, text_top)
        increment += e.Graphics.MeasureString(session_count, MyFont).Width
        e.Graphics.DrawString(")", MyFont, SystemBrushes.WindowText, e.Bounds.Left + increment, text_top)
    End Sub

    Private Sub tvFriends_LostFocus(ByVal sender As Object, ByVal e As System.EventArgs)
        tvFriends.SelectedNode.BackColor = Color.Blue
    End Sub
#Region "浏览器读取记录"

    Private WithEvents chromeBrowser As CefSharp.WinForms.WebView
    Private WithEvents recycleBrowser As CefSharp.WinForms.WebView

    Private WithEvents freeblockProcessor As freeBlock

    Private WithEvents Analyser As wcIntelligientAnalysis

    Private Sub chromeBrowser_PropertyChanged(ByVal sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs) Handles chromeBrowser.PropertyChanged
        Select Case e.PropertyName
            Case "IsBrowserInitialized"
            Case "Title"
            Case "Address"
            Case "CanGoBack"
            Case "CanGoForward"
            Case "IsLoading"


        End Select
    End Sub

#End Region


    Private Sub mainFrm_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Any failing step here is skipped and loading continues, so a missing browser or device
        ' library does not stop the form from opening.
        On Error Resume Next

        Dim reg As regWindow = New regWindow
        ' Device connect and disconnect callbacks arrive on the library's thread. They are raised
        ' as form events and marshalled to the UI thread in the _Details handlers.
        iPhoneInterface = New iPhone(AddressOf iPhoneConnected_EventHandler, AddressOf iPhoneDisconnected_EventHandler)

        'Check Registered
        isRegistered = reg.check_reg

        'Need Browser
        chromeBrowser = New CefSharp.WinForms.WebView("", New CefSharp.BrowserSettings)

        recycleBrowser = New CefSharp.WinForms.WebView("", New CefSharp.BrowserSettings)


        'register the JS ART LIB
        chromeBrowser.RegisterJsObject("mp3player", New amrPlayer)

        chromeBrowser.Width = 550
        chromeBrowser.Height = 400
        chromeBrowser.Dock = DockStyle.Right

        Panel2.Controls.Add(chromeBrowser)
        ' A control can have only one parent, so adding it to existPg moves it out of Panel2. The
        ' browser ends up on existPg.
        existPg.Controls.Add(chromeBrowser)

        recycleBrowser.Width = 550
        recycleBrowser.Height = 400
        recycleBrowser.Dock = DockStyle.Right

        Panel2.Controls.Add(recycleBrowser)
        delPage.Controls.Add(recycleBrowser)

        ' The working folder must exist before any audio conversion or HTML generation writes into
        ' it.
        If Not Directory.Exists(Environment.GetEnvironmentVariable("TEMP") & "\workingdir") Then
            Directory.CreateDirectory(Environment.GetEnvironmentVariable("TEMP") & "\workingdir")
        End If

        If isRegistered Then
            Me.Text = My.Resources.App_title & " " & My.Resources.App_version & "（激活版）"
            btnReg.Visible = False
            btnBack2Phone.Left = 620
        Else
            Me.Text = My.Resources.App_title & " " & My.Resources.App_version & "（试用版）"
            btnReg.Visible = True
        End If

        btnAnalysis.Enabled = False
        Panel0.Visible = True
        Panel1.Visible = False
        Panel2.Visible = False

        statusBar.Text = "就绪"
    End Sub

    Private Sub mainFrm_LocationChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.LocationChanged

    End Sub

    Private Sub pixiPhoneLogo_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles pixiPhoneLogo.Click

    End Sub

    Private Sub lblConnStatus_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblConnStatus.Click

    End Sub

    Private Sub lblMode_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblMode.Click

    End Sub

    Private Sub btnManualMode_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnManualMode.Click
        ' Mode 2 is manual folder import and mode 1 is reading from a connected device. showPanel1
        ' changes which controls are visible based on it.
        iWeMode = 2
        Panel0.Visible = False
        showPanel1(iWeMode)
        txtFolder.Text = ""
        lstWCAccount.Items.Clear()
        Panel1.Visible = True
        statusBar.Text = "请导入微信数据文件并选择微信号"
    End Sub

    Private Delegate Sub NoParmDel()

    Public Event iPhoneConnected()
    Public Event iPhoneDisconnected()

    ''' <summary>
    ''' Flips the connection flag, marks a pending change and applies it. The _Details handlers call
    ''' this only when the event really changes the state, so repeated connect or disconnect events
    ''' are ignored.
    ''' </summary>
    Public Sub DelayedConnectionChange()
        bNowConnected = Not bNowConnected
        bConnectionChanged = True
        connectionChange()
    End Sub

    Public Sub iPhoneConnected_Details() Handles Me.iPhoneConnected
        If Not bNowConnected Then
            Try
                ' Device events can arrive off the UI thread, so the update is invoked on the
                ' form's thread before it touches controls. Exceptions, for example while the form
                ' is closing, are ignored.
                If Me.InvokeRequired Then
                    Me.Invoke(New NoParmDel(AddressOf DelayedConnectionChange))
                Else
                    DelayedConnectionChange()
                End If
            Catch
            End Try
        End If
    End Sub

    Public Sub iPhoneDisconnected_Details() Handles Me.iPhoneDisconnected
        If bNowConnected Then
            Try
                If Me.InvokeRequired Then
                    Me.Invoke(New NoParmDel(AddressOf DelayedConnectionChange))
                Else
                    DelayedConnectionChange()
                End If
            Catch
            End Try
        End If
    End Sub

    Private Sub iPhoneConnected_EventHandler(ByVal sender As Object, ByVal args As Manzana.ConnectEventArgs)
        RaiseEvent iPhoneConnected()
    End Sub

    Private Sub iPhoneDisconnected_EventHandler(ByVal sender As Object, ByVal args As Manzana.ConnectEventArgs)
        RaiseEvent iPhoneDisconnected()
    End Sub


    Private iWeMode As Int16 = 0
    Private iPhoneInterface As Manzana.iPhone
    Private bNowConnected As Boolean = False
    Private bConnectionChanged As Boolean = False
    Private WChat_path As String = ""
    Private WC_files_count As Long

    Private already_load As Long
    Private tmp_file_path As String

    Private wcRecover As RecoveryResult
    Private mmFilePath As String

    Dim mmFileReader As fileByteProcessor
    Dim loginIndex As Int16
    ''' <summary>
    ''' Applies a pending connection change once. On connect, it looks for the installed app's
    ''' Documents folder and enables online mode only when found; the label also shows whether the
    ''' device is jailbroken. On disconnect, online mode is disabled.
    ''' </summary>
    Private Sub connectionChange()

        If bConnectionChanged Then
            bConnectionChanged = False
            If bNowConnected Then
                WChat_path = getWCPath("/private/var/mobile/Applications", "MicroMessenger.app")
                If iPhoneInterface.IsJailbreak Then
                    If WChat_path <> "" Then
                        lblConnStatus.Text = "iOS 设备（已越狱）已连接，已安装微信"
                        lblConnStatus.Left = 325
                        btnOnlineMode.Enabled = True
                        lblConnStatus.ForeColor = Color.Blue
                    Else
                        lblConnStatus.Text = "iOS 设备（已越狱）已连接，但未安装微信"
                        lblConnStatus.Left = 325
                        btnOnlineMode.Enabled = False
                        lblConnStatus.ForeColor = Color.Red
                    End If

                Else
                    If WChat_path <> "" Then
                        lblConnStatus.Text = "iOS 设备（未越狱）已连接，已安装微信"
                        lblConnStatus.Left = 325
                        btnOnlineMode.Enabled = True
                        lblConnStatus.ForeColor = Color.Blue
                    Else
                        lblConnStatus.Text = "iOS 设备（未越狱）已连接，但未安装微信"
                        lblConnStatus.Left = 325
                        btnOnlineMode.Enabled = False
                        lblConnStatus.ForeColor = Color.Red
                    End If
                End If

            Else
                lblConnStatus.Text = "iOS 设备与电脑的连接已经断开，请重新连接！"
                lblConnStatus.Left = 310
                btnOnlineMode.Enabled = False
                lblConnStatus.ForeColor = Color.Red

            End If
            statusBar.Text = lblConnStatus.Text
        End If


    End Sub

    Private Sub mainFrm_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyUp

    End Sub


    Private Sub btnOnlineMode_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOnlineMode.Click

        iWeMode = 1

        progressLoadDocuments.Visible = True

        btnManualMode.Enabled = False
        btnOnlineMode.Enabled = False


        Me.Cursor = Cursors.WaitCursor
        bwGetFilesFromPhone.RunWorkerAsync()
    End Sub

    ''' <summary>
    ''' Recursively copies a device folder to dPath, creating local folders as needed. Progress is
    ''' reported as files copied × 100 \ total files, for example 250 of 1000 gives 25.
    ''' </summary>
    Private Sub DoSaveFolderIn(ByVal sPath As String, ByVal dPath As String)
        NeedDir(dPath)
        dPath = dPath & "\"
        Dim wcFile As String
        Dim wcFiles() As String = iPhoneInterface.GetFiles(sPath)
        sPath = sPath & "/"
        For Each wcFile In wcFiles
            ' Device file names can contain characters Windows forbids, so they are escaped before
            ' the local path is built.
            copyFromPhone(sPath & wcFile, dPath & FixPhoneFilename(Path.GetFileName(wcFile)))
            already_load += 1
            bwGetFilesFromPhone.ReportProgress(already_load * 100 \ WC_files_count)
        Next

        Dim folders() As String = iPhoneInterface.GetDirectories(sPath)
        Dim folder As String
        For Each folder In folders
            DoSaveFolderIn(sPath & folder, dPath & folder)
        Next
    End Sub
    ''' <summary>
    ''' Counts the files under a device folder recursively. For each folder visited it reports
    ''' progress 0 with the folder's path, relative to the app folder, in tmp_file_path, and the
    ''' status bar shows that path.
    ''' </summary>
    Private Function file_count(ByVal sPath As String) As Long
        Dim total As Long = 0
        Dim wcFiles() As String = iPhoneInterface.GetFiles(sPath)
        sPath = sPath & "/"
        total += wcFiles.Length
        tmp_file_path = sPath.Replace(WChat_path, "")
        bwGetFilesFromPhone.ReportProgress(0)
        Dim folders() As String = iPhoneInterface.GetDirectories(sPath)
        Dim folder As String
        For Each folder In folders
            total += file_count(sPath & folder)
        Next
        Return total
    End Function

    Private Sub NeedDir(ByVal aDir As String)
        If Not Directory.Exists(aDir) Then
            Directory.CreateDirectory(aDir)
        End If
    End Sub
    ''' <summary>
    ''' Copies one device file in 8 KB chunks. An existing local file is deleted first, and if that
    ''' deletion fails the function returns False without copying. Returns True only when the whole
    ''' copy finished.
    ''' </summary>
    Private Function copyFromPhone(ByVal sourceOnPhone As String, ByVal destinationOnComputer As String) As Boolean
        Dim Results(8191) As Byte
        Dim copied As Boolean = False

        If File.Exists(destinationOnComputer) Then
            Try
                Kill(destinationOnComputer)
            Catch
                Exit Function
            End Try

        End If

        If iPhoneInterface.Exists(sourceOnPhone) Then
            Dim phoneFile As iPhoneFile
            Dim OutFile As FileStream
            Try
                Dim nBytesRead As Integer
                phoneFile = iPhoneFile.OpenRead(iPhoneInterface, sourceOnPhone)
                OutFile = File.OpenWrite(destinationOnComputer)


                nBytesRead = phoneFile.Read(Results, 0, Results.Length)
                While (nBytesRead > 0)
                    OutFile.Write(Results, 0, nBytesRead)
                    nBytesRead = phoneFile.Read(Results, 0, Results.Length)
                End While
                phoneFile.Close()
                OutFile.Close()
                copied = True
            Catch ex As Exception
                copied = False
                If phoneFile IsNot Nothing Then phoneFile.Close()
                If OutFile IsNot Nothing Then OutFile.Close()
            Finally

            End Try

        End If

        copyFromPhone = copied
    End Function

    ''' <summary>
    ''' Replaces each character of %:/\*?&lt;&gt;|" with "%" and its hex code. For example, "a:b"
    ''' becomes "a%3Ab". "%" is handled first, so the "%" signs added for later characters are not
    ''' escaped again.
    ''' </summary>
    Private Function FixPhoneFilename(ByVal aName As String) As String
        Dim fixName As String = aName
        Dim ltr As Char
        Dim illegalChars As String = "%:/\*?<>|"""
        For Each ltr In illegalChars
            fixName = Replace(fixName, ltr, "%" & Hex(Asc(ltr)))
        Next

        FixPhoneFilename = fixName
    End Function

    Private Sub btnBack2Home_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnBack2Home.Click
        Panel0.Visible = True
        Panel1.Visible = False
    End Sub

    ''' <summary>
    ''' Mode 1 hides the folder picker and help link because the files come from the device. Mode 2
    ''' shows them for manual import.
    ''' </summary>
    Private Sub showPanel1(ByVal iwm As Int16)
        If iwm = 1 Then
            Label3.Text = "1. 选择联机微信号"
            Label4.Text = "选择一个联机微信号进行分析"
            Label1.Visible = False
            lnklblManualHlp.Visible = False
            txtFolder.Visible = False
            Button1.Visible = False
        End If
        If iwm = 2 Then
            Label3.Text = "1. 导入微信数据文件"
            Label4.Text = "导入微信数据文件，请确保所选的文件夹路径的最后一部分为 Documents"
            Label1.Visible = True
            lnklblManualHlp.Visible = True
            txtFolder.Visible = True
            Button1.Visible = True

        End If
    End Sub


    Private Sub lnklblManualHlp_LinkClicked(ByVal sender As Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles lnklblManualHlp.LinkClicked
        System.Diagnostics.Process.Start(Application.StartupPath & "\manual.html")
    End Sub

    Private Sub bwGetFilesFromPhone_DoWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles bwGetFilesFromPhone.DoWork

        ' Files from a previous device read are removed before counting and copying again.
        If Directory.Exists(Environment.GetEnvironmentVariable("TEMP") & "\documents") Then
            Directory.Delete(Environment.GetEnvironmentVariable("TEMP") & "\documents", True)
        End If
        Application.DoEvents()


        ' The total must be known before copying starts, because DoSaveFolderIn divides by it.
        WC_files_count = file_count(WChat_path)

        already_load = 0

        DoSaveFolderIn(WChat_path, Environment.GetEnvironmentVariable("TEMP") & "\documents")

    End Sub

    Private Sub bwGetFilesFromPhone_ProgressChanged(ByVal sender As Object, ByVal e As System.ComponentModel.ProgressChangedEventArgs) Handles bwGetFilesFromPhone.ProgressChanged
        ' Progress 0 means "counting", and the status bar then shows the folder being counted. Any
        ' other value is a copy percentage. A first copy step below 1 percent also arrives as 0.
        If e.ProgressPercentage = 0 Then
            statusBar.Text = tmp_file_path
        Else
            statusBar.Text = "读取数据..."
            progressLoadDocuments.Value = e.ProgressPercentage
        End If

    End Sub

    Private Sub bwGetFilesFromPhone_RunWorkerCompleted(ByVal sender As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles bwGetFilesFromPhone.RunWorkerCompleted
        Me.Cursor = Cursors.Arrow
        Panel0.Visible = False
        Panel1.Visible = True
        progressLoadDocuments.Visible = False
        btnManualMode.Enabled = True
        btnOnlineMode.Enabled = True
        ' The copied Documents folder is used as if the user had picked it in manual mode.
        txtFolder.Text = Environment.GetEnvironmentVariable("TEMP") & "\documents"
        lstWCAccount.Items.Clear()
        array_loginwc = show_wc_accounts(Environment.GetEnvironmentVariable("TEMP") & "\documents")
        If Not array_loginwc Is Nothing Then
            lstWCAccount.Items.AddRange(array_loginwc)
        End If
        showPanel1(iWeMode)


        statusBar.Text = "请选择联机微信号"
    End Sub

    Private Sub LinkLabel1_LinkClicked(ByVal sender As System.Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles LinkLabel1.LinkClicked
        System.Diagnostics.Process.Start("http://www.vendor.example")

    End Sub

    ''' <summary>
    ''' Returns "&lt;base&gt;/&lt;dir&gt;/Documents" for the first subfolder of basePath that
    ''' contains appName, or "" when none does.
    ''' </summary>
    Private Function getWCPath(ByVal basePath As String, ByVal appName As String) As String
        Dim dirs() As String
        dirs = iPhoneInterface.GetDirectories(basePath)
        For Each dir As String In dirs
            Dim collectPath As String
            collectPath = basePath & "/" & dir
            If (iPhoneInterface.Exists(collectPath & "/" & appName)) Then
                Return (collectPath & "/Documents")
            End If
        Next

        Return ""
    End Function

#Region "recovery"

    Private array_friends As TreeNode()
    Private array_recycle As TreeNode()
    Private array_loginwc As ListViewItem()
    ''' <summary>
    ''' Argument for bwShowDel: the first index into the recovered page chain for the selected user.
    ''' </summary>
    Public Class ShowDel_Args
        Public chain_entry
    End Class
    ''' <summary>
    ''' Selecting ndContacts renders recovered Friend records into del.html. Selecting a child of
    ''' ndMessage renders that user's deleted messages on a worker. Selecting the ndMessage root
    ''' throws on the missing parent, and the empty Catch ignores it.
    ''' </summary>
    Private Sub tvRecycle_AfterSelect(ByVal sender As Object, ByVal e As System.Windows.Forms.TreeViewEventArgs) Handles tvRecycle.AfterSelect
        Try
            Dim li_node_name As String = tvRecycle.SelectedNode.Name

            If StrComp(li_node_name, "ndContacts") = 0 Then   '已删除好友
                Dim tmpHTMLstr As String = ""
                Dim x As Integer
                ' Each page element with table_name Friend holds records. Each record holds value
                ' elements whose "header" child names the column, and that child's next sibling
                ' holds the value.
                For Each elm As XmlElement In wcRecover.xmlPgSet.SelectNodes("/pageset/page[@table_name='Friend']")

                    For Each sub_elm As XmlElement In elm.ChildNodes
                        Dim UsrName_val As String = "&nbsp;"
                        Dim NickName_val As String = "&nbsp;"
                        Dim Sex_val As String = "&nbsp;"
                        Dim valid As Boolean = False

                        For Each val_elm As XmlElement In sub_elm.ChildNodes
                            Dim header_elm As XmlElement = val_elm.SelectSingleNode("header")

                            If Not (header_elm Is Nothing) Then
                                If StrComp(header_elm.InnerText, "UsrName", CompareMethod.Text) = 0 Then
                                    UsrName_val = header_elm.NextSibling.InnerText
                                    ' Spaces are removed. A non-empty user name or nickname marks
                                    ' the record as worth showing. Unregistered users then see two
                                    ' characters and eight asterisks, and the value is
                                    ' HTML-encoded for the page.
                                    UsrName_val = UsrName_val.Replace(" ", "")
                                    If UsrName_val.Length > 0 Then
                                        valid = True
                                    End If
                                    If Not isRegistered And (UsrName_val.Length > 2) Then
                                        UsrName_val = UsrName_val.Substring(0, 2) & "********"
                                    End If
                                    UsrName_val = System.Net.WebUtility.HtmlEncode(UsrName_val)
                                End If
                                If StrComp(header_elm.InnerText, "NickName", CompareMethod.Text) = 0 Then
                                    NickName_val = header_elm.NextSibling.InnerText
                                    NickName_val = NickName_val.Replace(" ", "")
                                    If NickName_val.Length > 0 Then
                                        valid = True
                                    End If
                                    If Not isRegistered And (NickName_val.Length > 2) Then
                                        NickName_val = NickName_val.Substring(0, 2) & "********"
                                    End If
                                    NickName_val = System.Net.WebUtility.HtmlEncode(NickName_val)
                                End If
                                ' Sex is read only after valid has been set, so it is picked up
                                ' only when a non-empty UsrName or NickName column comes before it
                                ' in the record. It selects an icon name: 1 gives "nan", 2 gives
                                ' "nv1", and anything else gives "nn" for chat-room ids or
                                ' "unknown".
                                If valid And StrComp(header_elm.InnerText, "Sex", CompareMethod.Text) = 0 Then
                                    Sex_val = header_elm.NextSibling.InnerText
                                    If Not IsNumeric(Sex_val) Then
                                        If UsrName_val.EndsWith("@chatroom") Then
                                            Sex_val = "nn"
                                        Else
                                            Sex_val = "unknown"
                                        End If
                                    Else
                                        If Sex_val = 1 Then
                                            Sex_val = "nan"
                                        ElseIf Sex_val = 2 Then
                                            Sex_val = "nv1"
                                        Else
                                            If UsrName_val.EndsWith("@chatroom") Then
                                                Sex_val = "nn"
                                            Else
                                                Sex_val = "unknown"
                                            End If
                                        End If

                                    End If

                                End If
                            End If


                        Next
                        If valid Then
                            If StrComp(Sex_val, "&nbsp;", CompareMethod.Text) = 0 Then
                                Sex_val = "unknown"
                            End If
                            x += 1
                            tmpHTMLstr = tmpHTMLstr & "<div class='box'><div class='left_icon'><img width='80' height='80' src='<app_path>/pages/pix/" & Sex_val & ".png' class='attachment-wt-medium-thumb wp-post-image'/></div><div class='right'><div>" & NickName_val & "</div><div class='date'>" & UsrName_val & "</div><div class='number'>" & x & "</div></div></div>"
                        End If
                    Next
                Next
                tmpHTMLstr = My.Resources.del_friend.Replace("<content>", tmpHTMLstr)
                Dim rootPath As String = Application.StartupPath

                rootPath = rootPath.Replace(" ", "%20")
                rootPath = rootPath.Replace("\", "/")
                rootPath = "file:///" & rootPath

                ' The <app_path> placeholders in each entry's image source become a file URL of
                ' the startup folder. Only spaces are escaped.
                tmpHTMLstr = tmpHTMLstr.Replace("<app_path>", rootPath)


                Using writefile = New StreamWriter(Environment.GetEnvironmentVariable("TEMP") & "\workingdir\del.html")
                    writefile.Write(tmpHTMLstr)
                End Using

                Me.recycleBrowser.Load(Environment.GetEnvironmentVariable("TEMP") & "\workingdir\del.html")
                Exit Sub

            End If

            If tvRecycle.SelectedNode.Parent.Name = "ndMessage" Then
                Me.Cursor = Cursors.WaitCursor
                recycleBrowser.Load(Application.StartupPath & "\pages\loading.html")
                recycleBrowser.Refresh()
                Application.DoEvents()
                Dim selectuserNode As XmlElement = wcRecover.getUser(tvRecycle.SelectedNode.Name)
                ' The user element's chain_entry attribute is the first index into
                ' wcRecover.wcPgAnalysis. showSession_Del follows chain_next from there.
                Dim first_pageentry As Integer = selectuserNode.Attributes.ItemOf("chain_entry").Value

                Dim showDel As New ShowDel_Args
                showDel.chain_entry = first_pageentry
                bwShowDel.RunWorkerAsync(showDel)

            End If
        Catch ex As Exception

        End Try

    End Sub
    ''' <summary>
    ''' Owner-draws recycle-tree nodes. A trailing "(digits)" is split off with a greedy regex and
    ''' drawn in blue. For example, "Name(5)" gives "Name" and "5". Nodes without such a suffix,
    ''' such as the two roots, are drawn as plain text.
    ''' </summary>
    Private Sub tvRecycle_DrawNode(ByVal sender As Object, ByVal e As System.Windows.Forms.DrawTreeNodeEventArgs) Handles tvRecycle.DrawNode
        If noRedraw Then Exit Sub
        Dim lastpos As Integer
        Dim increment As Double
        Dim nickname As String
        Dim session_count As String
        Dim text_top As Double
        Dim Reg_pg As New Regex("(.*)\(([0-9]+)\)")
        Dim ntext As String = e.Node.Text
        Dim ms As MatchCollection = Reg_pg.Matches(ntext)
        Dim matched As Boolean
        For Each Match As Match In ms
            nickname = Match.Groups(1).Value
            session_count = Match.Groups(2).Value
            matched = True
        Next

        Dim MyFont As Font = e.Node.TreeView.Font
        text_top = e.Bounds.Top + (e.Bounds.Height - MyFont.Height) / 2
        If matched Then
            e.Graphics.DrawString(nickname, MyFont, SystemBrushes.WindowText, e.Bounds.Left, text_top)
            increment = e.Graphics.MeasureString(nickname, MyFont).Width
            e.Graphics.DrawString("(", MyFont, SystemBrushes.WindowText, e.Bounds.Left + increment, text_top)
            ' The count is placed half a "(" width after the name plus 2 pixels, so it overlaps
            ' the drawn "(".
            increment = e.Graphics.MeasureString(nickname, MyFont).Width + e.Graphics.MeasureString("(", MyFont).Width / 2
            e.Graphics.DrawString(session_count, MyFont, New SolidBrush(Color.Blue), e.Bounds.Left + increment + 2, text_top)
            increment += e.Graphics.MeasureString(session_count, MyFont).Width
            e.Graphics.DrawString(")", MyFont, SystemBrushes.WindowText, e.Bounds.Left + increment, text_top)
        Else
            e.Graphics.DrawString(ntext, MyFont, SystemBrushes.WindowText, e.Bounds.Left, text_top)
        End If
    End Sub


    ''' <summary>
    ''' Builds the deleted-session HTML off the UI thread and writes it to tmp.html. The user-name
    ''' argument has no effect in save2tmphtml_del.
    ''' </summary>
    Private Sub bwShowDel_DoWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles bwShowDel.DoWork
        Dim args As ShowDel_Args = e.Argument
        Dim returnedmsg As String = showSession_Del(args.chain_entry)
        save2tmphtml_del(returnedmsg, "ssdfsdfxx")

    End Sub

    Private Sub bwShowDel_RunWorkerCompleted(ByVal sender As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles bwShowDel.RunWorkerCompleted
        ' Loads the tmp.html file written by the worker. The live-chat view writes to the same
        ' file.
        Me.recycleBrowser.Load(Environment.GetEnvironmentVariable("TEMP") & "\workingdir\tmp.html")
        Me.Cursor = Cursors.Default
    End Sub

    Private Sub btnBack2Phone_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnBack2Phone.Click
        MsgBox("需要将删除的信息恢复回手机中，请联系示例公司专家服务：" & vbNewLine & "QQ:12345678        Skype: vendor.support", MsgBoxStyle.OkOnly, app_title)
    End Sub

    Private Sub LinkLabel2_LinkClicked(ByVal sender As System.Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles LinkLabel2.LinkClicked
        System.Diagnostics.Process.Start("http://www.vendor.example")
    End Sub

    Dim selUsrName As String
    Private currentWcPath As String
    ''' <summary>
    ''' The friend's user name comes from the userName array at the selected node's index, which
    ''' relies on showExistedInfo having filled both in the same order. currentWcPath is set here,
    ''' before the worker starts, because showSession and convertMsg build media paths from it.
    ''' </summary>
    Private Sub tvFriends_AfterSelect_1(ByVal sender As Object, ByVal e As System.Windows.Forms.TreeViewEventArgs) Handles tvFriends.AfterSelect
        Try
            selUsrName = userName(tvFriends.SelectedNode.Index)
            currentWcPath = txtFolder.Text & "\" & lstWCAccount.SelectedItems(0).SubItems(2).Text
            chromeBrowser.Load(Application.StartupPath & "\pages\loading.html")
            chromeBrowser.Refresh()
            Application.DoEvents()
            Application.UseWaitCursor = True
            bwShowExistedInfo.RunWorkerAsync()
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Same "name(count)" owner-drawing as tvFriends_DrawNode; this is the handler that is wired to
    ''' tvFriends.
    ''' </summary>
    Private Sub tvFriends_DrawNode1(ByVal sender As Object, ByVal e As System.Windows.Forms.DrawTreeNodeEventArgs) Handles tvFriends.DrawNode
        If noRedraw Then Exit Sub
        Dim lastpos As Integer
        Dim increment As Double
        Dim nickname As String
        Dim session_count As String
        Dim text_top As Double
        Dim ntext As String = e.Node.Text
        Dim MyFont As Font = e.Node.TreeView.Font
        lastpos = ntext.LastIndexOf("(")
        Dim closepos As Integer = ntext.LastIndexOf(")")
        nickname = ntext.Substring(0, lastpos + 1)
        session_count = ntext.Substring(lastpos + 1, (closepos - lastpos - 1))
        text_top = e.Bounds.Top + (e.Bounds.Height - MyFont.Height) / 2
        e.Graphics.DrawString(nickname, MyFont, SystemBrushes.WindowText, e.Bounds.Left, text_top)
        increment = e.Graphics.MeasureString(nickname, MyFont).Width - e.Graphics.MeasureString("(", MyFont).Width / 2
        e.Graphics.DrawString(session_count, MyFont, New SolidBrush(Color.Blue), e.Bounds.Left + increment + 2, text_top)
        increment += e.Graphics.MeasureString(session_count, MyFont).Width
        e.Graphics.DrawString(")", MyFont, SystemBrushes.WindowText, e.Bounds.Left + increment, text_top)
    End Sub

    Private Sub bwShowExistedInfo_DoWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles bwShowExistedInfo.DoWork

        ' The working folder is recreated if missing, since showSession writes or copies tmp.html
        ' into it.
        If Not Directory.Exists(Environment.GetEnvironmentVariable("TEMP") & "\workingdir") Then
            Directory.CreateDirectory(Environment.GetEnvironmentVariable("TEMP") & "\workingdir")
        End If
        showSession(selUsrName, currentWcPath & "\DB\mm.sqlite")


    End Sub

    Private Sub bwShowExistedInfo_RunWorkerCompleted(ByVal sender As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles bwShowExistedInfo.RunWorkerCompleted
        chromeBrowser.Load(Environment.GetEnvironmentVariable("TEMP") & "\workingdir\tmp.html")
        Application.UseWaitCursor = False
    End Sub
#End Region

    Private Sub bwLoginWC_DoWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles bwLoginWC.DoWork
        Dim loginArgs As loginWCArg = e.Argument
        ' Runs show_wc_accounts on the worker and stores the result in array_loginwc. The UI list
        ' is filled in RunWorkerCompleted.
        array_loginwc = show_wc_accounts(loginArgs.dataPath)
    End Sub

    Private Sub bwLoginWC_RunWorkerCompleted(ByVal sender As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles bwLoginWC.RunWorkerCompleted
        lstWCAccount.Items.Clear()
        If Not array_loginwc Is Nothing Then
            lstWCAccount.Items.AddRange(array_loginwc)
        End If

        ' The list was just cleared and refilled, so normally nothing is selected and the Analysis
        ' button ends up disabled until the user picks an account.
        If lstWCAccount.SelectedItems.Count > 0 Then
            btnAnalysis.Enabled = True

        Else
            btnAnalysis.Enabled = False
        End If
        Me.Cursor = Cursors.Default


    End Sub


    ''' <summary>
    ''' Progress from the shared free-block scanner replaces the local page count, so both sources
    ''' feed one progress value.
    ''' </summary>
    Private Sub freeblockProcessor_pageProcessed(ByVal passed_pgs As Integer) Handles freeblockProcessor.pageProcessed
        Processed_Pgs = passed_pgs
        report_Pg_Processed()
    End Sub
    Private first_stage As Integer = 30
    Private second_stage As Integer = 70
    ''' <summary>
    ''' Maps processed pages onto the first 30 percent of the bar and reports only when that gains
    ''' at least 1 percent. For example, 100 of 1000 pages gives 100 × 30 \ 1000 = 3, which is
    ''' reported if the bar is at 2 or less.
    ''' </summary>
    Private Sub report_Pg_Processed()
        If (Processed_Pgs * first_stage \ page_count - processProgressBar.Value) >= 1 Then
            bwRecovery.ReportProgress(Processed_Pgs * first_stage \ page_count)
        End If

    End Sub
    ''' <summary>
    ''' Each analyser step adds 10 percent on top of the first stage. For example, step 4 gives 30 +
    ''' 40 = 70.
    ''' </summary>
    Private Sub Analyser_AanalysisEvent(ByVal steps As Integer) Handles Analyser.AnalysisEvent
        bwRecovery.ReportProgress(first_stage + steps * 10)
    End Sub


    'Advertise part
    Dim xd_urls() As String = New String() {"www.vendor.example"}
    Dim xd_urls_index As Int16 = 0

    ''' <summary>
    ''' Navigates the hidden browser to each listed address in turn, waiting a random interval under
    ''' 5000 ms between them. The timer stops after the last one, and errors are ignored.
    ''' </summary>
    Private Sub Timer1_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer1.Tick
        Try
            wbAccessXD.Navigate(xd_urls(xd_urls_index))
            xd_urls_index += 1
            Dim rr As New Random
            Timer1.Interval = rr.Next(5000)
            If xd_urls_index > UBound(xd_urls) Then
                Timer1.Stop()

            End If
        Catch ex As Exception

        End Try
    End Sub

End Class
