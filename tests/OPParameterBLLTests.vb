Imports System.Data
Imports Cylaza.Sysatro.CAS.Domain
Imports Xunit

''' <summary>
''' OPParameterBLL.RetrieveAsDt: the outpatient settings of the session's hospital (VW_OPPARAM),
''' with the visit grace minutes -999 and the appointment method 'N' when not set.
''' </summary>
Public Class OPParameterBLLTests

    <Fact>
    Public Sub SettingsOfTheSessionsHospitalAreRead()
        TestDb.StartPage("02")
        TestDb.Empty("opparam", "opparam_multi")
        TestDb.Exec("INSERT INTO opparam (opc_char, opc_ptnostartchar, opc_visit_graceminutes, opc_token_chk, opc_ptcode) VALUES ('N', NULL, NULL, NULL, 'OPD')")
        TestDb.Exec("INSERT INTO opparam_multi (mh_code, opc_first, opd_wdate) VALUES ('01', 'A', $1), ('02', NULL, $2)", New Date(2025, 1, 1), New Date(2025, 6, 2))

        Dim settings As DataTable = New OPParameterBLL().RetrieveAsDt()

        Assert.Equal(1, settings.Rows.Count)
        Assert.Equal({"N", "OPD", "N"}, {settings.Rows(0)("OPAddPrefixChar"), settings.Rows(0)("OPPatientTypeCode"), settings.Rows(0)("OPAppointmentMethod")})
        Assert.Equal(-999D, settings.Rows(0)("OPVisitGrace"))
        Assert.Equal(New Date(2025, 6, 2), settings.Rows(0)("OPWorkingDate"))
    End Sub

End Class
