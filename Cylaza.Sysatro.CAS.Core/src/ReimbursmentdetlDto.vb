''' <summary>
''' Holds the Reimbursmentslno string together with six ArrayLists: one of item codes and five more
''' with rei_-prefixed names. The lists are created empty with the object and returned by reference,
''' so callers that Add to them change this object. The class keeps the lists at no common length,
''' so pairing items across lists by position is up to the caller.
''' </summary>
Public NotInheritable Class ReimbursmentdetlDto
    ''' <summary>
    ''' Gets or sets Reimbursmentslno
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Dim _Reimbursmentslno As String
    ''' <summary>
    ''' Unlike the lists, this string is not initialised, so it reads Nothing until it is set.
    ''' </summary>
    Public Property Reimbursmentslno() As String
        Get
            Return _Reimbursmentslno
        End Get
        Set(ByVal value As String)
            _Reimbursmentslno = value
        End Set
    End Property

    ''' <summary>
    ''' ArrayList items are Object, so code reading them must cast, and a type mismatch fails only
    ''' at run time.
    ''' </summary>
    Dim _itemcode As New ArrayList
    Public Property itemcode() As ArrayList
        Get
            Return _itemcode
        End Get
        Set(ByVal value As ArrayList)
            _itemcode = value
        End Set
    End Property

    Dim _rei_cancel As New ArrayList
    Public Property rei_cancel() As ArrayList
        Get
            Return _rei_cancel
        End Get
        Set(ByVal value As ArrayList)
            _rei_cancel = value
        End Set
    End Property

    Dim _rei_recvd As New ArrayList
    Public Property rei_recvd() As ArrayList
        Get
            Return _rei_recvd
        End Get
        Set(ByVal value As ArrayList)
            _rei_recvd = value
        End Set
    End Property

    Dim _rei_chked As New ArrayList
    Public Property rei_chked() As ArrayList
        Get
            Return _rei_chked
        End Get
        Set(ByVal value As ArrayList)
            _rei_chked = value
        End Set
    End Property

    Dim _rei_ackd As New ArrayList
    Public Property rei_ackd() As ArrayList
        Get
            Return _rei_ackd
        End Get
        Set(ByVal value As ArrayList)
            _rei_ackd = value
        End Set
    End Property

    Dim _rei_returned As New ArrayList
    Public Property rei_returned() As ArrayList
        Get
            Return _rei_returned
        End Get
        Set(ByVal value As ArrayList)
            _rei_returned = value
        End Set
    End Property


End Class
