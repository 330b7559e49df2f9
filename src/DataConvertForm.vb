' Converts image files between raw, FDS and QDF formats, and merges or splits FDS images, from a
' form docked under its owner. Each conversion handler lets the user pick several files and checks
' each one with the shared DataConvert instance. It then converts in two passes through an MFM
' buffer and writes the .mfm, a per-file .log and the target file beside the source. The FDS and
' MZ fields select the mode passed to RawToMFM and MFMToRaw. All handlers share one OpenFileDialog
' and store the chosen folder in MainForm.dumpFolder, so the next dialog opens there.
Imports System.IO

Public Class DataConvertForm
    ''' <summary>
    ''' Mode value 0 is passed to RawToMFM and MFMToRaw by the FDS conversions; MZ (1) is the value
    ''' the QDF conversions pass.
    ''' </summary>
    Private FDS As Byte = &H0
    Private MZ As Byte = &H1

    ''' <summary>
    ''' One converter and one dialog are reused by every handler, so dialog settings such as
    ''' Multiselect carry over from the previous click.
    ''' </summary>
    Private Converter As New DataConvert
    Private OpenFileDialog As New OpenFileDialog

    Private Sub DataConvertForm_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        ' Places the form flush below its owner, lined up on its left edge; the form must be shown
        ' with an owner, because Owner is read without a check.
        Me.Location = New Point(Me.Owner.Location.X, Me.Owner.Location.Y + Me.Owner.Height)
    End Sub

    ''' <summary>
    ''' Raw to FDS: each selected file accepted by CheckRaw goes through RawToMFM in FDS mode, then
    ''' MFMtoFDS; converting a.raw writes a.log, a.mfm and a.fds in the same folder, replacing any
    ''' files of those names.
    ''' </summary>
    Private Sub RawToFDS_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles RawToFDS.Click

        Dim fn As String, log As String
        Dim rawbin As Byte(), mfmbin As Byte(), fdsbin As Byte()
        Dim mfmPath As String, fdsPath As String

        OpenFileDialog.Multiselect = True
        OpenFileDialog.FileName = "default.raw"
        ' Falls back to the user's Documents folder until some dialog has recorded a folder.
        If String.IsNullOrEmpty(MainForm.dumpFolder) = True Then
            OpenFileDialog.InitialDirectory = _
        System.Environment.GetFolderPath(Environment.SpecialFolder.Personal)
        Else
            OpenFileDialog.InitialDirectory = MainForm.dumpFolder
        End If
        OpenFileDialog.Filter = _
            "rawファイル(*.raw)|*.raw|すべてのファイル(*.*)|*.*"
        OpenFileDialog.FilterIndex = 1
        OpenFileDialog.Title = "開くファイルを選択してください"
        OpenFileDialog.RestoreDirectory = True
        OpenFileDialog.CheckFileExists = True
        OpenFileDialog.CheckPathExists = True

        ' A cancel, or any exception raised by the dialog, ends the handler silently without
        ' converting anything; on OK the folder of the first selected file becomes the start
        ' folder for later dialogs.
        Try
            If OpenFileDialog.ShowDialog() = DialogResult.OK Then
                MainForm.dumpFolder = Path.GetDirectoryName(OpenFileDialog.FileNames(0))
            Else
                Exit Sub
            End If
        Catch
            Exit Sub
        End Try

        For Each fn In OpenFileDialog.FileNames
            ' Files that fail the check are reported in the main log and skipped, and the loop
            ' carries on with the rest.
            If Converter.CheckRaw(fn) = True Then
                MainForm.AddLog("Convert " & fn & " into " & Path.ChangeExtension(fn, ".fds"))
                rawbin = File.ReadAllBytes(fn)

                '変換個別ログファイルの作成
                log = Path.ChangeExtension(fn, "log")
                ' WriteAllText starts a fresh log, replacing one left by an earlier conversion of
                ' a file with the same base name; every later step appends to it.
                File.WriteAllText(log, Date.Now & " : Convert " & Path.GetFileName(fn) & " into " & Path.GetFileNameWithoutExtension(fn) & ".fds" & vbCrLf)

                File.AppendAllText(log, Date.Now & " : 1st Pass , Convert RAW data into MFM." & vbCrLf)
                ' The log path is passed in, so the pass gets the same file this handler appends
                ' to between passes.
                mfmbin = Converter.RawToMFM(FDS, log, rawbin)
                mfmPath = Path.ChangeExtension(fn, ".mfm")
                File.AppendAllText(log, Date.Now & " : Create " & mfmPath & vbCrLf)
                File.AppendAllText(log, Date.Now & " : 1st Pass End." & vbCrLf & vbCrLf)
                ' The MFM buffer is kept on disk as well as being fed to the second pass.
                File.WriteAllBytes(mfmPath, mfmbin)


                File.AppendAllText(log, Date.Now & " : 2nd Pass , Convert MFM into FDS." & vbCrLf)

                ' The second pass works from the in-memory buffer, not from the .mfm file just
                ' written.
                fdsbin = Converter.MFMtoFDS(log, mfmbin)
                fdsPath = Path.ChangeExtension(fn, ".fds")
                File.AppendAllText(log, Date.Now & " : Create " & fdsPath & vbCrLf)
                File.AppendAllText(log, Date.Now & " : 2nd Pass End." & vbCrLf & vbCrLf)

                File.AppendAllText(log, Date.Now & " : The conversion has been completed .")

                ' The output file is written only after the log records completion, so an
                ' exception in the second pass leaves the .mfm and a partial log but no new .fds.
                File.WriteAllBytes(fdsPath, fdsbin)
            Else
                MainForm.AddLog(fn & " is not correct Raw file.")
                MainForm.AddLog("Skip file converion of " & fn)
            End If
        Next

    End Sub

    ''' <summary>
    ''' FDS to raw, the reverse of RawToFDS_Click: CheckFDS must return 1, FDSToMFM builds the MFM
    ''' buffer and MFMToRaw in FDS mode produces the raw data; converting a.fds writes a.log, a.mfm
    ''' and a.raw beside it.
    ''' </summary>
    Private Sub FDSToRaw_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles FDSToRaw.Click

        Dim fn As String, log As String
        Dim fdsbin As Byte(), mfmbin As Byte(), rawbin As Byte()
        Dim mfmPath As String, rawPath As String

        OpenFileDialog.Multiselect = True
        OpenFileDialog.FileName = "default.fds"
        If String.IsNullOrEmpty(MainForm.dumpFolder) = True Then
            OpenFileDialog.InitialDirectory = _
        System.Environment.GetFolderPath(Environment.SpecialFolder.Personal)
        Else
            OpenFileDialog.InitialDirectory = MainForm.dumpFolder
        End If
        OpenFileDialog.Filter = _
            "fdsファイル(*.fds)|*.fds|すべてのファイル(*.*)|*.*"
        OpenFileDialog.FilterIndex = 1
        OpenFileDialog.Title = "開くファイルを選択してください"
        OpenFileDialog.RestoreDirectory = True
        OpenFileDialog.CheckFileExists = True
        OpenFileDialog.CheckPathExists = True

        Try
            If OpenFileDialog.ShowDialog() = DialogResult.OK Then
                MainForm.dumpFolder = Path.GetDirectoryName(OpenFileDialog.FileNames(0))
            Else
                Exit Sub
            End If
        Catch
            Exit Sub
        End Try

        For Each fn In OpenFileDialog.FileNames
            ' Only the result 1 is accepted here, the same test MergeFDS_Click uses, whereas
            ' SplitFDS_Click skips only files that return 0.
            If Converter.CheckFDS(fn) = 1 Then
                MainForm.AddLog("Convert " & fn & " into " & Path.ChangeExtension(fn, ".raw"))
                fdsbin = File.ReadAllBytes(fn)

                '変換個別ログファイルの作成
                log = Path.ChangeExtension(fn, "log")
                File.WriteAllText(log, Date.Now & " : Convert " & Path.GetFileName(fn) & " into " & Path.GetFileNameWithoutExtension(fn) & ".raw" & vbCrLf)

                File.AppendAllText(log, Date.Now & " : 1st Pass , Convert FDS into MFM." & vbCrLf)
                mfmbin = Converter.FDSToMFM(log, fdsbin)
                mfmPath = Path.ChangeExtension(fn, ".mfm")
                File.AppendAllText(log, Date.Now & " : Create " & mfmPath & vbCrLf)
                File.AppendAllText(log, Date.Now & " : 1st Pass End." & vbCrLf & vbCrLf)
                File.WriteAllBytes(mfmPath, mfmbin)


                File.AppendAllText(log, Date.Now & " : 2nd Pass , Convert MFM into Raw data." & vbCrLf)

                ' The FDS mode value is passed here, matching the value RawToFDS_Click passes to
                ' RawToMFM.
                rawbin = Converter.MFMToRaw(FDS, log, mfmbin)
                rawPath = Path.ChangeExtension(fn, ".raw")
                File.AppendAllText(log, Date.Now & " : Create " & rawPath & vbCrLf)
                File.AppendAllText(log, Date.Now & " : 2nd Pass End." & vbCrLf & vbCrLf)

                File.AppendAllText(log, Date.Now & " : The conversion has been completed .")

                File.WriteAllBytes(rawPath, rawbin)
            Else
                MainForm.AddLog(fn & " is not correct single FDS file.")
                MainForm.AddLog("Skip file converion of " & fn)
            End If
        Next

    End Sub

    ''' <summary>
    ''' Raw to QDF: the same two-pass flow as RawToFDS_Click, except that RawToMFM runs in MZ mode
    ''' and MFMtoQDF produces the output, saved as .qdf beside the source.
    ''' </summary>
    Private Sub RawToQDF_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles RawToQDF.Click

        Dim fn As String, log As String
        Dim rawbin As Byte(), mfmbin As Byte(), qdfbin As Byte()
        Dim mfmPath As String, qdfPath As String

        OpenFileDialog.Multiselect = True
        OpenFileDialog.FileName = "default.raw"
        If String.IsNullOrEmpty(MainForm.dumpFolder) = True Then
            OpenFileDialog.InitialDirectory = _
        System.Environment.GetFolderPath(Environment.SpecialFolder.Personal)
        Else
            OpenFileDialog.InitialDirectory = MainForm.dumpFolder
        End If
        OpenFileDialog.Filter = _
            "rawファイル(*.raw)|*.raw|すべてのファイル(*.*)|*.*"
        OpenFileDialog.FilterIndex = 1
        OpenFileDialog.Title = "開くファイルを選択してください"
        OpenFileDialog.RestoreDirectory = True
        OpenFileDialog.CheckFileExists = True
        OpenFileDialog.CheckPathExists = True

        Try
            If OpenFileDialog.ShowDialog() = DialogResult.OK Then
                MainForm.dumpFolder = Path.GetDirectoryName(OpenFileDialog.FileNames(0))
            Else
                Exit Sub
            End If
        Catch
            Exit Sub
        End Try

        For Each fn In OpenFileDialog.FileNames
            If Converter.CheckRaw(fn) = True Then
                MainForm.AddLog("Convert " & fn & " into " & Path.ChangeExtension(fn, ".qdf"))
                rawbin = File.ReadAllBytes(fn)

                '変換個別ログファイルの作成
                log = Path.ChangeExtension(fn, "log")
                File.WriteAllText(log, Date.Now & " : Convert " & Path.GetFileName(fn) & " into " & Path.GetFileNameWithoutExtension(fn) & ".qdf" & vbCrLf)

                File.AppendAllText(log, Date.Now & " : 1st Pass , Convert RAW data into MFM." & vbCrLf)
                ' MZ rather than FDS is the mode on this path, paired with MFMToRaw(MZ, ...) in
                ' QDFToRaw_Click.
                mfmbin = Converter.RawToMFM(MZ, log, rawbin)
                mfmPath = Path.ChangeExtension(fn, ".mfm")
                File.AppendAllText(log, Date.Now & " : Create " & mfmPath & vbCrLf)
                File.AppendAllText(log, Date.Now & " : 1st Pass End." & vbCrLf & vbCrLf)
                File.WriteAllBytes(mfmPath, mfmbin)

                File.AppendAllText(log, Date.Now & " : 2nd Pass , Convert MFM into QDF." & vbCrLf)
                qdfbin = Converter.MFMtoQDF(log, mfmbin)
                qdfPath = Path.ChangeExtension(fn, ".qdf")
                File.AppendAllText(log, Date.Now & " : Create " & qdfPath & vbCrLf)

                File.AppendAllText(log, Date.Now & " : 2nd Pass End." & vbCrLf & vbCrLf)

                File.AppendAllText(log, Date.Now & " : The conversion has been completed .")
                File.WriteAllBytes(qdfPath, qdfbin)
            Else
                MainForm.AddLog(fn & " is not correct Raw file.")
                MainForm.AddLog("Skip file converion of " & fn)
            End If
        Next


    End Sub

    ''' <summary>
    ''' QDF to raw: CheckQDF gates each file, QDFToMFM builds the MFM buffer and MFMToRaw in MZ mode
    ''' produces the data saved as .raw beside the source.
    ''' </summary>
    Private Sub QDFToRaw_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles QDFToRaw.Click
        Dim fn As String, log As String
        Dim qdfbin As Byte(), mfmbin As Byte(), rawbin As Byte()
        Dim mfmPath As String, rawPath As String

        OpenFileDialog.Multiselect = True
        OpenFileDialog.FileName = "default.qdf"
        If String.IsNullOrEmpty(MainForm.dumpFolder) = True Then
            OpenFileDialog.InitialDirectory = _
        System.Environment.GetFolderPath(Environment.SpecialFolder.Personal)
        Else
            OpenFileDialog.InitialDirectory = MainForm.dumpFolder
        End If
        OpenFileDialog.Filter = _
            "qdfファイル(*.qdf)|*.qdf|すべてのファイル(*.*)|*.*"
        OpenFileDialog.FilterIndex = 1
        OpenFileDialog.Title = "開くファイルを選択してください"
        OpenFileDialog.RestoreDirectory = True
        OpenFileDialog.CheckFileExists = True
        OpenFileDialog.CheckPathExists = True

        Try
            If OpenFileDialog.ShowDialog() = DialogResult.OK Then
                MainForm.dumpFolder = Path.GetDirectoryName(OpenFileDialog.FileNames(0))
            Else
                Exit Sub
            End If
        Catch
            Exit Sub
        End Try

        For Each fn In OpenFileDialog.FileNames
            If Converter.CheckQDF(fn) = True Then
                MainForm.AddLog("Convert " & fn & " into " & Path.ChangeExtension(fn, ".raw"))
                qdfbin = File.ReadAllBytes(fn)

                '変換個別ログファイルの作成
                log = Path.ChangeExtension(fn, "log")
                File.WriteAllText(log, Date.Now & " : Convert " & Path.GetFileName(fn) & " into " & Path.GetFileNameWithoutExtension(fn) & ".raw" & vbCrLf)

                File.AppendAllText(log, Date.Now & " : 1st Pass , Convert QDF into MFM." & vbCrLf)
                mfmbin = Converter.QDFToMFM(log, qdfbin)
                mfmPath = Path.ChangeExtension(fn, ".mfm")
                File.AppendAllText(log, Date.Now & " : Create " & mfmPath & vbCrLf)
                File.AppendAllText(log, Date.Now & " : 1st Pass End." & vbCrLf & vbCrLf)
                File.WriteAllBytes(mfmPath, mfmbin)


                File.AppendAllText(log, Date.Now & " : 2nd Pass , Convert MFM into Raw data." & vbCrLf)

                rawbin = Converter.MFMToRaw(MZ, log, mfmbin)
                rawPath = Path.ChangeExtension(fn, ".raw")
                File.AppendAllText(log, Date.Now & " : Create " & rawPath & vbCrLf)
                File.AppendAllText(log, Date.Now & " : 2nd Pass End." & vbCrLf & vbCrLf)

                File.AppendAllText(log, Date.Now & " : The conversion has been completed .")
                File.WriteAllBytes(rawPath, rawbin)
            Else
                MainForm.AddLog(fn & " is not correct QDF file.")
                MainForm.AddLog("Skip file converion of " & fn)
            End If
        Next

    End Sub

    ''' <summary>
    ''' Merge: asks for up to four FDS files, one dialog per disk side, and joins their data after a
    ''' single 16-byte header whose byte 4 counts the merged files; the result is always saved as
    ''' merge.fds in the folder of the first chosen file.
    ''' </summary>
    Private Sub MergeFDS_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MergeFDS.Click
        Dim fnList(3) As String, saveFolder As String, fn As String, i As Integer
        Dim fdsbin As Byte(), mergebin() As Byte, singleBin() As Byte

        ' Multiselect is not set here, so it stays as an earlier handler left it; only FileName,
        ' the first selection, is used.
        For i = 0 To 3
            OpenFileDialog.FileName = "default.fds"
            If String.IsNullOrEmpty(MainForm.dumpFolder) = True Then
                OpenFileDialog.InitialDirectory = _
            System.Environment.GetFolderPath(Environment.SpecialFolder.Personal)
            Else
                OpenFileDialog.InitialDirectory = MainForm.dumpFolder
            End If
            OpenFileDialog.Filter = _
                "fdsファイル(*.fds)|*.fds|すべてのファイル(*.*)|*.*"
            OpenFileDialog.FilterIndex = 1
            ' The disk number is i \ 2 + 1, and the side letter is i Mod 2 added to the code of A;
            ' for example, i = 3 gives 3 \ 2 + 1 = 2 and Chr(&H42) = B, so the title reads Disk 2
            ' Side B.
            OpenFileDialog.Title = "Disk " & i \ 2 + 1 & " Side " & Chr(&H41 + i Mod 2) & "のファイルを選択してください"
            OpenFileDialog.RestoreDirectory = True
            OpenFileDialog.CheckFileExists = True
            OpenFileDialog.CheckPathExists = True

            Try
                ' Cancelling stops the questions but keeps the files already chosen, so picking
                ' two and then cancelling merges those two; an exception abandons the whole merge.
                If OpenFileDialog.ShowDialog() = DialogResult.OK Then
                    MainForm.dumpFolder = Path.GetDirectoryName(OpenFileDialog.FileName)
                Else
                    Exit For
                End If
            Catch
                Exit Sub
            End Try

            fnList(i) = OpenFileDialog.FileName
        Next

        ' Cancelling the first dialog leaves every entry Nothing, so there is nothing to merge.
        If String.IsNullOrEmpty(fnList(0)) Then
            Exit Sub
        End If

        saveFolder = Path.GetDirectoryName(fnList(0))

        '16バイトだけ空の配列を作成
        fdsbin = New Byte(15) {&H46, &H44, &H53, &H1A, _
                               &H0, &H0, &H0, &H0, _
                               &H0, &H0, &H0, &H0, _
                               &H0, &H0, &H0, &H0}

        ' fdsbin starts as the 16-byte header with count byte 4 set to 0, and it grows with each
        ' accepted file.
        For Each fn In fnList
            ' Unfilled entries are Nothing, which VB treats as equal to an empty string, so the
            ' first unset slot ends the merge.
            If fn = "" Then
                Exit For
            End If

            If Converter.CheckFDS(fn) = 1 Then
                singleBin = File.ReadAllBytes(fn)
                ' Sizes a new array as the current buffer plus the input minus its own 16-byte
                ' header; a 65516-byte input added to the bare header gives 16 + 65500 = 65516
                ' bytes, and a second such input gives 131016.
                ReDim mergebin(fdsbin.Length + singleBin.Length - 16 - 1)
                Buffer.BlockCopy(fdsbin, 0, mergebin, 0, fdsbin.Length)
                Buffer.BlockCopy(singleBin, 16, mergebin, fdsbin.Length, singleBin.Length - 16)
                ' Byte 4 is raised once per accepted file, so it ends equal to the number of files
                ' merged, which the log line below reports.
                mergebin(4) += 1
                ' Copies the merged buffer back into fdsbin so the next pass of the loop appends
                ' to it.
                ReDim fdsbin(mergebin.Length - 1)
                Buffer.BlockCopy(mergebin, 0, fdsbin, 0, mergebin.Length)
            Else
                MainForm.AddLog(fn & " is not single FDS file or incorrect FDS file")
                MainForm.AddLog(fn & " is skipped")
            End If
        Next

        ' If every file was rejected, the count is 0 and merge.fds holds only the header.
        MainForm.AddLog("Merge " & fdsbin(4) & " FDS files into " & saveFolder & "\merge.fds")
        File.WriteAllBytes(saveFolder & "\merge.fds", fdsbin)

    End Sub

    ''' <summary>
    ''' Split: for each selected file not rejected by CheckFDS, cuts the data after its 16-byte
    ''' header into 65500-byte pieces and writes each piece as its own file behind a header whose
    ''' count byte is 1.
    ''' </summary>
    Private Sub SplitFDS_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles SplitFDS.Click
        Dim fdsbin As Byte(), splitfds As Byte(), sVol As Byte(), fn As String, fnSaveFolder As String, fnSaveName As String, sfn As String
        Dim i As Integer
        fdsbin = New Byte(15) {&H46, &H44, &H53, &H1A, _
                              &H1, &H0, &H0, &H0, _
                              &H0, &H0, &H0, &H0, _
                              &H0, &H0, &H0, &H0}

        '複数選択が可能に設定
        OpenFileDialog.Multiselect = True
        OpenFileDialog.FileName = "default.fds"
        If String.IsNullOrEmpty(MainForm.dumpFolder) = True Then
            OpenFileDialog.InitialDirectory = _
    System.Environment.GetFolderPath(Environment.SpecialFolder.Personal)
        Else
            OpenFileDialog.InitialDirectory = MainForm.dumpFolder
        End If
        OpenFileDialog.Filter = _
            "fdsファイル(*.fds)|*.fds|すべてのファイル(*.*)|*.*"
        OpenFileDialog.FilterIndex = 1
        OpenFileDialog.Title = "開くファイルを選択してください"
        OpenFileDialog.RestoreDirectory = True
        OpenFileDialog.CheckFileExists = True
        OpenFileDialog.CheckPathExists = True


        Try
            If OpenFileDialog.ShowDialog() = DialogResult.OK Then
                MainForm.dumpFolder = Path.GetDirectoryName(OpenFileDialog.FileNames(0))
            Else
                Exit Sub
            End If
        Catch
            Exit Sub
        End Try

        For Each fn In OpenFileDialog.FileNames

            If Converter.CheckFDS(fn) = 0 Then
                Continue For
            End If
            '情報の取得
            fnSaveName = Path.GetFileNameWithoutExtension(fn)
            fnSaveFolder = Path.GetDirectoryName(fn)

            sfn = Nothing
            ' One 65516-byte buffer is used per input: the header is copied in once, and each
            ' piece overwrites bytes 16 onward, so every output file has the same size.
            ReDim splitfds(65515)
            Buffer.BlockCopy(fdsbin, 0, splitfds, 0, 16)

            sVol = File.ReadAllBytes(fn)
            ' The piece count is the data length divided by 65500 in integer division; 131016
            ' bytes give (131016 - 16) \ 65500 = 2, and a remainder shorter than 65500 bytes is
            ' not written.
            MainForm.AddLog("Split " & fn & " to " & (sVol.Length - 16) \ 65500 & " FDS files")

            For i = 0 To (sVol.Length - 16) \ 65500 - 1

                Buffer.BlockCopy(sVol, i * 65500 + 16, splitfds, 16, 65500)

                ' Pieces are named like the merge titles: i = 0 gives name(Disk1SideA).FDS, i = 1
                ' gives name(Disk1SideB).FDS and i = 2 gives name(Disk2SideA).FDS, replacing any
                ' existing files of those names.
                sfn = fnSaveFolder & "\" & fnSaveName & "(Disk" & i \ 2 + 1 & "Side" & Chr(&H41 + i Mod 2) & ").FDS"
                File.WriteAllBytes(sfn, splitfds)
            Next
        Next

    End Sub
End Class
