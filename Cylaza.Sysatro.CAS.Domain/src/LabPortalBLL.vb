' Serves the lab portal by forwarding work to LabPortalDAL. This covers user login and account
' upkeep, menu loading, dashboard counts, billing, reference doctors, sample number generation,
' barcode data, and sample dispatch, receipt, acceptance and rejection. Nearly every method goes
' through one DAL object held for the life of the BLL instance, and ValidateUser is the one that
' builds its own. GetPendingRequestCount is the only method with logic of its own: it combines two
' DAL reads and filters the rows in memory before counting them.
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.SqlDataLayer
Public Class LabPortalBLL
    ''' <summary>
    ''' Created once with the BLL and reused by every method except ValidateUser, so one BLL
    ''' instance shares a single DAL object across all its calls.
    ''' </summary>
    Dim _LabPoratlDAL As LabPortalDAL = New LabPortalDAL

#Region " User functions "
    ''' <summary>
    ''' Uses a new LabPortalDAL rather than the shared field, and the returned user DTO comes
    ''' straight from the DAL.
    ''' </summary>
    Public Function ValidateUser(ByVal UserName As String, ByVal Password As String) As LabPortalUserDto
        Dim labPortal As New LabPortalDAL
        Return labPortal.ValidateUser(UserName, Password)
    End Function

    Public Function getCurrentUserData(uscode As String) As LabPortalUserDto
        Return _LabPoratlDAL.getCurrentUserData(uscode)
    End Function

    ''' <summary>
    ''' ReportType defaults to "E" and MenuType to an empty string, and neither is checked before
    ''' forwarding.
    ''' </summary>
    Public Function GetMenuData(sModule As String, Optional ReportType As String = "E", Optional MenuType As String = "") As DataTable
        Return _LabPoratlDAL.GetMenuData(sModule, ReportType, MenuType)
    End Function

