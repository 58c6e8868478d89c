' Holds one record of text keys, a PROGRESSDATE timestamp, and the Disc_Status and Disc_Remarks
' texts as plain get/set properties. The constructor sets the six String properties to empty
' strings, but PROGRESSDATE stays at DateTime.MinValue until a caller assigns it. Nothing here
' checks Disc_Status against any set of allowed values.
Imports System
Public Class EmpanelledDischargeDto

    Private _PT_NO As String
    Private _VisitNo As String
    Private _EXTSLNO As String
    ''' <summary>
    ''' Stores whatever DateTime is assigned, including its Kind; no conversion between local time
    ''' and UTC happens in this class.
    ''' </summary>
    Private _PROGRESSDATE As DateTime
    Private _DO_CODE As String
    Private _Disc_Status As String
    Private _Disc_Remarks As String

    Public Sub New()

        PT_NO = ""
        VisitNo = ""
        EXTSLNO = ""
        DO_CODE = ""
        Disc_Status = ""
        Disc_Remarks = ""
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

    Public Property PROGRESSDATE() As DateTime
        Get
            Return _PROGRESSDATE
        End Get
        Set(ByVal value As DateTime)
            _PROGRESSDATE = value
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

    Public Property Disc_Status() As String
        Get
            Return _Disc_Status
        End Get
        Set(ByVal value As String)
            _Disc_Status = value
        End Set
    End Property

    Public Property Disc_Remarks() As String
        Get
            Return _Disc_Remarks
        End Get
        Set(ByVal value As String)
            _Disc_Remarks = value
        End Set
    End Property
End Class
