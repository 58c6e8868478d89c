' Fronts the chart request and chart-out workflow. It loads request, consultation, appointment and
' chart-out lists, saves and prints chart-out batches for three kinds of request rows, keeps chart
' remarks and descriptions, tracks patients, and stores or reads back print text. Every method
' creates its own MRDRequestChartListDAL and returns its result without changing it, so no state
' is shared and no call order is enforced here. Save and print are separate calls for the same DTO
' lists, and this class does not chain them.
#Region "Import"

Imports Cylaza.Sysatro.CAS.SqlDataLayer
Imports Cylaza.Sysatro.CAS.Core
Imports System.Data

#End Region

Public Class MRDRequestChartBLL

#Region "Function Declaration"

#Region "Get"

    ''' <summary>
    ''' SheduleDate is required. The DoCode, OutletCode and RequestedBy filters default to "" when
    ''' omitted.
    ''' </summary>
    Public Function LodRequestChartList(ByVal SheduleDate As Date, Optional ByVal DoCode As String = "", Optional ByVal OutletCode As String = "", Optional ByVal RequestedBy As String = "") As DataTable
        Dim MRDRequestChartListDAL As MRDRequestChartListDAL = New MRDRequestChartListDAL()

        Return MRDRequestChartListDAL.LodRequestChartList(SheduleDate, DoCode, OutletCode, RequestedBy)
    End Function

#Region "Get Doctors"

    Function GetDoctors(ByVal Word As String, Optional ByVal Reffhosp As String = "") As DataTable
        Dim MRDRequestChartListDAL As MRDRequestChartListDAL = New MRDRequestChartListDAL()

        Return MRDRequestChartListDAL.GetDoctors(Word)
    End Function



#End Region


#Region "Get Outlet"

    ''' <summary>
    ''' fromMRD defaults to False and is forwarded alongside the search word.
    ''' </summary>
    Function GetOutlet(ByVal Word As String, Optional ByVal Reffhosp As String = "", Optional ByVal fromMRD As Boolean = False) As DataTable
        Dim MRDRequestChartListDAL As MRDRequestChartListDAL = New MRDRequestChartListDAL()

        Return MRDRequestChartListDAL.GetOutlet(Word, fromMRD)
    End Function

#End Region


#Region "GetPending request Chart list"

    ''' <summary>
    ''' The schedule dates are strings that default to Nothing, not "". An omitted date therefore
    ''' reaches the DAL as a null reference, while an omitted ptno arrives as an empty string.
    ''' _LstConThrEmrInd defaults to False.
    ''' </summary>
    Public Function GetPendingRequestChart(Optional ByVal SheduleDate As String = Nothing, Optional ByVal SheduleToDate As String = Nothing, _
                                           Optional ByVal ptno As String = "", Optional ByVal _LstConThrEmrInd As Boolean = False) As DataTable


        Dim MRDRequestChartListDAL As MRDRequestChartListDAL = New MRDRequestChartListDAL()
        Return MRDRequestChartListDAL.GetPendingRequestChart(SheduleDate, SheduleToDate, ptno, _LstConThrEmrInd)


    End Function
#End Region

