''' <summary>
''' Pairs RandomTempId with a list that starts empty for each instance.
''' </summary>
Public Class DynamicTemplateList

    Property RandomTempId As String

    Property DynTempDtoList As New List(Of DynamicTemplateDto)

End Class
