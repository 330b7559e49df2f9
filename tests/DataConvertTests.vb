''' <summary>The DataConvert window's jobs, and the format rules under them.</summary>
Public Class DataConvertTests
    Inherits UiTest

    Private ReadOnly Converter As New DataConvert()

    ' FDS sides, each block 1 "*NINTENDO-HVC*", block 2 and one file of 20 bytes.
    Friend Shared Function SampleFds(sides As Integer) As Byte()
        Dim fds(16 + 65500 * sides - 1) As Byte
        ' Byte 4 holds the side count, which the merge and split tests check.
        Dim header As Byte() = {&H46, &H44, &H53, &H1A, CByte(sides)}
        header.CopyTo(fds, 0)
        For s = 0 To sides - 1
            Dim side = 16 + s * 65500
            ' Block 1 starts each side with the text CheckFDS looks for at bytes 1 to 14; byte 25
            ' holds the side number, so the sides differ.
            fds(side) = 1
            Text.Encoding.ASCII.GetBytes("*NINTENDO-HVC*").CopyTo(fds, side + 1)
            fds(side + 25) = CByte(s + 1)
            ' Block 2, right after the 56 bytes of block 1.
            fds(side + 56) = 2
            fds(side + 57) = 1
            ' Block 3's bytes 13 and 14 give the file size, 20. The 4 after it is block 4's code
            ' at side + 74, then its 20 bytes, so FDSToMFM takes blocks of 56, 2, 16 and 21 bytes
            ' and stops at the zero at side + 95.
            Dim file As Byte() = {3, 0, 0, 70, 73, 76, 69, 48, 48, 48, 49, 0, &H60, 20, 0, 0, 4}
            file.CopyTo(fds, side + 58)
            For i = 0 To 19
                fds(side + 75 + i) = CByte(i * 13 + s)
            Next
        Next
        Return fds
    End Function

    ' A disk header counting two blocks, then the two blocks, as a QDF file.
    Private Shared Function SampleQdf() As Byte()
        ' The header's 2 counts the blocks after it; a block's size is 3 plus its bytes 1 and 2,
        ' so 3 + 4 = 7 and 3 + 2 = 5.
        Dim blocks = {New Byte() {2}, New Byte() {1, 4, 0, 9, 8, 7, 6}, New Byte() {2, 2, 0, &H41, &H42}}
        Return blocks.SelectMany(Function(b) New Byte() {0, &H16, &H16, &HA5}.Concat(b).Concat({&H43, &H52, &H43})).ToArray()
    End Function

    Private Sub Convert(ParamArray steps() As Func(Of Form, Boolean))
        ' The added closing step shuts the window once the job's dialogs are answered.
        Using Dialogs(steps.Concat({Answers.CloseIt()}).ToArray())
            Main.ConverData.PerformClick()
        End Using
    End Sub

    <Fact>
    Public Sub FdsToRawAndBack()
        Dim fds = SampleFds(1)
        Dim bad = FileIn("bad.raw", {0, 0, 0, 0, 26})
        ' FDS→Raw writes the MFM stage, the raw image and a log beside the chosen file.
        Convert(Answers.Press("FDS→Raw"), Answers.Pick(FileIn("game.fds", fds)))
        For Each ext In {"mfm", "raw", "log"}
            Assert.True(File.Exists(Path.Combine(Dir, "game." & ext)), ext)
        Next
        Assert.True(Converter.CheckRaw(Path.Combine(Dir, "game.raw")))
        File.Delete(Path.Combine(Dir, "game.fds"))
        ' Two picks in one job: bad.raw has 5 bytes, fewer than CheckRaw's minimum of 8, so it is
        ' logged and gives no FDS file.
        Convert(Answers.Press("Raw→FDS"), Answers.Pick(Path.Combine(Dir, "game.raw"), bad))
        Assert.Equal(fds, File.ReadAllBytes(Path.Combine(Dir, "game.fds")))
        Assert.Contains(bad & " is not correct Raw file.", Log)
        Assert.False(File.Exists(Path.Combine(Dir, "bad.fds")))
    End Sub

    <Fact>
    Public Sub QdfToRawAndBack()
        Dim qdf = SampleQdf()
        Convert(Answers.Press("QDF→Raw"), Answers.Pick(FileIn("mz.qdf", qdf)))
        Assert.True(Converter.CheckRaw(Path.Combine(Dir, "mz.raw")))
        Assert.True(File.Exists(Path.Combine(Dir, "mz.mfm")))
        File.Delete(Path.Combine(Dir, "mz.qdf"))
        Convert(Answers.Press("Raw→QDF"), Answers.Pick(Path.Combine(Dir, "mz.raw")))
        Assert.Equal(qdf, File.ReadAllBytes(Path.Combine(Dir, "mz.qdf")))
        ' Three blocks: the disk header and the two it counts.
        Assert.Contains("MFMtoQDF : 3 blocks", File.ReadAllText(Path.Combine(Dir, "mz.log")))
    End Sub

    <Fact>
    Public Sub MergeTakesOneSideFromEachDialog()
        Dim a = SampleFds(1), b = SampleFds(1)
        b(16 + 25) = 9
        ' 1000 bytes hold (1000 - 16) \ 65500 = 0 whole sides, so CheckFDS refuses the file;
        ' Cancel ends the picking.
        Dim bad = FileIn("bad.fds", a.Take(1000).ToArray())
        Convert(Answers.Press("MergeFDS"), Answers.Pick(FileIn("a.fds", a)), Answers.Pick(FileIn("b.fds", b)), Answers.Pick(bad), Answers.Press("Cancel"))
        Dim merged = File.ReadAllBytes(Path.Combine(Dir, "merge.fds"))
        Assert.Equal(2, merged(4))
        Assert.Equal(a.Skip(16).Concat(b.Skip(16)), merged.Skip(16))
        Assert.Contains(bad & " is skipped", Log)
    End Sub

    <Fact>
    Public Sub SplitWritesEachSideAlone()
        Dim fds = SampleFds(2)
        Convert(Answers.Press("SplitFDS"), Answers.Pick(FileIn("two.fds", fds)))
        For s = 0 To 1
            Dim side = File.ReadAllBytes(Path.Combine(Dir, "two(Disk1Side" & Chr(&H41 + s) & ").FDS"))
            Assert.Equal(1, side(4))
            Assert.Equal(fds.Skip(16 + s * 65500).Take(65500), side.Skip(16))
        Next
    End Sub

    <Fact>
    Public Sub CrcErrorIsLogged()
        Dim log = Path.Combine(Dir, "crc.log")
        Dim mfm = Converter.FDSToMFM(log, SampleFds(1))
        ' The data half cell of block 1's byte 20: after the leading gap and the start bit.
        Dim bit = 2 * (28300 + 1 + 8 * 20) + 1
        ' Pack is most significant bit first, so half cell 56923 is bit 3 of byte 7115; data half
        ' cells sit at odd positions, so only a data bit flips.
        mfm(bit \ 8) = mfm(bit \ 8) Xor CByte(&H80 >> (bit Mod 8))
        Dim fds = Converter.MFMtoFDS(log, mfm)
        Dim lines = File.ReadAllLines(log)
        Assert.Contains(lines, Function(l) l.Contains("Block 1 at bit") AndAlso l.EndsWith("CRC Error"))
        Assert.Contains(lines, Function(l) l.Contains("Block 4 at bit") AndAlso Not l.EndsWith("CRC Error"))
        ' Block 3 must still sit at 16 + 56 + 2, as the flipped bit changes no block size.
        Assert.Equal(3, fds(16 + 58))
    End Sub

    <Fact>
    Public Sub ChecksRefuseTruncatedFiles()
        Dim raw = BoardTests.SampleRaw()
        ' One byte short, the file no longer ends with the end mark.
        Assert.False(Converter.CheckRaw(FileIn("cut.raw", raw.Take(raw.Length - 1).ToArray())))
        Assert.False(Converter.CheckRaw(FileIn("zero.raw", raw.Take(10).Concat({0}).Concat(raw.Skip(10)).ToArray())))
        ' 65515 bytes hold (65515 - 16) \ 65500 = 0 whole sides, while two sides plus 2 stray
        ' bytes still count 2.
        Assert.Equal(0, Converter.CheckFDS(FileIn("cut.fds", SampleFds(1).Take(65515).ToArray())))
        Assert.Equal(2, Converter.CheckFDS(FileIn("two.fds", SampleFds(2).Concat({1, 2}).ToArray())))
        Dim qdf = SampleQdf()
        ' The last byte of the final "CRC" mark is missing.
        Assert.False(Converter.CheckQDF(FileIn("cut.qdf", qdf.Take(qdf.Length - 1).ToArray())))
    End Sub

    <Fact>
    Public Sub BlankRawReadsAsZeros()
        Dim blank(555563) As Byte
        For i = 4 To blank.Length - 5
            blank(i) = 26
        Next
        blank(blank.Length - 1) = &HFF
        Dim mfm = Converter.RawToMFM(MainForm.FDS, Path.Combine(Dir, "blank.log"), blank)
        ' The start, then 555556 intervals of one cell: 1111113 half cells.
        Assert.Equal(138890, mfm.Length)
        ' Every half cell at an even index is a 1, so each whole byte is 1010 1010; the last byte
        ' holds only half cell 1111112 and is left out.
        Assert.True(mfm.Take(mfm.Length - 1).All(Function(b) b = &HAA))
    End Sub
End Class
