' Routes every operating-theatre request from its caller to one matching TheaterDAL call and hands
' the result back. The result is usually a DataTable, Boolean or String, or an Object where no
' return type is declared. Logic of its own sits in a few places. GetTheaterVecantDetails turns a
' numeric clash code into a message, and BlockUnblockTable and RescheduleAppointment run the
' private CheckOverlappingExists before saving. CheckDuplicateResourcesAvailability combines five
' calls to CheckResourcesAvailability, and GetMedicineAcceptanceorDeliveryMaster picks one of two
' loads by a Char. These checks share one convention: a Boolean means go ahead or fail, and a
' String is a message for the user, so callers must test the type they get back.
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.SqlDataLayer
Imports System.Web

''' <summary>
''' Business layer for the operating-theatre module. Each method creates its own TheaterDAL and
''' keeps no state between calls. Only the clash and availability checks add logic; the other
''' methods pass their arguments to the data layer unchanged.
''' </summary>
Public Class TheaterBLL

    ''' <summary>
    ''' _Filter and the other filter strings in this class are passed to the data layer as given.
    ''' Any quoting of values inside them has to be done by the caller.
    ''' </summary>
    Function GetSurgeryPendingRequesition(Optional ByVal _Filter As String = "") As DataTable
        ' The filter text, including the empty default, is forwarded without change. What an empty
        ' filter selects is decided by TheaterDAL.GetSurgeryPendingRequesition, not here.
        Dim _TheaterDAL As New TheaterDAL
        ' Assigning to the function name sets the value that End Function returns. The many
        ' methods below written this way behave the same as those that use Return.
        GetSurgeryPendingRequesition = _TheaterDAL.GetSurgeryPendingRequesition(_Filter)
    End Function

    ''' <summary>
    ''' The whole list goes to the data layer in one call. No test for Nothing or for an empty list
    ''' is made here, so those inputs reach TheaterDAL as they are, and the Boolean it returns comes
    ''' back unchanged.
    ''' </summary>
    Function SavePendingSurgeryRequestStatus(ByVal DTOList As List(Of PendingSurreqDTO)) As Boolean
        Dim _TheaterDAL As New TheaterDAL
        SavePendingSurgeryRequestStatus = _TheaterDAL.SavePendingSurgeryRequestStatus(DTOList)
    End Function

    ''' <summary>
    ''' Takes the same kind of raw filter text as GetSurgeryPendingRequesition but calls the data
    ''' layer's report read instead.
    ''' </summary>
    Function GetSurgeryPendingReportData(Optional ByVal _Filter As String = "") As DataTable
        Dim _TheaterDAL As New TheaterDAL
        GetSurgeryPendingReportData = _TheaterDAL.GetSurgeryPendingReportData(_Filter)
    End Function
    ''' <summary>
    ''' Both the filter text and the hospital code are required here, unlike most getters in this
    ''' class, which default their filter to an empty string. The filter comes first and the
    ''' hospital code second.
    ''' </summary>
    Function Getoutlets(ByVal _filter As String, MHCode As String) As DataTable
        Dim objTheaterDAl As New TheaterDAL
        Getoutlets = objTheaterDAl.Getoutlets(_filter, MHCode)
    End Function

    ''' <summary>
    ''' Takes no arguments, so the rows returned depend only on the data layer and the database
    ''' behind it.
    ''' </summary>
    Function GetHospitals() As DataTable
        Dim objTheaterDAl As New TheaterDAL
        GetHospitals = objTheaterDAl.GetHospitals()
    End Function


    ''' <summary>
    ''' Searchval defaults to an empty string and is forwarded unchanged. The Return form here gives
    ''' the same result as assigning to the function name.
    ''' </summary>
    Function GetStores(Optional ByVal Searchval As String = "") As DataTable
        Dim _TheaterDAL As New TheaterDAL()
        Return _TheaterDAL.GetStores(Searchval)
    End Function

    ''' <summary>
    ''' No clash check runs here. GetTheaterVecantDetails is a separate call, so a caller that wants
    ''' the slot checked must call it before this save. The list handed back is whatever
    ''' TheaterDAL.SaveTheaterBooking returns, passed on unchanged. BasicDTo has the same
    ''' PendingSurreqDTO type that SavePendingSurgeryRequestStatus takes in a list.
    ''' </summary>
    Function SaveTheaterBooking(ListTheaterDTO As List(Of TheaterBookDTO), BasicDTo As PendingSurreqDTO) As List(Of TheaterBookDTO)
        Dim _TheaterDAL As New TheaterDAL
        SaveTheaterBooking = _TheaterDAL.SaveTheaterBooking(ListTheaterDTO, BasicDTo)
    End Function

    ''' <summary>
    ''' Data.DataTable names the same System.Data.DataTable type that the other methods declare as
    ''' DataTable. SrSlno is the only key passed.
    ''' </summary>
    Function GetBookingDetails(ByVal SrSlno As String) As Data.DataTable
        Dim _TheaterDAL As New TheaterDAL
        GetBookingDetails = _TheaterDAL.GetBookingDetails(SrSlno)
    End Function

    ''' <summary>
    ''' _filter defaults to an empty string and reaches the data layer unchanged, following the same
    ''' raw-text rule as the other filters.
    ''' </summary>
    Function GetTheatreDetails(Optional ByVal _filter As String = "") As DataTable
        Dim _TheaterDAL As New TheaterDAL
        GetTheatreDetails = _TheaterDAL.GetTheatreDetails(_filter)
    End Function

    ''' <summary>
    ''' Takes no arguments and returns the data layer's table directly.
    ''' </summary>
    Function GetExistingMedicalStores() As DataTable
        Dim _TheaterDAL As New TheaterDAL()
        Return _TheaterDAL.GetExistingMedicalStores()
    End Function

    ''' <summary>
    ''' RetrieveParameters is keyed by outlet, while RetrieveApprovalBookingAlertParameters below is
    ''' keyed by hospital code, so the two reads take different identifiers.
    ''' </summary>
    Function RetrieveParameters(outlet As String) As DataTable
        Dim objtheaterDal As New TheaterDAL
        Return objtheaterDal.RetrieveParameters(outlet)
    End Function
    Function RetrieveApprovalBookingAlertParameters(MHCODE As String) As DataTable
        Dim objtheaterDal As New TheaterDAL
        Return objtheaterDal.RetrieveApprovalBookingAlertParameters(MHCODE)
    End Function

    ''' <summary>
    ''' Returns the data layer's Boolean as given. The DTO is not checked in this layer, and MHCode
    ''' is sent alongside it as a separate argument.
    ''' </summary>
    Function SaveParameter(_ParameterDto As THParameterDto, MHCode As String) As Boolean
        Dim _Theater As New TheaterDAL
        Return _Theater.SaveParameter(_ParameterDto, MHCode)
    End Function
    ''' <summary>
    ''' An omitted frmDt or toDt arrives as Date.MinValue, not as a null date, because Nothing for a
    ''' Date value type is its default.
    ''' </summary>
    Function GetBookingList(Optional ByVal frmDt As Date = Nothing, Optional ByVal toDt As Date = Nothing, _
                            Optional ByVal _Filter As String = "", Optional ByVal MHCode As String = "") As Data.DataTable
        ' GetTheaterVecantDetails does not go through this wrapper. It creates its own TheaterDAL
        ' and calls GetBookingList there with a patient filter and the session hospital code.
        Dim objTheaterDAl As New TheaterDAL
        GetBookingList = objTheaterDAl.GetBookingList(frmDt, toDt, _Filter, MHCode)
    End Function

    ''' <summary>
    ''' The Integer comes straight from the data layer. An omitted MhCode is sent as an empty
    ''' string, and what that selects is left to TheaterDAL.
    ''' </summary>
    Function GetTHBackdaysParameter(Optional ByVal MhCode As String = "") As Integer
        Dim objTheaterDAl As New TheaterDAL
        GetTHBackdaysParameter = objTheaterDAl.GetTHBackdaysParameter(MhCode)
    End Function


    ''' <summary>
    ''' Both the filter and the theatre code default to empty strings and are forwarded in that
    ''' order, filter first.
    ''' </summary>
    Function GetTheatreTableDetails(Optional ByVal _filter As String = "", Optional ByVal thCode As String = "") As DataTable
        Dim objTheaterDAl As New TheaterDAL
        GetTheatreTableDetails = objTheaterDAl.GetTheatreTableDetails(_filter, thCode)
    End Function

    ''' <summary>
    ''' Maps the numeric clash code from the data layer to a warning the user can read. The function
    ''' declares no return type, so it returns Object. Every clash path returns a String, and no
    ''' clash returns Integer 0, so callers have to check which type they got.
    ''' </summary>
    Function GetTheaterVecantDetails(ByVal Table As String, ByVal startDate As Date, ByVal EndDate As Date, Optional ByVal tbSlno As String = "", Optional PtNo As String = "")
        ' Table, startDate, EndDate, tbSlno and PtNo are passed on in the order declared. tbSlno
        ' and PtNo default to empty strings, and PtNo is also used again in Case 5 to build the
        ' booking filter.
        Dim _theaterDal As New TheaterDAL
        ' tempRes has no declared type, so it is an Object. The Select Case below compares it with
        ' integer literals under late binding, so a numeric result of any numeric type, or numeric
        ' text, can match a case.
        Dim tempRes
        tempRes = _theaterDal.GetTheaterVecantDetails(Table, startDate, EndDate, tbSlno, PtNo)
        ' _Filter is filled only in the patient-clash branch, Case 5, and is unused by every other
        ' branch.
        Dim _Filter As String
        Select Case tempRes
            ' Codes 1 to 5 are the only ones mapped. As the messages show, codes 2 and 3 tell a
            ' start time and an end time inside a blocked period apart, and code 4 covers the
            ' whole window being blocked.
            Case 1
                ' This message shows the requested window, startDate to EndDate, not the times of
                ' the booking it clashes with. The format is a 12-hour clock with AM/PM.
                Return "Another Surgery Scheduled From " + New ClassDbFunctions().GetDateString(startDate, "dd/MM/yyyy hh:mm tt") + " to " + New ClassDbFunctions().GetDateString(EndDate, "dd/MM/yyyy hh:mm tt") + ", Please change the time."
            ' Cases 2 to 4 return fixed text with no times in it, so the caller gets no detail of
            ' which block the requested window runs into.
            Case 2
                Return "Starting Time is Overlapping with Block Time, Please change the time."
            Case 3
                Return "Ending Time is Overlapping with Block Time, Please change the time."
            Case 4
                Return "Table is Blocked for the Time Period, Please change the time."
            ' Code 5 is the only branch that reads more data before building its message. It looks
            ' up the patient's booking in the requested window so that the message can name it.
            Case 5
                ' Single quotes in PtNo are doubled because the value is placed inside a quoted
                ' SQL literal in the filter text. The fragment ends in AND because it is handed to
                ' GetBookingList as a prefix to further conditions.
                _Filter = "THEATBOOK.PT_NO='" & Replace(PtNo, "'", "''") & "' AND "
                ' Reads the hospital code from the ASP.NET session. Outside a web request
                ' HttpContext.Current is Nothing, so this line throws there instead of returning a
                ' message.
                Dim DtData As DataTable = New TheaterDAL().GetBookingList(startDate, EndDate, _Filter, CType(HttpContext.Current.Session("HoCode"), String))
                ' theatname receives the Surgery column and SrName the TheatreName column. That
                ' matches the message order, which puts the surgery name first and the theatre
                ' second.
                Dim theatname As String = ""
                Dim SrName As String = ""
                Dim TimeDt As New Object
                Dim TimeDtTo As New Object
                ' If no booking row is found, the names stay empty and the two times stay as bare
                ' Objects. The message is built either way.
                If Not IsNothing(DtData) Then
                    ' The Rows.Count test guards the Rows(0) reads below, which would throw on an
                    ' empty table.
                    If DtData.Rows.Count > 0 Then
                        ' Only the first matching row is reported. A DBNull surgery or theatre
                        ' name becomes an empty string in the message.
                        theatname = If(Not IsDBNull(DtData.Rows(0).Item("Surgery")), DtData.Rows(0).Item("Surgery"), "")
                        SrName = If(Not IsDBNull(DtData.Rows(0).Item("TheatreName")), DtData.Rows(0).Item("TheatreName"), "")
                        TimeDt = DtData.Rows(0).Item("ScheduledTime")
                        TimeDtTo = DtData.Rows(0).Item("ScheduledEndTime")
                    End If
                End If
                ' Unlike Case 1, this message shows the times of the existing booking read from
                ' the row, not the requested startDate and EndDate.
                Return "Patient has Scheduled " + theatname + " in the " + SrName + "  From " + New ClassDbFunctions().GetDateString(TimeDt, "dd/MM/yyyy hh:mm tt") + " to " + New ClassDbFunctions().GetDateString(TimeDtTo, "dd/MM/yyyy hh:mm tt") + ", Please change the time."
        End Select
        ' Any code outside 1 to 5 reaches here and returns Integer 0, not a String.
        Return 0
    End Function

    ''' <summary>
    ''' ipNo is the only key passed, and the bed and room table comes back as the data layer builds
    ''' it.
    ''' </summary>
    Function GetBedAndRoomDetails(ByVal ipNo As String) As Data.DataTable
        Dim _TheaterDAL As New TheaterDAL
        GetBedAndRoomDetails = _TheaterDAL.GetBedAndRoomDetails(ipNo)
    End Function

    ''' <summary>
    ''' Looks up one pending-list entry by UniqSrSlno and returns the data layer's table unchanged.
    ''' </summary>
    Function GetSurgeryDetailsFromPendingList(ByVal UniqSrSlno As String) As Data.DataTable
        Dim _TheaterDAL As New TheaterDAL
        GetSurgeryDetailsFromPendingList = _TheaterDAL.GetSurgeryDetailsFromPendingList(UniqSrSlno)
    End Function

    ''' <summary>
    ''' DocType and HoCode are required. SelDocCode and SearchVal default to empty strings and go to
    ''' the data layer in the same order, so positional callers must keep that order.
    ''' </summary>
    Function GetDoctorsListByType(ByVal DocType As String, ByVal HoCode As String, Optional ByVal SelDocCode As String = "", Optional ByVal SearchVal As String = "") As DataTable
        Dim _theaterDAL As New TheaterDAL
        GetDoctorsListByType = _theaterDAL.GetDoctorsListByType(DocType, HoCode, SelDocCode, SearchVal)
    End Function

    ''' <summary>
    ''' Both arguments are optional, with SearchVal first and SelNurseID second. A caller passing
    ''' only a selected nurse has to name the argument or pass an empty search value first.
    ''' </summary>
    Function GetNursesForTheatre(Optional ByVal SearchVal As String = "", Optional ByVal SelNurseID As String = "") As DataTable
        Dim objTheaterDAl As New TheaterDAL
        GetNursesForTheatre = objTheaterDAl.GetNursesForTheatre(SearchVal, SelNurseID)
    End Function

    ''' <summary>
    ''' No return type is declared, so the data-layer result is returned as Object. The same holds
    ''' for the other Save methods here that have no As clause.
    ''' </summary>
    Function SaveResourcesAssignments(ByVal ResourseAssignList As List(Of ResourcesAssignmentDto))
        Dim _theaterDal As New TheaterDAL
        SaveResourcesAssignments = _theaterDal.SaveResourcesAssignments(ResourseAssignList)
    End Function

    ''' <summary>
    ''' Returns the data layer's String. The three keys go on in the order tbSlno, doCode, resType.
    ''' </summary>
    Function GetDoctorApprovedStatus(ByVal tbSlno As String, ByVal doCode As String, ByVal resType As String) As String
        Dim _theaterDal As New TheaterDAL
        GetDoctorApprovedStatus = _theaterDal.GetDoctorApprovedStatus(tbSlno, doCode, resType)
    End Function

    ''' <summary>
    ''' MH_Code comes first and the optional filter second, the reverse of the filter-first order in
    ''' Getoutlets.
    ''' </summary>
    Function GetDoctors(ByVal MH_Code As String, Optional ByVal _Filter As String = "") As DataTable
        Dim _theaterDal As New TheaterDAL
        GetDoctors = _theaterDal.GetDoctors(MH_Code, _Filter)
    End Function

    ''' <summary>
    ''' TheatBookingID defaults to an empty string. What rows an empty key returns is left to the
    ''' data layer.
    ''' </summary>
    Function GetResourceAssignmentsByTb_Slno(Optional ByVal TheatBookingID As String = "") As DataTable
        Dim _TheaterDAL As New TheaterDAL
        GetResourceAssignmentsByTb_Slno = _TheaterDAL.GetResourceAssignmentsByTb_Slno(TheatBookingID)
    End Function

    ''' <summary>
    ''' Follows the same argument shape as GetDoctorsListByType: a type and a hospital code, then an
    ''' optional selected code and search text.
    ''' </summary>
    Function GetEquipmentsByType(ByVal EquipType As String, ByVal HoCode As String, Optional ByVal SelEquipmentCode As String = "", Optional ByVal SearchVal As String = "") As DataTable
        Dim _theaterDAL As New TheaterDAL
        GetEquipmentsByType = _theaterDAL.GetEquipmentsByType(EquipType, HoCode, SelEquipmentCode, SearchVal)
    End Function

    ''' <summary>
    ''' Takes the same ResourcesAssignmentDto list type as SaveResourcesAssignments but calls the
    ''' data layer's equipment save. With no return type declared, the result comes back as Object.
    ''' </summary>
    Function SaveEquipmentsAssignments(ByVal EquipmentAssignList As List(Of ResourcesAssignmentDto))
        Dim _theaterDal As New TheaterDAL
        SaveEquipmentsAssignments = _theaterDal.SaveEquipmentsAssignments(EquipmentAssignList)
    End Function

    ''' <summary>
    ''' The Boolean comes straight from TheaterDAL.SavePreOperativeCheckList for the whole list in
    ''' one call.
    ''' </summary>
    Function SavePreOperativeCheckList(ByVal listPreOPCheckList As List(Of PreOperativeCheckListDTO)) As Boolean
        Dim _theaterDal As New TheaterDAL()
        SavePreOperativeCheckList = _theaterDal.SavePreOperativeCheckList(listPreOPCheckList)
    End Function

    ''' <summary>
    ''' ModuleCode, BookSlno and CheckListType select the checklist rows. The optional filter is raw
    ''' text like the other filters in this class.
    ''' </summary>
    Function GetCheckList(ByVal ModuleCode As String, ByVal BookSlno As String, ByVal CheckListType As String, Optional ByVal _Filter As String = "") As DataTable
        Dim _theaterDal As New TheaterDAL()
        GetCheckList = _theaterDal.GetCheckList(ModuleCode, BookSlno, CheckListType, _Filter)
    End Function

    ''' <summary>
    ''' Takes the module and checklist type but no booking number, unlike GetCheckList above.
    ''' </summary>
    Function GetCheckListGroup(ByVal ModuleCode As String, ByVal CheckListType As String, Optional ByVal _Filter As String = "") As DataTable
        Dim _theaterDal As New TheaterDAL()
        GetCheckListGroup = _theaterDal.GetCheckListGroup(ModuleCode, CheckListType, _Filter)
    End Function

    ''' <summary>
    ''' HoCode comes before the optional booking number here. GetResourceAssignmentsByTb_Slno takes
    ''' only the booking key.
    ''' </summary>
    Function GetEquipmentAssignmentsByTb_Slno(ByVal HoCode As String, Optional ByVal TheatBookingSlNo As String = "") As DataTable
        Dim _TheaterDAL As New TheaterDAL
        GetEquipmentAssignmentsByTb_Slno = _TheaterDAL.GetEquipmentAssignmentsByTb_Slno(HoCode, TheatBookingSlNo)
    End Function

    ''' <summary>
    ''' Same argument order as GetDoctors: hospital code first, optional filter second.
    ''' </summary>
    Function GetNurses(ByVal MH_Code As String, Optional ByVal _Filter As String = "") As DataTable
        Dim _theaterDal As New TheaterDAL
        GetNurses = _theaterDal.GetNurses(MH_Code, _Filter)
    End Function

    ''' <summary>
    ''' Returns the data layer's DefaultOutlet table directly for the given hospital code.
    ''' </summary>
    Function DefaultOutlet(mhcode As String) As DataTable
        Dim THDal As New TheaterDAL

        Return THDal.DefaultOutlet(mhcode)
    End Function
    ''' <summary>
    ''' Calls TheaterDAL.GetSurgReqParmList, whose casing differs from this wrapper's name, so a
    ''' search for one spelling will not find the other.
    ''' </summary>
    Function GetsurgreqparmList(mhcode As String) As DataTable
        Dim THDal As New TheaterDAL
        Return THDal.GetSurgReqParmList(mhcode)
    End Function


    ''' <summary>
    ''' This and the counter and pharmacy lookups below take an optional MHCode that defaults to an
    ''' empty string and is forwarded unchanged.
    ''' </summary>
    Function GetOutletWiseDetails(Optional ByVal MHCode As String = "") As DataTable
        Dim _theaterDal As New TheaterDAL
        GetOutletWiseDetails = _theaterDal.GetOutletWiseDetails(MHCode)
    End Function

    ''' <summary>
    ''' Same optional hospital-code argument as GetOutletWiseDetails.
    ''' </summary>
    Function GetPharmacies(Optional ByVal MHCode As String = "") As DataTable
        Dim _theaterDal As New TheaterDAL
        GetPharmacies = _theaterDal.GetPharmacies(MHCode)
    End Function

    ''' <summary>
    ''' Forwards MHCode to the data layer's bill-counter read.
    ''' </summary>
    Function GetBillCounters(Optional ByVal MHCode As String = "") As DataTable
        Dim _theaterDal As New TheaterDAL
        GetBillCounters = _theaterDal.GetBillCounters(MHCode)
    End Function
    ''' <summary>
    ''' Forwards MHCode to TheaterDAL.GetPHCounters unchanged.
    ''' </summary>
    Function GetPHCounters(Optional ByVal MHCode As String = "") As DataTable
        Dim _theaterDal As New TheaterDAL
        GetPHCounters = _theaterDal.GetPHCounters(MHCode)
    End Function
    ''' <summary>
    ''' Forwards MHCode to TheaterDAL.GetBLCounters unchanged.
    ''' </summary>
    Function GetBLCounters(Optional ByVal MHCode As String = "") As DataTable
        Dim _theaterDal As New TheaterDAL
        GetBLCounters = _theaterDal.GetBLCounters(MHCode)
    End Function


    ''' <summary>
    ''' Takes no arguments and returns the data layer's wound-level table.
    ''' </summary>
    Function GetWoundLevels() As DataTable
        Dim _theaterDal As New TheaterDAL
        GetWoundLevels = _theaterDal.GetWoundLevels()
    End Function

    Function SaveSurgeryRequest(ByVal SurgeryRequestList As List(Of SurgeryRequestDto))
        Dim objtheaterDAL As New TheaterDAL
        SaveSurgeryRequest = objtheaterDAL.SaveSurgeryRequest(SurgeryRequestList)
    End Function

    ''' <summary>
    ''' _IpNo is required. Ptno, vscSlno, dpcode and srcSlno are optional, default to empty strings,
    ''' and go on in that order.
    ''' </summary>
    Function GetMasterData(_IpNo As String, Optional ByVal Ptno As String = "", Optional ByVal vscSlno As String = "", Optional dpcode As String = "", Optional srcSlno As String = "") As DataTable
        Dim objtheaterDAL As New TheaterDAL
        GetMasterData = objtheaterDAL.GetMasterData(_IpNo, Ptno, vscSlno, dpcode, srcSlno)
    End Function

    ''' <summary>
    ''' Deletes by ReqNo and returns the data layer's Boolean. No other check is made here.
    ''' </summary>
    Function DeleteSurgeryRequest(ByVal ReqNo As String) As Boolean
        Dim objTheaterDal As New TheaterDAL
        DeleteSurgeryRequest = objTheaterDal.DeleteSurgeryRequest(ReqNo)
    End Function

    ''' <summary>
    ''' tbslno and Mh_Code are required. ptno, DoCode and sSurgeryEntry default to empty strings and
    ''' are forwarded in that order.
    ''' </summary>
    Function GetBookingDetailsWithTbslno(ByVal tbslno As String, ByVal Mh_Code As String, Optional ByVal ptno As String = "", Optional ByVal DoCode As String = "", Optional ByVal sSurgeryEntry As String = "") As DataTable
        Dim _TheaterDal As New TheaterDAL
        GetBookingDetailsWithTbslno = _TheaterDal.GetBookingDetailsWithTbslno(tbslno, Mh_Code, ptno, DoCode, sSurgeryEntry)
    End Function

    ''' <summary>
    ''' The IP amount and fee lookups take IpNo and RoomCat. The OP ones further down take a visit
    ''' key instead.
    ''' </summary>
    Function GetIPBasedoperationAmountDetails(ByVal _SurgCode As String, ByVal IpNo As String, ByVal Mh_code As String, ByVal RoomCat As String, Optional ByVal ScCode As String = "", Optional ByVal PkCode As String = "") As DataTable
        Dim _TheaterDAL As New TheaterDAL
        GetIPBasedoperationAmountDetails = _TheaterDAL.GetIPBasedoperationAmountDetails(_SurgCode, IpNo, Mh_code, RoomCat, ScCode, PkCode)
    End Function

    ''' <summary>
    ''' TheatBookingID is optional, as in GetResourceAssignmentsByTb_Slno, but this calls the data
    ''' layer's surgery-request variant.
    ''' </summary>
    Function GetResourceAssignFromSurgeryRequestByTb_Slno(Optional ByVal TheatBookingID As String = "") As DataTable
        Dim _TheaterDAL As New TheaterDAL
        GetResourceAssignFromSurgeryRequestByTb_Slno = _TheaterDAL.GetResourceAssignFromSurgeryRequestByTb_Slno(TheatBookingID)
    End Function

    ''' <summary>
    ''' SearchVal first and SelStaffID second, the same order as GetNursesForTheatre.
    ''' </summary>
    Function GetOtherStaffs(Optional ByVal SearchVal As String = "", Optional ByVal SelStaffID As String = "") As DataTable
        Dim _TheaterDAL As New TheaterDAL
        GetOtherStaffs = _TheaterDAL.GetOtherStaffs(SearchVal, SelStaffID)
    End Function

    ''' <summary>
    ''' The string flags default to "N". Only callers that pass different values change how the data
    ''' layer saves the entry.
    ''' </summary>
    Function SaveSurgeryEntry(ByVal SurgeryEntryList As SurgeryEntryDTO, Optional ByVal FromConsBillEdit As String = "N", Optional opcslno As String = "", Optional CurMachine As String = "", Optional RateEntryCompleted As String = "N")
        ' The five values reach TheaterDAL.SaveSurgeryEntry in the order declared. opcslno and
        ' CurMachine default to empty strings.
        Dim objTheaterDAL As New TheaterDAL
        SaveSurgeryEntry = objTheaterDAL.SaveSurgeryEntry(SurgeryEntryList, FromConsBillEdit, opcslno, CurMachine, RateEntryCompleted)
    End Function

    ''' <summary>
    ''' insured defaults to "N" and the other five optional values to empty strings. All six go to
    ''' the data layer unchanged and in order.
    ''' </summary>
    Function GetOtherProcedures(Optional ByVal SearchVal As String = "", Optional ByVal SelProcID As String = "", Optional ByVal rcCode As String = "", Optional ByVal scCode As String = "", Optional ByVal insured As String = "N", Optional ByVal insno As String = "") As DataTable
        Dim _TheaterDAL As New TheaterDAL
        GetOtherProcedures = _TheaterDAL.GetOtherProcedures(SearchVal, SelProcID, rcCode, scCode, insured, insno)
    End Function

    ''' <summary>
    ''' An omitted VisitDate arrives as Date.MinValue.
    ''' </summary>
    Function GetVisitKey(_PatNo As String, Optional ByVal VisitDate As Date = Nothing) As DataTable
        Dim _THDAl As New TheaterDAL
        Return _THDAl.GetVisitKey(_PatNo, VisitDate)
    End Function
    ''' <summary>
    ''' Takes a visit number in place of the date that GetVisitKey uses.
    ''' </summary>
    Function GetVisiTTaxReq(_PatNo As String, visitno As String) As DataTable
        Dim _THDAl As New TheaterDAL
        Return _THDAl.GetVisiTTaxReq(_PatNo, visitno)
    End Function
    ''' <summary>
    ''' VisitDate here also becomes Date.MinValue when omitted. ptNo is optional and comes before
    ''' it.
    ''' </summary>
    Function GetUniqueVisitKey(_VisitNo As String, DoCode As String, Optional ptNo As String = "", Optional ByVal VisitDate As Date = Nothing) As DataTable
        Dim _THDAl As New TheaterDAL
        Return _THDAl.GetUniqueVisitKey(_VisitNo, DoCode, ptNo, VisitDate)
    End Function

    ''' <summary>
    ''' Takes the same arguments as GetIPBasedoperationAmountDetails but calls the data layer's
    ''' GetIPBasedThaterAmountDetails.
    ''' </summary>
    Function GetIPBasedThaterAmountDetails(ByVal SurgCode As String, ByVal IpNo As String, ByVal Mh_code As String, ByVal RoomCat As String, Optional ByVal SC_code As String = "", Optional ByVal PkCode As String = "") As DataTable
        Dim _theaterDal As New TheaterDAL
        GetIPBasedThaterAmountDetails = _theaterDal.GetIPBasedThaterAmountDetails(SurgCode, IpNo, Mh_code, RoomCat, SC_code, PkCode)
    End Function

    ''' <summary>
    ''' Ten arguments go to the data layer in a fixed order. Direct defaults to "N" and the other
    ''' optional keys to empty strings.
    ''' </summary>
    Function GetIPSurgenFeeDetails(ByVal TbSlno As String, ByVal RC_Code As String, ByVal SurgCode As String, ByVal IpNo As String, ByVal Mh_code As String, Optional ByVal surgeryCode As String = "", Optional ByVal ScCode As String = "", Optional ByVal InsSlno As String = "", Optional ByVal Direct As String = "N", Optional ByVal pkCode As String = "") As DataTable
        Dim _theaterDal As New TheaterDAL
        GetIPSurgenFeeDetails = _theaterDal.GetIPSurgenFeeDetails(TbSlno, RC_Code, SurgCode, IpNo, Mh_code, surgeryCode, ScCode, InsSlno, Direct, pkCode)
    End Function

    ''' <summary>
    ''' Tb_Slno and Mh_code are both required and are forwarded unchanged.
    ''' </summary>
    Function GetAnesthesiaType(ByVal Tb_Slno As String, ByVal Mh_code As String) As DataTable
        Dim _theaterDal As New TheaterDAL
        GetAnesthesiaType = _theaterDal.GetAnesthesiaType(Tb_Slno, Mh_code)
    End Function


    ''' <summary>
    ''' Takes the caller's table _dtAntheDoc and an operationFee String in place of the TbSlno that
    ''' GetAnesthetiologistIPFeeDetails takes. Direct defaults to "N" and is the last argument.
    ''' </summary>
    Function GetAnesthetiologistIPFeeDetailsEdit(ByVal _dtAntheDoc As DataTable, ByVal SurgCode As String, ByVal IpNo As String, ByVal Mh_code As String, ByVal AnCode As String, ByVal RcCode As String, ByVal operationFee As String, Optional ByVal Sc_Code As String = "", Optional ByVal InSlno As String = "", Optional ByVal pkCode As String = "", Optional ByVal Direct As String = "N") As DataTable
        Dim _theaterDal As New TheaterDAL
        GetAnesthetiologistIPFeeDetailsEdit = _theaterDal.GetAnesthetiologistIPFeeDetailsEdit(_dtAntheDoc, SurgCode, IpNo, Mh_code, AnCode, RcCode, operationFee, Sc_Code, InSlno, pkCode, Direct)
    End Function
    ''' <summary>
    ''' Direct comes last and defaults to "N". ScCode, insSlno and pkCode default to empty strings.
    ''' </summary>
    Function GetAnesthetiologistIPFeeDetails(ByVal TbSlno As String, ByVal SurgCode As String, ByVal IpNo As String, ByVal Mh_code As String, ByVal AnCode As String, ByVal RcCode As String, Optional ByVal ScCode As String = "", Optional ByVal insSlno As String = "", Optional ByVal pkCode As String = "", Optional ByVal Direct As String = "N") As DataTable
        Dim _theaterDal As New TheaterDAL
        GetAnesthetiologistIPFeeDetails = _theaterDal.GetAnesthetiologistIPFeeDetails(TbSlno, SurgCode, IpNo, Mh_code, AnCode, RcCode, ScCode, insSlno, pkCode, Direct)
    End Function


    ''' <summary>
    ''' The OP amount lookups take MH_CODE and an optional visit key instead of an IP number and
    ''' room category.
    ''' </summary>
    Function GetOPBasedOperationAmountDetails(ByVal SurgCode As String, ByVal MH_CODE As String, Optional ByVal Sc_Code As String = "", Optional ByVal PkCode As String = "", Optional ByVal Visitkey As String = "") As DataTable
        Dim _theaterDal As New TheaterDAL
        GetOPBasedOperationAmountDetails = _theaterDal.GetOPBasedOperationAmountDetails(SurgCode, MH_CODE, Sc_Code, PkCode, Visitkey)
    End Function


    ''' <summary>
    ''' Same arguments as GetOPBasedOperationAmountDetails, forwarded to the data layer's OP
    ''' theatre-amount read.
    ''' </summary>
    Function GetOPBasedThaterAmountDetails(ByVal SurgCode As String, ByVal MH_CODE As String, Optional ByVal Sc_Code As String = "", Optional ByVal PkCode As String = "", Optional VistKey As String = "") As DataTable
        Dim _theaterDal As New TheaterDAL
        GetOPBasedThaterAmountDetails = _theaterDal.GetOPBasedThaterAmountDetails(SurgCode, MH_CODE, Sc_Code, PkCode, VistKey)

    End Function

    ''' <summary>
    ''' Direct defaults to "N" as in the IP version, but the argument order differs from it, so
    ''' positional callers must not reuse the IP order.
    ''' </summary>
    Function GetOPSurgenFeeDetails(ByVal tbSlNo As String, ByVal SurgCode As String, ByVal MH_CODE As String, Optional ByVal inslno As String = "", Optional ByVal scCode As String = "", Optional ByVal Direct As String = "N", Optional PkCode As String = "", Optional VisitKey As String = "") As DataTable
        Dim _theaterDal As New TheaterDAL
        GetOPSurgenFeeDetails = _theaterDal.GetOPSurgenFeeDetails(tbSlNo, SurgCode, MH_CODE, inslno, scCode, Direct, PkCode, VisitKey)
    End Function


    ''' <summary>
    ''' Like the IP Edit call, this takes the caller's table in place of tbSlno. operationfee is the
    ''' last optional argument here, after Direct.
    ''' </summary>
    Function GetAnesthetiologistOPFeeDetailsEdit(ByVal _dtAnesth As DataTable, ByVal SurgCode As String, ByVal MH_CODE As String, ByVal AnCode As String, Optional ByVal Sc_Code As String = "", Optional ByVal InSlno As String = "", Optional PkCode As String = "", Optional VisitKey As String = "", Optional ByVal Direct As String = "N", Optional ByVal operationfee As String = "") As DataTable
        Dim _theaterDal As New TheaterDAL
        GetAnesthetiologistOPFeeDetailsEdit = _theaterDal.GetAnesthetiologistOPFeeDetailsEdit(_dtAnesth, SurgCode, MH_CODE, AnCode, Sc_Code, InSlno, PkCode, VisitKey, Direct, operationfee)
    End Function

    ''' <summary>
    ''' ScCode, insSlno, PkCode and VisitKey default to empty strings, and Direct defaults to "N".
    ''' </summary>
    Function GetAnesthetiologistOPFeeDetails(ByVal tbSlno As String, ByVal SurgCode As String, ByVal MH_CODE As String, ByVal AnCode As String, Optional ByVal ScCode As String = "", Optional ByVal insSlno As String = "", Optional PkCode As String = "", Optional VisitKey As String = "", Optional ByVal Direct As String = "N") As DataTable
        Dim _theaterDal As New TheaterDAL
        GetAnesthetiologistOPFeeDetails = _theaterDal.GetAnesthetiologistOPFeeDetails(tbSlno, SurgCode, MH_CODE, AnCode, ScCode, insSlno, PkCode, VisitKey, Direct)
    End Function

    ''' <summary>
    ''' All three keys are required and go in the order INS_SLNO, MHCode, IpNo.
    ''' </summary>
    Function GetInsuranceDetails(ByVal INS_SLNO As String, ByVal MHCode As String, ByVal IpNo As String) As DataTable
        Dim _theaterDal As New TheaterDAL
        GetInsuranceDetails = _theaterDal.GetInsuranceDetails(INS_SLNO, MHCode, IpNo)
    End Function

    ''' <summary>
    ''' sc_code is the only key passed.
    ''' </summary>
    Function GetSchemeDetails(ByVal sc_code As String) As DataTable
        Dim _theaterDal As New TheaterDAL
        GetSchemeDetails = _theaterDal.GetSchemeDetails(sc_code)
    End Function

    ''' <summary>
    ''' GetBlockDetails further down takes the same three arguments of date, outlet and hospital
    ''' code.
    ''' </summary>
    Function GetAppointmentDetails(ByVal dCurDate As Date, ByVal sOuCode As String, ByVal sMhCode As String) As Data.DataTable
        Dim objTheatreDAL As New TheaterDAL
        GetAppointmentDetails = objTheatreDAL.GetAppointmentDetails(dCurDate, sOuCode, sMhCode)
    End Function

    'Block Unlock Table'
    Function BlockUnblockTable(ByVal TheatBlockunblockDto As TheatreBlockDTO)
        ' The one data-layer instance serves whichever save call below runs.
        Dim _ObjTheaterDAL As New TheaterDAL()

        ' Only mode "N" runs the overlap check before saving. Every other mode goes straight to
        ' the data layer without it.
        If TheatBlockunblockDto.Mode = "N" Then
            Dim Chk = CheckOverlappingExists(TheatBlockunblockDto)
            ' CheckOverlappingExists returns a Boolean only when no overlap was found. Any other
            ' result is the message String, which is passed back to the caller in place of the
            ' save result.
            If TypeOf Chk Is Boolean Then
                Return _ObjTheaterDAL.BlockUnblockTheatreTable(TheatBlockunblockDto)
            Else
                Return Chk
            End If
        Else
            Return _ObjTheaterDAL.BlockUnblockTheatreTable(TheatBlockunblockDto)
        End If
    End Function

    ''' <summary>
    ''' Returns True when the data layer reports no overlap code. For codes 1 to 4 it returns a
    ''' String message. Callers tell the two apart with TypeOf ... Is Boolean.
    ''' </summary>
    Private Function CheckOverlappingExists(ByVal TheatBlockunblockDto As TheatreBlockDTO)
        ' The empty initial value is always replaced by the data-layer result on the next
        ' statement.
        Dim _Res As String = ""

        ' _Res is a String but is matched against integer cases, so the comparison converts the
        ' text to a number under late binding.
        _Res = New TheaterDAL().CheckTheatreTimeDuplication(TheatBlockunblockDto)
        ' Text that cannot be read as a number fails the conversion and throws here, instead of
        ' falling through to True.
        Select Case _Res
            Case 1
                Return "Appointment already exists for the time slot"
            Case 2
                Return "Appointment exists for the time slot "
            Case 3
                Return "Block exists for the time slot"
            Case 4
                Return "Overlapped block exists for the time slot"
        End Select
        ' Any result other than 1 to 4 counts as no overlap.
        Return True
    End Function

    ''' <summary>
    ''' Reads one block by Blkslno and returns the table unchanged.
    ''' </summary>
    Function GetBlockedTable(ByVal Blkslno As String) As DataTable
        Dim _ObjTheaterDAL As New TheaterDAL()
        Return _ObjTheaterDAL.GetBlockedTable(Blkslno)
    End Function
    ''' <summary>
    ''' Same argument shape as GetAppointmentDetails, calling the data layer's block read instead.
    ''' </summary>
    Function GetBlockDetails(ByVal dCurDate As Date, ByVal sOuCode As String, ByVal sMhCode As String) As Data.DataTable
        Dim objTheatreDAL As New TheaterDAL
        Return objTheatreDAL.GetBlockDetails(dCurDate, sOuCode, sMhCode)
    End Function
    ''' <summary>
    ''' Returns the data layer's Integer as given.
    ''' </summary>
    Function GetBlockEditBackDays(ByVal sMhCode As String) As Integer
        Dim objTheatreDAL As New TheaterDAL
        Return objTheatreDAL.GetBlockEditBackDays(sMhCode)
    End Function
    ''' <summary>
    ''' No return type is declared, so the result reaches the caller as Object.
    ''' </summary>
    Function GetOPInsurenceAndSchemeDetails(ByVal VisitKey As String)
        Dim objTheaterDAL As New TheaterDAL
        Return objTheaterDAL.GetOPInsurenceAndSchemeDetails(VisitKey)
    End Function


    ''' <summary>
    ''' The Edit fee calls take the caller's table, here Surgen, plus operationfee as a String. The
    ''' optional keys default to empty strings.
    ''' </summary>
    Function GetIPSurgenFeeDetailsEdit(ByVal Surgen As DataTable, ByVal SurgCode As String, ByVal IpNo As String, ByVal Mh_code As String, ByVal RoomCat As String, ByVal operationfee As String, Optional ByVal ScCode As String = "", Optional ByVal insSlno As String = "", Optional ByVal pkCode As String = "") As DataTable
        Dim _theaterDal As New TheaterDAL
        GetIPSurgenFeeDetailsEdit = _theaterDal.GetIPSurgenFeeDetailsEdit(Surgen, SurgCode, IpNo, Mh_code, RoomCat, operationfee, ScCode, insSlno, pkCode)
    End Function
    ''' <summary>
    ''' OP Edit variant: SurdDt is the caller's table, and operationfee comes last.
    ''' </summary>
    Function GetOPSurgenFeeDetailsEdit(ByVal SurdDt As DataTable, ByVal SurgCode As String, ByVal MH_CODE As String, Optional ByVal inslno As String = "", Optional ByVal scCode As String = "", Optional PkCode As String = "", Optional Visitkey As String = "", Optional ByVal operationfee As String = "") As DataTable
        Dim _theaterDal As New TheaterDAL
        GetOPSurgenFeeDetailsEdit = _theaterDal.GetOPSurgenFeeDetailsEdit(SurdDt, SurgCode, MH_CODE, inslno, scCode, PkCode, Visitkey, operationfee)
    End Function

    ''' <summary>
    ''' Saves one TheatreArrivalDto and returns the data layer's Boolean.
    ''' </summary>
    Function SaveTimePathEntry(ByVal TheatreArrivalList As TheatreArrivalDto) As Boolean
        Dim objTheaterDAL As New TheaterDAL
        Return objTheaterDAL.SaveTimePathEntry(TheatreArrivalList)
    End Function

    ''' <summary>
    ''' Reads one booking's time path filtered by TimePathStatus. LoadTimePath below reads it with
    ''' no status.
    ''' </summary>
    Function TimePathByStatus(ByVal TheatBookSlno As String, ByVal TimePathStatus As String) As DataTable
        Dim objTheaterDAL As New TheaterDAL
        TimePathByStatus = objTheaterDAL.TimePathByStatus(TheatBookSlno, TimePathStatus)
    End Function

    ''' <summary>
    ''' TheatBookSlno is the only key, and the table comes back unchanged.
    ''' </summary>
    Function LoadTimePath(ByVal TheatBookSlno As String) As DataTable
        Dim objTheaterDAL As New TheaterDAL
        Return objTheaterDAL.LoadTimePath(TheatBookSlno)

    End Function

    ''' <summary>
    ''' The IP copay lookup puts RcCode first. The OP one below takes the other four keys in the
    ''' same order.
    ''' </summary>
    Function GetIPDoctorsCopayDetails(ByVal RcCode As String, ByVal SurgCode As String, ByVal MH_CODE As String, ByVal ScCode As String, ByVal InsSlno As String) As DataTable
        Dim _ThearerDAl As New TheaterDAL
        GetIPDoctorsCopayDetails = _ThearerDAl.GetIPDoctorsCopayDetails(RcCode, SurgCode, MH_CODE, ScCode, InsSlno)
    End Function
    Function GetOPDoctorsCopayDetails(ByVal SurgCode As String, ByVal MH_CODE As String, ByVal ScCode As String, ByVal InsSlno As String) As DataTable
        Dim _ThearerDAl As New TheaterDAL
        GetOPDoctorsCopayDetails = _ThearerDAl.GetOPDoctorsCopayDetails(SurgCode, MH_CODE, ScCode, InsSlno)
    End Function


    '' GET Surgery Entry Main Details ''
    Function GetSurgeoryEntryMastreDetails(ByVal tbSlno As String, ByVal MHCode As String, Optional SrSlno As String = "", Optional CancelStatus As Char = "N")
        Dim _ThearerDAl As New TheaterDAL
        Return _ThearerDAl.GetSurgeoryEntryMain(tbSlno, MHCode, SrSlno, CancelStatus)
    End Function

    '' GET Surgery Entry Detail Details''
    Function GerSurgeryEntryDetail(SrSlno As String)
        Dim _ThearerDAl As New TheaterDAL
        Return _ThearerDAl.GerSurgeryEntryDetail(SrSlno)
    End Function

    ''' <summary>
    ''' The OP procedure details take Visitkey and PtNo. The IP version below adds RoomCatCode and
    ''' takes IpNo where this takes Visitkey.
    ''' </summary>
    Function GetOtherProceduresDetailsOP(ByVal SrCode As String, ByVal HoCode As String, ByVal ScCode As String, ByVal InsSlno As String, ByVal operationfees As String, Optional ByVal PkCode As String = "", Optional ByVal Visitkey As String = "", Optional ByVal PtNo As String = "") As DataTable
        Dim _ThearerDAl As New TheaterDAL
        GetOtherProceduresDetailsOP = _ThearerDAl.GetOtherProceduresDetailsOP(SrCode, HoCode, ScCode, InsSlno, operationfees, PkCode, Visitkey, PtNo)
    End Function
    ''' <summary>
    ''' RoomCatCode comes second here, so the order differs from the OP version from that point on.
    ''' </summary>
    Function GetOtherProceduresDetailsIP(ByVal SrCode As String, ByVal RoomCatCode As String, ByVal HoCode As String, ByVal ScCode As String, ByVal InsSlno As String, ByVal operationfees As String, Optional ByVal PkCode As String = "", Optional ByVal IpNo As String = "", Optional ByVal PtNo As String = "") As DataTable
        Dim _ThearerDAl As New TheaterDAL
        GetOtherProceduresDetailsIP = _ThearerDAl.GetOtherProceduresDetailsIP(SrCode, RoomCatCode, HoCode, ScCode, InsSlno, operationfees, PkCode, IpNo, PtNo)
    End Function

    ''' <summary>
    ''' UserCode and MhCode are both required and forwarded unchanged.
    ''' </summary>
    Function GetgroupCodeForUser(UserCode As String, MhCode As String) As DataTable
        Dim objTheaterDal As New TheaterDAL
        GetgroupCodeForUser = objTheaterDal.GetgroupCodeForUser(UserCode, MhCode)
    End Function
    ''' <summary>
    ''' Keyed by user group and module string, both required.
    ''' </summary>
    Function GetDashboardSettings(UserGrp As String, CModule As String) As DataTable
        Dim objTheaterDal As New TheaterDAL
        Return objTheaterDal.GetDashboardSettings(UserGrp, CModule)
    End Function
    ''' <summary>
    ''' CModule defaults to "TH", so the theatre dashboard is used unless another module code is
    ''' passed.
    ''' </summary>
    Function SaveDashboardRights(LstDashboardDto As List(Of TheatreDasboardRightsDto), Type As String, Optional CModule As String = "TH")
        Dim objTheaterDal As New TheaterDAL
        Return objTheaterDal.SaveDashboardRights(LstDashboardDto, Type, CModule)
    End Function
    ''' <summary>
    ''' ModuleName is the only key passed.
    ''' </summary>
    Function GetDashboardMaster(ModuleName As String) As DataTable
        Dim objTheaterDal As New TheaterDAL
        Return objTheaterDal.GetDashboardMaster(ModuleName)
    End Function

    ''' <summary>
    ''' MhCode is declared As Object, so any value can be passed, and the data layer receives it as
    ''' it is.
    ''' </summary>
    Function GetTheatreBookingAndCancelDashBoardData(MhCode As Object, Type As String) As DataTable
        Dim objTheaterDal As New TheaterDAL
        Return objTheaterDal.GetTheatreBookingAndCancelDashBoardData(MhCode, Type)
    End Function


    Function GetOtherProceduresFromSave(ByVal SrSlno As String) As DataTable
        Dim _TheaterDAL As New TheaterDAL
        GetOtherProceduresFromSave = _TheaterDAL.GetOtherProceduresFromSave(SrSlno)
    End Function
    ''' <summary>
    ''' The dashboard queries here take MHCode and a Type string and return the data layer's table
    ''' unchanged.
    ''' </summary>
    Function GetTOP10Surgeries(MHCode As String, Type As String) As DataTable
        Dim _theaterDal As New TheaterDAL
        GetTOP10Surgeries = _theaterDal.GetTOP10Surgeries(MHCode, Type)
    End Function
    Function GetDiagnosisWiseSurgeryDetails(MHCode As String, Type As String) As DataTable
        Dim _theaterDal As New TheaterDAL
        GetDiagnosisWiseSurgeryDetails = _theaterDal.GetDiagnosisWiseSurgeryDetails(MHCode, Type)
    End Function
    Function GetDoctorWiseSurgeryCompletedDetails(MHCode As String, Type As String) As DataTable
        Dim _theaterDal As New TheaterDAL
        GetDoctorWiseSurgeryCompletedDetails = _theaterDal.GetDoctorWiseSurgeryCompletedDetails(MHCode, Type)
    End Function

    ''' <summary>
    ''' MHCode comes before tbslno here and in GetPostSurgeryAnaestAndSurgens.
    ''' </summary>
    Function GetAnaestAndSurgensForBookingInfo(MHCode As String, tbslno As String) As DataTable
        Dim _theaterDal As New TheaterDAL
        GetAnaestAndSurgensForBookingInfo = _theaterDal.GetAnaestAndSurgensForBookingInfo(MHCode, tbslno)
    End Function

    Function GetPostSurgeryAnaestAndSurgens(MHCode As String, tbslno As String) As DataTable
        Dim _theaterDal As New TheaterDAL
        Return _theaterDal.GetPostSurgeryAnaestAndSurgens(MHCode, tbslno)
    End Function

    ''' <summary>
    ''' These booking-info reads take only tbslno.
    ''' </summary>
    Function GetProcedureDetailsForBookingInfo(tbslno As String) As DataTable
        Dim _theaterDal As New TheaterDAL
        Return _theaterDal.GetProcedureDetailsForBookingInfo(tbslno)
    End Function

    Function GetOtherBookingInfoDetails(tbslno As String) As DataTable
        Dim _theaterDal As New TheaterDAL
        Return _theaterDal.GetOtherBookingInfoDetails(tbslno)
    End Function

    ''' <summary>
    ''' Counter, PtNo and Outlet are all required and are forwarded in that order.
    ''' </summary>
    Function GetUnmarkedProcedureRequistion(Counter As String, PtNo As String, Outlet As String) As DataTable
        Dim _theaterDal As New TheaterDAL
        Return _theaterDal.GetUnmarkedProcedureRequistion(Counter, PtNo, Outlet)
    End Function


    ''' <summary>
    ''' Marks the whole list in one data-layer call and returns its Boolean.
    ''' </summary>
    Function MarkProcedureRequistion(_DtoItemList As List(Of TheatreProcedureRequsitionMarkingDto)) As Boolean
        Dim _theaterDal As New TheaterDAL
        Return _theaterDal.MarkProcedureRequistion(_DtoItemList)
    End Function
    ''' <summary>
    ''' Returns Object. Remark and User go to the data layer alongside BookSlno.
    ''' </summary>
    Function CancelBooking(BookSlno As String, Remark As String, User As String)
        Dim _theaterDal As New TheaterDAL
        Return _theaterDal.CancelBooking(BookSlno, Remark, User)
    End Function

    ''' <summary>
    ''' The overlap check uses the whole DTO, but the data layer is given dFromDate as the start,
    ''' with BkTo, ThCode, TabCode, Remark and UserCode taken from the DTO. Both values must
    ''' describe the same slot for the check to apply to what is saved.
    ''' </summary>
    Function RescheduleAppointment(ByVal BlockUnblockDto As TheatreBlockDTO, ByVal dFromDate As Date, Oldslno As String)
        ' The data-layer instance is created before the check but used only when the check passes.
        Dim _ObjTheaterDAL As New TheaterDAL()
        Dim Chk = CheckOverlappingExists(BlockUnblockDto)
        ' As in BlockUnblockTable, a Boolean means no overlap. Otherwise the message String is
        ' returned and nothing is rescheduled.
        If TypeOf Chk Is Boolean Then
            Return _ObjTheaterDAL.RescheduleAppointment(dFromDate, BlockUnblockDto.BkTo, Oldslno, BlockUnblockDto.ThCode, BlockUnblockDto.TabCode, BlockUnblockDto.Remark, BlockUnblockDto.UserCode)
        Else
            Return Chk
        End If
    End Function

    ''' <summary>
    ''' "A" loads the acceptance master and "D" loads the delivery master. Any other Type leaves the
    ''' function without a Return, so the caller gets Nothing.
    ''' </summary>
    Function GetMedicineAcceptanceorDeliveryMaster(ByVal Type As Char, ByVal ouCode As String) As DataTable
        ' Type is a Char compared with one-character string literals, and exactly one of the two
        ' data-layer reads runs.
        If Type = "A" Then
            Return New TheaterDAL().GetMedicineAcceptanceMaster(ouCode)
        ElseIf Type = "D" Then
            Return New TheaterDAL().GetMedicineDeliveryMaster(ouCode)
        End If
    End Function
    ''' <summary>
    ''' A data-layer object is created inline for this one call and is not kept.
    ''' </summary>
    Function GetMedicineAcceptanceDetails(ByVal BmcSlno As String) As DataTable
        Return New TheaterDAL().GetMedicineAcceptanceDetails(BmcSlno)
    End Function
    ''' <summary>
    ''' Takes a list of keys and the user code. The Boolean is the data layer's.
    ''' </summary>
    Function SaveMedicineAcceptence(ByVal listDrSlno As List(Of String), ByVal usCode As String) As Boolean
        Return New TheaterDAL().SaveMedicineAcceptence(listDrSlno, usCode)
    End Function

    ''' <summary>
    ''' Hands the delivery DTO list over in one call.
    ''' </summary>
    Function SaveMedicineDelivery(ByVal ListDelivery As List(Of TheatreMedcineDeliveryDTO)) As Boolean
        Return New TheaterDAL().SaveMedicineDelivery(ListDelivery)
    End Function

    ''' <summary>
    ''' checkedStat is forwarded as text, along with Ptno.
    ''' </summary>
    Function GetPatientNumberWiseRequistions(Ptno As String, checkedStat As String) As DataTable
        Return New TheaterDAL().GetPatientNumberWiseRequistions(Ptno, checkedStat)
    End Function
    Function GetRequesitionDetails(ByVal DrSlno As String) As DataTable
        Return New TheaterDAL().GetRequesitionDetails(DrSlno)
    End Function

    ''' <summary>
    ''' MhCode and OuCode are both required.
    ''' </summary>
    Function GetPendingProcedureRequisitions(ByVal MhCode As String, ByVal OuCode As String) As DataTable
        Return New TheaterDAL().GetPendingProcedureRequisitions(MhCode, OuCode)
    End Function
    ''' <summary>
    ''' Checks surgeons (SR), anaesthesiologists (AN), equipment (EQ), circulatory nurses (CN) and
    ''' scrub nurses (SN) for the given date. It returns False if any check gives -1 and True if all
    ''' five counts are 0. Otherwise it returns an HTML message with one line per busy resource
    ''' type.
    ''' </summary>
    Function CheckDuplicateResourcesAvailability(ByVal dFromDate As DateTime, ByVal OldTbslno As String, MhCode As String)
        ' The four untyped locals, like Res below, hold Object results, so the comparisons below
        ' run under late binding, where a Nothing count compares as 0.
        Dim Restdoc
        Dim ResNurseCir
        Dim EquipType
        Dim ResNurseScr
        ' From is passed as "APP" so that CheckResourcesAvailability returns the raw count from
        ' the data layer instead of its own message or Boolean.
        Dim Res = CheckResourcesAvailability(dFromDate, OldTbslno, MhCode, "SR", "APP")
        ' All five checks run against the same date and OldTbslno, so the counts refer to the same
        ' booking context.
        Restdoc = CheckResourcesAvailability(dFromDate, OldTbslno, MhCode, "AN", "APP")
        ' Each call reaches the data layer separately, so the five counts are read one after
        ' another.
        EquipType = CheckResourcesAvailability(dFromDate, OldTbslno, MhCode, "EQ", "APP")
        ResNurseCir = CheckResourcesAvailability(dFromDate, OldTbslno, MhCode, "CN", "APP")
        ResNurseScr = CheckResourcesAvailability(dFromDate, OldTbslno, MhCode, "SN", "APP")
        ' _Message collects one line for each resource type with a positive count.
        Dim _Message As String = ""
        ' A -1 from any one of the five checks makes the whole result False, even if the other
        ' checks found conflicts.
        If Res <> -1 And Restdoc <> -1 And EquipType <> -1 And ResNurseCir <> -1 And ResNurseScr <> -1 Then
            ' With counts of 0 for SR, AN, EQ, CN and SN, the method returns the Boolean True and
            ' builds no message.
            If Res = 0 And Restdoc = 0 And EquipType = 0 And ResNurseCir = 0 And ResNurseScr = 0 Then
                Return True
            Else
                ' Only positive counts add a line. A negative count other than -1 adds nothing, so
                ' if every count is zero or negative but not all zero, the result is an empty
                ' string. Example: surgeons 2 and the rest 0 gives "The Surgeons are already
                ' Allocated for another 2 Surgeries on dd/MM/yyyy <br /> Do you want to continue ?
                ' ".
                If Res > 0 Then
                    ' The lines are joined with "<br />", so the text is meant to be shown as
                    ' HTML, not plain text.
                    _Message += "The Surgeons are already Allocated for another " + CType(Res, String) + " " + "Surgeries on " + New ClassDbFunctions().GetDateString(dFromDate, "dd/MM/yyyy") + " <br />"
                End If
                ' Each resource type uses the same template. Only the resource name and its own
                ' count change.
                If Restdoc > 0 Then
                    _Message += "The Anaesthesiologists are already Allocated for another " + CType(Restdoc, String) + " " + "Surgeries on " + New ClassDbFunctions().GetDateString(dFromDate, "dd/MM/yyyy") + " <br />"
                End If
                If EquipType > 0 Then
                    _Message += "The Equipments are already Allocated for another " + CType(EquipType, String) + " " + "Surgeries on " + New ClassDbFunctions().GetDateString(dFromDate, "dd/MM/yyyy") + " <br />"
                End If
                If ResNurseCir > 0 Then
                    _Message += "The Circulatory Nurses are already Allocated for another " + CType(ResNurseCir, String) + " " + "Surgeries on " + New ClassDbFunctions().GetDateString(dFromDate, "dd/MM/yyyy") + " <br />"
                End If
                If ResNurseScr > 0 Then
                    _Message += "The Scrub Nurses are already Allocated for another " + CType(ResNurseScr, String) + " " + "Surgeries on " + New ClassDbFunctions().GetDateString(dFromDate, "dd/MM/yyyy") + " <br />"
                End If
                ' The closing question is added only when at least one resource line was written.
                If (_Message.Trim.Length > 0) Then
                    ' Example: surgeons 1 and scrub nurses 2 give two lines, each ending in <br
                    ' />, followed by this question.
                    _Message = _Message + " Do you want to continue ? "
                End If

                Return _Message

            End If
        Else
            ' Returns False, which callers can tell from True and from a message String only by
            ' value and type.
            Return False
        End If
    End Function

    ''' <summary>
    ''' Checks one resource type. With From set, it returns the data-layer result unchanged for
    ''' callers that combine several types. Without From, Nothing gives False, 0 gives True, and any
    ''' other count gives a message. Example: a count of 3 gives "The Resources are already
    ''' Allocated for another 3 Surgeries on dd/MM/yyyy, Do you want to Continue?".
    ''' </summary>
    Function CheckResourcesAvailability(ByVal dFromDate As DateTime, ByVal OldTbslno As String, MhCode As String, ByVal Type As String, Optional From As String = "")
        ' ResDetails is untyped, so it holds whatever the data layer returns, and the later test
        ' against 0 is late-bound.
        Dim ResDetails = New TheaterDAL().CheckResourcesAvailability(dFromDate, OldTbslno, MhCode, Type)
        ' This early return comes before the Nothing test. With From set, a Nothing result reaches
        ' the caller as it is.
        If From <> "" Then
            Return ResDetails
        End If
        If IsNothing(ResDetails) Then
            Return False
        Else
            ' A count of 0 returns True, so callers tell success from a message by checking for a
            ' Boolean.
            If ResDetails = 0 Then
                Return True
            Else
                Return "The Resources are already Allocated for another " + CType(ResDetails, String) + " " + "Surgeries on " + New ClassDbFunctions().GetDateString(dFromDate, "dd/MM/yyyy") + ", Do you want to Continue?"
            End If
        End If
    End Function

    ''' <summary>
    ''' Returns the data layer's String. Type is a single Char, and NewQty and oldQty go on as
    ''' Integers.
    ''' </summary>
    Function GetPackageDetials(Type As Char, PkCode As String, IpNoOrVistNo As String, pdCode As String, NewQty As Integer, oldQty As Integer, SrCode As String) As String
        Return New TheaterDAL().GetPackageDetials(Type, PkCode, IpNoOrVistNo, pdCode, NewQty, oldQty, SrCode)
    End Function
    ''' <summary>
    ''' VisitKey and MhCode are both required.
    ''' </summary>
    Function GetpackDetailsFromVisitKey(VisitKey As String, MhCode As String) As DataTable
        Return New TheaterDAL().GetpackDetailsFromVisitKey(VisitKey, MhCode)
    End Function
    Function GetPackageBasedProcedure(SurgCode As String, PkCode As String) As DataTable
        Return New TheaterDAL().GetPackageBasedProcedure(SurgCode, PkCode)
    End Function
    ''' <summary>
    ''' Keyed by ptno and ReqDoCode.
    ''' </summary>
    Function GetLastSavedSurgReqMast(ptno As String, ReqDoCode As String) As DataTable
        Return New TheaterDAL().GetLastSavedSurgReqMast(ptno, ReqDoCode)
    End Function
    Function GetPatientOutlet(bdcode As String) As DataTable
        Return New TheaterDAL().GetPatientOutlet(bdcode)
    End Function
    ''' <summary>
    ''' Takes no arguments.
    ''' </summary>
    Function GetSurgeryPaymentTypes() As DataTable
        Dim _TheaterDAL As New TheaterDAL
        GetSurgeryPaymentTypes = _TheaterDAL.GetSurgeryPaymentTypes()
    End Function
    ''' <summary>
    ''' sWord is the search text, forwarded unchanged.
    ''' </summary>
    Function GetDiagnosisForRequest(sWord As String) As DataTable
        Dim objTheaterDal As New TheaterDAL
        Return objTheaterDal.GetDiagnosisForRequest(sWord)
    End Function
    Function GetDiagnosisByTbSlno(TbSlNo As String) As DataTable
        Dim _Theather As New TheaterDAL
        Return _Theather.GetDiagnosisByTbSlno(TbSlNo)
    End Function

    ''' <summary>
    ''' ThCode and the two dates are passed as given. This layer does not check that DateFrm comes
    ''' before DateTo.
    ''' </summary>
    Public Function GetOTBookingStatusMainDetails(ByVal ThCode As String, ByVal DateFrm As Date, ByVal DateTo As Date) As Data.DataTable
        Dim _theaterDal As New TheaterDAL()
        Return _theaterDal.GetOTBookingStatusMainDetails(ThCode, DateFrm, DateTo)
    End Function

    Function GetConsultationData(PatCode As String, Mhcode As String) As DataTable
        Dim _TheaterDAL As New TheaterDAL
        Return _TheaterDAL.GetConsultationData(PatCode, Mhcode)

    End Function

    ''' <summary>
    ''' The IP and OP diagnosis reads take the same five arguments in the same order.
    ''' </summary>
    Function GetIPDiagnosis(PtNo As String, OpnKey As String, DoCode As String, VscSlno As String, MhCode As String) As DataTable
        Dim _theaterDal As New TheaterDAL
        Return _theaterDal.GetIPDiagnosis(PtNo, OpnKey, DoCode, VscSlno, MhCode)
    End Function

    Function GetOPDiagnosis(PtNo As String, OpnKey As String, DoCode As String, VscSlno As String, MhCode As String) As DataTable
        Dim _theaterDal As New TheaterDAL
        Return _theaterDal.GetOPDiagnosis(PtNo, OpnKey, DoCode, VscSlno, MhCode)
    End Function

    ''' <summary>
    ''' The dates come last here, unlike GetBookingList, and become Date.MinValue when omitted.
    ''' </summary>
    Function GetBookingListBytype(Optional ByVal UserType As String = "", Optional ByVal usercode As String = "", Optional ByVal MHCode As String = "", Optional ByVal frmDt As Date = Nothing, Optional ByVal toDt As Date = Nothing) As Data.DataTable
        Dim _theaterDal As New TheaterDAL
        Return _theaterDal.GetBookingListBytype(UserType, usercode, MHCode, frmDt, toDt)
    End Function

    ''' <summary>
    ''' Returns the data layer's Boolean for the approval DTO.
    ''' </summary>
    Function UpdateSurgeryApprovalMarking(_THApprovalDTO As THApprovalDTO) As Boolean
        Dim _theaterDal As New TheaterDAL()
        Return _theaterDal.UpdateSurgeryApprovalMarking(_THApprovalDTO)
    End Function

    Function GetParamApprovalSurgery() As DataTable
        Dim _theaterDal As New TheaterDAL()
        Return _theaterDal.GetParamApprovalSurgery()
    End Function

    ''' <summary>
    ''' Returns a String setting from the data layer with no conversion.
    ''' </summary>
    Function GetAssessmentEnabled() As String
        Dim _theaterDal As New TheaterDAL()
        Return _theaterDal.GetAssessmentEnabled()
    End Function

    Function GetStatusInfoByTbSlno(TbSlNo As String) As DataTable
        Dim _theatherDal As New TheaterDAL()
        Return _theatherDal.GetStatusInfoByTbSlno(TbSlNo)
    End Function


    Function GetApprovalEnabled() As DataTable
        Dim _theatherDal As New TheaterDAL()
        Return _theatherDal.GetApprovalEnabled()
    End Function

    ''' <summary>
    ''' GetPendingApprovalRequests returns a String and GetPendingApprovalRequestsAsDT a DataTable.
    ''' Neither takes any arguments.
    ''' </summary>
    Function GetPendingApprovalRequests() As String
        Dim _theaterDal As New TheaterDAL()
        Return _theaterDal.GetPendingApprovalRequests()
    End Function
    Function GetPendingApprovalRequestsAsDT() As DataTable
        Dim _theaterDal As New TheaterDAL()
        Return _theaterDal.GetPendingApprovalRequestsAsDT()
    End Function
    Function GetPendingApprovalRequestsDetails(tbSlno As String) As DataTable
        Dim _theaterDal As New TheaterDAL()
        Return _theaterDal.GetPendingApprovalRequestsDetails(tbSlno)
    End Function
    Function GetParamForResourcesAvailability() As DataTable
        Dim _theaterDal As New TheaterDAL()
        Return _theaterDal.GetParamForResourcesAvailability()
    End Function


    ''' <summary>
    ''' Both keys are optional and default to empty strings. The equipment and nurse availability
    ''' reads below follow the same shape.
    ''' </summary>
    Public Function GetDocAvailability(Optional TheatBookingSlNo As String = "", Optional DocCode As String = "") As DataTable
        Dim objTheaterDal As New TheaterDAL
        Return objTheaterDal.GetDocAvailability(TheatBookingSlNo, DocCode)
    End Function


    Public Function GetEquipmentAvailability(Optional TheatBookingSlNo As String = "", Optional EquimentCode As String = "") As DataTable
        Dim objTheaterDal As New TheaterDAL
        Return objTheaterDal.GetEquipmentAvailability(TheatBookingSlNo, EquimentCode)
    End Function

    Function GetNursesAvailability(Optional TheatBookingSlNo As String = "", Optional NurseSlno As String = "") As DataTable
        Dim _TheaterDAL As New TheaterDAL
        GetNursesAvailability = _TheaterDAL.GetNursesAvailability(TheatBookingSlNo, NurseSlno)
    End Function

    ''' <summary>
    ''' No return type is declared, so the result comes back as Object.
    ''' </summary>
    Function GetSternalVisibleStatus(ByVal mhcode As String)
        Dim _theaterDal As New TheaterDAL()
        Return _theaterDal.GetSternalVisibleStatus(mhcode)
    End Function

    ''' <summary>
    ''' Also returns Object, keyed by tbslno.
    ''' </summary>
    Function GetSurgeryEntryVisibleStatus(ByVal tbslno As String)
        Dim _theaterDal As New TheaterDAL()
        Return _theaterDal.GetSurgeryEntryVisibleStatus(tbslno)
    End Function

    Function GetChargeProcedure(ByVal HoCode As String) As DataTable
        Dim _TheaterDal As New TheaterDAL()
        Return _TheaterDal.GetChargeProcedure(HoCode)
    End Function

    Function GetSurgeryEntryParameters(HoCode As String) As DataTable
        Dim objTheaterDal As New TheaterDAL
        Return objTheaterDal.GetSurgeryEntryParameters(HoCode)
    End Function

    Function GetOperationCharges(ByVal SrSlno As String) As DataTable
        Dim objTheaterDal As New TheaterDAL
        Return objTheaterDal.GetOperationCharges(SrSlno)
    End Function

    ''' <summary>
    ''' Searchval is required here, unlike GetStores, where it is optional.
    ''' </summary>
    Function GetProCategories(ByVal Searchval As String) As DataTable
        Dim objTheaterDal As New TheaterDAL
        Return objTheaterDal.GetProCategories(Searchval)
    End Function

    Function GetSurgeryInfo(ByVal SurgNo As String) As DataTable
        Dim _theaterDal As New TheaterDAL
        Return _theaterDal.GetSurgeryInfo(SurgNo)
    End Function

    Function GetCompletedSurgeryDetails(ByVal MHCode As String, ByVal SurgNo As String) As DataTable
        Dim _theaterDal As New TheaterDAL
        Return _theaterDal.GetCompletedSurgeryDetails(MHCode, SurgNo)
    End Function

    Public Function GetSurgeryLists(ByVal MhCode As String, ByVal PatientNO As String) As DataTable
        Dim _theaterDal As New TheaterDAL
        Return _theaterDal.GetSurgeryLists(MhCode, PatientNO)
    End Function

    Function GetPreviouslyCompletedSurgery(ByVal MhCode As String, ByVal _fliter As String) As DataTable
        Dim _theaterDal As New TheaterDAL
        Return _theaterDal.GetPreviouslyCompletedSurgery(MhCode, _fliter)
    End Function

    ''' <summary>
    ''' Returns a String from the data layer. Any conversion to a number is left to the caller.
    ''' </summary>
    Function GetDecimalRoundHospital(ByVal MhCode As String) As String
        Dim _theaterDal As New TheaterDAL
        Return _theaterDal.GetDecimalRoundHospital(MhCode)
    End Function

    ''' <summary>
    ''' Returns the data layer's String status for IpNo.
    ''' </summary>
    Function GetDischargeStatusForEditing(ByVal IpNo As String) As String
        Dim _theaterDal As New TheaterDAL
        Return _theaterDal.GetDischargeStatusForEditing(IpNo)
    End Function

    Function GetBilledStatusForEditingSurgeryEntry(ByVal VisitKey As String) As String
        Dim _theaterDal As New TheaterDAL
        Return _theaterDal.GetBilledStatusForEditingSurgeryEntry(VisitKey)
    End Function

    ''' <summary>
    ''' Word is the search text.
    ''' </summary>
    Public Function GetDiscountAuthority(ByVal Word As String) As DataTable
        Dim _theaterDal As New TheaterDAL
        Return _theaterDal.GetDiscountAuthority(Word)
    End Function

    Function GetOpParam() As String
        Dim _theaterDal As New TheaterDAL
        Return _theaterDal.GetOpParam()
    End Function

    ''' <summary>
    ''' RcCode is the only optional key and goes last.
    ''' </summary>
    Function GetAnesthSchemeDetails(ByVal ScCode As String, ByVal SrCode As String, ByVal AnCode As String, ByVal MhCode As String, Optional ByVal RcCode As String = "") As DataTable
        Dim _theaterDal As New TheaterDAL
        Return _theaterDal.GetAnesthSchemeDetails(ScCode, SrCode, AnCode, MhCode, RcCode)
    End Function

    Function GetPendingPostPoneRequests(ByVal MhCode As String) As DataTable
        Dim _theaterDal As New TheaterDAL
        Return _theaterDal.GetPendingPostPoneRequests(MhCode)
    End Function

    ''' <summary>
    ''' The two dates are Strings defaulting to empty, not Date values.
    ''' </summary>
    Function GetPendingReleaseRequest(ByVal MhCode As String, Optional ByVal dFromDate As String = "", Optional ByVal dToDate As String = "") As DataTable
        Dim _theaterDal As New TheaterDAL
        Return _theaterDal.GetPendingReleaseRequest(MhCode, dFromDate, dToDate)
    End Function


    Function GetShiftTypeSettings(ByVal MhCode As String) As String
        Dim _theaterDal As New TheaterDAL
        Return _theaterDal.GetShiftTypeSettings(MhCode)
    End Function

    Function GetResourcesForTimePeriod(ByVal MhCode As String) As DataTable
        Dim _theaterDal As New TheaterDAL
        Return _theaterDal.GetResourcesForTimePeriod(MhCode)
    End Function

    ''' <summary>
    ''' Calls TheaterDAL.UpdateVisitInThatBook, spelled differently from this wrapper. All five keys
    ''' are required.
    ''' </summary>
    Function UpdateVisitInTheatBook(ByVal TbSlno As String, ByVal MhCode As String, ByVal VisitNo As String, ByVal VisitNoUnique As String, IpNo As String) As Boolean
        Dim _theaterDal As New TheaterDAL
        Return _theaterDal.UpdateVisitInThatBook(TbSlno, MhCode, VisitNo, VisitNoUnique, IpNo)
    End Function


    ''' <summary>
    ''' DiscAmount is a Double and SurgDate a Date. Both reach the data layer unchanged.
    ''' </summary>
    Function UpdateCancelSurgeryEntry(ByVal SrSlno As String, ByVal Ptno As String, ByVal DiscAmount As Double, ByVal SurgDate As Date) As Boolean
        Dim _theaterDal As New TheaterDAL
        Return _theaterDal.UpdateCancelSurgeryEntry(SrSlno, Ptno, DiscAmount, SurgDate)
    End Function

    Function GetDirectBookingDetails(ByVal SrCode As String, ByVal ThCode As String, Optional mhcode As String = "") As DataTable
        Dim objtheaterDal As New TheaterDAL
        Return objtheaterDal.GetDirectBookingDetails(SrCode, ThCode, mhcode)
    End Function

    Function GetTaxDetails(ByVal SurgCode As String, ByVal Mh_code As String) As DataTable
        Dim objtheaterDal As New TheaterDAL
        Return objtheaterDal.GetTaxDetails(SurgCode, Mh_code)

    End Function

    ''' <summary>
    ''' Filter is raw filter text, like the other filters in this class.
    ''' </summary>
    Function GetSurgeryEntrySearchData(ByVal Filter As String) As DataTable
        Dim objtheaterDal As New TheaterDAL
        Return objtheaterDal.GetSurgeryEntrySearchData(Filter)
    End Function

    ''' <summary>
    ''' Returns Object because no return type is declared.
    ''' </summary>
    Function GetDiagnosisatAdmittime(Ptno As String, IPno As String)
        Dim _theaterDal As New TheaterDAL
        GetDiagnosisatAdmittime = _theaterDal.GetDiagnosisatAdmittime(Ptno, IPno)
    End Function
    Function GetVisitKeyWithDate(PtNo As String, BookDate As DateTime) As DataTable
        Dim _theaterDal As New TheaterDAL
        GetVisitKeyWithDate = _theaterDal.GetVisitKeyWithDate(PtNo, BookDate)

    End Function

    Function GetPatientCreditLimitDetails(ByVal PtNo As String) As DataTable
        Dim _theaterDal As New TheaterDAL
        Return _theaterDal.GetPatientCreditLimitDetails(PtNo)
    End Function

    ''' <summary>
    ''' CrPtNo has no declared type, so it is an Object, and the result is returned as Object.
    ''' </summary>
    Function GetCreditLimitDetailsText(CrPtNo)
        Dim _theaterDal As New TheaterDAL
        Return _theaterDal.GetCreditLimitDetailsText(CrPtNo)
    End Function

    ''' <summary>
    ''' PrevAmount and CurrentDiscAmount go to the data layer separately. No sum or comparison is
    ''' made here, and the result is Object.
    ''' </summary>
    Public Function getValidationDiscLimit(PtNo As String, PrevAmount As Double, CurrentDiscAmount As Double, SurgDate As Date)
        Dim _theaterDal As New TheaterDAL
        Return _theaterDal.getValidationDiscLimit(PtNo, PrevAmount, CurrentDiscAmount, SurgDate)
    End Function

    Function GetSurgerRequestDetails(ByVal slno As String) As DataTable
        Dim _theaterDal As New TheaterDAL
        Return _theaterDal.GetSurgerRequestDetails(slno)
    End Function

    Public Function GetIpVerifiedDate(ByVal IpNo As String) As DataTable
        Dim _theaterDal As New TheaterDAL
        Return _theaterDal.GetIpVerifiedDate(IpNo)
    End Function
    Public Function GetUsers(ByVal Word As String) As DataTable
        Dim _theaterDal As New TheaterDAL
        Return _theaterDal.GetUsers(Word)
    End Function


    ''' <summary>
    ''' MhCode is untyped, so it is an Object. The String returned is the data layer's.
    ''' </summary>
    Public Function getRemarkAutomated(MhCode) As String
        Dim _theaterDal As New TheaterDAL
        Return _theaterDal.getRemarkAutomated(MhCode)
    End Function


    ''' <summary>
    ''' ReasonType comes first and the search Word second.
    ''' </summary>
    Public Function GetCancelReason(ReasonType As String, ByVal Word As String) As DataTable
        Dim _theaterDal As New TheaterDAL
        Return _theaterDal.GetCancelReason(ReasonType, Word)
    End Function

    ''' <summary>
    ''' The whole PatientDto is handed on, and the table returned is the data layer's.
    ''' </summary>
    Function ValidateDuplicatePatient(PatientDto As PatientDto) As DataTable
        Dim _theaterDal As New TheaterDAL()
        Return _theaterDal.ValidateDuplicatePatient(PatientDto)
    End Function


    Function GetSurgeryPositions() As DataTable
        Dim _theaterDal As New TheaterDAL()
        Return _theaterDal.GetSurgeryPositions()
    End Function

    ''' <summary>
    ''' Returns the data layer's Boolean for TheatBookingID.
    ''' </summary>
    Public Function IsSurgeryCompleted(ByVal TheatBookingID As String) As Boolean
        Dim _theaterDal As New TheaterDAL()
        Return _theaterDal.IsSurgeryCompleted(TheatBookingID)
    End Function

    ''' <summary>
    ''' Same argument shape as GetDoctorsListByType, with DeptType first.
    ''' </summary>
    Public Function GetDoctorByDepartment(ByVal DeptType As String, ByVal HoCode As String, Optional SelDocCode As String = "", Optional SearchVal As String = "") As DataTable
        Dim _theaterDal As New TheaterDAL()
        Return _theaterDal.GetDoctorByDepartment(DeptType, HoCode, SelDocCode, SearchVal)
    End Function


    Function GetEquipmentTemplateMaster() As DataTable
        Dim _theaterDal As New TheaterDAL()
        Return _theaterDal.GetEquipmentTemplateMaster()
    End Function

    ''' <summary>
    ''' TempId is an Integer, unlike most keys in this class, which are Strings.
    ''' </summary>
    Function GetEquipmentTemplateDetails(TempId As Integer) As DataTable
        Dim _theaterDal As New TheaterDAL()
        Return _theaterDal.GetEquipmentTemplateDetails(TempId)
    End Function

    ''' <summary>
    ''' OPIP and slno are optional and default to empty strings.
    ''' </summary>
    Function GetInsurancePatient(ptno As String, Optional OPIP As String = "", Optional slno As String = "") As DataTable
        Dim _theaterDal As New TheaterDAL()
        Return _theaterDal.GetInsurancePatient(ptno, OPIP, slno)
    End Function

    ''' <summary>
    ''' All five keys are optional strings, and the result is Object.
    ''' </summary>
    Function GetSurgeryTypeAmt(Optional SR_CODE As String = "", Optional RC_CODE As String = "", Optional SC_CODE As String = "", Optional MHCode As String = "", Optional ipoptype As String = "")
        Dim _theaterDal As New TheaterDAL()
        Return _theaterDal.GetSurgeryTypeAmt(SR_CODE, RC_CODE, SC_CODE, MHCode, ipoptype)
    End Function

    Function GetInPatientListDisch(Optional ptno As String = "", Optional ipno As String = "") As DataTable
        Dim _theaterDal As New TheaterDAL()
        Return _theaterDal.GetInPatientListDisch(ptno, ipno)
    End Function

    Function DirectBill(ptno As String, docode As String, mhcode As String) As String
        Dim _theaterDal As New TheaterDAL()
        Return _theaterDal.DirectBill(ptno, docode, mhcode)
    End Function

    ''' <summary>
    ''' Returns a Double. The optional keys default to empty strings.
    ''' </summary>
    Function GetSurgeonFeeForIncentiveType(Optional srcode As String = "", Optional rccode As String = "", Optional IPOP As String = "") As Double
        Dim _theaterDal As New TheaterDAL()
        Return _theaterDal.GetSurgeonFeeForIncentiveType(srcode, rccode, IPOP)
    End Function

    ''' <summary>
    ''' Same pattern as the surgeon fee call, with ancode added before IPOP.
    ''' </summary>
    Function GetAnesthesiolegistFeeForIncentiveType(Optional srcode As String = "", Optional rccode As String = "", Optional ancode As String = "", Optional IPOP As String = "") As Double
        Dim _theaterDal As New TheaterDAL()
        Return _theaterDal.GetAnesthesiolegistFeeForIncentiveType(srcode, rccode, ancode, IPOP)
    End Function

    ''' <summary>
    ''' ShowAll defaults to False and is forwarded together with filter and MhCode.
    ''' </summary>
    Function GetPatientList(filter As String, MhCode As String, Optional ByVal ShowAll As Boolean = False) As DataTable
        Dim _theaterDal As New TheaterDAL()
        Return _theaterDal.GetPatientList(filter, MhCode, ShowAll)
    End Function


    Function GetTheatreStatus(Optional _filter As String = "") As DataTable
        Dim _theaterDal As New TheaterDAL()
        Return _theaterDal.GetTheatreStatus(_filter)
    End Function

    ''' <summary>
    ''' ParamData is a list of string dictionaries handed to the data layer as it is, with status
    ''' and MhCode alongside it.
    ''' </summary>
    Function SavePatientArrival(ByVal ParamData As List(Of Dictionary(Of String, String)), status As String, MhCode As String)
        Dim _theaterDal As New TheaterDAL()
        Return _theaterDal.SavePatientArrival(ParamData, status, MhCode)
    End Function

    Function GetIP_INPatientList(Optional ByVal _Filter As String = "") As DataTable
        Dim _TheaterDAL As New TheaterDAL
        GetIP_INPatientList = _TheaterDAL.GetIP_INPatientList(_Filter)
    End Function

    ''' <summary>
    ''' The time-path savers below each take PtNo, Status and TbSlno in the same order and call one
    ''' data-layer method per stage. This layer does not enforce any order between the stages.
    ''' </summary>
    Function SavePre_OPTimePathEntry(ByVal PtNo As String, ByVal Status As String, ByVal TbSlno As String)
        Dim objTheaterDAL As New TheaterDAL
        Return objTheaterDAL.SavePre_OPTimePathEntry(PtNo, Status, TbSlno)
    End Function

    Function SaveAnesthesia_StartTimePathEntry(ByVal PtNo As String, ByVal Status As String, ByVal TbSlno As String)
        Dim objTheaterDAL As New TheaterDAL
        Return objTheaterDAL.SaveAnesthesia_StartTimePathEntry(PtNo, Status, TbSlno)
    End Function

    Function SaveSurgery_StartTimePathEntry(ByVal PtNo As String, ByVal Status As String, ByVal TbSlno As String)
        Dim objTheaterDAL As New TheaterDAL
        Return objTheaterDAL.SaveSurgery_StartTimePathEntry(PtNo, Status, TbSlno)
    End Function

    Function SaveSurgery_EndTimePathEntry(ByVal PtNo As String, ByVal Status As String, ByVal TbSlno As String)
        Dim objTheaterDAL As New TheaterDAL
        Return objTheaterDAL.SaveSurgery_EndTimePathEntry(PtNo, Status, TbSlno)
    End Function

    Function GetIP_SurgeryEndPatientList(Optional ByVal _Filter As String = "") As DataTable
        Dim _TheaterDAL As New TheaterDAL
        GetIP_SurgeryEndPatientList = _TheaterDAL.GetIP_SurgeryEndPatientList(_Filter)
    End Function

    Function SavePost_OPTimePathEntry(ByVal PtNo As String, ByVal Status As String, ByVal TbSlno As String)
        Dim objTheaterDAL As New TheaterDAL
        Return objTheaterDAL.SavePost_OPTimePathEntry(PtNo, Status, TbSlno)
    End Function

    Function SaveAnesthesia_EndTimePathEntry(ByVal PtNo As String, ByVal Status As String, ByVal TbSlno As String)
        Dim objTheaterDAL As New TheaterDAL
        Return objTheaterDAL.SaveAnesthesia_EndTimePathEntry(PtNo, Status, TbSlno)
    End Function

    Function SavePatient_OutTimePathEntry(ByVal PtNo As String, ByVal Status As String, ByVal TbSlno As String)
        Dim objTheaterDAL As New TheaterDAL
        Return objTheaterDAL.SavePatient_OutTimePathEntry(PtNo, Status, TbSlno)
    End Function

    ''' <summary>
    ''' The revert-reason savers add appName, OsUser and MachineName to PtNo, RevertReason and
    ''' TbSlno.
    ''' </summary>
    Function SaveRevertReason_InsideTheatre(ByVal PtNo As String, ByVal RevertReason As String, ByVal TbSlno As String, appName As String, OsUser As String, MachineName As String)
        Dim objTheaterDAL As New TheaterDAL
        Return objTheaterDAL.SaveRevertReason_InsideTheatre(PtNo, RevertReason, TbSlno, appName, OsUser, MachineName)
    End Function

    Function SaveRevertReason_ReceptionTheatre(ByVal PtNo As String, ByVal RevertReason As String, ByVal TbSlno As String, appName As String, OsUser As String, MachineName As String)
        Dim objTheaterDAL As New TheaterDAL
        Return objTheaterDAL.SaveRevertReason_ReceptionTheatre(PtNo, RevertReason, TbSlno, appName, OsUser, MachineName)
    End Function

    ''' <summary>
    ''' Returns a Decimal from the data layer, keyed by four codes.
    ''' </summary>
    Function GetSurgeryRate(hocode As String, surcode As String, sccode As String, rccode As String) As Decimal
        Dim _theaterDal As New TheaterDAL()
        Return _theaterDal.GetSurgeryRate(hocode, surcode, sccode, rccode)
    End Function

    ''' <summary>
    ''' Returns an Integer for ptNo.
    ''' </summary>
    Function GetPatientSurgeryRequest(ptNo As String) As Integer
        Dim _theaterDal As New TheaterDAL()
        Return _theaterDal.GetPatientSurgeryRequest(ptNo)
    End Function

    Function GetPatientSurgeryRequestDetails(ptNo As String) As DataTable
        Dim _theaterDal As New TheaterDAL()
        Return _theaterDal.GetPatientSurgeryRequestDetails(ptNo)
    End Function

    Function getMajorComplicationTemplate() As DataTable
        Dim _theaterDal As New TheaterDAL()
        Return _theaterDal.getMajorComplicationTemplate()
    End Function
    Function GetDefaultTheatreDrWise(DoCode As String) As DataTable
        Dim _theaterDal As New TheaterDAL()
        Return _theaterDal.GetDefaultTheatreDrWise(DoCode)
    End Function

    ''' <summary>
    ''' HoCode first and optional ReqSlno second, as in GetEquipmentAssignmentsByTb_Slno.
    ''' </summary>
    Function GetEquipmentAssignmentsBySrNo(ByVal HoCode As String, Optional ByVal ReqSlno As String = "") As DataTable
        Dim _theaterDal As New TheaterDAL()
        Return _theaterDal.GetEquipmentAssignmentsBySrNo(HoCode, ReqSlno)
    End Function
    ''' <summary>
    ''' Returns a single String for SrSlno. GetMultipleSurNameRequest below does the same through
    ''' the request read.
    ''' </summary>
    Function GetMultipleSurName(ByVal SrSlno As String) As String
        Dim _theaterDal As New TheaterDAL()
        Return _theaterDal.GetMultipleSurName(SrSlno)
    End Function
    Function GetResourceAssignDet(Optional ByVal ReqSlno As String = "") As DataTable
        Dim _theaterDal As New TheaterDAL()
        Return _theaterDal.GetResourceAssignDet(ReqSlno)
    End Function
    Function GetBookingDetailsWithTbslno_Multiple(ByVal tbslno As String, ByVal Mh_Code As String) As DataTable
        Dim _theaterDal As New TheaterDAL
        Return _theaterDal.GetBookingDetailsWithTbslno_Multiple(tbslno, Mh_Code)
    End Function
    Function GetMultipleSurNameRequest(ByVal SrSlno As String) As String
        Dim _theaterDal As New TheaterDAL()
        Return _theaterDal.GetMultipleSurNameRequest(SrSlno)
    End Function

End Class
