''' <summary>
''' Heads one component separation process and holds its detail rows in ComponentList, which is
''' Nothing until assigned. The blood group is stored whole and also split into NameBloodGroup and
''' RHtypeBloodGroup, with nothing here keeping them in step.
''' </summary>
Public NotInheritable Class BloodBankComponentSeperationHEADERDto
    Public Property ProcessCode() As String
    Public Property ProcessDate() As DateTime
    Public Property ProcessBy() As String
    Public Property BleedCode() As String
    Public Property UserCode() As String
    Public Property Category() As String
    Public Property Suppler() As String
    Public Property BloodGroup() As String
    Public Property NameBloodGroup() As String
    Public Property RHtypeBloodGroup() As String
    Public Property ComponentList() As List(Of BloodBankComponentSeperationDETAILDto)
    Public Property LotNo() As String

End Class
