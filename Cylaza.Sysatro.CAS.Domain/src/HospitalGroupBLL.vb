' Validates hospital group details and passes create, update, delete and lookup calls on to
' HospitalGroupDAL. Each data method builds a fresh HospitalGroupDAL and returns its result
' unchanged, so the class keeps no state between calls. Create and Update do not call IsValid
' themselves, so a caller that wants the length and blank checks must call IsValid first.
Imports Cylaza.Sysatro.CAS.SqlDataLayer
Imports Cylaza.Sysatro.CAS.Core
Public Class HospitalGroupBLL
    ''' <summary>
    ''' Checks the fields in a fixed order and throws on the first rule that fails, so it either
    ''' returns True or raises; it never returns False. Lengths are measured after Trim. For
    ''' example, "  Ward A  " counts as 6 characters and passes, while a 101-character name fails
    ''' even if callers added no padding. The exception message reports the trimmed length that was
    ''' found.
    ''' </summary>
    Public Function IsValid(ByVal hGroupdto As HospitalGroupDto) As Boolean
        If hGroupdto.GroupName.Trim.Length > 100 Then
            Throw New Exception("Group Name length exceeds [" & hGroupdto.GroupName.Trim.Length & "] the limit of 100 characters.")
        ElseIf hGroupdto.GroupName.Trim.Length = 0 Then
            Throw New Exception("Group Name cannot be blank.")
        End If
        If hGroupdto.GroupAlias.Trim.Length > 10 Then
            Throw New Exception("Short Name length exceeds [" & hGroupdto.GroupAlias.Trim.Length & "] the limit of 10 characters.")
        ElseIf hGroupdto.GroupAlias.Trim.Length = 0 Then
            Throw New Exception("Short Name cannot be blank.")
        End If
        ' From here on only upper limits apply. Address, phone, email and website may be empty,
        ' unlike name and short name, which are rejected when blank.
        If hGroupdto.GroupAddress1.Trim.Length > 100 Then
            Throw New Exception("Address1 length exceeds [" & hGroupdto.GroupAddress1.Trim.Length & "] the limit of 100 characters.")
        End If
        If hGroupdto.GroupAddress2.Trim.Length > 100 Then
            Throw New Exception("Address2 length exceeds [" & hGroupdto.GroupAddress2.Trim.Length & "] the limit of 100 characters.")
        End If

        If hGroupdto.GroupAddress3.Trim.Length > 100 Then
            Throw New Exception("Address3 length exceeds [" & hGroupdto.GroupAddress3.Trim.Length & "] the limit of 100 characters.")
        End If
        If hGroupdto.GroupPhone.Trim.Length > 50 Then
            Throw New Exception("Phone length exceeds [" & hGroupdto.GroupPhone.Trim.Length & "] the limit of 50 characters.")
        End If

        If hGroupdto.GroupEmail.Trim.Length > 100 Then
            Throw New Exception("Email length exceeds [" & hGroupdto.GroupEmail.Trim.Length & "] the limit of 100 characters.")
        End If

        If hGroupdto.GroupWebsite.Trim.Length > 100 Then
            Throw New Exception("Website length exceeds [" & hGroupdto.GroupWebsite.Trim.Length & "] the limit of 100 characters.")
        End If

        Return True
    End Function

    Public Function Create(ByVal hGroupdto As HospitalGroupDto) As HospitalGroupDto
        Dim _HospitalGroupDAL As New HospitalGroupDAL()
        Return _HospitalGroupDAL.CreateHospitalGroup(hGroupdto)
    End Function

    Public Function Update(ByVal hGroupdto As HospitalGroupDto) As HospitalGroupDto
        Dim _HospitalGroupDAL As New HospitalGroupDAL()
        Return _HospitalGroupDAL.UpdateHospitalGroup(hGroupdto)
    End Function

    Public Function Delete(ByVal nId As Int64) As Boolean
        Dim _HospitalGroupDAL As New HospitalGroupDAL()
        Return _HospitalGroupDAL.DeleteHospitalGroup(nId)
    End Function

    Public Function Retrieve(ByVal _Criteria As Criteria) As IEnumerable(Of HospitalGroupDto)
        Dim _hospitalGroupDAL As New HospitalGroupDAL()
        Return _hospitalGroupDAL.GetHospitalGroup(_Criteria)
    End Function

    ''' <summary>
    ''' This overload takes no criteria and calls the DAL's parameterless GetHospitalGroupAsDt. The
    ''' next overload passes a Criteria to the matching DAL overload.
    ''' </summary>
    Public Function RetrieveAsDt() As DataTable
        Dim _HospitalGroupDAL As New HospitalGroupDAL
        Return _HospitalGroupDAL.GetHospitalGroupAsDt()
    End Function

    Public Function RetrieveAsDt(ByVal _Criteria As Criteria) As DataTable
        Dim _HospitalGroupDAL As New HospitalGroupDAL
        Return _HospitalGroupDAL.GetHospitalGroupAsDt(_Criteria)
    End Function
End Class
