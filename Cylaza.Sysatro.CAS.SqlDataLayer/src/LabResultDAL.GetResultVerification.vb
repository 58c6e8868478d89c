' Loads lab test results awaiting verification for one lab outlet into a DataTable.
' GetResultVerification first calls GetLabParameter for the session's hospital and the outlet, and
' those settings decide which status and sample filters are spliced into one large Oracle query.
' The optional arguments add further conditions, and each one's positional OleDb parameter is
' added in the same order as its placeholder in the SQL text. The outlet code is always bound
' last. Any failure is logged and returned to the caller as Nothing.
Imports System.Data.OleDb
Imports Cylaza.Sysatro.CAS.Core
Imports System.Globalization
Imports System.IO
Imports System.Configuration

Partial Public Class LabResultDAL
#Region "GetResultVerification"


    ''' <summary>
    ''' Builds and runs the verification query. Pg_Code is a comma list of group codes, and blank
    ''' optional strings add no condition. DblVeri and ProResult narrow the rows to one checked
    ''' state each. bAddendum switches the query to unapproved addendum entries and skips the normal
    ''' status filters.
    ''' </summary>
    Public Function GetResultVerification(ByVal Pg_Code As String, ByVal lbCode As String, Optional ByVal _Filter As String = "", Optional ByVal MH_CODE As String = "", Optional ByVal BillNO As String = "", Optional ByVal PT_NO As String = "", Optional ByVal DblVeri As Boolean = False, Optional ByVal ProResult As Boolean = False, Optional ByVal bAddendum As Boolean = False, Optional ByVal sRhCode As String = "") As DataTable
        Dim appSettingConfg As New AppSettings()
        Dim sSql As String = ""
        Dim Str As String = ""

        Dim oCommand As New OleDbCommand
        Dim oConnection As New OleDbConnection
        Dim oDataReader As OleDbDataReader
        Dim oDatatable As New DataTable
        Try

            Dim lobjLabParameterSettingDTO As New LABParameterSettingDTO()
            ' The hospital code comes from the web session, so this needs an active session. If
            ' GetLabParameter returns Nothing, the first property read below throws, and the Catch
            ' returns Nothing.
            lobjLabParameterSettingDTO = GetLabParameter(System.Web.HttpContext.Current.Session("HoCode"), lbCode.Trim)

            oConnection.ConnectionString = appSettingConfg.GetConnectionString()
            oConnection.Open()

            ' Only sets the class-level sClinicalUser. The query below does not use it.
            sClinicalUser = appSettingConfg.GetClinicalUser()

            oCommand.Connection = oConnection

            sSql = " SELECT testresult.BMC_SLNO, "
            sSql = sSql & "         testresult.BMC_CNT, "
            sSql = sSql & "         billmast.bm_no bm_no, "
            sSql = sSql & "         billmast.pt_no pt_no, "
            ' Prefixes the patient name with the salutation alias and a dot, so alias Mr and name
            ' John give Mr.John. If no patient row matches, the subquery is null and the plain
            ' bill name remains.
            sSql = sSql & "           (SELECT NVL(SALUTATION.SAC_ALIAS,'')||'.'  FROM SALUTATION,PATIENT  WHERE PATIENT.SA_CODE=SALUTATION.SA_CODE  AND PATIENT.PT_NO    =billmast.pt_no)||billmast.ptc_name ptc_name, "
            sSql = sSql & "         billmast.PTC_SEX, "
            sSql = sSql & "         billmast.bmd_date, "
            sSql = sSql & "         NVL (billmast.PTN_YEARAGE, 0) PTN_YEARAGE, "
            sSql = sSql & "         NVL (billmast.PTN_MONTHAGE, 0) PTN_MONTHAGE, "
            sSql = sSql & "         NVL (billmast.PTN_DAYAGE, 0) PTN_DAYAGE, "
            sSql = sSql & "         prodescription.pdc_desc, "
            sSql = sSql & "         testresult.PD_CODE,testresult.TSC_ADVICE, "
            sSql = sSql & "         testresult.TSC_PDCODESUB, "
            sSql = sSql & "         (SELECT pdc_desc "
            sSql = sSql & "            FROM prodescription "
            sSql = sSql & "           WHERE pd_code = testresult.TSC_PDCODESUB) "
            sSql = sSql & "            testDesc, "
            sSql = sSql & "         (SELECT pdc_desc "
            sSql = sSql & "            FROM prodescription "
            sSql = sSql & "           WHERE pd_code = testresult.TSC_MAIN_PDCODESUB) "
            sSql = sSql & "            Subprocedure, "
            sSql = sSql & "         (SELECT NVL (testresult.TSC_DOUBLEVERIFICATION, NVL (PDC_DOUBLEVERIFICATION, 'N')) PDC_DOUBLEVERIFICATION "
            sSql = sSql & "            FROM prodescription "
            sSql = sSql & "           WHERE pd_code = testresult.TSC_PDCODESUB) "
            sSql = sSql & "            PDC_DOUBLEVERIFICATION, "
            sSql = sSql & "         testresult.TSC_UNITS, "
            sSql = sSql & "         testresult.TSC_RESULT, "
            sSql = sSql & "         testresult.TSN_RESULT, "
            sSql = sSql & "         testresult.TSC_NORMAL, "
            sSql = sSql & "         NVL (testresult.TSN_FROM_NORM, 0) TSN_FROM_NORM, "
            sSql = sSql & "         NVL (testresult.TSN_TO_NORM, 0) TSN_TO_NORM, "
            sSql = sSql & "         testresult.lt_code, "
            sSql = sSql & "         nvl(testresult.TSC_ENTERED,'N') TSC_ENTERED, "
            sSql = sSql & "         NVL (testresult.TSC_CHECKED, 'N') TSC_CHECKED, "
            sSql = sSql & "         testresult.TSD_CHECKDATE, "
            sSql = sSql & "         testresult.ip_no, "
            sSql = sSql & "         testresult.TSC_PREPUSCODE, "
            sSql = sSql & "         testresult.TSC_chekUSCODE, "
            sSql = sSql & "         testresult.tsd_entdate, "
            sSql = sSql & "         billmast.BMC_IPOP, "
            sSql = sSql & "         testresult.ip_no, "
            ' Uses the test's own report type when it is set, and otherwise falls back to the
            ' procedure's PDC_REPTYPE.
            sSql = sSql & "         DECODE (NVL (PDC_TESTREPTYPE, '-'), "
            sSql = sSql & "                 '-', prodescription.PDC_REPTYPE, "
            sSql = sSql & "                 PDC_TESTREPTYPE) "
            sSql = sSql & "            PDC_REPTYPE, "
            sSql = sSql & "         NVL (testresult.TSC_NORMTYPE,nvl(prodescription.PDC_NORMTYPE,'N')) "
            sSql = sSql & "            PDC_NORMTYPE, "
            sSql = sSql & "         testresult.ff_code, "
            sSql = sSql & "         testresult.BG_CODE, "
            sSql = sSql & "         TESTRESULT.bgc_rhtype, "
            sSql = sSql & "         nvl(tsc_printed,'N') tsc_printed, "
            sSql = sSql & "         billmast.bmc_cacr, "
            sSql = sSql & "         '' Printed, "
            sSql = sSql & "         '' Checked, "
            sSql = sSql & "         testresult.bmd_coll, "
            sSql = sSql & "         tsc_repeat, "
            sSql = sSql & "         smc_slno, "
            sSql = sSql & "         NVL (TSC_MACHINERESULT, 'N') TSC_MACHINERESULT, "
            sSql = sSql & "         TSC_MAIN_PDCODESUB, "
            sSql = sSql & "         (SELECT pdc_desc "
            sSql = sSql & "            FROM prodescription "
            sSql = sSql & "           WHERE pd_code = testresult.TSC_MAIN_PDCODESUB) "
            sSql = sSql & "            testSubDesc, "
            sSql = sSql & "         (SELECT pdc_desc "
            sSql = sSql & "            FROM prodescription "
            sSql = sSql & "           WHERE pd_code = testresult.pd_code) "
            sSql = sSql & "            MainProcedure, "
            sSql = sSql & "         (SELECT prodescription.PDC_GROUP "
            sSql = sSql & "            FROM prodescription "
            sSql = sSql & "           WHERE pd_code = testresult.pd_code) "
            sSql = sSql & "            PDC_GROUP, "
            sSql = sSql & "         progroup.pgc_desc, "
            sSql = sSql & "         tgn_no, "
            sSql = sSql & "         pgn_order, "
            sSql = sSql & "         pdn_order, "
            sSql = sSql & "         TESTREMARKS, "
            sSql = sSql & "         NVL (tsc_panic, 'N') tsc_panic, "
            sSql = sSql & "         Panic_From, "
            sSql = sSql & "         Panic_To, "
            sSql = sSql & "         billmast.rh_code, "
            sSql = sSql & "         NVL (tsc_urgent, 'N') tsc_urgent, "
            sSql = sSql & "         NVL (pdc_viewinchecking, 'N') pdc_viewinchecking, "
            sSql = sSql & "         pdc_formula, "
            sSql = sSql & "         '' canremarks, "
            sSql = sSql & "         billmast.do_code, "
            sSql = sSql & "         'N' chkblck, "
            sSql = sSql & "         DECODE (NVL (ttc_pttype, 'NO'),  'VI', 'VIP',  'VV', 'VVIP',  'NO') "
            sSql = sSql & "            ttc_pttype, "
            sSql = sSql & "         billmast.mh_code, "
            sSql = sSql & "         testresult.TSC_PROVRESULT_USCODE, "
            sSql = sSql & "         testresult.TSD_PROVRESULT_DATE, "
            sSql = sSql & "         NVL (testresult.TSC_DOUBLEVERIFICATION, "
            sSql = sSql & "              NVL (prodescription.PDC_DOUBLEVERIFICATION, 'N')) "
            sSql = sSql & "            PDC_DOUBLEVERIFICATION, "
            sSql = sSql & "         testresult.TSC_FCHECKUSCODE, "
            sSql = sSql & "         testresult.TSD_FCHECKDATE, "
            sSql = sSql & "         NVL (BILLMAST.BMC_MLC, 'N') BMC_MLC, "
            sSql = sSql & "         testresult.TSC_DRREMARKS, "
            sSql = sSql & "         testresult.tsc_resultsymbol, "
            sSql = sSql & "         NVL (PDC_RESULTROUND, 'N') PDC_RESULTROUND, "
            sSql = sSql & "         NVL (PDN_RESULTROUND, 0) PDN_RESULTROUND, "
            sSql = sSql & "         NVL (testresult.tsc_resulthide, "
            sSql = sSql & "              DECODE (NVL (ttc_pttype, 'NO'),  'VI', 'Y',  'VV', 'Y',  'N')) "
            sSql = sSql & "            tsc_resulthide, "
            sSql = sSql & "       (select  MULTIHOSPITAL.MHC_DESC from multihospital where MULTIHOSPITAL.MH_CODE=billmast.mh_code) MHC_DESC, "
            sSql = sSql & "         doctor.DOC_NAME, "
            sSql = sSql & "         INITCAP (LABTECHNICIAN.LTC_DESC) LTC_DESC, "
            sSql = sSql & "         billmast.BMD_DATE, "
            sSql = sSql & "         prodescription.PDC_FORMULA, "
            ' Yields CN when the patient's CN status is Y. Otherwise it yields VL when the VL
            ' status is Y, and N when that status is N or absent. Any other VL status value falls
            ' through to null.
            sSql = sSql & "         DECODE ( "
            sSql = sSql & "            NVL ( "
            sSql = sSql & "               (SELECT pdc_status "
            sSql = sSql & "                  FROM pat_dis_status "
            sSql = sSql & "                 WHERE pdc_distype = 'CN' "
            sSql = sSql & "                       AND pat_dis_status.pt_no = testresult.PT_NO), "
            sSql = sSql & "               'N'), "
            sSql = sSql & "            'Y', 'CN', "
            sSql = sSql & "            DECODE ( "
            sSql = sSql & "               NVL ( "
            sSql = sSql & "                  (SELECT pdc_status "
            sSql = sSql & "                     FROM pat_dis_status "
            sSql = sSql & "                    WHERE pdc_distype = 'VL' "
            sSql = sSql & "                          AND pat_dis_status.pt_no = testresult.PT_NO), "
            sSql = sSql & "                  'N'), "
            sSql = sSql & "               'Y', 'VL', "
            sSql = sSql & "               'N', 'N')) "
            sSql = sSql & "            InfectStatus, "
            sSql = sSql & "         testresult.pg_code, "
            ' Marks the bill as insured whenever an insurance serial is present, whatever its
            ' value.
            sSql = sSql & "         DECODE (NVL (billmast.ins_slno, 'N'), 'N', 'N', 'Y') insured, "
            sSql = sSql & "         NVL (BMC_MLC, 'N') BMC_MLC, "
            sSql = sSql & "         NVL (bmc_donor, 'N') bmc_donor,"
            sSql = sSql & "   (SELECT nurstation.nsc_desc "
            sSql = sSql & "     ||'/' "
            sSql = sSql & "     || bed.bdc_no "
            sSql = sSql & "   FROM bed , "
            sSql = sSql & "     nurstation "
            sSql = sSql & "   WHERE bed.ns_code=nurstation.ns_code "
            sSql = sSql & "   AND bed.bd_code  =ipadmiss.bd_code "
            ' Nurse station and bed come through the outer join to ipadmiss, so for bills without
            ' an admission this column is null.
            sSql = sSql & "   ) NsBed,progroup.pgn_order, progroup.pgc_desc, prodescription.pdn_order, prodescription.pd_code, testresult.tgn_no, billmast.bmd_date,"
            sSql = sSql & " (select  nvl(prodescription.PDC_GROUP,'N') from prodescription where prodescription.pd_code=testresult.pd_code) PDC_GROUP,nvl(billdetl.BDN_REFUNDAMT,0) BDN_REFUNDAMT,"
            sSql = sSql & "  nvl(TESTRESULT.TSC_TESTOUTSIDE,'N') TSC_TESTOUTSIDE, NVL(TESTRESULT.TSC_ABNORMAL,'N')TSC_ABNORMAL,testresult.TSC_TESTOUTSIDEREMARKS TESTOUTSIDEREMARKS,nvl(TESTRESULT.TSC_RESULTEDITED,'N') TSC_RESULTEDITED,billmast.BMC_MOBILENO,REFHOSP.RHC_DESC "
            ' Old-style comma joins are used. Tables joined with (+) are optional, while a row
            ' missing from doctor, progroup, prodescription or billdetl drops the result entirely.
            sSql = sSql & "    FROM testresult, "
            sSql = sSql & "         billmast, "
            sSql = sSql & "         prodescription, patinsurance, "
            sSql = sSql & "         progroup, "
            sSql = sSql & "              doctor, "
            sSql = sSql & "         LABTECHNICIAN,ipadmiss,billdetl,REFHOSP "
            ' Addendum mode adds this table, and the technician join and filters below then come
            ' from the addendum entry instead of the test result.
            If bAddendum Then
                sSql = sSql & " ,Addendumentry "
            End If
            sSql = sSql & "   WHERE     testresult.bmc_slno = billmast.bmc_slno "
            sSql = sSql & "   AND billdetl.bmc_slno=billmast.bmc_slno AND billdetl.pd_code=testresult.pd_code AND billdetl.BMC_CNT=testresult.BMC_CNT "

            If bAddendum Then
                sSql = sSql & "                AND LABTECHNICIAN.LT_CODE(+) = Addendumentry.Aec_Ltcode "
                ' Only addenda not yet approved are listed.
                sSql = sSql & "         And   Addendumentry.Aec_Approved Is Null "
                sSql = sSql & "         And   Addendumentry.Bmc_Slno = Testresult.Bmc_Slno "
                sSql = sSql & "         And   Addendumentry.Pd_Code = Testresult.Pd_Code "
                sSql = sSql & "         And   Addendumentry.Bmc_Cnt = Testresult.Bmc_Cnt "

            Else
                sSql = sSql & "                AND LABTECHNICIAN.LT_CODE(+) = TESTRESULT.LT_CODE "
            End If

            sSql = sSql & "         AND prodescription.pd_code = testresult.TSC_PDCODESUB "
            sSql = sSql & "         AND billmast.do_code = doctor.do_code "
            sSql = sSql & "          AND progroup.pg_code = testresult.pg_code  "
            sSql = sSql & "    AND billmast.ip_no =ipadmiss.ip_no(+) AND billmast.INS_SLNO = PATINSURANCE.INS_SLNO (+) AND billmast.RH_CODE =REFHOSP.RH_CODE(+) "

            If bAddendum = False Then
                Dim DefaultAllInLabResultPrint As Integer = 0
                ' A missing setting leaves the value at 0. A non-numeric value makes CInt throw,
                ' and the whole call then returns Nothing.
                Dim configValue As String = ConfigurationManager.AppSettings("DefaultAllInLabResultPrint")
                If Not IsNothing(configValue) Then
                    DefaultAllInLabResultPrint = CInt(configValue)
                End If
                ' At 0, only entered results are listed, plus formula tests flagged for viewing
                ' during checking. When machine results are not allowed for the entry user, state
                ' J also counts as entered, not just Y.
                If DefaultAllInLabResultPrint = 0 Then
                    If lobjLabParameterSettingDTO.AllowMechineResltForEntryUser = "N" Then
                        sSql = sSql & "         AND (nvl(testresult.TSC_ENTERED,'N') IN('J','Y') OR (pdc_viewinchecking = 'Y'  and nvl(pdc_formula,'N')<>'N')) "
                    Else
                        sSql = sSql & "         AND (nvl(testresult.TSC_ENTERED,'N') = 'Y' OR (pdc_viewinchecking = 'Y'  and nvl(pdc_formula,'N')<>'N')) "

                    End If
                End If

                ' When outside entry is off, outside tests are excluded along with anything
                ' already checked (Y or O). When it is on, outside tests that are already at O are
                ' also kept.
                If lobjLabParameterSettingDTO.OutsideResultEntry = "N" Then
                    sSql = sSql & "            and nvl(TESTRESULT.TSC_TESTOUTSIDE,'N')='N' "
                    sSql = sSql & "         AND nvl(testresult.TSC_CHECKED,'N') NOT IN ('Y', 'O') "
                Else
                    sSql = sSql & "         AND ((nvl(testresult.TSC_CHECKED,'N') NOT IN ('Y', 'O') ) OR (nvl(TESTRESULT.TSC_TESTOUTSIDE,'N')='Y' and nvl(testresult.tsc_checked,'N')= 'O')) "
                End If

                ' DblVeri and ProResult each pin TSC_CHECKED to a single value. Setting both
                ' therefore returns no rows.
                If DblVeri = True Then
                    sSql = sSql & "               AND nvl(testresult.TSC_CHECKED,'N') = 'F'"
                End If
                If ProResult = True Then
                    sSql = sSql & "               AND nvl(testresult.TSC_CHECKED,'N') = 'P'"
                End If
            Else
                sSql = sSql & "               And Nvl(Testresult.Tsc_Addendumentered,'N') = 'Y'"
            End If

            sSql = sSql & "         AND DECODE (NVL (NULL, '-'), '-', '-', billmast.mh_code) = "
            sSql = sSql & "                DECODE (NVL (NULL, '-'), '-', '-', NULL) "

            ' Quotes and trailing commas are stripped, and each code becomes its own placeholder.
            ' For example, '01','02', becomes 01 and 02, bound as ?,?. Items are not trimmed, so a
            ' space after a comma stays in the bound value.
            If Pg_Code.Trim.Length > 0 Then

                Dim pgCodes() As String = Pg_Code.Replace("'", "").TrimEnd(",").Split(","c)
                Dim pgMarks As New List(Of String)
                For Each pgItem As String In pgCodes
                    pgMarks.Add("?")
                    oCommand.Parameters.AddWithValue("?", pgItem)
                Next
                Pg_Code = String.Join(",", pgMarks)
                ' With group-wise filtering on, the test result's own group is matched. Otherwise
                ' the group of the sub-procedure is matched, since prodescription is joined on
                ' TSC_PDCODESUB.
                If lobjLabParameterSettingDTO.TestGroupWiseFilter = "Y" Then
                    sSql = sSql & "         AND testresult.pg_code IN "
                    sSql = sSql & "                (" & Pg_Code.Trim & ")"
                Else
                    sSql = sSql & "         AND prodescription.pg_code IN "
                    sSql = sSql & "                (" & Pg_Code.Trim & ")"
                End If
            End If

            ' OleDb binds by position, so these optional conditions must keep the same order as
            ' their AddWithValue calls, after the group codes and before the outlet code.
            If MH_CODE.Trim.Length > 0 Then
                sSql = sSql & "         AND testresult.tsc_mhcode = ? "
                oCommand.Parameters.AddWithValue("?", MH_CODE.Trim)
            End If

            If BillNO.Trim.Length > 0 Then
                sSql = sSql & "         AND testresult.bmc_slno =? "
                oCommand.Parameters.AddWithValue("?", BillNO.Trim)
            End If

            If PT_NO.Trim.Length > 0 Then
                sSql = sSql & "         AND testresult.pt_no =? "
                oCommand.Parameters.AddWithValue("?", PT_NO.Trim)
            End If

            If sRhCode.Trim.Length > 0 Then
                sSql = sSql & "         AND Billmast.rh_code =? "
                oCommand.Parameters.AddWithValue("?", sRhCode.Trim)
            End If
            ' The filter text is appended as written. It must supply its own leading AND and must
            ' not contain placeholders, because no parameter is added for it.
            If _Filter.Trim.Length > 0 Then
                sSql = sSql & _Filter.Trim
            End If

            ' A sets a requirement that the sample is accepted, and Y sets a requirement that a
            ' sample number exists. Any other value adds no sample condition.
            If lobjLabParameterSettingDTO.SCRequired = "A" Then
                sSql = sSql & " and nvl(testresult.TSC_SMPACCEPTED,'N')='Y'"
            ElseIf lobjLabParameterSettingDTO.SCRequired = "Y" Then
                sSql = sSql & " and nvl(testresult.SMC_SLNO,'N') <> 'N'"
            End If

            ' The outlet placeholder is the last one in the text, so its parameter is added last.
            ' Rows are kept when the net amount is still positive after refunds, or when the net
            ' amount is zero. For example, net 500 with refund 500 gives 0 and is excluded, while
            ' net 0 is kept.
            sSql = sSql & "         AND testresult.LABOUTLET = ? AND ((NVL(BILLDETL.BMN_NETAMT,0) - NVL(BILLDETL.BDN_REFUNDAMT,0)) > 0 or NVL(BILLDETL.BMN_NETAMT,0)=0) "
            oCommand.Parameters.AddWithValue("?", lbCode.Trim)
            ' Sorts by group order and name, then procedure order and code, then test group number
            ' and bill count, so each group's tests come out together.
            sSql = sSql & "  ORDER BY PROGROUP.PGN_ORDER,  PROGROUP.PGC_DESC,  PRODESCRIPTION.PDN_ORDER,  PRODESCRIPTION.PD_CODE,  TESTRESULT.TGN_NO,TESTRESULT.bmc_cnt "
            oCommand.CommandText = sSql
            ' When QueryFlag is 1, the SQL text is logged with its placeholders, not the bound
            ' values.
            If Not IsNothing(ConfigurationManager.AppSettings("QueryFlag")) AndAlso ConfigurationManager.AppSettings("QueryFlag").Trim() = "1" Then
                appSettingConfg.SaveTextToFile("Query Result Verification-" & DateTime.Now.ToString("dd/MM/yyyy hh:mm:ss tt", CultureInfo.InvariantCulture) & " : " & sSql)
            End If
            oDataReader = oCommand.ExecuteReader()
            Using oDataReader
                ' Load reads the reader to the end, and the Using block then closes it before the
                ' connection is closed.
                oDatatable.Load(oDataReader)
            End Using
            oConnection.Close()
            GetResultVerification = oDatatable
        Catch ex As Exception
            ' The log entry reads HttpContext.Current.Request, so this path expects to run within
            ' a web request. Callers must check for Nothing on any failure.
            appSettingConfg.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex)
            GetResultVerification = Nothing
        Finally
            ' Runs on success and failure alike, so the command and connection are released even
            ' when Close was skipped.
            oCommand.Dispose()
            oConnection.Dispose()
        End Try
    End Function
#End Region


End Class
