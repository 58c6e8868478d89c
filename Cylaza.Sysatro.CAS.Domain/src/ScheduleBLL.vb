' Validates doctor consultation schedules and passes schedule lookups to ScheduleDAL. IsValid runs
' the local checks in a fixed order and throws on the first one that fails, then asks the DAL to
' check availability. The public lookups skip validation and forward their arguments unchanged.
' Each method creates its own ScheduleDAL, so calls share no state.
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.SqlDataLayer
Public Class ScheduleBLL

    ''' <summary>
    ''' Throws instead of returning False, so the True it returns only matters once every check has
    ''' passed.
    ''' </summary>
    Private Function IsValid(ByVal _schdto As ScheduleDto) As Boolean
        Dim _schdal As New ScheduleDAL

        'Check the length of the Remarks.
        If _schdto.Remarks.Trim.Length > 75 Then
            Throw New Exception("Remarks length exceeds [" & _schdto.Remarks.Trim.Length & "] the limit of 75 characters.")
        End If

        'Check whether the Remarks is blank
        If _schdto.Remarks.Trim.Length = 0 Then
            Throw New Exception("Remarks cannot be blank.")
        End If


        If IsNothing(_schdto.FromDate) Then
            Throw New Exception("Schedule start date must be given.")
        End If

        If IsNothing(_schdto.ToDate) Then
            Throw New Exception("Schedule end date must be given.")
        End If

        If IsNothing(_schdto.ConsultStartTime) Then
            Throw New Exception("Consultation start time must be given.")
        End If

        If IsNothing(_schdto.ConsultEndTime) Then
            Throw New Exception("Consultation end time must be given.")
        End If

        ' The slot length is accepted when it lies from 5 to 250 inclusive: 4 and 251 are
        ' rejected, while 5 and 250 pass.
        If _schdto.SlotDuation < 5 Then
            Throw New Exception("Slot duration cannot be less than 5 minutes.")
        End If

        If _schdto.SlotDuation > 250 Then
            Throw New Exception("Slot duration cannot be greater than 250 minutes.")
        End If

        ' Uses a strict comparison, so a schedule that starts and ends on the same date is
        ' allowed.
        If _schdto.FromDate > _schdto.ToDate Then
            Throw New Exception("Schedule start date cannot be greater than end date.")
        End If

        ' Equal start and end times pass, because only a start time later than the end time is
        ' rejected.
        If _schdto.ConsultStartTime > _schdto.ConsultEndTime Then
            Throw New Exception("Consultation start time cannot be greater than consultation end time.")
        End If

        ' Starts as False and becomes True if any day flag is set, so a schedule with only Friday
        ' ticked passes.
        Dim _daySelected As Boolean
        If _schdto.Sunday Then _daySelected = True
        If _schdto.Monday Then _daySelected = True
        If _schdto.Tuesday Then _daySelected = True
        If _schdto.Wednesday Then _daySelected = True
        If _schdto.Thursday Then _daySelected = True
        If _schdto.Friday Then _daySelected = True
        If _schdto.Saturday Then _daySelected = True

        If Not _daySelected Then
            Throw New Exception("Select atleast one day for consultation.")
        End If

        ' Runs only after every local check has passed, so the DAL is asked about availability
        ' only for well-formed data.
        _schdal.CheckAvailability(_schdto)

        Return True
    End Function


    Public Function GetScheduleForDoctor(ByVal DoctorId As String, ByVal FromDate As Date, ByVal toDate As Date, Optional ByVal Hospital As String = "") As DataTable
        Dim _ScheduleDAL As New ScheduleDAL
        Return _ScheduleDAL.GetScheduleForDoctor(DoctorId, FromDate, toDate, Hospital)
    End Function

    Public Function GetScheduleDuration(ByVal sScheduleID As String) As Long
        Dim _ScheduleDAL As New ScheduleDAL
        Return _ScheduleDAL.GetScheduleDuration(sScheduleID)
    End Function

    Public Function GetScheduledDoctors(ByVal FromDate As Date, ByVal toDate As Date, Optional ByVal Hospital As String = "", Optional ByVal filter As String = "") As DataTable
        Dim _ScheduleDAL As New ScheduleDAL
        Return _ScheduleDAL.GetScheduledDoctors(FromDate, toDate, Hospital, filter)
    End Function

End Class
