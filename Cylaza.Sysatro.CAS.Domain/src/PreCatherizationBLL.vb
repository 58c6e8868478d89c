' Passes pre-catheterization investigation requests to PreCatherizationDAL and returns the data
' layer's tables and save result unchanged. Unlike the sibling classes, which build a data-layer
' object for each call, this class creates one DAL instance in its constructor and every method of
' that BLL instance shares it. New always runs first, so the field is set before any method uses
' it.
Imports System.Collections.Generic
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.SqlDataLayer
Public Class PreCatherizationBLL
#Region " Declarations "
  ''' <summary>
  ''' Set once in New and never reassigned in this class, so it lives as long as the BLL instance.
  ''' </summary>
  Dim _PreCathDal As PreCatherizationDAL
#End Region

#Region " Constructor "
  Public Sub New()
    _PreCathDal = New PreCatherizationDAL
  End Sub
#End Region

#Region " Methods "

  Public Function GetProcedureDataForCath(Optional ByVal pccType As String = "", Optional ByVal IpNo As String = "") As DataTable
    Return _PreCathDal.GetProcedureDataForCath(pccType, IpNo)
  End Function

  Public Function GetTestValues(ByVal Pat_no As String, ByVal PD_Code As String) As DataTable
    Return _PreCathDal.GetTestValues(Pat_no, PD_Code)

  End Function

  Public Function GetIstructionDataFromMaster() As DataTable
    Return _PreCathDal.GetIstructionDataFromMaster
  End Function

  Public Function GetHeightWeightByPtNo(ByVal PatCode As String) As DataTable
    Return _PreCathDal.GetHeightWeightByPtNo(PatCode)
  End Function
  Public Function GetGroupDataValues(ByVal Pat_no As String, ByVal PD_Code As String) As DataTable
    Return _PreCathDal.GetGroupDataValues(Pat_no, PD_Code)
  End Function
  ''' <summary>
  ''' The master record, its detail list and Mode go to the data layer together in one call. The
  ''' Boolean returned is the data layer's own result.
  ''' </summary>
  Public Function SavePreCathInvestigation(ByVal PreCathMastData As PreCatherizationDto, ByVal ListPreCathDetData As List(Of PreCatherizationDto), ByVal Mode As String) As Boolean
    Return _PreCathDal.SavePreCathInvestigation(PreCathMastData, ListPreCathDetData, Mode)
  End Function
  Public Function GetMasterDataForPatient(ByVal Pt_No As String, ByVal IP_No As String) As DataTable
    Return _PreCathDal.GetMasterDataForPatient(Pt_No, IP_No)
  End Function

  ''' <summary>
  ''' If omitted, EntryDate is DateTime.MinValue and Pic_slno is an empty string. Both are forwarded
  ''' as given, as GetSavedProcValues also does.
  ''' </summary>
  Public Function GetChildDataValues(ByVal pic_pt_no As String, ByVal pic_Ip_No As String, Optional ByVal Pic_slno As String = "", Optional ByVal EntryDate As DateTime = Nothing) As DataTable
    Return _PreCathDal.GetChildDataValues(pic_pt_no, pic_Ip_No, Pic_slno, EntryDate)
  End Function
  Public Function GetSavedProcValues(ByVal pic_pt_no As String, ByVal pic_Ip_No As String, Optional ByVal Pic_slno As String = "", Optional ByVal EntryDatetime As DateTime = Nothing) As DataTable
    Return _PreCathDal.GetSavedProcValues(pic_pt_no, pic_Ip_No, Pic_slno, EntryDatetime)
  End Function
#End Region

End Class
