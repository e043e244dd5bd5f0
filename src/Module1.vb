Module Module1
    Public gVipCardList As New Hashtable
    Public gGuestCardList As New Hashtable
    Public gVipCardList_Name As New Hashtable
    Public gtxtEncodingCode As Integer = 1
    Public gIsWarning As Boolean = False
    ''' <summary>
    ''' MMddHHmmss read as a number, so Val drops the leading zero for months before October. The
    ''' largest value is 1231235959, which fits in a Long.
    ''' </summary>
    Public gNetIndex As Long = CLng(Val(Now.ToString("MMddHHmmss")))
    Public gSocketDataList As New Hashtable
    Public ClientList As New Hashtable
    ''' <summary>
    ''' Array bounds are upper indices, so each of these arrays holds 64 entries, 0 to 63.
    ''' </summary>
    Public gSpaceState(63) As Boolean
    Public gControlState(63) As Boolean
    Public gWarningCountDone As Integer = 0
    Public gReaderCom As String
    Public gLockMode As Boolean
    Public gUnLockTime As Long
    Public gWarningTime As Long
    ''' <summary>
    ''' This is the ANSI entry point. lpReturnedString must already be a string of nSize characters,
    ''' because the call writes the value into it. The return value is the number of characters
    ''' copied.
    ''' </summary>
    Declare Function GetPrivateProfileString Lib "kernel32" Alias "GetPrivateProfileStringA" (ByVal lpApplicationName As String, ByVal lpKeyName As String, ByVal lpDefault As String, ByVal lpReturnedString As String, ByVal nSize As Integer, ByVal lpFilename As String) As Integer
    Declare Function WritePrivateProfileString Lib "kernel32" Alias "WritePrivateProfileStringA" (ByVal lpApplicationName As String, ByVal lpKeyName As String, ByVal lpString As String, ByVal lpFilename As String) As Integer
    Public gServerIP As String
    Public gHasServerRespone As Boolean
    Public gLossSocketCount As Integer
    Public gSendStateMinute As Integer
    Public gParkID As String
    Public gParkName As String
    Public gDeviceID As String
    Public gEnArea2 As Boolean
    Public gVerifyIP As String
    Public gMemSN As String
    Public gMemSN_Name As String
    Public SocketSendTime As Date

    Public gConnectString As String
    Public gSendWarningTime As Date

    Public gEnAutoLock As Boolean
    Public gAutoLockMinute As Integer
    Public gUnLockDateTime As Date
    Public gErrCardScanCount As Integer
    Public gLossConnToHardwareCount As Integer
    Public gDownLoad_SList_Count As Integer
    Public gCompanyCode As String
    Public gUnLockPW As String
    Public gRealCarCom As Integer
    Public gRealCarStr As String
    Public ss As String
    Public iCarIndex As Integer
    Public gEnPaperMoneyOut As Boolean
End Module
