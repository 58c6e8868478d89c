' Tests the hospital-group class through RetrieveAsDt, Retrieve, IsValid and GetLocation against
' seeded multihospital rows. Criteria entries name the DTO's properties rather than the columns,
' and RetrieveAsDt returns its columns under those property names. IsValid reports a failure by
' throwing an Exception with the message and returns True otherwise.
Imports System.Data
Imports System.Linq
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Domain
Imports Xunit

''' <summary>
''' MultiHospitalBLL: the hospitals of the group (MULTIHOSPITAL) are listed, filtered by the
''' page's criteria, with their flags defaulted to 'N'; IsValid refuses a code over 2 characters
''' and a blank name; GetLocation lists the places of the active hospitals (their comma lists split).
''' </summary>
Public Class MultiHospitalBLLTests

    <Fact>
    Public Sub HospitalsAreListedByCriteria()
        TestDb.StartPage()
        TestDb.Empty("multihospital")
        ' 01 and 02 are active and 03 is not; only 02 has CLINIC in its name.
        TestDb.Exec("INSERT INTO multihospital (mh_code, mhc_desc, mhc_alias, mhc_add1, mhc_phone, mhc_status, mhc_gst) VALUES " &
                    "('01', 'GENERAL HOSPITAL', 'GH', 'MG ROAD', '0484-2000001', 'Y', 'Y'), ('02', 'CITY CLINIC', 'CC', 'PARK ST', '0484-2000002', 'Y', NULL), ('03', 'OLD ANNEX', 'OA', NULL, NULL, 'N', NULL)")
        Dim active As New Criteria()
        ' The fourth argument joins this entry to the next one, and the last entry leaves it
        ' blank.
        active.Add("Active", "=", "Y", "AND ")
        active.Add("MultiHospitalName", "LIKE", "CLINIC", "")

        Dim found As DataTable = New MultiHospitalBLL().RetrieveAsDt(active)

        Assert.Equal({"02"}, found.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("MH_CODE"))).ToArray())
        Assert.Equal("CITY CLINIC", found.Rows(0)("MULTIHOSPITALNAME"))
        Assert.Equal("PARK ST", found.Rows(0)("MULTIADDRESS1"))
        ' A NULL GST flag comes back as N.
        Assert.Equal("N", found.Rows(0)("MHC_GST"))
        ' Without criteria, every hospital is listed, including the inactive 03.
        Assert.Equal(3, New MultiHospitalBLL().RetrieveAsDt().Rows.Count)
    End Sub

    <Fact>
    Public Sub RetrieveGivesTheHospitalsWithTheirStatusAsActive()
        TestDb.StartPage()
        TestDb.Empty("multihospital")
        TestDb.Exec("INSERT INTO multihospital (mh_code, mhc_desc, mhc_alias, mhc_add1, mhc_add2, mhc_add3, mhc_add4, mhc_phone, mhc_email, mhc_staticip, mhc_colour, last_eddate, mhc_status) VALUES " &
                    "('01', 'GENERAL HOSPITAL', 'GH', 'MG ROAD', 'KOCHI', 'KERALA', 'INDIA', '0484-2000001', 'gh@example.com', '10.0.0.1', 'BLUE', $1, 'Y'), " &
                    "('03', 'OLD ANNEX', 'OA', 'PARK ST', 'KOCHI', 'KERALA', 'INDIA', '0484-2000003', 'oa@example.com', '10.0.0.3', 'GREY', $1, 'N')", New Date(2024, 3, 5))
        ' The results are sorted by code because the order from Retrieve is not part of the check.
        Dim found = New MultiHospitalBLL().Retrieve(New Criteria()).OrderBy(Function(h) h.MH_Code).ToList()

        Assert.Equal({"01", "03"}, found.Select(Function(h) h.MH_Code).ToArray())
        Assert.Equal("GENERAL HOSPITAL", found(0).MultiHospitalName)
        ' A status of Y maps to Active True, and N maps to False.
        Assert.True(found(0).Active)
        Assert.False(found(1).Active)
    End Sub

    <Fact>
    Public Sub IsValidRefusesLongCodeAndBlankName()
        Dim hospital As New MultiHospitalDto With {.MH_Code = "001", .MultiHospitalName = "GENERAL HOSPITAL", .MultiHospitalAlias = "GH", .MultiAddress1 = "", .MultiAddress2 = "",
            .MultiAddress3 = "", .MultiAddress4 = "", .MultiPhone = "", .MultiStaticIP = "", .MultiColour = "", .MultiEmail = ""}

        ' The code 001 is 3 characters long, which the message reports against the limit of 2.
        Assert.Equal("MultiHospital Code length exceeds [3] the limit of 2 characters.", Assert.Throws(Of Exception)(Function() New MultiHospitalBLL().IsValid(hospital)).Message)
        hospital.MH_Code = "01"
        ' A name made only of spaces counts as blank.
        hospital.MultiHospitalName = "  "
        Assert.Equal("MultiHospital Name cannot be blank.", Assert.Throws(Of Exception)(Function() New MultiHospitalBLL().IsValid(hospital)).Message)
        hospital.MultiHospitalName = "GENERAL HOSPITAL"
        Assert.True(New MultiHospitalBLL().IsValid(hospital))
    End Sub

    <Fact>
    Public Sub LocationsOfActiveHospitalsAreListedOnceEach()
        TestDb.StartPage()
        TestDb.Empty("multihospital")
        ' 01 lists two places in one comma list, 04 repeats Kochi in lower case, and 03 is
        ' inactive.
        TestDb.Exec("INSERT INTO multihospital (mh_code, mhc_desc, mhc_locations, mhc_status) VALUES " &
                    "('01', 'GENERAL HOSPITAL', 'Kochi, Aluva', 'Y'), ('02', 'CITY CLINIC', 'Thrissur', 'Y'), ('03', 'OLD ANNEX', 'Kannur', 'N'), ('04', 'DAY CARE', 'kochi', 'Y')")

        Dim places As DataTable = New MultiHospitalBLL().GetLocation()

        ' The lists are split, trimmed and upper-cased with duplicates dropped, and Kannur of the
        ' inactive 03 is left out; the test sorts because the order is not checked.
        Assert.Equal({"ALUVA", "KOCHI", "THRISSUR"}, places.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("LOCATION"))).OrderBy(Function(p) p).ToArray())
    End Sub

End Class
