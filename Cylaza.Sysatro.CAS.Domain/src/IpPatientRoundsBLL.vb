' Forwards doctor rounds notes work to IpPatientRoundsDAL. It loads a patient's rounds, saves a
' progress note with its consult, lists notes for editing in a date range and loads note history.
' Each method builds its own DAL object and returns the result unchanged.
Imports Cylaza.Sysatro.CAS.SqlDataLayer
Imports Cylaza.Sysatro.CAS.Core
Public Class IpPatientRoundsBLL
#Region "Select"
    ''' <summary>
    ''' Calls the DAL's GetRoundsNotes with all eight values in order. IrnSlno defaults to 0, sPrev
    ''' to "N" and the other strings to empty.
    ''' </summary>
    Public Function GetRoundsofDoctor(ByVal opnkey As String, ByVal patientNo As String, Optional ByVal IrnSlno As Long = 0, Optional type As String = "", Optional ByVal sIpno As String = "", Optional ByVal CvSlno As String = "", Optional ByVal TrSlno As String = "", Optional ByVal sPrev As String = "N") As DataTable
        Dim _RoundsDAL As New IpPatientRoundsDAL
        Return _RoundsDAL.GetRoundsNotes(opnkey, patientNo, IrnSlno, type, sIpno, CvSlno, TrSlno, sPrev)
    End Function
#End Region
#Region "Save"
    ''' <summary>
    ''' IrnSlno is required, nOpnkey is a Double that defaults to 0, and hdnEdit defaults to "Y".
    ''' All five go to the DAL, whose Boolean is returned.
    ''' </summary>
    Function Save(ByVal _ProgressDto As IPProgressNotesDto, ByVal _ipConsultDto As IPConsultDto, ByVal IrnSlno As Long, Optional nOpnkey As Double = 0, Optional hdnEdit As String = "Y") As Boolean
        Dim _RoundsDAL As New IpPatientRoundsDAL
        Return _RoundsDAL.Save(_ProgressDto, _ipConsultDto, IrnSlno, nOpnkey, hdnEdit)
    End Function
#End Region
    Public Function RemarksTemplate() As DataTable
        Dim _Rounds As New IpPatientRoundsDAL
        Return _Rounds.RemarksTemplate()
    End Function
    ''' <summary>
    ''' The date range is required and the patient, inpatient and doctor filters default to empty.
    ''' </summary>
    Public Function GetRounsEditDetails(dFromDate As Date, dTodate As Date, Optional ptno As String = "", Optional ipno As String = "", Optional docode As String = "") As DataTable
        Dim _Rounds As New IpPatientRoundsDAL
        Return _Rounds.GetRounsEditDetails(dFromDate, dTodate, ptno, ipno, docode)
    End Function
    ''' <summary>
    ''' Has the same parameters and defaults as GetRoundsofDoctor and differs only in calling the
    ''' DAL's GetRoundsNotesHistory.
    ''' </summary>
    Public Function GetRoundsNotesHistory(ByVal opnkey As String, ByVal patientNo As String, Optional ByVal IrnSlno As Long = 0, Optional type As String = "", Optional ByVal sIpno As String = "", Optional ByVal CvSlno As String = "", Optional ByVal TrSlno As String = "", Optional ByVal sPrev As String = "N") As DataTable
        Dim _RoundsDAL As New IpPatientRoundsDAL
        Return _RoundsDAL.GetRoundsNotesHistory(opnkey, patientNo, IrnSlno, type, sIpno, CvSlno, TrSlno, sPrev)
    End Function
End Class
