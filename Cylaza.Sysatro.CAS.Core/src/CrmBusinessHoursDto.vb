''' <summary>
''' Holds a business-hours header (name, description, type, active flag defaulting to "Y", user
''' code, date) and its list of day rows. The list starts empty with each instance, so rows can be
''' added at once. Each row carries its duration in minutes and hours (both 0 by default), start and
''' end times, and a day string. EdDate, BDD_STARTINGHOUR and BDD_ENDINGHOUR default to Nothing,
''' which for Date is its minimum value.
''' </summary>
Public Class CrmBusinessHoursDto
    Public Property BH_SLNO As Integer
    Public Property BHC_NAME As String
    Public Property BHC_DESC As String = ""
    Public Property BHC_TYPE As String
    Public Property BHC_ACTIVE As Char = "Y"
    Public Property UserCode As String = ""
    Public Property EdDate As Date = Nothing
    Public Property ListDetailDTO As List(Of CrmBusinessHoursDetailDto) = New List(Of CrmBusinessHoursDetailDto)
End Class

Public Class CrmBusinessHoursDetailDto
    Public Property BDN_DURATIONMINS As Integer = 0
    Public Property BDN_DURATIONHRS As Integer = 0
    Public Property BDD_STARTINGHOUR As Date = Nothing
    Public Property BDD_ENDINGHOUR As Date = Nothing
    Public Property BDC_DAY As String = ""

End Class
