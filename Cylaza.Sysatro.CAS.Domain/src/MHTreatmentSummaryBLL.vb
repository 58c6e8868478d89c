' Thin business layer over MHTreatmentSummaryDAL that looks up outpatient visits, hospital URLs
' and hospital lists. Each call builds a new data-layer object, passes every argument through
' unchanged and returns its DataTable as is.
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.SqlDataLayer

Public Class MHTreatmentSummaryBLL
    Public Function GetOpVisits(ByVal PatientNo As String, Optional ByVal MHCode As String = "", Optional ByVal DoctorCode As String = "") As DataTable
        Return (New MHTreatmentSummaryDAL).GetOpVisits(PatientNo, MHCode, DoctorCode)
    End Function
    Public Function GetHospitalUrl(ByVal MhCode As String) As DataTable
        Return (New MHTreatmentSummaryDAL).GetHospitalUrl(MhCode)
    End Function
    ''' <summary>
    ''' Both arguments are always passed explicitly, so when the caller omits them the data layer
    ''' receives False and an empty hospital code.
    ''' </summary>
    Public Function GetAllMultiHospitalDt(Optional ByVal HospStatus As Boolean = False, Optional ByVal HoCode As String = "") As DataTable
        Return (New MHTreatmentSummaryDAL).GetAllMultiHospitalDt(HospStatus, HoCode)
    End Function
End Class
