''' <summary>
''' All five string fields start as Nothing rather than "", so reading an unset value yields
''' Nothing.
''' </summary>
Public Class StoreIssueMarkingDto
    Inherits DTO
    ''' <summary>
    ''' Each of these fields is read and written only through its matching property below, and
    ''' nothing else in this class touches them.
    ''' </summary>
    Private _SicSlno As String
    Private _IT_Code As String
    Private _ITC_Doc_Type As String
    Private _ITC_Doc_No As String
    Private _ITC_SlNo As String


    ''' <summary>
    ''' The getter and setter pass the value straight through without trimming or checks, so an
    ''' empty string set here reads back as empty, not Nothing.
    ''' </summary>
    Public Property SicSlno() As String
        Get
            Return _SicSlno
        End Get
        Set(ByVal value As String)
            _SicSlno = value
        End Set
    End Property

    ''' <summary>
    ''' The five values are independent: setting one leaves the others unchanged, and nothing checks
    ''' them against each other.
    ''' </summary>
    Public Property IT_Code() As String
        Get
            Return _IT_Code
        End Get
        Set(ByVal value As String)
            _IT_Code = value
        End Set
    End Property

    Public Property ITC_Doc_Type() As String
        Get
            Return _ITC_Doc_Type
        End Get
        Set(ByVal value As String)
            _ITC_Doc_Type = value
        End Set
    End Property

    Public Property ITC_Doc_No() As String
        Get
            Return _ITC_Doc_No
        End Get
        Set(ByVal value As String)
            _ITC_Doc_No = value
        End Set
    End Property

    ''' <summary>
    ''' Held as a String, so a value such as "007" reads back unchanged, leading zeros included.
    ''' </summary>
    Public Property ITC_SlNo() As String
        Get
            Return _ITC_SlNo
        End Get
        Set(ByVal value As String)
            _ITC_SlNo = value
        End Set
    End Property

End Class
