' Patient message operations, each forwarded to a new PatientMessageDAL. They read a patient's
' messages, save an edited message, check whether a patient number has been merged, and read block
' data with optional filter conditions.
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.SqlDataLayer
Public Class PatientMessageBLL

    ''' <summary>
    ''' MsgCount defaults to 20, so GetPtMessageDT("P1") asks the DAL for a count of 20 with an
    ''' empty _Filter.
    ''' </summary>
    Public Function GetPtMessageDT(ByVal _PT_NO As String, Optional ByVal MsgCount As Integer = 20, Optional ByVal _Filter As String = "") As DataTable
        Dim _PatietnMessagedal As New PatientMessageDAL
        Return _PatietnMessagedal.GetPtMessageDT(_PT_NO, MsgCount, _Filter)
    End Function
    Public Function SaveEditMessage(ByVal _PatietnMessageDto As PatientMessageDto) As Boolean
        Dim _PatientMessagedal As New PatientMessageDAL
        Return _PatientMessagedal.SaveEditMessage(_PatietnMessageDto)
    End Function
    Public Function CheckIfPtMerged(ByVal _PT_NO As String) As Boolean
        Dim _PatientMessagedal As New PatientMessageDAL
        Return _PatientMessagedal.CheckIfPtMerged(_PT_NO)
    End Function

    Public Function GetPatietBlockData(ByVal _Pt_No As String, Optional ByVal sFilterConditions As String = "") As DataTable
        Dim _PatientMessagedal As New PatientMessageDAL
        Return _PatientMessagedal.GetPatietBlockData(_Pt_No, sFilterConditions)
    End Function

End Class
