' Routes reference work to ReferenceDAL: fetching items, history and pending approvals, saving
' reference lists, cancelling visits, and running duplicate, emergency and infection checks. Each
' method instantiates ReferenceDAL per call and forwards its arguments in the same order, so the
' class holds no state. Optional DateTime parameters default to Nothing, which in Visual Basic is
' DateTime.MinValue rather than null. The data layer therefore receives that minimum date whenever
' a date is left out.
Imports Cylaza.Sysatro.CAS.SqlDataLayer
Imports Cylaza.Sysatro.CAS.Core
Imports System.Web
Public Class ReferenceBLL
    ''' <summary>
    ''' If VisitDate is omitted, the data layer gets DateTime.MinValue. The other five optional
    ''' values default to empty strings.
    ''' </summary>
    Public Function GetReferenceItems(ByVal PtNo As String, Optional DoCode As String = "", Optional VisitDate As DateTime = Nothing, Optional DeptCode As String = "", Optional Callfrom As String = "", Optional sVrqSlno As String = "", Optional IpNo As String = "") As DataTable
        Dim _DAl As New ReferenceDAL()
        Return _DAl.GetReferenceItems(PtNo, DoCode, VisitDate, DeptCode, Callfrom, sVrqSlno, IpNo)
    End Function
    ''' <summary>
    ''' strSavedCount is declared ByRef so the caller's variable can take a value back, but it
    ''' changes only if the data layer's parameter is also ByRef. _OpConsultDto defaults to Nothing
    ''' and is forwarded as a null reference.
    ''' </summary>
    Public Function Save(_ReferenceDtoList As List(Of ReferenceDto), Optional ByRef strSavedCount As String = "", Optional sHocode As String = "", Optional _OpConsultDto As OpConsultDto = Nothing, Optional CModule As String = "") As Boolean
        Dim _DAl As New ReferenceDAL()
        Return _DAl.Save(_ReferenceDtoList, strSavedCount, sHocode, _OpConsultDto, CModule)
    End Function
    Public Function GetPendingApproval(ByVal DoCode As String) As DataTable
        Dim _DAl As New ReferenceDAL()
        Return _DAl.GetPendingApproval(DoCode)
    End Function
    ''' <summary>
    ''' Returns the data layer's count as an Integer, unchanged.
    ''' </summary>
    Public Function CheckMedicineApprovalPendingCount(ByVal DoCode As String) As Integer
        Dim _DAl As New ReferenceDAL()
        Return _DAl.CheckMedicineApprovalPendingCount(DoCode)
    End Function
    Public Function CancelVisit(ByVal VisitSlno As String) As Boolean
        Dim _DAl As New ReferenceDAL()
        Return _DAl.CancelVisit(VisitSlno)
    End Function

    Public Function GetPtDocReference(ByVal PtNo As String, ByVal IpNo As String) As DataTable
        Dim _ReferenceDAL As New ReferenceDAL()
        Return _ReferenceDAL.GetPtDocReference(PtNo, IpNo)
    End Function
    Public Function ReferedPatientConsultedCancel(ByVal PtNo As String,
                                                  ByVal VscReqCode As String,
                                                  ByVal ReferDate As DateTime,
                                                  ByVal OpIp As String) As Boolean
        ' The four arguments go through in declaration order, and ReferDate is not adjusted.
        Dim _ReferenceDAL As New ReferenceDAL()
        Return _ReferenceDAL.ReferedPatientConsultedCancel(PtNo, VscReqCode, ReferDate, OpIp)
    End Function

    ''' <summary>
    ''' Forwards to CheckEmergencyPatient, whose name differs from this method's.
    ''' </summary>
    Public Function CheckEmergency(ByVal VisitSlNo As String) As Boolean
        Dim _ReferenceDAL As New ReferenceDAL()
        Return _ReferenceDAL.CheckEmergencyPatient(VisitSlNo)
    End Function
    Public Function CheckInfectionStatus(ByVal PtNo As String) As String
        Dim _ReferenceDAL As New ReferenceDAL()
        Return _ReferenceDAL.CheckInfectionStatus(PtNo)
    End Function
    ''' <summary>
    ''' sAlert defaults to "N" rather than an empty string, so callers that omit it send that
    ''' letter.
    ''' </summary>
    Public Function GetReferencePatient(ByVal DoCode As String, Optional nsCode As String = "", Optional Dishours As String = "", Optional sAlert As String = "N") As DataTable
        Dim _ReferenceDAL As New ReferenceDAL()
        Return _ReferenceDAL.GetReferencePatient(DoCode, nsCode, Dishours, sAlert)
    End Function
    'CheckReference
    Public Function CheckReference(ByVal PtNo As String, Optional dFromdate As Date = Nothing, Optional dTodate As Date = Nothing) As DataTable
        ' Both dates default to Nothing, that is DateTime.MinValue. A call with only PtNo
        ' therefore passes that value for each end of the range.
        Dim _ReferenceDAl As New ReferenceDAL()
        Return _ReferenceDAl.CheckReference(PtNo, dFromdate, dTodate)
    End Function
    Public Function GetReferenceHistory(ByVal PtNo As String, Optional ByVal DoCode As String = "", Optional ByVal VisitDate As DateTime = Nothing, Optional ByVal DeptCode As String = "", Optional Callfrom As String = "", Optional DirectRef As String = "", Optional VReqSlNo As String = "") As DataTable
        Dim _DAl As New ReferenceDAL()
        ' The argument shape matches GetReferenceItems except for the last two, DirectRef and
        ' VReqSlNo. The local only holds the table until it is returned.
        Dim dt As DataTable = _DAl.GetReferenceHistory(PtNo, DoCode, VisitDate, DeptCode, Callfrom, DirectRef, VReqSlNo)
        Return dt
    End Function
    Public Function CheckDuplicateReference(ByVal PtNo As String, ByVal sType As String, ByVal ByDocode As String, ByVal ToDocode As String, ByVal HoCode As String, ByVal dDate As DateTime) As DataTable
        Dim _DAl As New ReferenceDAL
        ' All six arguments are required. The returned table is whatever the data layer finds for
        ' that combination.
        Dim dt As DataTable = _DAl.CheckDuplicateReference(PtNo, sType, ByDocode, ToDocode, HoCode, dDate)
        Return dt
    End Function
    Public Function GetPatAge(ByVal _PtNo As String) As DataTable
        Dim _DAl As New ReferenceDAL()
        Dim dt As DataTable = _DAl.GetPatAge(_PtNo)
        Return dt
    End Function
End Class
