''' <summary>Init, Read, Write, Format and Reset with the board stand-in.</summary>
Public Class BoardTests
    Inherits UiTest

    ' A raw image of FDS intervals of 2, 3 and 4 half cells, which the MFM stage keeps as they are.
    Friend Shared Function SampleRaw() As Byte()
        ' Through RawToMFM with the FDS cell of 27 ticks, n = Round(2(v+1)/27) gives 2, 3 and 4
        ' half cells for 26, 39 and 53. MFMToRaw turns them back into Round(n·27/2)-1 = 26, 39
        ' (40.5 rounds to even 40) and 53, so the image survives the round trip byte for byte.
        Dim intervals = Enumerable.Repeat(New Byte() {26, 39, 53, 26, 26, 39}, 400).SelectMany(Function(b) b)
        ' A zero 4-byte head, 2400 nonzero intervals and the end mark, so CheckRaw accepts it.
        Return New Byte(3) {}.Concat(intervals).Concat({0, 0, 0, &HFF}).ToArray()
    End Function

    ''' <summary>
    ''' Saves data as disk.raw in the test folder and puts its path in QDC_DISK; the tests then
    ''' compare that file with what a job read or wrote.
    ''' </summary>
    Private Function Disk(data As Byte()) As String
        Dim p = FileIn("disk.raw", data)
        Environment.SetEnvironmentVariable("QDC_DISK", p)
        Return p
    End Function

    Private Sub AssertButtons(ParamArray enabled() As Button)
        ' Each of the eight buttons must be enabled exactly when it is listed, and its Text names
        ' the one that fails.
        For Each b In {Main.Init, Main.RD, Main.WD, Main.Format, Main.UpFW, Main.Reset, Main.Emulation, Main.ConverData}
            Assert.True(enabled.Contains(b) = b.Enabled, b.Text)
        Next
    End Sub

    <Fact>
    Public Sub InitFindsTheBoardAndEnablesEveryButton()
        InitBoard("MZ")
        Assert.Equal(MainForm.MZ, MainForm.Target)
        Assert.Contains("Device Description is FDS_CTRL", Log)
        Assert.Contains("Target Device is selected to MZ", Log)
        Assert.Contains("QDC firmware version : 1.01", Log)
        ' Init is the only button left disabled after a good init.
        AssertButtons(Main.RD, Main.WD, Main.Format, Main.UpFW, Main.Reset, Main.Emulation, Main.ConverData)
    End Sub

    <Fact>
    Public Sub InitWithOtherFirmwareLeavesOnlyTheUpdatePath()
        ' A firmware version other than the 1.01 the first test sees must stop at an error that OK
        ' answers, leaving only update, reset and conversion.
        Environment.SetEnvironmentVariable("QDC_FIRMWARE", "1.00")
        InitBoard("FDS", Answers.Press("OK"))
        Assert.Contains("ERROR : Firmware is not correct.", Log)
        AssertButtons(Main.UpFW, Main.Reset, Main.ConverData)
    End Sub

    <Fact>
    Public Sub ReadDiskSavesTheWholeDisk()
        ' Values cycle from 1 to 250, so no byte is zero.
        Dim data = Enumerable.Range(0, 3000).Select(Function(i) CByte(i Mod 250 + 1)).ToArray()
        Disk(data)
        InitBoard("FDS")
        Dim target = Path.Combine(Dir, "dump.raw")
        Using Dialogs(Answers.Pick(target))
            Main.RD.PerformClick()
        End Using
        Assert.Equal(data, File.ReadAllBytes(target))
        Assert.Contains("Read Complete", Log)
    End Sub

    <Fact>
    Public Sub ReadDiskCancelledWritesNothing()
        Disk({1, 2, 3})
        InitBoard("FDS")
        ' Cancel answers the file dialog and OK the notice after it; no file may appear, and Read
        ' must come back enabled.
        Using Dialogs(Answers.Press("Cancel"), Answers.Press("OK"))
            Main.RD.PerformClick()
        End Using
        Assert.Contains("Canceled ReadMode", Log)
        Assert.False(File.Exists(Path.Combine(Dir, "default.raw")))
        Assert.True(Main.RD.Enabled)
    End Sub

    <Fact>
    Public Sub WriteDiskSendsTheImageThroughTheMFMStage()
        Dim raw = SampleRaw()
        Dim disk = Me.Disk({1})
        InitBoard("FDS")
        Using Dialogs(Answers.Pick(FileIn("image.raw", raw)))
            Main.WD.PerformClick()
        End Using
        ' The disk must match the image exactly, which holds only because SampleRaw's intervals
        ' pass through the MFM stage unchanged.
        Assert.Equal(raw, File.ReadAllBytes(disk))
        Assert.Contains("Write Disk complete", Log)
        Assert.False(File.Exists(Path.Combine(Dir, "dummy.log")))
    End Sub

    <Fact>
    Public Sub WriteDiskRefusesAFileThatIsNotRaw()
        Dim disk = Me.Disk({1})
        InitBoard("FDS")
        ' Ends with the end mark but has a zero at byte 5, inside the body, so CheckRaw refuses
        ' it.
        Using seen = Dialogs(Answers.Pick(FileIn("bad.raw", {0, 0, 0, 0, 26, 0, 26, 0, 0, 0, &HFF})), Answers.Press("OK"), Answers.Press("OK"))
            Main.WD.PerformClick()
            Assert.Equal({"キャンセル", "キャンセル"}, seen.Titles.Skip(1))
        End Using
        Assert.Contains("Canceled WriteMode", Log)
        Assert.Equal({CByte(1)}, File.ReadAllBytes(disk))
    End Sub

    <Fact>
    Public Sub FormatDiskLeavesABlankImageUnlessCancelled()
        Dim disk = Me.Disk({1})
        InitBoard("MZ")
        Using Dialogs(Answers.Press("Yes"))
            Main.Format.PerformClick()
        End Using
        Dim blank = File.ReadAllBytes(disk)
        ' Interval 25 is one MZ cell of 26 ticks, as MFMToRaw gives it for two half cells:
        ' Round(2·26/2)-1 = 25.
        Assert.Equal(557701, blank.Length)
        Assert.True(blank.Skip(4).Take(blank.Length - 8).All(Function(b) b = 25))
        Assert.Contains("Format disk complete", Log)
        File.Delete(disk)
        ' Answering No cancels, and the deleted disk file must not be made again.
        Using Dialogs(Answers.Press("No"), Answers.Press("OK"))
            Main.Format.PerformClick()
        End Using
        Assert.Contains("Canceled FormatMode", Log)
        Assert.False(File.Exists(disk))
    End Sub

    ' The board is unplugged once the job's dialog is answered, while the job waits for its status.
    <Theory>
    <InlineData("RD")>
    <InlineData("WD")>
    <InlineData("Format")>
    Public Sub ReadErrorWhileWaitingForTheStatusEndsTheJob(job As String)
        Disk(SampleRaw())
        Dim image = Path.Combine(Dir, "image.raw")
        If job = "WD" Then File.WriteAllBytes(image, SampleRaw())
        InitBoard("FDS")
        Dim answer = If(job = "Format", Answers.Press("Yes"), Answers.Pick(image))
        ' Flags the read failure only when the job's first dialog is answered, then answers that
        ' dialog as the job needs.
        Dim unplug As Func(Of Form, Boolean) = Function(f)
                                                   Environment.SetEnvironmentVariable("QDC_READ_FAIL", "1")
                                                   Return answer(f)
                                               End Function
        Using seen = Dialogs(unplug, Answers.Press("OK"))
            ' The job string is the button's Name, searched through all of the form's controls.
            CType(Main.Controls.Find(job, True)(0), Button).PerformClick()
            ' The error dialog comes second, after the job's own dialog.
            Assert.Equal("エラー", seen.Titles(1))
        End Using
        AssertButtons(Main.Reset, Main.ConverData)
    End Sub

    <Fact>
    Public Sub ResetRunsWithoutAnError()
        InitBoard("FDS")
        Using Dialogs()
            Main.Reset.PerformClick()
        End Using
        Assert.EndsWith("Set FT232H to Asynchronouns FIFO mode" & vbNewLine, Log)
    End Sub
End Class
