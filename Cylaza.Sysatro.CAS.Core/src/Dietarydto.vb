''' <summary>
''' Holds a booking header with configuration flags and a list of booking lines, along with three
''' small standalone records for cancellation and marking. Every type is a set of plain properties
''' over private fields with no behaviour. Most String fields start as String.Empty, DateTime fields
''' start as DateTime.MinValue, and the line list is created empty with the instance. Values are
''' stored as given, so any parsing, flag interpretation and cross-field consistency is left to the
''' code that fills or reads these objects.
''' </summary>
Public Class Dietarydto
    Inherits DTO
    ''' <summary>
    ''' PATNO and PT_NO are separate fields. Assigning one leaves the other unchanged, so a caller
    ''' must set whichever one its consumer reads.
    ''' </summary>
    Private _PATNO As String = String.Empty
    Public Property PATNO() As String
        Get
            Return _PATNO
        End Get
        Set(ByVal value As String)
            _PATNO = value
        End Set
    End Property
    Private _IP_NO As String = String.Empty
    Public Property IP_NO() As String
        Get
            Return _IP_NO
        End Get
        Set(ByVal value As String)
            _IP_NO = value
        End Set
    End Property

    Private _DTC_DESC As String = String.Empty
    Public Property DTC_DESC() As String
        Get
            Return _DTC_DESC
        End Get
        Set(ByVal value As String)
            _DTC_DESC = value
        End Set
    End Property
    Private _US_CODE As String = String.Empty
    Public Property US_CODE() As String
        Get
            Return _US_CODE
        End Get
        Set(ByVal value As String)
            _US_CODE = value
        End Set
    End Property
    ''' <summary>
    ''' DTC_MHCODE is stored apart from MHCode further down, and the two are never synchronised.
    ''' </summary>
    Private _DTC_MHCODE As String = String.Empty
    Public Property DTC_MHCODE() As String
        Get
            Return _DTC_MHCODE
        End Get
        Set(ByVal value As String)
            _DTC_MHCODE = value
        End Set
    End Property

    Private _DTC_CANCEL As String = String.Empty
    Public Property DTC_CANCEL() As String
        Get
            Return _DTC_CANCEL
        End Get
        Set(ByVal value As String)
            _DTC_CANCEL = value
        End Set
    End Property

    Private _DT_SLNO As String = String.Empty
    Public Property DT_SLNO() As String
        Get
            Return _DT_SLNO
        End Get
        Set(ByVal value As String)
            _DT_SLNO = value
        End Set
    End Property

    ''' <summary>
    ''' The list starts empty rather than Nothing, so callers can Add lines at once. Assigning a
    ''' list through the setter stores that same reference, so later edits by the caller show up
    ''' here.
    ''' </summary>
    Private _dietbookingdt As New List(Of dietbookingdetail)
    Public Property dietbookingdt() As List(Of dietbookingdetail)
        Get
            Return _dietbookingdt
        End Get
        Set(ByVal value As List(Of dietbookingdetail))
            _dietbookingdt = value
        End Set
    End Property

    Private _PT_NO As String = String.Empty
    Public Property PT_NO() As String
        Get
            Return _PT_NO
        End Get
        Set(ByVal value As String)
            _PT_NO = value
        End Set
    End Property

    Private _MHCode As String = String.Empty
    Public Property MHCode() As String
        Get
            Return _MHCode
        End Get
        Set(ByVal value As String)
            _MHCode = value
        End Set
    End Property

    ''' <summary>
    ''' DBD_DATE, DBD_TODATE and DBD_CANDDATE have no initializer and read as DateTime.MinValue
    ''' until set. No check keeps DBD_TODATE on or after DBD_DATE.
    ''' </summary>
    Private _DBD_DATE As DateTime
    Public Property DBD_DATE() As DateTime
        Get
            Return _DBD_DATE
        End Get
        Set(ByVal value As DateTime)
            _DBD_DATE = value
        End Set
    End Property

    Private _DBD_TODATE As DateTime
    Public Property DBD_TODATE() As DateTime
        Get
            Return _DBD_TODATE
        End Get
        Set(ByVal value As DateTime)
            _DBD_TODATE = value
        End Set
    End Property

    Private _DBD_CANDDATE As DateTime
    Public Property DBD_CANDDATE() As DateTime
        Get
            Return _DBD_CANDDATE
        End Get
        Set(ByVal value As DateTime)
            _DBD_CANDDATE = value
        End Set
    End Property

    Private _DB_SLNO As String = String.Empty
    Public Property DB_SLNO() As String
        Get
            Return _DB_SLNO
        End Get
        Set(ByVal value As String)
            _DB_SLNO = value
        End Set
    End Property

    Private _OU_CODE As String = String.Empty
    Public Property OU_CODE() As String
        Get
            Return _OU_CODE
        End Get
        Set(ByVal value As String)
            _OU_CODE = value
        End Set
    End Property

    ''' <summary>
    ''' This header-level cancel flag is separate from the per-line DBC_CANCEL in dietbookingdetail.
    ''' Setting one does not cascade to the other.
    ''' </summary>
    Private _DBC_CANCEL As String = String.Empty
    Public Property DBC_CANCEL() As String
        Get
            Return _DBC_CANCEL
        End Get
        Set(ByVal value As String)
            _DBC_CANCEL = value
        End Set
    End Property

    Private _DBC_DIETTYPE As String = String.Empty
    Public Property DBC_DIETTYPE() As String
        Get
            Return _DBC_DIETTYPE
        End Get
        Set(ByVal value As String)
            _DBC_DIETTYPE = value
        End Set
    End Property

    Private _DBC_REMARKS As String = String.Empty
    Public Property DBC_REMARKS() As String
        Get
            Return _DBC_REMARKS
        End Get
        Set(ByVal value As String)
            _DBC_REMARKS = value
        End Set
    End Property

    ''' <summary>
    ''' The DPC_ settings are kept as raw Strings, not Booleans. Whatever values they take are only
    ''' given meaning by the code that reads them, and an unset setting reads as String.Empty.
    ''' </summary>
    Private _DPC_AUTOAPPROVAL As String = String.Empty
    Public Property DPC_AUTOAPPROVAL() As String
        Get
            Return _DPC_AUTOAPPROVAL
        End Get
        Set(ByVal value As String)
            _DPC_AUTOAPPROVAL = value
        End Set
    End Property

    Private _DPC_AUTODIETSCHEDULE As String = String.Empty
    Public Property DPC_AUTODIETSCHEDULE() As String
        Get
            Return _DPC_AUTODIETSCHEDULE
        End Get
        Set(ByVal value As String)
            _DPC_AUTODIETSCHEDULE = value
        End Set
    End Property
    Private _DPC_PTDIETCHARGEWITHROOM As String = String.Empty
    Public Property DPC_PTDIETCHARGEWITHROOM() As String
        Get
            Return _DPC_PTDIETCHARGEWITHROOM
        End Get
        Set(ByVal value As String)
            _DPC_PTDIETCHARGEWITHROOM = value
        End Set
    End Property

    Private _DPC_DIETARYLINK_PASTRY As String = String.Empty
    Public Property DPC_DIETARYLINK_PASTRY() As String
        Get
            Return _DPC_DIETARYLINK_PASTRY
        End Get
        Set(ByVal value As String)
            _DPC_DIETARYLINK_PASTRY = value
        End Set
    End Property
    Private _DPC_BYSTANDERDIETNPO As String = String.Empty
    Public Property DPC_BYSTANDERDIETNPO() As String
        Get
            Return _DPC_BYSTANDERDIETNPO
        End Get
        Set(ByVal value As String)
            _DPC_BYSTANDERDIETNPO = value
        End Set
    End Property

    Private _DPC_APPROVALWITHOUTDIETGROUP As String = String.Empty
    Public Property DPC_APPROVALWITHOUTDIETGROUP() As String
        Get
            Return _DPC_APPROVALWITHOUTDIETGROUP
        End Get
        Set(ByVal value As String)
            _DPC_APPROVALWITHOUTDIETGROUP = value
        End Set
    End Property

    Private _DPC_ExtraFoodWithoutMap As String = String.Empty
    Public Property DPC_ExtraFoodWithoutMap() As String
        Get
            Return _DPC_ExtraFoodWithoutMap
        End Get
        Set(ByVal value As String)
            _DPC_ExtraFoodWithoutMap = value
        End Set
    End Property
