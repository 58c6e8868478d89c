''' <summary>
''' Pairs a PT_CODE with a list of PatientRoomcatMappingDto rows; ItemList is Nothing until a list
''' is assigned, and nothing ties this PT_CODE to the PT_CODE of each row.
''' </summary>
Public Class MappingDTO
    Private _PT_CODE As String
    Private _ItemList As List(Of PatientRoomcatMappingDto)

    Public Property PT_CODE() As String
        Get
            Return Me._PT_CODE
        End Get
        Set(ByVal value As String)
            Me._PT_CODE = value
        End Set
    End Property
    Public Property ItemList() As List(Of PatientRoomcatMappingDto)
        Get
            Return Me._ItemList
        End Get
        Set(ByVal value As List(Of PatientRoomcatMappingDto))
            Me._ItemList = value
        End Set
    End Property

End Class
 
