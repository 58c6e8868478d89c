' Saves, updates and lists contact groups and contacts through a ContactsManagementDAL created per
' call. The save and update methods turn the data layer's Boolean into an explicit True or False,
' which gives the same value as returning it directly. The list methods return DataTables
' unchanged.
Imports System.Data
Imports System.Data.SqlClient
Imports System.Data.Common
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.SqlDataLayer

Public Class ContactsManagementBLL

    ''' <summary>
    ''' FLG defaults to True and goes to the data layer with the DTO. The method returns True only
    ''' when ContactsGroupSave returns True.
    ''' </summary>
    Public Function ContactsGroupSave(ByVal _contactsGroupdto As ContactsGroupDto, Optional ByVal FLG As Boolean = True) As Boolean
        Dim _ContactsManagementDal As New ContactsManagementDAL
        Dim iRetStatus As Boolean = _ContactsManagementDal.ContactsGroupSave(_contactsGroupdto, FLG)
        If iRetStatus Then
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Same shape as ContactsGroupSave: FLG defaults to True, and the method returns True only when
    ''' the data layer reports success.
    ''' </summary>
    Public Function ContactsSave(ByVal _contactsDto As ContactsDto, Optional ByVal FLG As Boolean = True) As Boolean
        Dim _ContactsManagementDal As New ContactsManagementDAL
        Dim iRetStatus As Boolean = _ContactsManagementDal.ContactsSave(_contactsDto, FLG)
        If iRetStatus Then
            Return True
        End If
        Return False
    End Function

    Public Function GetContactGroups(Optional ByVal _status As String = "") As DataTable
        Dim _ContactsManagementDal As New ContactsManagementDAL
        Return _ContactsManagementDal.GetContactGroups(_status)

    End Function

    ''' <summary>
    ''' _filterConditions defaults to an empty string and is handed over unchanged.
    ''' </summary>
    Public Function GetContacts(Optional ByVal _filterConditions As String = "") As DataTable
        Dim _ContactsManagementDal As New ContactsManagementDAL
        Return _ContactsManagementDal.GetContacts(_filterConditions)

    End Function

    Public Function ContactsUpdate(ByVal _contactsDto As ContactsDto, Optional ByVal flg As Boolean = False) As Boolean
        Dim _ContactsManagementDal As New ContactsManagementDAL
        ' Only the DTO is forwarded to ContactsUpdate, and its Boolean result decides the return
        ' value.
        Dim iRetStatus As Boolean = _ContactsManagementDal.ContactsUpdate(_contactsDto)
        If iRetStatus Then
            Return True
        End If
        Return False
    End Function
End Class
