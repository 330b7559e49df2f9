<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>Start, quit and the version dialog.</summary>
Public Class MainFormTests
    Inherits UiTest

    <Fact>
    Public Sub StartOpensBothWindowsWithTheIniSettings()
        ' The UiTest constructor has already created the log window and MainForm and shown
        ' MainForm, so both windows must be visible now, with the log window owned by MainForm and
        ' placed clear of it.
        Assert.True(Main.Visible)
        Assert.True(MainForm.logform.Visible)
        Assert.Same(Main, MainForm.logform.Owner)
        Assert.False(MainForm.logform.Bounds.IntersectsWith(Main.Bounds))
        Assert.Contains("Staring QDC", Log)
        ' Dir is the value the UiTest constructor wrote into qdc.ini, so these checks show that
        ' startup read the file.
        Assert.Equal(Dir, MainForm.dumpFolder)
        Assert.Equal(Dir, MainForm.emuFolder)
        Assert.Equal("game.raw", MainForm.emuFilename)
    End Sub

    <Fact>
    Public Sub QuitWritesTheIniAndClosesBothWindows()
        ' The log window is held in a local so that it can still be checked after quitting.
        Dim logform = MainForm.logform
        MainForm.emuFolder = Path.Combine(Dir, "emu")
        MainForm.emuFilename = "other.raw"
        Main.閉じるToolStripMenuItem.PerformClick()
        Assert.True(Main.IsDisposed)
        Assert.True(logform.IsDisposed)
        Assert.Contains("Bye", logform.TextBox1.Text)
        ' The file is read back after closing, so it must hold the folder and name that were
        ' changed just above.
        Dim ini = File.ReadAllLines(Path.Combine(Dir, "qdc.ini"))
        Assert.Contains("dumpFolder=" & Dir, ini)
        Assert.Contains("emuFolder=" & Path.Combine(Dir, "emu"), ini)
        Assert.Contains("emuFilename=other.raw", ini)
    End Sub

    <Fact>
    Public Sub VersionDialogOpensOverMainFormAndClosesWithOK()
        Dim shown As String = Nothing
        ' The first label's text is recorded only if the modal form is owned by MainForm;
        ' otherwise shown stays Nothing and the check below fails.
        Using Dialogs(Function(f)
                                    shown = If(f.Owner Is Main, f.Controls.OfType(Of Label)().First().Text, Nothing)
                                    Return Answers.Press("OK")(f)
                                End Function)
            Main.バージョン情報ToolStripMenuItem.PerformClick()
        End Using
        Assert.Contains("QDC", shown)
        Assert.Contains("1.01", shown)
        ' After OK, no version form may remain open.
        Assert.Empty(Application.OpenForms.OfType(Of Form6)())
    End Sub
End Class
