' Reads laboratory results from an Oracle database through OLE DB so they can be printed: general
' test results, differential-count results, a per-hospital page-break flag, and microbiology
' master data. Each public function opens its own connection from AppSettings, sets sClinicalUser,
' builds the SQL text by concatenation, runs it and returns a DataTable (or a string). On any
' exception it logs through AppSettings and returns Nothing. Comma-separated list arguments go
' through BindInList, which adds positional "?" parameters to the command while it builds the
' placeholder text. The BindInList calls must therefore happen in the same order as their
' placeholders appear in the final SQL. Single-value keys are embedded as quoted literals with
' apostrophes doubled.
Imports System.Data
Imports System.Data.OleDb
Imports Cylaza.Sysatro.CAS.Core

Partial Public Class LabResultDAL

#Region "Variable Declarations"

#End Region

    ''' <summary>
    ''' Returns the entered result rows of one bill serial for the listed counts, test codes and
    ''' sub-codes, together with group, description, sample type and patient sex. The rows come back
    ''' in print order. bmccnt, pdcode and pdcodesub are lists in BindInList format, such as
    ''' "'A1','B2'", while bmcslno is one value. Returns Nothing if the query or the list parsing
    ''' fails.
    ''' </summary>
    Public Function GetResult(ByVal bmcslno As String, ByVal bmccnt As String, ByVal pdcode As String, ByVal pdcodesub As String, Optional ByVal FromPrint As String = "N") As DataTable
        Dim objAppSettings As New AppSettings
        Dim oleDBConnection As New System.Data.OleDb.OleDbConnection
        Dim oleDBCommand As New System.Data.OleDb.OleDbCommand()
        Dim dt As New DataTable
        Dim commandText As String = ""
        Dim sOrderBy As String = ""

        Try
            oleDBConnection.ConnectionString = objAppSettings.GetConnectionString()
            oleDBConnection.Open()
            ' Sets the class-level sClinicalUser on every call, before any SQL runs, so it holds a
            ' value even when the query later fails.
            sClinicalUser = objAppSettings.GetClinicalUser()
            oleDBCommand.Connection = oleDBConnection

            commandText = " SELECT TESTRESULT.BMC_SLNO, "
            commandText += "       TESTRESULT.BMC_CNT, "
            commandText += "       TESTRESULT.PD_CODE, "
            commandText += "       TESTRESULT.TSC_PDCODESUB, "
            commandText += "       TESTRESULT.TSC_UNITS, "
            commandText += "       TESTRESULT.TSC_RESULT, "
            commandText += "       TESTRESULT.TSN_RESULT, "
            commandText += "       TESTRESULT.TSC_NORMAL, "
            commandText += "       TESTRESULT.TSN_FROM_NORM, "
            commandText += "       TESTRESULT.TSN_TO_NORM, "
            commandText += "       TESTRESULT.LT_CODE, "
            commandText += "       TESTRESULT.TSC_ENTERED, "
            commandText += "       TESTRESULT.TSC_CHECKED, "
            commandText += "       TESTRESULT.TSC_PRINTED, "
            commandText += "       TESTRESULT.TSC_PREPUSCODE, "
            commandText += "       TESTRESULT.TSC_CHEKUSCODE, "
            commandText += "       TESTRESULT.TSD_ENTDATE, "
            commandText += "       TESTRESULT.TSC_COMP, "
            commandText += "       PROGROUP.PGC_DESC, "
            commandText += "       PRODESCRIPTION.PDC_DESC, "
            ' The effective report type is the result's own PDC_TESTREPTYPE when it is set,
            ' otherwise the test description's PDC_REPTYPE. For example, a null result type
            ' becomes '-' and picks up the description's type. The same expression is repeated in
            ' the WHERE filter below.
            commandText += "       DECODE (NVL (TESTRESULT.PDC_TESTREPTYPE, '-'), "
            commandText += "               '-', PRODESCRIPTION.PDC_REPTYPE, "
            commandText += "               TESTRESULT.PDC_TESTREPTYPE) "
            commandText += "          PRODESCRIPTION_PDC_REPTYPE, "
            commandText += "       NVL(TESTRESULT.TDC_RESULTFLAG,'N') TDC_RESULTFLAG, "
            commandText += "       TESTRESULT.BDC_FILMNO, "
            commandText += "       TESTRESULT.XRD_TOTCNT, "
            commandText += "       TESTRESULT.BMD_COLL, "
            commandText += "       PRODESCRIPTION.PDC_PRINT, "
            commandText += "       TESTRESULT.TESTREMARKS, "
            commandText += "       TESTRESULT.SMC_SLNO, "
            ' TRUNC drops the fraction toward zero, so 12.7 gives 12 and -3.4 gives -3.
            commandText += "       TRUNC (TSN_RESULT) NUMRESULT, "
            ' Position within the group is the first non-null of the result's TGN_NO, the
            ' description's PDN_ORDER or the group's PGN_ORDER. Only when all three are null does
            ' it fall back to a running number 1, 2, 3… among rows with the same group
            ' description.
            commandText += "       NVL(COALESCE(TESTRESULT.TGN_NO, PRODESCRIPTION.PDN_ORDER, PROGROUP.PGN_ORDER),ROW_NUMBER() OVER (PARTITION BY PROGROUP.PGC_DESC ORDER BY PROGROUP.PGC_DESC ASC)) TGN_NO,"
            ' These raw orders are returned with 0 in place of null. The ORDER BY sorts on these
            ' aliases, so rows with no order value sort first.
            commandText += "       NVL (TESTRESULT.TGN_NO, 0) TESTRESULTTGN_NO, "
            commandText += "       NVL (PROGROUP.PGN_ORDER, 0) PGN_ORDER, "
            commandText += "       NVL (PRODESCRIPTION.PDN_ORDER, 0) PDN_ORDER, "
            commandText += "       TSC_MAIN_PDCODESUB, "
            commandText += "       PROGROUP.PG_CODE, "
            ' IMAGENUMBER and RPC_DETAILS1 are fixed values that are the same in every row, so the
            ' table has the same columns as other result queries.
            commandText += "       0 IMAGENUMBER, "
            commandText += "       '' RPC_DETAILS1, "
            commandText += "       NVL (TESTRESULT.TSC_DOUBLEVERIFICATION, 'N') TSC_DOUBLEVERIFICATION, "
            commandText += "       TESTRESULT.TSC_ADVICE, "
            commandText += "       TESTRESULT.TSC_METHOD, "
            commandText += "       TESTRESULT.TSC_INTERPRETATION, "
            commandText += "       TESTRESULT.TSC_TESTGROUPREMARK PDC_RESULTREMARK, "
            commandText += "       NVL (TESTRESULT.TSC_RESULTSYMBOL, ' ') TSC_RESULTSYMBOL, "
            commandText += "       NVL (TESTRESULT.TSC_RESULTHIDE, 'N') TSC_RESULTHIDE,TSC_NORMTYPE,  "
            ' The two scalar subqueries give the print name of the test and of its main sub-code,
            ' falling back to the description when PDC_PRINT is null. Null panic and pattern-type
            ' flags default to 'N' and 'NO'.
            commandText += "       NVL (TTC_PTTYPE, 'NO') TTC_PTTYPE,(SELECT NVL(PRODESCRIPTION.PDC_PRINT,PRODESCRIPTION.PDC_DESC) FROM PRODESCRIPTION WHERE PRODESCRIPTION.PD_CODE=TESTRESULT.PD_CODE ) TESTGROUPRESULT,(SELECT NVL(PRODESCRIPTION.PDC_PRINT,PRODESCRIPTION.PDC_DESC) FROM PRODESCRIPTION WHERE PRODESCRIPTION.PD_CODE=TESTRESULT.TSC_MAIN_PDCODESUB ) TESTSUBGROUPRESULT,NVL(TSC_PANIC,'N') TSC_PANIC,PANIC_FROM,PANIC_TO ,"
            ' The interpretation flag is looked up for this test in the bill's hospital
            ' (BILLDETL.MH_CODE) and becomes 'N' when there is no row.
            commandText += "       NVL((SELECT PDC_INTERPRETATION FROM VW_PRODESCRIPTION WHERE VW_PRODESCRIPTION.PD_CODE=PRODESCRIPTION.PD_CODE AND VW_PRODESCRIPTION.MH_CODE=BILLDETL.MH_CODE),'N') PDC_INTERPRETATIONSTATUS,NVL(PDC_RESULTROUND,'N') PDC_RESULTROUND , "
            ' Decimal places for rounding. Null gives 3. 0 with PDC_RESULTROUND 'Y' stays 0. 0
            ' without 'Y' gives 3. Any other value is kept. For example, (N,0) gives 3, (Y,0)
            ' gives 0, and (N,2) gives 2.
            commandText += "  (CASE WHEN PDN_RESULTROUND IS NULL THEN 3 WHEN NVL(PDC_RESULTROUND, 'N') ='Y' AND PDN_RESULTROUND = 0 THEN PDN_RESULTROUND WHEN PDN_RESULTROUND = 0 THEN 3 ELSE PDN_RESULTROUND END) PDN_RESULTROUND,"
            ' MAINPDCODEORDER is the TESTGROUP position of the main sub-code inside this test, or,
            ' when there is no such group row, the main sub-code's own PDN_ORDER. PDCODEORDER is
            ' the test's own PDN_ORDER.
            commandText += " SAMPLETYPE.SMC_DESC,NVL((SELECT NVL(TESTGROUP.TGN_NO,0) FROM   TESTGROUP WHERE  TESTGROUP.TG_PDCODE = TESTRESULT.TSC_MAIN_PDCODESUB AND TESTGROUP.PD_CODE= TESTRESULT.PD_CODE),(SELECT NVL(PRODESCRIPTION.PDN_ORDER,0) FROM   PRODESCRIPTION WHERE  PRODESCRIPTION.PD_CODE = TESTRESULT.TSC_MAIN_PDCODESUB)) MAINPDCODEORDER,(SELECT NVL(PRODESCRIPTION.PDN_ORDER,0) FROM   PRODESCRIPTION WHERE  PRODESCRIPTION.PD_CODE = TESTRESULT.PD_CODE) PDCODEORDER,NVL(TSC_ABNORMAL,'N') TSC_ABNORMAL,BILLMAST.PTC_SEX ,nvl(TSC_MACHINERESULT,'N') TSC_MACHINERESULT"
            commandText += "  FROM TESTRESULT, "
            commandText += "       PRODESCRIPTION, "
            commandText += "       PROGROUP, "
            commandText += "       BILLDETL, "
            commandText += "       TESTGROUP,SAMPLETYPE,BILLMAST "
            ' The inner joins to BILLDETL, BILLMAST, PRODESCRIPTION and PROGROUP drop any result
            ' that lacks a bill line, bill header, sub-code description or group.
            commandText += " WHERE     TESTRESULT.BMC_SLNO = BILLDETL.BMC_SLNO "
            commandText += "       AND BILLMAST.BMC_SLNO = BILLDETL.BMC_SLNO "
            commandText += "       AND TESTRESULT.PD_CODE = BILLDETL.PD_CODE "
            commandText += "       AND TESTRESULT.BMC_CNT = BILLDETL.BMC_CNT "
            commandText += "       AND TESTRESULT.TSC_PDCODESUB = PRODESCRIPTION.PD_CODE "
            ' The (+) outer joins keep a result even when its sample type or its TESTGROUP row is
            ' missing. The looked-up columns then come back null.
            commandText += "       AND PRODESCRIPTION.SM_CODE = SAMPLETYPE.SM_CODE(+) "
            commandText += "       AND PROGROUP.PG_CODE = TESTRESULT.PG_CODE "
            commandText += "       AND TESTGROUP.TG_PDCODE(+) = TESTRESULT.TSC_PDCODESUB "
            commandText += "       AND TESTGROUP.PD_CODE(+) = TESTRESULT.PD_CODE "
            ' The bill serial is placed in the text as a literal with each apostrophe doubled. It
            ' is not a bound parameter, so it does not affect the order of the "?" parameters
            ' below.
            commandText += "       AND TESTRESULT.BMC_SLNO = '" & Replace(bmcslno, "'", "''") & "' "
            ' The three lists are bound in the order count, test code, sub-code, which is the same
            ' order as their "?" placeholders in the text. An empty or malformed list throws
            ' inside the Try, so the method returns Nothing.
            commandText += "       AND TESTRESULT.BMC_CNT IN(" & BindInList(oleDBCommand, bmccnt) & " ) "
            commandText += "       AND TESTRESULT.PD_CODE IN (" & BindInList(oleDBCommand, pdcode) & " ) "
            commandText += "       AND TESTRESULT.TSC_PDCODESUB IN (" & BindInList(oleDBCommand, pdcodesub) & ") "
            ' Only results flagged 'Y' or 'J' as entered are returned.
            commandText += "       AND TESTRESULT.TSC_ENTERED IN ('Y','J') "
            ' The comparison is exact and case-sensitive: only "Y" also limits the rows to checked
            ' results, and any other value, including "y", leaves unchecked results in.
            If FromPrint = "Y" Then
                commandText += "       AND TESTRESULT.TSC_CHECKED IN ('Y') "
            End If
            ' Rows whose effective report type is not one of these eleven codes are left out,
            ' including rows where both type columns are null, because that case yields null.
            commandText += "       AND DECODE (NVL (TESTRESULT.PDC_TESTREPTYPE, '-'), "
            commandText += "                   '-', PRODESCRIPTION.PDC_REPTYPE, "
            commandText += "                   TESTRESULT.PDC_TESTREPTYPE) IN "
            commandText += "              ('N', 'D', 'B', 'U', 'S', 'A', 'Y', 'X', 'I','M','P') "
            ' Print order: group order, group description, description order, test code, then the
            ' derived TGN_NO position.
            commandText += " ORDER BY PGN_ORDER, "
            commandText += "         PGC_DESC, "
            commandText += "         PDN_ORDER, "
            commandText += "         PD_CODE, "
            commandText += "         TGN_NO "

            oleDBCommand.CommandText = commandText

            ' DataTable.Load reads every row before the reader is disposed, so the connection can
            ' be closed right after.
            Using dataReader As OleDbDataReader = oleDBCommand.ExecuteReader()
                dt.Load(dataReader)
            End Using

            oleDBConnection.Close()

            Return dt

        Catch ex As Exception
            ' Logs the class, method, message and current request URL. Callers get Nothing, which
            ' they must tell apart from an empty table.
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            ' Runs on success and on failure, so the command and connection are always released
            ' even when Close above was skipped by an exception.
            oleDBCommand.Dispose()
            oleDBConnection.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Returns differential-count rows joined to their test results by bill serial and sub-code,
    ''' for the sub-codes listed in pdcode. When _From holds any non-blank text, bmcslno is read as
    ''' a BindInList list, so several bills can be fetched at once. Otherwise it is one literal
    ''' serial.
    ''' </summary>
    Public Function GetDCResultPrint(ByVal bmcslno As String, ByVal pdcode As String, Optional ByVal _From As String = "") As DataTable
        Dim objAppSettings As New AppSettings
        Dim oleDBConnection As New System.Data.OleDb.OleDbConnection
        Dim oleDBCommand As New System.Data.OleDb.OleDbCommand()
        Dim dt As New DataTable
        Dim commandText As String = ""
        Dim sOrderBy As String = ""

        Try
            oleDBConnection.ConnectionString = objAppSettings.GetConnectionString()
            oleDBConnection.Open()
            sClinicalUser = objAppSettings.GetClinicalUser()
            oleDBCommand.Connection = oleDBConnection

            commandText = " SELECT TESTRESULT.TSC_PREPUSCODE, "
            commandText += "       TESTRESULT.TSC_CHEKUSCODE, "
            commandText += "       TESTRESULT.TSD_ENTDATE, "
            commandText += "       TESTRESULT.TSC_COMP, "
            commandText += "       TESTRESULT.LT_CODE, "
            commandText += "       DCRESULT.DCC_NEUTRO, "
            commandText += "       DCRESULT.DCC_STAB, "
            commandText += "       DCRESULT.DCC_MMYELO, "
            commandText += "       DCRESULT.DCC_MYELO, "
            commandText += "       DCRESULT.DCC_PMYELO, "
            commandText += "       DCRESULT.DCC_BLAST, "
            commandText += "       DCRESULT.DCC_LYMPH, "
            commandText += "       DCRESULT.DCC_EOSIN, "
            commandText += "       DCRESULT.DCC_BASO, "
            commandText += "       DCRESULT.DCC_MONO, "
            commandText += "       DCRESULT.DCC_OTHERS, "
            commandText += "       DCRESULT.RPC_DONE, "
            commandText += "       DCRESULT.DCC_SLNO, "
            commandText += "       DCRESULT.OU_CODE, "
            commandText += "       DCRESULT.DCD_DATE, "
            commandText += "       DCRESULT.BMC_SLNO, "
            commandText += "       DCRESULT.PD_CODE, "
            commandText += "       NVL (TESTRESULT.TSC_CHECKED, 'N') TSC_CHECKED, "
            commandText += "       NVL (TESTRESULT.TSC_RESULTHIDE, 'N') TSC_RESULTHIDE, "
            commandText += "       NVL (TTC_PTTYPE, 'NO') TTC_PTTYPE, "
            ' VerifyStat is 0 only when TSC_CHECKED is 'Y'. Any other value, including null, gives
            ' 1. For example, 'N' gives 1.
            commandText += "       NVL (TESTRESULT.TSC_PRINTED, 'N') TSC_PRINTED,(CASE WHEN TESTRESULT.TSC_CHECKED = 'Y' THEN 0 ELSE 1 END) VerifyStat, "
            ' The group description comes from a scalar subquery, so a result with no matching
            ' group still appears, with a null ResultGroup.
            commandText += "       (SELECT PROGROUP.PGC_DESC FROM PROGROUP WHERE PROGROUP.PG_CODE = TESTRESULT.PG_CODE) ResultGroup,TESTRESULT.SMC_SLNO "
            commandText += "  FROM TESTRESULT, DCRESULT "
            commandText += " WHERE     DCRESULT.BMC_SLNO = TESTRESULT.BMC_SLNO "
            commandText += "       AND DCRESULT.PD_CODE = TESTRESULT.TSC_PDCODESUB "
            ' Whitespace-only _From counts as empty, so "  " uses the single-literal branch.
            If _From.Trim.Length > 0 Then
                ' In this branch the bill-serial parameters are added before the pdcode
                ' parameters, which matches the text order. The literal branch adds none.
                commandText += "       AND DCRESULT.BMC_SLNO IN( " & BindInList(oleDBCommand, bmcslno) & ") "
            Else
                commandText += "       AND DCRESULT.BMC_SLNO = '" & Replace(bmcslno, "'", "''") & "' "
            End If
            ' There is no ORDER BY, so callers cannot rely on row order.
            commandText += "       AND TESTRESULT.TSC_PDCODESUB IN(" & BindInList(oleDBCommand, pdcode) & ") "
            oleDBCommand.CommandText = commandText

            Using dataReader As OleDbDataReader = oleDBCommand.ExecuteReader()
                dt.Load(dataReader)
            End Using

            oleDBConnection.Close()

            Return dt

        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oleDBCommand.Dispose()
            oleDBConnection.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Returns the hospital's lab-group page-break flag: the column value, or 'N' when it is null.
    ''' If no hospital row matches MhCode, ExecuteScalar yields Nothing and CStr passes Nothing
    ''' through. A failure also returns Nothing, so callers see Nothing in both cases.
    ''' </summary>
    Public Function GetPageBreakParam(ByVal MhCode As String) As String
        Dim objAppSettings As New AppSettings
        Dim oleDBConnection As New System.Data.OleDb.OleDbConnection
        Dim oleDBCommand As New System.Data.OleDb.OleDbCommand()
        Dim dt As New DataTable
        Dim commandText As String = ""
        Dim sOrderBy As String = ""

        Try
            oleDBConnection.ConnectionString = objAppSettings.GetConnectionString()
            oleDBConnection.Open()
            sClinicalUser = objAppSettings.GetClinicalUser()
            oleDBCommand.Connection = oleDBConnection

            ' MhCode is embedded as a literal with apostrophes doubled. No parameters are bound
            ' here.
            commandText = " SELECT NVL(MHC_LABGROUP_PAGEBRK,'N') MHC_LABGROUP_PAGEBRK FROM MULTIHOSPITAL WHERE MH_CODE='" & Replace(MhCode, "'", "''") & "'"

            oleDBCommand.CommandText = commandText
            ' ExecuteScalar returns the first column of the first row, so if several rows match,
            ' only one value is used.
            Dim str As Object = oleDBCommand.ExecuteScalar()
            oleDBConnection.Close()

            Return CStr(str)

        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oleDBCommand.Dispose()
            oleDBConnection.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Returns microbiology master rows for one bill serial and the listed counts and sub-codes,
    ''' with patient, specimen, technician and checking-doctor details. When Mtype is exactly "7",
    ''' it also returns specimen type, sample volume, status, result time and the descriptions of
    ''' the coded microscopy, stain, resistance and culture fields.
    ''' </summary>
    Public Function GetMasterDataForMicrobiologyPrint(ByVal bmcslno As String, ByVal bmccnt As String, ByVal pdcode As String, Optional ByVal Mtype As String = "") As DataTable
        Dim objAppSettings As New AppSettings
        Dim oleDBConnection As New System.Data.OleDb.OleDbConnection
        Dim oleDBCommand As New System.Data.OleDb.OleDbCommand()
        Dim dt As New DataTable
        Dim commandText As String = ""
        Dim sOrderBy As String = ""

        Try
            oleDBConnection.ConnectionString = objAppSettings.GetConnectionString()
            oleDBConnection.Open()
            sClinicalUser = objAppSettings.GetClinicalUser()
            oleDBCommand.Connection = oleDBConnection

            commandText = " SELECT MICROMAST.MRC_SLNO, "
            ' A null technician description or designation is replaced with a single space.
            commandText += "       NVL (LABTECHNICIAN.LTC_DESC, ' ') DONEBY, "
            commandText += "       MICROINVGST.MIC_DESC, "
            commandText += "       MICROMAST.MRD_DATE, "
            commandText += "       MICROMAST.MRD_RECEIPT, "
            commandText += "       MICROMAST.MRC_SMEAR, "
            commandText += "       MICROMAST.MRC_FLUIDTYPE, "
            commandText += "       MICROMAST.OR_CODE1, "
            commandText += "       MICROMAST.OR_CODE2, "
            commandText += "       MICROMAST.OR_CODE3, "
            commandText += "       MICROMAST.OR_CODE4, "
            commandText += "       MICROMAST.GR_CODE1, "
            commandText += "       MICROMAST.GR_CODE2, "
            commandText += "       MICROMAST.GR_CODE3, "
            commandText += "       MICROMAST.GR_CODE4, "
            commandText += "       SPECIMEN.SMC_DESC, "
            commandText += "       SALUTATION.SAC_ALIAS, "
            commandText += "       BILLMAST.PT_NO, "
            commandText += "       BILLMAST.BMC_SLNO, "
            commandText += "       BILLMAST.PTC_NAME, "
            commandText += "       BILLMAST.PTN_DAYAGE, "
            commandText += "       BILLMAST.PTC_SEX, "
            commandText += "       BILLMAST.PTN_MONTHAGE, "
            commandText += "       BILLMAST.PTN_YEARAGE, "
            commandText += "       BILLMAST.BM_NO, "
            commandText += "       BILLMAST.BMD_DATE, "
            commandText += "       NVL (LABTECHNICIAN.LTC_DESG, ' ') DESIG, "
            commandText += "       BILLMAST.DO_CODE DOCTOR, "
            commandText += "       TESTRESULT.BMD_COLL, "
            commandText += "       MICROMAST.PD_CODE, "
            commandText += "       F_CON_PTNO (BILLMAST.PT_NO) PTNO, "
            commandText += "       MRC_REMARKS, "
            commandText += "       TSD_ENTDATE, "
            commandText += "       TSD_CHECKDATE, "
            commandText += "       BILLMAST.BMC_MLC, "
            commandText += "       BILLMAST.BMC_PTCODE, "
            commandText += "       NVL (TESTRESULT.TSC_CHECKED, 'N') TSC_CHECKED, "
            commandText += "       NVL (TESTRESULT.TSC_RESULTHIDE, 'N') TSC_RESULTHIDE, "
            commandText += "       NVL (TTC_PTTYPE, 'NO') TTC_PTTYPE, "
            commandText += "       TESTRESULT.TSC_CHEKUSCODE, "
            commandText += "       BILLMAST.UT_CODE, "
            commandText += "       '' DP_CODE, "
            commandText += "       NVL (TESTRESULT.TSC_PRINTED, 'N') TSC_PRINTED,(SELECT PDC_DESC FROM PRODESCRIPTION WHERE PRODESCRIPTION.PD_CODE = TESTRESULT.TSC_PDCODESUB ) TESTNAME,"
            commandText += "      (SELECT PROGROUP.PGC_DESC FROM PROGROUP WHERE PROGROUP.PG_CODE = TESTRESULT.PG_CODE ) TESTGROUPNAME,TESTRESULT.LT_CODE,MICROMAST.MRC_LABNO , "
            ' DOC_NAME removes the dots from the doctor's salutation, adds ". " and the name, then
            ' capitalises each word. For example, alias 'DR.' and name 'ANN' give 'Dr. Ann'. With
            ' a null alias the result starts with '. '. ALIASNAME defaults to 'Dr.'.
            commandText += "      MICROMAST.MRC_CULTUREREPORT,MICROMAST.MRC_CHECKDOCODE,initcap(replace(S1.sac_alias,'.','')|| '. ' ||  DOCTOR.DOC_NAME) DOC_NAME, "
            commandText += "  DOCTYPE.DTC_DESC ,DOCTOR.DOC_QUAL, nvl(S1.sac_alias,'Dr.') ALIASNAME "

            ' The base select list ends without a comma, so this block starts with one to continue
            ' it. Any other Mtype leaves these columns out of the table entirely.
            If Mtype = "7" Then
                commandText += ", MICROMAST.ST_CODE, "
                commandText += " (SELECT P.STC_DESC FROM SpecimenType P WHERE P.ST_CODE = MICROMAST.ST_CODE) STYPE, "
                commandText += " MICROMAST.MRN_SAMPLEVOL, "
                commandText += " MICROMAST.MRC_ANATOMICODE, "
                ' The anatomical-site lookup matches MICROAGENT by code only. The lookups below
                ' also filter on MAC_TYPE, so the same MA_CODE can stand for different items under
                ' different types.
                commandText += " (SELECT A.MAC_DESC FROM MICROAGENT A WHERE A.MA_CODE=MICROMAST.MRC_ANATOMICODE) ANOTOMICALSITE, "
                ' STATUSSTR maps 'P' to Preliminary and 'F' to Final. Any other status gives an
                ' empty string, which Oracle returns as null.
                commandText += " MICROMAST.MRC_RESULTSTATUS, DECODE(MICROMAST.MRC_RESULTSTATUS,'P','Preliminary','F','Final','') STATUSSTR, "
                ' The result time is formatted as day/month/year with a 12-hour clock and AM/PM
                ' marker.
                commandText += " TO_CHAR(MICROMAST.MRD_RESULTTIME,'DD/MM/YYYY HH:MI AM') MRD_RESULTTIME, "
                commandText += " MICROMAST.MRC_MSCOPYCODE, (SELECT MAC_DESC FROM MICROAGENT A WHERE A.MAC_TYPE='MY' AND A.MA_CODE=MICROMAST.MRC_MSCOPYCODE) MICROSCOPY, "
                commandText += " MICROMAST.MRC_PUSCELLCODE, (SELECT MAC_DESC FROM MICROAGENT A WHERE A.MAC_TYPE='PC' AND A.MA_CODE=MICROMAST.MRC_PUSCELLCODE) PUSCELLS, "
                commandText += " MICROMAST.MRC_EPITHCODE, (SELECT MAC_DESC FROM MICROAGENT A WHERE A.MAC_TYPE='EC' AND A.MA_CODE=MICROMAST.MRC_EPITHCODE) EpithelialCells, "
                commandText += " MICROMAST.MRC_GSTAINCODE, (SELECT MAC_DESC FROM MICROAGENT A WHERE A.MAC_TYPE='GS' AND A.MA_CODE=MICROMAST.MRC_GSTAINCODE) GramStain, "
                commandText += " MICROMAST.MRC_ZIEHLCODE, (SELECT MAC_DESC FROM MICROAGENT A WHERE A.MAC_TYPE='ZN' AND A.MA_CODE=MICROMAST.MRC_ZIEHLCODE) ZiehlNeelsen, "
                commandText += " MICROMAST.MRC_GRADECODE, (SELECT MAC_DESC FROM MICROAGENT A WHERE A.MAC_TYPE='GD' AND A.MA_CODE=MICROMAST.MRC_GRADECODE) Grading, "
                commandText += " MICROMAST.MRC_BETLCTCODE, (SELECT MAC_DESC FROM MICROAGENT A WHERE A.MAC_TYPE='BL' AND A.MA_CODE=MICROMAST.MRC_BETLCTCODE) BetaLactamase, "
                commandText += " MICROMAST.MRC_ESBLCODE, (SELECT MAC_DESC FROM MICROAGENT A WHERE A.MAC_TYPE='EB' AND A.MA_CODE=MICROMAST.MRC_ESBLCODE) ESBL, "
                commandText += " MICROMAST.MRC_CONTMNTCODE, (SELECT MAC_DESC FROM MICROAGENT A WHERE A.MAC_TYPE='PT' AND A.MA_CODE=MICROMAST.MRC_CONTMNTCODE) ProbableContaminant, "
                commandText += " MICROMAST.MRC_VRECODE, (SELECT MAC_DESC FROM MICROAGENT A WHERE A.MAC_TYPE='VR' AND A.MA_CODE=MICROMAST.MRC_VRECODE) VRE, "
                commandText += " MICROMAST.MRC_CARBAPCODE, (SELECT MAC_DESC FROM MICROAGENT A WHERE A.MAC_TYPE='CA' AND A.MA_CODE=MICROMAST.MRC_CARBAPCODE) Carbapenemase, "
                commandText += " MICROMAST.MRC_AMPCODE, (SELECT MAC_DESC FROM MICROAGENT A WHERE A.MAC_TYPE='AC' AND A.MA_CODE=MICROMAST.MRC_AMPCODE) AMPC, "
                commandText += " MICROMAST.MRC_MRESISTCODE, (SELECT MAC_DESC FROM MICROAGENT A WHERE A.MAC_TYPE='MR' AND A.MA_CODE=MICROMAST.MRC_MRESISTCODE) MethicillinResistance, "
                commandText += " MICROMAST.MRC_METLOBETCODE, (SELECT MAC_DESC FROM MICROAGENT A WHERE A.MAC_TYPE='ME' AND A.MA_CODE=MICROMAST.MRC_METLOBETCODE) Metallobetalactamase, "
                commandText += " MICROMAST.MRC_ICRESISTCODE, (SELECT MAC_DESC FROM MICROAGENT A WHERE A.MAC_TYPE='IC' AND A.MA_CODE=MICROMAST.MRC_ICRESISTCODE) InducibleClindamycinResistance, "
                commandText += " MICROMAST.MRC_FSTIANCODE, (SELECT MAC_DESC FROM MICROAGENT A WHERE A.MAC_TYPE='FS' AND A.MA_CODE=MICROMAST.MRC_FSTIANCODE) FluorescentStain, "
                commandText += " MICROMAST.MRC_SSTIANCODE, (SELECT MAC_DESC FROM MICROAGENT A WHERE A.MAC_TYPE='SS' AND A.MA_CODE=MICROMAST.MRC_SSTIANCODE) SpecialStain,MICROMAST.MRC_COMMENTS, "
                ' Isolation and culture names both come from GROWTH and are told apart by GRC_TYPE
                ' 'I' and 'C'.
                commandText += " (SELECT GRC_DESC FROM GROWTH A WHERE A.GRC_TYPE='I' AND A.GR_CODE=MICROMAST.MRC_ISOLATION) Isolation, "
                commandText += " (SELECT GC.GRC_DESC FROM GROWTH GC WHERE MICROMAST.MRC_Culture=GC.GR_CODE AND GC.GRC_TYPE= 'C') CultureName "
            End If

            commandText += "  FROM LABTECHNICIAN, "
            commandText += "       MICROINVGST, "
            commandText += "       MICROMAST, "
            commandText += "       SALUTATION, "
            commandText += "       SPECIMEN, "
            commandText += "       BILLMAST, "
            commandText += "       TESTRESULT ,DOCTOR,DOCTYPE , SALUTATION S1 "

            ' MICROMAST is matched to the result by bill serial, sub-code and count.
            commandText += " WHERE     TESTRESULT.BMC_SLNO = MICROMAST.BMC_SLNO "
            commandText += "       AND TESTRESULT.TSC_PDCODESUB = MICROMAST.PD_CODE "
            commandText += "       AND TESTRESULT.BMC_CNT = MICROMAST.BMC_CNT "
            commandText += "       AND (MICROMAST.MI_CODE = MICROINVGST.MI_CODE(+)) "
            ' This is an inner join, so a microbiology record whose MRC_DONE has no technician row
            ' is not returned at all.
            commandText += "       AND (MICROMAST.MRC_DONE = LABTECHNICIAN.LT_CODE) "
            commandText += "       AND (SPECIMEN.SM_CODE(+) = MICROMAST.SM_CODE) "
            commandText += "       AND (MICROMAST.BMC_SLNO = BILLMAST.BMC_SLNO) "
            commandText += "       AND (BILLMAST.SA_CODE = SALUTATION.SA_CODE(+)) "
            ' The doctor, doctor type and the doctor's salutation (S1) are all outer-joined, so a
            ' record with no checking doctor is still returned, with null doctor columns.
            commandText += "       AND (MICROMAST.MRC_CHECKDOCODE = DOCTOR.DO_CODE(+)) "
            commandText += "       AND (TESTRESULT.BMC_SLNO = '" & Replace(bmcslno, "'", "''") & "') "
            ' The count list is bound before the sub-code list, which matches the order of their
            ' "?" placeholders.
            commandText += "       AND (TESTRESULT.BMC_CNT IN( " & BindInList(oleDBCommand, bmccnt) & " )) "
            commandText += "       AND (TESTRESULT.TSC_PDCODESUB IN ( " & BindInList(oleDBCommand, pdcode) & " )) "
            commandText += "       and DOCTOR.DT_CODE=DOCTYPE.DT_CODE(+) "
            commandText += "       AND DOCTOR.SA_CODE=S1.SA_CODE(+)  "

            oleDBCommand.CommandText = commandText

            Using dataReader As OleDbDataReader = oleDBCommand.ExecuteReader()
                dt.Load(dataReader)
            End Using

            oleDBConnection.Close()

            Return dt

        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oleDBCommand.Dispose()
            oleDBConnection.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Turns a comma-separated list into positional OLE DB parameters on command and returns the
    ''' matching placeholder text. Each item is either a single-quoted string, where '' stands for
    ''' one apostrophe, or an unquoted number parsed with the invariant culture. For example,
    ''' "'A01', 'B''X', 12" adds "A01", "B'X" and 12D, and returns "?, ?, ?". It throws
    ''' ArgumentException for a null or blank list, an unterminated quote, a bad number or a
    ''' separator other than a comma.
    ''' </summary>
    Private Shared Function BindInList(ByVal command As OleDbCommand, ByVal list As String) As String
        ' A null list is handled as empty, so it reaches the "Empty list." check below instead of
        ' failing on Length.
        Dim text As String = If(list, "")
        Dim placeholders As New System.Collections.Generic.List(Of String)
        Dim i As Integer = 0
        Do
            While i < text.Length AndAlso Char.IsWhiteSpace(text(i))
                i += 1
            End While
            ' Reaching the end here, after whitespace or after a trailing comma, ends the parse.
            ' So "'A'," is accepted as one item.
            If i >= text.Length Then Exit Do
            If text(i) = "'"c Then
                Dim sb As New System.Text.StringBuilder()
                i += 1
                Do
                    If i >= text.Length Then Throw New ArgumentException("Unterminated literal in list.")
                    If text(i) = "'"c Then
                        ' A doubled apostrophe inside the quotes adds one apostrophe and
                        ' continues. A single apostrophe closes the literal.
                        If i + 1 < text.Length AndAlso text(i + 1) = "'"c Then
                            sb.Append("'"c)
                            i += 2
                            Continue Do
                        End If
                        i += 1
                        Exit Do
                    End If
                    sb.Append(text(i))
                    i += 1
                Loop
                ' AddWithValue ignores the "?" name. OLE DB matches parameters by position, so
                ' each value lines up with the placeholder added at the same step.
                command.Parameters.AddWithValue("?", sb.ToString())
            Else
                Dim start As Integer = i
                ' An unquoted token runs until a comma or whitespace, so a leading comma gives an
                ' empty token, which then fails to parse.
                While i < text.Length AndAlso text(i) <> ","c AndAlso Not Char.IsWhiteSpace(text(i))
                    i += 1
                End While
                Dim number As Decimal
                ' NumberStyles.Float allows a sign, a decimal point and an exponent but no
                ' thousands separators. For example, "1e3" parses to 1000.
                If Not Decimal.TryParse(text.Substring(start, i - start), System.Globalization.NumberStyles.Float, System.Globalization.CultureInfo.InvariantCulture, number) Then
                    Throw New ArgumentException("Invalid value in list.")
                End If
                command.Parameters.AddWithValue("?", number)
            End If
            placeholders.Add("?")
            While i < text.Length AndAlso Char.IsWhiteSpace(text(i))
                i += 1
            End While
            If i >= text.Length Then Exit Do
            ' After an item and any whitespace, only a comma may follow. For example, "12 34"
            ' fails here on the '3'.
            If text(i) <> ","c Then Throw New ArgumentException("Invalid list separator.")
            i += 1
        Loop
        ' At least one item is required, because "IN ()" would not be valid SQL.
        If placeholders.Count = 0 Then Throw New ArgumentException("Empty list.")
        Return String.Join(", ", placeholders.ToArray())
    End Function

End Class
