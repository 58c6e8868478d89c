' Forwards immunization lookups, validation and saving to ImmunizationDAL, creating a fresh DAL
' for each call and returning its result unchanged, so the class holds no state. When a caller
' omits an optional parameter, the DAL receives the default: an empty string or False.
Imports Cylaza.Sysatro.CAS.SqlDataLayer
Imports Cylaza.Sysatro.CAS.Core


Public Class ImmunizationBLL

    ''' <summary>
    ''' No return type is declared, so the DAL's result comes back typed as Object and callers must
    ''' convert it.
    ''' </summary>
    Public Function BilledStatus(PrSlno As String, PdCode As String)
        Dim objDal As New ImmunizationDAL()
        Return objDal.BilledStatus(PrSlno, PdCode)
    End Function

    Public Function LoadImmunization(PatientNo As String, Optional Type As String = "", Optional OptionalVaccine As Boolean = False, Optional LoadSelected As Boolean = False, Optional callFrom As String = "", Optional DoCode As String = "") As DataTable
        Dim dtImm As DataTable
        Dim objDal As New ImmunizationDAL()
        dtImm = objDal.LoadImmunization(PatientNo, Type, OptionalVaccine, LoadSelected, callFrom, DoCode)
        Return dtImm
    End Function
    ''' <summary>
    ''' An omitted GivenDate is Nothing, which for DateTime means DateTime.MinValue (1 January
    ''' 0001). That value is what the DAL receives.
    ''' </summary>
    Public Function Validate(ImmSlno As String, PatientNo As String, Optional GivenDate As DateTime = Nothing) As String
        Dim strRes As String
        Dim objDal As New ImmunizationDAL()
        strRes = objDal.Validate(ImmSlno, PatientNo, GivenDate)
        Return strRes
    End Function

    ''' <summary>
    ''' Returns the DAL's String result for the whole list rather than a Boolean.
    ''' </summary>
    Public Function Save(_immDtoList As List(Of ImmunizationDto)) As String
        Dim objDAL As New ImmunizationDAL()
        Return objDAL.Save(_immDtoList)
    End Function

    Public Function GetImmnRemarks(ImmnSlno As String, Optional sFilter As String = "") As DataTable
        Dim objDAL As New ImmunizationDAL()
        Dim dt As DataTable

        dt = objDAL.GetImmnRemarks(ImmnSlno, sFilter)

        Return dt
    End Function

    Public Function GetImmnMedicines(ImmnSlno As String, patientNo As String) As DataTable
        Dim objDAL As New ImmunizationDAL()
        Dim dt As DataTable

        dt = objDAL.GetImmnMedicines(ImmnSlno, patientNo)

        Return dt
    End Function

    Public Function GetImmunization(Optional searchval As String = "") As DataTable
        Dim objDAL As New ImmunizationDAL()
        Dim dt As DataTable

        dt = objDAL.GetImmunization(searchval)

        Return dt
    End Function

End Class
