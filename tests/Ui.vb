''' <summary>
''' Drives the program as a user would. Mono's message boxes and file dialogs are forms in
''' Application.OpenForms, so a WinForms Timer answers each modal form that a job opens, in the
''' order given; a step returns False to wait. Titles lists the captions of the forms answered; a
''' form that no step is left for, or that is still open after a minute, is closed and fails the test.
''' </summary>
Friend Class Answers
    Implements IDisposable

    Private ReadOnly Steps As New List(Of Func(Of Form, Boolean))
    Private Current As Integer
    Private ReadOnly Ticker As New Timer With {.Interval = 50}
    Private ReadOnly Deadline As Date = Date.Now.AddSeconds(60)
    Public ReadOnly Titles As New List(Of String)
    Private ReadOnly Unexpected As New List(Of String)

    Public Sub New(ParamArray answers() As Func(Of Form, Boolean))
        Steps.AddRange(answers)
        AddHandler Ticker.Tick, AddressOf Tick
        Ticker.Start()
    End Sub

    Private Sub Tick(sender As Object, e As EventArgs)
        Dim top As Form = Application.OpenForms.Cast(Of Form)().LastOrDefault(Function(f) f.Modal AndAlso f.Visible)
        If top Is Nothing Then
            Return
        ElseIf Current = Steps.Count OrElse Date.Now > Deadline Then
            Unexpected.Add(top.Text)
            top.Close()
        Else
            If Steps(Current)(top) Then
                Titles.Add(top.Text)
                Current += 1
            End If
        End If
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Ticker.Dispose()
        Assert.Equal(Steps.Count, Current)
        Assert.Empty(Unexpected)
    End Sub

    Private Shared Function Find(Of T As Control)(parent As Control, test As Func(Of T, Boolean)) As T
        For Each c As Control In parent.Controls
            Dim found As T = If(TypeOf c Is T AndAlso test(CType(c, T)), CType(c, T), Find(c, test))
            If found IsNot Nothing Then Return found
        Next
        Return Nothing
    End Function

    ''' <summary>Clicks the enabled button with this text.</summary>
    Public Shared Function Press(text As String) As Func(Of Form, Boolean)
        Return Function(f)
                   Dim b = Find(Of Button)(f, Function(c) c.Enabled AndAlso c.Text.Replace("&", "") = text)
                   ' Clicked from the message loop, so that a modal form it opens does not stop the timer.
                   If b IsNot Nothing Then f.BeginInvoke(New MethodInvoker(AddressOf b.PerformClick))
                   Return b IsNot Nothing
               End Function
    End Function

    ''' <summary>Checks the radio button with this text, then OK.</summary>
    Public Shared Function Choose(text As String) As Func(Of Form, Boolean)
        Return Function(f)
                   Dim r = Find(Of RadioButton)(f, Function(c) c.Text = text)
                   If r IsNot Nothing Then r.Checked = True
                   Return r IsNot Nothing AndAlso Press("OK")(f)
               End Function
    End Function

    ''' <summary>Types the paths into a file dialog's name box, then Open or Save.</summary>
    Public Shared Function Pick(ParamArray paths() As String) As Func(Of Form, Boolean)
        Return Function(f)
                   Dim box = Find(Of ComboBox)(f, Function(c) c.GetType() Is GetType(ComboBox) AndAlso c.DropDownStyle = ComboBoxStyle.DropDown)
                   If box Is Nothing Then Return False
                   box.Text = If(paths.Length = 1, paths(0), String.Join(" ", paths.Select(Function(p) """" & p & """")))
                   Return Press("Open")(f) OrElse Press("Save")(f)
               End Function
    End Function

    ''' <summary>Closes the form.</summary>
    Public Shared Function CloseIt() As Func(Of Form, Boolean)
        Return Function(f)
                   f.Close()
                   Return True
               End Function
    End Function

    ''' <summary>Waits until the condition holds, then goes on to the next step.</summary>
    Public Shared Function Await(condition As Func(Of Boolean)) As Func(Of Form, Boolean)
        Return Function(f) condition()
    End Function
End Class

''' <summary>
''' Each test runs in a folder of its own, with a new MainForm and log window as the program
''' starts them.
''' </summary>
Public MustInherit Class UiTest
    Implements IDisposable

    Protected ReadOnly Dir As String = Path.Combine(Path.GetTempPath(), "qdc-" & Guid.NewGuid().ToString("N"))
    Friend Main As MainForm

    Protected Sub New()
        Directory.CreateDirectory(Dir)
        Directory.SetCurrentDirectory(Dir)
        For Each name In {"QDC_DISK", "QDC_FIRMWARE", "QDC_FLASH", "QDC_EMU_SENT", "QDC_EMU_WRITE", "QDC_EMU_OFF", "QDC_EMU_SPLIT", "QDC_READ_FAIL"}
            Environment.SetEnvironmentVariable(name, Nothing)
        Next
        File.WriteAllText(Path.Combine(Dir, "qdc.ini"), "[qdc]" & vbLf & "dumpFolder=" & Dir & vbLf & "emuFolder=" & Dir & vbLf & "emuFilename=game.raw" & vbLf)
        MainForm.logform = New LogForm()
        Main = New MainForm()
        Main.Show()
    End Sub

    Friend Function Dialogs(ParamArray answers() As Func(Of Form, Boolean)) As Answers
        Return New Answers(answers)
    End Function

    Protected ReadOnly Property Log As String
        Get
            Return MainForm.logform.TextBox1.Text
        End Get
    End Property

    ''' <summary>Init, choosing the target in its dialog.</summary>
    Friend Sub InitBoard(target As String, ParamArray more() As Func(Of Form, Boolean))
        Using Dialogs({Answers.Choose(target)}.Concat(more).ToArray())
            Main.Init.PerformClick()
        End Using
    End Sub

    Protected Function FileIn(name As String, data As Byte()) As String
        Dim p = Path.Combine(Dir, name)
        File.WriteAllBytes(p, data)
        Return p
    End Function

    Public Overridable Sub Dispose() Implements IDisposable.Dispose
        If Not Main.IsDisposed Then Main.Close()
    End Sub
End Class
