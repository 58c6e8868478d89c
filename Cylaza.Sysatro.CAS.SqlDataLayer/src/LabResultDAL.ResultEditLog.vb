' Reads lab test result edit history and related lookups from an Oracle database through OLE DB
' and returns each result set as a DataTable. Every public method follows the same steps: it takes
' the connection string from AppSettings, opens its own connection, builds SQL text, loads the
' reader into a new DataTable, and disposes the command and connection in Finally. On any
' exception a method logs through AppSettings.SaveTextToFile, using the current request's RawUrl,
' and returns Nothing rather than throwing. The two test result log queries also read "HoCode"
' from the web session, so they need a live HttpContext. The two microbiology queries bind values
' as positional "?" parameters, and the shared helper AddQuoteCommaInListParameters expands a
' "','"-joined string into one marker per item.
Imports FentaVo.Labsystem.BE.ClsCommon
Imports Cylaza.Sysatro.CAS.Core
Imports System.Data.OleDb
Imports System.Web

Partial Public Class LabResultDAL
    ''' <summary>
    ''' Gets the test result log count wise from database.
    ''' </summary>
    ''' <param name="frmDate">The FRM date.</param>
    ''' <param name="toDate">The to date.</param>
    ''' <param name="BillNum">The bill number.</param>
    ''' <param name="PatientNum">The patient number.</param>
    ''' <param name="UserName">Name of the user.</param>
    ''' <param name="serviceno">The serviceno.</param>
    ''' <returns>DataTable.</returns>
    Public Function GetTestResultLogCountWise(Optional ByVal frmDate As Date = #12:00:00 AM#, Optional ByVal toDate As Date = #12:00:00 AM#, Optional ByVal BillNum As String = "", Optional ByVal PatientNum As String = "", Optional ByVal UserName As String = "", Optional ByVal serviceno As String = "") As DataTable
        ' Returns one row per group of BMC_SLNO, BMC_CNT, PD_CODE, TSC_PDCODESUB, PDC_TESTREPTYPE,
        ' BM_NO and editing user code, with a count of the log rows in each group. The bill number
        ' filter goes in WHERE. The patient and service number filters go in HAVING because they
        ' compare against an aggregated value. Callers must check for Nothing, which signals a
        ' failure, as distinct from an empty table.
        Dim ofncommom As New AppSettings
        Dim cmd As New OleDbCommand
        Dim con As New OleDbConnection
        Dim rstTemp As DataTable
        Dim strsql As String = ""
        rstTemp = New DataTable
        Try
            con.ConnectionString = ofncommom.GetConnectionString
            con.Open()
            cmd.Connection = con

            strsql &= "SELECT A. BMC_SLNO , "
            strsql &= "  A.BMC_CNT, "
            strsql &= "  A.PD_CODE, "
            'Changes for 912
            strsql &= "  A.TSC_PDCODESUB, "
            ' PT_NO and PTC_NAME are not in GROUP BY, so they are wrapped in MAX. NVL takes the
            ' log row's patient number and falls back to the test result's.
            strsql &= "  MAX(NVL(A. PT_NO,B.PT_NO)) PT_NO, "
            strsql &= "  B.PDC_TESTREPTYPE, "
            ' This scalar subquery must match at most one prodescription row per code, or Oracle
            ' raises an error and the method returns Nothing.
            strsql &= "  C.BM_NO, (select PRODESCRIPTION.PDC_DESC from prodescription where pd_code=A.TSC_PDCODESUB) Test, "
            ' Oracle treats NULL as empty in ||, so a bill with no matching salutation yields " .
            ' " followed by the name instead of NULL.
            strsql &= "  MAX((select sac_alias from salutation where salutation.sa_code  = C.sa_code) || ' . ' || C.PTC_NAME ) PTC_NAME, "

            ' nos counts the log rows in each group. For example, three log rows with the same
            ' serial, count, subtest and editing user give one output row with nos = 3.
            strsql &= "  COUNT(*) nos, A.TSC_EDUSCODE, (select USERS.USC_NAME from users where USERS.US_CODE= A.TSC_EDUSCODE) USC_NAME "
            strsql &= "FROM TESTRESULT_LOG A, "
            strsql &= "  testresult B, "
            strsql &= "  BILLMAST C "
            ' These are inner joins: each log row must match a testresult row on all three keys,
            ' and that row must have a BILLMAST row. Log rows without these matches are dropped.
            strsql &= "WHERE A.bmc_slno           =B.bmc_slno "
            strsql &= "AND A.BMC_CNT              =B.BMC_CNT "
            strsql &= "AND A.TSC_PDCODESUB        =B.TSC_PDCODESUB "
            strsql &= "AND B.BMC_SLNO             = C.BMC_SLNO "
            ' The session value is trimmed but not quote-doubled, unlike the user-supplied filters
            ' below.
            strsql &= "AND C.MH_CODE              = '" & Trim(HttpContext.Current.Session("HoCode")) & "' "
            ' The bill number filter applies only when the value is non-blank after trimming.
            ' Single quotes are doubled, as SQL string literals require.
            If Len(Trim(BillNum)) > 0 Then
                strsql = strsql & "AND C.BM_NO = '" & Replace(Trim(BillNum), "'", "''") & "' "
            End If

            ' Each optional date defaults to #12:00:00 AM#, which equals Nothing for Date, so the
            ' range applies only when the caller passes both dates. Formatting with
            ' InvariantCulture keeps the dd/MM/yyyy pattern that the TO_DATE mask expects on any
            ' server culture. Passing the same day as both dates selects 00:00:00 through 23:59:59
            ' of that day.
            If frmDate <> Nothing And toDate <> Nothing Then
                strsql = strsql & "AND to_date(A.TSD_EDDATE) >= TO_DATE ('" & frmDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00',  'dd/MM/yyyy hh24:mi:ss') "
                strsql = strsql & "AND to_date(A.TSD_EDDATE) <= TO_DATE ('" & toDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59',  'dd/MM/yyyy hh24:mi:ss') "
            End If
            ' This list must match every non-aggregated SELECT column. A new plain column in the
            ' SELECT list needs an entry here or a MAX wrapper. The Test and USC_NAME subqueries
            ' are allowed because they depend only on grouped columns.
            strsql &= "GROUP BY A. BMC_SLNO , "
            strsql &= "  A.BMC_CNT, "
            strsql &= "  A.PD_CODE, "
            strsql &= "  A.TSC_PDCODESUB, "
            strsql &= "  B.PDC_TESTREPTYPE, "
            strsql &= "  C.BM_NO, A.TSC_EDUSCODE "
            ' The always-true condition lets each optional filter below start with "and" whether
            ' or not the other filters are present.
            strsql &= "having 1=1 "
            ' The patient number is compared against the aggregated MAX(NVL(...)) value, which is
            ' why this filter sits in HAVING and not WHERE.
            If Len(Trim(PatientNum)) > 0 Then
                strsql = strsql & "and MAX(NVL(A. PT_NO,B.PT_NO)) = '" & Replace(Trim(PatientNum), "'", "''") & "' "
            End If
            If Len(Trim(serviceno)) > 0 Then
                ' This is a case-insensitive substring match: the stored service number is
                ' upper-cased and the input is upper-cased and wrapped in %. For example, "ab1"
                ' becomes '%AB1%'. The PATIENT subquery must return at most one row.
                strsql = strsql & "and (SELECT upper(PATIENT.PTC_SERVNO) FROM PATIENT WHERE PATIENT.PT_NO    =MAX(NVL(A. PT_NO,B.PT_NO)) ) like '%" & Replace(Trim(serviceno.ToUpper), "'", "''") & "%' "
            End If
            ' Groups are ordered by their latest edit time, oldest group first.
            strsql &= "ORDER BY MAX(A.TSD_EDDATE)"

            cmd.CommandText = strsql
            ' DataTable.Load reads the whole result. Using closes the reader before the connection
            ' is closed.
            Using DR As OleDb.OleDbDataReader = cmd.ExecuteReader()
                rstTemp.Load(DR)
            End Using
            con.Close()
            Return rstTemp

        Catch ex As Exception
            ofncommom.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            ' Nothing, not an empty table, is how failure reaches the caller.
            Return Nothing
        Finally
            ' Finally runs on both paths. con.Close above runs only on success; Dispose closes the
            ' connection when an exception skipped it.
            cmd.Dispose()
            con.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Gets the edit users.
    ''' </summary>
    ''' <param name="sWord">The s word.</param>
    ''' <returns>DataTable.</returns>
    Public Function GetEditUsers(Optional ByVal sWord As String = "") As DataTable
        ' Lists active users (usc_status = 'Y'), optionally narrowed by a name fragment, with
        ' DISTINCT rows sorted by USC_NAME.
        Dim ofncommom As New AppSettings
        Dim con As New OleDbConnection
        Dim cmd As New OleDbCommand
        Dim rstTemp As New DataTable
        Dim strSql As String = ""
        Dim wrdStr As String = ""
        Try

            con.ConnectionString = ofncommom.GetConnectionString
            con.Open()
            cmd.Connection = con

            strSql = "  SELECT DISTINCT USERS.US_CODE,USERS.USC_NAME, USERS.USC_ALIAS FROM USERS WHERE usc_status = 'Y' "
            ' The search word is trimmed and upper-cased while usc_name is compared as stored. For
            ' example, "ann" becomes like '%ANN%'.
            If Len(Trim(sWord)) > 0 Then
                strSql = strSql & " and usc_name like '%" & Replace(UCase(Trim(sWord)), "'", "''") & "%' "
            End If

            strSql = strSql & "  ORDER BY USC_NAME ASC "

            cmd.CommandText = strSql
            Using DR As OleDb.OleDbDataReader = cmd.ExecuteReader()
                rstTemp.Load(DR)
            End Using
            con.Close()

            Return rstTemp
        Catch ex As Exception
            ofncommom.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            con.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Gets the test result log intermediate detl.
    ''' </summary>
    ''' <param name="frmDate">The FRM date.</param>
    ''' <param name="toDate">The to date.</param>
    ''' <param name="BmscSlno">The BMSC slno.</param>
    ''' <param name="pdcodesub">The pdcodesub.</param>
    ''' <returns>DataTable.</returns>
    Public Function GetTestResultLogIntermediateDetl(Optional ByVal frmDate As Date = #12:00:00 AM#, Optional ByVal toDate As Date = #12:00:00 AM#, Optional ByVal BmscSlno As String = "", Optional ByVal pdcodesub As String = "") As DataTable
        ' Returns the history of one bill serial and one subtest. Log rows come first, tagged
        ' srt_order 0, followed by the current testresult row or rows, tagged 1. Both branches sit
        ' in one inline view joined by UNION ALL, so callers get edits and the present value in a
        ' single table.
        Dim ofncommom As New AppSettings
        Dim cmd As New OleDbCommand
        Dim con As New OleDbConnection
        Dim rstTemp As DataTable
        Dim strsql As String = ""
        rstTemp = New DataTable

        Try
            con.ConnectionString = ofncommom.GetConnectionString
            con.Open()
            cmd.Connection = con

            ' The outer SELECT names must match the column aliases of the inline view. Both UNION
            ' ALL branches must supply the same number of columns, in this order, with compatible
            ' types.
            strsql &= "SELECT BMC_SLNO, "
            strsql &= "  BMC_CNT, "
            strsql &= "  PD_CODE, "
            strsql &= "  TSC_PDCODESUB, "
            strsql &= "  Test, "
            strsql &= "  PT_NO, "
            strsql &= "  TSC_RESULT, "
            strsql &= "  TSN_RESULT, "
            strsql &= "  TSD_EDDATE, "
            strsql &= "  TSC_EDUSCODE, "
            strsql &= "  USC_NAME, "
            strsql &= "  TSC_ACTION, "
            strsql &= "  ActionDetl, "
            strsql &= "  TSC_REASON, "
            strsql &= "  TSC_MODIFIEDFROM, "
            strsql &= "  PDC_TESTREPTYPE, "
            strsql &= "  BM_NO, "
            strsql &= "  PTC_NAME, "
            strsql &= "  TSC_NORMAL, "
            strsql &= "  TSN_NORM, "
            strsql &= "  srt_order "
            strsql &= "FROM "
            strsql &= "  (SELECT A. BMC_SLNO , "
            strsql &= "    A.BMC_CNT, "
            strsql &= "    A. PD_CODE, "
            strsql &= "    A.TSC_PDCODESUB, "
            strsql &= "    (SELECT PRODESCRIPTION.PDC_DESC "
            strsql &= "    FROM prodescription "
            strsql &= "    WHERE pd_code=A.TSC_PDCODESUB "
            strsql &= "    ) Test, "
            strsql &= "    NVL(A. PT_NO,B.PT_NO) PT_NO, "
            strsql &= "    A.TSC_RESULT, "
            strsql &= "    A.TSN_RESULT, "
            strsql &= "    TSD_EDDATE, "
            strsql &= "    A.TSC_EDUSCODE, "
            strsql &= "    (SELECT USERS.USC_NAME FROM users WHERE USERS.US_CODE= A.TSC_EDUSCODE "
            strsql &= "    ) USC_NAME, "
            strsql &= "    TSC_ACTION , "
            ' DECODE turns 'E' into 'Edited' and 'C' into 'Cancelled'. Any other action code gives
            ' NULL.
            strsql &= "    DECODE(TSC_ACTION,'E','Edited','C','Cancelled') ActionDetl, "
            strsql &= "    TSC_REASON, "
            strsql &= "    TSC_MODIFIEDFROM, "
            strsql &= "    B.PDC_TESTREPTYPE, "
            strsql &= "    C.BM_NO, "
            strsql &= "      (select sac_alias from salutation where salutation.sa_code  =c.sa_code) || ' . ' || C.PTC_NAME   PTC_NAME, "
            strsql &= "    A.TSC_NORMAL, "
            ' The normal range is built as "from-to" text. CAST to CHAR(15) pads with blanks, and
            ' TRIM removes them, so bounds 4.5 and 11 give '4.5-11'.
            strsql &= "    TRIM(CAST(A.TSN_FROM_NORM AS CHAR(15))) "
            strsql &= "    || '-' "
            strsql &= "    || TRIM(CAST(A.TSN_TO_NORM AS CHAR(15))) TSN_NORM, "
            ' A constant of 0 marks log rows so that the final ORDER BY places them before the
            ' current row.
            strsql &= "    0 srt_order "
            strsql &= "  FROM TESTRESULT_LOG A, "
            strsql &= "    testresult B, "
            strsql &= "    BILLMAST C "
            strsql &= "  WHERE A.bmc_slno   =B.bmc_slno "
            strsql &= "  AND A.BMC_CNT      =B.BMC_CNT "
            strsql &= "  AND A.TSC_PDCODESUB=B.TSC_PDCODESUB "
            strsql &= "  AND B.BMC_SLNO     = C.BMC_SLNO "
            ' The serial and subtest code are trimmed and upper-cased identically in both
            ' branches, so both branches select the same bill and test.
            strsql &= "  AND A.BMC_SLNO     = '" & Replace(UCase(Trim(BmscSlno)), "'", "''") & "' "
            strsql &= "  AND C.MH_CODE      = '" & Trim(HttpContext.Current.Session("HoCode")) & "' "
            strsql &= "  AND B.TSC_PDCODESUB='" & Replace(UCase(Trim(pdcodesub)), "'", "''") & "' "

            ' The date range applies only to the log branch, so the current row is returned
            ' whatever dates are given. This branch compares the raw TSD_EDDATE against the day
            ' bounds.
            If frmDate <> Nothing And toDate <> Nothing Then
                strsql = strsql & "AND A.TSD_EDDATE >= TO_DATE ('" & frmDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00',  'dd/MM/yyyy hh24:mi:ss') "
                strsql = strsql & "AND A.TSD_EDDATE <= TO_DATE ('" & toDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59',  'dd/MM/yyyy hh24:mi:ss') "
            End If
            ' UNION ALL keeps every row from both branches, including identical ones.
            strsql &= "  UNION ALL "
            strsql &= "  SELECT B. BMC_SLNO , "
            strsql &= "    B.BMC_CNT, "
            strsql &= "    B. PD_CODE, "
            strsql &= "    B.TSC_PDCODESUB, "
            strsql &= "    (SELECT PRODESCRIPTION.PDC_DESC "
            strsql &= "    FROM prodescription "
            strsql &= "    WHERE pd_code=B.TSC_PDCODESUB "
            strsql &= "    ) Test, "
            strsql &= "    B.PT_NO PT_NO, "
            strsql &= "    B.TSC_RESULT, "
            strsql &= "    B.TSN_RESULT, "
            ' Column names come from the first branch, so in current rows the TSD_EDDATE column
            ' holds the entry date, and USC_NAME holds the preparing user's name.
            strsql &= "    B.TSD_EntDATE, "
            ' Empty literals stand in for columns that only log rows have, which keeps the column
            ' count and order aligned with the first branch.
            strsql &= "    '' TSC_EDUSCODE, "
            strsql &= "    (SELECT USERS.USC_NAME FROM users WHERE USERS.US_CODE= B.TSC_PREPUSCODE "
            strsql &= "    ) USC_NAME, "
            strsql &= "    '' TSC_ACTION , "
            strsql &= "    '' ActionDetl, "
            strsql &= "    '' TSC_REASON, "
            strsql &= "    '' TSC_MODIFIEDFROM, "
            strsql &= "    B.PDC_TESTREPTYPE, "
            strsql &= "    C.BM_NO, "
            strsql &= "   (select sac_alias from salutation where salutation.sa_code  =c.sa_code) || ' . ' || C.PTC_NAME   PTC_NAME, "
            strsql &= "    B.TSC_NORMAL, "
            strsql &= "    TRIM(CAST(B.TSN_FROM_NORM AS CHAR(15))) "
            strsql &= "    || '-' "
            strsql &= "    || TRIM(CAST(B.TSN_TO_NORM AS CHAR(15))) TSN_NORM, "
            strsql &= "    1 srt_order "
            strsql &= "  FROM testresult B, "
            strsql &= "    BILLMAST C "
            strsql &= "  WHERE B.BMC_SLNO   = C.BMC_SLNO "
            strsql &= "  AND B.BMC_SLNO     = '" & Replace(UCase(Trim(BmscSlno)), "'", "''") & "' "
            strsql &= "  AND C.MH_CODE      = '" & Trim(HttpContext.Current.Session("HoCode")) & "' "
            strsql &= "  AND B.TSC_PDCODESUB='" & Replace(UCase(Trim(pdcodesub)), "'", "''") & "' "
            strsql &= "  ) "
            ' Only srt_order is sorted, so the query sets no order among log rows or among current
            ' rows.
            strsql &= "ORDER BY srt_order ASC"


            cmd.CommandText = strsql
            Using DR As OleDb.OleDbDataReader = cmd.ExecuteReader()
                rstTemp.Load(DR)
            End Using
            con.Close()

            Return rstTemp

        Catch ex As Exception
            ofncommom.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            con.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Gets the patient information for edit log.
    ''' </summary>
    ''' <param name="bmcslno">The BMC slno.</param>
    ''' <returns>DataTable.</returns>
    Public Function GetPatientInfoForEditLog(ByVal bmcslno As String) As Object
        ' The return type is Object, but the value is either a DataTable or Nothing, so callers
        ' must cast. If bmcslno is Nothing, the call to Trim throws inside Try, and the method
        ' logs the error and returns Nothing.
        Dim ofncommom As New AppSettings
        Dim cmd As New OleDbCommand
        Dim con As New OleDbConnection
        Dim rstTemp As DataTable
        Dim strsql As String = ""
        rstTemp = New DataTable

        Try
            con.ConnectionString = ofncommom.GetConnectionString
            con.Open()
            cmd.Connection = con
            ' Returns the display name with salutation, the bill date, the bill number and the
            ' patient number for one bill serial. The serial is trimmed and quote-doubled but not
            ' upper-cased.
            strsql = "select (select sac_alias from salutation where salutation.sa_code  =billmast.sa_code) || ' . ' || billmast.PTC_NAME ptc_name,bmd_date,bm_no,pt_no from billmast where bmc_slno='" & Replace(bmcslno.Trim, "'", "''") & "'"
            cmd.CommandText = strsql
            Using DR As OleDb.OleDbDataReader = cmd.ExecuteReader()
                rstTemp.Load(DR)
            End Using
            con.Close()

            Return rstTemp

        Catch ex As Exception
            ofncommom.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            con.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Gets the microbiology log detail.
    ''' </summary>
    ''' <param name="BmscSlno">The BMSC slno.</param>
    ''' <param name="BmcCnt">The BMC CNT.</param>
    ''' <param name="PDCODESUB">The pdcodesub.</param>
    ''' <param name="PeriodDt">The period dt.</param>
    ''' <returns>DataTable.</returns>
    Public Function GetMLPClogDetail(Optional ByVal BmscSlno As String = "", Optional ByVal BmcCnt As String = "", Optional ByVal PDCODESUB As String = "", Optional ByVal PeriodDt As String = "") As DataTable
        ' Returns microbiology log entries for one bill serial, one or more counts, one or more
        ' subtest codes, and one edit time. Each entry is joined to its master, test result, bill,
        ' technician, investigation, specimen and salutation rows. PeriodDt must use the
        ' 'DD/MM/YYYY HH24:MI' text that GetMLPClogDateSlno returns in MRD_EDDATE, so a value from
        ' that result can be passed back here.
        Dim ofncommom As New AppSettings
        Dim cmd As New OleDbCommand
        Dim con As New OleDbConnection
        Dim rstTemp As DataTable
        Dim strsql As String = ""
        rstTemp = New DataTable

        Try
            con.ConnectionString = ofncommom.GetConnectionString
            con.Open()
            cmd.Connection = con

            strsql &= "SELECT MICROMAST_LOG.MRC_SLNO, "
            strsql &= "  NVL (LABTECHNICIAN.LTC_DESC, ' ') DONEBY, "
            strsql &= "  MICROINVGST.MIC_DESC, "
            strsql &= "  MICROMAST_LOG.MRD_EDDATE, "
            ' Scalar subqueries resolve the user codes of the editing, original and checking users
            ' to names. Each must match at most one users row.
            strsql &= "  MICROMAST_LOG.MRC_EDUSCODE, (select usc_name from users where us_code=MICROMAST_LOG.MRC_EDUSCODE) EditUser, "
            strsql &= "  MICROMAST_LOG.MRD_ENTDATE, "
            strsql &= "  MICROMAST_LOG.MRC_OLDUSCODE, (select usc_name from users where us_code=MICROMAST_LOG.MRC_OLDUSCODE) EnteredUser, "
            strsql &= "  MICROMAST_LOG.MRD_RECEIPT, "
            strsql &= "  MICROMAST_LOG.MRC_SMEAR, MICROMAST_LOG.MRC_FLUIDTYPE, "
            strsql &= "  MICROMAST_LOG.OR_CODE1, "
            strsql &= "  MICROMAST_LOG.OR_CODE2, "
            strsql &= "  MICROMAST_LOG.OR_CODE3, "
            strsql &= "  MICROMAST_LOG.OR_CODE4, "
            strsql &= "  MICROMAST_LOG.GR_CODE1, "
            strsql &= "  MICROMAST_LOG.GR_CODE2, "
            strsql &= "  MICROMAST_LOG.GR_CODE3, "
            strsql &= "  MICROMAST_LOG.GR_CODE4, "
            strsql &= "  SPECIMEN.SMC_DESC, "
            strsql &= "  SALUTATION.SAC_ALIAS, "
            strsql &= "  BILLMAST.PT_NO, "
            strsql &= "  BILLMAST.BMC_SLNO, "
            strsql &= "  BILLMAST.PTC_NAME, "
            strsql &= "  BILLMAST.PTN_DAYAGE, "
            strsql &= "  BILLMAST.PTC_SEX, "
            strsql &= "  BILLMAST.PTN_MONTHAGE, "
            strsql &= "  BILLMAST.PTN_YEARAGE, "
            strsql &= "  BILLMAST.BM_NO, "
            strsql &= "  BILLMAST.BMD_DATE, "
            strsql &= "  NVL (LABTECHNICIAN.LTC_DESG, ' ') DESIG, "
            strsql &= "  BILLMAST.DO_CODE DOCTOR, "
            strsql &= "  TESTRESULT.BMD_COLL, "
            strsql &= "  MICROMAST.PD_CODE, "
            strsql &= "  F_CON_PTNO (BILLMAST.PT_NO) PTNO, "
            strsql &= "  MICROMAST_LOG.MRC_REMARKS, "
            strsql &= "  TSD_ENTDATE, "
            strsql &= "  TSD_CHECKDATE, "
            strsql &= "  BILLMAST.BMC_MLC, "
            strsql &= "  BILLMAST.BMC_PTCODE, "
            strsql &= "  NVL (TESTRESULT.TSC_CHECKED, 'N') TSC_CHECKED, "
            strsql &= "  NVL (TESTRESULT.TSC_RESULTHIDE, 'N') TSC_RESULTHIDE, "
            strsql &= "  NVL (TTC_PTTYPE, 'NO') TTC_PTTYPE, "
            strsql &= "  TESTRESULT.TSC_CHEKUSCODE, "
            strsql &= "  MRC_CHECKUSCODE, (select usc_name from users where us_code=MICROMAST_LOG.MRC_CHECKUSCODE) CheckUser, "
            strsql &= "  MRD_CHECKDATE, "
            strsql &= "  MRC_FCHECKUSCODE, "
            strsql &= "  MRD_FCHECKDATE, "
            strsql &= "  BILLMAST.UT_CODE, "
            ' DP_CODE is a constant empty column, so the result still carries that name.
            strsql &= "  '' DP_CODE, "
            strsql &= "  NVL (TESTRESULT.TSC_PRINTED, 'N') TSC_PRINTED, "
            strsql &= "  (SELECT PDC_DESC "
            strsql &= "  FROM PRODESCRIPTION "
            strsql &= "  WHERE PRODESCRIPTION.PD_CODE = TESTRESULT.TSC_PDCODESUB "
            strsql &= "  ) TESTNAME, "
            strsql &= "  (SELECT PROGROUP.PGC_DESC "
            strsql &= "  FROM PROGROUP "
            strsql &= "  WHERE PROGROUP.PG_CODE = TESTRESULT.PG_CODE "
            strsql &= "  ) TESTGROUPNAME, "
            strsql &= "  TESTRESULT.LT_CODE "
            ' These are comma joins with their conditions in WHERE, all inner, so a log row
            ' missing any related row is left out.
            strsql &= "FROM MICROMAST_LOG, "
            strsql &= "  LABTECHNICIAN, "
            strsql &= "  MICROINVGST, "
            strsql &= "  SPECIMEN, "
            strsql &= "  BILLMAST, "
            strsql &= "  SALUTATION, "
            strsql &= "  MICROMAST, "
            strsql &= "  TESTRESULT "
            strsql &= "WHERE TESTRESULT.BMC_SLNO                                    = MICROMAST.BMC_SLNO "
            strsql &= "AND TESTRESULT.TSC_PDCODESUB                                 = MICROMAST.PD_CODE "
            strsql &= "AND TESTRESULT.BMC_CNT                                       = MICROMAST.BMC_CNT "
            ' OLE DB binds "?" markers by position and ignores the names given to AddWithValue, so
            ' the serial must be added before the list items.
            strsql &= "AND (TESTRESULT.BMC_SLNO                                     = ?) "
            cmd.Parameters.AddWithValue("?", BmscSlno)
            ' AddQuoteCommaInListParameters appends parameters while this string is being built. This
            ' call, the next one and the AddWithValue calls around them must stay in the order
            ' of their markers in the query, or the values bind to the wrong markers.
            strsql &= "AND (TESTRESULT.BMC_CNT                                     IN( " & AddQuoteCommaInListParameters(cmd, BmcCnt) & " )) "
            strsql &= "AND (TESTRESULT.TSC_PDCODESUB                               IN ( " & AddQuoteCommaInListParameters(cmd, PDCODESUB) & " )) "
            ' Edit times are compared as text cut to the minute, so log rows edited within the
            ' same hour and minute all match.
            strsql &= "AND TO_CHAR(MICROMAST_LOG.MRD_EDDATE,'DD/MM/YYYY HH24:MI')=? "
            cmd.Parameters.AddWithValue("?", PeriodDt)
            strsql &= "AND (MICROMAST_LOG.MRC_DONE                                  = LABTECHNICIAN.LT_CODE) "
            strsql &= "AND (MICROMAST_LOG.MI_CODE                                   = MICROINVGST.MI_CODE) "
            strsql &= "AND (SPECIMEN.SM_CODE                                        = MICROMAST_LOG.SM_CODE) "
            strsql &= "AND (MICROMAST_LOG.BMC_SLNO                                  = BILLMAST.BMC_SLNO) "
            strsql &= "AND (BILLMAST.SA_CODE                                        = SALUTATION.SA_CODE) "
            ' Ties the log row to the same master record matched through TESTRESULT above.
            strsql &= "AND MICROMAST_LOG.MRC_SLNO                                   =MICROMAST.MRC_SLNO "

            ' Newest edit first.
            strsql &= "ORDER BY MRD_EDDATE DESC"

            cmd.CommandText = strsql
            Using DR As OleDb.OleDbDataReader = cmd.ExecuteReader()
                rstTemp.Load(DR)
            End Using
            con.Close()

            Return rstTemp

        Catch ex As Exception
            ofncommom.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            con.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Gets the MLPC log date slno.
    ''' </summary>
    ''' <param name="BmscSlno">The BMSC slno.</param>
    ''' <param name="BmcCnt">The BMC CNT.</param>
    ''' <param name="PDCODESUB">The pdcodesub.</param>
    ''' <returns>DataTable.</returns>
    Public Function GetMLPClogDateSlno(Optional ByVal BmscSlno As String = "", Optional ByVal BmcCnt As String = "", Optional ByVal PDCODESUB As String = "") As DataTable
        ' Lists the MRC_SLNO and minute-precision edit time of every log row for the master record
        ' that matches the bill serial, counts and subtest codes, oldest first. The edit time text
        ' is the format GetMLPClogDetail expects.
        Dim ofncommom As New AppSettings
        Dim cmd As New OleDbCommand
        Dim con As New OleDbConnection
        Dim rstTemp As DataTable
        Dim strsql As String = ""
        rstTemp = New DataTable

        Try
            con.ConnectionString = ofncommom.GetConnectionString
            con.Open()
            cmd.Connection = con

            strsql &= "SELECT MRC_SLNO, "
            strsql &= "  trim(TO_CHAR(MRD_EDDATE,'DD/MM/YYYY HH24:MI')) MRD_EDDATE "
            strsql &= "FROM MICROMAST_LOG "
            strsql &= "WHERE MRC_SLNO= "
            ' The subquery is compared with =, so it must yield one MRC_SLNO. No match gives an
            ' empty table. More than one match makes Oracle raise an error, and the method returns
            ' Nothing.
            strsql &= "  (SELECT MICROMAST.MRC_SLNO "
            strsql &= "  FROM MICROMAST, "
            strsql &= "    TESTRESULT "
            strsql &= "  WHERE TESTRESULT.BMC_SLNO      = MICROMAST.BMC_SLNO "
            strsql &= "  AND TESTRESULT.TSC_PDCODESUB   = MICROMAST.PD_CODE "
            strsql &= "  AND TESTRESULT.BMC_CNT         = MICROMAST.BMC_CNT "
            strsql &= "  AND (TESTRESULT.BMC_SLNO       = ?) "
            ' The serial parameter is added first because its marker comes before the two IN
            ' lists.
            cmd.Parameters.AddWithValue("?", BmscSlno)
            strsql &= "  AND (TESTRESULT.BMC_CNT       IN( " & AddQuoteCommaInListParameters(cmd, BmcCnt) & " )) "
            strsql &= "  AND (TESTRESULT.TSC_PDCODESUB IN ( " & AddQuoteCommaInListParameters(cmd, PDCODESUB) & " )) "
            strsql &= "  ) "
            strsql &= "ORDER BY MICROMAST_LOG.MRD_EDDATE ASC"

            cmd.CommandText = strsql
            Using DR As OleDb.OleDbDataReader = cmd.ExecuteReader()
                rstTemp.Load(DR)
            End Using
            con.Close()

            Return rstTemp

        Catch ex As Exception
            ofncommom.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            con.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Splits a string on the separator ',' (quote, comma, quote), adds one positional "?"
    ''' parameter per item to cmd, and returns the markers for an IN list. For example, "1','2','3"
    ''' adds the parameters "1", "2" and "3" and returns "?, ?, ?". The string must not carry outer
    ''' quotes, because only the inner separators are removed.
    ''' </summary>
    Private Shared Function AddQuoteCommaInListParameters(ByVal cmd As OleDbCommand, ByVal values As String) As String
        ' Nothing is treated as an empty string. A string without the separator yields one item,
        ' so the IN list always has at least one marker. StringSplitOptions.None keeps empty
        ' items, so "a','" gives two.
        Dim items As String() = If(values, "").Split(New String() {"','"}, StringSplitOptions.None)
        Dim marks(items.Length - 1) As String
        For i As Integer = 0 To items.Length - 1
            ' Parameters are appended to the end of the collection, so each one's position depends
            ' on how many were added before this call.
            cmd.Parameters.AddWithValue("?", items(i))
            marks(i) = "?"
        Next
        ' The markers are joined with ", " to match the count of parameters just added.
        Return String.Join(", ", marks)
    End Function

End Class
