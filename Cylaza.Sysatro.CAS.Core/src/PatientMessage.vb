' Holds a small set of values and has no DTO base class: two code strings, a date, a Char flag, a
' user code, message text and a mode string. The String fields start as "" and PTC_STOP as "N"c,
' which leaves only BLDATE at Date.MinValue until set. The properties just store what they are
' given.
Option Strict On
Public Class PatientMessage
    Private _PT_NO As String = ""
    Public Property PT_NO As String
        Get
            Return Me._PT_NO
        End Get
        Set(value As String)
            Me._PT_NO = value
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

    Private _BLDATE As Date
    Public Property BLDATE As Date
        Get
            Return Me._BLDATE
        End Get
        Set(value As Date)
            Me._BLDATE = value
        End Set
    End Property

    ''' <summary>
    ''' This is a Char, so under Option Strict On an assignment needs a Char literal such as "Y"c.
    ''' </summary>
    Private _PTC_STOP As Char = "N"c
    Public Property PTC_STOP As Char
        Get
            Return Me._PTC_STOP
        End Get
        Set(value As Char)
            Me._PTC_STOP = value
        End Set
    End Property

    Private _USCODE As String = ""
    Public Property USCODE As String
        Get
            Return Me._USCODE
        End Get
        Set(value As String)
            Me._USCODE = value
        End Set
    End Property

    Private _MESSAGE As String = ""
    Public Property MESSAGE As String
        Get
            Return Me._MESSAGE
        End Get
        Set(value As String)
            Me._MESSAGE = value
        End Set
    End Property

    Private _MODE As String = ""
    Public Property MODE As String
        Get
            Return Me._MODE
        End Get
        Set(value As String)
            Me._MODE = value
        End Set
    End Property


End Class
