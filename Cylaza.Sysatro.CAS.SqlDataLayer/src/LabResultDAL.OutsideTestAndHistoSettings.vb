' Reads and updates laboratory test rows through OleDb in Oracle SQL syntax: pending sample
' receipts, outside-lab tests, panic and doctor-view flags, and the histopathology entry field
' list. Each public method opens its own connection from AppSettings and builds its SQL text step
' by step. Values are bound to positional "?" markers, so parameters must be added in the same
' order as their markers appear in the final text. Session values HoCode and UserCode from the
' current HttpContext limit the rows read and record who changed them. Failures are logged through
' SaveTextToFile and returned as Nothing or False. UpdateFileUploadInOutSideTest sets the flags
' that GetOutSideTest filters on, and SaveDefaultHistoPathologySettings fills the table that
' GetHistopathologySettings reads.
Imports Cylaza.Sysatro.CAS.Core
Imports System.Data.OleDb
Imports System.Web
Partial Public Class LabResultDAL

    ''' <summary>
    ''' Returns test rows whose sample is either accepted or still awaiting acceptance, as
    ''' AcceptedSample chooses, limited to the session's hospital code and the given lab outlet.
    ''' Each returned row has a result that is neither entered nor checked and a sample that is
    ''' neither cancelled nor undelivered, with the newest sample date first. A hospital-level flag
    ''' read first decides which PG_CODE column is reported. Any error is logged and Nothing is
    ''' returned.
    ''' </summary>
    Public Function GetSammpleReceiptData(ByVal LabOutlet As String, ByVal DateFrom As Date, ByVal DateTo As Date, Optional ByVal AcceptedSample As Boolean = False) As DataTable
        Dim SettingsGen As New AppSettings
        Dim objConnection As New OleDbConnection
        Dim objCommand As New OleDbCommand
        Dim MySqlStr As String = ""
        Dim Filter As String = ""
        Dim dtData As New DataTable
        Try
            objConnection.ConnectionString = SettingsGen.GetConnectionString
            objConnection.Open()
            objCommand.Connection = objConnection

            ' The flag defaults to 'Y' when the column is null. If no MULTIHOSPITAL row matches,
            ' ExecuteScalar gives Nothing, which & turns into an empty literal in the CASE below,
            ' so D.PG_CODE is chosen.
            MySqlStr = " SELECT NVL(MHC_LABTGWISEFILTER,'Y') MHC_LABTGWISEFILTER FROM MULTIHOSPITAL WHERE MH_CODE=?"
            objCommand.CommandText = MySqlStr
            objCommand.Parameters.AddWithValue("?", HttpContext.Current.Session("HoCode").trim)
            Dim isFilterAsPerNursingStation As Object = objCommand.ExecuteScalar
            ' Cleared so the scalar query's hospital-code parameter does not sit in front of the
            ' two markers of the main query, which are matched only by position.
            objCommand.Parameters.Clear()
            MySqlStr = ""
            MySqlStr = " SELECT B.BMC_SLNO,(SELECT PATIENT.PTC_SERVNO FROM PATIENT WHERE PATIENT.PT_NO    =A.pt_no ) PTC_SERVNO, "
            MySqlStr += "       B.SMC_SLNO, "
            MySqlStr += "       B.SMC_TSCPDCODE, "
            MySqlStr += "       A.BMC_SLNO, "
            MySqlStr += "       A.BMC_CNT, "
            MySqlStr += "       A.PD_CODE, "
            MySqlStr += "       A.TSC_PDCODESUB, "
            ' The collection time from TESTRESULT is preferred and the sample collection date is
            ' the fallback. The column takes the name SMC_DATE, but the ordering and date
            ' filtering below use B.SMC_DATE itself.
            MySqlStr += "       NVL (A.BMD_COLL, B.SMC_DATE) SMC_DATE, "
            MySqlStr += "       C.BM_NO, "
            MySqlStr += "       C.BMC_CACR, "
            MySqlStr += "       C.BMD_DATE, "
            MySqlStr += "       A.PT_NO, "
            MySqlStr += "       (SELECT NVL(SALUTATION.SAC_ALIAS,'')||'.' " &
                                            " FROM SALUTATION,PATIENT " &
                                            "  WHERE PATIENT.SA_CODE=SALUTATION.SA_CODE " &
                                            "  AND PATIENT.PT_NO    =A.pt_no)||C.PTC_NAME PTC_NAME, "
            MySqlStr += "       NVL (b.SMC_ACCEPTED, 'N') SMC_ACCEPTED, "
            MySqlStr += "       B.SMD_ACCEPTEDDT, "
            MySqlStr += "       B.SMC_ACCEPTEDUSCODE, "
            MySqlStr += "       A.TSC_SMPACCEPTED, "
            MySqlStr += "       A.TSD_SMPACCEPTEDDT, "
            MySqlStr += "       C.BMC_IPOP, "
            MySqlStr += "       A.TESTREMARKS, "
            MySqlStr += "       d.PDC_DESC, "
            MySqlStr += "       A.WG_CODE, "
            MySqlStr += "       A.TSC_WORKLISTNO, "
            MySqlStr += "       A.TSC_WLCSLNO, "
            ' WGC_DESC and REMARK_IMG are returned as empty constant columns, so the result table
            ' always contains them.
            MySqlStr += "       '' WGC_DESC, "
            MySqlStr += "       '' REMARK_IMG, "
            MySqlStr += "       (SELECT PRODESCRIPTION.PDC_DESC " &
                                        "          FROM PRODESCRIPTION " &
                                        "         WHERE PRODESCRIPTION.PD_CODE = A.PD_CODE) "
            ' The flag value is written into the SQL as a literal, so the CASE picks one source
            ' for every row. It uses the test row's PG_CODE when the flag is 'Y' and the procedure
            ' description's PG_CODE otherwise.
            MySqlStr += "          MainTest,(CASE WHEN '" & isFilterAsPerNursingStation & "'='Y' THEN  A.PG_CODE ELSE D.PG_CODE END) PG_CODE ,NVL(B.SMC_ACCEPTED, 'N') ACCEPTSTATUS,   "
            MySqlStr += " (select MULTIHOSPITAL.mhc_alias from  MULTIHOSPITAL where A.TSC_FRMHCODE=MULTIHOSPITAL.mh_code) mhc_alias,   "
            MySqlStr += " (select MULTIHOSPITAL.MHC_DESC from  MULTIHOSPITAL where A.TSC_FRMHCODE=MULTIHOSPITAL.mh_code) MHC_DESC , A.TSC_FRMHCODE, NUS.NS_CODE, NUS.NSC_DESC, A.TSD_BARCODEGEN,SAMPLETYPE.SMC_DESC Sample   "
            MySqlStr += "  FROM TESTRESULT A, "
            MySqlStr += "       SAMPLECOLLECTION B, "
            MySqlStr += "       BILLMAST C, "
            MySqlStr += "       PRODESCRIPTION D,  "
            MySqlStr += " IPADMISS IPA,"
            MySqlStr += " BED,"
            MySqlStr += " NURSTATION NUS,SAMPLETYPE "
            MySqlStr += " WHERE     A.BMC_SLNO = B.BMC_SLNO "
            MySqlStr += "       AND A.SMC_SLNO = B.SMC_SLNO "
            MySqlStr += "       AND A.TSC_PDCODESUB = B.SMC_TSCPDCODE "
            ' The outer join on sample type keeps procedures that have no SM_CODE; their Sample
            ' column is null.
            MySqlStr += "         AND (D.SM_CODE = SAMPLETYPE.SM_CODE(+)) "
            ' Each call returns only one acceptance state, so accepted and pending samples are
            ' never mixed.
            If AcceptedSample Then
                MySqlStr += "       AND NVL (B.SMC_ACCEPTED, 'N') IN ('Y') "
            Else
                MySqlStr += "       AND NVL (B.SMC_ACCEPTED, 'N') IN ('N') "
            End If
            MySqlStr += "       AND NVL (A.TSC_ENTERED, 'N') = 'N' "
            MySqlStr += "       AND NVL(A.TSC_CHECKED,'N') = 'N' "
            MySqlStr += "       AND A.BMC_SLNO = C.BMC_SLNO "
            ' Each parameter is added right after its marker, so the hospital code binds first and
            ' the lab outlet second. A missing session value or a Nothing LabOutlet binds as an
            ' empty string.
            MySqlStr += "       AND A.TSC_MHCODE = ?"
            objCommand.Parameters.AddWithValue("?", If(HttpContext.Current.Session("HoCode"), ""))
            MySqlStr += "       AND NVL (b.SMC_CANCEL, 'N') <> 'C' "
            MySqlStr += "       AND A.LABOUTLET = ? "
            objCommand.Parameters.AddWithValue("?", If(LabOutlet, ""))
            MySqlStr += "       AND A.TSC_PDCODESUB = D.PD_CODE "
            MySqlStr += "       and nvl(A.TSC_SMPDELIVERED,'Y')='Y'"

            ' A Date compared with Nothing is compared with Date.MinValue, so the range applies
            ' only when both dates are set; otherwise samples of every date are returned. Equal
            ' DateFrom and DateTo cover that day from 00:00:00 to 23:59:59.
            If DateFrom <> Nothing And DateTo <> Nothing Then
                MySqlStr += " and B.SMC_DATE between to_date('" & (New ClassDbFunctions).GetDateString(DateFrom, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss')"
                MySqlStr += " and  to_date('" & (New ClassDbFunctions).GetDateString(DateTo, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
            End If
            ' The outer joins through admission and bed to nursing station keep bills without an
            ' IP_NO. For those rows NS_CODE and NSC_DESC come back null.
            MySqlStr += " AND C.IP_NO = IPA.IP_NO(+) "
            MySqlStr += " AND IPA.BD_CODE = BED.BD_CODE(+) "
            MySqlStr += " AND NUS.NS_CODE(+) = BED.NS_CODE"


            MySqlStr += "       order by B.SMC_DATE desc  "
            objCommand.CommandText = MySqlStr
            ' Load reads the whole reader, and Using closes the reader before the connection is
            ' closed.
            Using dr As OleDbDataReader = objCommand.ExecuteReader()
                dtData.Load(dr)
            End Using
            objConnection.Close()
            Return dtData
        Catch ex As Exception
            SettingsGen.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Callers get Nothing rather than an empty table on failure and must check for it.
            Return Nothing
        Finally
            objCommand.Dispose()
            objConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Lists outside-lab tests of one lab outlet whose sample was batched out between Fdate and
    ''' Tdate, with bill, patient, age/gender and batch details. Type chooses the stage: "U" gives
    ''' outside tests not yet entered, "P" gives provisional ones entered with a document attached,
    ''' and any other value gives every entered one with a document attached. ptno, serviceno and
    ''' billNo narrow the list only when they are not blank. On error, both the exception and the
    ''' SQL text are logged and Nothing is returned.
    ''' </summary>
    Public Function GetOutSideTest(ByVal Lb_Code As String, ByVal Fdate As Date, ByVal Tdate As Date, ByVal Type As Char, ByVal ptno As String, ByVal billNo As String, Optional ByVal serviceno As String = "") As DataTable
        Dim mySettings As New AppSettings
        Dim objConnection As New OleDbConnection
        Dim objCommand As New OleDbCommand
        Dim MySqlStr As String = ""
        Dim Filter As String = ""
        Dim objDataTable As New DataTable
        Try
            objConnection.ConnectionString = mySettings.GetConnectionString

            objConnection.Open()


            objCommand.Connection = objConnection

            MySqlStr = " SELECT NVL(MHC_LABTGWISEFILTER,'Y') MHC_LABTGWISEFILTER " &
                             " FROM MULTIHOSPITAL " &
                             "WHERE MH_CODE=?"
            objCommand.CommandText = MySqlStr
            objCommand.Parameters.AddWithValue("?", HttpContext.Current.Session("HoCode").ToString())
            Dim isFilterAsPerNursingStation As Object = objCommand.ExecuteScalar
            objCommand.Parameters.Clear()
            MySqlStr = ""
            MySqlStr += "            SELECT a.pt_no,initcap(l.LBC_DESC) outlab,"
            MySqlStr += "           b.bm_no,"
            MySqlStr += "           b.bmd_date,"
            MySqlStr += "           a.bmc_cnt,"
            MySqlStr += "           a.pd_code pd_code,"
            MySqlStr += "          (select pdc_desc from prodescription where pd_code=a.pd_code) mainProcedure,"
            MySqlStr += "           (SELECT NVL(SALUTATION.SAC_ALIAS,'')||'.' " &
                    " FROM SALUTATION " &
                    " WHERE e.SA_CODE=SALUTATION.SA_CODE )||ptc_ptname ptc_ptname,"
            MySqlStr += "           nvl(c.BDC_DOCATTACHED,'N') BDC_DOCATTACHED,"
            MySqlStr += "           b.do_code,"
            MySqlStr += "           a.bmc_slno,"
            MySqlStr += "           c.bmc_cnt,"
            ' A row is marked 'I' when TESTRESULT carries an IP_NO and 'O' otherwise.
            MySqlStr += "           DECODE (a.ip_no, NULL, 'O', 'I') ipop,"
            MySqlStr += "           a.TSC_PDCODESUB,"
            MySqlStr += "          (select pdc_desc from prodescription where pd_code=a.TSC_PDCODESUB) SubProcedure,"
            MySqlStr += "           Nvl(a.tsc_checked,'N') tsc_checked,"
            MySqlStr += "           Nvl(a.tsc_entered,'N') tsc_entered,"
            MySqlStr += "           c.LB_CODE,"
            MySqlStr += " (select OUTLET.OUC_DESC from outlet where ou_code= c.LB_CODE) lab,"
            MySqlStr += "           a.TSC_WORKLISTNO,"
            MySqlStr += "           c.bmc_cacr,"
            ' Category codes other than the five listed come back null.
            MySqlStr += "   decode(b.Bmc_cacr,'C','Cash','R','Credit','I','InPatient','O','OutPatient','M','Complimentary') BillCategory,"
            MySqlStr += "           c.bmn_netamt,s.SMN_BATCHOUTNO batchno,"
            MySqlStr += "   TO_CHAR(NVL(s.SMD_BATCHOUTDATE,''),'DD/MM/YYYY') batchDate  ,"
            ' Year 34, month 0, day 5 and sex F give "34Y 5D /Female". Zero or null parts are
            ' dropped, each kept part ends in a space, and an unlisted sex code gives "Other".
            MySqlStr += "  decode(nvl(b.PTN_YEARAGE,0),0,'',b.PTN_YEARAGE ||'Y ') || decode(nvl(b.PTN_MONTHAGE,0),0,'',b.PTN_MONTHAGE || 'M ') || decode(nvl(b.PTN_DAYAGE,0),0,'',b.PTN_DAYAGE ||'D ') ||'/'||DECODE(b.PTC_SEX,'M','Male','F','Female','T','Transgender','O','Other','Other') AgeGender, "
            ' This is the same hospital flag as in GetSammpleReceiptData, but here it changes the
            ' SQL text itself. 'Y' takes the test row's PG_CODE; any other value looks up the
            ' sub-procedure's PG_CODE.
            If isFilterAsPerNursingStation = "Y" Then
                MySqlStr += "   a.PG_CODE "
            Else
                MySqlStr += "   (select PRODESCRIPTION.PG_CODE from PRODESCRIPTION where PRODESCRIPTION.PD_CODE=a.TSC_PDCODESUB) PG_CODE "
            End If
            MySqlStr += "      FROM testresult a,"
            MySqlStr += "           billmast b,"
            MySqlStr += "           billdetl c, labmast l,"
            MySqlStr += "           patient e,samplecollection s"
            MySqlStr += "     WHERE     a.BMC_SLNO = b.BMC_SLNO"
            ' Only samples sent to another lab qualify: the out-lab code and the batch-out number
            ' must both be present, and the sample must not be cancelled.
            MySqlStr += "    AND s.BMC_SLNO                   = a.bmc_slno"
            MySqlStr += "  AND s.PD_CODE                    = a.pd_code"
            MySqlStr += " AND s.SMC_CANCEL                IS NULL"
            MySqlStr += " AND s.SMC_TSCPDCODE              = a.TSC_PDCODESUB"
            ' The outer join keeps a sample whose out-lab code has no LABMAST row; outlab is then
            ' null.
            MySqlStr += "         AND   s.SMC_OUTLBCODE = l.LB_CODE(+)"
            MySqlStr += "           AND b.bmc_slno = c.bmc_slno"
            MySqlStr += "           AND a.pd_code = C.PD_CODE"
            MySqlStr += "           AND A.BMC_CNT = C.BMC_CNT"
            MySqlStr += "         AND s.SMC_OUTLBCODE  IS NOT NULL"
            MySqlStr += "         AND s.SMN_BATCHOUTNO IS NOT NULL"
            MySqlStr += "           AND s.SMC_CANCEL IS NULL"
            MySqlStr += "           AND a.pt_no = e.pt_no"
            ' Batch-out dates are truncated to the day and both bounds are inclusive, so equal
            ' Fdate and Tdate return that single day. The invariant culture keeps the text in the
            ' 'dd/mm/yyyy' form that TO_DATE expects, whatever the server culture.
            MySqlStr += "           AND trunc(s.SMD_BATCHOUTDATE) >= TO_DATE ('" & Fdate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "', 'dd/mm/yyyy')"
            MySqlStr += "                                        AND trunc(s.SMD_BATCHOUTDATE)<= TO_DATE ('" & Tdate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "', 'dd/mm/yyyy')"
            If Type = "U" Then
                MySqlStr += "           AND NVL (a.TSC_TESTOUTSIDE, 'N') = 'Y'"
                MySqlStr += "           AND NVL (a.tsc_entered, 'N') = 'N'"
                MySqlStr += "           AND NVL (B.BMC_CANCEL, 'N') = 'N'"
            ElseIf Type = "P" Then
                ' 'P' in tsc_checked is the value UpdateFileUploadInOutSideTest writes when
                ' MarkAsProvisional is True, so this branch lists rows saved as provisional.
                MySqlStr += "  AND NVL (a.tsc_checked, 'N') = 'P'"
                MySqlStr += "  AND NVL (a.TSC_TESTOUTSIDE, 'N') = 'Y'"
                MySqlStr += "  AND NVL (a.tsc_entered, 'N') = 'Y'"
                MySqlStr += "  AND NVL (B.BMC_CANCEL, 'N') = 'N'"
                MySqlStr += "  AND NVL (c.BDC_DOCATTACHED, 'N') = 'Y'"
            Else
                ' Any Type other than "U" or "P" ignores tsc_checked, so it returns both
                ' provisional rows and rows checked with 'O'.
                MySqlStr += "  AND NVL (a.TSC_TESTOUTSIDE, 'N') = 'Y'"
                MySqlStr += "  AND NVL (a.tsc_entered, 'N') = 'Y'"
                MySqlStr += "  AND NVL (B.BMC_CANCEL, 'N') = 'N'"
                MySqlStr += "  AND NVL (c.BDC_DOCATTACHED, 'N') = 'Y'"
            End If

            ' Each optional filter appends its marker and binds its value together, in this order.
            ' The lab outlet is always the last parameter.
            If ptno.Trim.Length > 0 Then
                MySqlStr += "           AND a.pt_no =?"
                objCommand.Parameters.AddWithValue("?", ptno.Trim)
            End If

            If serviceno.Trim.Length > 0 Then
                ' The service number matches as a case-insensitive substring, so "ab12" finds
                ' "XAB123".
                MySqlStr += "           AND upper(e.PTC_SERVNO) like '%' || ? || '%' "
                objCommand.Parameters.AddWithValue("?", serviceno.Trim.ToUpper)
            End If

            If billNo.Trim.Length > 0 Then
                MySqlStr += "  and b.BM_NO=?"
                objCommand.Parameters.AddWithValue("?", billNo.Trim)
            End If

            MySqlStr += "           AND a.LABOUTLET = ?"
            objCommand.Parameters.AddWithValue("?", Lb_Code.Trim)

            objCommand.CommandText = MySqlStr
            Using dr As OleDbDataReader = objCommand.ExecuteReader()
                objDataTable.Load(dr)
            End Using
            objConnection.Close()
            Return objDataTable
        Catch ex As Exception
            mySettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Logs the SQL text as far as it was built, which shows the query when the failure
            ' comes from the database.
            mySettings.SaveTextToFile(MySqlStr, Nothing, "", "")
            Return Nothing
        Finally
            objCommand.Dispose()
            objConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Marks outside-test results as entered and checked by the session user, then marks the
    ''' matching bill details as having a document attached, both in one transaction. With AllBill,
    ''' every outside test on the bill is changed; otherwise only the single test given by main
    ''' code, count and sub-procedure. MarkAsProvisional writes 'P' instead of 'O' into tsc_checked.
    ''' The method returns True only when both updates change at least one row.
    ''' </summary>
    Public Function UpdateFileUploadInOutSideTest(ByVal bmcSlno As String, ByVal bmcCnt As String, ByVal ptno As String,
                                                  ByVal MainPdCode As String, ByVal SubPdCode As String, ByVal AllBill As Boolean, Optional ByVal MarkAsProvisional As Boolean = False) As Boolean
        Dim SettingsGen As New AppSettings
        Dim Connection As New OleDbConnection
        Dim Command As New OleDbCommand
        Dim Transaction As OleDbTransaction
        Dim MySqlStr As String = ""
        Dim fault As String = "O"
        Dim rowCount As Integer = 0
        ' fault is embedded in both statements and holds either 'O' or 'P'.
        If MarkAsProvisional Then
            fault = "P"
        End If
        ' The connection and transaction are opened before Try, so a failure there reaches the
        ' caller as an exception rather than a False return.
        Connection.ConnectionString = SettingsGen.GetConnectionString
        Connection.Open()
        Command.Connection = Connection
        Transaction = Connection.BeginTransaction
        Command.Transaction = Transaction
        Try
            MySqlStr = " UPDATE testresult "
            MySqlStr += "   SET Tsc_entered = 'Y', "
            MySqlStr += "       TSD_ENTDATE =sysdate, "
            MySqlStr += "               tsc_checked = '" & fault & "', "
            MySqlStr += "       tsd_checkdate =sysdate, "
            MySqlStr += "              TSC_CHEKUSCODE = ?, "
            ' The session user is recorded as both checker and preparer; a missing UserCode binds
            ' as an empty string.
            Command.Parameters.AddWithValue("?", If(HttpContext.Current.Session("UserCode"), ""))
            MySqlStr += "       tsc_prepuscode = ? "
            Command.Parameters.AddWithValue("?", If(HttpContext.Current.Session("UserCode"), ""))
            MySqlStr += " WHERE      BMC_SLNO   = ? "
            Command.Parameters.AddWithValue("?", bmcSlno.Trim)
            If AllBill Then
                ' With AllBill, PD_CODE, BMC_CNT and the sub-procedure code are ignored, and
                ' bmcCnt, MainPdCode and SubPdCode are not bound.
                MySqlStr += " and TESTRESULT.TSC_TESTOUTSIDE='Y'"
            Else
                MySqlStr += "       AND  PD_CODE    = ? "
                Command.Parameters.AddWithValue("?", MainPdCode.Trim)
                MySqlStr += "       AND  BMC_CNT    = ? "
                Command.Parameters.AddWithValue("?", bmcCnt.Trim)
                MySqlStr += "       AND  TSC_PDCODESUB  = ?  "
                Command.Parameters.AddWithValue("?", SubPdCode.Trim)
            End If
            Command.CommandText = MySqlStr
            rowCount = Command.ExecuteNonQuery()
            ' Throwing on zero rows sends control to Catch, which rolls back, so nothing is saved
            ' when no test matched.
            If rowCount = 0 Then
                Throw New Exception("TESTRESULT Updation From File Upload Failed")
            End If
            ' Clears the first statement's parameters before the command is reused for the
            ' BILLDETL update.
            Command.Parameters.Clear()

            MySqlStr = " UPDATE ""BILLDETL"" "
            MySqlStr += "   SET ""BDC_DOCATTACHED"" = 'Y' "
            MySqlStr += " WHERE     ""BMC_SLNO"" = ? "
            Command.Parameters.AddWithValue("?", bmcSlno.Trim)
            If AllBill Then
                ' bmcSlno is bound twice because it appears in both the outer WHERE and this
                ' subquery. The subquery runs in the same transaction and sees the tsc_checked
                ' value just written, so it selects every outside test on the bill that the first
                ' update set to fault.
                MySqlStr += "  AND  PD_CODE in (select TESTRESULT.PD_CODE from testresult where BMC_SLNO   = ? and "
                Command.Parameters.AddWithValue("?", bmcSlno.Trim)
                MySqlStr += "  TESTRESULT.TSC_TESTOUTSIDE='Y' and tsc_checked = '" & fault & "')"
            Else
                ' In single-test mode the bill detail matches on count and main code only; the
                ' sub-procedure code does not narrow BILLDETL.
                MySqlStr += "       AND ""BMC_CNT"" = ? "
                Command.Parameters.AddWithValue("?", bmcCnt.Trim)
                MySqlStr += "       AND ""PD_CODE"" = ? "
                Command.Parameters.AddWithValue("?", MainPdCode.Trim)
            End If
            Command.CommandText = MySqlStr
            rowCount = Command.ExecuteNonQuery()
            If rowCount = 0 Then
                Throw New Exception("BILLDETL Updation From File Upload Failed")
            End If

            ' Commits only after both updates have changed rows.
            Transaction.Commit()
            Return True
        Catch ex As Exception
            ' Undoes both updates, then logs the exception and the last SQL text before returning
            ' False.
            Transaction.Rollback()
            SettingsGen.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            SettingsGen.SaveTextToFile(MySqlStr, Nothing, "", "")
            Return False
        Finally
            Connection.Close()
            Command.Dispose()
            Connection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the panic, doctor-view, report-type and checked flags of test rows that match all
    ''' four filters, each set to 'N' when null. Each argument may hold a comma-separated list. An
    ''' argument of length zero, including Nothing, throws before any connection is opened, so the
    ''' error is logged and Nothing is returned.
    ''' </summary>
    Public Function ConfirmPanicResultDoctorViewed(ByVal BillBookNo As String, ByVal BillNo As String, ByVal Test As String, ByVal mainPro As String) As DataTable
        Dim mySettings As New AppSettings
        Dim objConnection As New OleDbConnection
        Dim objCommand As New OleDbCommand
        Dim MySqlStr As String = ""
        Dim Filter As String = ""
        Dim objDataTable As New DataTable
        Try

            If (Len(BillBookNo) <= 0 Or Len(BillNo) <= 0 Or Len(Test) <= 0 Or Len(mainPro) <= 0) Then
                Throw New Exception("Unable to filter information")
            End If

            objConnection.ConnectionString = mySettings.GetConnectionString
            objConnection.Open()
            sClinicalUser = mySettings.GetClinicalUser
            objCommand.Connection = objConnection

            MySqlStr = "SELECT  NVL(TSC_PANIC,'N') TSC_PANIC, NVL(TDC_DOCTORVIEW,'N')  TDC_DOCTORVIEW, NVL(PDC_TESTREPTYPE,'N') PDC_TESTREPTYPE, NVL(TSC_CHECKED,'N') TSC_CHECKED  "
            MySqlStr = MySqlStr + "FROM testresult "
            ' BillBookNo is wrapped in quotes before parsing, so it stays one value with its
            ' commas and spaces kept, while the other three are split on commas. The helper
            ' appends parameters in the same order as the four IN lists appear in the text.
            ' mainPro values are matched against TSC_PDCODESUB and Test values against PD_CODE.
            MySqlStr = MySqlStr + "WHERE BMC_SLNO in (" & AddQuoteAwareInListParameters(objCommand, "'" & BillBookNo & "'") & ") "
            MySqlStr = MySqlStr + "AND BMC_CNT in (" & AddQuoteAwareInListParameters(objCommand, BillNo) & ") "
            MySqlStr = MySqlStr + "AND TSC_PDCODESUB in (" & AddQuoteAwareInListParameters(objCommand, mainPro) & ") "
            MySqlStr = MySqlStr + "AND PD_CODE  in (" & AddQuoteAwareInListParameters(objCommand, Test) & ")  "
            objCommand.CommandText = MySqlStr
            Using dr As OleDbDataReader = objCommand.ExecuteReader
                objDataTable.Load(dr)
            End Using
            objConnection.Close()
            Return objDataTable
        Catch ex As Exception
            mySettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            objCommand.Dispose()
            objConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Splits a comma-separated list into values, binds each as a positional parameter on cmd, and
    ''' returns the matching markers for an IN list. Single quotes group text so commas and spaces
    ''' inside them are kept, a doubled quote inside quotes gives one quote, and whitespace outside
    ''' quotes is dropped. "'A1', 'B''C' ,D" gives A1, B'C and D and returns "?,?,?". An empty list
    ''' still gives one empty value and "?", and a trailing comma adds an empty value.
    ''' </summary>
    Private Shared Function AddQuoteAwareInListParameters(ByVal cmd As OleDbCommand, ByVal list As String) As String
        Dim values As New System.Collections.Generic.List(Of String)
        Dim current As New System.Text.StringBuilder
        Dim inQuote As Boolean = False
        Dim i As Integer = 0
        While i < list.Length
            Dim ch As Char = list(i)
            If inQuote Then
                If ch = "'"c Then
                    ' A doubled quote is an escaped quote: one quote is kept and the extra
                    ' increment skips the second.
                    If i + 1 < list.Length AndAlso list(i + 1) = "'"c Then
                        current.Append("'"c)
                        i += 1
                    Else
                        inQuote = False
                    End If
                Else
                    current.Append(ch)
                End If
            ElseIf ch = "'"c Then
                inQuote = True
            ElseIf ch = ","c Then
                values.Add(current.ToString())
                current.Clear()
            ElseIf Not Char.IsWhiteSpace(ch) Then
                current.Append(ch)
            End If
            i += 1
        End While
        ' Adds the last value, which has no comma after it.
        values.Add(current.ToString())
        Dim placeholders As New System.Text.StringBuilder
        For Each value As String In values
            If placeholders.Length > 0 Then
                placeholders.Append(",")
            End If
            placeholders.Append("?")
            cmd.Parameters.AddWithValue("?", value)
        Next
        Return placeholders.ToString()
    End Function

    ''' <summary>
    ''' Reads every histopathology entry setting row in ascending HP_SLNO order. An empty table
    ''' means no rows exist yet; on error the exception is logged and Nothing is returned.
    ''' </summary>
    Public Function GetHistopathologySettings() As DataTable
        Dim mySettings As New AppSettings
        Dim objConnection As New OleDbConnection
        Dim objCommand As New OleDbCommand
        Dim MySqlStr As String = ""
        Dim Filter As String = ""
        Dim objDataTable As New DataTable

        Try
            objConnection.ConnectionString = mySettings.GetConnectionString

            objConnection.Open()
            sClinicalUser = mySettings.GetClinicalUser

            objCommand.Connection = objConnection

            MySqlStr = " select HP_SLNO  ,   HPC_REALNAME ,   HPC_DISPNAME  ,  HPC_STATUS  from HISTOPATHOENTRY_SETTING  order by HP_SLNO asc  "

            objCommand.CommandText = MySqlStr
            Using dr As OleDbDataReader = objCommand.ExecuteReader()
                objDataTable.Load(dr)
            End Using
            objConnection.Close()
            Return objDataTable
        Catch ex As Exception
            mySettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            objCommand.Dispose()
            objConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Inserts eight fixed histopathology entry fields, HP_SLNO 8 down to 1, all with status 'Y',
    ''' in one transaction. It then returns the table as GetHistopathologySettings reads it. If any
    ''' insert fails, none are kept and Nothing is returned.
    ''' </summary>
    Public Function SaveDefaultHistoPathologySettings() As DataTable
        Dim SettingsGen As New AppSettings()
        Dim objConnection As New OleDbConnection
        Dim objCommand As New OleDbCommand
        Dim objTransaction As OleDbTransaction

        Dim MySqlStr As String = ""
        Dim rows As Integer = 0

        ' Opening happens outside Try, so a connection failure reaches the caller as an exception.
        objConnection.ConnectionString = SettingsGen.GetConnectionString
        objConnection.Open()
        objCommand.Connection = objConnection
        objTransaction = objConnection.BeginTransaction
        objCommand.Transaction = objTransaction

        Try
            ' Rows are inserted from the highest number to the lowest; readers still see them in
            ' ascending order because GetHistopathologySettings sorts by HP_SLNO.
            MySqlStr = "              Insert into HISTOPATHOENTRY_SETTING"
            MySqlStr += "     (HP_SLNO, HPC_REALNAME, HPC_DISPNAME, HPC_STATUS)"
            MySqlStr += "              Values"
            MySqlStr += "     (8, 'COMMENT', 'Comment', 'Y')"
            objCommand.CommandText = MySqlStr
            objCommand.ExecuteNonQuery()

            MySqlStr = "                Insert into HISTOPATHOENTRY_SETTING"
            MySqlStr += "       (HP_SLNO, HPC_REALNAME, HPC_DISPNAME, HPC_STATUS)"
            MySqlStr += "                Values"
            MySqlStr += "       (7, 'DIAGNOSIS', 'Diagnosis', 'Y')"
            objCommand.CommandText = MySqlStr
            objCommand.ExecuteNonQuery()

            MySqlStr = "    Insert into HISTOPATHOENTRY_SETTING"
            MySqlStr += "       (HP_SLNO, HPC_REALNAME, HPC_DISPNAME, HPC_STATUS)"
            MySqlStr += "                Values"
            MySqlStr += "       (6, 'MICRO_DESCRIPTION', 'Micro Description', 'Y')"
            objCommand.CommandText = MySqlStr
            objCommand.ExecuteNonQuery()

            MySqlStr = "    Insert into HISTOPATHOENTRY_SETTING"
            MySqlStr += "       (HP_SLNO, HPC_REALNAME, HPC_DISPNAME, HPC_STATUS)"
            MySqlStr += "                Values"
            MySqlStr += "       (5, 'GROSS_DESCRIPTION', 'Gross Description', 'Y')"
            objCommand.CommandText = MySqlStr
            objCommand.ExecuteNonQuery()

            MySqlStr = "    Insert into HISTOPATHOENTRY_SETTING"
            MySqlStr += "       (HP_SLNO, HPC_REALNAME, HPC_DISPNAME, HPC_STATUS)"
            MySqlStr += "                Values"
            MySqlStr += "       (4, 'CLINICAL_IMPRESSION', 'Clinical Impression', 'Y')"
            objCommand.CommandText = MySqlStr
            objCommand.ExecuteNonQuery()

            MySqlStr = "    Insert into HISTOPATHOENTRY_SETTING"
            MySqlStr += "       (HP_SLNO, HPC_REALNAME, HPC_DISPNAME, HPC_STATUS)"
            MySqlStr += "                Values"
            MySqlStr += "       (3, 'CLINICAL_HISTORY', 'Clinical History', 'Y')"
            objCommand.CommandText = MySqlStr
            objCommand.ExecuteNonQuery()

            MySqlStr = "    Insert into HISTOPATHOENTRY_SETTING"
            MySqlStr += "       (HP_SLNO, HPC_REALNAME, HPC_DISPNAME, HPC_STATUS)"
            MySqlStr += "                Values"
            MySqlStr += "       (2, 'SITE/TYPE_SPECIMEN', 'Site/Type Of Specimen', 'Y')"
            objCommand.CommandText = MySqlStr
            objCommand.ExecuteNonQuery()

            MySqlStr = "    Insert into HISTOPATHOENTRY_SETTING"
            MySqlStr += "       (HP_SLNO, HPC_REALNAME, HPC_DISPNAME, HPC_STATUS)"
            MySqlStr += "                Values"
            MySqlStr += "       (1, 'NO_OF_SPECIMEN', 'No. Of Specimen', 'Y')"
            MySqlStr += "    "
            objCommand.CommandText = MySqlStr
            objCommand.ExecuteNonQuery()

            ' Commits before rereading, because GetHistopathologySettings opens its own connection
            ' and sees only committed rows.
            objTransaction.Commit()
            Return GetHistopathologySettings()
        Catch ex As Exception
            ' Removes any rows inserted before the failing one, so the table is left as it was.
            objTransaction.Rollback()
            SettingsGen.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            objConnection.Close()
            objCommand.Dispose()
            objConnection.Dispose()
        End Try
    End Function
End Class
