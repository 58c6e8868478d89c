' Checks InPatientVisitBLL's visit charging, listing, doctor and consultation lookups, tariff and
' cancellation against the test database. Each test calls TestDb.StartPage, empties the visit and
' master tables it relies on, and seeds only the rows the query under test reads. Results come
' back either as "True", "Y" or "N" strings or as DataTables whose column names the assertions
' read. Cancellation is checked through a raw SQL read of PATVISIT.
Imports System.Data
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Domain
Imports Xunit

''' <summary>
''' InPatientVisitBLL.insertIPVisit: a doctor's daily visit to an admitted patient is charged
''' (PATVISIT, next VS_SLNO; with insurance on, under the admission's insurance serial) and
''' GetPatientVisitList lists the admission's visits with visit type, doctor and net amount.
''' DocVisitCharge prices a doctor's visit: the doctor's visit rate at the hospital for a first visit.
''' </summary>
Public Class InPatientVisitBLLTests

    <Fact>
    Public Sub VisitIsChargedUnderTheAdmissionsInsuranceAndListed()
        TestDb.StartPage()
        TestDb.Empty("patvisit", "visitype", "doctor", "discountauthority", "discountcategory", "users", "ipadmiss", "ipcreditlimit")
        ' The admission's insurance serial is 15, and the saved visit is expected to carry it.
        TestDb.Exec("INSERT INTO ipadmiss (ip_no, pt_no, ins_slno) VALUES ('IP1', 'P1', '15')")
        TestDb.Exec("INSERT INTO visitype (vs_code, vsc_desc, vsc_alias) VALUES ('V1', 'SPECIALIST VISIT', 'SV')")
        TestDb.Exec("INSERT INTO doctor (do_code, doc_name) VALUES ('D001', 'ANIL KUMAR')")
        TestDb.Exec("INSERT INTO users (us_code, usc_name) VALUES ('ADMN', 'ADMIN')")
        Dim visitAt = Date.Today.AddHours(9.5)
        ' InsurStatus True puts the visit under the admission's insurance. A rate of 800 less 10
        ' percent, that is 80, gives the net 720 asserted below.
        Dim visit As New InPatientVisitDto With {.InPatientNo = "IP1", .PatientCode = "P1", .VisitCode = "V1", .DoctorCode = "D001", .VisitDate = visitAt,
            .VisitRate = 800, .DiscountPerecnt = 10, .DiscountAmount = 80, .VisitConsult = "Y", .OutletCode = "NS1", .RpcSchem = "N", .InsurStatus = True}

        Dim saved = New InPatientVisitBLL().insertIPVisit(visit, "01")
        Dim visits As DataTable = New InPatientVisitBLL().GetPatientVisitList("IP1")

        Assert.Equal("True", saved)
        Assert.Equal(1, visits.Rows.Count)
        ' The first visit in an emptied PATVISIT gets serial 1.
        Assert.Equal("1", visits.Rows(0)("VisitSlNo"))
        Assert.Equal("SPECIALIST VISIT", visits.Rows(0)("VisitDesc"))
        Assert.Equal("ANIL KUMAR", visits.Rows(0)("DocName"))
        Assert.Equal(visitAt, visits.Rows(0)("VisitDate"))
        Assert.Equal(720D, visits.Rows(0)("NETAMOUNT"))
        Assert.Equal("15", visits.Rows(0)("InsurnsSlNo"))
        Assert.Equal("ADMIN", visits.Rows(0)("UserName"))
    End Sub

    <Fact>
    Public Sub DoctorOfTheSameUnitAndRepeatConsultationAreFound()
        TestDb.StartPage()
        TestDb.Empty("patvisit", "visitype", "doctor", "docunitdetl", "discountauthority", "discountcategory", "users")
        TestDb.Exec("INSERT INTO visitype (vs_code, vsc_desc) VALUES ('V1', 'SPECIALIST VISIT')")
        TestDb.Exec("INSERT INTO doctor (do_code, doc_name) VALUES ('D001', 'ANIL KUMAR'), ('D002', 'BINU'), ('D003', 'CIBI')")
        ' D001 and D002 share unit U1, while D003 is alone in U2.
        TestDb.Exec("INSERT INTO docunitdetl (ut_code, do_code, duc_status) VALUES ('U1', 'D001', 'Y'), ('U1', 'D002', 'Y'), ('U2', 'D003', 'Y')")
        TestDb.Exec("INSERT INTO patvisit (vs_slno, ip_no, pt_no, vs_code, do_code, vsd_date, vsc_consult, ivc_mhcode) VALUES ('1', 'IP1', 'P1', 'V1', 'D001', $1, 'C', '01')", Date.Today.AddHours(9))
        Dim bll As New InPatientVisitBLL()

        ' IP1 was seen by D001. D002 is in D001's unit and gets Y, while D003 is not and gets N.
        Assert.Equal("Y", bll.DoctorGroupCheck("IP1", "D002"))
        Assert.Equal("N", bll.DoctorGroupCheck("IP1", "D003"))
        ' P1 has a type C consultation with D001, so a repeat is found. There is none with D002.
        Assert.Equal("Y", bll.GetConType("P1", "D001", "C"))
        Assert.Equal("N", bll.GetConType("P1", "D002", "C"))
    End Sub

    <Fact>
    Public Sub FirstVisitOfAnUninsuredPatientIsChargedTheDoctorsVisitRate()
        TestDb.StartPage()
        TestDb.Empty("patvisit", "ipadmiss", "patient", "doctor", "admnreason", "rmall", "bed", "nurstation", "roomtype", "salutation", "visirate")
        TestDb.Exec("INSERT INTO ipadmiss (ip_no, pt_no, do_code, rs_code, bd_code, sa_code) VALUES ('IP1', 'P1', 'D001', 'R1', 'B1', 'MR')")
        TestDb.Exec("INSERT INTO patient (pt_no, ptc_ptname) VALUES ('P1', 'JOHN MATHEW')")
        TestDb.Exec("INSERT INTO doctor (do_code, doc_name) VALUES ('D001', 'ANIL KUMAR')")
        TestDb.Exec("INSERT INTO admnreason (rs_code) VALUES ('R1')")
        TestDb.Exec("INSERT INTO rmall (ip_no, bd_code, rmc_occupby) VALUES ('IP1', 'B1', 'P')")
        TestDb.Exec("INSERT INTO bed (bd_code, ns_code, rt_code) VALUES ('B1', 'N1', 'RT1')")
        TestDb.Exec("INSERT INTO nurstation (ns_code) VALUES ('N1')")
        TestDb.Exec("INSERT INTO roomtype (rt_code) VALUES ('RT1')")
        TestDb.Exec("INSERT INTO salutation (sa_code) VALUES ('MR')")
        ' Rates exist for two hospitals. The expected 650 is hospital 01's first rate, so neither
        ' the second rates nor hospital 02's row is taken.
        TestDb.Exec("INSERT INTO visirate (vs_code, do_code, vsc_mhcode, vsn_rate, vsn_secoundrate) VALUES ('V1', 'D001', '01', 650, 400), ('V1', 'D001', '02', 900, 500)")

        Dim tariff As DataTable = New InPatientVisitBLL().DocVisitCharge("D001", "IP1", "V1")

        ' Both the charge and the discount come back as strings.
        Assert.Equal("650", tariff.Rows(0)("VisitCharge"))
        Assert.Equal("0", tariff.Rows(0)("DiscountAmount"))
    End Sub

    <Fact>
    Public Sub VisitWithoutDiscountIsCancelledForACreditLimitPatient()
        TestDb.StartPage()
        TestDb.Empty("patvisit", "applog")
        ' Only the rate is set on the visit, with no discount.
        TestDb.Exec("INSERT INTO patvisit (vs_slno, ip_no, do_code, vsn_rate) VALUES ('1', 'IP1', 'D001', 800)")

        ' Cancels visit 1 with a reason, and the result comes back as the string True.
        Assert.Equal("True", New InPatientVisitBLL().CancelPatientVisit("NS1", "1", "P1", "800", "WRONG DOCTOR", "P1"))
        Assert.Equal("C", TestDb.Rows("SELECT vsc_cancel FROM patvisit WHERE vs_slno = '1'").Rows(0)(0))
    End Sub

End Class
