' Passes patient assessment, admission, room, surgery, investigation, insurance and diagnosis
' requests straight to PAssessmentDAL and returns its DataTable, DTO or scalar result unchanged.
' Each method builds a fresh PAssessmentDAL for that one call, so the class keeps no state between
' calls and callers may use the methods in any order. Optional filter and code arguments default
' to empty strings and are handed on exactly as given, so their meaning is decided by the data
' layer. NumberToWords is the only method with logic of its own. It spells a decimal amount in
' words using Thousand, Lakh and Crore groups, and reads currency names from
' PharmacyStoreBLL.GetCurrency.
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.SqlDataLayer

Public Class PAssessmentBLL
    ''' <summary>
    ''' No checks are made here. The DTO goes to PAssessmentDAL.Save as given, and the DTO that call
    ''' yields is what the caller gets back.
    ''' </summary>
    Public Function Save(ByVal _AssessmentDto As PAssessmentDto) As PAssessmentDto
        Dim _AssessmentDal As New PAssessmentDAL
        Return _AssessmentDal.Save(_AssessmentDto)
    End Function
    ''' <summary>
    ''' The Criteria object is forwarded untouched, so which assessment is found depends only on how
    ''' PAssessmentDAL reads it.
    ''' </summary>
    Public Function GetPatientAssessment(ByVal _Criteria As Criteria) As PAssessmentDto
        Dim _AssessmentDal As New PAssessmentDAL
        Return _AssessmentDal.GetPatientAssessment(_Criteria)
    End Function
    Public Function GetInsurenceSchemes(Optional _filter As String = "", Optional _FilterCondition As String = "") As DataTable
        Dim _Get As New PAssessmentDAL
        ' Assigning to the function name sets the return value just as Return does. Both filter
        ' strings default to empty when omitted.
        GetInsurenceSchemes = _Get.GetInsurenceSchemes(_filter, _FilterCondition)
    End Function
    Public Function GetPatientAssessmentView(Optional ByVal _sFilter As String = "") As DataTable
        Dim _AssessmentDal As New PAssessmentDAL
        Return _AssessmentDal.GetPatientAssessmentView(_sFilter)
    End Function
    ''' <summary>
    ''' Mode defaults to "Y" when the caller leaves it out. It is forwarded with the filter
    ''' conditions exactly as received.
    ''' </summary>
    Public Function GetPendingAssessment(Optional ByVal sFilterConditions As String = "", Optional ByVal Mode As String = "Y") As DataTable
        Dim _AssessmentDal As New PAssessmentDAL
        Return _AssessmentDal.GetPendingAssessment(sFilterConditions, Mode)
    End Function

    Public Function GetRoomType(Optional ByVal sFilterConditions As String = "", Optional ByVal _filter As String = "", Optional ByVal PtcCode As String = "") As DataTable
        Dim _AssessmentDal As New PAssessmentDAL
        Return _AssessmentDal.GetRoomType(sFilterConditions, _filter, PtcCode)
    End Function

    Public Function GetAdmissionReason(Optional ByVal sFilterConditions As String = "", Optional ByVal _filter As String = "") As DataTable
        Dim _AssessmentDal As New PAssessmentDAL
        Return _AssessmentDal.GetAdmissionReason(sFilterConditions, _filter)
    End Function

    Public Function GetCompanyName(Optional ByVal sFilterConditions As String = "") As DataTable
        Dim _AssessmentDal As New PAssessmentDAL
        Return _AssessmentDal.GetCompanyName(sFilterConditions)
    End Function

    Public Function GetSurgery(Optional ByVal sFilterConditions As String = "", Optional ByVal sRoomCatCode As String = "") As DataTable
        Dim _AssessmentDal As New PAssessmentDAL
        Return _AssessmentDal.GetSurgery(sFilterConditions, sRoomCatCode)
    End Function
    Public Function GetAnesthesiaTYpe(Optional ByVal sFilterConditions As String = "", Optional ByVal sSurgeryCodeFilter As String = "", Optional ByVal sRoomCatCode As String = "", Optional ByVal ScCode As String = "") As DataTable
        Dim _AssessmentDal As New PAssessmentDAL
        ' The DAL method takes a fifth argument that this wrapper always fills with an empty
        ' string, so callers of this class cannot set it.
        Return _AssessmentDal.GetAnesthesiaTYpe(sFilterConditions, sSurgeryCodeFilter, sRoomCatCode, ScCode, "")
    End Function
    Public Function GetRoomDet(Optional ByVal sFilterConditions As String = "", Optional ByVal sRoomCategory As String = "", Optional ByVal sSchemeCode As String = "",
                               Optional ByVal MH_CODE As String = "") As DataTable
        Dim _AssessmentDal As New PAssessmentDAL
        Return _AssessmentDal.GetRoomDet(sFilterConditions, sRoomCategory, sSchemeCode, MH_CODE)
    End Function

    Public Function GetBillsForAssessment(Optional ByVal sPeriodFilter As String = "", Optional ByVal sSurgeriesCodeFilter As String = "", Optional ByVal sAdmissionCodeFilter As String = "", Optional ByVal sRoomCateCode As String = "", Optional ByVal sDiagCode As String = "") As DataTable
        Dim _AssessmentDal As New PAssessmentDAL
        Return _AssessmentDal.GetBillsForAssessment(sPeriodFilter, sSurgeriesCodeFilter, sAdmissionCodeFilter, sRoomCateCode, sDiagCode)
    End Function

    Public Function GetSurgeryAmt(Optional ByVal sRoomSurCode As String = "", Optional ByVal sRoomCatCode As String = "", Optional ByVal SchemeCode As String = "", Optional Mh_Code As String = "") As DataTable
        Dim _AssessmentDal As New PAssessmentDAL
        Return _AssessmentDal.GetSurgeryAmt(sRoomSurCode, sRoomCatCode, SchemeCode, Mh_Code)
    End Function

    ''' <summary>
    ''' Unlike the list lookups around it, this returns a single Double amount for one room category
    ''' and surgery code pair.
    ''' </summary>
    Public Function GetRoomAmount(ByVal sRoomCatCode As String, ByVal sSurCode As String) As Double
        Dim _AssessmentDal As New PAssessmentDAL
        Return _AssessmentDal.GetRoomAmount(sRoomCatCode, sSurCode)
    End Function

    Public Function GetInvestigationAmt(ByVal sInvestigationCode As String, ByVal sRoomCode As String) As Double
        Dim _AssessmentDal As New PAssessmentDAL
        Return _AssessmentDal.GetInvestigationAmt(sInvestigationCode, sRoomCode)
    End Function

    Public Function GetPatientIPNo(ByVal _patno As String, ByVal MH_CODE As String) As String
        Dim _AssessmentDal As New PAssessmentDAL
        Return _AssessmentDal.GetPatientIPNo(_patno, MH_CODE)
    End Function

    Public Function GetPatientType(Optional ByVal ptcode As String = "") As String
        Dim _AssessmentDal As New PAssessmentDAL
        Return _AssessmentDal.GetPatientType(ptcode)
    End Function

    Public Function GetBillHistoryUrl(Optional ByVal HoCode As String = "") As String
        Dim _AssessmentDal As New PAssessmentDAL
        Return _AssessmentDal.GetBillHistoryUrl(HoCode)
    End Function

    ''' <summary>
    ''' Returns a plain String rather than a table, so callers get a single value for the patient
    ''' number.
    ''' </summary>
    Public Function GetpatietGuardian(ByVal PTNO As String) As String
        Dim _AssessmentDal As New PAssessmentDAL
        Return _AssessmentDal.GetpatietGuardian(PTNO)
    End Function

    Public Function GetAdmnReqDetails(ByVal AssNo As String) As DataTable
        Dim _AssessmentDal As New PAssessmentDAL
        Return _AssessmentDal.GetAdmnReqDetails(AssNo)
    End Function

    Public Function GetInsurenceDetails(ByVal Pt_No As String, ByVal mhCode As String, Optional _FIlter As String = "") As DataTable
        Dim _AssessmentDal As New PAssessmentDAL
        Return _AssessmentDal.GetInsurenceDetails(Pt_No, mhCode, _FIlter)
    End Function
    Public Function GetInvestigation(Optional ByVal sFilterConditions As String = "", Optional ByVal sRoomCode As String = "", Optional ByVal Sc_Code As String = "",
                                     Optional ByVal MH_Code As String = "") As DataTable
        Dim _AssessmentDal As New PAssessmentDAL
        Return _AssessmentDal.GetInvestigation(sFilterConditions, sRoomCode, Sc_Code, MH_Code)
    End Function
    Public Function GetPreAssDetaisl(ByVal _ptno As String, Optional ByVal _assCode As String = "") As DataTable
        Dim _AssessmentDal As New PAssessmentDAL
        Return _AssessmentDal.GetPreAssDetaisl(_ptno, _assCode)
    End Function

    Public Function GetInsurence(Optional ByVal _filter As String = "") As DataTable
        Dim _AssessmentDal As New PAssessmentDAL
        Return _AssessmentDal.GetInsurence(_filter)
    End Function


    Public Function GetAllSurgery(Optional ByVal _filter As String = "", Optional ByVal MH_Code As String = "") As DataTable
        Dim _AssessmentDal As New PAssessmentDAL
        Return _AssessmentDal.GetAllSurgery(_filter, MH_Code)
    End Function
    Public Function GetPatientPreHistory(Pt_No As String, Optional ByVal MH_CODE As String = "") As DataTable
        Dim _AssessmentDal As New PAssessmentDAL
        Return _AssessmentDal.GetPatientPreHistory(Pt_No, MH_CODE)

    End Function

    ''' <summary>
    ''' Returns a Long, unlike the Double amount lookups, for the given IP number counted up to the
    ''' given date.
    ''' </summary>
    Public Function GetApproxAmountUptoDate(ByVal ip_no As String, ByVal _date As Date, Optional ByVal MH_CODE As String = "") As Long
        Dim _AssessmentDal As New PAssessmentDAL
        Return _AssessmentDal.GetApproxAmountUptoDate(ip_no, _date, MH_CODE)
    End Function
    Public Function GetFinalAssessmentOfInPatients(Optional ByVal Pt_No As String = "", Optional ByVal MH_CODE As String = "", Optional ByVal _Filter As String = "") As DataTable
        Dim _AssessmentDal As New PAssessmentDAL
        Return _AssessmentDal.GetFinalAssessmentOfInPatients(Pt_No, MH_CODE, _Filter)
    End Function

    Public Function GetAllSurgerysDT(Optional ByVal _filter As String = "") As DataTable
        Dim _Get As New PAssessmentDAL
        GetAllSurgerysDT = _Get.GetAllSurgerysDT(_filter)
    End Function

    Public Function GetCreditLimitIncreaseList(Optional ByVal _FilterCondition As String = "", Optional ByVal MH_CODE As String = "") As DataTable
        Dim _Get As New PAssessmentDAL
        GetCreditLimitIncreaseList = _Get.GetCreditLimitIncreaseList(_FilterCondition, MH_CODE)
    End Function

    Public Function GetDIagnosis(Optional ByVal sFilterConditions As String = "", Optional ByVal _filter As String = "") As DataTable
        Dim _Get As New PAssessmentDAL
        GetDIagnosis = _Get.GetDIagnosis(sFilterConditions, _filter)
    End Function
    Public Function GetSurgerySearch(Optional ByVal sFilterConditions As String = "") As DataTable
        Dim _Get As New PAssessmentDAL
        GetSurgerySearch = _Get.GetSurgerySearch(sFilterConditions)
    End Function
    Public Function GetDeclaration(ByVal _AssCode As String) As DataTable
        Dim _Get As New PAssessmentDAL
        Return _Get.GetDeclaration(_AssCode)
    End Function
    ''' <summary>
    ''' The Boolean from PAssessmentDAL.CancelAssessment is the only sign of success. The remark and
    ''' hospital code go through unchanged.
    ''' </summary>
    Public Function CancelAssessment(ByVal AssessNo As String, ByVal Remark As String, MhCode As String) As Boolean
        Dim _Dal As New PAssessmentDAL
        Return _Dal.CancelAssessment(AssessNo, Remark, MhCode)
    End Function

    Public Function getAnesthSchemeRate(SurCode As String, RcCode As String, AnCode As String, ScCode As String) As DataTable
        Dim _Dal As New PAssessmentDAL
        Return _Dal.getAnesthSchemeRate(SurCode, RcCode, AnCode, ScCode)
    End Function
    Public Function LoadPatientype(Optional sfilter As String = "") As DataTable
        Dim _dal As New PAssessmentDAL()
        LoadPatientype = _dal.LoadPatientype(sfilter)
    End Function
    Public Function LoadRoomCat(Optional sfilter As String = "") As DataTable
        Dim _dal As New PAssessmentDAL()
        LoadRoomCat = _dal.LoadRoomCat(sfilter)
    End Function
    Public Function LoadHospital(Optional sfilter As String = "") As DataTable
        Dim _dal As New PAssessmentDAL()
        LoadHospital = _dal.LoadHospital(sfilter)
    End Function

    ''' <summary>
    ''' The mapping DTO is passed in one call, and the Boolean result is the data layer's own.
    ''' </summary>
    Public Function InsertMapping(ByVal PAssessmentmappingDTO As MappingDTO) As Boolean
        Dim _dal As New PAssessmentDAL
        Return _dal.InsertMapping(PAssessmentmappingDTO)
    End Function
    Public Function LoadPatMapping(Optional patcode As String = "", Optional mhcode As String = "") As DataTable
        Dim _dal As New PAssessmentDAL()
        LoadPatMapping = _dal.LoadPatMapping(patcode, mhcode)
    End Function

    ''' <summary>
    ''' The whole list goes to the data layer in a single call, so how a partial failure is handled
    ''' rests with PAssessmentDAL.SaveRecalculateWithAllRooms.
    ''' </summary>
    Public Function SaveRecalculateWithAllRooms(ByVal ListDto As List(Of AssessmentRecalculateReferenceDto)) As Boolean
        Dim _Dal As New PAssessmentDAL
        Return _Dal.SaveRecalculateWithAllRooms(ListDto)
    End Function
    ''' <summary>
    ''' To Get the SavedRate DetaiL According To The RoomCatogaryWise
    ''' </summary>
    ''' <returns>Datatable</returns>
    Public Function GetSavedAllRomCategoryWiseRateDetails(PanCode As Long) As DataTable
        Dim _Dal As New PAssessmentDAL
        Return _Dal.GetSavedAllRomCategoryWiseRateDetails(PanCode)
    End Function
    ''' <summary>
    ''' Builds the words group by group into a StringBuilder, then adds the hundredths through a
    ''' recursive call. For example, 1234.57 gives "One Thousand Two Hundred  and Thirty Four ",
    ''' then the currency name, then " and Fifty Seven ", the coin name and " Only".
    ''' </summary>
    Public Function NumberToWords(ByVal Num As Decimal) As String
        Dim dtrCurrency As New DataTable
        Dim _dalpharStore As New PharmacyStoreBLL
        Dim sDollars(2) As String, siValues(4) As Integer, iLevel As Integer, iOnes As Integer, hundreds As Integer, tens As Integer
        Dim Paisa As Integer, dval As Decimal, Dollars As Integer, centtext As String = ""
        Dim strNumber As String
        Dim iCtr As Integer
        Dim sb As New System.Text.StringBuilder()

        ' These are suffixes for groups 1 to 3, picked as sDollars(iCtr - 1), so group 0, the last
        ' three digits, never gets one.
        sDollars(0) = "Thousand "
        sDollars(1) = "Lakh "
        sDollars(2) = "Crore "
        ' Ones serves both for the hundreds word and for the last digit. Index 0 is empty, so a
        ' zero digit adds nothing.
        Dim Ones() As String = {"", "One ", "Two ", "Three ", "Four ", "Five ", "Six ", "Seven ", "Eight ", "Nine "}
        Dim Tens2() As String = {"Ten ", "Eleven ", "Twelve ", "Thirteen ", "Fourteen ", "Fifteen ", "Sixteen ", "Seventeen ", "Eighteen ", "Nineteen "}
        Dim Tens1() As String = {"Twenty ", "Thirty ", "Forty ", "Fifty ", "Sixty ", "Seventy ", "Eighty ", "Ninety "}

        ' FormatNumber rounds to two decimals, and its string is converted back to Decimal, so
        ' 1234.567 becomes 1234.57.
        Num = FormatNumber(Num, 2, TriState.False, TriState.UseDefault, TriState.False)
        ' The conversion to Integer throws an OverflowException once the whole part is beyond
        ' Integer.MaxValue, so amounts are capped near 2.1 billion.
        Dollars = CType(Math.Floor(Num), Integer)
        Paisa = Dollars
        ' This holds the fractional part as whole hundredths: 1234.57 gives 57.
        dval = (Num - Dollars) * 100
        iLevel = 0
        ' A zero amount returns "Zero"; a zero whole part with a fraction starts with "Zero ".
        If Dollars = 0 AndAlso dval = 0 Then Return "Zero"
        If Dollars = 0 Then sb.Append("Zero ")
        ' Splits the whole part into Indian groups: the last three digits, then thousands, lakhs
        ' and crores. For 12345678 this first gives 678, 12345 thousands, 123 lakhs and 1 crore,
        ' before the corrections below.
        siValues(0) = CType(Math.Floor(CType(Paisa Mod 1000, Decimal)), Integer)
        siValues(1) = CType(Math.Floor(Paisa / 1000), Integer)
        siValues(2) = CType(Math.Floor(Paisa / 100000), Integer)
        ' Removes the lakh digits from the thousands count: 12345 - 100 * 123 leaves 45.
        siValues(1) = CType(Math.Floor(CType(siValues(1) - (100 * siValues(2)), Decimal)), Integer)
        siValues(3) = CType(Math.Floor(Paisa / 10000000), Integer)
        ' Removes crores from lakhs: 123 - 100 * 1 leaves 23, so the amount reads 1 Crore 23 Lakh
        ' 45 Thousand 678.
        siValues(2) = CType(Math.Floor(CType(siValues(2) - (100 * siValues(3)), Decimal)), Integer)

        ' Finds the highest non-zero group. When the whole part is zero none exists, and iLevel
        ' stays 0.
        For iCtr = 3 To 0 Step -1
            If siValues(iCtr) <> 0 Then
                iLevel = iCtr
                Exit For
            End If
        Next

        ' Walks the groups from highest to lowest. A zero group is skipped along with its suffix,
        ' so 1000000 reads only "Ten Lakh ".
        For iCtr = iLevel To 0 Step -1
            If siValues(iCtr) <> 0 Then
                ' For a group value of 678, tens gets the last digit 8, iOnes the middle digit 7
                ' (67 - 10 * 6) and hundreds gets 6.
                tens = CType(Math.Floor(CType((siValues(iCtr) Mod 10), Decimal)), Integer)
                iOnes = CType(Math.Floor(siValues(iCtr) / 10), Integer)
                hundreds = CType(Math.Floor(siValues(iCtr) / 100), Integer)
                iOnes = iOnes - 10 * hundreds

                ' Only a group of 100 or more gets a hundreds word, which is Ones indexed by its
                ' first digit.
                If hundreds > 0 Then sb.Append(Ones(hundreds) & "Hundred ")

                If tens > 0 Or iOnes > 0 Then
                    ' " and " follows only a hundreds word, so 678 reads "Six Hundred  and Seventy
                    ' Eight " while 78 reads "Seventy Eight ".
                    If hundreds > 0 Then sb.Append(" and ")

                    ' iOnes is the middle digit. At 0 the last digit stands alone, at 1 the teen
                    ' word is used, and from 2 to 9 it indexes Tens1.
                    If iOnes = 0 Then
                        sb.Append(Ones(tens))
                    ElseIf iOnes = 1 Then
                        ' Tens2 is indexed by the last digit, so 10 gives "Ten " and 15 gives
                        ' "Fifteen ".
                        sb.Append(Tens2(tens))
                    Else
                        ' Tens1 starts at Twenty, hence the offset of 2: 47 gives Tens1(2) "Forty
                        ' " plus Ones(7) "Seven ".
                        sb.Append(Tens1(iOnes - 2) & Ones(tens))
                    End If

                End If

                ' Group 1 takes Thousand, group 2 Lakh and group 3 Crore.
                If iCtr <> 0 Then sb.Append(sDollars(iCtr - 1))
            End If
        Next
        centtext = ""

        ' The hundredths are spelled by a recursive call. Given a whole number such as 57, the
        ' inner call has no fraction and returns only the words, "Fifty Seven ".
        If dval > 0 Then centtext = NumberToWords(dval)
        strNumber = ""

        ' The currency table is fetched on every call, the recursive one included, though its row
        ' is read only when there is a fractional part.
        dtrCurrency = _dalpharStore.GetCurrency


        ' With a fraction, row 0 of the currency table must exist. For 12.50 the result is "Twelve
        ' ", then CURRANCY, then " and Fifty ", then COINNOTATION and " Only". Without a fraction
        ' only the words are returned, with no currency name and no "Only".
        If centtext.Trim.Length > 0 Then NumberToWords = sb.ToString & dtrCurrency.Rows(0).Item("CURRANCY") & " and " & centtext & dtrCurrency.Rows(0).Item("COINNOTATION") & " Only" Else NumberToWords = sb.ToString
    End Function

    Public Function GetOPDiagnosis(ByVal PtNo As String, ByVal DoCode As String) As DataTable
        Dim _dal As New PAssessmentDAL
        Return _dal.GetOPDiagnosis(PtNo, DoCode)
    End Function

    Public Function GetIPDiagnosis(ByVal IpNo As String, ByVal DoCode As String) As DataTable
        Dim _dal As New PAssessmentDAL
        Return _dal.GetIPDiagnosis(IpNo, DoCode)
    End Function

    Public Function GetThatreAmount(ByVal SrCode As String, ByVal RcCode As String, ScCode As String) As Double

        Dim _Get As New PAssessmentDAL
        Return _Get.GetThatreAmount(SrCode, RcCode, ScCode)
    End Function

    Public Function GetPrevAssHistory(Optional ptno As String = "", Optional ByVal sPeriodFilter As String = "", Optional ByVal sAdmissionCodeFilter As String = "", Optional ByVal roomcatcode As String = "", Optional hocode As String = "") As DataTable
        Dim _dal As New PAssessmentDAL
        Return _dal.GetPrevAssHistory(ptno, sPeriodFilter, sAdmissionCodeFilter, roomcatcode, hocode)
    End Function

    Public Function GetRemarkPram(ByVal HoCode As String) As String
        Dim _dal As New PAssessmentDAL
        Return _dal.GetRemarkPram(HoCode)
    End Function

    Public Function GetApproxCalculationDataView(PtNo As String, IpNo As String, Optional Slno As String = "") As DataTable
        Return New PAssessmentDAL().GetApproxCalculationDataView(PtNo, IpNo, Slno)
    End Function

    ''' <summary>
    ''' GET DETAILS WHILE CLICKING APPROX CALCULATION LIST
    ''' </summary>
    Public Function GetApproxCalculationDetailDataView(Slno As String) As DataTable
        Return New PAssessmentDAL().GetApproxCalculationDetailDataView(Slno)
    End Function

    Public Function GetApproximateCalculationDetailDataView(ByVal Slno As String) As DataTable
        Return New PAssessmentDAL().GetApproximateCalculationDetailDataView(Slno)
    End Function
    Public Function GetIpDetails(ByVal IpNop As String) As DataTable
        Return New PAssessmentDAL().GetIpDetails(IpNop)
    End Function
    ''' <summary>
    ''' To Get the Default Room Category For Doctor Entry
    ''' </summary>
    ''' <returns>Datatable</returns>
    Public Function GetDefaultRoomCategoryForDoctorEntry(MhCode As String) As DataTable
        Return New PAssessmentDAL().GetDefaultRoomCategoryForDoctorEntry(MhCode)
    End Function
    Public Function GetPatientCompanyDetails(PtNo As String) As DataTable
        Return New PAssessmentDAL().GetPatientCompanyDetails(PtNo)
    End Function
    Public Function GetCurrentRoomCat(PtNo As String) As DataTable
        Return New PAssessmentDAL().GetCurrentRoomCat(PtNo)
    End Function

    ''' <summary>
    ''' The visit date is passed along with the patient and hospital codes, and a DataTable comes
    ''' back, unlike GetPatientIPNo, which returns a String.
    ''' </summary>
    Public Function GetPatientVisitNo(ByVal _patno As String, ByVal MH_CODE As String, visitdate As DateTime) As DataTable
        Dim _AssessmentDal As New PAssessmentDAL
        Return _AssessmentDal.GetPatientVisitNo(_patno, MH_CODE, visitdate)
    End Function

End Class
