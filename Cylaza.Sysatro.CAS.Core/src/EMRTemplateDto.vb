''' <summary>
''' Holds template data as public fields; the strings start empty and TemplateSlno starts at 0.
''' </summary>
Public Class EMRTemplateDto
    Public TemplateType As String = ""
    Public TemplateDescription As String = ""
    Public TemplateSlno As Long

    Public TemplateStatus As String = ""
    Public TemplateMainDesc As String = ""
    Public TemplateKeyWord As String = ""
    Public TemplateDoCode As String = ""
End Class
