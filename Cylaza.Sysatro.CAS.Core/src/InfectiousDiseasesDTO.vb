''' <summary>
''' Carries a record of codes, two dates, a remark and a status flag as plain pass-through
''' properties, extending DTO. Every string field starts as an empty string, so a new object returns
''' Nothing from them only if a caller assigns it. The two Date fields have no initializer and start
''' at Date.MinValue.
''' </summary>
Public Class InfectiousDiseasesDto
    Inherits DTO
    Private _Ptc_SlNo As String = ""
    Private _PtNo As String = ""
    Private _DsCode As String = ""
    Private _DsType As String = ""
    Private _VscSlNo As String = ""
    Private _IpNo As String = ""
    ''' <summary>
    ''' _VscSlNoUniq is stored separately from _VscSlNo, and nothing here keeps the two in step;
    ''' each changes only through its own setter.
    ''' </summary>
    Private _VscSlNoUniq As String = ""
    Private _PtdStartDate As Date
    Private _DoCode As String = ""
    ''' <summary>
    ''' No check ties PtdReleseDate to PtdStartDate. A release date left at Date.MinValue, or set
    ''' earlier than the start, is stored unchanged, so callers must handle an unset or reversed
    ''' pair themselves.
    ''' </summary>
    Private _PtdReleseDate As Date
    Private _PtcReleseUsCode As String = ""
    ''' <summary>
    ''' _InfectStat starts as True, the opposite of Boolean's default. A freshly built object
    ''' therefore reports True until a caller sets it to False.
    ''' </summary>
    Private _InfectStat As Boolean = True
    Private _DiseaseRemarks As String = ""


    Public Property Ptc_SlNo As String
        Get
            Return _Ptc_SlNo
        End Get
        Set(ByVal value As String)
            _Ptc_SlNo = value
        End Set
    End Property

    Public Property PtNo As String
        Get
            Return _PtNo
        End Get
        Set(ByVal value As String)
            _PtNo = value
        End Set
    End Property

    Public Property DsCode As String
        Get
            Return _DsCode
        End Get
        Set(ByVal value As String)
            _DsCode = value
        End Set
    End Property

    Public Property DsType As String
        Get
            Return _DsType
        End Get
        Set(ByVal value As String)
            _DsType = value
        End Set
    End Property

    Public Property VscSlNo As String
        Get
            Return _VscSlNo
        End Get
        Set(ByVal value As String)
            _VscSlNo = value
        End Set
    End Property

    Public Property IpNo As String
        Get
            Return _IpNo
        End Get
        Set(ByVal value As String)
            _IpNo = value
        End Set
    End Property

    Public Property VscSlNoUniq As String
        Get
            Return _VscSlNoUniq
        End Get
        Set(ByVal value As String)
            _VscSlNoUniq = value
        End Set
    End Property

    Public Property PtdStartDate As Date
        Get
            Return _PtdStartDate
        End Get
        Set(ByVal value As Date)
            _PtdStartDate = value
        End Set
    End Property

    Public Property DoCode As String
        Get
            Return _DoCode
        End Get
        Set(ByVal value As String)
            _DoCode = value
        End Set
    End Property

    Public Property PtdReleseDate As Date
        Get
            Return _PtdReleseDate
        End Get
        Set(ByVal value As Date)
            _PtdReleseDate = value
        End Set
    End Property

    Public Property PtcReleseUsCode As String
        Get
            Return _PtcReleseUsCode
        End Get
        Set(ByVal value As String)
            _PtcReleseUsCode = value
        End Set
    End Property

    Public Property InfectStat As Boolean
        Get
            Return _InfectStat
        End Get
        Set(ByVal value As Boolean)
            _InfectStat = value
        End Set
    End Property

    Public Property DiseaseRemarks As String
        Get
            Return _DiseaseRemarks
        End Get
        Set(ByVal value As String)
            _DiseaseRemarks = value
        End Set
    End Property

End Class
