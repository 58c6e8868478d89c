' Business-layer entry point for machine scheduling, physiotherapy bookings, appointment blocks
' and CSSD processing. The class keeps no fields, and most methods create a fresh PhysioDAL and
' return its result unchanged, so data and errors come straight from the data layer. The logic
' that lives here is on the booking path. SavePhysioBooking and CreateBlockAppnmnt first call
' CheckPhyTimeExists, which answers the Boolean True for a free slot or a message string naming
' the conflict, and they save only when the answer is a Boolean. CreateBlockAppnmnt also runs
' IsValid, which reports problems by throwing rather than by returning False.
Imports Cylaza.Sysatro.CAS.SqlDataLayer
Imports Cylaza.Sysatro.CAS.Core
Imports System.Globalization

Public Class PhysioBLL

    ''' <summary>
    ''' sFilter defaults to an empty string and is passed on as is, so what an empty filter selects
    ''' is decided in the DAL.
    ''' </summary>
    Public Function GetMachines(ByVal MachineCategory As String, Optional ByVal sFilter As String = "") As DataTable
        Dim PhyDAL As New PhysioDAL
        Return PhyDAL.GetMachines(MachineCategory, sFilter)
    End Function

    Public Function GetScheduleForMachine(ByVal EquipmentId As String, ByVal FromDate As DateTime, ByVal ToDate As DateTime) As DataTable
        Dim PhyDAL As New PhysioDAL
        Return PhyDAL.GetScheduleForMachine(EquipmentId, FromDate, ToDate)
    End Function

    Public Function GetMachinesWithScheduleTimes(ByVal MachineCategory As String, Optional ByVal sFilter As String = "") As DataTable
        Dim PhyDAL As New PhysioDAL
        Return PhyDAL.GetMachinesWithScheduleTimes(MachineCategory, sFilter)
    End Function

    Public Function GetStaff(ByVal sFilter As String) As DataTable
        Dim PhyDAL As New PhysioDAL
        Return PhyDAL.GetStaff(sFilter)
    End Function

    'Cssd 
    Public Function SaveCSSDprocessStart(_CSSDstartEndProcessDto As CSSDstartEndProcessDto) As Boolean

        Try
            Dim CSSDclass As New PhysioDAL
            Dim dt As New DataTable
            ' Looks up an existing process-start header for this serial, using the "ProcessStart"
            ' key, to decide below whether the save adds or edits.
            dt = CSSDclass.HeaderSearchResultDATA(_CSSDstartEndProcessDto.serialHdr, "ProcessStart")

            ' One or more rows means a start record for the serial already exists, so the DAL is
            ' told "goForEdit". Zero rows sends "goForAdd".
            If dt.Rows.Count > 0 Then

                Return CSSDclass.SaveCSSDprocessStart(_CSSDstartEndProcessDto, "goForEdit")

            Else

                Return CSSDclass.SaveCSSDprocessStart(_CSSDstartEndProcessDto, "goForAdd")

            End If

        Catch ex As Exception
            ' Only the message is carried over, so callers get a plain Exception with the original
            ' text but without the original exception type, inner exception or stack trace.
            Throw New Exception(ex.Message)
        End Try

    End Function


    ''' <summary>
    ''' NoOfDigits is handed to the DAL unchanged; how the next number is produced and formatted is
    ''' decided there.
    ''' </summary>
    Public Function NextDocNo(NoOfDigits As Integer) As String

        Dim CSSDclass As New PhysioDAL

        Return CSSDclass.NextDocNo(NoOfDigits)

    End Function


    ''' <summary>
    ''' Forwards every criterion in the same order to the DAL's SearchGridInfo, whose name differs
    ''' from this wrapper's; viewTypeInfo defaults to an empty string.
    ''' </summary>
    Public Function GetSearchGrid(Serial As Integer, Machine As String, ScheduleDate As Date, TimeSlot As String, Duration As Integer, ProcessdedBy As String, SenderName As String, Optional ByVal viewTypeInfo As String = "") As DataTable

        Dim Physio As New PhysioDAL
        Return Physio.SearchGridInfo(Serial, Machine, ScheduleDate, TimeSlot, Duration, ProcessdedBy, SenderName, viewTypeInfo)

    End Function


    Public Function GetHeaderSearchResult(DocNo As Integer, SenderName As String) As DataTable

        Dim CSSDclass As New PhysioDAL
        Return CSSDclass.HeaderSearchResult(DocNo, SenderName)

    End Function


    Public Function UpdateBatchNoExpiry(DocNo As Integer, ByVal BatchNo As String, ByVal expiryDate As DateTime) As Boolean

        Dim CSSDclass As New PhysioDAL
        Return CSSDclass.UpdateBatchNoExpiry(DocNo, BatchNo, expiryDate)

    End Function


    ''' <summary>
    ''' Mode defaults to an empty string and is passed through as given, unlike
    ''' SaveCSSDprocessStart, which works out its mode itself.
    ''' </summary>
    Public Function SaveCSSDbooking(_CSSDbookingSaveDto As CSSDbookingSaveDto, Optional ByVal Mode As String = "") As Boolean

        Try

            Dim CSSDclass As New PhysioDAL
            Return CSSDclass.SaveCSSDbooking(_CSSDbookingSaveDto, Mode)

        Catch ex As Exception
            ' Same wrapping as in SaveCSSDprocessStart: only the message of the DAL's exception
            ' reaches the caller.
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Takes the same machine code and start time pair as GetPersonName below, which returns a name
    ''' for that slot instead of a yes or no.
    ''' </summary>
    Public Function checkWhetherBooked(ByVal MachineCode As String, ByVal startDTtime As DateTime) As Boolean

        Dim dalPhysio As New PhysioDAL
        Return dalPhysio.checkWhetherBooked(MachineCode, startDTtime)

    End Function

    Public Function GetPersonName(ByVal MachineCode As String, ByVal startDTtime As DateTime) As String

        Dim dalPhysio As New PhysioDAL
        Return dalPhysio.GetPersonName(MachineCode, startDTtime)

    End Function

    Public Function GetAppointmentForMachine(ByVal MachineCode As String, ByVal FromDate As DateTime, ByVal ToDate As DateTime) As DataTable
        Dim PhyDAL As New PhysioDAL
        Return PhyDAL.GetAppointmentForMachine(MachineCode, FromDate, ToDate)
    End Function

    Public Function GetAppointmentDetailsByBookNo(BookNo As String, Optional ByVal _sFilter As String = "") As DataTable

        Dim Physio As New PhysioDAL
        Return Physio.GetAppointmentDetailsByBookNo(BookNo, _sFilter)

    End Function

    Public Function GetRadiologyCheckList(Optional ByVal Pd_Code As String = "") As DataTable
        Dim PhyDAL As New PhysioDAL
        Return PhyDAL.GetRadiologyCheckList(Pd_Code)
    End Function

    Public Function GetAppSlotBlockingForMachine(ByVal sMachines As String, ByVal FromDate As DateTime, ByVal ToDate As DateTime) As DataTable
        Dim PhyDAL As New PhysioDAL
        Return PhyDAL.GetAppSlotBlockingForMachine(sMachines, FromDate, ToDate)
    End Function

    Public Function GetMachineAppointmentHistory(ByVal PTNO As String, ByVal ToDate As DateTime, ByVal nBackDays As Integer, Optional ByVal FutureApp As Boolean = False) As DataTable
        Dim PhyDAL As New PhysioDAL
        Return PhyDAL.GetMachineAppointmentHistory(PTNO, ToDate, nBackDays, FutureApp)
    End Function

    Public Function GetProceduresOfEquipment(ByVal MachineCode As String, ByVal EquipmenttypeCode As String) As DataTable
        Dim PhyDAL As New PhysioDAL
        Return PhyDAL.GetProceduresOfEquipment(MachineCode, EquipmenttypeCode)
    End Function

    ''' <summary>
    ''' HoCode defaults to the string "0" rather than to an empty string; GetDoctors uses the same
    ''' default.
    ''' </summary>
    Public Function GetDoctorsForPhysio(Optional ByVal HoCode As String = "0") As DataTable
        Dim PhyDAL As New PhysioDAL
        Return PhyDAL.GetDoctorsForPhysio(HoCode)
    End Function

    Public Function GetReferenceHospitals() As DataTable
        Dim dalPhysio As New PhysioDAL
        Return dalPhysio.GetReferenceHospitals()
    End Function

    Public Function GetReferenceDoctors() As DataTable
        Dim dalPhysio As New PhysioDAL
        Return dalPhysio.GetReferenceDoctors()
    End Function

    ''' <summary>
    ''' Answers with the Boolean True or with one of six message strings, and callers tell the two
    ''' apart by the value's type, not its text. OldToTime defaults to Nothing, which for a DateTime
    ''' is DateTime.MinValue, and that value marks a call without a previous end time.
    ''' </summary>
    Public Function CheckPhyTimeExists(ByVal EQ_Code As String, ByVal FrmTime As DateTime, ByVal ToTime As DateTime, Optional ByVal OldToTime As DateTime = Nothing, Optional ByVal EditMode As String = "") As Object
        Dim PhyDAL As New PhysioDAL
        Dim _Status As String = ""
        Dim time As Object = Nothing
        If OldToTime <> Nothing Then
            ' Worked example: an old end of 10:30 and a new end of 11:00 give 30, while an old end
            ' of 11:00 and a new end of 10:45 give -15.
            time = DateDiff(DateInterval.Minute, OldToTime, ToTime)
        End If
        ' Without a previous end time the DAL check always runs. With one, it runs only when the
        ' new end time is later than the old one. Shortening or keeping the slot gives 0 or less
        ' and skips the check.
        If OldToTime = Nothing OrElse time > 0 Then
            _Status = PhyDAL.CheckPhyTimeDuplication(EQ_Code.Trim, FrmTime, ToTime, "", EditMode)
        End If
        ' _Status is a String but the cases are Integers, so each comparison converts the status
        ' text to a number: a status of "2" matches Case 2. Codes 1–2 concern appointments, 3–4
        ' blocks and 5–6 break time. In each pair the first reports an entry for the slot and the
        ' second an overlapping one.
        Select Case _Status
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
            ' Every other status code is treated as a free slot.
            Case Else
                Return True
        End Select
    End Function

    Public Function SavePhysioBooking(ByVal _PhysioDTO As PhysioDTO) As Object
        Dim PhysioSTS As Object
        Dim dalPhysio As New PhysioDAL

        ' In edit mode the previous end time and the mode go along, so the DAL check can be
        ' skipped when the booking is not extended. New bookings pass no old end time and are
        ' always checked.
        If _PhysioDTO.EditMode = "E" Then
            PhysioSTS = CheckPhyTimeExists(_PhysioDTO.EquipmentCode.Trim, _PhysioDTO.FromTime, _PhysioDTO.ToTime, _PhysioDTO.OldToTime, _PhysioDTO.EditMode)
        Else
            PhysioSTS = CheckPhyTimeExists(_PhysioDTO.EquipmentCode.Trim, _PhysioDTO.FromTime, _PhysioDTO.ToTime)
        End If

        ' Only a Boolean means no conflict. Every path then returns a String: "Success", "Error in
        ' Save" or the conflict message from CheckPhyTimeExists.
        If TypeOf (PhysioSTS) Is Boolean Then
            If dalPhysio.SavePHYSIOBOOKING(_PhysioDTO) Then
                Return "Success"
            Else
                Return "Error in Save"
            End If
        Else
            Return PhysioSTS
        End If
    End Function

    Public Function CheckMultiDevice(ByVal _PhysioDTO As PhysioDTO) As Boolean
        Dim PhyDAL As New PhysioDAL
        Return PhyDAL.CheckMultiDevice(_PhysioDTO)
    End Function

    Public Function RetrieveEquipDt(Optional ByVal EquipCode As String = "") As DataTable
        Dim PhyDAL As New PhysioDAL
        Return PhyDAL.RetrieveEquipDt(EquipCode)
    End Function

    Public Function CreateBlockAppnmnt(ByVal _PHYAPPDTO As PhysiAppoinmentDTO) As Object
        Dim Physio As Object
        Dim dalPHY As New PhysioDAL
        ' Blocks are checked for the same conflicts as bookings but without an old end time, so
        ' the DAL check always runs.
        Physio = CheckPhyTimeExists(_PHYAPPDTO.EQ_Code.Trim, _PHYAPPDTO.EQBLK_FrmTime, _PHYAPPDTO.EQBLK_ToTime)
        If TypeOf (Physio) Is Boolean Then
            ' The True from IsValid is discarded. A failed validation ends the method with an
            ' exception, so no block is created.
            IsValid(_PHYAPPDTO) 'to check the validity 
            Return dalPHY.CreateBlockAppnmnt(_PHYAPPDTO)
        Else
            Return Physio
        End If
    End Function

    ''' <summary>
    ''' Validates a block before creation. Failures surface only as exceptions, and when both checks
    ''' pass the result is True.
    ''' </summary>
    Public Function IsValid(ByVal PhyAppDTO As PhysiAppoinmentDTO) As Boolean

        ' Length is measured after trimming: 100 characters pass, 101 throw.
        If PhyAppDTO.EQBLK_Remarks.Trim.Length > 100 Then
            Throw (New Exception("Remarks length exceeds [" & PhyAppDTO.EQBLK_Remarks.Trim.Length & "] the limit of 100 charactors."))
        End If

        ' Builds the block start from the calendar date of EQBLK_Date and the clock time of
        ' EQBLK_FrmTime, so any date carried in EQBLK_FrmTime is ignored. A FrmTime at 14:30 gives
        ' the text "<date> 14:30:00".
        Dim strdate As String = PhyAppDTO.EQBLK_Date.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture)
        Dim separator As String = " "
        Dim strtime As String = PhyAppDTO.EQBLK_FrmTime.ToString("HH:mm:ss", CultureInfo.InvariantCulture)
        Dim fulldatetime As String
        fulldatetime = String.Concat(strdate, separator, strtime)
        Dim CnvrtddateTime As DateTime
        ' If the parse fails, the past-time check is skipped and True is returned.
        If DateTime.TryParseExact(fulldatetime, "dd/MM/yyyy HH:mm:ss", CultureInfo.InvariantCulture, Globalization.DateTimeStyles.AdjustToUniversal, CnvrtddateTime) Then
            ' A start strictly earlier than the current local clock is rejected; a start equal to
            ' now passes.
            If CnvrtddateTime < Date.Now Then
                Throw (New Exception("Appointment Block time cannot be less than current time."))
            End If
        End If
        Return True
    End Function

    Public Function CancelBlockApp(ByVal RadioApp As PhysiAppoinmentDTO) As PhysiAppoinmentDTO
        Dim dalPhysio As New PhysioDAL
        Return dalPhysio.CancelBlockApp(RadioApp)
    End Function

    Public Function GetRadioAppointmentHistory(ByVal Pt_No As String, ByVal _TODate As Date, ByVal nBackDays As Integer, Optional ByVal FutureApp As Boolean = False) As System.Data.DataTable
        Dim dalPhysio As New PhysioDAL
        Return dalPhysio.GetRadioAppointmentHistory(Pt_No, _TODate, nBackDays, FutureApp)
    End Function

    Public Function GetBlockDatatable(Optional ByVal sFilterConditions As String = "") As DataTable
        Dim dalPhysio As New PhysioDAL
        Return dalPhysio.GetBlockDatatable(sFilterConditions)
    End Function

    Public Function GetRemarks(Optional ByVal sWord As String = "") As DataTable
        Dim dalPhysio As New PhysioDAL
        Return dalPhysio.GetRemarks(sWord)
    End Function

    Public Function GetAppoinmentDTO(ByVal APPSlno As String) As PhysioDTO
        Dim dalPhysio As New PhysioDAL
        Return dalPhysio.GetAppoinmentDTO(APPSlno)
    End Function

    Public Function CancelAppoinment(ByVal RadioAppDTO As PhysioDTO) As Boolean
        Dim dalPhysio As New PhysioDAL
        Return dalPhysio.CancelAppoinment(RadioAppDTO)
    End Function

    Public Function GetBillDetailsForMachineBypatient(ByVal Pt_no As String, ByVal MachineCode As String, Optional ByVal BillNo As String = "") As DataTable
        Dim dalPhysio As New PhysioDAL
        Return dalPhysio.GetBillDetailsForMachineBypatient(Pt_no, MachineCode, BillNo)
    End Function

    Public Function MarkAsArrived(ByVal _PhysioDTO As PhysioDTO) As Boolean
        Dim dalPhysio As New PhysioDAL
        Return dalPhysio.MarkAsArrived(_PhysioDTO)
    End Function

    Public Function RetrieveAppoinmentAsDt(ByVal Filter As String) As DataTable
        Dim dalPhysio As New PhysioDAL
        Return dalPhysio.RetrieveAppoinmentAsDt(Filter)
    End Function

    Public Function GetAppointmentForCSSDMachine(ByVal MachineCode As String, ByVal FromDate As DateTime, ByVal ToDate As DateTime) As DataTable
        Dim PhyDAL As New PhysioDAL
        Return PhyDAL.GetAppointmentForCSSDMachine(MachineCode, FromDate, ToDate)
    End Function

    Public Function CancelCSSDAppoinment(ByVal cssdsavedto As CSSDbookingSaveDto) As Boolean
        Dim dalPhysio As New PhysioDAL
        Return dalPhysio.CancelCSSDAppoinment(cssdsavedto)
    End Function

    Public Function GetAppointmentDetailsDto(Optional ByVal Slno As String = "") As CSSDbookingSaveDto
        Dim PhyDAL As New PhysioDAL
        Return PhyDAL.GetAppointmentDetailsDto(Slno)
    End Function

    Public Function GetDoctors(Optional ByVal HoCode As String = "0", Optional ByVal _Filter As String = "") As DataTable
        Dim PhyDAL As New PhysioDAL
        Return PhyDAL.GetDoctors(HoCode, _Filter)
    End Function

    Public Function SearchPhysioRequests(Optional ByVal Filter As String = "", Optional ByVal FilterProc As String = "") As DataTable
        Dim dalPhysio As New PhysioDAL

        Return dalPhysio.SearchPhysioRequests(Filter, FilterProc)
    End Function
    ''' <summary>
    ''' phyDate defaults to Nothing and so reaches the DAL as DateTime.MinValue; pdCode defaults to
    ''' an empty string.
    ''' </summary>
    Public Function GetAppoinmentDetailsFrmPhysioRequest(ByVal PhyCode As String, Optional ByVal phyDate As DateTime = Nothing, Optional ByVal pdCode As String = "") As PhysioDTO
        Dim Physio As New PhysioDAL
        Return Physio.GetAppoinmentDetailsFrmPhysioRequest(PhyCode, phyDate, pdCode)
    End Function


End Class
