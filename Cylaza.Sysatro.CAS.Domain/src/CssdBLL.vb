' Business layer for CSSD equipment booking, sterilisation process start and end, machine
' appointments and time blocks, kit recall, damage requests and outlet parameters. Most methods
' create a new CssdDAL for the call and return its result unchanged, and the class has no fields,
' so calls share no state. A few methods add logic of their own. SaveCSSDprocessStart chooses
' between edit and add from an existing header lookup. CheckRadioTimeExists turns data-layer
' conflict codes into messages, and SaveRadiologyBooking and CreateBlockAppnmnt save only when it
' returns a Boolean. SaveDamageRequestForOutlet fills in and checks each item from GeneralStoreBLL
' lookups before it saves.
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.SqlDataLayer
Public Class CssdBLL

#Region "Equipment Booking CSSD"

    ''' <summary>
    ''' Typical wrapper: a new CssdDAL is made for this call and its DataTable is returned as is.
    ''' The optional filter defaults to an empty string and is passed on unchanged.
    ''' </summary>
    Public Function GetMachines(ByVal MachineCategory As String, Optional ByVal sFilter As String = "") As DataTable
        Dim _ADO As New CssdDAL
        Return _ADO.GetMachines(MachineCategory, sFilter)
    End Function

    Public Function GetSteralitionProductionTypes() As DataTable
        Dim _ADO As New CssdDAL
        Return _ADO.GetSteralitionProductionTypes()
    End Function

    Public Function GetCSSDProducts(ByVal sFilter As String) As DataTable
        Dim _ADO As New CssdDAL
        Return _ADO.GetCSSDProducts(sFilter)
    End Function

    Public Function GetScheduleForMachine(ByVal EquipmentId As String, ByVal FromDate As Date, ByVal ToDate As Date, Optional ByVal MhCode As String = "") As DataTable
        Dim _ADO As New CssdDAL
        Return _ADO.GetScheduleForMachine(EquipmentId, FromDate, ToDate, MhCode)
    End Function

    ''' <summary>
    ''' Same category and filter arguments as GetMachines, but served by a different data-layer
    ''' query that also carries schedule times.
    ''' </summary>
    Public Function GetMachinesWithScheduleTimes(ByVal MachineCategory As String, Optional ByVal sFilter As String = "") As DataTable
        Dim _ADO As New CssdDAL
        Return _ADO.GetMachinesWithScheduleTimes(MachineCategory, sFilter)
    End Function

    Public Function GetStaff(ByVal sFilter As String) As DataTable
        Dim _ADO As New CssdDAL
        Return _ADO.GetStaff(sFilter)

    End Function

    ''' <summary>
    ''' Upserts a process-start record. The caller does not choose between insert and update; the
    ''' method works it out from whether a header for the DTO's serialHdr already exists.
    ''' </summary>
    Public Function SaveCSSDprocessStart(ByVal _CSSDstartEndProcessDto As CSSDstartEndProcessDto) As Boolean
        Try
            Dim _ADO As New CssdDAL
            Dim _dt As New DataTable
            ' Any row returned for this serial under "ProcessStart" means the record is edited. An
            ' empty result means a new one is added.
            _dt = _ADO.HeaderSearchResultDATA(_CSSDstartEndProcessDto.serialHdr, "ProcessStart")
            If _dt.Rows.Count > 0 Then
                Return _ADO.SaveCSSDprocessStart(_CSSDstartEndProcessDto, "goForEdit")
            Else
                Return _ADO.SaveCSSDprocessStart(_CSSDstartEndProcessDto, "goForAdd")
            End If
        Catch ex As Exception
            ' Rethrowing as a new Exception keeps only the message. Callers lose the original
            ' exception type and stack trace.
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' NoOfDigits goes straight to the data layer, which builds the next document number.
    ''' </summary>
    Public Function NextDocNo(ByVal NoOfDigits As Integer) As String
        Dim _ADO As New CssdDAL
        Return _ADO.NextDocNo(NoOfDigits)
    End Function


    ''' <summary>
    ''' Forwards every search criterion to SearchGridInfo in the same order. viewTypeInfo defaults
    ''' to an empty string.
    ''' </summary>
    Public Function GetSearchGrid(ByVal Serial As Integer, ByVal Machine As String _
                               , ByVal ScheduleDate As Date _
                               , ByVal TimeSlot As String _
                               , ByVal Duration As Integer _
                               , ByVal ProcessdedBy As String _
                               , ByVal SenderName As String _
                               , Optional ByVal viewTypeInfo As String = "") As DataTable
        Dim _ADO As New CssdDAL
        Return _ADO.SearchGridInfo(Serial, Machine, ScheduleDate, TimeSlot, Duration, ProcessdedBy, SenderName, viewTypeInfo)

    End Function


    Public Function GetHeaderSearchResult(ByVal DocNo As Integer, ByVal SenderName As String) As DataTable
        Dim _ADO As New CssdDAL
        Return _ADO.HeaderSearchResult(DocNo, SenderName)
    End Function

    ''' <summary>
    ''' Records the batch number, expiry, end time and process readings for a document in a single
    ''' data-layer call. SterilizedKits stays Nothing when omitted and is passed on as Nothing.
    ''' </summary>
    Public Function UpdateBatchNoExpiry(ByVal DocNo As Integer _
                                          , ByVal BatchNo As String _
                                          , ByVal expiryDate As Date _
                                          , ByVal appointmentNo As Long _
                                          , ByVal endtime As Date _
                                          , ByVal Pressure As String _
                                          , ByVal PreVaccum As Double _
                                          , ByVal LastVaccum As Double _
                                          , ByVal Exuast As Double _
                                          , ByVal Temp As Double _
                                          , ByVal Time As Double _
                                          , ByVal humidity As Double _
                                          , Optional ByVal SterilizedKits As List(Of CSSDSterilizedKits) = Nothing) As Boolean

        Dim _ADO As New CssdDAL
        Return _ADO.UpdateBatchNoExpiry(DocNo, BatchNo, expiryDate, appointmentNo, endtime _
                                        , Pressure _
                                        , PreVaccum _
                                        , LastVaccum _
                                        , Exuast _
                                        , Temp _
                                        , Time _
                                        , humidity, SterilizedKits)


    End Function


    ''' <summary>
    ''' Mode defaults to an empty string. Exceptions are rewrapped the same way as in
    ''' SaveCSSDprocessStart.
    ''' </summary>
    Public Function SaveCSSDbooking(ByVal _CSSDbookingSaveDto As CSSDbookingSaveDto, Optional ByVal Mode As String = "") As Boolean
        Try
            Dim _ADO As New CssdDAL
            Return _ADO.SaveCSSDbooking(_CSSDbookingSaveDto, Mode)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Both this method and GetPersonName look up the same machine code and start time, one as a
    ''' yes/no booking test and one as a name.
    ''' </summary>
    Public Function checkWhetherBooked(ByVal MachineCode As String, ByVal startDTtime As Date) As Boolean
        Dim _ADO As New CssdDAL
        Return _ADO.checkWhetherBooked(MachineCode, startDTtime)
    End Function

    Public Function GetPersonName(ByVal MachineCode As String, ByVal startDTtime As Date) As String
        Dim _ADO As New CssdDAL
        Return _ADO.GetPersonName(MachineCode, startDTtime)
    End Function


    ''' <summary>
    ''' MhCode is optional here. GetAppointmentForCSSDMachine further down takes no MhCode at all.
    ''' </summary>
    Public Function GetAppointmentForMachine(ByVal MachineCode As String, ByVal FromDate As Date, ByVal ToDate As Date, Optional ByVal MhCode As String = "") As DataTable
        Dim _ADO As New CssdDAL
        Return _ADO.GetAppointmentForMachine(MachineCode, FromDate, ToDate, MhCode)
    End Function

    Public Function GetAppointmentDetailsByBookNo(ByVal BookNo As String, Optional ByVal _sFilter As String = "") As DataTable
        Dim _ADO As New CssdDAL
        Return _ADO.GetAppointmentDetailsByBookNo(BookNo, _sFilter)
    End Function
    Public Function GetRadiologyCheckList(Optional ByVal Pd_Code As String = "") As DataTable
        Dim _ADO As New CssdDAL
        Return _ADO.GetRadiologyCheckList(Pd_Code)
    End Function
    Public Function GetAppSlotBlockingForMachine(ByVal sMachines As String, ByVal FromDate As Date, ByVal ToDate As Date) As DataTable
        Dim _ADO As New CssdDAL
        Return _ADO.GetAppSlotBlockingForMachine(sMachines, FromDate, ToDate)
    End Function

    ''' <summary>
    ''' History window is ToDate and nBackDays. FutureApp is False by default and is forwarded as
    ''' given.
    ''' </summary>
    Public Function GetMachineAppointmentHistory(ByVal PTNO As String, _
                                           ByVal ToDate As Date, _
                                           ByVal nBackDays As Integer, _
                                           Optional ByVal FutureApp As Boolean = False) As DataTable
        Dim _ADO As New CssdDAL
        Return _ADO.GetMachineAppointmentHistory(PTNO, ToDate, nBackDays, FutureApp)

    End Function
    Public Function GetProceduresOfEquipment(ByVal MachineCode As String, ByVal EquipmenttypeCode As String) As DataTable
        Dim _ADO As New CssdDAL
        Return _ADO.GetProceduresOfEquipment(MachineCode, EquipmenttypeCode)
    End Function
    Public Function GetDoctorsForRadiology(Optional ByVal sFilter As String = "") As DataTable
        Dim _ADO As New CssdDAL
        Return _ADO.GetDoctorsForRadiology(sFilter)
    End Function
    Public Function GetDoctorsForAyur() As DataTable
        Dim _ADO As New CssdDAL
        Return _ADO.GetDoctorsForAyur()
    End Function

    Public Function GetReferenceHospitals() As DataTable
        Dim _ADO As New CssdDAL
        Return _ADO.GetReferenceHospitals()
    End Function

    Public Function GetReferenceDoctors() As DataTable
        Dim _ADO As New CssdDAL
        Return _ADO.GetReferenceDoctors()
    End Function


    ''' <summary>
    ''' No return type is declared, so this returns Object: a String message when the data layer
    ''' reports a conflict, otherwise the Boolean True. Callers tell the two apart with TypeOf.
    ''' </summary>
    Public Function CheckRadioTimeExists(ByVal EQ_Code As String, ByVal FrmTime As Date, ByVal ToTime As Date, Optional ByVal OldToTime As DateTime = Nothing, Optional ByVal EditMode As String = "")
        Dim _ADO As New CssdDAL
        ' Stays Nothing when no OldToTime is given, because the minute difference is only computed
        ' for edits.
        Dim TimeDuration As Object = Nothing
        Dim returnValue As String = ""
        ' An omitted OldToTime holds the DateTime default, so this comparison is how an edit is
        ' told apart from a new booking.
        If OldToTime <> Nothing Then
            TimeDuration = DateDiff(DateInterval.Minute, OldToTime, ToTime)
        End If
        ' The data-layer duplication check runs for a new booking (no OldToTime) and when the
        ' minute difference from OldToTime to ToTime is positive. For example, OldToTime 10:00
        ' and ToTime 10:30 give 30 and the check runs. ToTime 09:45 gives -15 and it is skipped.
        If OldToTime = Nothing OrElse TimeDuration > 0 Then
            ' The equipment code is trimmed again here, even though both callers already trim it.
            ' An empty string is always passed as the fourth argument.
            returnValue = _ADO.CheckRadiologyTimeDuplication(EQ_Code.Trim, FrmTime, ToTime, "", EditMode)
        End If

        ' Val of an empty string is 0. A skipped check, or any code other than 1 to 6, therefore
        ' falls to Case Else and yields True. For example, a returned "3" gives the block message
        ' and "0" gives True.
        Select Case Val(returnValue)
            Case 1
                Return "Appoinment Already Exists For The Time Slot"
            Case 2
                Return "Overlapped Appoinment Exists For The Time Slot "
            Case 3
                Return "Block Exists For The Time Slot"
            Case 4
                Return "Overlapped Block Exists For The Time Slot"
            Case 5
                Return "Break Time For The Time Slot"
            Case 6
                Return "Overlapped Break Time For The Time Slot"
            Case Else
                Return True
        End Select

    End Function

    ''' <summary>
    ''' Like CheckRadioTimeExists, this returns Object. The value is "Success", "Error in Save", or
    ''' the conflict message passed through unchanged.
    ''' </summary>
    Public Function SaveRadiologyBooking(ByVal RadDto As RadiologyDTO)
        Dim _ADO As New CssdDAL
        Dim chkRadi As Object
        ' Only edit mode "E" passes OldToTime and EditMode. A new booking omits them, so the
        ' duplication check always runs for it.
        If RadDto.EditMode = "E" Then
            chkRadi = CheckRadioTimeExists(RadDto.EquipmentCode.Trim(), RadDto.FromTime, RadDto.ToTime, RadDto.OldToTime, RadDto.EditMode)
        Else
            chkRadi = CheckRadioTimeExists(RadDto.EquipmentCode.Trim(), RadDto.FromTime, RadDto.ToTime)
        End If

        ' A Boolean can only be the True from Case Else, so reaching the save means no conflict
        ' code was reported.
        If TypeOf chkRadi Is Boolean Then
            If _ADO.SaveRadiologyBooking(RadDto) Then
                Return "Success"
            Else
                Return "Error in Save"
            End If
        Else
            Return chkRadi
        End If
    End Function

    Public Function RetrieveEquipDt(Optional ByVal EquipCode As String = "") As DataTable
        Dim _ADO As New CssdDAL
        Return _ADO.RetrieveEquipDt(EquipCode)
    End Function

    ''' <summary>
    ''' Returns either the data layer's result or a conflict message string. No OldToTime is passed,
    ''' so the time check always runs for a block.
    ''' </summary>
    Public Function CreateBlockAppnmnt(ByVal RadioApp As RadiologyAppomntDTO)
        Dim _ADO As New CssdDAL
        Dim chkRadi As Object = CheckRadioTimeExists(RadioApp.EQ_Code.Trim(), RadioApp.EQBLK_FrmTime, RadioApp.EQBLK_ToTime)
        If TypeOf chkRadi Is Boolean Then
            ' The Boolean result is ignored. IsValid matters here only through the exceptions it
            ' throws, and those propagate to the caller uncaught, so the block is then not
            ' created.
            IsValid(RadioApp)
            Return _ADO.CreateBlockAppnmnt(RadioApp)
        Else
            Return chkRadi
        End If
    End Function

    ''' <summary>
    ''' Validates a block before it is created. It throws for remarks longer than 100 characters
    ''' after trimming, and for a start time in the past. EQBLK_Remarks must not be Nothing, because
    ''' Trim is called on it directly.
    ''' </summary>
    Public Function IsValid(ByVal RadAppDTO As RadiologyAppomntDTO) As Boolean
        If RadAppDTO.EQBLK_Remarks.Trim.Length > 100 Then
            Throw New Exception("Remarks length exceeds [" & RadAppDTO.EQBLK_Remarks.Trim.Length & "] the limit of 100 charactors.")
        Else
            ' The date part comes from EQBLK_Date and the time part from EQBLK_FrmTime. Each is
            ' formatted with the invariant culture so the combined string matches the exact
            ' pattern parsed below. A FrmTime of 14:30 on the block date gives "<dd/MM/yyyy>
            ' 14:30:00".
            Dim strBlockAppDate = RadAppDTO.EQBLK_Date.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture)
            Dim strBlockAppTime = RadAppDTO.EQBLK_FrmTime.ToString("HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture)
            Dim VFbinding As String = strBlockAppDate & " " & strBlockAppTime
            Dim VFdate As DateTime
            If DateTime.TryParseExact(VFbinding, _
              "dd/MM/yyyy HH:mm:ss", _
              System.Globalization.CultureInfo.InvariantCulture, _
              System.Globalization.DateTimeStyles.AdjustToUniversal, _
              VFdate) Then

                ' Earlier than the current clock time is rejected. A time equal to or later than
                ' now passes.
                If VFdate < DateTime.Now Then
                    Throw New Exception("Appointment Block time cannot be less than current time.")
                Else
                    Return True
                End If
            End If

        End If
        ' Also reached when the combined string fails to parse, so a parse failure counts as
        ' valid.
        Return True
    End Function

    ''' <summary>
    ''' Returns the DTO that the data layer hands back, not a status flag.
    ''' </summary>
    Public Function CancelBlockApp(ByVal RadioApp As RadiologyAppomntDTO) As RadiologyAppomntDTO
        Dim _ADO As New CssdDAL
        Return _ADO.CancelBlockApp(RadioApp)
    End Function

    ''' <summary>
    ''' Same window arguments as GetMachineAppointmentHistory, with FutureApp again defaulting to
    ''' False.
    ''' </summary>
    Public Function GetRadioAppointmentHistory(ByVal Pt_No As String, ByVal _TODate As Date, ByVal nBackDays As Integer, Optional ByVal FutureApp As Boolean = False) As DataTable
        Dim _ADO As New CssdDAL
        Return _ADO.GetRadioAppointmentHistory(Pt_No, _TODate, nBackDays, FutureApp)
    End Function
    Public Function GetBlockDatatable(Optional ByVal sFilterConditions As String = "") As DataTable
        Dim _ADO As New CssdDAL
        Return _ADO.GetBlockDatatable(sFilterConditions)

    End Function

    Public Function GetRemarks(Optional ByVal sWord As String = "") As DataTable
        Dim _ADO As New CssdDAL
        Return _ADO.GetRemarks(sWord)
    End Function

    ''' <summary>
    ''' Loads one appointment by serial number as a RadiologyDTO. CancelAppoinment and MarkAsArrived
    ''' below both take that type.
    ''' </summary>
    Public Function GetAppoinmentDTO(ByVal APPSlno As String) As RadiologyDTO
        Dim _ADO As New CssdDAL
        Return _ADO.GetAppoinmentDTO(APPSlno)
    End Function

    Public Function CancelAppoinment(ByVal RadioAppDTO As RadiologyDTO) As Boolean
        Dim _ADO As New CssdDAL
        Return _ADO.CancelAppoinment(RadioAppDTO)

    End Function
    Public Function GetBillDetailsForMachineBypatient(ByVal Pt_no As String, ByVal MachineCode As String, Optional ByVal BillNo As String = "") As DataTable
        Dim _ADO As New CssdDAL
        Return _ADO.GetBillDetailsForMachineBypatient(Pt_no, MachineCode, BillNo)
    End Function
    Public Function MarkAsArrived(ByVal RadDto As RadiologyDTO) As Boolean
        Dim _ADO As New CssdDAL
        Return _ADO.MarkAsArrived(RadDto)
    End Function

    Public Function RetrieveAppoinmentAsDt(ByVal Filter As String) As DataTable
        Dim _ADO As New CssdDAL
        Return _ADO.RetrieveAppoinmentAsDt(Filter)
    End Function

    ''' <summary>
    ''' Takes no MhCode, unlike GetAppointmentForMachine, so only machine code and date range reach
    ''' the data layer.
    ''' </summary>
    Public Function GetAppointmentForCSSDMachine(ByVal MachineCode As String, ByVal FromDate As Date, ByVal ToDate As Date) As DataTable
        Dim _ADO As New CssdDAL
        Return _ADO.GetAppointmentForCSSDMachine(MachineCode, FromDate, ToDate)
    End Function

    ''' <summary>
    ''' Cancels using the same DTO type that SaveCSSDbooking saves and GetAppointmentDetailsDto
    ''' returns.
    ''' </summary>
    Public Function CancelCSSDAppoinment(ByVal cssdsavedto As CSSDbookingSaveDto) As Boolean

        Dim _ADO As New CssdDAL
        Return _ADO.CancelCSSDAppoinment(cssdsavedto)
    End Function
    Public Function GetAppointmentDetailsDto(Optional ByVal Slno As String = "") As CSSDbookingSaveDto
        Dim _ADO As New CssdDAL
        Return _ADO.GetAppointmentDetailsDto(Slno)
    End Function
    Public Function GetKitforOutlets(ByVal Outlet As String, ByVal MhCode As String, Optional ByVal sWord As String = "") As DataTable
        Dim _ADO As New CssdDAL
        Return _ADO.GetKitforOutlets(Outlet, MhCode, sWord)
    End Function
    Public Function GetCssdKitsForIssue(Optional ByVal sFilter As String = "", Optional ByVal OuCode As String = "") As DataTable
        Dim _ADO As New CssdDAL
        Return _ADO.GetCssdKitsForIssue(sFilter, OuCode)
    End Function
    ''' <summary>
    ''' Maps an appointment number to the serial that the data layer stores for it.
    ''' </summary>
    Public Function GetSerailFromAppointment(ByVal AppointmentNo As Long) As Long
        Dim _ADO As New CssdDAL
        Return _ADO.GetSerailFromAppointment(AppointmentNo)
    End Function
    Public Function GetOutlets(ByVal sWord As String) As DataTable
        Dim _ADO As New CssdDAL
        Return _ADO.GetOutlets(sWord)
    End Function
    ''' <summary>
    ''' Returns the data layer's Integer as is. This method and ConfirmSterilizeBatchDuplication use
    ''' different data-layer checks for the same kind of batch number input.
    ''' </summary>
    Public Function ConfirmBatchDuplication(ByVal BatchNum As String) As Integer
        Dim _ADO As New CssdDAL
        Return _ADO.ConfirmBatchDuplication(BatchNum)
    End Function

    Public Function GetGracePeriod() As Integer
        Dim _ADO As New CssdDAL
        Return _ADO.GetGracePeriod()
    End Function
    Public Function ConfirmSterilizeBatchDuplication(ByVal BatchNum As String) As Integer
        Dim _ADO As New CssdDAL
        Return _ADO.ConfirmSterilizeBatchDuplication(BatchNum)
    End Function
    ''' <summary>
    ''' Removes a process-start item using the same DTO type that SaveCSSDprocessStart writes.
    ''' </summary>
    Public Function deleteprocessStartItem(ByVal _CSSDstartEndProcessDto As CSSDstartEndProcessDto) As Boolean
        Dim _ADO As New CssdDAL
        Return _ADO.deleteprocessStartItem(_CSSDstartEndProcessDto)
    End Function

