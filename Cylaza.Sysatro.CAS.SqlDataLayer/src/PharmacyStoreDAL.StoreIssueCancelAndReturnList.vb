' Data-access routines for cancelling store issues and listing purchase returns, all run as Oracle
' SQL through OleDb with positional "?" parameters, so every parameter must be added in the order
' its placeholder appears in the text. The read functions share one pattern: set the connection
' string on the class-level connection and command, open, run one query, load the reader into a
' DataTable, log and return Nothing on any exception, and dispose both objects in Finally.
' CancelIssuetoStore works on its own connection inside one transaction, flagging the issue
' cancelled, writing an audit row and reopening the linked request before it commits.
Imports System.Data.OleDb
Imports Cylaza.Sysatro.CAS.Core
Imports System.Web

Partial Public Class PharmacyStoreDAL

#Region "Store Issue Cancel"

    ''' <summary>
    ''' Returns every line of one store issue plus the lines of its originating request that were
    ''' never issued, as one table. Rows from the second half of the union carry blanks, zeros or
    ''' nulls in the issue-side columns, and 'N' in SIC_CANCEL and SIC_UOMTYPE, which is how a
    ''' caller can tell them apart. Returns Nothing if the query fails.
    ''' </summary>
    Public Function GetStoreIssueDetailsFromRequest(ByVal SicSlno As String, Optional ByVal ST_CODE As String = "") As DataTable
        Dim strSql As String = ""
        Dim _DtReq As New DataTable
        Try
            ' The class-level connection and command are reconfigured on every call because
            ' Finally disposes them at the end of each call.
            _sqlCon.ConnectionString = _appSetting.GetConnectionString
            _sqlCon.Open()
            _OleDbCommand.Connection = _sqlCon

            ' The column list of this first branch must match the second branch in count and
            ' order, because UNION ALL pairs columns by position; any column added here needs a
            ' matching literal or expression below.
            strSql = "SELECT SISMEDMAST.SI_NO, "
            strSql = strSql & "  SISMEDMAST.SIC_SLNO, "
            strSql = strSql & "  SISMEDMAST.OU_CODE, "
            strSql = strSql & "  SISMEDMAST.SR_NO, "
            strSql = strSql & "  SISMEDMAST.SIC_ISSUEDBY, "
            strSql = strSql & "  SISMEDMAST.SIC_RECVDBY, "
            strSql = strSql & "  SISMEDMAST.SIN_AMOUNT, "
            ' The requested item (REQITCODE) and the issued item (ISSITCODE) are read from the
            ' issue link table separately, so a line can show a different item issued against the
            ' one requested.
            strSql = strSql & "  STRMEDISSUEDETL.IT_CODE REQITCODE, STRMEDISSUEDETL.SMC_ISSITCODE ISSITCODE, "
            strSql = strSql & "  SISMEDDETL.ITC_BATCHNO, "
            strSql = strSql & "  SISMEDDETL.ITC_DOCNO, "
            strSql = strSql & "  SISMEDDETL.ITC_DOCTYPE, "
            strSql = strSql & "  SISMEDDETL.ITC_MRPTYPE, "
            strSql = strSql & "  SISMEDDETL.ITC_PURTYPE, "
            strSql = strSql & "  SISMEDDETL.ITC_SLNO, "
            strSql = strSql & "  SISMEDDETL.ITD_DOCDT ITD_DOCDT, "
            strSql = strSql & "  SISMEDDETL.ITN_MRP, "
            strSql = strSql & "  SISMEDDETL.ITD_EXPDATE ITD_EXPDATE, "
            strSql = strSql & "  SISMEDDETL.ITN_ORIGINALMRP, "
            strSql = strSql & "  SISMEDDETL.ITN_PACK, "
            strSql = strSql & "  SISMEDDETL.ITN_PRATE, "
            strSql = strSql & "  SISMEDDETL.ITN_STRIP, "
            ' Derived box quantity: strip times pack, e.g. ITN_STRIP 10 and ITN_PACK 2 give
            ' QtyInBox 20.
            strSql = strSql & "  SISMEDDETL.ITN_STRIP * SISMEDDETL.ITN_PACK QtyInBox, "
            strSql = strSql & "  SISMEDDETL.PDN_BARCODE, "
            strSql = strSql & "  SISMEDDETL.SIN_QOH, "
            strSql = strSql & "  SISMEDDETL.SIN_QTY, "
            strSql = strSql & "  SISMEDDETL.SIN_STQOH, "
            strSql = strSql & "  SISMEDDETL.TX_CODE, "
            strSql = strSql & "  SISMEDDETL.SU_CODE, "
            strSql = strSql & "  SISMEDDETL.SIN_BCLQOH, "
            strSql = strSql & "  SISMEDDETL.SIN_BCQOH, "
            strSql = strSql & "  SISMEDDETL.SIN_LQOH, "
            strSql = strSql & "  OUTLET.OUC_DESC, "
            strSql = strSql & "  M1.ITC_DESC REQITEM, "
            strSql = strSql & "  M1.ITC_ALIAS REQITALIAS, "
            strSql = strSql & "  M2.ITC_DESC ISSITEM, "
            strSql = strSql & "  M2.ITC_ALIAS ISSITALIAS, "
            strSql = strSql & "  SISMEDMAST.SID_DATE SID_DATE, "
            strSql = strSql & "  SISMEDMAST.SIC_MANINNO, "
            strSql = strSql & "  SISMEDMAST.SRD_DATE SRD_DATE, "
            ' Scalar subquery turns the serial stored in the issue's SR_NO into the request's own
            ' SR_NO, returned as ReqNo.
            strSql = strSql & "  (SELECT STRMEDMAST.SR_NO "
            strSql = strSql & "  FROM STRMEDMAST "
            strSql = strSql & "  WHERE SISMEDMAST.SR_NO=STRMEDMAST.SRC_SLNO(+) "
            strSql = strSql & "  ) ReqNo, "
            ' Stock on hand of the issued item at the store selected by the ST_CODE filter further
            ' down.
            strSql = strSql & "  PSTMEDDETL.ITN_QOH Qoh, "
            ' A null cancel flag is reported as 'N', so callers only ever see 'Y' or 'N'.
            strSql = strSql & "  NVL(SISMEDMAST.SIC_CANCEL,'N') SIC_CANCEL, "
            strSql = strSql & "  SISMEDMAST.SIC_DESTSTCODE, "
            strSql = strSql & "  SISMEDMAST.SIC_DESTMHCODE, "
            ' Looks up the name of the destination store for the issue.
            strSql = strSql & "  (SELECT PSC_DESC "
            strSql = strSql & "  FROM PSTPARAM "
            strSql = strSql & "  WHERE PSTPARAM.ST_CODE=SISMEDMAST.SIC_DESTSTCODE "
            strSql = strSql & "  ) STNAME, "
            strSql = strSql & "  NVL(SISMEDDETL.SIC_UOMTYPE,'N') SIC_UOMTYPE, "
            ' When no UOM quantity was stored, the plain issued quantity is reported instead, so
            ' SIN_UOMQTY is only null when both are null.
            strSql = strSql & "  NVL(SISMEDDETL.SIN_UOMQTY,SISMEDDETL.SIN_QTY) SIN_UOMQTY,(SISMEDDETL.SIN_ORDER)SIN_ORDER "
            strSql = strSql & "FROM SISMEDMAST, "
            strSql = strSql & "  SISMEDDETL, "
            strSql = strSql & "  OUTLET, "
            strSql = strSql & "  MEDDESC M1,MEDDESC M2, "
            strSql = strSql & "  PSTMEDDETL,STRMEDISSUEDETL "
            ' Outlet is outer-joined so issues without a matching outlet still return rows; the
            ' item lookups M1 and M2 are inner joins, so a line whose requested or issued item is
            ' missing from MEDDESC is dropped.
            strSql = strSql & " WHERE SISMEDMAST.SIC_SLNO = SISMEDDETL.SIC_SLNO "
            strSql = strSql & "AND SISMEDMAST.OU_CODE    = OUTLET.OU_CODE(+) "
            strSql = strSql & "AND M1.IT_CODE       = STRMEDISSUEDETL.IT_CODE "
            strSql = strSql & "AND M2.IT_CODE       = STRMEDISSUEDETL.SMC_ISSITCODE "

            strSql = strSql & "AND SISMEDMAST.SIC_SLNO = ?  "

            strSql = strSql & "AND PSTMEDDETL.IT_CODE    = SISMEDDETL.IT_CODE "
            ' With the default empty ST_CODE the placeholder reaches Oracle as an empty string,
            ' which Oracle treats as null, so NVL falls back to the issue's own store for the
            ' stock lookup.
            strSql = strSql & "AND PSTMEDDETL.ST_CODE = NVL(?, SISMEDMAST.ST_CODE) "
            strSql = strSql & "AND STRMEDISSUEDETL.SIC_SLNO=SISMEDDETL.SIC_SLNO "
            strSql = strSql & "AND STRMEDISSUEDETL.src_slno   =SISMEDMAST.sr_no "
            strSql = strSql & "AND STRMEDISSUEDETL.SMC_ISSITCODE=SISMEDDETL.IT_CODE "
            ' Second branch: lines of the request that this issue was raised against.
            strSql = strSql & "UNION ALL "
            ' Issue-only columns are filled with typed placeholders so each position lines up with
            ' the first branch.
            strSql = strSql & "SELECT '' SI_NO, "
            strSql = strSql & "  '' SIC_SLNO, "
            strSql = strSql & "  STRMEDMAST.OU_CODE, "
            strSql = strSql & "  STRMEDMAST.SRC_SLNO, "
            strSql = strSql & "  '' SIC_ISSUEDBY, "
            strSql = strSql & "  '' SIC_RECVDBY, "
            strSql = strSql & "  0 SIN_AMOUNT, "
            strSql = strSql & " STRMEDDETL.IT_CODE REQITCODE, '' ISSITCODE,"
            strSql = strSql & "  '' ITC_BATCHNO, "
            strSql = strSql & "  '' ITC_DOCNO, "
            strSql = strSql & "  '' ITC_DOCTYPE, "
            strSql = strSql & "  MEDDESC.ITC_MRPTYPE, "
            strSql = strSql & "  MEDDESC.ITC_PURTYPE, "
            strSql = strSql & "  '' ITC_SLNO, "
            strSql = strSql & "  null ITD_DOCDT, "
            strSql = strSql & "  0 ITN_MRP, "
            strSql = strSql & "  null ITD_EXPDATE, "
            strSql = strSql & "  0 ITN_ORIGINALMRP, "
            strSql = strSql & "  MEDDESC.ITN_PACK, "
            strSql = strSql & "  0 ITN_PRATE, "
            strSql = strSql & "  MEDDESC.ITN_STRIP, "
            strSql = strSql & "  MEDDESC.ITN_STRIP * MEDDESC.ITN_PACK QtyInBox, "
            strSql = strSql & "  0 PDN_BARCODE, "
            strSql = strSql & "  STRMEDDETL.SRN_QOH, "
            strSql = strSql & "  0 SIN_QTY, "
            strSql = strSql & "  0 SIN_STQOH, "
            strSql = strSql & "  '' TX_CODE, "
            strSql = strSql & "  '' SU_CODE, "
            strSql = strSql & "  0 SIN_BCLQOH, "
            strSql = strSql & "  0 SIN_BCQOH, "
            strSql = strSql & "  0 SIN_LQOH, "
            strSql = strSql & "  OUTLET.OUC_DESC, "
            strSql = strSql & "  MEDDESC.ITC_DESC REQITEM, "
            strSql = strSql & "  MEDDESC.ITC_ALIAS REQITALIAS, "
            strSql = strSql & "  '' ISSITEM, "
            strSql = strSql & "  '' ISSITALIAS, "
            strSql = strSql & "  null SID_DATE, "
            strSql = strSql & "  '' SIC_MANINNO, "
            strSql = strSql & "  null SRD_DATE, "
            strSql = strSql & "  STRMEDMAST.SR_NO ReqNo, "
            ' Stock on hand here comes from the request's own store, not from the ST_CODE
            ' argument.
            strSql = strSql & "  (SELECT PSTMEDDETL.ITN_QOH FROM PSTMEDDETL WHERE PSTMEDDETL.IT_CODE=STRMEDDETL.IT_CODE AND PSTMEDDETL.ST_CODE=STRMEDMAST.ST_CODE) Qoh, "
            strSql = strSql & "  'N' SIC_CANCEL, "
            strSql = strSql & "  '' SIC_DESTSTCODE, "
            strSql = strSql & "  '' SIC_DESTMHCODE, "
            strSql = strSql & "  '' STNAME, "
            strSql = strSql & "  'N' SIC_UOMTYPE, "
            strSql = strSql & "  0 SIN_UOMQTY,(STRMEDDETL.SRN_ORDER)SIN_ORDER "
            strSql = strSql & "FROM MEDDESC , "
            strSql = strSql & "  STRMEDMAST, "
            strSql = strSql & "  STRMEDDETL, "
            strSql = strSql & "  MEDCATEGORY, "
            strSql = strSql & "  OUTLET "
            ' Request master is outer-joined to its details, but the later inner join to MEDDESC
            ' and the filters on STRMEDDETL mean only request lines with a known item survive.
            strSql = strSql & "WHERE STRMEDMAST.SRC_SLNO =STRMEDDETL.SRC_SLNO(+) "
            strSql = strSql & "AND STRMEDMAST.OU_CODE    = OUTLET.OU_CODE(+) "
            strSql = strSql & "AND STRMEDDETL.IT_CODE    =MEDDESC.IT_CODE "
            strSql = strSql & "AND MEDDESC.MC_CODE       =MEDCATEGORY.MC_CODE "
            ' Restricts to the single request whose serial the issue stores in SR_NO; the subquery
            ' must return at most one row or the query fails.
            strSql = strSql & "AND strmeddetl.src_slno   = "

            strSql = strSql & "  (SELECT sr_no FROM SISMEDMAST WHERE  SISMEDMAST.SIC_SLNO = ?  "

            strSql = strSql & "  ) "
            ' Excludes request items that already have a link row in the issue link table for this
            ' request.
            strSql = strSql & "AND strmeddetl.IT_CODE NOT IN "
            strSql = strSql & "(SELECT STRMEDISSUEDETL.IT_CODE "
            strSql = strSql & "FROM STRMEDISSUEDETL "
            strSql = strSql & "WHERE STRMEDISSUEDETL.SRC_SLNO   =STRMEDMAST.SRC_SLNO "
            strSql = strSql & ") "
            ' Also excludes request items that appear on any issue detail line tied to this
            ' request, so an item issued under any issue is not listed as outstanding.
            strSql = strSql & "AND strmeddetl.IT_CODE NOT IN "
            strSql = strSql & "(SELECT SISMEDDETL.IT_CODE "
            strSql = strSql & "FROM SISMEDDETL "
            strSql = strSql & "WHERE SISMEDDETL.SR_NO =STRMEDMAST.SRC_SLNO "
            strSql = strSql & ")"

            _OleDbCommand.CommandText = strSql
            _OleDbCommand.Parameters.Clear()
            ' Three placeholders, bound strictly by position: issue serial (first branch), store
            ' code (first branch's NVL), then issue serial again (second branch's subquery). A
            ' null argument is sent as an empty string.
            _OleDbCommand.Parameters.AddWithValue("?", If(SicSlno, ""))
            _OleDbCommand.Parameters.AddWithValue("?", If(ST_CODE, ""))
            _OleDbCommand.Parameters.AddWithValue("?", If(SicSlno, ""))
            Using _sdr As OleDbDataReader = _OleDbCommand.ExecuteReader
                ' DataTable.Load builds the columns from the reader's schema, so the SQL aliases
                ' become the column names callers use.
                _DtReq.Load(_sdr)
            End Using
            Return _DtReq

        Catch ex As Exception
            ' Logs the class, method, message and request URL of the failing call; the method then
            ' returns Nothing instead of rethrowing.
            _appSetting.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            ' Runs after both the successful Return and the Catch, so the shared objects are
            ' released on every path.
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Cancels one store issue if none of its detail lines is marked. The result is an Object: True
    ''' on commit, the text "Store Issue Already Marked" when marked lines exist, or False after a
    ''' rollback on any exception.
    ''' </summary>
    Public Function CancelIssuetoStore(ByVal SicSlno As String, ByVal StCode As String, ByVal SRNo As String, Optional ByVal reason As String = "") As Object
        Dim _OleDbTrans As OleDbTransaction
        Dim _LocalAppSetting As New AppSettings()

        ' Local connection and command shadow the class-level ones, so this transaction is kept
        ' separate from the shared objects the read functions dispose.
        Dim _sqlCon As New OleDbConnection()
        Dim _OleCmd As New OleDbCommand()

        Dim ExistMark As Integer = 0
        Dim Strsql, StrLog, StrAppMedcode As String
        Strsql = ""
        StrLog = ""
        StrAppMedcode = ""

        Dim ItQoh As Decimal = 0

        Dim AdmReturn As Integer = 0

        Try
            With _sqlCon
                .ConnectionString = _LocalAppSetting.GetConnectionString()
                .Open()
            End With
            With _OleCmd
                .Connection = _sqlCon
            End With

            ' Every statement from here to the commit runs in this transaction, so a failure at
            ' any step rolls back the cancel flags, the audit row and the request reopen together.
            _OleDbTrans = _sqlCon.BeginTransaction()
            _OleCmd.Transaction = _OleDbTrans

            ' Counts detail lines already flagged SIC_MARK = 'Y'; any such line blocks the
            ' cancellation.
            Strsql = " SELECT COUNT ( * ) " & _
                     " FROM SISMEDDETL" & _
                     " WHERE SIC_SLNO = ? AND SIC_MARK ='Y' "

            _OleCmd.CommandText = Strsql
            _OleCmd.Parameters.Clear()
            _OleCmd.Parameters.AddWithValue("?", If(SicSlno, ""))
            Dim ExistCount = _OleCmd.ExecuteScalar()

            ' With zero marked lines the cancel goes ahead; otherwise nothing is written and the
            ' open transaction is left uncommitted when the connection is disposed.
            If ExistCount = 0 Then
                ' Cancel flag is set on the master, the detail lines and the link rows in turn,
                ' all keyed by the same issue serial.
                Strsql = " UPDATE SISMEDMAST "

                Strsql = Strsql & "   SET SIC_CANCEL = 'Y' "
                Strsql = Strsql & " WHERE SIC_SLNO = ? "
                _OleCmd.CommandText = Strsql
                _OleCmd.Parameters.Clear()
                _OleCmd.Parameters.AddWithValue("?", If(SicSlno, ""))
                Dim k = _OleCmd.ExecuteNonQuery()

                Strsql = " UPDATE SISMEDDETL "
                Strsql = Strsql & "   SET SIC_CANCEL = 'Y' "
                Strsql = Strsql & " WHERE SIC_SLNO = ? "
                _OleCmd.CommandText = Strsql
                _OleCmd.Parameters.Clear()
                _OleCmd.Parameters.AddWithValue("?", If(SicSlno, ""))
                Dim p = _OleCmd.ExecuteNonQuery()

                Strsql = " UPDATE STRMEDISSUEDETL "
                Strsql = Strsql & "   SET SIC_CANCEL = 'Y' "
                Strsql = Strsql & " WHERE SIC_SLNO = ? "
                _OleCmd.CommandText = Strsql
                _OleCmd.Parameters.Clear()
                _OleCmd.Parameters.AddWithValue("?", If(SicSlno, ""))
                Dim o = _OleCmd.ExecuteNonQuery()

                ' Re-reads the issue to build the audit text; only the first distinct header row
                ' is used, so an issue that returns no rows raises an exception here and rolls
                ' everything back.
                Dim _table = GetStoreIssueDetails(SicSlno, StCode)
                Dim _DtView As New DataView(_table)
                ' ToTable with distinct True keeps only the listed header columns and collapses
                ' the per-line rows into unique header rows.
                Dim _StoreIssueHead As DataTable = _DtView.ToTable(True, "SI_NO", "SIC_ISSUEDBY", "SIC_RECVDBY", "SIN_AMOUNT", "OUC_DESC", "SID_DATE", "SIC_MANINNO", "SRD_DATE", "OU_CODE")
                Dim SINo As Object = _StoreIssueHead.Rows(0)("SI_NO")
                Dim SINAmount As Object = _StoreIssueHead.Rows(0)("SIN_AMOUNT")
                Dim SICOuName As Object = _StoreIssueHead.Rows(0)("OUC_DESC")

                ' Finds the store record for StCode within the stores of the head office held in
                ' session; the first match supplies the store name, and no match raises an
                ' exception that rolls back.
                Dim StoreDetails As DataRow() = GetStore(CStr(HttpContext.Current.Session("HoCode")), "", "", "").Select("[ST_CODE]='" + StCode + "'")

                Dim StoreName As Object = StoreDetails(0)("PSC_DESC")
                Dim SITDate As Object = _StoreIssueHead.Rows(0)("SID_DATE")

                Dim _clsDbFunctions As New ClassDbFunctions
                ' Calls a stored procedure with the current date and store code inside the same
                ' transaction.
                Strsql = " BEGIN  PST_PROCESSDATE(Sysdate,?); END; "
                _OleCmd.CommandText = Strsql
                _OleCmd.Parameters.Clear()
                _OleCmd.Parameters.AddWithValue("?", If(StCode, ""))
                _OleCmd.ExecuteNonQuery()

                ' Audit text is outlet, amount and store, e.g. outlet OPD, amount 250 and store
                ' Central give "(OPD)250(Central)".
                StrLog = "(" & SICOuName & ")" & SINAmount & "(" & StoreName & ")"


                'INSERT INTO APPLOG TABLE
                Strsql = " INSERT INTO APPLOG (APC_MODULE, "
                Strsql = Strsql & "                    APD_DATE, "
                Strsql = Strsql & "                    APC_DOCNO, "
                Strsql = Strsql & "                    APD_DOCDATE, "
                Strsql = Strsql & "                    APC_TYPE, "
                Strsql = Strsql & "                    APC_BEFORE, "
                Strsql = Strsql & "                    APC_ACTION, "
                Strsql = Strsql & "                    APC_AFTER, "
                Strsql = Strsql & "                    PT_NO, "
                Strsql = Strsql & "                    US_CODE, "
                Strsql = Strsql & "                    APC_REASON, "
                Strsql = Strsql & "                    CREATED_US_CODE, "
                Strsql = Strsql & "                    apc_mhcode, "
                Strsql = Strsql & "                    apc_machine, "
                Strsql = Strsql & "                    apc_osuser, "
                Strsql = Strsql & "                    apc_modulefrom) "
                Strsql = Strsql & "     VALUES ('PS', "
                Strsql = Strsql & "             SYSDATE, "
                Strsql = Strsql & "             ?, "
                ' Document date is formatted as dd/MM/yyyy text and parsed back by TO_DATE with
                ' the same mask, so both formats must stay identical.
                Strsql = Strsql & "             TO_DATE('" & New ClassDbFunctions().GetDateString(SITDate, "dd/MM/yyyy") & "','dd/MM/yyyy'), "
                Strsql = Strsql & "             'STORE ISSUE', "
                Strsql = Strsql & "             ?, "
                Strsql = Strsql & "             'C', "
                Strsql = Strsql & "             ?, "
                Strsql = Strsql & "             ?, "
                Strsql = Strsql & "             ?, "
                Strsql = Strsql & "             ?,"
                Strsql = Strsql & "             ?, "
                Strsql = Strsql & "             ?, "
                Strsql = Strsql & "             ?, "
                Strsql = Strsql & "             ?, "
                ' The application version is written into the last column as literal text.
                Strsql = Strsql & "               'Store Ver. " & _LocalAppSetting.GetVersionNumber().ToString() & "'"
                Strsql = Strsql & "               )"
                _OleCmd.CommandText = Strsql
                _OleCmd.Parameters.Clear()
                ' Ten parameters bind in placeholder order: document number, before text, after
                ' text, PT_NO, user, reason, creating user, head office code, client IP, OS user.
                ' The issue number fills both the document number and PT_NO, and the same audit
                ' text fills before and after.
                _OleCmd.Parameters.AddWithValue("?", SINo)
                _OleCmd.Parameters.AddWithValue("?", StrLog)
                _OleCmd.Parameters.AddWithValue("?", StrLog)
                _OleCmd.Parameters.AddWithValue("?", SINo)
                ' Current user code from session; a missing value becomes an empty string.
                _OleCmd.Parameters.AddWithValue("?", If(CStr(HttpContext.Current.Session("UserCode")), ""))
                ' A reason that is empty or only spaces is stored as an empty string.
                _OleCmd.Parameters.AddWithValue("?", IIf(Len(Trim(reason)) > 0, reason, ""))
                _OleCmd.Parameters.AddWithValue("?", If(CStr(HttpContext.Current.Session("UserCode")), ""))
                _OleCmd.Parameters.AddWithValue("?", If(CStr(HttpContext.Current.Session("HoCode")), ""))
                ' The client IP address fills the machine column.
                _OleCmd.Parameters.AddWithValue("?", If(_LocalAppSetting.GetClientIPAddress(), ""))
                ' Environment.UserName is the account of the process running this code, not the
                ' web user.
                _OleCmd.Parameters.AddWithValue("?", If(Environment.UserName, ""))
                _OleCmd.ExecuteNonQuery()

                ' Reopens the originating request by setting its close flag to 'N', so its lines
                ' can be issued again.
                Strsql = " UPDATE STRMEDMAST "
                Strsql = Strsql & "   SET SRC_CLOSE = 'N' "
                Strsql = Strsql & " WHERE SRC_SLNO = ? "
                _OleCmd.CommandText = Strsql
                _OleCmd.Parameters.Clear()
                _OleCmd.Parameters.AddWithValue("?", If(SRNo, ""))
                _OleCmd.ExecuteNonQuery()

                ' Commit comes only after all writes succeed; the connection is then closed before
                ' returning True.
                _OleDbTrans.Commit()
                _sqlCon.Close()
                Return True
            Else
                ' This return skips the commit, so none of the pending work is kept.
                Return "Store Issue Already Marked"
            End If
        Catch ex As Exception
            ' The transaction is rolled back only when it was actually started; the error is
            ' logged and False returned.
            If _OleDbTrans IsNot Nothing Then _OleDbTrans.Rollback()
            _LocalAppSetting.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            _OleCmd.Dispose()
            _sqlCon.Dispose()
        End Try

    End Function
#End Region

#Region "Purchase Return"
    ''' <summary>
    ''' Lists purchase return headers for one store between two dates, optionally limited to returns
    ''' containing one item. Returns Nothing if the query fails.
    ''' </summary>
    Public Function GetPurchaseReturnList(ByVal StoreCode As String, ByVal fromDate As Date, ByVal toDate As Date, Optional ByVal _ItCode As String = "") As DataTable
        Dim _dt As New DataTable
        Dim strSql As String = ""

        Dim _clsDbFunctions As New ClassDbFunctions
        Try
            _sqlCon.ConnectionString = _appSetting.GetConnectionString
            _sqlCon.Open()
            _OleDbCommand.Connection = _sqlCon
            _OleDbCommand.Parameters.Clear()

            ' DISTINCT is needed because the outer join to the detail table yields one row per
            ' return line; every selected column is header-level, so duplicates collapse back to
            ' one row per return.
            strSql = "   SELECT DISTINCT PURETMAST.PR_NO, "
            strSql = strSql & "         PURETMAST.PRD_DATE, "
            strSql = strSql & "         PURETMAST.SU_CODE, "
            strSql = strSql & "         PURETMAST.PRC_TYPE, "
            strSql = strSql & "         PURETMAST.PRC_BILLNO, "
            strSql = strSql & "         PURETMAST.PRN_AMOUNT, "
            strSql = strSql & "         PURETMAST.PRN_TAX, "
            ' Net amount is amount plus tax, e.g. 1000 and 50 give 1050.
            strSql = strSql & "   (PURETMAST.PRN_AMOUNT+ PURETMAST.PRN_TAX) NETAMOUNT, "
            strSql = strSql & "         NVL(PURETMAST.PRC_CANCEL,'N')PRC_CANCEL,"
            strSql = strSql & "         PURETMAST.PRC_SLNO, "
            strSql = strSql & "         SUPPLIER.SUC_NAME, "
            strSql = strSql & "         users.usc_name "
            strSql = strSql & "    FROM PURETMAST, SUPPLIER, users,PURETDETL "
            ' Supplier and user are outer-joined, so returns without a matching supplier or user
            ' still appear with blank names.
            strSql = strSql & "   WHERE     (SUPPLIER.SU_CODE(+) = PURETMAST.SU_CODE) "
            strSql = strSql & "         AND  PURETMAST.PRC_SLNO = PURETDETL.PRC_SLNO(+) "
            strSql = strSql & "         AND (users.us_CODE(+) = PURETMAST.us_CODE) "
            strSql = strSql & "         AND PURETMAST.ST_CODE = ? "
            ' Each parameter is added right after its placeholder is appended, keeping positional
            ' order correct whether or not the item filter is used.
            _OleDbCommand.Parameters.AddWithValue("?", If(StoreCode, ""))

            ' The item filter is added only for a non-blank code; with it, only returns that have
            ' a line for that item are listed.
            If _ItCode.Trim.Length > 0 Then
                strSql = strSql & "         AND PURETDETL.IT_CODE = ? "
                _OleDbCommand.Parameters.AddWithValue("?", _ItCode)
            End If

            ' The range covers whole days: from 00:00:00 on the start date to 23:59:59 on the end
            ' date, so equal dates select that single full day.
            strSql = strSql & "         AND PURETMAST.PRD_DATE >= TO_DATE ('" & _clsDbFunctions.GetDateString(fromDate, "dd/MM/yyyy") & " 00:00:00', 'dd/MM/yyyy hh24:mi:ss') "
            strSql = strSql & "         AND PURETMAST.PRD_DATE <= TO_DATE ('" & _clsDbFunctions.GetDateString(toDate, "dd/MM/yyyy") & " 23:59:59', 'dd/MM/yyyy hh24:mi:ss') "

            ' Newest returns first, then by return number within the same date.
            strSql = strSql & "ORDER BY PURETMAST.PRD_DATE DESC, PURETMAST.PR_NO "

            _OleDbCommand.CommandText = strSql
            Using _sdr As OleDbDataReader = _OleDbCommand.ExecuteReader
                _dt.Load(_sdr)
            End Using


            Return _dt
        Catch ex As Exception
            _appSetting.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try

    End Function
    ''' <summary>
    ''' Returns the line items of one purchase return, identified by its serial, with item
    ''' description, HSN code and unit alias. Returns Nothing if the query fails.
    ''' </summary>
    Public Function GetPurchaseReturnDetails(ByVal PurSlNo As String) As DataTable
        Dim _dt As New DataTable
        Dim strSql As String = ""

        Try
            _sqlCon.ConnectionString = _appSetting.GetConnectionString
            _sqlCon.Open()
            _OleDbCommand.Connection = _sqlCon

            strSql = " SELECT PURETDETL.IT_CODE, PRC_RETTYPE, "
            strSql = strSql & "       PURETDETL.ITC_BATCHNO, "
            strSql = strSql & "       PURETDETL.PRN_QTY, "
            strSql = strSql & "       PURETDETL.PRN_FREE, "
            strSql = strSql & "       PURETDETL.ITC_PURTYPE, "
            strSql = strSql & "       PURETDETL.ITN_PRATE, "
            strSql = strSql & "       PURETDETL.PRN_TAXPER, "
            strSql = strSql & "       PURETDETL.PRN_TAXAMT, "
            strSql = strSql & "       PURETDETL.PRC_SLNO, "
            strSql = strSql & "       PURETDETL.PRD_DATE, "
            strSql = strSql & "       PURETDETL.PR_NO, "
            strSql = strSql & "       PURETDETL.ITC_DOCTYPE, "
            strSql = strSql & "       PURETDETL.ITN_ACTMRP, "
            strSql = strSql & "       PURETDETL.ITN_MRP, "
            strSql = strSql & "       PURETDETL.ITD_DOCDT, "
            strSql = strSql & "       PURETDETL.ITC_DOCNO, "
            strSql = strSql & "       PURETDETL.ITC_MRPTYPE, "
            strSql = strSql & "       PURETDETL.ITN_STRIP, "
            strSql = strSql & "       PURETDETL.ITC_SLNO, "
            strSql = strSql & "       PURETDETL.MCC_STOCKABLE, "
            ' A null batch-required flag is reported as 'Y'.
            strSql = strSql & "       NVL(PURETDETL.MCC_BATCHRQD,'Y')MCC_BATCHRQD, "
            strSql = strSql & "       PURETDETL.ITD_EXPDATE, "
            strSql = strSql & "       PURETDETL.PRN_QOH, "
            strSql = strSql & "       PURETDETL.PRN_AMOUNT, "
            strSql = strSql & "       PURETDETL.PRC_CANCEL, "
            strSql = strSql & "       PURETDETL.SU_CODE, "
            strSql = strSql & "       PURETDETL.ITN_PACK, "
            strSql = strSql & "       PURETDETL.TX_CODE, "
            strSql = strSql & "       PURETDETL.TXN_SALPER, "
            strSql = strSql & "       PURETDETL.ST_CODE, "
            ' Settled quantity defaults to 0; the expiry date is also given as dd/mm/yyyy text and
            ' the batch number under a second alias.
            strSql = strSql & "       NVL (PURETDETL.PRN_SETTQTY, 0) PRN_SETTQTY, to_char(itd_expdate,'dd/mm/yyyy') expirydate, itc_batchno batchnumber, "
            strSql = strSql & "       PURETDETL.ITN_ORIGINALMRP, "
            ' IGST is 'Y' only when a non-zero IGST amount exists; the three tax percentages
            ' default to 0.
            strSql = strSql & "       PDN_BARCODE,  DECODE(NVL(PRN_IGSTAMT,0),0,'N', 'Y') IGST, NVL(PRN_IGSTPER,0) PRN_IGSTPER, NVL(PRN_CGSTPER,0) PRN_CGSTPER, NVL(PRN_SGSTPER,0) PRN_SGSTPER, "
            ' PRN_CGSTAMT carries the IGST amount when one exists, otherwise the CGST amount: IGST
            ' 18 with CGST 9 gives 18 and flag 'Y', while IGST null with CGST 9 gives 9 and flag
            ' 'N'.
            strSql = strSql & "       PURETDETL.prc_mhcode, DECODE(NVL(PRN_IGSTAMT,0),0,NVL(PRN_CGSTAMT,0), PRN_IGSTAMT) PRN_CGSTAMT, NVL(PRN_SGSTAMT,0) PRN_SGSTAMT,  "
            strSql = strSql & "       'N' samesupp,  MEDDESC.ITC_DESC, MEDDESC.ITC_HSNCODE,UOM.UNC_ALIAS "
            strSql = strSql & "  FROM PURETDETL,MEDDESC,UOM "
            ' MEDDESC is an inner join, so lines whose item has no description row are left out;
            ' UOM is outer-joined, so a missing unit only blanks UNC_ALIAS.
            strSql = strSql & "WHERE MEDDESC.IT_CODE = PURETDETL.IT_CODE AND"
            strSql = strSql & " MEDDESC.UN_CODE=UOM.UN_CODE(+) AND "
            strSql = strSql & " (PURETDETL.PRC_SLNO = ?) "


            _OleDbCommand.CommandText = strSql
            _OleDbCommand.Parameters.Clear()
            ' The single placeholder is the return serial; null is sent as an empty string.
            _OleDbCommand.Parameters.AddWithValue("?", If(PurSlNo, ""))
            Using _sdr As OleDbDataReader = _OleDbCommand.ExecuteReader
                _dt.Load(_sdr)
            End Using


            Return _dt
        Catch ex As Exception
            _appSetting.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try

    End Function

#End Region

End Class
