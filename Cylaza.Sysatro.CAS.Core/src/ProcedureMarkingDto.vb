''' <summary>
''' Holds one marking record for an item against an ipNo: the record time, the given time, the
''' marked value, the user who marked it and the given remarks. Strings start as "", the two Dates
''' as Date.MinValue and RemarkChanged as False. No setter touches any field other than its own.
''' </summary>
Public Class ProcedureMarkingDto
    Inherits DTO
    Private _PrcdMrkSlno As String = ""
    Private _ipNo As String = ""
    ''' <summary>
    ''' Unset dates hold Date.MinValue; in VB, comparing a Date to Nothing with = tests for exactly
    ''' that value.
    ''' </summary>
    Private _dateTime As Date
    Private _itemCode As String = ""
    Private _GivenTime As Date
    Private _Marked As String = ""
    Private _MarkedUser As String = ""
    Private _PtcGivenRemarks As String = ""
    ''' <summary>
    ''' RemarkChanged is not raised automatically: assigning PtcGivenRemarks leaves it as it was, so
    ''' code that edits the remarks must set this flag itself.
    ''' </summary>
    Private _RemarkChanged As Boolean = False
    Public Property PrcdMrkSlno() As String
        Get
            Return _PrcdMrkSlno
        End Get
        Set(ByVal value As String)
            _PrcdMrkSlno = value
        End Set
    End Property

    Public Property ipNo() As String
        Get
            Return _ipNo
        End Get
        Set(ByVal value As String)
            _ipNo = value
        End Set
    End Property

    ''' <summary>
    ''' VB names are case-insensitive, so inside this class the name DateTime binds to this property
    ''' before the System.DateTime type, and that type needs its full name here.
    ''' </summary>
    Public Property dateTime() As Date
        Get
            Return _dateTime
        End Get
        Set(ByVal value As Date)
            _dateTime = value
        End Set
    End Property

    Public Property itemCode() As String
        Get
            Return _itemCode
        End Get
        Set(ByVal value As String)
            _itemCode = value
        End Set
    End Property

    Public Property GivenTime() As Date
        Get
            Return _GivenTime
        End Get
        Set(ByVal value As Date)
            _GivenTime = value
        End Set
    End Property

    ''' <summary>
    ''' Marked is a String, not a Boolean, so any text can be stored; tests on it have to compare
    ''' against whatever values callers write.
    ''' </summary>
    Public Property Marked() As String
        Get
            Return _Marked
        End Get
        Set(ByVal value As String)
            _Marked = value
        End Set
    End Property

    Public Property MarkedUser() As String
        Get
            Return _MarkedUser
        End Get
        Set(ByVal value As String)
            _MarkedUser = value
        End Set
    End Property

    Public Property PtcGivenRemarks() As String
        Get
            Return _PtcGivenRemarks
        End Get
        Set(ByVal value As String)
            _PtcGivenRemarks = value
        End Set
    End Property

    Public Property RemarkChanged() As Boolean
        Get
            Return _RemarkChanged
        End Get
        Set(ByVal value As Boolean)
            _RemarkChanged = value
        End Set
    End Property
End Class
