' Validates salutation data and passes salutation requests to SalutationDAL. Create and Update
' call IsValid first, so a name or short name that fails its rules raises an exception before the
' DAL method is reached. Delete and the Retrieve overloads skip validation and forward straight to
' the DAL. Each method creates its own SalutationDAL, so calls share no state.
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.SqlDataLayer
Public Class SalutationBLL

    '***************************** Begin of Private Functions *****************************

    Private Function IsValid(ByVal salDto As SalutationDto) As Boolean

        ' The upper-limit check comes before the blank check, so a 31-character name reports its
        ' length rather than being blank.
        If salDto.SaName.Trim.Length > 30 Then
            Throw New Exception("Salutation length exceeds [" & salDto.SaName.Trim.Length & "] the limit of 30 characters.")
        End If

        If salDto.SaName.Trim.Length = 0 Then
            Throw New Exception("Salutation cannot be blank.")
        End If
        ' The short name allows 1 to 8 characters after trimming, against 1 to 30 for the full
        ' name.
        If salDto.SaAlias.Trim.Length > 8 Then
            Throw New Exception("Short Name length exceeds [" & salDto.SaAlias.Trim.Length & "] the limit of 8 characters.")
        End If

        If salDto.SaAlias.Trim.Length = 0 Then
            Throw New Exception("Salutation Short Name cannot be blank.")
        End If
        Return True

    End Function

    '***************************** End of Private Functions *****************************

    '***************************** Begin of Public Functions *****************************

    'Description: Saves salutation information
    Public Function Create(ByVal salDto As SalutationDto) As SalutationDto
        Dim salDal As New SalutationDAL
        ' The result is not checked because a failure arrives as an exception, which stops the
        ' save before the DAL call.
        IsValid(salDto)
        Return salDal.CreateSalutation(salDto)
    End Function

    'Update: Updates salutation information
    Public Function Update(ByVal salDto As SalutationDto) As SalutationDto
        Dim salDal As New SalutationDAL
        ' Update applies the same rules as Create, so an existing record cannot be changed into an
        ' invalid one through this class.
        IsValid(salDto)
        Return salDal.UpdateSalutation(salDto)

    End Function

    'Delete: Delete the salutation referred by the nId 
    Public Function Delete(ByVal nId As Long) As Boolean
        Dim salDal As New SalutationDAL
        Return salDal.DeleteSalutation(nId)
    End Function

    'Retrieve: Retrieves all salutation information on criteria.
    Public Function Retrieve(ByVal _Criteria As Core.Criteria) As IEnumerable(Of SalutationDto)
        Dim salDal As New SalutationDAL
        Return salDal.GetSalutation(_Criteria)
    End Function
    ''' <summary>
    ''' The parameterless overload asks the DAL for its table without any criteria, while the
    ''' overload below passes the caller's criteria through.
    ''' </summary>
    Public Function RetrieveAsDt() As DataTable
        Dim salDal As New SalutationDAL
        Return salDal.GetSalutationAsDt()
    End Function
    Public Function RetrieveAsDt(ByVal _Criteria As Core.Criteria) As DataTable
        Dim salDal As New SalutationDAL
        Return salDal.GetSalutationAsDt(_Criteria)
    End Function


    '***************************** End of Public Functions *****************************

End Class
