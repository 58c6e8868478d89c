' Carries one message record on top of the members inherited from DTO. It holds a serial Integer,
' patient and user codes, two dates, priority and status characters, and several strings and a
' Boolean tied to blocking. The properties only read and write their fields. Initialization is
' mixed: PT_NO, US_CODE and MH_CODE start as Nothing while the other Strings start as "", so a
' fresh instance returns Nothing from three string properties and "" from the rest.
Option Strict On

Public Class PatientMessageDto
    Inherits DTO
    ''' <summary>
    ''' PM_SLNO starts at 0, the default for an Integer.
    ''' </summary>
    Private _PM_SLNO As Integer
    Public Property PM_SLNO() As Integer
        Get
            Return _PM_SLNO
        End Get
        Set(value As Integer)
            _PM_SLNO = value
        End Set
    End Property

    Private _PT_NO As String
    Public Property PT_NO() As String
        Get
            Return _PT_NO
        End Get
        Set(value As String)
            _PT_NO = value
        End Set
    End Property

    Private _ENTRY_DATE As Date
    Public Property ENTRY_DATE() As Date
        Get
            Return _ENTRY_DATE
        End Get
        Set(value As Date)
            _ENTRY_DATE = value
        End Set
    End Property

    Private _SUBJECT As String = ""
    Public Property SUBJECT() As String
        Get
            Return _SUBJECT
        End Get
        Set(value As String)
            _SUBJECT = value
        End Set
    End Property

    Private _US_CODE As String
    Public Property US_CODE() As String
        Get
            Return _US_CODE
        End Get
        Set(value As String)
            _US_CODE = value
        End Set
    End Property

    Private _VSC_SLNO As String = ""
    Public Property VSC_SLNO() As String
        Get
            Return _VSC_SLNO
        End Get
        Set(value As String)
            _VSC_SLNO = value
        End Set
    End Property

    Private _VSC_SLNOUNIQ As String = ""
    Public Property VSC_SLNOUNIQ() As String
        Get
            Return _VSC_SLNOUNIQ
        End Get
        Set(value As String)
            _VSC_SLNOUNIQ = value
        End Set
    End Property

    Private _IP_NO As String = ""
    Public Property IP_NO() As String
        Get
            Return _IP_NO
        End Get
        Set(value As String)
            _IP_NO = value
        End Set
    End Property

    ''' <summary>
    ''' PMC_PRIORITY defaults to "L"c and PMC_STATUS to "Y"c. Both are Char, so each holds only one
    ''' character, and Option Strict On rejects assigning a String without a conversion.
    ''' </summary>
    Private _PMC_PRIORITY As Char = "L"c
    Public Property PMC_PRIORITY() As Char
        Get
            Return _PMC_PRIORITY
        End Get
        Set(value As Char)
            _PMC_PRIORITY = value
        End Set
    End Property

    Private _PMC_STATUS As Char = "Y"c
    Public Property PMC_STATUS() As Char
        Get
            Return _PMC_STATUS
        End Get
        Set(value As Char)
            _PMC_STATUS = value
        End Set
    End Property

    ''' <summary>
    ''' ED_DATE is separate from ENTRY_DATE and reads as Date.MinValue until set.
    ''' </summary>
    Private _ED_DATE As Date
    Public Property ED_DATE() As Date
        Get
            Return _ED_DATE
        End Get
        Set(value As Date)
            _ED_DATE = value
        End Set
    End Property

    Private _MODI_USERCODE As String = ""
    Public Property MODI_USERCODE() As String
        Get
            Return _MODI_USERCODE
        End Get
        Set(value As String)
            _MODI_USERCODE = value
        End Set
    End Property

    Private _MH_CODE As String
    Public Property MH_CODE() As String
        Get
            Return _MH_CODE
        End Get
        Set(value As String)
            _MH_CODE = value
        End Set
    End Property

    Private _blockactivation As String = ""
    Public Property blockactivation() As String
        Get
            Return _blockactivation
        End Get
        Set(value As String)
            _blockactivation = value
        End Set
    End Property

    Private _alertreceived As String = ""
    Public Property alertreceived() As String
        Get
            Return _alertreceived
        End Get
        Set(value As String)
            _alertreceived = value
        End Set
    End Property

    ''' <summary>
    ''' blockRemoval is a Boolean that defaults to False, while blockRemoved, blockactivation and
    ''' alertreceived are Strings that default to "". Nothing keeps the Boolean and the strings
    ''' consistent with each other.
    ''' </summary>
    Private _blockRemoval As Boolean = False
    Public Property blockRemoval() As Boolean
        Get
            Return _blockRemoval
        End Get
        Set(value As Boolean)
            _blockRemoval = value
        End Set
    End Property

    Private _blockRemoved As String = ""
    Public Property blockRemoved() As String
        Get
            Return _blockRemoved
        End Get
        Set(value As String)
            _blockRemoved = value
        End Set
    End Property

    ''' <summary>
    ''' previousBlkMsg is independent of SUBJECT, so assigning one does not touch the other.
    ''' </summary>
    Private _previousBlkMsg As String = ""
    Public Property previousBlkMsg() As String
        Get
            Return _previousBlkMsg
        End Get
        Set(value As String)
            _previousBlkMsg = value
        End Set
    End Property
End Class
