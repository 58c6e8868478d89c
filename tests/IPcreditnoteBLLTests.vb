' Checks credit notes against a discharge bill. The first test takes a serial from GET_RICSLNO and
' a number from GET_RINO, saves the note with savetomaster and finds it through SearchCreditNote.
' The other tests save notes with item lines and read them back through searchloadservicedetails,
' FetchServicesDetails, FetchSurgeryDetailstop and searchloadsurgerytop. One test also cancels its
' note with Billcancel and sees the credited quantity go back to zero. Every test starts from
' emptied tables, so serials begin at their first value.
Imports System.Data
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Domain
Imports Xunit

''' <summary>
''' IPcreditnoteBLL: a credit note against a discharge bill takes its serial (GET_RICSLNO,
''' GEN_IPREFUND_SLNO) and number (GET_RINO, GEN_IPRETURN_BILLNO), is saved into IPREFUNDMAST
''' (savetomaster) and found with its bill, patient and customer by SearchCreditNote; its lines
''' (IPREFUNDITEMDETL) keep the actual rate beside the refunded one (searchloadservicedetails).
''' </summary>
Public Class IPcreditnoteBLLTests

    <Fact>
    Public Sub CreditNoteIsNumberedSavedAndFoundWithItsBill()
        TestDb.StartPage()
        TestDb.Empty("iprefundmast", "iprefunddetl", "iprefunditemdetl", "ipadmiss", "disbillmast", "schememast", "customer")
        TestDb.Exec("INSERT INTO ipadmiss (ip_no, pt_no, ptc_ptname, sc_code) VALUES ('IP1', 'P1', 'JOHN MATHEW', 'SC1')")
        TestDb.Exec("INSERT INTO schememast (sc_code, scc_desc) VALUES ('SC1', 'STAFF SCHEME')")
        TestDb.Exec("INSERT INTO customer (cu_code, cuc_name) VALUES ('CU1', 'STAR HEALTH')")
        ' The bill DS1 ties the note to admission IP1, patient P1 and customer CU1, whose scheme
        ' and name the search must bring back.
        TestDb.Exec("INSERT INTO disbillmast (dmc_slno, dm_no, ip_no, pt_no, cu_code, mh_code) VALUES ('DS1', 'DB000042', 'IP1', 'P1', 'CU1', '01')")
        Dim notes As New IPcreditnoteBLL

        ' The serial and number are fetched before the note is built, because savetomaster takes
        ' them from the DTO.
        Dim serial = CStr(notes.GET_RICSLNO("01").Rows(0)("ricslno"))
        ' The R passed in comes back as the number's prefix, giving R000001 on an emptied table.
        Dim number = CStr(notes.GET_RINO("R", "01").Rows(0)("rino"))
        Dim note As New IPCreditNoteDto With {.RIC_SLNO = serial, .RI_NO = number, .RIC_CACR = "R", .RID_DATE = Date.Today.AddHours(11), .CN_CODE = "CN1",
            .DMC_SLNO = "DS1", .RIN_ROOM = "1500", .RIN_GROSS = "1500", .RIN_DISCOUNT = "0", .RIN_NETAMT = "1500", .RIN_CREDIT = "1500", .RIC_REMARKS = "EXCESS ROOM RENT",
            .US_CODE = "ADMN", .IP_NO = "IP1", .PT_NO = "P1", .CU_CODE = "CU1", .MH_CODE = "01"}
        Dim saved = notes.savetomaster(note)
        ' The argument is an extra SQL condition beginning with AND; here it narrows the search to
        ' patient P1.
        Dim found As DataTable = notes.SearchCreditNote(" AND ipadmiss.pt_no = 'P1' ")

        Assert.Equal(Date.Today.Year & "01000001", serial)
        Assert.Equal("R000001", number)
        Assert.Equal("saved", saved)
        Assert.Equal(1, found.Rows.Count)
        Assert.Equal("R000001", found.Rows(0)("RI_NO"))
        ' The stored R is expected to show as Credit in the search result.
        Assert.Equal("Credit", found.Rows(0)("RIC_CACR"))
        Assert.Equal("DB000042", found.Rows(0)("DM_NO"))
        Assert.Equal("STAFF SCHEME", found.Rows(0)("scheme"))
        Assert.Equal("STAR HEALTH", found.Rows(0)("CUC_NAME"))
        Assert.Equal(serial, found.Rows(0)("RIC_SLNO"))
        ' Amounts are passed as strings in the DTO but stored as numbers, so 1500 reads back as a
        ' Decimal.
        Assert.Equal(1500D, TestDb.Rows("SELECT rin_netamt FROM iprefundmast").Rows(0)(0))
    End Sub

    <Fact>
    Public Sub CreditNoteLineKeepsItsActualRate()
        TestDb.StartPage()
        TestDb.Empty("iprefundmast", "iprefunddetl", "iprefunditemdetl", "patservice", "procategory", "prodescription", "tax")
        TestDb.Exec("INSERT INTO patservice (sv_slno, ip_no, dmc_slno, pd_code, svn_qty, svn_rate) VALUES ('0124000001', 'IP1', 'DS1', 'PH01', 1, 2000)")
        TestDb.Exec("INSERT INTO procategory (pc_code, pcc_desc) VALUES ('SV', 'SERVICES')")
        TestDb.Exec("INSERT INTO prodescription (pd_code, pdc_desc) VALUES ('PH01', 'PHYSIOTHERAPY')")
        Dim note As New IPCreditNoteDto With {.RIC_SLNO = "CN1", .RI_NO = "R000001", .RIC_CACR = "R", .RID_DATE = Date.Today, .DMC_SLNO = "DS1", .IP_NO = "IP1", .MH_CODE = "01"}
        note.itemdetailList.Add(New IPCreditNoteroomitemdetlDto With {.RIC_SLNO = "CN1", .RIN_SL = "1", .RIC_TYPE = "SVR", .DMC_SLNO = "DS1", .IP_NO = "IP1", .PC_CODE = "SV",
            .PD_CODE = "PH01", .RIN_MODULESLNO = "0124000001", .RIN_UNIT = "1", .RIN_QTY = "1", .RID_ACTUALRATE = "2000", .RIN_RATE = "500", .RIN_NETAMT = "500"})

        Assert.Equal("saved", New IPcreditnoteBLL().savetomaster(note))
        Dim line = New IPcreditnoteBLL().searchloadservicedetails("CN1").Rows(0)
        ' The line keeps both the billed rate, 2000, and the refunded rate, 500.
        Assert.Equal({2000D, 500D}, {CDec(line("Rate")), CDec(line("RefRate"))})
    End Sub

    <Fact>
    Public Sub CreditedServiceAndSurgeryShowWhatWasCreditedUntilTheNoteIsCancelled()
        TestDb.StartPage()
        TestDb.Empty("iprefundmast", "iprefunddetl", "iprefunditemdetl", "patservice", "prodescription", "progroup", "procategory", "tax", "patsurgery", "surmast", "doctor", "ipparam", "applog")
        TestDb.Exec("INSERT INTO patservice (sv_slno, ip_no, dmc_slno, pd_code, svn_qty, svn_rate) VALUES ('SV1', 'IP1', 'DS1', 'PH01', 3, 500)")
        TestDb.Exec("INSERT INTO prodescription (pd_code, pdc_desc, pg_code) VALUES ('PH01', 'PHYSIOTHERAPY', 'G1')")
        TestDb.Exec("INSERT INTO progroup (pg_code, pc_code) VALUES ('G1', 'SV')")
        TestDb.Exec("INSERT INTO patsurgery (sr_slno, dmc_slno, sr_code, src_chdocode, srn_operation) VALUES ('SR1', 'DS1', 'S1', 'D1', 10000)")
        TestDb.Exec("INSERT INTO surmast (sr_code, src_desc) VALUES ('S1', 'APPENDICECTOMY')")
        TestDb.Exec("INSERT INTO doctor (do_code, doc_name) VALUES ('D1', 'DR RAO')")
        ' ipparam names OP as the operation category and TH as the theatre category, and
        ' procategory gives each one a description.
        TestDb.Exec("INSERT INTO ipparam (mh_code, ipc_oper, ipc_ther) VALUES ('01', 'OP', 'TH')")
        TestDb.Exec("INSERT INTO procategory (pc_code, pcc_desc) VALUES ('SV', 'SERVICES'), ('OP', 'OPERATION'), ('TH', 'THEATRE')")
        Dim note As New IPCreditNoteDto With {.RIC_SLNO = "CN1", .RI_NO = "R000001", .RIC_CACR = "R", .RID_DATE = Date.Today, .DMC_SLNO = "DS1", .IP_NO = "IP1", .MH_CODE = "01"}
        ' One unit of the three-unit service SV1 at 500 is credited, so the service reads back
        ' with a refunded quantity of 1 and a refunded net of 500.
        note.itemdetailList.Add(New IPCreditNoteroomitemdetlDto With {.RIC_SLNO = "CN1", .RIC_TYPE = "SVR", .DMC_SLNO = "DS1", .RIN_MODULESLNO = "SV1", .RIN_QTY = "1", .RIN_NETAMT = "500"})
        ' 2000 of the surgery's 10000 operation fee is credited under fee OP, and
        ' FetchSurgeryDetailstop is expected to report it as the OP row's refund.
        note.itemdetailList.Add(New IPCreditNoteroomitemdetlDto With {.RIC_SLNO = "CN1", .RIC_TYPE = "SUG", .SR_FEE = "OP", .DMC_SLNO = "DS1", .RIN_MODULESLNO = "SR1", .RIN_NETAMT = "2000"})
        Dim notes As New IPcreditnoteBLL

        Assert.Equal("saved", notes.savetomaster(note))

        Dim service = notes.FetchServicesDetails("DS1").Rows(0)
        Assert.Equal({1D, 500D}, {CDec(service("SVN_REFQTY")), CDec(service("SVN_REFNETAMT"))})
        Assert.Equal(2000D, CDec(notes.FetchSurgeryDetailstop("DS1").Select("SR_FEE = 'OP'")(0)("REFUND")))
        ' The net amount 2500 is the sum of the two lines, 500 plus 2000; after cancelling, the
        ' service's refunded quantity is expected back at 0.
        notes.Billcancel("CN1", "P1", "ADMN", "WRONG NOTE", netamount:="2500")
        Assert.Equal(0D, CDec(notes.FetchServicesDetails("DS1").Rows(0)("SVN_REFQTY")))
    End Sub

    <Fact>
    Public Sub CreditedSurgeryWithoutTaxCodeIsShownOnTheSavedNote()
        TestDb.StartPage()
        ' The tax table is emptied and the line carries no tax code, yet the line must still be
        ' listed, so the listing must not depend on a tax match.
        TestDb.Empty("iprefunditemdetl", "surmast", "procategory", "doctor", "tax")
        TestDb.Exec("INSERT INTO iprefunditemdetl (ric_slno, ric_type, sr_code, pc_code, do_code, sr_fee, rin_netamt) VALUES ('CN1', 'SUG', 'S1', 'OP', 'D1', 'OP', 2000)")
        TestDb.Exec("INSERT INTO surmast (sr_code, src_desc) VALUES ('S1', 'APPENDICECTOMY')")
        TestDb.Exec("INSERT INTO procategory (pc_code, pcc_desc) VALUES ('OP', 'OPERATION')")
        TestDb.Exec("INSERT INTO doctor (do_code, doc_name) VALUES ('D1', 'DR RAO')")

        Dim lines As DataTable = New IPcreditnoteBLL().searchloadsurgerytop("CN1")

        Assert.Equal(1, lines.Rows.Count)
        Assert.Equal("APPENDICECTOMY", lines.Rows(0)("SRC_DESC"))
    End Sub

End Class
