Imports System.Data.OleDb
Imports Cylaza.Sysatro.CAS.Core

Partial Public Class VisitDAL
    ''' <summary>
    ''' Writes a new patient (PATIENT and CFORM, numbered by GeneratePatientNo) on the caller's
    ''' command and transaction, as SaveVisit does, for RegistrationDAL.SaveVisit. The command's
    ''' parameters must be empty. Returns the DTO with PtNo set; throws on failure.
    ''' </summary>
    Friend Function SavePatientOnCommand(ByVal _patientDto As PatientDto, ByVal _hosSettDto As HospitalSettingsDto, ByVal _oleDbCommand As OleDbCommand) As PatientDto
        Return SavePatient(_patientDto, _hosSettDto, _oleDbCommand)
    End Function
End Class
