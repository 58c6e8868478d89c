''' <summary>
''' Carries the data for closing an outpatient visit, derived from DTO. It records who closed the
''' visit and when, along with remarks and a reason, several serial numbers and a count, doctor and
''' patient codes, viewed and closed flags, a bill status and a document date. Every string field
''' starts as "" except BillStatus, which starts as "N", and APD_DOCDATE starts at Date.MinValue. No
''' setter validates or converts, so flags and dates keep whatever text the caller supplies.
''' </summary>
Public Class OPVisitCloseDto
    Inherits DTO
    Private _REMARKS As String = ""
    Public Property REMARKS() As String
        Get
            Return _REMARKS
        End Get
        Set(ByVal value As String)
            _REMARKS = value
        End Set
    End Property

    Private _CLOSEDUSCODE As String = ""
    Public Property CLOSEDUSCODE() As String
        Get
            Return _CLOSEDUSCODE
        End Get
        Set(ByVal value As String)
            _CLOSEDUSCODE = value
        End Set
    End Property

    ''' <summary>
    ''' The closing date is held as a String, not a Date, so no parsing happens here. Its format is
    ''' whatever the caller writes, and it starts as "".
    ''' </summary>
    Private _CLOSEDDATE As String = ""
    Public Property CLOSEDDATE() As String
        Get
            Return _CLOSEDDATE
        End Get
        Set(ByVal value As String)
            _CLOSEDDATE = value
        End Set
    End Property

    Private _OPCSLNOCASH As String = ""
    Public Property OPCSLNOCASH() As String
        Get
            Return _OPCSLNOCASH
        End Get
        Set(ByVal value As String)
            _OPCSLNOCASH = value
        End Set
    End Property

    Private _OPCSLNOCEDIT As String = ""
    Public Property OPCSLNOCEDIT() As String
        Get
            Return _OPCSLNOCEDIT
        End Get
        Set(ByVal value As String)
            _OPCSLNOCEDIT = value
        End Set
    End Property

    Private _DOCODE As String = ""
    Public Property DOCODE() As String
        Get
            Return _DOCODE
        End Get
        Set(ByVal value As String)
            _DOCODE = value
        End Set
    End Property
    Private _VSCSLNOUNIQ As String = ""
    Public Property VSCSLNOUNIQ() As String
        Get
            Return _VSCSLNOUNIQ
        End Get
        Set(ByVal value As String)
            _VSCSLNOUNIQ = value
        End Set
    End Property
    Private _RPCSLNO As String = ""
    Public Property RPCSLNO() As String
        Get
            Return _RPCSLNO
        End Get
        Set(ByVal value As String)
            _RPCSLNO = value
        End Set
    End Property

    ''' <summary>
    ''' The count is stored as text, so arithmetic needs an explicit conversion such as CInt, which
    ''' throws InvalidCastException on the default "" or on non-numeric text.
    ''' </summary>
    Private _RPCCNT As String = ""
    Public Property RPCCNT() As String
        Get
            Return _RPCCNT
        End Get
        Set(ByVal value As String)
            _RPCCNT = value
        End Set
    End Property

    Private _RPCCODE As String = ""
    Public Property RPCCODE() As String
        Get
            Return _RPCCODE
        End Get
        Set(ByVal value As String)
            _RPCCODE = value
        End Set
    End Property
    Private _VISITDTLSLNO As String = ""
    Public Property VISITDTLSLNO() As String
        Get
            Return _VISITDTLSLNO
        End Get
        Set(ByVal value As String)
            _VISITDTLSLNO = value
        End Set
    End Property

    ''' <summary>
    ''' Viewed and Closed are free-text flags starting at "". No rule ties Closed to CLOSEDDATE or
    ''' CLOSEDUSCODE, so each must be set separately.
    ''' </summary>
    Private _Viewed As String = ""
    Public Property Viewed() As String
        Get
            Return _Viewed
        End Get
        Set(ByVal value As String)
            _Viewed = value
        End Set
    End Property

    Private _Closed As String = ""
    Public Property Closed() As String
        Get
            Return _Closed
        End Get
        Set(ByVal value As String)
            _Closed = value
        End Set
    End Property

    Private _REASON As String = ""
    Public Property REASON() As String
        Get
            Return _REASON
        End Get
        Set(ByVal value As String)
            _REASON = value
        End Set
    End Property

    Private _PAT_id As String = ""
    Public Property PAT_id() As String
        Get
            Return _PAT_id
        End Get
        Set(ByVal value As String)
            _PAT_id = value
        End Set
    End Property

    Private _MHCODE As String = ""
    Public Property MHCODE() As String
        Get
            Return _MHCODE
        End Get
        Set(ByVal value As String)
            _MHCODE = value
        End Set
    End Property

    Private _IP As String = ""
    Public Property IP() As String
        Get
            Return _IP
        End Get
        Set(ByVal value As String)
            _IP = value
        End Set
    End Property

    ''' <summary>
    ''' This is the only field here with a non-empty default. Code that reads BillStatus on an
    ''' untouched instance sees "N", not "".
    ''' </summary>
    Private _BillStatus As String = "N"
    Public Property BillStatus() As String
        Get
            Return _BillStatus
        End Get
        Set(ByVal value As String)
            _BillStatus = value
        End Set
    End Property

    ''' <summary>
    ''' Unlike CLOSEDDATE this is a real Date, so it reads as Date.MinValue when unassigned.
    ''' </summary>
    Private _APD_DOCDATE As Date
    Public Property APD_DOCDATE() As Date
        Get
            Return _APD_DOCDATE
        End Get
        Set(ByVal value As Date)
            _APD_DOCDATE = value
        End Set
    End Property

End Class
