' Exposes chart check-in, check-out, tracking and lookup operations. Each method constructs a
' ChartmovementDAL inline, calls it once and returns its result directly, so nothing is cached
' between calls. Save methods take a list of ChartmovementDto plus a user code and an optional
' code that defaults to an empty string. Lookups return DataTable, Int32, String or Boolean values
' straight from the data layer.
Imports System
Imports System.Data
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.SqlDataLayer
Public Class ChartmovementBLL
    ''' <summary>
    ''' The whole list goes to the data layer in one call. _mhCode defaults to an empty string when
    ''' omitted.
    ''' </summary>
    Public Function SaveCheckIn(ByVal _chartmovementlist As List(Of ChartmovementDto), ByVal _userode As String, Optional ByVal _mhCode As String = "") As Boolean
        Return New ChartmovementDAL().SaveCheckIn(_chartmovementlist, _userode, _mhCode)
    End Function
    ''' <summary>
    ''' Forwards to LodChartOutList, whose name differs from this one. Omitted dates arrive as
    ''' Nothing, which for Date is Date.MinValue. For example, calling with only ptno passes
    ''' MinValue for both range ends.
    ''' </summary>
    Public Function ChartoutList(Optional ByVal SheduleDate As Date = Nothing, Optional ByVal SheduleToDate As Date = Nothing, Optional ByVal ptno As String = "", Optional ByVal docode As String = "") As DataTable
        Return New ChartmovementDAL().LodChartOutList(SheduleDate, SheduleToDate, ptno, docode)
    End Function
    ''' <summary>
    ''' listtype is required and goes first. The date range and ptno follow with the same Nothing
    ''' and empty-string defaults as ChartoutList.
    ''' </summary>
    Public Function LodCheckinList(ByVal listtype As String, Optional ByVal SheduleDate As Date = Nothing, Optional ByVal SheduleToDate As Date = Nothing, Optional ByVal ptno As String = "") As DataTable
        Return New ChartmovementDAL().LodCheckinList(listtype, SheduleDate, SheduleToDate, ptno)
    End Function
    Public Function GetGeneralOutLets(Optional ByVal _FIlter As String = "") As DataTable
        Return New ChartmovementDAL().GetGeneralOutLets(_FIlter)
    End Function
    ''' <summary>
    ''' Matches SaveCheckIn but adds the required type argument, which is forwarded between the user
    ''' code and _mhCode.
    ''' </summary>
    Public Function SaveCheckOut(ByVal _chartmovementlist As List(Of ChartmovementDto), ByVal _userode As String, ByVal type As String, Optional ByVal _mhCode As String = "") As Boolean
        Return New ChartmovementDAL().SaveCheckOut(_chartmovementlist, _userode, type, _mhCode)
    End Function
    Public Function TrackChartDiagram(ByVal ptno As String, ByVal refno As String) As DataTable
        Return New ChartmovementDAL().TrackChartDiagram(ptno, refno)
    End Function
    ''' <summary>
    ''' _LstConThrEmrInd defaults to False and is passed on as the second argument.
    ''' </summary>
    Public Function LoadChartdetailsbyptno(ByVal ptno As String, Optional ByVal _LstConThrEmrInd As Boolean = False) As DataTable
        Return New ChartmovementDAL().LoadChartdetailsbyptno(ptno, _LstConThrEmrInd)
    End Function
    Public Function LoadDoctor(ByVal ptno As String, ByVal visitdate As DateTime, ByVal oucode As String) As DataTable
        Return New ChartmovementDAL().LoadDoctor(ptno, visitdate, oucode)
    End Function
    ''' <summary>
    ''' The Int32 from the data layer is returned without interpretation, so its meaning is defined
    ''' there.
    ''' </summary>
    Public Function CheckOutletmap(ByVal docode As String, ByVal oucode As String) As Int32
        Return New ChartmovementDAL().CheckOutletmap(docode, oucode)
    End Function
    Public Function FillDoctor() As DataTable
        Return New ChartmovementDAL().FillDoctor()
    End Function
    ''' <summary>
    ''' refno is optional here, unlike TrackChartDiagram, and defaults to an empty string.
    ''' </summary>
    Public Function IPTrackChartDiagram(ByVal ptno As String, Optional ByVal refno As String = "") As DataTable
        Return New ChartmovementDAL().IPTrackChartDiagram(ptno, refno)
    End Function
    Public Function CheckIPOP(ByVal ptno As String) As Int32
        Return New ChartmovementDAL().CheckIPOP(ptno)
    End Function
    ''' <summary>
    ''' The string returned is whatever ChartmovementDAL.GetIPno produces for ptno; no fallback is
    ''' applied.
    ''' </summary>
    Public Function GetIPno(ByVal ptno As String) As String
        Return New ChartmovementDAL().GetIPno(ptno)
    End Function
    Public Function Loadhelpdesk(ByVal ptno As String, ByVal visitdate As DateTime, ByVal oucode As String) As DataTable
        Return New ChartmovementDAL().Loadhelpdesk(ptno, visitdate, oucode)
    End Function
    ''' <summary>
    ''' Outdate defaults to Nothing, which is Date.MinValue, and refno defaults to an empty string.
    ''' </summary>
    Public Function WaitngforCheckinTrack(ByVal ptno As String, Optional ByVal refno As String = "", Optional ByVal Outdate As Date = Nothing) As DataTable
        Return New ChartmovementDAL().WaitngforCheckinTrack(ptno, refno, Outdate)
    End Function
    Public Function PreviousChartoutDates(ByVal ptno As String) As DataTable
        Return New ChartmovementDAL().PreviousChartoutDates(ptno)
    End Function

    ''' <summary>
    ''' Both schedule dates default to Date.MinValue and docode to an empty string, forwarded in
    ''' that order.
    ''' </summary>
    Public Function GetPatientCharout(Optional ByVal SheduleDate As Date = Nothing, Optional ByVal SheduleToDate As Date = Nothing, Optional ByVal docode As String = "") As DataTable
        Return New ChartmovementDAL().GetPatientCharout(SheduleDate, SheduleToDate, docode)
    End Function
    Public Function SavePatientAnalysis(ByVal _MrdPatient As List(Of MRDPatientAnalysisDto)) As Boolean
        Return New ChartmovementDAL().SavePatientAnalysis(_MrdPatient)
    End Function

    ''' <summary>
    ''' Returns the data layer's Boolean for the four given keys, all of which are required.
    ''' </summary>
    Public Function GetLastCheckin(ByVal PtNo As String, ByVal VscSlno As String, ByVal Type As String, ByVal DoCode As String) As Boolean
        Return New ChartmovementDAL().GetLastCheckin(PtNo, VscSlno, Type, DoCode)
    End Function
End Class
