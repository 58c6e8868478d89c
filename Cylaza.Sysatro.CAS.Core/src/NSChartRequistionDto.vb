''' <summary>
''' Carries one record as flat properties and inherits from DTO; each String property starts as an
''' empty string, so reading one before assignment gives "" rather than Nothing.
''' </summary>
Public Class NSChartRequistionDto
    Inherits DTO

    Public Sub New()
    End Sub

    Public Property PTNO() As String = ""
    Public Property CRCDESC() As String = ""
    Public Property CRCCANCEL() As String = ""
    Public Property USCODE() As String = ""
    ''' <summary>
    ''' With no initializer this holds DateTime.MinValue until assigned.
    ''' </summary>
    Public Property CRDDATE() As DateTime
    Public Property CRSLNO() As String = ""
    Public Property CRCREQBY() As String = ""
    Public Property CRCCHATOUTSTATUS() As String = ""
    Public Property OUCODE() As String = ""
    Public Property CRCTAKEN() As String = ""
    Public Property CRCMHCODE() As String = ""

End Class