#Region "GetConsultation request Chart list"

    ''' <summary>
    ''' Forwards to GetConsultationRequestChartbyptno with all seven arguments in declaration order.
    ''' Every one is optional: dates default to Nothing, the other strings to "" and the flag to
    ''' False.
    ''' </summary>
    Public Function GetConsultationRequestChartbypat(Optional ByVal SheduleDate As String = Nothing, Optional ByVal SheduleToDate As String = Nothing, _
                                                         Optional ByVal ptno As String = "", _
                                                         Optional ByVal _sFilter As String = "", _
                                                         Optional ByVal _LstConThrEmrInd As Boolean = False, _
                                                         Optional ByVal sDoCode As String = "", _
                                                         Optional ByVal Outletcode As String = "") As DataTable
        Dim MRDRequestChartListDAL As MRDRequestChartListDAL = New MRDRequestChartListDAL()
        Return MRDRequestChartListDAL.GetConsultationRequestChartbyptno(SheduleDate, SheduleToDate, ptno, _sFilter, _LstConThrEmrInd, sDoCode, Outletcode)

    End Function

    ''' <summary>
    ''' Returns the visit date as a String produced by the DAL. ptno defaults to "".
    ''' </summary>
    Public Function GetVisitDate(Optional ByVal ptno As String = "") As String
        Dim MRDRequestChartListDAL As MRDRequestChartListDAL = New MRDRequestChartListDAL()
        Return MRDRequestChartListDAL.GetVisitDate(ptno)
    End Function

    ''' <summary>
    ''' Uses the same date convention as GetPendingRequestChart: omitted dates are passed as
    ''' Nothing.
    ''' </summary>
    Public Function GetMultipleVisit(Optional ByVal SheduleDate As String = Nothing, Optional ByVal SheduleToDate As String = Nothing, _
                                           Optional ByVal ptno As String = "") As DataTable
        Dim MRDRequestChartListDAL As MRDRequestChartListDAL = New MRDRequestChartListDAL()
        Return MRDRequestChartListDAL.GetMultipleVisit(SheduleDate, SheduleToDate, ptno)
    End Function

    ''' <summary>
    ''' Unlike the other list methods, both schedule dates are required here and no patient filter
    ''' is accepted.
    ''' </summary>
    Public Function GetConsultationRequestChart(ByVal SheduleDate As String, ByVal SheduleToDate As String) As DataTable
        Dim MRDRequestChartListDAL As MRDRequestChartListDAL = New MRDRequestChartListDAL()
        Return MRDRequestChartListDAL.GetConsultationRequestChart(SheduleDate, SheduleToDate)
    End Function


#End Region

#Region "Get Appointment Request Chart list"

    ''' <summary>
    ''' Takes the same optional arguments as GetPendingRequestChart, plus sDocode, which defaults to
    ''' "".
    ''' </summary>
    Public Function GetAppointmentChartRequest(Optional ByVal SheduleDate As String = Nothing, Optional ByVal SheduleToDate As String = Nothing, _
                                           Optional ByVal ptno As String = "", Optional ByVal _LstConThrEmrInd As Boolean = False, Optional ByVal sDocode As String = "") As DataTable
        Dim MRDRequestChartListDAL As MRDRequestChartListDAL = New MRDRequestChartListDAL()
        Return MRDRequestChartListDAL.GetAppointmentChartRequest(SheduleDate, SheduleToDate, ptno, _LstConThrEmrInd, sDocode)
    End Function

#End Region

#Region "Get Chart Out List"
    ''' <summary>
    ''' The public name differs from the DAL method: this calls LodChartOutList. vsttype and sDocode
    ''' default to "" and the dates default to Nothing.
    ''' </summary>
    Public Function ChartoutList(Optional ByVal SheduleDate As String = Nothing, Optional ByVal SheduleToDate As String = Nothing, _
                                                  Optional ByVal ptno As String = "", Optional ByVal vsttype As String = "", Optional ByVal sDocode As String = "") As DataTable
        Dim MRDRequestChartListDAL As MRDRequestChartListDAL = New MRDRequestChartListDAL()
        Return MRDRequestChartListDAL.LodChartOutList(SheduleDate, SheduleToDate, ptno, vsttype, sDocode)
    End Function
#End Region

#End Region

#Region "Save"

#Region "Save Pending Chart out"

    ''' <summary>
    ''' Saves the whole list of request rows in one DAL call. The Boolean reports the DAL's result
    ''' for the batch.
    ''' </summary>
    Function SavePendingChartout(ByVal _PendingChartout As List(Of MRDRequestChartDto)) As Boolean
        Dim MRDRequestChartListDAL As MRDRequestChartListDAL = New MRDRequestChartListDAL()
        Return MRDRequestChartListDAL.SavePendingChartout(_PendingChartout)
    End Function

#End Region

