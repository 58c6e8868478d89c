''' <summary>
''' Holds seven read-write values, four strings and three Dates, with each property storing and
''' returning its own field and doing nothing else. No value is computed from another, so the three
''' dates are independent of each other.
''' </summary>
Public Class MRDPatientAnalysisDto
    ''' <summary>
    ''' ChdOutDate, ReportTime and ConsultTime have no initializer, so each reads as
    ''' DateTime.MinValue until assigned.
    ''' </summary>
    Private _ChdOutDate As Date
    ''' <summary>
    ''' The string fields start empty, so unset ones read as "" rather than Nothing.
    ''' </summary>
    Private _VSC_SLNO As String = ""
    Private _PT_NO As String = ""
    Private _CHC_TYPE As String = ""
    Private _DO_CODE As String = ""
    ''' <summary>
    ''' ReportTime and ConsultTime are stored as given. Nothing here checks that one comes before
    ''' the other or computes a gap between them.
    ''' </summary>
    Private _ReportTime As Date
    Private _ConsultTime As Date

    Public Property ChdOutDate() As Date
        Get
            Return _ChdOutDate
        End Get
        Set(ByVal value As Date)
            _ChdOutDate = value
        End Set
    End Property
    Public Property VSC_SLNO() As String
        Get
            Return _VSC_SLNO
        End Get
        Set(ByVal value As String)
            _VSC_SLNO = value
        End Set
    End Property
    Public Property PT_NO() As String
        Get
            Return _PT_NO
        End Get
        Set(ByVal value As String)
            _PT_NO = value
        End Set
    End Property
    Public Property CHC_TYPE() As String
        Get
            Return _CHC_TYPE
        End Get
        Set(ByVal value As String)
            _CHC_TYPE = value
        End Set
    End Property
    Public Property DO_CODE() As String
        Get
            Return _DO_CODE
        End Get
        Set(ByVal value As String)
            _DO_CODE = value
        End Set
    End Property
    Public Property ReportTime() As Date
        Get
            Return _ReportTime
        End Get
        Set(ByVal value As Date)
            _ReportTime = value
        End Set
    End Property
    Public Property ConsultTime() As Date
        Get
            Return _ConsultTime
        End Get
        Set(ByVal value As Date)
            _ConsultTime = value
        End Set
    End Property
End Class
