''' <summary>
''' Carries one refund record, derived from DTO: its number and dates, serial numbers, amount,
''' financial year, cancel and printed flags and the entering user. It also holds payment details
''' such as cheque number, cheque date, bank and card authorisation code. Each string starts as ""
''' and RFN_AMT as 0.0, while the three Date properties start at Date.MinValue because they have no
''' initializer. Setters store whatever they receive with no checks and no link between fields, so
''' RFC_CHEQDATE keeps its default even when RFC_CHEQUNO is filled.
''' </summary>
Public Class OPRefundDto
    Inherits DTO
    Private _CN_CODE As String = ""
    Public Property CN_CODE() As String
        Get
            Return _CN_CODE
        End Get
        Set(ByVal value As String)
            _CN_CODE = value
        End Set
    End Property

    Private _RF_NO As String = ""
    Public Property RF_NO() As String
        Get
            Return _RF_NO
        End Get
        Set(ByVal value As String)
            _RF_NO = value
        End Set
    End Property

    Private _RFD_DATE As Date
    Public Property RFD_DATE() As Date
        Get
            Return _RFD_DATE
        End Get
        Set(ByVal value As Date)
            _RFD_DATE = value
        End Set
    End Property

    Private _RFC_CACR As String = ""
    Public Property RFC_CACR() As String
        Get
            Return _RFC_CACR
        End Get
        Set(ByVal value As String)
            _RFC_CACR = value
        End Set
    End Property

    ''' <summary>
    ''' RFC_SLNO and AR_SLNO are separate strings. As text they order lexically, so "10" sorts
    ''' before "9" unless the values are padded to equal length.
    ''' </summary>
    Private _RFC_SLNO As String = ""
    Public Property RFC_SLNO() As String
        Get
            Return _RFC_SLNO
        End Get
        Set(ByVal value As String)
            _RFC_SLNO = value
        End Set
    End Property

    Private _AR_SLNO As String = ""
    Public Property AR_SLNO() As String
        Get
            Return _AR_SLNO
        End Get
        Set(ByVal value As String)
            _AR_SLNO = value
        End Set
    End Property

    ''' <summary>
    ''' Double with no sign check; the class does not require the refund amount to be positive or to
    ''' match any other value.
    ''' </summary>
    Private _RFN_AMT As Double = 0.0
    Public Property RFN_AMT() As Double
        Get
            Return _RFN_AMT
        End Get
        Set(ByVal value As Double)
            _RFN_AMT = value
        End Set
    End Property

    ''' <summary>
    ''' Financial year is free text and is not derived from RFD_DATE; nothing here keeps the two
    ''' consistent.
    ''' </summary>
    Private _RFC_FINYEAR As String = ""
    Public Property RFC_FINYEAR() As String
        Get
            Return _RFC_FINYEAR
        End Get
        Set(ByVal value As String)
            _RFC_FINYEAR = value
        End Set
    End Property

    Private _RFC_CANCEL As String = ""
    Public Property RFC_CANCEL() As String
        Get
            Return _RFC_CANCEL
        End Get
        Set(ByVal value As String)
            _RFC_CANCEL = value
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

    Private _BL_CODE As String = ""
    Public Property BL_CODE() As String
        Get
            Return _BL_CODE
        End Get
        Set(ByVal value As String)
            _BL_CODE = value
        End Set
    End Property

    Private _RFC_CHEQUNO As String = ""
    Public Property RFC_CHEQUNO() As String
        Get
            Return _RFC_CHEQUNO
        End Get
        Set(ByVal value As String)
            _RFC_CHEQUNO = value
        End Set
    End Property

    ''' <summary>
    ''' Cheque date defaults to Date.MinValue and keeps that value for a refund with no cheque
    ''' unless a caller assigns one.
    ''' </summary>
    Private _RFC_CHEQDATE As Date
    Public Property RFC_CHEQDATE() As Date
        Get
            Return _RFC_CHEQDATE
        End Get
        Set(ByVal value As Date)
            _RFC_CHEQDATE = value
        End Set
    End Property

    Private _RFC_BANK As String = ""
    Public Property RFC_BANK() As String
        Get
            Return _RFC_BANK
        End Get
        Set(ByVal value As String)
            _RFC_BANK = value
        End Set
    End Property

    Private _MH_CODE As String = ""
    Public Property MH_CODE() As String
        Get
            Return _MH_CODE
        End Get
        Set(ByVal value As String)
            _MH_CODE = value
        End Set
    End Property

    ''' <summary>
    ''' A second date alongside RFD_DATE. The two are independent and both default to Date.MinValue,
    ''' so setting one never changes the other.
    ''' </summary>
    Private _RFD_EDDATE As Date
    Public Property RFD_EDDATE() As Date
        Get
            Return _RFD_EDDATE
        End Get
        Set(ByVal value As Date)
            _RFD_EDDATE = value
        End Set
    End Property

    ''' <summary>
    ''' The printed flag starts at "" and has no allowed values defined here, so readers decide
    ''' which text counts as printed.
    ''' </summary>
    Private _RFC_PRINTED As String = ""
    Public Property RFC_PRINTED() As String
        Get
            Return _RFC_PRINTED
        End Get
        Set(ByVal value As String)
            _RFC_PRINTED = value
        End Set
    End Property

    Private _RFC_CCAUTHCODE As String = ""
    Public Property RFC_CCAUTHCODE() As String
        Get
            Return _RFC_CCAUTHCODE
        End Get
        Set(ByVal value As String)
            _RFC_CCAUTHCODE = value
        End Set
    End Property

    ''' <summary>
    ''' The remaining properties use mixed-case names (Ip_No, Bkc_Code, Rfc_Description, Sw_Code)
    ''' but behave like the upper-case ones: each starts as "" and stores input unchanged.
    ''' </summary>
    Private _Ip_No As String = ""
    Public Property Ip_No() As String
        Get
            Return _Ip_No
        End Get
        Set(ByVal value As String)
            _Ip_No = value
        End Set
    End Property

    Private _Bkc_Code As String = ""
    Public Property Bkc_Code() As String
        Get
            Return _Bkc_Code
        End Get
        Set(ByVal value As String)
            _Bkc_Code = value
        End Set
    End Property

    Private _Rfc_Description As String = ""
    Public Property Rfc_Description() As String
        Get
            Return _Rfc_Description
        End Get
        Set(ByVal value As String)
            _Rfc_Description = value
        End Set
    End Property

    Private _Sw_Code As String = ""
    Public Property Sw_Code() As String
        Get
            Return _Sw_Code
        End Get
        Set(ByVal value As String)
            _Sw_Code = value
        End Set
    End Property

End Class
