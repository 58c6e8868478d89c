''' <summary>
''' Holds one row linking four codes, PT_CODE, RC_CODE, US_CODE and MH_CODE, as plain get/set
''' properties with no checks. Unlike the DTO-derived classes, its fields have no initializers, so
''' each property returns Nothing until it is assigned. MappingDTO collects these rows in its
''' ItemList.
''' </summary>
Public NotInheritable Class PatientRoomcatMappingDto
    Private _PT_CODE As String
    Private _RC_CODE As String
    Private _US_CODE As String
    Private _MH_CODE As String

    Public Property PT_CODE() As String
        Get
            Return Me._PT_CODE
        End Get
        Set(ByVal value As String)
            Me._PT_CODE = value
        End Set
    End Property
    Public Property RC_CODE() As String
        Get
            Return Me._RC_CODE
        End Get
        Set(ByVal value As String)
            Me._RC_CODE = value
        End Set
    End Property
    Public Property US_CODE() As String
        Get
            Return Me._US_CODE
        End Get
        Set(ByVal value As String)
            Me._US_CODE = value
        End Set
    End Property
    Public Property MH_CODE() As String
        Get
            Return Me._MH_CODE
        End Get
        Set(ByVal value As String)
            Me._MH_CODE = value
        End Set
    End Property

End Class
    
