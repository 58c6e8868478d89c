''' <summary>
''' DTO-derived record whose only initialised property is sStatus, which starts as "N". Other
''' strings start as Nothing, and CertificateId starts at zero.
''' </summary>
Public Class CertificateDto
    Inherits DTO

    Property CertificateId As Integer
    Property PatientId As String
    Property DoctorCode As String
    Property CertificateDate As Date
    Property Certificate As String
    Property ShowSignature As String
    Property PrepareDoctorCode As String
    Property EditDate As Date
    Property sStatus As String = "N"

End Class
