' Each test seeds its own rows through TestDb, calls ReferenceBLL, and checks either the returned
' table or, for the cancel, the rows left in visitreqmast and patcrossvisit. Save takes a list of
' references and reports a saved-of-total count through a ByRef string. The test sees the serial
' that Save assigns only through the GetReferenceItems listing.
Imports System.Data
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Domain
Imports Xunit

''' <summary>
''' ReferenceBLL.Save writes a doctor's reference of a patient to another doctor (VISITREQMAST under
''' the hospital's next request number) and reports how many were saved; GetReferenceItems lists the
''' patient's open references with the referred doctor, department and visit type.
''' GetReferencePatient lists a doctor's referred in-patients with their latest diagnoses.
''' </summary>
Public Class ReferenceBLLTests

    <Fact>
    Public Sub ReferenceIsWrittenUnderTheNextNumberAndListed()
        TestDb.StartPage()
        TestDb.Empty("visitreqmast", "opparam", "opparam_multi", "doctor", "speciality", "department", "advbookblck", "multihospital", "admnreason", "patcrossvisit")
        TestDb.Exec("INSERT INTO doctor (do_code, doc_name, sp_code) VALUES ('D001', 'ANIL KUMAR', '01'), ('D002', 'MEERA NAIR', '02')")
        TestDb.Exec("INSERT INTO speciality (sp_code, spc_desc, dp_code) VALUES ('01', 'GENERAL MEDICINE', '01'), ('02', 'CARDIOLOGY', '02')")
        TestDb.Exec("INSERT INTO department (dp_code, dpc_desc) VALUES ('01', 'MEDICINE'), ('02', 'CARDIOLOGY DEPT')")
        TestDb.Exec("INSERT INTO multihospital (mh_code, mhc_desc) VALUES ('01', 'GENERAL HOSPITAL')")
        Dim yy = (Date.Now.Year Mod 100).ToString("00")
        ' Seeds the last request of hospital 01 as '01' + two-digit year + '000004', so the save
        ' must take '...000005'. This row belongs to another patient and is not listed for P0001.
        TestDb.Exec("INSERT INTO visitreqmast (vrq_slno, pt_no, do_code, vrc_reqby, vrc_mhcode, vrd_date) VALUES ($1, 'P0009', 'D002', 'D001', '01', '2020-01-01')", "01" & yy & "000004")
        Dim referredOn = Date.Today.AddHours(9)
        Dim reference As New ReferenceDto With {
            .PtNo = "P0001", .ReqByDoctorCode = "D001", .ReqToDoctorCode = "D002", .RemarksBy = "CHEST PAIN ON EXERTION, KINDLY EVALUATE",
            .VisiReqByDate = referredOn, .VisiReqToDate = Date.Today.AddDays(1), .VisitType = "V", .VisitRequestIpNo = "", .RequestType = "U",
            .RequestToHospital = "01", .UserCode = "ADMN"}
        ' Filled in by Save through the ByRef argument.
        Dim savedCount As String = ""

        Dim saved = New ReferenceBLL().Save(New List(Of ReferenceDto) From {reference}, savedCount)
        Dim listed As DataTable = New ReferenceBLL().GetReferenceItems("P0001", "D001")

        Assert.True(saved)
        ' The count text has two spaces before the total, and the assertion matches that format
        ' exactly.
        Assert.Equal("1 Out of  1", savedCount)
        Assert.Equal(1, listed.Rows.Count)
        Assert.Equal("01" & yy & "000005", listed.Rows(0)("VREQSLNO"))
        Assert.Equal("MEERA NAIR", listed.Rows(0)("DOCTORTONAME"))
        Assert.Equal("ANIL KUMAR", listed.Rows(0)("doctorbyname"))
        Assert.Equal("CARDIOLOGY DEPT", listed.Rows(0)("DocDeptDesc"))
        ' Codes come back as words: visit type 'V' as Consultation and request type 'U' as Urgent.
        Assert.Equal("Consultation", listed.Rows(0)("VISITTYPE"))
        Assert.Equal("Urgent", listed.Rows(0)("ReqType"))
        ' The target date comes back as text in dd/MM/yyyy form, not as a date.
        Assert.Equal(Date.Today.AddDays(1).ToString("dd/MM/yyyy"), listed.Rows(0)("VREQTODATE"))
        Assert.Equal("CHEST PAIN ON EXERTION, KINDLY EVALUATE", listed.Rows(0)("VISITREMARKS"))
    End Sub

    <Fact>
    Public Sub ReferredInPatientIsListedWithTheLatestDiagnoses()
        TestDb.StartPage()
        TestDb.Empty("ipadmiss", "patcrossvisit", "salutation", "bed", "admnreason", "nurstation", "patient", "doctor", "ipdiagnosis", "icdscodes")
        TestDb.Exec("INSERT INTO ipadmiss (ip_no, pt_no, ptc_ptname, ipd_date, sa_code, bd_code, rs_code, ipc_mhcode) VALUES ('IP1', 'P0001', 'ASHA', $1, 'S1', 'B1', 'R1', '01')", Date.Today)
        TestDb.Exec("INSERT INTO patcrossvisit (cv_slno, ip_no, do_code, cvc_ipop) VALUES (1, 'IP1', 'D001', 'I')")
        TestDb.Exec("INSERT INTO salutation (sa_code, sac_alias) VALUES ('S1', 'MS')")
        TestDb.Exec("INSERT INTO bed (bd_code, bdc_no, ns_code) VALUES ('B1', '101', 'N1')")
        TestDb.Exec("INSERT INTO admnreason (rs_code, rsc_desc) VALUES ('R1', 'FEVER')")
        TestDb.Exec("INSERT INTO nurstation (ns_code, nsc_alias) VALUES ('N1', 'WARD 1')")
        TestDb.Exec("INSERT INTO patient (pt_no) VALUES ('P0001')")
        TestDb.Exec("INSERT INTO doctor (do_code, doc_name) VALUES ('D001', 'ANIL')")
        ' Diagnosis key 5 holds two codes and key 4 holds one; only the higher key's codes are
        ' expected in the result.
        TestDb.Exec("INSERT INTO ipdiagnosis (opn_key, do_code, pt_no, vsc_slno, icd_code, icd_version) VALUES " &
                    "(5, 'D001', 'P0001', 'IP1', 'B05', '10'), (5, 'D001', 'P0001', 'IP1', 'A01', '10'), (4, 'D001', 'P0001', 'IP1', 'J11', '10')")
        TestDb.Exec("INSERT INTO icdscodes (ic_code, icc_desc, icc_version) VALUES ('A01', 'TYPHOID', '10'), ('B05', 'MEASLES', '10'), ('J11', 'FLU', '10')")

        Dim patients As DataTable = New ReferenceBLL().GetReferencePatient("D001")

        Assert.Equal(1, patients.Rows.Count)
        Assert.Equal("P0001", patients.Rows(0)("PT_NO"))
        ' Each code is shown as description(code), joined by a comma with no space. A01 comes
        ' first although its row was inserted after B05, and FLU from key 4 is left out.
        Assert.Equal("TYPHOID(A01),MEASLES(B05)", patients.Rows(0)("Diagnosis"))
    End Sub


    <Fact>
    Public Sub CancellingAReferenceWhoseCrossVisitHasNoSerialRemovesIt()
        TestDb.StartPage()
        TestDb.Empty("visitreqmast", "patcrossvisit")
        TestDb.Exec("INSERT INTO visitreqmast (vrq_slno, pt_no, do_code, vrc_reqby, vrc_mhcode) VALUES ('0124000007', 'P0001', 'D002', 'D001', '01')")
        ' The cross-visit row carries no cv_slno, which is the case this test covers.
        TestDb.Exec("INSERT INTO patcrossvisit (cvc_vrqslno, cvc_mhcode, do_code, ip_no) VALUES ('0124000007', '01', 'D002', 'IP0003')")

        Dim cancelled As Boolean = New ReferenceBLL().ReferedPatientConsultedCancel("P0001", "0124000007", Date.Today, "O")

        Assert.True(cancelled)
        ' Cancelling marks the request 'Y' and deletes the cross-visit row rather than marking it.
        Assert.Equal("Y", TestDb.Rows("SELECT vrc_cancel FROM visitreqmast WHERE vrq_slno = '0124000007'").Rows(0)(0))
        Assert.Equal(0, TestDb.Rows("SELECT do_code FROM patcrossvisit WHERE cvc_vrqslno = '0124000007'").Rows.Count)
    End Sub

End Class
