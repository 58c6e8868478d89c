' Booking, blocking and lookup calls for Ayurveda machine appointments are served here on top of
' AyurvedaDAL. Most methods create a new AyurvedaDAL for the call and return its result unchanged,
' so the class keeps no state between calls. Two write paths first run CheckRadioTimeExists:
' SaveRadiologyBooking and CreateBlockAppnmnt. That method turns the numeric code from the data
' layer into either a conflict message or Boolean True. Callers tell success from failure by the
' type of that result, not by its value. CreateBlockAppnmnt also runs IsValid, which throws
' instead of returning False.
Imports Cylaza.Sysatro.CAS.SqlDataLayer
Imports Cylaza.Sysatro.CAS.Core
Imports System.Globalization

Public Class AyurvedaBLL

    ''' <summary>
    ''' Every pass-through here builds its own AyurvedaDAL, so no connection or state is shared
    ''' between calls.
    ''' </summary>
    Function GetScheduleForMachine(ByVal EquipmentId As String, ByVal FromDate As DateTime, ByVal ToDate As DateTime) As DataTable
        Dim _BLL As AyurvedaDAL = New AyurvedaDAL
        Return _BLL.GetScheduleForMachine(EquipmentId, FromDate, ToDate)
    End Function
    Public Function GetAppointmentForMachine(ByVal MachineCode As String, ByVal FromDate As Date, ByVal ToDate As Date) As DataTable
        Dim _BLL As AyurvedaDAL = New AyurvedaDAL
        Return _BLL.GetAppointmentForMachine(MachineCode, FromDate, ToDate)
    End Function
    ''' <summary>
    ''' The optional filter defaults to an empty string, and that value is forwarded to the data
    ''' layer as it is.
    ''' </summary>
    Function GetAppointmentDetailsByBookNo(ByVal BookNo As String, Optional ByVal _sFilter As String = "") As DataTable
        Dim _BLL As AyurvedaDAL = New AyurvedaDAL
        Return _BLL.GetAppointmentDetailsByBookNo(BookNo, _sFilter)
    End Function
    Function GetRadiologyCheckList(Optional ByVal Pd_Code As String = "") As DataTable
        Dim _BLL As AyurvedaDAL = New AyurvedaDAL
        Return _BLL.GetRadiologyCheckList(Pd_Code)
    End Function
    Public Function GetAppSlotBlockingForMachine(ByVal sMachines As String, ByVal FromDate As Date, ByVal ToDate As Date) As DataTable
        Dim _BLL As AyurvedaDAL = New AyurvedaDAL
        Return _BLL.GetAppSlotBlockingForMachine(sMachines, FromDate, ToDate)
    End Function
    ''' <summary>
    ''' FutureApp defaults to False, so a caller that omits it gets only the history that the data
    ''' layer returns for nBackDays before ToDate.
    ''' </summary>
    Public Function GetMachineAppointmentHistory(PTNO As String, ToDate As Date, nBackDays As Integer, Optional FutureApp As Boolean = False) As DataTable
        Dim _BLL As AyurvedaDAL = New AyurvedaDAL
        Return _BLL.GetMachineAppointmentHistory(PTNO, ToDate, nBackDays, FutureApp)
    End Function
    Function CancelBlockApp(ByVal AyurDto As AyurvedaDto) As AyurvedaDto
        Dim _BLL As AyurvedaDAL = New AyurvedaDAL
        Return _BLL.CancelBlockApp(AyurDto)
    End Function
    Public Function GetRadioAppointmentHistory(ByVal Pt_No As String, ByVal _TODate As Date, ByVal nBackDays As Integer, Optional ByVal FutureApp As Boolean = False) As DataTable
        Dim _BLL As AyurvedaDAL = New AyurvedaDAL
        Return _BLL.GetRadioAppointmentHistory(Pt_No, _TODate, nBackDays, FutureApp)
    End Function
    Public Function GetBlockDatatable(Optional ByVal sFilterConditions As String = "") As DataTable
        Dim _BLL As AyurvedaDAL = New AyurvedaDAL
        Return _BLL.GetBlockDatatable(sFilterConditions)
    End Function
    Function GetRemarks(Optional sWord As String = "") As DataTable
        Dim _BLL As AyurvedaDAL = New AyurvedaDAL
        Return _BLL.GetRemarks(sWord)
    End Function
    Function CancelAppoinment(ByVal RadioAppDTO As AyurvedaDto) As Boolean
        Dim _BLL As AyurvedaDAL = New AyurvedaDAL
        Return _BLL.CancelAppoinment(RadioAppDTO)
    End Function
    Function GetBillDetailsForMachineBypatient(ByVal Pt_no As String, ByVal MachineCode As String, Optional ByVal BillNo As String = "") As DataTable
        Dim _BLL As AyurvedaDAL = New AyurvedaDAL
        Return _BLL.GetBillDetailsForMachineBypatient(Pt_no, MachineCode, BillNo)
    End Function
    Public Function MarkAsArrived(ByVal AyurDto As AyurvedaDto) As Boolean
        Dim _BLL As AyurvedaDAL = New AyurvedaDAL
        Return _BLL.MarkAsArrived(AyurDto)
    End Function
    Public Function GetAppoinmentDTO(ByVal APPSlno As String) As AyurvedaDto
        Dim _BLL As AyurvedaDAL = New AyurvedaDAL
        Return _BLL.GetAppoinmentDTO(APPSlno)
    End Function
    ''' <summary>
    ''' The return type is Object. The result is Boolean True when no conflict code is found, and a
    ''' String message when one of codes 1 to 6 comes back.
    ''' </summary>
    Public Function CheckRadioTimeExists(ByVal EQ_Code As String, ByVal FrmTime As DateTime, ByVal ToTime As DateTime, Optional ByVal OldToTime As DateTime = Nothing, Optional EditMode As String = "")
        Dim _CssdDal As AyurvedaDAL = New AyurvedaDAL
        Dim Diff As Object = Nothing
        Dim _Result As String = ""
        ' Diff is set only when OldToTime is given and stays Nothing otherwise, so the condition
        ' below first tests OldToTime before it relies on Diff.
        If OldToTime <> Nothing Then
            Diff = DateDiff(DateInterval.Minute, OldToTime, ToTime)
        End If
        ' The data-layer check runs for a new booking (no OldToTime) and for an edit whose ToTime
        ' is later than OldToTime. For example, an old end of 10:30 and a new end of 11:00 give
        ' Diff 30. An edit that keeps or shortens the end is not checked: its own row would clash.
        If OldToTime = Nothing OrElse Diff > 0 Then
            ' The fourth argument is always an empty string here, and only EditMode is passed
            ' through from the caller.
            _Result = _CssdDal.CheckRadiologyTimeDuplication(EQ_Code.Trim, FrmTime, ToTime, "", EditMode)
        End If

        ' When the check was skipped, _Result is still an empty string, so Val gives 0 and the
        ' Case Else branch runs. A result of "3" gives 3 and the block message.
        Select Case Val(_Result)
            Case 1
                Return ("Appoinment Already Exists For The Time Slot")
            Case 2
                Return ("Overlapped Appointment Exists For The Time Slot ")
            Case 3
                Return ("Block Exists For The Time Slot")
            Case 4
                Return ("Overlapped Block Exists For The Time Slot")
            Case 5
                Return ("Break Time For The Time Slot")
            Case 6
                Return ("Overlapped Break Time For The Time Slot")
            Case Else

                ' This returns the Boolean True and not a string, because callers test TypeOf
                ' Boolean to decide whether to go on.
                Return (True)
        End Select
    End Function
    ''' <summary>
    ''' The result is "Success", "Error in Save", or the conflict message from CheckRadioTimeExists,
    ''' all as Object.
    ''' </summary>
    Public Function SaveRadiologyBooking(ByVal AyurDto As AyurvedaDto)
        Dim _Result As Object
        Dim _BLL As AyurvedaDAL = New AyurvedaDAL
        ' Only EditMode "E" passes OldToTime, so only edits get the rule that skips the check when
        ' the end time is not extended. Any other mode is checked as a new booking.
        If AyurDto.EditMode = "E" Then
            _Result = CheckRadioTimeExists(AyurDto.EquipmentCode.Trim, AyurDto.FromTime, AyurDto.ToTime, AyurDto.OldToTime, AyurDto.EditMode)
        Else
            _Result = CheckRadioTimeExists(AyurDto.EquipmentCode.Trim, AyurDto.FromTime, AyurDto.ToTime)
        End If
        ' The save runs only when the time check returned a Boolean. Any String result is a
        ' conflict and is returned to the caller without saving.
        If TypeOf (_Result) Is System.Boolean Then
            If _BLL.SaveAyurBooking(AyurDto) Then
                Return "Success"
            Else
                Return "Error in Save"
            End If
        Else
            Return _Result
        End If

    End Function

    Function GetDoctorsForAyurveda() As DataTable
        Dim _BLL As AyurvedaDAL = New AyurvedaDAL
        Return _BLL.GetDoctorsForAyurveda
    End Function
    Function RetrieveEquipDt(Optional ByVal EquipCode As String = "") As DataTable
        Dim _BLL As AyurvedaDAL = New AyurvedaDAL
        Return _BLL.RetrieveEquipDt(EquipCode)
    End Function
    ''' <summary>
    ''' The check uses EQ_Code and the EQBLK times with no OldToTime, so it always runs for a new
    ''' block.
    ''' </summary>
    Function CreateBlockAppnmnt(ByVal AyurDto As AyurvedaDto)
        Dim _Result As Object
        Dim _BLL As AyurvedaDAL = New AyurvedaDAL
        _Result = CheckRadioTimeExists(AyurDto.EQ_Code.Trim, AyurDto.EQBLK_FrmTime, AyurDto.EQBLK_ToTime)
        If TypeOf (_Result) Is System.Boolean Then
            ' IsValid throws on failure, so the exception reaches the caller and the DAL create
            ' call is never made. Its True return value is not used.
            IsValid(AyurDto)
            Return _BLL.CreateBlockAppnmnt(AyurDto)
        Else
            Return _Result
        End If
    End Function
    ''' <summary>
    ''' IsValid returns True or throws, and never returns False.
    ''' </summary>
    Function IsValid(ByVal AyurDto As AyurvedaDto) As Boolean
        ' The limit applies to the trimmed text, so spaces at either end do not count toward the
        ' 100 characters.
        If AyurDto.EQBLK_Remarks.Trim.Length > 100 Then
            Throw New Exception("Remarks length exceeds [" & AyurDto.EQBLK_Remarks.Trim.Length & "] the limit of 100 charactors.")
        End If
        Dim _ValidIssueDate As DateTime
        ' The block start is the day of EQBLK_Date joined to the clock time of EQBLK_FrmTime. For
        ' example, a FrmTime of 14:30:00 gives the string "<day> 14:30:00", which is then parsed
        ' with the matching exact format.
        Dim sdate As String = AyurDto.EQBLK_Date.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture)
        Dim sspace As String = " "
        ' If the parse fails, no exception is thrown and validation passes. Only a parsed start
        ' earlier than Date.Now is rejected.
        If DateTime.TryParseExact(sdate + sspace + AyurDto.EQBLK_FrmTime.ToString("HH:mm:ss", CultureInfo.InvariantCulture), "dd/MM/yyyy HH:mm:ss", CultureInfo.InvariantCulture, _
            DateTimeStyles.AdjustToUniversal, _ValidIssueDate) AndAlso _ValidIssueDate < Date.Now Then
            Throw New Exception("Appointment Block time cannot be less than current time.")
        End If
        Return True
    End Function
    Function RetrieveAppoinmentAsDt(ByVal Filter As String) As DataTable
        Dim _BLL As AyurvedaDAL = New AyurvedaDAL
        Return _BLL.RetrieveAppoinmentAsDt(Filter)
    End Function
    Public Function GetAyurvedaTechnicians(Optional ByVal sFilter As String = "") As DataTable
        ' Same forwarding pattern as the others, with the DAL created inline.
        Return New AyurvedaDAL().GetAyurvedaTechnicians(sFilter)
    End Function
    Public Function GetDatatableAyur(Optional ByVal HoCode As String = "", Optional ByVal sFilterConditions As String = "") As DataTable
        Dim _BLL As AyurvedaDAL = New AyurvedaDAL
        Return _BLL.GetDatatableAyur(HoCode, sFilterConditions)
    End Function

    ''' <summary>
    ''' Equipment, date and start time arrive as strings and are forwarded without any parsing here.
    ''' </summary>
    Public Function GetAppSlotBlockingEndTimeForMachine(ByVal stEquipment As String, ByVal stDate As String, ByVal stStartTime As String) As DataTable
        Dim _BLL As AyurvedaDAL = New AyurvedaDAL
        Return _BLL.GetAppSlotBlockingEndTimeForMachine(stEquipment, stDate, stStartTime)
    End Function
    Public Function GetPatientDetByPtNo(ByVal PtNo As String) As DataTable
        Dim _BLL As AyurvedaDAL = New AyurvedaDAL
        Return _BLL.GetPatientDetByPtNo(PtNo)
    End Function
    Public Function GetAyurvedaProcedures(ByVal BkSlno As String) As DataTable
        Dim _BLL As AyurvedaDAL = New AyurvedaDAL
        Return _BLL.GetAyurvedaProcedures(BkSlno)
    End Function
    Function GetProceduresAppslip(ByVal BookNo As String, Optional ByVal _sFilter As String = "") As DataTable
        Dim _BLL As AyurvedaDAL = New AyurvedaDAL
        Return _BLL.GetProceduresAppslip(BookNo, _sFilter)
    End Function
End Class
