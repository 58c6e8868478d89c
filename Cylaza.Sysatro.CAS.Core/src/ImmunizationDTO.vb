''' <summary>
''' Holds an immunization record for a patient visit, with vaccine and medicine orders and pharmacy
''' request fields. String properties start empty rather than Nothing. Vaccines and Medicines stay
''' Nothing until assigned, so check them before use.
''' </summary>
Public NotInheritable Class ImmunizationDto
    Inherits DTO
    Public Property PatientNo As String = ""
    Public Property DoCode As String = ""
    Public Property VisitSlNo As String = ""
    Public Property VisitDate As Date
    Public Property ImmnSlno As String = ""
    Public Property GivenDate As Date
    Public Property DueDate As Date
    Public Property EndDueDate As Date
    Public Property GivenRemarks As String = ""
    Public Property Vaccines As InvestigationDto
    Public Property Medicines As List(Of PrescMedDto)
    Public Property RequestToPharmacy As Boolean
    Public Property PharmacyCode As String = ""
    Public Property DrSlno As String = ""
    Public Property PrSlno As String = ""

End Class

''' <summary>
''' Its strings also default to empty, so they are not Nothing on a new instance.
''' </summary>
Public Class ImmunizationStatusDto

    Public Property ptNo As String = ""
    Public Property ImmunSlno As String = ""
    Public Property InformDate As Date
    Public Property InformRemarks As String = ""

End Class