#End Region

    ''' <summary>
    ''' Methods from here on sit outside the equipment booking region but follow the same
    ''' new-CssdDAL-per-call pattern.
    ''' </summary>
    Public Function GetOutletHos(ByVal HoCode As String) As DataTable
        Dim _ADO As New CssdDAL
        Return _ADO.GetOutletHos(HoCode)

    End Function
    Public Function GetPharmacy(ByVal OuCode As String) As DataTable
        Dim _ADO As New CssdDAL
        Return _ADO.GetPharmacy(OuCode)

    End Function
    Public Function SaveParameter(ByVal CSSDParameterDto As SaveCSSD) As Boolean
        Dim _ADO As New CssdDAL
        Return _ADO.SaveParameter(CSSDParameterDto)
    End Function
    ''' <summary>
    ''' Forwards to the data layer's SaveOtherParameter. Its name is singular, unlike this method's.
    ''' </summary>
    Public Function SaveOthersParameter(ByVal CSSDParameterDto As SaveCSSD) As Boolean
        Dim _ADO As New CssdDAL
        Return _ADO.SaveOtherParameter(CSSDParameterDto)
    End Function
    Public Function GetGrid(ByVal OutletCode As String) As DataTable
        Dim _ADO As New CssdDAL
        Return _ADO.GetGrid(OutletCode)
    End Function
    Public Function GetOutletWiseDetails(Optional ByVal MHCode As String = "") As DataTable
        Dim _ADO As New CssdDAL
        Return _ADO.GetOutletWiseDetails(MHCode)
    End Function
    Public Function GetHospitalWiseDetails(Optional ByVal MHCode As String = "") As DataTable
        Dim _ADO As New CssdDAL
        Return _ADO.GetHospitalWiseDetails(MHCode)
    End Function
    Public Function GetCSSDBatchno(ByVal sFilter As String) As DataTable
        Dim _ADO As New CssdDAL
        Return _ADO.GetCSSDBatchno(sFilter)
    End Function

    Public Function GetRemarksFromMaster() As DataTable
        Dim _ADO As New CssdDAL
        Return _ADO.GetRemarksFromMaster()
    End Function

    ''' <summary>
    ''' Every key is optional and defaults to an empty string. All four are forwarded unchanged.
    ''' </summary>
    Public Function GetRecallItems(Optional ByVal batchno As String = "", Optional ByVal ITC_DOCNO As String = "", Optional ByVal ITC_DOCTYPE As String = "", Optional ByVal ITC_SLNO As String = "") As DataTable
        Dim _ADO As New CssdDAL
        Return _ADO.GetRecallItems(batchno, ITC_DOCNO, ITC_DOCTYPE, ITC_SLNO)
    End Function

    ''' <summary>
    ''' The recall methods that follow each make one data-layer call: save recalled kits, list items
    ''' for marking, save or update marks, and read marks back. They add no ordering checks between
    ''' these steps.
    ''' </summary>
    Public Function SaveRecallKits(ByVal _CSSDRecallKitsDto As CSSDRecallKitsDto) As Boolean
        Dim _ADO As New CssdDAL
        Return _ADO.SaveRecallKits(_CSSDRecallKitsDto)
    End Function

    Public Function GetRecallItemsforMarking() As DataTable
        Dim _ADO As New CssdDAL
        Return _ADO.GetRecallItemsforMarking()
    End Function

    Public Function SaveMarkRecallItems(ByVal _CSSDRecallKitsDto As CSSDRecallKitsDto) As Boolean
        Dim _ADO As New CssdDAL
        Return _ADO.SaveMarkRecallItems(_CSSDRecallKitsDto)
    End Function

    ''' <summary>
    ''' Omitted dates arrive as the Date default value and are passed on as is.
    ''' </summary>
    Public Function GetRecallItemMarkingView(Optional ByVal fromdate As Date = Nothing, Optional ByVal todate As Date = Nothing) As DataTable
        Dim _ADO As New CssdDAL
        Return _ADO.GetRecallItemMarkingView(fromdate, todate)
    End Function

    Public Function UpdateMarkRecallItems(ByVal _CSSDRecallKitsDto As CSSDRecallKitsDto) As Boolean
        Dim _ADO As New CssdDAL
        Return _ADO.UpdateMarkRecallItems(_CSSDRecallKitsDto)
    End Function

    Public Function GetRecallItemForEdit(Optional ByVal itcode As String = "", Optional ByVal batchno As String = "") As DataTable
        Dim _ADO As New CssdDAL
        Return _ADO.GetRecallItemForEdit(itcode, batchno)
    End Function

    Public Function GetRecalledKitsfromCSSD(Optional ByVal sPeriodFilter As String = "", Optional ByVal reqFrom As String = "") As DataTable
        Dim _ADO As New CssdDAL
        Return _ADO.GetRecalledKitsfromCSSD(sPeriodFilter, reqFrom)
    End Function


    ''' <summary>
    ''' mc_code and mode default to empty strings and are forwarded unchanged.
    ''' </summary>
    Public Function StockConsumGetMedList(ByVal sword As String, ByVal OutletCode As String, Optional ByVal mc_code As String = "", Optional ByVal mode As String = "") As DataTable
        Dim _ADO As New CssdDAL
        Return _ADO.StockConsumGetMedList(sword, OutletCode, mc_code, mode)
    End Function
    Public Function GetBatchList(ByVal ItemCode As String, ByVal OutletCode As String, Optional ByVal mode As String = "") As DataTable
        Dim _ADO As New CssdDAL
        Return _ADO.GetBatchList(ItemCode, OutletCode, mode)
    End Function


    ''' <summary>
    ''' Both this method and GetApprovedDamage take an optional period filter and damage request
    ''' serial, each defaulting to an empty string.
    ''' </summary>
    Public Function GetDamageRequest(Optional ByVal sPeriodFilter As String = "", Optional ByVal DrcSlNo As String = "") As DataTable
        Dim _ADO As New CssdDAL
        Return _ADO.GetDamageRequest(sPeriodFilter, DrcSlNo)
    End Function



    Public Function GetApprovedDamage(Optional ByVal sPeriodFilter As String = "", Optional ByVal DrcSlNo As String = "") As DataTable
        Dim _ADO As New CssdDAL
        Return _ADO.GetApprovedDamage(sPeriodFilter, DrcSlNo)
    End Function

    Public Function GetParamData(Optional ByVal hocode As String = "") As DataTable
        Dim _ADO As New CssdDAL
        Return _ADO.GetParamData(hocode)

    End Function

    ''' <summary>
    ''' Returns the data layer's next damage request serial as a String.
    ''' </summary>
    Public Function GetDamageRequestSlNo() As String
        Dim _ADO As New CssdDAL
        Return _ADO.GetDamageRequestSlNo()
    End Function

    ''' <summary>
    ''' Fills in stock details on each damage item and checks it before anything is saved. The
    ''' request is saved only if every item passes. Otherwise it returns False without saving, and
    ''' items already processed keep the values written into them.
    ''' </summary>
    Public Function SaveDamageRequestForOutlet(ByVal _damageDto As CSSDDamageRequestDto) As Boolean
        Dim _ADO As New CssdDAL
        Dim genStrBLL As New Cylaza.Sysatro.CAS.Domain.GeneralStoreBLL
        Dim dtbatch As New DataTable
        Dim dtPrate As New DataTable
        ' Despite its prefix this is a Boolean. It starts True and is set False by the first
        ' failing item, which also ends the loop.
        Dim strBatchRequire As Boolean = True
        Try
            ' An empty DamageRequestItem list skips the loop. The flag then stays True and the
            ' request is saved with no per-item checks.
            For Each detl As CSSDDamageRequestItemDto In _damageDto.DamageRequestItem

                ' Looks up stock for the item's code, batch number and the request's outlet. Only
                ' the first returned row is used.
                dtbatch = genStrBLL.GetBatchDetailsForMedicine(detl.IT_CODE, _damageDto.OU_CODE, detl.DRC_BATCHNO)
                If dtbatch.Rows.Count > 0 Then
                    ' The damage date is set to today, with no time part.
                    detl.DRD_DATE = Date.Now.Date
                    ' Each column is copied only when it is not DBNull, so values already in the
                    ' DTO survive a null column.
                    If IsDBNull(dtbatch(0).Item("ITC_DOCNO")) = False Then : detl.ITC_DOCNO = dtbatch(0).Item("ITC_DOCNO") : End If
                    If IsDBNull(dtbatch(0).Item("ITC_DOCTYPE")) = False Then : detl.ITC_DOCTYPE = dtbatch(0).Item("ITC_DOCTYPE") : End If
                    If IsDBNull(dtbatch(0).Item("ITN_PRATE")) = False Then : detl.DRN_PRATE = dtbatch(0).Item("ITN_PRATE") : End If
                    If IsDBNull(dtbatch(0).Item("ITC_SLNO")) = False Then : detl.ITC_SLNO = dtbatch(0).Item("ITC_SLNO") : End If
                    If IsDBNull(dtbatch(0).Item("ITD_EXPDATE")) = False Then : detl.DRD_EXPDATE = dtbatch(0).Item("ITD_EXPDATE") : End If
                    ' Rejects when stock is below the requested quantity or is not positive. Stock
                    ' 5 with a request of 8 fails. Stock 0 fails even for a request of 0. Stock 10
                    ' with a request of 4 continues.
                    If dtbatch(0).Item("ITN_QTY") < detl.DRN_QTY Or Not dtbatch(0).Item("ITN_QTY") > 0 Then
                        strBatchRequire = False
                        Exit For
                    End If
                Else
                    strBatchRequire = False
                    Exit For
                End If


                ' A second lookup, by outlet and item code, reads the batch-required flag. A
                ' missing row rejects the request just as a missing batch does.
                dtPrate = genStrBLL.GetMedicineListForOutlet(_damageDto.OU_CODE, "", True, detl.IT_CODE)
                If dtPrate.Rows.Count > 0 Then
                    If IsDBNull(dtPrate(0).Item("MCC_BATCHRQD")) = False Then
                        detl.DRC_BATCHRQD = dtPrate(0).Item("MCC_BATCHRQD")
                    End If
                Else
                    strBatchRequire = False
                    Exit For
                End If

            Next
            ' Reached with True only when every item found its batch row, had enough positive
            ' stock, and found its medicine row.
            If strBatchRequire = True Then
                Return _ADO.SaveDamageRequestForOutlet(_damageDto)
            Else
                Return False
            End If

        Catch ex As Exception

            ' Any exception is written to a text file with the method name, message and source,
            ' and then reported as False. Callers cannot tell a failure from an item that was
            ' rejected.
            Dim db As New AppSettings
            db.SaveTextToFile("CssdBLL ; Method Name : " _
                              & System.Reflection.MethodBase.GetCurrentMethod().Name _
                              & ", Exception Name: " & ex.Message & " Exception Source : " & ex.Source)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Type is optional and defaults to an empty string. It is forwarded with the serial.
    ''' </summary>
    Public Function GetDamageRequestDetails(ByVal DrcSlNo As String, Optional ByVal Type As String = "") As DataTable
        Dim _ADO As New CssdDAL
        Return _ADO.GetDamageRequestDetails(DrcSlNo, Type)
    End Function

    Public Function UpdateDamageRequestForOutlet(ByVal _damageDto As CSSDDamageRequestDto) As Boolean
        Dim _ADO As New CssdDAL
        Return _ADO.UpdateDamageRequestForOutlet(_damageDto)
    End Function

    ''' <summary>
    ''' Updates the booking identified by the given serial once its process has ended.
    ''' </summary>
    Public Function UpdateCSSDBookingAfterEndProcess(ByVal CSNSLNO As String) As Boolean
        Dim _ADO As New CssdDAL
        Return _ADO.UpdateCSSDBookingAfterEndProcess(CSNSLNO)
    End Function

    ''' <summary>
    ''' Returns the data layer's String value unchanged.
    ''' </summary>
    Public Function GetParamForHFHChange() As String
        Dim _ADO As New CssdDAL
        Return _ADO.GetParamForHFHChange()
    End Function

    ''' <summary>
    ''' Both this method and SaveReturnMarkedItems pass their arguments straight through, one to
    ''' read consumed kits for an outlet and one to save the marks.
    ''' </summary>
    Public Function GetConsumedKitsforMarking(ByVal oucode As String) As DataTable
        Dim _ADO As New CssdDAL
        Return _ADO.GetConsumedKitsforMarking(oucode)
    End Function

    Public Function SaveReturnMarkedItems(ByVal kitmarking As CSSDReturnKitMarkingDto) As Boolean
        Dim _ADO As New CssdDAL
        Return _ADO.SaveReturnMarkedItems(kitmarking)
    End Function
    ''' <summary>
    ''' Inserts one record from the DTO. GetEoREcord and GetEoREcordPrint below read records back
    ''' through the data layer's GetEoRecord and GetEoRecordPrint.
    ''' </summary>
    Public Function InsertEoRecord(ByVal CssdEoDto As CssdEORecordDto) As Boolean
        Dim _ADO As New CssdDAL
        Return _ADO.InsertEoRecord(CssdEoDto)

    End Function
    Public Function GetEoREcord(Optional ByVal MHCode As String = "") As DataTable
        Dim _ADO As New CssdDAL
        Return _ADO.GetEoRecord(MHCode)
    End Function
    Public Function GetEoREcordPrint(ByVal RepID As String, ByVal MHCode As String) As DataTable
        Dim _ADO As New CssdDAL
        Return _ADO.GetEoRecordPrint(RepID, MHCode)
    End Function
    Public Function GetBookingList(Optional ByVal filter As String = "") As DataTable
        Dim _ADO As New CssdDAL
        Return _ADO.GetBookingList(filter)
    End Function
    ''' <summary>
    ''' Same arguments as GetBillDetailsForMachineBypatient but served by a separate data-layer
    ''' query.
    ''' </summary>
    Public Function GetConBillDetailsForMachineBypatient(ByVal Pt_no As String, ByVal MachineCode As String, Optional ByVal BillNo As String = "") As DataTable
        Dim _ADO As New CssdDAL
        Return _ADO.GetConBillDetailsForMachineBypatient(Pt_no, MachineCode, BillNo)
    End Function
    ''' <summary>
    ''' Filter conditions default to an empty string and are forwarded as given. GetProdcuctionItem
    ''' below works the same way.
    ''' </summary>
    Public Function GetCSSDIssuedKit(Optional ByVal sFilterConditions As String = "") As DataTable

        Dim _ADO As New CssdDAL
        Return _ADO.GetCSSDIssuedKit(sFilterConditions)
    End Function
    Public Function GetProdcuctionItem(Optional ByVal sFilterConditions As String = "") As DataTable

        Dim _ADO As New CssdDAL
        Return _ADO.GetProdcuctionItem(sFilterConditions)
    End Function
End Class
