' Holds one record of text keys, three separate integer age parts, an admit timestamp, and bed,
' room and remark text, all as plain get/set properties with no checks. The constructor fills
' every String property with an empty string. It leaves the three Integer ages at 0 and ADMIT_DATE
' at DateTime.MinValue, so a caller that skips those assignments reads back zeros and a year-one
' date. Option Strict On means that assigning from another type, such as an age held as text,
' needs an explicit conversion.
Option Strict On
Option Explicit On


Public Class EmpanelledAdmitDto

    Private _PT_NO As String
    Private _DO_CODE As String
    Private _REF_DOCODE As String
    ''' <summary>
    ''' DAY_AGE, MONTH_AGE and YEAR_AGE are independent; no code here derives one from another or
    ''' keeps them in range, so 40 days with 0 months is stored exactly as given.
    ''' </summary>
    Private _DAY_AGE As Integer
    Private _MONTH_AGE As Integer
    Private _YEAR_AGE As Integer
    ''' <summary>
    ''' Not set in the constructor, so this reads 0001-01-01 00:00:00 until assigned; compare
    ''' against DateTime.MinValue to detect an unset admit date.
    ''' </summary>
    Private _ADMIT_DATE As DateTime
    Private _BED_NO As String
    Private _ROOM_NO As String
    Private _REMARKS As String
    Private _HospCode As String
    Private _VSCSlno As String


    Public Sub New()

        PT_NO = ""
        DO_CODE = ""
        REF_DOCODE = ""
        BED_NO = ""
        ROOM_NO = ""
        REMARKS = ""
        HospCode = ""
        VSCSlno = ""
    End Sub

    Public Property PT_NO() As String
        Get
            Return _PT_NO
        End Get
        Set(ByVal value As String)
            _PT_NO = value
        End Set
    End Property

    Public Property DO_CODE() As String
        Get
            Return _DO_CODE
        End Get
        Set(ByVal value As String)
            _DO_CODE = value
        End Set
    End Property

    Public Property REF_DOCODE() As String
        Get
            Return _REF_DOCODE
        End Get
        Set(ByVal value As String)
            _REF_DOCODE = value
        End Set
    End Property

    Public Property DAY_AGE() As Integer
        Get
            Return _DAY_AGE
        End Get
        Set(ByVal value As Integer)
            _DAY_AGE = value
        End Set
    End Property

    Public Property MONTH_AGE() As Integer
        Get
            Return _MONTH_AGE
        End Get
        Set(ByVal value As Integer)
            _MONTH_AGE = value
        End Set
    End Property

    Public Property YEAR_AGE() As Integer
        Get
            Return _YEAR_AGE
        End Get
        Set(ByVal value As Integer)
            _YEAR_AGE = value
        End Set
    End Property

    Public Property ADMIT_DATE() As DateTime
        Get
            Return _ADMIT_DATE
        End Get
        Set(ByVal value As DateTime)
            _ADMIT_DATE = value
        End Set
    End Property

    Public Property BED_NO() As String
        Get
            Return _BED_NO
        End Get
        Set(ByVal value As String)
            _BED_NO = value
        End Set
    End Property

    Public Property ROOM_NO() As String
        Get
            Return _ROOM_NO
        End Get
        Set(ByVal value As String)
            _ROOM_NO = value
        End Set
    End Property

    Public Property REMARKS() As String
        Get
            Return _REMARKS
        End Get
        Set(ByVal value As String)
            _REMARKS = value
        End Set
    End Property

    Public Property HospCode() As String
        Get
            Return _HospCode
        End Get
        Set(ByVal value As String)
            _HospCode = value
        End Set
    End Property

    Public Property VSCSlno() As String
        Get
            Return _VSCSlno
        End Get
        Set(ByVal value As String)
            _VSCSlno = value
        End Set
    End Property

End Class
