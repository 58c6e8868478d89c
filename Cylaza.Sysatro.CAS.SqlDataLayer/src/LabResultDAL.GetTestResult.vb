' Lists lab test results that still await result entry for a caller-given set of procedure groups,
' with bill, patient, sample-timing and location details on each row. Lab parameter settings are
' read first and decide which entry, sample, worklist and group conditions go into the SQL. The
' statement is a UNION ALL of two branches: one for results whose sample is not yet marked
' delivered, and one for samples that are delivered and accepted. An outer select around them
' formats the elapsed time, joins PROGROUP and sorts the rows. Optional arguments add the same
' equality filters and a raw clause to both branches. Rows are loaded into a DataTable; on any
' exception the error is logged, the SQL is logged too if a setting asks for it, and Nothing is
' returned.
Imports System.Data
Imports System.Data.OleDb
Imports System.Configuration
Imports Cylaza.Sysatro.CAS.Core
Partial Public Class LabResultDAL
    ''' <summary>
    ''' Prgroup is a comma-separated list of group codes, and both branches always filter on it.
    ''' MH_Code and LabOutLet only choose the lab parameter set; the SQL itself filters on neither.
    ''' An empty optional argument adds no condition. Nothing, not an empty table, is returned when
    ''' anything throws, including the GetLabParameter call.
    ''' </summary>
    Public Function GetTestResult(ByVal Prgroup As String, ByVal LabOutLet As String, ByVal MH_Code As String, Optional ByVal _pdCode As String = "", Optional ByVal _PtCode As String = "", Optional ByVal _OpIp As String = "", Optional ByVal _Filter As String = "", Optional ByVal sRhCode As String = "") As DataTable
        Dim Coon As OleDbConnection
        Dim cmd As OleDbCommand
        Dim Appset As New AppSettings
        Dim pDtTable As DataTable
        Dim Reader As OleDbDataReader
        Coon = New OleDbConnection
        cmd = New OleDbCommand
        pDtTable = New DataTable
        Dim oDbQry As String = ""
        Dim sSql As String = ""
        Try
            Dim LabParam As New LABParameterSettingDTO
            ' The settings read here (OutsideResultEntry, AllowMechineResltForEntryUser,
            ' SCRequired, WorkListRequired, TestGroupWiseFilter) shape the WHERE clauses below, so
            ' they must be loaded before any SQL is built.
            LabParam = GetLabParameter(MH_Code.Trim, LabOutLet.Trim)
            Coon.ConnectionString = Appset.GetConnectionString
            Coon.Open()
            sClinicalUser = Appset.GetClinicalUser

            cmd.Connection = Coon

            ' The outer select turns the Elapsetime interval from the inner query into text and
            ' counts whole days as 24 hours. For example, 1 day, 3 hours and 20 minutes gives "27
            ' Hours, 20 Minutes". Seconds are dropped.
            oDbQry = " select (Extract(Day From Elapsetime)*24+Extract(Hour From Elapsetime))||' Hours, '||Extract(Minute From Elapsetime) ||' Minutes' Elapsetime,Actelapsetime,Pdn_Duration,         "
            oDbQry += " BMC_SLNO, "
            oDbQry += "       BMC_CNT, "
            oDbQry += "     bm_no, "
            oDbQry += "         bed, "
            oDbQry += "        pt_no, "
            oDbQry += "     ptc_name, "
            oDbQry += "       bmd_date, "
            oDbQry += "       ptn_yearage, "
            oDbQry += "       ptn_monthage, "
            oDbQry += "        ptn_dayage, "
            oDbQry += "     ptc_sex, "
            oDbQry += "        pdc_desc, "
            oDbQry += "      PD_CODE, "
            oDbQry += "        TSC_PDCODESUB, "
            oDbQry += "       lt_code, "
            oDbQry += "       TSC_UNITS, "
            oDbQry += "     TSC_RESULT, "
            oDbQry += "        TSN_RESULT, "
            oDbQry += "      TSC_NORMAL, "
            oDbQry += "      TSN_FROM_NORM, "
            oDbQry += "      TSN_TO_NORM, "
            oDbQry += "       TSC_PREPUSCODE, "
            oDbQry += "      TSC_chekUSCODE, "
            oDbQry += "  TSC_ENTERED, "
            oDbQry += "      TSC_checkED, "
            oDbQry += "       TSC_printed, "
            oDbQry += "       tsd_entdate, "
            oDbQry += "      bg_code, "
            oDbQry += "    BGC_RHTYPE, "
            oDbQry += "            PDC_REPTYPE, "
            oDbQry += "        ff_Code, "
            oDbQry += "       BMC_IPOP, "
            oDbQry += "       ip_no, "
            oDbQry += "        entered, "
            oDbQry += "         printed, "
            oDbQry += "     bmc_cacr, "
            oDbQry += "        sm_Code, "
            oDbQry += "        mh_code, "
            oDbQry += "       TSC_URGENT, "
            oDbQry += "                    ttc_pttype, "
            oDbQry += "        tsc_provresult_uscode, "
            oDbQry += "        tsd_provresult_date, "
            oDbQry += "         TSD_CHECKDATE, "
            oDbQry += "     nvl(TSC_TESTOUTSIDE,'N') TSC_TESTOUTSIDE, "
            oDbQry += "        nvl(TSC_RESULTHIDE,'N') TSC_RESULTHIDE , "
            oDbQry += "     PDC_testreptype, "
            oDbQry += "                     pdc_normtype, PDN_ORDER, "
            oDbQry += "        progroup.PG_CODE, progroup.PGN_ORDER, progroup.PGC_DESC, "
            oDbQry += "      tsc_machineresult, "
            oDbQry += "    insured, "
            oDbQry += "     BMC_MLC, "
            oDbQry += "         smc_slno, "
            oDbQry += "                 InfectStatus, "
            oDbQry += "      bmc_donor,TSC_WORKLISTNO,BDN_REFUNDAMT,TESTOUTSIDE,TESTOUTSIDEREMARKS,NsBed,DOC_NAME,MHC_DESC ,MHC_ALIAS,PDC_GROUP,MainProcedure,tgn_no,BMD_COLL,Subprocedure,Billremarks,RHC_DESC "
            ' Both UNION ALL branches must keep the same column count, order and types, because
            ' the outer select refers to the column names that the first branch gives.
            oDbQry += " from ( "
            oDbQry += "          SELECT testresult.BMC_SLNO,"
            oDbQry += "            testresult.BMC_CNT,"
            oDbQry += "            billmast.bm_no,"
            oDbQry += "                   '' bed,"
            oDbQry += "            billmast.pt_no,"
            ' The patient's salutation alias is capitalised, followed by a dot and put in front of
            ' the capitalised bill name, so alias "MR" and name "ABC DEF" give "Mr.Abc Def". The
            ' subquery must find at most one row per patient.
            oDbQry += "             (SELECT NVL(initcap(SALUTATION.SAC_ALIAS),'')||'.'  FROM SALUTATION,PATIENT  WHERE PATIENT.SA_CODE=SALUTATION.SA_CODE  AND PATIENT.PT_NO    =billmast.pt_no)||initcap(billmast.ptc_name) ptc_name,"
            oDbQry += "            billmast.bmd_date,"
            oDbQry += "            billmast.ptn_yearage,"
            oDbQry += "            billmast.ptn_monthage,"
            oDbQry += "            billmast.ptn_dayage,"
            oDbQry += "            billmast.ptc_sex,"
            oDbQry += "            initcap(prodescription.pdc_desc) pdc_desc,"
            oDbQry += "            testresult.PD_CODE,"
            oDbQry += "            testresult.TSC_PDCODESUB,"
            oDbQry += "            testresult.lt_code,"
            oDbQry += "            testresult.TSC_UNITS,"
            oDbQry += "            testresult.TSC_RESULT,"
            oDbQry += "            testresult.TSN_RESULT,"
            oDbQry += "            testresult.TSC_NORMAL,"
            oDbQry += "            testresult.TSN_FROM_NORM,"
            oDbQry += "            testresult.TSN_TO_NORM,"
            oDbQry += "            testresult.TSC_PREPUSCODE,"
            oDbQry += "            testresult.TSC_chekUSCODE,"
            oDbQry += "            testresult.TSC_ENTERED,"
            oDbQry += "            testresult.TSC_checkED,"
            oDbQry += "            testresult.TSC_printed,"
            oDbQry += "            testresult.tsd_entdate,"
            oDbQry += "            testresult.bg_code,"
            oDbQry += "            testresult.BGC_RHTYPE,"
            ' The result's own report type is used when it is set. A null falls back to the
            ' procedure's PDC_REPTYPE.
            oDbQry += "            DECODE (NVL (PDC_testreptype, '.'), '.', PDC_REPTYPE, PDC_testreptype)"
            oDbQry += "               PDC_REPTYPE,"
            oDbQry += "            testresult.ff_Code,"
            oDbQry += "            BILLMAST.BMC_IPOP ,"
            oDbQry += "            testresult.ip_no,"
            oDbQry += "                   '' entered,"
            oDbQry += "                   '' printed,"
            oDbQry += "            billmast.bmc_cacr,"
            oDbQry += "            prodescription.sm_Code, PRODESCRIPTION.PDN_ORDER, "
            oDbQry += "            billmast.mh_code,"
            oDbQry += "            NVL (TSC_URGENT, 'N') TSC_URGENT,"
            oDbQry += "            DECODE (NVL (ttc_pttype, 'NO'),  'VI', 'VIP',  'VV', 'VVIP',  'NO')"
            oDbQry += "               ttc_pttype,"
            oDbQry += "            testresult.tsc_provresult_uscode,"
            oDbQry += "            testresult.tsd_provresult_date,"
            oDbQry += "            testresult.TSD_CHECKDATE,"
            oDbQry += "            testresult.TSC_TESTOUTSIDE,"
            ' The norm type comes from the result and falls back to the procedure's, so it is null
            ' when both are null. TESTRESULT.PG_CODE is the column the outer select joins to
            ' PROGROUP.
            oDbQry += "            NVL (TESTRESULT.TSC_RESULTHIDE, 'N') TSC_RESULTHIDE,testresult.PDC_testreptype ,    NVL(testresult.TSC_normtype,prodescription.pdc_normtype) pdc_normtype,TESTRESULT.PG_CODE,nvl(tsc_machineresult,'N') tsc_machineresult, "
            ' A bill with any non-null insurance serial is flagged as insured 'Y'.
            oDbQry += "               decode(nvl(billmast.ins_slno,'N'),'N','N','Y') insured,nvl(BMC_MLC,'N') BMC_MLC,testresult.smc_slno,"
            ' Time since sample collection, as an interval: the current timestamp minus the date
            ' of the matching non-cancelled sample for this bill and sub-procedure. The Distinct
            ' subquery must yield at most one date, or the query fails. With no matching sample
            ' the value is null.
            oDbQry += " Systimestamp - (Select Distinct Smc_Date From Samplecollection Where Smc_Slno = Testresult.Smc_Slno And Nvl(Smc_Cancel,'N') = 'N' And Samplecollection.Bmc_Slno = Billmast.Bmc_Slno And Samplecollection.Smc_Tscpdcode = Testresult.Tsc_Pdcodesub) Elapsetime,"
            ' The same elapsed time in minutes, truncated to the procedure's duration unit. For 1
            ' day, 3 hours and 20 minutes, type 'D' gives 1440, 'H' gives 1620 and 'M' gives 1640.
            ' Any other type gives 0.
            oDbQry += " (Select Distinct Decode(Prodescription.Pdn_Durtype,'D',Extract(Day From Systimestamp - Smc_Date) * 24 * 60, "
            oDbQry += " 'H',(Extract(Day From Systimestamp - Smc_Date) * 24 + Extract(Hour From Systimestamp - Smc_Date)) * 60,'M',(Extract(Day From Systimestamp - Smc_Date) * 24 + Extract(Hour From Systimestamp - Smc_Date)) * 60 + Extract(Minute From Systimestamp - Smc_Date),0) "
            oDbQry += "   From Samplecollection "
            oDbQry += " Where(Smc_Slno = Testresult.Smc_Slno) "
            oDbQry += " And Nvl(Smc_Cancel,'N') = 'N' "
            oDbQry += " And Samplecollection.Bmc_Slno = Testresult.Bmc_Slno "
            oDbQry += " And Samplecollection.Smc_Tscpdcode = Testresult.Tsc_Pdcodesub) Actelapsetime,"
            ' The procedure's expected duration is converted to minutes so it can be compared with
            ' Actelapsetime. A duration of 2 gives 2880 with 'D', 120 with 'H' and 2 with 'M'. Any
            ' other type gives 0.
            oDbQry += " Decode(Prodescription.Pdn_Durtype,'D',Prodescription.Pdn_Duration * 24 * 60, "
            oDbQry += " 'H',Prodescription.Pdn_Duration * 60,'M',Prodescription.Pdn_Duration,0) Pdn_Duration, "
            ' A 'Y' status for 'CN' wins and yields 'CN'. Otherwise a 'Y' for 'VL' yields 'VL',
            ' and 'N' or no row yields 'N'. Any other 'VL' status yields null. Each subquery must
            ' return at most one row per patient.
            oDbQry += "    decode(nvl((select pdc_status from pat_dis_status where  pdc_distype='CN' and pat_dis_status.pt_no=testresult.PT_NO),'N'),'Y', 'CN', "
            oDbQry += "    decode(nvl((select pdc_status from pat_dis_status where  pdc_distype='VL' and pat_dis_status.pt_no=testresult.PT_NO),'N'),'Y','VL','N','N')) InfectStatus,nvl(bmc_donor,'N') bmc_donor,"
            oDbQry += "       TSC_WORKLISTNO,NVL(billdetl.BDN_REFUNDAMT,0) BDN_REFUNDAMT,nvl(TESTRESULT.TSC_TESTOUTSIDE,'N') TESTOUTSIDE,testresult.TSC_TESTOUTSIDEREMARKS TESTOUTSIDEREMARKS,"
            oDbQry += " (SELECT nurstation.nsc_desc "
            oDbQry += "   ||'-' "
            oDbQry += "   ||bed.bdc_no "
            oDbQry += " FROM bed, "
            oDbQry += "   nurstation "
            oDbQry += " WHERE bed.ns_code=nurstation.ns_code  and ipadmiss.bd_code=bed.bd_code"
            oDbQry += " ) NsBed,"
            oDbQry += " doctor.DOC_NAME, "
            oDbQry += " (SELECT MULTIHOSPITAL.MHC_DESC "
            oDbQry += " FROM multihospital "
            oDbQry += " WHERE MULTIHOSPITAL.MH_CODE=billmast.mh_code "
            oDbQry += " ) MHC_DESC,"
            oDbQry += " (SELECT MULTIHOSPITAL.MHC_ALIAS "
            oDbQry += " FROM multihospital "
            oDbQry += " WHERE MULTIHOSPITAL.MH_CODE=billmast.mh_code "
            oDbQry += " ) MHC_ALIAS,"
            oDbQry += " (SELECT NVL(prodescription.PDC_GROUP,'N') "
            oDbQry += " FROM prodescription "
            oDbQry += " WHERE prodescription.pd_code=testresult.pd_code "
            oDbQry += " ) PDC_GROUP, "
            oDbQry += " (SELECT pdc_desc FROM prodescription WHERE pd_code = testresult.pd_code "
            oDbQry += " ) MainProcedure,tgn_no,billdetl.BMD_COLL,"
            oDbQry += " (SELECT pdc_desc "
            oDbQry += " FROM prodescription "
            oDbQry += " WHERE pd_code = testresult.TSC_MAIN_PDCODESUB "
            oDbQry += " ) Subprocedure,BILLDETL.BDC_REMARKS Billremarks,REFHOSP.RHC_DESC "
            oDbQry += "       FROM testresult, billmast, prodescription , PATINSURANCE ,billdetl,ipadmiss,doctor,REFHOSP "
            ' ipadmiss and REFHOSP are outer joined, so bills without a matching admission or
            ' referring hospital are kept, with NsBed or RHC_DESC null. doctor is an inner join,
            ' so a bill whose do_code has no doctor row is dropped.
            oDbQry += "      WHERE     testresult.bmc_slno = billmast.bmc_slno and billmast.ip_no=ipadmiss.ip_no(+)   and billmast.do_code=doctor.do_code and billmast.RH_CODE=REFHOSP.RH_CODE(+) "
            ' Each result is matched to its own bill line by bill, procedure and BMC_CNT. The line
            ' is kept if it is free or not fully refunded: net 800 with refund 300 leaves 500 and
            ' is kept, net 800 with refund 800 leaves 0 and is dropped, and net 0 is always kept.
            oDbQry += "       AND billdetl.bmc_slno   =testresult.bmc_slno AND billdetl.pd_code =testresult.pd_code AND billdetl.BMC_CNT=testresult.BMC_CNT AND ((NVL(BILLDETL.BMN_NETAMT,0) - NVL(BILLDETL.BDN_REFUNDAMT,0)) > 0 or NVL(BILLDETL.BMN_NETAMT,0)=0) "
            ' Any non-null cancel mark on the bill removes all of its results.
            oDbQry += "            AND billmast.bmc_cancel IS NULL"
            oDbQry += "            AND prodescription.pd_code = testresult.TSC_PDCODESUB"
            ' The insurance table is outer joined, so bills without an insurance serial are kept.
            oDbQry += "            AND billmast.INS_SLNO =  PATINSURANCE.INS_SLNO (+)"
            ' With OutsideResultEntry "N", results marked as tested outside are left out of this
            ' branch. Any other value keeps them.
            If LabParam.OutsideResultEntry = "N" Then
                oDbQry += "            and nvl(TESTRESULT.TSC_TESTOUTSIDE,'N')='N' "
            End If
            ' With "Y", every entry status except 'Y' counts as pending, so 'N', null and other
            ' codes such as 'J' are listed. An outside test marked 'Y' is still listed while its
            ' text result is null or 'N' and its numeric result is null or 0.
            If LabParam.AllowMechineResltForEntryUser = "Y" Then
                oDbQry += "            AND ((NVL(TESTRESULT.TSC_ENTERED,'N') <> 'Y') OR (NVL(TESTRESULT.TSC_TESTOUTSIDE,'N')='Y' AND NVL(TESTRESULT.TSC_ENTERED,'N') = 'Y' AND Nvl(TSC_RESULT,'N') = 'N' AND NVL(TSN_RESULT,0) = 0 )) "
            Else
                ' Without "Y", only a null or 'N' entry status counts as pending, plus the same
                ' empty outside-test case.
                oDbQry += "            AND ((NVL (testresult.TSC_ENTERED, 'N') = 'N')  OR (NVL(TESTRESULT.TSC_TESTOUTSIDE,'N')='Y' AND NVL(TESTRESULT.TSC_ENTERED,'N') = 'Y' AND Nvl(TSC_RESULT,'N') = 'N' AND NVL(TSN_RESULT,0) = 0 ))"
            End If
            ' SCRequired "Y" also requires an unchecked result and a sample number. In every
            ' SCRequired case, this branch keeps only samples whose delivered flag is null or 'X'.
            If LabParam.SCRequired = "Y" Then
                oDbQry += "            AND NVL (testresult.TSC_CHECKED, 'N')='N' "
                oDbQry += "            AND NVL (testresult.SMC_SLNO, 'N') <> 'N' "
                oDbQry += "               AND NVL (TESTRESULT.TSC_SMPDELIVERED, 'X') = 'X' "
            ElseIf LabParam.SCRequired = "A" Then
                ' "A" requires the sample to be accepted and numbered but not yet delivered.
                oDbQry += "               AND NVL (TESTRESULT.TSC_SMPDELIVERED, 'X') = 'X' "
                oDbQry += "            AND NVL (testresult.TSC_SMPACCEPTED, 'N')='Y' "
                oDbQry += "            AND NVL (testresult.SMC_SLNO, 'N') <> 'N' "
            Else
                ' Any other SCRequired value adds only the not-delivered condition, so results
                ' without a sample number are listed too.
                oDbQry += "               AND NVL (TESTRESULT.TSC_SMPDELIVERED, 'X') = 'X' "
            End If
            ' With WorkListRequired "Y", a result must carry a worklist number.
            If LabParam.WorkListRequired = "Y" Then
                oDbQry += "            AND nvl(TESTRESULT.TSC_WORKLISTNO,'N')<>'N' "
            End If
            ' Results checked 'Y' or 'F' are excluded. Other check statuses, including 'O', pass
            ' in this branch.
            oDbQry += "            AND ((NVL (testresult.TSC_CHECKED, 'N') not in ('Y','F')) OR (nvl(TESTRESULT.TSC_TESTOUTSIDE,'N')='Y' and nvl(testresult.tsc_checked,'N')= 'O')) "
            ' Turns the caller's list into quoted literals for IN. "A,B," loses any quotes, then
            ' its trailing commas, and each comma becomes "','", which gives "'A','B'". Prgroup
            ' itself is overwritten, and the second branch reuses it.
            Prgroup = "'" + Prgroup.Replace("'", "").TrimEnd(",").Replace(",", "','") + "'"
            ' With TestGroupWiseFilter "Y", the group is taken from the result row. Otherwise it
            ' is taken from the procedure's own group, which may differ. The outer join to
            ' PROGROUP always uses the result's group.
            If LabParam.TestGroupWiseFilter = "Y" Then
                oDbQry += "            AND testresult.pg_code IN"
                oDbQry += "                   ("
                oDbQry += Prgroup.Trim
                oDbQry += "   )"
            Else
                oDbQry += "            AND PRODESCRIPTION.pg_code IN"
                oDbQry += "                   ("
                oDbQry += Prgroup.Trim
                oDbQry += "   )"
            End If

            ' Each optional value is trimmed and its single quotes are doubled before it goes
            ' inside a quoted literal, so a value such as O'B stays one string.
            If _pdCode.Trim.Length > 0 Then
                oDbQry += "         AND testresult.pd_code = '" + _pdCode.Trim.Replace("'", "''") + "'"
            End If

            If _PtCode.Trim.Length > 0 Then
                oDbQry += "      AND billmast.bmc_ptcode = '" + _PtCode.Trim.Replace("'", "''") + "'"
            End If

            If _OpIp.Trim.Length > 0 Then
                oDbQry += "      AND billmast.bmc_ipop = '" + _OpIp.Trim.Replace("'", "''") + "'"
            End If
            If sRhCode.Trim.Length > 0 Then
                oDbQry += "      AND billmast.RH_CODE = '" + sRhCode.Trim.Replace("'", "''") + "'"
            End If
            ' _Filter is appended as raw SQL to the end of this branch's WHERE clause and again to
            ' the second branch. It must therefore start with its own AND and refer only to tables
            ' that are in both FROM lists.
            If _Filter.Trim.Length > 0 Then
                oDbQry += _Filter.Trim
            End If
            ' This second branch lists results whose sample is delivered, accepted and numbered.
            ' Branch one needs a delivered flag of null or 'X' and this branch needs 'Y', so no
            ' result row can meet both.
            oDbQry += "          union all"
            oDbQry += "          SELECT testresult.BMC_SLNO,"
            oDbQry += "            testresult.BMC_CNT,"
            oDbQry += "            billmast.bm_no,"
            oDbQry += "                   '' bed,"
            oDbQry += "            billmast.pt_no,"
            oDbQry += "            (SELECT NVL(initcap(SALUTATION.SAC_ALIAS),'')||'.'  FROM SALUTATION,PATIENT  WHERE PATIENT.SA_CODE=SALUTATION.SA_CODE  AND PATIENT.PT_NO    =billmast.pt_no)||initcap(billmast.ptc_name) ptc_name,"
            oDbQry += "            billmast.bmd_date,"
            oDbQry += "            billmast.ptn_yearage,"
            oDbQry += "            billmast.ptn_monthage,"
            oDbQry += "            billmast.ptn_dayage,"
            oDbQry += "            billmast.ptc_sex,"
            oDbQry += "            initcap(prodescription.pdc_desc) pdc_desc,"
            oDbQry += "            testresult.PD_CODE,"
            oDbQry += "            testresult.TSC_PDCODESUB,"
            oDbQry += "            testresult.lt_code,"
            oDbQry += "            testresult.TSC_UNITS,"
            oDbQry += "            testresult.TSC_RESULT,"
            oDbQry += "            testresult.TSN_RESULT,"
            oDbQry += "            testresult.TSC_NORMAL,"
            oDbQry += "            testresult.TSN_FROM_NORM,"
            oDbQry += "            testresult.TSN_TO_NORM,"
            oDbQry += "            testresult.TSC_PREPUSCODE,"
            oDbQry += "            testresult.TSC_chekUSCODE,"
            oDbQry += "            testresult.TSC_ENTERED,"
            oDbQry += "            testresult.TSC_checkED,"
            oDbQry += "            testresult.TSC_printed,"
            oDbQry += "            testresult.tsd_entdate,"
            oDbQry += "            testresult.bg_code,"
            oDbQry += "            testresult.BGC_RHTYPE,"
            oDbQry += "            DECODE (NVL (PDC_testreptype, '.'), '.', PDC_REPTYPE, PDC_testreptype)"
            oDbQry += "               PDC_REPTYPE,"
            oDbQry += "            testresult.ff_Code,"
            oDbQry += "            BILLMAST.BMC_IPOP,"
            oDbQry += "            testresult.ip_no,"
            oDbQry += "                   '' entered,"
            oDbQry += "                   '' printed,"
            oDbQry += "            billmast.bmc_cacr,"
            oDbQry += "            prodescription.sm_Code, PRODESCRIPTION.PDN_ORDER, "
            oDbQry += "            billmast.mh_code,"
            oDbQry += "            NVL (TSC_URGENT, 'N') TSC_URGENT,"
            oDbQry += "            DECODE (NVL (ttc_pttype, 'NO'),  'VI', 'VIP',  'VV', 'VVIP',  'NO')"
            oDbQry += "               ttc_pttype,"
            oDbQry += "            testresult.tsc_provresult_uscode,"
            oDbQry += "            testresult.tsd_provresult_date,"
            oDbQry += "            testresult.TSD_CHECKDATE,"
            oDbQry += "            testresult.TSC_TESTOUTSIDE,"
            oDbQry += "            NVL (TESTRESULT.TSC_RESULTHIDE, 'N') TSC_RESULTHIDE,testresult.PDC_testreptype ,    NVL(testresult.TSC_normtype,prodescription.pdc_normtype) pdc_normtype,TESTRESULT.PG_CODE,nvl(tsc_machineresult,'N') tsc_machineresult, "
            oDbQry += "               decode(nvl(billmast.ins_slno,'N'),'N','N','Y') insured,nvl(BMC_MLC,'N') BMC_MLC,testresult.smc_slno,"
            oDbQry += " Systimestamp - (Select Distinct Smc_Date From Samplecollection Where Smc_Slno = Testresult.Smc_Slno And Nvl(Smc_Cancel,'N') = 'N' And Samplecollection.Bmc_Slno = Billmast.Bmc_Slno And Samplecollection.Smc_Tscpdcode = Testresult.Tsc_Pdcodesub) Elapsetime,"
            oDbQry += " (Select Distinct Decode(Prodescription.Pdn_Durtype,'D',Extract(Day From Systimestamp - Smc_Date) * 24 * 60, "
            oDbQry += " 'H',(Extract(Day From Systimestamp - Smc_Date) * 24 + Extract(Hour From Systimestamp - Smc_Date)) * 60,'M',(Extract(Day From Systimestamp - Smc_Date) * 24 + Extract(Hour From Systimestamp - Smc_Date)) * 60 + Extract(Minute From Systimestamp - Smc_Date),0) "
            oDbQry += " From Samplecollection "
            oDbQry += "   Where(Smc_Slno = Testresult.Smc_Slno) "
            oDbQry += " And Nvl(Smc_Cancel,'N') = 'N' "
            oDbQry += " And Samplecollection.Bmc_Slno = Testresult.Bmc_Slno "
            oDbQry += " And Samplecollection.Smc_Tscpdcode = Testresult.Tsc_Pdcodesub) Actelapsetime,"
            oDbQry += " Decode(Prodescription.Pdn_Durtype,'D',Prodescription.Pdn_Duration * 24 * 60, "
            oDbQry += " 'H',Prodescription.Pdn_Duration * 60,'M',Prodescription.Pdn_Duration,0) Pdn_Duration, "
            oDbQry += "    decode(nvl((select pdc_status from pat_dis_status where  pdc_distype='CN' and pat_dis_status.pt_no=testresult.PT_NO),'N'),'Y', 'CN', "
            oDbQry += "    decode(nvl((select pdc_status from pat_dis_status where  pdc_distype='VL' and pat_dis_status.pt_no=testresult.PT_NO),'N'),'Y','VL','N','N')) InfectStatus,nvl(bmc_donor,'N') bmc_donor,"
            oDbQry += "       TSC_WORKLISTNO,NVL(billdetl.BDN_REFUNDAMT,0) BDN_REFUNDAMT,nvl(TESTRESULT.TSC_TESTOUTSIDE,'N') TESTOUTSIDE,TSC_TESTOUTSIDEREMARKS TESTOUTSIDEREMARKS,"
            oDbQry += " (SELECT nurstation.nsc_desc "
            oDbQry += "   ||'-' "
            oDbQry += "   ||bed.bdc_no "
            oDbQry += " FROM bed, "
            oDbQry += "   nurstation "
            oDbQry += " WHERE bed.ns_code=nurstation.ns_code  and ipadmiss.bd_code=bed.bd_code"
            oDbQry += " ) NsBed,"
            oDbQry += " doctor.DOC_NAME, "
            oDbQry += " (SELECT MULTIHOSPITAL.MHC_DESC "
            oDbQry += " FROM multihospital "
            oDbQry += " WHERE MULTIHOSPITAL.MH_CODE=billmast.mh_code "
            oDbQry += " ) MHC_DESC,"
            oDbQry += " (SELECT MULTIHOSPITAL.MHC_ALIAS "
            oDbQry += " FROM multihospital "
            oDbQry += " WHERE MULTIHOSPITAL.MH_CODE=billmast.mh_code "
            oDbQry += " ) MHC_ALIAS,"
            oDbQry += " (SELECT NVL(prodescription.PDC_GROUP,'N') "
            oDbQry += " FROM prodescription "
            oDbQry += " WHERE prodescription.pd_code=testresult.pd_code "
            oDbQry += " ) PDC_GROUP, "
            oDbQry += " (SELECT pdc_desc FROM prodescription WHERE pd_code = testresult.pd_code "
            oDbQry += " ) MainProcedure,tgn_no,billdetl.BMD_COLL,"
            oDbQry += " (SELECT pdc_desc "
            oDbQry += " FROM prodescription "
            oDbQry += " WHERE pd_code = testresult.TSC_MAIN_PDCODESUB "
            oDbQry += " ) Subprocedure,BILLDETL.BDC_REMARKS Billremarks,REFHOSP.RHC_DESC "
            oDbQry += "       FROM testresult, billmast, prodescription , PATINSURANCE,billdetl,ipadmiss,doctor,REFHOSP "
            oDbQry += "      WHERE     testresult.bmc_slno = billmast.bmc_slno and billmast.ip_no=ipadmiss.ip_no(+)   and billmast.do_code=doctor.do_code and billmast.RH_CODE=REFHOSP.RH_CODE(+) "
            oDbQry += "       AND billdetl.bmc_slno                                           =testresult.bmc_slno"
            oDbQry += "     AND billdetl.pd_code=testresult.pd_code AND billdetl.BMC_CNT=testresult.BMC_CNT AND ((NVL(BILLDETL.BMN_NETAMT,0) - NVL(BILLDETL.BDN_REFUNDAMT,0)) > 0 or NVL(BILLDETL.BMN_NETAMT,0)=0) "
            oDbQry += "            AND billmast.bmc_cancel IS NULL"
            oDbQry += "            AND prodescription.pd_code = testresult.TSC_PDCODESUB"
            oDbQry += "            AND billmast.INS_SLNO =  PATINSURANCE.INS_SLNO (+)"
            If LabParam.OutsideResultEntry = "N" Then
                oDbQry += "            and nvl(TESTRESULT.TSC_TESTOUTSIDE,'N')='N' "
            End If
            If LabParam.AllowMechineResltForEntryUser = "Y" Then
                oDbQry += "            AND ((NVL(TESTRESULT.TSC_ENTERED,'N') <> 'Y') OR (NVL(TESTRESULT.TSC_TESTOUTSIDE,'N')='Y' AND NVL(TESTRESULT.TSC_ENTERED,'N') = 'Y' AND Nvl(TSC_RESULT,'N') = 'N' AND NVL(TSN_RESULT,0) = 0)) "
            Else
                oDbQry += "            AND ((NVL (testresult.TSC_ENTERED, 'N') = 'N') OR (NVL(TESTRESULT.TSC_TESTOUTSIDE,'N')='Y' AND NVL(TESTRESULT.TSC_ENTERED,'N') = 'Y' AND Nvl(TSC_RESULT,'N') = 'N' AND NVL(TSN_RESULT,0) = 0 ))"
            End If
            ' These three conditions hold whatever SCRequired says, unlike the first branch.
            oDbQry += "      and nvl(TESTRESULT.TSC_SMPDELIVERED,'N')='Y' "
            oDbQry += "            AND NVL (testresult.TSC_SMPACCEPTED, 'N')='Y' "
            oDbQry += "            AND NVL (testresult.SMC_SLNO, 'N') <> 'N' "

            If LabParam.WorkListRequired = "Y" Then
                oDbQry += "            AND nvl(TESTRESULT.TSC_WORKLISTNO,'N')<>'N' "
            End If
            ' Here 'O' is excluded too, on top of 'Y' and 'F', except for outside tests.
            oDbQry += "            AND ((NVL (testresult.TSC_CHECKED, 'N') not in ('Y','F','O')) OR (nvl(TESTRESULT.TSC_TESTOUTSIDE,'N')='Y' and nvl(testresult.tsc_checked,'N')= 'O')) "
            ' Running the conversion again on the already quoted list gives the same text:
            ' "'A','B'" loses its quotes to become "A,B" and is quoted back to "'A','B'". This
            ' branch always filters on the result's group, whatever TestGroupWiseFilter says.
            Prgroup = "'" + Prgroup.Replace("'", "").TrimEnd(",").Replace(",", "','") + "'"
            oDbQry += "            AND testresult.pg_code IN"
            oDbQry += "                   ("
            oDbQry += Prgroup.Trim
            oDbQry += "   )"
            If _pdCode.Trim.Length > 0 Then
                oDbQry += "         AND testresult.pd_code = '" + _pdCode.Trim.Replace("'", "''") + "'"
            End If

            If _PtCode.Trim.Length > 0 Then
                oDbQry += "      AND billmast.bmc_ptcode = '" + _PtCode.Trim.Replace("'", "''") + "'"
            End If

            If _OpIp.Trim.Length > 0 Then
                oDbQry += "      AND billmast.bmc_ipop = '" + _OpIp.Trim.Replace("'", "''") + "'"
            End If
            If sRhCode.Trim.Length > 0 Then
                oDbQry += "      AND billmast.RH_CODE = '" + sRhCode.Trim.Replace("'", "''") + "'"
            End If
            If _Filter.Trim.Length > 0 Then
                oDbQry += _Filter.Trim
            End If
            ' This join drops results whose group code has no PROGROUP row. PGN_ORDER and PGC_DESC
            ' come from the joined PROGROUP row.
            oDbQry += ")  MAINTAB, PROGROUP  where MAINTAB.PG_CODE=PROGROUP.PG_CODE   "
            ' Newest bills come first. Within a bill and count, rows sort by the first non-null of
            ' TGN_NO, PDN_ORDER and PGN_ORDER, so TGN_NO null with PDN_ORDER 4 sorts at 4. Group
            ' description and procedure code then break ties.
            oDbQry += " ORDER BY  BMD_DATE desc, BMC_SLNO, BMC_CNT, coalesce(TGN_NO, PDN_ORDER, PGN_ORDER),PROGROUP.PGC_DESC, PD_CODE "
            cmd.CommandText = oDbQry
            Reader = cmd.ExecuteReader
            ' The Using block closes the reader once its rows are loaded. The connection is closed
            ' here on success and disposed in Finally either way.
            Using Reader
                pDtTable.Load(Reader)
            End Using
            Coon.Close()
            Return pDtTable
        Catch ex As Exception
            ' Logging reads HttpContext.Current.Request, so this path expects to run inside a web
            ' request.
            Appset.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' When the QueryFlag app setting is "1", the SQL built so far is also written to the
            ' log with an invariant-culture timestamp. The log then shows exactly which optional
            ' clauses the failing statement had.
            If Not IsNothing(ConfigurationManager.AppSettings("QueryFlag")) Then
                If ConfigurationManager.AppSettings("QueryFlag").Trim = "1" Then
                    Appset.SaveTextToFile("Query Result Entry-" + Date.Now.ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) + " : " + oDbQry, Nothing, "", "")
                End If
            End If

            ' Callers get Nothing rather than an empty table and must check for it before reading
            ' rows.
            Return Nothing
        Finally
            cmd.Dispose()
            Coon.Dispose()
        End Try
    End Function

End Class