#End Region

    ''' <summary>
    ''' Returns a typed list of LpLabResultData rather than a DataTable, and bmcslno and pdcode
    ''' default to empty strings.
    ''' </summary>
    Public Function getLPLabResults(rhcode As String, fdate As DateTime, tdate As DateTime, Optional bmcslno As String = "", Optional pdcode As String = "") As List(Of LpLabResultData)
        Return _LabPoratlDAL.getLPLabResults(rhcode, fdate, tdate, bmcslno, pdcode)
    End Function



    ''' <summary>
    ''' DateFilterType defaults to "B" and the other optional filters default to empty strings; all
    ''' go to the DAL in the same order.
    ''' </summary>
    Public Function GetDataForResultPrint(ByVal FromDate As Date, ByVal ToDate As Date, ByVal RhCode As String, Optional ByVal PgCodes As String = "", Optional DateFilterType As String = "B", Optional sFilterDt As String = "", Optional sPtno As String = "") As DataTable
        Return _LabPoratlDAL.GetDataForResultPrint(FromDate, ToDate, RhCode, PgCodes, DateFilterType, sFilterDt, sPtno)
    End Function


    ''' <summary>
    ''' RHCode has no As clause, so it is typed Object and forwarded exactly as received.
    ''' </summary>
    Public Function GetLPHospital(ByVal RHCode) As DataTable
        Return _LabPoratlDAL.GetLPHospital(RHCode)
    End Function

    ''' <summary>
    ''' Returns a Long, whereas the ready, printed and pending test counts below return Integer.
    ''' </summary>
    Public Function GetTotalTest(ByVal ProcessDate As Date, ByVal RHCode As String) As Long
        Return _LabPoratlDAL.GetTotalTest(ProcessDate, RHCode)
    End Function

    Public Function GetTestRdyCnt(ByVal ProcessDate As Date, ByVal RHCode As String) As Integer
        Return _LabPoratlDAL.GetTestRdyCnt(ProcessDate, RHCode)
    End Function

    Public Function GetTestPrntCnt(ByVal ProcessDate As Date, ByVal RHCode As String) As Integer
        Return _LabPoratlDAL.GetTestPrntCnt(ProcessDate, RHCode)
    End Function

    Public Function GetDailyProCount(ByVal RHcode As String, ByVal DayType As String, ByVal ProcessDate As Date) As DataTable
        Return _LabPoratlDAL.GetDailyProCount(RHcode, DayType, ProcessDate)
    End Function
    ''' <summary>
    ''' Counts one day's procedure requests (ProcessDate is both start and end) that have detail
    ''' rows and whose SampleCount differs from ActualCount or is zero. HoCode is sent as the
    ''' hospital code to both DAL reads. Example: for requests A, B and C, B has no detail rows and
    ''' is dropped. A has SampleCount 2 and ActualCount 2, so it fails the filter. C has SampleCount
    ''' 0, so only C matches and the result is 1.
    ''' </summary>
    Public Function GetPendingRequestCount(ByVal ProcessDate As Date, HoCode As String, RhCode As String) As Integer
        Dim dtPending As DataTable
        Dim sSlnolist As String = ""
        Dim Pcount As Integer
        Dim dtRejectedSampledetails As DataTable
        Dim dtProcReq As New DataTable
        ' Starting from zero with an empty dtPending means a day with no requests, or none
        ' matching, returns 0.
        Pcount = 0
        ' Only the first four filters are passed, so the patient, mobile, clinic, sample and
        ' rejected filters take their empty defaults.
        dtProcReq = _LabPoratlDAL.GetPendingProcedureRequestsForSampleGeneration(RhCode, HoCode, ProcessDate, ProcessDate)
        dtRejectedSampledetails = New DataTable
        Dim lstRow As New List(Of DataRow)
        dtPending = New DataTable
        If dtProcReq.Rows.Count > 0 Then
            For Each drProcReq As DataRow In dtProcReq.Rows
                Dim str As String = ""
                ' Each serial number is wrapped in single quotes and sent on its own, so the
                ' details query runs once per request row.
                str = str & "'" & drProcReq("PR_SLNO").ToString & "'"
                ' sRejected is left at its empty default here.
                dtRejectedSampledetails = GetPendingproceduresDetails(str, HoCode, RhCode)
                ' Rows without details are only noted here, because removing from dtProcReq.Rows
                ' inside its own For Each would throw an InvalidOperationException.
                If dtRejectedSampledetails.Rows.Count <= 0 Then
                    lstRow.Add(drProcReq)
                End If
            Next
            ' Removal happens only after the enumeration above has finished.
            For Each drRow In lstRow
                dtProcReq.Rows.Remove(drRow)
            Next
            ' CopyToDataTable throws on an empty sequence, so the Select result is checked for at
            ' least one row first; the same filter expression is evaluated twice.
            If dtProcReq.Select("SampleCount<>ActualCount or SampleCount=0").Length > 0 Then dtPending = dtProcReq.Select("SampleCount<>ActualCount or SampleCount=0").CopyToDataTable()
        End If
        Pcount = dtPending.Rows.Count
        Return Pcount
    End Function

    Public Function SaveLPUserDetails(_LPUser As LabPortalUserDto) As Boolean
        Return _LabPoratlDAL.SaveLPUserDetails(_LPUser)
    End Function

    Public Function GetReferenceHospital(Optional MHCode As String = "") As DataTable
        Return _LabPoratlDAL.GetReferenceHospital(MHCode)
    End Function

    Public Function GetHospital() As DataTable
        Return _LabPoratlDAL.GetHospital()
    End Function

    Public Function GetLPUsers(Optional lpnSlNo As String = "", Optional filter As String = "") As DataTable
        Return _LabPoratlDAL.GetLPUsers(lpnSlNo, filter)
    End Function

    Public Function DeleteUser(lpnSlNo As String) As Boolean
        Return _LabPoratlDAL.DeleteUser(lpnSlNo)
    End Function

    ''' <summary>
    ''' Omitted dates arrive as DateTime.MinValue, since Nothing is a DateTime's default, and every
    ''' string filter defaults to empty.
    ''' </summary>
    Public Function GetTestcounts(refHospital As String, Optional Fromdate As DateTime = Nothing, Optional Todate As DateTime = Nothing, Optional type As String = "", Optional PatientId As String = "", Optional PatientName As String = "", Optional SampleId As String = "", Optional MobileNo As String = "", Optional RefClinicId As String = "") As DataTable
        Return _LabPoratlDAL.GetTestcounts(refHospital, Fromdate, Todate, type, PatientId, PatientName, SampleId, MobileNo, RefClinicId)
    End Function

    Public Function GetProcedureWisecounts(refHospital As String, Optional Fromdate As DateTime = Nothing, Optional Todate As DateTime = Nothing, Optional type As String = "") As DataTable
        Return _LabPoratlDAL.GetProcedureWisecounts(refHospital, Fromdate, Todate, type)
    End Function

    Public Function GetCancelTestcounts(refHospital As String, Optional Fromdate As DateTime = Nothing, Optional Todate As DateTime = Nothing, Optional type As String = "") As DataTable
        Return _LabPoratlDAL.GetCancelTestcounts(refHospital, Fromdate, Todate, type)
    End Function

    Public Function GetPendingTestcounts(refHospital As String, Optional Fromdate As DateTime = Nothing, Optional Todate As DateTime = Nothing, Optional type As String = "") As DataTable
        Return _LabPoratlDAL.GetPendingTestcounts(refHospital, Fromdate, Todate, type)
    End Function

    Public Function GetCompleatedTestcounts(refHospital As String, Optional Fromdate As DateTime = Nothing, Optional Todate As DateTime = Nothing, Optional type As String = "") As DataTable
        Return _LabPoratlDAL.GetCompleatedTestcounts(refHospital, Fromdate, Todate, type)
    End Function

    Public Function GetRequestcounts(refHospital As String, Optional Fromdate As DateTime = Nothing, Optional Todate As DateTime = Nothing, Optional PatientId As String = "", Optional PatientName As String = "", Optional SampleId As String = "", Optional MobileNo As String = "", Optional RefClinicId As String = "") As DataTable
        Return _LabPoratlDAL.GetRequestcounts(refHospital, Fromdate, Todate, PatientId, PatientName, SampleId, MobileNo, RefClinicId)
    End Function

    Public Function GetRejectedSamples(refHospital As String, Optional Fromdate As DateTime = Nothing, Optional Todate As DateTime = Nothing, Optional patientId As String = "", Optional PatientName As String = "", Optional SampleId As String = "", Optional MobileNo As String = "", Optional RefClinicId As String = "") As DataTable
        Return _LabPoratlDAL.GetRejectedSamples(refHospital, Fromdate, Todate, patientId, PatientName, SampleId, MobileNo, RefClinicId)
    End Function

    Public Function GetDailyProCountCompleted(ByVal RHcode As String) As DataTable
        Return _LabPoratlDAL.GetDailyProCountCompleted(RHcode)
    End Function


    Public Function GetTestPendingCnt(ByVal ProcessDate As Date, ByVal RHCode As String) As Integer
        Return _LabPoratlDAL.GetTestPendingCnt(ProcessDate, RHCode)
    End Function


    Public Function GetDailyProCountPending(ByVal RHcode As String) As DataTable
        Return _LabPoratlDAL.GetDailyProCountPending(RHcode)
    End Function

    Public Function GetTotalAmount(ByVal RHCode As String, ByVal DayType As String, ByVal ProcessDate As Date) As DataTable
        Return _LabPoratlDAL.GetTotalAmount(RHCode, DayType, ProcessDate)
    End Function

    Public Function GetCountCompPending(ByVal RHCode As String, ByVal DayType As String, ByVal ProcessDate As Date) As DataTable
        Return _LabPoratlDAL.GetCountCompPending(RHCode, DayType, ProcessDate)
    End Function

    Public Function GetTopTests(ByVal RHCode As String, ByVal DayType As String, ByVal ProcessDate As Date) As DataTable
        Return _LabPoratlDAL.GetTopTests(RHCode, DayType, ProcessDate)
    End Function

    Public Function GetCustomer(Optional rhcode As String = "") As DataTable
        Return _LabPoratlDAL.GetCustomer(rhcode)
    End Function

    Public Function AddCustomer(customerCode As String, referanceHospital As String) As Boolean
        Return _LabPoratlDAL.AddCustomer(customerCode, referanceHospital)
    End Function

    Public Function SaveNewPassword(_LpUser As LabPortalUserDto) As Boolean

        Return _LabPoratlDAL.SaveNewPassword(_LpUser)
    End Function


    Public Function LabBilling_GetProcedure(mhcode As String, Optional searchval As String = "") As DataTable
        Return _LabPoratlDAL.LabBilling_GetProcedure(mhcode, searchval)
    End Function


    ''' <summary>
    ''' A Sub, so nothing comes back to the caller beyond any exception the DAL raises.
    ''' RegenerateSlno defaults to an empty string.
    ''' </summary>
    Public Sub SaveBillingDetail(PR_Slno As String, _labBillingDtoList As List(Of LabBillingDto), Optional RegenerateSlno As String = "")
        _LabPoratlDAL.SaveBillingDetail(PR_Slno, _labBillingDtoList, RegenerateSlno)
    End Sub
    Public Function GetRefDoctor(rhcode As String, Optional filter As String = "", Optional DefaultDoctor As String = "") As DataTable
        Return _LabPoratlDAL.GetRefDoctor(rhcode, filter, DefaultDoctor)
    End Function

    ''' <summary>
    ''' Returns a DataTable rather than a Boolean, whatever the DAL hands back from the save.
    ''' </summary>
    Public Function SaveReferenceDoctor(_refDoctorDto As ReferenceDoctorDto) As DataTable
        Return _LabPoratlDAL.SaveReferenceDoctor(_refDoctorDto)
    End Function

    Public Function LP_PendingProc(_filter As String) As DataTable
        Return _LabPoratlDAL.LP_PendingProc(_filter)
    End Function

    Public Function GetSaved_procedures(slno As String, mhcode As String, rhcode As String) As DataTable
        Return _LabPoratlDAL.GetSaved_procedures(slno, mhcode, rhcode)
    End Function

    Public Function Load_Patientinfo(ptno As String, Optional mhcode As String = "") As DataTable
        Return _LabPoratlDAL.Load_Patientinfo(ptno, mhcode)
    End Function

    ''' <summary>
    ''' Also a Sub: the caller gets no result beyond any exception the DAL raises.
    ''' </summary>
    Public Sub CancelBill(PR_Slno As String)
        _LabPoratlDAL.CancelBill(PR_Slno)
    End Sub

    Public Function FillDefaultDoctor() As String
        Return _LabPoratlDAL.FillDefaultDoctor()
    End Function

    ''' <summary>
    ''' Exposes the full filter set that GetPendingRequestCount leaves at its defaults, with
    ''' sRejected defaulting to an empty string.
    ''' </summary>
    Public Function GetPendingProcedureRequestsForSampleGeneration(Rh_code As String, Mh_code As String, dFromDate As DateTime, dToDate As DateTime, Optional PatientNo As String = "", Optional PatientName As String = "", Optional MobileNo As String = "", Optional RefClinicMRNNo As String = "", Optional sSmcSlno As String = "", Optional sRejected As String = "") As DataTable
        Return _LabPoratlDAL.GetPendingProcedureRequestsForSampleGeneration(Rh_code, Mh_code, dFromDate, dToDate, PatientNo, PatientName, MobileNo, RefClinicMRNNo, sSmcSlno, sRejected)
    End Function

    ''' <summary>
    ''' Also called by GetPendingRequestCount, which passes one single-quoted serial number as slno.
    ''' </summary>
    Public Function GetPendingproceduresDetails(slno As String, mhcode As String, rhcode As String, Optional sRejected As String = "") As DataTable
        Return _LabPoratlDAL.GetPendingproceduresDetails(slno, mhcode, rhcode, sRejected)
    End Function

    ''' <summary>
    ''' The whole list goes to the DAL in one call, and the Boolean comes back from it unchanged.
    ''' </summary>
    Public Function GenerateMutliSampleNumber(SamplcollectionArray As List(Of SampleCollectionDto)) As Boolean
        Return _LabPoratlDAL.GenerateMutliSampleNumber(SamplcollectionArray)
    End Function

    Public Function GetSamples(prslno As String) As DataTable
        Return _LabPoratlDAL.GetSamples(prslno)
    End Function

    Public Function GetSampleDetails(smcslno As String) As DataTable
        Return _LabPoratlDAL.GetSampleDetails(smcslno)
    End Function

    Public Function SaveBarCodeData(SampleCollectionBarcode As List(Of SampleCollectionPrintDto)) As String
        Return _LabPoratlDAL.SaveBarCodeData(SampleCollectionBarcode)
    End Function
    Public Function GetBarcodeData(PrintId As String) As DataTable
        Return _LabPoratlDAL.GetBarcodeData(PrintId)
    End Function

    Public Function DeleteBarcodeData(PrintId As String)
        Return _LabPoratlDAL.DeleteBarcodeData(PrintId)
    End Function
    Public Function DeleteSampleNumber(SamplcollectionArray As List(Of SampleCollectionDto)) As Boolean
        Return _LabPoratlDAL.DeleteSampleNumber(SamplcollectionArray)
    End Function

    ''' <summary>
    ''' IsDispatched defaults to "N" and the other optional filters default to empty strings.
    ''' </summary>
    Public Function GetLabPendingDispatchDetails(FDate As Date, ToDate As Date, SelLbCode As String, MhCode As String, RhCode As String, Optional patientId As String = "", Optional PatientName As String = "", Optional SampleId As String = "", Optional MobileNo As String = "", Optional RefClinicId As String = "", Optional IsDispatched As String = "N") As DataTable
        Return _LabPoratlDAL.GetLabPendingDispatchDetails(FDate, ToDate, SelLbCode, MhCode, RhCode, patientId, PatientName, SampleId, MobileNo, RefClinicId, IsDispatched)
    End Function
    Public Function SaveTestDispatchMarking(DtoList As List(Of TestDeliveryMark)) As Boolean
        Return _LabPoratlDAL.SaveTestDispatchMarking(DtoList)
    End Function
    ''' <summary>
    ''' Mirrors the dispatch query's parameters, with sAccepted in place of IsDispatched and
    ''' defaulting to an empty string.
    ''' </summary>
    Public Function GetLabPendingReceiptDetails(FDate As Date, ToDate As Date, SelLbCode As String, MhCode As String, RhCode As String, Optional patientId As String = "", Optional PatientName As String = "", Optional SampleId As String = "", Optional MobileNo As String = "", Optional RefClinicId As String = "", Optional sAccepted As String = "") As DataTable
        Return _LabPoratlDAL.GetLabPendingReceiptDetails(FDate, ToDate, SelLbCode, MhCode, RhCode, patientId, PatientName, SampleId, MobileNo, RefClinicId, sAccepted)
    End Function

    Public Function SaveAcceptSample(DtoList As List(Of TestDeliveryMark)) As Boolean
        Return _LabPoratlDAL.SaveAcceptSample(DtoList)
    End Function

    ''' <summary>
    ''' One rejectReason, defaulting to an empty string, is sent along with the whole list.
    ''' </summary>
    Public Function SaveRejectSample(DtoList As List(Of TestDeliveryMark), Optional rejectReason As String = "") As Boolean
        Return _LabPoratlDAL.SaveRejectSample(DtoList, rejectReason)
    End Function
    ''' <summary>
    ''' PdCode defaults to an empty string, and the check itself happens in the DAL.
    ''' </summary>
    Public Function CheckIfSampleNoGenerated(PrSlNo As String, Optional PdCode As String = "") As Boolean
        Return _LabPoratlDAL.CheckIfSampleNoGenerated(PrSlNo, PdCode)
    End Function

    ''' <summary>
    ''' Takes the same TestDeliveryMark list type as SaveTestDispatchMarking and SaveAcceptSample.
    ''' </summary>
    Public Function RevertDispatchedSamples(DtoList As List(Of TestDeliveryMark)) As Boolean
        Return _LabPoratlDAL.RevertDispatchedSamples(DtoList)
    End Function

End Class
