''' <summary>
''' Declares plain data holders used around GRN records: per-batch other charges, common charges,
''' approval and dispatch dates, payment marks, quotation enquiries with their master and detail
''' rows, PO approval levels and PO templates. Every property only stores and returns its backing
''' field, with no validation, conversion or events, so every rule on these values lives with the
''' code that fills and reads the objects. GRNPaymentDto and QuotationEnquiryDto are wrappers that
''' carry lists of the detail classes declared beside them. GRnApprovDispatch,
''' GRnApprovDispatchDetail and POApprove derive from DTO. Fields without an initializer start as
''' Nothing for strings and lists and as Date.MinValue for dates, while the others start with
''' explicit defaults such as "" or "N".
''' </summary>
Public Class GRNbatchOtherCharges

    ''' <summary>
    ''' _PUCslno, _PDCtype, _ItemCode, _ITCslno and _ChargesCode have no initializer, so they read
    ''' back as Nothing until set. The name, alias, Slno and CancelStatus fields below start as an
    ''' empty string instead, so callers must treat the two groups differently when testing for
    ''' "unset".
    ''' </summary>
    Dim _PUCslno As String
    'PUCslno
    Dim _PDCtype As String
    'PDCtype
    Dim _ItemCode As String
    Dim _ITCslno As String
    Dim _ChargesCode As String
    Dim _ChargesName As String = ""
    Dim _ChargesAlias As String = ""
    Dim _Slno As String = ""
    ''' <summary>
    ''' Amount is a Double with the default 0.0. Because Double is binary floating point, a sum such
    ''' as 0.1 + 0.2 comes out as 0.30000000000000004, so totals built from many charge amounts
    ''' should not be compared for exact equality.
    ''' </summary>
    Dim _Amount As Double
    Dim _CancelStatus As String = ""

    Public Property PUCslno() As String
        Get
            Return _PUCslno
        End Get
        Set(ByVal value As String)
            _PUCslno = value
        End Set
    End Property
    Public Property PDCtype() As String
        Get
            Return _PDCtype
        End Get
        Set(ByVal value As String)
            _PDCtype = value
        End Set
    End Property
    Public Property ItemCode() As String
        Get
            Return _ItemCode
        End Get
        Set(ByVal value As String)
            _ItemCode = value
        End Set
    End Property
    Public Property ITCslno() As String
        Get
            Return _ITCslno
        End Get
        Set(ByVal value As String)
            _ITCslno = value
        End Set
    End Property
    Public Property ChargesCode() As String
        Get
            Return _ChargesCode
        End Get
        Set(ByVal value As String)
            _ChargesCode = value
        End Set
    End Property
    Public Property ChargesName() As String
        Get
            Return _ChargesName
        End Get
        Set(ByVal value As String)
            _ChargesName = value
        End Set
    End Property
    Public Property ChargesAlias() As String
        Get
            Return _ChargesAlias
        End Get
        Set(ByVal value As String)
            _ChargesAlias = value
        End Set
    End Property
    Public Property Slno() As String
        Get
            Return _Slno
        End Get
        Set(ByVal value As String)
            _Slno = value
        End Set
    End Property
    Public Property Amount() As Double
        Get
            Return _Amount
        End Get
        Set(ByVal value As Double)
            _Amount = value
        End Set
    End Property
    Public Property CancelStatus() As String
        Get
            Return _CancelStatus
        End Get
        Set(ByVal value As String)
            _CancelStatus = value
        End Set
    End Property

