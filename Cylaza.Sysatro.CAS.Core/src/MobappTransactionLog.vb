''' <summary>
''' Holds one mobile-app transaction log entry as public fields that callers fill and read directly.
''' SLNO and headerData start as Nothing, and every other field starts as an empty string.
''' </summary>
Public Class MobappTransactionLog
    Public SLNO As String
    Public APINAME As String = ""
    Public DESCRIPTION As String = ""
    Public US_CODE As String = ""
    Public DO_CODE As String = ""
    Public CLIENTOS As String = ""
    Public DEVICEID As String = ""
    Public MH_CODE As String = ""
    Public MODULENAME As String = ""
    Public SUBMODULE As String = ""
    Public PUNSLONO As String = ""
    Public AppID As String = ""
    Public DeviceName As String = ""
    Public AppVersion As String = ""
    Public headerData As String
    Public memberId As String = ""
    Public ptNo As String = ""
End Class
