' Forwards outpatient visit-summary work to OpVisitSummaryDAL, creating a fresh instance per call
' and returning its result unchanged. The work covers department summary templates, a patient's
' saved summary, investigations, and helper lookups. Template methods are keyed by department code
' (DpCode or _dpcode). Patient summary and investigation saves are keyed by the patient, visit
' serial and doctor triple. CopyDepTemplate and SearchDepDataExist both act on department codes.
Imports Cylaza.Sysatro.CAS.SqlDataLayer
Imports Cylaza.Sysatro.CAS.Core
Public Class OpVisitSummaryBLL

    ''' <summary>
    ''' All three optional filters default to "" and are always forwarded, so an omitted filter
    ''' reaches the data layer as an empty string.
    ''' </summary>
    Public Function GetOpSumTemp(ByVal DpCode As String, Optional ByVal _sFilter As String = "", Optional ByVal type As String = "", Optional ByVal Predesc As String = "") As DataTable
        Dim OpVisitSummaryDAL As New OpVisitSummaryDAL
        Return OpVisitSummaryDAL.GetOpSumTemp(DpCode, _sFilter, type, Predesc)

    End Function

    ''' <summary>
    ''' _Docode defaults to "", so a call with only patient and visit serial still passes three
    ''' arguments.
    ''' </summary>
    Public Function GetOpvisitSummary(ByVal _Ptno As String, ByVal _Vscslno As String, Optional ByVal _Docode As String = "") As DataTable
        Dim OpVisitSummaryDAL As New OpVisitSummaryDAL
        Return OpVisitSummaryDAL.GetOpvisitSummary(_Ptno, _Vscslno, _Docode)
    End Function

    ''' <summary>
    ''' The DTO list and the patient, visit and doctor keys are forwarded together in one call. The
    ''' Boolean reports the data layer's result.
    ''' </summary>
    Public Function SaveEditOpVisitSummary(ByVal _OpSummListDto As List(Of OpVisitSummaryDTO), ByVal _Ptno As String, ByVal _Vscslno As String, ByVal _Docode As String) As Boolean
        Dim OpVisitSummaryDAL As New OpVisitSummaryDAL
        Return OpVisitSummaryDAL.SaveEditOpVisitSummary(_OpSummListDto, _Ptno, _Vscslno, _Docode)
    End Function

    ''' <summary>
    ''' An omitted fromDate or ToDate becomes the default Date value (Date.MinValue), which the data
    ''' layer cannot tell apart from that value being passed on purpose.
    ''' </summary>
    Public Function GetInvestigationList(ByVal Ptno As String, Optional ByVal fromDate As Date = Nothing,
Optional ByVal ToDate As Date = Nothing, Optional ByVal DoCode As String = "") As DataTable
        Dim OpVisitSummaryDAL As New OpVisitSummaryDAL
        Return OpVisitSummaryDAL.GetInvestigationList(Ptno, fromDate, ToDate, DoCode)
    End Function

    ''' <summary>
    ''' Saves visit-summary investigations using IPDischargeInvgstDto, the same DTO type used for
    ''' discharge investigations, keyed by patient, visit serial and doctor.
    ''' </summary>
    Public Function SaveVisitSumInvgst(ByVal _VisitSummInvgstDtoList As List(Of IPDischargeInvgstDto), ByVal _Ptno As String, ByVal _Vscslno As String, ByVal _Docode As String) As Boolean
        Dim OpVisitSummaryDAL As New OpVisitSummaryDAL()
        Return OpVisitSummaryDAL.SaveVisitSumInvgst(_VisitSummInvgstDtoList, _Ptno, _Vscslno, _Docode)
    End Function

    ''' <summary>
    ''' Field, table and condition are forwarded as plain strings. _ClncUser defaults to "N" when
    ''' omitted.
    ''' </summary>
    Public Function GetSpField(ByVal _strField As String, ByVal _strTable As String, Optional ByVal _strCondition As String = "", Optional ByVal _ClncUser As String = "N") As String
        Dim OpVisitSummaryDAL As New OpVisitSummaryDAL()
        Return OpVisitSummaryDAL.GetSpField(_strField, _strTable, _strCondition, _ClncUser)
    End Function

    Public Function SearchColumnExist(ByVal _ColumnName As String) As Boolean
        Dim OpVisitSummaryDAL As New OpVisitSummaryDAL()
        Return OpVisitSummaryDAL.SearchColumnExist(_ColumnName)

    End Function

    Public Function SaveEditVisitSummTemp(ByVal _OpvstSumDto As OpVisitSummTempDto) As Boolean
        Dim OpVisitSummaryDAL As New OpVisitSummaryDAL()
        Return OpVisitSummaryDAL.SaveEditVisitSummTemp(_OpvstSumDto)

    End Function

    ''' <summary>
    ''' Deletion needs both the template serial and the department code.
    ''' </summary>
    Public Function DeleteVisitSumTemp(ByVal _OtnSlno As String, ByVal _dpcode As String) As Boolean
        Dim OpVisitSummaryDAL As New OpVisitSummaryDAL()
        Return OpVisitSummaryDAL.DeleteVisitSumTemp(_OtnSlno, _dpcode)

    End Function

    ''' <summary>
    ''' Argument order matters: the first code is the source department and the second is the
    ''' target.
    ''' </summary>
    Public Function CopyDepTemplate(ByVal _FromDpcode As String, ByVal _ToDpcode As String) As Boolean
        Dim OpVisitSummaryDAL As New OpVisitSummaryDAL()
        Return OpVisitSummaryDAL.CopyDepTemplate(_FromDpcode, _ToDpcode)

    End Function

    ''' <summary>
    ''' Returns only whether data exists for the department code, not the data itself.
    ''' </summary>
    Public Function SearchDepDataExist(ByVal _Dpcode As String) As Boolean
        Dim OpVisitSummaryDAL As New OpVisitSummaryDAL()
        Return OpVisitSummaryDAL.SearchDepDataExist(_Dpcode)

    End Function
End Class
