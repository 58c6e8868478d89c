' Holds five String identifiers with no checks or behaviour beyond get and set. Option Strict On
' means a non-String value needs an explicit conversion before it is assigned, and Option Explicit
' On requires every variable to be declared.
Option Strict On
Option Explicit On

''' <summary>
''' Cancellation record for an external admission. The constructor gives PT_NO, VisitNo, EXTSLNO,
''' RefDoCode and DO_CODE empty-string starting values.
''' </summary>
Public Class ExternalAdmissionCancel

    Private _PT_NO As String
    Private _VisitNo As String
    Private _EXTSLNO As String
    Private _RefDoCode As String
    Private _DO_CODE As String

    ''' <summary>
    ''' The constructor assigns through the properties rather than the fields, so any check later
    ''' added to a setter also runs for these starting values.
    ''' </summary>
    Public Sub New()
        PT_NO = ""
        VisitNo = ""
        EXTSLNO = ""
        RefDoCode = ""
        DO_CODE = ""

    End Sub

    Public Property PT_NO() As String
        Get
            Return _PT_NO
        End Get
        Set(ByVal value As String)
            _PT_NO = value
        End Set
    End Property

    Public Property VisitNo() As String
        Get
            Return _VisitNo
        End Get
        Set(ByVal value As String)
            _VisitNo = value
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

    Public Property RefDoCode() As String
        Get
            Return _RefDoCode
        End Get
        Set(ByVal value As String)
            _RefDoCode = value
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

End Class
