' Reads outside-lab test delivery data for a lab and returns it as DataTables. Every method opens
' its own OleDb connection from the string AppSettings supplies, builds an Oracle query, loads the
' reader into a DataTable, and disposes the command and connection in Finally.
' GetOutSideTestDeliery lists billed outside tests that are either not yet assigned to an outside
' lab or are assigned to one and carry a batch number. The list, print and detail queries then
' work from those batch numbers: distinct batches in a date range, the full line set of one batch,
' and its lab and date. On any exception a method logs the error and returns Nothing instead of a
' table.
Imports System
Imports System.Data
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports System.Globalization
Imports Cylaza.Sysatro.CAS.CoreFunctions
Imports System.Web

Partial Public Class LabResultDAL
    ''' <summary>
    ''' Returns billed tests flagged for outside testing at the lab outlet Lb_Code with bill dates
    ''' between Fdate and Tdate inclusive. Type "U" selects rows with no outside lab code and no
    ''' batch number yet; any other Type selects rows that have both, narrowed to one batch when
    ''' batchno is non-zero. Blank ptno or billNo adds no filter. Needs an ASP.NET request whose
    ''' session holds "HoCode".
    ''' </summary>
    Public Function GetOutSideTestDeliery(ByVal Lb_Code As String, ByVal Fdate As Date, Tdate As Date, ByVal Type As Char, ptno As String, billNo As String, Optional ByVal batchno As Decimal = 0) As DataTable
        ' AppSettings supplies both the connection string and the error log used in Catch.
        Dim ErrLog As New AppSettings
        Dim ariOleDb As OleDbCommand, connection As New OleDbConnection
        ariOleDb = New OleDbCommand
        Dim dtTable As New DataTable, dtTempTable As DataTable, strsql As String = ""
        Dim strWhere As String = ""

        Try
            connection.ConnectionString = ErrLog.GetConnectionString()
            connection.Open()
            ariOleDb.Connection = connection

            ' NVL turns a null hospital flag into "Y", so a hospital row without a setting takes
            ' the testresult procedure group branch further down.
            strsql = " SELECT NVL(MHC_LABTGWISEFILTER,'Y') MHC_LABTGWISEFILTER FROM MULTIHOSPITAL WHERE MH_CODE=?"
            ' The hospital code comes from the session. If the key is absent, ToString on Nothing
            ' throws, and Catch logs it and returns Nothing.
            ariOleDb.Parameters.AddWithValue("@HoCode", HttpContext.Current.Session("HoCode").ToString())
            ariOleDb.CommandText = strsql

            Dim oMHC_LABTGWISEFIler As Object = ariOleDb.ExecuteScalar()
            ' The command is reused for the main query, so the first query's parameter is cleared.
            ' Otherwise it would stay first in the positional list and shift every later "?".
            ariOleDb.Parameters.Clear()

            strsql = ""
            strsql = "            SELECT b.pt_no,"
            strsql = strsql & "           b.bm_no,"
            strsql = strsql & "           b.bmd_date,"
            strsql = strsql & "           a.bmc_cnt,"
            strsql = strsql & "           a.pd_code pd_code,"
            strsql = strsql & "          (select pdc_desc from prodescription where pd_code=a.pd_code) mainProcedure,"
            ' The subquery yields the salutation alias plus "." when a salutation row exists. When
            ' none matches it is null, and Oracle concatenation then leaves only the patient name.
            strsql = strsql & "           (SELECT NVL(SALUTATION.SAC_ALIAS,'')||'.'  FROM SALUTATION WHERE e.SA_CODE=SALUTATION.SA_CODE )||b.PTC_NAME ptc_ptname,"
            strsql = strsql & "           nvl(c.BDC_DOCATTACHED,'N') BDC_DOCATTACHED,"
            strsql = strsql & "           b.do_code,"
            strsql = strsql & "           a.bmc_slno,"
            strsql = strsql & "           c.bmc_cnt,"
            ' Marks a line "I" when the test result carries an inpatient number and "O" when ip_no
            ' is null.
            strsql = strsql & "           DECODE (a.ip_no, NULL, 'O', 'I') ipop,"
            strsql = strsql & "           a.TSC_PDCODESUB,"
            strsql = strsql & "          (select pdc_desc from prodescription where pd_code=a.TSC_PDCODESUB) SubProcedure,"
            strsql = strsql & "           a.tsc_checked,"
            strsql = strsql & "           a.tsc_entered,"
            ' The hospital flag picks where the procedure group comes from. "Y" reads PG_CODE
            ' stored on the test result. Any other value looks it up through the sub-procedure's
            ' prodescription row, so both branches still produce PG_CODE and proceduregroup
            ' columns.
            If oMHC_LABTGWISEFIler = "Y" Then
                strsql = strsql & "           a.PG_CODE,"
                strsql = strsql & "           (select initcap(PGC_DESC) from progroup where progroup.pg_code=a.pg_code) proceduregroup,"
            Else
                strsql = strsql & "           (select PG_CODE from prodescription where pd_code=a.TSC_PDCODESUB) PG_CODE,"
                strsql = strsql & "           (select initcap(PGC_DESC) from progroup,prodescription where pd_code=a.TSC_PDCODESUB and  progroup.pg_code= prodescription.pg_code) proceduregroup,"
            End If
            strsql = strsql & "           c.LB_CODE,l.Lbc_Sccode,Rc_Code,b.Bmc_Cacr,"
            strsql = strsql & " (select OUTLET.OUC_DESC from outlet where ou_code= c.LB_CODE) lab,"
            strsql = strsql & "           a.TSC_WORKLISTNO,"
            strsql = strsql & "           c.bmc_cacr,"
            ' Maps the bill's single-letter category to a label. A code outside the five listed
            ' gives null.
            strsql = strsql & "   decode(b.Bmc_cacr,'C','Cash','R','Credit','I','InPatient','O','OutPatient','M','Complimentary') BillCategory,"
            strsql = strsql & "           c.bmn_netamt,s.SMC_OUTLBCODE lbcode,initcap(l.LBC_DESC) outlab,s.SMN_BATCHOUTNO batchno,b.PTN_YEARAGE||'/'||b.PTC_SEX age, "
            ' This "?" is the first placeholder in the main query's text.
            strsql = strsql & " (SELECT PDC_OUTLBCODE FROM prodescription_multi WHERE pd_code=a.pd_code AND MH_CODE=?) PDC_OUTLBCODE "
            ' OleDb binds "?" by position, not by name. This parameter must be added before the
            ' optional patient, bill and lab parameters, because its placeholder comes first in
            ' the text.
            ariOleDb.Parameters.AddWithValue("@HoCode", HttpContext.Current.Session("HoCode").ToString())
            strsql = strsql & "      FROM testresult a,"
            strsql = strsql & "           billmast b,"
            strsql = strsql & "           billdetl c,"
            strsql = strsql & "           patient e, "
            strsql = strsql & "           samplecollection s,labmast l "
            strsql = strsql & "     WHERE     a.BMC_SLNO = b.BMC_SLNO"
            strsql = strsql & "           AND b.bmc_slno = c.bmc_slno"
            strsql = strsql & "           AND a.pd_code = C.PD_CODE"
            strsql = strsql & "           AND A.BMC_CNT = C.BMC_CNT"
            ' The (+) marks an Oracle outer join, so a test result without a patient row is kept
            ' and its salutation subquery gives null.
            strsql = strsql & "           AND a.pt_no = e.pt_no(+)"
            strsql = strsql & "           AND s.BMC_SLNO = a.bmc_slno"
            ' Outer join to labmast. Unassigned samples, which have a null outside lab code in the
            ' "U" case, still appear, with a null outlab.
            strsql = strsql & "           AND s.SMC_OUTLBCODE = l.LB_CODE(+)"
            strsql = strsql & "           AND s.PD_CODE = a.pd_code"
            ' Only samples that are not cancelled are included. A test with several non-cancelled
            ' sample rows for the same sub-procedure appears once per sample.
            strsql = strsql & "           AND s.SMC_CANCEL IS NULL"
            strsql = strsql & "           AND s.SMC_TSCPDCODE = a.TSC_PDCODESUB"
            ' Both bounds are written with the invariant culture in the same day/month/year
            ' 24-hour layout as the TO_DATE mask, so the server's culture cannot reorder day and
            ' month. Time parts are kept, so a Tdate at midnight excludes bills later that day.
            strsql = strsql & "           AND b.bmd_DATE >= TO_DATE ('" & Fdate.ToString("dd/MM/yyyy HH:mm:ss", CultureInfo.InvariantCulture) & "', 'dd/MM/yyyy hh24:mi:ss')"
            strsql = strsql & "           AND b.bmd_DATE<= TO_DATE ('" & Tdate.ToString("dd/MM/yyyy HH:mm:ss", CultureInfo.InvariantCulture) & "', 'dd/MM/yyyy hh24:mi:ss')"
            ' Both branches share the outside-test, not-entered and not-cancelled conditions. They
            ' differ only in whether the sample already has an outside lab and batch number.
            If Type = "U" Then
                strsql = strsql & "           AND NVL (a.TSC_TESTOUTSIDE, 'N') = 'Y'"
                strsql = strsql & "           AND NVL (a.tsc_entered, 'N') = 'N'"
                strsql = strsql & "           AND NVL (B.BMC_CANCEL, 'N') = 'N'"
                strsql = strsql & "         AND s.SMC_OUTLBCODE IS NULL"
                strsql = strsql & "         AND s.SMN_BATCHOUTNO IS NULL"
            Else
                strsql = strsql & "           AND NVL (a.TSC_TESTOUTSIDE, 'N') = 'Y'"
                strsql = strsql & "           AND NVL (a.tsc_entered, 'N') = 'N'"
                strsql = strsql & "           AND NVL (B.BMC_CANCEL, 'N') = 'N'"
                strsql = strsql & "         AND s.SMC_OUTLBCODE  IS NOT NULL"
                strsql = strsql & "         AND s.SMN_BATCHOUTNO IS NOT NULL"
                ' Zero means no batch was chosen and keeps all assigned batches. Any other value
                ' is written straight into the SQL as a number.
                If batchno <> 0 Then
                    strsql = strsql & "         AND s.SMN_BATCHOUTNO =" & batchno & ""
                End If
            End If
            ' Adding the patient placeholder and its value together keeps text order and parameter
            ' order in step whether or not this filter is used.
            If ptno.Trim.Length > 0 Then
                strsql = strsql & "           AND a.pt_no =?"
                ariOleDb.Parameters.AddWithValue("@ptno", ptno.Trim)
            End If
            If billNo.Trim.Length > 0 Then
                strsql = strsql & "  and b.BM_NO=?"
                ariOleDb.Parameters.AddWithValue("@billNo", billNo.Trim)
            End If
            ' Keeps only bill lines with unrefunded quantity. For example, a quantity of 2 with 1
            ' refunded gives 1 and is kept, while 2 with 2 refunded gives 0 and is dropped. A null
            ' refund counts as 0.
            strsql = strsql & "           AND a.LABOUTLET = ? and (c.pdn_qty-nvl(c.BDN_REFUND,0))>0 "
            ' The lab outlet is always the last placeholder, so it is added last.
            ariOleDb.Parameters.AddWithValue("@LbCode", Lb_Code.Trim)
            strsql = strsql & "          ORDER BY b.bmd_date DESC"
            ariOleDb.CommandText = strsql

            ' Load pulls every row and column into the table, and Using closes the reader before
            ' the connection is closed.
            Using dr As OleDbDataReader = ariOleDb.ExecuteReader()
                dtTable.Load(dr)
            End Using
            connection.Close()
            Return dtTable
        Catch ex As Exception
            ErrLog.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & _
                                  " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex)
            ErrLog.SaveTextToFile(strsql)
            Return Nothing
        Finally
            ariOleDb.Dispose()
            connection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Lists distinct outside lab, batch number and batch date combinations whose batch-out date
    ''' lies between Fdate and Tdate inclusive. A non-zero batchno narrows the list to one batch.
    ''' sfilter is appended verbatim just before ORDER BY, so it must be a complete condition
    ''' starting with its own AND.
    ''' </summary>
    Public Function GetOutSideTestDelieryList(ByVal Fdate As Date, Tdate As Date, Optional ByVal batchno As Decimal = 0, Optional ByVal sfilter As String = "") As DataTable
        Dim ErrLog As New AppSettings
        Dim ariOleDb As OleDbCommand, connection As New OleDbConnection
        ariOleDb = New OleDbCommand
        Dim dtTable As New DataTable, dtTempTable As DataTable, strsql As String = ""
        Dim strWhere As String = ""

        Try
            connection.ConnectionString = ErrLog.GetConnectionString()
            connection.Open()
            ariOleDb.Connection = connection

            strsql = strsql & "            SELECT "
            ' DISTINCT collapses the many sample rows of a batch into one row per lab, batch and
            ' formatted date. If a batch's samples carry different batch-out days, that batch
            ' appears once per day.
            strsql = strsql & "           DISTINCT initcap(l.LBC_DESC) outlab,s.SMN_BATCHOUTNO batchno, TO_CHAR(s.SMD_BATCHOUTDATE,'dd/mm/yyyy') batchDate "
            strsql = strsql & "      FROM "
            strsql = strsql & "           samplecollection s,labmast l,testresult a "
            strsql = strsql & "     WHERE  "
            ' Outer join to labmast, so a lab code with no labmast row still lists the batch, with
            ' a null outlab.
            strsql = strsql & "            s.SMC_OUTLBCODE = l.LB_CODE(+)"
            strsql = strsql & "           AND s.SMC_CANCEL IS NULL"
            strsql = strsql & "           AND s.SMD_BATCHOUTDATE >= TO_DATE ('" & Fdate.ToString("dd/MM/yyyy HH:mm:ss", CultureInfo.InvariantCulture) & "', 'dd/MM/yyyy hh24:mi:ss')"
            strsql = strsql & "           AND s.SMD_BATCHOUTDATE <= TO_DATE ('" & Tdate.ToString("dd/MM/yyyy HH:mm:ss", CultureInfo.InvariantCulture) & "', 'dd/MM/yyyy hh24:mi:ss')"
            strsql = strsql & "         AND s.SMC_OUTLBCODE  IS NOT NULL"
            strsql = strsql & "         AND s.SMN_BATCHOUTNO IS NOT NULL"
            ' Requiring a matching test result drops batches whose samples no longer have a test
            ' result row. Because of DISTINCT, several matches for one sample do not add rows.
            strsql = strsql & "  AND s.BMC_SLNO = a.bmc_slno AND s.PD_CODE = a.pd_code AND s.SMC_TSCPDCODE = a.TSC_PDCODESUB"
            If batchno <> 0 Then
                strsql = strsql & "         AND s.SMN_BATCHOUTNO =" & batchno & ""
            End If
            ' An empty sfilter adds nothing. Any other text goes in unchanged and unparameterised.
            If sfilter <> "" Then
                strsql = strsql & sfilter
            End If
            ' Sorting uses the batchno column alias, so the newest batch numbers come first.
            strsql = strsql & "          ORDER BY batchno DESC"
            ariOleDb.CommandText = strsql

            Using dr As OleDbDataReader = ariOleDb.ExecuteReader()
                dtTable.Load(dr)
            End Using
            connection.Close()
            Return dtTable
        Catch ex As Exception
            ErrLog.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & _
                                  " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex)
            ErrLog.SaveTextToFile(strsql)
            Return Nothing
        Finally
            ariOleDb.Dispose()
            connection.Dispose()
        End Try
    End Function


    ''' <summary>
    ''' Returns every non-cancelled outside-test line in one batch, for printing, with patient,
    ''' bill, procedure, group and doctor details. Unlike GetOutSideTestDeliery it does not filter
    ''' on tsc_entered, so lines already entered stay in the printout.
    ''' </summary>
    Public Function GetOutSideTestDelieryPrint(ByVal batchno As String) As DataTable
        Dim ErrLog As New AppSettings
        Dim ariOleDb As OleDbCommand, connection As New OleDbConnection
        ariOleDb = New OleDbCommand
        Dim dtTable As New DataTable, dtTempTable As DataTable, strsql As String = ""
        Dim strWhere As String = ""

        Try
            connection.ConnectionString = ErrLog.GetConnectionString()
            connection.Open()
            ariOleDb.Connection = connection
            strsql = strsql & " SELECT testresult.pt_no, "
            strsql = strsql & "  billmast.bm_no, "
            ' Builds age and gender text, leaving out zero or null parts. For example, 35 years, 0
            ' months, 0 days and sex "F" give "35Y /Female". Any sex code outside the four listed
            ' gives "Other".
            strsql = strsql & "   decode(nvl(billmast.PTN_YEARAGE,0),0,'',billmast.PTN_YEARAGE ||'Y ') || decode(nvl(billmast.PTN_MONTHAGE,0),0,'',billmast.PTN_MONTHAGE || 'M ') || decode(nvl(billmast.PTN_DAYAGE,0),0,'',billmast.PTN_DAYAGE ||'D ') ||'/'||DECODE(billmast.PTC_SEX,'M','Male','F','Female','T','Transgender','O','Other','Other') AgeGender,"
            strsql = strsql & "  billmast.bmd_date, testresult.SMC_SLNO, "
            strsql = strsql & "  testresult.bmc_cnt, "
            strsql = strsql & "  testresult.pd_code pd_code, "
            strsql = strsql & "  (SELECT pdc_desc FROM prodescription WHERE pd_code=testresult.pd_code "
            strsql = strsql & "  ) mainProcedure, "
            ' INITCAP normalises case, and REPLACE removes the doubled dot that appears when the
            ' alias already ends in "." (for example "MR." gives "Mr.. X", then "Mr. X"). A
            ' missing salutation leaves a leading ". " before the name.
            strsql = strsql & "REPLACE (INITCAP (salutation.SAC_ALIAS || '. ' || billmast.PTC_NAME), '..', '.') "
            strsql = strsql & "  ptc_ptname, "
            strsql = strsql & "  NVL(billdetl.BDC_DOCATTACHED,'N') BDC_DOCATTACHED, "
            strsql = strsql & "  billmast.do_code, "
            strsql = strsql & "  testresult.bmc_slno, "
            strsql = strsql & "  billdetl.bmc_cnt, "
            strsql = strsql & "  DECODE (testresult.ip_no, NULL, 'O', 'I') ipop, "
            strsql = strsql & "  testresult.TSC_PDCODESUB, "
            strsql = strsql & "  (SELECT pdc_desc FROM prodescription WHERE pd_code=testresult.TSC_PDCODESUB "
            strsql = strsql & "  ) SubProcedure, "
            strsql = strsql & "  testresult.tsc_checked, "
            strsql = strsql & "  testresult.tsc_entered, "
            strsql = strsql & "  billdetl.LB_CODE, "
            strsql = strsql & "  (SELECT OUTLET.OUC_DESC FROM outlet WHERE ou_code= billdetl.LB_CODE "
            strsql = strsql & "  ) lab, "
            strsql = strsql & "  testresult.TSC_WORKLISTNO, "
            strsql = strsql & "  billdetl.bmc_cacr, "
            strsql = strsql & "  DECODE(billmast.Bmc_cacr,'C','Cash','R','Credit','I','InPatient','O','OutPatient','M','Complimentary') BillCategory, "
            strsql = strsql & "  billdetl.bmn_netamt, "
            strsql = strsql & "  samplecollection.SMC_OUTLBCODE lbcode, "
            strsql = strsql & "  initcap(labmast.LBC_DESC) outlab, "
            strsql = strsql & "  samplecollection.SMN_BATCHOUTNO batchno, "
            strsql = strsql & "  Department.DPC_DESC,PROGROUP.PGC_DESC,Doctor.Doc_Name "
            strsql = strsql & "FROM testresult, "
            strsql = strsql & "  billmast, "
            strsql = strsql & "  billdetl, "
            strsql = strsql & "  patient, "
            strsql = strsql & "  samplecollection, "
            strsql = strsql & "  labmast, "
            strsql = strsql & "  doctor,Department,Speciality,PROGROUP,salutation "
            strsql = strsql & "  WHERE testresult.BMC_SLNO                 = billmast.BMC_SLNO "
            strsql = strsql & "  AND billmast.bmc_slno                     = billdetl.bmc_slno "
            ' The salutation outer join keeps bills whose salutation code has no matching row.
            strsql = strsql & "  AND salutation.SA_CODE(+)                 = billmast.SA_CODE "
            strsql = strsql & "  AND testresult.pd_code                    = billdetl.PD_CODE "
            strsql = strsql & "  AND testresult.BMC_CNT                    = billdetl.BMC_CNT "
            strsql = strsql & "  AND testresult.pt_no                      = patient.pt_no(+) "
            strsql = strsql & "  AND samplecollection.BMC_SLNO             = testresult.bmc_slno "
            strsql = strsql & "  AND samplecollection.SMC_OUTLBCODE        = labmast.LB_CODE(+) "
            strsql = strsql & "  AND samplecollection.PD_CODE              = testresult.pd_code "
            strsql = strsql & "  AND samplecollection.SMC_CANCEL          IS NULL "
            strsql = strsql & "  AND samplecollection.SMC_TSCPDCODE        = testresult.TSC_PDCODESUB "
            ' Plain equality, so a test result without a matching procedure group row is left out
            ' of the printout.
            strsql = strsql & "  AND TESTRESULT.PG_CODE        = PROGROUP.PG_CODE "
            ' Matching BMC_CNT as well ties each sample to its own bill line, so a bill holding
            ' the same procedure twice does not pair each sample with both lines.
            strsql = strsql & " AND testresult.BMC_CNT=samplecollection.BMC_CNT "
            strsql = strsql & "  AND NVL (testresult.TSC_TESTOUTSIDE, 'N') = 'Y' "
            strsql = strsql & "  AND NVL (billmast.BMC_CANCEL, 'N')        = 'N' "
            strsql = strsql & "  AND samplecollection.SMC_OUTLBCODE       IS NOT NULL "
            strsql = strsql & "  AND samplecollection.SMN_BATCHOUTNO      IS NOT NULL "
            strsql = strsql & "  AND samplecollection.SMN_BATCHOUTNO       =? "
            ' Appending "" turns a Nothing batch number into an empty string so AddWithValue
            ' receives a string. An empty value matches no batch, and the result is an empty
            ' table.
            ariOleDb.Parameters.AddWithValue("@batchno", batchno & "")
            ' Doctor, speciality and department are all outer joined, so a bill with no doctor, or
            ' a doctor with no speciality, still prints with null names.
            strsql = strsql & " AND doctor.SP_CODE=Speciality.SP_CODE(+) "
            strsql = strsql & " AND Speciality.DP_CODE=Department.DP_CODE(+) "
            strsql = strsql & " AND billmast.DO_CODE=doctor.DO_CODE(+) "
            ' Newest bills come first. Within a bill date, lines group by bill, then patient, then
            ' procedure group, for printing in blocks.
            strsql = strsql & " ORDER BY billmast.bmd_date DESC,billmast.BM_NO,billmast.PT_NO,PROGROUP.PGC_DESC "
            ariOleDb.CommandText = strsql
            Using dr As OleDbDataReader = ariOleDb.ExecuteReader()
                dtTable.Load(dr)
            End Using
            connection.Close()
            Return dtTable
        Catch ex As Exception
            ErrLog.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & _
                                  " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex)
            ErrLog.SaveTextToFile(strsql)
            Return Nothing
        Finally
            ariOleDb.Dispose()
            connection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the lab code, batch-out date and lab description for one batch number. There is one
    ''' row per sample collection row in the batch, so a batch with several samples gives several
    ''' rows carrying the same header values.
    ''' </summary>
    Public Function GetOutSideTestDetail(ByVal batchno As String) As DataTable
        Dim ErrLog As New AppSettings
        Dim ariOleDb As OleDbCommand, connection As New OleDbConnection
        ariOleDb = New OleDbCommand
        Dim dtTable As New DataTable, dtTempTable As DataTable, strsql As String = ""
        Dim strWhere As String = ""

        Try
            connection.ConnectionString = ErrLog.GetConnectionString()
            connection.Open()
            strsql = strsql & " SELECT samplecollection.SMN_BATCHOUTNO, "
            strsql = strsql & "   samplecollection.SMC_OUTLBCODE, "
            strsql = strsql & "   samplecollection.SMD_BATCHOUTDATE, "
            strsql = strsql & "   labmast.LBC_DESC "
            strsql = strsql & " FROM samplecollection, "
            strsql = strsql & "   labmast "
            strsql = strsql & " WHERE samplecollection.SMN_BATCHOUTNO =? "
            ' The batch number is trimmed before binding, so surrounding spaces from the caller do
            ' not stop a match.
            ariOleDb.Parameters.AddWithValue("@batchno", batchno.Trim)
            ' Plain equality with labmast: a batch whose outside lab code has no labmast row
            ' returns no rows.
            strsql = strsql & " AND samplecollection.SMC_OUTLBCODE    =labmast.LB_CODE"
            ariOleDb.Connection = connection
            ariOleDb.CommandText = strsql
            Using dr As OleDbDataReader = ariOleDb.ExecuteReader()
                dtTable.Load(dr)
            End Using
            connection.Close()
            Return dtTable
        Catch ex As Exception
            ErrLog.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & _
                                  " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex)
            ErrLog.SaveTextToFile(strsql)
            Return Nothing
        Finally
            ariOleDb.Dispose()
            connection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Lists hospital and lab outlet pairs by joining each hospital's lab outlet code to its outlet
    ''' description. A non-blank LabOutlet or HospitalCode narrows the list. Parameters are added in
    ''' the same order as their placeholders, so using one filter or both keeps binding correct.
    ''' </summary>
    Public Function GetLabOutletList(Optional LabOutlet As String = "", Optional HospitalCode As String = "") As DataTable
        Dim ErrLog As New AppSettings
        Dim ariOleDb As OleDbCommand, connection As New OleDbConnection
        ariOleDb = New OleDbCommand
        Dim dtTable As New DataTable, dtTempTable As DataTable, strsql As String = ""
        Dim strWhere As String = ""

        Try
            connection.ConnectionString = ErrLog.GetConnectionString()
            connection.Open()


            ariOleDb.Connection = connection
            strsql = " SELECT "
            strsql = strsql & "  MULTIHOSPITAL.LABOUTLET, "
            strsql = strsql & "  MHC_DESC, "
            strsql = strsql & "  MH_CODE, "
            strsql = strsql & "  OUC_DESC "
            strsql = strsql & "FROM "
            strsql = strsql & "  MULTIHOSPITAL, "
            strsql = strsql & "  OUTLET "
            strsql = strsql & "WHERE "
            strsql = strsql & "  MULTIHOSPITAL.LABOUTLET = OUTLET.OU_CODE "
            ' Blankness is tested on the trimmed value, but the untrimmed value is bound, so
            ' leading or trailing spaces stay part of the comparison.
            If LabOutlet.Trim.Length > 0 Then
                strsql = strsql & " AND MULTIHOSPITAL.LABOUTLET =? "
                ariOleDb.Parameters.AddWithValue("@LabOutlet", LabOutlet)
            End If
            If HospitalCode.Trim.Length > 0 Then
                strsql = strsql & " AND MULTIHOSPITAL.MH_CODE =? "
                ariOleDb.Parameters.AddWithValue("@HospitalCode", HospitalCode)
            End If
            ' Sorted by outlet description, then hospital description, both ascending.
            strsql = strsql & "  ORDER BY OUC_DESC ASC,MHC_DESC ASC "
            ariOleDb.CommandText = strsql
            Using dr As OleDbDataReader = ariOleDb.ExecuteReader()
                dtTable.Load(dr)
            End Using
            connection.Close()
            Return dtTable
        Catch ex As Exception
            ErrLog.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & _
                                  " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex)
            Return Nothing
        Finally
            ariOleDb.Dispose()
            connection.Dispose()
        End Try
    End Function

End Class