#Region "Save Consult Chart out"

    ''' <summary>
    ''' Consultation chart-out rows are MRDVisitChartDto records, saved in a single DAL call.
    ''' </summary>
    Function SaveConsultChartout(ByVal _PendingChartout As List(Of MRDVisitChartDto)) As Boolean
        Dim MRDRequestChartListDAL As MRDRequestChartListDAL = New MRDRequestChartListDAL()
        Return MRDRequestChartListDAL.SaveConsultChartout(_PendingChartout)
    End Function


#End Region

#Region "Save Appointment Chart Out"

    ''' <summary>
    ''' Appointment rows use MRDAdvancdeBookChartDto, the same type PrintAppointmentChartout
    ''' accepts, so one list can be passed to both.
    ''' </summary>
    Function SaveAppointmentChartout(ByVal _AppointmentChartout As List(Of MRDAdvancdeBookChartDto)) As Boolean
        Dim MRDRequestChartListDAL As MRDRequestChartListDAL = New MRDRequestChartListDAL()
        Return MRDRequestChartListDAL.SaveAppointmentChartout(_AppointmentChartout)
    End Function

#End Region

#End Region

#Region "Print"

#Region "Print Pending Chartout"

    ''' <summary>
    ''' Printing goes through its own DAL method, separate from SavePendingChartout. This class does
    ''' not call one from the other.
    ''' </summary>
    Function PrintPendingChartout(ByVal _PendingChartout As List(Of MRDRequestChartDto)) As Boolean
        Dim MRDRequestChartListDAL As MRDRequestChartListDAL = New MRDRequestChartListDAL()
        Return MRDRequestChartListDAL.PrintPendingChartout(_PendingChartout)
    End Function


#End Region

#Region "Print Consult Chartout"

    ''' <summary>
    ''' Print counterpart of SaveConsultChartout, taking the same MRDVisitChartDto list.
    ''' </summary>
    Function PrintConsultChartout(ByVal _PendingChartout As List(Of MRDVisitChartDto)) As Boolean
        Dim MRDRequestChartListDAL As MRDRequestChartListDAL = New MRDRequestChartListDAL()
        Return MRDRequestChartListDAL.PrintConsultChartout(_PendingChartout)
    End Function
#End Region

#Region "Print Appointment Chartout"

    Function PrintAppointmentChartout(ByVal _AppointmentChartout As List(Of MRDAdvancdeBookChartDto)) As Boolean
        Dim MRDRequestChartListDAL As MRDRequestChartListDAL = New MRDRequestChartListDAL()
        Return MRDRequestChartListDAL.PrintAppointmentChartout(_AppointmentChartout)
    End Function
#End Region

#Region "Print Consult Chartout"

    ''' <summary>
    ''' Takes no arguments and returns the DAL's consultation line-chart result typed as Object.
    ''' Callers must cast it to whatever type the DAL actually produces.
    ''' </summary>
    Function MRDChartLinePrint() As Object
        Dim MRDRequestChartListDAL As MRDRequestChartListDAL = New MRDRequestChartListDAL()
        Return MRDRequestChartListDAL.GetConsultationLineChart()
    End Function

#End Region

#End Region

#Region "Save"

#Region "Save Remarks Chart out"
    ''' <summary>
    ''' Remarks are saved as a batch of MRDRRemarksDto records in one call.
    ''' </summary>
    Function SaveRemarksChartout(ByVal _RemarksChartout As List(Of MRDRRemarksDto)) As Boolean
        Dim MRDRequestChartListDAL As MRDRequestChartListDAL = New MRDRequestChartListDAL()
        Return MRDRequestChartListDAL.SaveRemarksChartout(_RemarksChartout)
    End Function
#End Region

#Region "Get Remarks Chart out"
    ''' <summary>
    ''' Both filters default to "", so a call with no arguments forwards two empty strings.
    ''' </summary>
    Function GetRemarks(Optional ByVal slno As String = "", Optional ByVal docode As String = "") As DataTable

        Dim MRDRequestChartListDAL As MRDRequestChartListDAL = New MRDRequestChartListDAL()

        Return MRDRequestChartListDAL.GetRemarks(slno, docode)

    End Function

#End Region

#End Region

