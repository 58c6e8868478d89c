' Gives the inpatient discharge-summary screens one entry point to the discharge data layer. Every
' method builds a fresh IPDischargeDAL, hands its arguments on unchanged and returns the DAL's
' result, with no checks of its own. Reads return DataTables keyed mostly by patient number, IP
' number or the DsSlno serial. The save methods pass DTOs or lists straight through and return the
' DAL's Boolean. No DAL instance outlives a call, so the class keeps no state and its methods can
' be called in any order.
Option Explicit On

Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.SqlDataLayer

Public Class IPDischargeBLL
    ''' <summary>
    ''' ShowHouseSurgeon defaults to False, so omitting it gives the same result as passing False;
    ''' LoadDischargeSummary reaches this same DAL method but makes the flag mandatory.
    ''' </summary>
    Public Function GetDischargeSummary(ByVal PatientNo As String, ByVal IPno As String, ByVal DSSlno As Int64, Optional ByVal ShowHouseSurgeon As Boolean = False) As DataTable
        Dim _IPDischargeDAL As New IPDischargeDAL
        Return _IPDischargeDAL.GetDischargeSummary(PatientNo, IPno, DSSlno, ShowHouseSurgeon)
    End Function
    Public Function GetClinicalParamSettings() As DataTable
        Dim _IPDischargeDAL As New IPDischargeDAL
        Return _IPDischargeDAL.GetClinicalParamSettings()
    End Function
    ''' <summary>
    ''' Only PatientNo is required, and each omitted filter is sent as an empty string rather than
    ''' Nothing, so the DAL always receives five strings.
    ''' </summary>
    Public Function GetDischargeDate(ByVal PatientNo As String, Optional ByVal IPNo As String = "", Optional ByVal DoCode As String = "", Optional ByVal CVSlno As String = "", Optional ByVal TrSlno As String = "") As DataTable
        Dim _IPDischargeDAL As New IPDischargeDAL
        Return _IPDischargeDAL.GetDischargeDate(PatientNo, IPNo, DoCode, CVSlno, TrSlno)
    End Function
    Public Function LoadDischargePrescription(ByVal dsslno As Int64) As DataTable
        Dim _IPDischargeDAL As New IPDischargeDAL
        Return _IPDischargeDAL.LoadDischargePrescription(dsslno)
    End Function
    Public Function LoadDischargeOtherAdvice(ByVal dsslno As Int64) As DataTable
        Dim _IPDischargeDAL As New IPDischargeDAL
        Return _IPDischargeDAL.LoadDischargeOtherAdvice(dsslno)
    End Function
    Public Function LoadDischargeSurgery(ByVal dsslno As Int64) As DataTable
        Dim _IPDischargeDAL As New IPDischargeDAL
        Return _IPDischargeDAL.LoadDischargeSurgery(dsslno)
    End Function
    Public Function LoadDischargeAllergies(ByVal Pt_no As String) As DataTable
        Dim _IPDischargeDAL As New IPDischargeDAL
        Return _IPDischargeDAL.LoadDischargeAllergies(Pt_no)
    End Function
    Public Function GetDischargeLabResults(ByVal Pt_no As String, ByVal DsSlno As Int64) As DataTable
        Dim _IPDischargeDAL As New IPDischargeDAL
        Return _IPDischargeDAL.GetDischargeLabResults(Pt_no, DsSlno)
    End Function
    ''' <summary>
    ''' Omitting DsSlno sends 0 and omitting Ipno sends an empty string, so a caller can look up
    ''' diagnoses with the patient number alone.
    ''' </summary>
    Public Function LoadDischargeDiagnosis(ByVal Pt_no As String, Optional ByVal DsSlno As Int64 = 0, Optional ByVal Ipno As String = "") As DataTable
        Dim _IPDischargeDAL As New IPDischargeDAL
        Return _IPDischargeDAL.LoadDischargeDiagnosis(Pt_no, DsSlno, Ipno)
    End Function
    ''' <summary>
    ''' DeptSettingsOnly is a one-letter string flag that defaults to "N"; any other value is
    ''' forwarded as given.
    ''' </summary>
    Public Function LoadDepartmentDoctors(ByVal DsSlno As Int64, ByVal Ip_no As String, Optional ByVal DeptSettingsOnly As String = "N") As DataTable
        Dim _IPDischargeDAL As New IPDischargeDAL
        Return _IPDischargeDAL.LoadDepartmentDoctors(DsSlno, Ip_no, DeptSettingsOnly)
    End Function
    Public Function LoadDischargeSurgicalDetails(ByVal DsSlno As Int64) As DataTable
        Dim _IPDischargeDAL As New IPDischargeDAL
        Return _IPDischargeDAL.LoadDischargeSurgicalDetails(DsSlno)
    End Function
    Public Function LoadDischargeStatus(ByVal Pt_no As String, ByVal Ip_no As String) As DataTable
        Dim _IPDischargeDAL As New IPDischargeDAL
        Return _IPDischargeDAL.LoadDischargeStatus(Pt_no, Ip_no)
    End Function
    Public Function LoadCauseofDeath(ByVal Pt_no As String) As DataTable
        Dim _IPDischargeDAL As New IPDischargeDAL
        Return _IPDischargeDAL.LoadCauseofDeath(Pt_no)
    End Function
    ''' <summary>
    ''' Unlike the neighbouring lookups, this returns the DAL's String rather than a table.
    ''' </summary>
    Public Function CheckDischarge(ByVal IPNO As String) As String
        Dim _IPDischargeDAL As New IPDischargeDAL
        Return _IPDischargeDAL.CheckDischarge(IPNO)
    End Function
    ''' <summary>
    ''' _DsslnoRtn is ByRef and handed straight on, so whatever the DAL assigns to it can reach the
    ''' caller's variable. When it is omitted, VB supplies a temporary 0 and any value written to it
    ''' is lost; omitting _OthAdvLst passes Nothing.
    ''' </summary>
    Public Function SaveDischargePrescription(ByVal _prescrDto As IPPrescriptionDto, ByVal _ipConsultDto As IPConsultDto, _
                                                  Optional ByVal _OthAdvLst As List(Of OtherAdviceDetails) = Nothing, _
                                                  Optional ByRef _DsslnoRtn As Int64 = 0) As Boolean
        Dim _IPDischargeDAL As New IPDischargeDAL
        Return _IPDischargeDAL.SaveDischargePrescription(_prescrDto, _ipConsultDto, _OthAdvLst, _DsslnoRtn)
    End Function

    ''' <summary>
    ''' IpNo and Ptno carry no ByVal keyword but are still passed by value, which is the VB default;
    ''' Dsslno 0 and sEntry "" are sent when omitted.
    ''' </summary>
    Public Function GetDischargeMedicines(IpNo As String, Ptno As String, Optional ByVal Dsslno As Int64 = 0, Optional ByVal sEntry As String = "") As DataTable
        Dim _IPDischargeDAL As New IPDischargeDAL
        Return _IPDischargeDAL.GetDischargeMedicines(IpNo, Ptno, Dsslno, sEntry)
    End Function
    ''' <summary>
    ''' An omitted Date defaults to Nothing, which for a Date is Date.MinValue rather than a null,
    ''' so the DAL always receives concrete dates. _Dsslno is a String here, while most other
    ''' methods take the serial as Int64.
    ''' </summary>
    Public Function GetDischargeInvestigation(IpNo As String, Ptno As String, DisType As String, Optional fromDate As Date = Nothing, Optional ToDate As Date = Nothing, Optional ByVal DoCode As String = "", Optional ByVal _Dsslno As String = "") As DataTable
        Dim _IPDischargeDAL As New IPDischargeDAL
        Return _IPDischargeDAL.GetDischargeInvestigation(IpNo, Ptno, DisType, fromDate, ToDate, DoCode, _Dsslno)
    End Function
    Public Function SaveDischargeInvgst(ByVal _DischargeInvgstDtoList As List(Of IPDischargeInvgstDto), ByVal _DischargeMast As DischargeDiagnosisMastDto, Optional mode As String = "") As Boolean
        Dim _IPDischargeDAL As New IPDischargeDAL
        Return _IPDischargeDAL.SaveDischargeInvgst(_DischargeInvgstDtoList, _DischargeMast, mode)
    End Function
    Public Function GetConvertedDischargeInvestigation(dsslno As Int64, Optional type As String = "") As DataTable
        Dim _IPDischargeDAL As New IPDischargeDAL
        Return _IPDischargeDAL.GetConvertedDischargeInvestigation(dsslno, type)
    End Function
    Public Function GetImpDischargeInvestigation(dsslno As Int64, Optional type As String = "") As DataTable
        Dim _IPDischargeDAL As New IPDischargeDAL
        Return _IPDischargeDAL.GetImpDischargeInvestigation(dsslno, type)
    End Function
    Public Function GetIpDischargeSummaryDt(ByVal _ipNo As String, ByVal PtNo As String, Optional ByVal DrSlno As String = "", _
                                            Optional ByVal CVSlno As String = "", Optional ByVal TrSlno As String = "") As DataTable
        Dim _IPDischargeDAL As New IPDischargeDAL
        Return _IPDischargeDAL.GetIpDischargeSummaryDt(_ipNo, PtNo, DrSlno, CVSlno, TrSlno)
    End Function

    ''' <summary>
    ''' Declared without an access modifier, so as a class member it is Public by VB's default.
    ''' </summary>
    Function GetDischargeMedicineMultiDosageDt(ByVal _ipNo As String, ByVal DrSlno As String, Optional ByVal ItemCode As String = "") As DataTable
        Dim _IPDischargeDAL As New IPDischargeDAL
        Return _IPDischargeDAL.GetDischargeMedicineMultiDosageDt(_ipNo, DrSlno, ItemCode)
    End Function

    Public Function GetEmergencyContactNo() As DataTable
        Dim _IPDischargeDAL As New IPDischargeDAL
        Return _IPDischargeDAL.GetEmergencyContactNo()
    End Function
    Public Function GetEmergencyDepartmentContactNo(ByVal docode As String) As DataTable
        Dim _IpDischargeDAL As New IPDischargeDAL
        Return _IpDischargeDAL.GetEmergencyDepartmentContactNo(docode)
    End Function
    Public Function GetDoctype(ByVal dtcode As String) As DataTable
        Dim _IpDischargeDAL As New IPDischargeDAL
        Return _IpDischargeDAL.GetDoctype(dtcode)
    End Function

    ''' <summary>
    ''' Makes the same DAL call as GetDischargeSummary, but the surgeon flag must be supplied.
    ''' </summary>
    Public Function LoadDischargeSummary(ByVal PatNo As String, ByVal IPNo As String, ByVal DSSlno As Int64, ByVal showSurgeon As Boolean) As DataTable
        Dim _IpDischargeDAL As New IPDischargeDAL
        Return _IpDischargeDAL.GetDischargeSummary(PatNo, IPNo, DSSlno, showSurgeon)
    End Function

    ''' <summary>
    ''' Calls the DAL's LoadDepartmentDoctorsList, which is a separate method from the one behind
    ''' LoadDepartmentDoctors, with the same arguments and the same "N" default.
    ''' </summary>
    Public Function LoadDepartmentDoctorsList(ByVal DsSlno As Int64, ByVal Ip_no As String, Optional ByVal DeptSettingsOnly As String = "N") As DataTable
        Dim _IpDischargeDAL As New IPDischargeDAL
        Return _IpDischargeDAL.LoadDepartmentDoctorsList(DsSlno, Ip_no, DeptSettingsOnly)
    End Function

    Public Function GetMLCNO(ptno As String, ipno As String) As DataTable
        Dim _IpDischargeDAL As New IPDischargeDAL
        Return _IpDischargeDAL.GetMLCNO(ptno, ipno)
    End Function

    ''' <summary>
    ''' Returns a String; omitting EmCode sends an empty code.
    ''' </summary>
    Public Function GetEmployeName(Optional EmCode As String = "") As String
        Dim _IpDischargeDAL As New IPDischargeDAL
        Return _IpDischargeDAL.GetEmployeName(EmCode)
    End Function
    ''' <summary>
    ''' _CvSlno defaults to "." rather than an empty string, so a caller that omits it sends a dot,
    ''' unlike the other optional serials in this class.
    ''' </summary>
    Public Function CheckDSOpenUser(ByVal PatientNo As String, Optional ByVal IPNo As String = "", Optional ByVal _CvSlno As String = ".", Optional ByVal Type As String = "") As DataTable
        Dim _IPDischargeDAL As New IPDischargeDAL
        Return _IPDischargeDAL.CheckDSOpenUser(PatientNo, IPNo, _CvSlno, Type)
    End Function

    ''' <summary>
    ''' DSSLNO is Long, the same 64-bit type as the Int64 used elsewhere, so serials pass between
    ''' these methods without conversion.
    ''' </summary>
    Public Function LoadOtherAdvice(IPNo As String, DSSLNO As Long) As DataTable
        Dim _IpDischargeDAL As New IPDischargeDAL
        Return _IpDischargeDAL.LoadOtherAdvice(IPNo, DSSLNO)
    End Function

    Public Function GetDepHtmlfilename(Optional ByVal _Dpcode As String = "", Optional ByVal _SpCode As String = "") As DataTable
        Dim _IPDischargeDAL As New IPDischargeDAL
        Return _IPDischargeDAL.GetDepHtmlfilename(_Dpcode, _SpCode)
    End Function

    Public Function SaveDepHtmlfile(ByVal _DepFleList As List(Of DepWiseRptSettingsDto)) As Boolean
        Dim _IPDischargeDAL As New IPDischargeDAL
        Return _IPDischargeDAL.SaveDepHtmlfile(_DepFleList)
    End Function


    ''' <summary>
    ''' Dsslno is a String here, whereas LoadDischargeSurgery and the other serial-keyed loads take
    ''' Int64.
    ''' </summary>
    Public Function GetSurgeryDate(ByVal Dsslno As String) As DataTable
        Dim _IPDischargeDAL As New IPDischargeDAL
        Return _IPDischargeDAL.GetSurgeryDate(Dsslno)
    End Function

    ''' <summary>
    ''' Both keys are optional and default to empty strings, so the method can be called with just
    ''' one of them.
    ''' </summary>
    Public Function CheckCVno(Optional ByVal Pt_no As String = "", Optional ByVal IPNo As String = "") As DataTable
        Dim _IPDischargeDAL As New IPDischargeDAL
        Return _IPDischargeDAL.CheckCVno(Pt_no, IPNo)
    End Function

    ''' <summary>
    ''' Returns a table, whereas CheckDischarge returns a String for the same IPNO input.
    ''' </summary>
    Public Function CheckPatientDischarge(ByVal IPNO As String) As DataTable
        Dim _IPDischargeDAL As New IPDischargeDAL
        Return _IPDischargeDAL.CheckPatientDischarge(IPNO)
    End Function
End Class
