''' <summary>Drive emulation and MakeBlank with the board stand-in.</summary>
Public Class EmulationTests
    Inherits UiTest

    Private Function Count(text As String) As Integer
        ' Counts occurrences by how much the log shrinks: two "Wait signal" remove 22 characters,
        ' and 22 \ 11 = 2.
        Return (Log.Length - Log.Replace(text, "").Length) \ text.Length
    End Function

    Private Sub Emulate(ParamArray steps() As Func(Of Form, Boolean))
        Using Dialogs(steps)
            Main.Emulation.PerformClick()
        End Using
        ' Read enabled again shows that the main buttons came back after the window closed.
        Assert.True(Main.RD.Enabled)
    End Sub

    ' The image, and the write-back of the RAM adapter at offset 100 that it should take.
    Private Function Image(ByRef written As Byte()) As String
        Dim raw = BoardTests.SampleRaw()
        Dim back = Enumerable.Range(1, 50).Select(Function(i) CByte(i)).ToArray()
        ' The value is the offset, a colon, then the file whose bytes are written back.
        Environment.SetEnvironmentVariable("QDC_EMU_WRITE", "100:" & FileIn("back.bin", back))
        written = raw.ToArray()
        ' Offset 100 is counted after the 4-byte head, so the expected bytes land at 104.
        back.CopyTo(written, 104)
        Return FileIn("game.raw", raw)
    End Function

    <Fact>
    Public Sub EmulationServesTheImageAndSavesWhatTheAdapterWrites()
        Dim written As Byte() = Nothing
        Dim game = Image(written)
        Dim original = File.ReadAllBytes(game)
        Dim sent = Path.Combine(Dir, "sent.bin")
        Environment.SetEnvironmentVariable("QDC_EMU_SENT", sent)
        InitBoard("FDS")
        ' The second pick, 5 bytes long, fails the raw check and is answered with OK. Set,
        ' ChangeDisk and Eject each wait for one more "Wait signal" in the log before the next
        ' step.
        Emulate(Answers.Press(". . ."), Answers.Pick(game),
                Answers.Press(". . ."), Answers.Pick(FileIn("bad.raw", {0, 0, 0, 0, 5})), Answers.Press("OK"),
                Answers.Press("Set"), Answers.Await(Function() Count("Wait signal") = 2),
                Answers.Press("ChangeDisk"), Answers.Await(Function() Count("Wait signal") = 3),
                Answers.Press("Eject"), Answers.Await(Function() Count("Wait signal") = 4),
                Answers.Press("Save"), Answers.Press("Yes"), Answers.Press("Close"))
        ' What was sent is the image without its 4-byte head.
        Assert.Equal(original.Skip(4), File.ReadAllBytes(sent))
        ' The Yes to the save prompt must store the write-back in the image file.
        Assert.Equal(written, File.ReadAllBytes(game))
        Assert.Contains("File is incorrect", Log)
        Assert.Contains("Start pointer : 68", Log)
    End Sub

    <Fact>
    Public Sub AdapterTurnedOffEndsEmulationAfterTheSavePrompt()
        Dim written As Byte() = Nothing
        Dim game = Image(written)
        ' With the adapter off, the job ends after Set with no Eject or Save, and Yes answers the
        ' save prompt that still comes.
        Environment.SetEnvironmentVariable("QDC_EMU_OFF", "1")
        InitBoard("FDS")
        Emulate(Answers.Press(". . ."), Answers.Pick(game), Answers.Press("Set"), Answers.Press("Yes"))
        Assert.Equal(written, File.ReadAllBytes(game))
        Assert.Contains("RAM Adapter is turned off", Log)
    End Sub

    <Theory>
    <InlineData(3)>
    <InlineData(56)>
    Public Sub WriteBackInTwoTransfersIsSavedWhole(firstTransfer As Integer)
        ' The first transfer ends inside the offset (3), or just after the first byte of the end mark (56).
        Dim written As Byte() = Nothing
        Dim game = Image(written)
        ' Both splits must give the same file as a single transfer.
        Environment.SetEnvironmentVariable("QDC_EMU_SPLIT", firstTransfer.ToString())
        Environment.SetEnvironmentVariable("QDC_EMU_OFF", "1")
        InitBoard("FDS")
        Emulate(Answers.Press(". . ."), Answers.Pick(game), Answers.Press("Set"), Answers.Press("Yes"))
        Assert.Equal(written, File.ReadAllBytes(game))
    End Sub

    <Fact>
    Public Sub SetWithoutAnImageWarns()
        InitBoard("FDS")
        Using seen = Dialogs(Answers.Press("Set"), Answers.Press("OK"), Answers.Press("Close"))
            Main.Emulation.PerformClick()
            ' The second dialog is the warning about the missing image.
            Assert.Equal("注意", seen.Titles(1))
        End Using
        Assert.DoesNotContain("Set Disk", Log)
    End Sub

    <Theory>
    <InlineData("FDS", 555564, 26)>
    <InlineData("MZ", 557701, 25)>
    Public Sub MakeBlankWritesAnEmptyDiskOfTheTargetsSize(target As String, size As Integer, interval As Byte)
        InitBoard(target)
        Dim blank = Path.Combine(Dir, "blank.raw")
        Emulate(Answers.Press("MakeBlank"), Answers.Pick(blank), Answers.Press("Close"))
        Dim data = File.ReadAllBytes(blank)
        Assert.Equal(size, data.Length)
        Assert.Equal(New Byte() {0, 0, 0, 0}, data.Take(4))
        ' Each interval is one cell less one tick, 27 - 1 for FDS and 26 - 1 for MZ, as MFMToRaw
        ' gives for two half cells.
        Assert.True(data.Skip(4).Take(size - 8).All(Function(b) b = interval))
        Assert.Equal(New Byte() {0, 0, 0, &HFF}, data.Skip(size - 4))
        ' The body holds no zero byte, so the blank passes CheckRaw.
        Assert.True(New DataConvert().CheckRaw(blank))
    End Sub
End Class
