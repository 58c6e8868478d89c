' Exercises visit registration, token blocking, new patient numbering and visit type search
' against seeded hospital, parameter, doctor and session tables. Visit serials contain the
' two-digit current year, so yy is computed from today and expected keys are built from it. The
' revisit test seeds an earlier visit of P1 to the same doctor and a same-day visit holding token
' 4. The new visit's rows are then read directly from VISITDETL, VISITKEY and VISIT_DOCTORS. The
' new patient test passes True as the second argument with a PatientDto that has no number, and
' reads the assigned number back from that same object.
Imports System.Data
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Domain
Imports Xunit

''' <summary>
''' VisitBLL.SaveVisit registers a registered patient's visit to a doctor (VISITKEY, VISIT_DOCTORS,
''' VISITMAST, VISITDETL) under the next visit serial, visit key and visit number, in the doctor's
''' session of the visit time with the session's next token, marked a revisit ('R') as the patient
''' has seen the doctor before; GetVisit reads it back.
''' </summary>
Public Class VisitBLLTests

    ''' <summary>
    ''' 10:30 today falls inside MOR (08:00 to 13:00) and outside EVE, so the morning session must
    ''' be chosen.
    ''' </summary>
    Private ReadOnly VisitTime As Date = Date.Today.AddHours(10.5)

    <Fact>
    Public Sub RevisitIsRegisteredAndReadBack()
        TestDb.StartPage()
        ' Every table the registration reads or writes is emptied, so the counters below start
        ' only from the rows seeded here.
        TestDb.Empty("hospital", "clinicalparam", "opparam", "opparam_multi", "outlet", "doctor", "csession", "docsession",
                     "visitkey", "visit_doctors", "visitmast", "visitdetl", "visitreqmast", "insurancedetl")
        ' Two-digit year, for example 24 in 2024, joined as '01' & yy & '000004' to build serials.
        Dim yy = Date.Today.ToString("yy")
        TestDb.Exec("INSERT INTO hospital (ho_code, hoc_name, hon_fmonth, hoc_centralhospital) VALUES ('01', 'GENERAL HOSPITAL', 4, 'N')")
        TestDb.Exec("INSERT INTO clinicalparam (mh_code, opcounter_cncode) VALUES ('01', 'CN1')")
        TestDb.Exec("INSERT INTO opparam (opc_token_chk) VALUES ('N')")
        TestDb.Exec("INSERT INTO opparam_multi (mh_code) VALUES ('01')")
        TestDb.Exec("INSERT INTO doctor (do_code, doc_name, doc_contype) VALUES ('D001', 'ANIL KUMAR', 'C')")
        ' Session rows carry a fixed 2020 date. Only their time of day can place a visit made
        ' today.
        TestDb.Exec("INSERT INTO csession (cs_code, csn_stime, csn_etime) VALUES ('EVE', '2020-01-01 14:00', '2020-01-01 18:00'), ('MOR', '2020-01-01 08:00', '2020-01-01 13:00')")
        TestDb.Exec("INSERT INTO docsession (do_code, cs_code, ssc_mhcode) VALUES ('D001', 'MOR', '01'), ('D001', 'EVE', '01')")
        ' Existing serial '01' & yy & '000003' and visit number 000007 lead the new visit to take
        ' 000004 and 000008. The OLD1 row belongs to hospital 02.
        TestDb.Exec("INSERT INTO visitmast (vsc_slno, vs_no, pt_no, mh_code) VALUES ($1, '000007', 'P0', '01'), ('OLD1', 'X', 'P1', '02')", "01" & yy & "000003")
        ' P0 already holds token 4 today in MOR, so P1 should get 5. P1's visit to D001 twenty
        ' days ago is what makes the new visit a revisit.
        TestDb.Exec("INSERT INTO visitdetl (vsc_slno, pt_no, do_code, cs_code, vsn_token, vsd_date, mh_code) VALUES " &
                    "($1, 'P0', 'D001', 'MOR', 4, $2, '01'), ('OLD1', 'P1', 'D001', 'MOR', 9, $3, '01')", "01" & yy & "000003", Date.Today, Date.Today.AddDays(-20))
        Dim visit As New VisitDto With {.PatientNo = "P1", .DoctorCode = "D001", .HospitalCode = "01", .VisitDate = VisitTime, .UserCode = "ADMN"}

        Dim saved = New VisitBLL().SaveVisit(visit, False, New PatientDto With {.PtNo = "P1"})
        ' Looked up by the next serial, 000003 + 1, together with the patient and the doctor.
        Dim found = New VisitBLL().GetVisit("01" & yy & "000004", "P1", "D001")

        Assert.True(saved)
        Assert.Equal("000008", found.VisitNo)
        ' The unique serial is a separate counter. It is expected at 000001 with visitkey and
        ' visit_doctors emptied.
        Assert.Equal("01" & yy & "000001", found.VisitSlNoUnique)
        Assert.Equal(VisitTime, found.VisitDate)
        Assert.Equal("D001", found.DoctorCode)
        Assert.Equal("ADMN", found.UserCode)
        Dim detl = TestDb.Rows("SELECT cs_code, vsn_token, vsc_first, cn_code, doc_contype, vsd_date FROM visitdetl WHERE vsc_slno = $1", "01" & yy & "000004").Rows(0)
        Assert.Equal("MOR", detl("cs_code"))
        Assert.Equal(5D, CDec(detl("vsn_token")))
        Assert.Equal("R", detl("vsc_first"))
        Assert.Equal("CN1", detl("cn_code"))
        Assert.Equal("C", detl("doc_contype"))
        ' vsd_date holds only the date, while the VisitDate read back above keeps 10:30.
        Assert.Equal(Date.Today, detl("vsd_date"))
        Assert.Equal("P1", TestDb.Rows("SELECT pt_no FROM visitkey WHERE vsc_slno = $1", found.VisitSlNoUnique).Rows(0)(0))
        Assert.Equal("D001", TestDb.Rows("SELECT do_code FROM visit_doctors WHERE vsc_slnouniq = $1", found.VisitSlNoUnique).Rows(0)(0))
    End Sub

    <Fact>
    Public Sub BlockedOrBookedTokensAreNotGiven()
        TestDb.StartPage()
        TestDb.Empty("appblock", "advbookblck")
        ' Tokens 5 to 6 are blocked in D001's MOR session on that day in hospital 01.
        TestDb.Exec("INSERT INTO appblock (do_code, apd_date, lh_code, cs_code, apn_fromtoken, apn_totoken) VALUES ('D001', $1, '01', 'MOR', 5, 6)", New Date(2024, 3, 5))
        ' Token 8 is booked in advance for patient P0002.
        TestDb.Exec("INSERT INTO advbookblck (do_code, ptd_date, mh_code, cs_code, don_token, pt_no) VALUES ('D001', $1, '01', 'MOR', 8, 'P0002')", New Date(2024, 3, 5))
        ' Wraps CheckTokenBlock for the fixed day, doctor, session and hospital, and returns
        ' TokenStatus from its first row.
        Dim status = Function(token As String, ptNo As String) CStr(New VisitBLL().CheckTokenBlock(New Date(2024, 3, 5), "D001", "MOR", token, ptNo, "01").Rows(0)("TokenStatus"))

        ' Y marks a token that cannot be given. Token 5 is in the blocked range and 7 is free.
        ' Token 8 is refused to P0001 but allowed for P0002, the patient who booked it.
        Assert.Equal("Y", status("5", ""))
        Assert.Equal("N", status("7", ""))
        Assert.Equal("Y", status("8", "P0001"))
        Assert.Equal("N", status("8", "P0002"))
    End Sub

    <Fact>
    Public Sub NewPatientTakesTheNumberPastBlockedRangesAndKeepsItsPassportIssueDate()
        TestDb.StartPage()
        TestDb.Empty("hospital", "clinicalparam", "opparam", "opparam_multi", "outlet", "doctor", "csession", "docsession", "opcounter", "chartroom", "blockpatientno",
                     "patient", "cform", "visitkey", "visit_doctors", "visitmast", "visitdetl", "insurancedetl")
        TestDb.Exec("INSERT INTO hospital (ho_code, hoc_name, hon_fmonth, hoc_centralhospital) VALUES ('01', 'GENERAL HOSPITAL', 4, 'N')")
        TestDb.Exec("INSERT INTO clinicalparam (mh_code, opcounter_cncode) VALUES ('01', 'CN1')")
        TestDb.Exec("INSERT INTO opparam (opc_token_chk, opc_char, opc_chartroomwise) VALUES ('N', 'N', 'N')")
        ' The last patient number is 4, so the plain next number would be 5.
        TestDb.Exec("INSERT INTO opparam_multi (mh_code, opn_laopno) VALUES ('01', 4)")
        TestDb.Exec("INSERT INTO opcounter (cn_code, ct_code) VALUES ('CN1', 'CR1')")
        TestDb.Exec("INSERT INTO chartroom (ct_code, ctn_lastno) VALUES ('CR1', 0)")
        ' The blocked ranges 5 to 10 and 11 to 12 adjoin, so numbering has to skip both to reach
        ' 13.
        TestDb.Exec("INSERT INTO blockpatientno (bpc_from, bpc_to) VALUES ('0000000005', '0000000010'), ('0000000011', '0000000012')")
        TestDb.Exec("INSERT INTO doctor (do_code, doc_name, doc_contype) VALUES ('D001', 'ANIL KUMAR', 'C')")
        TestDb.Exec("INSERT INTO csession (cs_code, csn_stime, csn_etime) VALUES ('MOR', '2020-01-01 08:00', '2020-01-01 13:00')")
        TestDb.Exec("INSERT INTO docsession (do_code, cs_code, ssc_mhcode) VALUES ('D001', 'MOR', '01')")
        ' Both a passport issue date and a document issue date are set. CFORM must keep the
        ' passport issue date, 2020-01-15.
        Dim patient As New PatientDto With {.PtFullName = "JOHN MATHEW", .PassportNo = "K1234567", .PassIssueDate = New Date(2020, 1, 15), .DocIssuedDate = New Date(2023, 6, 1)}

        ' The visit carries no patient number. The assigned number is written back into
        ' patient.PtNo, which the next line reads.
        Assert.True(New VisitBLL().SaveVisit(New VisitDto With {.DoctorCode = "D001", .HospitalCode = "01", .VisitDate = VisitTime, .UserCode = "ADMN"}, True, patient))
        Assert.Equal("0000000013", patient.PtNo)
        Assert.Equal(New Date(2020, 1, 15), TestDb.Rows("SELECT cfd_issueddate FROM cform WHERE pt_no = '0000000013'").Rows(0)(0))
    End Sub

    <Fact>
    Public Sub VisitTypesAreSearchedByDescription()
        TestDb.StartPage()
        TestDb.Empty("visittype")
        TestDb.Exec("INSERT INTO visittype (vsc_type, vsc_desc, vsc_nilconsultfee) VALUES ('F', 'FOLLOW UP', 'N'), ('G', 'GENERAL', 'N'), ('R', 'GENERAL REVIEW', 'Y')")

        ' The lower-case search gen is expected to return G only, although R's description also
        ' contains GEN. The two rows otherwise differ in type and in vsc_nilconsultfee.
        Dim found As DataTable = New VisitBLL().GetVisitTypeForRegistration("gen")

        Assert.Equal(1, found.Rows.Count)
        Assert.Equal("G", found.Rows(0)("vsc_type"))
    End Sub

End Class
