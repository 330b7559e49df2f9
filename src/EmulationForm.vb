' Runs a disk-drive emulation session over a D2XX USB link. On load it switches the device into
' emulation mode, waits until the target is powered, and sends the target type. Once shown it
' stays in EmulationLoop on the UI thread, which moves incoming bytes into RxBuffer through
' CheckRxBuffer and acts on each command byte: it streams the loaded image out in SendingData,
' writes received data into it in WriteFileNew, or hands the wait for the next command to
' BackgroundWorker1 while pumping UI events. The image lives in emu_data, which SelectFile reads
' and the save paths write back. exit_status tells the closing handler whether the exit command
' was already handled.
Imports System.IO

Public Class EmulationForm

    Private OpenFileDialog As New OpenFileDialog
    Private SaveFileDialog As New SaveFileDialog
    ''' <summary>
    ''' Used only for the CheckRaw format test in SelectFile before an image is accepted.
    ''' </summary>
    Private Converter As New DataConvert
    ''' <summary>
    ''' Holds the loaded image: its path, all its bytes, and a pointer that SendingData and
    ''' WriteFileNew reset to 4 before each transfer, so the four-byte head of the image is skipped.
    ''' </summary>
    Private emu_data As emulation_data = Nothing    'エミュレーション用

    Public Structure emulation_data
        ''' <summary>
        ''' Stays Nothing until SelectFile loads a file; SelectFile and set_eject_Click test it to
        ''' tell whether any image is held.
        ''' </summary>
        Public filename As String
        Public data() As Byte
        Public pointer As Integer
    End Structure

    Private is_file_opened As Boolean = False    'ディスクイメージの読込状況
    ''' <summary>
    ''' Set when WriteFileNew copies an end-marked write into the image, and cleared by a save or by
    ''' SelectFile; while it is set, Closing, the EMU_EXIT branch and SelectFile offer to overwrite
    ''' the file.
    ''' </summary>
    Private is_file_modified As Boolean = False  'ファイルの更新状況
    ''' <summary>
    ''' Set by the EMU_EXIT branch and by the worker when it is cancelled. Closing then returns at
    ''' once without sending anything, and EmulationLoop closes the form when a wait ends with it
    ''' set.
    ''' </summary>
    Private exit_status As Boolean = False       'status指定の強制終了用

    'キュー(本来はフォーム間で共有するバッファ) Encueを用いて受信データをためる
    Private RxBuffer As New List(Of Byte)
    '受信コマンド
    Public Const FILE_OPEN As Integer = 2
    ''' <summary>
    ''' One-byte command values. SEND_DATA, WD_EXIST, WAIT and EMU_EXIT arrive from the target and
    ''' are dispatched by EmulationLoop. DISK_CHANGE, SET_DISK, EJECT_DISK and EMU_EXIT are sent by
    ''' this form, and FILE_OPEN and EMU_EXIT are also what SelectFile returns.
    ''' </summary>
    Public Const SEND_DATA As Integer = 3
    Public Const DISK_CHANGE As Integer = 4
    Public Const WAIT As Integer = 5
    Public Const WD_EXIST As Integer = 6
    Public Const EMU_EXIT As Integer = 7
    Public Const SET_DISK As Integer = 8
    Public Const EJECT_DISK As Integer = 9

    'ディスクの周回時間とフレームカウント
    Private Const MZ_DiskTime As Double = 5.8
    Private Const FDS_DiskTime As Double = 6
    ''' <summary>
    ''' MakeBlank_Click picks one time and one frame count by target to size a blank image; the
    ''' worked sizes are given there.
    ''' </summary>
    Private Const MZ_1F_Count As Integer = 26
    Private Const FDS_1F_Count As Integer = 27

    ''' <summary>
    ''' EmulationFormを初期化する
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub EmulationForm_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        'ユーザインタフェースを整える
        Me.Location = New Point(Me.Owner.Location.X, Me.Owner.Location.Y + Me.Owner.Height)
        ' Cancellation lets Closing stop a pending wait; the worker checks it on each poll.
        BackgroundWorker1.WorkerSupportsCancellation = True
        BackgroundWorker1.WorkerReportsProgress = True
        ' All four buttons start enabled; Shown then turns off change_disk and save_file until a
        ' disk is set.
        open_file.Enabled = True
        change_disk.Enabled = True
        close_emu.Enabled = True
        set_eject.Enabled = True
        open_file.Focus()
        ' Sets read and write timeouts of 1000 ms on the open device handle for every transfer
        ' that follows.
        D2XX_Unit_NET.FT_Status = D2XX_Unit_NET.FT_SetTimeouts(D2XX_Unit_NET.FT_Handle, 1000, 1000)
        ' Cleared before the handshake so the Timeout checks below reflect only this exchange.
        MainForm.Timeout = False

        '準備ができればDriveEmulation用に切り替わる
        MainForm.AddLog("Drive Emulation Mode selected")
        'コマンドの送信
        MainForm.Send_Command(0) = MainForm.EMULATION_MODE
        ' Handshake step one: the EMULATION_MODE byte goes out in the shared one-byte command
        ' buffer. Every step after this is followed by a status check.
        MainForm.Send_Data_Bytes(MainForm.Send_Command)
        If D2XX_Unit_NET.FT_Status <> D2XX_Unit_NET.FT_OK Then
            'USB通信不良
            MainForm.AddLog("SendCommandError occured")
            ' CommonError locks the buttons and Close ends the form; every failed step of the
            ' handshake follows this same pattern.
            CommonError("コマンドを送信できません")
            Me.Close()
            Exit Sub
        End If
        '受信ユニットの依頼を送信
        MainForm.Receive_Data_Bytes(MainForm.Receive_Command)
        If D2XX_Unit_NET.FT_Status <> D2XX_Unit_NET.FT_OK Then
            'USB通信不良
            MainForm.AddLog("ReceiveCommandError occured")
            CommonError("コマンドを受信できません")
            Me.Close()
            Exit Sub
        End If
        ' The first reply must equal Result.OK, which means the device accepted the mode.
        If Not MainForm.Receive_Command(0) = MainForm.Result.OK Then
            '受信ユニットの使用を拒否した
            MainForm.AddLog("Command rejected")
            CommonError("コマンドが拒否されました")
            Me.Close()
            Exit Sub
        End If
        If MainForm.Timeout = True Then
            '受信ユニットの依頼に時間切れ
            MainForm.AddLog("Command rejected")
            CommonError("タイムアウトしました")
            Me.Close()
            Exit Sub
        End If
        ' The second reply reports on the target: zero lets setup go on, and any other value
        ' starts the power-on prompt loop below.
        MainForm.Receive_Data_Bytes(MainForm.Receive_Command)
        If D2XX_Unit_NET.FT_Status <> D2XX_Unit_NET.FT_OK Then
            'USB通信不良
            MainForm.AddLog("ReceiveCommandError occured")
            CommonError("コマンドを受信できません")
            Me.Close()
            Exit Sub
        End If
        If Not MainForm.Timeout = False Then
            '受信ユニットの依頼に時間切れ
            MainForm.AddLog("Command rejected")
            CommonError("タイムアウトしました")
            Me.Close()
            Exit Sub
        End If
        ' Repeats until a reply of zero. Each pass asks the user to power the target, sends 0 to
        ' retry or 1 to cancel, and then reads the next reply; cancelling closes the form right
        ' after the 1 is sent.
        While Not MainForm.Receive_Command(0) = 0
            '返事がえり"もう一度"の場合
            Dim dlgans As New DialogResult
            dlgans = MessageBox.Show("エミュレーションターゲットの" & ControlChars.CrLf & "電源を入れてください。", "注意", MessageBoxButtons.OKCancel, MessageBoxIcon.Warning)
            If dlgans = Windows.Forms.DialogResult.OK Then
                MainForm.Send_Command(0) = 0
            Else
                MainForm.Send_Command(0) = 1
            End If
            MainForm.Send_Data_Bytes(MainForm.Send_Command)
            If D2XX_Unit_NET.FT_Status <> D2XX_Unit_NET.FT_OK Then
                'USB通信不良
                MainForm.AddLog("SendCommandError occured")
                CommonError("コマンドを送信できません")
                Me.Close()
                Exit Sub
            End If
            If MainForm.Send_Command(0) = 1 Then
                'キャンセルされた場合
                MainForm.AddLog("Canceled EmulationMode")
                MessageBox.Show("キャンセルされました", "キャンセル", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Me.Close()
                Exit Sub
            End If
            MainForm.Receive_Data_Bytes(MainForm.Receive_Command)
            If D2XX_Unit_NET.FT_Status <> D2XX_Unit_NET.FT_OK Then
                'USB通信不良
                MainForm.AddLog("ReceiveCommandError occured")
                CommonError("コマンドを受信できません")
                Me.Close()
                Exit Sub
            End If
            If MainForm.Timeout = True Then
                MainForm.AddLog("Command rejected")
                CommonError("タイムアウトしました")
                Me.Close()
                Exit Sub
            End If
        End While
        'エミュレーションターゲットの設定
        MainForm.Send_Command(0) = MainForm.Target
        ' The Target byte is sent last. FDS also picks the FDS sizes in MakeBlank.
        MainForm.Send_Data_Bytes(MainForm.Send_Command)
        If D2XX_Unit_NET.FT_Status <> D2XX_Unit_NET.FT_OK Then
            MainForm.AddLog("SendCommandError")
            CommonError("送信できません")
            Me.Close()
            Exit Sub
        End If
        ' Leaves the command buffer holding EMU_EXIT after the target byte has gone out; nothing
        ' is sent here.
        MainForm.Send_Command(0) = EMU_EXIT
    End Sub
    ''' <summary>
    ''' Formが開かれたらエミュレーションをスタート
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub EmulationForm_Shown(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Shown
        'ユーザインタフェースを整える(fileがからのため)
        change_disk.Enabled = False
        ' No image is loaded yet, so disk change and save stay off until set_eject_Click enables
        ' them.
        save_file.Enabled = False
        'エミュコマンドの発行
        Call EmulationLoop()
    End Sub
    ''' <summary>
    ''' このフォームが閉じられる前の動作を定義
    ''' </summary>
    ''' <param name="Sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub EmulationForm_Closing(ByVal Sender As Object, ByVal e As EventArgs) Handles Me.FormClosing
        '正常にエミュレータが閉じられるとき、エミュレーションコマンドは処理ずみ
        '正常なキャンセルでは終了信号をROM上のシーケンス上のemuloopに発する。
        'その場合はエミュレータプログラムのスレッドが終了するまではコマンドをこのプログラムが発することになる。
        'ユーザーがウィンドウなどを閉じた場合、emuloop上にいないためコマンドを受け取ることは出来ない。
        'ユーザによるウィンドウなどを閉じる動作などは中断なのでエラーコマンドをターゲットに送る
        If exit_status = True Then
            'emuloopから抜けてきた場合はそのまま終了
            Exit Sub
        End If
        ' Reached only for closes that the EMU_EXIT branch or a cancelled wait has not already
        ' handled, such as the Close button or the window frame.
        MainForm.AddLog("Close Drive Emulation Mode")
        If is_file_modified = True Then
            '編集中の場合は書き込み
            Dim dlgans As New DialogResult
            dlgans = MessageBox.Show("ファイルが変更されています" & ControlChars.CrLf & "上書き保存しますか？", "質問", MessageBoxButtons.YesNo, MessageBoxIcon.Exclamation, MessageBoxDefaultButton.Button1)
            If dlgans = Windows.Forms.DialogResult.Yes Then
                'ファイルの書き込み
                File.WriteAllBytes(emu_data.filename, emu_data.data)
                MainForm.AddLog("Overwrite Disk Image")
                is_file_modified = False
            End If
        End If
        'ターゲットマシンに終了指令を送りその後バックグランドスレッドを中止
        MainForm.Send_Command(0) = EMU_EXIT
        ' Tells the target to leave emulation. A failed send returns here, before the worker check
        ' below.
        MainForm.Send_Data_Bytes(MainForm.Send_Command)
        If D2XX_Unit_NET.FT_Status <> D2XX_Unit_NET.FT_OK Then
            MainForm.AddLog("SendCommandError")
            CommonError("送信できません")
            Exit Sub
        End If
        'バックグランドスレッドが動いていれば中止
        If BackgroundWorker1.IsBusy = True Then
            ' When the close comes during a WAIT, this runs inside EmulationLoop's DoEvents. The
            ' worker then sets exit_status and stops, the wait loop ends, and EmulationLoop calls
            ' Close again, which returns at the exit_status check.
            BackgroundWorker1.CancelAsync()
        End If
    End Sub
    ''' <summary>
    ''' エミュレーションのメインループ
    ''' </summary>
    ''' <remarks></remarks>
    Private Function EmulationLoop() As Byte
' Loops on the UI thread and leaves only through the Return 255 paths. UI messages are pumped only
' inside the WAIT branch, so button clicks are handled only while a wait is pending.
loop1:
        Call CheckRxBuffer()
        If RxBuffer.Count <> 0 Then
            'バッファが空ではないとき
            Dim order As Integer = Dequeue(RxBuffer)
            Select Case order
                Case WAIT
                    'Waitコマンドを受け取ったとき
                    D2XX_Unit_NET.FT_Status = D2XX_Unit_NET.FT_Purge(D2XX_Unit_NET.FT_Handle, D2XX_Unit_NET.FT_PURGE_TX)
                    If D2XX_Unit_NET.FT_Status <> D2XX_Unit_NET.FT_OK Then
                        'USB通信不良
                        MainForm.AddLog("Device Purge Failed")
                        CommonError("Purgeできません")
                        Me.Close()
                        Return 255
                    End If

                    'バックグランドスレッドへ
                    MainForm.AddLog("Wait signal")
                    'ターゲットからコマンドが来るまで待機
                    BackgroundWorker1.RunWorkerAsync()
                    ' The worker only polls the device. This thread pumps messages on every pass,
                    ' so button clicks, closing and the worker's completion, which clears IsBusy,
                    ' are handled here while waiting.
                    Do
                        System.Windows.Forms.Application.DoEvents()
                    Loop Until BackgroundWorker1.IsBusy() = False
                    ' Set only when the worker was cancelled, which Closing does.
                    If exit_status = True Then
                        Me.Close()
                        Return 255
                    End If

                Case EMU_EXIT
                    MainForm.AddLog("RAM Adapter is turned off")
                    MainForm.AddLog("Close Drive Emulation Mode")
                    ' The target ended emulation itself, so no EMU_EXIT is sent back. Setting
                    ' exit_status below makes Closing skip its own prompt and send.
                    If is_file_modified = True Then
                        '編集中の場合は書き込み
                        Dim dlgans As New DialogResult
                        dlgans = MessageBox.Show("ファイルが変更されています" & ControlChars.CrLf & "上書き保存しますか？", "質問", MessageBoxButtons.YesNo, MessageBoxIcon.Exclamation, MessageBoxDefaultButton.Button1)
                        If dlgans = Windows.Forms.DialogResult.Yes Then
                            'ファイルの書き込み
                            File.WriteAllBytes(emu_data.filename, emu_data.data)
                            MainForm.AddLog("Overwrite Disk Image")
                        End If
                    End If
                    If BackgroundWorker1.IsBusy = True Then
                        BackgroundWorker1.CancelAsync()
                    End If
                    exit_status = True
                    Me.Close()
                    Return 255

                Case WD_EXIST
                    MainForm.AddLog("Disk Write occured")
                    'ディスクへの書き込みが予測されるとき
                    Call WriteFileNew()
                    ' Any bytes WriteFileNew left after the end mark are read on the next pass as
                    ' the next command.
                    GoTo loop1
                Case SEND_DATA
                    MainForm.AddLog("Sending Data")
                    'データの転送要求
                    Call SendingData()
                    GoTo loop1
                Case Else
                    ' Unknown bytes are dropped one at a time, so the loop picks up again at the
                    ' next known command value.
                    MainForm.AddLog("Invalid Command received. Ignore.")
            End Select
        End If
        GoTo loop1
    End Function

    ''' <summary>
    ''' HDDへのデータ送信
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub SendingData()
        'ポインタを0に
        emu_data.pointer = 0
        ' Streaming starts after the four-byte head, which matches the four zero bytes MakeBlank
        ' leaves at the start of an image.
        emu_data.pointer += 4       '先頭をあける
        MainForm.Timeout = False
        Dim more As Boolean = True
        D2XX_Unit_NET.Sleep(200)
        While more
            'データ到着が切れるまで送信
            Dim senddata As Integer
            ' Chunks are 0x400 (1024) bytes while a full chunk still ends before the image end,
            ' and the rest goes as the last chunk. For a 557701-byte MZ blank, 544 full chunks
            ' take the pointer from 4 to 557060, then 641 bytes finish at 557701, end mark
            ' included.
            If emu_data.pointer + &H400 < emu_data.data.Length Then
                senddata = &H400
            Else
                senddata = emu_data.data.Length - emu_data.pointer
                more = False
            End If
            ' Only possible on the first pass, when the image has no bytes past its four-byte
            ' head.
            If senddata <= 0 Then
                '送信すべきデータがないとき、抜ける
                Exit Sub
            End If
            '送信用データを作る
            ReDim MainForm.SendBuffer(0 To senddata - 1)
            ' MainForm.SendBuffer is resized to each chunk, so the last chunk sends only its own
            ' length.
            System.Buffer.BlockCopy(emu_data.data, emu_data.pointer, MainForm.SendBuffer, 0, senddata)
            emu_data.pointer += senddata
            '送信用データをバイトに出す
            MainForm.Send_Data_Bytes(MainForm.SendBuffer)
            ' A timeout ends the transfer early. The pointer in the log has already moved past the
            ' chunk that timed out.
            If MainForm.Timeout = True Then
                'メインとの通信タイムアウト
                MainForm.AddLog("timeout occored in sending data at " + Hex(emu_data.pointer))

                'キューの破棄
                D2XX_Unit_NET.FT_Status = D2XX_Unit_NET.FT_Purge(D2XX_Unit_NET.FT_Handle, D2XX_Unit_NET.FT_PURGE_TX)
                If D2XX_Unit_NET.FT_Status <> D2XX_Unit_NET.FT_OK Then
                    'USB通信不良
                    MainForm.AddLog("Device Purge Failed")
                    CommonError("Purgeできません")
                    Exit Sub
                End If
                '次のコマンドのチェック
                CheckRxBuffer()
                Exit Sub
            End If
            ' Timeout is tested before the status, so a timed-out chunk takes the purge path even
            ' if the status is also bad.
            If D2XX_Unit_NET.FT_Status <> D2XX_Unit_NET.FT_OK Then
                'USB通信不良
                MainForm.AddLog("Send Data Error")
                CommonError("データを送信できません")
                Exit Sub
            End If
            '次のコマンドのチェック
            CheckRxBuffer()
        End While
    End Sub

    ''' <summary>
    '''   マルチスレッドで受信部を動作させる
    '''   受信データが到着するかキャンセルされるまで
    '''   このスレッドで受信キューを監視する
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub BackgroundWorker1_DoWork(ByVal sender As System.Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles BackgroundWorker1.DoWork
        ' Runs on a worker thread. It polls the device's receive-queue count every 300 ms until
        ' bytes are waiting, RxBuffer already holds data, or cancellation is requested. It only
        ' counts bytes; the UI thread reads them afterwards in CheckRxBuffer.
        D2XX_Unit_NET.FT_RxQ_Bytes = 0
        Do
            D2XX_Unit_NET.FT_Status = D2XX_Unit_NET.FT_GetQueueStatus(D2XX_Unit_NET.FT_Handle, D2XX_Unit_NET.FT_RxQ_Bytes)
            If D2XX_Unit_NET.FT_Status <> D2XX_Unit_NET.FT_OK Then
                'USB通信不良 (the log and the form belong to the UI thread)
                Me.Invoke(Sub() MainForm.AddLog("OpenByIndex Failed"))
                Me.Invoke(Sub() CommonError("OpenByIndexでデバイスを開けません"))
                Exit Sub
            End If

            ' Cancellation also sets exit_status, so EmulationLoop closes the form once IsBusy
            ' goes false.
            If BackgroundWorker1.CancellationPending = True Then
                e.Cancel = True
                exit_status = True
                Exit Sub
            End If
            D2XX_Unit_NET.Sleep(300)
        Loop While D2XX_Unit_NET.FT_RxQ_Bytes = 0 And RxBuffer.Count = 0
    End Sub
    ''' <summary>
    ''' オープンスレッドの状況に合わせる
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub BackgroundWorker1_RunWorkerCompleted(ByVal sender As System.Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles BackgroundWorker1.RunWorkerCompleted
        ' Only logs. EmulationLoop sees the end of the wait through IsBusy, not through this
        ' handler.
        If e.Error IsNot Nothing Then
            'エラーが発生したとき
            MainForm.AddLog("BackgroundWorker Error : " + e.Error.Message)
            Exit Sub
        ElseIf e.Cancelled = True Then
            'キャンセルされたとき
            MainForm.AddLog("BackgroudWorker Canceled")
            Exit Sub
        End If
    End Sub

    ''' <summary>
    ''' ファイル選択ボタンが押された時の動作を定義
    ''' </summary>
    ''' <returns>成功時:２
    '''          失敗時:７</returns>
    ''' <remarks></remarks>
    Private Function SelectFile() As Byte
        '開いているファイルが変更されているとき
        If is_file_modified = True Then
            ' Offers to save pending writes before another image can replace them. A No leaves
            ' them unsaved, and they are lost once a new file is read.
            Dim dlgans As New DialogResult
            dlgans = MessageBox.Show("ファイルが変更されています" & ControlChars.CrLf & "上書き保存しますか？", "質問", MessageBoxButtons.YesNo, MessageBoxIcon.Exclamation, MessageBoxDefaultButton.Button1)
            If dlgans = Windows.Forms.DialogResult.Yes Then
                'ファイルの書き込み
                File.WriteAllBytes(emu_data.filename, emu_data.data)
                MainForm.AddLog("Overwrite Disk Image")
            End If
            'Noの場合はスルー
        End If

        '常に開く
        OpenFileDialog.FileName = MainForm.emuFilename
        If String.IsNullOrEmpty(MainForm.emuFolder) Then
            OpenFileDialog.InitialDirectory = _
                Environment.GetFolderPath(Environment.SpecialFolder.Personal)
        Else
            OpenFileDialog.InitialDirectory = MainForm.emuFolder
        End If
        OpenFileDialog.Filter = _
            "rawファイル(*.raw)|*.raw|すべてのファイル(*.*)|*.*"
        OpenFileDialog.FilterIndex = 1

        OpenFileDialog.Title = "開くファイルを選択してください"

        OpenFileDialog.RestoreDirectory = True

        ' The dialog itself refuses names of files or folders that do not exist.
        OpenFileDialog.CheckFileExists = True
        OpenFileDialog.CheckPathExists = True
        Try
            ' Returns FILE_OPEN whenever an image is held, new or kept, and EMU_EXIT when none is.
            ' A bad file, a cancelled dialog or an exception keeps the earlier image.
            ' is_file_modified is cleared on every path, so a declined save is not asked again.
            If OpenFileDialog.ShowDialog() = Windows.Forms.DialogResult.OK Then
                'ファイルチェックサムの確認
                If Converter.CheckRaw(OpenFileDialog.FileName) = True Then
                    'ファイルは正しい
                    MainForm.AddLog(OpenFileDialog.FileName + " is selected")
                    ' Remembers where the file came from for the next open and blank-image
                    ' dialogs.
                    MainForm.emuFolder = IO.Path.GetDirectoryName(OpenFileDialog.FileName)
                    MainForm.emuFilename = IO.Path.GetFileName(OpenFileDialog.FileName)
                    TextBox1.Text = OpenFileDialog.FileName
                    emu_data.filename = OpenFileDialog.FileName
                    ' The whole file is read into memory. Writes from the target change only this
                    ' copy until a save writes it back.
                    emu_data.data = File.ReadAllBytes(emu_data.filename)
                    emu_data.pointer = 0
                    Me.Refresh()
                    is_file_opened = True
                    is_file_modified = False
                    Return FILE_OPEN
                Else
                    'ファイルは不正だがイメージはそのまま
                    MainForm.AddLog("File is incorrect")
                    MessageBox.Show(OpenFileDialog.FileName + "はファイル形式が異なります", "キャンセル", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    If IsNothing(emu_data.filename) = True Then
                        is_file_opened = False
                        is_file_modified = False
                        Return EMU_EXIT   'Commandが未定
                    Else
                        is_file_opened = True
                        is_file_modified = False
                        Return FILE_OPEN
                    End If
                End If
            Else
                If IsNothing(emu_data.filename) = True Then
                    is_file_opened = False
                    is_file_modified = False
                    Return EMU_EXIT 'Commandが未定
                Else
                    is_file_opened = True
                    is_file_modified = False
                    Return FILE_OPEN
                End If
            End If
        Catch
            If IsNothing(emu_data.filename) = True Then
                is_file_opened = False
                is_file_modified = False
                Return EMU_EXIT 'Commandが未定
            Else
                is_file_opened = True
                is_file_modified = False
                Return FILE_OPEN
            End If
        End Try
    End Function


    '----ボタンの動作定義

    ''' <summary>
    ''' ファイルを選択する
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub open_file_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles open_file.Click
        ' The result is stored in the first byte of the shared command buffer but is not sent from
        ' here.
        MainForm.Send_Command(0) = SelectFile()
    End Sub


    ''' <summary>
    ''' ディスクの交換
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub change_disk_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles change_disk.Click
        ' Only the one command byte is sent; the image in emu_data is not changed here.
        MainForm.AddLog("Disk Change")
        'ひとまずディスク交換のコマンドを送る
        MainForm.Send_Command(0) = DISK_CHANGE
        MainForm.Send_Data_Bytes(MainForm.Send_Command)
        If D2XX_Unit_NET.FT_Status <> D2XX_Unit_NET.FT_OK Then
            'USB通信不良
            MainForm.AddLog("SendCommandError occured")
            CommonError("コマンドを送信できません")
            Exit Sub
        End If
        'ターゲットからはWait
    End Sub

    ''' <summary>
    ''' ユーザがCloseボタンを押したときの強制終了
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub close_emu_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles close_emu.Click
        '終了した旨を伝える
        Me.Close()
    End Sub
    'エラー動作
    Private Sub CommonError(ByVal messagestring As String)
        ' Shows the message, then disables the open, disk-change, blank-image and set/eject
        ' buttons and leaves close_emu focused, so after an error the user can only end the
        ' session.
        MessageBox.Show(messagestring, "エラー", MessageBoxButtons.OK, MessageBoxIcon.Error)
        open_file.Enabled = False
        change_disk.Enabled = False
        MakeBlank.Enabled = False
        close_emu.Enabled = True
        set_eject.Enabled = False
        close_emu.Focus()
        Exit Sub
    End Sub

    ''' <summary>
    ''' セットボタンとエジェクトボタン
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub set_eject_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles set_eject.Click
        ' The button text holds the state. Set sends SET_DISK and flips the text to Eject, and
        ' Eject sends EJECT_DISK and flips it back. The text changes only after a successful send,
        ' so a failed send leaves the state as it was.
        If set_eject.Text = "Set" Then
            'ファイルがセットされていないとき
            If IsNothing(emu_data.filename) Then
                MessageBox.Show("ファイルが選択されていません", "注意", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                save_file.Enabled = False
                Exit Sub
            End If
            ' Saving is allowed from the first successful check here on; Eject does not disable it
            ' again.
            save_file.Enabled = True
            MainForm.AddLog("Set Disk")
            'Setならフレーム送信中にドライブコマンドを送って
            MainForm.Send_Command(0) = SET_DISK
            MainForm.Send_Data_Bytes(MainForm.Send_Command)
            If D2XX_Unit_NET.FT_Status <> D2XX_Unit_NET.FT_OK Then
                'USB通信不良
                MainForm.AddLog("SendCommandError occured")
                CommonError("コマンドを送信できません")
                Exit Sub
            End If
            set_eject.Text = "Eject"
            ' Disk change is allowed only while a disk is set.
            change_disk.Enabled = True
            'ターゲットプログラムからはWaitが到着している
        ElseIf set_eject.Text = "Eject" Then
            'EjectならDiskEjectコマンドを送る
            MainForm.AddLog("Eject Disk")
            MainForm.Send_Command(0) = EJECT_DISK
            MainForm.Send_Data_Bytes(MainForm.Send_Command)
            If D2XX_Unit_NET.FT_Status <> D2XX_Unit_NET.FT_OK Then
                'USB通信不良
                MainForm.AddLog("SendCommandError occured")
                CommonError("コマンドを送信できません")
                Exit Sub
            End If
            set_eject.Text = "Set"
            change_disk.Enabled = False
            'ターゲットプログラムからはWaitが到着している
        End If
    End Sub
    '---ボタン定義終わり---



    ''' <summary>
    ''' ファイルを上書き保存する
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub save_file_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles save_file.Click
        ' Save is enabled only by set_eject_Click after its filename check, so an image path is
        ' held whenever this runs.
        Dim dlgans As New DialogResult
        dlgans = MessageBox.Show("ファイルを上書き保存しますか？", "質問", MessageBoxButtons.YesNo, MessageBoxIcon.Exclamation, MessageBoxDefaultButton.Button1)
        If dlgans = Windows.Forms.DialogResult.Yes Then
            'ファイルの書き込み
            File.WriteAllBytes(emu_data.filename, emu_data.data)
            MainForm.AddLog("Overwrite Disk Image")
            is_file_modified = False
        Else
            'Noの場合はスルー
            Exit Sub
        End If
    End Sub

    ''' <summary>
    ''' Blankの空ファイルを作成する
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub MakeBlank_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MakeBlank.Click
        ' Creates a blank raw image file sized for one disk turn. It only writes the file and does
        ' not load it into emu_data.
        MainForm.AddLog("Make New Blank Disk image")
        SaveFileDialog.FileName = "BlankDisk.raw"
        If String.IsNullOrEmpty(MainForm.emuFolder) Then
            SaveFileDialog.InitialDirectory = _
                Environment.GetFolderPath(Environment.SpecialFolder.Personal)
        Else
            SaveFileDialog.InitialDirectory = MainForm.emuFolder
        End If
        SaveFileDialog.Filter = _
            "rawファイル(*.raw)|*.raw|すべてのファイル(*.*)|*.*"
        SaveFileDialog.FilterIndex = 1

        SaveFileDialog.Title = "保存先のファイルを選択してください"

        SaveFileDialog.RestoreDirectory = True

        SaveFileDialog.OverwritePrompt = True

        SaveFileDialog.CheckPathExists = True
        Try
            If SaveFileDialog.ShowDialog() = Windows.Forms.DialogResult.OK Then
                MainForm.AddLog("Make New Blank Disk to " + SaveFileDialog.FileName)
                MainForm.emuFolder = IO.Path.GetDirectoryName(SaveFileDialog.FileName)
                Me.Refresh()
                Dim data() As Byte
                Dim tdr As Byte
                Dim per As Double
                ' FDS uses the FDS time and frame count; every other value uses the MZ ones.
                If MainForm.Target = MainForm.FDS Then
                    'FDSの場合
                    per = FDS_DiskTime
                    tdr = FDS_1F_Count
                Else
                    'その他
                    per = MZ_DiskTime
                    tdr = MZ_1F_Count
                End If
                ' The length is the turn time times 10^9, integer-divided by the frame count times
                ' 400, plus nine bytes. MZ: 5.8e9 \ 10400 = 557692, upper bound 557700, 557701
                ' bytes. FDS: 6e9 \ 10800 = 555555, upper bound 555563, 555564 bytes.
                ReDim data((CLng(per * 1000000000) \ (tdr * 400)) + 8)
                ' Bytes 4 through length-5 get the frame count minus one (25 for MZ, 26 for FDS).
                ' The first four bytes and the three before the last stay zero.
                For i As Integer = 4 To data.Length - 1 - 4
                    data(i) = tdr - 1
                Next
                ' The last four bytes become 00 00 00 FF, the same end mark that WriteFileNew
                ' looks for in received data and that bounds its fallback copy.
                data(data.Length - 1) = &HFF
                'ファイルの書き込み
                File.WriteAllBytes(SaveFileDialog.FileName, data)
            Else
                MainForm.AddLog("Canceled ")
                Exit Sub
            End If
        Catch ex As Exception
            MainForm.AddLog("Cannot make Blank Disk image : " + ex.Message)
            MessageBox.Show("ファイルを作成できません" & ControlChars.CrLf & ex.Message, "エラー", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Exit Sub
        End Try

    End Sub


    ''' <summary>
    ''' キューの強制受信(2byte)
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub CheckRxBuffer()

        '通信ポートのコマンドを常にモニタリング RX Queue Status
        D2XX_Unit_NET.FT_Status = D2XX_Unit_NET.FT_GetQueueStatus(D2XX_Unit_NET.FT_Handle, D2XX_Unit_NET.FT_RxQ_Bytes)
        ' Reads how many bytes the device holds and, if there are any, reads that many and appends
        ' them to RxBuffer. It does not wait for more, so a caller that needs a whole message
        ' loops on it, as WaitRxBuffer does.
        If D2XX_Unit_NET.FT_Status <> D2XX_Unit_NET.FT_OK Then
            'USB通信不良
            MainForm.AddLog("Send Data Error")
            CommonError("データを送信できません")
            Exit Sub
        End If
        If Not D2XX_Unit_NET.FT_RxQ_Bytes = 0 Then
            'RxEmuバッファのデータ数RX_Status.RxByteデータを取り出す
            Dim RxTemp(0 To D2XX_Unit_NET.FT_RxQ_Bytes - 1) As Byte
            MainForm.Receive_Data_Bytes(RxTemp)
            If D2XX_Unit_NET.FT_Status <> D2XX_Unit_NET.FT_OK Then
                'USB通信不良
                MainForm.AddLog("Cannot get data")
                CommonError("データがありません")
                Exit Sub
            End If
            ' Appends in arrival order, so Dequeue and WriteFileNew see the oldest bytes first.
            RxBuffer.AddRange(RxTemp)
            RxTemp = Nothing
        End If
    End Sub

    ''' <summary>
    ''' disk書込み用アルゴリズム
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub WriteFileNew()
        '発生するデータの量に応じてイメージデータを書き換える
        'disk内のデータポインタを0にする
        CheckRxBuffer()
        ' The WD_EXIST byte has already been taken by EmulationLoop. What follows it in RxBuffer
        ' is a four-byte offset, the data, and an end mark.
        emu_data.pointer = 0
        emu_data.pointer += 4       '先頭をあける
        'データの位置ポインタか、0終端が来るまでFT_Q_Byte分のデータをemulator上に書き込む
        '書き込み完了次第emu_data.pointer位置にcopyする
        Dim insert_point As Integer
        Dim startpointer As UInt32
        ' The first four buffered bytes are the write offset, read in the machine's byte order and
        ' counted from just past the four-byte head. They may come in a later transfer.
        If Not WaitRxBuffer(4) Then Exit Sub
        ' Example: offset bytes 10 00 00 00 give 16, so the data lands at image index 20.
        ' List.ToArray copies the whole buffer on each call.
        startpointer = BitConverter.ToInt32(RxBuffer.ToArray(), 0)
        RxBuffer.RemoveRange(0, 4)
        emu_data.pointer += startpointer
        MainForm.AddLog("Start pointer : " + Hex(emu_data.pointer))
        ' A buffer with no zero byte cannot hold the end mark, so it goes straight to the fallback
        ' copy below.
        insert_point = RxBuffer.IndexOf(&H0)
        If Not insert_point = -1 Then
            ' The end mark is the four bytes 00 00 00 FF. Only a zero byte can start it, so the
            ' search steps from one zero to the next, waiting for the three bytes after it.
            Do Until WaitRxBuffer(insert_point + 4) AndAlso BitConverter.ToInt32(RxBuffer.ToArray(), insert_point) = &HFF000000
                ' Example: for AA 00 BB followed by 00 00 00 FF, the zero at index 1 reads 00 BB
                ' 00 00 and fails. The next zero at index 3 matches, so insert_point is 3.
                insert_point = RxBuffer.IndexOf(&H0, insert_point + 1)
                If insert_point = -1 Then
                    Exit Do
                End If
            Loop
            If Not insert_point = -1 Then
                '最後をフレームにコピー
                MainForm.AddLog("Received bytes : " & insert_point)
                ' Because the offset was already removed from the front of RxBuffer, insert_point
                ' equals the number of data bytes, 3 in the example above.
                System.Buffer.BlockCopy(RxBuffer.ToArray, 0, emu_data.data, emu_data.pointer, insert_point)
                is_file_modified = True
                '最後を削除
                RxBuffer.RemoveRange(0, insert_point + 4)
                Exit Sub
            End If
        End If
        ' Without an end mark, the buffered bytes are copied at the offset, up to the image's own
        ' end mark, and the buffer is cleared afterwards.
        If emu_data.pointer + RxBuffer.Count > emu_data.data.Length - 4 Then
            ' The copy is clipped so the image's last four bytes, its end mark, are never
            ' overwritten. Example: 557701-byte image, pointer 557600, 200 buffered bytes: 557800
            ' > 557697, so 97 bytes are copied.
            System.Buffer.BlockCopy(RxBuffer.ToArray, 0, emu_data.data, emu_data.pointer, emu_data.data.Length - emu_data.pointer - 4)
        Else
            '最後をフレームにコピー
            System.Buffer.BlockCopy(RxBuffer.ToArray, 0, emu_data.data, emu_data.pointer, RxBuffer.Count)
        End If

        ' Every buffered byte is dropped here, including any past the clipped length.
        RxBuffer.Clear()
    End Sub

    ''' <summary>
    ''' Reads from the device until RxBuffer holds count bytes, as one message may come in more
    ''' than one transfer. False when the device fails first.
    ''' </summary>
    Private Function WaitRxBuffer(ByVal count As Integer) As Boolean
        ' Each pass appends whatever the device already holds. The loop stops early once a device
        ' call fails, because FT_Status is then no longer FT_OK.
        Do While RxBuffer.Count < count And D2XX_Unit_NET.FT_Status = D2XX_Unit_NET.FT_OK
            CheckRxBuffer()
        Loop
        ' Checks the count again, so a stop caused by a device failure returns False.
        Return RxBuffer.Count >= count
    End Function

    ''' <summary>
    ''' 指定したQueueの一番古いデータを取得する。
    ''' </summary>
    ''' <param name="Buffer">List</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function Dequeue(ByRef Buffer As List(Of Byte)) As Byte
        ' An empty buffer yields Nothing, which for Byte is 0, a value that no command constant
        ' uses. EmulationLoop calls this only when RxBuffer is not empty.
        If Buffer.Count = 0 Then
            Return Nothing
        Else
            'QueueからDequeueする
            Dim Temp As Byte = Buffer(0)
            Buffer.RemoveAt(0)
            Return Temp
        End If
    End Function

End Class
