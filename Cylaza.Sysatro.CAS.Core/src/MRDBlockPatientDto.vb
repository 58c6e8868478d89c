''' <summary>
''' Holds one DateTime and four strings as independent read/write properties with pass-through
''' setters; it does not derive from DTO, so it cannot be passed where a DTO is required.
''' </summary>
Public Class MRDBlockPatientDto

    ''' <summary>
    ''' Has no initializer, so BPC_Date reads as DateTime.MinValue until set, whereas the four
    ''' string fields start empty and read as Nothing only if a caller assigns Nothing.
    ''' </summary>
    Private _BPC_Date As DateTime
    Private _BPC_Starting As String = ""
    Private _BPC_Ending As String = ""
    Private _BPC_Outlet As String = ""
    Private _BPC_Type As String = ""
    Public Property BPC_Date() As DateTime
        Get
            Return _BPC_Date
        End Get
        Set(value As DateTime)
            _BPC_Date = value
        End Set
    End Property
    Public Property BPC_Starting() As String
        Get
            Return _BPC_Starting
        End Get
        Set(value As String)
            _BPC_Starting = value
        End Set
    End Property
    Public Property BPC_Ending() As String
        Get
            Return _BPC_Ending
        End Get
        Set(value As String)
            _BPC_Ending = value
        End Set
    End Property
    Public Property BPC_Outlet() As String
        Get
            Return _BPC_Outlet
        End Get
        Set(value As String)
            _BPC_Outlet = value
        End Set
    End Property
    Public Property BPC_Type() As String
        Get
            Return _BPC_Type
        End Get
        Set(value As String)
            _BPC_Type = value
        End Set
    End Property

End Class
