' Reads lab-test alert data from an Oracle database through OleDb, scoped to one code value
' matched against billmast.MH_CODE. GetLabTestAlertDetails builds one of three SQL statements,
' chosen by a flag: panic results, abnormal results, or both. Each is limited to entered results
' inside a caller-given range of whole days, and the rows come back as a DataTable.
' getLabResultAlertCount returns one row of panic and abnormal totals for the window from the
' start of yesterday to the end of today, by the database clock. Both methods open their own
' connection from AppSettings, dispose it in Finally, and on any exception log through
' SaveTextToFile and return Nothing, so callers must check for Nothing.
Imports System.Data.OleDb
Imports System.Web

Imports Cylaza.Sysatro.CAS.Core
Partial Public Class LabResultDAL

#Region "Lab Test Alerts"

    ''' <summary>
    ''' Returns one row per matching test result, with patient, procedure, result and range columns;
    ''' _flag picks the statement: 0 for panic, 1 for abnormal, 2 for both. Fadate and ToDate are
    ''' used only for their calendar day, and both days are included in full. Any other _flag value
    ''' leaves the SQL text empty, so execution fails and the catch path returns Nothing.
    ''' </summary>
    Public Function GetLabTestAlertDetails(ByVal Mh_Code As String, ByVal Fadate As Date, ByVal ToDate As Date, ByVal _flag As Integer) As DataTable

        ' AppSettings supplies the connection string and is also the logger used in the catch
        ' block.
        Dim appSettings As New AppSettings
        Dim conn As New OleDb.OleDbConnection
        Dim selectCMD As New OleDb.OleDbCommand

        ' Filled from the reader only on success; the caller gets Nothing, not an empty table,
        ' when anything throws.
        Dim dt As New DataTable

        Dim sb As String = ""
        Dim sql As String = ""

        Try
            ' Each call opens a fresh connection and owns it until the Finally block disposes it.
            conn.ConnectionString = appSettings.GetConnectionString
            conn.Open()
            selectCMD.Connection = conn

            If _flag = 0 Then
                'panic
                sb = "  SELECT billdetl.bm_no, "
                ' Rows pass the filter when tsc_panic is anything but N or unset, yet only Y maps
                ' to 'Panic', so any other non-N value yields a NULL status.
                sb &= "    CASE testresult.tsc_panic "
                sb &= "      WHEN 'Y' "
                sb &= "      THEN 'Panic' "
                sb &= "    END AS status, "
                sb &= " billmast.bmd_date, "
                ' AgeGender joins age and sex with a slash, defaulting a missing age to 0 and a
                ' missing sex to O, so age 45 with no sex recorded gives "45/O".
                sb &= "    NVL(billmast.PTN_YEARAGE,0) "
                sb &= "    ||'/' "
                sb &= "    ||NVL(billmast.ptc_sex,'O') AgeGender, "
                sb &= "    billmast.pt_no, "
                ' Prefixes the salutation alias and a dot to the name, which INITCAP turns into
                ' capitalised words; with no salutation row the scalar subquery is NULL and
                ' Oracle's || drops it, leaving only the name.
                sb &= "    ( SELECT NVL(SALUTATION.SAC_ALIAS,'')||'.'  FROM SALUTATION  WHERE BILLMAST.SA_CODE=SALUTATION.SA_CODE)|| INITCAP (PTC_NAME) PTC_NAME, "
                ' BilledProcedure describes the billed code testresult.pd_code, while TestName
                ' below describes the sub-test code tsc_pdcodesub through the joined
                ' prodescription row.
                sb &= "    (SELECT pdc_desc "
                sb &= "    FROM prodescription "
                sb &= "    WHERE prodescription.pd_code=testresult.pd_code "
                sb &= "    ) BilledProcedure, "
                sb &= "    prodescription.pdc_desc TestName, "
                sb &= "    testresult.tsd_entdate  , "
                ' A missing norm type counts as C, so anything not explicitly N is handled as a
                ' text result in the columns below.
                sb &= "    NVL(testresult.tsc_normtype,'C')tsc_normtype, "
                ' For norm type N the numeric result is converted to text, with a missing value
                ' shown as 0; for every other type the text result column is returned.
                sb &= "    DECODE(NVL(testresult.tsc_normtype,'C'),'N' ,TO_CHAR(NVL(testresult.tsn_result,0)),NVL(testresult.tsc_result,'')) result, "
                sb &= "    NVL(tsc_panic,'N') tsc_panic, "
                sb &= "    NVL(PANIC_FROM ,0) PANIC_FROM, "
                sb &= "    NVL(PANIC_TO ,0) PANIC_TO, "
                ' A scalar subquery, so a result with no matching technician gets a NULL
                ' LabTechnician rather than being dropped from the list.
                sb &= "    (SELECT LTC_DESC "
                sb &= "    FROM labtechnician "
                sb &= "    WHERE labtechnician.lt_code=testresult.lt_code "
                sb &= "    ) LabTechnician ,"
                ' Missing panic limits are shown as 0, so a result with neither limit set reads
                ' "0-0".
                sb &= "   (NVL(PANIC_FROM ,0)||'-'||NVL(PANIC_TO ,0)) PanicRange ,"
                ' Numeric results show their bounds as "from-to", for example 10 and 20 give
                ' "10-20"; other result types show the free-text normal value as stored.
                sb &= "  DECODE(NVL(testresult.tsc_normtype,'C'),'N', NVL(testresult.TSN_FROM_NORM,0) ||'-' || NVL(TESTRESULT.TSN_TO_NORM,0),testresult.tsc_normal) AbnormalRange"
                ' Old-style comma joins; the conditions in the WHERE clause that follows are what
                ' tie the four tables together.
                sb &= "  FROM testresult, "
                sb &= "    billmast, "
                sb &= "    billdetl, "
                sb &= "    prodescription "
                ' Links each result to its bill header, then to the bill line with the same
                ' procedure code and counter, then to the description of the sub-test code.
                sb &= "  WHERE testresult.bmc_slno          =billmast.bmc_slno "
                sb &= "  AND billmast.bmc_slno              =billdetl.bmc_slno "
                sb &= "  AND billdetl.pd_code               =testresult.pd_code "
                sb &= "  AND billdetl.bmc_cnt               =testresult.bmc_cnt "
                sb &= "  AND testresult.tsc_pdcodesub       =prodescription.pd_code "
                ' Keeps any panic value other than N, with NULL counting as N.
                sb &= "  AND NVL(tsc_panic,'N')            <> 'N' "
                ' Only results marked as entered are listed, so pending results never raise
                ' alerts.
                sb &= "  AND NVL(testresult.tsc_entered,'N')='Y' "
                ' Dates are written as dd/MM/yyyy with the invariant culture so TO_DATE parses
                ' them with a fixed mask; when Fadate equals ToDate the range runs from 00:00:00
                ' to 23:59:59 of that single day.
                sb = sb & "         AND  (testresult.TSD_ENTDATE) >= TO_DATE ('" & Fadate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00', 'dd/MM/yyyy hh24:mi:ss') "
                sb = sb & "     AND  (testresult.TSD_ENTDATE) <=  TO_DATE ('" & ToDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59', 'dd/MM/yyyy hh24:mi:ss') "
                ' Trims the code and doubles any single quote, so the value sits inside the quoted
                ' SQL literal as typed.
                sb = sb & "   AND billmast.MH_CODE='" & Mh_Code.Trim.Replace("'", "''") & "' "
                ' Sorted by bill date, not by result entry date.
                sb &= "ORDER BY bmd_date ASC "

            ElseIf _flag = 1 Then
                ' Abnormal mode: the first branch takes results explicitly flagged abnormal; the
                ' branch after UNION ALL adds numeric results outside their normal range that
                ' carry no abnormal flag.
                sb = " SELECT billdetl.bm_no, "
                sb &= "   CASE testresult.tsc_abnormal "
                sb &= "     WHEN 'Y' "
                sb &= "     THEN 'Abnormal' "
                sb &= "   END                                      AS status, "
                sb &= "   billmast.bmd_date, "
                sb &= "   NVL(billmast.PTN_YEARAGE,0) "
                sb &= "   ||'/' "
                sb &= "   ||NVL(billmast.ptc_sex,'O') AgeGender, "
                sb &= "   billmast.pt_no, "
                sb &= "    ( SELECT NVL(SALUTATION.SAC_ALIAS,'')||'.'  FROM SALUTATION  WHERE BILLMAST.SA_CODE=SALUTATION.SA_CODE)|| INITCAP (PTC_NAME) PTC_NAME , "
                sb &= "   (SELECT pdc_desc "
                sb &= "   FROM prodescription "
                sb &= "   WHERE prodescription.pd_code=testresult.pd_code "
                sb &= "   ) BilledProcedure, "
                sb &= "   prodescription.pdc_desc TestName, "
                sb &= "   testresult.tsd_entdate, "
                sb &= "   NVL(testresult.tsc_normtype,'C')tsc_normtype, "
                sb &= "   DECODE(NVL(testresult.tsc_normtype,'C'),'N' ,TO_CHAR(NVL(testresult.tsn_result,0)),NVL(testresult.tsc_result,'')) result, "
                sb &= "   NVL(tsc_panic,'N') tsc_panic, "
                sb &= "   NVL(PANIC_FROM ,0) PANIC_FROM, "
                sb &= "   NVL(PANIC_TO ,0) PANIC_TO, "
                sb &= "   (SELECT LTC_DESC "
                sb &= "   FROM labtechnician "
                sb &= "   WHERE labtechnician.lt_code=testresult.lt_code "
                sb &= "   ) LabTechnician,  "
                sb &= "   (NVL(PANIC_FROM ,0)||'-'||NVL(PANIC_TO ,0)) PanicRange ,"
                sb &= "  DECODE(NVL(testresult.tsc_normtype,'C'),'N', NVL(testresult.TSN_FROM_NORM,0) ||'-' || NVL(TESTRESULT.TSN_TO_NORM,0),testresult.tsc_normal) AbnormalRange"
                sb &= "     FROM testresult, "
                sb &= "   billmast, "
                sb &= "   billdetl, "
                sb &= "   prodescription "
                sb &= " WHERE testresult.bmc_slno             =billmast.bmc_slno "
                sb &= " AND billmast.bmc_slno                 =billdetl.bmc_slno "
                sb &= " AND billdetl.pd_code                  =testresult.pd_code "
                sb &= " AND billdetl.bmc_cnt                  =testresult.bmc_cnt "
                sb &= " AND testresult.tsc_pdcodesub          =prodescription.pd_code "
                ' Unlike the panic filter, this keeps only an explicit Y.
                sb &= " AND NVL(testresult.TSC_ABNORMAL ,'N') = 'Y' "
                sb &= " AND NVL(testresult.tsc_entered,'N')   ='Y' "
                sb = sb & "        AND  (testresult.TSD_ENTDATE) >= TO_DATE ('" & Fadate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00', 'dd/MM/yyyy hh24:mi:ss') "
                sb = sb & "    AND  (testresult.TSD_ENTDATE) <=  TO_DATE ('" & ToDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59', 'dd/MM/yyyy hh24:mi:ss') "
                sb = sb & " AND billmast.MH_CODE='" & Mh_Code.Trim.Replace("'", "''") & "' "
                ' The second branch needs the same column list in the same order as the first for
                ' UNION ALL to accept it.
                sb &= " UNION ALL "
                sb &= " SELECT billdetl.bm_no, "
                ' This branch keeps only rows whose abnormal flag is N or unset, so the CASE finds
                ' no Y and status is NULL for every row it adds.
                sb &= "   CASE testresult.tsc_abnormal "
                sb &= "     WHEN 'Y' "
                sb &= "     THEN 'Abnormal' "
                sb &= "   END                                      AS status, "
                sb &= "   billmast.bmd_date, "
                sb &= "   NVL(billmast.PTN_YEARAGE,0) "
                sb &= "   ||'/' "
                sb &= "   ||NVL(billmast.ptc_sex,'O') AgeGender, "
                sb &= "   billmast.pt_no, "
                sb &= "    ( SELECT NVL(SALUTATION.SAC_ALIAS,'')||'.'  FROM SALUTATION  WHERE BILLMAST.SA_CODE=SALUTATION.SA_CODE)|| INITCAP (PTC_NAME) PTC_NAME, "
                sb &= "   (SELECT pdc_desc "
                sb &= "   FROM prodescription "
                sb &= "   WHERE prodescription.pd_code=testresult.pd_code "
                sb &= "   ) BilledProcedure, "
                sb &= "   prodescription.pdc_desc TestName, "
                sb &= "  testresult.tsd_entdate, "
                sb &= "   NVL(testresult.tsc_normtype,'C')tsc_normtype, "
                sb &= "   DECODE(NVL(testresult.tsc_normtype,'C'),'N' ,TO_CHAR(NVL(testresult.tsn_result,0)),NVL(testresult.tsc_result,'')) result, "
                sb &= "   NVL(tsc_panic,'N') tsc_panic, "
                sb &= "   NVL(PANIC_FROM ,0) PANIC_FROM, "
                sb &= "   NVL(PANIC_TO ,0) PANIC_TO, "
                sb &= "   (SELECT LTC_DESC "
                sb &= "   FROM labtechnician "
                sb &= "   WHERE labtechnician.lt_code=testresult.lt_code "
                sb &= "   ) LabTechnician, "
                sb &= "   (NVL(PANIC_FROM ,0)||'-'||NVL(PANIC_TO ,0)) PanicRange ,"
                sb &= "  DECODE(NVL(testresult.tsc_normtype,'C'),'N', NVL(testresult.TSN_FROM_NORM,0) ||'-' || NVL(TESTRESULT.TSN_TO_NORM,0),testresult.tsc_normal) AbnormalRange"
                sb &= "        FROM testresult, "
                sb &= "   billmast, "
                sb &= "   billdetl, "
                sb &= "   prodescription "
                sb &= " WHERE testresult.bmc_slno    =billmast.bmc_slno "
                sb &= " AND billmast.bmc_slno        =billdetl.bmc_slno "
                sb &= " AND billdetl.pd_code         =testresult.pd_code "
                sb &= "  AND billdetl.bmc_cnt               =testresult.bmc_cnt "
                sb &= " AND testresult.tsc_pdcodesub =prodescription.pd_code  "
                ' Requires at least one bound above zero, so results whose range is 0 to 0 are
                ' never reported as out of range.
                sb &= "   AND (nvl(testresult.TSN_FROM_NORM,0)>0      or nvl(TESTRESULT.TSN_TO_NORM,0)>0 )"
                ' Both bounds must exist; comparing against a NULL bound would never be true
                ' anyway, so these lines make the rule explicit.
                sb &= "  AND TESTRESULT.TSN_FROM_NORM         is not null "
                sb &= "  AND TESTRESULT.TSN_TO_NORM           is not null "
                ' Out of range means strictly below the lower bound or strictly above the upper
                ' one: with bounds 10 and 20, a result of 25 or 9 is listed, while 10, 15 or 20 is
                ' not.
                sb &= "  AND (TESTRESULT.TSN_RESULT            < testresult.TSN_FROM_NORM "
                sb &= "  or TESTRESULT.TSN_RESULT            > TESTRESULT.TSN_TO_NORM )"
                sb &= " AND NVL(testresult.tsc_entered,'N') ='Y' "
                ' Restricting this branch to unflagged results keeps it disjoint from the first,
                ' so no result appears in both.
                sb &= " AND NVL(testresult.TSC_ABNORMAL,'N') ='N' "
                sb = sb & "        AND  (testresult.TSD_ENTDATE) >= TO_DATE ('" & Fadate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00', 'dd/MM/yyyy hh24:mi:ss') "
                sb = sb & "    AND  (testresult.TSD_ENTDATE) <=  TO_DATE ('" & ToDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59', 'dd/MM/yyyy hh24:mi:ss') "
                sb = sb & " AND billmast.MH_CODE='" & Mh_Code.Trim.Replace("'", "''") & "' "
                ' A single ORDER BY after the last branch sorts the combined rows of the whole
                ' UNION ALL.
                sb &= " ORDER BY bmd_date ASC"

            ElseIf _flag = 2 Then

                'panic or abnormal
                sb = " SELECT billdetl.bm_no, "
                ' Combined mode: a panic branch followed by the two abnormal branches used in flag
                ' 1, with all rows merged by UNION ALL.
                sb &= "  CASE testresult.tsc_panic "
                sb &= "    WHEN 'Y' "
                sb &= "    THEN 'Panic' "
                sb &= "  END                                      AS status, "
                sb &= " billmast.bmd_date, "
                sb &= "  NVL(billmast.PTN_YEARAGE,0) "
                sb &= "  ||'/' "
                sb &= "  ||NVL(billmast.ptc_sex,'O') AgeGender, "
                sb &= "  billmast.pt_no, "
                sb &= "    ( SELECT NVL(SALUTATION.SAC_ALIAS,'')||'.'  FROM SALUTATION  WHERE BILLMAST.SA_CODE=SALUTATION.SA_CODE)|| INITCAP (PTC_NAME) PTC_NAME, "
                sb &= "  (SELECT pdc_desc "
                sb &= "  FROM prodescription "
                sb &= "  WHERE prodescription.pd_code=testresult.pd_code "
                sb &= "  ) BilledProcedure, "
                sb &= "  prodescription.pdc_desc TestName, "
                sb &= " testresult.tsd_entdate, "
                sb &= "  NVL(testresult.tsc_normtype,'C')tsc_normtype, "
                sb &= "  DECODE(NVL(testresult.tsc_normtype,'C'),'N' ,TO_CHAR(NVL(testresult.tsn_result,0)),NVL(testresult.tsc_result,'')) result, "
                sb &= "  NVL(tsc_panic,'N') tsc_panic, "
                sb &= "  NVL(PANIC_FROM ,0) PANIC_FROM, "
                sb &= "  NVL(PANIC_TO ,0) PANIC_TO, "
                sb &= "  (SELECT LTC_DESC "
                sb &= "  FROM labtechnician "
                sb &= "  WHERE labtechnician.lt_code=testresult.lt_code "
                sb &= "  ) LabTechnician, "
                sb &= "   (NVL(PANIC_FROM ,0)||'-'||NVL(PANIC_TO ,0)) PanicRange ,"
                sb &= "  DECODE(NVL(testresult.tsc_normtype,'C'),'N', NVL(testresult.TSN_FROM_NORM,0) ||'-' || NVL(TESTRESULT.TSN_TO_NORM,0),testresult.tsc_normal) AbnormalRange"
                sb &= "  FROM testresult, "
                sb &= "    billmast, "
                sb &= "    billdetl, "
                sb &= "    prodescription "
                sb &= "  WHERE testresult.bmc_slno          =billmast.bmc_slno "
                sb &= "  AND billmast.bmc_slno              =billdetl.bmc_slno "
                sb &= "  AND billdetl.pd_code               =testresult.pd_code "
                sb &= "  AND billdetl.bmc_cnt               =testresult.bmc_cnt "
                ' This branch keeps only tsc_panic = Y, narrower than flag 0, which accepts any
                ' value other than N.
                sb &= "  AND testresult.tsc_pdcodesub       =prodescription.pd_code AND NVL(testresult.tsc_panic,'N')='Y' "
                sb &= "  AND NVL(testresult.tsc_entered,'N')='Y' "
                sb = sb & "         AND  (testresult.TSD_ENTDATE) >= TO_DATE ('" & Fadate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00', 'dd/MM/yyyy hh24:mi:ss') "
                sb = sb & "     AND  (testresult.TSD_ENTDATE) <=  TO_DATE ('" & ToDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59', 'dd/MM/yyyy hh24:mi:ss') "
                sb = sb & "  AND billmast.MH_CODE='" & Mh_Code.Trim.Replace("'", "''") & "' "
                ' UNION ALL does not remove duplicates, so a result flagged both panic and
                ' abnormal is returned once as Panic and once as Abnormal.
                sb &= "  UNION ALL "
                sb &= "  SELECT billdetl.bm_no, "
                sb &= "  CASE testresult.tsc_abnormal "
                sb &= "    WHEN 'Y' "
                sb &= "    THEN 'Abnormal' "
                sb &= "  END                                      AS status, "
                sb &= "  billmast.bmd_date, "
                sb &= "  NVL(billmast.PTN_YEARAGE,0) "
                sb &= "  ||'/' "
                sb &= "  ||NVL(billmast.ptc_sex,'O') AgeGender, "
                sb &= "  billmast.pt_no, "
                sb &= "    ( SELECT NVL(SALUTATION.SAC_ALIAS,'')||'.'  FROM SALUTATION  WHERE BILLMAST.SA_CODE=SALUTATION.SA_CODE)|| INITCAP (PTC_NAME) PTC_NAME, "
                sb &= "  (SELECT pdc_desc "
                sb &= "  FROM prodescription "
                sb &= "  WHERE prodescription.pd_code=testresult.pd_code "
                sb &= "  ) BilledProcedure, "
                sb &= "  prodescription.pdc_desc TestName, "
                sb &= "  testresult.tsd_entdate, "
                sb &= "  NVL(testresult.tsc_normtype,'C')tsc_normtype, "
                sb &= "  DECODE(NVL(testresult.tsc_normtype,'C'),'N' ,TO_CHAR(NVL(testresult.tsn_result,0)),NVL(testresult.tsc_result,'')) result, "
                sb &= "  NVL(tsc_panic,'N') tsc_panic, "
                sb &= "  NVL(PANIC_FROM ,0) PANIC_FROM, "
                sb &= "  NVL(PANIC_TO ,0) PANIC_TO, "
                sb &= "  (SELECT LTC_DESC "
                sb &= "  FROM labtechnician "
                sb &= "  WHERE labtechnician.lt_code=testresult.lt_code "
                sb &= "  ) LabTechnician ,"
                sb &= "   (NVL(PANIC_FROM ,0)||'-'||NVL(PANIC_TO ,0)) PanicRange ,"
                sb &= "  DECODE(NVL(testresult.tsc_normtype,'C'),'N', NVL(testresult.TSN_FROM_NORM,0) ||'-' || NVL(TESTRESULT.TSN_TO_NORM,0),testresult.tsc_normal) AbnormalRange"
                sb &= "  FROM testresult, "
                sb &= "    billmast, "
                sb &= "    billdetl, "
                sb &= "    prodescription "
                sb &= "  WHERE testresult.bmc_slno             =billmast.bmc_slno "
                sb &= "  AND billmast.bmc_slno                 =billdetl.bmc_slno "
                sb &= "  AND billdetl.pd_code                  =testresult.pd_code "
                sb &= "  AND billdetl.bmc_cnt                  =testresult.bmc_cnt "
                sb &= "  AND testresult.tsc_pdcodesub          =prodescription.pd_code "
                sb &= "  AND NVL(testresult.TSC_ABNORMAL ,'N') = 'Y' "
                sb &= "  AND NVL(testresult.tsc_entered,'N')   ='Y' "
                sb = sb & "       AND  (testresult.TSD_ENTDATE) >= TO_DATE ('" & Fadate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00', 'dd/MM/yyyy hh24:mi:ss') "
                sb = sb & "   AND  (testresult.TSD_ENTDATE) <=  TO_DATE ('" & ToDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59', 'dd/MM/yyyy hh24:mi:ss') "
                sb = sb & "  AND billmast.MH_CODE='" & Mh_Code.Trim.Replace("'", "''") & "' "
                ' Same out-of-range branch as in flag 1, with the same unflagged-only restriction,
                ' so it never repeats a row from the explicit abnormal branch.
                sb &= "  UNION ALL "
                sb &= "  SELECT billdetl.bm_no, "
                sb &= "    CASE testresult.tsc_abnormal "
                sb &= "    WHEN 'Y' "
                sb &= "    THEN 'Abnormal' "
                sb &= "  END                                      AS status, "
                sb &= " billmast.bmd_date, "
                sb &= "  NVL(billmast.PTN_YEARAGE,0) "
                sb &= "  ||'/' "
                sb &= "  ||NVL(billmast.ptc_sex,'O') AgeGender, "
                sb &= "  billmast.pt_no, "
                sb &= "    ( SELECT NVL(SALUTATION.SAC_ALIAS,'')||'.'  FROM SALUTATION  WHERE BILLMAST.SA_CODE=SALUTATION.SA_CODE)|| INITCAP (PTC_NAME) PTC_NAME, "
                sb &= "  (SELECT pdc_desc "
                sb &= "  FROM prodescription "
                sb &= "  WHERE prodescription.pd_code=testresult.pd_code "
                sb &= "  ) BilledProcedure, "
                sb &= "  prodescription.pdc_desc TestName, "
                sb &= "  testresult.tsd_entdate, "
                sb &= "  NVL(testresult.tsc_normtype,'C')tsc_normtype, "
                sb &= "  DECODE(NVL(testresult.tsc_normtype,'C'),'N' ,TO_CHAR(NVL(testresult.tsn_result,0)),NVL(testresult.tsc_result,'')) result, "
                sb &= "  NVL(tsc_panic,'N') tsc_panic, "
                sb &= "  NVL(PANIC_FROM ,0) PANIC_FROM, "
                sb &= "  NVL(PANIC_TO ,0) PANIC_TO, "
                sb &= "  (SELECT LTC_DESC "
                sb &= "  FROM labtechnician "
                sb &= "  WHERE labtechnician.lt_code=testresult.lt_code "
                sb &= "  ) LabTechnician, "
                sb &= "   (NVL(PANIC_FROM ,0)||'-'||NVL(PANIC_TO ,0)) PanicRange ,"
                sb &= "   DECODE(NVL(testresult.tsc_normtype,'C'),'N', NVL(testresult.TSN_FROM_NORM,0) ||'-' || NVL(TESTRESULT.TSN_TO_NORM,0),testresult.tsc_normal) AbnormalRange"
                sb &= "  FROM testresult, "
                sb &= "    billmast, "
                sb &= "    billdetl, "
                sb &= "    prodescription "
                sb &= "  WHERE testresult.bmc_slno            =billmast.bmc_slno "
                sb &= "  AND billmast.bmc_slno                =billdetl.bmc_slno "
                sb &= "  AND billdetl.pd_code                 =testresult.pd_code "
                sb &= "  AND billdetl.bmc_cnt               =testresult.bmc_cnt "
                sb &= "  AND testresult.tsc_pdcodesub         =prodescription.pd_code "
                ' With bounds 0 and 0 this test fails and the row is skipped even if the result is
                ' nonzero.
                sb &= "  AND (NVL(testresult.TSN_FROM_NORM,0) >0 "
                sb &= "  OR NVL(TESTRESULT.TSN_TO_NORM,0)     >0 ) "
                sb &= "  AND TESTRESULT.TSN_FROM_NORM         is not null "
                sb &= "  AND TESTRESULT.TSN_TO_NORM           is not null "
                sb &= "  AND (TESTRESULT.TSN_RESULT            < testresult.TSN_FROM_NORM "
                sb &= "  or TESTRESULT.TSN_RESULT            > TESTRESULT.TSN_TO_NORM )"
                sb &= "  AND NVL(testresult.tsc_entered,'N')  ='Y' "
                sb &= "  AND NVL(testresult.TSC_ABNORMAL,'N')  ='N' "
                sb = sb & "         AND  (testresult.TSD_ENTDATE) >= TO_DATE ('" & Fadate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00', 'dd/MM/yyyy hh24:mi:ss') "
                sb = sb & "     AND  (testresult.TSD_ENTDATE) <=  TO_DATE ('" & ToDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59', 'dd/MM/yyyy hh24:mi:ss') "
                sb = sb & "  AND billmast.MH_CODE='" & Mh_Code.Trim.Replace("'", "''") & "' "
                ' Sorts the three merged branches together by bill date.
                sb &= "  ORDER BY bmd_date ASC"
            End If

            ' Reaching this line with sb still empty means _flag was not 0, 1 or 2.
            selectCMD.CommandText = sb
            ' DataTable.Load reads every row and takes its columns from the SQL aliases; the Using
            ' block closes the reader before the connection is closed.
            Using sdr As OleDb.OleDbDataReader = selectCMD.ExecuteReader()
                dt.Load(sdr)
            End Using
            ' Closing here is followed by Dispose in Finally, which also runs on the success path.
            conn.Close()
            Return dt

        Catch ex As System.Exception
            ' Logs the declaring class and method names through reflection, the exception message
            ' and the current request URL, then passes the exception itself to the logger.
            appSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , " & "Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Failure is signalled only by Nothing; the exception is not rethrown.
            Return Nothing
        Finally
            ' Runs on every path, releasing the command and connection whether the query succeeded
            ' or failed.
            selectCMD.Dispose()
            conn.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Returns a one-row table with paniccount and abnormalcount for results entered from
    ''' yesterday's start to today's end, using the same panic and abnormal rules as the detail
    ''' query. It joins only testresult and billmast, without the bill line and description joins,
    ''' so its totals need not match the number of detail rows.
    ''' </summary>
    Public Function getLabResultAlertCount(ByVal Mh_Code As String) As DataTable
        Dim appSettings As New AppSettings
        Dim conn As New OleDb.OleDbConnection
        Dim selectCMD As New OleDb.OleDbCommand

        Dim dt As New DataTable
        Dim sb As String = ""
        Dim sql As String = ""
        Try
            conn.ConnectionString = appSettings.GetConnectionString
            conn.Open()
            selectCMD.Connection = conn
            ' The outer SELECT comma-joins two inline views; each is an aggregate without GROUP BY
            ' and so yields exactly one row, which makes the result exactly one row as well.
            sb &= " SELECT "
            sb = sb & " paniccount, abnormalcount "
            sb = sb & "  FROM "
            sb = sb & " ( "
            sb = sb & " SELECT "
            ' Counts matching result rows, not distinct bills; one bill with three panic results
            ' adds 3.
            sb = sb & " COUNT(billmast.bmc_slno) AS paniccount "
            sb = sb & " FROM "
            sb = sb & " testresult, "
            sb = sb & " billmast "
            sb = sb & " WHERE "
            sb = sb & " testresult.bmc_slno = billmast.bmc_slno"
            ' Uses the same non-N panic rule as flag 0 of the detail method.
            sb = sb & "  AND   nvl(tsc_panic,'N') <> 'N' "
            sb = sb & " AND   nvl(testresult.tsc_entered,'N') = 'Y' "
            ' The window is built on the database clock: SYSDATE minus one day, cut to its date at
            ' 00:00:00, through today's date at 23:59:59. A query run at any hour today therefore
            ' covers all of yesterday and all of today.
            sb = sb & " AND   testresult.tsd_entdate BETWEEN TO_DATE(TO_CHAR(SYSDATE - 1,'dd/MM/yyyy') "
            sb = sb & " || ' 00:00:00','dd/MM/yyyy hh24:mi:ss') AND TO_DATE(TO_CHAR(SYSDATE,'dd/MM/yyyy') "
            sb = sb & " || ' 23:59:59','dd/MM/yyyy hh24:mi:ss') "
            ' The closing parenthesis ends the panic view, and the comma joins it to the abnormal
            ' view.
            sb = sb & " AND   billmast.mh_code = '" & Mh_Code.Trim.Replace("'", "''") & "'), "
            sb = sb & " ( "
            sb = sb & " SELECT "
            ' Adds the explicitly flagged count and the unflagged out-of-range count; if both are
            ' 0 the sum is 0 rather than NULL, since both rows exist.
            sb = sb & " sum(abnormalcount)abnormalcount "
            sb = sb & "  FROM "
            sb = sb & "( SELECT "
            sb = sb & " COUNT(billmast.bmc_slno) AS abnormalcount "
            sb = sb & " FROM "
            sb = sb & " testresult,"
            sb = sb & " billmast "
            sb = sb & " WHERE "
            sb = sb & " testresult.bmc_slno = billmast.bmc_slno "
            ' First part: results explicitly flagged abnormal.
            sb = sb & " AND nvl(testresult.tsc_abnormal,'N') = 'Y' "
            sb = sb & " AND nvl(testresult.tsc_entered,'N') = 'Y' "
            sb = sb & " AND testresult.tsd_entdate BETWEEN TO_DATE(TO_CHAR(SYSDATE - 1,'dd/MM/yyyy') "
            sb = sb & "  || ' 00:00:00','dd/MM/yyyy hh24:mi:ss') AND TO_DATE(TO_CHAR(SYSDATE,'dd/MM/yyyy') "
            sb = sb & " || ' 23:59:59','dd/MM/yyyy hh24:mi:ss') "
            sb = sb & " AND   billmast.mh_code = '" & Mh_Code.Trim.Replace("'", "''") & "' "
            ' Second part: numeric results outside their bounds that have no abnormal flag.
            sb = sb & " UNION ALL "
            sb = sb & " SELECT "
            sb = sb & " COUNT(billmast.bmc_slno) AS abnormalcount "
            sb = sb & " FROM "
            sb = sb & " testresult, "
            sb = sb & " billmast "
            sb = sb & " WHERE "
            sb = sb & " testresult.bmc_slno = billmast.bmc_slno "
            sb = sb & " AND   ( "
            ' As in the detail query, a range of 0 to 0 excludes the row even when the result is
            ' nonzero.
            sb = sb & " nvl(testresult.tsn_from_norm,0) > 0 "
            sb = sb & " OR nvl(testresult.tsn_to_norm,0) > 0 "
            sb = sb & " ) "
            sb = sb & " AND testresult.tsn_from_norm IS NOT NULL "
            sb = sb & " AND testresult.tsn_to_norm IS NOT NULL "
            sb = sb & " AND   ( "
            ' With bounds 10 and 20, results of 9 or 21 are counted, while 10 and 20 are inside
            ' the range and are not.
            sb = sb & " testresult.tsn_result < testresult.tsn_from_norm "
            sb = sb & " OR testresult.tsn_result > testresult.tsn_to_norm "
            sb = sb & " ) "
            sb = sb & " AND nvl(testresult.tsc_entered,'N') = 'Y' "
            ' Keeps this part disjoint from the flagged part, so no result is counted twice.
            sb = sb & " AND nvl(testresult.tsc_abnormal,'N') = 'N' "
            sb = sb & " AND testresult.tsd_entdate BETWEEN TO_DATE(TO_CHAR(SYSDATE - 1,'dd/MM/yyyy') "
            sb = sb & " || ' 00:00:00','dd/MM/yyyy hh24:mi:ss') AND TO_DATE(TO_CHAR(SYSDATE,'dd/MM/yyyy') "
            sb = sb & " || ' 23:59:59','dd/MM/yyyy hh24:mi:ss') "
            sb = sb & " AND   billmast.mh_code = '" & Mh_Code.Trim.Replace("'", "''") & "' "
            ' Closes the UNION ALL subquery and then the abnormal view.
            sb = sb & " )) "

            ' Same execute-and-load path as the detail method; the reader's two columns become the
            ' table's columns.
            selectCMD.CommandText = sb
            Using sdr As OleDb.OleDbDataReader = selectCMD.ExecuteReader()
                dt.Load(sdr)
            End Using
            conn.Close()
            Return dt

        Catch ex As System.Exception
            appSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , " & "Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' As above, callers see Nothing on any failure and must handle it before reading row
            ' 0.
            Return Nothing
        Finally
            selectCMD.Dispose()
            conn.Dispose()
        End Try
    End Function
#End Region

End Class
