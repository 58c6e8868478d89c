Imports System.Data
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Domain
Imports Xunit

''' <summary>
''' RadiologyBLL.SaveResultEntry writes the radiologist's report of a billed scan (SCANRESULT under
''' the next scan number, the booking marked completed, the bill line's on-call flag, APPLOG);
''' GetRadiologyResult reads the report back with the bill's patient and the doctors' names. Saving
''' the same bill line again rewrites that scan instead of opening another. GetNextOrderNo offers the
''' next order number after the hospital's yearly 'RAD'/'RWL' counter (GEN_RAD_ORDERNO).
''' </summary>
Public Class RadiologyBLLTests

    ''' <summary>
    ''' All fields except the impression are fixed. The patient, procedure and doctors match the
    ''' rows PutBill seeds, so the joined reads below can resolve the names. OnCall 'Y' differs from
    ''' the bill line's seeded 'N', which makes the on-call write visible.
    ''' </summary>
    Private Function Report(ByVal impression As String) As RadiologyResultMainDTO
        Return New RadiologyResultMainDTO With {
            .BmcSlno = "B100", .BmcNo = "B100", .BmcCnt = "1", .PdCode = "R01", .BillDate = New Date(2024, 6, 3, 10, 0, 0), .PtNo = "P0001",
            .Ptcname = "ANNA JOSEPH", .SaCode = "MS", .Sex = "F"c, .YearAge = 44, .UsCode = "ADMN", .RadDoCode = "D007", .EqCode = "EQ1",
            .AnaesDoctor = "", .AnaesCode = "", .AnaesRemarks = "", .Mh_Code = "01", .RadOuCode = "RAD", .OnCall = "Y"c,
            .ScanReportData = "<p>Liver normal in size.</p>", .ScanImpression = impression, .RadResultChecked = "Y"c}
    End Function

    ''' <summary>
    ''' Empties every table the save and read paths touch, so that scan numbers, booking status and
    ''' the APPLOG rows depend only on the seeds below.
    ''' </summary>
    Private Sub PutBill()
        TestDb.StartPage()
        TestDb.Empty("scanresult", "billmast", "billdetl", "radiologybooking", "salutation", "formatedform", "doctor", "equipments", "prodescription",
                     "ipadmiss", "bed", "applog", "radiologyattachments", "radiologycontrastdetl", "radiologyfilmdetl", "radiology_medication", "scanresultdoctors")
        ' Scan 41 belongs to a different bill (B099), so the next scan number is 42 and the B100
        ' line has no scan yet.
        TestDb.Exec("INSERT INTO scanresult (scan_no, bmc_slno, pd_code, bmc_cnt, sa_code) VALUES (41, 'B099', 'R01', '1', 'MS')")
        TestDb.Exec("INSERT INTO billmast (bmc_slno, bm_no, ptc_name, ptc_sex, ptn_yearage, do_code) VALUES ('B100', 'OP/100', 'ANNA JOSEPH', 'F', 44, 'D001')")
        TestDb.Exec("INSERT INTO billdetl (bmc_slno, bmc_cnt, pd_code, bdc_oncall) VALUES ('B100', '1', 'R01', 'N')")
        ' Booking status starts at 'A'. The save is expected to change it to 'C' (completed).
        TestDb.Exec("INSERT INTO radiologybooking (bmc_slno, bmc_cnt, pd_code, book_status) VALUES ('B100', '1', 'R01', 'A')")
        TestDb.Exec("INSERT INTO salutation (sa_code, sac_alias) VALUES ('MS', 'Ms.')")
        TestDb.Exec("INSERT INTO doctor (do_code, doc_name) VALUES ('D001', 'ANIL KUMAR'), ('D007', 'SUSAN GEORGE')")
        TestDb.Exec("INSERT INTO equipments (eq_code, eq_name) VALUES ('EQ1', 'USG MACHINE 1')")
        TestDb.Exec("INSERT INTO prodescription (pd_code, pdc_desc) VALUES ('R01', 'USG ABDOMEN')")
    End Sub

    <Fact>
    Public Sub ReportIsWrittenUnderTheNextScanNumberAndReadBack()
        PutBill()

        Dim saved As RadiologyResultMainDTO = New RadiologyBLL().SaveResultEntry(Report("NORMAL STUDY"))
        Dim result As DataTable = New RadiologyBLL().GetRadiologyResult(saved.ScanNo.ToString())

        ' The seeded maximum is 41, so the first report for B100 is written as 41 + 1 = 42, and
        ' that number is returned on the DTO.
        Assert.Equal(42, saved.ScanNo)
        Assert.Equal(1, result.Rows.Count)
        Assert.Equal("NORMAL STUDY", result.Rows(0)("impression"))
        Assert.Equal("<p>Liver normal in size.</p>", result.Rows(0)("scandata"))
        Assert.Equal("OP/100", result.Rows(0)("bm_no"))
        ' The bill's sex code 'F' comes back spelled out as "Female".
        Assert.Equal("Female", result.Rows(0)("sex"))
        Assert.Equal("SUSAN GEORGE", result.Rows(0)("Radiologist"))
        ' DOC_NAME is the bill's doctor (D001 on BILLMAST), while Radiologist is the report's
        ' RadDoCode (D007).
        Assert.Equal("ANIL KUMAR", result.Rows(0)("DOC_NAME"))
        Assert.Equal("USG MACHINE 1", result.Rows(0)("Equipment"))
        Assert.Equal("USG ABDOMEN", result.Rows(0)("pdc_desc"))
        Assert.Equal("Y", result.Rows(0)("SCAN_CHECKED"))
        ' The bill line was seeded with 'N'. 'Y' here comes from the report's OnCall flag being
        ' written to BILLDETL.
        Assert.Equal("Y", result.Rows(0)("BDC_ONCALL"))
        Assert.Equal("C", TestDb.Rows("SELECT book_status FROM radiologybooking").Rows(0)(0))
        ' The save logs an APPLOG entry keyed by the bill slno with type "MODIFY RESULT", even on
        ' this first save.
        Assert.Equal("MODIFY RESULT", TestDb.Rows("SELECT apc_type FROM applog WHERE apc_docno = 'B100'").Rows(0)(0))
    End Sub

    <Fact>
    Public Sub SavingTheBillLineAgainRewritesItsScan()
        PutBill()
        Call New RadiologyBLL().SaveResultEntry(Report("NORMAL STUDY"))

        ' The second save targets the same bill, line and procedure, so it updates scan 42 instead
        ' of allocating 43.
        Dim saved As RadiologyResultMainDTO = New RadiologyBLL().SaveResultEntry(Report("FATTY LIVER GRADE I"))

        Assert.Equal(42, saved.ScanNo)
        Dim scans = TestDb.Rows("SELECT scan_no, impression FROM scanresult WHERE bmc_slno = 'B100'").Rows
        Assert.Equal(1, scans.Count)
        Assert.Equal("FATTY LIVER GRADE I", scans(0)("impression"))
    End Sub

    <Fact>
    Public Sub ScanResultOfAUserWithAnApostropheIsSavedRewrittenAndItsDoctorsRead()
        PutBill()
        ' Restarts the page context as a user whose code contains an apostrophe. The same code is
        ' then stored in every user column, and must survive SQL quoting both on the save and on
        ' the update.
        TestDb.StartPage(userCode:="O'BRIEN")
        Dim radiology As New RadiologyBLL
        Dim entry As RadiologyResultMainDTO = Report("NORMAL STUDY")
        entry.UsCode = "O'BRIEN"
        ' SaveScanResultEntry reports success as the string "Y". Its second argument is a
        ' comma-separated list of result doctors.
        Assert.Equal("Y", radiology.SaveScanResultEntry(entry, "D007"))

        Dim preliminary As RadiologyResultMainDTO = Report("FATTY LIVER GRADE I")
        preliminary.UsCode = "O'BRIEN"
        preliminary.RadResultChecked = "N"c
        ' The second save is a preliminary, unchecked result with the preliminary user set. It
        ' rewrites the same scan and widens the doctor list to D001 and D007.
        preliminary.SRC_PRILIMINARY = "Y"
        preliminary.SRC_PRILIMINARYUSER = "O'BRIEN"
        Assert.Equal("Y", radiology.SaveScanResultEntry(preliminary, "D001,D007"))

        Dim scan = TestDb.Rows("SELECT scan_no, impression, us_code, scan_checkuscode, scan_entuscode, src_priliminaryuser FROM scanresult WHERE bmc_slno = 'B100'").Rows
        Assert.Equal(1, scan.Count)
        ' Read directly from the table, scan_no is a decimal, and it stays 42 after the rewrite.
        Assert.Equal(42D, scan(0)("scan_no"))
        Assert.Equal("FATTY LIVER GRADE I", scan(0)("impression"))
        Assert.Equal({"O'BRIEN", "O'BRIEN", "O'BRIEN", "O'BRIEN"}, {scan(0)("us_code"), scan(0)("scan_checkuscode"), scan(0)("scan_entuscode"), scan(0)("src_priliminaryuser")})
        Dim doctors As DataTable = radiology.GetScanResultDoctors("B100", "1", "R01", "")
        ' An empty doctor filter returns every result doctor of the line (two after the second
        ' save), while "D007" narrows it to one. The literal below doubles the apostrophe to match
        ' 'O''BRIEN' in SQL.
        Assert.Equal(2, doctors.Rows.Count)
        Assert.Equal(1, radiology.GetScanResultDoctors("B100", "1", "R01", "D007").Rows.Count)
        Assert.Equal(2, TestDb.Rows("SELECT us_code FROM scanresultdoctors WHERE us_code = 'O''BRIEN'").Rows.Count)
        ' Looks the line up by patient, department code, today's date and bill/line/procedure, and
        ' joins the procedure description.
        Assert.Equal("USG ABDOMEN", radiology.GetResultEntryDetailsForLinking("P0001", "RAD", Date.Today, "B100", "1", "R01").Rows(0)("pdc_desc"))
    End Sub

    <Fact>
    Public Sub NextOrderNumberFollowsTheHospitalsYearlyCounter()
        TestDb.StartPage()
        TestDb.Empty("lastslnobilyearly")
        ' Both rows are for this year, with hospital 01 at 41 and hospital 02 at 7, so the call
        ' below must select by hospital code as well as by year.
        TestDb.Exec("INSERT INTO lastslnobilyearly (lnc_module, lnc_trans, la_year, mh_code, lan_lastslno) VALUES ('RAD', 'RWL', $1, '01', 41), ('RAD', 'RWL', $1, '02', 7)", CStr(Date.Today.Year))
        Dim radiology As New RadiologyBLL

        ' Hospital 01's counter is 41, so the next number offered is 42, zero-padded to six
        ' digits.
        Assert.Equal("000042", radiology.GetNextOrderNo(Date.Today.Year, "01").Rows(0)("RadSerial"))
        ' Next year has no counter row, so numbering starts again at 1, as "000001".
        Assert.Equal("000001", radiology.GetNextOrderNo(Date.Today.Year + 1, "01").Rows(0)("RadSerial"))
    End Sub


    <Fact>
    Public Sub ReportOfTwoLinkedProceduresStoresItsFilmAndMedicationOnce()
        PutBill()
        ' Adds a second bill line (count 2, procedure R02) so that one report can be linked to
        ' both lines.
        TestDb.Exec("INSERT INTO billdetl (bmc_slno, bmc_cnt, pd_code, bdc_oncall) VALUES ('B100', '2', 'R02', 'N')")
        Dim entry As RadiologyResultMainDTO = Report("NORMAL STUDY")
        entry.ListFilimDTO.Add(New RadiologyResultFilimDetailsDTO With {.FlCode = "F1", .FlDesc = "8X10", .FilmUsed = 2})
        entry.ListMedDTO.Add(New RadiologyMedicationDTO With {.BmcSlno = "B100", .ItemCode = "IT01", .Remarks = "ORAL CONTRAST", .IsMedgiven = "Y", .UserCode = "ADMN"})

        ' The last three arguments are parallel comma lists (procedures, bill slnos, bill counts),
        ' matched by position: R01/B100/1 and R02/B100/2.
        Call New RadiologyBLL().SaveResultEntry(entry, "", "R01,R02", "B100,B100", "1,2")

        ' Each linked line gets its own scan row (two), but the film and medication entries of the
        ' single report are stored only once.
        Assert.Equal(2, TestDb.Rows("SELECT scan_no FROM scanresult WHERE bmc_slno = 'B100'").Rows.Count)
        Assert.Equal(1, TestDb.Rows("SELECT fl_code FROM radiologyfilmdetl WHERE bmc_slno = 'B100'").Rows.Count)
        Assert.Equal(1, TestDb.Rows("SELECT rmn_slno FROM radiology_medication WHERE bmc_slno = 'B100'").Rows.Count)
    End Sub

    <Fact>
    Public Sub PrintHeaderWithoutProcedureListIsRead()
        PutBill()
        TestDb.Exec("UPDATE billmast SET sa_code = 'MS' WHERE bmc_slno = 'B100'")
        TestDb.Exec("INSERT INTO scanresult (scan_no, bmc_slno, pd_code, bmc_cnt) VALUES (42, 'B100', 'R01', '1')")

        Dim header As DataTable = New RadiologyBLL().GetPatientInfoInPrint("B100", "1")

        Assert.Equal(1, header.Rows.Count)
        Assert.Equal("OP/100", header.Rows(0)("BM_NO"))
        ' The salutation alias comes through the bill's sa_code set just above.
        Assert.Equal("Ms.", header.Rows(0)("SAC_ALIAS"))
    End Sub

    <Fact>
    Public Sub AcceptingAnOrderWhoseNumberIsTakenRenumbersItFromTheBaseYearsCounter()
        TestDb.StartPage()
        TestDb.Empty("billdetl", "lastslnobilyearly", "radiologyfilmdetl")
        Dim nextYear As Integer = Date.Today.Year + 1
        ' The passed year (next year) has a counter of 7, and the current year has 41. Only next
        ' year's counter should move.
        TestDb.Exec("INSERT INTO lastslnobilyearly (lnc_module, lnc_trans, la_year, mh_code, lan_lastslno) VALUES ('RAD', 'RWL', $1, '01', 41), ('RAD', 'RWL', $2, '01', 7)", CStr(Date.Today.Year), CStr(nextYear))
        ' B099 already holds R000007 and B100 has no order number yet, so accepting B100 as
        ' R000007 clashes.
        TestDb.Exec("INSERT INTO billdetl (bmc_slno, bmc_cnt, pd_code, bdc_radorderno) VALUES ('B099', '1', 'R01', 'R000007'), ('B100', '1', 'R01', NULL)")
        Dim order As New RadiologyOrderAcceptanceDTO With {.BmcSlno = "B100", .BmcCnt = "1", .pdcode = "R01", .SerialNo = "R000007", .PrefixChar = "R", .User = "ADMN"}

        ' The serial string "000007", the year and the hospital code passed here select the
        ' counter that is used for renumbering.
        Dim accepted As Boolean = New RadiologyBLL().UpdateOrderAcceptance(New List(Of RadiologyOrderAcceptanceDTO) From {order}, "000007", nextYear, "01")

        Assert.True(accepted)
        ' The clash is resolved by taking next year's counter 7 + 1 = 8 and keeping the 'R'
        ' prefix, which gives R000008.
        Assert.Equal("R000008", TestDb.Rows("SELECT bdc_radorderno FROM billdetl WHERE bmc_slno = 'B100'").Rows(0)(0))
        Assert.Equal(8D, CDec(TestDb.Rows("SELECT lan_lastslno FROM lastslnobilyearly WHERE la_year = $1", CStr(nextYear)).Rows(0)(0)))
        ' The current year's counter is untouched at 41, which shows that the renumbering used the
        ' passed year's counter.
        Assert.Equal(41D, CDec(TestDb.Rows("SELECT lan_lastslno FROM lastslnobilyearly WHERE la_year = $1", CStr(Date.Today.Year)).Rows(0)(0)))
    End Sub

End Class
