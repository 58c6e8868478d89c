''' <summary>
''' Creates, updates, deletes and lists user groups, building a new UserGroupDAL in each method.
''' Create and Update first run the private name check, which reports failure only by throwing, so a
''' rejected DTO never reaches the DAL. Delete and the read methods go straight to the DAL with no
''' checks.
''' </summary>
Public Class UserGroupBLL

    ''' <summary>
    ''' Assigns no return value, so it returns the default False even when the name passes; callers
    ''' rely only on the exceptions it throws. A GroupName of Nothing fails at Trim with a
    ''' NullReferenceException.
    ''' </summary>
    Private Function IsValid( 
        ByVal hGroupdto As Cylaza.Sysatro.CAS.Core.UserGroupDto) As Boolean


        ' Checked on the trimmed name, so padding is ignored; a 75-character name yields "Group
        ' Name length exceeds [75] the limit of 70 characters."
        If hGroupdto.GroupName.Trim.Length > 70 Then
            Throw New Exception("Group Name length exceeds [" & 
                hGroupdto.GroupName.Trim.Length & "] the limit of 70 characters.")
        End If
        
        ' A name of only spaces trims to length 0 and is rejected here.
        If hGroupdto.GroupName.Trim.Length = 0 Then
            Throw New Exception("Group Name cannot be blank.")
        End If

    End Function

    Public Function Create(ByVal hGroupdto As _
        Cylaza.Sysatro.CAS.Core.UserGroupDto) As Cylaza.Sysatro.CAS.Core.UserGroupDto
        
        
        Dim usergroupDal As New Cylaza.Sysatro.CAS.SqlDataLayer.UserGroupDAL
        ' The result is ignored; an invalid name throws before CreateUserGroup runs.
        IsValid(hGroupdto)
        Return usergroupDal.CreateUserGroup(hGroupdto)
    End Function

    Public Function Update(ByVal hGroupdto As _
        Cylaza.Sysatro.CAS.Core.UserGroupDto) As _
        Cylaza.Sysatro.CAS.Core.UserGroupDto
        Dim usergroupDal As New Cylaza.Sysatro.CAS.SqlDataLayer.UserGroupDAL
        ' Validation runs before the update, as in Create.
        IsValid(hGroupdto)
        Return usergroupDal.UpdateUserGroup(hGroupdto)
    End Function
    
    ''' <summary>
    ''' No validation; the id goes straight to the DAL.
    ''' </summary>
    Public Function Delete(ByVal nId As Long) As Boolean
        Dim usergroupDal As New Cylaza.Sysatro.CAS.SqlDataLayer.UserGroupDAL
        Return usergroupDal.DeleteUserGroup(nId)
    End Function
    
    Public Function Retrieve(ByVal _Criteria As Cylaza.Sysatro.CAS.Core.Criteria) As _
        IEnumerable(Of Cylaza.Sysatro.CAS.Core.UserGroupDto)
        
        Dim usergroupDal As New Cylaza.Sysatro.CAS.SqlDataLayer.UserGroupDAL
        Return usergroupDal.GetUserGroup(_Criteria)
    End Function

    ''' <summary>
    ''' Overload with no criteria; the other overload forwards a Criteria object to the DAL.
    ''' </summary>
    Public Function RetrieveAsDt() As DataTable
        Dim usergroupDal As New Cylaza.Sysatro.CAS.SqlDataLayer.UserGroupDAL
        Return usergroupDal.GetUserGroupAsDt()
    End Function

    Public Function RetrieveAsDt(ByVal _Criteria As Cylaza.Sysatro.CAS.Core.Criteria) As DataTable
        Dim usergroupDal As New Cylaza.Sysatro.CAS.SqlDataLayer.UserGroupDAL
        Return usergroupDal.GetUserGroupAsDt(_Criteria)
    End Function

End Class
