' Validates hospital records and forwards hospital, multi-hospital, currency and tax queries to a
' new HospitalDAL for each call. Nothing in this class calls the public IsValid, so callers that
' want its checks must call it themselves. The retrieval methods return the DAL result unchanged.
Imports System.Collections.Generic
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.SqlDataLayer

Public Class HospitalBLL

    ''' <summary>
    ''' Every check trims first, so surrounding spaces never count toward a limit or toward being
    ''' non-blank: "  ABC  " is measured as 3. The first failing check throws and the later fields
    ''' are not examined. Any of these properties being Nothing makes Trim throw a
    ''' NullReferenceException.
    ''' </summary>
    Public Function IsValid(ByVal hospDto As HospitalDto) As Boolean
        ' The over-length test comes before the blank test. A code of 12 characters after trimming
        ' throws with "[12]" in the message.
        If hospDto.HospitalCode.Trim.Length > 10 Then _
            Throw New Exception("Hospital Code length exceeds [" & hospDto.HospitalCode.Trim.Length & "] the limit of 10 characters.")
        If hospDto.HospitalCode.Trim.Length = 0 Then _
            Throw New Exception("Hospital Code cannot be blank.")

        If hospDto.HospitalName.Trim.Length > 100 Then _
        Throw New Exception("Hospital Name length exceeds [" & hospDto.HospitalName.Trim.Length & "] the limit of 100 characters.")
        If hospDto.HospitalName.Trim.Length = 0 Then _
            Throw New Exception("Hospital Name cannot be blank.")

        If hospDto.HospitalAlias.Trim.Length > 10 Then _
            Throw New Exception("Short Name length exceeds [" & hospDto.HospitalAlias.Trim.Length & "] the limit of 10 characters.")
        If hospDto.HospitalAlias.Trim.Length = 0 Then _
            Throw New Exception("Short Name cannot be blank.")

        ' The four address lines, phone, website and e-mail have only upper limits, so blank
        ' values pass.
        If hospDto.HospitalAddress1.Trim.Length > 100 Then _
            Throw New Exception("Address1 length exceeds [" & hospDto.HospitalAddress1.Trim.Length & "] the limit of 100 characters.")
        If hospDto.HospitalAddress2.Trim.Length > 100 Then _
            Throw New Exception("Address2 length exceeds [" & hospDto.HospitalAddress2.Trim.Length & "] the limit of 100 characters.")
        If hospDto.HospitalAddress3.Trim.Length > 100 Then _
            Throw New Exception("Address3 length exceeds [" & hospDto.HospitalAddress3.Trim.Length & "] the limit of 100 characters.")
        If hospDto.HospitalAddress4.Trim.Length > 100 Then _
            Throw New Exception("Address4 length exceeds [" & hospDto.HospitalAddress4.Trim.Length & "] the limit of 100 characters.")

        If hospDto.HospitalPhone.Trim.Length > 50 Then _
            Throw New Exception("Phone length exceeds [" & hospDto.HospitalPhone.Trim.Length & "] the limit of 50 characters.")
        If hospDto.HospitalWeb.Trim.Length > 100 Then _
            Throw New Exception("Website length exceeds [" & hospDto.HospitalWeb.Trim.Length & "] the limit of 100 characters.")
        If hospDto.HospitalEmail.Trim.Length > 100 Then _
            Throw New Exception("E-mail length exceeds [" & hospDto.HospitalEmail.Trim.Length & "] the limit of 100 characters.")

        ' Reached only when every check passes; IsValid never returns False.
        Return True
    End Function

    Public Function Retrieve(ByVal _Criteria As Criteria) As IEnumerable(Of HospitalDto)
        Dim hospitalDAL As New HospitalDAL
        Return hospitalDAL.GetHospital(_Criteria)
    End Function

    Public Function RetrieveAsDt() As DataTable
        Dim hospitalDAL As New HospitalDAL
        Return hospitalDAL.GetHospitalAsDt()
    End Function

    ''' <summary>
    ''' An omitted _sMhCode is sent to the DAL as an empty string. The parameterless overload above
    ''' calls a different DAL overload.
    ''' </summary>
    Public Function RetrieveAsDt(ByVal _Criteria As Criteria, Optional ByVal _sMhCode As String = "") As DataTable
        Dim hospitalDAL As New HospitalDAL
        Return hospitalDAL.GetHospitalAsDt(_Criteria, _sMhCode)
    End Function
    Public Function GetMultiHospital(Optional ByVal usCode As String = "", Optional ByVal MH_CODE As String = "") As DataTable
        Dim _hospitalDAL As New HospitalDAL
        Return _hospitalDAL.GetMultiHospital(usCode, MH_CODE)
    End Function
    Public Function getcurrency(Optional ByVal MH_CODE As String = "") As DataTable
        Dim _hospitalDAL As New HospitalDAL
        Return _hospitalDAL.getcurrency(MH_CODE)
    End Function
    ''' <summary>
    ''' SqlQueryString defaults to an empty string and is passed on unchanged.
    ''' </summary>
    Public Function GetTaxes(Optional ByVal SqlQueryString As String = "") As DataTable
        Dim _hospitalDAL As New HospitalDAL
        Return _hospitalDAL.GetTaxes(SqlQueryString)
    End Function
    Public Function GetTaxSettings(ByVal _MhCode As String) As DataTable
        Dim _hospitalDAL As New HospitalDAL
        Return _hospitalDAL.GetTaxSettings(_MhCode)
    End Function
End Class
