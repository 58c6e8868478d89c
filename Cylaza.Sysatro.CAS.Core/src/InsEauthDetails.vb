''' <summary>
''' Holds the header values of one InsEauthDetails record as plain strings, plus a DataTable of
''' diagnosis rows. There is no validation, parsing or derived value; each property just stores and
''' returns what a caller set.
''' </summary>
Public NotInheritable Class InsEauthDetails
    ''' <summary>
    ''' Every string field here defaults to Nothing rather than an empty string, so callers that
    ''' concatenate or compare should allow for it.
    ''' </summary>
    Dim _EncounterType As String
    Public Property EncounterType() As String
        Get
            Return _EncounterType
        End Get
        Set(ByVal value As String)
            _EncounterType = value
        End Set
    End Property

    Dim _TransactionID As String
    Public Property TransactionID() As String
        Get
            Return _TransactionID
        End Get
        Set(ByVal value As String)
            _TransactionID = value
        End Set
    End Property

    Dim _PatientName As String
    Public Property PatientName() As String
        Get
            Return _PatientName
        End Get
        Set(ByVal value As String)
            _PatientName = value
        End Set
    End Property

    Dim _Ptno As String
    Public Property Ptno() As String
        Get
            Return _Ptno
        End Get
        Set(ByVal value As String)
            _Ptno = value
        End Set
    End Property

    Dim _MemberID As String
    Public Property MemberID() As String
        Get
            Return _MemberID
        End Get
        Set(ByVal value As String)
            _MemberID = value
        End Set
    End Property

    Dim _EmiratesID As String
    Public Property EmiratesID() As String
        Get
            Return _EmiratesID
        End Get
        Set(ByVal value As String)
            _EmiratesID = value
        End Set
    End Property

    Dim _Insurance As String
    Public Property Insurance() As String
        Get
            Return _Insurance
        End Get
        Set(ByVal value As String)
            _Insurance = value
        End Set
    End Property

    Dim _IDPayer As String
    Public Property IDPayer() As String
        Get
            Return _IDPayer
        End Get
        Set(ByVal value As String)
            _IDPayer = value
        End Set
    End Property

    Dim _Comments As String
    Public Property Comments() As String
        Get
            Return _Comments
        End Get
        Set(ByVal value As String)
            _Comments = value
        End Set
    End Property

    ''' <summary>
    ''' ReqDate is a String, not a Date, so no format is enforced; callers that compare or sort
    ''' dates must parse it themselves, and an unset value is Nothing.
    ''' </summary>
    Dim _ReqDate As String
    Public Property ReqDate() As String
        Get
            Return _ReqDate
        End Get
        Set(ByVal value As String)
            _ReqDate = value
        End Set
    End Property

    ''' <summary>
    ''' This starts as an empty DataTable with no columns, so callers must add the columns they read
    ''' before filling rows; the setter replaces this instance with whatever table is passed.
    ''' </summary>
    Dim _dtDiagnosis As New DataTable
    Public Property dtDiagnosis() As DataTable
        Get
            Return _dtDiagnosis
        End Get
        Set(ByVal value As DataTable)
            _dtDiagnosis = value
        End Set
    End Property

End Class
