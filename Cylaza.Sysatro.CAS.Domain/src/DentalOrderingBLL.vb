' Forwards each dental-ordering request to a DentalOrderingDAL and returns its result unchanged,
' adding no checks or logic of its own. Each public method builds a new DentalOrderingDAL and
' calls the data-layer method of the same name with its arguments in the same order. The one
' exception is LoadDiagnosis, which calls LoadDentalDiagnosis. The class has no fields, so calls
' share no state here and can be made in any order. No Try blocks exist, so any exception from the
' data layer reaches the caller as it was raised, and three methods fill two trailing data-layer
' arguments with Nothing.
Imports System.Data.OracleClient
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.SqlDataLayer

''' <summary>
''' Represents  Dental Ordering Business Layer.
''' </summary>
''' <remarks>
''' </remarks>
''' 
Public Class DentalOrderingBLL

    ''' <summary>
    ''' The whole DentalOrderingDto is handed over without inspection, so any check on its fields
    ''' can only happen in the data layer.
    ''' </summary>
    Public Function InsertDentalOrders(ByVal _DentalOdrDto As DentalOrderingDto) As Boolean
        Dim _DentalOdrDal As New DentalOrderingDAL
        Return _DentalOdrDal.InsertDentalOrders(_DentalOdrDto)
    End Function

    ''' <summary>
    ''' UploadDentalImage
    ''' </summary>
    ''' <param name="_DentalOdrDto"></param>
    ''' <returns>Boolean</returns>
    ''' <remarks></remarks>
    Public Function UploadDentalImage(ByVal _DentalOdrDto As DentalOrderingDto) As Boolean
        ' The Boolean comes straight from the data layer, so a False result or an exception is the
        ' only failure signal a caller sees from this method.
        Dim _DentalOdrDal As New DentalOrderingDAL
        Return _DentalOdrDal.UploadDentalImage(_DentalOdrDto)
    End Function

    ''' <summary>
    ''' GetDentalFileName
    ''' </summary>
    ''' <param name="PdCode"></param>
    ''' <returns>DataTable</returns>
    ''' <remarks></remarks>
    Public Function GetDentalFileName(ByVal PdCode As String) As DataTable
        ' PdCode is forwarded as given, empty string or Nothing included, because nothing is
        ' checked before the call.
        Dim _DentalOdrDal As New DentalOrderingDAL
        Return _DentalOdrDal.GetDentalFileName(PdCode)
    End Function

    ''' <summary>
    ''' GetToothName
    ''' </summary>
    ''' <returns>DataTable</returns>
    ''' <remarks></remarks>
    Public Function GetToothName(ByVal pdcCode As String, Optional ByVal sWord As String = "", Optional ByVal all As String = "N") As DataTable
        ' When omitted, sWord is sent as an empty string and all as "N", so GetToothName(code)
        ' behaves exactly like GetToothName(code, "", "N").
        Dim _DentalOdrDal As New DentalOrderingDAL
        Return _DentalOdrDal.GetToothName(pdcCode, sWord, all)
    End Function

    ''' <summary>
    ''' ToothID is forwarded untouched, and whatever DataTable comes back, even an empty one, is
    ''' returned as is.
    ''' </summary>
    Public Function GetItemDetailsById(ByVal ToothID As String) As DataTable
        Dim _DentalOdrDal As New DentalOrderingDAL
        Return _DentalOdrDal.GetItemDetailsById(ToothID)
    End Function
    ''' <summary>
    ''' Uses the same ToothID key as GetItemDetailsById; the spelling Cordinates matches the
    ''' data-layer method called, so renaming one means renaming the other or the call no longer
    ''' compiles.
    ''' </summary>
    Public Function GetToothMastCordinates(ByVal ToothID As String) As DataTable
        Dim _DentalOdrDal As New DentalOrderingDAL
        Return _DentalOdrDal.GetToothMastCordinates(ToothID)
    End Function

    ''' <summary>
    ''' Takes the same DTO type as InsertDentalOrders but calls a different data-layer routine, so
    ''' the method chosen, not the DTO, decides which routine runs.
    ''' </summary>
    Public Function InsertDentalItems(ByVal _DentalOdrDto As DentalOrderingDto) As Boolean
        Dim _DentalOdrDal As New DentalOrderingDAL
        Return _DentalOdrDal.InsertDentalItems(_DentalOdrDto)
    End Function
    ''' <summary>
    ''' Removes Dental Item
    ''' </summary>
    ''' <param name="SLNO"></param>
    ''' <returns>Boolean</returns>
    ''' <remarks></remarks>
    Public Function RemoveDentalItems(ByVal SLNO As Long) As Boolean
        ' The serial is typed Long here, while RemoveDentalOrder takes its serials as Strings, so
        ' the two removal paths expect differently typed keys.
        Dim _DentalOdrDal As New DentalOrderingDAL
        Return _DentalOdrDal.RemoveDentalItems(SLNO)
    End Function
    ''' <summary>
    ''' RemoveDentalOrder
    ''' </summary>
    ''' <param name="POSLNO"></param>
    ''' <param name="PRSLNO"></param>
    ''' <param name="INCSLNO"></param>
    ''' <param name="Qty"></param>
    ''' <param name="PdCode"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function RemoveDentalOrder(ByVal POSLNO As String, Optional ByVal PRSLNO As String = "", Optional ByVal INCSLNO As String = "", _
                Optional ByVal Qty As Long = 1, Optional ByVal PdCode As String = "") As Boolean
        ' Given only POSLNO, the data layer receives PRSLNO and INCSLNO as "", Qty as 1 and PdCode
        ' as "". The last two arguments are always Nothing from this layer, so callers cannot set
        ' them through it.
        Dim _DentalOdrDal As New DentalOrderingDAL
        Return _DentalOdrDal.RemoveDentalOrder(POSLNO, PRSLNO, INCSLNO, Qty, PdCode, Nothing, Nothing)
    End Function

    ''' <summary>
    ''' GetDentalCoordsMst
    ''' </summary>
    ''' <param name="Type"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetDentalCoordsMst(Optional ByVal Type As String = "") As DataTable
        ' An omitted Type reaches the data layer as an empty string, which is indistinguishable
        ' from a caller passing "" explicitly.
        Dim _DentalOdrDal As New DentalOrderingDAL
        Return _DentalOdrDal.GetDentalCoordsMst(Type)
    End Function

    ''' <summary>
    ''' GetDentalCoordsDet
    ''' </summary>
    ''' <param name="Type"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetDentalCoordsDet(Optional ByVal Type As String = "") As DataTable
        ' Defaults Type the same way as GetDentalCoordsMst; needing both master and detail results
        ' means two separate calls on two DAL instances.
        Dim _DentalOdrDal As New DentalOrderingDAL
        Return _DentalOdrDal.GetDentalCoordsDet(Type)
    End Function
    ''' <summary>
    ''' GetExmTrtDentalCoordsMst
    ''' </summary>
    ''' <param name="Type"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetExmTrtDentalCoordsMst(Optional ByVal Type As String = "") As DataTable
        ' Forwards Type with the same empty-string default as the other coordinate lookups.
        Dim _DentalOdrDal As New DentalOrderingDAL
        Return _DentalOdrDal.GetExmTrtDentalCoordsMst(Type)
    End Function
    ''' <summary>
    ''' GetExmTrtDentalCoordsMstHtml
    ''' </summary>
    ''' <param name="Type"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetExmTrtDentalCoordsMstHtml(Optional ByVal Type As String = "") As String
        ' Unlike the lookups beside it, this returns a String rather than a DataTable, passed back
        ' exactly as the data layer built it.
        Dim _DentalOdrDal As New DentalOrderingDAL
        Return _DentalOdrDal.GetExmTrtDentalCoordsMstHtml(Type)
    End Function
    ''' <summary>
    ''' Gets dental category
    ''' </summary>
    ''' <returns>DataTable</returns>
    ''' <remarks></remarks>
    Public Function GetDentalCategory() As DataTable
        ' Takes no arguments, whereas GetDentalCategories accepts a search word and an all flag.
        Dim _DentalOdrDal As New DentalOrderingDAL
        Return _DentalOdrDal.GetDentalCategory()
    End Function

    Public Function GetItems(Optional ByVal dcCode As String = "", Optional ByVal DoCode As String = "", Optional ByVal bFavourite As Boolean = True, _
                Optional ByVal SchemeCode As String = "", Optional ByVal Insured As Boolean = False, Optional ByVal sFilter As String = "", Optional ByVal ListSchemeStateY As Boolean = False, Optional ByVal ConsultType As String = "O", Optional ByVal DeptWisePrcd As Boolean = False, Optional ByVal InsSlNo As String = "") As DataTable
        ' Ten values are passed by position, and several neighbours share the String type, such as
        ' dcCode and DoCode. Reordering either signature therefore mismatches them without a
        ' compile error. Omitted values mean favourites on, not insured, ConsultType "O",
        ' DeptWisePrcd off and empty strings for the codes and filter.
        Dim _DentalOdrDal As New DentalOrderingDAL
        Return _DentalOdrDal.GetItems(dcCode, DoCode, bFavourite, SchemeCode, Insured, sFilter, ListSchemeStateY, ConsultType, DeptWisePrcd, InsSlNo)
    End Function

    ''' <summary>
    ''' Function for Save dental order
    ''' </summary>
    ''' <param name="_invDtoList"></param>
    ''' <param name="_OpConsultDto"></param>
    ''' <returns>Boolean</returns>
    ''' <remarks></remarks>
    Public Function SaveDentalOrder(ByVal _invDtoList As List(Of DentalGraphicalDto), _
       ByVal _OpConsultDto As OpConsultDto, _
       ByVal bSendRequest As Boolean, _
       Optional ByVal GISlno As Long = 0, Optional ByVal strDelFlag As String = "0") As Boolean
        ' bSendRequest, GISlno (0 when omitted) and strDelFlag ("0" when omitted) pass through in
        ' that order. They are followed by two Nothing values that callers of this layer can never
        ' supply.
        Dim _invDal As New DentalOrderingDAL
        Return _invDal.SaveDentalOrder(_invDtoList, _OpConsultDto, bSendRequest, GISlno, strDelFlag, Nothing, Nothing)
    End Function

    Public Function SaveDentalExam(ByVal _ExmDtoList As List(Of DentalExamDto), ByVal _OpConsultDto As OpConsultDto) As Boolean
        ' The exam list is not inspected here, so an empty or Nothing list still reaches the data
        ' layer along with the consultation DTO.
        Dim _DentalOdrDal As New DentalOrderingDAL
        Return _DentalOdrDal.SaveDentalExam(_ExmDtoList, _OpConsultDto)
    End Function
    Public Function SaveDentalExamEntry(ByVal _ExmDto As DentalExmEntryDto, ByVal _OpConsultDto As OpConsultDto) As Boolean
        ' Takes a single DentalExmEntryDto, unlike SaveDentalExam and SaveExamEntryDentalExam,
        ' which take lists.
        Dim _DentalOdrDal As New DentalOrderingDAL
        Return _DentalOdrDal.SaveDentalExamEntry(_ExmDto, _OpConsultDto)
    End Function
    Public Function SaveExamEntryDentalExam(ByVal _ExmDtoList As List(Of ExmEntryDentalExamDto), ByVal _OpConsultDto As OpConsultDto) As Boolean
        ' Forwards the list of ExmEntryDentalExamDto with the consultation DTO and returns the
        ' data layer's Boolean unchanged.
        Dim _DentalOdrDal As New DentalOrderingDAL
        Return _DentalOdrDal.SaveExamEntryDentalExam(_ExmDtoList, _OpConsultDto)
    End Function
    Public Function GetDentalExam(ByVal PtNo As String, Optional ByVal VisitNo As String = "", Optional ByVal DoCode As String = "", Optional ByVal OpnKey As Long = 0) As DataTable
        ' VisitNo and DoCode default to "" and OpnKey to 0, so GetDentalExam(ptNo) sends (ptNo,
        ' "", "", 0).
        Dim _DentalOdrDal As New DentalOrderingDAL
        Return _DentalOdrDal.GetDentalExam(PtNo, VisitNo, DoCode, OpnKey)
    End Function
    Public Function GetDentalExamEntry(ByVal PtNo As String, Optional ByVal VisitNo As String = "", Optional ByVal DoCode As String = "", Optional ByVal OpnKey As Long = 0) As DataTable
        ' Same four-argument shape and defaults as GetDentalExam, but routed to the data layer's
        ' GetDentalExamEntry.
        Dim _DentalOdrDal As New DentalOrderingDAL
        Return _DentalOdrDal.GetDentalExamEntry(PtNo, VisitNo, DoCode, OpnKey)
    End Function
    Public Function GetExamEntryDentalExam(ByVal PtNo As String, Optional ByVal VisitNo As String = "", Optional ByVal DoCode As String = "", Optional ByVal OpnKey As Long = 0) As DataTable
        ' Same four-argument shape and defaults again, routed to GetExamEntryDentalExam.
        Dim _DentalOdrDal As New DentalOrderingDAL
        Return _DentalOdrDal.GetExamEntryDentalExam(PtNo, VisitNo, DoCode, OpnKey)
    End Function

    ''' <summary>
    ''' GetDentalOrder
    ''' </summary>
    ''' <param name="PtNo"></param>
    ''' <param name="VisitNo"></param>
    ''' <returns>DataTable</returns>
    ''' <remarks></remarks>
    Public Function GetDentalOrder(ByVal PtNo As String, Optional ByVal VisitNo As String = "", Optional ByVal DoCode As String = "", Optional ByVal SchemeCode As String = "", Optional ByVal Insured As Boolean = False) As DataTable
        ' Given only PtNo, the data layer receives "", "", "" and False for visit, doctor, scheme
        ' and insured, then two Nothing values fixed by this layer.
        Dim _DentalOdrDal As New DentalOrderingDAL
        Return _DentalOdrDal.GetDentalOrder(PtNo, VisitNo, DoCode, SchemeCode, Insured, Nothing, Nothing)
    End Function

    ''' <summary>
    ''' Gets types
    ''' </summary>
    ''' <returns>DataTable</returns>
    ''' <remarks></remarks>
    Public Function GetDentalTypes() As DataTable
        ' Parameterless lookup whose DataTable is returned unchanged.
        Dim _DentalOdrDal As New DentalOrderingDAL
        Return _DentalOdrDal.GetDentalTypes()
    End Function

    ''' <summary>
    ''' Gets categories
    ''' </summary>
    ''' <returns>DataTable</returns>
    ''' <remarks></remarks>
    Public Function GetDentalCategories(Optional ByVal sWord As String = "", Optional ByVal all As String = "N") As DataTable
        ' sWord defaults to "" and all to "N", matching the defaults GetToothName uses for the
        ' same pair.
        Dim _DentalOdrDal As New DentalOrderingDAL
        Return _DentalOdrDal.GetDentalCategories(sWord, all)
    End Function

    ''' <summary>
    ''' GetActiveProcedures
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetActiveProcedures(Optional ByVal sWord As String = "") As DataTable
        ' sWord defaults to an empty string when omitted.
        Dim _DentalOdrDal As New DentalOrderingDAL
        Return _DentalOdrDal.GetActiveProcedures(sWord)
    End Function

    ''' <summary>
    ''' Inserts new dental category with procedures
    ''' </summary>
    ''' <param name="_dentDto"></param>
    ''' <param name="_dentDtoList"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function InsertDentalCategoryList(ByVal _dentDto As DentalCategoryDto, ByVal _dentDtoList As List(Of DentalCategoryItem), Optional ByVal mode As String = "") As Boolean
        ' The category DTO and its item list travel together in one call, so whether both are
        ' stored as one unit is up to the data layer; mode defaults to "".
        Dim _DentalOdrDal As New DentalOrderingDAL
        Return _DentalOdrDal.InsertDentalCategoryList(_dentDto, _dentDtoList, mode)
    End Function

    ''' <summary>
    ''' LoadCatProceduresByDesc
    ''' </summary>
    ''' <param name="CatDesc"></param>
    ''' <param name="CatCode"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function LoadCatProceduresByDesc(ByVal CatDesc As String, Optional ByVal CatCode As String = "") As DataTable
        ' Only CatDesc is required; an omitted CatCode is sent as an empty string.
        Dim _DentalOdrDal As New DentalOrderingDAL
        Return _DentalOdrDal.LoadCatProceduresByDesc(CatDesc, CatCode)
    End Function

    ''' <summary>
    ''' LoadCatProcedures
    ''' </summary>
    ''' <param name="CatCode"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function LoadCatProcedures(ByVal CatCode As String) As DataTable
        ' Takes the category code alone, where LoadCatProceduresByDesc takes the description
        ' first.
        Dim _DentalOdrDal As New DentalOrderingDAL
        Return _DentalOdrDal.LoadCatProcedures(CatCode)
    End Function


    ''' <summary>
    ''' GetDentalOpVisits
    ''' </summary>
    ''' <param name="PatientNo"></param>
    ''' <param name="DoctorCode"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetDentalOpVisits(ByVal PatientNo As String, Optional ByVal DoctorCode As String = "") As DataTable
        ' DoctorCode defaults to "", so GetDentalOpVisits(ptNo) sends (ptNo, "").
        Dim _DentalOdrDal As New DentalOrderingDAL
        Return _DentalOdrDal.GetDentalOpVisits(PatientNo, DoctorCode)
    End Function

    Public Function GetMultipleToothCoordinates(ByVal teethno As String) As DataTable
        ' teethno is a single String that is neither split nor checked here before forwarding.
        Dim _DentalOdrDal As New DentalOrderingDAL
        Return _DentalOdrDal.GetMultipleToothCoordinates(teethno)
    End Function
    ''' <summary>
    ''' GetRefHosp
    ''' </summary>
    ''' <param name="rhcode"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetRefHosp(Optional ByVal rhcode As String = "") As DataTable
        ' rhcode defaults to an empty string when omitted.
        Dim _DentalOdrDal As New DentalOrderingDAL
        Return _DentalOdrDal.GetRefHosp(rhcode)
    End Function

    ''' <summary>
    ''' Function for Save Diagnosis
    ''' </summary>
    ''' <param name="_DiagnosisDtoList"></param>
    ''' <param name="_opConsultDto"></param>
    ''' <returns> updates true if success</returns>
    ''' <remarks></remarks>
    Public Function SaveDentalDiagnosis(ByVal _DiagnosisDtoList As List(Of DiagnosisDto), ByVal _opConsultDto As OpConsultDto, Optional ByVal _datafrom As String = "") As Boolean
        ' The diagnosis list, consultation DTO and _datafrom (default "") are forwarded in that
        ' order.
        Dim _DentalOdrDal As New DentalOrderingDAL
        Return _DentalOdrDal.SaveDentalDiagnosis(_DiagnosisDtoList, _opConsultDto, _datafrom)
    End Function

    ''' <summary>
    ''' Loads Diagnosis based on PatientNo and doctor Code
    ''' </summary>
    ''' <param name="PatientNo"></param>
    ''' <param name="DoCode"></param>
    ''' <param name="OPNkey"></param>
    ''' <returns>DataTable</returns>
    ''' <remarks></remarks>
    Public Function LoadDiagnosis(ByVal PatientNo As String, ByVal DoCode As String, Optional ByVal OPNkey As Integer = 0) As DataTable
        ' Calls LoadDentalDiagnosis, not a data-layer LoadDiagnosis, so a search for this method's
        ' own name will not find its target; OPNkey defaults to 0.
        Dim _DentalOdrDal As New DentalOrderingDAL
        Return _DentalOdrDal.LoadDentalDiagnosis(PatientNo, DoCode, OPNkey)
    End Function

End Class