End Class
''' <summary>
''' Represents one booking line held in the dietbookingdt list. It does not inherit DTO, unlike the
''' header.
''' </summary>
Public Class dietbookingdetail
    Private _DBC_TYPE As String = String.Empty
    Public Property DBC_TYPE() As String
        Get
            Return _DBC_TYPE
        End Get
        Set(ByVal value As String)
            _DBC_TYPE = value
        End Set
    End Property

    Private _DT_CODE As String = String.Empty
    Public Property DT_CODE() As String
        Get
            Return _DT_CODE
        End Get
        Set(ByVal value As String)
            _DT_CODE = value
        End Set
    End Property

    Private _CS_CODE As String = String.Empty
    Public Property CS_CODE() As String
        Get
            Return _CS_CODE
        End Get
        Set(ByVal value As String)
            _CS_CODE = value
        End Set
    End Property

    ''' <summary>
    ''' DB_SLNO appears here as well as in the header, and nothing forces the two values to match.
    ''' </summary>
    Private _DB_FICODE As String = String.Empty
    Public Property DB_FICODE() As String
        Get
            Return _DB_FICODE
        End Get
        Set(ByVal value As String)
            _DB_FICODE = value
        End Set
    End Property

    Private _DB_SLNO As String = String.Empty
    Public Property DB_SLNO() As String
        Get
            Return _DB_SLNO
        End Get
        Set(ByVal value As String)
            _DB_SLNO = value
        End Set
    End Property
    ''' <summary>
    ''' The quantity is stored as a String, so a value such as "2" must be parsed before any
    ''' arithmetic. Empty or non-numeric text is accepted when set.
    ''' </summary>
    Private _DBN_QTY As String = String.Empty
    Public Property DBN_QTY() As String
        Get
            Return _DBN_QTY
        End Get
        Set(ByVal value As String)
            _DBN_QTY = value
        End Set
    End Property
    ''' <summary>
    ''' The order is a String here but an Int32 (DBNORDER) in DietBookCancelDto, so moving a value
    ''' between the two needs an explicit conversion. An empty string cannot be converted to Int32
    ''' directly.
    ''' </summary>
    Private _DBN_ORDER As String = String.Empty
    Public Property DBN_ORDER() As String
        Get
            Return _DBN_ORDER
        End Get
        Set(ByVal value As String)
            _DBN_ORDER = value
        End Set
    End Property

    Private _DBC_CANCEL As String = String.Empty
    Public Property DBC_CANCEL() As String
        Get
            Return _DBC_CANCEL
        End Get
        Set(ByVal value As String)
            _DBC_CANCEL = value
        End Set
    End Property

    ''' <summary>
    ''' The cancel date is kept as text, unlike the DateTime fields in the header. Its format is
    ''' whatever the caller supplies, and parsing it back depends on that format.
    ''' </summary>
    Private _DBD_CANCELDATE As String = String.Empty
    Public Property DBD_CANCELDATE() As String
        Get
            Return _DBD_CANCELDATE
        End Get
        Set(ByVal value As String)
            _DBD_CANCELDATE = value
        End Set
    End Property
    Private _DDC_MHCODE As String = String.Empty
    Public Property DDC_MHCODE() As String
        Get
            Return _DDC_MHCODE
        End Get
        Set(ByVal value As String)
            _DDC_MHCODE = value
        End Set
    End Property

    ''' <summary>
    ''' The chargeable flag is a raw String with no fixed set of values enforced here.
    ''' </summary>
    Private _DBC_CHARGEABLE As String = String.Empty
    Public Property DBC_CHARGEABLE() As String
        Get
            Return _DBC_CHARGEABLE
        End Get
        Set(ByVal value As String)
            _DBC_CHARGEABLE = value
        End Set
    End Property

End Class
''' <summary>
''' Dietary Booking cancel date Attached in CAS
''' </summary>
''' <remarks></remarks>
Public Class DietBookCancelDto
    Private _DBSLNO As String = ""
    Public Property DBSLNO() As String
        Get
            Return _DBSLNO
        End Get
        Set(ByVal value As String)
            _DBSLNO = value
        End Set
    End Property
    ''' <summary>
    ''' DBNORDER is an Int32 and defaults to 0 when not set. Callers must not read 0 as a real order
    ''' position unless their data can contain one.
    ''' </summary>
    Private _DBNORDER As Int32
    Public Property DBNORDER() As Int32
        Get
            Return _DBNORDER
        End Get
        Set(ByVal value As Int32)
            _DBNORDER = value
        End Set
    End Property
    ''' <summary>
    ''' Dietdate defaults to DateTime.MinValue until assigned.
    ''' </summary>
    Private _Dietdate As DateTime
    Public Property Dietdate() As DateTime
        Get
            Return _Dietdate
        End Get
        Set(ByVal value As DateTime)
            _Dietdate = value
        End Set
    End Property

    Private _Dietchange As String = ""
    Public Property Dietchange() As String
        Get
            Return _Dietchange
        End Get
        Set(ByVal value As String)
            _Dietchange = value
        End Set
    End Property
End Class
''' <summary>
''' Pairs a Mark string with an ipno string, both defaulting to "". No validation links the mark to
''' the number.
''' </summary>
Public Class Npoinform
    Private _Mark As String = ""
    Public Property Mark() As String
        Get
            Return _Mark
        End Get
        Set(ByVal value As String)
            _Mark = value
        End Set
    End Property

    Private _ipno As String = ""
    Public Property ipno() As String
        Get
            Return _ipno
        End Get
        Set(ByVal value As String)
            _ipno = value
        End Set
    End Property
End Class