End Class
''' <summary>
''' Unlike GRNbatchOtherCharges, this class carries no item or batch key and adds a date, a charge
''' type and a store code instead. No field has an initializer, so every string starts as Nothing
''' and PUD_DATE starts as Date.MinValue.
''' </summary>
Public Class GRNCommonCharges
    Dim _PUC_SLNO As String
    Dim _PUD_DATE As Date
    Dim _CH_CODE As String
    Dim _CHC_TYPE As String
    ''' <summary>
    ''' The amount is kept as a String, not a number, so callers must parse it before any
    ''' arithmetic; for example, "12.50" has to become 12.5 before it can be added to another
    ''' charge.
    ''' </summary>
    Dim _PUN_AMOUNT As String
    Dim _PUC_CANCEL As String
    Dim _ST_CODE As String
    Dim _PUC_MHCODE As String
    ''' <summary>
    ''' This flag is a String rather than a Boolean, so any text is accepted, and readers must
    ''' compare it against the exact flag text the writer used.
    ''' </summary>
    Dim _CHC_EXCLUDESTOCKVAL As String

    Public Property PUC_SLNO() As String
        Get
            Return _PUC_SLNO
        End Get
        Set(ByVal value As String)
            _PUC_SLNO = value
        End Set
    End Property
    Public Property PUD_DATE() As Date
        Get
            Return _PUD_DATE
        End Get
        Set(ByVal value As Date)
            _PUD_DATE = value
        End Set
    End Property

    Public Property CH_CODE() As String
        Get
            Return _CH_CODE
        End Get
        Set(ByVal value As String)
            _CH_CODE = value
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

    Public Property PUN_AMOUNT() As String
        Get
            Return _PUN_AMOUNT
        End Get
        Set(ByVal value As String)
            _PUN_AMOUNT = value
        End Set
    End Property

    Public Property PUC_CANCEL() As String
        Get
            Return _PUC_CANCEL
        End Get
        Set(ByVal value As String)
            _PUC_CANCEL = value
        End Set
    End Property

    Public Property ST_CODE() As String
        Get
            Return _ST_CODE
        End Get
        Set(ByVal value As String)
            _ST_CODE = value
        End Set
    End Property

    Public Property PUC_MHCODE() As String
        Get
            Return _PUC_MHCODE
        End Get
        Set(ByVal value As String)
            _PUC_MHCODE = value
        End Set
    End Property

    'CHC_EXCLUDESTOCKVAL
    Public Property CHC_EXCLUDESTOCKVAL() As String
        Get
            Return _CHC_EXCLUDESTOCKVAL
        End Get
        Set(ByVal value As String)
            _CHC_EXCLUDESTOCKVAL = value
        End Set
    End Property

End Class
''' <summary>
''' Pairs a PUCSLNO key with a single date. ApprovDispatchDate has no initializer, and Date is a
''' value type, so an object never given a date reports Date.MinValue (1 January of year 1) rather
''' than Nothing; readers can test for that value to spot an unset date.
''' </summary>
Public NotInheritable Class GRnApprovDispatch
    Inherits DTO
    Private _PUCSLNO As String = ""
    Public Property PUCSLNO() As String
        Get
            Return _PUCSLNO
        End Get
        Set(ByVal value As String)
            _PUCSLNO = value
        End Set
    End Property
    Private _ApprovDispatchDate As Date
    Public Property ApprovDispatchDate() As Date
        Get
            Return _ApprovDispatchDate
        End Get
        Set(ByVal value As Date)
            _ApprovDispatchDate = value
        End Set
    End Property
End Class
''' <summary>
''' Wraps a list of payment rows. _itemlist starts as Nothing, so a caller must assign a list before
''' adding rows. The setter stores the given list reference, so later changes made to that list
''' through another variable also show through itemlist.
''' </summary>
Public NotInheritable Class GRNPaymentDto
    Private _itemlist As List(Of GRNPaymentDetailsDto)
    Public Property itemlist() As List(Of GRNPaymentDetailsDto)
        Get
            Return _itemlist
        End Get
        Set(ByVal value As List(Of GRNPaymentDetailsDto))
            _itemlist = value
        End Set
    End Property
End Class
Public NotInheritable Class GRNPaymentDetailsDto

    'PucSlno
    Private _PucSlno As String = ""
    Public Property PucSlno() As String
        Get
            Return _PucSlno
        End Get
        Set(ByVal value As String)
            _PucSlno = value
        End Set
    End Property
    'PaidStatus
    Private _PaidStatus As String = "N"
    ''' <summary>
    ''' A new row holds "N" here and empty strings in the other three fields, so PaidStatus is the
    ''' only field with a non-empty default.
    ''' </summary>
    Public Property PaidStatus() As String
        Get
            Return _PaidStatus
        End Get
        Set(ByVal value As String)
            _PaidStatus = value
        End Set
    End Property
    'Paidmarkuser
    Private _Paidmarkuser As String = ""
    Public Property Paidmarkuser() As String
        Get
            Return _Paidmarkuser
        End Get
        Set(ByVal value As String)
            _Paidmarkuser = value
        End Set
    End Property
    'Remarks
    Private _Remarks As String = ""
    Public Property Remarks() As String
        Get
            Return _Remarks
        End Get
        Set(ByVal value As String)
            _Remarks = value
        End Set
    End Property
