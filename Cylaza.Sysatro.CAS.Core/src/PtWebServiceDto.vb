''' <summary>
''' Two flat property bags, one for a patient visit and one for a hospital entry, with MhCode and
''' PatinetId appearing in both. Every value, including dates and counts, is a String that defaults
''' to empty.
''' </summary>
Public Class PtWebServiceDto
    Public Property PatinetId() As String = ""
    Public Property OpnKey() As String = ""
    ''' <summary>
    ''' Because dates are held as text, any date comparison or arithmetic needs parsing elsewhere.
    ''' </summary>
    Public Property VisitDate() As String = ""
    Public Property JSVisitDate() As String = ""
    Public Property VisitKey() As String = ""
    Public Property MhCode() As String = ""
    Public Property HosDesc() As String = ""
    Public Property DoCode() As String = ""
    Public Property DocName() As String = ""
    Public Property HospIp() As String = ""
    Public Property PrevVisitDate() As String = ""
End Class

Public Class HospWebServiceDto
    Public Property HospCount() As String = ""
    Public Property MhCode() As String = ""
    Public Property HospName() As String = ""
    Public Property ServiceUrl() As String = ""
    Public Property PatinetId() As String = ""
End Class
