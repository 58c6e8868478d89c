' Carries five string identifiers as read/write properties on a DTO subclass. The constructor only
' calls the base constructor, and the setters store values unchanged.
Imports System


Public Class SRMarkingDto
    Inherits DTO

#Region " Constructors "
    Public Sub New()
        ' This runs whatever setup the base DTO constructor does before the fields are used.
        MyBase.New()
    End Sub

#End Region

#Region " Private Variables "
    ''' <summary>
    ''' These fields have no initializers, unlike the two settings classes, so each property returns
    ''' Nothing until it is set. Callers must handle null strings. Number-like values are kept as
    ''' text, so they compare as strings: "10" sorts before "9".
    ''' </summary>
    Private _SicSlno As String
    Private _IT_Code As String
    Private _ITC_Doc_Type As String
    Private _ITC_Doc_No As String
    Private _ITC_SlNo As String
#End Region

#Region " Public Get/Set Properties "
    Public Property SicSlno() As String
        Get
            SicSlno = _SicSlno
        End Get
        Set(ByVal value As String)
            _SicSlno = value
        End Set
    End Property

    Public Property IT_Code() As String
        Get
            IT_Code = _IT_Code
        End Get
        Set(ByVal value As String)
            _IT_Code = value
        End Set
    End Property

    Public Property ITC_Doc_Type() As String
        Get
            ITC_Doc_Type = _ITC_Doc_Type
        End Get
        Set(ByVal value As String)
            _ITC_Doc_Type = value
        End Set
    End Property

    Public Property ITC_Doc_No() As String
        Get
            ITC_Doc_No = _ITC_Doc_No
        End Get
        Set(ByVal value As String)
            _ITC_Doc_No = value
        End Set
    End Property

    Public Property ITC_SlNo() As String
        Get
            ITC_SlNo = _ITC_SlNo
        End Get
        Set(ByVal value As String)
            _ITC_SlNo = value
        End Set
    End Property
#End Region

End Class
