''' <summary>
''' Plain data holder with eight read-write properties, each a direct pass-through to its own
''' private backing field, with no validation, events or derived values.
''' </summary>
Public Class PendingSurreqDTO
    ''' <summary>
    ''' SrSlno, MHCode and PT_NO have no initializer and read Nothing until set, whereas IP_NO,
    ''' VisitKey, VisitKeyUnique and Remarks start as empty strings, so readers must allow for both.
    ''' </summary>
    Private _SrSlno As String
    Public Property SrSlno() As String
        Get
            Return _SrSlno
        End Get
        Set(ByVal value As String)
            _SrSlno = value
        End Set
    End Property

    ''' <summary>
    ''' Status starts as the character 'R' instead of the Char default Chr(0), so an instance never
    ''' given a status still reads back 'R'.
    ''' </summary>
    Private _Status As Char = "R"c
    Public Property Status() As Char
        Get
            Return _Status
        End Get
        Set(ByVal value As Char)
            _Status = value
        End Set
    End Property

    Private _IP_NO As String = ""
    Public Property IP_NO() As String
        Get
            Return _IP_NO
        End Get
        Set(ByVal value As String)
            _IP_NO = value
        End Set
    End Property

    Private _MHCode As String
    Public Property MHCode() As String
        Get
            Return _MHCode
        End Get
        Set(ByVal value As String)
            _MHCode = value
        End Set
    End Property

    Private _VisitKey As String = ""
    Public Property VisitKey() As String
        Get
            Return _VisitKey
        End Get
        Set(ByVal value As String)
            _VisitKey = value
        End Set
    End Property

    Private _VisitKeyUnique As String = ""
    Public Property VisitKeyUnique() As String
        Get
            Return _VisitKeyUnique
        End Get
        Set(ByVal value As String)
            _VisitKeyUnique = value
        End Set
    End Property

    Private _PT_NO As String
    Public Property PT_NO() As String
        Get
            Return _PT_NO
        End Get
        Set(ByVal value As String)
            _PT_NO = value
        End Set
    End Property

    Private _Remarks As String = ""
    Public Property Remarks() As String
        Get
            Return _Remarks
        End Get
        Set(ByVal value As String)
            _Remarks = value
        End Set
    End Property

End Class
