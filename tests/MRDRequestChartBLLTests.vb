' Runs MRDRequestChartBLL against the test database. Each test resets the page context with
' TestDb.StartPage, clears its tables with TestDb.Empty, seeds rows with TestDb.Exec, then calls
' the business class and checks the DataTable it returns or the rows it leaves behind. The first
' test follows one requisition through the pending list, SavePendingChartout and the emptied list.
' The second stores print text under a serial and reads it back. The third lists consultations for
' a hospital whose opc_issfiletype2 is NULL.
Imports System.Data
Imports System.Linq
Imports System.Collections.Generic
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Domain
Imports Xunit

''' <summary>
''' MRDRequestChartBLL: the chart desk lists open chart requisitions (not cancelled, not yet out)
''' for the day; SavePendingChartout sends them out (RRC_CHATOUTSTATUS 'Y', taken by), so they
''' leave the list.
''' </summary>
Public Class MRDRequestChartBLLTests

    <Fact>
    Public Sub PendingRequisitionIsListedAndSentOut()
        TestDb.StartPage()
        TestDb.Empty("recordrequisition", "patient", "outlet", "oprack", "salutation", "pattype", "chartout")
        TestDb.Exec("INSERT INTO salutation (sa_code, sac_alias) VALUES ('MR', 'MR')")
        TestDb.Exec("INSERT INTO outlet (ou_code, ouc_desc) VALUES ('05', 'CARDIOLOGY OPD')")
        TestDb.Exec("INSERT INTO oprack (rk_code, rkc_desc) VALUES ('R1', 'RACK ONE')")
        TestDb.Exec("INSERT INTO patient (pt_no, sa_code, ptc_ptname, rk_code) VALUES ('P0001', 'MR', 'ANIL KUMAR', 'R1'), ('P0002', 'MR', 'BINU JOSE', NULL)")
        ' All three rows fall on 5 March 2024 ($1). 0124000001 is open (rrc_cancel NULL, status
        ' 'N') and 0124000002 is cancelled with 'C'. 0124000003 is neither cancelled nor sent out,
        ' but it carries hospital code '02' where the listed row has '01', so the list filters on
        ' more than the two status columns.
        TestDb.Exec("INSERT INTO recordrequisition (rr_slno, pt_no, ou_code, rrd_date, rrc_mhcode, rrc_reqby, rrc_desc, rrc_cancel, rrc_chatoutstatus) VALUES " &
                    "('0124000001', 'P0001', '05', $1, '01', 'DR MEERA', 'REVIEW', NULL, 'N'), ('0124000002', 'P0002', '05', $1, '01', 'DR MEERA', NULL, 'C', NULL), " &
                    "('0124000003', 'P0002', '05', $1, '02', 'DR MEERA', NULL, NULL, NULL)", New DateTime(2024, 3, 5, 10, 0, 0))

        ' Both bounds are day/month/year strings for 5 March 2024, and giving the same day twice
        ' still covers the seeded 10:00 rows.
        Dim pending As DataTable = New MRDRequestChartBLL().GetPendingRequestChart("05/03/2024", "05/03/2024")

        Assert.Equal({"0124000001"}, pending.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("SLNO"))).ToArray())
        ' PTNAME puts the salutation alias before the name and title-cases both, with no space
        ' after the dot: 'MR' and 'ANIL KUMAR' give 'Mr.Anil Kumar'.
        Assert.Equal("Mr.Anil Kumar", pending.Rows(0)("PTNAME"))
        Assert.Equal("CARDIOLOGY OPD", pending.Rows(0)("OUTLET"))
        ' OUTLET and RACK are descriptions looked up through the requisition's ou_code and the
        ' patient's rk_code.
        Assert.Equal("RACK ONE", pending.Rows(0)("RACK"))
        Assert.Equal("P", pending.Rows(0)("MISSCHART"))

        ' The DTO carries only the serial and the taken-by name; SavePendingChartout sets the 'Y'
        ' status checked below by itself.
        Call New MRDRequestChartBLL().SavePendingChartout(New List(Of MRDRequestChartDto) From {New MRDRequestChartDto With {.RR_SLNO = "0124000001", .RRC_TAKEN = "RAJU"}})

        ' The same query for the same day now returns no rows, which shows that the 'Y' status
        ' takes the requisition off the pending list.
        Assert.Equal(0, New MRDRequestChartBLL().GetPendingRequestChart("05/03/2024", "05/03/2024").Rows.Count)
        Dim sent = TestDb.Rows("SELECT rrc_chatoutstatus, rrc_taken FROM recordrequisition WHERE rr_slno = '0124000001'")
        Assert.Equal("Y", sent.Rows(0)("rrc_chatoutstatus"))
        Assert.Equal("RAJU", sent.Rows(0)("rrc_taken"))
    End Sub

    <Fact>
    Public Sub PrintTextIsStoredUnderTheNextSerialAndReadBack()
        TestDb.StartPage()
        TestDb.Empty("dosprintfile")
        TestDb.Exec("INSERT INTO dosprintfile (dpn_slno, dpc_description) VALUES (41, 'EARLIER PRINT')")

        ' dpn_slno 41 is the only existing serial, so the new text is stored under 42, and that
        ' serial is returned.
        Dim slno As Long = New MRDRequestChartBLL().SaveDosPrintFile("CHART REQUISITION" & vbCrLf & "P0001 ANIL KUMAR")

        Assert.Equal(42L, slno)
        ' The CR LF inside the text survives the round trip unchanged.
        Assert.Equal("CHART REQUISITION" & vbCrLf & "P0001 ANIL KUMAR", New MRDRequestChartBLL().GetDosPrintFile(slno))
        ' us_code is not among SaveDosPrintFile's arguments, so the stored 'ADMN' comes from the
        ' context set up before the call.
        Assert.Equal("ADMN", TestDb.Rows("SELECT us_code FROM dosprintfile WHERE dpn_slno = 42").Rows(0)(0))
    End Sub

    <Fact>
    Public Sub ConsultationsAreListedWhenTheUnconfirmedFilePartIsNotSet()
        TestDb.StartPage()
        TestDb.Empty("opparam", "opparam_multi", "visitdetl", "visitmast", "patient", "doctor", "csession", "visitkey", "oprack", "salutation")
        TestDb.Exec("INSERT INTO opparam (opc_prkey) VALUES ('OP')")
        ' Hospital '01' has opc_issfiletype2 NULL, which is the case the test is named for; the
        ' opparam row keyed 'OP' is seeded alongside it.
        TestDb.Exec("INSERT INTO opparam_multi (mh_code, opc_issfiletype2) VALUES ('01', NULL)")
        TestDb.Exec("INSERT INTO salutation (sa_code, sac_alias) VALUES ('MR', 'MR')")
        TestDb.Exec("INSERT INTO patient (pt_no, sa_code, ptc_ptname) VALUES ('P0001', 'MR', 'ANIL KUMAR')")
        TestDb.Exec("INSERT INTO doctor (do_code, doc_name) VALUES ('D001', 'MEERA NAIR')")
        TestDb.Exec("INSERT INTO csession (cs_code, csc_alias) VALUES ('M', 'MORNING')")
        ' Visit V1 gets a row in visitmast, visitkey and visitdetl, all dated 5 March 2024, with
        ' detail for hospital '01'.
        TestDb.Exec("INSERT INTO visitmast (vsc_slno, vsd_date, vsc_ptflag) VALUES ('V1', $1, 'Y')", New Date(2024, 3, 5))
        TestDb.Exec("INSERT INTO visitkey (vsc_slno) VALUES ('V1')")
        TestDb.Exec("INSERT INTO visitdetl (vsc_slno, pt_no, do_code, cs_code, vsc_ent, vsc_mark, vsd_date, mh_code) VALUES ('V1', 'P0001', 'D001', 'M', 'V', 'N', $1, '01')", New Date(2024, 3, 5))

        Dim consultations As DataTable = New MRDRequestChartBLL().GetConsultationRequestChart("05/03/2024", "05/03/2024")

        Assert.NotNull(consultations)
        ' V1 is the only visit seeded, so exactly one SLNO is expected.
        Assert.Equal({"V1"}, consultations.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("SLNO"))).ToArray())
    End Sub

End Class
