' Reads laboratory test results from an Oracle database for a web application and counts the tests
' a doctor has chosen. GetLabResults and GetNormalValue each build their SQL by concatenating
' text. Caller values are bound as named parameters, and the schema prefix held in sClinicalUser
' is pasted in directly. Each call opens its own connection from AppSettings, loads the rows into
' a DataTable, and closes the connection. On any exception a function logs through SaveTextToFile
' and returns Nothing, or 0 for the count. Every function reads HttpContext.Current for logging,
' and GetLabResults also reads the session, so these functions only work inside a web request.
Imports System.Data.OleDb
Imports Cylaza.Sysatro.CAS.CommonLayer
Imports Cylaza.Sysatro.CAS.BusinessObjects
Imports System.Web

Partial Public Class LabResultDAL

    ''' <summary>
    ''' Prefix pasted directly in front of some table names, such as pharmacysettings and
    ''' DISCHARGEINVGST. It is reloaded from GetClinicalUser at the start of each query method,
    ''' before any query text that uses it is built.
    ''' </summary>
    Dim sClinicalUser As String = ""

#Region "Column Details for IP Prescriptions "
#End Region


#Region "SearchDoctorIP"

    Private _getHistopathologyEditDetails As DataTable
#End Region


#Region "GetLabResults"
    ''' <summary>
    ''' Returns a patient's checked results. LabResultDisplay picks the mode. "N" applies no doctor
    ''' filter. "Y" keeps only the sub-tests listed in drlabresult for doCode and the session
    ''' hospital code. "S" does the same and keeps only the newest row per sub-test. A non-zero
    ''' OSNSlno replaces all the date, bill and mode filters with the bills of that visit summary. A
    ''' non-zero DSSlno drops the date and bill filters and limits results to that discharge's
    ''' investigations.
    ''' </summary>
    Public Function GetLabResults(ByVal PatientNo As String, Optional ByVal FromDate As Date = Nothing, Optional ByVal ToDate As Date = Nothing, Optional ByVal BillSerial As String = "", Optional ByVal BmcCount As String = "", Optional ByVal PdCode As String = "", Optional ByVal PdCodeSub As String = "", Optional ByVal doCode As String = "", Optional ByVal LabResultDisplay As String = "N", Optional ByVal DSSlno As Int64 = 0, Optional ByVal impInvgst As String = "", Optional ByVal OSNSlno As Int64 = 0, Optional ByVal OraConn As String = "") As DataTable
        Dim objAppSettings As New AppSettings
        Dim cmd As New System.Data.OleDb.OleDbCommand
        Dim Cn As New OleDbConnection
        Dim command As New System.Data.OracleClient.OracleCommand
        Dim newConection As New System.Data.OracleClient.OracleConnection
        Dim ResultsDataTable As New DataTable
        Dim SelectQry As String = ""
        Dim SortQry As String = ""
        Try
            ' Uses the OracleClient connection string from GetConnectionStringForFunc.
            ' SelecteLabResulsforRightPanel uses the OleDb string instead.
            newConection.ConnectionString = objAppSettings.GetConnectionStringForFunc
            newConection.Open()
            command.Connection = newConection

            sClinicalUser = objAppSettings.GetClinicalUser()

            ' This opening of the outer query is closed by ") Where Slno = 1" further down, under
            ' the same mode "S" and OSNSlno = 0 condition. Both parts must change together, or the
            ' SQL will not parse.
            If LabResultDisplay = "S" AndAlso OSNSlno = 0 Then
                SelectQry += "Select * From ( "
            End If

            ' Slno numbers the rows of each patient and sub-test, newest bill date first. For
            ' example, results billed on the 1st, 5th and 9th get Slno 3, 2 and 1, so the one from
            ' the 9th has Slno 1.
            SelectQry += "  Select  Row_Number() Over(Partition By Testresult.Pt_No,Testresult.Tsc_Pdcodesub Order By Testresult.Pt_No,Testresult.Tsc_Pdcodesub,Billdetl.Bmd_Date Desc) Slno,  "
            SelectQry += "         testresult.bmc_slno, "
            SelectQry += "         testresult.bmc_cnt, "
            SelectQry += "         testresult.pd_code, "
            SelectQry += "         testresult.tsc_pdcodesub, "
            ''Newly added
            SelectQry += "         TESTRESULT.TSC_MAIN_PDCODESUB, "
            SelectQry += "         testresult.smc_slno, "
            SelectQry += "         testresult.TESTREMARKS, "
            SelectQry += "         testresult.tsc_units, "
            SelectQry += "         testresult.tsc_result, "
            SelectQry += "         testresult.tsn_result, "
            SelectQry += "         testresult.tsc_normal, "
            SelectQry += "         nvl(testresult.tsn_from_norm,0) tsn_from_norm, "
            SelectQry += "         nvl(testresult.panic_from,0) panic_from, "
            SelectQry += "         nvl(testresult.panic_to,0) panic_to, "
            SelectQry += "         nvl(testresult.tsn_to_norm,0) tsn_to_norm, "
            SelectQry += "         NVL (testresult.TDC_RESULTFLAG, 'N') TDC_RESULTFLAG, "
            SelectQry += "         DECODE (NVL (testresult.PDC_TESTREPTYPE, '-'), '-', prodescription.pdc_reptype, testresult.PDC_TESTREPTYPE)   pdc_reptype, "
            ' When the pharmacysettings row for this doctor and hospital has PSC_SHOWCPTDESC 'Y',
            ' the CPT description is shown; otherwise the plain one is. If there is no such row,
            ' the subquery gives null and the plain description is used. OracleClient binds by
            ' name, so the single doCode and hoCode parameters serve every occurrence.
            SelectQry += "         DECODE((SELECT nvl(PSC_SHOWCPTDESC,'N') FROM " & sClinicalUser & "pharmacysettings WHERE do_code=:doCode AND PHC_MHCODE    =:hoCode),'Y',prodescription.pdc_cptdesc,prodescription.pdc_desc) pdc_desc,"
            ' PDC_PRINT is used when it is set; otherwise it falls back to the same description
            ' choice as pdc_desc.
            SelectQry += " NVL(PRODESCRIPTION.PDC_PRINT,( DECODE((SELECT NVL(PSC_SHOWCPTDESC,'N') FROM " & sClinicalUser & "pharmacysettings WHERE do_code=:doCode" & "  AND PHC_MHCODE =:hoCode),'Y',prodescription.pdc_cptdesc,prodescription.pdc_desc)))PDC_PRINT, "
            SelectQry += "         progroup.pgc_Desc, "
            SelectQry += "         progroup.pg_code, "

            ''Newly added
            SelectQry += "         testresult.bmd_coll, "
            SelectQry += "         NVL (testresult.tsc_resultinfile, 'N') tsc_resultinfile, "
            SelectQry += "         testresult.tsc_resultfilePATH, "
            SelectQry += "         testresult.tsc_resultfilename,  billdetl.bmd_date , testresult.pt_no, "

            SelectQry += "         DECODE((SELECT nvl(PSC_SHOWCPTDESC,'N') FROM " & sClinicalUser & "pharmacysettings WHERE do_code=:doCode AND PHC_MHCODE    =:hoCode),'Y',prosub.pdc_cptdesc,prosub.pdc_desc) TestGroupDesc,"
            SelectQry += "         DECODE((SELECT nvl(PSC_SHOWCPTDESC,'N') FROM " & sClinicalUser & "pharmacysettings WHERE do_code=:doCode AND PHC_MHCODE    =:hoCode),'Y',promain.pdc_cptdesc,promain.pdc_desc) TestMainGroupDesc,"
            SelectQry += "         testresult.TDC_DOCTORVIEWREM DoctorViewRemarks , testresult.TSC_RSLTINFORMEDPATIENTREM PatientInformRemarks,progroup.PGN_ORDER,prosub.PDN_ORDER,"
            SelectQry += "         testresult.TSC_CHECKED,testresult.tsc_resultsymbol,testresult.tsc_advice,nvl(testresult.TSC_RESULTHIDE,'N') TSC_RESULTHIDE,billmast.Do_Code,testresult.TGN_NO,  "
            SelectQry += "         TO_CHAR (testresult.TSD_DOCTORVIEWDATE, 'dd/MM/yyyy hh:mi:ss AM') TSD_DOCTORVIEWDATE,"
            SelectQry += "         TO_CHAR (testresult.TSD_RSLTINFORMEDPATIENTDATE, 'dd/MM/yyyy hh:mi:ss AM') TSD_RSLTINFORMEDPATIENTDATE,nvl(TSC_ABNORMAL,'N') TSC_ABNORMAL,nvl(TSC_PANIC,'N') TSC_PANIC, "
            ' Panic is 1 when any of three checks holds: TSC_PANIC is 'Y', the result is below a
            ' non-zero PANIC_FROM, or it is above a non-zero PANIC_TO. For example, with limits 2
            ' and 8, a result of 9 and TSC_PANIC 'N', the sum is 0+0+1, which maps to 1. A bound
            ' of 0 counts as unset.
            SelectQry += "         DECODE(decode(TSC_PANIC,'Y',1,0) +  "
            SelectQry += "         decode(nvl(PANIC_FROM,0),0,0,decode(sign(TSN_RESULT-PANIC_FROM),-1,1,0))  +   "
            SelectQry += "         decode(nvl(PANIC_TO,0),0,0,decode(sign(PANIC_TO-TSN_RESULT),-1,1,0)), "
            SelectQry += "         0,0,1) Panic, "
            ' Abnormal follows the same rule using TSC_ABNORMAL and the normal range. For example,
            ' with a range of 4 to 10 and a result of 3, sign(3-4) is -1, so Abnormal becomes 1. A
            ' limit stored as 0 or null is skipped.
            SelectQry += "         decode( "
            SelectQry += "         decode(TSC_Abnormal,'Y',1,0) + "
            SelectQry += "         decode(nvl(TSN_FROM_NORM,0),0,0,decode(sign(TSN_RESULT-TSN_FROM_NORM),-1,1,0)) + "
            SelectQry += "         decode(nvl(TSN_TO_NORM,0),0,0,decode(sign(TSN_TO_NORM-TSN_RESULT),-1,1,0)),0,0,1) Abnormal,to_char(testresult.bmd_coll,'dd/MM/yyyy') CollectedDate, " _
                       & "    TO_CHAR (testresult.TSD_CHECKDATE,'dd/MM/yyyy hh:mi:ss AM') ResultVerifiedDate, " _
                       & "to_char(billdetl.bmd_date,'dd/MM/yyyy') Billdate,to_char(billdetl.bmd_date,'dd/MM/yyyy hh:mi:ss AM') Billdatetime "
            ' The tables are joined with comma syntax. The (+) markers below make promain and
            ' testgroup outer joins, so a result without a main sub-test or a testgroup row is
            ' still returned.
            SelectQry += "    FROM testresult, "
            SelectQry += "         prodescription, "
            SelectQry += "         prodescription prosub, "
            SelectQry += "         prodescription promain, "
            SelectQry += "         progroup, "
            SelectQry += "         billdetl,billmast,testgroup "
            ' drlabresult holds the doctor's chosen tests. It is joined only for modes "Y" and
            ' "S" without a visit summary serial, and its join conditions are added further down.
            If (LabResultDisplay = "Y" Or LabResultDisplay = "S") AndAlso OSNSlno = 0 Then
                SelectQry += ", drlabresult         "
            End If

            SelectQry += "   WHERE   testresult.bmc_slno = billdetl.bmc_slno "
            SelectQry += "         AND testresult.bmc_cnt = billdetl.bmc_cnt "
            SelectQry += "         AND testresult.pd_code = billdetl.pd_code "
            SelectQry += "         AND billdetl.bmc_slno = billmast.bmc_slno "
            SelectQry += "         AND testresult.tsc_pdcodesub = prodescription.pd_code "
            SelectQry += "         AND testresult.pd_code = prosub.pd_code "
            SelectQry += "         AND TESTRESULT.TSC_MAIN_PDCODESUB = PROMAIN.PD_CODE(+) "

            SelectQry += "          AND  prosub.pg_Code = progroup.pg_code "
            SelectQry += "   AND testresult.tsc_pdcodesub=testgroup.tg_pdcode(+) "
            SelectQry += "   AND testresult.pd_code=testgroup.pd_code(+) "
            ' Only results whose TSC_CHECKED is 'Y' or 'P' are returned. GetNormalValue accepts
            ' 'Y' only.
            SelectQry += "         AND testresult.TSC_CHECKED in ( 'Y','P') "
            SelectQry += "         AND testresult.pt_no = :PatientNo "

            If OSNSlno <> 0 Then

                ' OSNSlno is an Int64, so it is written into the text as a number. This branch
                ' adds no date, bill, doctor or discharge filter, and sorts by bill date and the
                ' sub-test's PDN_ORDER.
                SelectQry += "  AND testresult.bmc_slno in (select bmc_slno from OPVSTSUMINVGSTLAB where OSN_SLNO=" & OSNSlno & " ) "

                SelectQry += "  ORDER BY bmd_date DESC, PDN_ORDER ASC"

            Else
                ' Date and bill filters apply only when no discharge serial is given.
                If DSSlno = 0 Then
                    ' With no bill serial the date range always applies. A FromDate that is not
                    ' given is Date's default, 01/01/0001, so the range then starts at the
                    ' earliest date.
                    If BillSerial.Length = 0 Then
                        ' Both dates are formatted with the invariant culture so that they match
                        ' the dd/MM/yyyy mask whatever the server culture. The range covers whole
                        ' days, from 00:00:00 on FromDate to 23:59:59 on ToDate, with no upper limit
                        ' when ToDate is not given.
                        SelectQry += "        AND billdetl.bmd_date BETWEEN TO_DATE ('" & FromDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00',  'dd/MM/yyyy hh24:mi:ss') "
                        SelectQry += "                                   AND TO_DATE ('" & If(ToDate = Nothing, Date.MaxValue, ToDate).ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59',   'dd/MM/yyyy hh24:mi:ss') "
                    Else
                        ' "LR" is not a bill serial. It asks for a date range only, and only when
                        ' FromDate is set; with "LR" and no FromDate, no date limit is added. Any
                        ' other non-empty value is matched against bmc_slno.
                        If BillSerial = "LR" Then
                            If FromDate <> Nothing Then
                                SelectQry += "        AND billdetl.bmd_date BETWEEN TO_DATE ('" & FromDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00',  'dd/MM/yyyy hh24:mi:ss') "
                                SelectQry += "                                   AND TO_DATE ('" & If(ToDate = Nothing, Date.MaxValue, ToDate).ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59',   'dd/MM/yyyy hh24:mi:ss') "
                            End If
                        Else
                            SelectQry += " AND testresult.bmc_slno=:BillSerial "
                            command.Parameters.AddWithValue("BillSerial", BillSerial)
                        End If

                        ' The count, product and sub-product filters are reached only when
                        ' BillSerial is non-empty. Each one is skipped when its value is an empty
                        ' string.
                        If Len(BmcCount) > 0 Then
                            SelectQry += " AND testresult.BMC_CNT=:BmcCount "
                            command.Parameters.AddWithValue("BmcCount", BmcCount)
                        End If
                        If Len(PdCode) > 0 Then
                            SelectQry += " AND testresult.pd_code=:PdCode "
                            command.Parameters.AddWithValue("PdCode", PdCode)
                        End If

                        If Len(PdCodeSub) > 0 Then
                            SelectQry += " AND testresult.tsc_pdcodesub=:PdCodeSub "
                            command.Parameters.AddWithValue("PdCodeSub", PdCodeSub)
                        End If
                    End If
                End If

                ' These are the join conditions for the drlabresult table added to FROM above.
                ' Both parts sit under OSNSlno = 0, so they stay paired.
                If LabResultDisplay = "Y" Or LabResultDisplay = "S" Then
                    SelectQry += "  AND drlabresult.PD_CODE=testresult.tsc_pdcodesub"
                    SelectQry += "  AND drlabresult.DO_CODE=:doCode"
                    SelectQry += "  AND drlabresult.MH_CODE=:hoCode "
                End If
                If DSSlno <> 0 Then
                    Dim strImpInvgst As String
                    ' Only "Y" selects the discharge investigations flagged as important. Any
                    ' other value, including the empty default, selects rows whose flag is 'N' or
                    ' null.
                    If impInvgst = "Y" Then
                        strImpInvgst = "nvl(DIC_IMPInvgst,'N')='Y'"
                    Else
                        strImpInvgst = "nvl(DIC_IMPInvgst,'N')='N'"
                    End If
                    ' These are two separate IN lists. The sub-test and the bill serial must each
                    ' appear among the discharge rows, but not necessarily in the same row.
                    SelectQry += "  AND testresult.tsc_pdcodesub in (select tsc_pdcodesub from " & sClinicalUser & "DISCHARGEINVGST where DS_SLNO=" & DSSlno & " and " & strImpInvgst & ") "
                    SelectQry += "  AND testresult.bmc_slno in (select bmc_slno from " & sClinicalUser & "DISCHARGEINVGST where DS_SLNO=" & DSSlno & " and " & strImpInvgst & ") "
                End If
                If LabResultDisplay = "Y" Or LabResultDisplay = "S" Then
                    ' DLN_ORDER comes from drlabresult, which is joined only in these modes. Mode
                    ' "N" without OSNSlno gets no ORDER BY, so its row order is not fixed.
                    SelectQry += "  ORDER BY bmd_date DESC, DLN_ORDER ASC"
                    If LabResultDisplay = "S" Then
                        ' Keeps only the rows numbered 1, meaning the newest bill per patient and
                        ' sub-test.
                        SelectQry += "  ) Where Slno = 1"
                    End If

                End If
            End If
            ' These three parameters are always added because the query text always uses them.
            ' If() turns a Nothing argument or a missing HOCODE session value into an empty
            ' string. Binding is by name, so adding them after the conditional parameters is fine.
            command.Parameters.AddWithValue("doCode", If(doCode, ""))
            command.Parameters.AddWithValue("hoCode", If(CStr(HttpContext.Current.Session("HOCODE")), ""))
            command.Parameters.AddWithValue("PatientNo", If(PatientNo, ""))
            command.CommandText = SelectQry
            ' Load reads every row. The Using block closes the reader before the connection is
            ' closed.
            Using Read As OracleClient.OracleDataReader = command.ExecuteReader()
                ResultsDataTable.Load(Read)
            End Using
            newConection.Close()
            Return ResultsDataTable
        Catch expErr As Exception
            ' Logs the class and method names, the message and the request URL. Returning Nothing
            ' means callers must test for Nothing rather than for an empty table.
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod.Name & " , Exception: " & expErr.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, expErr, "", "")
            Return Nothing
        Finally
            ' Runs whether the query succeeded or failed, so the Oracle command and connection are
            ' released on every path.
            command.Dispose()
            Cn.Dispose()
            newConection.Dispose()
        End Try
    End Function
#End Region

#Region "Check LabResultsExists for RightPanel Website/Mobile"
    ''' <summary>
    ''' Returns how many drlabresult rows exist for DoCode. A failure also returns 0, which callers
    ''' cannot tell apart from "no tests". This method uses the OleDb connection, whose "?"
    ''' placeholder is bound by position, so the parameter name added below does not affect binding.
    ''' </summary>
    Public Function SelecteLabResulsforRightPanel(ByVal DoCode As String) As Int32
        Dim objAppSettings As New AppSettings
        Dim ResultsDataTable As DataTable
        Dim cmd As System.Data.OleDb.OleDbCommand
        Dim Cn As New OleDbConnection
        cmd = New System.Data.OleDb.OleDbCommand
        ResultsDataTable = New DataTable
        Dim SelectQry As String = ""
        ''newly Added
        Dim oldMethod As Boolean = True
        Dim dbresult As Object
        Try
            sClinicalUser = objAppSettings.GetClinicalUser()

            ''newly Added For New Changes User Permissions For VITALS_OLDMETHOD
            oldMethod = objAppSettings.GetVitalsOldMethod()

            Cn.ConnectionString = objAppSettings.GetConnectionString
            Cn.Open()
            cmd.Connection = Cn
            SelectQry += " Select count(*) "
            SelectQry += " from drlabresult"
            SelectQry += " where DO_CODE=?"
            cmd.CommandText = SelectQry
            cmd.Parameters.AddWithValue("@DoCode", If(DoCode, ""))
            dbresult = IIf(IsDBNull(cmd.ExecuteScalar.ToString), 0, cmd.ExecuteScalar())
            Cn.Close()
            ' count(*) always returns one numeric row, so CInt receives a number.
            Return CInt(dbresult)
        Catch Ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod.Name & " , Exception: " & Ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, Ex, "", "")
            Return 0
        Finally
            cmd.Dispose()
            Cn.Dispose()

        End Try

    End Function
