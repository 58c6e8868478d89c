' A thin pass-through layer for medicine lookups and saves. Each public function creates its own
' data-access object, forwards its arguments by position, and returns that object's DataTable or
' Boolean unchanged. Nearly every method uses MedicineDAL. The one exception is
' CheckValidMedicine, which uses FrequencyDAL. No fields are held, so nothing is shared between
' calls and the methods can be called in any order. Some methods double single quotes in the
' filter text before forwarding it, while others pass the filter exactly as received.
Imports System
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.SqlDataLayer


Public Class MedicineBLL

    ''' <summary>
    ''' The nine arguments reach the DAL in declared order, and sFilter is not quote-escaped here.
    ''' fromAllergy is a string flag that defaults to "N", while the other switches are Booleans.
    ''' </summary>
    Public Function GetGenericItems(Optional ByVal DoCode As String = "", Optional ByVal bFavourites As Boolean = True, Optional ByVal sFilter As String = "", Optional ByVal AllergyItemDisplay As Boolean = True, Optional ByVal pt_no As String = "", Optional ByVal LoadPharmacyWiseMed As Boolean = False, Optional ByVal PharmacyCode As String = "", Optional ByVal LoadDeptWiseMed As Boolean = False, Optional ByVal fromAllergy As String = "N") As DataTable
        Dim _MedicineDAL As New MedicineDAL
        Return _MedicineDAL.GetGenericItems(DoCode, bFavourites, sFilter, AllergyItemDisplay, pt_no, LoadPharmacyWiseMed, PharmacyCode, LoadDeptWiseMed, fromAllergy)
    End Function
    ''' <summary>
    ''' All twenty-one arguments are passed by position, so any parameter added here must keep the
    ''' DAL's order. sFilter is forwarded without quote doubling. The defaults are ConsultType "O",
    ''' DispRowCount 50 and AllergyItemDisplay True.
    ''' </summary>
    Public Function GetMedicineItems(Optional ByVal DoCode As String = "", Optional ByVal bFavourites As Boolean = True, Optional ByVal ConsultType As String = "O", Optional ByVal GenericCode As String = "", Optional ByVal sFilter As String = "", Optional ByVal PharmacyCode As String = "", Optional ByVal MedcategoryCode As String = "", Optional ByVal bAnyWhereSearch As Boolean = True, Optional ByVal DispRowCount As Integer = 50, Optional ByVal AllergyItemDisplay As Boolean = True, Optional ByVal pt_no As String = "", Optional ByVal Showstorestock As Boolean = False, Optional ByVal HideItem As Boolean = False, Optional ByVal LoadDeptWiseMed As Boolean = False, Optional ByVal AccessFrom As String = "", Optional ByVal SchemeCode As String = "", Optional ByVal Insured As Boolean = False, Optional ByVal LoadPharmacyWiseMed As Boolean = False, Optional ByVal OraConn As String = "", Optional ByVal AllStock As String = "", Optional ByVal MedGroupCode As String = "") As DataTable
        Dim _MedicineDAL As New MedicineDAL
        Return _MedicineDAL.GetMedicineItems(DoCode, bFavourites, ConsultType, GenericCode, sFilter, PharmacyCode, MedcategoryCode, bAnyWhereSearch, DispRowCount, AllergyItemDisplay, pt_no, Showstorestock, HideItem, LoadDeptWiseMed, AccessFrom, SchemeCode, Insured, LoadPharmacyWiseMed, OraConn, AllStock, MedGroupCode)
    End Function

    ''' <summary>
    ''' This takes the GetMedicineItems parameters except LoadDeptWiseMed, AccessFrom, SchemeCode,
    ''' Insured, LoadPharmacyWiseMed and AllStock. As a result, OraConn and MedGroupCode move up to
    ''' the fourteenth and fifteenth positions in the DAL call.
    ''' </summary>
    Public Function GetMedicineItemsDept(Optional ByVal DoCode As String = "", Optional ByVal bFavourites As Boolean = True, Optional ByVal ConsultType As String = "O", Optional ByVal GenericCode As String = "", Optional ByVal sFilter As String = "", Optional ByVal PharmacyCode As String = "", Optional ByVal MedcategoryCode As String = "", Optional ByVal bAnyWhereSearch As Boolean = True, Optional ByVal DispRowCount As Integer = 50, Optional ByVal AllergyItemDisplay As Boolean = True, Optional ByVal pt_no As String = "", Optional ByVal Showstorestock As Boolean = False, Optional ByVal HideItem As Boolean = False, Optional ByVal OraConn As String = "", Optional ByVal MedGroupCode As String = "") As DataTable
        Dim _MedicineDAL As New MedicineDAL
        Return _MedicineDAL.GetMedicineItemsDept(DoCode, bFavourites, ConsultType, GenericCode, sFilter, PharmacyCode, MedcategoryCode, bAnyWhereSearch, DispRowCount, AllergyItemDisplay, pt_no, Showstorestock, HideItem, OraConn, MedGroupCode)
    End Function

    Public Function GetUOM(Optional ByVal sFilter As String = "") As DataTable
        Dim _MedicineDAL As New MedicineDAL
        ' Each single quote in the filter is doubled, so "O'Neil" reaches the DAL as "O''Neil".
        ' Passing Nothing explicitly as sFilter raises a NullReferenceException on Replace before
        ' the DAL is reached.
        Return _MedicineDAL.GetUOM(sFilter.Replace("'", "''"))
    End Function

    Public Function GetFrequency(Optional ByVal sFilter As String = "", Optional ByVal _RegionalLang As String = "N") As DataTable
        Dim _MedicineDAL As New MedicineDAL
        ' Only the filter is escaped. _RegionalLang is forwarded untouched and defaults to "N".
        Return _MedicineDAL.GetFrequency(sFilter.Replace("'", "''"), _RegionalLang)
    End Function
    Public Function GetFrequencyByCode(Optional ByVal sFilter As String = "") As DataTable
        Dim _MedicineDAL As New MedicineDAL
        ' This uses the same quote doubling as GetFrequency, but the filter goes to a separate DAL
        ' method and no language flag is passed.
        Return _MedicineDAL.GetFrequencyByCode(sFilter.Replace("'", "''"))
    End Function

    Public Function GetRoute(Optional ByVal sFilter As String = "") As DataTable
        Dim _MedicineDAL As New MedicineDAL
        ' Quotes are doubled before the DAL sees the filter, and the empty default passes through
        ' as an empty string.
        Return _MedicineDAL.GetRoute(sFilter.Replace("'", "''"))
    End Function
    Public Function GetFluidsType(Optional ByVal sFilter As String = "") As DataTable
        Dim _MedicineDAL As New MedicineDAL
        ' This applies the same quote doubling as GetRoute to the fluids-type filter.
        Return _MedicineDAL.GetFluidsType(sFilter.Replace("'", "''"))
    End Function

    Public Function GetRemarks(Optional ByVal sFilter As String = "", Optional ByVal _RegionalLang As String = "N") As DataTable
        Dim _MedicineDAL As New MedicineDAL
        ' This matches GetFrequency: the filter is escaped and the _RegionalLang default "N" is
        ' forwarded as it is.
        Return _MedicineDAL.GetRemarks(sFilter.Replace("'", "''"), _RegionalLang)
    End Function

    Public Function GetMedicineTemplates(Optional ByVal DoCode As String = "", Optional ByVal DpCode As String = "") As DataTable
        Dim _MedicineDAL As New MedicineDAL
        ' Both codes default to empty strings and are forwarded without escaping.
        Return _MedicineDAL.GetMedicineTemplates(DoCode, DpCode)
    End Function
    Public Function GetMedTemplatesItems(ByVal CommonMedCode As String) As DataTable
        Dim _MedicineDAL As New MedicineDAL
        ' CommonMedCode is required and goes to the DAL unchanged.
        Return _MedicineDAL.GetMedTemplatesItems(CommonMedCode)
    End Function

    Public Function GetMedCategory(Optional ByVal sFilter As String = "") As DataTable
        Dim _MedicineDAL As New MedicineDAL
        ' The category filter is quote-doubled in the same way as GetUOM.
        Return _MedicineDAL.GetMedCategory(sFilter.Replace("'", "''"))
    End Function

    Public Function SaveFavouriteMedicine(ByVal _MedicineDtoList As List(Of MedicineDto), ByVal bExternalMedicine As Boolean, Optional ByVal ConsultType As String = "O") As Boolean
        Dim _MedicineDAL As New MedicineDAL
        ' The list and flags are handed over as they are. The Boolean result comes straight from
        ' the DAL, and nothing here checks whether the list is empty.
        Return _MedicineDAL.SaveFavouriteMedicine(_MedicineDtoList, bExternalMedicine, ConsultType)
    End Function
    Public Function SaveDepartMedFavourite(ByVal _MedicineDtoList As List(Of MedicineDto), ByVal bExternalMedicine As Boolean, Optional ByVal ConsultType As String = "O") As Boolean
        Dim _MedicineDAL As New MedicineDAL
        ' The signature matches SaveFavouriteMedicine, but the call goes to a separate DAL method,
        ' SaveDepartMedFavourite.
        Return _MedicineDAL.SaveDepartMedFavourite(_MedicineDtoList, bExternalMedicine, ConsultType)
    End Function
    Public Function SaveDefaultMedicine(ByVal _MedicineDtoList As List(Of MedicineDto)) As Boolean
        Dim _MedicineDAL As New MedicineDAL
        ' The whole list is forwarded in one call, and the DAL's Boolean is returned.
        Return _MedicineDAL.SaveDefaultMedicine(_MedicineDtoList)
    End Function

    Public Function GetExternalMedicineItems(ByVal Mode As String, Optional ByVal DoCode As String = "", Optional ByVal bFavourites As Boolean = True, Optional ByVal ConsultType As String = "O", Optional ByVal sFilter As String = "", Optional ByVal bAnyWhereSearch As Boolean = True, Optional ByVal AllergyDisplay As Boolean = False, _
                                      Optional ByVal pt_no As String = "", Optional ByVal GenericCode As String = "", Optional ByVal OraConn As String = "") As DataTable
        Dim _MedicineDAL As New MedicineDAL
        ' Only sFilter has its quotes doubled. Mode is required, and pt_no, GenericCode and
        ' OraConn pass through unchanged.
        Return _MedicineDAL.GetExternalMedicineItems(Mode, DoCode, bFavourites, ConsultType, sFilter.Replace("'", "''"), bAnyWhereSearch, AllergyDisplay, pt_no, GenericCode, OraConn)
    End Function

    Public Function GetExternalMedicineItemsDept(ByVal Mode As String, Optional ByVal DoCode As String = "", Optional ByVal bFavourites As Boolean = True, Optional ByVal ConsultType As String = "O", Optional ByVal sFilter As String = "", Optional ByVal bAnyWhereSearch As Boolean = True, Optional ByVal AllergyDisplay As Boolean = False, _
                                        Optional ByVal pt_no As String = "") As DataTable
        Dim _MedicineDAL As New MedicineDAL
        ' This works like GetExternalMedicineItems but without GenericCode and OraConn. sFilter is
        ' still escaped.
        Return _MedicineDAL.GetExternalMedicineItemsDept(Mode, DoCode, bFavourites, ConsultType, sFilter.Replace("'", "''"), bAnyWhereSearch, AllergyDisplay, pt_no)
    End Function
    Public Function GetBilledMedicine(ByVal Pt_No As String, Optional ByVal Do_Code As String = "", Optional ByVal Fr_Date As String = "", Optional ByVal To_Date As String = "", Optional ByVal SearchItDesc As String = "", Optional ByVal GetAllMed As Boolean = False) As DataTable
        Dim _MedicineDAL As New MedicineDAL
        ' The dates travel as strings, so their format is whatever the caller supplies. GetAllMed
        ' defaults to False.
        Return _MedicineDAL.GetBilledMedicine(Pt_No, Do_Code, Fr_Date, To_Date, SearchItDesc, GetAllMed)
    End Function
    Public Function GetExternalGenericItems(ByVal sWord As String, Optional ByVal DoCode As String = "", Optional ByVal GenericCode As String = "") As DataTable
        Dim _MedicineDAL As New MedicineDAL
        ' The DAL method called here is GetExternalGenAllergics, not a method matching this
        ' function's name. sWord is not escaped.
        Return _MedicineDAL.GetExternalGenAllergics(sWord, DoCode, GenericCode)
    End Function
    Public Function GetExternalMediItems(ByVal sWord As String, Optional ByVal DoCode As String = "", Optional ByVal GenericCode As String = "") As DataTable
        Dim _MedicineDAL As New MedicineDAL
        ' This forwards to GetExtMedicineforAllergy with the same three arguments as
        ' GetExternalGenericItems.
        Return _MedicineDAL.GetExtMedicineforAllergy(sWord, DoCode, GenericCode)
    End Function

    Public Function GettemplateGenerics(ByVal PatientNo As String, ByVal TemplateCode As String, ByVal DoCode As String, Optional ByVal sFilter As String = "", Optional ByVal AllergyDisplay As Boolean = False) As DataTable
        Dim _MedicineDAL As New MedicineDAL
        ' This maps to the DAL's GettemplateGenericItems. PatientNo, TemplateCode and DoCode are
        ' required, and sFilter is not escaped.
        Return _MedicineDAL.GettemplateGenericItems(PatientNo, TemplateCode, DoCode, sFilter, AllergyDisplay)
    End Function

    Public Function GetDosageDesc(ByVal FMCode As String, Optional ByVal Filter As String = "", Optional ByVal FMNTime As String = "") As DataTable
        Dim _MedicineDAL As New MedicineDAL
        ' FMCode is required. Filter and FMNTime default to empty strings and pass through
        ' unescaped.
        Return _MedicineDAL.GetDosageDesc(FMCode, Filter, FMNTime)
    End Function

    Public Function GetMedicineWithSortOrder(Optional ByVal DoCode As String = "", Optional ByVal bFavourites As Boolean = True, Optional ByVal ConsultType As String = "O", Optional ByVal GenericCode As String = "", Optional ByVal sFilter As String = "", Optional ByVal PharmacyCode As String = "", Optional ByVal MedcategoryCode As String = "", Optional ByVal bAnyWhereSearch As Boolean = True, Optional ByVal DispRowCount As Integer = 50, Optional ByVal AllergyItemDisplay As Boolean = True, Optional ByVal pt_no As String = "", Optional ByVal showstorestock As Boolean = False, Optional ByVal HideItem As Boolean = False, Optional ByVal OraConn As String = "") As DataTable
        Dim _MedicineDAL As New MedicineDAL
        ' sFilter is quote-doubled here, whereas GetGenericWithSortOrder below forwards its filter
        ' unchanged. The remaining thirteen arguments are passed by position.
        Return _MedicineDAL.GetMedicineItemsWithSortOrder(DoCode, bFavourites, ConsultType, GenericCode, sFilter.Replace("'", "''"), PharmacyCode, MedcategoryCode, bAnyWhereSearch, DispRowCount, AllergyItemDisplay, pt_no, showstorestock, HideItem, OraConn)

    End Function

    Public Function GetGenericWithSortOrder(Optional ByVal DoCode As String = "", Optional ByVal bFavourites As Boolean = True, Optional ByVal sFilter As String = "", Optional ByVal AllergyItemDisplay As Boolean = True, Optional ByVal pt_no As String = "") As DataTable
        Dim _MedicineDAL As New MedicineDAL
        ' This forwards to GetGenericItemsWithSortOrder with the five arguments in declared order.
        Return _MedicineDAL.GetGenericItemsWithSortOrder(DoCode, bFavourites, sFilter, AllergyItemDisplay, pt_no)
    End Function

    Public Function CheckAgeGroupWiseMedBlocked(ByVal _totalDays As Integer, ByVal ItCode As String) As Boolean
        Dim _MedicineDAL = New MedicineDAL
        ' _totalDays is passed as an Integer count together with the item code. True or False
        ' comes straight from the DAL.
        Return _MedicineDAL.CheckAgeGroupWiseMedBlocked(_totalDays, ItCode)
    End Function
    Public Function GetRackList() As DataTable
        Dim _MedicineDAL = New MedicineDAL
        ' This takes no arguments and returns the DAL table as it is.
        Return _MedicineDAL.GetRackList()
    End Function
    Public Function GetBilledMedFavList(ByVal Fr_Date As Date, ByVal To_Date As Date, Optional ByVal DoCode As String = "", Optional ByVal chkIncludeMed As Boolean = True, Optional ByVal HoCode As String = "") As DataTable
        Dim _MedicineDAL As New MedicineDAL
        ' The dates are typed Date here, unlike GetBilledMedicine. The DAL method is spelled
        ' GetBilleMedFavdList.
        Return _MedicineDAL.GetBilleMedFavdList(Fr_Date, To_Date, DoCode, chkIncludeMed, HoCode)
    End Function
    Public Function SaveBillWiseMedFav(ByVal _MedicineDto As MedicineDto) As Boolean
        Dim _MedicineDAL As New MedicineDAL
        ' A single MedicineDto is saved, rather than a list.
        Return _MedicineDAL.SaveBillWiseMedFav(_MedicineDto)

    End Function
    Public Function GetMappedMedItems(ByVal medCode As String) As DataTable
        Dim _MedicineDAL As New MedicineDAL
        ' medCode is forwarded unchanged. GetMappedProItems below is the procedure counterpart.
        Return _MedicineDAL.GetMappedMedItems(medCode)
    End Function
    Public Function GetMappedProItems(ByVal medCode As String) As DataTable
        Dim _MedicineDAL As New MedicineDAL
        Return _MedicineDAL.GetMappedProItems(medCode)
    End Function
    Public Function SaveMedicineMapping(medCode As String, ByVal medMapList As List(Of MedicineMapDto)) As Boolean
        Dim _MedicineDAL As New MedicineDAL
        ' medCode and the mapping list go to the DAL together, and the DAL's Boolean is returned.
        Return _MedicineDAL.SaveMedicineMapping(medCode, medMapList)
    End Function
    Public Function SaveProcedureMapping(medCode As String, ByVal _medMapProList As List(Of MedicineMapDto)) As Boolean
        Dim _MedicineDAL As New MedicineDAL
        ' This mirrors SaveMedicineMapping but sends the list to SaveProcedureMapping.
        Return _MedicineDAL.SaveProcedureMapping(medCode, _medMapProList)
    End Function
    Public Function GetGenerics(Optional SrchWord As String = "") As DataTable
        Dim _MedicineDAL As New MedicineDAL
        ' SrchWord defaults to empty and is not escaped.
        Return _MedicineDAL.GetGenerics(SrchWord)
    End Function
    Public Function GetMedicines(Optional genCode As String = "", Optional SrchWord As String = "") As DataTable
        Dim _MedicineDAL As New MedicineDAL
        ' Both arguments default to empty strings and go to the DAL in declared order.
        Return _MedicineDAL.GetMedicines(genCode, SrchWord)
    End Function
    Public Function GetMedGenerics(MedCode As String) As DataTable
        Dim _MedicineDAL As New MedicineDAL
        ' MedCode is required and forwarded unchanged.
        Return _MedicineDAL.GetMedGenerics(MedCode)
    End Function
    Public Function GetProcedures(ByVal SrchWord As String) As DataTable
        Dim _MedicineDAL As New MedicineDAL
        ' SrchWord is required here, unlike GetGenerics, and is not escaped.
        Return _MedicineDAL.GetProcedures(SrchWord)
    End Function
    Public Function GetDrugDbCode(ByVal Type As String, ByVal ItemCode As String, Optional ExtMedicine As Boolean = False) As DataTable
        Dim _MedicineDAL As New MedicineDAL
        ' Type and ItemCode are forwarded with ExtMedicine, which defaults to False.
        Return _MedicineDAL.GetDrugDbCode(Type, ItemCode, ExtMedicine)
    End Function
    Public Function CheckValidMedicine(ByVal medCode As String) As Boolean
        ' This is the only method in the class backed by FrequencyDAL rather than MedicineDAL.
        Dim _FrequencyDal As New FrequencyDAL
        Return _FrequencyDal.CheckValidMedicine(medCode)
    End Function

    Public Function GetMedGroup(Optional ByVal sFilter As String = "") As DataTable
        Dim _MedicineDAL As New MedicineDAL
        ' The group filter gets the same quote doubling as GetMedCategory before it reaches the
        ' DAL.
        Return _MedicineDAL.GetMedGroup(sFilter.Replace("'", "''"))
    End Function

End Class
