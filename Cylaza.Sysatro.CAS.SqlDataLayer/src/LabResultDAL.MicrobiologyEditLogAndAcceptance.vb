' Read-only queries on the lab result data, covering microbiology edit logs, the edit history of a
' single test result and the worklist of samples awaiting or past acceptance. Each method follows
' the same path: it opens its own OLE DB connection from AppSettings, builds Oracle SQL with
' positional ? markers, loads the rows into a new DataTable and returns it. On any exception it
' logs the error and returns Nothing instead of throwing. OLE DB binds parameters by position, so
' in every method each AddWithValue call sits right after the SQL fragment holding its marker,
' keeping the two in the same order. Apart from the last method assigning sClinicalUser, the
' methods share no state and can be called in any order.
Imports Microsoft.VisualBasic
Imports System
Imports System.Data
Imports System.Data.OleDb

Imports System.Web
Imports Cylaza.Sysatro.CAS.Core
Imports System.Data.OracleClient


Partial Public Class LabResultDAL

    ''' <summary>
    ''' Returns the organism and growth entries of one microbiology log entry as up to four rows per
    ''' matching MICROMAST_LOG row, one for each slot 1 to 4. The four branches of a UNION ALL each
    ''' read one slot's OR_CODEn and GR_CODEn columns. Nothing arguments are bound as empty strings
    ''' instead of failing.
    ''' </summary>
    Public Function GetMLPClogOrganisms(Optional ByVal MRCslno As String = "", Optional ByVal PeriodDt As String = "") As DataTable

        Dim oAppSettings As New AppSettings
        Dim oDataTable As DataTable
        Dim odbcConnection As OleDbConnection
        Dim ocmd As New OleDb.OleDbCommand
        Dim odataAdapter As OleDbDataAdapter
        Dim ssql As String = ""
        oDataTable = New DataTable
        odbcConnection = New OleDb.OleDbConnection

        Try
            odbcConnection.ConnectionString = oAppSettings.GetConnectionString()
            odbcConnection.Open()

            ocmd.Connection = odbcConnection
            ssql = ssql + "SELECT ORC_DESC, "
            ssql = ssql + "  GROWTH, "
            ssql = ssql + "  GROWTH_REMARKS, "
            ssql = ssql + "  ORDR "
            ssql = ssql + "FROM "
            ssql = ssql + "  (SELECT '4' ORDR, "
            ' DECODE on a constant always takes the same branch, so in this branch '4' selects
            ' F_ORGANISM(OR_CODE4), F_GROWTH(GR_CODE4) and GR_CODE4_REMARKS. The other three
            ' branches differ only in this constant and in the ORDR label.
            ssql = ssql + "    DECODE ('4', 1, F_ORGANISM (OR_CODE1), 2, F_ORGANISM (OR_CODE2), 3, F_ORGANISM (OR_CODE3), 4, F_ORGANISM (OR_CODE4)) ORC_DESC, "
            ssql = ssql + "    DECODE ('4', 1, F_GROWTH (GR_CODE1), 2, F_GROWTH (GR_CODE2), 3, F_GROWTH (GR_CODE3), 4, F_GROWTH (GR_CODE4)) GROWTH, "
            ssql = ssql + "    DECODE ('4', 1, GR_CODE1_REMARKS, 2, GR_CODE2_REMARKS, 3, GR_CODE3_REMARKS, 4, GR_CODE4_REMARKS) GROWTH_REMARKS "
            ssql = ssql + "  FROM MICROMAST_LOG "
            ' Every branch repeats the same two markers, so the query takes eight parameters in
            ' the order MRCslno, PeriodDt, repeated four times. Each pair must be added right
            ' after its branch's text.
            ssql = ssql + "  WHERE (MICROMAST_LOG.MRC_SLNO                        = ? "
            ocmd.Parameters.AddWithValue("?", If(MRCslno, ""))
            ' PeriodDt must be written exactly as day/month/year 24-hour hour:minute with leading
            ' zeros. Seconds are dropped by the format, so every log row edited within the same
            ' minute matches.
            ssql = ssql + "  AND trim(TO_CHAR(MRD_EDDATE,'DD/MM/YYYY HH24:MI'))=?) "
            ocmd.Parameters.AddWithValue("?", If(PeriodDt, ""))
            ssql = ssql + "  UNION ALL "
            ssql = ssql + "  SELECT '3' ORDR, "
            ssql = ssql + "    DECODE ('3', 1, F_ORGANISM (OR_CODE1), 2, F_ORGANISM (OR_CODE2), 3, F_ORGANISM (OR_CODE3), 4, F_ORGANISM (OR_CODE4)) ORC_DESC, "
            ssql = ssql + "    DECODE ('3' , 1, F_GROWTH (GR_CODE1), 2, F_GROWTH (GR_CODE2), 3, F_GROWTH (GR_CODE3), 4, F_GROWTH (GR_CODE4)) GROWTH, "
            ssql = ssql + "    DECODE ('3', 1, GR_CODE1_REMARKS, 2, GR_CODE2_REMARKS, 3, GR_CODE3_REMARKS, 4, GR_CODE4_REMARKS) GROWTH_REMARKS "
            ssql = ssql + "  FROM MICROMAST_LOG "
            ssql = ssql + "  WHERE (MICROMAST_LOG.MRC_SLNO                        = ? "
            ocmd.Parameters.AddWithValue("?", If(MRCslno, ""))
            ssql = ssql + "  AND trim(TO_CHAR(MRD_EDDATE,'DD/MM/YYYY HH24:MI'))=?) "
            ocmd.Parameters.AddWithValue("?", If(PeriodDt, ""))
            ssql = ssql + "  UNION ALL "
            ssql = ssql + "  SELECT '2' ORDR, "
            ssql = ssql + "    DECODE ('2', 1, F_ORGANISM (OR_CODE1), 2, F_ORGANISM (OR_CODE2), 3, F_ORGANISM (OR_CODE3), 4, F_ORGANISM (OR_CODE4)) ORC_DESC, "
            ssql = ssql + "    DECODE ('2', 1, F_GROWTH (GR_CODE1), 2, F_GROWTH (GR_CODE2), 3, F_GROWTH (GR_CODE3), 4, F_GROWTH (GR_CODE4)) GROWTH, "
            ssql = ssql + "    DECODE ('2', 1, GR_CODE1_REMARKS, 2, GR_CODE2_REMARKS, 3, GR_CODE3_REMARKS, 4, GR_CODE4_REMARKS) GROWTH_REMARKS "
            ssql = ssql + "  FROM MICROMAST_LOG "
            ssql = ssql + "  WHERE (MICROMAST_LOG.MRC_SLNO                        = ? "
            ocmd.Parameters.AddWithValue("?", If(MRCslno, ""))
            ssql = ssql + "  AND trim(TO_CHAR(MRD_EDDATE,'DD/MM/YYYY HH24:MI'))=?) "
            ocmd.Parameters.AddWithValue("?", If(PeriodDt, ""))
            ssql = ssql + "  UNION ALL "
            ssql = ssql + "  SELECT '1' ORDR, "
            ssql = ssql + "    DECODE ('1', 1, F_ORGANISM (OR_CODE1), 2, F_ORGANISM (OR_CODE2), 3, F_ORGANISM (OR_CODE3), 4, F_ORGANISM (OR_CODE4)) ORC_DESC, "
            ssql = ssql + "    DECODE ('1', 1, F_GROWTH (GR_CODE1), 2, F_GROWTH (GR_CODE2), 3, F_GROWTH (GR_CODE3), 4, F_GROWTH (GR_CODE4)) GROWTH, "
            ssql = ssql + "    DECODE ('1', 1, GR_CODE1_REMARKS, 2, GR_CODE2_REMARKS, 3, GR_CODE3_REMARKS, 4, GR_CODE4_REMARKS) GROWTH_REMARKS "
            ssql = ssql + "  FROM MICROMAST_LOG "
            ssql = ssql + "  WHERE (MICROMAST_LOG.MRC_SLNO                        = ? "
            ocmd.Parameters.AddWithValue("?", If(MRCslno, ""))
            ssql = ssql + "  AND trim(TO_CHAR(MRD_EDDATE,'DD/MM/YYYY HH24:MI'))=?) "
            ocmd.Parameters.AddWithValue("?", If(PeriodDt, ""))
            ssql = ssql + "  ) "
            ' ORDR is text, but the labels are single digits, so the order comes out slot 1, 2, 3,
            ' 4 even though the branches were written 4 down to 1.
            ssql = ssql + "ORDER BY ORDR"


            ocmd.CommandText = ssql
            Using reader As OleDbDataReader = ocmd.ExecuteReader()
                oDataTable.Load(reader)
            End Using

            ' The connection is closed before returning, and the Finally block disposes it again,
            ' which covers the exception path too.
            odbcConnection.Close()
            Return oDataTable
        Catch ex As Exception
            ' Logs the declaring type, method name, message and the current request URL, then
            ' returns Nothing. Callers must tell this apart from an empty table, which means no
            ' log rows matched.
            oAppSettings.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            ' Runs on both the success and the failure path, so the command and the connection are
            ' released even when ExecuteReader throws.
            ocmd.Dispose()
            odbcConnection.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Returns the antibiotic sensitivity rows for a sample from MICRODETL_LOG, joined to
    ''' ANTIBIOTICS for the description and minimum, sorted by antibiotic description. The filter
    ''' uses only MRCslno, so rows from every edit time of the sample come back together. Each row
    ''' also carries its own edit time as edDt.
    ''' </summary>
    Public Function GetMLPClogAntibiotics(Optional ByVal MRCslno As String = "", Optional ByVal PeriodDt As String = "") As DataTable

        Dim oAppSettings As New AppSettings
        Dim oDataTable As DataTable
        Dim odbcConnection As OleDbConnection
        Dim ocmd As New OleDb.OleDbCommand
        Dim odataAdapter As OleDbDataAdapter
        Dim ssql As String = ""

        oDataTable = New DataTable
        odbcConnection = New OleDb.OleDbConnection

        Try
            odbcConnection.ConnectionString = oAppSettings.GetConnectionString()
            odbcConnection.Open()

            ocmd.Connection = odbcConnection

            ' edDt uses the same 'DD/MM/YYYY HH24:MI' pattern that the organisms query compares
            ' PeriodDt against, so an edDt value passed back as PeriodDt selects the matching
            ' MICROMAST_LOG entry.
            ssql = ssql + "SELECT MICRODETL_LOG.AN_CODE, trim(TO_CHAR(MRD_EDDATE,'DD/MM/YYYY HH24:MI')) edDt, "
            ssql = ssql + "  ANC_DESC, "
            ssql = ssql + "  MICRODETL_LOG.MRC_SEN1, "
            ssql = ssql + "  MICRODETL_LOG.MRC_SEN2, "
            ssql = ssql + "  MICRODETL_LOG.MRC_SEN3, "
            ssql = ssql + "  MICRODETL_LOG.MRC_SEN4, "
            ssql = ssql + "  MICRODETL_LOG.MRN_ZONE1, "
            ssql = ssql + "  MICRODETL_LOG.MRN_ZONE2, "
            ssql = ssql + "  MICRODETL_LOG.MRN_ZONE3, "
            ssql = ssql + "  MICRODETL_LOG.MRN_ZONE4, "
            ssql = ssql + "  ANC_MINIMUM "
            ssql = ssql + "FROM MICRODETL_LOG, "
            ssql = ssql + "  ANTIBIOTICS "
            ' This is an inner join, so log rows whose AN_CODE has no ANTIBIOTICS row are left
            ' out.
            ssql = ssql + "WHERE ANTIBIOTICS.AN_CODE                            = MICRODETL_LOG.AN_CODE "
            ssql = ssql + "AND MICRODETL_LOG.MRC_SLNO                          = ? "
            ocmd.Parameters.AddWithValue("?", If(MRCslno, ""))
            ssql = ssql + "ORDER BY ANC_DESC"


            ocmd.CommandText = ssql
            Using reader As OleDbDataReader = ocmd.ExecuteReader()
                oDataTable.Load(reader)
            End Using

            odbcConnection.Close()
            Return oDataTable
        Catch ex As Exception
            oAppSettings.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            ocmd.Dispose()
            odbcConnection.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Returns the edit and cancel history of one sub-test result, newest edit first. Each
    ''' TESTRESULT_LOG row is joined to the current TESTRESULT row on the four key columns and to
    ''' BILLMAST for the bill and patient name. With no As clause the return type is Object, holding
    ''' either a DataTable or Nothing. Calling Trim on a Nothing argument throws, and that is
    ''' caught, logged and turned into Nothing.
    ''' </summary>
    Public Function getNormalValueEditResult(ByVal BmcSlno As String, ByVal TestPdCode As String, ByVal MainPdCode As String, ByVal BmcCnt As String)

        Dim oAppSettings As New AppSettings
        Dim odataTableListDeptType As DataTable
        Dim oOdbcConn As OleDbConnection
        Dim oOledbCmd As New OleDbCommand
        Dim oOdbcDataAdapdter As OleDbDataAdapter
        Dim ssql As String = ""

        odataTableListDeptType = New DataTable
        oOdbcConn = New OleDbConnection

        Try
            oOdbcConn.ConnectionString = oAppSettings.GetConnectionString()
            oOdbcConn.Open()

            oOledbCmd.Connection = oOdbcConn

            ssql = " SELECT A.BMC_SLNO, "
            ssql = ssql + "  A.BMC_CNT, "
            ssql = ssql + "  A.PD_CODE, "
            ssql = ssql + "  A.TSC_PDCODESUB, "
            ' The log row's patient number is used when present; otherwise it falls back to the
            ' current result row's.
            ssql = ssql + "  NVL(A. PT_NO,B.PT_NO) PT_NO, "
            ssql = ssql + "  A.TSC_RESULT, "
            ssql = ssql + "  A.TSN_RESULT, "
            ssql = ssql + "  A.TSD_EDDATE, "
            ssql = ssql + "  A.TSC_EDUSCODE, "
            ' This scalar subquery gives the editing user's name, or NULL when no USERS row has
            ' that code. ChkUser, FChkUser, EntredUser and CanUser are resolved the same way.
            ssql += " (select USERS.USC_NAME from users where users.us_code=TSC_EDUSCODE) Edituser,"
            ssql = ssql + "  A.TSC_ACTION, "
            ssql = ssql + "  A.TSC_REASON, "
            ssql = ssql + "  A.TSC_MODIFIEDFROM, "
            ssql = ssql + "  B.PDC_TESTREPTYPE, "
            ssql = ssql + "  C.BM_NO, "
            ' The salutation alias and patient name are joined with ' . '. Oracle treats a NULL
            ' operand of || as empty, so a missing salutation still leaves the name.
            ssql = ssql + "  (SELECT sac_alias FROM salutation WHERE salutation.sa_code =c.sa_code)|| ' . '|| C.PTC_NAME  PTC_NAME, "
            ssql = ssql + "  A.TSC_NORMAL, "
            ' This builds the normal range as text "from-to". For example, TSN_FROM_NORM 70 and
            ' TSN_TO_NORM 110 give "70-110"; TRIM removes the padding that CHAR(15) adds. The
            ' Panic column below is built the same way.
            ssql = ssql + "  TRIM(CAST(A.TSN_FROM_NORM AS CHAR(15))) "
            ssql = ssql + "  || '-' "
            ssql = ssql + "  || TRIM(CAST(A.TSN_TO_NORM AS CHAR(15))) TSN_NORMAL, "
            ssql = ssql + " TRIM(CAST(A.PANIC_FROM AS CHAR(15))) || '-' || TRIM(CAST(A.PANIC_TO AS CHAR(15))) Panic," ' Added below for Result With Panic Values
            ssql = ssql + "  A.PANIC_FROM, "
            ssql = ssql + "  A.PANIC_TO, "
            ssql = ssql + "  A.TSC_PREPUSCODE, "
            ssql = ssql + "  A.TSD_ENTDATE, "
            ssql = ssql + "  A.TSC_CHECKUSCODE, "
            ssql += " (select USERS.USC_NAME from users where users.us_code=A.TSC_CHECKUSCODE) ChkUser, "
            ssql = ssql + "  A.TSD_CHECKDATE, "
            ssql = ssql + "  A.TSC_FCHECKUSCODE, "
            ssql += " (select USERS.USC_NAME from users where users.us_code=A.TSC_FCHECKUSCODE) FChkUser, "
            ' Oracle assigns rownum before ORDER BY is applied, so this number follows fetch
            ' order, not the descending edit order of the result.
            ssql = ssql + "  A.TSD_FCHECKDATE,rownum,B.TSC_PREPUSCODE,(select USERS.USC_NAME from users where users.us_code=B.TSC_PREPUSCODE) EntredUser, "
            ' The check user code is reported as the canceller only when TSC_CHECKED is 'X' or
            ' 'W'. Any other value, including NULL (read as 'N'), yields NULL here and in CanUser.
            ssql = ssql + "  DECODE(NVL(TSC_CHECKED,'N'),'X', B.TSC_CHEKUSCODE,'W', B.TSC_CHEKUSCODE) CancelUsCode, "
            ssql = ssql + "  (SELECT USERS.USC_NAME "
            ssql = ssql + "  FROM users "
            ssql = ssql + "  WHERE users.us_code=DECODE(NVL(TSC_CHECKED,'N'),'X', B.TSC_CHEKUSCODE,'W', B.TSC_CHEKUSCODE) "
            ssql = ssql + "  ) CanUser,"
            ' 'E' maps to Edit and 'C' to Cancel; any other action code gives NULL.
            ssql = ssql + " decode(TSC_ACTION,'E','Edit','C','Cancel') ActionName,"
            ssql = ssql + " B.TSD_ENTDATE"
            ssql = ssql + " FROM TESTRESULT_LOG A, "
            ssql = ssql + "  TESTRESULT B, "
            ssql = ssql + "  BILLMAST C "
            ' The bind order is BmcSlno, BmcCnt, MainPdCode, TestPdCode, which differs from the
            ' parameter order in the method signature. Each value must stay next to its marker.
            ssql = ssql + " WHERE  A.BMC_SLNO            = ?  "
            oOledbCmd.Parameters.AddWithValue("?", BmcSlno.Trim)
            ssql = ssql + " AND  A.BMC_CNT               = ?  "
            oOledbCmd.Parameters.AddWithValue("?", BmcCnt.Trim)
            ssql = ssql + " AND  A.PD_CODE               = ?  "
            oOledbCmd.Parameters.AddWithValue("?", MainPdCode.Trim)
            ssql = ssql + " AND  A.TSC_PDCODESUB         = ?  "
            oOledbCmd.Parameters.AddWithValue("?", TestPdCode.Trim)
            ssql = ssql + " AND  A.BMC_SLNO      = B.BMC_SLNO  "
            ssql = ssql + " AND  A.BMC_CNT       = B.BMC_CNT  "
            ssql = ssql + " AND  A.PD_CODE       = B.PD_CODE  "
            ssql = ssql + " AND  A.TSC_PDCODESUB = B.TSC_PDCODESUB  "
            ssql = ssql + " AND  B.BMC_SLNO      = C.BMC_SLNO   order by  TSD_EDDATE desc" ' Added "order by TSD_EDDATE desc" for showing edit result info in detaided order of edit
            oOledbCmd.CommandText = ssql
            Using reader As OleDbDataReader = oOledbCmd.ExecuteReader()
                odataTableListDeptType.Load(reader)
            End Using

            oOdbcConn.Close()
            Return odataTableListDeptType
        Catch ex As Exception
            oAppSettings.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oOledbCmd.Dispose()
            oOdbcConn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' This Public Function use to retrive the Accepted Worklist
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetSamplePendingForAcceptenceDetls(ByVal MHcode As String, ByVal OutletCode As String, ByVal frmDT As Date, ByVal toDT As Date, ByVal workGroup As String, ByVal IPOPtype As String, ByVal ResultType As String, ByVal ListBase As String, ByVal ProcedureGroupStr As String, ByVal PatientType As String _
                                                               , ByVal srchWorklistNo As String, ByVal srchSampleNo As String, ByVal srchpatientName As String, ByVal srchTest As String, ByVal srchBillNo As String, ByVal srchIPNo As String, Optional ByVal Type As String = "SP", Optional ByVal srchPtNo As String = "") As DataTable
        ''' Start to set up initial Process
        Dim oAppSettings As New AppSettings
        Dim odataTableListDeptType As DataTable
        Dim oOdbcConn As New OleDbConnection
        Dim oOdbcCmd As New OleDbCommand
        Dim oOdbcDataAdapdter As OleDbDataAdapter
        Dim ssql As String = ""
        Dim ssqlwgfltr As String = ""
        ''' End to Set Up initial Process.
        odataTableListDeptType = New DataTable

        Try
            oOdbcConn.ConnectionString = oAppSettings.GetConnectionString()
            oOdbcConn.Open()
            ' Stores the clinical user from AppSettings in the class member sClinicalUser; nothing
            ' in this method reads it afterwards.
            sClinicalUser = oAppSettings.GetClinicalUser()
            oOdbcCmd.Connection = oOdbcConn

            ssql = "SELECT smc_slno, "
            ssql = ssql + "  b.bm_no, "
            ssql = ssql + "  b.bmd_date, "
            ssql = ssql + "  a.pt_no, "
            ssql = ssql + "  (SELECT NVL(SALUTATION.SAC_ALIAS,'')||'.'  FROM SALUTATION,PATIENT  WHERE PATIENT.SA_CODE=SALUTATION.SA_CODE and PATIENT.PT_NO=a.pt_no)||b.ptc_name ptc_name, "
            ssql = ssql + "  a.ip_no, "
            ssql = ssql + "  c.pdc_desc, "
            ssql = ssql + "  tsc_pdcodesub, "
            ssql = ssql + "  a.bmc_slno, "
            ssql = ssql + "  a.bmc_cnt, "
            ssql = ssql + "  a.pd_code, "
            ssql = ssql + "  a.TSC_ENTERED, "
            ssql = ssql + "  a.TSD_ENTDATE, "
            ssql = ssql + "  a.TSC_PREPUSCODE, "
            ssql = ssql + "  a.TSC_CHECKED, "
            ssql = ssql + "  a.TSD_CHECKDATE, "
            ssql = ssql + "  a.TSC_CHEKUSCODE, "
            ssql = ssql + "  a.TSC_PRINTED, "
            ' Urgency 'H' becomes 'E'. Any other urgency, including NULL (treated as 'L'), falls
            ' back to the patient type, or 'NO' when that is NULL.
            ssql = ssql + "  DECODE (NVL(a.TSC_URGENT,'L'),'H','E',NVL(a.TTC_PTTYPE,'NO')) priority,a.tsc_worklistno, "
            ssql = ssql + "  b.mh_code, "
            ssql = ssql + "  d.MHC_ALIAS, "
            ssql = ssql + "  w.wg_code, "
            ssql = ssql + "  wg.wgc_desc, "
            ssql = ssql + "  b.bmc_ipop, "
            ' When the norm type is 'N' or NULL, the numeric result is cast to text; otherwise the
            ' text result is used. In both cases the result symbol follows after a space, so 12.5
            ' with symbol '%' gives "12.5 %".
            ssql = ssql + "  b.bmc_ptcode, BMD_COLL ,Decode(NVL(a.TSC_NORMTYPE,'N'),'N',Cast(a.tsn_result as varchar2(15)),a.tsc_result) || ' ' || NVL(a.tsc_resultsymbol,'') result,"
            ' The status is computed from the entered and checked flags, compared
            ' case-insensitively with NULL read as 'N': N/N gives Result_Pending, Y with anything
            ' but Y gives Verification_Pending and Y/Y gives Verified. Entered N with checked Y
            ' matches no branch and yields NULL.
            ssql = ssql + "case when upper(nvl(a.TSC_ENTERED,'N'))='N' and upper(nvl(a.TSC_CHECKED,'N'))='N' then 'Result_Pending' "
            ssql = ssql + "else "
            ssql = ssql + "case when upper(nvl(a.TSC_ENTERED,'N'))='Y' and upper(nvl(a.TSC_CHECKED,'N'))<>'Y' then 'Verification_Pending' "
            ssql = ssql + "else "
            ssql = ssql + "case when upper(nvl(a.TSC_ENTERED,'N'))='Y' and upper(nvl(a.TSC_CHECKED,'N'))='Y' then 'Verified' "
            ssql = ssql + "end end  end StatusResult "
            ssql = ssql + " FROM testresult a, "
            ssql = ssql + "  workgroupdetl w, "
            ssql = ssql + "  billmast b, "
            ssql = ssql + "  prodescription c, "
            ssql = ssql + "  workgroupmast wg, "
            ssql = ssql + "  multihospital d "
            ssql = ssql + " WHERE a.LABOUTLET              = ? "
            oOdbcCmd.Parameters.AddWithValue("?", OutletCode.Trim)
            ' The match is case-sensitive: only "SP", the default, lists samples not yet accepted,
            ' and any other value lists accepted ones.
            If Type = "SP" Then
                ssql = ssql + " AND NVL(a.TSC_SMPACCEPTED,'N') = 'N' "
            Else
                ssql = ssql + " AND NVL(a.TSC_SMPACCEPTED,'N') = 'Y' "
            End If
            ' Only results not yet entered are kept, whatever the acceptance filter chosen above.
            ssql = ssql + " AND NVL(a.tsc_entered,'N')     = 'N' "
            ssql = ssql + " AND a.smc_slno                IS NOT NULL "
            ssql = ssql + " AND a.tsc_pdcodesub            = w.pd_code "
            ssql = ssql + " AND a.bmc_slno      = b.bmc_slno "
            ' Both dates go into the SQL as literal text, not as parameters, so no ? is added and
            ' the positional order is unchanged. The range runs from frmDT 00:00:00 through toDT
            ' 23:59:59 inclusive, and any time part of the arguments is ignored.
            ssql = ssql + "  and  (b.bmd_date >= TO_DATE ('" + frmDT.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) + " 00:00:00 ',  'dd/MM/yyyy hh24:mi:ss')   "
            ssql = ssql + "  and b.bmd_date <= TO_DATE ('" + toDT.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) + " 23:59:59 ',  'dd/MM/yyyy hh24:mi:ss'))    "
            ' The check is trimmed and case-insensitive. "ip" keeps inpatient bills and "op"
            ' outpatient bills; "all", an empty string or any other value adds no filter.
            If Len(IPOPtype) > 0 Then
                If Not IPOPtype.Trim.ToLower = "all" Then
                    If IPOPtype.Trim.ToLower = "ip" Then
                        ssql = ssql + " and b.BMC_IPOP='I'   "
                    ElseIf IPOPtype.Trim.ToLower = "op" Then
                        ssql = ssql + " and b.BMC_IPOP='O'   "
                    End If
                End If
            End If
            ' "rp", "vp" and "vd" add the same flag conditions as the StatusResult cases; "all",
            ' an empty string or other values add none.
            If Len(ResultType) > 0 Then
                If Not ResultType.Trim.ToLower = "all" Then
                    If ResultType.Trim.ToLower = "rp" Then
                        ssql = ssql + " and (upper(nvl(a.TSC_ENTERED,'N'))='N' and  upper(nvl(a.TSC_CHECKED,'N'))='N')  "
                    ElseIf ResultType.Trim.ToLower = "vp" Then
                        ssql = ssql + " and (upper(nvl(a.TSC_ENTERED,'N'))='Y' and  upper(nvl(a.TSC_CHECKED,'N'))<>'Y')  "
                    ElseIf ResultType.Trim.ToLower = "vd" Then
                        ssql = ssql + " and (upper(nvl(a.TSC_ENTERED,'N'))='Y' and  upper(nvl(a.TSC_CHECKED,'N'))='Y')  "
                    End If
                End If
            End If

            If Len(ProcedureGroupStr) > 0 Then
                ' The procedure group list is turned into a quoted IN list inserted directly into
                ' the SQL. Quotes are stripped, trailing commas dropped and each comma becomes
                ' ','. For example, "P1,P2," becomes 'P1','P2'. Spaces around commas stay inside
                ' the values.
                ProcedureGroupStr = "'" + ProcedureGroupStr.Replace("'", "").TrimEnd(",").Replace(",", "','") + "'"
                ssql = ssql + " and a.pg_code in(" + ProcedureGroupStr + ")  "
            End If
            ' A bill with no patient code is compared as '0', so PatientType "0" also matches
            ' bills where that code is NULL.
            If Len(PatientType) > 0 Then
                ssql = ssql + " AND NVL(b.bmc_ptcode,'0') = ?  "
                oOdbcCmd.Parameters.AddWithValue("?", PatientType)
            End If
            ' Each search box adds both its marker and its parameter only when non-empty, which
            ' keeps the two counts equal. Len of Nothing is 0, so Nothing is skipped. Matching is
            ' a case-insensitive contains search, because both sides are upper-cased and the value
            ' is wrapped in %.
            If Len(srchWorklistNo) > 0 Then
                ssql = ssql + " AND upper(a.tsc_worklistno) like ?  "
                oOdbcCmd.Parameters.AddWithValue("?", "%" + srchWorklistNo.ToUpper + "%")
            End If
            If Len(srchSampleNo) > 0 Then
                ssql = ssql + " AND upper(smc_slno) like ?  "
                oOdbcCmd.Parameters.AddWithValue("?", "%" + srchSampleNo.ToUpper + "%")
            End If
            If Len(srchpatientName) > 0 Then
                ssql = ssql + " AND upper(b.ptc_name) like ?  "
                oOdbcCmd.Parameters.AddWithValue("?", "%" + srchpatientName.ToUpper + "%")
            End If

            If Len(srchTest) > 0 Then
                ssql = ssql + " AND upper(c.pdc_desc) like ?  "
                oOdbcCmd.Parameters.AddWithValue("?", "%" + srchTest.ToUpper + "%")
            End If
            If Len(srchBillNo) > 0 Then
                ssql = ssql + " AND upper(b.bm_no) like ?  "
                oOdbcCmd.Parameters.AddWithValue("?", "%" + srchBillNo.ToUpper + "%")
            End If
            If Len(srchIPNo) > 0 Then
                ssql = ssql + " AND upper(a.ip_no) like ?  "
                oOdbcCmd.Parameters.AddWithValue("?", "%" + srchIPNo.ToUpper + "%")
            End If

            If Len(srchPtNo) > 0 Then
                ssql = ssql + " AND upper(a.pt_no) like ?  "
                oOdbcCmd.Parameters.AddWithValue("?", "%" + srchPtNo.ToUpper + "%")
            End If
            If Len(workGroup) > 0 Then
                ssql = ssql + " AND w.wg_code = ?   "
                oOdbcCmd.Parameters.AddWithValue("?", workGroup)
            End If
            ' Unlike the other filters, MHcode is trimmed before the length test, so a Nothing
            ' MHcode throws here and the method returns Nothing.
            If Len(MHcode.Trim) > 0 Then
                ssql = ssql + " AND b.mh_code = ?   "
                oOdbcCmd.Parameters.AddWithValue("?", MHcode.Trim)
            End If
            ' These join conditions come after every optional marker and contain none, so they do
            ' not disturb parameter order. The work group must belong to the result's outlet and
            ' hospital. When no workGroup is given, a test linked to several work groups appears
            ' once per group.
            ssql = ssql + " AND a.tsc_pdcodesub = c.pd_code "
            ssql = ssql + " AND w.wg_code       = wg.wg_code "
            ssql = ssql + " AND wg.ou_code      = a.LABOUTLET "
            ssql = ssql + " AND wg.mh_code      = a.TSC_MHCODE "
            ' Rows come back newest bill date first.
            ssql = ssql + " AND b.mh_code       = d.mh_code order by b.bmd_date desc"

            oOdbcCmd.CommandText = ssql
            Using reader As OleDbDataReader = oOdbcCmd.ExecuteReader()
                odataTableListDeptType.Load(reader)
            End Using

            oOdbcConn.Close()
            Return odataTableListDeptType
        Catch ex As Exception
            oAppSettings.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oOdbcCmd.Dispose()
            oOdbcConn.Dispose()
        End Try

    End Function

End Class
