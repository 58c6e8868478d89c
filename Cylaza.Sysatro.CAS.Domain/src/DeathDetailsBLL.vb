' Reads and deletes death records through DeathDetailsDAL, with a new DAL object for each call.
' Before saving, it fills the DTO's patient fields from the inpatient record. SaveDeath first
' looks up the patient by number and IP number, then copies the name, address, sex, age, relation,
' next of kin, bed and admission date into the DTO. Finally it hands the enriched DTO and PageMode
' to the DAL.
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.SqlDataLayer
Public Class DeathDetailsBLL

    Public Function GetDeathDetail(Optional ByVal PatientNo As String = "", Optional ByVal IPNo As String = "") As DataTable
        Dim _deathDetails As New DeathDetailsDAL
        Return _deathDetails.GetDeathDetails(PatientNo, IPNo)
    End Function
    Public Function SaveDeath(ByVal DeathDetaildto As DeathDetailsDto, ByVal PageMode As String) As Boolean
        Dim DeathDetailsDAL As New DeathDetailsDAL
        Dim objcls As ClassDbFunctions
        Dim _PatientDAL As New PatientDAL
        Dim _tbPatient As DataTable

        Dim bStus As Boolean = False
        objcls = New ClassDbFunctions
        ' Looks the patient up as an inpatient ("IP") by patient and IP number, and only the first
        ' returned row is used. A null or empty result leaves the DTO as the caller filled it, and
        ' the save still proceeds.
        _tbPatient = _PatientDAL.GetPatientById(DeathDetaildto.PatientNo, "IP", DeathDetaildto.IpNo, "", "")
        If _tbPatient IsNot Nothing Then
            If _tbPatient.Rows.Count > 0 Then
                ' Each column is guarded by IsDBNull, so a NULL in the database keeps the DTO's
                ' existing value instead of overwriting it.
                If IsDBNull(_tbPatient.Rows(0)("SalutationCode")) = False Then
                    DeathDetaildto.SACode = _tbPatient.Rows(0)("SalutationCode").ToString().Trim()
                End If
                ' Unlike the code and relation fields, which are trimmed strings, these values are
                ' assigned as raw objects and converted implicitly to each DTO property's type.
                If IsDBNull(_tbPatient.Rows(0)("PTC_PTNAME")) = False Then
                    DeathDetaildto.PTName = _tbPatient.Rows(0)("PTC_PTNAME")
                End If
                If IsDBNull(_tbPatient.Rows(0)("PTC_LOADD1")) = False Then
                    DeathDetaildto.Address1 = _tbPatient.Rows(0)("PTC_LOADD1")
                End If
                If IsDBNull(_tbPatient.Rows(0)("PTC_LOADD2")) = False Then
                    DeathDetaildto.Address2 = _tbPatient.Rows(0)("PTC_LOADD2")
                End If
                If IsDBNull(_tbPatient.Rows(0)("PTC_LOADD3")) = False Then
                    DeathDetaildto.Address3 = _tbPatient.Rows(0)("PTC_LOADD3")
                End If
                If IsDBNull(_tbPatient.Rows(0)("PTC_LOADD4")) = False Then
                    DeathDetaildto.Address4 = _tbPatient.Rows(0)("PTC_LOADD4")
                End If
                If IsDBNull(_tbPatient.Rows(0)("PTC_SEX")) = False Then
                    DeathDetaildto.Gender = _tbPatient.Rows(0)("PTC_SEX")
                End If
                If IsDBNull(_tbPatient.Rows(0)("PTN_DAYAGE")) = False Then
                    DeathDetaildto.DayAge = _tbPatient.Rows(0)("PTN_DAYAGE")
                End If
                If IsDBNull(_tbPatient.Rows(0)("PTN_MONTHAGE")) = False Then
                    DeathDetaildto.MonthAge = _tbPatient.Rows(0)("PTN_MONTHAGE")
                End If
                If IsDBNull(_tbPatient.Rows(0)("PTN_YEARAGE")) = False Then
                    DeathDetaildto.YearAge = _tbPatient.Rows(0)("PTN_YEARAGE")
                End If
                If IsDBNull(_tbPatient.Rows(0)("RELATIONCODE")) = False Then
                    DeathDetaildto.RECode = _tbPatient.Rows(0)("RELATIONCODE").ToString().Trim()
                End If
                If IsDBNull(_tbPatient.Rows(0)("NextOfKin")) = False Then
                    DeathDetaildto.Relative = _tbPatient.Rows(0)("NextOfKin").ToString().Trim()
                End If
                If IsDBNull(_tbPatient.Rows(0)("bedcode")) = False Then
                    DeathDetaildto.BedCode = _tbPatient.Rows(0)("bedcode").ToString().Trim()
                End If
                If IsDBNull(_tbPatient.Rows(0)("NextOfKin")) = False Then
                    DeathDetaildto.Relative = _tbPatient.Rows(0)("NextOfKin").ToString().Trim()
                End If
                ' The admission date is copied so the saved death record carries it from the
                ' patient record rather than from the caller.
                If IsDBNull(_tbPatient.Rows(0)("ADMITDATE")) = False Then
                    DeathDetaildto.DRDAdmitDate = _tbPatient.Rows(0)("ADMITDATE")
                End If
            End If
        End If
        ' Runs whether or not the patient lookup found a row. PageMode goes to the DAL unchanged,
        ' and the DAL's Boolean is returned.
        bStus = DeathDetailsDAL.SaveDeath(DeathDetaildto, PageMode)
        Return bStus
    End Function

    ''' <summary>
    ''' The deletion takes the serial number, patient, user and death date, and passes all four to
    ''' the DAL.
    ''' </summary>
    Public Function DeleteDeathEntry(ByVal DRSlno As String, ByVal patientNo As String, ByVal UserID As String, ByVal Deathdate As DateTime) As Boolean
        Dim DeathdDal As New DeathDetailsDAL
        Return DeathdDal.DeleteDeathEntry(DRSlno, patientNo, UserID, Deathdate)
    End Function

End Class
