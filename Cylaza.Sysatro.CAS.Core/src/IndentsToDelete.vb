''' <summary>
''' Carries the key values that identify indent entries to remove (item, supplier, store, order date
''' and indent number) as plain read/write properties with no logic.
''' </summary>
Public NotInheritable Class IndentsToDelete
    Inherits DTO

    Public Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' The string keys start empty rather than Nothing, while _OrdDate has no initializer and stays
    ''' at DateTime.MinValue until set, so a caller that skips it passes that minimum date.
    ''' </summary>
    Private _Item As String = ""  ' ITN_SLNO
    Private _Supplier As String = ""  ' IN_SUPCODE
    Private _Store As String = "" ' IN_STORE 
    Private _OrdDate As DateTime ' OR_DATE 
    Private _IndentNum As String = "" ' ORC_NUM 

    Public Property Item() As String
        Get
            Return _Item
        End Get
        Set(ByVal Value As String)
            _Item = Value
        End Set
    End Property

    Public Property Supplier() As String
        Get
            Return _Supplier
        End Get
        Set(ByVal Value As String)
            _Supplier = Value
        End Set
    End Property

    Public Property Store() As String
        Get
            Return _Store
        End Get
        Set(ByVal Value As String)
            _Store = Value
        End Set
    End Property


    Public Property OrdDate() As DateTime
        Get
            Return _OrdDate
        End Get
        Set(ByVal Value As DateTime)
            _OrdDate = Value
        End Set
    End Property

    Public Property IndentNum() As String
        Get
            Return _IndentNum
        End Get
        Set(ByVal Value As String)
            _IndentNum = Value
        End Set
    End Property

End Class
