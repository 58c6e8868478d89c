' Builds and runs the radiology worklist queries behind the result status and result entry
' screens, and returns rows keyed by bill, count and procedure as a DataTable. Each method opens
' its own OLE DB connection from AppSettings and assembles Oracle SQL text step by step. Values
' are bound through positional "?" parameters, so each value must be added in the same order as
' its mark in the text. Optional caller filters are appended as raw SQL conditions just before the
' ORDER BY. Any failure is logged through SaveTextToFile and turned into Nothing, and the Finally
' block closes and disposes the connection and command.
Imports System
Imports System.Reflection
Imports System.Data
Imports System.Data.OleDb
Imports System.Data.OleDb.OleDbDataAdapter
Imports System.Web
Imports System.Runtime.InteropServices.Marshal
Imports System.Runtime.InteropServices 
Imports System.IO
Imports System.Array
Imports System.Globalization
Imports Cylaza.Sysatro.CAS.CoreFunctionality.BusinessFacade
Imports Cylaza.Sysatro.CAS.CoreFunctionality.BusinessFacade.Patient
Imports Cylaza.Sysatro.CAS.CoreFunctionality.BusinessFacade.Login
Imports Cylaza.Sysatro.CAS.Flag
Imports Cylaza.Sysatro.CAS.ErrorLog
Imports Cylaza.Sysatro.CAS.EscapeText
Partial Public Class RadiologyDAL

