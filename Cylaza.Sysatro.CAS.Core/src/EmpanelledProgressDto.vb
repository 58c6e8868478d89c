' Holds one record of text keys, a PROGRESSDATE timestamp, a PROGRESSNOTE text and a PROGSLNO
' serial as plain get/set properties. The constructor sets all six String properties to empty
' strings, while PROGRESSDATE stays at DateTime.MinValue until assigned.
Imports System
Public Class EmpanelledProgressDto

    Private _PT_NO As String
    Private _DO_CODE As String
    Private _REF_DOCODE As String
    Private _EXTSLNO As String
    ''' <summary>
    ''' Not set in the constructor, so a fresh instance reads 0001-01-01; check for
    ''' DateTime.MinValue before treating it as a real date.
    ''' </summary>
    Private _PROGRESSDATE As DateTime
    Private _PROGRESSNOTE As String
    ''' <summary>
    ''' PROGSLNO is a String, so ordering by it compares text: "10" sorts before "9" unless the
    ''' values are padded to equal length.
    ''' </summary>
    Private _PROGSLNO As String


    Public Sub New()

        PT_NO = ""
        DO_CODE = ""
        REF_DOCODE = ""
        EXTSLNO = ""
        PROGRESSNOTE = ""
        PROGSLNO = ""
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

    Public Property EXTSLNO() As String
        Get
            Return _EXTSLNO
        End Get
        Set(ByVal value As String)
            _EXTSLNO = value
        End Set
    End Property

    Public Property PROGRESSDATE() As DateTime
        Get
            Return _PROGRESSDATE
        End Get
        Set(ByVal value As DateTime)
            _PROGRESSDATE = value
        End Set
    End Property

   
    Public Property PROGRESSNOTE() As String
        Get
            Return _PROGRESSNOTE
        End Get
        Set(ByVal value As String)
            _PROGRESSNOTE = value
        End Set
    End Property

    Public Property PROGSLNO() As String
        Get
            Return _PROGSLNO
        End Get
        Set(ByVal value As String)
            _PROGSLNO = value
        End Set
    End Property
End Class
