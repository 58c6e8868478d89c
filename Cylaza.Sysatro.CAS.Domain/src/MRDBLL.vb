' Facade for medical-record queries and saves. Every method creates its own MRDDAL and hands its
' arguments straight to it, so no state is kept between calls and the methods can be called in any
' order. The optional defaults declared here (such as BlckDays = 100 or Type = "M") are always
' passed on explicitly, so these are the values the data layer sees when callers omit them. Only
' GetICDCodes changes an argument before forwarding it. Where the names differ, the data-layer
' method is named in the comment on that wrapper.
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.SqlDataLayer


Public Class MRDBLL
    ''' <summary>
    ''' Forwards to MRDDAL.GetPatientAsDt. The criteria string goes through untouched, so any
    ''' filtering or validation happens in the data layer.
    ''' </summary>
    Public Function RetrieveAsDt(_Criteria As String, UserCode As String, Optional Pattype As String = "") As DataTable
        Dim _dal As New MRDDAL()
        Return _dal.GetPatientAsDt(_Criteria, UserCode, Pattype)
    End Function

    ''' <summary>
    ''' With no argument, BlckDays arrives at the data layer as 100 and mhCode as an empty string.
    ''' </summary>
    Public Function GetPatientOPVisitDetails(PtNo As String, Optional mhCode As String = "", Optional BlckDays As Integer = 100) As DataTable
        Dim _dalMRd As New MRDDAL
        Return _dalMRd.GetPatientOPVisitDetails(PtNo, mhCode, BlckDays)
    End Function

    Public Function GetOPDiagnosis(ptNo As String, Optional DocCode As String = "", Optional VisitSlno As String = "", Optional mhCode As String = "") As DataTable
        Dim _Mrd As New MRDDAL
        Return _Mrd.GetOPDiagnosis(ptNo, DocCode, VisitSlno, mhCode)
    End Function

    Function GetPatientIpAdmissDetails(ptno As String, Optional mhCode As String = "", Optional BlckDays As Integer = 100) As DataTable
        Dim _dalmrd As New MRDDAL
        Return _dalmrd.GetPatientIpAdmissDetails(ptno, mhCode, BlckDays)
    End Function


    Function GetPatientIpDischargeDiagnosis(IpNo As String, _
                                            ptNo As String, _
                                            Optional doCode As String = "", _
                                            Optional mhCode As String = "") As DataTable
        Dim _dalmrd As New MRDDAL
        Return _dalmrd.GetPatientIpDischargeDiagnosis(IpNo, ptNo, doCode, mhCode)
    End Function

    ''' <summary>
    ''' Returns the data layer's String result unchanged. CheckMRDRights below returns a DataTable,
    ''' so callers of the two rights checks read their results differently.
    ''' </summary>
    Function CheckVerifyRights(ByVal HoCode As String, ByVal UserId As String, _
                                  ByVal sModule As String, ByVal UniqID As String) As String
        Dim _mrdDal As New MRDDAL
        Return _mrdDal.CheckVerifyRights(HoCode, UserId, sModule, UniqID)
    End Function

    Public Function CheckMRDRights(HoCode As String, _
                    UserId As String, _
                    sModule As String, _
                    MenuID As String) As DataTable
        Dim objMrdDAL As New MRDDAL
        Return objMrdDAL.CheckMRDRights(HoCode, UserId, sModule, MenuID)

    End Function
    ''' <summary>
    ''' The dashboard loaders below take no argument or a single type string and return whatever
    ''' table the data layer builds.
    ''' </summary>
    Public Function LoadTodayChartinChartout() As DataTable
        Dim _dalMRD As New MRDDAL
        Return _dalMRD.LoadTodayChartinChartout()

    End Function
    Public Function LoadYesterDaychartinPending(Type As String) As DataTable
        Dim _dalMRD As New MRDDAL
        Return _dalMRD.LoadYesterDaychartinPending(Type)

    End Function
    Public Function LoadVisitVsICD(type As String) As DataTable
        Dim _dalMRD As New MRDDAL
        Return _dalMRD.LoadVisitVsICD(type)
    End Function

    Public Function LoadWeeklychartinPending() As DataTable
        Dim _dalMRD As New MRDDAL
        Return _dalMRD.LoadWeeklychartinPending()
    End Function

    Public Function LoadMothlyChartinPending() As DataTable
        Dim _dalMRD As New MRDDAL
        Return _dalMRD.LoadMothlyChartinPending()

    End Function

    Public Function LoaddChartreqVSissue() As DataTable
        Dim _dalMRD As New MRDDAL
        Return _dalMRD.LoaddChartreqVSissue()

    End Function

    Public Function LoadDischargeVsICD(Type As String) As DataTable
        Dim _dalMRD As New MRDDAL
        Return _dalMRD.LoadDischargeVsICD(Type)
    End Function

    Public Function LoadChartOutDetails() As DataTable
        Dim _dalMRD As New MRDDAL
        Return _dalMRD.LoadChartOutDetails()

    End Function

    Public Function LoadDeptwiseChartOutDetails() As DataTable
        Dim _dalMRD As New MRDDAL
        Return _dalMRD.LoadDeptwiseChartOutDetails()
    End Function
    Function GetSpeciality(Optional ByVal sFilter As String = "") As DataTable
        Dim _dalmrd As New MRDDAL
        Return _dalmrd.GetSpeciality(sFilter)
    End Function
    Function GetRegion(Optional ByVal sFilter As String = "") As DataTable
        Dim _dalmrd As New MRDDAL
        Return _dalmrd.GetRegion(sFilter)
    End Function

    ''' <summary>
    ''' Callers pass the opposite of what the data layer receives for the favourites flag.
    ''' </summary>
    Function GetICDCodes(Optional ByVal DoCode As String = "", Optional ByVal bFavourites As Boolean = True,
                            Optional ByVal sIcdNameFilter As String = "", Optional ByVal sIcdCodeFilter As String = "",
                            Optional ByVal nRows As Integer = 0, Optional ByVal ICD_Version As String = "")
        ' The flag is negated before forwarding, so the default True reaches MRDDAL.GetICDCodes as
        ' False, and a caller passing False sends True.
        bFavourites = Not bFavourites
        Dim _dalmrd As New MRDDAL
        Return _dalmrd.GetICDCodes(DoCode, bFavourites, sIcdNameFilter, sIcdCodeFilter, nRows, ICD_Version)
    End Function
    ''' <summary>
    ''' Forwards to MRDDAL.GetDoctorlist.
    ''' </summary>
    Function GetDoctor(Optional ByVal sFilter As String = "") As DataTable
        Dim _dalmrd As New MRDDAL
        Return _dalmrd.GetDoctorlist(sFilter)
    End Function
    ''' <summary>
    ''' An omitted Date parameter defaults to Nothing, which in VB is Date.MinValue. That value is
    ''' forwarded as is, so the data layer gets 1/1/0001 rather than an empty value.
    ''' </summary>
    Public Function GetMissingChartList(Optional ByVal Fromdate As Date = Nothing, Optional ByVal Todate As Date = Nothing, Optional ByVal OpIp As String = "") As DataTable
        Return (New MRDDAL()).GetMissingChartList(Fromdate, Todate, OpIp)
    End Function
    ''' <summary>
    ''' Sort order and sort column are handed on as raw strings. Both default to empty, and neither
    ''' is checked here.
    ''' </summary>
    Public Function GetMissingChartSeldocList(Optional ByVal Fromdate As Date = Nothing, Optional ByVal Todate As Date = Nothing, Optional ByVal DoCode As String = "", Optional ByVal OpIp As String = "", Optional ByVal SortOrder As String = "", Optional ByVal SortColumn As String = "") As DataTable
        Return (New MRDDAL()).GetMissingChartSeldocList(Fromdate, Todate, DoCode, OpIp, SortOrder, SortColumn)
    End Function
    Function GetIPCStatusValue(InPatientCode As String) As String
        Dim _dalmrd As New MRDDAL
        Return _dalmrd.GetIPCStatusValue(InPatientCode)
    End Function
    Function GetDiscAnalysisTypeList(DiscStatusCode As String) As DataTable
        Dim _dalmrd As New MRDDAL
        Return _dalmrd.GetDiscAnalysisTypeList(DiscStatusCode)
    End Function
    Function GetDiscAnalysisTypeByCode(dtCode As String) As String
        Dim _dalmrd As New MRDDAL
        Return _dalmrd.GetDiscAnalysisTypeByCode(dtCode)
    End Function
    ''' <summary>
    ''' If ReleaseDate is omitted, it reaches the data layer as DateTime.MinValue. The Boolean
    ''' result comes straight from MRDDAL.
    ''' </summary>
    Function SaveDischargeAnalysisType(IpNo As String, DtCode As String, Optional ReleaseDate As DateTime = Nothing) As Boolean
        Dim _dalmrd As New MRDDAL
        Return _dalmrd.SaveDischargeAnalysisType(IpNo, DtCode, ReleaseDate)
    End Function
    Function GetMissingChartReasonList(Optional sFilter As String = "") As DataTable
        Dim _dalmrd As New MRDDAL
        Return _dalmrd.GetMissingchartReasonList(sFilter)
    End Function

    ''' <summary>
    ''' The whole list goes to the data layer in one call, and a single Boolean comes back for all
    ''' of it.
    ''' </summary>
    Function SaveMissingChart(_MisChartdtoList As List(Of MRDMissingChartDto)) As Boolean
        Dim _MrdDal As New MRDDAL
        Return _MrdDal.SaveMissingChart(_MisChartdtoList)
    End Function

    ''' <summary>
    ''' Unlike the other optional strings here, Type defaults to "M" rather than empty.
    ''' </summary>
    Function GetMRDOutlets(Optional SearchVal As String = "", Optional Type As String = "M", Optional Cmodule As String = "", Optional Oucode As String = "") As DataTable

        Dim _MRd As New MRDDAL
        Return _MRd.GetMRDOutlets(SearchVal, Type, Cmodule, Oucode)
    End Function

    Function CheckChartOutStatus(ptNo As String) As Boolean

        Dim _MRd As New MRDDAL
        Return _MRd.CheckChartOutStatus(ptNo)
    End Function

    ''' <summary>
    ''' Both identifiers are required, and the rows come back exactly as the data layer returns
    ''' them.
    ''' </summary>
    Function GetDeathDetails(PtNo As String, DrSlno As String) As DataTable
        Dim _Mrd As New MRDDAL
        Return _Mrd.GetDeathDetails(PtNo, DrSlno)
    End Function

End Class
