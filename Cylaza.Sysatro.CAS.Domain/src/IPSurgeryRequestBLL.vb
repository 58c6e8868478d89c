' Passes surgery request operations straight through to IPSurgeryRequestDAL. These cover lookups
' of surgery types, surgery names, doctors, anaesthesia types and master data, plus saving,
' deleting and marking favourites. Each method builds a new IPSurgeryRequestDAL for its one call,
' so no state is kept between calls and the methods can be called in any order. Every result or
' exception comes from the DAL unchanged.
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.SqlDataLayer

Public Class IPSurgeryRequestBLL

    Public Function GetSurgeryType(Optional SearchVal As String = "") As DataTable
        Dim SurgeryApplicationDAL As New IPSurgeryRequestDAL
        Return SurgeryApplicationDAL.GetSurgeryType(SearchVal)
    End Function

    ''' <summary>
    ''' Every filter is optional: omitted strings reach the DAL as empty strings and bFavourite as
    ''' False, in the same argument order.
    ''' </summary>
    Public Function GetSurgeryNameByType(Optional SurType As String = "", Optional SearchVal As String = "", Optional MhCode As String = "", Optional bFavourite As Boolean = False, Optional docode As String = "") As DataTable
        Dim SurgeryApplicationDAL As New IPSurgeryRequestDAL
        Return SurgeryApplicationDAL.GetSurgeryNameByType(SurType, SearchVal, MhCode, bFavourite, docode)
    End Function

    Public Function GetDoctorsList(DocType As String, Optional SearchVal As String = "", Optional MhCode As String = "") As DataTable
        Dim SurgeryApplicationDAL As New IPSurgeryRequestDAL
        Return SurgeryApplicationDAL.GetDoctorsList(DocType, SearchVal, MhCode)
    End Function

    Public Function GetAnaesType(Optional SearchVal As String = "") As DataTable
        Dim SurgeryApplicationDAL As New IPSurgeryRequestDAL
        Return SurgeryApplicationDAL.GetAnaesType(SearchVal)
    End Function

    Public Function SaveSurgeryRequest(SurgeryRequestList As List(Of IPSurgeryRequestDto))
        Dim SurgeryApplicationDAL As New IPSurgeryRequestDAL
        Return SurgeryApplicationDAL.SaveSurgeryRequest(SurgeryRequestList)
    End Function

    Public Function GetMasterData(_IpNo As String, Optional Ptno As String = "") As DataTable
        Dim SurgeryApplicationDAL As New IPSurgeryRequestDAL
        Return SurgeryApplicationDAL.GetMasterData(_IpNo, Ptno)
    End Function

    Public Function DeleteSurgeryRequest(ReqNo As String) As Boolean
        Dim SurgeryApplicationDAL As New IPSurgeryRequestDAL
        Return SurgeryApplicationDAL.DeleteSurgeryRequest(ReqNo)
    End Function

    ''' <summary>
    ''' Takes a whole list, so several favourites go to the DAL in one call, and the Boolean comes
    ''' back from the DAL unchanged.
    ''' </summary>
    Public Function SaveFavourite(_SurgeryFavouriteList As List(Of SurgeryFavourite)) As Boolean
        Dim objDAL = New IPSurgeryRequestDAL
        Return objDAL.SaveFavourite(_SurgeryFavouriteList)
    End Function

End Class
