' Drives a USB controller board through an FTDI FT232H. Init finds the device described as
' FDS_CTRL, opens it and checks its firmware version; after that the buttons can read a disk into
' a .raw file, write a .raw file back, format, run emulation or reflash the controller from an
' Intel HEX file. Every data exchange goes through Send_Data_Bytes and Receive_Data_Bytes, which
' leave the driver result in the shared FT_Status and set the shared Timeout flag on a short
' transfer, so callers clear Timeout first and check both afterwards. Read, write and format all
' reset the controller, send a mode byte, read a status byte, send the Target byte and then a 0 to
' go on or a 1 to cancel. Button state lives in the *_Enabled flags and Focused_Button, reaches
' the controls only through Button_Config, and CommLostError is the common error exit.
Imports System.IO
Imports System.Threading
Imports System.Windows.Forms.DialogResult
Imports System.Runtime.InteropServices

Public Class MainForm

    ''' <summary>
    ''' Names the button that Button_Config gives focus to; Focused_Button holds one of these values
    ''' as an Integer.
    ''' </summary>
    Public Enum Button
        Init
        Reset
        RD
        WD
        UpFW
        Convert
        Format
        Emulation
    End Enum
    ''' <summary>
    ''' The numeric values matter: ReceiveCommand returns them as bytes and the controller's status
    ''' byte is compared with OK, so the order must not change.
    ''' </summary>
    Public Enum Result As Byte
        OK
        StatusError
        Reject
        Timeout
    End Enum

    ''' <summary>
    ''' One-byte buffers shared by every exchange: Send_Command carries the mode, target, go-ahead
    ''' and firmware command bytes, and Receive_Command the controller's status byte. The
    ''' single-byte reads and writes depend on their length of one.
    ''' </summary>
    Public Shared Send_Command(0) As Byte
    Public Shared Receive_Command(0) As Byte
    ''' <summary>
    ''' Set by Send_Data_Bytes or Receive_Data_Bytes when fewer bytes moved than were asked for, and
    ''' never cleared by them; callers reset it to False before an exchange they want to judge.
    ''' </summary>
    Public Shared Timeout As Boolean = False
    ''' <summary>
    ''' Once True it keeps the Init button disabled in Button_Config; it is set after a successful
    ''' version exchange and cleared nowhere in this form.
    ''' </summary>
    Private DeviceInit As Boolean = False
    Private Reset_AVR_Status As Boolean = False
    Private Set_AsyncFIFO_Status As Boolean = False
    Public Command_Status As Boolean
    ''' <summary>
    ''' Holds the last ReceiveCommand value so ReceiveError can report the matching message.
    ''' </summary>
    Public CommandResult As Byte
    ''' <summary>
    ''' Count of bytes the last Receive_Data_Bytes actually got; the disk read writes exactly this
    ''' many bytes per block, so a short final block is kept.
    ''' </summary>
    Public Shared BytesReceived As Integer
    Public Shared SendBuffer() As Byte
    Public Shared ReceiveBuffer() As Byte
    ''' <summary>
    ''' Wanted enabled state of each button, copied to the controls by Button_Config. The starting
    ''' values leave only Init and Convert usable before a device is opened.
    ''' </summary>
    Private Init_Enabled As Boolean = True
    Private Reset_Enabled As Boolean = False
    Private RD_Enabled As Boolean = False
    Private WD_Enabled As Boolean = False
    Private Format_Enabled As Boolean = False
    Private UpFW_Enabled As Boolean = False
    Private Emulation_Enabled As Boolean = False
    Private Convert_Enabled As Boolean = True
    Private Focused_Button As Integer = Button.Init

    Private OpenFileDialog As New OpenFileDialog()
    Private SaveFileDialog As New SaveFileDialog()

    ''' <summary>
    ''' First byte sent to choose an operation; the controller answers it with one status byte.
    ''' </summary>
    Public Const READ_MODE As Integer = &H1
    Public Const WRITE_MODE As Integer = &H2
    Public Const FORMAT_MODE As Integer = &H3
    Public Const EMULATION_MODE As Integer = &H4
    Public Const PRESERVATION_READ_MODE As Integer = &H5
    Public Const PRESERVATION_WRITE_MODE As Integer = &H6
    Public Const FW_VERSION_CHECK As Integer = &H7
    Public Const FT232HTEST As Integer = &H8

    ''' <summary>
    ''' Target byte sent right after the mode byte in read, write and format, and also passed to the
    ''' data converter.
    ''' </summary>
    Public Const FDS As Byte = &H0
    Public Const MZ As Byte = &H1

    Public Shared Target As Byte = FDS
    ''' <summary>
    ''' One log window shared by all forms through AddLog; it exists as soon as the class does and
    ''' is shown in Load.
    ''' </summary>
    Public Shared logform As New LogForm()
    ''' <summary>
    ''' Version the controller must report before the disk operations are unlocked; compared as a
    ''' Decimal with the parsed reply.
    ''' </summary>
    Public Const FirmwareVer As Decimal = 1.01D

    ''' <summary>
    ''' Last version read from the controller; it is 0 after a failed read and is cleared once the
    ''' flash is erased.
    ''' </summary>
    Public firmware_ver As Decimal
    Private Converter As New DataConvert()

    Public Shared dumpFolder As String
    Public Shared emuFolder As String
    Public Shared dumpFilename As String
    Public Shared emuFilename As String
    ''' <summary>
    ''' Win32 INI access used for qdc.ini; the A aliases pass the strings as ANSI.
    ''' </summary>
    Declare Function GetPrivateProfileString Lib _
        "kernel32" Alias "GetPrivateProfileStringA" ( _
            <MarshalAs(UnmanagedType.LPStr)> ByVal lpAppName As String, _
            <MarshalAs(UnmanagedType.LPStr)> ByVal lpKeyName As String, _
            <MarshalAs(UnmanagedType.LPStr)> ByVal lpDefault As String, _
            <MarshalAs(UnmanagedType.LPStr)> ByVal lpReturnedString As System.Text.StringBuilder, _
            ByVal nSize As UInteger, _
            <MarshalAs(UnmanagedType.LPStr)> ByVal inifilename As String) As UInteger

    Declare Function WritePrivateProfileString Lib _
        "kernel32" Alias "WritePrivateProfileStringA" ( _
            ByVal lpApplicationName As String, _
            ByVal lpKeyName As String, _
            ByVal lpString As String, _
            ByVal lpFileName As String) As UInteger

    ''' <summary>
    ''' Loads the saved folders and emulation file name from qdc.ini. If the file is missing, it
    ''' falls back to My Documents and default.raw. A missing key inside an existing file falls back
    ''' the same way through the lpDefault argument. dumpFilename is not stored in the file, so it
    ''' always starts as default.raw.
    ''' </summary>
    Private Sub MainForm_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim filename As String = System.IO.Directory.GetCurrentDirectory & "\qdc.ini"
        If System.IO.File.Exists(filename) Then
            ' The 256-character buffer is reused for every key; each GetPrivateProfileString call
            ' overwrites it and truncates longer values to fit.
            Dim text As New System.Text.StringBuilder(256)
            Dim dirFolder As String = System.Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments)
            GetPrivateProfileString("qdc", "dumpFolder", dirFolder, text, text.Capacity, filename)
            dumpFolder = text.ToString

            GetPrivateProfileString("qdc", "emuFolder", dirFolder, text, text.Capacity, filename)
            emuFolder = text.ToString

            GetPrivateProfileString("qdc", "emuFilename", "default.raw", text, text.Capacity, filename)
            emuFilename = text.ToString
            dumpFilename = "default.raw"

        Else
            dumpFolder = System.Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments)
            emuFolder = System.Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments)
            emuFilename = "default.raw"
            dumpFilename = "default.raw"
        End If
        ' Applies the initial flags and focus before the log window appears.
        Button_Config()
        logform.Owner = Me
        logform.Show()
        AddLog("Staring QDC")
    End Sub
    ''' <summary>
    ''' Closes the FT232H if it is open and writes the three remembered settings back to qdc.ini,
    ''' which WritePrivateProfileString creates when it does not exist. It then closes the owned log
    ''' window.
    ''' </summary>
    Private Sub MainForm_Closing(ByVal Sender As Object, ByVal e As System.EventArgs) Handles Me.FormClosing

        Dim filename As String = System.IO.Directory.GetCurrentDirectory & "\qdc.ini"
        ' The handle is closed whenever Init opened it.
        If FT_Handle <> IntPtr.Zero Then
            FT_Status = FT_Close(FT_Handle)
            If FT_Status = FT_OK Then
                AddLog("Closed FT232H")
            End If
        End If
        WritePrivateProfileString("qdc", "dumpFolder", dumpFolder, filename)
        WritePrivateProfileString("qdc", "emuFolder", emuFolder, filename)
        WritePrivateProfileString("qdc", "emuFilename", emuFilename, filename)
        AddLog("Bye")
        Sleep(1000)
        ' logform here is a new loop variable that hides the shared field; the log form is among
        ' OwnedForms because Load made this form its owner.
        For Each logform As Form In OwnedForms
            logform.Close()
        Next
    End Sub

    ''' <summary>
    ''' Finds the FT232H described as FDS_CTRL, opens it, switches it to asynchronous FIFO, asks for
    ''' the target and compares the firmware version. Each failure goes through CommLostError and
    ''' returns, leaving Init enabled for another try. A version mismatch leaves only firmware
    ''' update, Convert and Reset usable.
    ''' </summary>
    Private Sub Init_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Init.Click

        Focused_Button = Button.Init
        All_Button_Disable()
        AddLog("Start Initialization FT232H")
        Try
            ' A missing FTDI driver surfaces as an exception from this first driver call rather
            ' than as a status, so it is caught and reported on its own.
            FT_Status = FT_GetNumberOfDevices(FT_Device_Count, vbNullChar, &H80000000)
        Catch e2 As Exception
            CommLostError("FTDIのドライバーがインストールされていません" & vbNewLine & e2.Message)
            Return
        End Try
        If FT_Status <> FT_OK Then
            AddLog("Can't Get Number of Devices")
            CommLostError("Devicesの数が所得できません")
            Return
        End If
        If FT_Device_Count = 0 Then
            AddLog("No FTDI Devices Found")
            CommLostError("FTDIのデバイスが見つかりません")
            Return
        End If
        AddLog("Found" & FT_Device_Count & "FTDI devices.")
        Dim FT232H_Position As Integer = 0
        Dim device_found As Boolean = False
        ' Uses the first device whose description is exactly "FDS_CTRL". FT232H_Position stays at
        ' its index for FT_OpenByIndex.
        Do While FT232H_Position < FT_Device_Count And Not device_found
            ' The driver fills these 64-character buffers with NUL-terminated strings; the
            ' Left/InStr lines below cut each one at its first NUL.
            Dim FTDI_DeviceDescription As String = Space(64)
            Dim FTDI_DeviceSerialNumber As String = Space(64)
            FT_Status = FT_GetDeviceString(FT232H_Position, FTDI_DeviceDescription, &H40000002)
            If FT_Status <> FT_OK Then
                AddLog("Can't Get DeviceString")
                CommLostError("DeviceStringが所得できません")
                Return
            End If
            FT_Status = FT_GetDeviceString(FT232H_Position, FTDI_DeviceSerialNumber, &H40000001)
            If FT_Status <> FT_OK Then
                AddLog("Can't Get DeviceSerialNumber")
                CommLostError("DeviceSerialNumberが所得できません")
                Return
            End If
            Dim FTDeviceDescription As String = Microsoft.VisualBasic.Left(FTDI_DeviceDescription, InStr(1, FTDI_DeviceDescription, Chr(0)) - 1)
            Dim FTSerialNumber As String = Microsoft.VisualBasic.Left(FTDI_DeviceSerialNumber, InStr(1, FTDI_DeviceSerialNumber, Chr(0)) - 1)
            If FTDeviceDescription = "FDS_CTRL" Then
                FT_Serial_Number = FTSerialNumber
                FT_Description = FTDeviceDescription
                AddLog("Device Description is " & FT_Description)
                AddLog("Device Serial Number is " & FT_Serial_Number)
                device_found = True
            Else
                FT232H_Position += 1
            End If
        Loop
        If device_found = False Then
            AddLog("No QDC Devices Found")
            CommLostError("QDCのデバイスが見つかりません")
            Return
        End If

        ' A handle left open by an Init that failed is closed before the device is opened again.
        If FT_Handle <> IntPtr.Zero Then FT_Close(FT_Handle)
        ' Opening by index relies on FT232H_Position still holding the index matched in the loop.
        FT_Status = FT_OpenByIndex(FT232H_Position, FT_Handle)
        If FT_Status <> FT_OK Then
            AddLog("OpenByIndex Failed")
            CommLostError("OpenByIndexでデバイスを開けません")
            Return
        End If
        Set_AsyncFIFO()
        If Set_AsyncFIFO_Status = False Then
            AddLog("Cannot Set AsycFIFO mode")
            CommLostError("AsyncrousFIFOモードに設定できません")
            Return
        End If
        AddLog("Initialized FT232H")

        AddLog("Select Target Device")
        Dim TargetForm As TargetSelectForm = New TargetSelectForm()
        ' Target is a shared field read after the dialog closes; a value other than FDS or MZ logs
        ' no target line.
        TargetForm.ShowDialog(Me)
        TargetForm.Dispose()
        If Target = FDS Then
            AddLog("Target Device is selected to FDS")
        ElseIf Target = MZ Then
            AddLog("Target Device is selected to MZ")
        End If
        ' A failed exchange makes FirmwareVersionCheck return 0, which also fails this comparison,
        ' so the firmware message follows the communication error.
        firmware_ver = FirmwareVersionCheck()
        If firmware_ver <> FirmwareVer Then
            MessageBox.Show("ファームウェアが異常です", "エラー", MessageBoxButtons.OK, MessageBoxIcon.Error)
            AddLog("ERROR : Firmware is not correct.")
            AddLog("You must update the firmware first.")
            Init_Enabled = False
            UpFW_Enabled = True
            Convert_Enabled = True
            RD_Enabled = False
            WD_Enabled = False
            Format_Enabled = False
            Emulation_Enabled = False
            Reset_Enabled = True
            Focused_Button = Button.Convert
            Button_Config()
            Return
        End If
        DeviceInit = True
        AddLog("Device is Ready")
        Focused_Button = Button.RD
        All_Button_Enable()
        Me.Refresh()

        Sleep(30)
    End Sub

    ''' <summary>
    ''' Sends FW_VERSION_CHECK and expects, in this order, a status byte, four ASCII version
    ''' characters and a second status byte. Any failure is reported through CommLostError or
    ''' ReceiveError and returns Nothing, which is 0 for a Decimal.
    ''' </summary>
    Private Function FirmwareVersionCheck() As Decimal
        Timeout = False
        Send_Command(0) = FW_VERSION_CHECK
        Send_Data_Bytes(Send_Command)
        If FT_Status <> FT_OK Then
            AddLog("SendCommandError occured")
            CommLostError("コマンドを送信できません")
            Return Nothing
        End If

        CommandResult = ReceiveCommand()
        If CommandResult <> Result.OK Then
            ReceiveError(CommandResult)
            Return Nothing
        End If
        Timeout = False
        ' Exactly four bytes are read; a shorter reply sets Timeout and is rejected below.
        ReceiveBuffer = New Byte(3) {}

        Receive_Data_Bytes(ReceiveBuffer)
        If FT_Status <> FT_OK Then
            AddLog("ReceiveDataError occured")
            CommLostError("データを受信できません")
            Return Nothing
        End If
        If Timeout Then
            AddLog("Timeout occured")
            CommLostError("タイムアウトしました")
            Return Nothing
        End If
        CommandResult = ReceiveCommand()
        If CommandResult <> Result.OK Then
            ReceiveError(CommandResult)
            Return Nothing
        End If
        ' DeviceInit is set even when the version then turns out wrong, so Init also stays
        ' disabled after a mismatch.
        DeviceInit = True
        AddLog("QDC firmware version : " & System.Text.Encoding.ASCII.GetString(ReceiveBuffer))
        ' The controller returns four ASCII characters, for example "1.01", which parse as 1.01D in
        ' any culture. Characters that are no number give 0, like a failed exchange.
        Dim version As Decimal
        Decimal.TryParse(System.Text.Encoding.ASCII.GetString(ReceiveBuffer), Globalization.NumberStyles.Number, Globalization.CultureInfo.InvariantCulture, version)
        Return version
    End Function

    ''' <summary>
    ''' Reads a disk into a file. It resets the controller, sends READ_MODE and the Target byte,
    ''' asks for the destination file, and tells the controller 0 to continue or 1 to cancel. After
    ''' a status byte the data arrives as a stream, written to the file until a read comes back
    ''' short.
    ''' </summary>
    Private Sub RD_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles RD.Click
        Focused_Button = Button.RD
        All_Button_Disable()
        Reset_AVR()
        Timeout = False
        AddLog("ReadMode selected")
        Send_Command(0) = READ_MODE
        Send_Data_Bytes(Send_Command)
        If FT_Status <> FT_OK Then
            AddLog("SendCommandError occured")
            CommLostError("コマンドを送信できません")
            Return
        End If
        CommandResult = ReceiveCommand()
        If CommandResult <> Result.OK Then
            ReceiveError(CommandResult)
            Return
        End If

        'ターゲットを送信
        Send_Command(0) = Target
        Send_Data_Bytes(Send_Command)
        If FT_Status <> FT_OK Then
            AddLog("SendCommandError occured")
            CommLostError("コマンドを送信できません")
            Return
        End If

        ' Only the folder of the chosen file is remembered afterwards; dumpFilename is not
        ' updated, so the dialog always offers the same name.
        SaveFileDialog.FileName = dumpFilename
        If String.IsNullOrEmpty(dumpFolder) Then
            SaveFileDialog.InitialDirectory = System.Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments)
        Else
            SaveFileDialog.InitialDirectory = dumpFolder
        End If
        SaveFileDialog.Filter = "rawファイル(*.raw)|*.raw|すべてのファイル(*.*)|*.*"
        SaveFileDialog.FilterIndex = 1
        SaveFileDialog.Title = "保存先のファイルを選択してください"
        SaveFileDialog.RestoreDirectory = True
        SaveFileDialog.OverwritePrompt = True
        SaveFileDialog.CheckPathExists = True

        ' Any exception from the dialog counts as a cancel, so the controller still gets its
        ' answer byte after the Target byte.
        Try
            If SaveFileDialog.ShowDialog() = DialogResult.OK Then
                AddLog("Dumping Data to " & SaveFileDialog.FileName)
                dumpFolder = Path.GetDirectoryName(SaveFileDialog.FileName)
                Me.Refresh()
                Send_Command(0) = 0
            Else
                Send_Command(0) = 1
            End If
        Catch
            Send_Command(0) = 1
        End Try
        Send_Data_Bytes(Send_Command)
        If FT_Status <> FT_OK Then
            AddLog("SendCommandError occured")
            CommLostError("コマンドを送信できません")
            Return
        End If
        If Send_Command(0) = 1 Then
            AddLog("Canceled ReadMode")
            MessageBox.Show("キャンセルされました", "キャンセル", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Focused_Button = Button.RD
            All_Button_Enable()
            Return
        End If
        ' There is no retry limit. The one-byte read repeats while it times out, until the status
        ' or a driver error comes, and it blocks the UI thread for as long as the controller takes.
        Do
            Timeout = False
            Receive_Data_Bytes(Receive_Command)
        Loop While FT_Status = FT_OK And Timeout
        If FT_Status <> FT_OK Or Receive_Command(0) <> Result.OK Then
            AddLog("CommandError occured")
            CommLostError("コマンドが拒否されました")
            Return
        End If

        AddLog("Start Reading Disk")

        ' File.Create replaces an existing file; the dialog has already asked before overwriting.
        Dim Fstream As FileStream = File.Create(SaveFileDialog.FileName)

        ' Timeout is cleared once, before the loop. The first read that returns fewer than 1024
        ' bytes sets it and ends the stream after its bytes are written. Example: 2500 bytes
        ' arrive as reads of 1024, 1024 and 452, and the short third read ends the loop. When the
        ' stream is an exact multiple of 1024, the last read waits out the 8000 ms read timeout
        ' and returns nothing.
        Timeout = False
        Do
            ReceiveBuffer = New Byte(1023) {}
            Receive_Data_Bytes(ReceiveBuffer)
            If FT_Status <> FT_OK Then
                ' A driver error also leaves the loop; the bytes written so far stay in the file,
                ' which is closed before the error is shown.
                Exit Do
            End If
            Fstream.Write(ReceiveBuffer, 0, BytesReceived)
        Loop Until Timeout
        Fstream.Close()

        If FT_Status <> FT_OK Then
            AddLog("ReadError occured")
            CommLostError("リードエラーが発生しました")
            Return
        End If

        All_Button_Enable()
        AddLog("Read Complete")
        Me.Refresh()

        Sleep(30)
    End Sub
    ''' <summary>
    ''' Opens the data conversion dialog. It needs no device, which is why Convert stays enabled
    ''' after errors and after a firmware mismatch.
    ''' </summary>
    Private Sub Convert_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ConverData.Click
        Dim ConvertForm As DataConvertForm = New DataConvertForm()
        ConvertForm.ShowDialog(Me)
    End Sub
    ''' <summary>
    ''' Reset_AVR already reports its own failures, so a failed reset shows a second message here.
    ''' Through CommLostError it also leaves only Init, Convert and Reset enabled.
    ''' </summary>
    Private Sub Reset_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Reset.Click
        Focused_Button = Button.Reset
        Reset_AVR()
        If Reset_AVR_Status = False Then
            CommLostError("AVRをリセットできません")

            Return
        End If
    End Sub

    ''' <summary>
    ''' Reflashes the controller from an Intel HEX file. The user holds the board switch while the
    ''' AVR is reset, and the board must then answer the bytes 0 and &amp;H53 with the seven
    ''' characters QDCBOOT. A first pass checks the file, &amp;H65 erases the flash, and a second
    ''' pass writes and verifies blocks of up to 128 bytes through WriteFirmBlock before &amp;H51
    ''' ends the session. Every failure or cancel jumps to endUpFW, which resets the AVR.
    ''' </summary>
    Private Sub UpFW_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles UpFW.Click
        Focused_Button = Button.UpFW
        All_Button_Disable()
        Timeout = False
        AddLog("Firmware update selected")
        Dim rtn As DialogResult = MessageBox.Show("ファームウェア更新が可能な状態に変更します" _
                          & vbNewLine & "基板上のスイッチを押しながら" _
                          & vbNewLine & "OKボタンを押してください", "注意", MessageBoxButtons.OKCancel, _
                          MessageBoxIcon.Exclamation)
        If rtn = DialogResult.OK Then
            Reset_AVR()
            Sleep(3000)
        Else
            AddLog("Canceled Firmware update")
            MessageBox.Show("キャンセルされました", "キャンセル", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Reset_AVR()
            GoTo endUpFW
        End If
        Send_Command(0) = 0

        Send_Data_Bytes(Send_Command)
        If FT_Status <> FT_OK Then
            AddLog("SendCommandError occured")
            CommLostError("コマンドを送信できません")
            GoTo endUpFW
        End If

        Send_Command(0) = &H53
        Send_Data_Bytes(Send_Command)

        If FT_Status <> FT_OK Then
            AddLog("SendCommandError occured")
            CommLostError("コマンドを送信できません")
            GoTo endUpFW
        End If

        ' Seven bytes are read to hold the QDCBOOT reply; a shorter answer sets Timeout.
        ReceiveBuffer = New Byte(6) {}

        Receive_Data_Bytes(ReceiveBuffer)
        If FT_Status <> FT_OK Then
            AddLog("ReceiveCommandError occured")
            CommLostError("コマンドを受信できません")
            GoTo endUpFW
        End If
        If Timeout Then
            AddLog("Timeout occured")
            CommLostError("タイムアウトしました")
            GoTo endUpFW
        End If
        If System.Text.Encoding.ASCII.GetString(ReceiveBuffer) <> "QDCBOOT" Then
            AddLog("CommandError occured")
            CommLostError("コマンドが拒否されました")
            GoTo endUpFW
        End If


        AddLog("AVR is Ready to Firmware Update")

        OpenFileDialog.FileName = "qdcfw.hex"
        OpenFileDialog.InitialDirectory = System.Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments)

        OpenFileDialog.Filter = "hexファイル(*.hex)|*.hex|すべてのファイル(*.*)|*.*"
        OpenFileDialog.FilterIndex = 1
        OpenFileDialog.Title = "開くファイルを選択してください"
        OpenFileDialog.RestoreDirectory = True
        OpenFileDialog.CheckFileExists = True
        OpenFileDialog.CheckPathExists = True

        'ダイアログを表示する
        Try
            If OpenFileDialog.ShowDialog() = DialogResult.OK Then
                AddLog("Firmware data selected : " & OpenFileDialog.FileName)
            Else
                ' &H51 is the same byte that ends a successful update, so a cancel here sends it
                ' instead of going on.
                Send_Command(0) = &H51
            End If
        Catch
            Send_Command(0) = &H51
        End Try
        If Send_Command(0) = &H51 Then
            Send_Data_Bytes(Send_Command)
            If FT_Status <> FT_OK Then
                AddLog("SendCommandError occured")
                CommLostError("コマンドを送信できません")
                GoTo endUpFW
            End If
            AddLog("Firmware update Canceled")
            MessageBox.Show("キャンセルされました" & vbNewLine & "AVRをリセットします", "キャンセル", MessageBoxButtons.OK, MessageBoxIcon.Error)
            GoTo endUpFW
        End If
        Dim hexfile As System.Text.Encoding = System.Text.Encoding.GetEncoding("us-ascii")

        'ファイル全体を読み込み、配列にその行を格納する
        Dim txts As String() = File.ReadAllLines(OpenFileDialog.FileName, hexfile)

        ' First pass: it checks each record's checksum and adds up the data bytes in cmdsize.
        ' Lines not starting with a colon are skipped, and the pass stops at the end record, whose
        ' length is 0 and type 1.
        Dim cmdsize As Integer = 0
        Dim readsize As Byte
        Dim hexsum As Integer
        Dim hextype As Byte
        Dim X As Integer
        ' Only a data record with a good checksum sets chksum True, so a file with no data records
        ' before its end record is also rejected.
        Dim chksum As Boolean = False

        For Each txt In txts
            readsize = 0
            hextype = 0
            hexsum = 0
            X = 0
            If (txt.Substring(X, 1) = ":") Then
                X += 1
                readsize = Convert.ToByte(txt.Substring(X, 2), 16)
                ' hexsum is the running byte sum of the whole record: length, both address bytes,
                ' type, data and finally the checksum.
                hexsum += readsize
                X += 2
                hexsum += Convert.ToByte(txt.Substring(X, 2), 16)
                X += 2
                hexsum += Convert.ToByte(txt.Substring(X, 2), 16)
                X += 2
                hextype = Convert.ToByte(txt.Substring(X, 2), 16)
                X += 2
                If (readsize = 0 And hextype = 1) Then
                    Exit For
                Else
                    Dim hexdata(readsize - 1) As Byte
                    For j As Integer = 0 To readsize - 1
                        hexsum += Convert.ToByte(txt.Substring(X, 2), 16)
                        X += 2
                    Next
                    hexsum += Convert.ToByte(txt.Substring(X, 2), 16)
                    ' The record's own checksum byte is added last, so a correct record sums to a
                    ' multiple of 256. Example ":0300300002337A1E": 03+00+30+00+02+33+7A+1E =
                    ' 0x100, and 256 Mod 256 = 0. The first bad record ends the scan.
                    If hexsum Mod 256 = 0 Then
                        chksum = True
                    Else
                        chksum = False
                        Exit For
                    End If
                    cmdsize += readsize
                End If
            End If
        Next
        ' Integer division makes cmdsize a fifth of the data byte total. In the write pass, &H44
        ' is sent whenever the bytes written since the last &H44 exceed it. Example: 10000 data
        ' bytes give 2000, so with full 128-byte blocks &H44 follows every sixteenth block, when
        ' the count reaches 2048.
        cmdsize \= 5

        If chksum = False Then
            AddLog("Firmware Checksum Error")
            MessageBox.Show("ファームウェアファイルが異常です" & vbNewLine & "AVRをリセットします", "エラー", MessageBoxButtons.OK, MessageBoxIcon.Error)
            GoTo endUpFW
        End If
        AddLog("Firmware Checksum OK")

        AddLog("Erase AVR FLASH Memory")
        Send_Command(0) = &H65
        Send_Data_Bytes(Send_Command)
        If FT_Status <> FT_OK Then
            AddLog("SendCommandError occured")
            MessageBox.Show("コマンドを送信できません" & vbNewLine & "AVRをリセットします", "エラー", MessageBoxButtons.OK, MessageBoxIcon.Error)
            GoTo endUpFW
        End If

        ' From here the flash holds no firmware until the update completes.
        firmware_ver = Nothing
        ' The erase reply is read directly rather than through ReceiveCommand, and judged by
        ' driver status, then by its byte, then by Timeout.
        Receive_Data_Bytes(Receive_Command)
        If FT_Status <> FT_OK Then
            AddLog("ReceiveCommandError occured")
            MessageBox.Show("コマンドを受信できません" & vbNewLine & "AVRをリセットします", "エラー", MessageBoxButtons.OK, MessageBoxIcon.Error)
            GoTo endUpFW
        End If
        If Receive_Command(0) <> MainForm.Result.OK Then
            AddLog("Command rejected")
            MessageBox.Show("コマンドが拒否されました" & vbNewLine & "AVRをリセットします", "エラー", MessageBoxButtons.OK, MessageBoxIcon.Error)
            GoTo endUpFW
        End If
        If Timeout Then
            AddLog("Timeout occured")
            MessageBox.Show("タイムアウトしました" & vbNewLine & "AVRをリセットします", "エラー", MessageBoxButtons.OK, MessageBoxIcon.Error)
            GoTo endUpFW
        End If
        AddLog("Write and Verify Firmware")
        ' Second pass: data bytes are gathered in FlashData, at most 128 at a time, for one
        ' WriteFirmBlock call each. hex_ContinuousAddress is where the next byte must start to
        ' extend the current block, startAddress is the block's first address, and
        ' continuous_write is True while no block is open. Only each record's 16-bit address field
        ' is used, and every record except the end record is treated as data.
        Dim FlashData() As Byte = New Byte(127) {}
        Dim FlashDataPos As UShort = 0
        Dim result As Byte = &H0
        Dim chksum_cmdsize As Integer = 0
        Dim hexAddress As UShort = 0
        Dim startAddress As UShort = 0
        Dim hex_ContinuousAddress As UShort = 0
        Dim continuous_write As Boolean = True
        For Each txt In txts
            readsize = 0
            X = 0
            hextype = 0
            If (txt.Substring(X, 1) = ":") Then
                X += 1
                readsize = Convert.ToByte(txt.Substring(X, 2), 16)
                X += 2
                ' The address is the two hex bytes after the length, high byte first.
                hexAddress = Convert.ToByte(txt.Substring(X, 2), 16) * 256 + Convert.ToByte(txt.Substring(X + 2, 2), 16)
                X += 4
                hextype = Convert.ToByte(txt.Substring(X, 2), 16)
                X += 2
                If (readsize = 0 And hextype = 1) Then
                    Exit For
                Else
                    Dim hexdata(readsize - 1) As Byte
                    For j As Integer = 0 To readsize - 1
                        hexdata(j) = Convert.ToByte(txt.Substring(X, 2), 16)
                        X += 2
                    Next
                    ' A record that starts where the previous data ended is appended; if no block
                    ' is open, it opens one at its own address.
                    If hexAddress = hex_ContinuousAddress Then
                        ' A record that would pass 128 bytes is split: its first c bytes fill the
                        ' block, which is written at full size, and the rest goes on as a record
                        ' at hexAddress + c. Example: with 120 bytes in a block starting at &H0000
                        ' and a 16-byte record at &H0078, c is 8, the block &H0000 to &H007F is
                        ' written, and 8 bytes open the next block at &H0080.
                        If (FlashDataPos + readsize) > 128 Then
                            Dim c As Byte = 0
                            Do Until FlashDataPos >= 128
                                FlashData(FlashDataPos) = hexdata(c)
                                FlashDataPos += 1
                                c += 1
                            Loop
                            Dim nextdata(readsize - 1) As Byte
                            Array.Copy(hexdata, 0, nextdata, 0, readsize)
                            readsize = readsize - c
                            hexdata = New Byte(readsize - 1) {}
                            Array.Copy(nextdata, c, hexdata, 0, readsize)
                            result = WriteFirmBlock(startAddress, FlashData, FlashDataPos)
                            If result <> 0 Then
                                AddLog("Firmware Write Error occured")
                                MessageBox.Show("書き込み中にエラーが発生しました" & vbNewLine & "AVRをリセットします", "エラー", MessageBoxButtons.OK, MessageBoxIcon.Error)
                                GoTo endUpFW
                            End If
                            chksum_cmdsize += FlashDataPos
                            If chksum_cmdsize > cmdsize Then
                                Send_Command(0) = &H44
                                Send_Data_Bytes(Send_Command)
                                If FT_Status <> FT_OK Then
                                    AddLog("SendCommandError occured")
                                    MessageBox.Show("コマンドを送信できません" & vbNewLine & "AVRをリセットします", "エラー", MessageBoxButtons.OK, MessageBoxIcon.Error)
                                    GoTo endUpFW
                                End If
                                chksum_cmdsize = 0
                            End If
                            continuous_write = True
                            FlashDataPos = 0
                            FlashData = New Byte(127) {}
                            hexAddress = hexAddress + c

                            hex_ContinuousAddress = hexAddress
                        End If
                        Array.Copy(hexdata, 0, FlashData, FlashDataPos, readsize)
                        ' When no block was open, this record opens one, so the block takes the
                        ' record's address, advanced by c after a split.
                        If continuous_write Then
                            startAddress = hexAddress
                            continuous_write = False
                        End If
                        FlashDataPos = FlashDataPos + readsize
                        ' A block filled exactly to 128 bytes is written at once, and the next
                        ' record opens a new one.
                        If FlashDataPos >= 128 Then
                            result = WriteFirmBlock(startAddress, FlashData, FlashDataPos)
                            If result <> 0 Then
                                AddLog("Firmware Write Error occured")
                                MessageBox.Show("書き込み中にエラーが発生しました" & vbNewLine & "AVRをリセットします", "エラー", MessageBoxButtons.OK, MessageBoxIcon.Error)
                                GoTo endUpFW
                            End If
                            chksum_cmdsize += FlashDataPos
                            If chksum_cmdsize > cmdsize Then
                                Send_Command(0) = &H44
                                Send_Data_Bytes(Send_Command)
                                If FT_Status <> FT_OK Then
                                    AddLog("SendCommandError occured")
                                    MessageBox.Show("コマンドを送信できません" & vbNewLine & "AVRをリセットします", "エラー", MessageBoxButtons.OK, MessageBoxIcon.Error)
                                    GoTo endUpFW
                                End If
                                chksum_cmdsize = 0
                            End If
                            continuous_write = True
                            FlashDataPos = 0
                            FlashData = New Byte(127) {}
                        End If
                    Else
                        ' A gap in addresses: the open block, if any, is written first, and then
                        ' this record starts a new block at its own address.
                        If Not continuous_write Then
                            ' FlashData is cut to FlashDataPos bytes because WriteFirmBlock
                            ' compares Data.Length with the DataSize bytes it reads back; a
                            ' 128-byte array holding fewer bytes would fail that check.
                            ReDim Preserve FlashData(FlashDataPos - 1)
                            result = WriteFirmBlock(startAddress, FlashData, FlashDataPos)
                            If result <> 0 Then
                                AddLog("Firmware Write Error occured")
                                MessageBox.Show("書き込み中にエラーが発生しました" & vbNewLine & "AVRをリセットします", "エラー", MessageBoxButtons.OK, MessageBoxIcon.Error)
                                GoTo endUpFW
                            End If
                            chksum_cmdsize += FlashDataPos
                            If chksum_cmdsize > cmdsize Then
                                Send_Command(0) = &H44
                                Send_Data_Bytes(Send_Command)
                                If FT_Status <> FT_OK Then
                                    AddLog("SendCommandError occured")
                                    MessageBox.Show("コマンドを送信できません" & vbNewLine & "AVRをリセットします", "エラー", MessageBoxButtons.OK, MessageBoxIcon.Error)
                                    GoTo endUpFW
                                End If
                                chksum_cmdsize = 0
                            End If
                        End If
                        hex_ContinuousAddress = hexAddress
                        startAddress = hexAddress
                        continuous_write = False
                        FlashDataPos = 0
                        FlashData = New Byte(127) {}
                        Array.Copy(hexdata, 0, FlashData, FlashDataPos, readsize)
                        FlashDataPos = FlashDataPos + readsize
                        If FlashDataPos >= 128 Then
                            result = WriteFirmBlock(startAddress, FlashData, FlashDataPos)
                            If result <> 0 Then
                                AddLog("Firmware Write Error occured")
                                MessageBox.Show("書き込み中にエラーが発生しました" & vbNewLine & "AVRをリセットします", "エラー", MessageBoxButtons.OK, MessageBoxIcon.Error)
                                GoTo endUpFW
                            End If
                            chksum_cmdsize += FlashDataPos
                            If chksum_cmdsize > cmdsize Then
                                Send_Command(0) = &H44
                                Send_Data_Bytes(Send_Command)
                                If FT_Status <> FT_OK Then
                                    AddLog("SendCommandError occured")
                                    MessageBox.Show("コマンドを送信できません" & vbNewLine & "AVRをリセットします", "エラー", MessageBoxButtons.OK, MessageBoxIcon.Error)
                                    GoTo endUpFW
                                End If
                                chksum_cmdsize = 0
                            End If
                            continuous_write = True
                            FlashDataPos = 0
                            FlashData = New Byte(127) {}
                        End If
                    End If
                    ' After either branch this equals the record's original address plus its
                    ' original length, because the split branch moved the address by c and reduced
                    ' readsize by c.
                    hex_ContinuousAddress = hex_ContinuousAddress + readsize
                End If
            End If
        Next
        ' The last pending block, if any, is written here, trimmed for the same length rule.
        If FlashDataPos > 0 Then
            ReDim Preserve FlashData(FlashDataPos - 1)
            result = WriteFirmBlock(startAddress, FlashData, FlashDataPos)
        End If
        ' If no block was pending, result still holds the last block's return value, which is 0
        ' when that block succeeded or when nothing was written.
        If result <> 0 Then
            AddLog("Firmware Write Error occured")
            MessageBox.Show("書き込み中にエラーが発生しました" & vbNewLine & "AVRをリセットします", "エラー", MessageBoxButtons.OK, MessageBoxIcon.Error)
            GoTo endUpFW
        End If
        Send_Command(0) = &H51
        Send_Data_Bytes(Send_Command)
        If FT_Status <> FT_OK Then
            AddLog("SendCommandError occured")
            MessageBox.Show("コマンドを送信できません" & vbNewLine & "AVRをリセットします", "エラー", MessageBoxButtons.OK, MessageBoxIcon.Error)
            GoTo endUpFW
        End If
        AddLog("Firmware update complete")
        MessageBox.Show("終了しました" & vbNewLine & "AVRをリセットします", "注意", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
        Reset_AVR()
        ' The version is read again so _endUpFW can choose which buttons to enable; a failed
        ' exchange returns 0 and leaves only the update path.
        firmware_ver = FirmwareVersionCheck()
        GoTo _endUpFW
' Every failure and cancel lands here to reset the AVR; the success path skips it because it has
' already reset the AVR and re-read the version.
endUpFW:
        Reset_AVR()
_endUpFW:
        ' An error before the erase keeps firmware_ver from before the update, so every button
        ' comes back; after the erase it is cleared, and only the update path comes back.
        If firmware_ver <> FirmwareVer Then
            Init_Enabled = False
            UpFW_Enabled = True
            Convert_Enabled = True
            RD_Enabled = False
            WD_Enabled = False
            Format_Enabled = False
            Emulation_Enabled = False
            Reset_Enabled = True
            Focused_Button = Button.UpFW
            Button_Config()
            Return
        End If
        Focused_Button = Button.UpFW
        All_Button_Enable()
    End Sub



    ''' <summary>
    ''' Writes one block to the controller's flash at Address and reads it back for comparison. The
    ''' exchange sends &amp;H41 with a two-byte big-endian address and gets a status byte. It then
    ''' sends &amp;H42, a two-byte size and the data, and gets another status byte. Last it sends
    ''' &amp;H41 with the address again and &amp;H67 with the size, and DataSize bytes plus a status
    ''' byte come back. It returns 0 (Result.OK) on success and 1 on any failure, each of which has
    ''' already shown an error through CommLostError.
    ''' </summary>
    Private Function WriteFirmBlock(Address As UInt16, ByRef Data() As Byte, DataSize As UInt16) As Byte
        Dim AddressBuffer(1) As Byte
        Dim SizeBuffer(1) As Byte
        ' This local hides the shared ReceiveBuffer; its length is DataSize, and the verify step
        ' needs Data to have that same length.
        Dim ReceiveBuffer(DataSize - 1) As Byte

        Timeout = False
        Send_Command(0) = &H41
        Send_Data_Bytes(Send_Command)
        If FT_Status <> FT_OK Then
            AddLog("SendCommandError occured")
            CommLostError("コマンドを送信できません")
            Return 1
        End If
        If Timeout Then
            AddLog("Timeout occured")
            CommLostError("タイムアウトしました")
            Return 1
        End If

        ' Example: Address &H1A80 gives the bytes &H1A then &H80; a DataSize of 128 below gives
        ' &H00 then &H80.
        AddressBuffer(0) = Address \ 256
        AddressBuffer(1) = Address Mod 256
        Send_Data_Bytes(AddressBuffer)
        If FT_Status <> FT_OK Then
            AddLog("SendAddressError occured")
            CommLostError("アドレスを送信できません")
            Return 1
        End If
        If Timeout Then
            AddLog("Timeout occured")
            CommLostError("タイムアウトしました")
            Return 1
        End If

        Receive_Data_Bytes(Receive_Command)

        If FT_Status <> FT_OK Then
            AddLog("ReceiveCommandError occured")
            CommLostError("コマンドを受信できません")
            Return 1
        End If
        If Receive_Command(0) <> Result.OK Then
            AddLog("Command rejected")
            CommLostError("コマンドが拒否されました")
            Return 1
        End If
        If Timeout Then
            AddLog("Timeout occured")
            CommLostError("タイムアウトしました")
            Return 1
        End If

        Send_Command(0) = &H42
        Send_Data_Bytes(Send_Command)
        If FT_Status <> FT_OK Then
            AddLog("SendCommandError occured")
            CommLostError("コマンドを送信できません")
            Return 1
        End If
        If Timeout Then
            AddLog("Timeout occured")
            CommLostError("タイムアウトしました")
            Return 1
        End If

        SizeBuffer(0) = DataSize \ 256
        SizeBuffer(1) = DataSize Mod 256
        Send_Data_Bytes(SizeBuffer)
        If FT_Status <> FT_OK Then
            AddLog("SendSizeError occured")
            CommLostError("サイズを送信できません")
            Return 1
        End If
        If Timeout Then
            AddLog("Timeout occured")
            CommLostError("タイムアウトしました")
            Return 1
        End If

        Send_Data_Bytes(Data)
        If FT_Status <> FT_OK Then
            AddLog("SendDataError occured")
            CommLostError("データを送信できません")
            Return 1
        End If
        If Timeout Then
            AddLog("Timeout occured")
            CommLostError("タイムアウトしました")
            Return 1
        End If

        Receive_Data_Bytes(Receive_Command)
        If FT_Status <> FT_OK Then
            AddLog("ReceiveCommandError occured")
            CommLostError("書き込みできません")
            Return 1
        End If

        If Receive_Command(0) <> Result.OK Then
            AddLog("CommandError occured")
            CommLostError("書き込みが拒否されました")
            Return 1
        End If

        If Timeout Then
            AddLog("Timeout occured")
            CommLostError("タイムアウトしました")
            Return 1
        End If

        Send_Command(0) = &H41
        Send_Data_Bytes(Send_Command)
        If FT_Status <> FT_OK Then
            AddLog("SendCommandError occured")
            CommLostError("コマンドを送信できません")
            Return 1
        End If
        If Timeout Then
            AddLog("Timeout occured")
            CommLostError("タイムアウトしました")
            Return 1
        End If

        AddressBuffer(0) = Address \ 256
        AddressBuffer(1) = Address Mod 256
        Send_Data_Bytes(AddressBuffer)
        If FT_Status <> FT_OK Then
            AddLog("SendAddressError occured")
            CommLostError("アドレスを送信できません")
            Return 1
        End If
        If Timeout Then
            AddLog("Timeout occured")
            CommLostError("タイムアウトしました")
            Return 1
        End If

        Receive_Data_Bytes(Receive_Command)

        If FT_Status <> FT_OK Then
            AddLog("ReceiveCommandError occured")
            CommLostError("コマンドを受信できません")
            Return 1
        End If
        If Receive_Command(0) <> Result.OK Then
            AddLog("CommandError occured")
            CommLostError("コマンドが拒否されました")
            Return 1
        End If
        If Timeout Then
            AddLog("Timeout occured")
            CommLostError("タイムアウトしました")
            Return 1
        End If

        Send_Command(0) = &H67
        Send_Data_Bytes(Send_Command)
        If FT_Status <> FT_OK Then
            AddLog("SendCommandError occured")
            CommLostError("コマンドを送信できません")
            Return 1
        End If
        If Timeout Then
            AddLog("Timeout occured")
            CommLostError("タイムアウトしました")
            Return 1
        End If

        SizeBuffer(0) = DataSize \ 256
        SizeBuffer(1) = DataSize Mod 256
        Send_Data_Bytes(SizeBuffer)
        If FT_Status <> FT_OK Then
            AddLog("SendSizeError occured")
            CommLostError("サイズを送信できません")
            Return 1
        End If
        If Timeout Then
            AddLog("Timeout occured")
            CommLostError("タイムアウトしました")
            Return 1
        End If

        Receive_Data_Bytes(ReceiveBuffer)
        If FT_Status <> FT_OK Then
            AddLog("Receive Data Error occured")
            CommLostError("データを受信できません")
            Return 1
        End If
        If Timeout Then
            AddLog("Timeout occured")
            CommLostError("タイムアウトしました")
            Return 1
        End If

        Receive_Data_Bytes(Receive_Command)

        If FT_Status <> FT_OK Then
            AddLog("ReceiveCommandError occured")
            CommLostError("書き込みできません")
            Return 1
        End If

        If Receive_Command(0) <> Result.OK Then
            AddLog("Command rejected")
            CommLostError("書き込みが拒否されました")
            Return 1
        End If

        If Timeout Then
            AddLog("Timeout occured")
            CommLostError("タイムアウトしました")
            Return 1
        End If

        ' After the length check the bytes are compared one by one, and the first difference fails
        ' the block.
        If Data.Length <> ReceiveBuffer.Length Then
            AddLog("Verify Error occured")
            CommLostError("データが一致しません")
            Return 1
        End If
        For i As Integer = 0 To Data.Length - 1
            If Not Data(i).Equals(ReceiveBuffer(i)) Then
                AddLog("Verify Error occured")
                CommLostError("データが一致しません")
                Return 1
            End If
        Next

        Return Result.OK
    End Function


    ''' <summary>
    ''' Writes a .raw file to disk through the controller. It takes the same reset, WRITE_MODE,
    ''' status and Target steps as reading, then a file is chosen. A cancel, or a file that fails
    ''' CheckRaw, sends 1. Otherwise the 0 that lets the controller go on is sent only after the
    ''' file has been converted, and the data follows in blocks of up to 1024 bytes.
    ''' </summary>
    Private Sub WD_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles WD.Click
        Focused_Button = Button.WD
        All_Button_Disable()
        Reset_AVR()
        Timeout = False
        AddLog("WriteMode selected")
        Send_Command(0) = WRITE_MODE
        Send_Data_Bytes(Send_Command)
        If FT_Status <> FT_OK Then
            AddLog("SendCommandError occured")
            CommLostError("コマンドを送信できません")
            Return
        End If

        CommandResult = ReceiveCommand()
        If CommandResult <> Result.OK Then
            ReceiveError(CommandResult)
            Return
        End If


        Send_Command(0) = Target
        Send_Data_Bytes(Send_Command)
        If FT_Status <> FT_OK Then
            AddLog("SendCommandError")
            CommLostError("送信できません")
            Return
        End If
        OpenFileDialog.FileName = dumpFilename
        If String.IsNullOrEmpty(dumpFolder) Then
            OpenFileDialog.InitialDirectory = System.Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments)
        Else
            OpenFileDialog.InitialDirectory = dumpFolder
        End If
        OpenFileDialog.Filter = "rawファイル(*.raw)|*.raw|すべてのファイル(*.*)|*.*"
        OpenFileDialog.FilterIndex = 1
        OpenFileDialog.Title = "開くファイルを選択してください"
        OpenFileDialog.RestoreDirectory = True
        OpenFileDialog.CheckFileExists = True
        OpenFileDialog.CheckPathExists = True
        Try
            If OpenFileDialog.ShowDialog() = DialogResult.OK Then
                AddLog("Write Data from " & OpenFileDialog.FileName)
                dumpFolder = Path.GetDirectoryName(OpenFileDialog.FileName)
                Me.Refresh()
                Send_Command(0) = 0
            Else
                Send_Command(0) = 1
            End If
        Catch
            Send_Command(0) = 1
        End Try
        If Send_Command(0) = 1 Then

            Send_Data_Bytes(Send_Command)
            If FT_Status <> FT_OK Then
                AddLog("SendCommandError occured")
                CommLostError("コマンドを送信できません")
                Return
            End If
            AddLog("Canceled WriteMode")

            MessageBox.Show("キャンセルされました", "キャンセル", MessageBoxButtons.OK, MessageBoxIcon.Error)

            Focused_Button = Button.WD
            All_Button_Enable()
            Return
        End If

        ' A file rejected by CheckRaw is cancelled like a dialog cancel: byte 1 goes to the
        ' controller, which is still waiting after the Target byte.
        If Not Converter.CheckRaw(OpenFileDialog.FileName) Then
            AddLog("File is incorrect")

            MessageBox.Show(OpenFileDialog.FileName + "はファイル形式が異なります" & vbNewLine & "WriteModeをキャンセルします", "キャンセル", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Send_Command(0) = 1
            Send_Data_Bytes(Send_Command)
            If FT_Status <> FT_OK Then
                AddLog("SendCommandError occured")
                CommLostError("コマンドを送信できません")
                Return
            End If
            AddLog("Canceled WriteMode")
            MessageBox.Show("キャンセルされました", "キャンセル", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Focused_Button = Button.WD
            All_Button_Enable()
            Return
        End If

        Dim byteswriting, Size As Integer
        Dim raw_data() As Byte
        Dim conv_data() As Byte
        raw_data = File.ReadAllBytes(OpenFileDialog.FileName)
        ' The file is converted from raw to MFM and back, and every zero byte of the MFM form is
        ' replaced by &HAA in between; the result, raw_data2, is what gets sent. Both conversions
        ' are given the path dummy.log in dumpFolder, and that file is deleted afterwards.
        conv_data = Converter.RawToMFM(Target, dumpFolder & "\dummy.log", raw_data)

        For i As Integer = 0 To conv_data.Length - 1
            If conv_data(i) = 0 Then
                conv_data(i) = &HAA
            End If
        Next

        Dim raw_data2() As Byte = Converter.MFMToRaw(Target, dumpFolder & "\dummy.log", conv_data)
        ' byteswriting is the offset of the next byte to send; starting it at 4 means the first
        ' four bytes of raw_data2 are never sent.
        byteswriting = 4
        File.Delete(dumpFolder & "\dummy.log")

        ' Send_Command(0) still holds the 0 set when the file was chosen, so this is the go-ahead
        ' byte.
        Send_Data_Bytes(Send_Command)
        If FT_Status <> FT_OK Then
            AddLog("SendCommandError occured")
            CommLostError("コマンドを送信できません")
            Return
        End If

        ' Waits with no retry limit, re-reading after each 8000 ms read timeout, until the
        ' controller's status byte arrives or the driver fails.
        Do
            Timeout = False
            Receive_Data_Bytes(Receive_Command)
        Loop While FT_Status = FT_OK And Timeout
        If FT_Status <> FT_OK Or Receive_Command(0) <> Result.OK Then
            AddLog("Command rejected")
            CommLostError("コマンドが拒否されました")
            Return
        End If
        AddLog("Start Writing Disk")
        Timeout = False
        Size = 1024
        ' The loop sends full 1024-byte blocks while more than 1024 bytes remain, then sends the
        ' remainder, which ends it. Example: 2504 bytes, sent from offset 4, go as 1024, 1024 and
        ' 452. When the remainder is exactly 1024, the loop runs once more, finds Size 0 and exits
        ' without sending.
        Do While Size = 1024
            If byteswriting + Size >= raw_data2.Length Then
                Size = raw_data2.Length - byteswriting
                If Size = 0 Then Exit Do
            End If
            SendBuffer = New Byte(Size - 1) {}
            Buffer.BlockCopy(raw_data2, byteswriting, SendBuffer, 0, Size)
            byteswriting = byteswriting + Size
            ' Send up to 1024 bytes of data to the serial port
            Send_Data_Bytes(SendBuffer)
            If FT_Status <> FT_OK Then
                AddLog("Send Data Error")
                CommLostError("データを送信できません")
                Return
            End If
        Loop

        Focused_Button = Button.Convert

        All_Button_Enable()
        AddLog("Write Disk complete")

        conv_data = Nothing
        raw_data = Nothing
        raw_data2 = Nothing
        Me.Refresh()

        Sleep(30)
    End Sub


    ''' <summary>
    ''' Formats the disk. It takes the same opening steps as read and write, then shows a Yes/No
    ''' prompt whose answer is sent as 0 to go on or 1 to cancel. Two status bytes follow: one when
    ''' the controller accepts and one when formatting ends.
    ''' </summary>
    Private Sub Format_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Format.Click
        Focused_Button = Button.Format
        All_Button_Disable()
        Reset_AVR()
        Timeout = False
        AddLog("FormatMode selected")
        Send_Command(0) = FORMAT_MODE
        Send_Data_Bytes(Send_Command)
        If FT_Status <> FT_OK Then
            AddLog("SendCommandError occured")
            CommLostError("コマンドを送信できません")
            Return
        End If
        CommandResult = ReceiveCommand()
        If CommandResult <> Result.OK Then
            ReceiveError(CommandResult)
            Return
        End If

        Send_Command(0) = Target
        Send_Data_Bytes(Send_Command)
        If FT_Status <> FT_OK Then
            AddLog("SendCommandError occured")
            CommLostError("送信できません")
            Return
        End If

        ' MsgBox returns a MsgBoxResult; it is compared with DialogResult members, which have the
        ' same numeric values for Yes and No.
        Select Case MsgBox("フォーマットします", MsgBoxStyle.YesNo, "フォーマット")
            Case DialogResult.Yes
                Send_Command(0) = 0
            Case DialogResult.No
                Send_Command(0) = 1
        End Select
        Send_Data_Bytes(Send_Command)
        If FT_Status <> FT_OK Then
            AddLog("SendCommandError occured")
            CommLostError("コマンドを送信できません")
            Return
        End If
        If Send_Command(0) = 1 Then
            AddLog("Canceled FormatMode")

            MessageBox.Show("キャンセルされました", "キャンセル", MessageBoxButtons.OK, MessageBoxIcon.Error)

            Focused_Button = Button.Format
            All_Button_Enable()
            Return
        End If

        ' The first wait is for the controller accepting the format; the second, below, returns
        ' only when formatting ends. Neither has a retry limit; a driver error ends either.
        Do
            Timeout = False
            Receive_Data_Bytes(Receive_Command)
        Loop While FT_Status = FT_OK And Timeout
        If FT_Status <> FT_OK Or Receive_Command(0) <> Result.OK Then
            AddLog("Command rejected")
            CommLostError("コマンドが拒否されました")
            Return
        End If

        ' This wait lasts as long as formatting takes, each pass bounded by the 8000 ms read
        ' timeout.
        AddLog("Start Formatting Disk")
        Do
            Timeout = False
            Receive_Data_Bytes(Receive_Command)
        Loop While FT_Status = FT_OK And Timeout

        If FT_Status <> FT_OK Or Receive_Command(0) <> Result.OK Then
            AddLog("FormatError occured")
            CommLostError("フォーマットが終了しません")
            Return
        End If

        Focused_Button = Button.Convert
        All_Button_Enable()
        AddLog("Format disk complete")
        Me.Refresh()

        Sleep(30)
    End Sub


    ''' <summary>
    ''' Resets the controller and runs the emulation dialog modally. After the dialog closes, it
    ''' puts the FT232H back into asynchronous FIFO with the longer timeouts, whatever mode the
    ''' dialog left it in.
    ''' </summary>
    Private Sub Emulation_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Emulation.Click
        All_Button_Disable()
        Reset_AVR()
        Timeout = False
        Dim EmulationForm As EmulationForm = New EmulationForm()
        EmulationForm.ShowDialog(Me)
        Focused_Button = Button.Convert

        All_Button_Enable()
        Set_AsyncFIFO()
        Me.Refresh()

        Sleep(30)
    End Sub

    ''' <summary>
    ''' Resets the FT232H, puts it in bit mode 2 (MPSSE) with 500 ms timeouts, sends the pin bytes,
    ''' waits 50 ms, and returns the chip to asynchronous FIFO through Set_AsyncFIFO. Read, write,
    ''' format and emulation begin with it, and the firmware update calls it around the bootloader
    ''' exchange. Reset_AVR_Status is read only by Reset_Click.
    ''' </summary>
    Private Sub Reset_AVR()
        Dim CBUS_GPIO As Byte
        Dim CBUS_SetOut As Byte
        Dim CBUS_RESET As Byte

        AddLog("Reset AVR")
        SendBuffer = New Byte(20) {}

        FT_Status = FT_ResetDevice(FT_Handle)
        If FT_Status <> FT_OK Then
            AddLog("Cannot Reset FT232H")
            CommLostError("FT232Hをリセットできません")
            Reset_AVR_Status = False
            Return
        End If

        CBUS_GPIO = 0
        CBUS_SetOut = 32 'SETOUT
        CBUS_RESET = &HDF

        FT_Status = FT_SetBitMode(FT_Handle, CBUS_GPIO, 2)
        If FT_Status <> FT_OK Then
            AddLog("Failed to SetBitMode")
            CommLostError("BitModeを変更できません")
            Reset_AVR_Status = False
            Return
        End If

        ' Purge mask 3 clears both the receive and transmit buffers.
        FT_Status = FT_Purge(FT_Handle, 3)
        If FT_Status <> FT_OK Then
            AddLog("Device Purge Failed")
            CommLostError("Purgeできません")
            Reset_AVR_Status = False
            Return
        End If

        FT_Status = FT_SetLatencyTimer(FT_Handle, 16)
        If FT_Status <> FT_OK Then
            AddLog("Failed to SetLatencyTimer")
            CommLostError("LatencyTimerが設定できません")
            Reset_AVR_Status = False
            Return
        End If

        ' These 500 ms timeouts last only until Set_AsyncFIFO, at the end of this method, sets
        ' 8000 and 1000 ms.
        FT_Status = FT_SetTimeouts(FT_Handle, 500, 500)
        If FT_Status <> FT_OK Then
            AddLog("Failes to SetTimeouts")
            CommLostError("タイムアウト値が設定できません")
            Reset_AVR_Status = False
            Return
        End If

        ' Only bit 5 is clear in CBUS_RESET and only bit 5 is set in CBUS_SetOut. These three
        ' bytes lead the 21-byte SendBuffer, the rest stay 0, and all 21 are sent.
        SendBuffer(0) = &H82
        SendBuffer(1) = CBUS_RESET
        SendBuffer(2) = CBUS_SetOut

        Send_Data_Bytes(SendBuffer)
        If FT_Status <> FT_OK Then
            AddLog("Failed to Set Pin States")
            CommLostError("GPIOピンを設定できません")
            Reset_AVR_Status = False
            Return
        End If

        Sleep(50)

        Set_AsyncFIFO()
        If Set_AsyncFIFO_Status = False Then
            AddLog("Cannot Set AsycFIFO mode")
            CommLostError("AsyncrousFIFOモードに設定できません")
            Return
        End If

        Reset_AVR_Status = True
    End Sub


    ''' <summary>
    ''' Leaves any bit mode (mode 0), resets and purges the chip, and sets a 16 ms latency timer
    ''' with an 8000 ms read timeout and a 1000 ms write timeout. Those timeouts decide how long
    ''' each short read waits in the read, write and format loops. Set_AsyncFIFO_Status records the
    ''' outcome for Init_Click and Reset_AVR.
    ''' </summary>
    Private Sub Set_AsyncFIFO()
        Dim BitMode_Reset As Byte
        AddLog("Set FT232H to Asynchronouns FIFO mode")
        BitMode_Reset = &H0

        FT_Status = FT_SetBitMode(FT_Handle, BitMode_Reset, 0)
        If FT_Status <> FT_OK Then
            AddLog("Failes to ResetBitBangMode")
            CommLostError("BitBangモードをリセットできません")
            Set_AsyncFIFO_Status = False
            Return
        End If

        FT_Status = FT_ResetDevice(FT_Handle)
        If FT_Status <> FT_OK Then
            AddLog("Failed to Reset FT232H")
            CommLostError("FT232Hをリセットできません")
            Set_AsyncFIFO_Status = False
            Return
        End If


        FT_Status = FT_Purge(FT_Handle, 3)
        If FT_Status <> FT_OK Then
            AddLog("Device Purge Failed")
            CommLostError("Purgeできません")
            Set_AsyncFIFO_Status = False
            Return
        End If


        FT_Status = FT_SetLatencyTimer(FT_Handle, 16)
        If FT_Status <> FT_OK Then
            AddLog("Failed to SetLatencyTimer")
            CommLostError("LatencyTimerが設定できません")
            Set_AsyncFIFO_Status = False
            Return
        End If

        FT_Status = FT_SetTimeouts(FT_Handle, 8000, 1000)
        If FT_Status <> FT_OK Then
            AddLog("Failed to SetTimeouts")
            CommLostError("タイムアウト値が設定できません")
            Set_AsyncFIFO_Status = False
            Return
        End If

        Set_AsyncFIFO_Status = True

    End Sub
    ''' <summary>
    ''' Writes the whole array in one driver call, passing its first element by reference as the
    ''' start of the buffer, so an empty array cannot be sent. The driver result stays in FT_Status
    ''' for the caller, and a write that moves fewer bytes than the array holds sets Timeout.
    ''' </summary>
    Public Shared Sub Send_Data_Bytes(ByRef Send_Buffer() As Byte)
        Dim BytesSent As Integer = 0 ' Actual number of bytes sent
        FT_Status = FT_Write_Bytes(FT_Handle, Send_Buffer(0), Send_Buffer.Length, BytesSent)
        If FT_Status <> FT_OK Then Exit Sub
        ' Same number of bytes as expected returned?
        If BytesSent <> Send_Buffer.Length Then
            Timeout = True 'Since no error has been indicated but not all expected bytes returned, 
            'asume USB read timeout in progress.
            Exit Sub
        End If
    End Sub

    ''' <summary>
    ''' Reads up to the array's length in one call, which blocks until the array is full or the read
    ''' timeout passes. BytesReceived gets the count. A short read sets Timeout but leaves FT_Status
    ''' at FT_OK, and elements past the count keep whatever the array held before.
    ''' </summary>
    Public Shared Sub Receive_Data_Bytes(ByRef Receive_Buffer() As Byte)

        BytesReceived = 0 ' Actual number of bytes read
        FT_Status = FT_Read_Bytes(FT_Handle, Receive_Buffer(0), Receive_Buffer.Length, BytesReceived)
        If FT_Status <> FT_OK Then Exit Sub

        ' Same number of bytes as expected returned?
        If BytesReceived <> Receive_Buffer.Length Then
            Timeout = True
            Exit Sub
        End If
    End Sub

    Public Function SendCommand(SendData) As Byte
        Return Result.OK

    End Function

    ''' <summary>
    ''' Reads one status byte and maps the outcome to Result: a driver error first, then a non-zero
    ''' byte as Reject, then a short read as Timeout. A read that gets no byte leaves the previous
    ''' value in Receive_Command, so it is reported as Timeout only if that value was 0.
    ''' </summary>
    Public Shared Function ReceiveCommand() As Byte
        Timeout = False

        Receive_Data_Bytes(Receive_Command)
        If FT_Status <> FT_OK Then
            Return Result.StatusError
        End If

        If Receive_Command(0) <> Result.OK Then
            Return Result.Reject
        End If

        If Timeout Then
            Return Result.Timeout
        End If
        Return Result.OK
    End Function

    ''' <summary>
    ''' Shows the error for StatusError, Reject and Timeout; Result.OK and any other value are
    ''' ignored.
    ''' </summary>
    Private Sub ReceiveError(ErrorCode As Byte)
        If ErrorCode = Result.StatusError Then
            AddLog("ReceiveCommandError occured")
            CommLostError("コマンドを受信できません")
            Exit Sub
        ElseIf ErrorCode = Result.Reject Then
            AddLog("Command rejected")
            CommLostError("コマンドが拒否されました")
            Exit Sub
        ElseIf ErrorCode = Result.Timeout Then
            AddLog("Timeout occured")
            CommLostError("タイムアウトしました")
            Exit Sub
        End If
    End Sub

    ''' <summary>
    ''' Shared so other forms can log. It appends the entry with the current time to the log form's
    ''' TextBox1, and it works before the log window is shown because logform is created with the
    ''' class.
    ''' </summary>
    Public Shared Sub AddLog(logstring As String)
        logform.TextBox1.AppendText(DateTime.Now() & " " & logstring & vbNewLine)

    End Sub


    ''' <summary>
    ''' Clears every flag, Init included, so nothing can be clicked during an operation;
    ''' Focused_Button stays as the caller set it.
    ''' </summary>
    Private Sub All_Button_Disable()
        Init_Enabled = False
        Reset_Enabled = False
        RD_Enabled = False
        WD_Enabled = False
        Format_Enabled = False
        UpFW_Enabled = False
        Emulation_Enabled = False
        Convert_Enabled = False
        Button_Config()
    End Sub

    ''' <summary>
    ''' Sets every flag; after a successful Init, Button_Config still keeps Init disabled because
    ''' DeviceInit is True.
    ''' </summary>
    Private Sub All_Button_Enable()
        Init_Enabled = True
        Reset_Enabled = True
        RD_Enabled = True
        WD_Enabled = True
        Format_Enabled = True
        UpFW_Enabled = True
        Emulation_Enabled = True
        Convert_Enabled = True
        Button_Config()
    End Sub

    ''' <summary>
    ''' Common exit for communication failures. It shows the message and leaves Init, Convert and
    ''' Reset usable, while the disk operations, emulation and firmware update are disabled and
    ''' focus goes to Convert.
    ''' </summary>
    Private Sub CommLostError(messagestring As String)
        MessageBox.Show(messagestring, "エラー", MessageBoxButtons.OK, MessageBoxIcon.Error)
        Init_Enabled = True
        UpFW_Enabled = False
        Convert_Enabled = True
        RD_Enabled = False
        WD_Enabled = False
        Format_Enabled = False
        Emulation_Enabled = False
        Reset_Enabled = True
        Focused_Button = Button.Convert
        Button_Config()
    End Sub

    ''' <summary>
    ''' The only place the flags reach the controls, with DeviceInit overriding Init_Enabled. Focus
    ''' goes to the button in Focused_Button; Focus has no effect on a disabled control.
    ''' </summary>
    Private Sub Button_Config()
        If DeviceInit = True Then
            Init.Enabled = False
        Else
            Init.Enabled = Init_Enabled
        End If
        Reset.Enabled = Reset_Enabled
        RD.Enabled = RD_Enabled
        WD.Enabled = WD_Enabled
        Format.Enabled = Format_Enabled
        UpFW.Enabled = UpFW_Enabled
        Emulation.Enabled = Emulation_Enabled
        ConverData.Enabled = Convert_Enabled
        Select Case Focused_Button
            Case Button.Init
                Init.Focus()
            Case Button.Reset
                Reset.Focus()
            Case Button.RD
                RD.Focus()
            Case Button.WD
                WD.Focus()
            Case Button.UpFW
                UpFW.Focus()
            Case Button.Convert
                ConverData.Focus()
            Case Button.Format
                Format.Focus()
            Case Button.Emulation
                Emulation.Focus()
        End Select
        Me.Refresh()
    End Sub

    ''' <summary>
    ''' Shows the version dialog modally and disposes it after it closes.
    ''' </summary>
    Private Sub バージョン情報ToolStripMenuItem_Click(sender As System.Object, e As System.EventArgs) Handles バージョン情報ToolStripMenuItem.Click
        Dim Form6 As New Form6()
        Form6.ShowDialog(Me)
        Form6.Dispose()
    End Sub


    ''' <summary>
    ''' Closing the form raises FormClosing, so MainForm_Closing releases the device and saves the
    ''' settings.
    ''' </summary>
    Private Sub 閉じるToolStripMenuItem_Click(sender As System.Object, e As System.EventArgs) Handles 閉じるToolStripMenuItem.Click
        Me.Close()
    End Sub
End Class