#Region "'Get order status for Monthwise"

    ''' <summary>
    ''' Returns the radiology worklist for one unit and one bill header code. The report, entry,
    ''' check, print and delivery flags default to N when no result row exists. With nEditRights 1,
    ''' LoginUser carries the session user code.
    ''' </summary>
    Public Function GetResultStatus(ByVal Ou_Code As String, ByVal Mh_Code As String, Optional ByVal _Filter As String = "", Optional ByVal nEditRights As Integer = 0) As DataTable
        Dim objAppSettings As New AppSettings
        Dim objOleDbCommand As OleDbCommand
        Dim objOleDbConnection As New OleDbConnection
        objOleDbCommand = New OleDbCommand
        Dim dtResultDtl As New DataTable
        Dim strSql As String = "", OracleVer As String
        Try
            objOleDbConnection.ConnectionString = objAppSettings.GetConnectionString
            ' The version text read here decides which string aggregate builds AssignedDr further
            ' down.
            OracleVer = objAppSettings.GetOracleVersion
            objOleDbConnection.Open()
            objOleDbCommand.Connection = objOleDbConnection

            ' Lines with no radiology order number show "--".
            strSql = " SELECT nvl(BILLDETL.BDC_RADORDERNO,'--') BDC_RADORDERNO ,"
            strSql += "         billdetl.bmc_Slno, "
            strSql += "         billdetl.bmc_cnt, "
            strSql += "         billdetl.pd_code, "
            strSql += "         NVL (scanresult.SRC_REPSTATUS, 'N') SRC_REPSTATUS, "
            strSql += "         scanresult.pt_no pt_no1, "
            strSql += "         SALUTATION.SAC_ALIAS || ' ' || INITCAP (billmast.PTC_NAME) PTC_NAME, "
            strSql += "         billmast.bm_no, "
            strSql += "         billmast.bmd_date, "
            strSql += "         DECODE (billmast.PTC_SEX,'M','Male','F','Female','T','Transgender','O','Other','Other') PTC_SEX, "
            strSql += "         DECODE (billmast.bmc_cacr, "
            strSql += "                 'C', 'Cash', "
            strSql += "                 'I', 'Inpatient', "
            strSql += "                 'O', 'OP-Credit', "
            strSql += "                 'R', 'Credit', "
            strSql += "                 'M', 'Complimentary') "
            strSql += "            bmc_cacr, "
            strSql += "         scanresult.scan_date, "
            strSql += "         NVL (scanresult.scan_ENTERED, 'N') scan_enterd, "
            strSql += "         NVL (scanresult.scan_CHECKED, 'N') scan_checked, "
            strSql += "         NVL (scanresult.scan_printed, 'N') scan_printed, "
            strSql += "         scanresult.scan_entdate, "
            strSql += "         progroup.pgc_desc, "
            strSql += "         NVL (SRC_DELIVERED, 'N') SRC_DELIVERED, "
            strSql += "         prodescription.pdc_desc, "
            ' DELIVERYTIME is the latest delivery time among this result's delivery rows for the
            ' same bill and procedure. Only rows holding the latest time for their own bill,
            ' count, procedure and sub-code are considered.
            strSql += "         (SELECT MAX (TESTRESULTDELIVERY.TSD_DELIVERYTIME)  "
            strSql += "            FROM testresultdelivery "
            strSql += "           WHERE TESTRESULTDELIVERY.TSD_DELIVERYTIME = "
            strSql += "                    (SELECT MAX (TSD_DELIVERYTIME) "
            strSql += "                       FROM TESTRESULTDELIVERY sub "
            strSql += "                      WHERE     SUB.BMC_SLNO = TESTRESULTDELIVERY.BMC_SLNO "
            strSql += "                            AND SUB.BMC_CNT = TESTRESULTDELIVERY.BMC_CNT "
            strSql += "                            AND SUB.PD_CODE = TESTRESULTDELIVERY.PD_CODE "
            strSql += "                            AND SUB.TSC_PDCODESUB = "
            strSql += "                                   TESTRESULTDELIVERY.TSC_PDCODESUB) "
            strSql += "                 AND TESTRESULTDELIVERY.BMC_SLNO(+) = SCANRESULT.BMC_SLNO "
            strSql += "                 AND TESTRESULTDELIVERY.PD_CODE(+) = SCANRESULT.PD_CODE) DELIVERYTIME, "
            ' DELIVEREDTO takes the highest recipient text among those same latest delivery rows
            ' and shows "--" when there are none.
            strSql += "         (SELECT NVL (MAX (TESTRESULTDELIVERY.TSC_DELIVEREDTO), '--') "
            strSql += "                                FROM testresultdelivery "
            strSql += "           WHERE TESTRESULTDELIVERY.TSD_DELIVERYTIME = "
            strSql += "                    (SELECT MAX (TSD_DELIVERYTIME) "
            strSql += "                       FROM TESTRESULTDELIVERY sub "
            strSql += "                      WHERE     SUB.BMC_SLNO = TESTRESULTDELIVERY.BMC_SLNO "
            strSql += "                            AND SUB.BMC_CNT = TESTRESULTDELIVERY.BMC_CNT "
            strSql += "                            AND SUB.PD_CODE = TESTRESULTDELIVERY.PD_CODE "
            strSql += "                            AND SUB.TSC_PDCODESUB = "
            strSql += "                                   TESTRESULTDELIVERY.TSC_PDCODESUB) "
            strSql += "                 AND TESTRESULTDELIVERY.BMC_SLNO(+) = SCANRESULT.BMC_SLNO "
            strSql += "                 AND TESTRESULTDELIVERY.PD_CODE(+) = SCANRESULT.PD_CODE) DELIVEREDTO, "
            strSql += "         NVL (bdc_radaccepted, 'N') bdc_radaccepted, "
            ' Zero or missing parts are dropped and the rest are joined with commas. For example,
            ' 5 years, 2 months and 0 days gives "5Y,2M,", while 0, 3 and 10 gives "3M,10D".
            strSql += "  decode(NVL (BILLMAST.PTN_YEARAGE, 0),0,'',NVL (BILLMAST.PTN_YEARAGE, 0) || 'Y,')||decode(NVL (BILLMAST.PTN_MONTHAGE, 0),0,'',trim(NVL (BILLMAST.PTN_MONTHAGE, 0))||'M,')|| decode(NVL (BILLMAST.PTN_DAYAGE, 0),0,'',trim(NVL (BILLMAST.PTN_DAYAGE, 0))|| 'D') AS age ,"
            strSql += "  billmast.BMC_LOADD1 Address,"
            strSql += "  billmast.BMC_MOBILENO Mobile,"
            strSql += "  prodescription.pd_code,  "
            strSql += "   billmast.pt_no, "
            ' BlockUser names the user holding an uncancelled lock logged within the last 2
            ' minutes, since 2/1440 of a day is 2 minutes. Otherwise it is null. As a scalar
            ' subquery it may match at most one lock per line, and more rows make Oracle raise an
            ' error, which ends in Nothing.
            strSql += "             (SELECT USC_NAME"
            strSql += "             FROM users, RADIOLOGYRESULTLOCK "
            strSql += "             WHERE USERS.US_CODE = RADIOLOGYRESULTLOCK.US_CODE "
            strSql += "         AND RADIOLOGYRESULTLOCK.BMC_SLNO = billdetl.bmc_slno"
            strSql += "         AND BMC_CNT = billdetl.bmc_cnt"
            strSql += "         AND RADIOLOGYRESULTLOCK.PD_CODE = billdetl.pd_code  "
            strSql += "         AND RADIOLOGYRESULTLOCK.RLC_CANCELLED = 'N' AND RADIOLOGYRESULTLOCK.RLD_LOGDATE>=(SYSDATE - 2/1440)) BlockUser, "
            strSql += "        BILLDETL.BDC_INSTRUCTIONS TECHINSTNS,billmast.BMC_REMARKS BillingRemark,   "
            ' The billing detail remark wins. Otherwise the request remark whose item number
            ' equals this line's Bmc_Cnt is used.
            strSql += " NVL(billdetl.BDC_PEREMARKS, (SELECT remarks FROM PATPROCDREQDET  WHERE PATPROCDREQDET.BMC_SLNO(+) = billdetl.bmc_Slno"
            strSql += " AND PATPROCDREQDET.PD_CODE (+)  = BILLDETL.PD_CODE   AND PATPROCDREQDET.PR_SLNO (+)  = billdetl.PR_SLNO And   To_Number(Billdetl.Bmc_Cnt) =  patprocdreqdet.prn_itemslno  )) Remarks,scanresult.scan_no, "
            strSql += "         UPPER(BILLDETL.BDC_PRODESC) PRODESC,nvl(billdetl.BMC_STUDYSTATUS,'N') BMC_STUDYSTATUS, "
            ' Only the exact text "10" selects wm_concat. Any other value uses listagg ordered by
            ' doctor code. Both cut the joined doctor names to 3900 characters.
            If OracleVer = "10" Then
                strSql += "        (select  DBMS_LOB.SUBSTR(wm_concat (DOC_NAME),3900,1) from AssignStudy,DOCTOR  where AssignStudy.DO_CODE=DOCTOR.DO_CODE and AssignStudy.BMC_SLNO=billdetl.BMC_SLNO and AssignStudy.bmc_cnt=billdetl.BMC_CNT and AssignStudy.pd_code=billdetl.PD_CODE ) AssignedDr,"
            Else
                strSql += "        (select DBMS_LOB.SUBSTR(listagg(DOC_NAME,',') within group(order by AssignStudy.DO_CODE),3900,1) from AssignStudy,DOCTOR  where AssignStudy.DO_CODE=DOCTOR.DO_CODE and AssignStudy.BMC_SLNO=billdetl.BMC_SLNO and AssignStudy.bmc_cnt=billdetl.BMC_CNT and AssignStudy.pd_code=billdetl.PD_CODE ) AssignedDr,"
            End If
            ' The edit-rights number is written into the text. With 1, LoginUser takes the bound
            ' value; with 0 or any other number it does not. The placeholder is in the text either
            ' way, so its parameter is always bound.
            strSql = strSql & "   (select doc_name from doctor where do_code=billmast.do_code) referDr," & _
                      "SCAN_CHECKUSCODE,decode('" & CStr(nEditRights) & "','1',?,'0','') LoginUser,billdetl.BMC_PRIORITY BMC_PRIORITY "
            ' This is the first "?" in the text, so it must be the first parameter added. The
            ' Ou_Code and Mh_Code values follow in that order.
            objOleDbCommand.Parameters.AddWithValue("?", If(CStr(HttpContext.Current.Session("UserCode")), ""))
            strSql += "    FROM billmast,billdetl, "
            strSql += "         prodescription, "
            strSql += "         salutation, "
            strSql += "         scanresult, "
            strSql += "         progroup ,PROCATEGORY  "
            ' Salutation is outer-joined, so a bill with no salutation row still appears, with a
            ' null alias.
            strSql += "   WHERE BILLMAST.SA_CODE=SALUTATION.SA_CODE(+) "
            strSql += "    and prodescription.PD_CODE = billdetl.PD_CODE "
            strSql += "         AND billdetl.BMC_SLNO = billmast.BMC_SLNO "
            ' Result rows are outer-joined on bill, procedure and count. Lines not yet scanned
            ' therefore appear with null result columns and the NVL defaults chosen above.
            strSql += "            and  scanresult.bmc_slno(+) = billdetl.bmc_slno "
            strSql += "         AND scanresult.pd_code(+) = billdetl.pd_code "
            strSql += "         AND scanresult.bmc_cnt(+) = billdetl.bmc_cnt "
            strSql += "            AND progroup.pg_code = prodescription.pg_code "
            strSql += "          AND progroup.pg_code       = prodescription.pg_code "
            strSql += "         and progroup.pc_code=PROCATEGORY.pc_code    "
            ' Only procedures in categories of type R that are flagged for the radiology worklist
            ' are listed.
            strSql += "             and PROCATEGORY.PCC_TYPE='R' and nvl(PCC_RADWORKLIST,'N')='Y'    "
            ' The unit test carries (+), so it narrows only the join. A line whose result belongs
            ' to another unit still appears, but with null result columns.
            strSql += "            AND scanResult.ou_code(+) = ?"
            objOleDbCommand.Parameters.AddWithValue("?", Ou_Code.Trim)
            strSql += "            AND billmast.mh_code = ?"
            objOleDbCommand.Parameters.AddWithValue("?", Mh_Code.Trim)
            ' Lines with any refund amount and bills marked cancelled are left out. A null cancel
            ' flag counts as not cancelled.
            strSql += "            AND Nvl(Billdetl.Bdn_Refundamt,0) = 0 "
            strSql += "            And Nvl(Billmast.Bmc_Cancel,'N') = 'N' "
            ' The previous condition ends with a space, so the filter must be a complete condition
            ' beginning with AND. Any "?" in it would have no bound value.
            If _Filter.Trim.Length > 0 Then strSql += _Filter.Trim
            strSql += "   ORDER BY bmd_date DESC, bm_no"
            objOleDbCommand.CommandText = strSql
            ' Load reads every row before the reader is disposed, so the table stays usable after
            ' the connection closes.
            Using objDataReader As OleDbDataReader = objOleDbCommand.ExecuteReader
                dtResultDtl.Load(objDataReader)
            End Using
            objOleDbConnection.Close()
            Return dtResultDtl
        Catch objException As Exception
            ' Logs the method name, message and request URL, then returns Nothing. Callers must
            ' tell this apart from an empty table.
            objAppSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod.Name & " , Exception: " & objException.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, objException, "", "")
            Return Nothing
        Finally
            ' Close runs again here to cover the error path. Closing an already closed connection
            ' has no effect.
            objOleDbConnection.Close()
            objOleDbCommand.Dispose()
            objOleDbConnection.Dispose()
            objAppSettings = Nothing
        End Try
    End Function

#End Region

#Region "Result Entry Details"
    ''' <summary>
    ''' Lists procedure lines awaiting result entry for a date range and a set of procedure groups,
    ''' with an optional unit, PC code and assigned doctor. An N_Submenu of "Ready" switches from
    ''' studies with status N to studies with status R.
    ''' </summary>
    Public Function GetResultEntryDetails(ByVal N_Submenu As String, ByVal Ou_Code As String, _
                                   ByVal pg_codes As String, ByVal FrmDate As Date, _
                                   ByVal ToDate As Date, Optional ByVal _Filter As String = "", _
                                   Optional ByVal OrderAcceptenceRequired As Char = "N", _
                                   Optional ByVal ShowProcedure As String = "N", Optional ByVal sAssign As String = "N", _
                                   Optional ByVal sPcCode As String = "", Optional ByVal sAssignedDr As String = "") As DataTable
        Dim objAppSettings As New AppSettings
        Dim objOleDbCommand As OleDbCommand
        Dim objOleDbConnection As New OleDbConnection
        objOleDbCommand = New OleDbCommand
        Dim dtResultDetails As New DataTable
        Dim strSql As String = ""
        Try
            objOleDbConnection.ConnectionString = objAppSettings.GetConnectionString
            objOleDbConnection.Open()
            objOleDbCommand.Connection = objOleDbConnection

            ' Lines without a result row get N for the preliminary flag and a null preliminary
            ' user.
            strSql = " SELECT scanresult.scan_no, NVL(scanresult.SRC_PRILIMINARY,'N')SRC_PRILIMINARY,scanresult.SRC_PRILIMINARYUSER,"
            strSql += "             NVL (scanresult.scan_entered, 'N') enterd,"
            strSql += "             NVL (billmast.BMC_ER, 'N') BMC_ER,"
            strSql += "             NVL (billmast.BMC_CACR, 'N') BMC_CACR,"
            strSql += "             billmast.bmc_slno,"
            strSql += "             billdetl.pd_code,"
            strSql += "             billdetl.bmc_cnt,"
            strSql += "             billmast.BM_NO,"
            strSql += "             billmast.BMD_DATE,"
            strSql += "             DECODE (billmast.BMC_IPOP, 'I', 'IP', 'OP') bmc_ipopind,"
            strSql += "       NVL (BMC_PRIORITY, 'N') TSC_URGENT, "
            strSql += "             billmast.PT_NO,"
            ' The replace collapses a doubled dot. For example, an alias "Mr." would give "Mr..
            ' Name", which becomes "Mr. Name".
            strSql += "           replace(  SALUTATION.SAC_ALIAS ||'. '|| billmast.PTC_NAME ,'..','.') PTC_NAME,"
            strSql += "                 nvl(      (select NVL (patient.PTC_PTTYPE, 'N') PTC_PTTYPE from patient where patient.pt_no= billmast.PT_NO),'N') PTC_PTTYPE,"
            strSql += "             prodescription.pdc_desc,"
            strSql += "             NVL (BMC_MLC, 'N') BMC_MLC,"
            strSql += "             INS_SLNO,"
            strSql += "             billdetl.bdc_radorderno,"
            ' Counts the patient's active VL and CN flags. COUNT gives 0 when nothing matches.
            strSql += "             (SELECT NVL (COUNT (*), 0)"
            strSql += "                FROM PAT_DIS_STATUS"
            strSql += "               WHERE     PAT_DIS_STATUS.pt_no = BILLMAST.PT_NO"
            strSql += "                     AND pdc_distype = 'VL'"
            strSql += "                     AND pdc_status = 'Y')"
            strSql += "                vl_diseases,"
            strSql += "             (SELECT NVL (COUNT (*), 0)"
            strSql += "                FROM PAT_DIS_STATUS"
            strSql += "               WHERE     PAT_DIS_STATUS.pt_no = BILLMAST.PT_NO"
            strSql += "                     AND pdc_distype = 'CN'"
            strSql += "                     AND pdc_status = 'Y')"
            strSql += "                cn_diseases,"
            strSql += "             (select DOC_NAME from  doctor where do_code=scanresult.SRC_RADDOCODE) RadDoctor,"
            strSql += "             (SELECT USC_NAME"
            strSql += "             FROM users, RADIOLOGYRESULTLOCK "
            strSql += "             WHERE USERS.US_CODE = RADIOLOGYRESULTLOCK.US_CODE "
            strSql += "         AND RADIOLOGYRESULTLOCK.BMC_SLNO = billdetl.bmc_slno"
            strSql += "         AND BMC_CNT = billdetl.bmc_cnt"
            strSql += "         AND RADIOLOGYRESULTLOCK.PD_CODE = billdetl.pd_code"
            ' The same lock rule applies as in the status query: only uncancelled locks from the
            ' last 2 minutes name a user.
            strSql += "         AND RADIOLOGYRESULTLOCK.RLC_CANCELLED = 'N'  AND RADIOLOGYRESULTLOCK.RLD_LOGDATE>=(SYSDATE - 2/1440)) BlockUser, "
            ' insured is Y whenever the bill carries an INS_SLNO, and N otherwise.
            strSql += "         NVL (billdetl.BMC_PRIORITY, 'L') BMC_PRIORITY, NVL (SCANRESULT.SCAN_ENTERED, 'N') SCAN_ENTERED,decode(nvl(ins_slno,'N'),'N','N','Y') insured ,nvl(bmc_donor,'N') bmc_donor ,"
            strSql += " NVL(billdetl.BDC_PEREMARKS, "
            strSql += "(SELECT remarks FROM PATPROCDREQDET  WHERE PATPROCDREQDET.BMC_SLNO(+) = billdetl.bmc_Slno"
            strSql += " AND PATPROCDREQDET.PD_CODE (+)  = BILLDETL.PD_CODE   AND PATPROCDREQDET.PR_SLNO (+)  = billdetl.PR_SLNO And   To_Number(Billdetl.Bmc_Cnt) =  patprocdreqdet.prn_itemslno )) Remarks,"
            strSql += "         UPPER(BILLDETL.BDC_PRODESC) PRODESC, "
            strSql += "        BILLDETL.BDC_INSTRUCTIONS TECHINSTNS,billmast.BMC_REMARKS BillingRemark ,  "
            strSql += "        NVL(BILLDETL.BDN_REFUNDAMT,0) BDN_REFUNDAMT,NVL(BILLDETL.BMN_NETAMT,0) BMN_NETAMT,    "
            ' Priority comes from the matching request item, and defaults to L when there is none.
            strSql += " Nvl((Select Procedure_Priority "
            strSql += " From Patprocdreqdet "
            strSql += " Where Patprocdreqdet.Bmc_Slno(+) = Billdetl.Bmc_Slno"
            strSql += " And Patprocdreqdet.Pd_Code (+) = Billdetl.Pd_Code"
            strSql += " And Patprocdreqdet.Pr_Slno (+) = Billdetl.Pr_Slno "
            strSql += " And To_Number(Billdetl.Bmc_Cnt) =  patprocdreqdet.prn_itemslno) ,'L') Priority "
            strSql += "        FROM billmast,"
            strSql += "             billdetl,"
            strSql += "             prodescription,"
            strSql += "             scanresult,SALUTATION "
            strSql += "       WHERE     prodescription.PD_CODE = billdetl.PD_CODE"
            strSql += "             AND billdetl.BMC_SLNO = billmast.BMC_SLNO"
            ' This is an inner join, so bills whose salutation code has no match are dropped here.
            strSql += "           AND BILLMAST.SA_CODE      = SALUTATION.SA_CODE"
            strSql += "             AND scanresult.bmc_slno(+) = billdetl.bmc_slno"
            ' Keeps lines with no refund, and also lines with a zero net amount even when a refund
            ' is recorded.
            strSql += "             AND scanresult.pd_code(+) = billdetl.pd_code  AND (NVL(BILLDETL.BDN_REFUNDAMT,0) = 0 or NVL(BILLDETL.BMN_NETAMT,0)=0) "
            ' Through NVL, lines without a result row count as unchecked and pass. Results checked
            ' as P also pass.
            strSql += "             AND scanresult.bmc_cnt(+) = billdetl.bmc_cnt and nvl(scanresult.SCAN_CHECKED,'N') IN ('N','P') "

            ' When sAssign is Y, the list is limited to studies marked assigned to a doctor linked
            ' to the session user. Otherwise, outside the Ready submenu only unassigned studies
            ' show, and Ready shows both kinds.
            If sAssign = "Y" Then
                strSql += "  AND (billdetl.BMC_SLNO,billdetl.BMC_CNT ,billdetl.PD_CODE )  in (select  AssignStudy.BMC_SLNO,AssignStudy.BMC_CNT ,AssignStudy.PD_CODE from AssignStudy where DO_CODE IN"
                strSql = strSql & "  (select DO_CODE from USERRADIOLINK where us_code=?)) "
                ' This is the first possible placeholder. The later ones must be added in text
                ' order: assigned doctor, PC code, then unit.
                objOleDbCommand.Parameters.AddWithValue("?", If(CStr(HttpContext.Current.Session("Usercode")), ""))
                strSql += " AND nvl(billdetl.bmc_ASSIGNSTUDY,'N')='Y' "
            Else
                If N_Submenu <> "Ready" Then
                    strSql += " AND nvl(billdetl.bmc_ASSIGNSTUDY,'N')='N' "
                End If
            End If
            ' A non-empty sAssignedDr narrows the list to studies assigned to that doctor code, on
            ' top of the sAssign rule.
            If sAssignedDr <> "" Then
                strSql += "  AND (billdetl.BMC_SLNO,billdetl.BMC_CNT ,billdetl.PD_CODE )  in (select  AssignStudy.BMC_SLNO,AssignStudy.BMC_CNT ,AssignStudy.PD_CODE from AssignStudy where DO_CODE =? )"
                objOleDbCommand.Parameters.AddWithValue("?", sAssignedDr)
            End If

            ' ShowProcedure N hides results already entered. Any other value shows both entered
            ' and unentered lines.
            If ShowProcedure = "N" Then
                strSql += "             AND NVL (scanresult.SCAN_ENTERED, 'N') = 'N'"
            Else
                strSql += "             AND NVL (SCANRESULT.SCAN_ENTERED, 'N') IN('N','Y') "
            End If
            If N_Submenu = "Ready" Then
                strSql += " AND  NVL(billdetl.BMC_STUDYSTATUS,'N') = 'R'"
            Else
                strSql += " AND NVL (billdetl.BMC_STUDYSTATUS,'N') = 'N'"
            End If
            If sPcCode <> "" Then
                strSql = strSql & " and Prodescription.pc_code=? "
                objOleDbCommand.Parameters.AddWithValue("?", sPcCode)
            End If
            ' Lines without a result row pass this test, because their sub-code is null.
            strSql += "             AND scanresult.TSC_PDCODESUB IS NULL"
            strSql += "             AND prodescription.pg_code IN"
            ' pg_codes is placed into the text as written, so it must already be a valid SQL list
            ' such as 'A1','B2'. Empty text yields invalid SQL, and the method returns Nothing.
            strSql = strSql & "                    (" & pg_codes.Trim & ")"
            strSql += "             AND PKC_STATUS = 'Y'"
            ' The invariant culture keeps "/" as the separator so it matches the mask. The range
            ' runs from midnight of FrmDate to 23:59:59 of ToDate, so equal dates select one whole
            ' day.
            strSql = strSql & "             AND billdetl.bmd_date BETWEEN TO_DATE ('" & FrmDate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & "',"
            strSql += "                    'dd/mm/yyyy')"
            strSql = strSql & "                                               AND TO_DATE ('" & ToDate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & " 23:59:59',"
            strSql += "                    'dd/mm/yyyy hh24:mi:ss')"
            ' A blank Ou_Code adds no unit filter and binds no parameter, which keeps the
            ' parameter positions aligned.
            If Ou_Code.Trim.Length > 0 Then
                strSql = strSql & "             AND (billdetl.ORIGINAL_OUCODE = ?)"
                objOleDbCommand.Parameters.AddWithValue("?", Ou_Code.Trim)
            End If
            ' Only bills whose cancel column is null count as active.
            strSql += "             AND billmast.bmc_cancel IS NULL"
            ' With Y, only orders accepted by radiology are kept. Any other value ignores
            ' acceptance.
            If OrderAcceptenceRequired = "Y" Then
                strSql += "  AND (NVL (billdetl.BDC_RADACCEPTED, 'N') = 'Y')"
            End If
            ' A space is prefixed here. The filter should still begin with AND and carry no "?",
            ' since no value is bound for it.
            If _Filter.Trim.Length > 0 Then strSql += " " + _Filter.Trim
            ' Newest bill date comes first, then bill number, procedure code and description.
            strSql += "    ORDER BY billdetl.bmd_date DESC,"
            strSql += "             billmast.bm_no,"
            strSql += "             billdetl.PD_CODE,"
            strSql += "             prodescription.pdc_desc "

            objOleDbCommand.CommandText = strSql
            Using objDataReader As OleDbDataReader = objOleDbCommand.ExecuteReader
                dtResultDetails.Load(objDataReader)

            End Using
            objOleDbConnection.Close()
            Return dtResultDetails
        Catch objException As Exception
            ' Logs the failure with the request URL and returns Nothing instead of a table.
            objAppSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod.Name & " , Exception: " & objException.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, objException, "", "")
            Return Nothing
        Finally
            objOleDbConnection.Close()
            objOleDbCommand.Dispose()
            objOleDbConnection.Dispose()
            objAppSettings = Nothing
        End Try
    End Function
#End Region

End Class
