Imports System.Data
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Domain
Imports Xunit

''' <summary>
''' IPAdmissionBLL.SaveAdmission admits a patient: the IPADMISS row under a new number from
''' GEN_IPADMISSION_NO, the open room allotment (RMALL) and the bed marked occupied;
''' GetAdmittedPatientDetails reads the admission back with its doctor, bed, room and reason.
''' </summary>
Public Class IPAdmissionBLLTests

    Private ReadOnly Admitted As Date = Date.Today.AddHours(10)

    <Fact>
    Public Sub AdmissionIsSavedAndReadBack()
        TestDb.StartPage()
        TestDb.Empty("ipadmiss", "rmall", "patient", "salutation", "region", "religion", "mstatus", "occupation", "doctor", "relation", "state", "bed",
                     "roomcategory", "admnreason", "schememast", "packagemaster", "admissiontype", "nurstation", "roomtype", "idproofs", "customer",
                     "refhosp", "refdoctor", "patient_paymenttype")
        TestDb.Exec("INSERT INTO patient (pt_no, ptc_ptname, ptc_sex) VALUES ('P1', 'JOHN MATHEW', 'M')")
        TestDb.Exec("INSERT INTO doctor (do_code, doc_name) VALUES ('D001', 'ANIL KUMAR')")
        TestDb.Exec("INSERT INTO nurstation (ns_code, nsc_desc) VALUES ('NS1', 'WARD A')")
        TestDb.Exec("INSERT INTO roomtype (rt_code, rtc_desc) VALUES ('RT1', 'SINGLE ROOM')")
        TestDb.Exec("INSERT INTO bed (bd_code, bdc_no, ns_code, rt_code, bdc_occup) VALUES ('B1', '101', 'NS1', 'RT1', 'A')")
        TestDb.Exec("INSERT INTO roomcategory (rc_code, rcc_desc) VALUES ('RC1', 'DELUXE')")
        TestDb.Exec("INSERT INTO admnreason (rs_code, rsc_desc) VALUES ('R1', 'FEVER')")
        Dim admission As New IpAdmissionDTO With {.admissionDate = Admitted, .PatientNo = "P1", .PatientName = "JOHN MATHEW", .Ptc_Sex = "M",
            .Ptn_YearAge = 45, .bdCode = "B1", .rcCode = "RC1", .rt_code = "RT1", .doCode = "D001", .rsCode = "R1", .usCode = "ADMN", .mhCode = "01",
            .ptCode = "GEN", .ipcdiagnosis = "VIRAL FEVER"}

        Dim ipNo = New IPAdmissionBLL().SaveAdmission(admission, Nothing)
        Dim found As DataTable = New IPAdmissionBLL().GetAdmittedPatientDetails(ipNo)

        Assert.Equal("01" & Date.Today.ToString("yy") & "000001", ipNo)
        Assert.Equal(1, found.Rows.Count)
        Assert.Equal("JOHN MATHEW", found.Rows(0)("PTC_PTNAME"))
        Assert.Equal(Admitted, found.Rows(0)("IPD_DATE"))
        Assert.Equal("ANIL KUMAR", found.Rows(0)("DOC_NAME"))
        Assert.Equal("101", found.Rows(0)("BDC_NO"))
        Assert.Equal("WARD A", found.Rows(0)("NSC_DESC"))
        Assert.Equal("SINGLE ROOM", found.Rows(0)("RTC_DESC"))
        Assert.Equal("DELUXE", found.Rows(0)("RCC_DESC"))
        Assert.Equal("FEVER", found.Rows(0)("RSC_DESC"))
        Assert.Equal("VIRAL FEVER", found.Rows(0)("IPC_DIAGNOSIS"))
        Dim allotment = TestDb.Rows("SELECT bd_code, rmd_occupdate, rmc_occuptype FROM rmall WHERE ip_no = $1", ipNo)
        Assert.Equal(1, allotment.Rows.Count)
        Assert.Equal("B1", allotment.Rows(0)("bd_code"))
        Assert.Equal(Admitted, allotment.Rows(0)("rmd_occupdate"))
        Assert.Equal("O", TestDb.Rows("SELECT bdc_occup FROM bed WHERE bd_code = 'B1'").Rows(0)(0))
    End Sub

End Class
