''' <summary>
''' Holds three strings behind read-write properties that only store and return their fields, with
''' no validation.
''' </summary>
Public Class MRDRRemarksDto
    ''' <summary>
    ''' Each field starts as an empty string, so unset properties read as "" rather than Nothing.
    ''' </summary>
    Private _RR_SLNO As String = ""
    Private _DoCode As String = ""
    Private _Remarks As String = ""

    Public Property RR_SLNO() As String
        Get
            Return _RR_SLNO
        End Get
        Set(ByVal value As String)
            _RR_SLNO = value
        End Set
    End Property
    Public Property DoCode() As String
        Get
            Return _DoCode
        End Get
        Set(ByVal value As String)
            _DoCode = value
        End Set
    End Property
    Public Property Remarks() As String
        Get
            Return _Remarks
        End Get
        Set(ByVal value As String)
            _Remarks = value
        End Set
    End Property
End Class
