' Looks up the admission for an inpatient number to get its patient number, loads that patient's
' diagnoses, and optionally narrows them to one doctor code.
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.SqlDataLayer

Public Class NSDoctorsDiagnosisBLL

    Public Function GetDoctorsDiagnosis(ByVal IpNo As String, Optional ByVal DocCode As String = "") As DataTable
        Dim _admission As DataTable = New DischargeDiagnosisDAL().GetIPadmissDischarge(IpNo)
        ' Needs at least one admission row, since the patient number is read from the first row.
        Dim _diagnosis As DataTable = New IPDiagnosisDAL().LoadDiagnosis(_admission.Rows(0)("PT_NO").ToString(), 0, Nothing, DocCode, IpNo)
        ' Doubled quotes keep the code a single filter literal; an empty code keeps every row.
        If DocCode <> "" Then _diagnosis.DefaultView.RowFilter = "DO_CODE = '" & DocCode.Replace("'", "''") & "'"
        Return _diagnosis.DefaultView.ToTable()
    End Function


End Class
