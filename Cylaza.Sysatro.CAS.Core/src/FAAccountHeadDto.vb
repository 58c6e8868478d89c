''' <summary>
''' Holds one account head as plain properties over private fields: code, name, type, company, an
''' Active flag, mhcode and uscode. Nothing is validated or linked between members. Text fields
''' start as Nothing and Active starts as False.
''' </summary>
Public Class FAAccountHeadDto

    ''' <summary>
    ''' Account Code (SLNo)
    ''' </summary>
    Private _AccountCode As String
    Public Property AccountCode() As String
        Get
            Return Me._AccountCode
        End Get
        Set(ByVal value As String)
            Me._AccountCode = value
        End Set
    End Property

    ''' <summary>
    ''' Account Name (Description)
    ''' </summary>
    Private _AccountName As String
    Public Property AccountName() As String
        Get
            Return Me._AccountName
        End Get
        Set(ByVal value As String)
            Me._AccountName = value
        End Set
    End Property

    ''' <summary>
    ''' Free text; no set of allowed account types is enforced here.
    ''' </summary>
    Private _AccountType As String
    Public Property AccountType() As String
        Get
            Return Me._AccountType
        End Get
        Set(ByVal value As String)
            Me._AccountType = value
        End Set
    End Property

    Private _Company As String
    Public Property Company() As String
        Get
            Return Me._Company
        End Get
        Set(ByVal value As String)
            Me._Company = value
        End Set
    End Property

    ''' <summary>
    ''' Reports False until a caller sets it.
    ''' </summary>
    Private _Active As Boolean
    Public Property Active() As Boolean
        Get
            Return Me._Active
        End Get
        Set(ByVal value As Boolean)
            Me._Active = value
        End Set
    End Property
    ''' <summary>
    ''' These lower-case names differ only in case from the Mhcode and USCode properties of
    ''' ERMedicationDto, and Visual Basic treats them as the same spelling.
    ''' </summary>
    Private _mhcode As String
    Public Property mhcode() As String
        Get
            Return Me._mhcode
        End Get
        Set(ByVal value As String)
            Me._mhcode = value
        End Set
    End Property

    Private _uscode As String
    Public Property uscode() As String
        Get
            Return Me._uscode
        End Get
        Set(ByVal value As String)
            Me._uscode = value
        End Set
    End Property

End Class
