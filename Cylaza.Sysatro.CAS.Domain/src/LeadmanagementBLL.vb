' Passes lead management calls to LeadManagementDAL. Every function creates its own DAL instance,
' forwards its arguments as given and returns the DAL result without looking at it. Saves report
' success as a Boolean, lookups and searches return DataTables, and the follow-up count comes back
' as a String. No state is shared between calls, so saves and lookups can run in any order.
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.SqlDataLayer

Public Class LeadManagementBLL

    Public Function SaveLeadStatus(ByVal _LeadManagementDto As LeadManagementDto) As Boolean
        Dim objLeadManagementDAL As New LeadManagementDAL()
        Return (objLeadManagementDAL.SaveLeadStatus(_LeadManagementDto))
    End Function

    ''' <summary>
    ''' The parameter has the same name as its type, ReadyToMapLead, and the object is handed to the
    ''' DAL's SaveLeadPtMapping unchanged.
    ''' </summary>
    Public Function SaveLeadPtMapping(ReadyToMapLead As ReadyToMapLead) As Boolean
        Dim objLeadManagementDAL As New LeadManagementDAL()
        Return (objLeadManagementDAL.SaveLeadPtMapping(ReadyToMapLead))
    End Function

    Public Function SaveLeadCommunication(ByVal _LeadManagementDto As LeadCommunicationDto) As Boolean
        Dim objLeadManagementDAL As New LeadManagementDAL()
        Return (objLeadManagementDAL.SaveLeadCommunication(_LeadManagementDto))
    End Function

    ''' <summary>
    ''' The four lookup functions from here on share one shape. sFilterConditions defaults to an
    ''' empty string when omitted and is handed over untouched, so the DAL decides any filtering.
    ''' </summary>
    Public Function GetCommunicationForLead(Optional ByVal sFilterConditions As String = "") As DataTable
        Dim objLeadManagementDAL As New LeadManagementDAL()
        Return (objLeadManagementDAL.GetCommunicationForLead(sFilterConditions))
    End Function

    Public Function GetLeadType(Optional ByVal sFilterConditions As String = "") As DataTable
        Dim objLeadManagementDAL As New LeadManagementDAL()
        Return (objLeadManagementDAL.GetLeadType(sFilterConditions))
    End Function

    Public Function GetLeadStatus(Optional ByVal sFilterConditions As String = "") As DataTable
        Dim objLeadManagementDAL As New LeadManagementDAL()
        Return (objLeadManagementDAL.GetLeadStatus(sFilterConditions))
    End Function

    Public Function GetLeadResult(Optional ByVal sFilterConditions As String = "") As DataTable
        Dim objLeadManagementDAL As New LeadManagementDAL()
        Return (objLeadManagementDAL.GetLeadResult(sFilterConditions))
    End Function

    Public Function GetLeadPurpose(Optional ByVal sFilterConditions As String = "") As DataTable
        Dim objLeadManagementDAL As New LeadManagementDAL()
        Return (objLeadManagementDAL.GetLeadPurpose(sFilterConditions))
    End Function

    ''' <summary>
    ''' Forwards to the DAL's LeadSearch, while callers of this class must use the spelling
    ''' LeadeSearch.
    ''' </summary>
    Public Function LeadeSearch(_Filter As String) As DataTable
        Dim objLeadManagementDAL As New LeadManagementDAL()
        Return (objLeadManagementDAL.LeadSearch(_Filter))
    End Function

    Public Function CommSearch(_Filter As String) As DataTable
        Dim objLeadManagementDAL As New LeadManagementDAL()
        Return (objLeadManagementDAL.CommSearch(_Filter))
    End Function

    Public Function LeadDetails(_Filter As String) As DataTable
        Dim objLeadManagementDAL As New LeadManagementDAL()
        Return (objLeadManagementDAL.LeadDetails(_Filter))
    End Function

    ''' <summary>
    ''' Mhcode is optional and reaches the DAL as an empty string when it is not given. The String
    ''' result is returned as it is, so a caller that needs a number must parse it.
    ''' </summary>
    Public Function GetFollowUpCnt(ldcSlno As String, Optional ByVal Mhcode As String = "") As String
        Dim objLeadManagementDAL As New LeadManagementDAL()
        Return objLeadManagementDAL.GetFollowUpCnt(ldcSlno, Mhcode)
    End Function
End Class
