' Forwards preliminary death entry reads and saves, pending death requisition reads and
' requisition status saves to NSPrelimDeathEntryDAL, with a new DAL object per call and results
' returned unchanged.
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.SqlDataLayer
Public Class NSPrelimDeathEntryBLL
    Public Function GetPrelimDeathDetails(Optional ByVal PatientNo As String = "", Optional ByVal IPNo As String = "") As DataTable
        'Query Form
        Dim _NsPrelimDeathEntryDAL As New NSPrelimDeathEntryDAL
        Dim retunDt As New DataTable
        retunDt = _NsPrelimDeathEntryDAL.GetPrelimDeathDetails(PatientNo, IPNo)
        Return retunDt

    End Function
    ''' <summary>
    ''' PageMode has no default, so each caller must supply it.
    ''' </summary>
    Public Function SavePrelimDeath(ByVal DeathDetaildto As NSPrelimDeathEntryDto, ByVal PageMode As String) As Boolean
        Dim _NsPrelimDeathEntryDAL As New NSPrelimDeathEntryDAL
        Return _NsPrelimDeathEntryDAL.SavePrelimDeath(DeathDetaildto, PageMode)
    End Function
    ''' <summary>
    ''' Both filters default to empty strings; sFilterConditions is passed through as one string.
    ''' </summary>
    Public Function GetPendingDeathRequisitionDetails(Optional ByVal sFilterConditions As String = "", Optional mhcode As String = "") As DataTable
        'Query Form
        Dim _NsPrelimDeathEntryDAL As New NSPrelimDeathEntryDAL
        Return _NsPrelimDeathEntryDAL.GetPendingDeathRequisitionDetails(sFilterConditions, mhcode)

    End Function

    ''' <summary>
    ''' The whole list of DTOs goes to the DAL in one call.
    ''' </summary>
    Public Function SaveDeathRequsitionStaus(ByVal DeathList As List(Of NSPrelimDeathEntryDto)) As Boolean
        Dim _NsPrelimDeathEntryDAL As New NSPrelimDeathEntryDAL
        Return _NsPrelimDeathEntryDAL.SaveDeathRequsitionStaus(DeathList)
    End Function
End Class
