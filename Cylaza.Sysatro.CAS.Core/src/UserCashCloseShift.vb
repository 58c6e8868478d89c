''' <summary>
''' Holds one record's values as properties over private fields, with no behaviour beyond get and
''' set. The four string fields are initialised to empty strings, so they read as non-null even when
''' never assigned. The two dates read as DateTime.MinValue until they are set.
''' </summary>
Public Class UserCashCloseShift
    Private _CashClose_us_code As String = ""
    ''' <summary>
    ''' No code here requires the end date to fall after the start date; both are stored exactly as
    ''' given.
    ''' </summary>
    Private _CashClose_ucd_stdate As DateTime
    Private _CashClose_ucd_eddate As DateTime
    ''' <summary>
    ''' CashClose_ucc_status accepts any string, and no setter limits it to a fixed set of values.
    ''' </summary>
    Private _CashClose_ucc_status As String = ""
    Private _CashClose_cmc_slno As String = ""
    Private _CashClose_mh_code As String = ""

#Region "Properties"
    Public Property CashClose_us_code() As String
        Get
            Return _CashClose_us_code
        End Get
        Set(ByVal value As String)
            _CashClose_us_code = value
        End Set
    End Property
    Public Property CashClose_ucd_stdate() As DateTime
        Get
            Return _CashClose_ucd_stdate
        End Get
        Set(ByVal value As DateTime)
            _CashClose_ucd_stdate = value
        End Set
    End Property
    Public Property CashClose_ucd_eddate() As DateTime
        Get
            Return _CashClose_ucd_eddate
        End Get
        Set(ByVal value As DateTime)
            _CashClose_ucd_eddate = value
        End Set
    End Property
    Public Property CashClose_ucc_status() As String
        Get
            Return _CashClose_ucc_status
        End Get
        Set(ByVal value As String)
            _CashClose_ucc_status = value
        End Set
    End Property
    Public Property CashClose_cmc_slno() As String
        Get
            Return _CashClose_cmc_slno
        End Get
        Set(ByVal value As String)
            _CashClose_cmc_slno = value
        End Set
    End Property

    Public Property CashClose_mh_code() As String
        Get
            Return _CashClose_mh_code
        End Get
        Set(ByVal value As String)
            _CashClose_mh_code = value
        End Set
    End Property
#End Region

End Class
