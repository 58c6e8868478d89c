' Gives the inpatient medicine request screens a thin layer over IPMedicineRequestDAL. Each method
' builds a new DAL object, forwards its arguments and returns the DAL's DataTable or string
' unchanged. The class holds no fields, so no state carries between calls and they can be made in
' any order. The lookups cover medicine lists, request numbers, request history, common medicine
' packages, stock checks and pharmacy outlets. Three save methods hand a master DTO and its detail
' list to the DAL.
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.SqlDataLayer
Public Class IPMedicineRequestBLL

#Region "Select"

    ''' <summary>
    ''' SearchVal, GenCode, sZerostock and SchemeCode default to empty strings and HideNonSaleable
    ''' to False. All six values reach the DAL in the same order, so the DAL alone decides what an
    ''' empty filter means.
    ''' </summary>
    Public Function GetMedicineList(ByVal PharmacyCode As String, Optional ByVal SearchVal As String = "",
                                    Optional ByVal GenCode As String = "", Optional ByVal HideNonSaleable As Boolean = False, Optional ByVal sZerostock As String = "", Optional ByVal SchemeCode As String = "") As DataTable
        Dim _IPMedReqdal As New IPMedicineRequestDAL
        Return _IPMedReqdal.GetMedicineList(PharmacyCode, SearchVal, GenCode, HideNonSaleable, sZerostock, SchemeCode)
    End Function
    ''' <summary>
    ''' The DAL produces the request number as a string; MhCode defaults to empty when the caller
    ''' has no code to pass.
    ''' </summary>
    Public Function GetMedRequestNumber(Optional ByVal MhCode As String = "") As String
        Dim _Opbill As New IPMedicineRequestDAL
        Return _Opbill.GetMedRequestNumber(MhCode)
    End Function
    ''' <summary>
    ''' The fourth DAL argument is always False on this path, and the two other save methods here
    ''' fix it the same way. The DAL's string result is returned as is. The save is the DAL's
    ''' SaveMedicineRequestForCommonPackage, which takes the hospital from the DTOs, so sHoCode is
    ''' not used.
    ''' </summary>
    Public Function SaveMedicineRequest(ByVal _IpMedReqMast As IPMedicineRequestDto, ByVal _IpMedReqDetList As List(Of IPMedicineRequestDto), Optional ByVal EntryFrom As String = "", Optional ByVal sHoCode As String = "") As String
        Dim _IPMedReqdal As New IPMedicineRequestDAL
        Return _IPMedReqdal.SaveMedicineRequestForCommonPackage(_IpMedReqMast, _IpMedReqDetList, EntryFrom, False)
    End Function
    ''' <summary>
    ''' Both keys go to the DAL as strings, and EntryFrom is passed through unchanged with an empty
    ''' default.
    ''' </summary>
    Public Function GetMedReqMasterDetailsByPntNoandVscSlNo(ByVal PntNo As String, ByVal vsc_slNo As String, Optional ByVal EntryFrom As String = "") As DataTable
        Dim _IPMedReqdal As New IPMedicineRequestDAL
        Return _IPMedReqdal.GetMedReqMasterDetailsByPntNoandVscSlNo(PntNo, vsc_slNo, EntryFrom)
    End Function
    Public Function GetMedReqMasterDetailsByIpNo(ByVal IpNo As String) As DataTable
        Dim _IPMedReqdal As New IPMedicineRequestDAL
        Return _IPMedReqdal.GetMedReqMasterDetailsByIpNo(IpNo)
    End Function
    Public Function GetAllDataFromDetails(ByVal ReqNo As String) As DataTable
        Dim _IPMedReqdal As New IPMedicineRequestDAL
        Return _IPMedReqdal.GetAllDataFromDetails(ReqNo)
    End Function
    Public Function GetCommonMedPackage(Optional ByVal SearchVal As String = "") As DataTable
        Dim _IPMedReqdal As New IPMedicineRequestDAL
        Return _IPMedReqdal.GetCommonMedPackage(SearchVal)
    End Function
    Public Function GetAllCommonMedByCode(ByVal MedCode As String) As DataTable
        Dim _IPMedReqdal As New IPMedicineRequestDAL
        Return _IPMedReqdal.GetAllCommonMedByCode(MedCode)
    End Function
    ''' <summary>
    ''' Makes the same DAL call with the same fixed False as SaveMedicineRequest, so either method
    ''' saves a request in the same way.
    ''' </summary>
    Public Function SaveMedicineRequestForCommonPackage(ByVal IpMedReqMast As IPMedicineRequestDto, ByVal IpMedReqDetList As List(Of IPMedicineRequestDto), Optional ByVal EntryFrom As String = "") As String
        Dim _IPMedReqdal As New IPMedicineRequestDAL
        Return _IPMedReqdal.SaveMedicineRequestForCommonPackage(IpMedReqMast, IpMedReqDetList, EntryFrom, False)
    End Function
    ''' <summary>
    ''' The DAL method behind this is LoadIPPrescription, so the table has the shape that loader
    ''' returns. ipno defaults to empty and LoadEventHistory to False.
    ''' </summary>
    Public Function GetMedicineRequest(ByVal opnkey As String, Optional ByVal ipno As String = "",
                        Optional ByVal LoadEventHistory As Boolean = False) As DataTable

        Dim _OPPresdal As New IPMedicineRequestDAL
        Return _OPPresdal.LoadIPPrescription(opnkey, ipno, LoadEventHistory)
    End Function
    ''' <summary>
    ''' Takes the same three arguments and defaults as GetMedicineRequest but calls the DAL's
    ''' GetMedicineRequestDisplay, so the two can return different tables for the same key.
    ''' </summary>
    Public Function GetMedicineRequestDisplay(ByVal opnkey As String, Optional ByVal ipno As String = "",
                        Optional ByVal LoadEventHistory As Boolean = False) As DataTable

        Dim _OPPresdal As New IPMedicineRequestDAL
        Return _OPPresdal.GetMedicineRequestDisplay(opnkey, ipno, LoadEventHistory)
    End Function

    ''' <summary>
    ''' Calls the DAL's GetIpApprovedPrescriptions; opnkey stays a string on this path.
    ''' </summary>
    Public Function GetApprovedPrescriptions(ByVal opnkey As String) As DataTable
        Dim _Opconsdal As New IPMedicineRequestDAL
        Return _Opconsdal.GetIpApprovedPrescriptions(opnkey)
    End Function

    ''' <summary>
    ''' Calls the DAL's GetGenericItemsforNS; SearchVal is empty unless given.
    ''' </summary>
    Public Function GetGenericsforNS(ByVal PharmacyCode As String, Optional ByVal SearchVal As String = "") As DataTable

        Dim _IPPrescriptiondal As New IPMedicineRequestDAL
        Return _IPPrescriptiondal.GetGenericItemsforNS(PharmacyCode, SearchVal)
    End Function
    ''' <summary>
    ''' The item code goes before the pharmacy code, which is the order CheckItemInPharmacy takes.
    ''' The result is a DataTable rather than a Boolean, so availability must be read from its rows.
    ''' </summary>
    Public Function CheckAvailability(ByVal Itemcode As String, ByVal Pharmacycode As String) As DataTable
        Dim _IPMedReqdal As New IPMedicineRequestDAL
        Return _IPMedReqdal.CheckItemInPharmacy(Itemcode, Pharmacycode)

    End Function
#End Region

    ''' <summary>
    ''' The three codes reach the DAL's LoadOuCodePriority in the order received.
    ''' </summary>
    Public Function LoadOuCodePriority(ByVal _OpcntrCode As String, ByVal _MhCode As String, ByVal _from As String) As DataTable
        Dim _IPMedReqdal As New IPMedicineRequestDAL
        Return _IPMedReqdal.LoadOuCodePriority(_OpcntrCode, _MhCode, _from)
    End Function
    ''' <summary>
    ''' Returns the pharmacy code string that the DAL looks up for drslno.
    ''' </summary>
    Public Function GetPharmacycode(ByVal drslno As String) As String
        Dim _IPMedReqdal As New IPMedicineRequestDAL
        Return _IPMedReqdal.GetPharmacycode(drslno)
    End Function
    ''' <summary>
    ''' Calls the DAL's SaveMedicineRequestPMR with an empty entry source and False, so callers
    ''' cannot choose either value on this path.
    ''' </summary>
    Public Function SaveMedicineRequestPMR(ByVal _IpMedReqMast As IPMedicineRequestDto, ByVal _IpMedReqDetList As List(Of IPMedicineRequestDto)) As String
        Dim _IPMedReqdal As New IPMedicineRequestDAL
        Return _IPMedReqdal.SaveMedicineRequestPMR(_IpMedReqMast, _IpMedReqDetList, "", False)
    End Function
    Public Function GetPaymentMode(ptno As String) As DataTable
        Dim _IPMedReqdal As New IPMedicineRequestDAL
        Return _IPMedReqdal.GetPaymentMode(ptno)
    End Function
    Public Function GetMedRemarks(drslno As String) As String
        Dim _IPMedReqdal As New IPMedicineRequestDAL
        Return _IPMedReqdal.GetMedRemarks(drslno)
    End Function
    ''' <summary>
    ''' The item code and inpatient number pass to the DAL unchanged.
    ''' </summary>
    Public Function GetMedicinceCounts(itemcode As String, ipno As String) As DataTable
        Dim _IPMedReqdal As New IPMedicineRequestDAL
        Return _IPMedReqdal.GetMedicinceCounts(itemcode, ipno)
    End Function
    ''' <summary>
    ''' filter defaults to empty and goes straight to the DAL.
    ''' </summary>
    Public Function GetMedicineforIV(Optional ByVal filter As String = "") As DataTable
        Dim _IPMedReqdal As New IPMedicineRequestDAL
        Return _IPMedReqdal.GetMedicineforIV(filter)
    End Function
    ''' <summary>
    ''' Returns the outlet string the DAL finds for PhCode.
    ''' </summary>
    Public Function GetPharmacuOutlet(PhCode As String) As String
        Dim _IPMedReqdal As New IPMedicineRequestDAL
        Return _IPMedReqdal.GetPharmacuOutlet(PhCode)
    End Function

End Class
