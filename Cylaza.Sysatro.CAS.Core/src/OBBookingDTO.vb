''' <summary>
''' Carries one booking request as a plain property bag with no base class, where each property
''' simply stores and returns its private field. Strings start as Nothing and the four date fields
''' start at their type's minimum value, so a caller must assign them before use or test for those
''' defaults.
''' </summary>
Public Class OBBookingDTO

    Private _vrqSlno As String
    Public Property vrqSlno() As String
        Get
            Return _vrqSlno
        End Get
        Set(ByVal value As String)
            _vrqSlno = value
        End Set
    End Property
    Private _PatientNo As String
    Public Property PatientNo() As String
        Get
            Return _PatientNo
        End Get
        Set(ByVal value As String)
            _PatientNo = value
        End Set
    End Property

    Private _DoCode As String
    Public Property DoCode() As String
        Get
            Return _DoCode
        End Get
        Set(ByVal value As String)
            _DoCode = value
        End Set
    End Property

    Private _ReqBydocode As String
    Public Property ReqBydocode() As String
        Get
            Return _ReqBydocode
        End Get
        Set(ByVal value As String)
            _ReqBydocode = value
        End Set
    End Property
    ''' <summary>
    ''' ReqByDate and Reqtodate are not checked against each other, so a Reqtodate earlier than
    ''' ReqByDate is kept as given.
    ''' </summary>
    Private _ReqByDate As DateTime
    Public Property ReqByDate() As DateTime
        Get
            Return _ReqByDate
        End Get
        Set(ByVal value As DateTime)
            _ReqByDate = value
        End Set
    End Property
    Private _Reqtodate As DateTime
    Public Property Reqtodate() As DateTime
        Get
            Return _Reqtodate
        End Get
        Set(ByVal value As DateTime)
            _Reqtodate = value
        End Set
    End Property
    ''' <summary>
    ''' LMP and EDD are independently settable dates; EDD is not derived from LMP here, so changing
    ''' one leaves the other untouched.
    ''' </summary>
    Private _LMP As Date
    Public Property LMP() As Date
        Get
            Return _LMP
        End Get
        Set(ByVal value As Date)
            _LMP = value
        End Set
    End Property
    Private _EDD As Date
    Public Property EDD() As Date
        Get
            Return _EDD
        End Get
        Set(ByVal value As Date)
            _EDD = value
        End Set
    End Property
    Private _VSCType As String
    Public Property VSCType() As String
        Get
            Return _VSCType
        End Get
        Set(ByVal value As String)
            _VSCType = value
        End Set
    End Property
    Private _Remarks As String
    Public Property Remarks() As String
        Get
            Return _Remarks
        End Get
        Set(ByVal value As String)
            _Remarks = value
        End Set
    End Property
    Private _VisitNo As String
    Public Property VisitNo() As String
        Get
            Return _VisitNo
        End Get
        Set(ByVal value As String)
            _VisitNo = value
        End Set
    End Property
End Class
