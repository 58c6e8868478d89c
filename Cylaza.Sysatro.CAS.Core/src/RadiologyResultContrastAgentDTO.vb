''' <summary>
''' Describes one entry as plain properties, including two Boolean markers, Saved and Removed, that
''' this class never sets itself, so their meaning rests entirely on the code that builds and reads
''' lists of these entries.
''' </summary>
Public Class RadiologyResultContrastAgentDTO

#Region "Field Decleration"

    Private _PdCode As String
    Private _PdDesc As String
    ''' <summary>
    ''' A Char flag defaulting to "N"; PdCode and PdDesc have no initializer and read Nothing until
    ''' set, and both Boolean markers start False.
    ''' </summary>
    Private _Reaction As Char = "N"
    Private _Saved As Boolean
    Private _Removed As Boolean

#End Region

#Region "Property Decleration"

    Public Property PdCode As String
        Get
            Return _PdCode
        End Get
        Set(value As String)
            _PdCode = value
        End Set
    End Property

    Public Property PdDesc As String
        Get
            Return _PdDesc
        End Get
        Set(value As String)
            _PdDesc = value
        End Set
    End Property

    Public Property Reaction As Char
        Get
            Return _Reaction
        End Get
        Set(value As Char)
            _Reaction = value
        End Set
    End Property

    Public Property Saved As Boolean
        Get
            Return _Saved
        End Get
        Set(value As Boolean)
            _Saved = value
        End Set
    End Property

    Public Property Removed As Boolean
        Get
            Return _Removed
        End Get
        Set(value As Boolean)
            _Removed = value
        End Set
    End Property
#End Region

End Class