End Class
''' <summary>
''' Carries master rows and detail rows as two separate lists, and both start as Nothing. Nothing in
''' these classes ties a detail row to its master, because QuotationEnquiryDtlsDto has no qec_slno
''' or qe_no field; any pairing depends on list order or on the caller.
''' </summary>
Public NotInheritable Class QuotationEnquiryDto
    Private _masterlist As List(Of QuotationEnquiryMstDto)
    Public Property masterlist() As List(Of QuotationEnquiryMstDto)
        Get
            Return _masterlist
        End Get
        Set(ByVal value As List(Of QuotationEnquiryMstDto))
            _masterlist = value
        End Set
    End Property

    Private _itemlist As List(Of QuotationEnquiryDtlsDto)
    Public Property itemlist() As List(Of QuotationEnquiryDtlsDto)
        Get
            Return _itemlist
        End Get
        Set(ByVal value As List(Of QuotationEnquiryDtlsDto))
            _itemlist = value
        End Set
    End Property

End Class
''' <summary>
''' Every field starts as an empty string except qec_cancel, which starts as "N". A newly created
''' master row is therefore non-empty only in its cancel flag.
''' </summary>
Public NotInheritable Class QuotationEnquiryMstDto
    'qec_slno
    Private _qec_slno As String = ""
    Public Property qec_slno() As String
        Get
            Return _qec_slno
        End Get
        Set(ByVal value As String)
            _qec_slno = value
        End Set
    End Property
    'qe_no
    Private _qe_no As String = ""
    Public Property qe_no() As String
        Get
            Return _qe_no
        End Get
        Set(ByVal value As String)
            _qe_no = value
        End Set
    End Property
    'st_code
    Private _st_code As String = ""
    Public Property st_code() As String
        Get
            Return _st_code
        End Get
        Set(ByVal value As String)
            _st_code = value
        End Set
    End Property
    'su_code
    Private _su_code As String = ""
    Public Property su_code() As String
        Get
            Return _su_code
        End Get
        Set(ByVal value As String)
            _su_code = value
        End Set
    End Property
    'qec_remarks
    Private _qec_remarks As String = ""
    Public Property qec_remarks() As String
        Get
            Return _qec_remarks
        End Get
        Set(ByVal value As String)
            _qec_remarks = value
        End Set
    End Property
    'us_code
    Private _us_code As String = ""
    Public Property us_code() As String
        Get
            Return _us_code
        End Get
        Set(ByVal value As String)
            _us_code = value
        End Set
    End Property
    'mh_code
    Private _mh_code As String = ""
    Public Property mh_code() As String
        Get
            Return _mh_code
        End Get
        Set(ByVal value As String)
            _mh_code = value
        End Set
    End Property


    ''' <summary>
    ''' editreason is an ordinary String with an empty default. No setter in this class fills it, so
    ''' it stays empty unless the caller assigns it.
    ''' </summary>
    Private _editreason As String = ""
    Public Property editreason() As String
        Get
            Return _editreason
        End Get
        Set(ByVal value As String)
            _editreason = value
        End Set
    End Property


    'qec_cancel
    Private _qec_cancel As String = "N"
    Public Property qec_cancel() As String
        Get
            Return _qec_cancel
        End Get
        Set(ByVal value As String)
            _qec_cancel = value
        End Set
    End Property
End Class
''' <summary>
''' Each detail row keeps its own qec_cancel flag, also defaulting to "N", separate from the master
''' row's flag. Setting one does not change the other.
''' </summary>
Public NotInheritable Class QuotationEnquiryDtlsDto

    'qec_cancel
    Private _qec_cancel As String = "N"
    Public Property qec_cancel() As String
        Get
            Return _qec_cancel
        End Get
        Set(ByVal value As String)
            _qec_cancel = value
        End Set
    End Property

    'it_code
    Private _it_code As String = ""
    Public Property it_code() As String
        Get
            Return _it_code
        End Get
        Set(ByVal value As String)
            _it_code = value
        End Set
    End Property


    'qdc_purtype
    Private _qdc_purtype As String = "N"
    ''' <summary>
    ''' qdc_purtype defaults to "N" rather than to an empty string, so an unset row still carries a
    ''' value that readers cannot tell apart from an explicit "N".
    ''' </summary>
    Public Property qdc_purtype() As String
        Get
            Return _qdc_purtype
        End Get
        Set(ByVal value As String)
            _qdc_purtype = value
        End Set
    End Property

    ''' <summary>
    ''' The quantity is a Double defaulting to 0, while qdn_srno below is an Integer. A fractional
    ''' quantity such as 2.5 is therefore kept as is, but a row number is always a whole number.
    ''' </summary>
    Private _qdn_qty As Double = 0
    Public Property qdn_qty() As Double
        Get
            Return _qdn_qty
        End Get
        Set(ByVal value As Double)
            _qdn_qty = value
        End Set
    End Property

    Private _qdn_srno As Integer = 0
    Public Property qdn_srno() As Integer
        Get
            Return _qdn_srno
        End Get
        Set(ByVal value As Integer)
            _qdn_srno = value
        End Set
    End Property

End Class
''' <summary>
''' Holds approval state for one POC_SLNO. The three Integer levels default to 0 and Rejected
''' defaults to False. The setters store any value they are given, so keeping ApprovingLevel and
''' AppCompletedLevel within TotApprovalLevel is left to the callers. For example, a three-level
''' approval with two levels done holds TotApprovalLevel 3 and AppCompletedLevel 2 only because the
''' caller set them.
''' </summary>
Public NotInheritable Class POApprove
    Inherits DTO

    Private _PO_APPR_USR As String = ""
    Public Property PO_APPR_USR() As String
        Get
            Return _PO_APPR_USR
        End Get
        Set(ByVal value As String)
            _PO_APPR_USR = value
        End Set
    End Property

    Private _POC_APPREMARK As String = ""
    Public Property POC_APPREMARK() As String
        Get
            Return _POC_APPREMARK
        End Get
        Set(ByVal value As String)
            _POC_APPREMARK = value
        End Set
    End Property

    Private _POC_SLNO As String = ""
    Public Property POC_SLNO() As String
        Get
            Return _POC_SLNO
        End Get
        Set(ByVal value As String)
            _POC_SLNO = value
        End Set
    End Property

    Private _AppCompletedLevel As Integer
    Public Property AppCompletedLevel() As Integer
        Get
            Return _AppCompletedLevel
        End Get
        Set(ByVal value As Integer)
            _AppCompletedLevel = value
        End Set
    End Property

    Private _TotApprovalLevel As Integer
    Public Property TotApprovalLevel() As Integer
        Get
            Return _TotApprovalLevel
        End Get
        Set(ByVal value As Integer)
            _TotApprovalLevel = value
        End Set
    End Property

    Private _ApprovingLevel As Integer
    Public Property ApprovingLevel() As Integer
        Get
            Return _ApprovingLevel
        End Get
        Set(ByVal value As Integer)
            _ApprovingLevel = value
        End Set
    End Property

    ''' <summary>
    ''' Rejected is independent of the level counts. A rejected object can still show any
    ''' AppCompletedLevel, so readers must check this flag separately.
    ''' </summary>
    Private _Rejected As Boolean = False
    Public Property Rejected() As Boolean
        Get
            Return _Rejected
        End Get
        Set(ByVal value As Boolean)
            _Rejected = value
        End Set
    End Property
