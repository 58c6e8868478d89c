' Wraps IPNursingNotesDAL for inpatient nursing notes. Each method creates its own DAL object and
' returns the DAL's result unchanged, so the class keeps no state. The one save reports success as
' a Boolean; the lookups return notes, templates and codes.
Imports Cylaza.Sysatro.CAS.SqlDataLayer
Imports Cylaza.Sysatro.CAS.Core

Public Class IPNursingNotesBLL

#Region "Save"
    Function SaveNursingNote(ByVal _NursingNoteDto As IPNursingNotesDto, Optional ByVal ReqNo As String = "", Optional ByVal CallFrom As String = "") As Boolean
        Dim _Nursingdal As New IPNursingNotesDAL
        Return _Nursingdal.SaveNursingNote(_NursingNoteDto, ReqNo, CallFrom)
    End Function

#End Region

#Region "Select"
    ''' <summary>
    ''' VsdDate defaults to Nothing, which for a Date is its minimum value, and that value reaches
    ''' the DAL when the caller leaves it out. Oraconn passes through unchanged.
    ''' </summary>
    Public Function GetNursingNotes(ByVal IP_No As String, Optional ByVal VsdDate As Date = Nothing, Optional ByVal Oraconn As String = "") As DataTable
        Dim _IpConsdal As New IPNursingNotesDAL
        Return _IpConsdal.GetNursingNotes(IP_No, VsdDate, Oraconn)
    End Function
    ''' <summary>
    ''' No return type is declared, so the result is typed Object and callers must cast it.
    ''' </summary>
    Public Function GetPrecautionValue(ByVal PatientNumber As String)
        Dim _Nursingdal As New IPNursingNotesDAL
        Return _Nursingdal.GetPrecautionValue(PatientNumber)
    End Function
    Public Function LoadTemplate(ByVal type As String, ByVal dpCode As String, Optional ByVal nDtnSlno As Integer = 0) As DataTable
        Dim _IPnotesdal As New IPNursingNotesDAL
        Return _IPnotesdal.LoadTemplate(type, dpCode, nDtnSlno)
    End Function
    ''' <summary>
    ''' Calls the DAL's GetOutLet with the inpatient number.
    ''' </summary>
    Public Function GetOutLetCode(ByVal IPNO As String) As String
        Dim _IPnotesdal As New IPNursingNotesDAL
        Return _IPnotesdal.GetOutLet(IPNO)
    End Function
    Public Function GetDepartmentByDoCode(ByVal DoCode As String) As String
        Dim _IPnotesdal As New IPNursingNotesDAL
        Return _IPnotesdal.GetDepartmentByDoCode(DoCode)
    End Function
#End Region


End Class
