' Holds one record made of a date, several code and text strings, a Char status and two string
' flags, with no logic beyond storage. Every String field starts as an empty string and the Char
' starts as "U"c. A new instance therefore has a defined value in every property except SH_DATE,
' which reads as Date.MinValue until set.
Option Strict On
Public Class DoctorLeaveDto
    Private _SH_DATE As Date
    Public Property SH_DATE As Date
        Get
            Return Me._SH_DATE
        End Get
        Set(value As Date)
            Me._SH_DATE = value
        End Set
    End Property

    Private _CS_CODE As String = ""
    Public Property CS_CODE As String
        Get
            Return Me._CS_CODE
        End Get
        Set(value As String)
            Me._CS_CODE = value
        End Set
    End Property

    Private _REMARKS As String = ""
    Public Property REMARKS As String
        Get
            Return Me._REMARKS
        End Get
        Set(value As String)
            Me._REMARKS = value
        End Set
    End Property

    Private _MH_CODE As String = ""
    Public Property MH_CODE As String
        Get
            Return Me._MH_CODE
        End Get
        Set(value As String)
            Me._MH_CODE = value
        End Set
    End Property

    Private _DO_CODE As String = ""
    Public Property DO_CODE As String
        Get
            Return Me._DO_CODE
        End Get
        Set(value As String)
            Me._DO_CODE = value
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

    Private _CS_DESC As String = ""
    Public Property CS_DESC As String
        Get
            Return Me._CS_DESC
        End Get
        Set(value As String)
            Me._CS_DESC = value
        End Set
    End Property

    ''' <summary>
    ''' This is a Char, so under Option Strict On callers assign values such as "U"c rather than
    ''' "U".
    ''' </summary>
    Private _CREATE_STATUS As Char = "U"c
    Public Property CREATE_STATUS As Char
        Get
            Return Me._CREATE_STATUS
        End Get
        Set(value As Char)
            Me._CREATE_STATUS = value
        End Set
    End Property

    ''' <summary>
    ''' Unlike CREATE_STATUS, CheckAppointment and SessionName are Strings that default to "N", so
    ''' they accept text of any length. Comparing them with the Char "N"c still compiles, because
    ''' Char widens to String.
    ''' </summary>
    Private _CheckAppointment As String = "N"
    Public Property CheckAppointment As String
        Get
            Return Me._CheckAppointment
        End Get
        Set(value As String)
            Me._CheckAppointment = value
        End Set
    End Property

    Private _SessionName As String = "N"
    Public Property SessionName As String
        Get
            Return Me._SessionName
        End Get
        Set(value As String)
            Me._SessionName = value
        End Set
    End Property


End Class
