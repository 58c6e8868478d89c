''' <summary>
''' Standalone template node that does not extend DTO. Each new instance starts with EcnActive at 1
''' and EcdDate set to the clock at construction, while EcnParentSlno defaults to 0.
''' </summary>
Public Class DynamicTemplateDto

    Property EcnSlno As Integer

    Property EccDesc As String

    Property EcnType As Integer

    Property EcnActive As Integer = 1

    Property EcdDate As DateTime = DateTime.Now

    Property EccUserCode As String = ""

    Property EcnOrder As String = ""

    Property EccTemplateDesc As String = ""

    Property EcnParentSlno As Integer

    Property EccControlType As String

    Property EccControlData As String

End Class
