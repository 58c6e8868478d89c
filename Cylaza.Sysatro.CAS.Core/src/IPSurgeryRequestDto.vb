' Sealed DTO subclass that carries one surgery request as scalar codes, plus two lists of doctor
' codes.
Imports Cylaza.Sysatro.CAS.Infrastructure

Public NotInheritable Class IPSurgeryRequestDto : Inherits DTO
    Public Property PatientNo As String
    Public Property IpNo As String
    Public Property SurTypeCode As String
    Public Property SurgeryCode As String
    Public Property SurPriority As String
    Public Property AnsTypeCode As String
    Public Property ReqDocCode As String
    Public Property SurDate As DateTime
    Public Property OuCode As String
    Public Property Remarks As String
    ''' <summary>
    ''' This list has no initializer, so it is Nothing until assigned, and callers must create it
    ''' before adding codes.
    ''' </summary>
    Public Property SurDoctorCode As List(Of String)
    Public Property AnaesDoctorCode As List(Of String)
    Public Property ReqNo As String
    Public Property Saved As Boolean
End Class
