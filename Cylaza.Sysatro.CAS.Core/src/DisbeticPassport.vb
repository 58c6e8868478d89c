''' <summary>
''' Holds one configurable row as a plain mutable object. Every property reads and writes its own
''' backing field with no checks, conversion or events, so whatever a caller assigns comes back
''' unchanged. String fields start as an empty string rather than Nothing. The Integer fields start
''' at 0, and the Date field starts at Date.MinValue until a caller sets it.
''' </summary>
Public Class DisbeticPassport

    ''' <summary>
    ''' DisbeticPassportDetails and SOFAScoreSettings declare an Integer property with this same
    ''' name, so their rows can be matched to an instance of this class by equal values.
    ''' </summary>
    Private _DPN_SLNO As Integer
    Public Property DPN_SLNO() As Integer
        Get
            Return _DPN_SLNO
        End Get
        Set(ByVal value As Integer)
            _DPN_SLNO = value
        End Set
    End Property

    Private _DPC_DESC As String = ""
    Public Property DPC_DESC() As String
        Get
            Return _DPC_DESC
        End Get
        Set(ByVal value As String)
            _DPC_DESC = value
        End Set
    End Property

    ''' <summary>
    ''' Nothing stamps this automatically. An instance that never has it set reports Date.MinValue
    ''' (1 January 0001), which callers must tell apart from a real date.
    ''' </summary>
    Private _DPD_ENTDATE As Date
    Public Property DPD_ENTDATE() As Date
        Get
            Return _DPD_ENTDATE
        End Get
        Set(ByVal value As Date)
            _DPD_ENTDATE = value
        End Set
    End Property

    Private _US_CODE As String = ""
    Public Property US_CODE() As String
        Get
            Return _US_CODE
        End Get
        Set(ByVal value As String)
            _US_CODE = value
        End Set
    End Property

    Private _DGN_SLNO As Integer
    Public Property DGN_SLNO() As Integer
        Get
            Return _DGN_SLNO
        End Get
        Set(ByVal value As Integer)
            _DGN_SLNO = value
        End Set
    End Property

    Private _DPC_STATUS As String = ""
    Public Property DPC_STATUS() As String
        Get
            Return _DPC_STATUS
        End Get
        Set(ByVal value As String)
            _DPC_STATUS = value
        End Set
    End Property

    ''' <summary>
    ''' Starts at 0, and nothing here keeps it unique. Two instances can share a value, and their
    ''' relative order then depends on whatever code sorts them.
    ''' </summary>
    Private _DPN_ORDER As Integer
    Public Property DPN_ORDER() As Integer
        Get
            Return _DPN_ORDER
        End Get
        Set(ByVal value As Integer)
            _DPN_ORDER = value
        End Set
    End Property

    Private _PD_CODE As String = ""
    Public Property PD_CODE() As String
        Get
            Return _PD_CODE
        End Get
        Set(ByVal value As String)
            _PD_CODE = value
        End Set
    End Property

    Private _DPC_VITALFIELD As String = ""
    Public Property DPC_VITALFIELD() As String
        Get
            Return _DPC_VITALFIELD
        End Get
        Set(ByVal value As String)
            _DPC_VITALFIELD = value
        End Set
    End Property

    Private _DPC_ResultType As String = ""
    Public Property DPC_ResultType() As String
        Get
            Return _DPC_ResultType
        End Get
        Set(ByVal value As String)
            _DPC_ResultType = value
        End Set
    End Property
    ''' <summary>
    ''' DPC_FIELDTYPE, DPC_ResultType and DPC_DROPDOWNDATA are kept as raw strings; the class
    ''' neither parses them nor checks that they agree with one another.
    ''' </summary>
    Private _DPC_FIELDTYPE As String = ""
    Public Property DPC_FIELDTYPE() As String
        Get
            Return _DPC_FIELDTYPE
        End Get
        Set(ByVal value As String)
            _DPC_FIELDTYPE = value
        End Set
    End Property
    Private _DPC_DROPDOWNDATA As String = ""
    Public Property DPC_DROPDOWNDATA() As String
        Get
            Return _DPC_DROPDOWNDATA
        End Get
        Set(ByVal value As String)
            _DPC_DROPDOWNDATA = value
        End Set
    End Property
End Class