#End Region

#Region "GetNormalValue"
    ''' <summary>
    ''' Returns the checked results of one bill, each with its immunology normal values. The normal
    ''' values are outer-joined, so a test with several immunologynormvalue rows appears once per
    ''' row, and a test with none appears once with nulls. The nvl() calls then turn those null
    ''' limits into 0.
    ''' </summary>
    Public Function GetNormalValue(ByVal BMC_SlNo As String, Optional ByVal ResultType As String = "") As DataTable
        Dim objAppSettings As New AppSettings
        Dim cmd As New System.Data.OleDb.OleDbCommand
        Dim Cn As New OleDbConnection
        Dim command As New System.Data.OracleClient.OracleCommand
        Dim SelectQry As String = ""
        Dim SortQry As String = ""
        Dim ResultsDataTable As New DataTable
        Dim newConection As New System.Data.OracleClient.OracleConnection
        Try


            newConection.ConnectionString = objAppSettings.GetConnectionStringForFunc
            newConection.Open()
            command.Connection = newConection

            sClinicalUser = objAppSettings.GetClinicalUser()


            SelectQry = "  SELECT  "
            SelectQry += "         testresult.bmc_slno, "
            SelectQry += "         testresult.bmc_cnt, "
            SelectQry += "         testresult.pd_code, "
            SelectQry += "         testresult.tsc_pdcodesub, "
            SelectQry += "         testresult.TESTREMARKS, "
            SelectQry += "         testresult.tsc_units, "
            SelectQry += "         testresult.tsc_result, "
            SelectQry += "         testresult.tsn_result, "
            SelectQry += "         testresult.tsc_normal, "
            SelectQry += "         nvl(testresult.tsn_from_norm,0) tsn_from_norm, "
            SelectQry += "         nvl(testresult.tsn_to_norm,0) tsn_to_norm , "
            SelectQry += "         NVL (testresult.TDC_RESULTFLAG, 'N') TDC_RESULTFLAG, "
            SelectQry += "         DECODE (NVL (testresult.PDC_TESTREPTYPE, '-'), '-', prodescription.pdc_reptype, testresult.PDC_TESTREPTYPE)   pdc_reptype, "
            SelectQry += "         prodescription.pdc_desc, "
            SelectQry += "         progroup.pgc_Desc, "
            SelectQry += "         progroup.pg_code, "
            SelectQry += "         testresult.bmd_coll, "
            SelectQry += "         NVL (testresult.tsc_resultinfile, 'N') tsc_resultinfile, "
            SelectQry += "         testresult.tsc_resultfilePATH, "
            SelectQry += "         testresult.tsc_resultfilename,  billdetl.bmd_date , testresult.pt_no, "
            SelectQry += "         immunologynormvalue.nvl_desc IMM_NORMVAL_DESC,nvl(IMMUNOLOGYNORMVALUE.nrn_val_from,0) IMM_NORMVAL_FROM,nvl(immunologynormvalue.nrn_val_to,0) IMM_NORMVAL_TO,"
            SelectQry += " immunologynormvalue.NRC_VAL as NrcVal "
            SelectQry += "    FROM testresult, "
            SelectQry += "         prodescription, "
            SelectQry += "         progroup, "
            SelectQry += "         billdetl,          "
            SelectQry += "        immunologynormvalue "
            SelectQry += "   WHERE   testresult.bmc_slno = billdetl.bmc_slno "
            SelectQry += "         AND testresult.pd_code = billdetl.pd_code "
            SelectQry += "         AND testresult.tsc_pdcodesub = prodescription.pd_code "
            SelectQry += "         AND testresult.pg_Code = progroup.pg_code "
            ' Unlike GetLabResults, rows with TSC_CHECKED 'P' are excluded here.
            SelectQry += "         AND testresult.TSC_CHECKED = 'Y' "
            SelectQry += "         and testresult.tsc_pdcodesub = immunologynormvalue.pd_code(+) "
            SelectQry += "         AND testresult.bmc_slno = :BMC_SlNo          "
            command.Parameters.AddWithValue("BMC_SlNo", If(BMC_SlNo, ""))
            If ResultType.Trim.Length > 0 Then
                ' The bound value is compared as a single string. A non-empty ResultType is
                ' trimmed and upper-cased and can match only one type code; a comma-separated list
                ' would be compared as one literal.
                SelectQry += " and  DECODE (NVL (testresult.PDC_TESTREPTYPE, '-'), '-', prodescription.pdc_reptype, testresult.PDC_TESTREPTYPE) IN (:ResultType)"
                command.Parameters.AddWithValue("ResultType", ResultType.Trim.ToUpper)
            Else
                SelectQry += " and  DECODE (NVL (testresult.PDC_TESTREPTYPE, '-'), '-', prodescription.pdc_reptype, testresult.PDC_TESTREPTYPE) in ('N','I','X') "
            End If

            ' TO_NUMBER sorts nvl_code numerically, so 2 comes before 10. A non-numeric code makes
            ' Oracle raise an error, which lands in the Catch block and returns Nothing.
            SelectQry += "         order by  billdetl.bmd_date, prodescription.pdc_desc,To_NUMBER(immunologynormvalue.nvl_code), immunologynormvalue.nvl_type "
            command.CommandText = SelectQry

            Using Read As OracleClient.OracleDataReader = command.ExecuteReader()
                ResultsDataTable.Load(Read)
            End Using

            newConection.Close()
            Return ResultsDataTable
        Catch expErr As Exception
            ' Same logging as GetLabResults. The caller gets Nothing instead of a table.
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod.Name & " , Exception: " & expErr.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, expErr, "", "")
            Return Nothing
        Finally
            ' Disposing here releases the Oracle command and connection on both the success and
            ' the error path.
            command.Dispose()
            newConection.Dispose()
        End Try
    End Function
#End Region

End Class
