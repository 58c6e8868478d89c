''' <summary>
''' Groups five untyped ArrayLists for one final settlement, each created empty with the object, so
''' its getter returns a usable list until a setter stores Nothing. Getters return the stored list
''' itself, so callers that Add to it change this object's state. The lists share no length check.
''' </summary>
Public NotInheritable Class FinalSettlementDto
    Dim _rccslno As New ArrayList
    Public Property rccslno() As ArrayList
        Get
            Return _rccslno
        End Get
        Set(ByVal value As ArrayList)
            _rccslno = value
        End Set
    End Property


    Dim _Remarks As New ArrayList
    Public Property Remarks() As ArrayList
        Get
            Return _Remarks
        End Get
        Set(ByVal value As ArrayList)
            _Remarks = value
        End Set
    End Property

    Dim _Sessionid As New ArrayList
    Public Property Sessionid() As ArrayList
        Get
            Return _Sessionid
        End Get
        Set(ByVal value As ArrayList)
            _Sessionid = value
        End Set
    End Property


    ''' <summary>
    ''' Items are Object, so amounts must be converted before they are summed.
    ''' </summary>
    Dim _RefundAmt As New ArrayList
    Public Property RefundAmt() As ArrayList
        Get
            Return _RefundAmt
        End Get
        Set(ByVal value As ArrayList)
            _RefundAmt = value
        End Set
    End Property

    Dim _marking As New ArrayList
    Public Property marking() As ArrayList
        Get
            Return _marking
        End Get
        Set(ByVal value As ArrayList)
            _marking = value
        End Set
    End Property
End Class
