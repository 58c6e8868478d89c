' Xunit facts that seed a shared database through TestDb and check what NmcApiBLL reads and
' writes. Each fact calls TestDb.StartPage and then empties every table its call reads, so every
' expected value comes only from rows inserted in that fact. The token facts seed APPTOKEN
' directly and read it back through the class. The visit fact builds the chain from doctor to
' speciality to department to mapping, then checks the rows that a two-day window returns for
' hospital "01".
Imports System.Data
Imports System.Linq
Imports Cylaza.Sysatro.CAS.Domain
Imports Xunit

''' <summary>
''' NmcApiBLL: the health authority's interface. GetVisitDataList gives a hospital's outpatient
''' visits of the days with patient data, the visit's transaction type (emergency 3, new 1, else 2)
''' and the authority's code of the doctor's department where one is mapped (APIMASTERMAP).
''' The caller's API token is issued (GenerateTokenData) and read back (GetApIToken, GetTokenValidity).
''' </summary>
Public Class NmcApiBLLTests

    ''' <summary>
    ''' A fixed day, so the visit window and the visit dates do not depend on the clock.
    ''' </summary>
    Private ReadOnly Day As Date = New Date(2025, 1, 6)

    <Fact>
    Public Sub EachAppReadsItsOwnNewestToken()
        TestDb.StartPage()
        TestDb.Empty("apptoken")
        ' Each app has its own token and start time, so each lookup can only match its own app id
        ' and never returns the other app's token.
        TestDb.Exec("INSERT INTO apptoken (apc_appid, apc_token, apd_starttime) VALUES ('APP1', 'TOKEN-1', $1), ('APP2', 'TOKEN-2', $2)", Date.Now.AddMinutes(-10), Date.Now.AddMinutes(-5))

        Assert.Equal("TOKEN-1", New NmcApiBLL().GetApIToken("APP1"))
        Assert.Equal("TOKEN-2", New NmcApiBLL().GetApIToken("APP2"))
    End Sub

    <Fact>
    Public Sub VisitsOfTheDaysGoWithTheirTypeAndMappedDepartment()
        TestDb.StartPage()
        TestDb.Empty("visitmast", "patient", "visitdetl", "doctor", "speciality", "department", "nmcdepartments", "apimastermap")
        TestDb.Exec("INSERT INTO department (dp_code) VALUES ('01'), ('02')")
        TestDb.Exec("INSERT INTO speciality (sp_code, dp_code) VALUES ('S1', '01'), ('S2', '02')")
        TestDb.Exec("INSERT INTO doctor (do_code, sp_code) VALUES ('D001', 'S1'), ('D002', 'S2')")
        TestDb.Exec("INSERT INTO nmcdepartments (nm_dpcode, nmc_deptname) VALUES ('NM10', 'GENERAL MEDICINE')")
        ' Only department '01' has a DEPARTMENT mapping. The 'DOCTOR' row keyed '02' is not used
        ' for department '02', so V2 comes back with a null code.
        TestDb.Exec("INSERT INTO apimastermap (apc_masterid, apc_mediwaremastercode, apc_mapcode) VALUES ('DEPARTMENT', '01', 'NM10'), ('DOCTOR', '02', 'NM10')")
        TestDb.Exec("INSERT INTO patient (pt_no, ptc_ptname, ptc_sex, ptn_yearage, ptd_dob, ptc_loadd1, ptc_loadd3, ptc_lopin, ptc_mobile) VALUES " &
                    "('P0001', 'JOHN MATHEW', 'M', 34, $1, 'ROSE VILLA', 'KOCHI', '682001', '9847000001'), ('P0002', 'ANU', 'F', 20, NULL, NULL, NULL, NULL, NULL)", New Date(1990, 5, 1))
        ' V1 falls at 09:00 on the first day and V2 at 23:00 on the last day. V3 belongs to
        ' hospital '02' and V4 falls two days after the start, so only V1 and V2 fall in the
        ' window. V2 shows that the end date covers its whole day.
        TestDb.Exec("INSERT INTO visitmast (vsc_slno, pt_no, vsd_date, mh_code, emergency_visit) VALUES " &
                    "('V1', 'P0001', $1, '01', 'N'), ('V2', 'P0002', $2, '01', 'Y'), ('V3', 'P0001', $1, '02', 'N'), ('V4', 'P0001', $3, '01', 'N')",
                    Day.AddHours(9), Day.AddDays(1).AddHours(23), Day.AddDays(2))
        TestDb.Exec("INSERT INTO visitdetl (vsc_slno, do_code, vsc_ent) VALUES ('V1', 'D001', 'N'), ('V2', 'D002', 'Y'), ('V3', 'D001', 'N'), ('V4', 'D001', 'N')")

        Dim visits As DataTable = New NmcApiBLL().GetVisitDataList(Day, Day.AddDays(1), "01")

        Assert.Equal({"V1", "V2"}, visits.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("VISIT_ID"))).ToArray())
        ' V1 gives "1" and V2, flagged emergency_visit 'Y', gives "3". Both come back as strings.
        Assert.Equal({"1", "3"}, visits.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("TRANSACTION_TYPE"))).ToArray())
        ' The upper-case stored name is returned in title case.
        Assert.Equal("John Mathew", visits.Rows(0)("PTC_NAME"))
        Assert.Equal("ROSE VILLA,KOCHI-682001", visits.Rows(0)("ADDRESS"))
        ' The year is taken from the date of birth and returned as a string.
        Assert.Equal("1990", visits.Rows(0)("YEAR_OF_BIRTH"))
        Assert.Equal({"NM10", "GENERAL MEDICINE"}, {visits.Rows(0)("DEPARTMENT_VISITED_CODE"), visits.Rows(0)("DEPARTMENT_VISITED_NAME")})
        Assert.IsType(Of DBNull)(visits.Rows(1)("DEPARTMENT_VISITED_CODE"))
    End Sub

    <Fact>
    Public Sub IssuedTokenIsReadBackWithItsAge()
        TestDb.StartPage()
        TestDb.Empty("apptoken")
        TestDb.Exec("INSERT INTO apptoken (apc_appid, apc_token, apd_starttime) VALUES ('APP1', 'OLDTOKEN', $1)", Date.Now.AddHours(-2))

        Call New NmcApiBLL().GenerateTokenData("APP1", "TOKEN-42")

        Assert.Equal({"TOKEN-42"}, TestDb.Rows("SELECT apc_token FROM apptoken").Rows.Cast(Of DataRow).Select(Function(r) CStr(r(0))).ToArray())
        Assert.Equal("TOKEN-42", New NmcApiBLL().GetApIToken("APP1"))
        Assert.InRange(CDec(New NmcApiBLL().GetTokenValidity("TOKEN-42")), 0D, 60D)
        Assert.Equal("", New NmcApiBLL().GetTokenValidity("UNKNOWN"))
    End Sub

End Class
