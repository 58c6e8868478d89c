' Forwards inpatient procedure request work to the data layer. The save goes through BloodBankDAL
' and every lookup goes through IPProceRequestDAL. Each method makes a new DAL object and returns
' its result, so the class keeps no state.
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.SqlDataLayer
Public Class IPProcRequestBLL

#Region "Insertion"
    ''' <summary>
    ''' The save is BloodBankDAL.SaveProcedureRequest, the inpatient procedure request save. It
    ''' returns no number, so ServiceNo comes back unchanged; sCurstatus is not used.
    ''' </summary>
    Public Function SaveProcedureRequest(ByVal _patreqdto As ProcedureRequestDto, ByVal _ListProcedure As List(Of ProcedureRequestDto), Optional ByVal EntryFrom As String = "", Optional ByRef ServiceNo As String = "", Optional ByVal sCurstatus As String = "") As Boolean
        Dim _OPProcReqdal As New BloodBankDAL
        Return _OPProcReqdal.SaveProcedureRequest(_patreqdto, _ListProcedure, EntryFrom)
    End Function
#End Region


#Region "Selection"
    ''' <summary>
    ''' Returns the table the DAL finds for the patient number.
    ''' </summary>
    Public Function GetAllDataByPatientNo(ByVal _PatNo As String) As DataTable
        Dim _OPProcReqdal As New IPProceRequestDAL
        Return _OPProcReqdal.GetAllDataByPatientNo(_PatNo)
    End Function
    ''' <summary>
    ''' The patient and inpatient numbers go to the DAL unchanged.
    ''' </summary>
    Public Function GetProcedNumberStauts(ByVal _PtNo As String, ByVal _IpNo As String) As DataTable
        Dim _OPProcReqdal As New IPProceRequestDAL
        Return _OPProcReqdal.GetProcedNumberStauts(_PtNo, _IpNo)
    End Function

    ''' <summary>
    ''' EntryFrom defaults to empty and is passed along with both keys.
    ''' </summary>
    Public Function GetMasterDataByPatientNoandId(ByVal _PtNo As String, ByVal _IpNo As String, Optional ByVal EntryFrom As String = "") As DataTable
        Dim _OPProcReqdal As New IPProceRequestDAL
        Return _OPProcReqdal.GetMasterDataByPatientNoandId(_PtNo, _IpNo, EntryFrom)
    End Function
    Public Function GetCommonProcPackage() As DataTable
        Dim _OPProcReqdal As New IPProceRequestDAL
        Return _OPProcReqdal.GetCommonProcPackage()
    End Function
    ''' <summary>
    ''' The procedure code and inpatient number pass unchanged, and the counts come back as a table.
    ''' </summary>
    Public Function GetPendingProcedureCounts(ProcCode As String, ipno As String) As DataTable
        Dim _OPProcReqdal As New IPProceRequestDAL
        Return _OPProcReqdal.GetPendingProcedureCounts(ProcCode, ipno)
    End Function
#End Region


End Class
