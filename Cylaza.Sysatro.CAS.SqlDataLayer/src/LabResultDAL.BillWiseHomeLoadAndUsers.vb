' Reads laboratory result-entry rows, patient print headers, menu-right counts and technician or
' user signature details from the database, using Oracle SQL syntax (NVL, DECODE, (+) outer
' joins). Each public method opens its own connection from AppSettings, builds its SQL text piece
' by piece, executes it, and returns a DataTable or a count. On any exception it logs through
' SaveTextToFile together with the current request URL, then returns Nothing or 0. Command and
' connection are disposed in Finally whether the method succeeds or fails. Filter values are
' either inlined with doubled quotes or bound through AddInListParametersSkipBlank, which appends
' positional OleDb "?" parameters to the same command. Because those parameters bind by position,
' they must be added in the same order their markers appear in the final text.
Imports System.Data.OleDb
Imports System.Web
Imports Cylaza.Sysatro.CAS.Core

Partial Public Class LabResultDAL

   ''' <summary>
   ''' Lists test-result rows of a lab outlet whose results are not yet entered, joined with bill
   ''' header, bill line, sub-procedure, group, doctor, technician and admission data. Optional
   ''' arguments narrow the list by procedure groups, hospital, bill serial, patient or a raw SQL
   ''' fragment. Returns Nothing instead of a table when anything fails, so callers must check for
   ''' Nothing before reading rows. An empty table only means nothing matched.
   ''' </summary>
   Public Function GetResultEntryBillWiseHomeLoad(ByVal Pg_Code As String, ByVal lbCode As String, Optional ByVal _Filter As String = "", Optional ByVal MH_CODE As String = "", Optional ByVal BillNO As String = "", Optional ByVal PT_NO As String = "", Optional ByVal DblVeri As Boolean = False, Optional ByVal ProResult As Boolean = False) As DataTable
       Dim ObjAppSettings As New AppSettings
       Dim oOconn As OleDb.OleDbConnection = New OleDb.OleDbConnection
       Dim oCmd As OleDb.OleDbCommand = New OleDb.OleDbCommand
       Dim oDS As DataTable = New DataTable
       Dim sQry As String = ""
       Dim SpName As String = ""
       Try
           Dim oLabSetting As LABParameterSettingDTO = New LABParameterSettingDTO
           ' The lab parameters are keyed by the session's HoCode and the trimmed outlet code.
           ' Their SCRequired value picks the sample condition added further down, so this needs a
           ' live web request with a session.
           oLabSetting = GetLabParameter(HttpContext.Current.Session("HoCode"), lbCode.Trim)
           oOconn.ConnectionString = ObjAppSettings.GetConnectionString()
           oOconn.Open()
           sClinicalUser = ObjAppSettings.GetClinicalUser
           oCmd.Connection = oOconn
           sQry = " SELECT testresult.BMC_SLNO, "
           sQry = sQry & "         testresult.BMC_CNT, "
           sQry = sQry & "         billmast.bm_no bm_no, "
           sQry = sQry & "         billmast.pt_no pt_no, "
           sQry = sQry & "         billmast.ptc_name, "
           sQry = sQry & "         billmast.PTC_SEX, "
           sQry = sQry & "         billmast.bmd_date, "
           ' Missing ages come back as 0 rather than null, so callers can do arithmetic on the
           ' three age parts without null checks.
           sQry = sQry & "         NVL (billmast.PTN_YEARAGE, 0) PTN_YEARAGE, "
           sQry = sQry & "         NVL (billmast.PTN_MONTHAGE, 0) PTN_MONTHAGE, "
           sQry = sQry & "         NVL (billmast.PTN_DAYAGE, 0) PTN_DAYAGE, "
           sQry = sQry & "         prodescription.pdc_desc, "
           sQry = sQry & "         testresult.PD_CODE, "
           sQry = sQry & "         testresult.TSC_PDCODESUB, "
           sQry = sQry & "         (SELECT pdc_desc "
           sQry = sQry & "            FROM prodescription "
           sQry = sQry & "           WHERE pd_code = testresult.TSC_PDCODESUB) "
           sQry = sQry & "            testDesc, "
           sQry = sQry & "         (SELECT pdc_desc "
           sQry = sQry & "            FROM prodescription "
           sQry = sQry & "           WHERE pd_code = testresult.TSC_MAIN_PDCODESUB) "
           sQry = sQry & "            Subprocedure, "
           ' A double-verification flag set on the result row wins over the flag on the
           ' sub-procedure, and 'N' is used when both are null. The same alias is produced again
           ' below from the joined prodescription row. Both give the same value because that join
           ' is also on TSC_PDCODESUB.
           sQry = sQry & "         (SELECT NVL (testresult.TSC_DOUBLEVERIFICATION, NVL (PDC_DOUBLEVERIFICATION, 'N')) PDC_DOUBLEVERIFICATION "
           sQry = sQry & "            FROM prodescription "
           sQry = sQry & "           WHERE pd_code = testresult.TSC_PDCODESUB) "
           sQry = sQry & "            PDC_DOUBLEVERIFICATION, "
           sQry = sQry & "         testresult.TSC_UNITS, "
           sQry = sQry & "         testresult.TSC_RESULT, "
           sQry = sQry & "         testresult.TSN_RESULT, "
           sQry = sQry & "         testresult.TSC_NORMAL, "
           sQry = sQry & "         NVL (testresult.TSN_FROM_NORM, 0) TSN_FROM_NORM, "
           sQry = sQry & "         NVL (testresult.TSN_TO_NORM, 0) TSN_TO_NORM, "
           sQry = sQry & "         testresult.lt_code, "
           sQry = sQry & "         nvl(testresult.TSC_ENTERED,'N') TSC_ENTERED, "
           sQry = sQry & "         NVL (testresult.TSC_CHECKED, 'N') TSC_CHECKED, "
           sQry = sQry & "         testresult.TSD_CHECKDATE, "
           sQry = sQry & "         testresult.ip_no, "
           sQry = sQry & "         testresult.TSC_PREPUSCODE, "
           sQry = sQry & "         testresult.TSC_chekUSCODE, "
           sQry = sQry & "         testresult.tsd_entdate, "
           sQry = sQry & "         billmast.BMC_IPOP, "
           sQry = sQry & "         testresult.ip_no, "
           ' Uses the test-specific report type when PDC_TESTREPTYPE is present, otherwise the
           ' procedure's PDC_REPTYPE. For example, a null or a literal '-' in PDC_TESTREPTYPE
           ' falls back to PDC_REPTYPE.
           sQry = sQry & "         DECODE (NVL (PDC_TESTREPTYPE, '-'), "
           sQry = sQry & "                 '-', prodescription.PDC_REPTYPE, "
           sQry = sQry & "                 PDC_TESTREPTYPE) "
           sQry = sQry & "            PDC_REPTYPE, "
           ' The normal-range type stored on the result overrides the sub-procedure's default.
           sQry = sQry & "         NVL (testresult.TSC_NORMTYPE, prodescription.PDC_NORMTYPE) "
           sQry = sQry & "            PDC_NORMTYPE, "
           sQry = sQry & "         testresult.ff_code, "
           sQry = sQry & "         testresult.BG_CODE, "
           sQry = sQry & "         TESTRESULT.bgc_rhtype, "
           sQry = sQry & "         nvl(tsc_printed,'N') tsc_printed, "
           sQry = sQry & "         billmast.bmc_cacr, "
           sQry = sQry & "         '' Printed, "
           sQry = sQry & "         '' Checked, "
           sQry = sQry & "         testresult.bmd_coll, "
           sQry = sQry & "         tsc_repeat, "
           sQry = sQry & "         smc_slno, "
           sQry = sQry & "         NVL (TSC_MACHINERESULT, 'N') TSC_MACHINERESULT, "
           sQry = sQry & "         TSC_MAIN_PDCODESUB, "
           sQry = sQry & "         (SELECT pdc_desc "
           sQry = sQry & "            FROM prodescription "
           sQry = sQry & "           WHERE pd_code = testresult.TSC_MAIN_PDCODESUB) "
           sQry = sQry & "            testSubDesc, "
           sQry = sQry & "         (SELECT pdc_desc "
           sQry = sQry & "            FROM prodescription "
           sQry = sQry & "           WHERE pd_code = testresult.pd_code) "
           sQry = sQry & "            MainProcedure, "
           sQry = sQry & "         (SELECT prodescription.PDC_GROUP "
           sQry = sQry & "            FROM prodescription "
           sQry = sQry & "           WHERE pd_code = testresult.pd_code) "
           sQry = sQry & "            PDC_GROUP, "
           sQry = sQry & "         progroup.pgc_desc, "
           sQry = sQry & "         tgn_no, "
           sQry = sQry & "         pgn_order, "
           sQry = sQry & "         pdn_order, "
           sQry = sQry & "         TESTREMARKS, "
           sQry = sQry & "         NVL (tsc_panic, 'N') tsc_panic, "
           sQry = sQry & "         Panic_From, "
           sQry = sQry & "         Panic_To, "
           sQry = sQry & "         billmast.rh_code, "
           sQry = sQry & "         NVL (tsc_urgent, 'N') tsc_urgent, "
           sQry = sQry & "         NVL (pdc_viewinchecking, 'N') pdc_viewinchecking, "
           sQry = sQry & "         pdc_formula, "
           sQry = sQry & "         '' canremarks, "
           sQry = sQry & "         billmast.do_code, "
           sQry = sQry & "         'N' chkblck, "
           ' The patient type code becomes a label: 'VI' gives 'VIP', 'VV' gives 'VVIP', and every
           ' other value, including null, gives 'NO'.
           sQry = sQry & "         DECODE (NVL (ttc_pttype, 'NO'),  'VI', 'VIP',  'VV', 'VVIP',  'NO') "
           sQry = sQry & "            ttc_pttype, "
           sQry = sQry & "         billmast.mh_code, "
           sQry = sQry & "         testresult.TSC_PROVRESULT_USCODE, "
           sQry = sQry & "         testresult.TSD_PROVRESULT_DATE, "
           sQry = sQry & "         NVL (testresult.TSC_DOUBLEVERIFICATION, "
           sQry = sQry & "              NVL (prodescription.PDC_DOUBLEVERIFICATION, 'N')) "
           sQry = sQry & "            PDC_DOUBLEVERIFICATION, "
           sQry = sQry & "         testresult.TSC_FCHECKUSCODE, "
           sQry = sQry & "         testresult.TSD_FCHECKDATE, "
           sQry = sQry & "         NVL (BILLMAST.BMC_MLC, 'N') BMC_MLC, "
           sQry = sQry & "         testresult.TSC_DRREMARKS, "
           sQry = sQry & "         testresult.tsc_resultsymbol, "
           sQry = sQry & "         NVL (PDC_RESULTROUND, 'N') PDC_RESULTROUND, "
           sQry = sQry & "         NVL (PDN_RESULTROUND, 0) PDN_RESULTROUND, "
           ' An explicit hide flag on the result is kept as is. When it is null, results of VI or
           ' VV patients default to hidden ('Y') and all others to 'N'.
           sQry = sQry & "         NVL (testresult.tsc_resulthide, "
           sQry = sQry & "              DECODE (NVL (ttc_pttype, 'NO'),  'VI', 'Y',  'VV', 'Y',  'N')) "
           sQry = sQry & "            tsc_resulthide, "
           sQry = sQry & "       (select  MULTIHOSPITAL.MHC_DESC from multihospital where MULTIHOSPITAL.MH_CODE=billmast.mh_code) MHC_DESC, "
           sQry &= "         doctor.DOC_NAME, "
           sQry &= "         INITCAP (LABTECHNICIAN.LTC_DESC) LTC_DESC, "
           sQry &= "         billmast.BMD_DATE, "
           sQry &= "         prodescription.PDC_FORMULA, "
           ' InfectStatus is 'CN' when the patient's CN status row says 'Y', otherwise 'VL' when
           ' the VL row says 'Y', otherwise 'N' when no row exists or the status is 'N'. A status
           ' other than Y or N yields null. Each scalar subquery must return at most one row per
           ' patient and type, or the whole query fails.
           sQry &= "         DECODE ( "
           sQry &= "            NVL ( "
           sQry &= "               (SELECT pdc_status "
           sQry &= "                  FROM pat_dis_status "
           sQry &= "                 WHERE pdc_distype = 'CN' "
           sQry &= "                       AND pat_dis_status.pt_no = testresult.PT_NO), "
           sQry &= "               'N'), "
           sQry &= "            'Y', 'CN', "
           sQry &= "            DECODE ( "
           sQry &= "               NVL ( "
           sQry &= "                  (SELECT pdc_status "
           sQry &= "                     FROM pat_dis_status "
           sQry &= "                    WHERE pdc_distype = 'VL' "
           sQry &= "                          AND pat_dis_status.pt_no = testresult.PT_NO), "
           sQry &= "                  'N'), "
           sQry &= "               'Y', 'VL', "
           sQry &= "               'N', 'N')) "
           sQry &= "            InfectStatus, "
           sQry &= "         testresult.pg_code, "
           ' Any non-null insurance serial marks the bill as insured ('Y').
           sQry &= "         DECODE (NVL (billmast.ins_slno, 'N'), 'N', 'N', 'Y') insured, "
           sQry &= "         NVL (BMC_MLC, 'N') BMC_MLC, "
           sQry &= "         NVL (bmc_donor, 'N') bmc_donor,"
           ' Builds "station/bed" through the outer-joined admission. Outpatient bills have no
           ' ipadmiss row, so bd_code is null and NsBed comes back null.
           sQry &= "   (SELECT nurstation.nsc_desc "
           sQry &= "     ||'/' "
           sQry &= "     || bed.bdc_no "
           sQry &= "   FROM bed , "
           sQry &= "     nurstation "
           sQry &= "   WHERE bed.ns_code=nurstation.ns_code "
           sQry &= "   AND bed.bd_code  =ipadmiss.bd_code "
           sQry &= "   ) NsBed,progroup.pgn_order, progroup.pgc_desc, prodescription.pdn_order, prodescription.pd_code, testresult.tgn_no, billmast.bmd_date,"
           ' This second PDC_GROUP alias differs from the earlier one only in that a null group
           ' reads 'N' here.
           sQry &= " (select  nvl(prodescription.PDC_GROUP,'N') from prodescription where prodescription.pd_code=testresult.pd_code) PDC_GROUP,nvl(billdetl.BDN_REFUNDAMT,0) BDN_REFUNDAMT,"
           sQry &= "  nvl(TESTRESULT.TSC_TESTOUTSIDE,'N') TSC_TESTOUTSIDE, NVL(TESTRESULT.TSC_ABNORMAL,'N')TSC_ABNORMAL,testresult.TSC_TESTOUTSIDEREMARKS TESTOUTSIDEREMARKS"
           ' The old-style join makes billmast, billdetl, prodescription, progroup and doctor
           ' inner joins. A result whose bill doctor or group has no match is therefore dropped.
           ' Each matching bill line for the main procedure yields its own row.
           sQry &= "    FROM testresult, "
           sQry &= "         billmast, "
           sQry &= "         prodescription, "
           sQry &= "         progroup, "
           sQry &= "              doctor, "
           sQry &= "         LABTECHNICIAN,ipadmiss,billdetl "
           sQry &= "   WHERE     testresult.bmc_slno = billmast.bmc_slno "
           ' Bill lines are matched on the main procedure code, while prodescription below is
           ' matched on the sub-procedure. Columns such as pdc_desc and pdn_order therefore
           ' describe the sub-test, and MainProcedure comes from its own subquery.
           sQry &= "   AND billdetl.bmc_slno=billmast.bmc_slno AND billdetl.pd_code=testresult.pd_code"
           sQry &= "                AND LABTECHNICIAN.LT_CODE(+) = TESTRESULT.LT_CODE "
           sQry &= "         AND prodescription.pd_code = testresult.TSC_PDCODESUB "
           sQry &= "         AND billmast.do_code = doctor.do_code "
           sQry &= "          AND progroup.pg_code = testresult.pg_code  "
           sQry &= "    AND billmast.ip_no =ipadmiss.ip_no(+)"
           ' Only results still not entered (null or 'N') are listed. Setting TSC_ENTERED to any
           ' other value removes the row from this list.
           sQry &= "         AND  nvl(testresult.TSC_ENTERED,'N') = 'N'  "
           ' With NULL fed to NVL, both sides reduce to '-', so this condition holds for every
           ' row. Hospital narrowing comes only from MH_CODE below.
           sQry &= "         AND DECODE (NVL (NULL, '-'), '-', '-', billmast.mh_code) = "
           sQry &= "                DECODE (NVL (NULL, '-'), '-', '-', NULL) "

           If Pg_Code.Trim.Length > 0 Then
               ' Turns a comma list into a quoted IN list: "P1,P2," loses its quotes, then its
               ' trailing comma, then becomes 'P1','P2'. Spaces are not trimmed per item, so "P1,
               ' P2" would produce ' P2' with a leading space.
               Pg_Code = "'" & Pg_Code.Replace("'", "").TrimEnd(",").Replace(",", "','") & "'"
               sQry = sQry & "         AND testresult.pg_code IN "
               sQry += "                (" & Pg_Code.Trim & ")"
           End If
           If MH_CODE.Trim.Length > 0 Then
               ' Doubling single quotes keeps the inlined literal well-formed when a code contains
               ' an apostrophe.
               sQry = sQry & "         AND billmast.mh_code = '" & MH_CODE.Trim.Replace("'", "''") & "' "
           End If
           If BillNO.Trim.Length > 0 Then
               sQry = sQry & "         AND testresult.bmc_slno =" & "'" & BillNO.Trim.Replace("'", "''") & "' "
           End If
           If PT_NO.Trim.Length > 0 Then
               sQry = sQry & "         AND testresult.pt_no =" & "'" & PT_NO.Trim.Replace("'", "''") & "' "
           End If
           '1.When Sample Collection is Required = 'All' (LAMC_PARA=A), all 'Result Entry Not done' Samples which are Sample Accepted (Even if the sample is not collected) should be listed for Result entry.
           '2.When Sample Collection is Required = 'Yes'(LAMC_PARA=Y), only samples which are Sample Accepted & Sample is Collected (Sample Id generated) should be listed for Result entry.

           If _Filter.Trim.Length > 0 Then
               ' The fragment is appended verbatim, so the caller must pass complete SQL that
               ' starts with its own AND.
               sQry += _Filter.Trim
           End If
           ' When SCRequired is neither "A" nor "Y", no sample condition is added and rows are
           ' listed regardless of acceptance or collection.
           If oLabSetting.SCRequired = "A" Then
               sQry = sQry & " and nvl(testresult.TSC_SMPACCEPTED,'N')='Y'"
           ElseIf oLabSetting.SCRequired = "Y" Then
               sQry = sQry & " and nvl(testresult.SMC_SLNO,'N') <> 'N'"
           End If
           ' Restricts rows to the outlet and drops fully refunded bill lines. Net 100 with refund
           ' 40 leaves 60 and is kept, net 100 with refund 100 leaves 0 and is dropped, and a net
           ' of 0 (a free test) is kept.
           sQry = sQry & "         AND testresult.LABOUTLET = '" & lbCode.Trim.Replace("'", "''") & "' AND ((NVL(BILLDETL.BMN_NETAMT,0) - NVL(BILLDETL.BDN_REFUNDAMT,0)) > 0 or NVL(BILLDETL.BMN_NETAMT,0)=0) "
           'Code Changed to sort Main Test when TGN_NO is Null
           sQry &= " ORDER BY  NVL(COALESCE(TESTRESULT.TGN_NO, PRODESCRIPTION.PDN_ORDER, PROGROUP.PGN_ORDER),ROW_NUMBER() OVER (PARTITION BY PROGROUP.PGC_DESC ORDER BY PROGROUP.PGC_DESC ASC)) "
           ' The ORDER BY just appended sorts by the first non-null of TGN_NO, sub-procedure order
           ' and group order. Rows with all three null fall back to their row number inside their
           ' group description.
           oCmd.CommandText = sQry
           ' Load pulls every row before the Using block closes the reader, and the reader is
           ' closed before the connection.
           Using drDataReader As OleDbDataReader = oCmd.ExecuteReader()
               oDS.Load(drDataReader)
           End Using
           oOconn.Close()
           Return oDS
       Catch ex As Exception
           ' The log entry records the method and class names through reflection, plus the raw URL
           ' of the current request.
           ObjAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
           Return Nothing
       Finally
           oCmd.Dispose()
           ' Runs after both the normal Return and the Catch Return, so the connection is released
           ' on every path.
           oOconn.Dispose()
       End Try
   End Function

   ''' <summary>
   ''' Fetches patient and bill header data used when printing results for one or more bill serials.
   ''' When pdcode is given, it also restricts rows to those sub-procedures. Returns Nothing on
   ''' failure.
   ''' </summary>
   Public Function GetPatientInfoInPrintNew(ByVal bmcslno As String, ByVal bmccnt As String, Optional ByVal bmno As String = "", Optional ByVal pdcode As String = "") As DataTable
       Dim ObjAppSettings As New AppSettings
       Dim oOconn As OleDb.OleDbConnection = New OleDb.OleDbConnection
       Dim oCmd As OleDb.OleDbCommand = New OleDb.OleDbCommand
       Dim oDS As DataTable = New DataTable
       Dim sQry As String = ""
       Dim SpName As String = ""
       Try
           oOconn.ConnectionString = ObjAppSettings.GetConnectionString()
           oOconn.Open()
           sClinicalUser = ObjAppSettings.GetClinicalUser
           oCmd.Connection = oOconn
           ' DISTINCT collapses repeats caused by the bill-line join. One bill can still give
           ' several rows when per-test columns differ, such as sample date, entry or check dates,
           ' SMC_SLNO or worklist number.
           sQry = " SELECT DISTINCT BILLMAST.PT_NO, "
           sQry = sQry & "       SALUTATION.SAC_ALIAS, "
           sQry = sQry & "       BILLMAST.PTC_NAME, "
           sQry = sQry & "       BILLMAST.BM_NO, "
           sQry = sQry & "       BILLMAST.BMD_DATE, "
           sQry = sQry & "       BILLMAST.PTN_DAYAGE, "
           sQry = sQry & "       BILLMAST.PTN_MONTHAGE, "
           sQry = sQry & "       '' NURSE, "
           sQry = sQry & "       '' NURSE1, "
           sQry = sQry & "       '' BED, "
           sQry = sQry & "       '' BED1, "
           sQry = sQry & "       BILLMAST.PTN_YEARAGE, "
           sQry = sQry & "       BILLMAST.DO_CODE, "
           sQry = sQry & "       BILLMAST.PTC_SEX, "
           sQry = sQry & "       BILLMAST.BMC_IPOP, "
           sQry = sQry & "       BILLMAST.IP_NO IP_NO, "
           sQry = sQry & "       BILLMAST.BMC_SLNO, "
           sQry = sQry & "       '' STARTCHAR, "
           sQry = sQry & "       SAMPLECOLLECTION.SMC_DATE SAMPLEDT, "
           sQry = sQry & "       TESTRESULT.TSD_ENTDATE RSLTEDT, "
           sQry = sQry & "       TESTRESULT.TSD_CHECKDATE RSLTCKT, "
           sQry = sQry & "       nvl(BILLMAST.BMC_MLC,'N') BMC_MLC, "
           sQry = sQry & "       BILLMAST.BMC_PTCODE, "
           sQry = sQry & "       BILLMAST.UT_CODE, "
           sQry = sQry & "       '' DP_CODE, "
           sQry = sQry & "       DOCTOR.DOC_NAME, "
           sQry = sQry & "       BED.BDC_NO, "
           sQry = sQry & "       DEPARTMENT.DPC_DESC, "
           sQry = sQry & "       TESTRESULT.SMC_SLNO,DECODE(NVL(BILLMAST.INS_SLNO,'N'),'N','N','Y') INSURED,  "
           sQry = sQry & "       BILLMAST.BMN_TOKEN  OPN_TOKEN, "
           sQry = sQry & "       NURSTATION.NSC_DESC,  "
           ' SECSAMDATE is the latest non-cancelled collection date for the bill, limited to the
           ' pdcode list when one is given. Its parameters are added first because its markers
           ' come first in the text. Binding order is therefore pdcode here, then bmcslno, then
           ' pdcode again in the WHERE clause.
           sQry = sQry & "       (SELECT MAX(SMC_DATE) FROM SAMPLECOLLECTION WHERE BMC_SLNO = TESTRESULT.BMC_SLNO" & If(Len(pdcode) > 0, " AND TSC_PDCODESUB IN (" & AddInListParametersSkipBlank(oCmd, pdcode) & ")", "") & " AND SMC_CANCEL IS NULL) SECSAMDATE,TESTRESULT.TSC_WORKLISTNO   "
           sQry = sQry & "  FROM TESTRESULT, "
           sQry = sQry & "       BILLMAST, "
           sQry = sQry & "       SALUTATION, "
           sQry = sQry & "       DOCTOR, "
           sQry = sQry & "       SPECIALITY, "
           sQry = sQry & "       DEPARTMENT, "
           sQry = sQry & "       BED,"
           sQry = sQry & "       SAMPLECOLLECTION, "
           sQry = sQry & "       BILLDETL, "
           sQry = sQry & "       NURSTATION,IPADMISS "
           sQry = sQry & " WHERE     TESTRESULT.BMC_SLNO = BILLMAST.BMC_SLNO "
           sQry = sQry & "       AND BILLMAST.BMC_SLNO   = BILLDETL.BMC_SLNO "
           sQry = sQry & "       AND BILLDETL.PD_CODE = TESTRESULT.PD_CODE "
           sQry = sQry & "       AND BILLMAST.SA_CODE = SALUTATION.SA_CODE "
           ' Sample collection, doctor, speciality, department, admission, bed and nurse station
           ' are all outer-joined, so a missing link leaves nulls instead of dropping the row. The
           ' salutation join is inner, so a bill without a salutation match is excluded.
           sQry = sQry & "       AND SAMPLECOLLECTION.SMC_SLNO(+) = TESTRESULT.SMC_SLNO "
           sQry = sQry & "       AND BILLMAST.DO_CODE = DOCTOR.DO_CODE(+) "
           sQry = sQry & "       AND DOCTOR.SP_CODE = SPECIALITY.SP_CODE(+) "
           sQry = sQry & "       AND SPECIALITY.DP_CODE = DEPARTMENT.DP_CODE(+) "
           sQry = sQry & "       AND BILLMAST.IP_NO = IPADMISS.IP_NO(+) AND IPADMISS.BD_CODE = BED.BD_CODE(+) "
           sQry = sQry & "       AND BED.NS_CODE = NURSTATION.NS_CODE(+) "
           ' bmcslno is a comma list whose items may be quoted, and blank items are skipped. A
           ' list with no non-blank item produces "IN ()", which the database rejects, so the
           ' method logs the error and returns Nothing.
           sQry = sQry & "       AND TESTRESULT.BMC_SLNO IN (" & AddInListParametersSkipBlank(oCmd, bmcslno) & ") "

           ' Len treats Nothing as length 0, so a missing pdcode skips this filter as well as the
           ' one inside SECSAMDATE.
           If Len(pdcode) > 0 Then
               sQry = sQry & "       AND TESTRESULT.TSC_PDCODESUB IN (" & AddInListParametersSkipBlank(oCmd, pdcode) & ") "
           End If

           oCmd.CommandText = sQry
           Using drDataReader As OleDbDataReader = oCmd.ExecuteReader()
               oDS.Load(drDataReader)
           End Using
           oOconn.Close()
           Return oDS
       Catch ex As Exception
           ObjAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
           Return Nothing
       Finally
           oCmd.Dispose()
           oOconn.Dispose()
       End Try
   End Function
   ''' <summary>
   ''' Counts the menu entries of a module that match ReportType and, optionally, a unique menu ID,
   ''' and that the user may reach. The result is greater than zero when access exists. Returns 0 on
   ''' any error, which callers cannot tell apart from having no rights.
   ''' </summary>
   Public Function GetUserRightsCount(ByVal HoCode As String, ByVal UserId As String, ByVal UserName As String, ByVal sModule As String, Optional ByVal ReportType As String = "E", Optional ByVal UniqueID As String = "") As Integer
       Dim ObjAppSettings As New AppSettings
       Dim oOconn As OleDb.OleDbConnection = New OleDb.OleDbConnection
       Dim oCmd As OleDb.OleDbCommand = New OleDb.OleDbCommand
       Dim oDS As DataTable = New DataTable
       Dim sQry As String = ""
       Dim sLinked As String
       sLinked = ""
       Try
           oOconn.ConnectionString = ObjAppSettings.GetConnectionString
           oOconn.Open()
           oCmd.Connection = oOconn
           ' ExecuteScalar takes the first row's flag. If HOSPITAL has no rows, sLinked becomes
           ' Nothing, which does not equal "Y", so group lookup falls to USERS.
           sQry = "Select NVL(HOC_CENTRALHOSPITAL,'N') HOC_CENTRALHOSPITAL FROM HOSPITAL "
           oCmd.CommandText = sQry
           sLinked = oCmd.ExecuteScalar()
           ' Two fixed user names, compared case-insensitively after trimming, skip WEBRIGHTS
           ' entirely. For them every matching submenu of the module is counted.
           If UserName.ToUpper.Trim = "DSOFT" Or UserName.ToUpper.Trim = "SUPERVISOR" Then
               sQry = " SELECT NVL(COUNT(*), 0) CNT  "
               sQry &= "FROM   WEBMENU A,  "
               sQry &= "       SUBMENU B  "
               sQry &= "WHERE  A.CMODULE = B.CMODULE  "
               sQry &= "       AND A.NMAIN_MENU = B.NMAIN_MENU  "
               sQry &= "       AND A.CMODULE = '" & Replace(sModule, "'", "''") & "'  "
               ' ReportType is wrapped in quotes so the helper strips them and binds a single
               ' value: E becomes parameter E. A comma inside it would split it and leave stray
               ' quotes, for example E,R gives 'E and R'.
               sQry &= "       AND B.ENTRY_REPORT IN ( " & AddInListParametersSkipBlank(oCmd, "'" & ReportType & "'") & " )  "
               If UniqueID.Trim.Length > 0 Then
                   ' Oracle treats '' as NULL, so a menu row whose CMENU_UNIQUEID is null never
                   ' matches a given UniqueID.
                   sQry &= "       AND NVL(A.CMENU_UNIQUEID, '') = '" & Replace(UniqueID, "'", "''") & "'  "
               End If
           Else
               sQry = " SELECT NVL(COUNT(*), 0) CNT  "
               sQry &= "FROM   WEBMENU A,  "
               sQry &= "       SUBMENU B,  "
               sQry &= "       WEBRIGHTS  "
               sQry &= "WHERE  A.CMODULE = B.CMODULE  "
               sQry &= "       AND A.NMAIN_MENU = B.NMAIN_MENU  "
               sQry &= "       AND A.CMODULE = '" & Replace(sModule, "'", "''") & "'  "
               sQry &= "       AND B.ENTRY_REPORT IN ( " & AddInListParametersSkipBlank(oCmd, "'" & ReportType & "'") & " )  "
               ' Although WEBRIGHTS is outer-joined, the GRP_KEY IN condition below needs a
               ' matching rights row. Only submenus granted to one of the user's groups are
               ' counted, and a submenu granted to two of them counts twice.
               sQry &= "       AND A.CMODULE = WEBRIGHTS.CMODULE(+)  "
               sQry &= "       AND A.NSUBMENU_ID = WEBRIGHTS.NSUBMENU_ID(+)  "
               ' In central-hospital mode the user's groups are taken per clinic from USERCLINICS
               ' for HoCode. Otherwise they come from USERS and HoCode is ignored.
               If sLinked = "Y" Then
                   sQry &= "       AND WEBRIGHTS.GRP_KEY IN (SELECT GRP_KEY  "
                   sQry &= "                                 FROM   USERCLINICS  "
                   sQry &= "                                 WHERE  US_CODE = '" & Replace(UserId, "'", "''") & "'  "
                   sQry &= "                                        AND MH_CODE = '" & Replace(HoCode, "'", "''") & "')  "
               Else
                   sQry &= "       AND WEBRIGHTS.GRP_KEY IN (SELECT GRP_KEY  "
                   sQry &= "                                 FROM   USERS  "
                   sQry &= "                                 WHERE  US_CODE = '" & Replace(UserId, "'", "''") & "'  "
                   sQry &= "                                       )  "
               End If
               If UniqueID.Trim.Length > 0 Then
                   sQry &= "       AND NVL(A.CMENU_UNIQUEID, '') = '" & Replace(UniqueID, "'", "''") & "'  "
               End If
           End If
           oCmd.CommandText = sQry
           Dim oObj As Object = oCmd.ExecuteScalar
           oOconn.Close()
           ' COUNT wrapped in NVL always returns a number here, so CInt does not meet a null.
           Return CInt(oObj)
       Catch ex As Exception
           ObjAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
           Return 0
       Finally
           oCmd.Dispose()
           oOconn.Dispose()
       End Try
   End Function
   ''' <summary>
   ''' Returns name, code, designation, qualification, registration number and signature image for a
   ''' lab technician (Type "L") or an application user (Type "U"). It uses the OracleClient
   ''' provider and a separate connection string. Both branches use the same column aliases, so
   ''' callers read one shape of table whichever type they ask for.
   ''' </summary>
   Public Function GetDetailsOfUsers(ByVal Code As String, ByVal Type As String) As DataTable
       Dim ObjAppSettings As New AppSettings
       Dim oOconn As OracleClient.OracleConnection = New OracleClient.OracleConnection
       Dim oCmd As OracleClient.OracleCommand = New OracleClient.OracleCommand
       Dim oDS As DataTable = New DataTable
       Dim sQry As String = ""
       Dim sLinked As String
       sLinked = ""
       Try
           oOconn.ConnectionString = ObjAppSettings.GetConnectionStringForFunc()
           oOconn.Open()
           oCmd.Connection = oOconn
           Select Case Type
               Case "L"
                   sQry = "  SELECT LTC_DESC,  "
                   sQry &= "       LT_CODE,  "
                   sQry &= "       LTC_DESG,  "
                   sQry &= "       LTC_QUALIFICATION,  "
                   sQry &= "       NVL(SIG, NULL) SIG,  "
                   sQry &= "       LTC_REGNO  "
                   sQry &= "FROM   LABTECHNICIAN,  "
                   sQry &= "       SIGNATURE  "
                   ' Placing SIG_TYPE(+) inside the outer join means a technician without a
                   ' signature of this type is still returned, just with SIG null. Type is inlined
                   ' as is, and within this branch it can only be "L".
                   sQry &= "WHERE  LABTECHNICIAN.LT_CODE = SIGNATURE.DO_CODE (+)  "
                   sQry &= "       AND LT_CODE = '" & Replace(Code, "'", "''") & "'  "
                   sQry &= "       AND SIG_TYPE(+) = '" & Type & "'  "
                   sQry &= "ORDER  BY LABTECHNICIAN.LTC_DESC ASC "
               Case "U"
                   ' The display name falls back from the real name to the login name. Empty
                   ' columns keep the same layout as the technician branch.
                   sQry = "  SELECT nvl(USC_REALNAME,USC_NAME) LTC_DESC,  "
                   sQry &= "       USERS.US_CODE LT_CODE,  "
                   sQry &= "       '' LTC_DESG,  "
                   sQry &= "       '' LTC_QUALIFICATION,  "
                   sQry &= "       NVL(SIG, NULL) SIG,  "
                   sQry &= "       '' LTC_REGNO  "
                   sQry &= "FROM   USERS,  "
                   sQry &= "       SIGNATURE  "
                   sQry &= "WHERE  USERS.US_CODE = SIGNATURE.DO_CODE (+)  "
                   sQry &= "       AND USERS.US_CODE = '" & Replace(Code, "'", "''") & "'  "
                   ' Within this branch Type can only be "U", so the outer-joined signature is the
                   ' user's "U" signature.
                   sQry &= "       AND SIG_TYPE(+) = '" & Type & "'  "
               Case "D"

           End Select
           oCmd.CommandText = sQry
           Using drDataReader As OracleClient.OracleDataReader = oCmd.ExecuteReader()
               oDS.Load(drDataReader)
           End Using
           oOconn.Close()
           Return oDS
       Catch ex As Exception
           ObjAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
           Return Nothing
       Finally
           oCmd.Dispose()
           oOconn.Dispose()
       End Try
   End Function

   ''' <summary>
   ''' Turns a comma list into positional parameters and returns the marker text, such as "?,?", to
   ''' put inside IN (...). Each item is trimmed and blanks are skipped. One pair of surrounding
   ''' single quotes is removed and doubled inner quotes are undone. For example " 'A''B', C ,,"
   ''' binds A'B and C and returns "?,?". Each parameter is appended to oCmd, so calls must follow
   ''' the order their markers take in the SQL. An empty or all-blank list returns "".
   ''' </summary>
   Private Function AddInListParametersSkipBlank(ByVal oCmd As OleDb.OleDbCommand, ByVal sList As String) As String
       Dim sMarks As New System.Collections.Generic.List(Of String)
       For Each sItem As String In sList.Split(","c)
           Dim sValue As String = sItem.Trim
           If sValue.Length = 0 Then Continue For
           ' The length check keeps a lone "'" from reaching Substring with a length of -1, which
           ' would throw. That item is instead bound as the quote character itself.
           If sValue.Length >= 2 AndAlso sValue.StartsWith("'") AndAlso sValue.EndsWith("'") Then
               sValue = sValue.Substring(1, sValue.Length - 2).Replace("''", "'")
           End If
           oCmd.Parameters.AddWithValue("?", sValue)
           sMarks.Add("?")
       Next
       Return String.Join(",", sMarks.ToArray())
   End Function
End Class
