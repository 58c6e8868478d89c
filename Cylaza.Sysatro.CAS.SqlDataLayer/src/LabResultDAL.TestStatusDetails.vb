' Reads lab billing and test-status data from an Oracle database over OLE DB for dashboard and
' status screens. Each function opens its own connection from AppSettings, builds its SQL text
' piece by piece while adding values for the ? markers in the same order, and loads the whole
' reader into a DataTable. On any exception a function logs the method name, the message and the
' request URL through AppSettings.SaveTextToFile and returns Nothing instead of throwing. Finally
' disposes the command and connection either way. GetTestStatusBillDetails lists bills and
' GetTestStatusResultDetails lists one bill's test lines, and both keep a row through the same
' delivered/not-delivered hospital rule.
Imports FentaVo.Sysatro.CAS.Core.ClinicalDataStructure
Imports System.Data.OleDb
Imports FentaVo.Sysatro.CAS.Core
Partial Public Class LabResultDAL

    ''' <summary>
    ''' Counts today's test result lines for one hospital's lab outlet, split by bill type. The
    ''' table has two rows, IP first and OP second, each with CNT and RES. It counts TESTRESULT
    ''' rows, not bills, so one bill with three tests adds 3.
    ''' </summary>
    Public Function GetLabIPOPBillsDataForDashBoard(ByVal MhCode As String) As DataTable
        Dim oAppSettings As New AppSettings
        Dim cnnSql As New OleDbConnection
        Dim cmdsql As New OleDbCommand
        Dim _Table As New DataTable
        Dim _Query As String = ""
        Dim _Filter As String = ""
        Try
            ' The connection string is read from AppSettings on every call, and the connection
            ' stays open only for this one query.
            cnnSql.ConnectionString = oAppSettings.GetConnectionString()
            cnnSql.Open()
            sClinicalUser = oAppSettings.GetClinicalUser()
            cmdsql.Connection = cnnSql

            ' Each branch is a COUNT(*) with no GROUP BY, so it always yields exactly one row,
            ' with 0 when nothing matches.
            _Query = " SELECT COUNT (*) CNT, 'IP' RES "
            _Query += "  FROM BILLMAST, TESTRESULT "
            _Query += " WHERE     TESTRESULT.BMC_SLNO = BILLMAST.BMC_SLNO "
            ' The scalar subquery maps the hospital code to its lab outlet. When no MULTIHOSPITAL
            ' row has that MH_CODE it yields null, and the count is 0.
            _Query += "       AND TESTRESULT.LABOUTLET = (SELECT MULTIHOSPITAL.LABOUTLET "
            _Query += "                                     FROM MULTIHOSPITAL "
            _Query += "                                    WHERE MH_CODE = ?) "
            ' OLE DB binds by position, not by name. This value fills the first ? and the one
            ' added below fills the second. A null MhCode is sent as an empty string.
            cmdsql.Parameters.AddWithValue("@MhCode", If(MhCode, ""))
            ' Today is taken from SYSDATE on the database server and runs from 00:00:00 to
            ' 23:59:59 inclusive.
            _Query += "       AND (BMD_DATE) >= TO_DATE(TO_CHAR (SYSDATE,'dd/MM/yyyy')  || ' ' || '00:00:00','dd/MM/yyyy hh24:mi:ss') "
            _Query += "       AND (BMD_DATE) <= TO_DATE(TO_CHAR (SYSDATE,'dd/MM/yyyy')  || ' ' || '23:59:59','dd/MM/yyyy hh24:mi:ss') "
            ' In Oracle an empty string is null, so NVL here leaves a null BMC_IPOP null, and such
            ' bills fall in neither the IP count nor the OP count.
            _Query += "       AND NVL (BMC_IPOP, '') = 'I' "
            _Query += "UNION ALL "
            _Query += "SELECT COUNT (*) CNT, 'OP' RES "
            _Query += "  FROM BILLMAST, TESTRESULT "
            _Query += " WHERE     TESTRESULT.BMC_SLNO = BILLMAST.BMC_SLNO "
            _Query += "       AND TESTRESULT.LABOUTLET = (SELECT MULTIHOSPITAL.LABOUTLET "
            _Query += "                                     FROM MULTIHOSPITAL "
            _Query += "                                    WHERE MH_CODE = ?) "
            cmdsql.Parameters.AddWithValue("@MhCode2", If(MhCode, ""))
            _Query += "       AND (BMD_DATE) >= TO_DATE(TO_CHAR (SYSDATE,'dd/MM/yyyy')  || ' ' || '00:00:00','dd/MM/yyyy hh24:mi:ss') "
            _Query += "       AND (BMD_DATE) <= TO_DATE(TO_CHAR (SYSDATE,'dd/MM/yyyy')  || ' ' || '23:59:59','dd/MM/yyyy hh24:mi:ss') "
            _Query += "       AND NVL (BMC_IPOP, '') = 'O' "
            cmdsql.CommandText = _Query
            ' Load reads every row before the Using block closes the reader.
            Using drdSql As OleDbDataReader = cmdsql.ExecuteReader
                _Table.Load(drdSql)
            End Using
            cnnSql.Close()
            Return _Table
        Catch ex As Exception
            oAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Nothing, not an empty table, signals failure, so callers must test for it before
            ' reading rows.
            Return Nothing
        Finally
            cmdsql.Dispose()
            cnnSql.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns up to 50 lab procedure codes and descriptions (category type 'L') for one hospital,
    ''' optionally narrowed by a fragment of the description.
    ''' </summary>
    Public Function GetTestNamesInLabResult(Mh_Code As String, _Filter As String) As DataTable
        Dim oAppSettings As New AppSettings
        Dim cnnSql As New OleDbConnection
        Dim cmdsql As New OleDbCommand
        Dim _Table As New DataTable
        Dim _Query As String = ""
        Dim _filters As String = ""
        Try
            cnnSql.ConnectionString = oAppSettings.GetConnectionString()
            cnnSql.Open()
            sClinicalUser = oAppSettings.GetClinicalUser()
            cmdsql.Connection = cnnSql
            _Query += "              SELECT VW_PRODESCRIPTION.pd_code, VW_PRODESCRIPTION.PDC_DESC"
            _Query += "    FROM VW_PRODESCRIPTION, procategory, progroup"
            _Query += "   WHERE     procategory.pc_code = progroup.pc_code"
            _Query += "         AND progroup.pg_code = VW_PRODESCRIPTION.pg_code"
            _Query += "         AND procategory.pcc_type = 'L'"
            _Query += "         AND VW_PRODESCRIPTION.MH_CODE = ?"
            ' Mh_Code and _Filter must not be Nothing. Calling Trim on either one throws inside
            ' the Try, so the method logs the error and returns Nothing.
            cmdsql.Parameters.AddWithValue("@MhCode", Mh_Code.Trim)
            ' A blank or whitespace-only filter adds no clause and no parameter, so the number of
            ' markers still matches the number of values added.
            If _Filter.Trim.Length > 0 Then
                ' Both sides are upper-cased, so matching ignores case. For example, the filter '
                ' hb ' becomes 'HB' and matches a description containing 'Hb'. Any % or _ typed in
                ' the filter still acts as a LIKE wildcard.
                _Query += " and upper(VW_PRODESCRIPTION.PDC_DESC) like '%' || ? || '%'"
                cmdsql.Parameters.AddWithValue("@Filter", _Filter.Trim.ToUpper())
            End If
            ' ROWNUM is applied as rows are fetched and the query has no ORDER BY, so this query
            ' does not fix which 50 rows come back.
            _Query += "         AND ROWNUM <= 50 "
            cmdsql.CommandText = _Query
            Using drdSql As OleDbDataReader = cmdsql.ExecuteReader
                _Table.Load(drdSql)
            End Using
            cnnSql.Close()
            Return _Table
        Catch ex As Exception
            oAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")

            Return Nothing
        Finally
            cmdsql.Dispose()
            cnnSql.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Lists bills with patient, doctor, bill category, package and ward details, newest first.
    ''' Fadate and ToDate bound the bill date only when _flag is 0. _fliter is SQL text supplied by
    ''' the caller and appended to the WHERE clause.
    ''' </summary>
    Public Function GetTestStatusBillDetails(Mh_Code As String, Fadate As DateTime, ToDate As DateTime, _fliter As String, Optional _flag As Integer = 0, Optional deliveredclinic As String = "") As DataTable
        Dim oAppSettings As New AppSettings
        Dim cnnSql As New OleDbConnection
        Dim cmdsql As New OleDbCommand
        Dim _Table As New DataTable
        Dim _Query As String = ""
        Dim _filters As String = ""
        Try
            cnnSql.ConnectionString = oAppSettings.GetConnectionString()
            cnnSql.Open()
            cmdsql.Connection = cnnSql
            _Query = "SELECT billmast.bm_no, "
            _Query += "    billmast.bmd_date, "
            ' Builds text such as '34/F'. A missing age shows as 0 and a missing sex as 'O'.
            _Query += "    nvl(billmast.PTN_YEARAGE,0)||'/'||nvl(billmast.ptc_sex,'O') AgeGender, "
            _Query += "    billmast.pt_no, "
            ' Puts the patient's salutation alias and a dot in front of the name on the bill, so
            ' alias 'MR' gives the prefix 'Mr.'. Oracle's || treats null as empty, so without a
            ' patient or salutation row only the name shows.
            _Query += "    (SELECT NVL(initcap(SALUTATION.SAC_ALIAS),'')||'.'  FROM SALUTATION,PATIENT  WHERE PATIENT.SA_CODE=SALUTATION.SA_CODE  AND PATIENT.PT_NO    =billmast.pt_no)||INITCAP (PTC_NAME) PTC_NAME, "
            _Query += "   (initcap(nvl(billmast.BMC_LOADD1,''))"
            _Query += "   || ', ' ||"
            _Query += "   initcap(nvl(billmast.BMC_LOADD2,''))) Address,"
            ' Uses the mobile number stored on the bill and falls back to the patient's own mobile
            ' when the bill has none.
            _Query += "   nvl(billmast.BMC_MOBILENO,nvl((select PTC_MOBILE from PATIENT where PATIENT.PT_NO    =billmast.pt_no),'')) BMC_MOBILENO,"
            ' The (+) marks make these Oracle outer joins, so bills with no insurance, admission,
            ' bed, ward or package still appear with those columns null. The doctor join is inner,
            ' so a bill whose DO_CODE has no DOCTOR row is left out. BillCategory spells out five
            ' BMC_CACR codes and is null for any other code.
            _Query += "    'Dr. ' " & _
                      "    || INITCAP (DOCTOR.DOC_NAME) DOC_NAME, " & _
                      "    billmast.bmc_slno, " & _
                      "    billmast.ins_slno, " & _
                      "    billmast.bmc_cacr, " & _
                      "    DECODE(billmast.Bmc_cacr,'C','Cash','R','Credit','I','InPatient','O','OutPatient','M','Complimentary') BillCategory, " & _
                      "    billmast.mh_code, " & _
                      "    MHC_ALIAS, " & _
                      "    billmast.pk_code, " & _
                      "    PACKAGEMASTER.PKC_DESC, " & _
                      "    nurstation.nsc_desc,bed.BDC_NO,billmast.BMC_EMAIL " & _
                      "  FROM billmast, " & _
                      "    DOCTOR, " & _
                      "    multihospital, " & _
                      "    PACKAGEMASTER, " & _
                      "    ipadmiss, " & _
                      "    bed, " & _
                      "    nurstation,patinsurance " & _
                      "  WHERE multihospital.mh_code = billmast.mh_code " & _
                      "   AND billmast.INS_SLNO = PATINSURANCE.INS_SLNO (+)" & _
                      "  AND billmast.ip_no          =ipadmiss.ip_no(+) " & _
                      "  AND ipadmiss.BD_CODE        =bed.bd_code(+) " & _
                      "  AND bed.ns_code             =nurstation.ns_code(+) " & _
                      "  AND DOCTOR.do_code          = billmast.DO_CODE " & _
                      "  AND billmast.pk_code        = PACKAGEMASTER.pk_code(+)"
            ' In VB a Nothing string compares equal to "", so Nothing takes the Else branch. With
            ' a clinic given, the filter is the bill's own hospital, and the value bound is
            ' Mh_Code, not deliveredclinic.
            If deliveredclinic <> "" Then
                _Query += "       AND billmast.mh_code = ?"
                cmdsql.Parameters.AddWithValue("@MhCode", Mh_Code.Trim)
            Else
                ' Otherwise a bill is kept when at least one of its test lines belongs to Mh_Code.
                ' Delivered samples are matched on TSC_MHCODE and undelivered ones on
                ' TSC_FRMHCODE.
                _Query += " AND billmast.bmc_slno IN "
                _Query += " (SELECT bmc_slno "
                _Query += " FROM(testresult) "
                _Query += " WHERE ( "
                _Query += "  CASE "
                _Query += "    WHEN (NVL(testresult.TSC_SMPDELIVERED,'N')='Y') "
                _Query += "    AND (testresult.TSC_MHCODE       =?) "
                ' These two values fill the CASE's two markers in text order. Either branch binds
                ' only Mh_Code, so the order of the values must still follow the order of the
                ' markers.
                cmdsql.Parameters.AddWithValue("@MhCode", Mh_Code.Trim)
                _Query += "    THEN 1 "
                _Query += "    WHEN (NVL(testresult.TSC_SMPDELIVERED,'N') <>'Y') "
                _Query += "    AND (testresult.TSC_FRMHCODE       =?) "
                cmdsql.Parameters.AddWithValue("@FrMhCode", Mh_Code.Trim)
                _Query += "    THEN 1 "
                _Query += "    ELSE 0 "
                _Query += "  END) = 1 "
                _Query += " )"
            End If
            ' Any _flag other than 0 skips the date range, so all matching bills are returned
            ' whatever their date.
            If _flag = 0 Then
                ' Both dates are written into the SQL as dd/MM/yyyy text using the invariant
                ' culture. The time part of Fadate and ToDate is therefore ignored, and the range
                ' covers whole days, from midnight on Fadate to 23:59:59 on ToDate.
                _Query += "       AND  (bmd_date) BETWEEN TO_DATE ('" & Fadate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00', 'dd/MM/yyyy hh24:mi:ss') "
                _Query += "                                AND TO_DATE ('" & ToDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59', 'dd/MM/yyyy hh24:mi:ss') "
            End If
            ' The caller's text is added as is, with no parameters, and the ORDER BY below follows
            ' it directly with no space in between.
            _Query += _fliter.Trim()
            ' Column 2 is bmd_date, so the newest bills come first.
            _Query += "ORDER BY 2 DESC  "

            cmdsql.CommandText = _Query
            Using drdSql As OleDbDataReader = cmdsql.ExecuteReader
                _Table.Load(drdSql)
            End Using
            cnnSql.Close()
            Return _Table
        Catch ex As Exception
            oAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")

            Return Nothing
        Finally
            cmdsql.Dispose()
            cnnSql.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the test lines of one bill with status flags, sample collection and acceptance
    ''' details, results and amounts, followed by the billed lab items whose samples are not yet
    ''' collected. A non-empty deliveredclinic replaces each CASE rule for hospital and outlet with
    ''' a single clinic code.
    ''' </summary>
    Public Function GetTestStatusResultDetails(Mh_Code As String, bmc_slno As String, LABOUTLET As String, Optional deliveredclinic As String = "") As DataTable
        Dim oAppSettings As New AppSettings
        Dim cnnSql As New OleDbConnection
        Dim cmdsql As New OleDbCommand
        Dim _Table As New DataTable
        Dim _Query As String = ""
        Dim _filters As String = ""
        Try
            cnnSql.ConnectionString = oAppSettings.GetConnectionString()
            cnnSql.Open()
            cmdsql.Connection = cnnSql
            ' Gives one row per TESTRESULT line of the bill, named by its sub-procedure, with
            ' MainProcedure holding the parent procedure's name. result shows TSN_RESULT as text
            ' when tsc_normtype is 'N' and TSC_RESULT otherwise, a null type counting as text.
            ' normal shows 'from-to' (12 and 16 give '12-16') when the type is 'N' or null, and
            ' TSC_NORMAL otherwise. When SMC_SLNO is null, the acceptance date, user and reason
            ' come from cancelled collections. Otherwise they come from the accepted, uncancelled
            ' collection, and cancelreason is empty.
            _Query = "   SELECT testresult.BMC_CNT, " & _
                    "  billmast.Bm_NO, " & _
                    "  INITCAP (PDC_DESC) PDC_DESC, " & _
                    "  TSD_ENTDATE, " & _
                    "  NVL (TSC_ENTERED, 'N') TSC_ENTERED, " & _
                    "  NVL (TSC_CHECKED, 'N') TSC_CHECKED, " & _
                    "  NVL(TSC_TESTOUTSIDEREMARKS, '') TSC_TESTOUTSIDEREMARKS, " & _
                    "  NVL (TSC_TESTOUTSIDE, 'N') TSC_TESTOUTSIDE, " & _
                    "  TSD_CHECKDATE, " & _
                    "  NVL (TSC_PRINTED, 'N') TSC_PRINTED, " & _
                    "  DECODE (NVL (smc_slno, 'N'), 'N', 'N', 'Y') TSC_samplecollected, " & _
                    "  BMD_COLL, " & _
                    "  testresult.pd_code, " & _
                    "  billmast.PT_NO, " & _
                    "  testresult.TSC_PDCODESUB tsc_sub, " & _
                    "  laboutlet, " & _
                    "  (SELECT ouc_desc FROM outlet WHERE ou_code=laboutlet " & _
                    "  ) labOutleName, " & _
                    "  '' Remark , " & _
                    "  testresult.bmc_slno, " & _
                    "  billmast.BM_NO, " & _
                    "  testresult.PDC_TESTREPTYPE, " & _
                    "  (SELECT PROGROUP.PGC_DESC " & _
                    "  FROM PROGROUP " & _
                    "  WHERE PROGROUP.PG_CODE = testresult.PG_CODE " & _
                    "  ) PGC_DESC , " & _
                    "  testresult.SMC_SLNO, " & _
                    "  (SELECT SAMPLECOLLECTION.SMC_DATE " & _
                    "  FROM SAMPLECOLLECTION " & _
                    "  WHERE SAMPLECOLLECTION.SMC_SLNO=TESTRESULT.SMC_SLNO " & _
                    "   AND SAMPLECOLLECTION.bmc_slno=TESTRESULT.bmc_slno AND SAMPLECOLLECTION.pd_code=TESTRESULT.pd_code AND SAMPLECOLLECTION.SMC_TSCPDCODE=TESTRESULT.TSC_PDCODESUB" & _
                    "  ) SMC_DATE, " & _
                    "  (SELECT initcap(pdc_desc) " & _
                    "  FROM prodescription " & _
                    "  WHERE prodescription.pd_code=testresult.pd_code " & _
                    "  ) MainProcedure, " & _
                    "  DECODE (nvl(tsc_normtype,'C'), 'N',to_char(tsn_result),tsc_result) result, " & _
                    "  TSC_UNITS, " & _
                    "  DECODE(NVL(tsc_normtype,'N'),'N',testresult.TSN_FROM_NORM " & _
                    "  ||'-' " & _
                    "  ||testresult.TSN_TO_NORM,TSC_NORMAL)normal,TSC_PDCODESUB,nvl(TSC_SMPACCEPTED,'N') TSC_SMPACCEPTED, " & _
                    "CASE " & _
                    "WHEN testresult.SMC_SLNO IS NULL THEN " & _
                    "  (SELECT MAX(SMD_CANCELDATE) " & _
                    "  FROM SAMPLECOLLECTION " & _
                    "  WHERE SAMPLECOLLECTION.bmc_slno            =TESTRESULT.bmc_slno " & _
                    "  AND SAMPLECOLLECTION.pd_code               =TESTRESULT.pd_code " & _
                    "  AND SAMPLECOLLECTION.SMC_TSCPDCODE         =TESTRESULT.TSC_PDCODESUB " & _
                    "  AND (NVL(SAMPLECOLLECTION.SMC_CANCEL,'N')) = 'C' " & _
                    "  ) " & _
                    "ELSE " & _
                    "  (SELECT MAX(SMD_ACCEPTEDDT) " & _
                    "  FROM SAMPLECOLLECTION " & _
                    "  WHERE SAMPLECOLLECTION.bmc_slno    =TESTRESULT.bmc_slno " & _
                    "  AND SAMPLECOLLECTION.pd_code       =TESTRESULT.pd_code " & _
                    "  AND SAMPLECOLLECTION.SMC_TSCPDCODE =TESTRESULT.TSC_PDCODESUB " & _
                    "  AND SAMPLECOLLECTION.SMC_SLNO      =TESTRESULT.SMC_SLNO " & _
                    "  AND SAMPLECOLLECTION.SMC_CANCEL is null " & _
                    "  ) " & _
                    "END TSD_SMPACCEPTEDDT, " & _
                    "CASE " & _
                    "WHEN testresult.SMC_SLNO IS NULL THEN " & _
                    "  (SELECT users.usc_name " & _
                    "  FROM SAMPLECOLLECTION, " & _
                    "    users " & _
                    "  WHERE SAMPLECOLLECTION.bmc_slno            =TESTRESULT.bmc_slno " & _
                    "  AND SAMPLECOLLECTION.pd_code               =TESTRESULT.pd_code " & _
                    "  AND SAMPLECOLLECTION.SMC_TSCPDCODE         =TESTRESULT.TSC_PDCODESUB " & _
                    "  AND (NVL(SAMPLECOLLECTION.SMC_CANCEL,'N')) = 'C' " & _
                    "  AND SAMPLECOLLECTION.SMC_CANCELLEDUSER     =users.us_code " & _
                    "  AND SMC_SLNO IN " & _
                    "  (SELECT MAX(SMC_SLNO) " & _
                    "  FROM SAMPLECOLLECTION " & _
                    "  WHERE SAMPLECOLLECTION.bmc_slno            =TESTRESULT.bmc_slno " & _
                    "  AND SAMPLECOLLECTION.pd_code               =TESTRESULT.pd_code " & _
                    "  AND SAMPLECOLLECTION.SMC_TSCPDCODE         =TESTRESULT.TSC_PDCODESUB " & _
                    "  AND (NVL(SAMPLECOLLECTION.SMC_CANCEL,'N')) = 'C' " & _
                    "  )" & _
                    "  AND rownum                                 =1 " & _
                    "  ) " & _
                    "ELSE " & _
                    "  (SELECT users.usc_name " & _
                    "  FROM SAMPLECOLLECTION, " & _
                    "    users " & _
                    "  WHERE SAMPLECOLLECTION.bmc_slno        =TESTRESULT.bmc_slno " & _
                    "  AND SAMPLECOLLECTION.pd_code           =TESTRESULT.pd_code " & _
                    "  AND SAMPLECOLLECTION.SMC_TSCPDCODE     =TESTRESULT.TSC_PDCODESUB " & _
                    "  AND SAMPLECOLLECTION.SMC_SLNO          =TESTRESULT.SMC_SLNO " & _
                    "  AND SAMPLECOLLECTION.SMC_ACCEPTEDUSCODE=users.us_code " & _
                    "  AND SAMPLECOLLECTION.SMC_CANCEL is null " & _
                    "  ) " & _
                    "END accepteduser," & _
                    "CASE " & _
                    "WHEN testresult.SMC_SLNO IS NULL THEN " & _
                    "  nvl((SELECT initcap(SMC_CANCELREASON) " & _
                    "  FROM SAMPLECOLLECTION " & _
                    "  WHERE SAMPLECOLLECTION.bmc_slno            =TESTRESULT.bmc_slno " & _
                    "  AND SAMPLECOLLECTION.pd_code               =TESTRESULT.pd_code " & _
                    "  AND SAMPLECOLLECTION.SMC_TSCPDCODE         =TESTRESULT.TSC_PDCODESUB " & _
                    "  AND (NVL(SAMPLECOLLECTION.SMC_CANCEL,'N')) = 'C' " & _
                    "  AND SMC_SLNO IN " & _
                    "  (SELECT MAX(SMC_SLNO) " & _
                    "  FROM SAMPLECOLLECTION " & _
                    "  WHERE SAMPLECOLLECTION.bmc_slno            =TESTRESULT.bmc_slno " & _
                    "  AND SAMPLECOLLECTION.pd_code               =TESTRESULT.pd_code " & _
                    "  AND SAMPLECOLLECTION.SMC_TSCPDCODE         =TESTRESULT.TSC_PDCODESUB " & _
                    "  AND (NVL(SAMPLECOLLECTION.SMC_CANCEL,'N')) = 'C' " & _
                    "  )" & _
                    "  AND rownum                                 =1 " & _
                    "  ),'') " & _
                    "ELSE " & _
                    "  '' " & _
                    "END cancelreason," & _
                    " (select sum(NVL(BILLDETL.BDN_REFUND,0)) from BILLDETL where BILLDETL.BMC_SLNO=testresult.BMC_SLNO and BILLDETL.PD_CODE=testresult.PD_CODE) BDN_REFUND, " & _
                    " (SELECT sum(NVL(BILLDETL.BMN_NETAMT,0)) FROM BILLDETL WHERE BILLDETL.BMC_SLNO=testresult.BMC_SLNO AND BILLDETL.PD_CODE = testresult.PD_CODE) BMN_NETAMT, " & _
                    "  NVL(TESTRESULT.TSC_MACHINERESULT, 'N') TSC_MACHINERESULT " & _
                    "  FROM testresult, prodescription,billmast " & _
                    " WHERE     prodescription.pd_code = testresult.TSC_PDCODESUB " & _
                    " and testresult.bmc_slno = billmast.bmc_slno "
            ' The single marker binds the whole trimmed bmc_slno as one value, so this matches
            ' exactly one bill serial.
            _Query += "       AND testresult.bmc_slno  IN(?) "
            cmdsql.Parameters.AddWithValue("@BmcSlno", bmc_slno.Trim())
            ' With deliveredclinic set, test lines are matched on TSC_MHCODE alone, and delivery
            ' status no longer matters.
            If deliveredclinic <> "" Then
                _Query += "       AND tsc_mhcode = ? "
                cmdsql.Parameters.AddWithValue("@DeliveredClinic", deliveredclinic.Trim)
            Else
                ' Otherwise the hospital rule is the same as in GetTestStatusBillDetails, but here
                ' it is applied to each test line rather than to the bill.
                _Query += " AND ( "
                _Query += "  CASE "
                _Query += "    WHEN (NVL(testresult.TSC_SMPDELIVERED,'N')='Y') "
                _Query += "    AND (testresult.TSC_MHCODE       =?) "
                cmdsql.Parameters.AddWithValue("@MhCode", Mh_Code.Trim)
                _Query += "    THEN 1 "
                _Query += "    WHEN (NVL(testresult.TSC_SMPDELIVERED,'N') <>'Y') "
                _Query += "    AND (testresult.TSC_FRMHCODE       =?) "
                cmdsql.Parameters.AddWithValue("@FrMhCode", Mh_Code.Trim)
                _Query += "    THEN 1 "
                _Query += "    ELSE 0 "
                _Query += "  END) = 1 "
            End If

            ' The outlet filter follows the same switch. It uses either the clinic's LABOUTLET
            ' from MULTIHOSPITAL, or the LABOUTLET argument compared with LABOUTLET for delivered
            ' samples and with TSC_FRLABOUTLET for undelivered ones.
            If deliveredclinic <> "" Then
                _Query += "       AND testresult.LABOUTLET = (select laboutlet from multihospital where mh_code=?) "
                cmdsql.Parameters.AddWithValue("@DeliveredClinic", deliveredclinic.Trim)
            Else
                _Query += " AND ( "
                _Query += "  CASE "
                _Query += "    WHEN (NVL(testresult.TSC_SMPDELIVERED,'N')='Y') "
                _Query += "    AND (testresult.LABOUTLET = ?) "
                ' Values bind in text order: bill serial, two hospital codes, two outlet codes,
                ' then the second branch's values. With deliveredclinic set, each filter takes one
                ' value instead of two, so the command has five values in all rather than eight.
                cmdsql.Parameters.AddWithValue("@LabOutlet", LABOUTLET.Trim())
                _Query += "    THEN 1 "
                _Query += "    WHEN (NVL(testresult.TSC_SMPDELIVERED,'N') <>'Y') "
                _Query += "    AND (testresult.TSC_FRLABOUTLET = ?) "
                cmdsql.Parameters.AddWithValue("@FrLabOutlet", LABOUTLET.Trim())
                _Query += "    THEN 1 "
                _Query += "    ELSE 0 "
                _Query += "  END) = 1 "
            End If


            _Query += "UNION ALL "
            ' This branch lists billed lab items (category type 'L') whose BMC_COLL is 'N', with
            ' fixed 'N' flags and nulls in place of result data. Remark reads 'Sample Not
            ' collected.' and adds 'Test Not Approved.' when PKC_STATUS is 'P'. UNION ALL pairs
            ' columns by position and names them from the first branch, so this third column
            ' appears as PDC_DESC, and the column list must stay in step with the first branch.
            _Query += " SELECT billdetl.BMC_CNT, " & _
                    "  ''Bm_NO, " & _
                    "  INITCAP (PDC_DESC) TSC_PDCODESUB, " & _
                    "  NULL TSD_ENTDATE, " & _
                    "  'N' TSC_ENTERED, " & _
                    "  'N' TSC_CHECKED, " & _
                    " ''TSC_TESTOUTSIDEREMARKS, " & _
                    "   'N' TSC_TESTOUTSIDE, " & _
                    "  NULL TSD_CHECKDATE, " & _
                    "  'N' TSC_PRINTED, " & _
                    "  'N' TSC_samplecollected, " & _
                    "  NULL BMD_COLL, " & _
                    "  billdetl.pd_code, " & _
                    "  ''PT_NO, " & _
                    "  '' tsc_sub, " & _
                    "  '' laboutlet, " & _
                    "  '' labOutleName, " & _
                    "  'Sample Not collected.   ' " & _
                    "  || DECODE (NVL (pkc_status, 'Y'), 'P', 'Test Not Approved.', ' ') Remark, " & _
                    "  '' bmc_slno, " & _
                    "  ''BM_NO, " & _
                    "  ''PDC_TESTREPTYPE, " & _
                    "  ''PGC_DESC, " & _
                    "  '' SMC_SLNO, " & _
                    "  NULL SMC_DATE, " & _
                    "  (SELECT initcap(pdc_desc) " & _
                    "  FROM prodescription " & _
                    "  WHERE prodescription.pd_code=billdetl.pd_code " & _
                    "  ) MainProcedure, " & _
                    "  NULL result, " & _
                    "  NULL TSC_UNITS, " & _
                    "  NULL normal,null TSC_PDCODESUB,'N' TSC_SMPACCEPTED,null TSD_SMPACCEPTEDDT," & _
                    " '' accepteduser,'' cancelreason," & _
                    "  nvl(billdetl.BDN_REFUND,0) BDN_REFUND, " & _
                    " NVL(billdetl.BMN_NETAMT,0) BMN_NETAMT,  " & _
                    "  '' TSC_MACHINERESULT " & _
                    "  FROM billdetl, " & _
                    "       prodescription, " & _
                    "       progroup, " & _
                    "       procategory " & _
                    " WHERE     pcc_type = 'L' " & _
                    "       AND procategory.pc_code = progroup.pc_code " & _
                    "       AND prodescription.pg_code = progroup.pg_code "
            ' The same clinic switch limits these items either to the clinic or to bills that have
            ' a test line matching the hospital rule.
            If deliveredclinic <> "" Then
                _Query += "       AND mh_code = ? "
                cmdsql.Parameters.AddWithValue("@DeliveredClinic", deliveredclinic.Trim)
            Else
                _Query += " AND billdetl.bmc_slno IN "
                _Query += " (SELECT bmc_slno "
                _Query += " FROM(testresult) "
                _Query += " WHERE ( "
                _Query += "  CASE "
                _Query += "    WHEN (NVL(testresult.TSC_SMPDELIVERED,'N')='Y') "
                _Query += "    AND (testresult.TSC_MHCODE       =?) "
                cmdsql.Parameters.AddWithValue("@MhCode", Mh_Code.Trim)
                _Query += "    THEN 1 "
                _Query += "    WHEN (NVL(testresult.TSC_SMPDELIVERED,'N') <>'Y') "
                _Query += "    AND (testresult.TSC_FRMHCODE       =?) "
                cmdsql.Parameters.AddWithValue("@FrMhCode", Mh_Code.Trim)
                _Query += "    THEN 1 "
                _Query += "    ELSE 0 "
                _Query += "  END) = 1 "
                _Query += " )"
            End If
            _Query += "       AND prodescription.pd_code = billdetl.pd_code " & _
                      "       AND (billdetl.BMC_COLL = 'N') "
            ' This is the last marker, so its value is added last, and the bill serial is bound
            ' twice in all.
            _Query += "       AND bmc_slno IN(?) "
            cmdsql.Parameters.AddWithValue("@BmcSlno", bmc_slno.Trim())

            ' Sorts by BMC_CNT, then by sample serial. Oracle puts nulls last in ascending order,
            ' and the uncollected rows' '' is null, so within one BMC_CNT those rows follow the
            ' collected lines.
            _Query += "ORDER BY 1,Smc_Slno  "

            cmdsql.CommandText = _Query
            Using drdSql As OleDbDataReader = cmdsql.ExecuteReader
                _Table.Load(drdSql)
            End Using
            cnnSql.Close()
            Return _Table
        Catch ex As Exception
            oAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' This method also logs the full SQL text, which shows which branches and markers were
            ' built.
            oAppSettings.SaveTextToFile(_Query, Nothing, "", "")
            Return Nothing
        Finally
            cmdsql.Dispose()
            cnnSql.Dispose()
        End Try
    End Function
End Class
