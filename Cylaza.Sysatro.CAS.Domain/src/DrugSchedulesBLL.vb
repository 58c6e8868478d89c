' Forwards drug scheduling requests to DrugSchedulesDAL. Each public function builds a fresh DAL
' object, hands it the arguments unchanged and returns whatever the DAL returns. No state is kept
' between calls, so the methods can be called in any order, and nothing here checks filters, DTOs
' or dates. Two DTO types are used: DrugSchedulesDto for SaveSchedule, and STA_ScheduleDto for the
' prescribed-medicine and per-patient schedule calls.
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.SqlDataLayer
Public Class DrugSchedulesBLL

#Region "Scheduling"

    Public Function GetScheduleList(ByVal _Filter As String) As DataTable
        Dim objDrugScheduleDAL As New DrugSchedulesDAL()
        Return (objDrugScheduleDAL.GetScheduleList(_Filter))
    End Function

    Public Function GetDosageList(ByVal _Filter As String) As DataTable
        Dim objDrugScheduleDAL As New DrugSchedulesDAL()
        Return (objDrugScheduleDAL.GetDosageList(_Filter))
    End Function

    ''' <summary>
    ''' The result is the Double produced by the DAL's SaveSchedule, and this layer neither checks
    ''' nor converts it.
    ''' </summary>
    Public Function SaveSchedule(_DrugSchedulesDto As DrugSchedulesDto) As Double
        Dim objDrugScheduleDAL As New DrugSchedulesDAL
        Return (objDrugScheduleDAL.SaveSchedule(_DrugSchedulesDto))
    End Function
    Public Function LoadSchedule(ByVal _Filter As String) As DataTable
        Dim objDrugScheduleDAL As New DrugSchedulesDAL()
        Return (objDrugScheduleDAL.LoadSchedule(_Filter))
    End Function
    Public Function DeleteSchedule(_Filter As String) As Boolean
        Dim objDrugScheduleDAL As New DrugSchedulesDAL()
        Return (objDrugScheduleDAL.DeleteSchedule(_Filter))
    End Function

    ''' <summary>
    ''' Takes two separate identifiers, doCode and IpNo, instead of a filter string, and passes them
    ''' to the DAL in that order.
    ''' </summary>
    Public Function GetSchedulingList(doCode As String, IpNo As String) As DataTable
        Dim objDrugScheduleDAL As New DrugSchedulesDAL()
        Return (objDrugScheduleDAL.GetSchedulingList(doCode, IpNo))
    End Function

    Public Function GetPrescribedMedicines(_DrugSchedulesDto As STA_ScheduleDto) As DataTable
        Dim objDrugScheduleDAL As New DrugSchedulesDAL()
        Return (objDrugScheduleDAL.GetPrescribedMedicines(_DrugSchedulesDto))
    End Function

    ''' <summary>
    ''' The start date, day count, start time and _NurSlno travel beside the DTO rather than inside
    ''' it, and they reach the DAL in the same order. _NoOfDays is a Double, so a fractional or zero
    ''' count is not rejected here.
    ''' </summary>
    Public Function SaveDrugSchedule(ByVal _DrugSchedulesDto As STA_ScheduleDto, ipNo As String, _StartDate As Date, _NoOfDays As Double, _StartTime As String, _NurSlno As String) As Boolean
        Dim objDrugScheduleDAL As New DrugSchedulesDAL()
        Return (objDrugScheduleDAL.SaveDrugSchedule(_DrugSchedulesDto, ipNo, _StartDate, _NoOfDays, _StartTime, _NurSlno))
    End Function

    Public Function DelDrugSchedule(ByVal _DrugSchedulesDto As STA_ScheduleDto) As Boolean
        Dim objDrugScheduleDAL As New DrugSchedulesDAL()
        Return (objDrugScheduleDAL.DelDrugSchedule(_DrugSchedulesDto))
    End Function

    Public Function GetSchedules(_DrugSchedulesDto As STA_ScheduleDto) As DataTable
        Dim objDrugScheduleDAL As New DrugSchedulesDAL()
        Return (objDrugScheduleDAL.GetSchedules(_DrugSchedulesDto))
    End Function

#End Region

End Class
