''' <summary>
''' Holds nine string properties, each defaulting to an empty string rather than Nothing, and adds
''' no behaviour to the inherited DTO base.
''' </summary>
Public Class OPChartInDto
    Inherits DTO
    Public Property PTNO As String = ""
    Public Property CHDDATE As String = ""
    Public Property CHCSLNO As String = ""
    Public Property USCODE As String = ""
    Public Property CHCMHCODE As String = ""
    Public Property CHDOUT As String = ""
    Public Property VSCSLNO As String = ""
    Public Property CHCTYPE As String = ""
    Public Property DOCODE As String = ""
End Class