End Class

''' <summary>
''' Adds it_code and ITC_BATCHNo to the same key and date that GRnApprovDispatch carries. It is a
''' separate class rather than a subclass, because GRnApprovDispatch is NotInheritable, so values
''' are not shared between the two types and must be set on each.
''' </summary>
Public NotInheritable Class GRnApprovDispatchDetail
    Inherits DTO
    Private _PUCSLNO As String = ""
    Public Property PUCSLNO() As String
        Get
            Return _PUCSLNO
        End Get
        Set(ByVal value As String)
            _PUCSLNO = value
        End Set
    End Property

    Private _it_code As String = ""
    Public Property it_code() As String
        Get
            Return _it_code
        End Get
        Set(ByVal value As String)
            _it_code = value
        End Set
    End Property

    Private _ITC_BATCHNo As String = ""
    Public Property ITC_BATCHNo() As String
        Get
            Return _ITC_BATCHNo
        End Get
        Set(ByVal value As String)
            _ITC_BATCHNo = value
        End Set
    End Property

    ''' <summary>
    ''' Like the header class, this date has no initializer and reads as Date.MinValue until it is
    ''' set.
    ''' </summary>
    Private _ApprovDispatchDate As Date
    Public Property ApprovDispatchDate() As Date
        Get
            Return _ApprovDispatchDate
        End Get
        Set(ByVal value As Date)
            _ApprovDispatchDate = value
        End Set
    End Property
End Class
''' <summary>
''' TemplateId starts at 0 and Status starts at "Y", so a newly created template carries "Y" before
''' any status is assigned. TemplateData is an arbitrary string that this class stores without
''' parsing.
''' </summary>
Public Class POTemplate

    'TemplateId
    Private _TemplateId As Integer = 0
    Public Property TemplateId() As Integer
        Get
            Return _TemplateId
        End Get
        Set(ByVal value As Integer)
            _TemplateId = value
        End Set
    End Property
    'TemplateName
    Private _TemplateName As String = ""
    Public Property TemplateName() As String
        Get
            Return _TemplateName
        End Get
        Set(ByVal value As String)
            _TemplateName = value
        End Set
    End Property
    'TemplateData
    Private _TemplateData As String = ""
    Public Property TemplateData() As String
        Get
            Return _TemplateData
        End Get
        Set(ByVal value As String)
            _TemplateData = value
        End Set
    End Property
    'UserCode
    Private _UserCode As String = ""
    Public Property UserCode() As String
        Get
            Return _UserCode
        End Get
        Set(ByVal value As String)
            _UserCode = value
        End Set
    End Property
    'Status
    Private _Status As String = "Y"
    Public Property Status() As String
        Get
            Return _Status
        End Get
        Set(ByVal value As String)
            _Status = value
        End Set
    End Property

End Class
