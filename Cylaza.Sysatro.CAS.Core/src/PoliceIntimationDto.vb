''' <summary>
''' Police intimation of an accident register entry (the PI_ columns of ACCIDENTREG) with the
''' patient details printed on it.
''' </summary>
Public Class PoliceIntimationDto
    Public Property PIPtNo As String = ""
    Public Property PIDoCode As String = ""
    Public Property PIVscIpNo As String = ""
    Public Property PIrefno As String = ""
    Public Property PIto As String = ""
    Public Property PIdate As DateTime
    Public Property PIoption As String = ""
    Public Property PIdata1 As String = ""
    Public Property PIdata2 As String = ""
    Public Property PIPtInjCause As String = ""
    Public Property PIPtCmo As String = ""
    Public Property PIPtName As String = ""
    Public Property PIPtAge As String = ""
    Public Property PIPtSex As String = ""
    Public Property PIPtAddr As String = ""
    Public Property PIPtAddr1 As String = ""
    Public Property PIPtAddr2 As String = ""
    Public Property PIPtAddr3 As String = ""
    Public Property PIPtPhno As String = ""
End Class
