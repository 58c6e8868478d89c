' Forwards tele-advice queries and saves to TeleAdviceNotesDAL. Only GetPtTeleAdviceDt keeps the
' DAL in a local variable, and every other method builds one inline, so each call has its own
' instance.
Imports System.Data
Imports System.Data.OracleClient
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.SqlDataLayer

Public Class TeleAdviceNotesBLL
    ''' <summary>
    ''' Date is a value type, so Nothing here becomes Date.MinValue. An omitted date range therefore
    ''' reaches the DAL as that value, not as a null.
    ''' </summary>
    Public Function GetPtTeleAdviceDt(ByVal PtNo As String, Optional ByVal FrmDate As Date = Nothing, Optional ByVal ToDate As Date = Nothing) As DataTable
        Dim otapDal As New TeleAdviceNotesDAL
        Return otapDal.GetPtTeleAdviceDt(PtNo, FrmDate, ToDate)
    End Function
    Public Function GetAllPtPrescribedMedicineDt(ByVal PtNo As String) As DataTable
        Return (New TeleAdviceNotesDAL).GetAllPtPrescribedMedicineDt(PtNo)
    End Function
    Public Function Save(ByVal _TeleAdvDto As TeleAdviceNotesDto) As Boolean
        Return (New TeleAdviceNotesDAL).Save(_TeleAdvDto)
    End Function
    Public Function GetDoctorDepartment(ByVal DoCode As String) As DataTable
        Return (New TeleAdviceNotesDAL).GetDoctorDepartment(DoCode)
    End Function
    Public Function GetOtherAdvice(ByVal PtNo As String) As DataTable
        Return (New TeleAdviceNotesDAL).GetOtherAdvice(PtNo)
    End Function
    Public Function GetAllVisitForPatientByDoctor(ByVal PtNo As String, ByVal DoCode As String) As DataTable
        Return (New TeleAdviceNotesDAL).GetAllVisitForPatientByDoctor(PtNo, DoCode)
    End Function
End Class
