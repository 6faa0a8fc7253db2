Option Compare Text
Imports System.IO
Imports System.Security.Cryptography
Imports Microsoft.VisualBasic
Imports System.Text
Public Class clsPageInfo
    Public page_type As Short '         UInt8    The one-byte flag at offset 0 indicating the b-tree page type.
    '			    A value of 2 (0x02) means the page is an interior index b-tree page.
    '			    A value of 5 (0x05) means the page is an interior table b-tree page.
    '			    A value of 10 (0x0a) means the page is a leaf index b-tree page.
    '			    A value of 13 (0x0d) means the page is a leaf table b-tree page.
    '			    Any other value for the b-tree page type is an error.
    Public freeblock_pos As Integer '   UInt16 The two-byte integer at offset 1 gives the start of the first freeblock on the page,
    '           or is zero if there are no freeblocks.
    Public number_of_cells As Integer '      UInt16 The two-byte integer at offset 3 gives the number of cells on the page.
    Public cell_area_pos As Integer '            UInt16 The two-byte integer at offset 5 designates the start of the cell content area.
    '           A zero value for this integer is interpreted as 65536.
    Public fragmented_bytes As Integer ' Un Page Size-1  The one-byte integer at offset 7 gives the number of fragmented free bytes within the cell content area.
    Public right_most_pointer As Long '       UInt32  right-most pointer. This value appears in the header of interior b-tree pages only and is omitted from all other pages
End Class

Public Class clsRecord
    Public sColumns As Short
    Public lSerial_type(), lHeader_len() As Long ' Header must be multiplied by 13 and added to 12 to find content offsets.
    Public sColumn() As String
    Public sHeader() As String
    Public freeblock As Short
    Public Sub New(ByVal sUbound As Short)
        ReDim lSerial_type(sUbound)
        ReDim lHeader_len(sUbound)
        ReDim sColumn(sUbound)
        ReDim sHeader(sUbound)
    End Sub
    Public Function toXml() As Xml.XmlElement
        Dim xmldoc As New Xml.XmlDocument
        Dim xmlelm As Xml.XmlElement
        Dim xmlrecord As Xml.XmlElement = xmldoc.CreateElement("record")
        Dim xmlattr As Xml.XmlAttribute

        xmlattr = xmldoc.CreateAttribute("freeblock")
        xmlattr.Value = freeblock
        xmlrecord.Attributes.Append(xmlattr)
        ' Index 0 is skipped, so only slots 1 to sUbound reach the XML.
        For i As Integer = 1 To UBound(sHeader)
            Dim xmldata As Xml.XmlElement
            Dim xmlcolumn As Xml.XmlElement = xmldoc.CreateElement("column")
            xmlelm = xmldoc.CreateElement("header")
            xmlelm.AppendChild(xmldoc.CreateTextNode(sHeader(i)))
            xmlcolumn.AppendChild(xmlelm)
            xmldata = xmldoc.CreateElement("data")
            xmldata.AppendChild(xmldoc.CreateTextNode(sColumn(i)))
            xmlcolumn.AppendChild(xmldata)
            xmlrecord.AppendChild(xmlcolumn)
        Next
        ' The clone still belongs to xmldoc, so a caller must import it before adding it to
        ' another document.
        Return xmlrecord.CloneNode(True)
    End Function
End Class

