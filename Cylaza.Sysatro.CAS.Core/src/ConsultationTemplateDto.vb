''' <summary>
''' Three DTO-derived carriers with no logic. TemplateDto uses properties with empty-string
''' defaults. TemplateMapingDto and TemplateListDto expose public fields, which code that reads only
''' properties, such as data binding, does not see.
''' </summary>
Public NotInheritable Class TemplateDto
    Inherits DTO
    Public Property TemplateId As Integer
    Public Property TemplateName As String
    Public Property Template As String = ""
    Public Property Active As String = ""
    Public Property EditDate As DateTime
    Public Property docode As String = ""
End Class

Public Class TemplateMapingDto
    Inherits DTO
    Public Do_Code As String
    Public US_Code As String
    Public mh_code As String
    Public TTN_CODE As String
    Public mode As String
    Public SLNO As Integer
End Class

Public Class TemplateListDto
    Inherits DTO
    Public DTN_SLNO As Integer
    Public TGN_CODE As String
    Public TMN_SLNO As String
    Public SelectedFav As String = "N"
End Class
