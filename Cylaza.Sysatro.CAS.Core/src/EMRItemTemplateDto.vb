''' <summary>
''' Holds three template strings as public fields, each starting empty.
''' </summary>
Public Class EMRItemTemplateDto
    Public TemplateType As String = ""
    Public TemplateDescription As String = ""
    Public NewTemplateType As String = ""
End Class
