' Holds a set of string, date and character values for one record and does nothing beyond storing
' them. Every String field is initialized to an empty string, so a new instance never returns
' Nothing from its string properties unless a caller assigns Nothing explicitly. The two Date
' fields have no initializer and read as Date.MinValue until set. Callers fill and read the
' properties in any order, because no property depends on another.
Option Strict On

Public Class ChartRequestDto

    Private _RR_SLNO As String = ""
    Public Property RR_SLNO As String
        Get
            Return Me._RR_SLNO
        End Get
        Set(value As String)
            Me._RR_SLNO = value
        End Set
    End Property

    ''' <summary>
    ''' RRD_DATE has no initializer, so a fresh instance reports 1/1/0001 (Date.MinValue); code that
    ''' tests whether a date was supplied has to compare against that value.
    ''' </summary>
    Private _RRD_DATE As Date
    Public Property RRD_DATE As Date
        Get
            Return Me._RRD_DATE
        End Get
        Set(value As Date)
            Me._RRD_DATE = value
        End Set
    End Property


    Private _PT_NO As String = ""
    Public Property PT_NO As String
        Get
            Return Me._PT_NO
        End Get
        Set(value As String)
            Me._PT_NO = value
        End Set
    End Property

    Private _RRC_DESC As String = ""
    Public Property RRC_DESC As String
        Get
            Return Me._RRC_DESC
        End Get
        Set(value As String)
            Me._RRC_DESC = value
        End Set
    End Property

    Private _OU_CODE As String = ""
    Public Property OU_CODE As String
        Get
            Return Me._OU_CODE
        End Get
        Set(value As String)
            Me._OU_CODE = value
        End Set
    End Property

    Private _RRC_TAKEN As String = ""
    Public Property RRC_TAKEN As String
        Get
            Return Me._RRC_TAKEN
        End Get
        Set(value As String)
            Me._RRC_TAKEN = value
        End Set
    End Property

    Private _RRC_CANCEL As String = ""
    Public Property RRC_CANCEL As String
        Get
            Return Me._RRC_CANCEL
        End Get
        Set(value As String)
            Me._RRC_CANCEL = value
        End Set
    End Property

    Private _US_CODE As String = ""
    Public Property US_CODE As String
        Get
            Return Me._US_CODE
        End Get
        Set(value As String)
            Me._US_CODE = value
        End Set
    End Property

    Private _RRC_REQBY As String = ""
    Public Property RRC_REQBY As String
        Get
            Return Me._RRC_REQBY
        End Get
        Set(value As String)
            Me._RRC_REQBY = value
        End Set
    End Property

    ''' <summary>
    ''' This is typed Char, not String, and starts as "N"c. Under Option Strict On an assignment
    ''' needs a Char such as "N"c, and a String such as "N" will not compile without an explicit
    ''' conversion.
    ''' </summary>
    Private _RRC_CHATOUTSTATUS As Char = "N"c
    Public Property RRC_CHATOUTSTATUS As Char
        Get
            Return Me._RRC_CHATOUTSTATUS
        End Get
        Set(value As Char)
            Me._RRC_CHATOUTSTATUS = value
        End Set
    End Property

    ''' <summary>
    ''' Like RRD_DATE, this stays at Date.MinValue until assigned. It is independent of
    ''' RRC_CHATOUTSTATUS, so setting one does not change the other.
    ''' </summary>
    Private _RRD_CHARTOUTDT As Date
    Public Property RRD_CHARTOUTDT As Date
        Get
            Return Me._RRD_CHARTOUTDT
        End Get
        Set(value As Date)
            Me._RRD_CHARTOUTDT = value
        End Set
    End Property

    Private _RRC_MHCODE As String = ""
    Public Property RRC_MHCODE As String
        Get
            Return Me._RRC_MHCODE
        End Get
        Set(value As String)
            Me._RRC_MHCODE = value
        End Set
    End Property

    Private _RRC_CHARTPRINT As String = ""
    Public Property RRC_CHARTPRINT As String
        Get
            Return Me._RRC_CHARTPRINT
        End Get
        Set(value As String)
            Me._RRC_CHARTPRINT = value
        End Set
    End Property


End Class
