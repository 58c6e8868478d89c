''' <summary>
''' Holds one row of twenty values, mostly strings, through plain get and set properties with no
''' base type and no checks. The DisbillpayeeallocList on DisbillpayeeallocDtomast holds objects of
''' this type. No field has an initializer, so unset strings read as Nothing rather than as empty
''' text, and the two date fields read as the Date default.
''' </summary>
Public Class DisbillpayeeallocDto
    ''' <summary>
    ''' Because these strings start as Nothing, calling Trim or Length on an unset one throws
    ''' NullReferenceException, while the VB = comparison treats Nothing as equal to an empty
    ''' string.
    ''' </summary>
    Private _DPC_SLNO As String
    Private _DPD_DATE As Date
    Private _DP_NO As String
    Private _PT_NO As String
    Private _IP_NO As String
    ''' <summary>
    ''' DMC_SLNO and DMC_CACR also exist on DisbillpayeeallocDtomast; each row keeps its own copy,
    ''' and nothing here keeps it equal to the parent object's value.
    ''' </summary>
    Private _DMC_SLNO As String
    Private _DMC_CACR As String
    Private _DPN_ROWSLNO As String
    Private _CU_CODE As String
    ''' <summary>
    ''' DPN_CREDIT and DPN_PTPAYABLE are strings, so any sum needs a conversion first. Under a
    ''' culture with a period as the decimal separator, CDbl("150.50") gives 150.5, while CDbl("")
    ''' throws InvalidCastException.
    ''' </summary>
    Private _DPN_CREDIT As String
    Private _DPN_PTPAYABLE As String
    ''' <summary>
    ''' Date and DateTime name the same .NET type, so DPD_DATE and DPD_EDDATE behave identically
    ''' despite the different keyword.
    ''' </summary>
    Private _DPD_EDDATE As DateTime
    Private _US_CODE As String
    Private _CN_CODE As String
    ''' <summary>
    ''' DPC_FINYEAR is stored as given; nothing checks it against DPD_DATE.
    ''' </summary>
    Private _DPC_FINYEAR As String
    Private _MH_CODE As String
    ''' <summary>
    ''' DPC_STAFFCREDIT and DPC_EMPCODE are independent strings; setting one does not require or
    ''' clear the other.
    ''' </summary>
    Private _DPC_STAFFCREDIT As String
    Private _DPC_EMPCODE As String
    Private _DPC_REMARKS As String
    Private _HIC_SLNO As String

    Public Property DPC_SLNO() As String
        Get
            Return _DPC_SLNO
        End Get
        Set(ByVal value As String)
            _DPC_SLNO = value
        End Set
    End Property
    Public Property DPD_DATE() As Date
        Get
            Return _DPD_DATE
        End Get
        Set(ByVal value As Date)
            _DPD_DATE = value
        End Set
    End Property
    Public Property DP_NO() As String
        Get
            Return _DP_NO
        End Get
        Set(ByVal value As String)
            _DP_NO = value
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
    Public Property IP_NO() As String
        Get
            Return _IP_NO
        End Get
        Set(ByVal value As String)
            _IP_NO = value
        End Set
    End Property
    Public Property DMC_SLNO() As String
        Get
            Return _DMC_SLNO
        End Get
        Set(ByVal value As String)
            _DMC_SLNO = value
        End Set
    End Property
    Public Property DMC_CACR() As String
        Get
            Return _DMC_CACR
        End Get
        Set(ByVal value As String)
            _DMC_CACR = value
        End Set
    End Property
    Public Property DPN_ROWSLNO() As String
        Get
            Return _DPN_ROWSLNO
        End Get
        Set(ByVal value As String)
            _DPN_ROWSLNO = value
        End Set
    End Property
    Public Property CU_CODE() As String
        Get
            Return _CU_CODE
        End Get
        Set(ByVal value As String)
            _CU_CODE = value
        End Set
    End Property
    Public Property DPN_CREDIT() As String
        Get
            Return _DPN_CREDIT
        End Get
        Set(ByVal value As String)
            _DPN_CREDIT = value
        End Set
    End Property
    Public Property DPN_PTPAYABLE() As String
        Get
            Return _DPN_PTPAYABLE
        End Get
        Set(ByVal value As String)
            _DPN_PTPAYABLE = value
        End Set
    End Property
    Public Property DPD_EDDATE() As DateTime
        Get
            Return _DPD_EDDATE
        End Get
        Set(ByVal value As DateTime)
            _DPD_EDDATE = value
        End Set
    End Property
    Public Property US_CODE() As String
        Get
            Return _US_CODE
        End Get
        Set(ByVal value As String)
            _US_CODE = value
        End Set
    End Property
    Public Property CN_CODE() As String
        Get
            Return _CN_CODE
        End Get
        Set(ByVal value As String)
            _CN_CODE = value
        End Set
    End Property
    Public Property DPC_FINYEAR() As String
        Get
            Return _DPC_FINYEAR
        End Get
        Set(ByVal value As String)
            _DPC_FINYEAR = value
        End Set
    End Property
    Public Property MH_CODE() As String
        Get
            Return _MH_CODE
        End Get
        Set(ByVal value As String)
            _MH_CODE = value
        End Set
    End Property
    Public Property DPC_STAFFCREDIT() As String
        Get
            Return _DPC_STAFFCREDIT
        End Get
        Set(ByVal value As String)
            _DPC_STAFFCREDIT = value
        End Set
    End Property
    Public Property DPC_EMPCODE() As String
        Get
            Return _DPC_EMPCODE
        End Get
        Set(ByVal value As String)
            _DPC_EMPCODE = value
        End Set
    End Property
    Public Property DPC_REMARKS() As String
        Get
            Return _DPC_REMARKS
        End Get
        Set(ByVal value As String)
            _DPC_REMARKS = value
        End Set
    End Property
    Public Property HIC_SLNO() As String
        Get
            Return _HIC_SLNO
        End Get
        Set(ByVal value As String)
            _HIC_SLNO = value
        End Set
    End Property
End Class
