' Tests the listing of the session doctor's future investigation requests. Each test writes the
' doctor code into the web session and seeds the request, patient, salutation and procedure
' tables. It then calls GetFutureProceduresList with or without a date range and checks which rows
' come back, in what order and with which names.
Imports System.Data
Imports System.Linq
Imports System.Web
Imports Cylaza.Sysatro.CAS.Domain
Imports Xunit

''' <summary>
''' EMRFutureProcedureRequestsListBLL.GetFutureProceduresList: the logged-in doctor's requests for
''' future investigations (FUTUREINVGSTREQ) with patient and procedure of the hospital, latest
''' first; a date range keeps only requests falling due in it, whole days inclusive.
''' </summary>
Public Class EMRFutureProcedureRequestsListBLLTests

    <Fact>
    Public Sub DoctorsFutureRequestsAreListedWithinTheDates()
        ' StartPage has to run first, because the next line writes the doctor code into
        ' HttpContext.Current.Session.
        TestDb.StartPage()
        HttpContext.Current.Session("DoCode") = "D001"
        TestDb.Empty("futureinvgstreq", "patient", "salutation", "prodescription", "prodescription_multi")
        TestDb.Exec("INSERT INTO salutation (sa_code, sac_alias) VALUES ('MR', 'MR.')")
        TestDb.Exec("INSERT INTO patient (pt_no, sa_code, ptc_ptname) VALUES ('P001', 'MR', 'JOHN MATHEW'), ('P002', 'MR', 'RAVI MENON')")
        TestDb.Exec("INSERT INTO prodescription (pd_code, pdc_desc) VALUES ('L01', 'LIPID PROFILE'), ('L02', 'HBA1C')")
        TestDb.Exec("INSERT INTO prodescription_multi (pd_code, mh_code) VALUES ('L01', '01'), ('L02', '01')")
        ' The D002 request must not be listed; the 23:30 time on P001's due date checks that a
        ' range's end date counts as the whole day.
        TestDb.Exec("INSERT INTO futureinvgstreq (pt_no, do_code, pd_code, future_date, requested_date) VALUES " &
                    "('P001', 'D001', 'L01', '2024-04-10 23:30', '2024-03-01'), ('P002', 'D001', 'L02', '2024-05-02', '2024-03-01'), ('P002', 'D002', 'L01', '2024-04-12', '2024-03-01')")

        Dim all As DataTable = New EMRFutureProcedureRequestsListBLL().GetFutureProceduresList()
        Dim april As DataTable = New EMRFutureProcedureRequestsListBLL().GetFutureProceduresList(New Date(2024, 4, 1), New Date(2024, 4, 10))

        ' Requests come with the latest due date first, so P002's 2 May comes before P001's 10
        ' April.
        Assert.Equal({"P002", "P001"}, all.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("PT_NO"))).ToArray())
        ' The salutation alias and the name are joined and title-cased, so "MR." and "RAVI MENON"
        ' give "Mr. Ravi Menon".
        Assert.Equal("Mr. Ravi Menon", all.Rows(0)("PTC_PTNAME"))
        Assert.Equal("HBA1C", all.Rows(0)("PRODESC"))
        ' Of the doctor's requests, only P001 (10 April 23:30) falls within 1-10 April; P002 is
        ' due in May.
        Assert.Equal(1, april.Rows.Count)
        Assert.Equal("LIPID PROFILE", april.Rows(0)("PRODESC"))
    End Sub

    <Fact>
    Public Sub RequestsWithoutAProcedureOfTheHospitalAreListed()
        TestDb.StartPage()
        HttpContext.Current.Session("DoCode") = "D001"
        TestDb.Empty("futureinvgstreq", "patient", "salutation", "prodescription", "prodescription_multi")
        TestDb.Exec("INSERT INTO salutation (sa_code, sac_alias) VALUES ('MR', 'MR.')")
        TestDb.Exec("INSERT INTO patient (pt_no, sa_code, ptc_ptname) VALUES ('P001', 'MR', 'JOHN MATHEW'), ('P002', 'MR', 'RAVI MENON')")
        ' L01 has a description but no PRODESCRIPTION_MULTI row, so it is not a procedure of the
        ' hospital.
        TestDb.Exec("INSERT INTO prodescription (pd_code, pdc_desc) VALUES ('L01', 'LIPID PROFILE')")
        TestDb.Exec("INSERT INTO futureinvgstreq (pt_no, do_code, pd_code, future_date, requested_date) VALUES " &
                    "('P001', 'D001', 'L01', '2024-04-10', '2024-03-01'), ('P002', 'D001', NULL, '2024-04-12', '2024-03-01')")

        Dim all As DataTable = New EMRFutureProcedureRequestsListBLL().GetFutureProceduresList()

        Assert.Equal({"P002", "P001"}, all.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("PT_NO"))).ToArray())
        ' Row 1 is P001 (10 April, after P002's 12 April); it is still listed, with a null
        ' PRODESC.
        Assert.Equal(DBNull.Value, all.Rows(1)("PRODESC"))
    End Sub

End Class
