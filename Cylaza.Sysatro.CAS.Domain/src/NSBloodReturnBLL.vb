' Forwards blood return queries and saves to a single NSBloodReturnDAL held in a field, so every
' call on one NSBloodReturnBLL object goes through the same DAL instance. Each method passes its
' arguments unchanged and returns the DAL's result, with no checking or reshaping here.
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.SqlDataLayer

Public Class NSBloodReturnBLL
  ''' <summary>
  ''' Created when the BLL object is constructed and shared by every method below; each new BLL
  ''' object gets its own DAL.
  ''' </summary>
  Dim _NSBloodReturnDAL As New NSBloodReturnDAL

  ''' <summary>
  ''' mhcode defaults to an empty string when omitted.
  ''' </summary>
  Public Function GetIssuedRequests(ByVal Ptno As String, Optional ByVal mhcode As String = "") As DataTable
    Return _NSBloodReturnDAL.GetIssuedRequests(Ptno, mhcode)
  End Function

  Public Function GetReturnBags(ByVal Ptno As String, ByVal BrCode As String, ByVal HoCode As String) As DataTable
    Return _NSBloodReturnDAL.GetReturnBags(Ptno, BrCode, HoCode)
  End Function

  Public Function SaveBloodReturn(ByVal BloodReturnDtoList As List(Of Cylaza.Sysatro.CAS.Core.BloodReturnDto)) As Boolean
    Return _NSBloodReturnDAL.SaveBloodReturn(BloodReturnDtoList)
  End Function

  Public Function GetPrintData(ByVal BrCode As String, ByVal HoCode As String) As DataTable
    Return _NSBloodReturnDAL.GetPrintData(BrCode, HoCode)
  End Function

  Public Function GetTransfusionPrintData(ByVal BrCode As String, ByVal HoCode As String) As DataTable
    Return _NSBloodReturnDAL.GetTransfusionPrintData(BrCode, HoCode)
  End Function

  Public Function GetBloodReturnData(ByVal BrCode As String, ByVal HoCode As String) As DataTable
    Return _NSBloodReturnDAL.GetBloodReturnData(BrCode, HoCode)
  End Function

  Public Function GetBloodReturnPatientData(ByVal BrCode As String, ByVal HoCode As String) As DataTable
    Return _NSBloodReturnDAL.GetBloodReturnPatientData(BrCode, HoCode)
  End Function
  Public Function GetBloodSymptoms(ByVal TfnSlno As String, ByVal Question As String) As DataTable
    Return _NSBloodReturnDAL.GetBloodSymptoms(TfnSlno, Question)
  End Function
End Class
