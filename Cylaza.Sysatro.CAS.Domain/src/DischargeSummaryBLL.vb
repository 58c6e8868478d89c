' Forwards discharge summary requests to DischargeSummaryDAL. Every method creates a fresh
' DischargeSummaryDAL, passes its own arguments through unchanged and in the same order, and
' returns whatever that call returns. The class has no fields, so calls share no state through it
' and it requires no particular call order. Nothing here validates input or catches exceptions, so
' empty or Nothing arguments reach the data layer as given, and any error raised there propagates
' to the caller.
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.SqlDataLayer
''' <summary>
''' Holds no state, and each method builds its own data layer object, so a single instance can be
''' reused across any number of calls.
''' </summary>
Public Class DischargeSummaryBLL

    ''' <summary>
    ''' SlNo defaults to 0 when omitted, and that 0 is passed on as is, so any special meaning it
    ''' has is decided by the data layer.
    ''' </summary>
    Function GetDischargeTemplate(ByVal Dpcode As String, Optional ByVal SlNo As Integer = 0) As DataTable
        Dim _disTemppalteDal As New DischargeSummaryDAL
        Return _disTemppalteDal.GetDischargeTemplate(Dpcode, SlNo)
    End Function

    ''' <summary>
    ''' Takes the same arguments as GetDischargeTemplate but calls the data layer's report query;
    ''' each call uses a new DAL object, so nothing is cached between the two methods.
    ''' </summary>
    Function GetDischargeReport(ByVal Dpcode As String, Optional ByVal SlNo As Integer = 0) As DataTable
        Dim _disTemppalteDal As New DischargeSummaryDAL
        Return _disTemppalteDal.GetDischargeReport(Dpcode, SlNo)
    End Function


    Function GetDepartment() As DataTable
        Dim _disDal As New DischargeSummaryDAL
        Return _disDal.GetDepartment
    End Function

    ''' <summary>
    ''' Do_code is forwarded untouched, and a blank or Nothing code is not rejected here.
    ''' </summary>
    Function GetDepartmentCode(ByVal Do_code As String) As DataTable
        Dim _disDal As New DischargeSummaryDAL
        Return _disDal.GetDepartmentCode(Do_code)
    End Function

    ''' <summary>
    ''' Mode is a Char whose default comes from an empty string literal; whatever value results is
    ''' handed on, and only the data layer interprets it.
    ''' </summary>
    Function SaveEditDischargeTemp(ByVal _DischargeDto As DischargeSummaryDto, _
                              Optional ByVal Mode As Char = "") As Boolean
        Dim _DischargeDal As New DischargeSummaryDAL
        Return _DischargeDal.SaveEditDischargeTemp(_DischargeDto, Mode)
    End Function
    ''' <summary>
    ''' The report counterpart of SaveEditDischargeTemp; the data layer's Boolean is returned
    ''' unchanged, so False is the only failure signal apart from an exception.
    ''' </summary>
    Function SaveEditDischargeTempRpt(ByVal _DischargeDto As DischargeSummaryDto, _
                               Optional ByVal Mode As Char = "") As Boolean
        Dim _DischargeDal As New DischargeSummaryDAL
        Return _DischargeDal.SaveEditDischargeTempRpt(_DischargeDto, Mode)
    End Function
    ''' <summary>
    ''' The whole list goes to the data layer in a single call, and an empty list or Nothing is
    ''' forwarded without any check.
    ''' </summary>
    Function SaveDischargeRpt(ByVal _DischargeDto As List(Of DischargeSummaryDto), _
                           Optional ByVal Mode As Char = "") As Boolean
        Dim _DischargeDal As New DischargeSummaryDAL
        Return _DischargeDal.SaveDischargeRpt(_DischargeDto, Mode)
    End Function

    ''' <summary>
    ''' The seven arguments are passed by position in declared order; DpCode, _sFilter, type,
    ''' Predesc and sIpNo are all strings, so reordering parameters here or in the data layer would
    ''' still compile but would send values to the wrong places.
    ''' </summary>
    Function GetDischargeTemp(ByVal DpCode As String, _
                               Optional ByVal _sFilter As String = "", _
                               Optional ByVal type As String = "", Optional ByVal Predesc As String = "", _
                               Optional ByVal _DeatSumOnly As Boolean = False, Optional ByVal sIpNo As String = "", _
                                 Optional ByVal nDtnSlno As Integer = 0) As DataTable
        Dim _DischargeDal As New DischargeSummaryDAL
        Return _DischargeDal.GetDischargeTemp(DpCode, _sFilter, type, Predesc, _DeatSumOnly, sIpNo, nDtnSlno)
    End Function

    ''' <summary>
    ''' No return type is declared, so under VB rules callers receive the data layer's result typed
    ''' as Object and must cast it themselves.
    ''' </summary>
    Function SearchDisSumColumn(ByVal _ColumnName As String)

        Dim _intra As New DischargeSummaryDAL
        Return _intra.SearchDisSumColumn(_ColumnName)
    End Function

    ''' <summary>
    ''' Dvslno comes first and dpcode second, the reverse of the code-then-number order in
    ''' GetDischargeTemplate; both are strings, so the compiler would not catch swapped arguments.
    ''' </summary>
    Function DeleteDischargeTemp(ByVal Dvslno As String, ByVal dpcode As String) As Boolean
        Dim _DischargeDal As New DischargeSummaryDAL
        Return _DischargeDal.DeleteDischargeTemp(Dvslno, dpcode)
    End Function

    ''' <summary>
    ''' The eight arguments go on in declared order. Dsslno is a Long defaulting to 0, CvSlno and
    ''' TrSlno default to empty strings, and NewMode travels alongside Mode, with both interpreted
    ''' only by the data layer.
    ''' </summary>
    Function SaveEditDisSummaryDetails(ByVal _dischargeListDto As List(Of DischargeSummaryTransDto), ByVal ip_no As String, ByVal do_code As String, _
                                       Optional ByVal Mode As String = "", Optional ByVal CvSlno As String = "", Optional ByVal TrSlno As String = "", Optional ByVal Dsslno As Long = 0, Optional ByVal NewMode As String = "") As Boolean
        Dim _DischargeDal As New DischargeSummaryDAL
        Return _DischargeDal.SaveEditDisSummaryDetails(_dischargeListDto, ip_no, do_code, Mode, CvSlno, TrSlno, Dsslno, NewMode)
    End Function

    ''' <summary>
    ''' Like SaveEditDisSummaryDetails but without do_code or NewMode, so the data layer call takes
    ''' six arguments instead of eight.
    ''' </summary>
    Function SaveEditDischargeSummary(ByVal _dischargeListDto As List(Of DischargeSummaryTransDto), ByVal ip_no As String, _
                                      Optional ByVal Mode As String = "", Optional ByVal CvSlno As String = "", Optional ByVal TrSlno As String = "", Optional ByVal Dsslno As Long = 0) As Boolean
        Dim _DischargeDal As New DischargeSummaryDAL
        Return _DischargeDal.SaveEditDischargeSummary(_dischargeListDto, ip_no, Mode, CvSlno, TrSlno, Dsslno)

    End Function

    ''' <summary>
    ''' Here ds_slno is a string, while other methods take Dsslno as a Long, so callers must convert
    ''' the number to text before calling.
    ''' </summary>
    Function GetDisSummaryDetl(ByVal ip_no As String, ByVal ds_slno As String, Optional ByVal dtnslno As Integer = 0) As DataTable
        Dim _Intra As New DischargeSummaryDAL
        Return _Intra.GetDisSummaryDetl(ip_no, ds_slno, dtnslno)
    End Function

    Function GetDischargeSummary(ByVal ip_no As String, _
                                Optional ByVal CVSLno As String = "", _
                               Optional ByVal TrSlno As String = "", _
                               Optional ByVal DoCode As String = "") As DataTable
        Dim _DischargeDal As New DischargeSummaryDAL
        Return _DischargeDal.GetDischargeSummary(ip_no, CVSLno, TrSlno, DoCode)
    End Function

    Function GetIPadmissDischarge(ByVal ip_no As String) As DataTable
        Dim _DischargeDal As New DischargeSummaryDAL
        Return _DischargeDal.GetIPadmissDischarge(ip_no)
    End Function

    Function GetUnitDetails(ByVal DoCode As String) As DataTable
        Dim _DischargeDal As New DischargeSummaryDAL
        Return _DischargeDal.GetUnitDetails(DoCode)
    End Function

    ''' <summary>
    ''' DSSlno defaults to 0 and is forwarded as given; no lookup happens here.
    ''' </summary>
    Function GetDischargeDate(ByVal ptno As String, Optional ByVal DSSlno As Long = 0) As DataTable
        Dim _DischargeDal As New DischargeSummaryDAL
        Return _DischargeDal.GetDischargeDate(ptno, DSSlno)
    End Function
    ''' <summary>
    ''' Calls the data layer method SaveCancelDischargeApproval, whose name differs from this one.
    ''' Mode is required, and IPNo, _Trslno and _Cvslno follow in that order.
    ''' </summary>
    Function SaveorCancelDischargeApproval(ByVal _disSummaryDto As DischargeSummaryDto, _
                                     ByVal Mode As String, _
                               Optional ByVal IPNo As String = "", Optional ByVal _Trslno As String = "", _
                               Optional ByVal _Cvslno As String = "") As Boolean

        Dim _DischargeDal As New DischargeSummaryDAL
        Return _DischargeDal.SaveCancelDischargeApproval(_disSummaryDto, Mode, IPNo, _Trslno, _Cvslno)
    End Function

    ''' <summary>
    ''' Calls the data layer's ValidateUpdatePassword, passing Password as an ordinary string
    ''' argument and returning the Boolean outcome unchanged.
    ''' </summary>
    Function ValidateUpdateDocPassword(ByVal DoCode As String, ByVal Password As String, ByVal DSSLNo As String) As Boolean
        Dim _DischargeDal As New DischargeSummaryDAL
        Return _DischargeDal.ValidateUpdatePassword(DoCode, Password, DSSLNo)
    End Function

    ''' <summary>
    ''' The thirteen arguments go through in declared order, and omitted ones are sent as their
    ''' defaults: both list flags "N", MHCODE empty, ListCount 50, PageNumber 1, DisHour 0 and
    ''' Admitpatonly "N". A call with only the six required values therefore sends PageNumber 1 and
    ''' ListCount 50.
    ''' </summary>
    Function SearchDischargeSummary(ByVal PtNo As String, ByVal DoCode As String, _
                                  ByVal AdmitFrom As Date, ByVal AdmitTo As Date, ByVal DischargeFrom As Date, ByVal DischargeTo As Date, _
                                   Optional ByVal showReferenceDisSumList As String = "N", Optional ByVal showTrnsDisSumList As String = "N", Optional ByVal MHCODE As String = "", _
                                   Optional ByVal ListCount As Integer = 50, Optional ByVal PageNumber As Integer = 1, Optional ByVal DisHour As Integer = 0, _
                                   Optional ByVal Admitpatonly As String = "N") As DataTable
        Dim _DischargeDal As New DischargeSummaryDAL
        Return _DischargeDal.SearchDischargeSummary(PtNo, DoCode, AdmitFrom, AdmitTo, DischargeFrom, DischargeTo, showReferenceDisSumList, showTrnsDisSumList, MHCODE, ListCount, PageNumber, DisHour, Admitpatonly)
    End Function

    ''' <summary>
    ''' Calls the data layer's GetDoctor. The three optional strings default to empty and are
    ''' forwarded in the order CVSLno, TrSlno, mhCode.
    ''' </summary>
    Function GetDoctorDetails(ByVal ip_no As String, _
                               Optional ByVal CVSLno As String = "", _
                               Optional ByVal TrSlno As String = "", _
                               Optional ByVal mhCode As String = "") As DataTable
        Dim _DischargeDal As New DischargeSummaryDAL
        Return _DischargeDal.GetDoctor(ip_no, CVSLno, TrSlno, mhCode)
    End Function

    Function GetDepartmentDetails(ByVal ip_no As String, _
                               Optional ByVal CVSLno As String = "", _
                               Optional ByVal TrSlno As String = "", _
                               Optional ByVal mhCode As String = "") As DataTable
        Dim _DischargeDal As New DischargeSummaryDAL
        Return _DischargeDal.GetDepartmentDetails(ip_no, CVSLno, TrSlno, mhCode)
    End Function
    ''' <summary>
    ''' Has the same arguments as GetDepartmentDetails but calls a different data layer method,
    ''' GetDepartmentdtls, so callers must choose the method whose query they need.
    ''' </summary>
    Function GetDepartmentDtls(ByVal ip_no As String, _
                                       Optional ByVal CVSLno As String = "", _
                                       Optional ByVal TrSlno As String = "", _
                                       Optional ByVal mhCode As String = "") As DataTable
        Dim _DischargeDal As New DischargeSummaryDAL
        Return _DischargeDal.GetDepartmentdtls(ip_no, CVSLno, TrSlno, mhCode)
    End Function

    Function GetDepartmentSettings(ByVal ip_no As String, _
                               Optional ByVal CVSLno As String = "", _
                               Optional ByVal TrSlno As String = "", _
                               Optional ByVal mhCode As String = "") As DataTable
        Dim _DischargeDal As New DischargeSummaryDAL
        Return _DischargeDal.GetDepartmentSettings(ip_no, CVSLno, TrSlno, mhCode)
    End Function
    ''' <summary>
    ''' Pairs with GetDepartmentSettings in the same way: the signatures are identical but each
    ''' calls a separate data layer method.
    ''' </summary>
    Function GetDepartmentStngs(ByVal ip_no As String, _
                              Optional ByVal CVSLno As String = "", _
                              Optional ByVal TrSlno As String = "", _
                              Optional ByVal mhCode As String = "") As DataTable
        Dim _DischargeDal As New DischargeSummaryDAL
        Return _DischargeDal.GetDepartmentStngs(ip_no, CVSLno, TrSlno, mhCode)
    End Function

    ''' <summary>
    ''' Unlike the two department settings methods, this one has no mhCode argument, so only three
    ''' values are forwarded.
    ''' </summary>
    Function GetDoctorSettings(ByVal ip_no As String, _
                               Optional ByVal CVSLno As String = "", _
                               Optional ByVal TrSlno As String = "") As DataTable
        Dim _DischargeDal As New DischargeSummaryDAL
        Return _DischargeDal.GetDoctorSettings(ip_no, CVSLno, TrSlno)
    End Function

    ''' <summary>
    ''' Calls the data layer's SaveDepartment. The list, PtNo and ip_no are required, and Mode
    ''' defaults to an empty string.
    ''' </summary>
    Function SaveDepartmentDetails(ByVal _disApprovaldto As List(Of DischargeSummaryDto), ByVal PtNo As String, ByVal ip_no As String, _
                         Optional ByVal CVSLno As String = "", Optional ByVal TrSlno As String = "", _
                                   Optional ByVal Mode As String = "") As Boolean
        Dim _DischargeDal As New DischargeSummaryDAL
        Return _DischargeDal.SaveDepartment(_disApprovaldto, PtNo, ip_no, CVSLno, TrSlno, Mode)
    End Function

    ''' <summary>
    ''' Mirrors SaveDepartmentDetails, but is routed to the data layer's SaveDoctor.
    ''' </summary>
    Function SaveDoctorDetails(ByVal _disApprovalDoctordto As List(Of DischargeSummaryDto), ByVal PtNo As String, ByVal ip_no As String, _
                        Optional ByVal CVSLno As String = "", Optional ByVal TrSlno As String = "", _
                                  Optional ByVal Mode As String = "") As Boolean
        Dim _DischargeDal As New DischargeSummaryDAL
        Return _DischargeDal.SaveDoctor(_disApprovalDoctordto, PtNo, ip_no, CVSLno, TrSlno, Mode)
    End Function

    ''' <summary>
    ''' Calls the data layer's GetRefDoctors; Word is forwarded without trimming, and refDocode
    ''' defaults to empty.
    ''' </summary>
    Function GetReffDoctors(ByVal Word As String, Optional ByVal refDocode As String = "") As DataTable
        Dim _DischargeDal As New DischargeSummaryDAL
        Return _DischargeDal.GetRefDoctors(Word, refDocode)
    End Function

    ''' <summary>
    ''' Dsslno is a string defaulting to empty here, unlike the Long Dsslno in the save methods.
    ''' </summary>
    Function Loadfile(ByVal PatientNo As String, Optional ByVal Dsslno As String = "") As DataTable

        Dim _tbl As DataTable
        Dim _refDAL As New DischargeSummaryDAL
        _tbl = _refDAL.Loadfile(PatientNo, Dsslno)
        Return _tbl

    End Function

    Function SaveDSPatientDetails(ByVal _PatientFileDto As PatientFileDto, ByVal ip_no As String, _
                                   Optional ByVal CVSLno As String = "", Optional ByVal TrSlno As String = "") As Boolean
        Dim _DischargeDal As New DischargeSummaryDAL
        Return _DischargeDal.SaveDSPatientDetails(_PatientFileDto, ip_no, CVSLno, TrSlno)
    End Function
    ''' <summary>
    ''' Returns a String taken directly from the data layer rather than a DataTable.
    ''' </summary>
    Function LoadDsslno(ByVal ip_no As String, _
                               Optional ByVal CVSLno As String = "", _
                               Optional ByVal TrSlno As String = "") As String
        Dim _DischargeDal As New DischargeSummaryDAL
        Return _DischargeDal.LoadDsslno(ip_no, CVSLno, TrSlno)
    End Function
    ''' <summary>
    ''' No return type is declared, so callers receive the data layer's result as Object.
    ''' </summary>
    Function DeletePatientFile(ByVal FileId As String)

        Dim _pfdal As New DischargeSummaryDAL
        Return _pfdal.DeletePatientFile(FileId)


    End Function

    Function Loadfooter(ByVal docode As String) As DataTable
        Dim _ptfiledal As New DischargeSummaryDAL
        Return _ptfiledal.Loadfooter(docode)

    End Function

    Function GetPreviousDischarges(ByVal PatientNo As String, Optional ByVal DoCode As String = "") As DataTable
        Dim _DischargeDal As New DischargeSummaryDAL
        Return _DischargeDal.GetPreviousDischarges(PatientNo, DoCode)
    End Function

    Function GetEmployeMaster(Optional ByVal _Filter As String = "", Optional ByVal EmCode As String = "") As DataTable
        Dim _Dischargedal As New DischargeSummaryDAL
        Return _Dischargedal.GetEmployeMaster(_Filter, EmCode)
    End Function

    ''' <summary>
    ''' The arguments go through in the order _Trslno, _IpNo, _Docode; all three are strings, so a
    ''' swap would not be caught at compile time.
    ''' </summary>
    Function UpdateTrslno(ByVal _Trslno As String, ByVal _IpNo As String, ByVal _Docode As String) As Boolean
        Dim _dstranedal As New DischargeSummaryDAL
        Return _dstranedal.UpdateTrslno(_Trslno, _IpNo, _Docode)
    End Function

    Public Function GetDischargeImages(ByVal ip_no As String, Optional ByVal CVSLno As String = "", Optional ByVal TrSlno As String = "", Optional ByVal DoCode As String = "") As DataTable
        Dim _DischargeDal As New DischargeSummaryDAL
        Return _DischargeDal.GetDischargeImages(ip_no, CVSLno, TrSlno, DoCode)
    End Function
    ''' <summary>
    ''' cnt is forwarded as given and the stored count is not read first, so combining this with
    ''' GetdischargePrintCount is left to the caller.
    ''' </summary>
    Function UpdatedischargePrintCopy(ByVal Dsslno As String, ByVal cnt As Integer) As Boolean
        Dim _DischargeDal As New DischargeSummaryDAL
        Return _DischargeDal.UpdatedischargePrintCopy(Dsslno, cnt)
    End Function
    Function GetdischargePrintCount(ByVal Dsslno As String) As Integer
        Dim _DischargeDal As New DischargeSummaryDAL
        Return _DischargeDal.GetdischargePrintCount(Dsslno)
    End Function

    Public Function GetDischargeSummTemplate(ByVal DpCode As String, Optional ByVal nDtnSlno As Integer = 0) As DataTable
        Dim _DischargeDal As New DischargeSummaryDAL
        Return _DischargeDal.GetDischargeSummTemplate(DpCode, nDtnSlno)
    End Function
    ''' <summary>
    ''' nDtSlno is an Integer here, while other serial numbers in this class are strings or Longs.
    ''' </summary>
    Function SaveDischargeTemplates(ByVal _dischargeListDto As List(Of DischargeSummaryTransDto), ByVal sDpCode As String, ByVal nDtSlno As Integer) As Boolean
        Dim _DischargeDal As New DischargeSummaryDAL
        Return _DischargeDal.SaveDischargeTemplates(_dischargeListDto, sDpCode, nDtSlno)
    End Function
    ''' <summary>
    ''' sActiveOnly is a required string flag and bNameValidation defaults to False; both are
    ''' interpreted only by the data layer.
    ''' </summary>
    Public Function GetTemplateDesc(ByVal DpCode As String, ByVal sWord As String, ByVal sActiveOnly As String, Optional ByVal bNameValidation As Boolean = False) As DataTable
        Dim _DischargeDal As New DischargeSummaryDAL
        Return _DischargeDal.GetTemplateDesc(DpCode, sWord, sActiveOnly, bNameValidation)
    End Function

    ''' <summary>
    ''' The two department codes are strings passed in the order sFromDpCode, sToDpCode, so swapping
    ''' them at the call site reverses which code fills each position.
    ''' </summary>
    Public Function TransferDischargeTemplates(ByVal sFromDpCode As String, ByVal sToDpCode As String) As Boolean
        Dim _DischargeDal As New DischargeSummaryDAL
        Return _DischargeDal.TransferDischargeTemplates(sFromDpCode, sToDpCode)
    End Function

    Function GetDischargeSummaryDept(Optional ByVal _filter As String = "", Optional ByVal MhCode As String = "") As DataTable
        Dim _Recallpatdal As New DischargeSummaryDAL
        Return _Recallpatdal.GetDischargeSummaryDept(_filter, MhCode)

    End Function

    ''' <summary>
    ''' Returns the data layer's String as is; any conversion to a number is left to the caller.
    ''' </summary>
    Function GetDischargeSummaryHour(ByVal HOCode As String) As String
        Dim _Recallpatdal As New DischargeSummaryDAL
        Return _Recallpatdal.GetDischargeSummaryHour(HOCode)

    End Function

    ''' <summary>
    ''' A narrower form of SearchDischargeSummary with no admission date range, DisHour or
    ''' Admitpatonly, but the remaining arguments keep the same defaults: "N", "N", empty MHCODE, 50
    ''' and 1.
    ''' </summary>
    Function GetDischargeSummarydtl(ByVal PtNo As String, ByVal DoCode As String, ByVal DischargeFrom As Date, ByVal DischargeTo As Date, _
                                   Optional ByVal showReferenceDisSumList As String = "N", Optional ByVal showTrnsDisSumList As String = "N", Optional ByVal MHCODE As String = "", _
                                   Optional ByVal ListCount As Integer = 50, Optional ByVal PageNumber As Integer = 1) As DataTable
        Dim _DischargeDal As New DischargeSummaryDAL
        Return _DischargeDal.GetDischargeSummarydtl(PtNo, DoCode, DischargeFrom, DischargeTo, showReferenceDisSumList, showTrnsDisSumList, MHCODE, ListCount, PageNumber)
    End Function

End Class
