' Reads and writes procedure refunds against the receipt tables over OleDb. The lookups find an
' original receipt by bill number, BL code, day and the session's HoCode, then list its detail
' lines that still have a refundable balance. SaveProcedureBillRefund writes one REFUNDRECEIPTMAST
' header and one REFUNDRECEIPTDETL row per line in a single transaction and may call DISC_CHECK.
' The other readers search saved refunds by day and filters, or load one refund's header and lines
' for display and printing; CA_RefundBillCancel flags a refund's header and lines with 'C'. Every
' method opens and disposes its own connection and binds values positionally through
' AddTextParameter; readers return Nothing on failure while the two writers roll back and throw.
Imports Cylaza.Sysatro.CAS.Core
Imports System.Web

''' <summary>
''' Holds no state between calls; each method builds its SQL text and parameter list from scratch,
''' so instances can be created per request without setup.
''' </summary>
Public Class CAProcedureRefundDAL

    ''' <summary>
    ''' Finds the header of one original receipt. It matches rp_no and bl_code, keeps only rows
    ''' whose rpc_cacr is 'O', requires rpd_date to fall on the calendar day of BillDate, and limits
    ''' MH_CODE to the session's HoCode. Patient, salutation and doctor are outer-joined, so a
    ''' receipt with no matching patient or doctor still returns a row with nulls in those columns.
    ''' The result is an empty table when nothing matches, and Nothing when any step throws.
    ''' </summary>
    Public Function CA_GetPatientDetails(ByVal BillNo As String, ByVal BLCode As String, ByVal BillDate As DateTime) As DataTable
        '-----------------------------------------------
        'To Get Bill Details 
        '-----------------------------------------------
        Dim sSQL As String = ""
        Dim _dt As New DataTable
        ' AppSettings provides both the connection string and the SaveTextToFile logger used in
        ' the Catch block.
        Dim oApp As New AppSettings
        Dim OleDbCon As New OleDb.OleDbConnection
        ' The command is bound to the open connection before any parameter is added; the SQL text
        ' is attached only after every marker and value is in place.
        Dim OleCmdSelect As New OleDb.OleDbCommand
        Dim strFilter As String = ""
        Try
            OleDbCon.ConnectionString = oApp.GetConnectionString
            OleDbCon.Open()
            OleCmdSelect.Connection = OleDbCon

            sSQL = " SELECT receiptmast.pt_no, "
            sSQL += "       receiptmast.ptc_name, "
            sSQL += "       salutation.sac_alias, "
            sSQL += "       receiptmast.rpc_slno, "
            sSQL += "       receiptmast.do_code, "
            sSQL += "       receiptmast.rpc_patient, "
            ' When PTC_CRLIMITPTNO is null the column takes patient.PT_NO instead; if the outer
            ' join found no patient row, both are null and the column stays null.
            sSQL += " NVL(PTC_CRLIMITPTNO, patient.PT_NO) PTC_CRLIMITPTNO,"
            sSQL += " NVL(receiptmast.INS_SLNO, '') INS_SLNO,"
            sSQL += " NVL(receiptmast.RPN_DISAMT, '') RPN_DISAMT,"
            sSQL += "       receiptmast.cn_code, "
            sSQL += "       NVL (RPC_CANCEL, 'N') RPC_CANCEL,DOCTOR.DOC_NAME,RECEIPTMAST.INS_SLNO,RECEIPTMAST.SC_CODE "
            sSQL += "  FROM receiptmast, salutation, patient,DOCTOR "
            sSQL += " WHERE     receiptmast.rp_no = ? "
            ' Each '?' is followed at once by its AddTextParameter call, so the order of the
            ' parameters tracks the order of the markers in the text; OleDb binds them by
            ' position, never by name.
            AddTextParameter(OleCmdSelect, BillNo)
            sSQL += "       AND receiptmast.bl_code =? "
            AddTextParameter(OleCmdSelect, BLCode)
            sSQL += "       AND receiptmast.rpc_cacr = 'O' "
            ' Both ends of the day window come from the same BillDate. The time of day is dropped
            ' by the dd/MM/yyyy format, and 00:00:00 and 23:59:59 are appended. BillDate at 14:30
            ' on day D therefore gives 'D 00:00:00' to 'D 23:59:59'. The invariant culture keeps
            ' the digits and separators in the shape the TO_DATE mask expects.
            sSQL += "       AND receiptmast.rpd_date between TO_DATE ('" & BillDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00', 'dd/MM/yyyy hh24:mi:ss') "
            sSQL += "       AND TO_DATE ('" & BillDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59', 'dd/MM/yyyy hh24:mi:ss') "
            sSQL += "       AND receiptmast.pt_no = patient.pt_no(+) "
            sSQL += "       AND receiptmast.MH_CODE =? "
            ' The MH_CODE filter is read from session state. The method therefore needs a current
            ' web request with a session, and an absent HoCode value is bound as empty text by
            ' AddTextParameter.
            AddTextParameter(OleCmdSelect, HttpContext.Current.Session("HoCode"))
            sSQL += "       AND patient.sa_code = salutation.sa_code(+) "
            sSQL += "       AND RECEIPTMAST.DO_CODE=DOCTOR.DO_CODE(+) "
            OleCmdSelect.CommandText = sSQL
            ' DataTable.Load reads the whole result set; the Using block closes the reader before
            ' the connection is closed.
            Using DataReader As OleDb.OleDbDataReader = OleCmdSelect.ExecuteReader()
                _dt.Load(DataReader)
            End Using
            OleDbCon.Close()
            Return _dt

        Catch ex As Exception
            ' The log line records the class, method, exception message and the request's RawUrl.
            ' The method then returns Nothing instead of rethrowing, so callers must test for
            ' Nothing before they read the table.
            oApp.SaveTextToFile(("Method : " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " + HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name), ex, "", "")
            Return Nothing
        Finally
            ' Finally disposes the command and connection on every path, including after the
            ' Return inside Try and after a failure.
            OleCmdSelect.Dispose()
            OleDbCon.Dispose()
        End Try
    End Function


    ''' <summary>
    ''' Lists the detail lines of one receipt, chosen by rpc_slno, that still have an unrefunded
    ''' amount. Lines with a non-null opc_slno are left out. Scheme, co-payment and deduction
    ''' columns default to 'N' or 0 when null, so callers can do arithmetic on them without null
    ''' checks. Unlike CA_GetProcedureBillDetails, this query adds no procedure description or
    ''' doctor name and applies no ordering.
    ''' </summary>
    Public Function CA_GetProcedureDetails(ByVal RPCSlno As String) As System.Data.DataTable
        '-----------------------------------------------
        'To Get Bill Details for the Selected BillNo
        '-----------------------------------------------
        Dim sSQL As String = ""
        Dim _dt As New DataTable
        Dim oApp As New AppSettings
        Dim OleDbCon As New OleDb.OleDbConnection
        Dim OleCmdSelect As New OleDb.OleDbCommand
        Dim strFilter As String = ""
        Try
            OleDbCon.ConnectionString = oApp.GetConnectionString
            OleDbCon.Open()
            OleCmdSelect.Connection = OleDbCon

            ' The returned rpn_netamt is already reduced by earlier refunds. A line with net 500
            ' and rpn_refund 200 comes back as 300; a null rpn_refund counts as 0, so the full 500
            ' is shown.
            sSQL = " select (receiptdetl.rpn_netamt  -  nvl(receiptdetl.rpn_refund,0)) rpn_netamt, "
            sSQL += "receiptdetl.rpn_groamt, "
            sSQL += "receiptdetl.rpn_disper , "
            sSQL += "receiptdetl.rpn_disamt, "
            sSQL += "receiptdetl.pd_code, "
            sSQL += "receiptdetl.do_code, "
            sSQL += "receiptdetl.rpc_cnt, "
            sSQL += "receiptdetl.rpc_patient, "
            sSQL += "receiptdetl.rpc_slno, "
            sSQL += "NVL(receiptdetl.RPC_SCHEME,'N') RPC_SCHEME, "
            sSQL += "NVL(receiptdetl.RPN_COPAYMENTPER,0) RPN_COPAYMENTPER, "
            sSQL += "NVL(receiptdetl.RPN_DEDUCT,0) RPN_DEDUCT, "
            sSQL += "NVL(receiptdetl.RPN_COPAYMENT,0) RPN_COPAYMENT, "
            sSQL += "receiptmast.sc_code, "
            sSQL += "receiptmast.ins_slno, "
            sSQL += "nvl(receiptdetl.rpn_refund,0)rpn_refund, "
            sSQL += "receiptmast.rpc_slno "
            sSQL += "from receiptdetl,receiptmast "
            sSQL += "where receiptdetl.rpc_slno = ? "
            AddTextParameter(OleCmdSelect, RPCSlno)
            sSQL += "and receiptdetl.rpc_slno = receiptmast.rpc_slno  "
            sSQL += "and receiptdetl.opc_slno is null "
            ' The same subtraction, used as a filter, drops fully refunded lines: a line with net
            ' 500 and rpn_refund 500 gives 0 and is not returned.
            sSQL += "and receiptdetl.rpn_netamt -  nvl(receiptdetl.rpn_refund,0)  > 0 "
            sSQL += " "
            OleCmdSelect.CommandText = sSQL
            Using DataReader As OleDb.OleDbDataReader = OleCmdSelect.ExecuteReader()
                _dt.Load(DataReader)
            End Using
            OleDbCon.Close()
            Return _dt

        Catch ex As Exception
            oApp.SaveTextToFile(("Method : " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " + HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name), ex, "", "")
            Return Nothing
        Finally
            OleCmdSelect.Dispose()
            OleDbCon.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Writes a refund in one transaction. The header goes into REFUNDRECEIPTMAST first, then each
    ''' entry of _BillDetailsList becomes a REFUNDRECEIPTDETL row, then DISC_CHECK may run, and the
    ''' commit happens only after all of these succeed. RFC_SLNO is not generated here: the value
    ''' already on the DTO is inserted and returned, so the caller must assign it beforehand.
    ''' </summary>
    Public Function SaveProcedureBillRefund(ByVal _ProcedureRefundDto As CAProcedureRefundDto, ByVal _BillDetailsList As List(Of CAProcedureRefundDetailsDto), Optional ByVal crdLmtPntNo As String = "") As String
        '-----------------------------------------------------------------------
        'Save Procedure Bill Refund and check the Credit Limit discount
        '-----------------------------------------------------------------------
        Dim oApp As New AppSettings
        Dim oDLBill As CAProcedureRefundDetailsDto
        Dim OleDbTran As OleDb.OleDbTransaction
        Dim OleDbCon As New OleDb.OleDbConnection
        Dim OleDbComm As New OleDb.OleDbCommand

        Dim Result As String
        Dim sSQL As String = ""
        Result = ""
        Try
            OleDbCon.ConnectionString = oApp.GetConnectionString()
            OleDbCon.Open()
            OleDbComm.Connection = OleDbCon

            ' The transaction starts after the connection opens, so any failure from this point on
            ' can be undone by the rollback in Catch.
            OleDbTran = OleDbCon.BeginTransaction
            ' The command must be enlisted in the transaction; OleDb refuses to execute a command
            ' on a connection with a pending local transaction unless Command.Transaction is set.
            OleDbComm.Transaction = OleDbTran

            ' The column list and the VALUES list must line up one for one. When a column is
            ' added, both lists change at the same position, and a bound value needs its
            ' AddTextParameter call at that same point in the sequence.
            sSQL = " INSERT INTO REFUNDRECEIPTMAST (BL_CODE, "
            sSQL += "                                 RFC_CACR, "
            sSQL += "                                 RFC_SLNO, "
            sSQL += "                                 RPC_SLNO, "
            sSQL += "                                 CN_CODE, "
            sSQL += "                                 RFN_GROAMT, "
            sSQL += "                                 RFN_DISAMT, "
            sSQL += "                                 RFN_NETAMT, "
            sSQL += "                                 RFC_FINYEAR, "
            sSQL += "                                 RFC_PATIENT, "
            sSQL += "                                 RFC_CANCEL, "
            sSQL += "                                 US_CODE, "
            sSQL += "                                 RF_NO, "
            sSQL += "                                 RFD_DATE, "
            sSQL += "                                 RFC_COLLPRINT, "
            sSQL += "                                 RPN_RTTOTDEDUCT, "
            sSQL += "                                 RPN_RTTOTCOPAYMENT, "
            sSQL += "                                 RPN_RTPTPAYABLE, "
            sSQL += "                                 RPN_RTCREDIT, "
            sSQL += "                                 RFN_CASH, "
            sSQL += "                                 RFN_CHEQUE, "
            sSQL += "                                 RFC_CHQNO, "
            sSQL += "                                 RFC_ACCNO, "
            sSQL += "                                 RFC_BANKNAME, "
            sSQL += "                                 RFN_CARD, "
            sSQL += "                                 RFC_CARDNO, "
            sSQL += "                                 RFC_CARDNAME, "
            sSQL += "                                 RFC_CU_CODE, "
            sSQL += "                                 RFC_PATPAYONLY, "
            sSQL += "                                 MH_CODE) "
            sSQL += "     VALUES (?, "
            AddTextParameter(OleDbComm, _ProcedureRefundDto.BL_CODE)
            sSQL += "             ?, "
            AddTextParameter(OleDbComm, _ProcedureRefundDto.RFC_CACR)
            sSQL += "             ?, "
            AddTextParameter(OleDbComm, _ProcedureRefundDto.RFC_SLNO)
            sSQL += "             ?, "
            AddTextParameter(OleDbComm, _ProcedureRefundDto.RPC_SLNO)
            sSQL += "             ?, "
            AddTextParameter(OleDbComm, _ProcedureRefundDto.CN_CODE)
            ' The amount fields are spliced into the text as quoted literals rather than bound.
            ' They take a slot in the VALUES list but add no parameter, so the next
            ' AddTextParameter still pairs with the next '?'.
            sSQL += "             '" & _ProcedureRefundDto.RFN_GROAMT & "', "
            sSQL += "             '" & _ProcedureRefundDto.RFN_DISAMT & "', "
            sSQL += "             '" & _ProcedureRefundDto.RFN_NETAMT & "', "
            sSQL += "             ?, "
            AddTextParameter(OleDbComm, _ProcedureRefundDto.RFC_FINYEAR)
            sSQL += "             ?, "
            AddTextParameter(OleDbComm, _ProcedureRefundDto.RFC_PATIENT)
            sSQL += "             ?, "
            AddTextParameter(OleDbComm, _ProcedureRefundDto.RFC_CANCEL)
            sSQL += "             ?, "
            AddTextParameter(OleDbComm, _ProcedureRefundDto.US_CODE)
            sSQL += "             ?, "
            AddTextParameter(OleDbComm, _ProcedureRefundDto.RF_NO)
            ' The date is written on a 12-hour clock with an AM/PM marker, and the TO_DATE mask
            ' reads it back the same way. For example, 14:05:09 becomes '02:05:09 PM' and is
            ' stored again as 14:05:09.
            sSQL += "            TO_DATE ('" & _ProcedureRefundDto.RFD_DATE.ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) & "', 'dd/MM/yyyy HH:MI:SS AM'),"
            sSQL += "             ?, "
            AddTextParameter(OleDbComm, _ProcedureRefundDto.RFC_COLLPRINT)
            sSQL += "             '" & _ProcedureRefundDto.RPN_RTTOTDEDUCT & "', "
            sSQL += "             '" & _ProcedureRefundDto.RPN_RTTOTCOPAYMENT & "', "
            sSQL += "             '" & _ProcedureRefundDto.RPN_RTPTPAYABLE & "', "
            sSQL += "             '" & _ProcedureRefundDto.RPN_RTCREDIT & "', "
            sSQL += "             '" & _ProcedureRefundDto.RFN_CASH & "', "
            sSQL += "             '" & _ProcedureRefundDto.RFN_CHEQUE & "', "
            sSQL += "             ?, "
            AddTextParameter(OleDbComm, _ProcedureRefundDto.RFC_CHQNO)
            sSQL += "             ?, "
            AddTextParameter(OleDbComm, _ProcedureRefundDto.RFC_ACCNO)
            sSQL += "             ?, "
            AddTextParameter(OleDbComm, _ProcedureRefundDto.RFC_BANKNAME)
            sSQL += "             '" & _ProcedureRefundDto.RFN_CARD & "', "
            sSQL += "             ?, "
            AddTextParameter(OleDbComm, _ProcedureRefundDto.RFC_CARDNO)
            sSQL += "             ?, "
            AddTextParameter(OleDbComm, _ProcedureRefundDto.RFC_CARDNAME)
            sSQL += "             ?, "
            AddTextParameter(OleDbComm, _ProcedureRefundDto.RFC_CU_CODE)
            sSQL += "             ?, "
            AddTextParameter(OleDbComm, _ProcedureRefundDto.RFC_PATPAYONLY)
            sSQL += "             ?) "
            AddTextParameter(OleDbComm, _ProcedureRefundDto.MH_CODE)
            OleDbComm.CommandText = sSQL
            ' The header is inserted before the loop, so the detail rows that carry the same
            ' RFC_SLNO follow it inside the same transaction.
            OleDbComm.ExecuteNonQuery()
            ' An empty list still commits a header with no detail rows.
            For Each oDLBill In _BillDetailsList
                ' The command object is reused for every insert. Clearing the parameters on each
                ' pass, including the first, removes the header's values; otherwise they would
                ' stay ahead of the new ones and shift every binding.
                OleDbComm.Parameters.Clear()
                sSQL = " INSERT INTO REFUNDRECEIPTDETL (RPN_GROAMT, "
                sSQL += "                                 RFD_DATE, "
                sSQL += "                                 RFC_SLNO, "
                sSQL += "                                 RPC_CNT, "
                sSQL += "                                 RPC_SLNO, "
                sSQL += "                                 PT_NO, "
                sSQL += "                                 RPC_CODE, "
                sSQL += "                                 DO_CODE, "
                sSQL += "                                 PD_CODE, "
                sSQL += "                                 RFC_PATIENT, "
                sSQL += "                                 RPN_DISPER, "
                sSQL += "                                 RPN_DISAMT, "
                sSQL += "                                 RPN_NETAMT, "
                sSQL += "                                 RFC_CANCEL, "
                sSQL += "                                 US_CODE, "
                sSQL += "                                 RPC_SCHEME, "
                sSQL += "                                 RPN_RTDEDUCT, "
                sSQL += "                                 RPN_RTCOPAYMENT, "
                sSQL += "                                 MH_CODE) "
                ' As in the header insert, the amount columns RPN_GROAMT, RPN_DISPER, RPN_DISAMT,
                ' RPN_NETAMT, RPN_RTDEDUCT and RPN_RTCOPAYMENT are quoted literals with no
                ' matching parameter.
                sSQL += "     VALUES ('" & oDLBill.RPN_GROAMT & "', "
                ' Each line carries its own RFD_DATE from its DTO and uses the same 12-hour format
                ' and mask as the header.
                sSQL += "             TO_DATE ('" & oDLBill.RFD_DATE.ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) & "', 'dd/MM/yyyy HH:MI:SS AM'),"
                sSQL += "             ?, "
                AddTextParameter(OleDbComm, oDLBill.RFC_SLNO)
                sSQL += "             ?, "
                AddTextParameter(OleDbComm, oDLBill.RPC_CNT)
                sSQL += "             ?, "
                AddTextParameter(OleDbComm, oDLBill.RPC_SLNO)
                sSQL += "             ?, "
                AddTextParameter(OleDbComm, oDLBill.PT_NO)
                sSQL += "             ?, "
                AddTextParameter(OleDbComm, oDLBill.RPC_CODE)
                sSQL += "             ?, "
                AddTextParameter(OleDbComm, oDLBill.DO_CODE)
                sSQL += "             ?, "
                AddTextParameter(OleDbComm, oDLBill.PD_CODE)
                sSQL += "             ?, "
                AddTextParameter(OleDbComm, oDLBill.RFC_PATIENT)
                sSQL += "             '" & oDLBill.RPN_DISPER & "', "
                sSQL += "             '" & oDLBill.RPN_DISAMT & "', "
                sSQL += "             '" & oDLBill.RPN_NETAMT & "', "
                sSQL += "             ?, "
                AddTextParameter(OleDbComm, oDLBill.RFC_CANCEL)
                sSQL += "             ?, "
                AddTextParameter(OleDbComm, oDLBill.US_CODE)
                sSQL += "             ?, "
                AddTextParameter(OleDbComm, oDLBill.RPC_SCHEME)
                sSQL += "             '" & oDLBill.RPN_RTDEDUCT & "', "
                sSQL += "             '" & oDLBill.RPN_RTCOPAYMENT & "', "
                sSQL += "             ?) "
                AddTextParameter(OleDbComm, oDLBill.MH_CODE)
                OleDbComm.CommandText = sSQL
                OleDbComm.ExecuteNonQuery()
            Next
            '--------------------------------------------------------
            'Credit Limit Changes
            '--------------------------------------------------------
            Dim returnvalue As String

            ' DISC_CHECK runs only when a crdLmtPntNo was supplied and the header's RFN_DISAMT is
            ' not zero. It receives crdLmtPntNo, that discount, a literal 0 and the date. Because
            ' it runs inside the same transaction, an error raised by it rolls back the header and
            ' all detail rows as well.
            If crdLmtPntNo <> "" AndAlso _ProcedureRefundDto.RFN_DISAMT <> 0 Then
                ' The parameters are cleared so that crdLmtPntNo is the only bound value for the
                ' block's single '?'.
                OleDbComm.Parameters.Clear()
                sSQL = " declare"
                sSQL += "  result number;"
                sSQL += "  begin"
                ' The date passed is today's date on the server, truncated to the day, not the
                ' refund's RFD_DATE.
                sSQL += "  result := DISC_CHECK(?,'" & _ProcedureRefundDto.RFN_DISAMT & "',0,to_date('" & DateTime.Now.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy'));"
                AddTextParameter(OleDbComm, crdLmtPntNo)
                sSQL += "  end;"
                OleDbComm.CommandText = sSQL
                ' The function's result is assigned to a local inside the anonymous block, so
                ' ExecuteNonQuery reports no business value here.
                returnvalue = OleDbComm.ExecuteNonQuery()
            End If
            '----------------------------------------------------
            OleDbTran.Commit()

            OleDbCon.Close()
            ' The result is the caller's own RFC_SLNO. A failure never returns the empty initial
            ' Result; it throws instead.
            Result = _ProcedureRefundDto.RFC_SLNO
            Return Result

        Catch ex As Exception
            ' OleDbTran is assigned only once BeginTransaction succeeds, so a failure while
            ' opening the connection skips the rollback.
            If OleDbTran IsNot Nothing Then OleDbTran.Rollback()
            oApp.SaveTextToFile(("Method : " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " + HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name), ex, "", "")
            ' Unlike the readers, this method signals failure by throwing; the original exception
            ' is kept as InnerException.
            Throw New Exception("Failed to Save SaveProcedureBill", ex)
        Finally
            OleDbComm.Dispose()
            OleDbCon.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns the same refundable-line set as CA_GetProcedureDetails: the same rpc_slno, opc_slno
    ''' and balance rules. It adds the procedure description and doctor name. Those joins are inner
    ''' joins, so a line whose pd_code has no row in VW_PRODESCRIPTION, or whose do_code has no
    ''' DOCTOR row, is left out. Rows come back ordered by rpc_cnt.
    ''' </summary>
    Public Function CA_GetProcedureBillDetails(ByVal RPCSlno As String) As System.Data.DataTable
        '-----------------------------------------------
        'To Get Bill Details for the Selected BillNo
        '-----------------------------------------------
        Dim sSQL As String = ""
        Dim _dt As New DataTable
        Dim oApp As New AppSettings
        Dim OleDbCon As New OleDb.OleDbConnection
        Dim OleCmdSelect As New OleDb.OleDbCommand
        Dim strFilter As String = ""
        Try
            OleDbCon.ConnectionString = oApp.GetConnectionString
            OleDbCon.Open()
            OleCmdSelect.Connection = OleDbCon

            ' DISTINCT applies to the whole selected row, so repeated rows produced by the joins
            ' collapse into one.
            sSQL = " SELECT distinct (receiptdetl.rpn_netamt - NVL (receiptdetl.rpn_refund, 0)) rpn_netamt, "
            sSQL += "       receiptdetl.rpn_groamt, "
            sSQL += "       receiptdetl.rpn_disper, "
            sSQL += "       receiptdetl.rpn_disamt, "
            sSQL += "       receiptdetl.pd_code, "
            sSQL += "       receiptdetl.do_code, "
            sSQL += "       receiptdetl.rpc_cnt, "
            sSQL += "       receiptdetl.rpc_patient, "
            sSQL += "       receiptdetl.rpc_slno, "
            sSQL += "       NVL (receiptdetl.RPC_SCHEME, 'N') RPC_SCHEME, "
            sSQL += "       NVL (receiptdetl.RPN_COPAYMENTPER, 0) RPN_COPAYMENTPER, "
            sSQL += "       NVL (receiptdetl.RPN_DEDUCT, 0) RPN_DEDUCT, "
            sSQL += "       NVL (receiptdetl.RPN_COPAYMENT, 0) RPN_COPAYMENT, "
            sSQL += "       receiptmast.sc_code, "
            sSQL += "       receiptmast.ins_slno, "
            sSQL += "       NVL (receiptdetl.rpn_refund, 0) rpn_refund, "
            sSQL += "       receiptmast.rpc_slno,VW_PRODESCRIPTION.PDC_DESC,DOCTOR.DOC_NAME "
            sSQL += "  FROM receiptdetl, receiptmast,VW_PRODESCRIPTION,DOCTOR "
            sSQL += "  WHERE     receiptdetl.rpc_slno = ? "
            AddTextParameter(OleCmdSelect, RPCSlno)
            sSQL += "       AND receiptdetl.rpc_slno = receiptmast.rpc_slno "
            sSQL += "       AND receiptdetl.opc_slno IS NULL "
            sSQL += "       AND receiptdetl.pd_code =VW_PRODESCRIPTION.pd_code "
            sSQL += "       AND receiptdetl.do_code =DOCTOR.do_code "
            sSQL += "       AND receiptdetl.rpn_netamt - NVL (receiptdetl.rpn_refund, 0) > 0 "
            ' Sorting by rpc_cnt gives the lines in a stable order for display.
            sSQL += " order by receiptdetl.rpc_cnt"
            OleCmdSelect.CommandText = sSQL
            Using DataReader As OleDb.OleDbDataReader = OleCmdSelect.ExecuteReader()
                _dt.Load(DataReader)
            End Using
            OleDbCon.Close()
            Return _dt

        Catch ex As Exception
            oApp.SaveTextToFile(("Method : " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " + HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name), ex, "", "")
            Return Nothing
        Finally
            OleCmdSelect.Dispose()
            OleDbCon.Dispose()
        End Try
    End Function
  
    ''' <summary>
    ''' Function to select Procedure Refund Bill data depending on the given filters.
    ''' </summary>
    ''' <returns>DataTable of the matching refund bills.</returns>
    Public Function CA_GetRefundBillDetails(ByVal RFDate As Date, Optional ByVal RefundNo As String = "", Optional ByVal PatientId As String = "", Optional ByVal PatientName As String = "", Optional ByVal BillSerial As String = "") As System.Data.DataTable
        '-----------------------------------------------
        'To Get Bill Details 
        '-----------------------------------------------
        Dim sSQL As String = ""
        ' This overload matches on a Date followed by optional strings. A call with a single
        ' String argument resolves to the RFCSlno overload further down instead.
        Dim _dt As New DataTable
        Dim oApp As New AppSettings
        Dim OleDbCon As New OleDb.OleDbConnection
        Dim OleCmdSelect As New OleDb.OleDbCommand
        Dim strFilter As String = ""
        Try
            OleDbCon.ConnectionString = oApp.GetConnectionString
            OleDbCon.Open()
            OleCmdSelect.Connection = OleDbCon

            ' Searches refunds dated on the calendar day of RFDate for the session's HoCode,
            ' newest RF_NO first. BILLSL and USERS are inner-joined, so a refund whose BL_CODE or
            ' US_CODE has no match is not returned. The patient join is outer, so refunds without
            ' a registered patient still appear.
            sSQL = " SELECT REFUNDreceiptMAST.RF_NO, "
            sSQL += "       REFUNDreceiptMAST.RFD_DATE, "
            sSQL += "       REFUNDreceiptMAST.RFC_slno, "
            sSQL += "       REFUNDreceiptMAST.RFC_CACR, "
            sSQL += "       receiptmast.pt_no, "
            sSQL += "       receiptmast.DO_CODE, "
            sSQL += "       REFUNDreceiptMAST.RFN_NETAMT, "
            sSQL += "       NVL(REFUNDreceiptMAST.RFC_CANCEL,'N') RFC_CANCEL, "
            sSQL += "       BILLSL.BLC_ALIAS, "
            sSQL += "       receiptmast.ptc_name, "
            sSQL += "       PATIENT.PTC_LOADD1, "
            sSQL += "       PATIENT.PTC_LOADD2, "
            sSQL += "       PATIENT.PTC_LOADD3, "
            sSQL += "       PATIENT.PTC_LOADD4, "
            sSQL += "       PATIENT.PTC_LOPIN, "
            sSQL += "       PATIENT.PTC_LOPHONE, "
            sSQL += "       PATIENT.sa_code sa_code, "
            sSQL += "       INITCAP (users.usc_name) usc_name "
            sSQL += "  FROM REFUNDreceiptMAST, "
            sSQL += "       receiptmast, "
            sSQL += "       patient, "
            sSQL += "       users, "
            sSQL += "       BILLSL "
            sSQL += " WHERE     (BILLSL.BL_CODE = REFUNDreceiptMAST.BL_CODE) "
            sSQL += "       AND RECEIPTMAST.PT_NO = PATIENT.PT_NO(+) "
            sSQL += "       AND REFUNDreceiptMAST.rpc_slno = receiptMAST.rpc_slno "
            sSQL += "       AND (REFUNDreceiptMAST.US_CODE = USERS.US_CODE) "
            sSQL += "       AND REFUNDreceiptMAST.mh_code = ? "
            ' Standard ASP.NET session keys are case-insensitive, so 'hoCode' reads the same value
            ' that CA_GetPatientDetails reads as 'HoCode'.
            AddTextParameter(OleCmdSelect, HttpContext.Current.Session("hoCode"))
            ' Each filter is added only when its argument is non-empty, and its parameter is added
            ' right after its marker. The parameters therefore always run in this order: hoCode,
            ' then whichever of name, refund number, patient id and bill serial were given.
            If PatientName <> "" Then
                sSQL += "       AND PATIENT.PTC_PTNAME LIKE ? "
                ' The name is wrapped as a substring pattern and upper-cased, e.g. 'ram' becomes
                ' '%RAM%'. The column itself is compared as stored.
                AddTextParameter(OleCmdSelect, "%" & PatientName.ToUpper & "%")
            End If
            If RefundNo <> "" Then
                sSQL += "       AND REFUNDreceiptMAST.RF_NO LIKE ? "
                ' The refund number, patient id and bill serial are also substring matches but are
                ' not upper-cased. A refund number of '12' matches any RF_NO containing 12.
                AddTextParameter(OleCmdSelect, "%" & RefundNo & "%")
            End If
            If PatientId <> "" Then
                sSQL += "       AND receiptmast.pt_no LIKE ? "
                AddTextParameter(OleCmdSelect, "%" & PatientId & "%")
            End If
            If BillSerial <> "" Then
                sSQL += "       AND REFUNDreceiptMAST.BL_CODE LIKE ? "
                AddTextParameter(OleCmdSelect, "%" & BillSerial & "%")
            End If
            ' The day window is built as in CA_GetPatientDetails and is always applied, even when
            ' every optional filter is empty.
            sSQL += "       AND REFUNDreceiptMAST.RfD_DATE  between  to_date('" & RFDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00','dd/MM/yyyy hh24:mi:ss')"
            sSQL += "       and to_date('" & RFDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59','dd/MM/yyyy hh24:mi:ss') order by  REFUNDreceiptMAST.RF_NO desc"
            OleCmdSelect.CommandText = sSQL
            Using DataReader As OleDb.OleDbDataReader = OleCmdSelect.ExecuteReader()
                _dt.Load(DataReader)
            End Using
            OleDbCon.Close()
            Return _dt

        Catch ex As Exception
            oApp.SaveTextToFile(("Method : " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " + HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name), ex, "", "")
            Return Nothing
        Finally
            OleCmdSelect.Dispose()
            OleDbCon.Dispose()
        End Try
    End Function


    ''' <summary>
    ''' Loads one refund header by RFC_SLNO. It is joined to its original receipt on both bl_code
    ''' and rpc_slno, and to the patient and salutation through outer joins. The DOCTOR join is
    ''' inner, so a receipt whose DO_CODE has no doctor row yields no result. The insurance totals
    ''' default to 0, and RFC_PATPAYONLY defaults to 'N' when null.
    ''' </summary>
    Public Function CA_GetRefundBillMaster(ByVal RFCSlno As String) As DataTable
        '-----------------------------------------------
        'To Get Bill Details 
        '-----------------------------------------------
        Dim sSQL As String = ""
        Dim _dt As New DataTable
        Dim oApp As New AppSettings
        Dim OleDbCon As New OleDb.OleDbConnection
        Dim OleCmdSelect As New OleDb.OleDbCommand
        Dim strFilter As String = ""
        Try
            OleDbCon.ConnectionString = oApp.GetConnectionString
            OleDbCon.Open()
            OleCmdSelect.Connection = OleDbCon


            sSQL = " SELECT     REFUNDRECEIPTMAST.BL_CODE, "
            sSQL += "            RECEIPTMAST.rp_no, "
            sSQL += "            RECEIPTMAST.rpd_date, "
            sSQL += "            RECEIPTMAST.rpc_cacr,   "
            sSQL += "         REFUNDRECEIPTMAST.RFC_CACR, "
            sSQL += "            REFUNDRECEIPTMAST.RFC_SLNO,    "
            sSQL += "         REFUNDRECEIPTMAST.RPC_SLNO,    "
            sSQL += "         REFUNDRECEIPTMAST.CN_CODE,    "
            sSQL += "         REFUNDRECEIPTMAST.RFN_GROAMT,    "
            sSQL += "         REFUNDRECEIPTMAST.RFN_DISAMT,    "
            sSQL += "         REFUNDRECEIPTMAST.RFN_NETAMT,    "
            sSQL += "         REFUNDRECEIPTMAST.RFC_FINYEAR,    "
            sSQL += "         REFUNDRECEIPTMAST.RFC_PATIENT,    "
            sSQL += "         REFUNDRECEIPTMAST.RFC_CANCEL,    "
            sSQL += "         REFUNDRECEIPTMAST.US_CODE,    "
            sSQL += "            RECEIPTMAST.PT_NO,    "
            ' When the receipt has no PT_NO, null or empty length counts as 0 and the name typed
            ' on the receipt is used. Otherwise the name comes from the patient record, which is
            ' null if the outer join found no patient.
            sSQL += "         decode(nvl(length(RECEIPTMAST.PT_NO),0),0,RECEIPTMAST.PTC_NAME,patient.ptc_ptname) ptc_name,    "
            sSQL += "         RECEIPTMAST.DO_CODE , "
            sSQL += "            REFUNDRECEIPTMAST.RF_NO,    "
            sSQL += "         REFUNDRECEIPTMAST.RFD_DATE,    "
            sSQL += "         salutation.sac_alias, "
            sSQL += "           REFUNDRECEIPTMAST.RFC_COLLPRINT, "
            sSQL += "             "
            sSQL += "            nvl(REFUNDRECEIPTMAST.RPN_RTTOTDEDUCT,0) RPN_RTTOTDEDUCT,    "
            sSQL += "            nvl(REFUNDRECEIPTMAST.RPN_RTTOTCOPAYMENT,0) RPN_RTTOTCOPAYMENT,    "
            sSQL += "            nvl(REFUNDRECEIPTMAST.RPN_RTPTPAYABLE,0) RPN_RTPTPAYABLE, "
            sSQL += "            nvl(REFUNDRECEIPTMAST.RPN_RTCREDIT,0) RPN_RTCREDIT, "
            ' rpn_noninsred sums RPN_NETAMT over this refund's detail rows whose rpc_scheme is 'N'
            ' or null. Lines of 300 with 'N', 200 with 'Y' and 100 with null give 400; a refund
            ' with no such lines gives 0.
            sSQL += "            nvl((select nvl(sum(RPN_NETAMT),0) from refundreceiptdetl where nvl(rpc_scheme,'N')='N'  "
            sSQL += "                and refundreceiptdetl.RFC_SLNO = refundreceiptmast.RFC_SLNO ),0) rpn_noninsred, "
            sSQL += "               REFUNDRECEIPTMAST.RFN_CASH, "
            sSQL += "                REFUNDRECEIPTMAST.RFN_CHEQUE,  "
            sSQL += "               REFUNDRECEIPTMAST.RFC_CHQNO,  "
            sSQL += "              REFUNDRECEIPTMAST.RFD_CHQDATE,  "
            sSQL += "               REFUNDRECEIPTMAST.RFC_ACCNO, "
            sSQL += "              REFUNDRECEIPTMAST.RFC_BANKNAME,  "
            sSQL += "             REFUNDRECEIPTMAST.RFN_CARD, "
            sSQL += "              REFUNDRECEIPTMAST.RFC_CARDNO,  "
            sSQL += "              REFUNDRECEIPTMAST.RFC_CARDNAME, "
            sSQL += "          REFUNDRECEIPTMAST.RFD_EXPDATE  , refundreceiptmast.RFC_CU_CODE, "
            sSQL += "            nvl(REFUNDRECEIPTMAST.RFC_PATPAYONLY,'N') RFC_PATPAYONLY, "
            sSQL += "            REFUNDRECEIPTMAST.MH_CODE,DOCTOR.DOC_NAME "
            sSQL += "    FROM REFUNDRECEIPTMAST, patient,salutation,   "
            sSQL += "         RECEIPTMAST,DOCTOR     "
            sSQL += "   WHERE ( REFUNDRECEIPTMAST.BL_CODE = RECEIPTMAST.BL_CODE ) and "
            sSQL += "                  refundreceiptmast.RFC_SLNO=?  and "
            AddTextParameter(OleCmdSelect, RFCSlno)
            sSQL += "                RECEIPTMAST.pt_no = patient.pt_no(+) and "
            sSQL += "                patient.sa_code=salutation.sa_code(+) and "
            sSQL += "                refundreceiptmast.bl_code=receiptmast.bl_code and "
            sSQL += "                refundreceiptmast.rpc_slno=receiptmast.rpc_slno AND  RECEIPTMAST.DO_CODE=DOCTOR.DO_CODE "
            OleCmdSelect.CommandText = sSQL
            Using DataReader As OleDb.OleDbDataReader = OleCmdSelect.ExecuteReader()
                _dt.Load(DataReader)
            End Using
            OleDbCon.Close()
            Return _dt

        Catch ex As Exception
            oApp.SaveTextToFile(("Method : " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " + HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name), ex, "", "")
            Return Nothing
        Finally
            OleCmdSelect.Dispose()
            OleDbCon.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns the detail lines of one saved refund with their procedure description and doctor
    ''' name. Both joins are inner, so a line whose PD_CODE or DO_CODE has no match is dropped.
    ''' Scheme, deduction and co-payment values default to 'N' or 0.
    ''' </summary>
    Public Function CA_GetRefundBillDetails(ByVal RFCSlno As String) As DataTable
        '-----------------------------------------------
        'To Get Bill Details for the Selected BillNo
        '-----------------------------------------------
        Dim sSQL As String = ""
        Dim _dt As New DataTable
        Dim oApp As New AppSettings
        Dim OleDbCon As New OleDb.OleDbConnection
        Dim OleCmdSelect As New OleDb.OleDbCommand
        Dim strFilter As String = ""
        Try
            OleDbCon.ConnectionString = oApp.GetConnectionString
            OleDbCon.Open()
            OleCmdSelect.Connection = OleDbCon

            sSQL = " SELECT distinct REFUNDRECEIPTDETL.RPN_GROAMT,    "
            sSQL += "            REFUNDRECEIPTDETL.RFD_DATE,    "
            sSQL += "         REFUNDRECEIPTDETL.RFC_SLNO,    "
            sSQL += "         REFUNDRECEIPTDETL.RPC_CNT,    "
            sSQL += "         REFUNDRECEIPTDETL.RPC_SLNO,    "
            sSQL += "         REFUNDRECEIPTDETL.PT_NO,    "
            sSQL += "         REFUNDRECEIPTDETL.RPC_CODE,    "
            sSQL += "         REFUNDRECEIPTDETL.DO_CODE,    "
            sSQL += "         REFUNDRECEIPTDETL.PD_CODE,    "
            sSQL += "         REFUNDRECEIPTDETL.RFC_PATIENT,    "
            sSQL += "         "
            sSQL += "         REFUNDRECEIPTDETL.RPN_DISPER,    "
            sSQL += "         REFUNDRECEIPTDETL.RPN_DISAMT,    "
            sSQL += "         REFUNDRECEIPTDETL.RPN_NETAMT,    "
            sSQL += "         REFUNDRECEIPTDETL.RFC_CANCEL,    "
            sSQL += "         REFUNDRECEIPTDETL.US_CODE , "
            sSQL += "            nvl(REFUNDRECEIPTDETL.RPC_SCHEME,'N') RPC_SCHEME,  "
            sSQL += "             nvl(REFUNDRECEIPTDETL.RPN_RTDEDUCT ,0) RPN_RTDEDUCT,  "
            sSQL += "            nvl(REFUNDRECEIPTDETL.RPN_RTCOPAYMENT ,0) RPN_RTCOPAYMENT, "
            ' rpn_copaymentper and temp_deduct are constant 0.00 columns not read from any table,
            ' so every returned row carries them with value zero.
            sSQL += "            0.00 rpn_copaymentper, "
            sSQL += "            0.00 temp_deduct, "
            sSQL += "            REFUNDRECEIPTDETL.MH_CODE,VW_PRODESCRIPTION.PDC_DESC,DOCTOR.DOC_NAME "
            sSQL += "    FROM REFUNDRECEIPTDETL,VW_PRODESCRIPTION,DOCTOR   "
            sSQL += "where refundreceiptdetl. RFC_SLNO=? "
            AddTextParameter(OleCmdSelect, RFCSlno)
            sSQL += "AND REFUNDRECEIPTDETL.PD_CODE=VW_PRODESCRIPTION.PD_CODE "
            sSQL += "AND REFUNDRECEIPTDETL.DO_CODE=DOCTOR.DO_CODE "
            OleCmdSelect.CommandText = sSQL
            Using DataReader As OleDb.OleDbDataReader = OleCmdSelect.ExecuteReader()
                _dt.Load(DataReader)
            End Using
            OleDbCon.Close()
            Return _dt

        Catch ex As Exception
            oApp.SaveTextToFile(("Method : " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " + HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name), ex, "", "")
            Return Nothing
        Finally
            OleCmdSelect.Dispose()
            OleDbCon.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Cancels a refund by setting RFC_CANCEL to 'C' on its header and on every detail row, in one
    ''' transaction. Only the flags change; no amounts are touched. An RFCSlno that matches nothing
    ''' updates zero rows and still returns True. Failures roll back, log and throw, so the method
    ''' never returns False.
    ''' </summary>
    Public Function CA_RefundBillCancel(ByVal RFCSlno As String, Optional ByVal crdLmtPntNo As String = "") As Boolean
        '------------------------------------------------------------------------------------------------------------
        ' Updates Cancel field to the current bill. 
        ' returns boolean value depending on Cancel Save process status.
        '------------------------------------------------------------------------------------------------------------
        Dim oApp As New AppSettings
        Dim OleDbTran As OleDb.OleDbTransaction
        Dim OleDbCon As New OleDb.OleDbConnection
        Dim OleDbComm As New OleDb.OleDbCommand

        Dim Result As String
        Dim sSQL As String = ""

        Try
            OleDbCon.ConnectionString = oApp.GetConnectionString()
            OleDbCon.Open()
            OleDbComm.Connection = OleDbCon

            ' Both updates share one transaction, so the header and its lines are either flagged
            ' together or left unchanged together.
            OleDbTran = OleDbCon.BeginTransaction
            OleDbComm.Transaction = OleDbTran

            sSQL = " UPDATE REFUNDRECEIPTMAST "
            sSQL += "   SET RFC_CANCEL = 'C' "
            sSQL += " WHERE REFUNDRECEIPTMAST.RFC_SLNO = ? "
            AddTextParameter(OleDbComm, RFCSlno)

            OleDbComm.CommandText = sSQL
            OleDbComm.ExecuteNonQuery()

            ' The second statement has its own single marker; clearing the parameters first keeps
            ' it from receiving two values.
            OleDbComm.Parameters.Clear()
            sSQL = " UPDATE REFUNDRECEIPTDETL "
            sSQL += "   SET RFC_CANCEL = 'C' "
            sSQL += " WHERE REFUNDRECEIPTDETL.RFC_SLNO = ? "
            AddTextParameter(OleDbComm, RFCSlno)

            OleDbComm.CommandText = sSQL
            OleDbComm.ExecuteNonQuery()

            OleDbTran.Commit()

            OleDbCon.Close()
            Return True
        Catch ex As Exception
            If OleDbTran IsNot Nothing Then OleDbTran.Rollback()
            oApp.SaveTextToFile(("Method : " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " + HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name), ex, "", "")
            Throw New Exception("Failed to Cancel RefundBill", ex)
        Finally
            OleDbComm.Dispose()
            OleDbCon.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' The argument is compared with REFUNDRECEIPTMAST.RFC_SLNO, so it takes a refund serial
    ''' whatever its name says. The query returns the refund header together with the original
    ''' receipt's amounts, collections, adjustments, balance and outstanding figures. Patient and
    ''' doctor are outer-joined. OPCOUNTER is inner-joined on CN_CODE, so a receipt with no matching
    ''' counter yields no row. ptc_pttype reads 'NO' when null.
    ''' </summary>
    Public Function GetPatientBillMasterforPrint(ByVal RPC_SLNO As String) As DataTable
        '-----------------------------------------------------------------------------------------------------
        'To Get Bill Master Details associated with the selected BillNo 
        '-----------------------------------------------------------------------------------------------------

        Dim sSQL As String = ""
        Dim _dt As New DataTable
        Dim _dtPRNRCNT As New DataTable
        Dim oApp As New AppSettings
        Dim OleDbCon As New OleDb.OleDbConnection
        Dim OleCmdSelect As New OleDb.OleDbCommand
        Dim strFilter As String = ""

        Try
            OleDbCon.ConnectionString = oApp.GetConnectionString
            OleDbCon.Open()
            OleCmdSelect.Connection = OleDbCon

          
            sSQL = " SELECT REFUNDRECEIPTMAST.BL_CODE, "
            sSQL += "       REFUNDRECEIPTMAST.RF_NO, "
            sSQL += "       REFUNDRECEIPTMAST.RFD_DATE, "
            sSQL += "       REFUNDreceiptMAST.RFC_SLNO, "
            sSQL += "       RECEIPTMAST.RPN_GROAMT, "
            sSQL += "       RECEIPTMAST.RPN_DISAMT, "
            sSQL += "       REFUNDRECEIPTMAST.RFC_CACR, "
            sSQL += "       REFUNDRECEIPTMAST.RFN_NETAMT, "
            sSQL += "       RECEIPTMAST.RPN_NETAMT,"
            sSQL += "       RECEIPTMAST.RPN_COLLECTED, "
            sSQL += "       RECEIPTMAST.RPN_ADJPAID, "
            sSQL += "       RECEIPTMAST.RPN_ADJRECV, "
            sSQL += "       RECEIPTMAST.RPN_BALANCE, "
            sSQL += "       RECEIPTMAST.RPN_OUTSTAND, "
            sSQL += "       RECEIPTMAST.RPC_CANCEL, "
            sSQL += "       RECEIPTMAST.PT_NO, "
            sSQL += "       RPN_PTPAYABLE, "
            sSQL += "       NVL (patient.ptc_pttype, 'NO') ptc_pttype, "
            sSQL += "       patient.pt_code, "
            sSQL += "       DOCTOR.DOC_NAME,OPCOUNTER.CNC_DESC  "
            sSQL += "  FROM REFUNDreceiptMAST, "
            sSQL += "       RECEIPTMAST, "
            sSQL += "       DOCTOR, "
            sSQL += "       PATIENT,OPCOUNTER "
            sSQL += " WHERE     REFUNDRECEIPTMAST.RPC_SLNO = RECEIPTMAST.RPC_SLNO "
            sSQL += "       AND REFUNDRECEIPTMAST.RFC_SLNO = ? "
            AddTextParameter(OleCmdSelect, RPC_SLNO)
            sSQL += "       AND PATIENT.PT_NO(+) = RECEIPTMAST.PT_NO "
            sSQL += "       AND RECEIPTMAST.DO_CODE = DOCTOR.DO_CODE(+) "
            sSQL += "      AND RECEIPTMAST.CN_CODE=OPCOUNTER.CN_CODE "

            OleCmdSelect.CommandText = sSQL
            Using DataReader As OleDb.OleDbDataReader = OleCmdSelect.ExecuteReader()
                _dt.Load(DataReader)
            End Using

            ' The connection is not closed here; the Dispose call in Finally releases it.
            Return _dt
        Catch ex As Exception
            oApp.SaveTextToFile(("Method : " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " + HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name), ex, "", "")
            Return Nothing
        Finally
            OleCmdSelect.Dispose()
            OleDbCon.Dispose()
        End Try
    End Function
    '---------------------------------------------------
    '----------------- PROCEDURE REFUND BILL CONTINUED
    '---------------------------------------------------

    Public Function GetPatientBillDetailsforPrint(ByVal RPC_SLNO As String) As DataTable
        '-----------------------------------------------------------------------------------------------------
        'To Get Bill Details Associated with the selected BillNo
        '-----------------------------------------------------------------------------------------------------

        Dim sSQL As String = ""
        Dim _dt As New DataTable
        Dim _dtPRNRCNT As New DataTable
        Dim oApp As New AppSettings
        Dim OleDbCon As New OleDb.OleDbConnection
        Dim OleCmdSelect As New OleDb.OleDbCommand
        Dim strFilter As String = ""

        Try
            OleDbCon.ConnectionString = oApp.GetConnectionString
            OleDbCon.Open()
            OleCmdSelect.Connection = OleDbCon

            ' Returns the printable lines of one refund, keyed by RFC_SLNO. Procedure and doctor
            ' are outer-joined here, so a line without a matching description or doctor still
            ' prints with nulls in those columns. DISTINCT over the selected columns means two
            ' lines with the same procedure, doctor and amounts appear once.
            sSQL = " SELECT distinct REFUNDRECEIPTDETL.RFC_SLNO, "
            sSQL += "       REFUNDRECEIPTDETL.PD_CODE, "
            sSQL += "       REFUNDRECEIPTDETL.DO_CODE, "
            sSQL += "       PDC_DESC, "
            sSQL += "       DOCTOR.DOC_NAME, "
            sSQL += "       REFUNDRECEIPTDETL.RPN_GROAMT, "
            sSQL += "       REFUNDRECEIPTDETL.RPN_DISAMT, "
            sSQL += "       REFUNDRECEIPTDETL.RPN_NETAMT "
            sSQL += "  FROM REFUNDRECEIPTDETL, DOCTOR, VW_PRODESCRIPTION "
            sSQL += " WHERE     RFC_SLNO = ? "
            AddTextParameter(OleCmdSelect, RPC_SLNO)
            sSQL += "       AND REFUNDRECEIPTDETL.PD_CODE = VW_PRODESCRIPTION.PD_CODE(+) "
            sSQL += "       AND REFUNDRECEIPTDETL.DO_CODE = DOCTOR.DO_CODE(+) "


            OleCmdSelect.CommandText = sSQL
            Using DataReader As OleDb.OleDbDataReader = OleCmdSelect.ExecuteReader()
                _dt.Load(DataReader)
            End Using
            Return _dt
        Catch ex As Exception
            oApp.SaveTextToFile(("Method : " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " + HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name), ex, "", "")
            Return Nothing
        Finally
            OleCmdSelect.Dispose()
            OleDbCon.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Binds Value as text under the name '?'. OleDb ignores the name and matches parameters to
    ''' markers strictly in the order they are added, so callers must add one per '?' in the same
    ''' sequence as the text. Concatenating with an empty string turns Nothing into empty text, and
    ''' any other value is converted to its text form before binding; a line count of 3, for
    ''' example, is sent as '3'.
    ''' </summary>
    Private Shared Sub AddTextParameter(ByVal Command As OleDb.OleDbCommand, ByVal Value As Object)
        'Positional parameter; a missing value is sent as an empty text as before
        Command.Parameters.AddWithValue("?", CStr(Value & ""))
    End Sub

End Class
