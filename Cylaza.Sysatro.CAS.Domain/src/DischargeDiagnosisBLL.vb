' Handles discharge diagnosis data through DischargeDiagnosisDAL: loading current and previous
' diagnoses, saving or editing the discharge record, and reading summaries, admission and
' discharge details, IP and OP diagnoses, patient age and last discharge date. Each method creates
' its own DAL instance and returns the result unchanged, so calls are independent. Most methods
' return DataTables, but GetIPDiagnosis returns an IPConsultDto.
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.SqlDataLayer

Public Class DischargeDiagnosisBLL

    ''' <summary>
    ''' DsSlno is a Long that defaults to 0 when left out, so the data layer gets 0 rather than a
    ''' missing value.
    ''' </summary>
    Public Function LoadDiagnosis(ipno As String, Optional CallFrom As String = "", Optional PatientNo As String = "", Optional ByVal DsSlno As Long = 0) As DataTable
        Dim objData = New DischargeDiagnosisDAL()
        Return objData.LoadDiagnosis(ipno, CallFrom, PatientNo, DsSlno)
    End Function
    ''' <summary>
    ''' Only the DTO is required. The text options default to empty strings and ChkCompVal to 0, and
    ''' all seven values are forwarded in the order declared.
    ''' </summary>
    Public Function SaveEditDischargeDiagnosis(_DischargeMast As DischargeDiagnosisMastDto, Optional mode As String = "", Optional _datafrom As String = "", Optional ModuleNo As String = "", Optional CallFrom As String = "", Optional Complaints As String = "", Optional ChkCompVal As Integer = 0) As Boolean
        Dim objData = New DischargeDiagnosisDAL()
        Return objData.SaveEditDischargeDiagnosis(_DischargeMast, mode, _datafrom, ModuleNo, CallFrom, Complaints, ChkCompVal)
    End Function
    Public Function GetDischargeSummary(IPNO As String, Optional cvslno As String = "", Optional Trslno As String = "") As DataTable
        Dim objData = New DischargeDiagnosisDAL()
        Return objData.GetDischargeSummary(IPNO, cvslno, Trslno)
    End Function
    Public Function GetIPadmissDischarge(ip_no As String) As DataTable
        Dim objData = New DischargeDiagnosisDAL()
        Return objData.GetIPadmissDischarge(ip_no)
    End Function
    Public Function LoadIPDiagnosis(VSC_Slno As String, pt_no As String, Do_Code As String) As DataTable
        Dim objData = New DischargeDiagnosisDAL()
        Return objData.LoadIPDiagnosis(VSC_Slno, pt_no, Do_Code)
    End Function
    Public Function LoadOPDiagnosis(pt_no As String, Do_Code As String) As DataTable
        Dim objData = New DischargeDiagnosisDAL()
        Return objData.LoadOPDiagnosis(pt_no, Do_Code)
    End Function
    Public Function GetPatAge(_PtNo As String) As DataTable
        Dim objData = New DischargeDiagnosisDAL()
        Return objData.GetPatAge(_PtNo)
    End Function
    ''' <summary>
    ''' The method name differs from the call it makes, which is GetDischargeDiagnosis. That call's
    ''' typed IPConsultDto is returned directly, unlike the DataTable results elsewhere in this
    ''' class.
    ''' </summary>
    Public Function GetIPDiagnosis(VisitSlNo As String, PatientNo As String, DoctorCode As String) As IPConsultDto
        Dim objData = New DischargeDiagnosisDAL()
        Return objData.GetDischargeDiagnosis(VisitSlNo, PatientNo, DoctorCode)
    End Function
    Public Function GetLastDischargeDate(Ptno As String) As DataTable
        Dim objData = New DischargeDiagnosisDAL()
        Return objData.GetLastDischargeDate(Ptno)
    End Function
    ''' <summary>
    ''' This takes the same first three parameters as LoadDiagnosis but has no DsSlno.
    ''' </summary>
    Public Function LoadPrevDischargeDiagnosis(ipno As String, Optional CallFrom As String = "", Optional PatientNo As String = "") As DataTable
        Dim objData = New DischargeDiagnosisDAL()
        Return objData.LoadPrevDischargeDiagnosis(ipno, CallFrom, PatientNo)
    End Function
End Class
