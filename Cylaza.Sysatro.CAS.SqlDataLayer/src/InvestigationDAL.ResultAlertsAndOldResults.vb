' Reads investigation data for a clinical web application from an Oracle database over OleDb and
' returns each result as a DataTable. Each method opens its own connection from AppSettings and
' assigns the class-level sClinicalUser field. It then builds its SQL by appending text, adds a
' parameter for each ? placeholder in textual order, and loads the reader into a DataTable.
' GetResultAlerts totals checked results the doctor has not yet viewed, GetReultsOld lists lab and
' radiology/procedure requests with a status text, and GetTotalAmount splits an amount into billed
' and unbilled parts. The methods do not depend on each other and need no call order. On any
' exception each method logs the error and returns Nothing, so callers must test for Nothing.
Imports System.Data
Imports System.Data.OleDb
Imports System.Web

Imports Cylaza.Sysatro.CAS.Core.InvestigationDO
Imports Cylaza.Sysatro.CAS.SqlDataLayer.DALHelper

Partial Public Class InvestigationDAL

    ''' <summary>
    ''' Returns a one-row table with columns Result, Panic and Abnormal, summed over a UNION ALL of
    ''' lab and radiology/procedure rows. CallFrom picks the filter: "" or "CD" filters by a given
    ''' doctor, "CD" with DoCode "All" uses the doctors linked to the session user, and "NS" uses
    ''' in-patients on a nursing station. Any other combination, including CallFrom "" with DoCode
    ''' "All", reaches the Else branches, which filter on both PtNo and DoCode as passed. When
    ''' DoCode is empty no SQL is built, and the command runs with empty text.
    ''' </summary>
    Public Function GetResultAlerts(ByVal DoCode As String, Optional ByVal CallFrom As String = "", Optional ByVal PtNo As String = "", Optional ByVal nurStation As String = "", Optional ByVal OuCode As String = "") As DataTable
        Dim oAppSettings As New AppSettings
        Dim oOleDbConnection As New OleDbConnection
        Dim oOleDbCommand As New OleDbCommand
        Dim nCount As Long = 0
        Dim sSql As String = ""
        Dim sCLSQL As String = ""
        Dim oDataTable As New DataTable

        Try
            oOleDbConnection.ConnectionString = oAppSettings.GetConnectionString()
            oOleDbConnection.Open()
            ' sClinicalUser is shared instance state and is reassigned on every call. It is not
            ' used in this query.
            sClinicalUser = oAppSettings.GetClinicalUser()
            oOleDbCommand.Connection = oOleDbConnection

            If DoCode.Length > 0 Then
                ' The outer query sums the inner rows, so one row is returned however many lab
                ' groups and scan rows match.
                sCLSQL = " SELECT sum(Result) Result,sum(Panic) Panic,sum(Abnormal) Abnormal from ( "
                ' Grouping by bill serial and product code gives each lab test one row worth 1
                ' toward Result. Its Panic and Abnormal values count how many of its result rows
                ' are flagged.
                sCLSQL = sCLSQL & " SELECT 1 Result, "
                ' A row is flagged panic when the panic flag is 'Y', the result is below
                ' PANIC_FROM, or it is above PANIC_TO. Example: flag 'N', PANIC_FROM 3.5, PANIC_TO
                ' 6 and result 2.8 give 0 + 1 + 0 = 1, which the outer decode maps to 1. A limit
                ' that is null or exactly 0 turns off that side's check.
                sCLSQL = sCLSQL & " sum(decode( "
                sCLSQL = sCLSQL & "decode(TSC_PANIC,'Y',1,0) +  "
                sCLSQL = sCLSQL & "decode(nvl(PANIC_FROM,0),0,0,decode(sign(TSN_RESULT-PANIC_FROM),-1,1,0))  +   "
                sCLSQL = sCLSQL & "decode(nvl(PANIC_TO,0),0,0,decode(sign(PANIC_TO-TSN_RESULT),-1,1,0)), "
                sCLSQL = sCLSQL & "0,0,1)) Panic, "
                sCLSQL = sCLSQL & "sum(decode( "
                ' Uses the same scheme as Panic, with the abnormal flag and the normal-range
                ' limits TSN_FROM_NORM and TSN_TO_NORM.
                sCLSQL = sCLSQL & "decode(TSC_Abnormal,'Y',1,0) + "
                sCLSQL = sCLSQL & "decode(nvl(TSN_FROM_NORM,0),0,0,decode(sign(TSN_RESULT-TSN_FROM_NORM),-1,1,0)) + "
                sCLSQL = sCLSQL & "decode(nvl(TSN_TO_NORM,0),0,0,decode(sign(TSN_TO_NORM-TSN_RESULT),-1,1,0))    "
                sCLSQL = sCLSQL & ",0,0,1)) Abnormal "
                sCLSQL = sCLSQL & "FROM   billmast,Billdetl, testresult, prodescription "
                ' These comma-joined tables are added only for "NS", and the NS branch below adds
                ' their join conditions. The two must stay in step, or the extra tables multiply
                ' the rows.
                If CallFrom = "NS" Then
                    sCLSQL = sCLSQL & ",ipadmiss, Nurstation, Bed "
                End If
                sCLSQL = sCLSQL & "WHERE  billdetl.bmc_slno=testresult.bmc_slno "
                sCLSQL = sCLSQL & "and billmast.bmc_slno = billdetl.bmc_slno "
                sCLSQL = sCLSQL & "and billdetl.pd_code = testresult.pd_code "
                sCLSQL = sCLSQL & "and billdetl.BMC_cnt = testresult.bmc_cnt "
                sCLSQL = sCLSQL & "and billdetl.pd_code=prodescription.pd_code "
                sCLSQL = sCLSQL & "and prodescription.clinicalproccode = 'LAB' "
                sCLSQL = sCLSQL & "And Billmast.Pt_No Is Not Null "
                ' OleDb binds ? placeholders by position and ignores parameter names. Each
                ' AddWithValue here and in the second half must therefore run in the same order as
                ' its placeholder appears in the final text.
                If (CallFrom = "" Or CallFrom = "CD") And Not DoCode = "All" Then
                    sCLSQL = sCLSQL & "and BILLDETL.BMC_DO_CODE IN (?) "
                    oOleDbCommand.Parameters.AddWithValue("DoCode", DoCode)
                ElseIf CallFrom = "CD" And DoCode = "All" Then
                    sCLSQL = sCLSQL & "and BILLDETL.BMC_DO_CODE in (select do_code from userdrlink where UD_MHCODE=? and US_CODE=? AND  nvl(udc_opip,'O')='O')"
                    ' If(CStr(...), "") turns a missing session key into an empty string.
                    ' HttpContext.Current must exist, so this path only works inside a web
                    ' request.
                    oOleDbCommand.Parameters.AddWithValue("HoCode", If(CStr(HttpContext.Current.Session("HoCode")), ""))
                    oOleDbCommand.Parameters.AddWithValue("UserCode", If(CStr(HttpContext.Current.Session("UserCode")), ""))
                ElseIf CallFrom = "NS" Then
                    sCLSQL = sCLSQL & " AND ipadmiss.ip_no = billmast.ip_no "
                    sCLSQL = sCLSQL & " AND ipadmiss.BD_CODE = Bed.BD_CODE "
                    sCLSQL = sCLSQL & " AND Bed.NS_CODE = Nurstation.NS_CODE "
                    If Not nurStation = "" Then
                        ' Wrapping the value in '%' makes this a substring match. For example,
                        ' "W1" also matches a station code "W10".
                        sCLSQL = sCLSQL & " AND Nurstation.NS_CODE like '%' || ? || '%' "
                        oOleDbCommand.Parameters.AddWithValue("NsCode", nurStation)
                    End If
                    ' Restricts to patients currently admitted (IPC_STATUS null) who occupy a bed
                    ' (no release type, occupied by 'P'). The patient must belong to the session
                    ' hospital code and to the unit in OuCode.
                    sCLSQL = sCLSQL & " AND Billmast.pt_no IN (SELECT IPADMISS.PT_NO pt_no FROM IPADMISS,rmall,bed,nurstation WHERE  ipadmiss.ip_no= rmall.ip_no "
                    sCLSQL = sCLSQL & "AND rmall.bd_code= bed.bd_code AND bed.ns_code = nurstation.ns_Code AND "
                    sCLSQL = sCLSQL & "ipadmiss.IPC_MHCODE= ?  AND nurstation.ou_code = ? AND IPADMISS.IPC_STATUS IS NULL "
                    oOleDbCommand.Parameters.AddWithValue("HoCode", If(CStr(HttpContext.Current.Session("HoCode")), ""))
                    oOleDbCommand.Parameters.AddWithValue("OuCode", If(OuCode, ""))
                    sCLSQL = sCLSQL & "AND rmall.rmc_relesetype IS NULL AND rmall.rmc_occupby = 'P' )"
                Else
                    sCLSQL = sCLSQL & " AND Billmast.pt_no IN (?) "
                    oOleDbCommand.Parameters.AddWithValue("PtNo", PtNo)
                    sCLSQL = sCLSQL & "and BILLDETL.BMC_DO_CODE IN (?) "
                    oOleDbCommand.Parameters.AddWithValue("DoCode", DoCode)
                End If
                ' This runs after whichever branch above was taken. In the Else branch it adds a
                ' second pt_no predicate and parameter when PtNo is not blank.
                If Not PtNo.Trim = "" Then
                    sCLSQL = sCLSQL & " AND Billmast.pt_no IN (?) "
                    oOleDbCommand.Parameters.AddWithValue("PtNo", PtNo)
                End If
                ' Only results that are checked and not yet marked as doctor-viewed are counted.
                sCLSQL = sCLSQL & "       AND NVL (TDC_DOCTORVIEW, 'N') = 'N' "
                sCLSQL = sCLSQL & " AND Billdetl.BMD_DATE BETWEEN "
                ' The window runs from midnight 90 days before today to 23:59:59 today, which is
                ' 91 calendar days inclusive. Invariant-culture dd/MM/yyyy text matches the
                ' TO_DATE mask whatever the server culture.
                sCLSQL = sCLSQL & " TO_DATE ('" & System.DateTime.Today.AddDays(-90).ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00', 'dd/MM/yyyy hh24:mi:ss')  AND "
                sCLSQL = sCLSQL & " TO_DATE ('" & System.DateTime.Today.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59', 'dd/MM/yyyy hh24:mi:ss') "
                sCLSQL = sCLSQL & "       AND NVL (TSC_CHECKED, 'N') = 'Y' "
                sCLSQL = sCLSQL & "     group by Billdetl.bmc_slno,testresult.PD_CODE "
                sCLSQL = sCLSQL & "union all "
                ' Each matching radiology or procedure bill line adds one to Result and nothing to
                ' Panic or Abnormal.
                sCLSQL = sCLSQL & "SELECT count(*), 0 Panic, 0 Abnormal"
                sCLSQL = sCLSQL & "  FROM Billmast, Billdetl,scanresult,prodescription "
                If CallFrom = "NS" Then
                    sCLSQL = sCLSQL & ",ipadmiss,Nurstation,Bed "
                End If
                sCLSQL = sCLSQL & " WHERE       Billdetl.pd_code = prodescription.pd_code  "
                sCLSQL = sCLSQL & "            and BILLMAST.BMC_SLNO = billdetl.bmc_slno  "
                ' These are Oracle (+) outer joins to scanresult. Because SCAN_CHECKED must equal
                ' 'Y' at the end, only bill lines that have a checked scan result row are counted.
                sCLSQL = sCLSQL & "       AND Billdetl.pd_code = scanresult.pd_code(+) "
                sCLSQL = sCLSQL & "       AND Billdetl.bmc_slno = scanresult.bmc_slno(+) "
                sCLSQL = sCLSQL & "       AND billdetl.BMC_cnt = scanresult.BMC_cnt(+) "
                ' Joins only scan rows that have no sub-product code, so each bill line matches
                ' its main scan result at most.
                sCLSQL = sCLSQL & "       AND SCANRESULT.TSC_PDCODESUB(+)  IS NULL "
                sCLSQL = sCLSQL & "       AND prodescription.CLINICALPROCCODE IN ('RADIOLOGY', 'PROCEDURE')   "
                sCLSQL = sCLSQL & "And Billmast.Pt_No Is Not Null "
                ' Repeats the first half's filter branches so the parameters appended here follow
                ' the first half's parameters in placeholder order.
                If (CallFrom = "" Or CallFrom = "CD") And Not DoCode = "All" Then
                    sCLSQL = sCLSQL & "and BILLDETL.BMC_DO_CODE IN (?) "
                    oOleDbCommand.Parameters.AddWithValue("DoCode", DoCode)
                ElseIf CallFrom = "CD" And DoCode = "All" Then
                    sCLSQL = sCLSQL & "and BILLDETL.BMC_DO_CODE in (select do_code from userdrlink where UD_MHCODE=? and US_CODE=? AND  nvl(udc_opip,'O')='O')"
                    oOleDbCommand.Parameters.AddWithValue("HoCode", If(CStr(HttpContext.Current.Session("HoCode")), ""))
                    oOleDbCommand.Parameters.AddWithValue("UserCode", If(CStr(HttpContext.Current.Session("UserCode")), ""))
                ElseIf CallFrom = "NS" Then
                    sCLSQL = sCLSQL & " AND ipadmiss.ip_no = billmast.ip_no "
                    sCLSQL = sCLSQL & " AND ipadmiss.BD_CODE = Bed.BD_CODE "
                    sCLSQL = sCLSQL & " AND Bed.NS_CODE = Nurstation.NS_CODE "
                    If Not nurStation = "" Then
                        sCLSQL = sCLSQL & " AND Nurstation.NS_CODE like '%' || ? || '%' "
                        oOleDbCommand.Parameters.AddWithValue("NsCode", nurStation)
                    End If
                    sCLSQL = sCLSQL & " AND Billmast.pt_no IN (SELECT IPADMISS.PT_NO pt_no FROM IPADMISS,rmall,bed,nurstation WHERE  ipadmiss.ip_no= rmall.ip_no "
                    sCLSQL = sCLSQL & "AND rmall.bd_code= bed.bd_code AND bed.ns_code = nurstation.ns_Code AND "
                    sCLSQL = sCLSQL & "ipadmiss.IPC_MHCODE= ?  AND nurstation.ou_code = ? AND IPADMISS.IPC_STATUS IS NULL "
                    oOleDbCommand.Parameters.AddWithValue("HoCode", If(CStr(HttpContext.Current.Session("HoCode")), ""))
                    oOleDbCommand.Parameters.AddWithValue("OuCode", If(OuCode, ""))
                    sCLSQL = sCLSQL & "AND rmall.rmc_relesetype IS NULL AND rmall.rmc_occupby = 'P' )"
                Else
                    sCLSQL = sCLSQL & " and Billdetl.bmc_do_code IN (?) "
                    oOleDbCommand.Parameters.AddWithValue("DoCode", DoCode)
                    sCLSQL = sCLSQL & " AND Billmast.pt_no IN (?) "
                    oOleDbCommand.Parameters.AddWithValue("PtNo", PtNo)
                End If
                If Not PtNo.Trim = "" Then
                    sCLSQL = sCLSQL & " AND Billmast.pt_no IN (?) "
                    oOleDbCommand.Parameters.AddWithValue("PtNo", PtNo)
                End If
                sCLSQL = sCLSQL & "       AND SCANRESULT.TSC_PDCODESUB IS NULL "
                sCLSQL = sCLSQL & " AND Billdetl.BMD_DATE BETWEEN "
                sCLSQL = sCLSQL & " TO_DATE ('" & System.DateTime.Today.AddDays(-90).ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00', 'dd/MM/yyyy hh24:mi:ss')  AND "
                sCLSQL = sCLSQL & " TO_DATE ('" & System.DateTime.Today.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59', 'dd/MM/yyyy hh24:mi:ss') "
                sCLSQL = sCLSQL & "       AND NVL (SCAN_DOCTORVIEW, 'N') = 'N'  "
                ' The closing parenthesis ends the inline view opened by "from (" at the start of
                ' the query.
                sCLSQL = sCLSQL & "       AND NVL (SCAN_CHECKED, 'N') = 'Y') "
            End If

            oOleDbCommand.CommandText = sCLSQL
            ' DataTable.Load reads every row before the reader is disposed. The connection is only
            ' closed after that.
            Using oOleDbDataReader As OleDbDataReader = oOleDbCommand.ExecuteReader()
                oDataTable.Load(oOleDbDataReader)
            End Using

            oOleDbConnection.Close()
            Return oDataTable
        Catch ex As Exception
            ' Logs the method name, the exception message and the request URL, then returns
            ' Nothing instead of rethrowing. Building the message reads
            ' HttpContext.Current.Request.
            oAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            ' Runs on success and on failure alike. Disposing the connection also closes it when
            ' the catch path skipped Close.
            oOleDbCommand.Dispose()
            oOleDbConnection.Dispose()
        End Try
    End Function


    ''' <summary>
    ''' Lists a doctor's requests as lab rows (TYPE 'L') followed by radiology/procedure rows (TYPE
    ''' 'R'), ordered by bill date descending and then description. Both halves of the UNION ALL
    ''' must return the same number of columns, with matching types, in the same order. Constants
    ''' such as -1 SCAN_NO, 100000 tgn_no, '' subPdc_Desc and SYSDATE fill the columns one half
    ''' lacks. Status defaults to 1.
    ''' </summary>
    Public Function GetReultsOld(ByVal DoCode As String, Optional ByVal PatientNo As String = "", Optional ByVal PatientName As String = "", Optional ByVal DateType As String = "", Optional ByVal FromDate As DateTime = Nothing, Optional ByVal ToDate As DateTime = Nothing, Optional ByVal Status As Integer = 1) As DataTable
        Dim oAppSettings As New AppSettings
        Dim oOleDbConnection As New OleDbConnection
        Dim oOleDbCommand As New OleDbCommand
        Dim oDataTable As New DataTable
        Dim sSql As String = ""
        Dim sCLSQL As String = ""

        Try

            oOleDbConnection.ConnectionString = oAppSettings.GetConnectionString()
            oOleDbConnection.Open()
            sClinicalUser = oAppSettings.GetClinicalUser()
            oOleDbCommand.Connection = oOleDbConnection

            sSql = " SELECT patient.ptc_ptname, "
            sSql = sSql & "       patient.pt_no, "
            sSql = sSql & "       BMD_DATE, "
            sSql = sSql & "       prd_date, "
            sSql = sSql & "       tsd_checkdate, "
            sSql = sSql & "       billdetl.bmc_slno, "
            sSql = sSql & "       prodescription.CLINICALPROCCODE, "
            sSql = sSql & "       prodescription.pdc_desc, "
            ' The status text is chosen in order. Checked gives "Completed", and entered but
            ' unchecked gives "Completed but not checked". With neither, a sample serial gives
            ' "Sample Collected But Not Entered". Otherwise a bill serial on the request detail
            ' gives "Bill generated", and none at all gives "Pending".
            sSql = sSql & "       DECODE (testresult.TSC_CHECKED,'Y', 'Completed', DECODE ( "
            sSql = sSql & "             testresult.TSC_entered, "
            sSql = sSql & "             'Y', 'Completed but not checked', "
            sSql = sSql & "             DECODE ( "
            sSql = sSql & "                NVL (testresult.SMC_SLNO, 'N'), "
            sSql = sSql & "                'N', DECODE (NVL (patprocdreqdet.bmc_slno, 'N'), "
            sSql = sSql & "                             'N', 'Pending', "
            sSql = sSql & "                             'Bill generated'), "
            sSql = sSql & "                'Sample Collected But Not Entered'))) "
            sSql = sSql & "          result, "
            sSql = sSql & "       '' Bmc_nursremark, "
            sSql = sSql & "       tsc_pdcodesub, "
            sSql = sSql & "       (SELECT pdc_desc "
            sSql = sSql & "          FROM prodescription "
            sSql = sSql & "         WHERE pd_code = tsc_pdcodesub) "
            sSql = sSql & "          subPdc_Desc, "
            sSql = sSql & "       tsc_RSLTINFORMEDPATIENTRem remark, "
            sSql = sSql & "       TSC_CHECKED, "
            ' A DECODE with no default returns null, so this column is 'Yes' or 'No' only for
            ' checked results and null otherwise.
            sSql = sSql & "       DECODE (testresult.TSC_CHECKED,'Y',Decode(NVL(TSC_RSLTINFORMEDPATIENT,'N'),'Y','Yes','No')) TSC_RSLTINFORMEDPATIENT, "
            sSql = sSql & "       patprocdreqdet.pd_Code, "
            sSql = sSql & "       testresult.BMC_CNT, "
            sSql = sSql & "       DECODE (testresult.TSC_CHECKED,'Y',Decode(NVL(TDC_DOCTORVIEW,'N'),'Y','Yes','No')) TDC_DOCTORVIEW, "
            sSql = sSql & "       tgn_no, "
            sSql = sSql & "       'N' bmc_nursmarked, "
            sSql = sSql & "       'L' TYPE, "
            sSql = sSql & "       SYSDATE bmd_nursmarkeddt, "
            sSql = sSql & "       -1 SCAN_NO "
            ' Requests are joined to billing and results with (+) so unbilled requests can appear
            ' as "Pending". With the default Status 1, however, TSC_CHECKED must be 'Y', so only
            ' rows with a checked test result remain.
            sSql = sSql & "  FROM patprocdreqmst, "
            sSql = sSql & "       patprocdreqdet, "
            sSql = sSql & "       prodescription, "
            sSql = sSql & "       patient, "
            sSql = sSql & "       Billdetl, "
            sSql = sSql & "       testresult "
            sSql = sSql & " WHERE     patprocdreqmst.pr_slno = patprocdreqdet.pr_slno "
            sSql = sSql & "       AND prodescription.pd_code = patprocdreqdet.pd_code "
            sSql = sSql & "       AND patprocdreqmst.pt_no = Patient.pt_no "
            sSql = sSql & "       AND prodescription.CLINICALPROCCODE = 'LAB' "
            sSql = sSql & "       AND patprocdreqdet.bmc_slno = Billdetl.bmc_slno(+) "
            sSql = sSql & "       AND billdetl.BMC_cnt = testresult.BMC_cnt(+) "
            sSql = sSql & "       AND patprocdreqdet.pd_code = Billdetl.pd_Code(+) "
            sSql = sSql & "       AND Billdetl.pd_code = testresult.pd_code(+) "
            sSql = sSql & "       AND Billdetl.bmc_slno = testresult.bmc_slno(+) "
            ' Parameter order in each half is DoCode, then PatientNo, then PatientName when given.
            ' The second half adds them again in the same order for its own placeholders.
            sSql += "       AND patprocdreqmst.do_code = ? "
            oOleDbCommand.Parameters.AddWithValue("DoCode", If(DoCode, ""))
            If Not PatientNo.Length = 0 Then
                ' Substring match on patient number. For example, "123" matches "A1234".
                sSql += " AND patprocdreqmst.pt_no like '%' || ? || '%' "
                oOleDbCommand.Parameters.AddWithValue("PatientNo", PatientNo)
            End If
            If Not PatientName.Length = 0 Then
                sSql += "AND UPPER(patient.ptc_ptname) like '%' || ? || '%'"
                ' The value is upper-cased here and the column by UPPER, so name matching ignores
                ' case.
                oOleDbCommand.Parameters.AddWithValue("PatientName", PatientName.ToUpper)
            End If
            ' A default FromDate (DateTime.MinValue) skips the date filter. When it is set, a default
            ' ToDate (DateTime.MinValue) leaves the range with no upper limit.
            ' DateType "Billed" filters on bill date, any other value on request date.
            If FromDate > DateTime.MinValue Then
                If DateType = "Billed" Then
                    sSql += " AND Billdetl.BMD_DATE BETWEEN "
                Else
                    sSql += " AND prd_date BETWEEN "
                End If
                ' Only the date part is used. FromDate starts at 00:00:00 and ToDate ends at
                ' 23:59:59, so a FromDate carrying a time still includes that whole day.
                sSql = sSql & " TO_DATE ('" & FromDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00', 'dd/MM/yyyy hh24:mi:ss')  AND "
                sSql = sSql & " TO_DATE ('" & If(ToDate = Nothing, Date.MaxValue, ToDate).ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59', 'dd/MM/yyyy hh24:mi:ss') "
            End If
            ' Status 1: checked, not viewed by the doctor; 2: checked, patient not informed; 3:
            ' SMC_SLNO set; 4: viewed and patient informed. Any other value adds no status filter.
            Select Case Status
                Case 1
                    sSql += " AND NVL(testresult.TSC_CHECKED,'N')= 'Y'  AND NVL(TDC_DOCTORVIEW, 'N') = 'N' "
                Case 2
                    sSql += " AND NVL(testresult.TSC_CHECKED,'N')= 'Y'  AND NVL(TSC_RSLTINFORMEDPATIENT, 'N') = 'N' "
                Case 3
                    sSql += " AND testresult.SMC_SLNO IS NOT NULL "
                Case 4
                    sSql += " AND NVL(TDC_DOCTORVIEW, 'N') = 'Y' AND NVL(TSC_RSLTINFORMEDPATIENT, 'N') = 'Y' "
            End Select


            ' UNION ALL keeps duplicate rows. The ORDER BY added at the end sorts the combined
            ' result by the first half's column names.
            sSql = sSql & "UNION ALL "
            sSql = sSql & " SELECT patient.ptc_ptname, "
            sSql = sSql & "       patient.pt_no, "
            sSql = sSql & "       BMD_DATE, "
            sSql = sSql & "       prd_date, "
            sSql = sSql & "       SCAN_CHECKEDDATE tsd_checkdate, "
            sSql = sSql & "       billdetl.bmc_slno, "
            sSql = sSql & "       prodescription.CLINICALPROCCODE, "
            sSql = sSql & "       prodescription.pdc_desc, "
            ' Radiology status comes from the scan result's checked and entered flags and the
            ' request's bill serial. Procedure status comes from BMC_NURSMARKED and the bill
            ' line's serial. Other codes would give null, but the WHERE clause admits only these
            ' two.
            sSql = sSql & "       DECODE ( prodescription.CLINICALPROCCODE, 'RADIOLOGY',"
            sSql = sSql & "                DECODE ( SCANRESULT.SCAN_CHECKED, 'Y', 'Completed', "
            sSql = sSql & "                          DECODE ( SCANRESULT.scan_entered, 'Y', 'completed but not checked', "
            sSql = sSql & "                             DECODE (NVL (patprocdreqdet.bmc_slno, 'N'), 'N', 'Pending', 'Bill Generated'))), "
            sSql = sSql & "          'PROCEDURE', DECODE (  NVL (billdetl.BMC_NURSMARKED, 'N'), 'Y', 'Completed', DECODE (NVL (billdetl.bmc_slno, 'N'), "
            sSql = sSql & "                                  'N', 'Pending', 'Bill Generated')))  Result, "
            sSql = sSql & "       bmc_nursremark, "
            ' The request's product code is aliased tsc_pdcodesub so it lines up with the first
            ' half's tsc_pdcodesub column.
            sSql = sSql & "       patprocdreqdet.pd_Code tsc_pdcodesub, "
            sSql = sSql & "       '' subPdc_Desc, "
            sSql = sSql & "       SCAN_RSLTINFORMEDPATIENTRem remark, "
            sSql = sSql & "       SCAN_CHECKED, "
            sSql = sSql & "       DECODE (SCANRESULT.SCAN_CHECKED,'Y',Decode(NVL(SCAN_RSLTINFORMEDPATIENT,'N'),'Y','Yes','No')) TSC_RSLTINFORMEDPATIENT, "
            sSql = sSql & "       patprocdreqdet.pd_Code, "
            sSql = sSql & "       Billdetl.BMC_CNT, "
            sSql = sSql & "       DECODE (SCANRESULT.SCAN_CHECKED,'Y',Decode(NVL(SCAN_DOCTORVIEW,'N'),'Y','Yes','No')) TDC_DOCTORVIEW, "
            sSql = sSql & "       100000 tgn_no, "
            sSql = sSql & "       NVL (bmc_nursmarked, 'N') bmc_nursmarked, "
            sSql = sSql & "       'R' TYPE, "
            sSql = sSql & "       bmd_nursmarkeddt, "
            sSql = sSql & "       Scanresult.SCAN_NO "
            sSql = sSql & "  FROM patprocdreqmst, "
            sSql = sSql & "       patprocdreqdet, "
            sSql = sSql & "       prodescription, "
            sSql = sSql & "       patient, "
            sSql = sSql & "       Billdetl, "
            sSql = sSql & "       scanresult "
            sSql = sSql & " WHERE     patprocdreqmst.pr_slno = patprocdreqdet.pr_slno "
            sSql = sSql & "       AND prodescription.pd_code = patprocdreqdet.pd_code "
            sSql = sSql & "       AND patprocdreqmst.pt_no = Patient.pt_no "
            sSql = sSql & "       AND prodescription.CLINICALPROCCODE IN ('RADIOLOGY', 'PROCEDURE') "
            sSql = sSql & "       AND patprocdreqdet.bmc_slno = Billdetl.bmc_slno(+) "
            sSql = sSql & "       AND patprocdreqdet.pd_code = Billdetl.pd_Code(+) "
            sSql = sSql & "       AND Billdetl.pd_code = scanresult.pd_code(+) "
            sSql = sSql & "       AND Billdetl.bmc_slno = scanresult.bmc_slno(+) "
            sSql = sSql & "       AND billdetl.BMC_cnt = scanresult.BMC_cnt(+) "
            sSql += "       AND patprocdreqmst.do_code = ? "
            oOleDbCommand.Parameters.AddWithValue("DoCode", If(DoCode, ""))
            ' This test has no (+), so it applies after the outer join. Rows with no scan result
            ' have a null sub-code and pass, as do scan rows without a sub-code.
            sSql = sSql & "       AND SCANRESULT.TSC_PDCODESUB IS NULL "
            If Not PatientNo.Length = 0 Then
                sSql += " AND patprocdreqmst.pt_no like '%' || ? || '%' "
                oOleDbCommand.Parameters.AddWithValue("PatientNo", PatientNo)
            End If
            If Not PatientName.Length = 0 Then
                sSql += "AND UPPER(patient.ptc_ptname) like '%' || ? || '%'"
                oOleDbCommand.Parameters.AddWithValue("PatientName", PatientName.ToUpper)
            End If
            If FromDate > DateTime.MinValue Then
                If DateType = "Billed" Then
                    sSql += " AND Billdetl.BMD_DATE BETWEEN "
                Else
                    sSql += " AND prd_date BETWEEN "
                End If
                sSql = sSql & " TO_DATE ('" & FromDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00', 'dd/MM/yyyy hh24:mi:ss')  AND "
                sSql = sSql & " TO_DATE ('" & If(ToDate = Nothing, Date.MaxValue, ToDate).ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59', 'dd/MM/yyyy hh24:mi:ss') "
            End If

            ' Mirrors the lab status filter on the scan columns, except that 3 keeps rows whose
            ' scan_entered is not 'Y'. That includes requests with no scan result row.
            Select Case Status
                Case 1
                    sSql += " AND NVL (SCANRESULT.SCAN_CHECKED,'N')= 'Y'  AND NVL (SCAN_DOCTORVIEW, 'N') = 'N' "
                Case 2
                    sSql += " AND NVL (SCANRESULT.SCAN_CHECKED,'N')= 'Y'  AND NVL (SCAN_RSLTINFORMEDPATIENT, 'N') = 'N' "
                Case 3
                    sSql += " AND NVL (SCANRESULT.scan_entered, 'N')= 'N' "
                Case 4
                    sSql += " AND NVL (SCAN_DOCTORVIEW, 'N') = 'Y' AND NVL (SCAN_RSLTINFORMEDPATIENT, 'N') = 'Y' "
            End Select

            ' Without an ORDER BY, UNION ALL output has no guaranteed order. This single clause at
            ' the end sorts the whole combined result.
            sSql += "ORDER BY BMD_DATE DESC, pdc_desc   "


            oOleDbCommand.CommandText = sSql
            Using oReader As OleDbDataReader = oOleDbCommand.ExecuteReader()
                oDataTable.Load(oReader)
            End Using

            oOleDbConnection.Close()
            Return oDataTable
        Catch ex As Exception
            ' Uses the same logging and Nothing return as GetResultAlerts.
            oAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oOleDbCommand.Dispose()
            oOleDbConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns one row with UNBILLEDAMT and BILLEDAMT for the given OpnKey. Investigation lines are
    ''' matched to request details by patient, product code and calendar day. An aggregate without
    ''' GROUP BY still returns one row, with null sums, when nothing matches.
    ''' </summary>
    Public Function GetTotalAmount(OpnKey As Long) As DataTable
        Dim oAppSettings As New AppSettings
        Dim oOleDbConnection As New OleDbConnection
        Dim oOleDbCommand As New OleDbCommand
        Dim sSql As String = ""
        Dim oDataTable As New DataTable
        Try
            oOleDbConnection.ConnectionString = oAppSettings.GetConnectionString()
            oOleDbConnection.Open()
            ' sClinicalUser must be assigned before the SQL is built, because it is concatenated
            ' into the table name below.
            sClinicalUser = oAppSettings.GetClinicalUser()
            oOleDbCommand.Connection = oOleDbConnection

            ' DECODE treats a null BMC_SLNO as matching '' (Oracle stores '' as null), so a detail
            ' with no bill serial counts as unbilled. Example: OPN_QTY null and RATE 250 give 1 ×
            ' 250 = 250, added to UNBILLEDAMT when BMC_SLNO is null and to BILLEDAMT otherwise.
            sSql = "   SELECT SUM( DECODE (C.BMC_SLNO, '',(NVL (A.OPN_QTY, 1) * A.RATE),0)) UNBILLEDAMT, "
            sSql = sSql & "         SUM( DECODE (C.BMC_SLNO, '',0,(NVL (A.OPN_QTY, 1) * A.RATE))) BILLEDAMT "
            ' The prefix is inserted exactly as stored, so it must form a valid schema prefix as
            ' is, or be empty.
            sSql = sSql & "    FROM " & sClinicalUser & "OPPATIENTINVGST A, "
            sSql = sSql & "     PATPROCDREQMST B, PATPROCDREQDET C "
            sSql = sSql & "   WHERE      B.PR_SLNO = C.PR_SLNO "
            sSql = sSql & "    AND A.PT_NO=B.PT_NO "
            sSql = sSql & "    AND A.PD_CODE=C.PD_CODE "
            ' A request made at any time of day matches a visit date equal to that day at
            ' midnight. This holds only if VSD_DATE has no time part.
            sSql = sSql & "    AND A.VSD_DATE=TRUNC(B.PRD_DATE) "
            ' OpnKey is a Long, so it is appended as its plain decimal digits rather than bound as
            ' a parameter.
            sSql = sSql & "    AND A.opn_key = " & OpnKey

            oOleDbCommand.CommandText = sSql
            Using oReader As OleDbDataReader = oOleDbCommand.ExecuteReader()
                oDataTable.Load(oReader)
            End Using

            oOleDbConnection.Close()
            Return oDataTable
        Catch ex As Exception
            ' Uses the same logging and Nothing return as the other methods.
            oAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oOleDbCommand.Dispose()
            oOleDbConnection.Dispose()
        End Try
    End Function
End Class
