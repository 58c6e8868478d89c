' Loads the lab test results that are waiting to be checked or verified for one lab outlet, as a
' DataTable for the caller. GetResultVerificationCheck first reads the lab's parameter settings
' for the session's HoCode and the lab code. It then builds a single Oracle SQL string over OleDb,
' adding WHERE clauses according to those settings, a web.config app setting and its optional
' arguments. The query joins each test result with its bill, procedure, group, doctor, technician,
' admission and bill detail rows. On any exception it logs the error and returns Nothing instead
' of a table.
Imports Cylaza.Sysatro.CAS.Core
Imports System.Data.OleDb
Imports System.Web
Imports System.Reflection

Partial Public Class LabResultDAL

    ''' <summary>
    ''' Returns one row per test result that is not yet fully checked. An empty pdcode, BmcSlno or
    ''' BmcCnt adds no filter on that column, while lbCode always restricts the outlet. DblVeri
    ''' keeps only TSC_CHECKED 'F' and ProResult keeps only 'P'. If both are True, no row can
    ''' satisfy both, so the table comes back empty. Callers must handle a Nothing result, which is
    ''' what a failure produces.
    ''' </summary>
    Public Function GetResultVerificationCheck(ByVal pdcode As String, ByVal lbCode As String, Optional ByVal BmcSlno As String = "", Optional ByVal DblVeri As Boolean = False, Optional ByVal ProResult As Boolean = False, Optional ByVal BmcCnt As String = "") As DataTable
        Dim objAdaptar As AppSettings = New AppSettings()
        Dim dt As DataTable
        Dim cmd As OleDbCommand
        Dim cnn As OleDbConnection = New OleDbConnection
        cmd = New OleDbCommand
        dt = New DataTable

        Dim sStr As String = ""
        Dim sTestDiscount As String = ""

        Try
            Dim objLabparam As LABParameterSettingDTO = New LABParameterSettingDTO
            ' The settings are read before the connection opens because later filters depend on
            ' them: AllowMechineResltForEntryUser, OutsideResultEntry and SCRequired. The call
            ' needs HttpContext.Current and a session, so it only works inside a web request.
            objLabparam = GetLabParameter(HttpContext.Current.Session("HoCode"), lbCode.Trim)
            cnn.ConnectionString = objAdaptar.GetConnectionString()
            cnn.Open()

            Me.sClinicalUser = objAdaptar.GetClinicalUser()

            cmd.Connection = cnn

            sStr = " SELECT testresult.BMC_SLNO, "
            sStr = sStr & "         testresult.BMC_CNT, "
            sStr = sStr & "         billmast.bm_no bm_no, "
            sStr = sStr & "         billmast.pt_no pt_no, "
            ' The salutation alias and a dot are prefixed to the bill's patient name. An alias of
            ' 'Mr' and a name of 'Ravi' give "Mr.Ravi".
            sStr = sStr & "           (SELECT NVL(SALUTATION.SAC_ALIAS,'')||'.'  FROM SALUTATION,PATIENT  WHERE PATIENT.SA_CODE=SALUTATION.SA_CODE  AND PATIENT.PT_NO    =billmast.pt_no)||billmast.ptc_name ptc_name, "
            sStr = sStr & "         billmast.PTC_SEX, "
            sStr = sStr & "         billmast.bmd_date, "
            sStr = sStr & "         NVL (billmast.PTN_YEARAGE, 0) PTN_YEARAGE, "
            sStr = sStr & "         NVL (billmast.PTN_MONTHAGE, 0) PTN_MONTHAGE, "
            sStr = sStr & "         NVL (billmast.PTN_DAYAGE, 0) PTN_DAYAGE, "
            sStr = sStr & "         prodescription.pdc_desc, "
            sStr = sStr & "         testresult.PD_CODE, "
            sStr = sStr & "         testresult.TSC_PDCODESUB, "
            sStr = sStr & "         (SELECT pdc_desc "
            sStr = sStr & "            FROM prodescription "
            sStr = sStr & "           WHERE pd_code = testresult.TSC_PDCODESUB) "
            sStr = sStr & "            testDesc, "

            sStr = sStr & "         (SELECT pdc_desc "
            sStr = sStr & "            FROM prodescription "
            sStr = sStr & "           WHERE pd_code = testresult.TSC_MAIN_PDCODESUB) "
            sStr = sStr & "            Subprocedure, "
            ' Double verification comes from the result row's own flag when it is set, otherwise
            ' from the sub-procedure's flag, otherwise 'N'. The same expression is selected again
            ' further down.
            sStr = sStr & "         (SELECT NVL (testresult.TSC_DOUBLEVERIFICATION, NVL (PDC_DOUBLEVERIFICATION, 'N')) PDC_DOUBLEVERIFICATION "
            sStr = sStr & "            FROM prodescription "
            sStr = sStr & "           WHERE pd_code = testresult.TSC_PDCODESUB) "
            sStr = sStr & "            PDC_DOUBLEVERIFICATION, "
            sStr = sStr & "         testresult.TSC_UNITS, "
            sStr = sStr & "         testresult.TSC_RESULT, "
            sStr = sStr & "         testresult.TSN_RESULT, "
            sStr = sStr & "         testresult.TSC_NORMAL, "
            sStr = sStr & "         NVL (testresult.TSN_FROM_NORM, 0) TSN_FROM_NORM, "
            sStr = sStr & "         NVL (testresult.TSN_TO_NORM, 0) TSN_TO_NORM, "
            sStr = sStr & "         testresult.lt_code, "
            sStr = sStr & "         nvl(testresult.TSC_ENTERED,'N') TSC_ENTERED, "
            sStr = sStr & "         NVL (testresult.TSC_CHECKED, 'N') TSC_CHECKED, "
            sStr = sStr & "         testresult.TSD_CHECKDATE, "
            sStr = sStr & "         testresult.ip_no, "
            sStr = sStr & "         testresult.TSC_PREPUSCODE, "
            sStr = sStr & "         testresult.TSC_chekUSCODE, "
            sStr = sStr & "         testresult.tsd_entdate, "
            sStr = sStr & "         billmast.BMC_IPOP, "
            sStr = sStr & "         testresult.ip_no, "
            ' The test-level report type wins. When PDC_TESTREPTYPE is null it becomes '-', and
            ' DECODE then falls back to the procedure's PDC_REPTYPE.
            sStr = sStr & "         DECODE (NVL (PDC_TESTREPTYPE, '-'), "
            sStr = sStr & "                 '-', prodescription.PDC_REPTYPE, "
            sStr = sStr & "                 PDC_TESTREPTYPE) "
            sStr = sStr & "            PDC_REPTYPE, "
            sStr = sStr & "         NVL (testresult.TSC_NORMTYPE,NVL(prodescription.PDC_NORMTYPE,'N')) "
            sStr = sStr & "            PDC_NORMTYPE, "
            sStr = sStr & "         testresult.ff_code, "
            sStr = sStr & "         testresult.BG_CODE, "
            sStr = sStr & "         TESTRESULT.bgc_rhtype, "
            sStr = sStr & "         nvl(tsc_printed,'N') tsc_printed, "
            sStr = sStr & "         billmast.bmc_cacr, "
            sStr = sStr & "         '' Printed, "
            sStr = sStr & "         '' Checked, "
            sStr = sStr & "         testresult.bmd_coll, "
            sStr = sStr & "         tsc_repeat, "
            sStr = sStr & "         smc_slno, "
            sStr = sStr & "         NVL (TSC_MACHINERESULT, 'N') TSC_MACHINERESULT, "
            sStr = sStr & "         TSC_MAIN_PDCODESUB, "
            sStr = sStr & "         (SELECT pdc_desc "
            sStr = sStr & "            FROM prodescription "
            sStr = sStr & "           WHERE pd_code = testresult.TSC_MAIN_PDCODESUB) "
            sStr = sStr & "            testSubDesc, "
            sStr = sStr & "         (SELECT pdc_desc "
            sStr = sStr & "            FROM prodescription "
            sStr = sStr & "           WHERE pd_code = testresult.pd_code) "
            sStr = sStr & "            MainProcedure, "
            sStr = sStr & "         progroup.pgc_desc, "
            sStr = sStr & "         tgn_no, "
            sStr = sStr & "         pgn_order, "
            sStr = sStr & "         pdn_order, "
            sStr = sStr & "         TESTREMARKS, "
            sStr = sStr & "         NVL (tsc_panic, 'N') tsc_panic, "
            sStr = sStr & "         Panic_From, "
            sStr = sStr & "         Panic_To, "
            sStr = sStr & "         billmast.rh_code, "
            sStr = sStr & "         NVL (tsc_urgent, 'N') tsc_urgent, "
            sStr = sStr & "         NVL (pdc_viewinchecking, 'N') pdc_viewinchecking, "
            sStr = sStr & "         pdc_formula, "
            sStr = sStr & "         '' canremarks, "
            sStr = sStr & "         billmast.do_code, "
            sStr = sStr & "         'N' chkblck, "
            ' Patient type codes are mapped to labels: 'VI' becomes 'VIP', 'VV' becomes 'VVIP',
            ' and anything else, including null, becomes 'NO'.
            sStr = sStr & "         DECODE (NVL (ttc_pttype, 'NO'),  'VI', 'VIP',  'VV', 'VVIP',  'NO') "
            sStr = sStr & "            ttc_pttype, "
            sStr = sStr & "         billmast.mh_code, "
            sStr = sStr & "         testresult.TSC_PROVRESULT_USCODE, "
            sStr = sStr & "         testresult.TSD_PROVRESULT_DATE, "
            sStr = sStr & "         NVL (testresult.TSC_DOUBLEVERIFICATION, "
            sStr = sStr & "              NVL (prodescription.PDC_DOUBLEVERIFICATION, 'N')) "
            sStr = sStr & "            PDC_DOUBLEVERIFICATION, "
            sStr = sStr & "         testresult.TSC_FCHECKUSCODE, "
            sStr = sStr & "         testresult.TSD_FCHECKDATE, "
            sStr = sStr & "         NVL (BILLMAST.BMC_MLC, 'N') BMC_MLC, "
            sStr = sStr & "         testresult.TSC_DRREMARKS, "
            sStr = sStr & "         testresult.tsc_resultsymbol, "
            sStr = sStr & "         NVL (PDC_RESULTROUND, 'N') PDC_RESULTROUND, "
            sStr = sStr & "         NVL (PDN_RESULTROUND, 0) PDN_RESULTROUND, "
            ' If the result row has no hide flag of its own, results are hidden ('Y') for VI and
            ' VV patients and shown ('N') for everyone else.
            sStr = sStr & "         NVL (testresult.tsc_resulthide, "
            sStr = sStr & "              DECODE (NVL (ttc_pttype, 'NO'),  'VI', 'Y',  'VV', 'Y',  'N')) "
            sStr = sStr & "            tsc_resulthide, "
            sStr = sStr & "       (select  MULTIHOSPITAL.MHC_DESC from multihospital where MULTIHOSPITAL.MH_CODE=billmast.mh_code) MHC_DESC, "
            sStr = sStr & "         doctor.DOC_NAME, "
            sStr = sStr & "         INITCAP (LABTECHNICIAN.LTC_DESC) LTC_DESC, "
            sStr = sStr & "         billmast.BMD_DATE, "
            sStr = sStr & "         prodescription.PDC_FORMULA, "
            ' The CN status is checked first, so a patient with both CN and VL set to 'Y' reports
            ' 'CN'. With only VL 'Y' the value is 'VL', and with neither (or no rows) it is 'N'.
            sStr = sStr & "         DECODE ( "
            sStr = sStr & "            NVL ( "
            sStr = sStr & "               (SELECT pdc_status "
            sStr = sStr & "                  FROM pat_dis_status "
            sStr = sStr & "                 WHERE pdc_distype = 'CN' "
            sStr = sStr & "                       AND pat_dis_status.pt_no = testresult.PT_NO), "
            sStr = sStr & "               'N'), "
            sStr = sStr & "            'Y', 'CN', "
            sStr = sStr & "            DECODE ( "
            sStr = sStr & "               NVL ( "
            sStr = sStr & "                  (SELECT pdc_status "
            sStr = sStr & "                     FROM pat_dis_status "
            sStr = sStr & "                    WHERE pdc_distype = 'VL' "
            sStr = sStr & "                          AND pat_dis_status.pt_no = testresult.PT_NO), "
            sStr = sStr & "                  'N'), "
            sStr = sStr & "               'Y', 'VL', "
            sStr = sStr & "               'N', 'N')) "
            sStr = sStr & "            InfectStatus, "
            sStr = sStr & "         testresult.pg_code, "
            sStr = sStr & "         DECODE (NVL (billmast.ins_slno, 'N'), 'N', 'N', 'Y') insured, "
            sStr = sStr & "         NVL (BMC_MLC, 'N') BMC_MLC, "
            sStr = sStr & "         NVL (bmc_donor, 'N') bmc_donor,"
            ' Ward and bed are shown as nurse station description, a slash, then bed number.
            ' Patients without an admission row get null here because ipadmiss is outer-joined.
            sStr = sStr & "   (SELECT nurstation.nsc_desc "
            sStr = sStr & "     ||'/' "
            sStr = sStr & "     || bed.bdc_no "
            sStr = sStr & "   FROM bed , "
            sStr = sStr & "     nurstation "
            sStr = sStr & "   WHERE bed.ns_code=nurstation.ns_code "
            sStr = sStr & "   AND bed.bd_code  =ipadmiss.bd_code "
            sStr = sStr & "   ) NsBed,progroup.pgn_order, progroup.pgc_desc, prodescription.pdn_order, prodescription.pd_code, testresult.tgn_no, billmast.bmd_date,"
            sStr = sStr & " (select  nvl(prodescription.PDC_GROUP,'N') from prodescription where prodescription.pd_code=testresult.pd_code) PDC_GROUP,nvl(billdetl.BDN_REFUNDAMT,0) BDN_REFUNDAMT,"
            sStr = sStr & "  nvl(TESTRESULT.TSC_TESTOUTSIDE,'N') TSC_TESTOUTSIDE, NVL(TESTRESULT.TSC_ABNORMAL,'N')TSC_ABNORMAL"
            ' Old-style comma joins are used. LABTECHNICIAN and ipadmiss are outer-joined with
            ' (+), so results without a technician or admission are kept. Doctor, progroup and
            ' billdetl are inner joins, so results missing any of those are dropped.
            sStr = sStr & "    FROM testresult, "
            sStr = sStr & "         billmast, "
            sStr = sStr & "         prodescription, "
            sStr = sStr & "         progroup, "
            sStr = sStr & "              doctor, "
            sStr = sStr & "         LABTECHNICIAN,ipadmiss,billdetl "
            sStr = sStr & "   WHERE     testresult.bmc_slno = billmast.bmc_slno "
            ' Bill detail is matched on bill number, main procedure code and BMC_CNT, which ties
            ' each result to its own billed line.
            sStr = sStr & "   AND billdetl.bmc_slno=billmast.bmc_slno AND billdetl.pd_code=testresult.pd_code AND billdetl.BMC_CNT=testresult.BMC_CNT"

            sStr = sStr & "                AND LABTECHNICIAN.LT_CODE(+) = TESTRESULT.LT_CODE "
            ' Procedure attributes such as formula and view-in-checking come from the
            ' sub-procedure (TSC_PDCODESUB), not the main pd_code.
            sStr = sStr & "         AND prodescription.pd_code = testresult.TSC_PDCODESUB "
            sStr = sStr & "         AND billmast.do_code = doctor.do_code "
            sStr = sStr & "          AND progroup.pg_code = testresult.pg_code  "
            sStr = sStr & "    AND billmast.ip_no =ipadmiss.ip_no(+)"


            Dim iDefaultAllInLabResultPrint As Integer = 0
            ' The app setting is converted implicitly to Integer. A missing setting leaves 0. A
            ' non-numeric value throws, which the Catch turns into a Nothing result.
            Dim sAllInLabResultPrint As String = System.Configuration.ConfigurationManager.AppSettings("DefaultAllInLabResultPrint")
            If Not IsNothing(sAllInLabResultPrint) Then
                iDefaultAllInLabResultPrint = sAllInLabResultPrint
            End If

            ' At 0, only results that have been entered are listed. Formula tests marked
            ' view-in-checking are listed whether or not they were entered, so calculated values
            ' can be checked. Any other setting value skips this filter.
            If iDefaultAllInLabResultPrint = 0 Then
                ' When the setting is "N", only the entry states 'J' and 'Y' count as entered.
                ' Otherwise any state except 'N' counts.
                If objLabparam.AllowMechineResltForEntryUser = "N" Then
                    sStr = sStr & "         AND (nvl(testresult.TSC_ENTERED,'N') IN('J','Y') OR (pdc_viewinchecking = 'Y'  and nvl(pdc_formula,'N')<>'N')) "
                Else
                    sStr = sStr & "         AND (nvl(testresult.TSC_ENTERED,'N') <> 'N' OR (pdc_viewinchecking = 'Y'  and nvl(pdc_formula,'N')<>'N')) "
                End If
            End If
            ' A setting of "N" excludes tests done outside; any other value lets them through.
            If objLabparam.OutsideResultEntry = "N" Then
                sStr = sStr & "            and nvl(TESTRESULT.TSC_TESTOUTSIDE,'N')='N' "
            End If
            ' Rows already in state 'Y' or 'O' are always excluded. The two flags below narrow the
            ' remaining rows further.
            sStr = sStr & "         AND nvl(testresult.TSC_CHECKED,'N') NOT IN ('Y', 'O') "
            If DblVeri = True Then
                sStr = sStr & "               AND nvl(testresult.TSC_CHECKED,'N') = 'F'"
            End If
            If ProResult = True Then
                sStr = sStr & "               AND nvl(testresult.TSC_CHECKED,'N') = 'P'"
            End If
            sStr = sStr & "         AND DECODE (NVL (NULL, '-'), '-', '-', billmast.mh_code) = "
            sStr = sStr & "                DECODE (NVL (NULL, '-'), '-', '-', NULL) "

            ' OleDb binds ? placeholders by position and ignores the parameter names. Parameters
            ' must therefore be added in exactly the order their placeholders appear in the text.
            ' The whole trimmed pdcode is bound as one value, so it must equal a single
            ' sub-procedure code.
            If pdcode.Trim.Length > 0 Then
                sStr = sStr & "         AND testresult.tsc_pdcodesub IN "
                sStr = sStr & "                (?)"
                cmd.Parameters.AddWithValue("TSC_PDCODESUB", pdcode.Trim)
            End If
            If BmcSlno.Trim.Length > 0 Then
                sStr = sStr & "         AND testresult.bmc_slno = ? "
                cmd.Parameters.AddWithValue("BMC_SLNO", BmcSlno.Trim)
            End If
            If BmcCnt.Trim.Length > 0 Then
                sStr = sStr & "         AND testresult.bmc_cnt = ? "
                cmd.Parameters.AddWithValue("BMC_CNT", BmcCnt.Trim)
            End If
            ' "A" requires the sample to be accepted and "Y" requires a sample number to exist.
            ' Any other value adds no sample condition.
            If objLabparam.SCRequired = "A" Then
                sStr = sStr & " and nvl(testresult.TSC_SMPACCEPTED,'N')='Y'"
            ElseIf objLabparam.SCRequired = "Y" Then
                sStr = sStr & " and nvl(testresult.SMC_SLNO,'N') <> 'N'"
            End If
            ' This keeps billed lines that are not fully refunded, plus free lines. Net 500 with
            ' refund 200 leaves 300 and is kept; net 500 with refund 500 leaves 0 and is dropped;
            ' net 0 is kept. LABOUTLET is always the last placeholder, so its parameter is added
            ' last.
            sStr = sStr & "         AND testresult.LABOUTLET = ? AND ((NVL(BILLDETL.BMN_NETAMT,0) - NVL(BILLDETL.BDN_REFUNDAMT,0)) > 0 or NVL(BILLDETL.BMN_NETAMT,0)=0) "
            cmd.Parameters.AddWithValue("LABOUTLET", lbCode.Trim)
            ' Rows sort by the result's TGN_NO, falling back to the procedure order and then the
            ' group order. A row with all three null uses its row number within its group
            ' description instead.
            sStr = sStr & " ORDER BY  NVL(COALESCE(TESTRESULT.TGN_NO, PRODESCRIPTION.PDN_ORDER, PROGROUP.PGN_ORDER),ROW_NUMBER() OVER (PARTITION BY PROGROUP.PGC_DESC ORDER BY PROGROUP.PGC_DESC ASC)) "
            cmd.CommandText = sStr

            ' Disposing the reader at the end of Using releases it before the connection is closed
            ' on the next line.
            Using dr As OleDbDataReader = cmd.ExecuteReader
                dt.Load(dr)
            End Using
            cnn.Close()
            GetResultVerificationCheck = dt
        Catch ex As Exception
            ' The log entry records class name, method name, message and the request's raw URL.
            ' The function then returns Nothing rather than rethrowing.
            objAdaptar.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            GetResultVerificationCheck = Nothing
        Finally
            ' Finally disposes the command and connection on both paths. This also releases a
            ' connection that was left open when an exception skipped cnn.Close.
            cmd.Dispose()
            cnn.Dispose()
        End Try
    End Function


End Class
