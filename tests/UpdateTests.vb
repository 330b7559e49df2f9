''' <summary>Update FW with the boot loader of the board stand-in.</summary>
Public Class UpdateTests
    Inherits UiTest

    ' One Intel HEX data record.
    Private Shared Function Record(address As Integer, data As IEnumerable(Of Byte)) As String
        ' Fields in order: byte count, address high byte, address low byte, record type 0 (data),
        ' then the data.
        Dim bytes = New Byte() {CByte(data.Count()), CByte(address >> 8), CByte(address And &HFF), 0}.Concat(data).ToArray()
        ' The checksum is the two's complement of the byte sum. For the first record of a 0-based
        ' range the sum is 16 + 7 × 120 = 856; 856 Mod 256 = 88, and 256 − 88 = 168 (A8). The
        ' outer Mod turns a remainder of 0 into 0 rather than 256, which CByte cannot hold.
        Dim sum = CByte((256 - bytes.Sum(Function(b) CInt(b)) Mod 256) Mod 256)
        Return ":" & String.Concat(bytes.Concat({sum}).Select(Function(b) b.ToString("X2")))
    End Function

    ' A HEX file of 16-byte records, and the 64 KiB flash that it should leave.
    Private Function HexFile(flash As Byte(), ParamArray ranges As Integer()()) As String
        Dim lines As New List(Of String)
        For Each range In ranges
            ' range(0) is the start address and range(1) the length. {&H1000, 40} gives records at
            ' 1000, 1010 and 1020, and the last one has 8 bytes.
            For a = range(0) To range(0) + range(1) - 1 Step 16
                ' Each byte comes from its own address. For example, 4096 × 7 Mod 251 = 58.
                Dim data = Enumerable.Range(a, Math.Min(16, range(0) + range(1) - a)).Select(Function(i) CByte(i * 7 Mod 251)).ToArray()
                lines.Add(Record(a, data))
                ' The same bytes go into the expected image at their address, so the test can
                ' compare the whole flash afterwards.
                data.CopyTo(flash, a)
            Next
        Next
        ' An end-of-file record closes the HEX file.
        lines.Add(":00000001FF")
        Dim p = Path.Combine(Dir, "qdcfw.hex")
        File.WriteAllLines(p, lines)
        Return p
    End Function

    Private Function Update(hex As String, ParamArray more() As Func(Of Form, Boolean)) As String
        Dim flash = Path.Combine(Dir, "flash.bin")
        Environment.SetEnvironmentVariable("QDC_FLASH", flash)
        InitBoard("FDS")
        ' The first step presses OK on the opening message, then the HEX path goes into the file
        ' dialog.
        Using Dialogs({Answers.Press("OK"), Answers.Pick(hex)}.Concat(more).ToArray())
            Main.UpFW.PerformClick()
        End Using
        Return flash
    End Function

    <Fact>
    Public Sub UpdateWritesEveryRangeIntoTheFlash()
        ' Addresses that no record covers are expected to stay FF.
        Dim expected = Enumerable.Repeat(CByte(&HFF), 65536).ToArray()
        Dim flash = Update(HexFile(expected, {0, 176}, {&H1000, 40}), Answers.Press("OK"))
        Assert.Equal(expected, File.ReadAllBytes(flash))
        Assert.Contains("Firmware Checksum OK", Log)
        Assert.Contains("Write and Verify Firmware", Log)
        Assert.Contains("Firmware update complete", Log)
        Assert.True({Main.RD, Main.WD, Main.Format, Main.UpFW, Main.Reset, Main.Emulation, Main.ConverData}.All(Function(b) b.Enabled))
    End Sub

    <Fact>
    Public Sub UpdateOfWholeBlocksEndsCleanly()
        Dim expected = Enumerable.Repeat(CByte(&HFF), 65536).ToArray()
        ' 256 bytes make exactly 16 full records, with no short last record.
        Dim flash = Update(HexFile(expected, {0, 256}), Answers.Press("OK"))
        Assert.Equal(expected, File.ReadAllBytes(flash))
        Assert.Contains("Firmware update complete", Log)
    End Sub

    <Fact>
    Public Sub UpdateStopsAtAnyBadChecksum()
        Dim hex = HexFile(New Byte(65535) {}, {0, 64})
        Dim lines = File.ReadAllLines(hex)
        ' The first record's checksum (A8) is replaced with 00, so it no longer matches.
        lines(0) = lines(0).Substring(0, lines(0).Length - 2) & "00"
        File.WriteAllLines(hex, lines)
        Dim flash = Update(hex, Answers.Press("OK"))
        Assert.Contains("Firmware Checksum Error", Log)
        Assert.DoesNotContain("Erase AVR FLASH Memory", Log)
        ' The update stops before erasing, so no flash file is written.
        Assert.False(File.Exists(flash))
    End Sub

    <Fact>
    Public Sub UpdateCancelledInTheFileDialog()
        InitBoard("FDS")
        ' OK, then Cancel in the file dialog, then OK on the message that follows.
        Using Dialogs(Answers.Press("OK"), Answers.Press("Cancel"), Answers.Press("OK"))
            Main.UpFW.PerformClick()
        End Using
        Assert.Contains("Firmware update Canceled", Log)
        Assert.True(Main.RD.Enabled)
    End Sub
End Class
