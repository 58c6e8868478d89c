''' <summary>
''' Holds one doctor's profile, contact, registration and login fields on the DTO base, and is
''' sealed so no class can extend it. No property has an initializer, so unset Strings are Nothing
''' and unset Dates are Date.MinValue, which is what readers see whenever a value was never
''' assigned.
''' </summary>
Public NotInheritable Class DoctorDto
    Inherits DTO

    Public Property DoCode As String
#Region "properties"
    Public Property DocName As String
    Public Property DocShortName As String
    Public Property SpCode As String
    Public Property Speciality As String
    Public Property DocQualification As String
    Public Property DocAddress1 As String
    Public Property DocAddress2 As String
    Public Property DocAddress3 As String
    Public Property DocAddress4 As String
    Public Property DocPhone As String
    Public Property DocMobile As String
    Public Property DocRegNo As String
    Public Property DepartmentCode As String
    Public Property DocRegDate As Date
    Public Property Active As Boolean
    Public Property EditDate As Date
    Public Property DocELogName As String
    Public Property DocELogPassword As String
    Public Property DepartmentName As String
    Public Property DoctorDpType As String
    Public Property Salutation As String
    Public Property DocEmail As String
    Public Property DocRank As String

    ''' <summary>
    ''' The cancel-prefixed properties form a separate group; nothing in the class ties them to the
    ''' fields above, so each is set and read on its own.
    ''' </summary>
    Public Property cancelDoCode As String
    Public Property cancelDepCode As String
    Public Property cancelUsCode As String
    Public Property cancelEntDate As Date
    Public Property cancelDhcMhCode As String
    Public Property cancelDhdEditDate As Date
#End Region

End Class
