''' <summary>
''' Hold a dental category as plain data: DentalCategoryItem holds one code, its description and a
''' cancel value, and DentalCategoryDto holds a category's code, user, description, alias and status
''' along with a list of those items. Every property passes straight through to its backing field
''' with no validation, so any string, including Nothing, is stored exactly as given.
''' </summary>
Public Class DentalCategoryItem
    Private _ProCode As String
    Public Property ProCode() As String
        Get
            Return _ProCode
        End Get
        Set(value As String)
            _ProCode = value
        End Set
    End Property
    Private _ProDesc As String
    Public Property ProDesc() As String
        Get
            Return _ProDesc
        End Get
        Set(value As String)
            _ProDesc = value
        End Set
    End Property
    ''' <summary>
    ''' CancelVal is free text rather than a Boolean, and nothing here checks which values it may
    ''' take.
    ''' </summary>
    Private _CancelVal As String
    Public Property CancelVal() As String
        Get
            Return _CancelVal
        End Get
        Set(value As String)
            _CancelVal = value
        End Set
    End Property
End Class
Public Class DentalCategoryDto : Inherits DTO
    ''' <summary>
    ''' The list starts empty, so a new instance can be appended to without a null check. Only
    ''' assigning Nothing through the setter makes it null, and the setter keeps the given list
    ''' reference rather than a copy.
    ''' </summary>
    Private _DentalCategoryItem As List(Of DentalCategoryItem) = New List(Of DentalCategoryItem)
    Public Property DentalCategoryItem() As List(Of DentalCategoryItem)
        Get
            Return _DentalCategoryItem
        End Get
        Set(value As List(Of DentalCategoryItem))
            _DentalCategoryItem = value
        End Set
    End Property

    Private _DcCode As String
    Public Property DcCode() As String
        Get
            Return _DcCode
        End Get
        Set(value As String)
            _DcCode = value
        End Set
    End Property

    Private _User As String
    Public Property User() As String
        Get
            Return _User
        End Get
        Set(value As String)
            _User = value
        End Set
    End Property

    Private _CatDesc As String
    Public Property CatDesc() As String
        Get
            Return _CatDesc
        End Get
        Set(value As String)
            _CatDesc = value
        End Set
    End Property

    Private _CatAlias As String
    Public Property CatAlias() As String
        Get
            Return _CatAlias
        End Get
        Set(value As String)
            _CatAlias = value
        End Set
    End Property

    Private _Status As String
    Public Property Status() As String
        Get
            Return _Status
        End Get
        Set(value As String)
            _Status = value
        End Set
    End Property

End Class