#Region "Get"

    ''' <summary>
    ''' The dates here are Date values rather than strings. Because Date is a value type, an omitted
    ''' date becomes DateTime.MinValue, not a null reference.
    ''' </summary>
    Function GetConsulationList(Optional ByVal SheduleDate As Date = Nothing, Optional ByVal SheduleToDate As Date = Nothing, Optional ByVal Patno As String = "", Optional ByVal DoCode As String = "", Optional ByVal OutletCode As String = "") As DataTable

        Dim MRDRequestChartListDAL As MRDRequestChartListDAL = New MRDRequestChartListDAL()

        Return MRDRequestChartListDAL.GetConsultationList(SheduleDate, SheduleToDate, Patno, DoCode, OutletCode)

    End Function

    ''' <summary>
    ''' BKSLNO arrives as a Double and is converted with CLng before the DAL call. CLng rounds to
    ''' the nearest whole number with ties to even: 12.5 becomes 12, 13.5 becomes 14 and 12.4
    ''' becomes 12. A value outside the Long range throws OverflowException.
    ''' </summary>
    Function GetPatientTrack(Optional ByVal ptno As String = "", Optional ByVal VisitDate As Date = Nothing, Optional ByVal vscslno As String = "", Optional ByVal BKSLNO As Double = 0.0) As DataTable

        Dim MRDRequestChartListDAL As MRDRequestChartListDAL = New MRDRequestChartListDAL()
        Return MRDRequestChartListDAL.GetPatientTrack(ptno, VisitDate, vscslno, CLng(BKSLNO))

    End Function
#End Region

    ''' <summary>
    ''' Assigns the result to the function name instead of using Return. The effect is the same: the
    ''' caller receives the DAL table.
    ''' </summary>
    Public Function GetPatientDetails(ByVal ptno As String, ByVal vsddate As Date) As DataTable
        Dim MRDRequestChartListDAL As MRDRequestChartListDAL = New MRDRequestChartListDAL()
        GetPatientDetails = MRDRequestChartListDAL.GetPatientDetails(ptno, vsddate)
    End Function

#Region "Save Chartout Description"

    ''' <summary>
    ''' VscSlno is required. Docode and Desc default to "" when omitted.
    ''' </summary>
    Function SaveChartDescription(ByVal VscSlno As String, Optional ByVal Docode As String = "", Optional ByVal Desc As String = "") As Boolean
        Dim MRDRequestChartListDAL As MRDRequestChartListDAL = New MRDRequestChartListDAL()
        Return MRDRequestChartListDAL.SaveChartDescription(VscSlno, Docode, Desc)
    End Function

#End Region

#Region "Get Patient Last Visit Details"

    Public Function GetPatientLastVisitDetails(ByVal ptno As String, ByVal _vscslno As String) As DataTable
        Dim MRDRequestChartListDAL As MRDRequestChartListDAL = New MRDRequestChartListDAL()

        Return MRDRequestChartListDAL.GetPatientLastVisitDetails(ptno, _vscslno)

    End Function

#End Region


#Region "SaveDosPrintFile"

    ''' <summary>
    ''' Stores the print string through the DAL and returns the Int64 the DAL produces.
    ''' GetDosPrintFile takes a key of the same type.
    ''' </summary>
    Function SaveDosPrintFile(ByVal _PrintString As String) As Int64

        Dim DOSDat As MRDRequestChartListDAL = New MRDRequestChartListDAL()

        Return DOSDat.SaveDosPrintFile(_PrintString)

    End Function


#End Region

#Region "GetDosPrintFile"

    ''' <summary>
    ''' Reads back stored print text for the given Int64 key.
    ''' </summary>
    Function GetDosPrintFile(ByVal _DpnSlno As Int64) As String

        Dim DOSDat As MRDRequestChartListDAL = New MRDRequestChartListDAL()

        Return DOSDat.GetDosPrintFile(_DpnSlno)

    End Function


#End Region
#Region "Get Doc Deppartment Name"
    ''' <summary>
    ''' Returns a single String for the given _Docode, straight from the DAL.
    ''' </summary>
    Public Function GetDocDepName(ByVal _Docode As String) As String

        Dim GetDocDep As MRDRequestChartListDAL = New MRDRequestChartListDAL()

        Return GetDocDep.GetDocDepName(_Docode)

    End Function
#End Region

#End Region

End Class
