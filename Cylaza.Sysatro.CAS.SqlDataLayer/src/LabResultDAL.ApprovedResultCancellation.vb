' Finds approved lab test results and cancels their approval. GetApprovedResult returns test
' result rows, joined to their bill and sub-procedure, for bills in a date range at one lab outlet
' whose results are both entered and checked and have no addendum; further filters apply only when
' their arguments are non-blank. SaveApprovedResultCancelation takes the rows picked for
' cancellation and runs every statement for every row on one connection and one OleDb transaction,
' so either all rows are cancelled or none are. For each row it writes an APPLOG audit entry, may
' reset the entry flags, reads the current result, clears the approval flags, may add a
' LABRETESTSTATUS entry, and writes a TESTRESULT_LOG entry. Both methods log failures through
' AppSettings.SaveTextToFile with the current request URL, so they expect to run inside an HTTP
' request.
Imports System.Data.OleDb
Imports System.Data.OracleClient
Imports System.Web
Imports Cylaza.Sysatro.CAS.Core
Imports System.IO
Imports System.Globalization

Partial Public Class LabResultDAL

#Region "Result Approval"

    ''' <summary>
    ''' Returns the matching rows, or Nothing when any exception occurs, so callers must check for
    ''' Nothing. Blank Pt_No, CliCode, BillNo, serviceno and Billtype each drop their filter. The
    ''' date range and LbOuCode are always applied.
    ''' </summary>
    Public Function GetApprovedResult(ByVal Fadte As Date, ByVal ToDate As Date, ByVal BillNo As String, ByVal Pt_No As String, ByVal CliCode As String, ByVal Billtype As String, ByVal LbOuCode As String, Optional serviceno As String = "") As DataTable
        Dim objAppSettings As New AppSettings
        Dim objDb As New OleDbConnection
        Dim objCmd As New OleDbCommand
        Dim dtBillMast As New DataTable
        Dim sSQLstring As String = ""
        Dim ShowCurrBal As String = ""
        Try
            ' The connection string comes from AppSettings, and every command in this method runs
            ' on this one connection.
            objDb.ConnectionString = objAppSettings.GetConnectionString()
            objDb.Open()
            objCmd.Connection = objDb
            ' The query is wrapped in an outer SELECT so the Addcount alias from the inner select
            ' list can be filtered at the end. An alias cannot be used in the WHERE clause of its
            ' own SELECT.
            sSQLstring = "Select * From ("
            sSQLstring = sSQLstring & "  SELECT testresult.BMC_SLNO, "
            sSQLstring = sSQLstring & "         testresult.BMC_CNT, "
            sSQLstring = sSQLstring & "         billmast.bm_no, "
            sSQLstring = sSQLstring & "         billmast.pt_no, "
            ' Prefixes the patient's salutation alias and a dot to the bill name. For example,
            ' alias "Mr" and name "SMITH" give "Mr.SMITH". If no PATIENT row matches, the subquery
            ' yields NULL and Oracle's || treats it as empty, leaving only the bill name.
            sSQLstring = sSQLstring & "         (SELECT NVL(SALUTATION.SAC_ALIAS,'')||'.'  FROM SALUTATION,PATIENT  WHERE PATIENT.SA_CODE=SALUTATION.SA_CODE  AND PATIENT.PT_NO    =billmast.pt_no)||billmast.ptc_name ptc_name, "
            sSQLstring = sSQLstring & "         billmast.PTC_SEX, "
            sSQLstring = sSQLstring & "         billmast.bmd_date, "
            sSQLstring = sSQLstring & "         billmast.PTN_DAYAGE, "
            sSQLstring = sSQLstring & "         billmast.PTN_MONTHAGE, "
            sSQLstring = sSQLstring & "         billmast.PTN_YEARAGE, "
            sSQLstring = sSQLstring & "         prodescription.pdc_desc, "
            sSQLstring = sSQLstring & "         testresult.PD_CODE, "
            ' mainProcedure is the description of the parent procedure code. Subprocedure is
            ' looked up through TSC_MAIN_PDCODESUB, not through TSC_PDCODESUB, which the join
            ' uses.
            sSQLstring = sSQLstring & "         (SELECT pdc_desc "
            sSQLstring = sSQLstring & "            FROM prodescription "
            sSQLstring = sSQLstring & "           WHERE pd_code = testresult.PD_CODE) "
            sSQLstring = sSQLstring & "            mainProcedure, "
            sSQLstring = sSQLstring & "         testresult.TSC_PDCODESUB, "
            sSQLstring = sSQLstring & "         (SELECT pdc_desc "
            sSQLstring = sSQLstring & "            FROM prodescription "
            sSQLstring = sSQLstring & "           WHERE pd_code = testresult.TSC_MAIN_PDCODESUB) "
            sSQLstring = sSQLstring & "            Subprocedure, "
            sSQLstring = sSQLstring & "         testresult.TSC_UNITS, "
            sSQLstring = sSQLstring & "         testresult.TSC_RESULT, "
            sSQLstring = sSQLstring & "         testresult.TSN_RESULT, "
            sSQLstring = sSQLstring & "         testresult.TSC_NORMAL, "
            ' Missing normal-range limits come back as 0 instead of NULL, so callers always read a
            ' number.
            sSQLstring = sSQLstring & "         nvl(testresult.TSN_FROM_NORM,0) TSN_FROM_NORM, "
            sSQLstring = sSQLstring & "         nvl(testresult.TSN_TO_NORM,0) TSN_TO_NORM, "
            sSQLstring = sSQLstring & "         testresult.TSC_ENTERED, "
            sSQLstring = sSQLstring & "         testresult.TSC_CHECKED, "
            sSQLstring = sSQLstring & "         testresult.TSC_printed, "
            ' The norm type falls back from the result row to the procedure's default and then to
            ' 'C', so this column is never NULL.
            sSQLstring = sSQLstring & "         nvl(testresult.TSC_NORMTYPE,nvl(prodescription.PDC_NORMTYPE,'C')) TSC_NORMTYPE, "
            sSQLstring = sSQLstring & "         testresult.TSC_PREPUSCODE, "
            sSQLstring = sSQLstring & "         testresult.tsd_entdate, "
            sSQLstring = sSQLstring & "         prodescription.PDC_REPTYPE, "
            sSQLstring = sSQLstring & "         prodescription.PDC_NORMTYPE, "
            sSQLstring = sSQLstring & "         TSC_REPEAT, "
            sSQLstring = sSQLstring & "         TSC_CHEKUSCODE, "
            sSQLstring = sSQLstring & "         TSD_CHECKDATE, "
            ' The check date is returned a second time under another alias, so one copy can be
            ' kept as the logged value while the other is edited.
            sSQLstring = sSQLstring & "         TSD_CHECKDATE TSD_CHECKDATE_LOG, "
            sSQLstring = sSQLstring & "         BMD_COLL, "
            sSQLstring = sSQLstring & "         testresult.TSC_DELIVERED, "
            sSQLstring = sSQLstring & "         testresult.TSC_SMPACCEPTED, "
            sSQLstring = sSQLstring & "         testresult.TSD_SMPACCEPTEDDT, "
            sSQLstring = sSQLstring & "         testresult.TSC_WLCSLNO, "
            sSQLstring = sSQLstring & "         TSC_FCHECKUSCODE, "
            sSQLstring = sSQLstring & "         TSD_FCHECKDATE, "
            sSQLstring = sSQLstring & "         testresult.tsc_resultsymbol, "
            sSQLstring = sSQLstring & "         NVL (testresult.tsc_resulthide, 'N') tsc_resulthide, "
            sSQLstring = sSQLstring & "         NVL (testresult.ttc_pttype, 'NO') ttc_pttype,PANIC_FROM,PANIC_TO, "
            ' Counts addendum entries that share the result's four-part key: bill serial, count,
            ' procedure and sub-procedure. The outer filter keeps only rows where this count is 0.
            sSQLstring = sSQLstring & " (Select Nvl(Count(*),0) From Addendumentry Where Bmc_Slno = Testresult.Bmc_Slno "
            sSQLstring = sSQLstring & " And Bmc_Cnt = Testresult.Bmc_Cnt And Pd_Code = Testresult.Pd_Code "
            sSQLstring = sSQLstring & " And Tsc_Pdcodesub = Testresult.Tsc_Pdcodesub) Addcount"
            sSQLstring = sSQLstring & "    FROM testresult, billmast, prodescription "
            sSQLstring = sSQLstring & "   WHERE     testresult.bmc_slno = billmast.bmc_slno "
            ' PRODESCRIPTION is joined on the sub-procedure code, so pdc_desc, PDC_REPTYPE and
            ' PDC_NORMTYPE describe the sub-test.
            sSQLstring = sSQLstring & "         AND prodescription.pd_code = testresult.TSC_PDCODESUB "
            ' OleDb binds "?" by position, not by name. Each optional filter therefore appends its
            ' SQL text and its parameters together, which keeps the parameter order equal to the
            ' placeholder order in the final text.
            If Pt_No.Trim.Length > 0 Then
                sSQLstring = sSQLstring & "         AND billmast.pt_no = ? "
                objCmd.Parameters.Add("?", OleDbType.VarChar).Value = Pt_No.Trim
            End If
            ' Both limits are formatted as invariant dd/MM/yyyy, so any time part is dropped, and
            ' trunc compares whole days. The range is inclusive, so passing the same day for Fadte
            ' and ToDate returns every bill of that day.
            sSQLstring = sSQLstring & "         AND trunc(billmast.bmd_date) >= to_date('" + Fadte.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) + "','dd/MM/yyyy') "
            sSQLstring = sSQLstring & "         AND trunc(billmast.bmd_date) <=  to_date('" + ToDate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) + "','dd/MM/yyyy') "
            ' Only results that are both entered and checked are returned, which are the approved
            ' results this screen can cancel.
            sSQLstring = sSQLstring & "         AND testresult.TSC_ENTERED = 'Y' "
            sSQLstring = sSQLstring & "         AND testresult.TSC_checked = 'Y' "
            If CliCode.Trim.Length > 0 Then
                ' This block is reached only with a non-blank CliCode, so the DECODE compares
                ' billmast.mh_code with CliCode. If CliCode is exactly "-", both sides decode to
                ' '-' and every hospital passes. The three placeholders need three parameters,
                ' added below in the same order.
                sSQLstring = sSQLstring & "         AND DECODE (NVL (?, '-'), '-', '-', billmast.mh_code) = "
                sSQLstring = sSQLstring & "                DECODE (NVL (?, '-'), '-', '-', ?) "
                objCmd.Parameters.Add("?", OleDbType.VarChar).Value = CliCode.Trim
                objCmd.Parameters.Add("?", OleDbType.VarChar).Value = CliCode.Trim
                objCmd.Parameters.Add("?", OleDbType.VarChar).Value = CliCode.Trim
            End If
            ' The lab outlet filter is not optional, so a blank LbOuCode is still bound and
            ' compared.
            sSQLstring = sSQLstring & "         AND testresult.LABOUTLET = ? "
            objCmd.Parameters.Add("?", OleDbType.VarChar).Value = LbOuCode.Trim()
            If BillNo.Trim.Length > 0 Then
                sSQLstring = sSQLstring & " and billmast.bm_no=?  "
                objCmd.Parameters.Add("?", OleDbType.VarChar).Value = BillNo.Trim()
            End If
            If serviceno.Trim().Length > 0 Then
                ' Matches a substring of the patient's service number without regard to case,
                ' because both sides are upper-cased. For example, "ab1" becomes "%AB1%" and
                ' matches "XAB12".
                sSQLstring = sSQLstring & " and (SELECT UPPER(PATIENT.PTC_SERVNO) FROM PATIENT WHERE PATIENT.PT_NO    =billmast.pt_no ) like ?  "
                objCmd.Parameters.Add("?", OleDbType.VarChar).Value = "%" + serviceno.Trim().ToUpper() + "%"
            End If
            If Billtype.Trim.Length > 0 Then
                sSQLstring = sSQLstring & " and billmast.BMC_CACR=?  "
                objCmd.Parameters.Add("?", OleDbType.VarChar).Value = Billtype.Trim()
            End If
            ' Rows are ordered newest bill date first, then by bill number, procedure code and
            ' description.
            sSQLstring = sSQLstring & "ORDER BY billmast.bmd_date DESC, "
            sSQLstring = sSQLstring & "         billmast.bm_no, "
            sSQLstring = sSQLstring & "         testresult.PD_CODE, "
            sSQLstring = sSQLstring & "         prodescription.pdc_desc  "
            sSQLstring = sSQLstring & ") Where Addcount = 0 "

            objCmd.CommandText = sSQLstring
            ' The reader is loaded fully into the DataTable and disposed before the connection is
            ' closed.
            Using objDR As OleDbDataReader = objCmd.ExecuteReader()
                dtBillMast.Load(objDR)
            End Using
            objDb.Close()
            Return (dtBillMast)

        Catch ex As Exception
            ' The message includes the declaring type, the method name and the request's RawUrl.
            ' HttpContext.Current must be available for this logging call to succeed.
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            ' The command and connection are disposed on every path, including the early Return in
            ' Catch.
            objCmd.Dispose()
            objDb.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Cancels approval for every DTO in the list inside one transaction. It returns True after the
    ''' commit and False after a rollback. Opening the connection, starting the transaction and
    ''' reading the lab parameters all happen before the Try, so exceptions raised there reach the
    ''' caller instead of returning False.
    ''' </summary>
    Public Function SaveApprovedResultCancelation(ByVal AppDTOList As List(Of ApprovedResultCancelationDTO)) As Boolean
        Dim objAppSettings As New AppSettings
        Dim objDb As New OleDbConnection
        Dim objCmd As New OleDbCommand
        Dim objOledbTrans As OleDbTransaction
        Dim sSQLstring As String = ""
        Dim iInsert As Integer = 0
        objDb.ConnectionString = objAppSettings.GetConnectionString()
        objDb.Open()
        objCmd.Connection = objDb
        ' The transaction is attached to the shared command, so every statement issued through
        ' objCmd below belongs to it.
        objOledbTrans = objDb.BeginTransaction
        objCmd.Transaction = objOledbTrans
        Dim strIP As String = System.Net.Dns.GetHostEntry(System.Net.Dns.GetHostName()).AddressList(0).ToString
        Dim OSUserName As String = System.Environment.UserName
        Dim objLabParameterSettingDTO As New LABParameterSettingDTO
        ' The lab parameters are read once per call from the session's HoCode and LbCode. They
        ' decide, for all rows in this call, whether the entry flags are reset.
        objLabParameterSettingDTO = GetLabParameter(HttpContext.Current.Session("HoCode"), HttpContext.Current.Session("LbCode"))
        Try
            ' Each DTO goes through the same fixed sequence: APPLOG insert, optional entry reset,
            ' read of the current row, approval reset, optional LABRETESTSTATUS insert, and
            ' TESTRESULT_LOG insert. A failure at any step aborts the whole list.
            For Each objApprovedResultCancelationDTO As ApprovedResultCancelationDTO In AppDTOList
                With objApprovedResultCancelationDTO
                    '-- Insert into Applog--
                    sSQLstring = "  INSERT INTO APPLOG (APC_MODULE, "
                    sSQLstring = sSQLstring & "                    APD_DATE, "
                    sSQLstring = sSQLstring & "                    APC_DOCNO, "
                    sSQLstring = sSQLstring & "                    APD_DOCDATE, "
                    sSQLstring = sSQLstring & "                    APC_TYPE, "
                    sSQLstring = sSQLstring & "                    APC_BEFORE, "
                    sSQLstring = sSQLstring & "                    APC_ACTION, "
                    sSQLstring = sSQLstring & "                    APC_AFTER, "
                    sSQLstring = sSQLstring & "                    PT_NO, "
                    sSQLstring = sSQLstring & "                    US_CODE, "
                    sSQLstring = sSQLstring & "                    APC_REASON, "
                    sSQLstring = sSQLstring & "                    APC_MHCODE, "
                    sSQLstring = sSQLstring & "                    apc_machine, "
                    sSQLstring = sSQLstring & "                    apc_osuser, "
                    sSQLstring = sSQLstring & "                    apc_modulefrom) "
                    ' The module code, action texts and type code are fixed literals, and APD_DATE
                    ' takes the database server's SYSDATE.
                    sSQLstring = sSQLstring & "     VALUES ('LR', "
                    sSQLstring = sSQLstring & "             SYSDATE, "
                    sSQLstring = sSQLstring & "             ?, "
                    ' A missing BillDate is written as SQL NULL. Otherwise it is formatted as
                    ' invariant 12-hour time with AM/PM to match the Oracle mask; for example,
                    ' 14:05:09 becomes "02:05:09 PM".
                    If IsNothing(.BillDate) Then
                        sSQLstring = sSQLstring & "             NULL,  "
                    Else
                        sSQLstring = sSQLstring & "             to_date('" + .BillDate.Value.ToString("dd/MM/yyyy hh:mm:ss tt", CultureInfo.InvariantCulture) + "','dd/MM/yyyy hh:mi:ss AM'), "
                    End If
                    sSQLstring = sSQLstring & "             'RESULT CANCELLATION', "
                    sSQLstring = sSQLstring & "             ?, "
                    sSQLstring = sSQLstring & "             'C', "
                    sSQLstring = sSQLstring & "             'Cancelled', "
                    sSQLstring = sSQLstring & "             ?, "
                    sSQLstring = sSQLstring & "             ?, "
                    sSQLstring = sSQLstring & "             ?, "
                    sSQLstring = sSQLstring & "             ?, "
                    ' The host name and OS user are written into the text as literals rather than
                    ' as placeholders, so this statement still has exactly six parameters.
                    sSQLstring = sSQLstring & "'Host Name:" + System.Net.Dns.GetHostName() + "', "
                    sSQLstring = sSQLstring & "'" + OSUserName.Trim() + "', "
                    sSQLstring = sSQLstring & "'labresult WEB' || 'Ver. 15.0.0')  "
                    ' The command is reused for every statement, so parameters are cleared first.
                    ' Leftover parameters would shift the positional binding.
                    objCmd.Parameters.Clear()
                    objCmd.CommandText = sSQLstring
                    ' The six parameters follow the placeholder order: bill number, the
                    ' before-cancellation value, patient number, user code, reason and hospital
                    ' code.
                    objCmd.Parameters.Add("?", OleDbType.VarChar).Value = .BmNo.Trim()
                    Dim pApplogParameter4 As New OleDbParameter("?", OleDbType.VarChar)
                    pApplogParameter4.Value = .BofreCancelationResultVal.Trim
                    objCmd.Parameters.Add(pApplogParameter4)
                    objCmd.Parameters.Add("?", OleDbType.VarChar).Value = .Pt_No.Trim()
                    objCmd.Parameters.Add("?", OleDbType.VarChar).Value = .UserCode.Trim()
                    ' Apostrophes are removed from the reason here and again in the two later
                    ' inserts.
                    objCmd.Parameters.Add("?", OleDbType.VarChar).Value = .CancelReason.Replace("'", "")
                    objCmd.Parameters.Add("?", OleDbType.VarChar).Value = .MultiHospitalCode.Trim()
                    iInsert = objCmd.ExecuteNonQuery()
                    ' A zero row count raises an exception, which jumps to Catch and rolls back
                    ' the work already done for earlier DTOs as well.
                    If iInsert = 0 Then
                        Throw New Exception("APPLOG Insertion Failed in Approved Result Cancelation")
                    Else
                        iInsert = 0
                    End If
                    ' Runs only when both lab parameters are "N". It sends the result back to the
                    ' entry stage by clearing the entered flag and date, marking it as a repeat,
                    ' and clearing sample acceptance and the worklist serial. Its row count is not
                    ' checked.
                    If objLabParameterSettingDTO.AgeRequired = "N" And objLabParameterSettingDTO.ResultVerification = "N" Then
                        '---------- Update TESTRESULT ------------
                        sSQLstring = " UPDATE TESTRESULT"
                        sSQLstring = sSQLstring & "   SET tsc_entered = 'N', "
                        sSQLstring = sSQLstring & "       tsd_entdate = NULL, "
                        sSQLstring = sSQLstring & "       TSC_REPEAT = 'Y', "
                        sSQLstring = sSQLstring & "       TSC_SMPACCEPTED = 'N', "
                        sSQLstring = sSQLstring & "       TSD_SMPACCEPTEDDT = NULL, "
                        sSQLstring = sSQLstring & "       TSC_WLCSLNO = NULL "
                        sSQLstring = sSQLstring & " WHERE     BMC_SLNO = ? "
                        sSQLstring = sSQLstring & "       AND BMC_CNT = ? "
                        sSQLstring = sSQLstring & "       AND PD_CODE = ? "
                        sSQLstring = sSQLstring & "       AND TSC_PDCODESUB = ?  "
                        objCmd.Parameters.Clear()
                        objCmd.CommandText = sSQLstring
                        objCmd.Parameters.Add("?", OleDbType.VarChar).Value = .BmcSlno.Trim()
                        objCmd.Parameters.Add("?", OleDbType.VarChar).Value = .BmcCnt.Trim()
                        objCmd.Parameters.Add("?", OleDbType.VarChar).Value = .Pd_Code.Trim()
                        objCmd.Parameters.Add("?", OleDbType.VarChar).Value = .Pd_CodeSub.Trim()
                        iInsert = objCmd.ExecuteNonQuery()
                    End If

                    Dim Res As String = ""
                    Dim dsTotResult As New Object()
                    Dim CancelCount As Integer = 0
                    Dim ResultCount As Decimal = 0
                    Dim ISPREVENTIVE As Boolean = False
                    Dim REPTYPE As String = ""
                    Dim NORMTYPE As String = ""
                    Dim PT_NO As String = ""
                    Dim Result As String = ""
                    ' Reads the current cancelled count, patient, results, norm type and report
                    ' type before the approval is cleared. If no row comes back, for example
                    ' because there is no matching PRODESCRIPTION row, the locals keep their
                    ' defaults ("" and 0), so REPTYPE stays empty and no retest entry is written.
                    Res = "SELECT NVL(TESTRESULT.TSN_CANCELLEDCOUNT,0) TSN_CANCELLEDCOUNT, "
                    Res = Res & "TESTRESULT.PT_NO, NVL (TESTRESULT.TSC_RESULT, '') TSC_RESULT, "
                    Res = Res & " NVL (TESTRESULT.TSN_RESULT, 0) TSN_RESULT,  NVL (TESTRESULT.TSC_NORMTYPE , '') TSC_NORMTYPE, "
                    Res = Res & "PRODESCRIPTION.PDC_REPTYPE FROM TESTRESULT, PRODESCRIPTION "
                    Res = Res & "WHERE TESTRESULT.TSC_PDCODESUB=PRODESCRIPTION.PD_CODE "
                    Res = Res & "AND    BMC_SLNO = ? "
                    Res = Res & "AND BMC_CNT = ? "
                    Res = Res & "AND TESTRESULT.PD_CODE = ? "
                    Res = Res & "AND TSC_PDCODESUB = ?  "
                    Dim dsTestResult As New DataTable
                    objCmd.Parameters.Clear()
                    objCmd.CommandText = Res
                    objCmd.Parameters.Add("?", OleDbType.VarChar).Value = .BmcSlno.Trim()
                    objCmd.Parameters.Add("?", OleDbType.VarChar).Value = .BmcCnt.Trim()
                    objCmd.Parameters.Add("?", OleDbType.VarChar).Value = .Pd_Code.Trim()
                    objCmd.Parameters.Add("?", OleDbType.VarChar).Value = .Pd_CodeSub.Trim()
                    Using objDR As OleDbDataReader = objCmd.ExecuteReader()
                        dsTestResult.Load(objDR)
                    End Using
                    ' Only the first returned row is used. Each column is copied only when it is
                    ' not DBNull, otherwise the default set above stays.
                    If dsTestResult.Rows.Count > 0 Then
                        If Not IsDBNull(dsTestResult.Rows(0)("TSN_CANCELLEDCOUNT")) Then
                            CancelCount = CInt(dsTestResult.Rows(0)("TSN_CANCELLEDCOUNT"))
                        End If
                    End If
                    If dsTestResult.Rows.Count > 0 Then
                        If Not IsDBNull(dsTestResult.Rows(0)("PDC_REPTYPE")) Then
                            REPTYPE = CStr(dsTestResult.Rows(0)("PDC_REPTYPE"))
                        End If
                    End If
                    If dsTestResult.Rows.Count > 0 Then
                        If Not IsDBNull(dsTestResult.Rows(0)("PT_NO")) Then
                            PT_NO = CStr(dsTestResult.Rows(0)("PT_NO"))
                        End If
                    End If
                    If dsTestResult.Rows.Count > 0 Then
                        If Not IsDBNull(dsTestResult.Rows(0)("TSC_RESULT")) Then
                            Result = CStr(dsTestResult.Rows(0)("TSC_RESULT"))
                        End If
                    End If
                    If dsTestResult.Rows.Count > 0 Then
                        If Not IsDBNull(dsTestResult.Rows(0)("TSN_RESULT")) Then
                            ' CDec keeps the fractional part of the stored result.
                            ResultCount = CDec(dsTestResult.Rows(0)("TSN_RESULT"))
                        End If
                    End If
                    If dsTestResult.Rows.Count > 0 Then
                        If Not IsDBNull(dsTestResult.Rows(0)("TSC_NORMTYPE")) Then
                            NORMTYPE = CStr(dsTestResult.Rows(0)("TSC_NORMTYPE"))
                        End If
                    End If
                    ' Clears the approval: printed, checked and delivered go back to 'N', and the
                    ' check date, checking user and checking doctor are cleared.
                    sSQLstring = " UPDATE TESTRESULT "
                    sSQLstring = sSQLstring & "   SET TSC_PRINTED = 'N', "
                    sSQLstring = sSQLstring & "       TSD_CHECKDATE = NULL, "
                    sSQLstring = sSQLstring & "       TSC_CHECKED = 'N',tsc_chekuscode=NULL,TSC_CHEKDOCODE = NULL, "
                    ' For report types "N", "X" and "I" only, the stored cancel count is
                    ' incremented and written as a literal. For example, a stored count of 2
                    ' becomes 3 here and is also written to RTN_CANCOUNT below.
                    If REPTYPE = "N" Or REPTYPE = "X" Or REPTYPE = "I" Then
                        CancelCount = CancelCount + 1
                        ISPREVENTIVE = True
                        sSQLstring = sSQLstring & "TSN_CANCELLEDCOUNT = " & CancelCount & ", "
                    End If
                    sSQLstring = sSQLstring & "       TSC_DELIVERED = 'N' "
                    sSQLstring = sSQLstring & " WHERE     BMC_SLNO = ? "
                    sSQLstring = sSQLstring & "       AND BMC_CNT = ? "
                    sSQLstring = sSQLstring & "       AND PD_CODE = ? "
                    sSQLstring = sSQLstring & "       AND TSC_PDCODESUB = ?  "
                    objCmd.Parameters.Clear()
                    objCmd.CommandText = sSQLstring
                    objCmd.Parameters.Add("?", OleDbType.VarChar).Value = .BmcSlno.Trim()
                    objCmd.Parameters.Add("?", OleDbType.VarChar).Value = .BmcCnt.Trim()
                    objCmd.Parameters.Add("?", OleDbType.VarChar).Value = .Pd_Code.Trim()
                    objCmd.Parameters.Add("?", OleDbType.VarChar).Value = .Pd_CodeSub.Trim()
                    ' This update must touch at least one row. Otherwise the exception rolls back
                    ' the whole transaction.
                    iInsert = objCmd.ExecuteNonQuery()
                    If iInsert = 0 Then
                        Throw New Exception("TESTRESULT Updation Approved Result Cancelation")
                    End If

                    ' ISPREVENTIVE is set only in the report-type branch above, so the retest
                    ' entry is written only for those three report types.
                    If ISPREVENTIVE = True Then
                        '---- INSERT LABRETESTSTATUS -------------  
                        Res = " INSERT INTO LABRETESTSTATUS (BMC_SLNO, RTC_CANFROM, "
                        Res = Res & "BMC_CNT, "
                        Res = Res & "PD_CODE, "
                        Res = Res & "TSC_PDCODESUB, "
                        Res = Res & "PT_NO, "
                        Res = Res & "TSC_NORMTYPE, "
                        Res = Res & "TSC_PRERESULT, "
                        Res = Res & "TSN_PRERESULT, "
                        Res = Res & "TSD_PREDATE, "
                        Res = Res & "TSC_PREUSCODE, "
                        Res = Res & "TSC_REASON, "
                        Res = Res & "RTC_TYPE, "
                        Res = Res & "RTC_PREVENTIVEACTION, "
                        Res = Res & "RTC_CORRECTIVEACTION, "
                        Res = Res & "RTN_CANCOUNT, "
                        Res = Res & "RTN_RETESTCOUNT) "

                        ' RTC_CANFROM and RTC_TYPE take fixed literal codes, and the corrective
                        ' action, preventive action and retest count columns are left NULL.
                        Res = Res & "VALUES (?, 'APR', "
                        Res = Res & "?, "
                        Res = Res & "?, "
                        Res = Res & "?, "
                        Res = Res & "?, "
                        Res = Res & "?, "
                        ' For norm type "N", the text result is NULL and the numeric result is
                        ' written as an invariant literal, so 5.25 stays "5.25" whatever the
                        ' server culture. For any other norm type, the text result is bound as a
                        ' parameter and the numeric result is NULL.
                        If Trim(NORMTYPE) = "N" Then
                            Res = Res & "NULL, "
                            Res = Res & ResultCount.ToString(CultureInfo.InvariantCulture) & ", "
                        Else
                            Res = Res & "?, "
                            Res = Res & "NULL, "
                        End If
                        Res = Res & "SYSDATE, "
                        Res = Res & "?, "
                        Res = Res & "?, "
                        Res = Res & "'PRE', "
                        Res = Res & "NULL, "
                        Res = Res & "NULL, "
                        ' The incremented cancel count computed above is written as a literal.
                        Res = Res & CancelCount & ", "
                        Res = Res & "NULL) "

                        objCmd.Parameters.Clear()
                        objCmd.CommandText = Res
                        objCmd.Parameters.Add("?", OleDbType.VarChar).Value = .BmcSlno.Trim()
                        objCmd.Parameters.Add("?", OleDbType.VarChar).Value = .BmcCnt.Trim()
                        objCmd.Parameters.Add("?", OleDbType.VarChar).Value = .Pd_Code.Trim()
                        objCmd.Parameters.Add("?", OleDbType.VarChar).Value = .Pd_CodeSub.Trim()
                        objCmd.Parameters.Add("?", OleDbType.VarChar).Value = Trim(PT_NO)
                        objCmd.Parameters.Add("?", OleDbType.VarChar).Value = Trim(NORMTYPE)
                        ' The text-result parameter is added only in the non-"N" case, matching
                        ' the extra placeholder. That gives eight parameters for "N" and nine
                        ' otherwise.
                        If Trim(NORMTYPE) <> "N" Then
                            objCmd.Parameters.Add("?", OleDbType.VarChar).Value = Trim(Result)
                        End If
                        ' UserCode is bound without Trim here, unlike in the APPLOG and
                        ' TESTRESULT_LOG inserts.
                        objCmd.Parameters.Add("?", OleDbType.VarChar).Value = .UserCode
                        objCmd.Parameters.Add("?", OleDbType.VarChar).Value = .CancelReason.Replace("'", "")
                        iInsert = objCmd.ExecuteNonQuery()
                        ' The retest insert must add a row, otherwise the transaction rolls back.
                        If iInsert <= 0 Then Throw New Exception("Info to LABRETESTSTATUS table does not updated")
                    End If
                    iInsert = 0
                    '---- INSERT TO TESTRESULT_LOG -------------   
                    sSQLstring = " INSERT INTO ""TESTRESULT_LOG"" (""BMC_SLNO"", "
                    sSQLstring = sSQLstring & "                              ""BMC_CNT"", "
                    sSQLstring = sSQLstring & "                              ""PD_CODE"", "
                    sSQLstring = sSQLstring & "                              ""TSC_PDCODESUB"", "
                    sSQLstring = sSQLstring & "                              ""PT_NO"", "
                    sSQLstring = sSQLstring & "                              ""TSC_RESULT"", "
                    sSQLstring = sSQLstring & "                              ""TSN_RESULT"", "
                    sSQLstring = sSQLstring & "                              ""TSD_EDDATE"", "
                    sSQLstring = sSQLstring & "                              ""TSC_EDUSCODE"", "
                    sSQLstring = sSQLstring & "                              ""TSC_ACTION"", "
                    sSQLstring = sSQLstring & "                              ""TSC_REASON"", "
                    sSQLstring = sSQLstring & "                              ""TSC_MODIFIEDFROM"", "
                    sSQLstring = sSQLstring & "                              ""TSC_NORMAL"", "
                    sSQLstring = sSQLstring & "                              ""TSN_FROM_NORM"", "
                    sSQLstring = sSQLstring & "                              ""TSN_TO_NORM"", "
                    sSQLstring = sSQLstring & "                              ""PANIC_FROM"", "
                    sSQLstring = sSQLstring & "                              ""PANIC_TO"", "
                    sSQLstring = sSQLstring & "                              ""TSC_PREPUSCODE"", "
                    sSQLstring = sSQLstring & "                              ""TSD_ENTDATE"", "
                    sSQLstring = sSQLstring & "                              ""TSC_CHECKUSCODE"", "
                    sSQLstring = sSQLstring & "                              ""TSD_CHECKDATE"", "
                    sSQLstring = sSQLstring & "                              ""TSC_FCHECKUSCODE"", "
                    sSQLstring = sSQLstring & "                              ""TSD_FCHECKDATE"") "
                    sSQLstring = sSQLstring & "     VALUES (?, "
                    sSQLstring = sSQLstring & "             ?, "
                    sSQLstring = sSQLstring & "             ?, "
                    sSQLstring = sSQLstring & "             ?, "
                    sSQLstring = sSQLstring & "             ?, "
                    sSQLstring = sSQLstring & "            ?, "
                    sSQLstring = sSQLstring & "             ?, "
                    sSQLstring = sSQLstring & "             sysdate,"
                    sSQLstring = sSQLstring & "             ?, "
                    sSQLstring = sSQLstring & "             'C', "
                    sSQLstring = sSQLstring & "             ?, "
                    sSQLstring = sSQLstring & "             'CANCELLED RESULT', "
                    sSQLstring = sSQLstring & "           ?, "
                    sSQLstring = sSQLstring & "             ?, "
                    sSQLstring = sSQLstring & "             ?, "
                    sSQLstring = sSQLstring & "             ?, "
                    sSQLstring = sSQLstring & "             ?, "
                    sSQLstring = sSQLstring & "             ?, "
                    ' Each nullable date becomes SQL NULL or an invariant 12-hour literal, using
                    ' the same format and mask as BillDate in the APPLOG insert.
                    If IsNothing(.TSD_ENTDATE) Then
                        sSQLstring = sSQLstring & "             NULL,  "
                    Else
                        sSQLstring = sSQLstring & "             to_date('" + .TSD_ENTDATE.Value.ToString("dd/MM/yyyy hh:mm:ss tt", CultureInfo.InvariantCulture) + "','dd/MM/yyyy hh:mi:ss AM'), "
                    End If
                    sSQLstring = sSQLstring & "             ?, "
                    If IsNothing(.TSD_CHECKDATE) Then
                        sSQLstring = sSQLstring & "             NULL,  "
                    Else
                        sSQLstring = sSQLstring & "             to_date('" + .TSD_CHECKDATE.Value.ToString("dd/MM/yyyy hh:mm:ss tt", CultureInfo.InvariantCulture) + "','dd/MM/yyyy hh:mi:ss AM'), "
                    End If
                    sSQLstring = sSQLstring & "             ?, "
                    If IsNothing(.TSD_FCHECKDATE) Then
                        sSQLstring = sSQLstring & "             NULL)  "
                    Else
                        sSQLstring = sSQLstring & "             to_date('" + .TSD_FCHECKDATE.Value.ToString("dd/MM/yyyy hh:mm:ss tt", CultureInfo.InvariantCulture) + "','dd/MM/yyyy hh:mi:ss AM')) "
                    End If
                    ' Seventeen positional parameters follow the placeholder order. The check
                    ' user's placeholder sits between the entry-date and check-date literals, and
                    ' the final-check user's between the check-date and final-check-date literals,
                    ' so the Add order below must not change.
                    objCmd.Parameters.Clear()
                    objCmd.CommandText = sSQLstring
                    objCmd.Parameters.Add("?", OleDbType.VarChar).Value = .BmcSlno.Trim()
                    objCmd.Parameters.Add("?", OleDbType.VarChar).Value = .BmcCnt.Trim()
                    objCmd.Parameters.Add("?", OleDbType.VarChar).Value = .Pd_Code.Trim()
                    objCmd.Parameters.Add("?", OleDbType.VarChar).Value = .Pd_CodeSub.Trim()
                    objCmd.Parameters.Add("?", OleDbType.VarChar).Value = .Pt_No.Trim()
                    Dim pApprovalLogParameter1 As New OleDbParameter("?", OleDbType.VarChar)
                    pApprovalLogParameter1.Value = .TscResult.Trim
                    objCmd.Parameters.Add(pApprovalLogParameter1)
                    ' The numeric result and the range limits are bound as VarChar strings. Oracle
                    ' converts them to the column types on insert.
                    objCmd.Parameters.Add("?", OleDbType.VarChar).Value = .TsnResult.Trim()
                    objCmd.Parameters.Add("?", OleDbType.VarChar).Value = .UserCode.Trim()
                    objCmd.Parameters.Add("?", OleDbType.VarChar).Value = .CancelReason.Replace("'", "")

                    Dim pApprovalLogParameter As New OleDbParameter("?", OleDbType.VarChar)
                    pApprovalLogParameter.Value = .TSC_NORMAL.Trim
                    objCmd.Parameters.Add(pApprovalLogParameter)
                    objCmd.Parameters.Add("?", OleDbType.VarChar).Value = .TSN_FROM_NORM.Trim()
                    objCmd.Parameters.Add("?", OleDbType.VarChar).Value = .TSN_TO_NORM.Trim()
                    objCmd.Parameters.Add("?", OleDbType.VarChar).Value = .PANIC_FROM.Trim()
                    objCmd.Parameters.Add("?", OleDbType.VarChar).Value = .PANIC_TO.Trim()
                    objCmd.Parameters.Add("?", OleDbType.VarChar).Value = .TSC_PREPUSCODE.Trim()
                    objCmd.Parameters.Add("?", OleDbType.VarChar).Value = .TSC_CHECKUSCODE.Trim()
                    objCmd.Parameters.Add("?", OleDbType.VarChar).Value = .TSC_FCHECKUSCODE.Trim()

                    iInsert = objCmd.ExecuteNonQuery()
                    If iInsert = 0 Then
                        Throw New Exception("TESTRESULT_LOG Insertion Approved Result Cancelation")
                    Else
                        iInsert = 0
                    End If
                End With
            Next
            ' The commit runs only after every DTO has passed all its steps. An empty list commits
            ' nothing and still returns True.
            objOledbTrans.Commit()
            Return True
        Catch ex As Exception
            ' The rollback undoes every statement from every DTO in this call, so the database
            ' keeps its state from before the call.
            objOledbTrans.Rollback()
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            ' The connection is closed and disposed on both the commit and the rollback paths.
            objDb.Close()
            objCmd.Dispose()
            objDb.Dispose()
        End Try
    End Function


#End Region

End Class