Public Class fileByteProcessor
    Private FileReader As FileStream
    Private Filename As String
    Private pg_sz As Integer
    Private pg_count As Integer
    Public Sub New(ByVal fn As String)
        Dim sqlite_file_hdr() As Byte ' 100-byte The database file header. The database file header is only present in database page 1.
        Filename = fn

        ' file stream stores the unformatted binary data .
        FileReader = File.Open(Filename, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)

        sqlite_file_hdr = readBytes(0, 256)

        ' The page size is the big-endian two-byte value at offset 16; bytes 0x10 0x00 give 4096.
        pg_sz = sqlite_file_hdr(16) * 256 + sqlite_file_hdr(17)
        ' The page count is the big-endian four-byte value at offsets 28 to 31; bytes 00 00 01 00
        ' give 256.
        pg_count = sqlite_file_hdr(28) * 256 * 256 * 256 + sqlite_file_hdr(29) * 256 * 256 + sqlite_file_hdr(30) * 256 + sqlite_file_hdr(31)
    End Sub
    Public Function getPageSize() As Integer
        Return pg_sz
    End Function
    Public Function getPageCount() As Integer
        Return pg_count
    End Function
    ''' <summary>
    ''' The whole page is read just to return its first byte.
    ''' </summary>
    Public Function getPageType(ByVal pg_nbr As Integer) As Short
        Dim hdrbt() As Byte = readPageBytes(pg_nbr)
        Return hdrbt(0)
    End Function

    ''' <summary>
    ''' FileReader is cleared, so any read after this throws a NullReferenceException.
    ''' </summary>
    Public Function close()
        FileReader.Close()
        FileReader = Nothing
    End Function
    ''' <summary>
    ''' The 16-byte digest of the UTF-8 bytes becomes 32 lowercase hex characters.
    ''' </summary>
    Public Shared Function GetMd5Hash(ByVal input As String) As String
        ' Create a MD5 .NET Object
        Dim md5Hash As MD5 = MD5.Create()
        ' Create a Byte Array ( UTF8 -> Bytes )
        Dim data() As Byte = md5Hash.ComputeHash(Encoding.UTF8.GetBytes(input))
        ' Create String Builder to Iterate Byte Array
        Dim sBuilder As New StringBuilder()

        Dim i As Integer
        For i = 0 To data.Length - 1
            ' Convert Each Byte to Hex String
            sBuilder.Append(data(i).ToString("x2"))
        Next i
        ' Return MD5 Hash

        Return sBuilder.ToString()
    End Function

    Public Function readBytes(ByVal Start As Integer, ByVal Bytelen As Integer) As Byte()
        Dim fb(Bytelen - 1) As Byte
        FileReader.Seek(Start, System.IO.SeekOrigin.Begin)
        ' Read may return fewer bytes near the end of the file, and the unfilled bytes stay zero.
        FileReader.Read(fb, 0, Bytelen)
        Return fb
    End Function
    Public Function readPageBytes(ByVal pg_nbr As Integer) As Byte()
        Dim fb_page(pg_sz - 1) As Byte
        ' Page numbers start at 1, so page n begins at (n - 1) * pg_sz; page 3 with a 4096-byte
        ' page size starts at byte 8192.
        FileReader.Seek((pg_nbr - 1) * pg_sz, System.IO.SeekOrigin.Begin)
        FileReader.Read(fb_page, 0, pg_sz)
        Return fb_page
    End Function

    Public Shared Sub showBytes_UTF8(ByVal fb() As Byte, ByVal Content_pos As Long, ByVal Content_len As Integer)
        Dim to_display(Content_len - 1) As Byte
        For i = 0 To Content_len - 1
            ' fb must hold Content_pos + Content_len bytes or indexing throws.
            to_display(i) = fb(Content_pos + i)
        Next
        MsgBox(System.Text.Encoding.UTF8.GetString(to_display))
    End Sub

    Public Shared Function copyBytes(ByVal fb() As Byte, ByVal startpos As Long, ByVal len As Integer) As Byte()
        ' A len of 0 gives an empty array, and fb must hold startpos + len bytes or indexing
        ' throws.
        Dim fb_subarray(len - 1) As Byte
        For i = 0 To len - 1
            ' copy page cell pointer squence 
            fb_subarray(i) = fb(startpos + i)
        Next
        Return fb_subarray
    End Function
    ''' <summary>
    ''' Startpos must point at the b-tree header itself, so on page 1 the caller adds 100 to skip
    ''' the file header.
    ''' </summary>
    Public Shared Function getPgInfo(ByVal fb() As Byte, ByVal Startpos As Long) As clsPageInfo

        getPgInfo = New clsPageInfo
        ' After the 100 byte file header at the beginning and file. Each btree page contains eight header
        getPgInfo.page_type = fb(Startpos) 'One byte Flag indicating the type of page. (interior or Leaf page of Table or index)
        ' 2-byte integer giving the offset in the page to the start of the first freeblock, or zero if there are no freeblocks
        getPgInfo.freeblock_pos = eval_byte_int(fb, Startpos + 1, 2)
        ' 2 -byte integer giving the number of cells on the page 
        getPgInfo.number_of_cells = eval_byte_int(fb, Startpos + 3, 2)
        ' A two-byte integer giving the offset in the page to the start of the cell content area.
        ' A zero value for this integer is interpreted as 65536.
        getPgInfo.cell_area_pos = eval_byte_int(fb, Startpos + 5, 2)
        'A 1-byte integer giving the number of fragmented free bytes within the cell content area.
        getPgInfo.fragmented_bytes = fb(Startpos + 7)
        ' The four byte page number. This value is only present in interior btree pages
        getPgInfo.right_most_pointer = eval_byte_int(fb, Startpos + 8, 4)
    End Function


    Public Shared Function eval_byte_int(ByVal fb() As Byte, ByVal Startpos As Long, ByVal len_int As Integer) As Long
        Dim bt_ind As Integer = 0
        Dim int_element As Long = 0
        While (bt_ind < len_int)
            ' Bytes are combined most significant first; 0x01 0x02 gives 258.
            int_element = int_element * 256 + fb(Startpos + bt_ind)
            bt_ind = bt_ind + 1
        End While
        Return int_element
    End Function
    'The Varint Type
    ' A varint stores an integer such that smaller values use fewer bytes.
    ' If the most significant bit of a byte is zero, that byte is the last byte of the varint.


    ' Reads the offset and length of the record header within a cell
    Public Shared Function get_cellheader(ByVal fb() As Byte, ByVal Startpos As Long, ByRef header_offset_within_cell As Short, ByRef header_length_within_cell As Short)
        Dim type_datalen_bytes As Integer
        ' The header offset is the combined length of the two leading varints; cell bytes 0x05
        ' 0x01 give an offset of 2.
        header_offset_within_cell = len_varint(fb, Startpos)
        ' increments
        type_datalen_bytes = len_varint(fb, Startpos + header_offset_within_cell)
        header_offset_within_cell = header_offset_within_cell + type_datalen_bytes
        header_length_within_cell = Eval_varint(fb, Startpos + header_offset_within_cell) - len_varint(fb, Startpos + header_offset_within_cell)
    End Function
    Public Shared Function len_varint(ByVal fb() As Byte, ByVal Startpos As Long) As Long
        ' the byte is the last byte if the most significant digit is zero. Return the len of 1 otherwise call again
        If (fb(Startpos) >= 0 And fb(Startpos) < &H80) Then
            Return 1
        End If
        Return 1 + len_varint(fb, Startpos + 1)
    End Function
    Public Shared Function Decode_varint_len(ByVal varint_value As Integer) As Short
        ' Values under 128 need one byte, and every other value is counted as two.
        If (varint_value >= 0 And varint_value < &H80) Then
            Return 1
        Else
            Return 2
        End If
    End Function
    Public Shared Function Eval_varint(ByVal fb() As Byte, ByVal Startpos As Long) As Long
        If (fb(Startpos) >= 0 And fb(Startpos) < &H80) Then
            Return fb(Startpos)
        End If
        ' For a two-byte varint, 0x81 0x00 gives (1 * 128) + 0 = 128.
        Return ((CLng(fb(Startpos)) - 128) << (7 * len_varint(fb, Startpos + 1))) + Eval_varint(fb, Startpos + 1)
    End Function
    
End Class
