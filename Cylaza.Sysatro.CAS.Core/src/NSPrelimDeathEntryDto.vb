''' <summary>
''' Plain data holder derived from DTO that only calls the base constructor. Most strings start as
''' empty text. OU_CODE starts as Nothing, and the Date properties start at the Date default.
''' </summary>
Public Class NSPrelimDeathEntryDto
    Inherits DTO
    Public Sub New()
        MyBase.New()

    End Sub
    Public Property PDN_SLNO As Integer
    Public Property PT_NO As String = ""
    Public Property IP_NO As String = ""
    Public Property US_CODE As String = ""
    Public Property OU_CODE As String
    Public Property ENTDATE As Date
    Public Property DEATHDATE As Date

    Public Property DECLAREDDOCODE As String = ""
    Public Property PDC_DEATHCARE As String = ""
    Public Property PDC_DEATHCAREDATE As Date
    Public Property PDC_DEATHCAREUSCODE As String = ""

    Public Property Viewed As String = ""
    Public Property Closed As String = ""
    Public Property Remarks As String = ""
End Class
