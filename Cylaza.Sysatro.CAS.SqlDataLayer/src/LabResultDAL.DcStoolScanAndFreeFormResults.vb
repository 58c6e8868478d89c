' Reads finished laboratory and scan results from an Oracle database, with one method for each
' result kind: differential counts, stool examinations, scan reports and free-form reports. Each
' method opens its own connection using the string AppSettings supplies, builds its SQL text piece
' by piece, binds a named parameter as each matching placeholder is appended, and loads the reader
' into a new DataTable. The three test-result methods share the same base columns and joins. They
' differ only in the report type they keep and the detail table they join. On any exception every
' method writes to the AppSettings log and returns Nothing, so callers must test for Nothing; an
' empty table means the query ran and matched no rows.
#Region "Namespaces"

Imports System.Data.OleDb
Imports System.IO
Imports System.Data.SqlClient
Imports System.Data.OracleClient
Imports Cylaza.Sysatro.CAS.CoreDataLayer

#End Region


Partial Public Class LabResultDAL

#Region "Variables"

#End Region

    ''' <summary>
    ''' Returns checked results of effective report type D for one bill serial, each joined to its
    ''' dcresult count columns. An empty BMC_CNT returns every count under the serial, and a
    ''' non-empty one narrows the result to that count.
    ''' </summary>
    Public Function GetDifferentialCountResult(ByVal BMC_SlNo As String, Optional ByVal BMC_CNT As String = "") As DataTable
        Dim objAppSettings As Cylaza.Sysatro.CAS.SqlDataLayer.AppSettings = New Cylaza.Sysatro.CAS.SqlDataLayer.AppSettings()
        Dim myConnection As New OleDbConnection()
        Dim myCommand As New OleDbCommand()
        Dim ResultDataTable As New DataTable()

        Dim sSQL As String = ""
        Dim sPdCodeCheck As String = ""
        Dim myOracleConnection As New OracleConnection()
        Dim myOracleCommand As New OracleCommand()

        Try

            myOracleConnection.ConnectionString = objAppSettings.GetConnectionStringForFunc()
            myOracleConnection.Open()

            myOracleCommand.Connection = myOracleConnection
            ' sClinicalUser is a class-level field refreshed on every call. This query does not
            ' use it, but GetScanResult puts it in front of some table names.
            sClinicalUser = objAppSettings.GetClinicalUser()

            sSQL = " SELECT  "
            sSQL = sSQL & "         testresult.bmc_slno, "
            sSQL = sSQL & "         testresult.bmc_cnt, "
            sSQL = sSQL & "         testresult.pd_code, "
            sSQL = sSQL & "         testresult.tsc_pdcodesub, "
            sSQL = sSQL & "         testresult.TESTREMARKS, "
            sSQL = sSQL & "         testresult.tsc_units, "
            sSQL = sSQL & "         testresult.tsc_result, "
            sSQL = sSQL & "         testresult.tsn_result, "
            sSQL = sSQL & "         testresult.tsc_normal, "
            sSQL = sSQL & "         testresult.tsn_from_norm, "
            sSQL = sSQL & "         testresult.tsn_to_norm, "
            ' A missing result flag comes back as 'N', so this column is never null for callers.
            sSQL = sSQL & "         NVL (testresult.TDC_RESULTFLAG, 'N') TDC_RESULTFLAG, "
            ' The result's own PDC_TESTREPTYPE wins. When it is null, NVL turns it into '-' and
            ' DECODE falls back to the description's pdc_reptype. For example, a null result type
            ' with a description type of 'D' gives 'D', while a result type of 'S' gives 'S'
            ' whatever the description holds.
            sSQL = sSQL & "         DECODE (NVL (testresult.PDC_TESTREPTYPE, '-'), '-', prodescription.pdc_reptype, testresult.PDC_TESTREPTYPE) " & "  pdc_reptype, "
            sSQL = sSQL & "         prodescription.pdc_desc, "
            sSQL = sSQL & "         progroup.pgc_Desc, "
            sSQL = sSQL & "         progroup.pg_code, "
            sSQL = sSQL & "         testresult.bmd_coll, "
            sSQL = sSQL & "         NVL (testresult.tsc_resultinfile, 'N') tsc_resultinfile, "
            sSQL = sSQL & "         testresult.tsc_resultfilePATH, "
            sSQL = sSQL & "         testresult.tsc_resultfilename,  billdetl.bmd_date , testresult.pt_no, "
            sSQL = sSQL & "         dcresult.dcc_neutro, dcresult.dcc_lymph, dcresult.dcc_eosin,  "
            sSQL = sSQL & "         dcresult.dcc_mono, dcresult.dcc_baso, dcresult.dcc_blast, dcresult.dcc_pmyelo,  "
            sSQL = sSQL & "         dcresult.dcc_myelo, dcresult.dcc_mmyelo , dcresult.dcc_others "
            sSQL = sSQL & "    FROM testresult, "
            sSQL = sSQL & "         prodescription, "
            sSQL = sSQL & "         progroup, "
            sSQL = sSQL & "         billdetl, dcresult "
            ' These are all inner joins. A result row is dropped unless it has a billdetl line
            ' with the same serial, count and pd_code, a prodescription row for its sub code and a
            ' progroup row.
            sSQL = sSQL & "   WHERE   testresult.bmc_slno = billdetl.bmc_slno "
            sSQL = sSQL & "         AND testresult.bmc_cnt = billdetl.bmc_cnt "
            sSQL = sSQL & "         AND testresult.pd_code = billdetl.pd_code "
            ' The description is looked up by tsc_pdcodesub, not pd_code, so pdc_desc describes
            ' the sub code.
            sSQL = sSQL & "         AND testresult.tsc_pdcodesub = prodescription.pd_code "
            sSQL = sSQL & "         AND testresult.pg_Code = progroup.pg_code "
            ' Only rows whose TSC_CHECKED is exactly 'Y' are returned; null or any other value
            ' leaves the row out.
            sSQL = sSQL & "         AND testresult.TSC_CHECKED = 'Y' "
            ' This repeats the pdc_reptype expression because Oracle cannot refer to a select-list
            ' alias in WHERE; it keeps only rows whose effective type is 'D'.
            sSQL = sSQL & "         and  DECODE (NVL (testresult.PDC_TESTREPTYPE, '-'), '-', prodescription.pdc_reptype, testresult.PDC_TESTREPTYPE)='D' "
            ' dcresult is matched on serial and pd_code only, without bmc_cnt. If one serial has
            ' several counts for the same code, each result row pairs with every dcresult row for
            ' that serial and code.
            sSQL = sSQL & "         and  testresult.bmc_slno = dcresult.bmc_slno "
            sSQL = sSQL & "         and TESTRESULT.PD_CODE=dcresult.pd_code "

            sSQL = sSQL & "         and  testresult.bmc_slno = :BMC_SlNo "
            ' If() turns a null serial into an empty string, so the parameter always receives a
            ' value.
            myOracleCommand.Parameters.AddWithValue("BMC_SlNo", If(BMC_SlNo, ""))
            ' Callers pass "" to skip the count filter. Passing Nothing makes .Length throw, and
            ' the Catch then turns that into a Nothing result.
            If BMC_CNT.Length > 0 Then
                sSQL = sSQL & "      AND testresult.BMC_CNT=:BMC_CNT "
                myOracleCommand.Parameters.AddWithValue("BMC_CNT", BMC_CNT)
            End If


            myOracleCommand.CommandText = sSQL

            ' Load takes its column names from the reader, so callers read aliases such as
            ' TDC_RESULTFLAG and pdc_reptype. The Using block closes the reader before the
            ' connection is closed.
            Using dr As OracleDataReader = myOracleCommand.ExecuteReader()
                ResultDataTable.Load(dr)
            End Using
            ' The explicit Close runs only on success; the Finally block disposes the command and
            ' connection on both paths.
            myOracleConnection.Close()
            Return ResultDataTable
        Catch ex As Exception
            ' The log line holds the type and method names, the exception message and the raw URL
            ' of the current request taken from HttpContext.Current.
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' The error is not rethrown; Nothing is the only failure signal callers get.
            Return Nothing
        Finally
            myOracleCommand.Dispose()
            myOracleConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Same query shape as GetDifferentialCountResult, but it keeps effective report type S and
    ''' adds the stoolr columns. BMC_CNT has the same empty-means-all rule.
    ''' </summary>
    Public Function GetStoolTestResult(ByVal BMC_SlNo As String, Optional ByVal BMC_CNT As String = "") As DataTable
        Dim objAppSettings As Cylaza.Sysatro.CAS.SqlDataLayer.AppSettings = New Cylaza.Sysatro.CAS.SqlDataLayer.AppSettings()
        Dim myConnection As New OleDbConnection()
        Dim myCommand As New OleDbCommand()
        Dim ResultDataTable As New DataTable()

        Dim sSQL As String = ""
        Dim sPdCodeCheck As String = ""
        Dim myOracleConnection As New OracleConnection()
        Dim myOracleCommand As New OracleCommand()

        Try

            myOracleConnection.ConnectionString = objAppSettings.GetConnectionStringForFunc()
            myOracleConnection.Open()

            myOracleCommand.Connection = myOracleConnection
            sClinicalUser = objAppSettings.GetClinicalUser()

            sSQL = " SELECT  "
            sSQL = sSQL & "         testresult.bmc_slno, "
            sSQL = sSQL & "         testresult.bmc_cnt, "
            sSQL = sSQL & "         testresult.pd_code, "
            sSQL = sSQL & "         testresult.tsc_pdcodesub, "
            sSQL = sSQL & "         testresult.TESTREMARKS, "
            sSQL = sSQL & "         testresult.tsc_units, "
            sSQL = sSQL & "         testresult.tsc_result, "
            sSQL = sSQL & "         testresult.tsn_result, "
            sSQL = sSQL & "         testresult.tsc_normal, "
            sSQL = sSQL & "         testresult.tsn_from_norm, "
            sSQL = sSQL & "         testresult.tsn_to_norm, "
            sSQL = sSQL & "         NVL (testresult.TDC_RESULTFLAG, 'N') TDC_RESULTFLAG, "
            sSQL = sSQL & "         DECODE (NVL (testresult.PDC_TESTREPTYPE, '-'), '-', prodescription.pdc_reptype, testresult.PDC_TESTREPTYPE) " & "  pdc_reptype, "
            sSQL = sSQL & "         prodescription.pdc_desc, "
            sSQL = sSQL & "         progroup.pgc_Desc, "
            sSQL = sSQL & "         progroup.pg_code, "
            sSQL = sSQL & "         testresult.bmd_coll, "
            sSQL = sSQL & "         NVL (testresult.tsc_resultinfile, 'N') tsc_resultinfile, "
            sSQL = sSQL & "         testresult.tsc_resultfilePATH, "
            sSQL = sSQL & "         testresult.tsc_resultfilename,  billdetl.bmd_date , testresult.pt_no, "
            sSQL = sSQL & "         stoolr.SRC_PUS,  stoolr.SRC_RBC,  stoolr.SRC_OVA, stoolr.SRC_CYST,  stoolr.SRC_TRUPO,  stoolr.SRC_OTHERS,  stoolr.SRC_OCCULT  "
            sSQL = sSQL & "    FROM testresult, "
            sSQL = sSQL & "         prodescription, "
            sSQL = sSQL & "         progroup, "
            sSQL = sSQL & "         billdetl, stoolr "
            sSQL = sSQL & "   WHERE   testresult.bmc_slno = billdetl.bmc_slno "
            sSQL = sSQL & "        AND testresult.bmc_cnt = billdetl.bmc_cnt "
            sSQL = sSQL & "         AND testresult.pd_code = billdetl.pd_code "
            sSQL = sSQL & "         AND testresult.tsc_pdcodesub = prodescription.pd_code "
            sSQL = sSQL & "         AND testresult.pg_Code = progroup.pg_code "
            sSQL = sSQL & "         AND testresult.TSC_CHECKED = 'Y' "
            ' This keeps only rows whose effective report type, worked out as in the select list,
            ' is 'S'.
            sSQL = sSQL & "         and  DECODE (NVL (testresult.PDC_TESTREPTYPE, '-'), '-', prodescription.pdc_reptype, testresult.PDC_TESTREPTYPE)='S' "
            ' Like dcresult, stoolr is matched on serial and pd_code without bmc_cnt.
            sSQL = sSQL & "         and  testresult.bmc_slno = stoolr.bmc_slno "
            sSQL = sSQL & "         and TESTRESULT.PD_CODE=stoolr.pd_code "
            sSQL = sSQL & "         and  testresult.bmc_slno = :BMC_SlNo "
            myOracleCommand.Parameters.AddWithValue("BMC_SlNo", If(BMC_SlNo, ""))

            If BMC_CNT.Length > 0 Then
                sSQL = sSQL & "      AND testresult.BMC_CNT=:BMC_CNT "
                myOracleCommand.Parameters.AddWithValue("BMC_CNT", BMC_CNT)
            End If

            myOracleCommand.CommandText = sSQL

            Using dr As OracleDataReader = myOracleCommand.ExecuteReader()
                ResultDataTable.Load(dr)
            End Using
            myOracleConnection.Close()
            Return ResultDataTable
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            myOracleCommand.Dispose()
            myOracleConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns entered scan reports for one patient, with the newest bill date first. Filters
    ''' follow a precedence order: a non-zero OSNSlno overrides everything else. Otherwise the date
    ''' or bill-serial filters apply when DSSlno is zero, and the discharge list applies when it is
    ''' not. pdCode narrows the result in both of those cases.
    ''' </summary>
    Public Function GetScanResult(ByVal PatientNo As String, Optional ByVal FromDate As System.DateTime = Nothing, Optional ByVal ToDate As System.DateTime = Nothing, Optional ByVal BillSerial As String = "", Optional ByVal BmcCount As String = "", Optional ByVal pdCode As String = "", Optional ByVal DoCode As String = "", Optional OraConn As String = "", Optional ByVal DSSlno As Long = 0, Optional ByVal impInvgst As String = "", Optional ByVal OSNSlno As Long = 0) As DataTable
        Dim objAppSettings As Cylaza.Sysatro.CAS.SqlDataLayer.AppSettings = New Cylaza.Sysatro.CAS.SqlDataLayer.AppSettings()
        Dim myConnection As New OleDbConnection()
        Dim myCommand As New OleDbCommand()
        Dim myOracleConnection As New OracleConnection()
        Dim myOracleCommand As New OracleCommand()
        Dim ResultDataTable As New DataTable()

        Dim sSQL As String = ""
        Dim sImpInvgst As String = ""
        Dim PGSCPT_VIEWTYPE As String = ""
        Try

            myOracleConnection.ConnectionString = objAppSettings.GetConnectionStringForFunc()
            myOracleConnection.Open()

            myOracleCommand.Connection = myOracleConnection
            sClinicalUser = objAppSettings.GetClinicalUser()

            sSQL = "    SELECT   "
            sSQL = sSQL & "         billdetl.bmc_slno,  "
            sSQL = sSQL & "         billdetl.bmc_cnt,  "
            sSQL = sSQL & "         billdetl.pd_code,  "

            ' The pdc_desc column depends on the pharmacysettings row for DoCode and the session's
            ' HoCode. A 'Y' there selects the CPT description, and any other value selects the
            ' plain one. If no row matches, the scalar subquery yields null, so the plain
            ' description is used.
            sSQL = sSQL & "         DECODE((SELECT NVL(PSC_SHOWCPTDESC,'N') FROM " & sClinicalUser & "pharmacysettings WHERE do_code=:DoCode"
            myOracleCommand.Parameters.AddWithValue("DoCode", If(DoCode, ""))
            sSQL = sSQL & "         AND PHC_MHCODE  =:HoCode),'Y',"
            ' The HoCode value comes from the web session; Convert.ToString turns a missing
            ' session item into "".
            myOracleCommand.Parameters.AddWithValue("HoCode", Convert.ToString(System.Web.HttpContext.Current.Session.Item("HoCode")))

            ' When the setting is 'Y', a null pdc_cptdesc still falls back to pdc_desc. For
            ' example, a setting of 'Y' with no CPT text gives the plain description.
            sSQL = sSQL & "    decode(prodescription.pdc_cptdesc,null,prodescription.pdc_desc,prodescription.pdc_cptdesc),prodescription.pdc_desc) pdc_desc,"

            sSQL = sSQL & "         progroup.pgc_Desc,  "
            sSQL = sSQL & "         progroup.pg_code,  "
            sSQL = sSQL & "         scanresult.SCAN_DATE, "
            sSQL = sSQL & "         billdetl.bmd_date , scanresult.pt_no,  "
            sSQL = sSQL & "         scanresult.scandata , SCANRESULT.scan_date, SCANRESULT.impression,   "
            sSQL = sSQL & "         scanresult.SCAN_DOCTORVIEWREM  DoctorViewRemarks , scanresult.SCAN_RSLTINFORMEDPATIENTREM PatientInformRemarks, "
            ' ResultFormatInHtml defaults to 'N'. ProvisionalResult can only be 'Y' or 'P' here,
            ' because the WHERE clause below drops every other value.
            sSQL = sSQL & " nvl(scanresult.src_htmldata,'N') as ResultFormatInHtml,Doctor.doc_name,nvl(SCAN_CHECKED,'N') ProvisionalResult,SRC_RADDOCODE "
            sSQL = sSQL & "   FROM  prodescription, progroup,  billdetl, scanresult ,doctor "

            sSQL = sSQL & "   WHERE   SCANRESULT.PD_CODE=PRODESCRIPTION.PD_CODE "
            sSQL = sSQL & "                AND PRODESCRIPTION.PG_CODE=PROGROUP.PG_CODE  "
            sSQL = sSQL & "                AND BILLDETL.BMC_SLNO = SCANRESULT.BMC_SLNO "
            sSQL = sSQL & "                AND BILLDETL.PD_CODE=SCANRESULT.PD_CODE "
            ' This is an Oracle outer join on doctor: a scan whose SRC_RADDOCODE matches no doctor
            ' is still returned, with doc_name null.
            sSQL = sSQL & "                AND doctor.DO_CODE(+)=SCANRESULT.SRC_RADDOCODE "
            ' Only scan rows without a sub code are returned.
            sSQL = sSQL & "                AND SCANRESULT.TSC_PDCODESUB is null  "
            ' A scan must be marked entered, and checked as 'Y' or 'P'; a null in either column is
            ' treated as 'N' and excluded.
            sSQL = sSQL & "                AND nvl(SCANRESULT.SCAN_ENTERED,'N')='Y'  "
            sSQL = sSQL & "                AND nvl(SCAN_CHECKED,'N') in ('Y','P') "
            sSQL = sSQL & "                AND scanresult.pt_no = :PatientNo "
            myOracleCommand.Parameters.AddWithValue("PatientNo", If(PatientNo, ""))
            ' A non-zero OSNSlno keeps only serials listed under that OSN_SLNO in
            ' OPVSTSUMINVGSTRAD. Date, bill serial, count, pdCode and DSSlno are then all ignored.
            ' The Long value is written into the SQL text as digits.
            If OSNSlno <> 0 Then
                sSQL = sSQL & "  AND scanresult.bmc_slno in (select bmc_slno from OPVSTSUMINVGSTRAD where OSN_SLNO=" & OSNSlno & " ) "
            Else
                ' When DSSlno is zero, the rows are selected by date range or bill serial. When it
                ' is non-zero, none of these filters apply and the discharge list below decides.
                If DSSlno = 0 Then

                    If BillSerial.Length = 0 Then
                        ' Invariant-culture dd/MM/yyyy text matches the TO_DATE mask whatever the
                        ' server culture is. The range runs from 00:00:00 on FromDate to 23:59:59
                        ' on ToDate, so equal dates cover that whole day.
                        sSQL = sSQL & "                AND scanresult.SCAN_DATE BETWEEN TO_DATE ('" & FromDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00',  'dd/MM/yyyy hh24:mi:ss')  "
                        sSQL = sSQL & "                AND TO_DATE ('" & ToDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59',   'dd/MM/yyyy hh24:mi:ss')  "

                    Else
                        ' "LR" applies the date range only when FromDate differs from
                        ' DateTime.MinValue, the Optional default. Without a FromDate it adds no
                        ' date or serial filter, so every matching scan for the patient is
                        ' returned.
                        If BillSerial = "LR" Then
                            If FromDate <> Nothing Then
                                sSQL = sSQL & "                AND scanresult.SCAN_DATE BETWEEN TO_DATE ('" & FromDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00',  'dd/MM/yyyy hh24:mi:ss')  "
                                sSQL = sSQL & "                AND TO_DATE ('" & ToDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59',   'dd/MM/yyyy hh24:mi:ss')  "
                            End If
                        Else
                            ' Any other non-empty BillSerial is matched as a bill serial number.
                            sSQL = sSQL & " AND scanresult.bmc_slno=:BillSerial "
                            myOracleCommand.Parameters.AddWithValue("BillSerial", BillSerial)
                        End If
                        ' BmcCount narrows the result only when BillSerial is non-empty, and that
                        ' includes the "LR" case.
                        If BmcCount <> "" Then
                            sSQL = sSQL & " AND scanresult.BMC_CNT=:BmcCount "
                            myOracleCommand.Parameters.AddWithValue("BmcCount", BmcCount)
                        End If
                    End If
                End If

                ' pdCode is trimmed before both the test and the binding, so a value of spaces
                ' only adds no filter. It must not be Nothing, since Trim is called on it
                ' directly.
                If Not String.IsNullOrEmpty(pdCode.Trim()) Then
                    sSQL = sSQL & "  and SCANRESULT.pd_code=:PdCode "
                    myOracleCommand.Parameters.AddWithValue("PdCode", pdCode.Trim())
                End If

                If DSSlno <> 0 Then
                    ' Only an impInvgst of exactly "Y" selects flagged rows. Any other value,
                    ' including "", selects rows whose flag is 'N' or null.
                    If (impInvgst = "Y") Then
                        sImpInvgst = "nvl(DIC_IMPInvgst,'N')='Y'"
                    Else
                        sImpInvgst = "nvl(DIC_IMPInvgst,'N')='N'"
                    End If
                    ' These are two separate IN lists. pd_code and bmc_slno must each appear under
                    ' DS_SLNO with the chosen flag, but they are checked independently, not as a
                    ' pair from the same row.
                    sSQL = sSQL & "  AND scanresult.pd_code in (select pd_code from " & sClinicalUser & "DISCHARGEINVGST_RAD where DS_SLNO=" & DSSlno & " and " & sImpInvgst & ") "
                    sSQL = sSQL & "  AND scanresult.bmc_slno in (select bmc_slno from " & sClinicalUser & "DISCHARGEINVGST_RAD where DS_SLNO=" & DSSlno & " and " & sImpInvgst & ") "
                End If
            End If
            ' Results are sorted by the bill date, newest first; rows with the same date come back
            ' in no set order.
            sSQL = sSQL & "   Order By billdetl.bmd_date Desc "

            myOracleCommand.CommandText = sSQL
            Using dr As OracleDataReader = myOracleCommand.ExecuteReader()
                ResultDataTable.Load(dr)
            End Using

            myOracleConnection.Close()
            Return ResultDataTable
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            myOracleCommand.Dispose()
            myOracleConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns checked results of effective report type F for one bill serial, each paired with its
    ''' report text exposed as FreeFormResult. BMC_CNT follows the same empty-means-all rule as the
    ''' other test-result methods.
    ''' </summary>
    Public Function GetFreeFormResult(ByVal BMC_SlNo As String, Optional ByVal BMC_CNT As String = "") As DataTable
        Dim objAppSettings As Cylaza.Sysatro.CAS.SqlDataLayer.AppSettings = New Cylaza.Sysatro.CAS.SqlDataLayer.AppSettings()
        Dim myConnection As New OleDbConnection()
        Dim myCommand As New OleDbCommand()
        Dim ResultDataTable As New DataTable()

        Dim sSQL As String = ""
        Dim sPdCodeCheck As String = ""
        Dim myOracleConnection As New OracleConnection()
        Dim myOracleCommand As New OracleCommand()

        Try

            myOracleConnection.ConnectionString = objAppSettings.GetConnectionStringForFunc()
            myOracleConnection.Open()

            myOracleCommand.Connection = myOracleConnection
            sClinicalUser = objAppSettings.GetClinicalUser()


            sSQL = "   SELECT  "
            sSQL = sSQL & "         testresult.bmc_slno, "
            sSQL = sSQL & "         testresult.bmc_cnt, "
            sSQL = sSQL & "         testresult.pd_code, "
            sSQL = sSQL & "         testresult.tsc_pdcodesub, "
            sSQL = sSQL & "         testresult.TESTREMARKS, "
            sSQL = sSQL & "         testresult.tsc_units, "
            sSQL = sSQL & "         testresult.tsc_result, "
            sSQL = sSQL & "         testresult.tsn_result, "
            sSQL = sSQL & "         testresult.tsc_normal, "
            sSQL = sSQL & "         testresult.tsn_from_norm, "
            sSQL = sSQL & "         testresult.tsn_to_norm, "
            sSQL = sSQL & "         NVL (testresult.TDC_RESULTFLAG, 'N') TDC_RESULTFLAG, "
            sSQL = sSQL & "         DECODE (NVL (testresult.PDC_TESTREPTYPE, '-'), '-', prodescription.pdc_reptype, testresult.PDC_TESTREPTYPE) " & "  pdc_reptype, "
            sSQL = sSQL & "         prodescription.pdc_desc, "
            sSQL = sSQL & "         progroup.pgc_Desc, "
            sSQL = sSQL & "         progroup.pg_code, "
            sSQL = sSQL & "         testresult.bmd_coll, "
            sSQL = sSQL & "         NVL (testresult.tsc_resultinfile, 'N') tsc_resultinfile, "
            sSQL = sSQL & "         testresult.tsc_resultfilePATH, "
            sSQL = sSQL & "         testresult.tsc_resultfilename,  billdetl.bmd_date , testresult.pt_no, "
            ' rpc_details1 is aliased FreeFormResult, and callers read the report body from that
            ' column name.
            sSQL = sSQL & "         reportdef.rpc_details1 FreeFormResult  "
            sSQL = sSQL & "    FROM testresult, "
            sSQL = sSQL & "         prodescription, "
            sSQL = sSQL & "         progroup, "
            sSQL = sSQL & "         billdetl,reportdef "
            sSQL = sSQL & "   WHERE   testresult.bmc_slno = billdetl.bmc_slno "
            sSQL = sSQL & "         AND testresult.bmc_cnt = billdetl.bmc_cnt "
            sSQL = sSQL & "         AND testresult.pd_code = billdetl.pd_code "
            sSQL = sSQL & "         AND testresult.tsc_pdcodesub = prodescription.pd_code "
            sSQL = sSQL & "         AND testresult.pg_Code = progroup.pg_code "
            sSQL = sSQL & "         AND testresult.TSC_CHECKED = 'Y' "
            ' This keeps only rows whose effective report type, worked out as in the select list,
            ' is 'F'.
            sSQL = sSQL & "         and  DECODE (NVL (testresult.PDC_TESTREPTYPE, '-'), '-', prodescription.pdc_reptype, testresult.PDC_TESTREPTYPE)='F' "
            ' Unlike dcresult and stoolr, reportdef is matched on serial, count and sub code. Each
            ' result row therefore gets the report text for its own count and sub code.
            sSQL = sSQL & "         and  testresult.bmc_slno = reportdef.bmc_slno "
            sSQL = sSQL & "        AND testresult.BMC_CNT    = reportdef.BMC_CNT "
            sSQL = sSQL & "         and TESTRESULT.tsc_pdcodesub=reportdef.pd_code "
            sSQL = sSQL & "         and testresult.bmc_slno = :BMC_SlNo "
            myOracleCommand.Parameters.AddWithValue("BMC_SlNo", If(BMC_SlNo, ""))
            If BMC_CNT.Length > 0 Then
                sSQL = sSQL & "      AND testresult.BMC_CNT=:BMC_CNT "
                myOracleCommand.Parameters.AddWithValue("BMC_CNT", BMC_CNT)
            End If

            myOracleCommand.CommandText = sSQL


            Using dr As OracleDataReader = myOracleCommand.ExecuteReader()
                ResultDataTable.Load(dr)
            End Using
            myOracleConnection.Close()
            Return ResultDataTable
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            myOracleCommand.Dispose()
            myOracleConnection.Dispose()
        End Try
    End Function

End Class
