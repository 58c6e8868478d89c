''' <summary>
''' Holds three strings behind read-write properties that store and return their fields unchanged,
''' with no base type and no logic.
''' </summary>
Public Class MRDRequestChartDto

    Private _RR_SLNO As String = ""
    ''' <summary>
    ''' RRC_TAKEN is a free string, so no set of allowed values is enforced; like the others, it
    ''' defaults to an empty string.
    ''' </summary>
    Private _RRC_TAKEN As String = ""
    Private _Remarks As String = ""

    Public Property RR_SLNO() As String
        Get
            Return _RR_SLNO
        End Get
        Set(ByVal value As String)
            _RR_SLNO = value
        End Set
    End Property
    Public Property RRC_TAKEN() As String
        Get
            Return _RRC_TAKEN
        End Get
        Set(ByVal value As String)
            _RRC_TAKEN = value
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
