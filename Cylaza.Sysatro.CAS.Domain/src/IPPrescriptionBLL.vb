' Gives the inpatient prescribing screens a pass-through layer over IPPrescriptionDAL. Each method
' builds a new DAL object and forwards its arguments, sometimes to a DAL method with another name
' or with fixed extra values. The result comes back unchanged. The class keeps no fields, so its
' calls need no set order. The saves take a prescription DTO, a consult DTO and an optional verbal
' order DTO. Most other methods load prescriptions, frequencies, schedules and admissions as
' DataTables.
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.SqlDataLayer
Public Class IPPrescriptionBLL

#Region "Select"
    ''' <summary>
    ''' Mode defaults to "N", VonSlno to 0 and the verbal order DTO to Nothing. All six values reach
    ''' the DAL in order, and the DAL's Boolean is the only result.
    ''' </summary>
    Public Function Save(ByVal _prescrDto As IPPrescriptionDto, ByVal _ipConsultDto As IPConsultDto,
                         Optional ByVal PageFrom As String = "", Optional VonSlno As Long = 0,
                         Optional ByVal _IpverbalDto As IPVerbalOrderDto = Nothing, Optional ByVal Mode As String = "N") As Boolean
        Dim _OPPresdal As New IPPrescriptionDAL
        Return _OPPresdal.Save(_prescrDto, _ipConsultDto, PageFrom, VonSlno, _IpverbalDto, Mode)
    End Function
    ''' <summary>
    ''' IPNo defaults to the string "0" here rather than to empty, so the DAL receives "0" when the
    ''' caller leaves it out.
    ''' </summary>
    Public Function LoadPreviousPrescription(ByVal PT_NO As String, ByVal Do_Code As String, Optional ByVal OpnKey As Long = 0, Optional ByVal IPNo As String = "0", Optional stoppedMed As Boolean = False) As DataTable
        Dim _Opdal As New IPPrescriptionDAL
        Return _Opdal.LoadPreviousPrescription(PT_NO, Do_Code, OpnKey, IPNo, stoppedMed)
    End Function

    ''' <summary>
    ''' All eleven optional values pass to the DAL in the same order. ActiveMedOnly, ControlDrug,
    ''' Narcotic and sContinuePresc default to "N", and the others default to 0 or empty.
    ''' </summary>
    Public Function LoadPrescription(Optional ByVal OpnKey As Long = 0, Optional ByVal IPNo As String = "", Optional ByVal CVSlno As String = "",
    Optional ByVal TrslNo As String = "", Optional ByVal Von_Slno As String = "", Optional ByVal ActiveMedOnly As String = "N",
    Optional ByVal ControlDrug As String = "N", Optional ByVal Narcotic As String = "N", Optional ByVal CallFrom As String = "",
    Optional PrevPresc As String = "", Optional sContinuePresc As String = "N") As DataTable
        Dim _Opdal As New IPPrescriptionDAL
        Return _Opdal.LoadPrescription(OpnKey, IPNo, CVSlno, TrslNo, Von_Slno, ActiveMedOnly, ControlDrug, Narcotic, CallFrom, PrevPresc, sContinuePresc)
    End Function

    ''' <summary>
    ''' FromDate and ToDate are strings that default to Nothing. The DAL also receives three fixed
    ''' "N" flags and an empty string, which callers cannot change.
    ''' </summary>
    Public Function LoadLastPrescriptions(ByVal PT_NO As String, Optional ByVal IPNo As String = "",
                                          Optional ByVal FromDate As String = Nothing,
                                          Optional ByVal ToDate As String = Nothing) As DataTable
        Dim _Opdal As New IPPrescriptionDAL
        Return _Opdal.LoadLastPrescriptions(PT_NO, IPNo, FromDate, ToDate, "N", "N", "N", "")
    End Function

    ''' <summary>
    ''' Returns the DAL's Boolean; DoCode and VistSlno default to empty.
    ''' </summary>
    Public Function ValidatePrescribtion(ByVal PatientNo As String, ByVal GenericCode As String,
    ByVal ItemCode As String, Optional ByVal DoCode As String = "", Optional ByVal VistSlno As String = "") As Boolean
        Dim _OPPresdal As New IPPrescriptionDAL
        Return _OPPresdal.ValidatePrescribtion(PatientNo, GenericCode, ItemCode, DoCode, VistSlno)
    End Function

    Public Function GetDefaultUOM(ByVal UOMdesc As String) As DataTable
        Dim _OPPresdal As New IPPrescriptionDAL
        Return _OPPresdal.GetDefaultUOM(UOMdesc)
    End Function

    ''' <summary>
    ''' Calls the DAL's GetPrescFreqSubDetails; DSCode defaults to 0.
    ''' </summary>
    Public Function GetFreqSubDetails(ByVal FMCode As String, ByVal Description As String, Optional ByVal DSCode As Integer = 0) As DataTable
        Dim _OPPresdal As New IPPrescriptionDAL
        Return _OPPresdal.GetPrescFreqSubDetails(FMCode, Description, DSCode)
    End Function

    ''' <summary>
    ''' Despite its name this returns the Boolean from the DAL's CheckSchedule, not a count.
    ''' </summary>
    Public Function GetSchedulecount(ByVal IPNo As String, ByVal MedicineCode As String, ByVal Scheduletime As DateTime) As Boolean
        Dim _OPPresdal As New IPPrescriptionDAL
        Return _OPPresdal.CheckSchedule(IPNo, MedicineCode, Scheduletime)
    End Function

    ''' <summary>
    ''' Calls the DAL's LoadIPMultiDosages; IPNo defaults to empty.
    ''' </summary>
    Public Function LoadMultiDosage(ByVal OPNKey As Long, Optional ByVal IPNo As String = "") As DataTable
        Dim _OPPresdal As New IPPrescriptionDAL
        Return _OPPresdal.LoadIPMultiDosages(OPNKey, IPNo)
    End Function

    Public Function LoadEventHistory(ByVal IPNo As String) As DataTable
        Dim _Opdal As New IPPrescriptionDAL
        Return _Opdal.LoadEventhistory(IPNo)
    End Function

    ''' <summary>
    ''' Takes the frequency code as an Integer and returns the DAL's quantity as a Double.
    ''' </summary>
    Public Function GetDosageQty(ByVal FrequencyCode As Integer) As Double
        Dim _Opdal As New IPPrescriptionDAL
        Return _Opdal.GetDosageQty(FrequencyCode)
    End Function
    ''' <summary>
    ''' Adds a fixed third argument of 0 to the DAL's GetMedicienStatusCount call.
    ''' </summary>
    Public Function GetMedicienStatuscount(ByVal IPNo As String, ByVal ItemCode As String) As Double
        Dim _Opdal As New IPPrescriptionDAL
        Return _Opdal.GetMedicienStatusCount(IPNo, ItemCode, 0)
    End Function

    ''' <summary>
    ''' No return type is declared, so the result of LoadOPPrescriptionForNS is typed Object.
    ''' </summary>
    Public Function LoadOPPrescriptions(ByVal PatientNo As String, ByVal DoCode As String)
        Dim _opprescDAL As New IPPrescriptionDAL
        Return _opprescDAL.LoadOPPrescriptionForNS(PatientNo, DoCode)
    End Function

    ''' <summary>
    ''' Takes the same arguments as Save but has no Mode. The nurse station's save is the same
    ''' DAL Save.
    ''' </summary>
    Public Function SaveFromNS(ByVal _prescrDto As IPPrescriptionDto, ByVal _ipConsultDto As IPConsultDto,
                               Optional ByVal PageFrom As String = "", Optional VonSlno As Long = 0,
                               Optional ByVal _IpverbalDto As IPVerbalOrderDto = Nothing) As Boolean
        ' Mode is not passed, so the DAL's own default for that parameter applies instead of the
        ' "N" that Save supplies.
        Dim _OPPresdal As New IPPrescriptionDAL
        Return _OPPresdal.Save(_prescrDto, _ipConsultDto, PageFrom, VonSlno, _IpverbalDto)
    End Function


    Public Function GetContraMedicines(ByVal CmCode As String, ByVal MainCMCode As String) As DataTable
        Dim _OPPresdal As New IPPrescriptionDAL
        Return _OPPresdal.LoadContraMedicines(CmCode, MainCMCode)
    End Function
    ''' <summary>
    ''' Returns the OpConsultDto filled by the DAL's FillConsultationDto; all four lookup keys are
    ''' optional.
    ''' </summary>
    Public Function GetOPConsultDto(Optional ByVal opnkEY As Long = 0, Optional ByVal VisitSlno As String = "", Optional ByVal PatientNo As String = "", Optional ByVal DocCode As String = "") As OpConsultDto
        Dim _OPPresdal As New IPPrescriptionDAL
        Return _OPPresdal.FillConsultationDto(opnkEY, VisitSlno, PatientNo, DocCode)
    End Function

    Public Function LoadAllAdmissions(ByVal PatientNo As String) As DataTable
        Dim _IpConsdal As New IPPrescriptionDAL
        Return _IpConsdal.GetAllAdmissions(PatientNo)
    End Function

    ''' <summary>
    ''' Calls the DAL's LoadPrevAdmisnPres with the inpatient number.
    ''' </summary>
    Public Function LoadAllPrevPresc(ByVal IPNo As String) As DataTable
        Dim _IpConsdal As New IPPrescriptionDAL
        Return _IpConsdal.LoadPrevAdmisnPres(IPNo)
    End Function

    Public Function LoadOPPresc(ByVal PatientNo As String, Optional ByVal DoCode As String = "") As DataTable
        Dim _IpConsdal As New IPPrescriptionDAL
        Return _IpConsdal.LoadOpPrescriptions(PatientNo, DoCode)
    End Function

    Public Function LoadAllOtherAdvices(ByVal IPNo As String) As DataTable
        Dim _IpConsdal As New IPPrescriptionDAL
        Return _IpConsdal.GetAllOtherAdvices(IPNo)
    End Function
    Public Function GetMedName(ByVal ItemCode As String) As DataTable
        Dim _Prescdal As New IPPrescriptionDAL
        Return _Prescdal.GetMedName(ItemCode)
    End Function
    Public Function GetGenericName(ByVal GenCode As String) As DataTable
        Dim _Prescdal As New IPPrescriptionDAL
        Return _Prescdal.GetGenericName(GenCode)
    End Function
    Public Function GetpendingDrugRequisition(_fromdate As Date, _todate As Date) As DataTable
        Dim _Prescdal As New IPPrescriptionDAL
        Return _Prescdal.GetpendingDrugRequisition(_fromdate, _todate)
    End Function
    ''' <summary>
    ''' No return type is declared, so the result is typed Object. ipop defaults to "B".
    ''' </summary>
    Public Function GetBilledMedicines(_fromdate As Date, _todate As Date, PatientNo As String, Optional ByVal ipop As String = "B")
        Dim _Prescdal As New IPPrescriptionDAL
        Return _Prescdal.GetBilledMedicines(_fromdate, _todate, PatientNo, ipop)
    End Function

    ''' <summary>
    ''' sAuoSchedule defaults to "N", and OpnKey and IPNo default to 0 and empty.
    ''' </summary>
    Public Function LoadPrescriptionFrequency(Optional ByVal OpnKey As Long = 0, Optional IPNo As String = "", Optional sAuoSchedule As String = "N") As DataTable
        Dim _IpConsdal As New IPPrescriptionDAL
        Return _IpConsdal.LoadPrescriptionFrequency(OpnKey, IPNo, sAuoSchedule)
    End Function

    ''' <summary>
    ''' Returns the DAL's value as an Integer.
    ''' </summary>
    Public Function GetMax_VsnOrder(ByVal IPNo As String) As Integer
        Dim _IpConsdal As New IPPrescriptionDAL
        Return _IpConsdal.GetMax_VsnOrder(IPNo)
    End Function
    ''' <summary>
    ''' OpnKeys goes to the DAL as one string, together with the inpatient number and Slno.
    ''' </summary>
    Public Function GetMultipleFreq(ByVal IPNo As String, ByVal OpnKeys As String, ByVal Slno As String) As DataTable
        Dim _IpConsdal As New IPPrescriptionDAL
        Return _IpConsdal.GetMultipleFreq(IPNo, OpnKeys, Slno)
    End Function
    Public Function GetFreqTimeIntrvl(ByVal DsCode As String) As DataTable
        Dim _IpConsdal As New IPPrescriptionDAL
        Return _IpConsdal.GetFreqTimeIntrvl(DsCode)
    End Function
    Public Function GetAdmitDate(ByVal ptno As String, ByVal ipno As String) As DataTable
        Dim _IpConsdal As New IPPrescriptionDAL
        Return _IpConsdal.GetAdmitDate(ptno, ipno)
    End Function
    Public Function GetMedSchemeInfo(ByVal ItCode As String, ByVal scCode As String) As DataTable
        Dim _Prescdal As New IPPrescriptionDAL
        Return _Prescdal.GetMedSchemeInfo(ItCode, scCode)
    End Function
    ''' <summary>
    ''' Works on a generic code instead of a medicine code and returns a DataTable, where
    ''' GetSchedulecount returns a Boolean.
    ''' </summary>
    Public Function CheckGenericSchedule(ByVal IPNo As String, ByVal GenericCode As String, ByVal scheduletime As DateTime) As DataTable
        Dim _Prescdal As New IPPrescriptionDAL
        Return _Prescdal.CheckGenericSchedule(IPNo, GenericCode, scheduletime)
    End Function
#End Region


End Class
