Imports System.IO

''' <summary>
''' The disk image formats: raw (one byte per flux interval), the MFM stage (one bit per half
''' cell, 1 = a flux transition), FDS and QDF. Mode 0 is FDS and 1 is MZ, as MainForm defines
''' them. Every converter appends what it found to the log file it is given.
''' </summary>
Public Class DataConvert

    ' Ticks of 400 ns in one bit cell, and how long one side of the disk lasts.
    Private Const FDS_1F_Count As Integer = 27
    Private Const MZ_1F_Count As Integer = 26
    Private Const FDS_DiskTime As Double = 6
    Private Const MZ_DiskTime As Double = 5.8
    ' Zero bits before the first block and between blocks.
    Private Const LeadingGap As Integer = 28300
    Private Const BlockGap As Integer = 976
    Private Const FDSSideSize As Integer = 65500

    Private Shared ReadOnly EndMark As Byte() = {&H0, &H0, &H0, &HFF}
    Private Shared ReadOnly FDSHeader As Byte() = {&H46, &H44, &H53, &H1A}
    Private Shared ReadOnly MZSync As Byte() = {&H16, &H16, &HA5}
    Private Shared ReadOnly QDFSync As Byte() = {&H0, &H16, &H16, &HA5}
    Private Shared ReadOnly CRCMark As Byte() = {&H43, &H52, &H43}

    ''' <summary>
    ''' True when the file ends with the end mark and holds no 00 byte between its 4-byte head and
    ''' the end mark.
    ''' </summary>
    Public Function CheckRaw(ByVal filename As String) As Boolean
        Dim raw As Byte() = File.ReadAllBytes(filename)
        If raw.Length < 8 OrElse Not Matches(raw, raw.Length - 4, EndMark) Then
            Return False
        End If
        Return Array.IndexOf(raw, CByte(0), 4, raw.Length - 8) = -1
    End Function

    ''' <summary>
    ''' The number of whole 65500-byte sides, or 0 when the header is missing, no whole side
    ''' follows, or the first side does not start with block 1.
    ''' </summary>
    Public Function CheckFDS(ByVal filename As String) As Integer
        Dim fds As Byte() = File.ReadAllBytes(filename)
        Dim sides As Integer = (fds.Length - 16) \ FDSSideSize
        If sides < 1 OrElse Not Matches(fds, 0, FDSHeader) Then
            Return 0
        End If
        If fds(16) <> 1 OrElse System.Text.Encoding.ASCII.GetString(fds, 17, 14) <> "*NINTENDO-HVC*" Then
            Return 0
        End If
        Return sides
    End Function

    ''' <summary>
    ''' True when the file starts with a whole disk-header block and the blocks it counts follow
    ''' whole.
    ''' </summary>
    Public Function CheckQDF(ByVal filename As String) As Boolean
        Return ReadQDF(File.ReadAllBytes(filename)) IsNot Nothing
    End Function

    ''' <summary>
    ''' Each interval becomes n = Round(2(v+1)/cell) half cells: n-1 zero bits, then a 1. The first
    ''' bit is the transition the first interval is measured from.
    ''' </summary>
    Public Function RawToMFM(ByVal mode As Byte, ByVal log As String, ByVal raw As Byte()) As Byte()
        Dim cell As Integer = CellOf(mode)
        Dim bits As New List(Of Boolean) From {True}
        Dim count As Integer = 0
        For i As Integer = 4 To raw.Length - 1
            If raw(i) = 0 Then
                Exit For
            End If
            Dim n As Integer = Math.Max(1, CInt(Math.Round(2 * (raw(i) + 1) / cell)))
            bits.AddRange(Enumerable.Repeat(False, n - 1))
            bits.Add(True)
            count += 1
        Next
        Dim mfm As Byte() = Pack(bits)
        WriteLog(log, "RawToMFM : " & count & " intervals into " & mfm.Length & " MFM bytes")
        Return mfm
    End Function

    ''' <summary>
    ''' The 4-byte head, then for each 1 bit the interval since the one before it, then the end
    ''' mark.
    ''' </summary>
    Public Function MFMToRaw(ByVal mode As Byte, ByVal log As String, ByVal mfm As Byte()) As Byte()
        Dim cell As Integer = CellOf(mode)
        Dim bits As Boolean() = Unpack(mfm)
        Dim raw As New List(Of Byte)(New Byte(3) {})
        Dim last As Integer = Array.IndexOf(bits, True)
        For i As Integer = last + 1 To bits.Length - 1
            If bits(i) Then
                raw.Add(CByte(Math.Min(255, Math.Max(1, Math.Round((i - last) * cell / 2) - 1))))
                last = i
            End If
        Next
        WriteLog(log, "MFMToRaw : " & raw.Count - 4 & " intervals")
        raw.AddRange(EndMark)
        Return raw.ToArray()
    End Function

    ''' <summary>
    ''' One side of an FDS file from the blocks found in the MFM stage, back to back, zero-filled.
    ''' </summary>
    Public Function MFMtoFDS(ByVal log As String, ByVal mfm As Byte()) As Byte()
        Dim bits As Boolean() = Unpack(mfm)
        Dim fds(16 + FDSSideSize - 1) As Byte
        FDSHeader.CopyTo(fds, 0)
        fds(4) = 1
        Dim outPos As Integer = 16
        Dim fileSize As Integer = 0
        Dim pos As Integer = FindStart(bits, 0)
        Do While pos >= 0
            ' The start bit is at pos; the block's bytes follow it.
            Dim code As Byte() = ReadBytes(bits, pos + 2, 1)
            Dim size As Integer
            Select Case If(code Is Nothing, 0, code(0))
                Case 1
                    size = 56
                Case 2
                    size = 2
                Case 3
                    size = 16
                Case 4
                    size = 1 + fileSize
                Case Else
                    Exit Do
            End Select
            Dim block As Byte() = ReadBytes(bits, pos + 2, size + 2)
            If block Is Nothing OrElse outPos + size > fds.Length Then
                WriteLog(log, "Block " & code(0) & " at bit " & pos & " is cut short")
                Exit Do
            End If
            If code(0) = 3 Then
                fileSize = block(13) + block(14) * 256
            End If
            Array.Copy(block, 0, fds, outPos, size)
            outPos += size
            CheckCRC(log, "Block " & code(0) & " at bit " & pos & ", " & size & " bytes", FDSCRC(block, size), block, size)
            pos = FindStart(bits, pos + (size + 2) * 16 + 16)
        Loop
        WriteLog(log, "MFMtoFDS : " & outPos - 16 & " bytes of blocks")
        Return fds
    End Function

    ''' <summary>
    ''' The first side of an FDS file on one disk side: block 1, block 2, then block 3/4 pairs while
    ''' the next code is 3.
    ''' </summary>
    Public Function FDSToMFM(ByVal log As String, ByVal fds As Byte()) As Byte()
        Dim sideEnd As Integer = Math.Min(fds.Length, 16 + FDSSideSize)
        Dim sizes As New List(Of Integer) From {56, 2}
        Dim pos As Integer = 16 + 56 + 2
        Do While pos + 16 <= sideEnd AndAlso fds(pos) = 3
            Dim fileSize As Integer = fds(pos + 13) + fds(pos + 14) * 256
            If pos + 17 + fileSize > sideEnd Then
                Exit Do
            End If
            sizes.Add(16)
            sizes.Add(1 + fileSize)
            pos += 17 + fileSize
        Loop
        Dim blocks As New List(Of Byte())
        pos = 16
        For Each size As Integer In sizes
            Dim block(size + 1) As Byte
            Array.Copy(fds, pos, block, 0, size)
            Dim crc As Integer = FDSCRC(block, size)
            block(size) = CByte(crc And &HFF)
            block(size + 1) = CByte(crc >> 8)
            blocks.Add(block)
            WriteLog(log, "Block " & block(0) & " at byte " & pos & ", " & size & " bytes")
            pos += size
        Next
        Return WriteSide(0, blocks, True)
    End Function

    ''' <summary>
    ''' The MZ blocks found in the MFM stage, each as 00 16 16 A5, its content and "CRC".
    ''' </summary>
    Public Function MFMtoQDF(ByVal log As String, ByVal mfm As Byte()) As Byte()
        Dim bits As Boolean() = Unpack(mfm)
        Dim qdf As New List(Of Byte)
        Dim blocks As Integer = 0
        Dim count As Integer = 0
        Dim pos As Integer = FindStart(bits, 0)
        ' The first data 1 is bit 1 of the first sync byte, so the block starts one data bit before.
        Do While pos >= 0 AndAlso blocks <= count
            Dim head As Byte() = ReadBytes(bits, pos - 2, 6)
            If head Is Nothing OrElse Not Matches(head, 0, MZSync) Then
                WriteLog(log, "No sync at bit " & pos)
                Exit Do
            End If
            Dim size As Integer = If(blocks = 0, 1, 3 + head(4) + head(5) * 256)
            Dim block As Byte() = ReadBytes(bits, pos - 2, size + 5)
            If block Is Nothing Then
                WriteLog(log, "Block " & blocks & " at bit " & pos & " is cut short")
                Exit Do
            End If
            Dim content(size - 1) As Byte
            Array.Copy(block, 3, content, 0, size)
            CheckCRC(log, "Block " & blocks & " at bit " & pos & ", " & size & " bytes", CRC16(content), block, size + 3)
            If blocks = 0 Then
                count = content(0)
            End If
            qdf.AddRange(QDFSync)
            qdf.AddRange(content)
            qdf.AddRange(CRCMark)
            blocks += 1
            pos = FindStart(bits, pos + (size + 5) * 16 + 16)
        Loop
        WriteLog(log, "MFMtoQDF : " & blocks & " blocks")
        Return qdf.ToArray()
    End Function

    ''' <summary>
    ''' The blocks of a QDF file on one MZ disk side, each as 16 16 A5, its content and its CRC.
    ''' </summary>
    Public Function QDFToMFM(ByVal log As String, ByVal qdf As Byte()) As Byte()
        Dim blocks As New List(Of Byte())
        For Each content As Byte() In ReadQDF(qdf)
            Dim crc As Integer = CRC16(content)
            blocks.Add(MZSync.Concat(content).Concat({CByte(crc And &HFF), CByte(crc >> 8)}).ToArray())
            WriteLog(log, "Block " & blocks.Count - 1 & ", " & content.Length & " bytes")
        Next
        Return WriteSide(1, blocks, False)
    End Function

    Private Function CellOf(ByVal mode As Byte) As Integer
        Return If(mode = 0, FDS_1F_Count, MZ_1F_Count)
    End Function

    Private Sub WriteLog(ByVal log As String, ByVal text As String)
        File.AppendAllText(log, Date.Now & " : " & text & vbCrLf)
    End Sub

    Private Function Matches(ByVal data As Byte(), ByVal pos As Integer, ByVal pattern As Byte()) As Boolean
        For i As Integer = 0 To pattern.Length - 1
            If data(pos + i) <> pattern(i) Then
                Return False
            End If
        Next
        Return True
    End Function

    ''' <summary>
    ''' The contents of a QDF file's blocks, the disk header first, or Nothing when a block is
    ''' missing or cut short.
    ''' </summary>
    Private Function ReadQDF(ByVal qdf As Byte()) As List(Of Byte())
        Dim blocks As New List(Of Byte())
        Dim pos As Integer = 0
        Do
            Dim size As Integer = 1
            If blocks.Count > 0 Then
                If pos + 7 > qdf.Length Then
                    Return Nothing
                End If
                size = 3 + qdf(pos + 5) + qdf(pos + 6) * 256
            End If
            If pos + size + 7 > qdf.Length OrElse Not Matches(qdf, pos, QDFSync) OrElse Not Matches(qdf, pos + 4 + size, CRCMark) Then
                Return Nothing
            End If
            Dim content(size - 1) As Byte
            Array.Copy(qdf, pos + 4, content, 0, size)
            blocks.Add(content)
            pos += size + 7
        Loop While blocks.Count <= blocks(0)(0)
        Return blocks
    End Function

    ''' <summary>
    ''' CRC-16/KERMIT: polynomial 1021 reflected, starting from 0.
    ''' </summary>
    Private Function CRC16(ByVal data As IEnumerable(Of Byte)) As Integer
        Dim crc As Integer = 0
        For Each b As Byte In data
            crc = crc Xor b
            For k As Integer = 1 To 8
                crc = If((crc And 1) = 1, (crc >> 1) Xor &H8408, crc >> 1)
            Next
        Next
        Return crc
    End Function

    ' An FDS block's CRC runs over the byte 80 and the block's first size bytes.
    Private Function FDSCRC(ByVal block As Byte(), ByVal size As Integer) As Integer
        Return CRC16(New Byte() {&H80}.Concat(block.Take(size)))
    End Function

    ' Logs a block, and a CRC error when the two bytes after its first size bytes, low byte
    ' first, differ from crc.
    Private Sub CheckCRC(ByVal log As String, ByVal text As String, ByVal crc As Integer, ByVal block As Byte(), ByVal size As Integer)
        If block(size) + block(size + 1) * 256 <> crc Then
            text &= " : CRC Error"
        End If
        WriteLog(log, text)
    End Sub

    ''' <summary>
    ''' Lays blocks on one disk side, least significant bit first: the leading gap, a gap before
    ''' every other block, an optional start bit before each, and zero bits to the side's length.
    ''' Then MFM: data bit 1 is 01, 0 after 0 is 10 and 0 after 1 is 00.
    ''' </summary>
    Private Function WriteSide(ByVal mode As Byte, ByVal blocks As List(Of Byte()), ByVal startBit As Boolean) As Byte()
        Dim sideBits As Integer = CInt(CLng(If(mode = 0, FDS_DiskTime, MZ_DiskTime) * 1000000000) \ (CellOf(mode) * 400))
        Dim data As New List(Of Boolean)(sideBits)
        For Each block As Byte() In blocks
            data.AddRange(Enumerable.Repeat(False, If(data.Count = 0, LeadingGap, BlockGap)))
            If startBit Then
                data.Add(True)
            End If
            For Each b As Byte In block
                For k As Integer = 0 To 7
                    data.Add(((b >> k) And 1) = 1)
                Next
            Next
        Next
        data.AddRange(Enumerable.Repeat(False, Math.Max(0, sideBits - data.Count)))
        Dim bits As New List(Of Boolean)(data.Count * 2)
        Dim previous As Boolean = False
        For Each d As Boolean In data
            bits.Add(Not d And Not previous)
            bits.Add(d)
            previous = d
        Next
        Return Pack(bits)
    End Function

    ''' <summary>
    ''' The channel position of the first data 1 after a gap, from start on: the first 1 that comes
    ''' 3 half cells after the 1 before it. -1 when there is none.
    ''' </summary>
    Private Function FindStart(ByVal bits As Boolean(), ByVal start As Integer) As Integer
        Dim last As Integer = -1
        For i As Integer = start To bits.Length - 1
            If bits(i) Then
                If last >= 0 AndAlso i - last = 3 Then
                    Return i
                End If
                last = i
            End If
        Next
        Return -1
    End Function

    ''' <summary>
    ''' count bytes, least significant bit first, from the data bits at every second half cell from
    ''' pos on; Nothing when the stage ends first.
    ''' </summary>
    Private Function ReadBytes(ByVal bits As Boolean(), ByVal pos As Integer, ByVal count As Integer) As Byte()
        If pos + count * 16 - 1 > bits.Length Then
            Return Nothing
        End If
        Dim data(count - 1) As Byte
        For i As Integer = 0 To count * 8 - 1
            If bits(pos + 2 * i) Then
                data(i \ 8) = data(i \ 8) Or CByte(1 << (i Mod 8))
            End If
        Next
        Return data
    End Function

    ' Bits to bytes, most significant bit first, the last byte padded with zero bits.
    Private Function Pack(ByVal bits As List(Of Boolean)) As Byte()
        Dim bytes((bits.Count + 7) \ 8 - 1) As Byte
        For i As Integer = 0 To bits.Count - 1
            If bits(i) Then
                bytes(i \ 8) = bytes(i \ 8) Or CByte(&H80 >> (i Mod 8))
            End If
        Next
        Return bytes
    End Function

    Private Function Unpack(ByVal bytes As Byte()) As Boolean()
        Dim bits(bytes.Length * 8 - 1) As Boolean
        For i As Integer = 0 To bits.Length - 1
            bits(i) = (bytes(i \ 8) And (&H80 >> (i Mod 8))) <> 0
        Next
        Return bits
    End Function

End Class
