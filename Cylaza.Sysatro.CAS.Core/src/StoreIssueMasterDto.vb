''' <summary>
''' 	MsStoreIssue business object (ORM persistent class)
''' </summary>
Public NotInheritable Class StoreIssueMasterDto
    Inherits DTO
    ''' <summary>
    ''' String fields start as "", so an unset header value reads as empty text rather than Nothing.
    ''' </summary>
    Private _SIC_ISSUEDBY As String = ""
    Private _SIC_RECVDBY As String = ""
    Private _SIC_MANINNO As String = ""
    Private _SI_NO As String = ""
    ''' <summary>
    ''' SID_DATE and SRD_DATE have no initializer and read as DateTime.MinValue until assigned.
    ''' </summary>
    Private _SID_DATE As DateTime
    Private _SRD_DATE As DateTime
    Private _OU_CODE As String = ""
    ''' <summary>
    ''' SIN_AMOUNT is text and is not computed from the detail rows. Nothing here sums the values in
    ''' SIC_DETL, so keeping them consistent is up to the caller.
    ''' </summary>
    Private _SIN_AMOUNT As String = ""
    Private _SIC_SLNO As String = ""
    ''' <summary>
    ''' SIC_CANCEL holds free text, and no allowed values are enforced in this class.
    ''' </summary>
    Private _SIC_CANCEL As String = ""
    Private _SR_NO As String = ""
    Private _SIC_MARK As String = ""
    ''' <summary>
    ''' SIC_FINYEAR is stored as given and is not derived from SID_DATE.
    ''' </summary>
    Private _SIC_FINYEAR As String = ""
    Private _OUC_STOCK As String = ""
    Private _ST_CODE As String = ""
    Private _SIC_MHCODE As String = ""
    ''' <summary>
    ''' These destination codes are not copied into or read from the matching fields on each
    ''' StoreIssueDetailDTO.
    ''' </summary>
    Private _SIC_DESTSTCODE As String = ""
    Private _SIC_DESTMHCODE As String = ""

    ''' <summary>
    ''' Unlike the list in StoreRequisitionDto, this one has no initializer, so SIC_DETL is Nothing
    ''' on a new instance. Calling Add or iterating it before assigning a list throws a
    ''' NullReferenceException.
    ''' </summary>
    Private _SIC_DETL As List(Of StoreIssueDetailDTO)

    Public Property SIC_ISSUEDBY As String
        Get
            Return _SIC_ISSUEDBY
        End Get
        Set(value As String)
            _SIC_ISSUEDBY = value
        End Set
    End Property

    Public Property SIC_RECVDBY As String
        Get
            Return _SIC_RECVDBY
        End Get
        Set(value As String)
            _SIC_RECVDBY = value
        End Set
    End Property

    Public Property SIC_MANINNO As String
        Get
            Return _SIC_MANINNO
        End Get
        Set(value As String)
            _SIC_MANINNO = value
        End Set
    End Property

    Public Property SI_NO As String
        Get
            Return _SI_NO
        End Get
        Set(value As String)
            _SI_NO = value
        End Set
    End Property

    Public Property SID_DATE As DateTime
        Get
            Return _SID_DATE
        End Get
        Set(value As DateTime)
            _SID_DATE = value
        End Set
    End Property

    Public Property SRD_DATE As DateTime
        Get
            Return _SRD_DATE
        End Get
        Set(value As DateTime)
            _SRD_DATE = value
        End Set
    End Property

    Public Property OU_CODE As String
        Get
            Return _OU_CODE
        End Get
        Set(value As String)
            _OU_CODE = value
        End Set
    End Property

    Public Property SIN_AMOUNT As String
        Get
            Return _SIN_AMOUNT
        End Get
        Set(value As String)
            _SIN_AMOUNT = value
        End Set
    End Property

    Public Property SIC_SLNO As String
        Get
            Return _SIC_SLNO
        End Get
        Set(value As String)
            _SIC_SLNO = value
        End Set
    End Property

    Public Property SIC_CANCEL As String
        Get
            Return _SIC_CANCEL
        End Get
        Set(value As String)
            _SIC_CANCEL = value
        End Set
    End Property

    Public Property SR_NO As String
        Get
            Return _SR_NO
        End Get
        Set(value As String)
            _SR_NO = value
        End Set
    End Property

    Public Property SIC_MARK As String
        Get
            Return _SIC_MARK
        End Get
        Set(value As String)
            _SIC_MARK = value
        End Set
    End Property

    Public Property SIC_FINYEAR As String
        Get
            Return _SIC_FINYEAR
        End Get
        Set(value As String)
            _SIC_FINYEAR = value
        End Set
    End Property

    Public Property OUC_STOCK As String
        Get
            Return _OUC_STOCK
        End Get
        Set(value As String)
            _OUC_STOCK = value
        End Set
    End Property

    Public Property ST_CODE As String
        Get
            Return _ST_CODE
        End Get
        Set(value As String)
            _ST_CODE = value
        End Set
    End Property

    Public Property SIC_MHCODE As String
        Get
            Return _SIC_MHCODE
        End Get
        Set(value As String)
            _SIC_MHCODE = value
        End Set
    End Property
    Public Property SIC_DESTSTCODE As String
        Get
            Return _SIC_DESTSTCODE
        End Get
        Set(value As String)
            _SIC_DESTSTCODE = value
        End Set
    End Property

    Public Property SIC_DESTMHCODE As String
        Get
            Return _SIC_DESTMHCODE
        End Get
        Set(value As String)
            _SIC_DESTMHCODE = value
        End Set
    End Property

    ''' <summary>
    ''' The setter keeps the caller's list reference itself. Items added or removed later through
    ''' that reference show up here, and assigning Nothing puts the property back in its unset
    ''' state.
    ''' </summary>
    Public Property SIC_DETL As List(Of StoreIssueDetailDTO)
        Get
            Return _SIC_DETL
        End Get
        Set(value As List(Of StoreIssueDetailDTO))
            _SIC_DETL = value
        End Set
    End Property

End Class
