' Carries one bill-line record on top of the DTO base: mostly String codes and serials, one Double
' amount, two dates and several string flags. No field is initialized, so until assigned the
' Strings read as Nothing, OccupDate and ReleaseDate as Date.MinValue, and PknAppAmount as 0. Each
' property only stores and returns its value, and no property affects another.
Option Strict On

Public Class PatientPackageBillDto
    Inherits DTO
    Private _Transtype As String
    Public Property Transtype() As String
        Get
            Return _Transtype
        End Get
        Set(value As String)
            _Transtype = value
        End Set
    End Property

    Private _Ipno As String
    Public Property Ipno() As String
        Get
            Return _Ipno
        End Get
        Set(value As String)
            _Ipno = value
        End Set
    End Property

    Private _Billslno As String
    Public Property Billslno() As String
        Get
            Return _Billslno
        End Get
        Set(value As String)
            _Billslno = value
        End Set
    End Property

    Private _Occupby As String
    Public Property Occupby() As String
        Get
            Return _Occupby
        End Get
        Set(value As String)
            _Occupby = value
        End Set
    End Property

    Private _Pkcode As String
    Public Property Pkcode() As String
        Get
            Return _Pkcode
        End Get
        Set(value As String)
            _Pkcode = value
        End Set
    End Property

    Private _Itemcode As String
    Public Property Itemcode() As String
        Get
            Return _Itemcode
        End Get
        Set(value As String)
            _Itemcode = value
        End Set
    End Property

    ''' <summary>
    ''' Billcnt is a String, so it orders as text: "10" sorts before "9" in ordinal comparison. A
    ''' caller that needs a count must parse it, for example with Integer.Parse, which throws on
    ''' Nothing or on non-numeric text.
    ''' </summary>
    Private _Billcnt As String
    Public Property Billcnt() As String
        Get
            Return _Billcnt
        End Get
        Set(value As String)
            _Billcnt = value
        End Set
    End Property

    Private _Doctype As String
    Public Property Doctype() As String
        Get
            Return _Doctype
        End Get
        Set(value As String)
            _Doctype = value
        End Set
    End Property

    Private _Itcslno As String
    Public Property Itcslno() As String
        Get
            Return _Itcslno
        End Get
        Set(value As String)
            _Itcslno = value
        End Set
    End Property

    Private _Itcdocno As String
    Public Property Itcdocno() As String
        Get
            Return _Itcdocno
        End Get
        Set(value As String)
            _Itcdocno = value
        End Set
    End Property

    Private _Remarks As String
    Public Property Remarks() As String
        Get
            Return _Remarks
        End Get
        Set(value As String)
            _Remarks = value
        End Set
    End Property

    ''' <summary>
    ''' Double is binary floating point, so an amount such as 0.1 is not stored exactly. Adding 0.1
    ''' and 0.2 gives 0.30000000000000004 rather than 0.3.
    ''' </summary>
    Private _PknAppAmount As Double
    Public Property PknAppAmount() As Double
        Get
            Return _PknAppAmount
        End Get
        Set(value As Double)
            _PknAppAmount = value
        End Set
    End Property

    ''' <summary>
    ''' OccupDate and ReleaseDate are independent, and nothing requires ReleaseDate to fall on or
    ''' after OccupDate.
    ''' </summary>
    Private _OccupDate As Date
    Public Property OccupDate() As Date
        Get
            Return _OccupDate
        End Get
        Set(value As Date)
            _OccupDate = value
        End Set
    End Property

    Private _ReleaseDate As Date
    Public Property ReleaseDate() As Date
        Get
            Return _ReleaseDate
        End Get
        Set(value As Date)
            _ReleaseDate = value
        End Set
    End Property

    Private _ReleaseType As String
    Public Property ReleaseType() As String
        Get
            Return _ReleaseType
        End Get
        Set(value As String)
            _ReleaseType = value
        End Set
    End Property

    ''' <summary>
    ''' Addrow is a String, not a Boolean, so it accepts any text. Its meaning rests on what callers
    ''' put in it.
    ''' </summary>
    Private _Addrow As String
    Public Property Addrow() As String
        Get
            Return _Addrow
        End Get
        Set(value As String)
            _Addrow = value
        End Set
    End Property

    ''' <summary>
    ''' Rmc_Osuser, Rmc_Machine and Rmc_Split are plain strings with no length limit or format check
    ''' here.
    ''' </summary>
    Private _Rmc_Osuser As String
    Public Property Rmc_Osuser() As String
        Get
            Return _Rmc_Osuser
        End Get
        Set(value As String)
            _Rmc_Osuser = value
        End Set
    End Property

    Private _Rmc_Machine As String
    Public Property Rmc_Machine() As String
        Get
            Return _Rmc_Machine
        End Get
        Set(value As String)
            _Rmc_Machine = value
        End Set
    End Property

    Private _Rmc_Split As String
    Public Property Rmc_Split() As String
        Get
            Return _Rmc_Split
        End Get
        Set(value As String)
            _Rmc_Split = value
        End Set
    End Property

    Private _Pkc_Status As String
    Public Property Pkc_Status() As String
        Get
            Return _Pkc_Status
        End Get
        Set(value As String)
            _Pkc_Status = value
        End Set
    End Property
End Class
