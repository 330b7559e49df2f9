Imports System.Runtime.InteropServices

''' <summary>
''' FTDI D2XX driver calls for the FT232H (ftd2xx.dll on Windows, libftd2xx.so elsewhere) and the
''' state that MainForm and EmulationForm share through them.
''' </summary>
Public Module D2XX_Unit_NET

    Public Const FT_OK As Integer = 0
    Public Const FT_PURGE_TX As Integer = 2

    Public FT_Status As Integer
    Public FT_Handle As IntPtr
    Public FT_Device_Count As Integer
    Public FT_RxQ_Bytes As Integer
    Public FT_Serial_Number As String
    Public FT_Description As String

    Public Declare Function FT_GetNumberOfDevices Lib "ftd2xx" Alias "FT_ListDevices" (ByRef arg1 As Integer, ByVal arg2 As String, ByVal dwFlags As Integer) As Integer
    Private Declare Function FT_ListDevicesByIndex Lib "ftd2xx" Alias "FT_ListDevices" (ByVal index As IntPtr, <Out()> ByVal buffer As Byte(), ByVal dwFlags As Integer) As Integer
    Public Declare Function FT_OpenByIndex Lib "ftd2xx" Alias "FT_Open" (ByVal index As Integer, ByRef handle As IntPtr) As Integer
    Public Declare Function FT_Close Lib "ftd2xx" (ByVal handle As IntPtr) As Integer
    Public Declare Function FT_ResetDevice Lib "ftd2xx" (ByVal handle As IntPtr) As Integer
    Public Declare Function FT_SetBitMode Lib "ftd2xx" (ByVal handle As IntPtr, ByVal mask As Byte, ByVal mode As Byte) As Integer
    Public Declare Function FT_Purge Lib "ftd2xx" (ByVal handle As IntPtr, ByVal mask As Integer) As Integer
    Public Declare Function FT_SetLatencyTimer Lib "ftd2xx" (ByVal handle As IntPtr, ByVal timer As Byte) As Integer
    Public Declare Function FT_SetTimeouts Lib "ftd2xx" (ByVal handle As IntPtr, ByVal readTimeout As Integer, ByVal writeTimeout As Integer) As Integer
    Public Declare Function FT_Write_Bytes Lib "ftd2xx" Alias "FT_Write" (ByVal handle As IntPtr, ByRef buffer As Byte, ByVal count As Integer, ByRef written As Integer) As Integer
    Public Declare Function FT_Read_Bytes Lib "ftd2xx" Alias "FT_Read" (ByVal handle As IntPtr, ByRef buffer As Byte, ByVal count As Integer, ByRef received As Integer) As Integer
    Public Declare Function FT_GetQueueStatus Lib "ftd2xx" (ByVal handle As IntPtr, ByRef rxBytes As Integer) As Integer

    ''' <summary>
    ''' FT_ListDevices by index. The string comes back whole with its NUL and what follows it, as
    ''' the driver fills the buffer; callers cut it at the first Chr(0).
    ''' </summary>
    Public Function FT_GetDeviceString(ByVal index As Integer, ByRef text As String, ByVal dwFlags As Integer) As Integer
        Dim buffer(63) As Byte
        Dim status As Integer = FT_ListDevicesByIndex(New IntPtr(index), buffer, dwFlags)
        text = System.Text.Encoding.ASCII.GetString(buffer)
        Return status
    End Function

    Public Sub Sleep(ByVal milliseconds As Integer)
        System.Threading.Thread.Sleep(milliseconds)
    End Sub

End Module
