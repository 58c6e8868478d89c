''' <summary>
''' Holds five read-write values, one Date and four strings. Each property is a plain pass-through
''' to its backing field, with no validation or derived values.
''' </summary>
Public Class MRDPatientBlockDto

    ''' <summary>
    ''' This field has no initializer, so BPC_Date reads as DateTime.MinValue until set.
    ''' </summary>
    Private _BPC_Date As Date
    ''' <summary>
    ''' BPC_Starting and BPC_Ending are kept as strings with empty-string defaults. Nothing here
    ''' compares them or checks that the start is not after the end.
    ''' </summary>
    Private _BPC_Starting As String = ""
    Private _BPC_Ending As String = ""
    Private _BPC_Outlet As String = ""
    Private _BPC_Type As String = ""

    Public Property BPC_Date() As Date
        Get
            Return _BPC_Date
        End Get
        Set(ByVal value As Date)
            _BPC_Date = value
        End Set
    End Property
    Public Property BPC_Starting() As String
        Get
            Return _BPC_Starting
        End Get
        Set(ByVal value As String)
            _BPC_Starting = value
        End Set
    End Property
    Public Property BPC_Ending() As String
        Get
            Return _BPC_Ending
        End Get
        Set(ByVal value As String)
            _BPC_Ending = value
        End Set
    End Property
    Public Property BPC_Outlet() As String
        Get
            Return _BPC_Outlet
        End Get
        Set(ByVal value As String)
            _BPC_Outlet = value
        End Set
    End Property
    Public Property BPC_Type() As String
        Get
            Return _BPC_Type
        End Get
        Set(ByVal value As String)
            _BPC_Type = value
        End Set
    End Property
End Class
