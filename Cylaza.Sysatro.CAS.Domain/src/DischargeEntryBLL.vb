' Passes discharge-entry work from callers to a new DischargeEntryDAL instance created inside each
' method, and returns its DataTable, String or Boolean results unchanged. Only SaveDischargeEntry
' does work of its own: it runs the death-entry dto through ValidateDto, which rewrites every
' readable String property, before handing it and the other arguments to the data layer. The class
' has no fields, so calls share no state and can be made in any order. Lookups are keyed by IP
' number, patient number or a requisition serial number, depending on the method.
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.SqlDataLayer
Public Class DischargeEntryBLL
    ''' <summary>
    ''' Normalises the dto before saving. The optional isedit, ptno and reason default to False and
    ''' empty strings when omitted. The dto object passed in is changed in place, so the caller sees
    ''' the blanked and quote-doubled values afterwards, and the string the DAL returns comes back
    ''' as is.
    ''' </summary>
    Public Function SaveDischargeEntry(ByVal _deathEntryDto As DeathEntryDto, ByVal status As String, ByVal Uscode As String, ByVal ipno As String, ByVal Slno As String, ByVal Dischargedate As DateTime, ByVal docode As String, ByVal bdcode As String, ByVal mhcode As String, Optional ByVal isedit As Boolean = False, Optional ByVal ptno As String = "", Optional ByVal reason As String = "") As String
        Dim _data As New DischargeEntryDAL()
        ' Must run before the DAL call so the DAL receives no Nothing string properties and every
        ' apostrophe doubled. Only the dto gets this treatment; status, reason and the other
        ' string arguments are forwarded exactly as given.
        _deathEntryDto = ValidateDto(_deathEntryDto)
        Return _data.SaveDischargeEntry(_deathEntryDto, status, Uscode, ipno, Slno, Dischargedate, docode, bdcode, mhcode, isedit, ptno, reason)
    End Function
    ''' <summary>
    ''' Uses reflection to go through the public properties and changes only those whose type is
    ''' exactly String. Properties of any other type are left untouched.
    ''' </summary>
    Private Function ValidateDto(ByVal _dto As DTO) As DTO
        Dim _propertyInfo As Reflection.PropertyInfo
        For Each _propertyInfo In _dto.GetType().GetProperties()
            ' A readable String property holding Nothing is set to an empty string, so the DAL
            ' receives "" rather than Nothing for that field.
            If _propertyInfo.CanRead AndAlso _propertyInfo.PropertyType = GetType(System.String) AndAlso IsNothing(_propertyInfo.GetValue(_dto, Nothing)) Then
                _propertyInfo.SetValue(_dto, "", Nothing)
            ElseIf _propertyInfo.CanRead AndAlso _propertyInfo.PropertyType = GetType(System.String) Then
                _propertyInfo.SetValue(_dto, _propertyInfo.GetValue(_dto, Nothing).ToString.Replace("'", "''"), Nothing)
            End If
        Next
        ' Returns the same object it received, now modified, rather than a copy.
        Return _dto
    End Function
    ''' <summary>
    ''' Like every lookup below, builds a fresh DischargeEntryDAL for this single call and returns
    ''' the DAL's DataTable without filtering or checks. IpNo is not passed through ValidateDto.
    ''' </summary>
    Public Function GetAdmissionDetails(ByVal IpNo As String) As DataTable
        Dim _data As New Cylaza.Sysatro.CAS.SqlDataLayer.DischargeEntryDAL
        Return _data.GetAdmissionDetails(IpNo)
    End Function
    Public Function GetRmallDetails(ByVal IpNo As String) As DataTable
        Dim _data As New Cylaza.Sysatro.CAS.SqlDataLayer.DischargeEntryDAL
        Return _data.GetRmallDetails(IpNo)
    End Function
    ''' <summary>
    ''' The pharmacy, procedure and surgery requisition lookups from here come in pending, completed
    ''' and cancelled variants. Each is forwarded with the IP number to the DAL method of the same
    ''' name.
    ''' </summary>
    Public Function GetPendingPharmacyRequisitionDetails(ByVal IpNo As String) As DataTable
        Dim _data As New Cylaza.Sysatro.CAS.SqlDataLayer.DischargeEntryDAL
        Return _data.GetPendingPharmacyRequisitionDetails(IpNo)
    End Function
    Public Function GetCompletedPharmacyRequisitionDetails(ByVal IpNo As String) As DataTable
        Dim _data As New Cylaza.Sysatro.CAS.SqlDataLayer.DischargeEntryDAL
        Return _data.GetCompletedPharmacyRequisitionDetails(IpNo)
    End Function
    Public Function GetCancelledPharmacyRequisitionDetails(ByVal IpNo As String) As DataTable
        Dim _data As New Cylaza.Sysatro.CAS.SqlDataLayer.DischargeEntryDAL
        Return _data.GetCancelledPharmacyRequisitionDetails(IpNo)
    End Function
    Public Function GetPendingProcedureRequisitionDetails(ByVal IpNo As String) As DataTable
        Dim _data As New Cylaza.Sysatro.CAS.SqlDataLayer.DischargeEntryDAL
        Return _data.GetPendingProcedureRequisitionDetails(IpNo)
    End Function
    Public Function GetCompletedProcedureRequisitionDetails(ByVal IpNo As String) As DataTable
        Dim _data As New Cylaza.Sysatro.CAS.SqlDataLayer.DischargeEntryDAL
        Return _data.GetCompletedProcedureRequisitionDetails(IpNo)
    End Function
    Public Function GetCancelledProcedureRequisitionDetails(ByVal IpNo As String) As DataTable
        Dim _data As New Cylaza.Sysatro.CAS.SqlDataLayer.DischargeEntryDAL
        Return _data.GetCancelledProcedureRequisitionDetails(IpNo)
    End Function
    ''' <summary>
    ''' Pending surgery requisitions are split three ways, requested, acknowledged and scheduled,
    ''' each backed by its own DAL query rather than one query with a status argument.
    ''' </summary>
    Public Function GetPendingRequestedSurgeryRequisitionDetails(ByVal IpNo As String) As DataTable
        Dim _data As New Cylaza.Sysatro.CAS.SqlDataLayer.DischargeEntryDAL
        Return _data.GetPendingRequestedSurgeryRequisitionDetails(IpNo)
    End Function
    Public Function GetPendingAcknoledgedSurgeryRequisitionDetails(ByVal IpNo As String) As DataTable
        Dim _data As New Cylaza.Sysatro.CAS.SqlDataLayer.DischargeEntryDAL
        Return _data.GetPendingAcknoledgedSurgeryRequisitionDetails(IpNo)
    End Function
    Public Function GetPendingScheduledSurgeryRequisitionDetails(ByVal IpNo As String) As DataTable
        Dim _data As New Cylaza.Sysatro.CAS.SqlDataLayer.DischargeEntryDAL
        Return _data.GetPendingScheduledSurgeryRequisitionDetails(IpNo)
    End Function
    Public Function GetCompletedSurgeryRequisitionDetails(ByVal IpNo As String) As DataTable
        Dim _data As New Cylaza.Sysatro.CAS.SqlDataLayer.DischargeEntryDAL
        Return _data.GetCompletedSurgeryRequisitionDetails(IpNo)
    End Function
    Public Function GetCancelledSurgeryRequisitionDetails(ByVal IpNo As String) As DataTable
        Dim _data As New Cylaza.Sysatro.CAS.SqlDataLayer.DischargeEntryDAL
        Return _data.GetCancelledSurgeryRequisitionDetails(IpNo)
    End Function
    ''' <summary>
    ''' Returns the DAL's string unchanged; this class applies no interpretation to the status
    ''' value.
    ''' </summary>
    Public Function GetBilledStatus(IpNo As String) As String
        Dim _data As New Cylaza.Sysatro.CAS.SqlDataLayer.DischargeEntryDAL()
        Return _data.GetBilledStatus(IpNo)
    End Function
    ''' <summary>
    ''' The detail lookups from here to GetScheduledSurgeryRequisitionSurgeryDetails take a single
    ''' requisition serial number rather than an IP number.
    ''' </summary>
    Public Function GetPharmacyRequisitionPendingDetails(ByVal drslno As String) As DataTable
        Dim _data As New Cylaza.Sysatro.CAS.SqlDataLayer.DischargeEntryDAL()
        Return _data.GetPharmacyRequisitionPendingDetails(drslno)
    End Function
    Public Function GetProcedureRequisitionPendingDetails(ByVal prslno As String) As DataTable
        Dim _data As New Cylaza.Sysatro.CAS.SqlDataLayer.DischargeEntryDAL()
        Return _data.GetProcedureRequisitionPendingDetails(prslno)
    End Function
    ''' <summary>
    ''' Completed surgery requisitions have two separate detail queries on the same serial number,
    ''' one for the requested side and one for the surgery side.
    ''' </summary>
    Public Function GetCompletedSurgeryRequisitionRequestedDetails(ByVal srslno As String) As DataTable
        Dim _data As New Cylaza.Sysatro.CAS.SqlDataLayer.DischargeEntryDAL()
        Return _data.GetCompletedSurgeryRequisitionRequestedDetails(srslno)
    End Function
    Public Function GetCompletedSurgeryRequisitionSurgeryDetails(ByVal srslno As String) As DataTable
        Dim _data As New Cylaza.Sysatro.CAS.SqlDataLayer.DischargeEntryDAL()
        Return _data.GetCompletedSurgeryRequisitionSurgeryDetails(srslno)
    End Function
    Public Function GetRequestedSurgeryRequisitionSurgeryDetails(ByVal srslno As String) As DataTable
        Dim _data As New Cylaza.Sysatro.CAS.SqlDataLayer.DischargeEntryDAL()
        Return _data.GetRequestedSurgeryRequisitionSurgeryDetails(srslno)
    End Function
    Public Function GetScheduledSurgeryRequisitionSurgeryDetails(ByVal srslno As String) As DataTable
        Dim _data As New Cylaza.Sysatro.CAS.SqlDataLayer.DischargeEntryDAL()
        Return _data.GetScheduledSurgeryRequisitionSurgeryDetails(srslno)
    End Function
    'Now request Avilable case
    Public Function GetPendingPharmacyRequestDetails(ByVal ipno As String) As DataTable
        Dim _data As New Cylaza.Sysatro.CAS.SqlDataLayer.DischargeEntryDAL()
        Return _data.GetPendingPharmacyRequestDetails(ipno)
    End Function

    Public Function GetPendingProcedureRequestDetails(ByVal ipno As String) As DataTable
        Dim _data As New Cylaza.Sysatro.CAS.SqlDataLayer.DischargeEntryDAL()
        Return _data.GetPendingProcedureRequestDetails(ipno)
    End Function
    Public Function GetPendingSurgeryRequestDetails(ByVal ipno As String) As DataTable
        Dim _data As New Cylaza.Sysatro.CAS.SqlDataLayer.DischargeEntryDAL()
        Return _data.GetPendingSurgeryRequestDetails(ipno)
    End Function
    ''' <summary>
    ''' Returns the DAL's Boolean result as is. Slno, text and UserId are forwarded without the
    ''' quote doubling that SaveDischargeEntry applies to its dto.
    ''' </summary>
    Public Function CancelDischargeRequest(ByVal Slno As String, ByVal text As String, ByVal UserId As String) As Boolean
        Dim _data As New Cylaza.Sysatro.CAS.SqlDataLayer.DischargeEntryDAL()
        Return _data.CancelDischargeRequest(Slno, text, UserId)
    End Function
    ''' <summary>
    ''' Keyed by mhcode alone; the caller receives the whole table and decides from it whether an
    ''' entry already exists.
    ''' </summary>
    Public Function CheckingDuplicateSischargeEntry(ByVal mhcode As String) As DataTable
        Dim _data As New Cylaza.Sysatro.CAS.SqlDataLayer.DischargeEntryDAL()
        Return _data.CheckingDuplicateSischargeEntry(mhcode)
    End Function
    ''' <summary>
    ''' Unlike GetBilledStatus, which takes an IP number, this asks the DAL by patient number and a
    ''' date.
    ''' </summary>
    Public Function GettingBilledStatus(ByVal ptno As String, PtDate As Date) As String
        Dim _data As New Cylaza.Sysatro.CAS.SqlDataLayer.DischargeEntryDAL()
        Return _data.GettingBilledStatus(ptno, PtDate)
    End Function
    Public Function GettingDischargeIpNo(ByVal ptno As String) As String
        Dim _data As New Cylaza.Sysatro.CAS.SqlDataLayer.DischargeEntryDAL()
        Return _data.GettingDischargeIpNo(ptno)
    End Function
    ''' <summary>
    ''' ptno defaults to an empty string and _Applog to Nothing. Both are forwarded unchanged with
    ''' the user, IP, serial, bed and mhcode values to the DAL delete, whose Boolean is returned.
    ''' </summary>
    Public Function DeleteDischargeEntry(ByVal Uscode As String, ByVal ipno As String, ByVal Slno As String, ByVal bdcode As String, ByVal mhcode As String, Optional ByVal ptno As String = "", Optional ByVal _Applog As ApplogDto = Nothing) As Boolean
        Dim _data As New Cylaza.Sysatro.CAS.SqlDataLayer.DischargeEntryDAL()
        Return _data.DeleteDischargeEntry(Uscode, ipno, Slno, bdcode, mhcode, ptno, _Applog)
    End Function
    ''' <summary>
    ''' Takes no argument and returns the DAL's parameter table as is.
    ''' </summary>
    Public Function GetIpParamDetails() As DataTable
        Dim _data As New Cylaza.Sysatro.CAS.SqlDataLayer.DischargeEntryDAL
        Return _data.GetIpParamDetails()
    End Function
    ''' <summary>
    ''' CheckIsBilled and CheckIsBilledByUser both take only the IP number and differ only in which
    ''' DAL query they call.
    ''' </summary>
    Public Function CheckIsBilled(ByVal ipno As String) As DataTable
        Dim _data As New Cylaza.Sysatro.CAS.SqlDataLayer.DischargeEntryDAL()
        Return _data.CheckIsBilled(ipno)
    End Function
    Public Function CheckIsBilledByUser(ByVal ipno As String) As DataTable
        Dim _data As New Cylaza.Sysatro.CAS.SqlDataLayer.DischargeEntryDAL()
        Return _data.CheckIsBilledByUser(ipno)
    End Function
    ''' <summary>
    ''' The serial number comes back as a string straight from the DAL, with no check for an empty
    ''' or missing value here.
    ''' </summary>
    Public Function GetDrSlNoForDeletion(ByVal ipno As String) As String
        Dim _data As New Cylaza.Sysatro.CAS.SqlDataLayer.DischargeEntryDAL()
        Return _data.GetDrSlNoForDeletion(ipno)
    End Function
    Public Function CheckDischargeStartFromOP(ByVal ipno As String) As String
        Dim _data As New Cylaza.Sysatro.CAS.SqlDataLayer.DischargeEntryDAL()
        Return _data.CheckDischargeStartFromOP(ipno)
    End Function
    Public Function GetCleaningStatus(ByVal IpNo As String) As DataTable
        Dim _data As New Cylaza.Sysatro.CAS.SqlDataLayer.DischargeEntryDAL
        Return _data.GetCleaningStatus(IpNo)
    End Function
    ''' <summary>
    ''' Needs both the patient number and the IP number, passed to the DAL in that order.
    ''' </summary>
    Public Function GetDmcSlnoForIPPATIENT(ByVal ptno As String, ByVal ipno As String) As String
        Dim _data As New Cylaza.Sysatro.CAS.SqlDataLayer.DischargeEntryDAL
        Return _data.GetDmcSlnoForIPPATIENT(ptno, ipno)
    End Function
    Public Function GetTransblcklogCountDetails(ByVal ipno As String) As String
        Dim _data As New Cylaza.Sysatro.CAS.SqlDataLayer.DischargeEntryDAL()
        Return _data.GetTransblcklogCountDetails(ipno)
    End Function
    ''' <summary>
    ''' Keyed by IP number, while GetDeathDate and CheckDeathOfPatient below use the patient number
    ''' instead.
    ''' </summary>
    Public Function GetDeathDateDetails(ByVal ipno As String) As String
        Dim _data As New Cylaza.Sysatro.CAS.SqlDataLayer.DischargeEntryDAL
        Return _data.GetDeathDateDetails(ipno)
    End Function
    Public Function GetDeathDate(ByVal ptno As String) As String
        Dim _data As New Cylaza.Sysatro.CAS.SqlDataLayer.DischargeEntryDAL
        Return _data.GetDeathDate(ptno)
    End Function
    Public Function CheckDeathOfPatient(ByVal Pt_No As String) As String
        Dim _data As New Cylaza.Sysatro.CAS.SqlDataLayer.DischargeEntryDAL
        Return _data.CheckDeathOfPatient(Pt_No)
    End Function
    ''' <summary>
    ''' Food and beverage requisitions have only a pending lookup here, with no completed or
    ''' cancelled counterparts.
    ''' </summary>
    Public Function GetPendingFandBRequisitionDetails(ByVal Ip_no As String) As DataTable
        Dim _data As New Cylaza.Sysatro.CAS.SqlDataLayer.DischargeEntryDAL
        Return _data.GetPendingFandBRequisitionDetails(Ip_no)
    End Function
    ''' <summary>
    ''' Pharmacy refund requisitions mirror the pharmacy lookups above: pending, completed and
    ''' cancelled by IP number, then a pending-request list and a per-serial-number detail lookup.
    ''' </summary>
    Public Function GetPendingPharmacyRefundRequisitionDetails(ByVal IpNo As String) As DataTable
        Dim _data As New Cylaza.Sysatro.CAS.SqlDataLayer.DischargeEntryDAL
        Return _data.GetPendingPharmacyRefundRequisitionDetails(IpNo)
    End Function
    Public Function GetCompletedPharmacyRefundRequisitionDetails(ByVal IpNo As String) As DataTable
        Dim _data As New Cylaza.Sysatro.CAS.SqlDataLayer.DischargeEntryDAL
        Return _data.GetCompletedPharmacyRefundRequisitionDetails(IpNo)
    End Function
    Public Function GetCancelledPharmacyRefundRequisitionDetails(ByVal IpNo As String) As DataTable
        Dim _data As New Cylaza.Sysatro.CAS.SqlDataLayer.DischargeEntryDAL
        Return _data.GetCancelledPharmacyRefundRequisitionDetails(IpNo)
    End Function
    ''' <summary>
    ''' Pairs with GetPendingPharmacyRequestDetails, with the same IP-number argument but a separate
    ''' DAL query for refunds.
    ''' </summary>
    Public Function GetPendingPharmacyRefundRequestDetails(ByVal ipno As String) As DataTable
        Dim _data As New Cylaza.Sysatro.CAS.SqlDataLayer.DischargeEntryDAL()
        Return _data.GetPendingPharmacyRefundRequestDetails(ipno)
    End Function
    ''' <summary>
    ''' Takes a requisition serial number, like GetPharmacyRequisitionPendingDetails, rather than an
    ''' IP number.
    ''' </summary>
    Public Function GetPharmacyRefundRequisitionPendingDetails(ByVal drslno As String) As DataTable
        Dim _data As New Cylaza.Sysatro.CAS.SqlDataLayer.DischargeEntryDAL()
        Return _data.GetPharmacyRefundRequisitionPendingDetails(drslno)
    End Function
End Class
