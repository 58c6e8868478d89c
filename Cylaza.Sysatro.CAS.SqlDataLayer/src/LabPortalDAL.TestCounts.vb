' Builds and runs Oracle SQL over an OLE DB connection to return lab test and radiology scan rows
' for one referring hospital within a bill-date range, as DataTables for the portal. Each function
' opens its own connection from AppSettings, concatenates a query string, loads the reader into a
' new DataTable, and disposes command and connection in Finally. GetTestcounts unions test rows
' with scan rows and adds optional text filters. The cancelled, pending and completed variants
' return a shorter numbered list. None of the functions share state. On any exception the error is
' logged through AppSettings and the function returns Nothing instead of a table.
Imports System.Data.OleDb
Imports Cylaza.Sysatro.Cas.Common.Data
Imports Cylaza.Sysatro.Cas.Common.RequestResponse

Partial Public Class LabPortalDAL
#Region "Sample Reception"


    ''' <summary>
    ''' Returns one row per test or scan line billed to refHospital, with Result Entry, Result
    ''' Check, Result Print and Doc Attached mapped to text. Fromdate and Todate default to
    ''' Date.MinValue when omitted, so an omitted Todate gives an upper bound that no bill date
    ''' passes and the table comes back empty. A type of "liPending" or "liCompl" filters on the
    ''' checked flag; any other value, including "", applies no status filter.
    ''' </summary>
    Public Function GetTestcounts(ByVal refHospital As String, Optional ByVal Fromdate As Date = Nothing, Optional ByVal Todate As Date = Nothing, Optional ByVal type As String = "", Optional PatientId As String = "", Optional PatientName As String = "", Optional SampleId As String = "", Optional MobileNo As String = "", Optional RefClinicId As String = "") As DataTable
        Dim strSql As String = ""
        Dim dtResults As New DataTable

        Dim appSettings As New AppSettings
        Dim oOleDbConnection As New OleDb.OleDbConnection
        Dim oOleDbCommand As New OleDb.OleDbCommand

        Dim dbFunctions As New ClassDbFunctions

        Try
            ' The connection must be open before ExecuteReader; the same connection is closed in
            ' the try and disposed again in Finally, so a failure before Close still releases it.
            oOleDbConnection.ConnectionString = appSettings.GetConnectionString
            oOleDbConnection.Open()
            oOleDbCommand.Connection = oOleDbConnection

            ' The opening parenthesis wraps both UNION ALL branches so that the ORDER BY appended
            ' at the end sorts the combined result, not only the scan branch.
            strSql += " ( SELECT TESTRESULT.PT_NO ""Patient#"", "
            ' The scalar subquery builds the display name: the salutation alias has its dots
            ' removed and ". " appended, and initcap fixes the case, so alias 'MR.' with name 'ABC
            ' DEF' becomes 'Mr. Abc Def'. The subquery must yield at most one row per patient, or
            ' Oracle raises an error; it gives null when no patient or salutation matches.
            strSql += "  (SELECT initcap(REPLACE(salutation.sac_alias,'.','') || '. '  || PATIENT.PTC_PTNAME) "
            strSql += " FROM PATIENT,salutation "
            strSql += "  WHERE PATIENT.PT_NO(+)=TESTRESULT.PT_NO AND PATIENT.sa_code = salutation.sa_code  "
            strSql += "  ) ""PatientName"", "
            strSql += "  PRODESCRIPTION.PDC_DESC ""Procedure Name"", "
            strSql += "  BILLMAST.BMD_DATE ""Bill Date"", "
            strSql += "  BILLMAST.BM_NO ""Bill#"", "
            strSql += "  BILLMAST.BMC_DOCODE ""Doctor ref"", "
            ' NVL turns a null flag into 'N', so a missing value shows as 'NO'. Values other than
            ' 'N' and 'Y' also fall to 'NO'.
            strSql += "  CASE "
            strSql += "    WHEN NVL(TESTRESULT.TSC_ENTERED,'N')='N' "
            strSql += "    THEN 'NO' "
            strSql += "    WHEN NVL(TESTRESULT.TSC_ENTERED,'N')='Y' "
            strSql += "    THEN 'YES' "
            strSql += "    ELSE 'NO' "
            strSql += "  END ""Result Entry"", "
            strSql += "  CASE "
            strSql += "    WHEN NVL(TESTRESULT.TSC_CHECKED,'N')='N' "
            strSql += "    THEN 'NO' "
            strSql += "    WHEN NVL(TESTRESULT.TSC_CHECKED,'N')='Y' "
            strSql += "    THEN 'YES' "
            strSql += "    ELSE 'NO' "
            strSql += "  END ""Result Check"", "
            ' Only the print flag has a third state: 'B' is shown as 'BLOCKED', which a caller
            ' comparing against 'YES' or 'NO' will see as neither.
            strSql += "  CASE "
            strSql += "    WHEN NVL(TESTRESULT.TSC_PRINTED,'N')='N' "
            strSql += "    THEN 'NO' "
            strSql += "    WHEN NVL(TESTRESULT.TSC_PRINTED,'N')='Y' "
            strSql += "    THEN 'YES' "
            strSql += "    WHEN NVL(TESTRESULT.TSC_PRINTED,'N')='B' "
            strSql += "    THEN 'BLOCKED' "
            strSql += "    ELSE 'NO' "
            strSql += "  END ""Result Print"", "
            strSql += "  CASE "
            strSql += "    WHEN NVL(BILLDETL.BDC_DOCATTACHED,'N')='N' "
            strSql += "    THEN 'NO' "
            strSql += "    WHEN NVL(BILLDETL.BDC_DOCATTACHED,'N')='Y' "
            strSql += "    THEN 'YES' "
            strSql += "    ELSE 'NO' "
            strSql += "  END ""Doc Attached"", "
            ' Unquoted aliases and columns are folded to upper case by Oracle, so the DataTable
            ' columns here are BMC_SLNO, PTC_MOBILE, REFCLINICID and SAMPLENUMBER, while the
            ' quoted aliases above keep their exact spelling.
            strSql += "  BILLMAST.BMC_SLNO, PATIENT.PTC_MOBILE,patient.PTC_REFCLINICPTNO REFCLINICID, TESTRESULT.SMC_SLNO SampleNumber "
            strSql += "  FROM BILLMAST, "
            strSql += "  TESTRESULT, "
            strSql += "  BILLDETL, "
            strSql += "  PRODESCRIPTION,PATIENT ,LPSAMPLECOLLECTION"
            ' Single quotes in the hospital code are doubled so that a value with an apostrophe
            ' stays one SQL literal.
            strSql += "  WHERE BILLMAST.RH_CODE          = '" & refHospital.Replace("'", "''") & "'"
            ' InvariantCulture keeps "/" as the separator; with the current culture, the custom
            ' format would insert that culture's date separator, and the text would no longer
            ' match the 'dd/MM/yyyy' mask. TRUNC drops the time of day, so a bill late on the
            ' Todate day still falls inside the inclusive BETWEEN range.
            strSql += "  AND TRUNC (BILLMAST.BMD_DATE) between to_date('" & Fromdate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy') and to_date('" & Todate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy')"
            strSql += "  AND BILLMAST.BMC_SLNO        =TESTRESULT.BMC_SLNO "
            strSql += "  AND BILLMAST.BMC_SLNO        = BILLDETL.BMC_SLNO "
            ' The sample collection join ties each test result to its sample, so test results
            ' without a matching LPSAMPLECOLLECTION row do not appear in this branch.
            strSql += "   and  TESTRESULT.SMC_SLNO    = LPSAMPLECOLLECTION.SMC_SLNO  and LPSAMPLECOLLECTION.SMC_TSCPDCODE = TESTRESULT.TSC_PDCODESUB(+)  "
            ' All text filters match as substrings in upper case on both sides, so "12" matches
            ' "A120". The blank check trims the input, but the value used in LIKE is not trimmed,
            ' so surrounding spaces become part of the pattern.
            If PatientId.Trim.Length <> 0 Then
                strSql += " AND  UPPER(PATIENT.Pt_No) LIKE '%" & PatientId.ToUpper.Replace("'", "''") & "%'  "
            End If

            ' PATIENT is outer joined, but a filter on a PATIENT column rejects rows where that
            ' column is null, so any patient filter drops test rows whose patient record is
            ' absent.
            If PatientName.Trim.Length > 0 Then
                strSql += "  AND UPPER(patient.PTC_PTNAME) LIKE '%" & PatientName.ToUpper.Replace("'", "''") & "%'"
            End If

            If MobileNo.Trim.Length > 0 Then
                strSql += "  AND NVL(UPPER(patient.PTC_MOBILE),UPPER(patient.PTC_MOBILE)) LIKE '%" & MobileNo.ToUpper.Replace("'", "''") & "%'"
            End If

            If SampleId.Trim.Length > 0 Then
                strSql += "  AND UPPER(TESTRESULT.SMC_SLNO) LIKE '%" & SampleId.ToUpper.Replace("'", "''") & "%'"
            End If
            If RefClinicId.Trim.Length > 0 Then
                strSql += "  AND UPPER(patient.PTC_REFCLINICPTNO) LIKE '%" & RefClinicId.ToUpper.Replace("'", "''") & "%'"
            End If

            ' These joins are placed after the optional filters; the order of AND terms does not
            ' change the result, so new filters can be inserted on either side.
            strSql += "  AND TESTRESULT.TSC_PDCODESUB = PRODESCRIPTION. PD_CODE "
            strSql += "  AND testresult.pd_code       =billdetl.pd_code  And  PATIENT.PT_NO(+)= TESTRESULT.PT_NO "
            ' The checked flag is compared without NVL, so a row with a null TSC_CHECKED matches
            ' neither "liPending" nor "liCompl" and only appears when type is something else.
            If type = "liPending" Then
                strSql += "  AND testresult.TSC_CHECKED       ='N'"
            End If
            If type = "liCompl" Then
                strSql += "  AND testresult.TSC_CHECKED       ='Y'"
            End If

            ' UNION ALL keeps duplicates and requires both branches to list the same number of
            ' columns in the same order, so a column added to one SELECT must be added to the
            ' other.
            strSql += " UNION ALL "
            ' The scan branch mirrors the test branch, reading the entered, checked and printed
            ' flags from SCANRESULT instead of TESTRESULT.
            strSql += " SELECT SCANRESULT.PT_NO ""Patient#"", "
            strSql += "  (SELECT  initcap(REPLACE(salutation.sac_alias,'.','')  || '. ' || PATIENT.PTC_PTNAME) "
            strSql += "   FROM PATIENT,salutation  "
            strSql += "  WHERE PATIENT.PT_NO(+)=SCANRESULT.PT_NO AND PATIENT.sa_code = salutation.sa_code "
            strSql += "  ) ""PatientName"", "
            strSql += "  PRODESCRIPTION.PDC_DESC ""Procedure Name"", "
            strSql += "  BILLMAST.BMD_DATE ""Bill Date"", "
            strSql += "  BILLMAST.BM_NO ""Bill#"", "
            strSql += "  BILLMAST.BMC_DOCODE ""Doctor ref"", "
            strSql += "  CASE "
            strSql += "    WHEN NVL(SCANRESULT.SCAN_ENTERED,'N')='N' "
            strSql += "    THEN 'NO' "
            strSql += "    WHEN NVL(SCANRESULT.SCAN_ENTERED,'N')='Y' "
            strSql += "    THEN 'YES' "
            strSql += "    ELSE 'NO' "
            strSql += "  END ""Result Entry"", "
            strSql += "  CASE "
            strSql += "    WHEN NVL(SCANRESULT.SCAN_CHECKED,'N')='N' "
            strSql += "    THEN 'NO' "
            strSql += "    WHEN NVL(SCANRESULT.SCAN_CHECKED,'N')='Y' "
            strSql += "    THEN 'YES' "
            strSql += "    ELSE 'NO' "
            strSql += "  END ""Result Check"", "
            strSql += "  CASE "
            strSql += "    WHEN NVL(SCANRESULT.SCAN_PRINTED,'N')='N' "
            strSql += "    THEN 'NO' "
            strSql += "    WHEN NVL(SCANRESULT.SCAN_PRINTED,'N')='Y' "
            strSql += "    THEN 'YES' "
            strSql += "    WHEN NVL(SCANRESULT.SCAN_PRINTED,'N')='B' "
            strSql += "    THEN 'BLOCKED' "
            strSql += "    ELSE 'NO' "
            strSql += "  END ""Result Print"", "
            strSql += "  CASE "
            strSql += "    WHEN NVL(BILLDETL.BDC_DOCATTACHED,'N')='N' "
            strSql += "    THEN 'NO' "
            strSql += "    WHEN NVL(BILLDETL.BDC_DOCATTACHED,'N')='Y' "
            strSql += "    THEN 'YES' "
            strSql += "    ELSE 'NO' "
            strSql += "  END ""Doc Attached"", "
            ' Scans have no sample number, so an empty literal takes the SampleNumber slot to keep
            ' the column count equal to the test branch.
            strSql += "  BILLMAST.BMC_SLNO , PATIENT.PTC_MOBILE,patient.PTC_REFCLINICPTNO REFCLINICID , ''SampleNumber "
            strSql += "  FROM BILLMAST, "
            strSql += "  SCANRESULT, "
            strSql += "  BILLDETL, "
            ' PROGROUP and PROCATEGORY are joined only to restrict scans to procedures whose
            ' category type is 'R'.
            strSql += "  PRODESCRIPTION, PROGROUP, PROCATEGORY ,PATIENT"
            ' The same hospital and date conditions as the test branch are repeated, because each
            ' branch of a UNION ALL has its own WHERE clause.
            strSql += "  WHERE BILLMAST.RH_CODE          = '" & refHospital.Replace("'", "''") & "'"
            strSql += "  AND TRUNC (BILLMAST.BMD_DATE) between to_date('" & Fromdate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy') and to_date('" & Todate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy')"
            strSql += "  AND BILLMAST.BMC_SLNO        =SCANRESULT.BMC_SLNO "
            strSql += "  AND BILLMAST.BMC_SLNO        = BILLDETL.BMC_SLNO "
            strSql += "  AND SCANRESULT.PD_CODE = PRODESCRIPTION. PD_CODE "
            strSql += "  AND SCANRESULT.pd_code       =billdetl.pd_code"
            If PatientId.Trim.Length <> 0 Then
                strSql += " AND  UPPER(PATIENT.Pt_No) LIKE '%" & PatientId.ToUpper.Replace("'", "''") & "%'  "
            End If

            If PatientName.Trim.Length > 0 Then
                strSql += "  AND UPPER(patient.PTC_PTNAME) LIKE '%" & PatientName.ToUpper.Replace("'", "''") & "%'"
            End If
            If MobileNo.Trim.Length > 0 Then
                strSql += "  AND NVL(UPPER(patient.PTC_MOBILE),UPPER(patient.PTC_MOBILE)) LIKE '%" & MobileNo.ToUpper.Replace("'", "''") & "%'"
            End If

            ' Scans have no sample, so a sample filter leaves no scan rows.
            If SampleId.Trim.Length > 0 Then
                strSql += "  AND 1 = 0"
            End If

            If RefClinicId.Trim.Length > 0 Then
                strSql += "  AND UPPER(patient.PTC_REFCLINICPTNO) LIKE '%" & RefClinicId.ToUpper.Replace("'", "''") & "%'"
            End If


            ' Scan rows also require a null TSC_PDCODESUB, which keeps only scan lines with no
            ' sub-procedure code.
            strSql += "  AND PRODESCRIPTION.PG_CODE = PROGROUP.PG_CODE "
            strSql += "  AND PROGROUP.PC_CODE = PROCATEGORY.PC_CODE "
            strSql += "  AND PROCATEGORY.PCC_TYPE='R'  And  PATIENT.PT_NO(+)= SCANRESULT.PT_NO "
            strSql += "  AND SCANRESULT.TSC_PDCODESUB IS NULL"
            ' The status filter for scans uses SCANRESULT.TSC_CHECKED, not the SCAN_CHECKED column
            ' shown in the Result Check output.
            If type = "liPending" Then
                strSql += "  AND SCANRESULT.TSC_CHECKED       ='N'"
            End If
            If type = "liCompl" Then
                strSql += "  AND SCANRESULT.TSC_CHECKED       ='Y'"
            End If
            ' The closing parenthesis ends the union opened before the first SELECT; sorting by
            ' the quoted alias orders all rows by bill date, newest first.
            strSql += " AND SCANRESULT.TSC_PDCODESUB IS NULL ) order by   ""Bill Date""  desc "

            ' The command text is the whole concatenated string; nothing is bound as a parameter,
            ' so every value must already be quoted and escaped above.
            oOleDbCommand.CommandText = strSql
            Using dalOleDb As OleDbDataReader = oOleDbCommand.ExecuteReader
                dtResults.Load(dalOleDb)
            End Using
            ' Load consumes the reader inside Using, so the reader is closed before the connection
            ' is closed here.
            oOleDbConnection.Close()
            GetTestcounts = dtResults
        Catch ex As Exception
            ' Failures are written through AppSettings with the method name and the request URL,
            ' and the function then returns Nothing, so callers must test for Nothing rather than
            ' for an empty table.
            appSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            GetTestcounts = Nothing
        Finally
            ' Disposal runs on both the success and the failure path.
            oOleDbCommand.Dispose()
            oOleDbConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Lists bill lines of cancelled bills for refHospital within the date range, one row per
    ''' billdetl line, numbered from 1 by bill date, newest first. The type argument is not read.
    ''' </summary>
    Public Function GetCancelTestcounts(ByVal refHospital As String, Optional ByVal Fromdate As Date = Nothing, Optional ByVal Todate As Date = Nothing, Optional ByVal type As String = "") As DataTable
        Dim strSql As String = ""
        Dim dtResults As New DataTable
        Dim appSettings As New AppSettings
        Dim oOleDbConnection As New OleDb.OleDbConnection
        Dim oOleDbCommand As New OleDb.OleDbCommand
        Dim dbFunctions As New ClassDbFunctions

        Try
            oOleDbConnection.ConnectionString = appSettings.GetConnectionString
            oOleDbConnection.Open()
            oOleDbCommand.Connection = oOleDbConnection

            ' ROW_NUMBER uses the same descending date order as the final ORDER BY, so Sl runs 1,
            ' 2, 3 down the returned table. Bill# and Sl are unquoted and come back as BILL# and
            ' SL.
            strSql += " SELECT  ROW_NUMBER() OVER(ORDER BY billmast.BMD_DATE DESC) Sl ,billmast.BM_NO Bill#, "
            strSql += "  PRODESCRIPTION.PDC_DESC ""Procedure Name"", "
            ' The name comes from the bill's own PTC_NAME, not from PATIENT, and the salutation
            ' join is an inner join, so a bill whose sa_code has no salutation row is left out.
            strSql += "  initcap(REPLACE(salutation.sac_alias,'.','') || '. ' || billmast.PTC_NAME) PatientName, "
            strSql += "  billmast.PT_NO ""Patient#"" , "
            ' Bill Date is returned as DD/MM/YYYY text, not as a date, so sorting that column in
            ' the DataTable is a string sort.
            strSql += "  to_char(billmast.BMD_DATE,'DD/MM/YYYY') ""Bill Date"""
            strSql += " FROM billmast, salutation,"
            strSql += "  billdetl, "
            strSql += "  PRODESCRIPTION "
            strSql += " WHERE billmast.BMC_SLNO           =billdetl.BMC_SLNO  AND billmast.sa_code = salutation.sa_code"
            strSql += " AND PRODESCRIPTION.PD_CODE        =billdetl.PD_CODE "
            ' NVL treats a null cancel flag as 'N', so only bills marked 'C' or 'Y' are returned.
            strSql += " AND NVL(billmast.BMC_CANCEL,'N') IN ('C','Y') "
            strSql += " AND billmast.RH_CODE              ='" & refHospital.Replace("'", "''") & "' "
            ' The bounds are formatted by dbFunctions.GetDateString with the same mask that
            ' to_date parses; the two conditions together give an inclusive range on the date
            ' part.
            strSql += " AND TRUNC (BILLMAST.BMD_DATE) >= to_date('" & dbFunctions.GetDateString(Fromdate, "dd/MM/yyyy") & "','dd/MM/yyyy')"
            strSql += " AND TRUNC (BILLMAST.BMD_DATE) <= to_date('" & dbFunctions.GetDateString(Todate, "dd/MM/yyyy") & "','dd/MM/yyyy') "
            strSql += " ORDER BY billmast.BMD_DATE DESC"

            oOleDbCommand.CommandText = strSql
            Using dalOleDb As OleDbDataReader = oOleDbCommand.ExecuteReader
                dtResults.Load(dalOleDb)
            End Using
            oOleDbConnection.Close()
            GetCancelTestcounts = dtResults
        Catch ex As Exception
            appSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            GetCancelTestcounts = Nothing
        Finally
            oOleDbCommand.Dispose()
            oOleDbConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Lists test and scan lines for refHospital within the date range that are not yet printed,
    ''' grouped so that each bill, procedure, patient and date appears once per branch. The type
    ''' argument is not read.
    ''' </summary>
    Public Function GetPendingTestcounts(ByVal refHospital As String, Optional ByVal Fromdate As Date = Nothing, Optional ByVal Todate As Date = Nothing, Optional ByVal type As String = "") As DataTable
        Dim strSql As String = ""
        Dim dtResults As New DataTable
        Dim appSettings As New AppSettings
        Dim oOleDbConnection As New OleDb.OleDbConnection
        Dim oOleDbCommand As New OleDb.OleDbCommand
        Dim dbFunctions As New ClassDbFunctions

        Try
            oOleDbConnection.ConnectionString = appSettings.GetConnectionString
            oOleDbConnection.Open()
            oOleDbCommand.Connection = oOleDbConnection

            ' Each branch computes its own ROW_NUMBER, so Sl restarts at 1 in the scan branch.
            strSql += " ( SELECT  ROW_NUMBER() OVER(ORDER BY billmast.BMD_DATE DESC) Sl ,billmast.BM_NO Bill#, "
            strSql += "  PRODESCRIPTION.PDC_DESC ""Procedure Name"", "
            strSql += " initcap(REPLACE(salutation.sac_alias,'.','')  || '. ' || billmast.PTC_NAME) PatientName , "
            strSql += "  billmast.PT_NO ""Patient#"" , "
            strSql += "  to_char(billmast.BMD_DATE,'DD/MM/YYYY') ""Bill Date"""

            strSql += " FROM billmast,salutation, "
            strSql += "  billdetl, "
            strSql += "  PRODESCRIPTION, "
            strSql += "  TESTRESULT ,LPSAMPLECOLLECTION "
            strSql += " WHERE billmast.BMC_SLNO = billdetl.BMC_SLNO AND billmast.sa_code = salutation.sa_code "

            ' Test results are reached through the sample collection table, and
            ' LPSAMPLECOLLECTION.PD_CODE links them back to the billed procedure.
            strSql += " and  TESTRESULT.SMC_SLNO    = LPSAMPLECOLLECTION.SMC_SLNO  and LPSAMPLECOLLECTION.SMC_TSCPDCODE = TESTRESULT.TSC_PDCODESUB(+)  "
            strSql += " and LPSAMPLECOLLECTION.PD_CODE = billdetl.PD_CODE  AND TESTRESULT.PD_CODE  = PRODESCRIPTION. PD_CODE "
            ' Matching on BMC_CNT as well as BMC_SLNO pairs each result with its own bill line, so
            ' a result is not repeated across other lines of the same bill.
            strSql += " AND testresult.BMC_SLNO = BILLDETL.BMC_SLNO and BILLDETL.BMC_CNT = testresult.BMC_CNT  "

            strSql += " AND billmast.RH_CODE              ='" & refHospital.Replace("'", "''") & "' "
            ' A test counts as pending when its print flag is 'N' or null; 'B' and 'Y' are
            ' excluded, and the entered flag is not checked for tests.
            strSql += "AND NVL(TESTRESULT.TSC_PRINTED,'N') = 'N'  "
            strSql += " AND TRUNC (BILLMAST.BMD_DATE) >= to_date('" & dbFunctions.GetDateString(Fromdate, "dd/MM/yyyy") & "','dd/MM/yyyy')"
            strSql += " AND TRUNC (BILLMAST.BMD_DATE) <= to_date('" & dbFunctions.GetDateString(Todate, "dd/MM/yyyy") & "','dd/MM/yyyy') "
            ' The GROUP BY lists every selected column except the row number, so it removes
            ' duplicate rows left by the joins; ROW_NUMBER is applied after grouping.
            strSql += " group by billmast.BM_NO,PRODESCRIPTION.PDC_DESC,salutation.sac_alias,billmast.PTC_NAME,billmast.PT_NO,billmast.BMD_DATE  "
            ' Both branches return the same six columns in the same order, as UNION ALL requires.
            strSql += "   UNION ALL "
            strSql += " SELECT  ROW_NUMBER() OVER(ORDER BY billmast.BMD_DATE DESC) Sl ,billmast.BM_NO Bill#, "
            strSql += "  PRODESCRIPTION.PDC_DESC ""Procedure Name"", "
            strSql += "    initcap(REPLACE(salutation.sac_alias,'.','')  || '. ' || billmast.PTC_NAME) PatientName , "
            strSql += "  billmast.PT_NO ""Patient#"" , "
            strSql += "  to_char(billmast.BMD_DATE,'DD/MM/YYYY') ""Bill Date"""
            strSql += " FROM billmast,salutation,"
            strSql += "  billdetl, "
            strSql += "  PRODESCRIPTION, "
            strSql += "  PROGROUP, PROCATEGORY, "
            strSql += "  SCANRESULT "
            strSql += " WHERE billmast.BMC_SLNO           =billdetl.BMC_SLNO  AND billmast.sa_code = salutation.sa_code "
            strSql += "AND SCANRESULT.BMC_SLNO       =BILLDETL.BMC_SLNO "
            strSql += "AND SCANRESULT.PD_CODE        = PRODESCRIPTION.PD_CODE  "
            strSql += "AND PRODESCRIPTION.PG_CODE    = PROGROUP.PG_CODE "
            strSql += "AND PROGROUP.PC_CODE          = PROCATEGORY.PC_CODE "
            strSql += "AND PROCATEGORY.PCC_TYPE      ='R' "
            strSql += "AND SCANRESULT.TSC_PDCODESUB IS NULL "
            strSql += " AND billmast.RH_CODE              ='" & refHospital.Replace("'", "''") & "' "
            ' A scan is pending only when it has been entered but not printed, which is stricter
            ' than the test branch.
            strSql += "AND NVL(SCANRESULT.SCAN_ENTERED,'N')='Y' "
            strSql += "AND NVL(SCANRESULT.SCAN_PRINTED,'N')    ='N' "
            strSql += " AND TRUNC (BILLMAST.BMD_DATE) >= to_date('" & dbFunctions.GetDateString(Fromdate, "dd/MM/yyyy") & "','dd/MM/yyyy')"
            strSql += " AND TRUNC (BILLMAST.BMD_DATE) <= to_date('" & dbFunctions.GetDateString(Todate, "dd/MM/yyyy") & "','dd/MM/yyyy') "
            ' Sorting by Sl interleaves the two branches: with three test rows and two scan rows,
            ' Sl comes out 1, 1, 2, 2, 3, and rows with equal Sl have no fixed order between them.
            strSql += " group by billmast.BM_NO,PRODESCRIPTION.PDC_DESC,salutation.sac_alias,billmast.PTC_NAME,billmast.PT_NO,billmast.BMD_DATE )  ORDER BY Sl  "


            oOleDbCommand.CommandText = strSql
            Using dalOleDb As OleDbDataReader = oOleDbCommand.ExecuteReader
                dtResults.Load(dalOleDb)
            End Using
            oOleDbConnection.Close()
            GetPendingTestcounts = dtResults
        Catch ex As Exception
            appSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            GetPendingTestcounts = Nothing
        Finally
            oOleDbCommand.Dispose()
            oOleDbConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the same shape as GetPendingTestcounts but for lines already printed: tests with
    ''' print flag 'Y', and scans that are both entered and printed. Rows are grouped per branch,
    ''' and Sl restarts at 1 in each branch. The type argument is not read.
    ''' </summary>
    Public Function GetCompleatedTestcounts(ByVal refHospital As String, Optional ByVal Fromdate As Date = Nothing, Optional ByVal Todate As Date = Nothing, Optional ByVal type As String = "") As DataTable
        Dim strSql As String = ""
        Dim dtResults As New DataTable

        Dim appSettings As New AppSettings
        Dim oOleDbConnection As New OleDb.OleDbConnection
        Dim oOleDbCommand As New OleDb.OleDbCommand

        Dim dbFunctions As New ClassDbFunctions

        Try
            oOleDbConnection.ConnectionString = appSettings.GetConnectionString
            oOleDbConnection.Open()
            oOleDbCommand.Connection = oOleDbConnection

            strSql += " ( SELECT  ROW_NUMBER() OVER(ORDER BY billmast.BMD_DATE DESC) Sl ,billmast.BM_NO Bill#, "
            strSql += "  PRODESCRIPTION.PDC_DESC ""Procedure Name"", "
            strSql += "  initcap(REPLACE(salutation.sac_alias,'.','')  || '. '  || billmast.PTC_NAME) PatientName, "
            strSql += "  billmast.PT_NO ""Patient#"" , "
            strSql += "  to_char(billmast.BMD_DATE,'DD/MM/YYYY') ""Bill Date"""
            strSql += " FROM billmast,salutation, "
            strSql += " billdetl, "
            strSql += " PRODESCRIPTION, "
            strSql += " TESTRESULT,LPSAMPLECOLLECTION  "
            strSql += " WHERE billmast.BMC_SLNO  = billdetl.BMC_SLNO AND billmast.sa_code = salutation.sa_code "

            strSql += " and  TESTRESULT.SMC_SLNO    = LPSAMPLECOLLECTION.SMC_SLNO  and LPSAMPLECOLLECTION.SMC_TSCPDCODE = TESTRESULT.TSC_PDCODESUB(+)   "
            strSql += " and LPSAMPLECOLLECTION.PD_CODE = billdetl.PD_CODE  AND TESTRESULT.PD_CODE  = PRODESCRIPTION.PD_CODE "
            strSql += " AND testresult.BMC_SLNO = BILLDETL.BMC_SLNO   and BILLDETL.BMC_CNT = testresult.BMC_CNT    "

            strSql += " AND billmast.RH_CODE = '" & refHospital.Replace("'", "''") & "' "
            ' Only 'Y' counts as complete, so blocked ('B') results appear in neither the pending
            ' nor the completed list.
            strSql += " AND NVL(TESTRESULT.TSC_PRINTED,'N')    ='Y' "
            strSql += " AND TRUNC (BILLMAST.BMD_DATE) >= to_date('" & dbFunctions.GetDateString(Fromdate, "dd/MM/yyyy") & "','dd/MM/yyyy')"
            strSql += " AND TRUNC (BILLMAST.BMD_DATE) <= to_date('" & dbFunctions.GetDateString(Todate, "dd/MM/yyyy") & "','dd/MM/yyyy') "
            strSql += " group by billmast.BM_NO,PRODESCRIPTION.PDC_DESC,salutation.sac_alias,billmast.PTC_NAME,billmast.PT_NO,billmast.BMD_DATE  "
            strSql += "   UNION ALL "
            strSql += " SELECT  ROW_NUMBER() OVER(ORDER BY billmast.BMD_DATE DESC) Sl ,billmast.BM_NO Bill#, "
            strSql += "  PRODESCRIPTION.PDC_DESC ""Procedure Name"", "
            strSql += "  initcap(REPLACE(salutation.sac_alias,'.','')  || '. '  || billmast.PTC_NAME) PatientName, "
            strSql += "  billmast.PT_NO ""Patient#"" , "
            strSql += "  to_char(billmast.BMD_DATE,'DD/MM/YYYY') ""Bill Date"""
            strSql += " FROM billmast,salutation, "
            strSql += "  billdetl, "
            strSql += "  PRODESCRIPTION, PROGROUP, PROCATEGORY, "
            strSql += "  SCANRESULT "
            strSql += "  WHERE billmast.BMC_SLNO           =billdetl.BMC_SLNO AND billmast.sa_code    = salutation.sa_code "
            ' This branch also ties PRODESCRIPTION to the bill line's PD_CODE, in addition to the
            ' scan's PD_CODE.
            strSql += " AND PRODESCRIPTION.PD_CODE        =billdetl.PD_CODE "
            strSql += " AND SCANRESULT.BMC_SLNO       =BILLDETL.BMC_SLNO "
            strSql += " AND SCANRESULT.PD_CODE        = PRODESCRIPTION.PD_CODE  "
            strSql += " AND PRODESCRIPTION.PG_CODE    = PROGROUP.PG_CODE "
            strSql += " AND PROGROUP.PC_CODE          = PROCATEGORY.PC_CODE "
            strSql += " AND PROCATEGORY.PCC_TYPE      ='R' "
            strSql += " AND SCANRESULT.TSC_PDCODESUB IS NULL "
            strSql += " AND billmast.RH_CODE              ='" & refHospital.Replace("'", "''") & "' "
            strSql += " AND NVL(SCANRESULT.SCAN_ENTERED,'N')='Y' "
            strSql += " AND NVL(SCANRESULT.SCAN_PRINTED,'N')    ='Y' "
            strSql += " AND TRUNC (BILLMAST.BMD_DATE) >= to_date('" & dbFunctions.GetDateString(Fromdate, "dd/MM/yyyy") & "','dd/MM/yyyy')"
            strSql += " AND TRUNC (BILLMAST.BMD_DATE) <= to_date('" & dbFunctions.GetDateString(Todate, "dd/MM/yyyy") & "','dd/MM/yyyy') "
            ' As in the pending query, the outer ORDER BY Sl mixes test and scan rows by their
            ' per-branch position, not by date across the whole list.
            strSql += " group by billmast.BM_NO,PRODESCRIPTION.PDC_DESC,salutation.sac_alias,billmast.PTC_NAME,billmast.PT_NO,billmast.BMD_DATE )  ORDER BY Sl "

            oOleDbCommand.CommandText = strSql
            Using dalOleDb As OleDbDataReader = oOleDbCommand.ExecuteReader
                dtResults.Load(dalOleDb)
            End Using
            oOleDbConnection.Close()
            GetCompleatedTestcounts = dtResults

        Catch ex As Exception
            appSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Returning Nothing after logging lets the caller tell a failed query from a range
            ' that simply has no printed results.
            GetCompleatedTestcounts = Nothing
        Finally
            oOleDbCommand.Dispose()
            oOleDbConnection.Dispose()
        End Try
    End Function


#End Region

End Class
