''' <summary>
''' Pairs a header, DischargeTranNotesDto, with detail rows of DischargeTranNoteDet held in its
''' public dischargeTranDetList field; both types are plain get/set containers with no validation.
''' The list is a public field rather than a property and starts as Nothing, so callers must create
''' it before adding rows. Nothing links the header's US_CODE to the rows' US_CODE.
''' </summary>
Public Class DischargeTranNotesDto
    Private _IP_NO As String = ""
    Private _DO_CODE As String = ""
    Private _US_CODE As String = ""

    ''' <summary>
    ''' VITALENT defaults to "N" and the three identifiers above default to "", while ACTUALCHECKOUT
    ''' reads DateTime.MinValue until set.
    ''' </summary>
    Private _VITALENT As String = "N"
    Private _ACTUALCHECKOUT As DateTime

    ''' <summary>
    ''' Being a field, it can be replaced or set to Nothing by any caller without passing through a
    ''' setter.
    ''' </summary>
    Public dischargeTranDetList As List(Of DischargeTranNoteDet)

    Public Property IP_NO() As String
        Get
            Return _IP_NO
        End Get
        Set(ByVal value As String)
            _IP_NO = value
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

    Public Property US_CODE() As String
        Get
            Return _US_CODE
        End Get
        Set(ByVal value As String)
            _US_CODE = value
        End Set
    End Property
    Public Property VITALENT() As String
        Get
            Return _VITALENT
        End Get
        Set(ByVal value As String)
            _VITALENT = value
        End Set
    End Property
    Public Property ACTUALCHECKOUT() As DateTime
        Get
            Return _ACTUALCHECKOUT
        End Get
        Set(ByVal value As DateTime)
            _ACTUALCHECKOUT = value
        End Set
    End Property
End Class
''' <summary>
''' NotInheritable, so this detail row cannot be subclassed. PCN_SLNO and US_CODE start as "", but
''' Verify and Values start as Nothing, so string checks on those two need a Nothing test, such as
''' String.IsNullOrEmpty.
''' </summary>
Public NotInheritable Class DischargeTranNoteDet
    Private _PCN_SLNO As String = ""
    Private _Verify As String
    Private _Values As String
    Private _US_CODE As String = ""
    ''' <summary>
    ''' EntryDate reads DateTime.MinValue until assigned and is independent of the header's
    ''' ACTUALCHECKOUT.
    ''' </summary>
    Private _EntryDate As DateTime

    Public Property PCN_SLNO() As String
        Get
            Return _PCN_SLNO
        End Get
        Set(ByVal value As String)
            _PCN_SLNO = value
        End Set
    End Property

    Public Property Verify() As String
        Get
            Return _Verify
        End Get
        Set(ByVal Value As String)
            _Verify = Value
        End Set
    End Property

    Public Property Values() As String
        Get
            Return _Values
        End Get
        Set(ByVal Value As String)
            _Values = Value
        End Set
    End Property

    Public Property US_CODE() As String
        Get
            Return _US_CODE
        End Get
        Set(ByVal value As String)
            _US_CODE = value
        End Set
    End Property

    Public Property EntryDate() As DateTime
        Get
            Return _EntryDate
        End Get
        Set(ByVal Value As DateTime)
            _EntryDate = Value
        End Set
    End Property
End Class
