' Exposes outpatient consultation operations through the business layer: consultant signing,
' complaints and history, admission history and its templates, last consultation and admission
' lookups, appointment and teleconsultation details, patient images, diagnoses, visit listings,
' diabetic passport entries and height and weight details. Every method creates its own new
' OpConsultDAL, forwards its arguments unchanged and returns that call's result directly. No state
' is kept between calls, so the methods can be called in any order. Nothing here validates input
' or catches errors, so any exception from the data layer reaches the caller unchanged.
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Core.Contracts
Imports Cylaza.Sysatro.CAS.Utility
Imports Cylaza.Sysatro.CAS.SqlDataLayer
Partial Public Class OpConsultBLL


    ''' <summary>
    ''' The result is the String the DAL returns, not a Boolean. The password is passed on exactly
    ''' as given, with no checking at this layer.
    ''' </summary>
    Public Function SaveSign(ByVal Ptno As String, ByVal VscSlno As String, ByVal DoCode As String, ByVal CvSlno As String, ByVal Password As String) As String
        ' A new DAL object is created for each call and dropped afterwards; no instance is shared
        ' between methods.
        Dim _OpConsultDal As New Cylaza.Sysatro.CAS.SqlDataLayer.OpConsultDAL
        Return _OpConsultDal.SaveSign(Ptno, VscSlno, DoCode, CvSlno, Password)
    End Function
    ''' <summary>
    ''' This lookup takes a 64-bit numeric key, unlike the string visit and patient numbers used by
    ''' most other methods here.
    ''' </summary>
    Public Function GetComplaintsAndHistory(ByVal OPnkey As Int64) As DataTable
        Dim _OpConsultDal As New Cylaza.Sysatro.CAS.SqlDataLayer.OpConsultDAL
        Return _OpConsultDal.GetComplaintsAndHistory(OPnkey)
    End Function

    Public Function SaveAdmissionHistory(ByVal _AdmnHistory As AdmissionhistoryDto) As Boolean
        Dim _OpConsultDal As New Cylaza.Sysatro.CAS.SqlDataLayer.OpConsultDAL
        Return _OpConsultDal.SaveAdmissionHistory(_AdmnHistory)
    End Function
    ''' <summary>
    ''' sType is passed through untouched, so any filtering it does depends only on the DAL.
    ''' </summary>
    Public Function GetAdmissionHistory(ByVal ptNo As String, ByVal VscSlno As String, ByVal sType As String) As DataTable
        Dim _OpConsultDal As New Cylaza.Sysatro.CAS.SqlDataLayer.OpConsultDAL
        Return _OpConsultDal.GetAdmissionHistory(ptNo, VscSlno, sType)
    End Function
    Public Function GetAdmissionHistoryTemplate(ByVal sWord As String) As DataTable
        Dim _OpConsultDal As New Cylaza.Sysatro.CAS.SqlDataLayer.OpConsultDAL
        Return _OpConsultDal.GetAdmissionHistoryTemplate(sWord)
    End Function
    ''' <summary>
    ''' Returns the Int64 the DAL produces for this patient and doctor pair.
    ''' </summary>
    Public Function GetLastConsultation(ByVal pt_no As String, ByVal doCode As String) As Int64
        Dim _OpConsultDal As New Cylaza.Sysatro.CAS.SqlDataLayer.OpConsultDAL
        Return _OpConsultDal.GetLastConsultation(pt_no, doCode)
    End Function
    Public Function GetLastAdmission(ByVal pt_no As String) As DataTable
        Dim _OpConsultDal As New Cylaza.Sysatro.CAS.SqlDataLayer.OpConsultDAL
        Return _OpConsultDal.GetLastAdmission(pt_no)
    End Function
    Public Function GetAppointmentInfoByVisit(ByVal VisitSlno As String) As DataTable
        Dim _OpConsultDAL As New Cylaza.Sysatro.CAS.SqlDataLayer.OpConsultDAL
        Return _OpConsultDAL.GetAppointmentInfoByVisit(VisitSlno)
    End Function
    Public Function GetTeleConsultInfoByVisit(ByVal VisitSlno As String) As DataTable
        Dim _OpConsultDAL As New Cylaza.Sysatro.CAS.SqlDataLayer.OpConsultDAL
        Return _OpConsultDAL.GetTeleConsultInfoByVisit(VisitSlno)
    End Function
    ''' <summary>
    ''' Unlike the visit-based lookups above, this one needs both a booking number and lhCode.
    ''' </summary>
    Public Function GetAppointmentInfoByBkSlno(ByVal BkSlno As String, ByVal lhCode As String) As DataTable
        Dim _OpConsultDAL As New Cylaza.Sysatro.CAS.SqlDataLayer.OpConsultDAL
        Return _OpConsultDAL.GetAppointmentInfoByBkSlno(BkSlno, lhCode)
    End Function
    ''' <summary>
    ''' VscSlno and DoCode default to empty strings. A caller that knows only the booking can leave
    ''' them out, and the empty strings are still forwarded to the DAL.
    ''' </summary>
    Public Function SaveTeleConsultInvitation(ByVal BkSlno As String, ByVal lhCode As String, ByVal sMeetingId As String, ByVal MeetingTime As DateTime, Optional ByVal VscSlno As String = "", Optional ByVal DoCode As String = "") As Boolean
        Dim _OpConsultDAL As New Cylaza.Sysatro.CAS.SqlDataLayer.OpConsultDAL
        Return _OpConsultDAL.SaveTeleConsultInvitation(BkSlno, lhCode, sMeetingId, MeetingTime, VscSlno, DoCode)
    End Function
    ''' <summary>
    ''' StartTime comes from the caller and is stored as given; this layer does not read the clock.
    ''' </summary>
    Public Function UpdateTeleConsultStart(ByVal VisitSlno As String, ByVal doCode As String, ByVal StartTime As DateTime, ByVal UsCode As String) As Boolean
        Dim _OpConsultDAL As New Cylaza.Sysatro.CAS.SqlDataLayer.OpConsultDAL
        Return _OpConsultDAL.UpdateTeleConsultStart(VisitSlno, doCode, StartTime, UsCode)
    End Function
    Public Function GetTeleConsultSettings(ByVal DoCode As String, ByVal mhCode As String) As DataTable
        Dim _OpConsultDAL As New Cylaza.Sysatro.CAS.SqlDataLayer.OpConsultDAL
        Return _OpConsultDAL.GetTeleConsultSettings(DoCode, mhCode)
    End Function
    ''' <summary>
    ''' If nPfId is omitted it is 0, and that 0 is forwarded rather than dropped.
    ''' </summary>
    Public Function GetSavedPatientImages(ByVal Ptno As String, ByVal VisitNo As String, ByVal IpNo As String, ByVal DoCode As String, Optional ByVal nPfId As Int64 = 0) As System.Data.DataTable
        Dim _OpConsultDal As New Cylaza.Sysatro.CAS.SqlDataLayer.OpConsultDAL
        Return _OpConsultDal.GetSavedPatientImages(Ptno, VisitNo, IpNo, DoCode, nPfId)
    End Function
    ''' <summary>
    ''' The whole image list goes to the DAL in one call. cmodule defaults to an empty string, and
    ''' the DAL's String result is returned.
    ''' </summary>
    Public Function SavePatientImages(_OPImageList As List(Of OPImageDto), ByVal DoCode As String, ByVal Ptno As String, ByVal VisitNo As String, ByVal IpNo As String, Optional ByVal cmodule As String = "") As String
        Dim _OpConsultDal As New Cylaza.Sysatro.CAS.SqlDataLayer.OpConsultDAL
        Return _OpConsultDal.SavePatientImages(_OPImageList, DoCode, Ptno, VisitNo, IpNo, cmodule)
    End Function
    ''' <summary>
    ''' sDocode is optional and defaults to an empty string. The value the DAL returns is handed
    ''' back without conversion.
    ''' </summary>
    Public Function GetLastOtherDiagnosis(ByVal PtNo As String, Optional sDocode As String = "")
        Dim _OpConsultDal As New Cylaza.Sysatro.CAS.SqlDataLayer.OpConsultDAL
        Return _OpConsultDal.GetLastOtherDiagnosis(PtNo, sDocode)
    End Function
    Public Function GetVisitByDate(ByVal Ptno As String, ByVal DoCode As String, ByVal dVisitDate As DateTime) As DataTable
        Dim _OpConsultDal As New Cylaza.Sysatro.CAS.SqlDataLayer.OpConsultDAL
        Return _OpConsultDal.GetVisitByDate(Ptno, DoCode, dVisitDate)
    End Function
    ''' <summary>
    ''' If the caller leaves out nDays, it is 365, and sDrSettings is an empty string. Both are
    ''' passed on unchanged, for example a call with only two arguments sends 365 and "".
    ''' </summary>
    Public Function GetAllOpVisitsDetails(ByVal PatientNo As String, ByVal DoctorCode As String, Optional ByVal nDays As Int64 = 365, Optional ByVal sDrSettings As String = "") As System.Data.DataTable
        Dim _OpConsultDAL As New Cylaza.Sysatro.CAS.SqlDataLayer.OpConsultDAL
        Return _OpConsultDAL.GetAllOpVisitsDetails(PatientNo, DoctorCode, nDays, sDrSettings)
    End Function
    ''' <summary>
    ''' The full list and the single _DdnSlno value go to the DAL together in one call, and its
    ''' Boolean result is returned.
    ''' </summary>
    Public Function SaveDiabeticPassportDetails(ByVal _templateDtolist As List(Of DisbeticPassportDetails), _DdnSlno As Int32) As Boolean
        Dim _OpConsultDal As New Cylaza.Sysatro.CAS.SqlDataLayer.OpConsultDAL
        Return _OpConsultDal.SaveDiabeticPassportDetails(_templateDtolist, _DdnSlno)
    End Function
    Public Function GetDiabeticPassportDetails(_VscSlno As String, _Ptno As String) As DataTable
        Dim _OpConsultDal As New Cylaza.Sysatro.CAS.SqlDataLayer.OpConsultDAL
        Return _OpConsultDal.GetDiabeticPassportDetails(_VscSlno, _Ptno)
    End Function
    ''' <summary>
    ''' DoctorCode is forwarded along with the visit and patient numbers.
    ''' </summary>
    Public Function GetHeightAndWeightDetails(ByVal _VscSlno As String, ByVal _Ptno As String, ByVal DoctorCode As String) As DataTable
        Dim _OpConsultDal As New Cylaza.Sysatro.CAS.SqlDataLayer.OpConsultDAL
        Return _OpConsultDal.GetHeightAndWeightDetails(_VscSlno, _Ptno, DoctorCode)
    End Function


End Class
