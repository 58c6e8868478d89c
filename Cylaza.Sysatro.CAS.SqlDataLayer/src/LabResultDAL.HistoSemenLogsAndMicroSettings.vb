' Reads the audit history of histopathology and semen analysis results, and makes sure a default
' no-growth microbiology organism exists, using Oracle SQL sent over OLE DB. Every method opens
' its own connection from the string AppSettings supplies, builds its SQL text, loads the reader
' into a DataTable or reads a single scalar, and disposes the command and connection in Finally.
' The SMN_SLNO column returned by GetSEMENANALYSISLogSerail is the kind of value
' GetSEMENANALYSISLogDetails takes as its only argument. On any exception each method writes a log
' entry tagged with the current request URL and returns Nothing or False, so callers must tell a
' failure apart from an empty result.
Imports System.Data.OleDb
Imports System.Web
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Core.CommonClasses
Imports System.Linq
Partial Public Class LabResultDAL
    'Begin Speciality wise User defined text in result entry screen(AUG2019)
    Public Function GetHistopathologyEditDetails(ByVal BmcSlno As String, TestPdCode As String, MainPdCode As String, BmcCnt As String) As DataTable
        ' Returns the edit history of one histopathology test on one sample as a single
        ' date-ordered table, merging report log rows with result log rows. ACTION is the fixed
        ' 'E' for report log rows and the log's own action code for result rows. Returns an empty
        ' table when neither source matches and Nothing on failure.
        Dim ObjAppSettings As New AppSettings
        Dim db As New OleDbConnection
        Dim cmd As New OleDbCommand
        Dim SqlStr As String = ""
        Dim dtResult As New DataTable

        Try
            db.ConnectionString = ObjAppSettings.GetConnectionString()
            db.Open()
            cmd.Connection = db
            ' The outer select wraps the UNION ALL so that one ORDER BY sorts rows from both
            ' branches. UNION ALL matches columns by position, not name, so both branches must
            ' keep the same column count and order.
            SqlStr &= "SELECT A.*,rownum "
            SqlStr &= "FROM "
            SqlStr &= "  (SELECT B.BMC_SLNO, "
            SqlStr &= "    A.HPC_SLNO, "
            SqlStr &= "    A.HPD_RECVD, "
            SqlStr &= "    A.HPD_REPORTON, "
            SqlStr &= "    A.HPC_HISTORY, "
            SqlStr &= "    A.HPC_CLINICAL, "
            SqlStr &= "    A.HPC_SPECIMEN, "
            SqlStr &= "    A.HPC_MACROSCOPIC, "
            SqlStr &= "    A.HPC_MICROSCOPIC, "
            SqlStr &= "    A.HPC_DIAGNOSIS, "
            SqlStr &= "    A.LAB_NO, "
            SqlStr &= "    A.DONE_BY, "
            SqlStr &= "    A.HPC_DOCTOR, "
            SqlStr &= "    A.HDC_HOSP, "
            SqlStr &= "    A.HDC_ADDITIONAL, "
            SqlStr &= "    A.HDC_COMMENT, "
            SqlStr &= "    A.HDC_COMMENTDETL, "
            SqlStr &= "    A.HPD_EDDATE, "
            SqlStr &= "    A.HPC_EDUSCODE, "
            ' Turns the editor code into a user name. The scalar subquery gives null when no USERS
            ' row matches and raises an error if more than one does.
            SqlStr &= "    (SELECT USC_NAME FROM users WHERE users.us_code=A.HPC_EDUSCODE "
            SqlStr &= "    ) EDUSNAME, "
            SqlStr &= "    A.HPC_OLDUSCODE, "
            SqlStr &= "    B.BMC_CNT, "
            SqlStr &= "    B.PD_CODE, "
            SqlStr &= "    'E' ACTION "
            ' First branch: report log entries joined to their HISTOPATHOLOGY row through
            ' HPC_SLNO, filtered to the sample, count and the test code itself.
            SqlStr &= "  FROM HISTOPATHOLOGY_LOG A, "
            SqlStr &= "    HISTOPATHOLOGY B "
            SqlStr &= "  WHERE A.HPC_SLNO = B.HPC_SLNO "
            SqlStr &= "  AND B.BMC_SLNO   = ? "
            ' OLE DB binds "?" markers by position, not by name, so each AddWithValue sits right
            ' after the SQL fragment that holds its marker. Here the seven values bind in this
            ' order: BmcSlno, BmcCnt, TestPdCode, BmcSlno, BmcCnt, MainPdCode, TestPdCode. Moving
            ' a fragment without its parameter shifts every later value onto the wrong marker.
            cmd.Parameters.AddWithValue("?", BmcSlno.Trim())
            SqlStr &= "  AND B.BMC_CNT    = ? "
            cmd.Parameters.AddWithValue("?", BmcCnt.Trim())
            SqlStr &= "  AND B.PD_CODE    = ? "
            cmd.Parameters.AddWithValue("?", TestPdCode.Trim())
            ' UNION ALL keeps every row from both branches without removing duplicates, so one
            ' edit logged in both tables shows up twice.
            SqlStr &= "  UNION ALL "
            SqlStr &= "  SELECT A.BMC_SLNO, "
            SqlStr &= "    B.HPC_SLNO, "
            ' The second branch fills every report text column with NULL so its rows line up with
            ' the first branch. Only the sample, serial, date, user, count, code and action carry
            ' real values.
            SqlStr &= "    NULL HPD_RECVD , "
            SqlStr &= "    NULL HPD_REPORTON, "
            SqlStr &= "    NULL HPC_HISTORY, "
            SqlStr &= "    NULL HPC_CLINICAL, "
            SqlStr &= "    NULL HPC_SPECIMEN, "
            SqlStr &= "    NULL HPC_MACROSCOPIC, "
            SqlStr &= "    NULL HPC_MICROSCOPIC, "
            SqlStr &= "    NULL HPC_DIAGNOSIS, "
            SqlStr &= "    NULL LAB_NO, "
            SqlStr &= "    NULL DONE_BY, "
            SqlStr &= "    NULL HPC_DOCTOR, "
            SqlStr &= "    NULL HDC_HOSP, "
            SqlStr &= "    NULL HDC_ADDITIONAL, "
            SqlStr &= "    NULL HDC_COMMENT, "
            SqlStr &= "    NULL HDC_COMMENTDETL, "
            ' Aliasing the result log date as HPD_EDDATE lets the final ORDER BY sort both kinds
            ' of row together. For example, a result edit on day 3 comes before a report edit on
            ' day 5. Oracle places null dates last in ascending order.
            SqlStr &= "    A.TSD_EDDATE HPD_EDDATE, "
            SqlStr &= "    A.TSC_EDUSCODE HPC_EDUSCODE, "
            SqlStr &= "    (SELECT USC_NAME FROM users WHERE users.us_code=A.TSC_EDUSCODE "
            SqlStr &= "    ) EDUSNAME, "
            SqlStr &= "    NULL HPC_OLDUSCODE, "
            SqlStr &= "    A.BMC_CNT, "
            SqlStr &= "    A.PD_CODE, "
            SqlStr &= "    A.TSC_ACTION ACTION "
            ' Second branch: TESTRESULT_LOG rows where MainPdCode is the main code and TestPdCode
            ' the sub code, restricted to action 'C'. They are joined to HISTOPATHOLOGY on sample,
            ' count and the main code, and that row supplies HPC_SLNO. With no matching
            ' HISTOPATHOLOGY row, this branch yields nothing even when log rows exist.
            SqlStr &= "  FROM TESTRESULT_LOG A , "
            SqlStr &= "    HISTOPATHOLOGY B "
            SqlStr &= "  WHERE A.BMC_SLNO    = ? "
            cmd.Parameters.AddWithValue("?", BmcSlno.Trim())
            SqlStr &= "  AND A.BMC_CNT       = ? "
            cmd.Parameters.AddWithValue("?", BmcCnt.Trim())
            SqlStr &= "  AND A.PD_CODE       = ? "
            cmd.Parameters.AddWithValue("?", MainPdCode.Trim())
            SqlStr &= "  AND A.TSC_PDCODESUB = ? "
            cmd.Parameters.AddWithValue("?", TestPdCode.Trim())
            SqlStr &= "  AND A.TSC_ACTION = 'C' "
            SqlStr &= "  AND A.BMC_SLNO   = B.BMC_SLNO "
            SqlStr &= "  AND A.BMC_CNT    = B.BMC_CNT "
            SqlStr &= "  AND A.PD_CODE    = B.PD_CODE "
            SqlStr &= "  ) A "
            SqlStr &= "ORDER BY HPD_EDDATE ASC"
            cmd.CommandText = SqlStr
            ' DataTable.Load builds the columns from the reader's schema, so the column names are
            ' the SQL aliases above.
            Using objReader As OleDbDataReader = cmd.ExecuteReader()
                dtResult.Load(objReader)
            End Using
            db.Close()
            Return dtResult
        Catch ex As Exception
            ' The log message is built from the declaring type, the method name, the exception
            ' message and the request's RawUrl, so this logging expects an active HTTP request.
            ObjAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            ' Finally runs after a Return in Try or Catch, so the command and connection are
            ' disposed on every path. Disposing the connection also closes it when an exception
            ' skipped the Close call.
            cmd.Dispose()
            db.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns the SMN_SLNO of each semen analysis that matches the sample, test code and count and
    ''' also has a TESTRESULT row with the same sample and count whose TSC_PDCODESUB equals the
    ''' analysis PD_CODE. If several TESTRESULT rows match, the serial repeats once per match. With
    ''' no match the table is empty.
    ''' </summary>
    Public Function GetSEMENANALYSISLogSerail(ByVal BmcSlno As String, PdCode As String, BmcCnt As String) As DataTable
        Dim ObjAppSettings As New AppSettings
        Dim db As New OleDbConnection
        Dim cmd As New OleDbCommand
        Dim SqlStr As String = ""
        Dim dtResult As New DataTable

        Try
            db.ConnectionString = ObjAppSettings.GetConnectionString()
            db.Open()
            cmd.Connection = db

            SqlStr = "SELECT SMN_SLNO "
            SqlStr &= "FROM SEMENANALYSIS, "
            SqlStr &= "  TESTRESULT "
            SqlStr &= "WHERE TESTRESULT.BMC_SLNO   =SEMENANALYSIS.BMC_SLNO "
            SqlStr &= "AND TESTRESULT.TSC_PDCODESUB=SEMENANALYSIS.PD_CODE "
            SqlStr &= "AND TESTRESULT.BMC_CNT      =SEMENANALYSIS.BMC_CNT "
            SqlStr &= "AND SEMENANALYSIS.BMC_SLNO  =? "
            ' The VB Trim function turns Nothing into an empty string, whereas the String.Trim
            ' calls in the histopathology method would throw on Nothing.
            cmd.Parameters.AddWithValue("?", Trim(BmcSlno))
            SqlStr &= "AND SEMENANALYSIS.PD_CODE   =? "
            cmd.Parameters.AddWithValue("?", Trim(PdCode))
            SqlStr &= "AND SEMENANALYSIS.BMC_CNT   =? "
            cmd.Parameters.AddWithValue("?", Trim(BmcCnt))
            cmd.CommandText = SqlStr
            Using objReader As OleDbDataReader = cmd.ExecuteReader()
                dtResult.Load(objReader)
            End Using
            db.Close()
            Return dtResult
        Catch ex As Exception
            ObjAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            db.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns every logged version of one semen analysis followed by its current version, with
    ''' codes replaced by readable names. Returns Nothing on failure.
    ''' </summary>
    Public Function GetSEMENANALYSISLogDetails(Optional ByVal SMNSLNO As String = "") As DataTable
        Dim ObjAppSettings As New AppSettings
        Dim db As New OleDbConnection
        Dim cmd As New OleDbCommand
        Dim SqlStr As String = ""
        Dim dtResult As New DataTable

        Try
            db.ConnectionString = ObjAppSettings.GetConnectionString()
            db.Open()
            cmd.Connection = db
            ' The outer select replaces codes with descriptions: TESTCODE from PRODESCRIPTION,
            ' DONEBY from LABTECHNICIAN, and the three user codes from USERS. Each keeps its code
            ' column name, so callers read a user name under ENUSCODE, for example.
            SqlStr = "SELECT SMN_SLNO, "
            SqlStr &= "  (SELECT PDC_DESC FROM PRODESCRIPTION WHERE PRODESCRIPTION.PD_CODE= TESTCODE "
            SqlStr &= "  ) TESTNAME , "
            SqlStr &= "  ETDATE, "
            SqlStr &= "  EDDATE, "
            SqlStr &= "  CHKDATE, "
            SqlStr &= "  PROV_DIAG, "
            SqlStr &= "  SMN_COLLCTDT, "
            SqlStr &= "  SMN_EXAMNDT, "
            SqlStr &= "  COLOUR, "
            SqlStr &= "  ODOUR, "
            SqlStr &= "  LIQUIFICATION, "
            SqlStr &= "  VOLUME, "
            SqlStr &= "  VISCOSITY, "
            SqlStr &= "  REACTION, "
            SqlStr &= "  ACT_MOTLE_FIRST, "
            SqlStr &= "  ACT_MOTLE_SECOND,MOD_MOTLE_FIRST,MOD_MOTLE_SECOND, "
            SqlStr &= "  SLUG_MOTLE_FIRST, "
            SqlStr &= "  SLUG_MOTLE_SECOND, "
            SqlStr &= "  NON_MOTLE_FIRST, "
            SqlStr &= "  NON_MOTLE_SECOND, "
            SqlStr &= "  NORMAL_FORMS, "
            SqlStr &= "  NORMFROM_RANGE, "
            SqlStr &= "  ABNORMAL_FORMS, "
            SqlStr &= "  ABNORMFROM_RANGE, "
            SqlStr &= "  GIANT_HEAD, "
            SqlStr &= "  DOUBLE_HEAD, "
            SqlStr &= "  MICRO_HEAD, "
            SqlStr &= "  LONG_NECK, "
            SqlStr &= "  LONG_BIFID_TAIL, "
            SqlStr &= "  PUS_CELLS, "
            SqlStr &= "  PUC_CELLS_UNIT, "
            SqlStr &= "  PUC_CELLS_NORMAL, "
            SqlStr &= "  RBCS, "
            SqlStr &= "  RBCS_UNIT, "
            SqlStr &= "  RBCS_NORMAL, "
            SqlStr &= "  PARASITES, "
            SqlStr &= "  PARASITES_UNIT, "
            SqlStr &= "  PARASITES_NORMAL, "
            SqlStr &= "  EPITH_CELLS, "
            SqlStr &= "  EPITH_CELLS_UNIT, "
            SqlStr &= "  EPITH_CELLS_NORMAL, "
            SqlStr &= "  IMMATURE_CELLS, "
            SqlStr &= "  APPROX_SPERM, "
            SqlStr &= "  APRX_SPERM_UNIT, "
            SqlStr &= "  APRX_SPERM_NORMAL, "
            SqlStr &= "  ABS_SPERM_COUNT, "
            SqlStr &= "  ABS_SPERM_UNIT, "
            SqlStr &= "  ABS_SPERM_NORMAL, "
            SqlStr &= "  FRUCT_ESTIMATION, "
            SqlStr &= "  FRUCT_ESTIMATION_NORMAL, "
            SqlStr &= "  SMN_COMMENTS, "
            SqlStr &= "  CLINIC_DETLS, "
            SqlStr &= "  (SELECT LTC_DESC FROM LABTECHNICIAN WHERE LT_CODE= DONEBY "
            SqlStr &= "  ) DONEBY, "
            SqlStr &= "  (SELECT USC_NAME FROM USERS WHERE US_CODE=ENUSCODE "
            SqlStr &= "  ) ENUSCODE, "
            SqlStr &= "  (SELECT USC_NAME FROM USERS WHERE US_CODE=EDUSCODE "
            SqlStr &= "  ) EDUSCODE, "
            SqlStr &= "  (SELECT USC_NAME FROM USERS WHERE US_CODE=CHKUSCODE "
            SqlStr &= "  ) CHKUSCODE "
            SqlStr &= "FROM "
            SqlStr &= "  (SELECT SMN_SLNO, "
            ' The same trimmed SMNSLNO binds all four markers, so their order does not change the
            ' values bound. Even so, every marker added needs its own AddWithValue call or the
            ' count will not match. Log rows take their test code from the current SEMENANALYSIS
            ' row with that serial.
            SqlStr &= "    ( SELECT PD_CODE FROM SEMENANALYSIS WHERE SMN_SLNO=? "
            cmd.Parameters.AddWithValue("?", Trim(SMNSLNO))
            SqlStr &= "    ) TESTCODE, "
            SqlStr &= "    SMD_ENTDATE ETDATE, "
            SqlStr &= "    SMD_EDDATE EDDATE, "
            SqlStr &= "    SMD_CHECKDATE CHKDATE, "
            SqlStr &= "    SMC_CHECKUSCODE CHKUSCODE, "
            ' For log rows the entering user comes from SMC_OLDUSCODE. The current row uses
            ' SEMENANALYSIS.US_CODE instead.
            SqlStr &= "    SMC_OLDUSCODE ENUSCODE, "
            SqlStr &= "    SMC_EDUSCODE EDUSCODE, "
            SqlStr &= "    PROV_DIAG, "
            SqlStr &= "    SMN_COLLCTDT, "
            SqlStr &= "    SMN_EXAMNDT, "
            SqlStr &= "    COLOUR, "
            SqlStr &= "    ODOUR, "
            SqlStr &= "    LIQUIFICATION, "
            SqlStr &= "    VOLUME, "
            SqlStr &= "    VISCOSITY, "
            SqlStr &= "    REACTION, "
            SqlStr &= "    ACT_MOTLE_FIRST, "
            SqlStr &= "    ACT_MOTLE_SECOND,MOD_MOTLE_FIRST,MOD_MOTLE_SECOND, "
            SqlStr &= "    SLUG_MOTLE_FIRST, "
            SqlStr &= "    SLUG_MOTLE_SECOND, "
            SqlStr &= "    NON_MOTLE_FIRST, "
            SqlStr &= "    NON_MOTLE_SECOND, "
            SqlStr &= "    NORMAL_FORMS, "
            SqlStr &= "    NORMFROM_RANGE, "
            SqlStr &= "    ABNORMAL_FORMS, "
            SqlStr &= "    ABNORMFROM_RANGE, "
            SqlStr &= "    GIANT_HEAD, "
            SqlStr &= "    DOUBLE_HEAD, "
            SqlStr &= "    MICRO_HEAD, "
            SqlStr &= "    LONG_NECK, "
            SqlStr &= "    LONG_BIFID_TAIL, "
            SqlStr &= "    PUS_CELLS, "
            SqlStr &= "    PUC_CELLS_UNIT, "
            SqlStr &= "    PUC_CELLS_NORMAL, "
            SqlStr &= "    RBCS, "
            SqlStr &= "    RBCS_UNIT, "
            SqlStr &= "    RBCS_NORMAL, "
            SqlStr &= "    PARASITES, "
            SqlStr &= "    PARASITES_UNIT, "
            SqlStr &= "    PARASITES_NORMAL, "
            SqlStr &= "    EPITH_CELLS, "
            SqlStr &= "    EPITH_CELLS_UNIT, "
            SqlStr &= "    EPITH_CELLS_NORMAL, "
            SqlStr &= "    IMMATURE_CELLS, "
            SqlStr &= "    APPROX_SPERM, "
            SqlStr &= "    APRX_SPERM_UNIT, "
            SqlStr &= "    APRX_SPERM_NORMAL, "
            SqlStr &= "    ABS_SPERM_COUNT, "
            SqlStr &= "    ABS_SPERM_UNIT, "
            SqlStr &= "    ABS_SPERM_NORMAL, "
            SqlStr &= "    FRUCT_ESTIMATION, "
            SqlStr &= "    FRUCT_ESTIMATION_NORMAL, "
            SqlStr &= "    SMN_COMMENTS, "
            SqlStr &= "    CLINIC_DETLS, "
            ' DONEBY for log rows comes from the TESTRESULT row matched to the current analysis.
            ' As a scalar subquery it must return at most one row. Otherwise Oracle raises an
            ' error, the Catch logs it, and the method returns Nothing.
            SqlStr &= "    (SELECT TESTRESULT.LT_CODE "
            SqlStr &= "    FROM TESTRESULT, "
            SqlStr &= "      SEMENANALYSIS "
            SqlStr &= "    WHERE TESTRESULT.BMC_SLNO     =SEMENANALYSIS.BMC_SLNO "
            SqlStr &= "    AND TESTRESULT.TSC_PDCODESUB  =SEMENANALYSIS.PD_CODE "
            SqlStr &= "    AND TESTRESULT.BMC_CNT        =SEMENANALYSIS.BMC_CNT "
            SqlStr &= "    AND SEMENANALYSIS_LOG.SMN_SLNO=SEMENANALYSIS_LOG.SMN_SLNO "
            SqlStr &= "    AND SEMENANALYSIS.SMN_SLNO    = ? "
            cmd.Parameters.AddWithValue("?", Trim(SMNSLNO))
            SqlStr &= "    ) DONEBY, "
            ' SEQ is 1 for log rows and 2 for the current row, and the final ORDER BY SEQ, ETDATE
            ' lists all log rows oldest entry first, then the current row last whatever its date.
            ' For example, log entries from day 2 and day 9 and a current row from day 1 come out
            ' as day 2, day 9, current.
            SqlStr &= "    1 SEQ "
            SqlStr &= "  FROM SEMENANALYSIS_LOG "
            SqlStr &= "  WHERE SMN_SLNO = ? "
            cmd.Parameters.AddWithValue("?", Trim(SMNSLNO))
            SqlStr &= "  UNION ALL "
            SqlStr &= "  SELECT SMN_SLNO, "
            SqlStr &= "    SEMENANALYSIS.PD_CODE TESTCODE, "
            SqlStr &= "    SMN_DATE ETDATE, "
            ' The current row has no edit date or editor, so it gets a typed null and an empty
            ' string. The cast keeps the union's EDDATE column a DATE.
            SqlStr &= "    CAST(NULL AS DATE) EDDATE, "
            SqlStr &= "    TSD_CHECKDATE CHKDATE, "
            SqlStr &= "    TSC_CHEKUSCODE CHKUSCODE, "
            SqlStr &= "    SEMENANALYSIS.US_CODE ENUSCODE, "
            SqlStr &= "    '' EDUSCODE, "
            SqlStr &= "    PROV_DIAG, "
            SqlStr &= "    SMN_COLLCTDT, "
            SqlStr &= "    SMN_EXAMNDT, "
            SqlStr &= "    COLOUR, "
            SqlStr &= "    ODOUR, "
            SqlStr &= "    LIQUIFICATION, "
            SqlStr &= "    VOLUME, "
            SqlStr &= "    VISCOSITY, "
            SqlStr &= "    REACTION, "
            SqlStr &= "    ACT_MOTLE_FIRST, "
            SqlStr &= "    ACT_MOTLE_SECOND,MOD_MOTLE_FIRST,MOD_MOTLE_SECOND, "
            SqlStr &= "    SLUG_MOTLE_FIRST, "
            SqlStr &= "    SLUG_MOTLE_SECOND, "
            SqlStr &= "    NON_MOTLE_FIRST, "
            SqlStr &= "    NON_MOTLE_SECOND, "
            SqlStr &= "    NORMAL_FORMS, "
            SqlStr &= "    NORMFROM_RANGE, "
            SqlStr &= "    ABNORMAL_FORMS, "
            SqlStr &= "    ABNORMFROM_RANGE, "
            SqlStr &= "    GIANT_HEAD, "
            SqlStr &= "    DOUBLE_HEAD, "
            SqlStr &= "    MICRO_HEAD, "
            SqlStr &= "    LONG_NECK, "
            SqlStr &= "    LONG_BIFID_TAIL, "
            SqlStr &= "    PUS_CELLS, "
            SqlStr &= "    PUC_CELLS_UNIT, "
            SqlStr &= "    PUC_CELLS_NORMAL, "
            SqlStr &= "    RBCS, "
            SqlStr &= "    RBCS_UNIT, "
            SqlStr &= "    RBCS_NORMAL, "
            SqlStr &= "    PARASITES, "
            SqlStr &= "    PARASITES_UNIT, "
            SqlStr &= "    PARASITES_NORMAL, "
            SqlStr &= "    EPITH_CELLS, "
            SqlStr &= "    EPITH_CELLS_UNIT, "
            SqlStr &= "    EPITH_CELLS_NORMAL, "
            SqlStr &= "    IMMATURE_CELLS, "
            SqlStr &= "    APPROX_SPERM, "
            SqlStr &= "    APRX_SPERM_UNIT, "
            SqlStr &= "    APRX_SPERM_NORMAL, "
            SqlStr &= "    ABS_SPERM_COUNT, "
            SqlStr &= "    ABS_SPERM_UNIT, "
            SqlStr &= "    ABS_SPERM_NORMAL, "
            SqlStr &= "    FRUCT_ESTIMATION, "
            SqlStr &= "    FRUCT_ESTIMATION_NORMAL, "
            SqlStr &= "    SMN_COMMENTS, "
            SqlStr &= "    CLINIC_DETLS, "
            ' The current row takes DONEBY straight from its joined TESTRESULT row. Because this
            ' is an inner join, the current row drops out when no TESTRESULT row matches.
            SqlStr &= "    TESTRESULT.LT_CODE DONEBY, "
            SqlStr &= "    2 SEQ "
            SqlStr &= "  FROM SEMENANALYSIS, "
            SqlStr &= "    TESTRESULT "
            SqlStr &= "  WHERE SMN_SLNO              = ? "
            cmd.Parameters.AddWithValue("?", Trim(SMNSLNO))
            SqlStr &= "  AND TESTRESULT.BMC_SLNO     =SEMENANALYSIS.BMC_SLNO "
            SqlStr &= "  AND TESTRESULT.TSC_PDCODESUB=SEMENANALYSIS.PD_CODE "
            SqlStr &= "  AND TESTRESULT.BMC_CNT      =SEMENANALYSIS.BMC_CNT "
            SqlStr &= "  ) "
            SqlStr &= "ORDER BY SEQ, "
            SqlStr &= "  ETDATE"
            cmd.CommandText = SqlStr
            Using objReader As OleDbDataReader = cmd.ExecuteReader()
                dtResult.Load(objReader)
            End Using
            db.Close()
            Return dtResult
        Catch ex As Exception
            ObjAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            db.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Makes sure the code 'NGRO' exists in ORGANISMGROUP and in ORGANISM, inserting any missing
    ''' row as 'NO GROWTH' stamped with the session user code and SYSDATE. It has no declared return
    ''' type, so it returns Object holding True or False. When both rows already exist it inserts
    ''' nothing and returns True.
    ''' </summary>
    Public Function SaveMicrobiologySettings()
        Dim ObjAppSettings As New AppSettings
        Dim objFun As New ClassDbFunctions
        Dim db As New OleDbConnection
        Dim cmd As New OleDbCommand
        Dim transaction As OleDbTransaction = Nothing
        Dim SqlStr As String = ""
        Dim strErr As String = ""
        Try
            db.ConnectionString = ObjAppSettings.GetConnectionString()
            db.Open()
            cmd.Connection = db
            'Create NGRO for Organism group if not there
            Dim DTorgGrp As New DataTable
            ' Both existence checks run on the shared command before the transaction starts, and
            ' neither uses parameters.
            SqlStr = "SELECT * FROM ORGANISMGROUP where OG_CODE='NGRO'"
            cmd.CommandText = SqlStr
            Using objReader As OleDbDataReader = cmd.ExecuteReader()
                DTorgGrp.Load(objReader)
            End Using
            'Create NGRO for Organism if not there
            Dim DTOrg As New DataTable
            SqlStr = "SELECT * FROM ORGANISM where OR_CODE='NGRO'"
            cmd.CommandText = SqlStr
            Using objReader As OleDbDataReader = cmd.ExecuteReader()
                DTOrg.Load(objReader)
            End Using
            ' The transaction starts after the reads. cmd.Transaction must be set because ADO.NET
            ' rejects commands on a connection with a pending local transaction unless they carry
            ' it. The two inserts commit together or roll back together.
            transaction = db.BeginTransaction()
            cmd.Transaction = transaction
            ' The group row is inserted before the organism row, which refers to group code 'NGRO'
            ' through OG_CODE.
            If DTorgGrp.Rows.Count <= 0 Then
                SqlStr = "INSERT "
                SqlStr &= "INTO ORGANISMGROUP "
                SqlStr &= "  ( "
                SqlStr &= "    OG_CODE, "
                SqlStr &= "    OGC_DESC, "
                SqlStr &= "    OGC_ALIAS, "
                SqlStr &= "    OGC_STATUS, "
                SqlStr &= "    US_CODE, "
                SqlStr &= "    OGD_EDDATE "
                SqlStr &= "  ) "
                SqlStr &= "  VALUES "
                SqlStr &= "  ( "
                SqlStr &= "    'NGRO', "
                SqlStr &= "    'NO GROWTH', "
                SqlStr &= "    'NG', "
                SqlStr &= "    'Y', "
                SqlStr &= "    ?, "
                ' The command object is reused, so its parameters are cleared first. If the group
                ' insert's value were left in place, the organism insert would carry two values
                ' for its single marker.
                cmd.Parameters.Clear()
                ' Concatenating with "" makes a missing session entry bind as an empty string
                ' instead of Nothing.
                cmd.Parameters.AddWithValue("?", "" & HttpContext.Current.Session("UserCode"))
                SqlStr &= "    SYSDATE "
                SqlStr &= "  )"
                cmd.CommandText = SqlStr
                cmd.ExecuteNonQuery()
            End If
            If DTOrg.Rows.Count <= 0 Then
                SqlStr = "INSERT "
                SqlStr &= "INTO ORGANISM "
                SqlStr &= "  ( "
                SqlStr &= "    OR_CODE, "
                SqlStr &= "    ORC_DESC, "
                SqlStr &= "    ORC_ALIAS, "
                SqlStr &= "    ORC_STATUS, "
                SqlStr &= "    US_CODE, "
                SqlStr &= "    ORD_EDDATE, "
                SqlStr &= "    OG_CODE "
                SqlStr &= "  ) "
                SqlStr &= "  VALUES "
                SqlStr &= "  ( "
                SqlStr &= "    'NGRO', "
                SqlStr &= "    'NO GROWTH', "
                SqlStr &= "    'ND', "
                SqlStr &= "    'Y', "
                SqlStr &= "    ?, "
                cmd.Parameters.Clear()
                cmd.Parameters.AddWithValue("?", "" & HttpContext.Current.Session("UserCode"))
                SqlStr &= "    sysdate, "
                SqlStr &= "    'NGRO' "
                SqlStr &= "  )"
                cmd.CommandText = SqlStr
                cmd.ExecuteNonQuery()
            End If
            transaction.Commit()
            db.Close()
            Return True
        Catch ex As Exception
            ' Rollback undoes whichever insert already ran. If the failure came before
            ' BeginTransaction, transaction is still Nothing and only the log entry is written.
            If transaction IsNot Nothing Then transaction.Rollback()
            ObjAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            cmd.Dispose()
            db.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns MHC_LBMICROMICTYPE for the given hospital code, with NVL turning a null column into
    ''' '0'. ExecuteScalar reads the first column of the first row, so if several rows match only
    ''' the first counts. Returns Nothing on failure.
    ''' </summary>
    Public Function GetMicTypeFormat(MhCode As String) As String
        Dim ObjAppSettings As New AppSettings
        Dim objFun As New ClassDbFunctions
        Dim db As New OleDbConnection
        Dim cmd As New OleDbCommand
        Dim transaction As OleDbTransaction = Nothing
        Dim SqlStr As String = ""
        Dim strErr As String = ""
        Try
            db.ConnectionString = ObjAppSettings.GetConnectionString()
            db.Open()
            cmd.Connection = db
            SqlStr = "SELECT NVL(MHC_LBMICROMICTYPE,'0') FROM MULTIHOSPITAL WHERE MH_CODE=?"
            cmd.Parameters.AddWithValue("?", "" & MhCode)
            cmd.CommandText = SqlStr
            ' Returning from inside Try skips any explicit Close, but the Finally block still
            ' disposes the connection, which closes it.
            Return CStr(cmd.ExecuteScalar)
        Catch ex As Exception
            If transaction IsNot Nothing Then transaction.Rollback()
            ObjAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            db.Dispose()
        End Try
    End Function
    'End Speciality wise User defined text in result entry screen(AUG2019)
End Class
