''' <summary>
''' Sealed DTO subclass shaped like FIBankAc and FICashAc. PostingType and ModuleCode default to ""
''' and Nacccode to 0, and each property is a plain get/set that stores any value given.
''' </summary>
Public NotInheritable Class FICreditAc : Inherits DTO

    Private _PostingType As String = ""
    Private _ModuleCode As String = ""
    Private _Nacccode As Integer

    Public Property PostingType() As String
        Get
            Return _PostingType
        End Get
        Set(ByVal Value As String)
            _PostingType = Value
        End Set
    End Property
    Public Property ModuleCode() As String
        Get
            Return _ModuleCode
        End Get
        Set(ByVal Value As String)
            _ModuleCode = Value
        End Set
    End Property
    Public Property Nacccode() As Integer
        Get
            Return _Nacccode
        End Get
        Set(ByVal Value As Integer)
            _Nacccode = Value
        End Set
    End Property

End Class
