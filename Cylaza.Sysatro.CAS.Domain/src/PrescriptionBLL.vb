' Passes requests for prescriptions, emergency-room medications and infusions, templates and
' password checks to PrescriptionDAL and returns what it gives back, adding no logic of its own.
' Each method creates a new PrescriptionDAL for its single call, so nothing is shared between
' calls and the class keeps no state. Some public names differ from the data-layer methods they
' call: GetPrescriptionTemplate calls LoadPrecTemplates, SaveERInfusion calls SaveERINfusions and
' LoadTemplateWisePresc calls LoadTemplateWisePrescriptions. To trace a call, search for both
' names.
Imports System.Collections.Generic
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.SqlDataLayer
Public Class PrescriptionBLL
  ''' <summary>
  ''' The prescription and its consultation record are saved through one data-layer call. SchemeCode
  ''' is an empty string when the caller passes none. The Boolean tells the caller whether the data
  ''' layer reported success.
  ''' </summary>
  Public Function Save(ByVal _prescrDto As PrescriptionDto, ByVal _opConsultDto As OpConsultDto, Optional ByVal SchemeCode As String = "") As Boolean
    Dim objSql As New PrescriptionDAL
    Return objSql.Save(_prescrDto, _opConsultDto, SchemeCode)
  End Function
  ''' <summary>
  ''' VisitDate defaults to Nothing, which for Date is DateTime.MinValue. A caller that omits it
  ''' therefore sends that value, not today's date.
  ''' </summary>
  Public Function SaveERMedication(ByVal _ERMedList As List(Of ERMedicationDto), Optional ByVal OpnKey As String = "", Optional ByVal VisitDate As Date = Nothing) As Boolean
    Dim objSql As New PrescriptionDAL
    Return objSql.SaveERMedication(_ERMedList, OpnKey, VisitDate)
  End Function
  ''' <summary>
  ''' Takes the same list type as SaveERMedication but no visit date. OpnKey is the only other value
  ''' forwarded.
  ''' </summary>
  Public Function SaveERGivenMedication(ByVal _ERMedList As List(Of ERMedicationDto), Optional ByVal OpnKey As String = "") As Boolean
    Dim objSql As New PrescriptionDAL
    Return objSql.SaveERGivenMedication(_ERMedList, OpnKey)
  End Function
  ''' <summary>
  ''' Forwards to SaveERINfusions, whose spelling differs from this method's name.
  ''' </summary>
  Public Function SaveERInfusion(ByVal _ERInfList As List(Of ERInfusionDto), Optional ByVal OpnKey As String = "") As Boolean
    Dim objSql As New PrescriptionDAL
    Return objSql.SaveERINfusions(_ERInfList, OpnKey)
  End Function
  Public Function SaveERGivenInfusion(ByVal _ERInfList As List(Of ERInfusionDto), Optional ByVal OpnKey As String = "") As Boolean
    Dim objSql As New PrescriptionDAL
    Return objSql.SaveERGivenInfusion(_ERInfList, OpnKey)
  End Function
  ''' <summary>
  ''' OpnKey is a Long here, while the ER given and pending loaders take it as a String.
  ''' _RegionalLang defaults to "N", and the scheme, insured and approval values default to empty
  ''' strings.
  ''' </summary>
  Public Function LoadPrescription(ByVal OpnKey As Long, Optional ByVal _RegionalLang As String = "N", Optional ByVal SchemeCode As String = "", Optional ByVal Insured As String = "", Optional ByVal Approval As String = "") As DataTable
    Dim objSql As New PrescriptionDAL
    Return objSql.LoadPrescription(OpnKey, _RegionalLang, SchemeCode, Insured, Approval)
  End Function
  ''' <summary>
  ''' Calls LoadMultiDosages, with a plural name. As in LoadPrescription, the regional-language flag
  ''' defaults to "N".
  ''' </summary>
  Public Function LoadMultiDosage(ByVal OPNKey As Long, Optional ByVal VisitSlno As String = "", Optional ByVal _RegionalLang As String = "N", Optional ByVal _itemcode As String = "") As DataTable
    Dim objSql As New PrescriptionDAL
    Return objSql.LoadMultiDosages(OPNKey, VisitSlno, _RegionalLang, _itemcode)
  End Function
  Public Function LoadApprovedPrescription(ByVal OpnKey As Long) As DataTable
    Dim objSql As New PrescriptionDAL
    Return objSql.LoadApprovedPrescription(OpnKey)
  End Function
  ''' <summary>
  ''' Has the same parameters, defaults and order as LoadPrevPrescriptions but calls a separate
  ''' data-layer method. An omitted OpnKey is sent as 0.
  ''' </summary>
  Public Function LoadPreviousPrescription(ByVal PT_NO As String, ByVal Do_Code As String, Optional ByVal OpnKey As Long = 0, Optional ByVal _RegionalLang As String = "N", Optional ByVal pharmcywisemed As Boolean = False, Optional ByVal PharmacyCode As String = "", Optional ByVal SortWithMaxDays As String = "") As DataTable
    Dim objSql As New PrescriptionDAL
    Return objSql.LoadPreviousPrescription(PT_NO, Do_Code, OpnKey, _RegionalLang, pharmcywisemed, PharmacyCode, SortWithMaxDays)
  End Function
  ''' <summary>
  ''' The date range FDate to TDate is required. Do_Fav, the pharmacy switch and the sort option are
  ''' optional and are forwarded in the same order.
  ''' </summary>
  Public Function LoadLastPrescriptions(ByVal PT_NO As String, ByVal Do_Code As String, ByVal FDate As DateTime, ByVal TDate As DateTime, Optional ByVal OpnKey As Long = 0, Optional ByVal Do_Fav As String = "", Optional ByVal pharmcywisemed As Boolean = False, Optional ByVal PharmacyCode As String = "", Optional ByVal SortWithMaxDays As String = "") As DataTable
    Dim objSql As New PrescriptionDAL
    Return objSql.LoadLastPrescriptions(PT_NO, Do_Code, FDate, TDate, OpnKey, Do_Fav, pharmcywisemed, PharmacyCode, SortWithMaxDays)
  End Function
  ''' <summary>
  ''' The total is computed entirely in the data layer from frequency, dosage and period. This
  ''' method adds no rounding or unit conversion, so the Double comes back exactly as returned.
  ''' </summary>
  Public Function GetTotalMedCount(ByVal FrequencyCode As Integer, ByVal dosage As Double, ByVal DosageUnit As String, ByVal Period As Double, ByVal PeriodType As String, Optional ByVal ItemCode As String = "", Optional ByVal GenericCode As String = "") As Double
    Dim objSql As New PrescriptionDAL
    Return objSql.GetTotalMedCount(FrequencyCode, dosage, DosageUnit, Period, PeriodType, ItemCode, GenericCode)
  End Function
  ''' <summary>
  ''' ExtMed defaults to False and the external generic and medicine codes default to empty strings.
  ''' A call for an internal item therefore needs only the patient, generic and item codes.
  ''' </summary>
  Public Function ValidatePrescribtion(ByVal PatientNo As String, ByVal GenericCode As String, ByVal ItemCode As String, Optional ByVal DoCode As String = "", Optional ByVal VistSlno As String = "", Optional ByVal ExtGenericCode As String = "", Optional ByVal ExtMedicineCode As String = "", Optional ByVal ExtMed As Boolean = False) As Boolean
    Dim objSql As New PrescriptionDAL
    Return objSql.ValidatePrescribtion(PatientNo, GenericCode, ItemCode, DoCode, VistSlno, ExtGenericCode, ExtMedicineCode, ExtMed)
  End Function
  ''' <summary>
  ''' Pending defaults to "Y". GenericAlreadyPrescribed takes the same three arguments in the same
  ''' order.
  ''' </summary>
  Public Function MedicineAlreadyPrescribed(ByVal PatientNo As String, ByVal ItemCode As String, Optional ByVal Pending As String = "Y") As DataTable
    Dim objSql As New PrescriptionDAL
    Return objSql.MedicineAlreadyPrescribed(PatientNo, ItemCode, Pending)
  End Function
  Public Function LoadERMedications(ByVal OpnKey As Long) As DataTable
    Dim objSql As New PrescriptionDAL
    Return objSql.LoadERMedications(OpnKey)
  End Function
  Public Function LoadERInfusionMedications(ByVal OpnKey As Long) As DataTable
    Dim objSql As New PrescriptionDAL
    Return objSql.LoadERInfusionMedications(OpnKey)
  End Function

  ''' <summary>
  ''' All four arguments are optional strings, so a call with none sends empty strings and type "Y"
  ''' to the data layer. LoadGivenERSTATMedication, LoadGivenERInfusion and the two LoadPending
  ''' methods share this signature.
  ''' </summary>
  Public Function LoadGivenERMedication(Optional ByVal OpnKey As String = "", Optional ByVal type As String = "Y", Optional ByVal PtNo As String = "", Optional ByVal VstNo As String = "") As DataTable
    Dim objSql As New PrescriptionDAL
    Return objSql.LoadGivenERMedication(OpnKey, type, PtNo, VstNo)
  End Function
  Public Function LoadGivenERSTATMedication(Optional ByVal OpnKey As String = "", Optional ByVal type As String = "Y", Optional ByVal PtNo As String = "", Optional ByVal VstNo As String = "") As DataTable
    Dim objSql As New PrescriptionDAL
    Return objSql.LoadGivenERSTATMedication(OpnKey, type, PtNo, VstNo)
  End Function
  Public Function LoadGivenERInfusion(Optional ByVal OpnKey As String = "", Optional ByVal type As String = "Y", Optional ByVal PtNo As String = "", Optional ByVal VstNo As String = "") As DataTable
    Dim objSql As New PrescriptionDAL
    Return objSql.LoadGivenERInfusion(OpnKey, type, PtNo, VstNo)
  End Function

  ''' <summary>
  ''' Forwards to LoadPrecTemplates, so the public name and the data-layer name differ.
  ''' </summary>
  Public Function GetPrescriptionTemplate(ByVal Type As String, ByVal MHCode As String, Optional ByVal DoCode As String = "", Optional ByVal Filter As String = "") As DataTable
    Dim objSql As New PrescriptionDAL
    Return objSql.LoadPrecTemplates(Type, MHCode, DoCode, Filter)
  End Function
  ''' <summary>
  ''' Calls LoadTemplateWisePrescriptions. consultType defaults to "O", allergy items are shown and
  ''' store stock is hidden unless the caller says otherwise. PrescriptionTemplateAll has the same
  ''' list without ShowStoreStock.
  ''' </summary>
  Public Function LoadTemplateWisePresc(ByVal PatientNo As String, ByVal TemplateCode As String, Optional ByVal DoCode As String = "", Optional ByVal sFilter As String = "", Optional ByVal GenericCode As String = "", Optional ByVal PharmacyCode As String = "", Optional ByVal consultType As String = "O", Optional ByVal AllergyItemDisplay As Boolean = True, Optional ByVal ShowStoreStock As Boolean = False) As DataTable
    Dim objSql As New PrescriptionDAL
    Return objSql.LoadTemplateWisePrescriptions(PatientNo, TemplateCode, DoCode, sFilter, GenericCode, PharmacyCode, consultType, AllergyItemDisplay, ShowStoreStock)
  End Function
  Public Function PrescriptionTemplateAll(ByVal PatientNo As String, ByVal TemplateCode As String, Optional ByVal DoCode As String = "", Optional ByVal sFilter As String = "", Optional ByVal GenericCode As String = "", Optional ByVal PharmacyCode As String = "", Optional ByVal consultType As String = "O", Optional ByVal AllergyItemDisplay As Boolean = True) As DataTable
    Dim objSql As New PrescriptionDAL
    Return objSql.PrescriptionTemplateAll(PatientNo, TemplateCode, DoCode, sFilter, GenericCode, PharmacyCode, consultType, AllergyItemDisplay)
  End Function
  Public Function DischargePrescriptionEntryCheck(ByVal IpNo As String, ByVal doCode As String, ByVal PgType As String) As String
    Dim objSql As New PrescriptionDAL
    Return objSql.DischargePrescriptionEntryCheck(IpNo, doCode, PgType)
  End Function
  Public Function CheckPrescBilled(ByVal PatientNo As String, ByVal DoCode As String, ByVal vscSlno As String) As DataTable
    Dim objSql As New PrescriptionDAL
    Return objSql.CheckPrescBilled(PatientNo, DoCode, vscSlno)
  End Function
  ''' <summary>
  ''' No return type is declared, so under Visual Basic rules the function returns Object, and
  ''' callers must cast the result themselves.
  ''' </summary>
  Public Function CheckERforPR(ByVal PatientNo As String)
    Dim objSql As New PrescriptionDAL
    Return objSql.CheckERforPR(PatientNo)
  End Function
  ''' <summary>
  ''' VSD_date and opn_key are taken as Strings here, unlike the Long OpnKey of the other ER
  ''' loaders.
  ''' </summary>
  Public Function LoadERMedforPR(ByVal PatientNo As String, ByVal VSD_date As String, ByVal opn_key As String) As DataTable
    Dim objSql As New PrescriptionDAL
    Return objSql.LoadERMedforPR(PatientNo, VSD_date, opn_key)
  End Function
  ''' <summary>
  ''' FDate and TDate are Date here, while LoadLastPrescriptions uses DateTime. In Visual Basic
  ''' these are the same type, so values pass between them without conversion.
  ''' </summary>
  Public Function CheckPreviousMedicines(ByVal PT_NO As String, ByVal FDate As Date, ByVal TDate As Date, Optional ByVal OpnKey As Long = 0) As DataTable
    Dim objSql As New PrescriptionDAL
    Return objSql.CheckPreviousMedicines(PT_NO, FDate, TDate, OpnKey)
  End Function
  Public Function CheckPreviousIPDisMedicines(ByVal PT_NO As String) As DataTable
    Dim objSql As New PrescriptionDAL
    Return objSql.CheckPreviousIPDisMedicines(PT_NO)
  End Function
  Public Function GenericAlreadyPrescribed(ByVal PatientNo As String, ByVal ItemCode As String, Optional ByVal Pending As String = "Y") As DataTable
    Dim objSql As New PrescriptionDAL
    Return objSql.GenericAlreadyPrescribed(PatientNo, ItemCode, Pending)
  End Function
  ''' <summary>
  ''' Differs from CheckPreviousMedicines by taking no date range: only the patient and an optional
  ''' OpnKey that defaults to 0.
  ''' </summary>
  Public Function CheckPreviousMedicinesforIP(ByVal PT_NO As String, Optional ByVal OpnKey As Long = 0) As DataTable
    Dim objSql As New PrescriptionDAL
    Return objSql.CheckPreviousMedicinesForIP(PT_NO, OpnKey)
  End Function
  ''' <summary>
  ''' The password is forwarded as received, and the data layer decides the Boolean result.
  ''' _Authrise defaults to "N".
  ''' </summary>
  Public Function PasswordAuthentication(ByVal DoCode As String, ByVal Password As String, ByVal OpnKey As String, Optional ByVal _Authrise As String = "N") As Boolean
    Dim objSql As New PrescriptionDAL
    Return objSql.PasswordAuthentication(DoCode, Password, OpnKey, _Authrise)
  End Function
  ''' <summary>
  ''' Takes no doctor code or password, only OpnKey and the _Authrise flag, and returns the data
  ''' layer's Boolean.
  ''' </summary>
  Public Function DefaultPasswordAuthentication(ByVal OpnKey As String, Optional ByVal _Authrise As String = "N") As Boolean
    Dim objSql As New PrescriptionDAL
    Return objSql.DefaultPasswordAuthentication(OpnKey, _Authrise)
  End Function

  Public Function CheckItewiseItem(ByVal ItemCode As String) As DataTable
    Dim objSql As New PrescriptionDAL
    Return objSql.CheckItewiseItem(ItemCode)
  End Function
  Public Function LoadERInfusions(ByVal OpnKey As Long) As DataTable
    Dim objSql As New PrescriptionDAL
    Return objSql.LoadERInfusions(OpnKey)
  End Function
  Public Function LoadPendingERSTATMedication(Optional ByVal OpnKey As String = "", Optional ByVal type As String = "Y", Optional ByVal PtNo As String = "", Optional ByVal VstNo As String = "") As DataTable
    Dim objSql As New PrescriptionDAL
    Return objSql.LoadPendingERSTATMedication(OpnKey, type, PtNo, VstNo)
  End Function
  Public Function LoadPendingERInfusion(Optional ByVal OpnKey As String = "", Optional ByVal type As String = "Y", Optional ByVal PtNo As String = "", Optional ByVal VstNo As String = "") As DataTable
    Dim objSql As New PrescriptionDAL
    Return objSql.LoadPendingERInfusion(OpnKey, type, PtNo, VstNo)
  End Function
  Public Function GetBilledStatus(Optional ByVal visitno As String = "", Optional ByVal ptno As String = "", Optional ByVal docode As String = "", Optional ByVal CallFrom As String = "") As DataTable
    Dim objSql As New PrescriptionDAL
    Return objSql.GetBilledStatus(visitno, ptno, docode, CallFrom)
  End Function
  ''' <summary>
  ''' Passes the quantity as an Integer alongside the frequency text and doctor code, and returns
  ''' the data layer's Integer unchanged.
  ''' </summary>
  Public Function SaveFrequency(ByVal frequency As String, ByVal Docode As String, ByVal quantity As Integer) As Integer
    Dim objSql As New PrescriptionDAL
    Return objSql.SaveFrequency(frequency, Docode, quantity)
  End Function
  Public Function SaveMedicineApprov(ByVal _prescDto As AddNewMedicineDTO) As Boolean
    Dim objSql As New PrescriptionDAL
    Return objSql.SaveMedicineApprov(_prescDto)
  End Function
  ''' <summary>
  ''' ReviewDate is forwarded with the doctor and patient codes, and the token comes back as a
  ''' String.
  ''' </summary>
  Public Function GetToken(ByVal DoCode As String, ByVal ptno As String, ByVal ReviewDate As Date) As String
    Dim objSql As New PrescriptionDAL
    Return objSql.GetToken(DoCode, ptno, ReviewDate)
  End Function
  ''' <summary>
  ''' The whole medicine list and the template name go to the data layer in one call. _sDocode
  ''' defaults to an empty string, and the String result is returned untouched.
  ''' </summary>
  Public Function SavePrescriptionTemplate(ByVal _MedicineDtoList As List(Of MedicineDto), ByVal sTemplateName As String, Optional ByVal _sDocode As String = "") As String
    Dim objSql As New PrescriptionDAL
    Return objSql.SavePrescriptionTemplate(_MedicineDtoList, sTemplateName, _sDocode)
  End Function
  Public Function GetExternalPharmacy(ByVal EPcode As String) As DataTable
    Dim objSql As New PrescriptionDAL
    Return objSql.GetExternalPharmacy(EPcode)
  End Function
  ''' <summary>
  ''' Takes the same patient, doctor and date-range arguments as the first four parameters of
  ''' LoadLastPrescriptions.
  ''' </summary>
  Public Function LoadLastvisitdate(ByVal PT_NO As String, ByVal Do_Code As String, ByVal FDate As DateTime, ByVal TDate As DateTime) As DataTable
    Dim objSql As New PrescriptionDAL
    Return objSql.LoadLastvisitdate(PT_NO, Do_Code, FDate, TDate)
  End Function
  Public Function LoadPrevPrescriptions(ByVal PT_NO As String, ByVal Do_Code As String, Optional ByVal OpnKey As Long = 0, Optional ByVal _RegionalLang As String = "N", Optional ByVal pharmcywisemed As Boolean = False, Optional ByVal PharmacyCode As String = "", Optional ByVal SortWithMaxDays As String = "") As DataTable
    Dim objSql As New PrescriptionDAL
    Return objSql.LoadPrevPrescriptions(PT_NO, Do_Code, OpnKey, _RegionalLang, pharmcywisemed, PharmacyCode, SortWithMaxDays)
  End Function
  ''' <summary>
  ''' Only the consultation record is passed; no prescription list goes with it.
  ''' </summary>
  Public Function SaveReviewdt(ByVal _opConsultDto As OpConsultDto) As Boolean
    Dim objSql As New PrescriptionDAL
    Return objSql.SaveReviewdt(_opConsultDto)
  End Function
End Class
