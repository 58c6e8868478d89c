' Both tests open a page for hospital 02 and seed, through PutHospital, one HOSPITAL row and two
' MULTIHOSPITAL branches that differ only in the central flag. They then read the header through
' RetrieveAsDt with an empty Criteria.
Imports System.Data
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Domain
Imports Xunit

''' <summary>
''' HospitalBLL.RetrieveAsDt: the details of the session's hospital that pages print as the
''' header; in a central hospital the branch's own details come from MULTIHOSPITAL.
''' </summary>
Public Class HospitalBLLTests

    ''' <summary>
    ''' central is written to hoc_centralhospital; branch 02 differs from the hospital row in code,
    ''' name, alias, address and phone, so each assert shows which source a column came from.
    ''' </summary>
    Private Sub PutHospital(ByVal central As String)
        TestDb.Empty("hospital", "multihospital")
        TestDb.Exec("INSERT INTO hospital (ho_code, hoc_name, hoc_alias, hoc_add1, hoc_phone, hoc_centralhospital, hon_nursebkedtinhrs) " &
                    "VALUES ('01', 'GENERAL HOSPITAL', 'GH', 'MG ROAD', '0484-222', $1, 24)", central)
        TestDb.Exec("INSERT INTO multihospital (mh_code, mhc_desc, mhc_alias, mhc_add1, mhc_phone, mhc_status, mhc_hospannumber) VALUES " &
                    "('01', 'GENERAL HOSPITAL MAIN', 'GHM', 'MG ROAD', '0484-222', 'Y', 'PAN01'), ('02', 'CITY BRANCH', 'CB', 'CHURCH ROAD', '0484-333', 'Y', 'PAN02')")
    End Sub

    <Fact>
    Public Sub ReadsTheSessionHospitalsDetails()
        TestDb.StartPage("02")
        PutHospital("N")

        Dim found As DataTable = New HospitalBLL().RetrieveAsDt(New Criteria)

        ' Not central: the header is the HOSPITAL row's own, yet the PAN number expected is that
        ' of branch 02, the session hospital.
        Assert.Equal(1, found.Rows.Count)
        Assert.Equal("01", found.Rows(0)("HospitalCode"))
        Assert.Equal("GENERAL HOSPITAL", found.Rows(0)("HospitalName"))
        Assert.Equal("MG ROAD", found.Rows(0)("HospitalAddress1"))
        Assert.Equal(24D, found.Rows(0)("NursesBackDateEditInHours"))
        Assert.Equal("PAN02", found.Rows(0)("MHC_HOSPANNUMBER"))
    End Sub

    <Fact>
    Public Sub CentralHospitalShowsTheBranchsOwnDetails()
        TestDb.StartPage("02")
        PutHospital("Y")

        Dim found As DataTable = New HospitalBLL().RetrieveAsDt(New Criteria)

        Assert.Equal(1, found.Rows.Count)
        ' Central: code, name, alias and phone all come from branch 02 instead of the HOSPITAL
        ' row.
        Assert.Equal("02", found.Rows(0)("HospitalCode"))
        Assert.Equal("CITY BRANCH", found.Rows(0)("HospitalName"))
        Assert.Equal("CB", found.Rows(0)("HospitalAlias"))
        Assert.Equal("0484-333", found.Rows(0)("HospitalPhone"))
    End Sub

End Class
