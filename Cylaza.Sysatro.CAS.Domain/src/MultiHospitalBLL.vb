' Validates the field lengths of a hospital record and retrieves hospital and location data
' through MultiHospitalDAL. IsValid signals failure by throwing an Exception with a message rather
' than returning False, so callers must catch it. The retrieval methods create a fresh DAL on each
' call and return its results unchanged.
Imports Cylaza.Sysatro.CAS.SqlDataLayer
Imports Cylaza.Sysatro.CAS.Core


Public Class MultiHospitalBLL

#Region "Business Rules"

    ''' <summary>
    ''' Checks run in a fixed order and stop at the first failure. Every length is measured after
    ''' Trim, so surrounding spaces never count. For MH_Code, " AB " trims to length 2 and passes,
    ''' while "ABC" has length 3 and throws with 3 in the message. A field that is Nothing raises
    ''' NullReferenceException from Trim before its check applies.
    ''' </summary>
    Public Function IsValid(ByVal hospDto As MultiHospitalDto) As Boolean

        If hospDto.MH_Code.Trim.Length > 2 Then
            Throw New Exception("MultiHospital Code length exceeds [" & hospDto.MH_Code.Trim.Length & "] the limit of 2 characters.")
        End If

        If hospDto.MH_Code.Trim.Length = 0 Then
            Throw New Exception("MultiHospital Code cannot be blank.")
        End If

        If hospDto.MultiHospitalName.Trim.Length > 40 Then
            Throw New Exception("MultiHospital Name length exceeds [" & hospDto.MultiHospitalName.Trim.Length & "] the limit of 40 characters.")
        End If

        If hospDto.MultiHospitalName.Trim.Length = 0 Then
            Throw New Exception("MultiHospital Name cannot be blank.")
        End If

        If hospDto.MultiHospitalAlias.Trim.Length > 5 Then
            Throw New Exception("Short Name length exceeds [" & hospDto.MultiHospitalAlias.Trim.Length & "] the limit of 5 characters.")
        End If

        If hospDto.MultiHospitalAlias.Trim.Length = 0 Then
            Throw New Exception("Short Name cannot be blank.")
        End If


        ' The address, phone, static IP, colour and e-mail fields have only upper limits, so blank
        ' values pass.
        If hospDto.MultiAddress1.Trim.Length > 40 Then
            Throw New Exception("Address1 length exceeds [" & hospDto.MultiAddress1.Trim.Length & "] the limit of 40 characters.")
        End If
        If hospDto.MultiAddress2.Trim.Length > 100 Then
            Throw New Exception("Address2 length exceeds [" & hospDto.MultiAddress2.Trim.Length & "] the limit of 40 characters.")
        End If
        If hospDto.MultiAddress3.Trim.Length > 100 Then
            Throw New Exception("Address3 length exceeds [" & hospDto.MultiAddress3.Trim.Length & "] the limit of 40 characters.")
        End If
        If hospDto.MultiAddress4.Trim.Length > 100 Then
            Throw New Exception("Address4 length exceeds [" & hospDto.MultiAddress4.Trim.Length & "] the limit of 40 characters.")
        End If

        If hospDto.MultiPhone.Trim.Length > 20 Then
            Throw New Exception("Phone length exceeds [" & hospDto.MultiPhone.Trim.Length & "] the limit of 20 characters.")
        End If

        If hospDto.MultiStaticIP.Trim.Length > 25 Then
            Throw New Exception("Website length exceeds [" & hospDto.MultiStaticIP.Trim.Length & "] the limit of 25 characters.")
        End If

        If hospDto.MultiColour.Trim.Length > 15 Then
            Throw New Exception("Website length exceeds [" & hospDto.MultiColour.Trim.Length & "] the limit of 15 characters.")
        End If

        If hospDto.MultiEmail.Trim.Length > 100 Then
            Throw New Exception("E-mail length exceeds [" & hospDto.MultiEmail.Trim.Length & "] the limit of 100 characters.")
        End If

        ' Reached only when every check passes, so the method never returns False.
        Return True

    End Function

    ''' <summary>
    ''' Filtering is defined by the Core.Criteria passed in. The DAL returns typed MultiHospitalDto
    ''' items.
    ''' </summary>
    Public Function Retrieve(ByVal _Criteria As Core.Criteria) As IEnumerable(Of MultiHospitalDto)
        Dim MultiHospitalDAL As New MultiHospitalDAL
        Return MultiHospitalDAL.GetMultiHospital(_Criteria)
    End Function

    ''' <summary>
    ''' This overload applies no criteria. The overload below passes a Criteria through to the DAL.
    ''' </summary>
    Public Function RetrieveAsDt() As DataTable
        Dim MultiHospitalDAL As New MultiHospitalDAL
        Return MultiHospitalDAL.GetMultiHospitalAsDt
    End Function

    Public Function RetrieveAsDt(ByVal _Criteria As Core.Criteria) As DataTable
        Dim MultiHospitalDAL As New MultiHospitalDAL
        Return MultiHospitalDAL.GetMultiHospitalAsDt(_Criteria)
    End Function

    ''' <summary>
    ''' The filter text defaults to "" and is passed to the DAL as is.
    ''' </summary>
    Public Function GetLocation(Optional ByVal sFilterConditions As String = "") As DataTable
        Dim MultiHospitalDAL As New MultiHospitalDAL
        Return MultiHospitalDAL.GetLocation(sFilterConditions)
    End Function

#End Region

End Class
