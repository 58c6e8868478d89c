' Reads and writes outpatient receipt refunds over OleDb against an Oracle schema. Lookup methods
' return the working date, serial and refund numbers, and receipt header and line data, which a
' caller uses to build a refund. SaveRecieptBillRefund then either inserts a refund (mode "S") or
' cancels one (mode "D") inside a single transaction, adjusting customer and patient credit limits
' through database functions and procedures. The Check methods return "success", "Y"/"N" or a
' message string for the caller to show. Every public method opens its own connection from
' AppSettings, disposes it in Finally, and on an exception logs through SaveTextToFile and returns
' Nothing (the save returns ""). Several queries read the session value "HoCode", so they need a
' live HttpContext with session state. Parameters are positional "?" markers, so AddWithValue
' calls must follow marker order exactly.
Imports System.Data.OleDb
Imports System.Web
Imports Cylaza.Sysatro.CAS.Core
''' <summary>
''' The class has no fields. Each method creates its own AppSettings, connection and command, so an
''' instance carries no state from one call to the next.
''' </summary>
Public Class BillRefundDAL


    ''' <summary>
    ''' Returns Opd_Wdate from VW_OPPARAM for the session's HoCode row, as text formatted by the
    ''' database. A DBNull value gives "". If no row matches, ExecuteScalar yields Nothing, which
    ''' passes the IsDBNull test and is returned as Nothing, the same value the error path returns.
    ''' </summary>
    Public Function GetDate() As String
        Dim appSettings As New AppSettings
        Dim cmd As New OleDbCommand
        Dim conn As New OleDbConnection
        Dim sqlQuery As String = ""
        Dim bldate As String
        bldate = ""
        Try
            conn.ConnectionString = appSettings.GetConnectionString()
            conn.Open()
            cmd.Connection = conn

            ' TO_CHAR formats the date inside Oracle as dd/mm/YYYY, so the caller gets a
            ' fixed-format string that does not depend on the server's .NET culture.
            sqlQuery = " select TO_CHAR(opd_wdate, 'dd/mm/YYYY') " &
                               "from VW_OPPARAM where MH_CODE='" & Web.HttpContext.Current.Session("HoCode") & "'"

            cmd.CommandText = sqlQuery
            ' The DBNull test keeps bldate at its "" default when the column holds no value.
            If (Not IsDBNull(cmd.ExecuteScalar())) Then
                bldate = cmd.ExecuteScalar()
            End If
            Return bldate
        Catch ex As Exception
            appSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            conn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns the BLC_DESC of an active (BLC_STATUS 'Y') BILLSL row for the hospital and bill
    ''' code. ExecuteScalar takes only the first column of the first row, so the ascending ORDER BY
    ''' means the lowest description wins when several rows are active.
    ''' </summary>
    Public Function GetBillserialNo(ByVal blcode As String, ByVal mhcode As String) As String
        Dim appSettings As New AppSettings
        Dim cmd As New OleDbCommand
        Dim conn As New OleDbConnection
        Dim sqlQuery As String = ""
        Dim Billser As String
        Billser = ""
        Try
            conn.ConnectionString = appSettings.GetConnectionString()
            conn.Open()
            cmd.Connection = conn

            sqlQuery = " SELECT BILLSL.BLC_DESC FROM BILLSL   "
            sqlQuery = sqlQuery & "WHERE  BILLSL.MH_CODE = ? and BILLSL.BL_CODE =? AND (BILLSL.BLC_STATUS = 'Y') " &
                               "ORDER BY BILLSL.BLC_DESC ASC  "
            ' The markers bind by position, so MH_CODE is added first and BL_CODE second, the
            ' reverse of the argument order. A Nothing argument is sent as "".
            cmd.Parameters.AddWithValue("?", If(mhcode, ""))
            cmd.Parameters.AddWithValue("?", If(blcode, ""))

            cmd.CommandText = sqlQuery
            If (Not IsDBNull(cmd.ExecuteScalar())) Then
                Billser = cmd.ExecuteScalar()
            End If
            Return Billser
        Catch ex As Exception
            appSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            conn.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Calls the database function GEN_RECEIPT_REFUND_NO through a select from dual and returns its
    ''' value as a string. SaveRecieptBillRefund uses it for RF_NO. This method opens its own
    ''' connection, so it does not run inside the save's transaction. A Nothing return, which comes
    ''' from the Catch path, makes the save throw and roll back.
    ''' </summary>
    Public Function GetReceiptRefundNo(ByVal blcode As String, ByVal refundtype As String, ByVal mhcode As String) As String
        Dim appSettings As New AppSettings
        Dim cmd As New OleDbCommand
        Dim conn As New OleDbConnection
        Dim sqlQuery As String = ""
        Dim refundno As String
        refundno = ""
        Try
            conn.ConnectionString = appSettings.GetConnectionString()
            conn.Open()
            cmd.Connection = conn
            sqlQuery = "Select GEN_RECEIPT_REFUND_NO( ?,?,?) from dual"
            cmd.Parameters.AddWithValue("?", If(blcode, ""))
            cmd.Parameters.AddWithValue("?", If(refundtype, ""))
            cmd.Parameters.AddWithValue("?", If(mhcode, ""))

            cmd.CommandText = sqlQuery

            ' The result is held in one variable, so the function is called only once and the
            ' DBNull test checks the same value that is returned.
            Dim RefundNoResult As Object = cmd.ExecuteScalar()
            If (Not IsDBNull(RefundNoResult)) Then
                refundno = RefundNoResult
            End If
            Return refundno
        Catch ex As Exception
            appSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            conn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Calls GEN_RECEIPTRFSLNO(finyear, mhcode) through dual and returns its text. The save passes
    ''' the current calendar year as finyear and then replaces the first two characters with the
    ''' hospital code. A DBNull result gives "". On an exception it returns Nothing, and the save's
    ''' Remove call then fails and rolls back.
    ''' </summary>
    Public Function GetReceiptRefundslNo(ByVal finyear As String, ByVal mhcode As String) As String
        Dim appSettings As New AppSettings
        Dim cmd As New OleDbCommand
        Dim conn As New OleDbConnection
        Dim sqlQuery As String = ""
        Dim refundno As String
        refundno = ""
        Try
            conn.ConnectionString = appSettings.GetConnectionString()
            conn.Open()
            cmd.Connection = conn
            sqlQuery = "Select GEN_RECEIPTRFSLNO( ?,?) from dual"
            cmd.Parameters.AddWithValue("?", If(finyear, ""))
            cmd.Parameters.AddWithValue("?", If(mhcode, ""))

            cmd.CommandText = sqlQuery

            Dim RfSlnoResult As Object = cmd.ExecuteScalar()
            If (Not IsDBNull(RfSlnoResult)) Then
                refundno = RfSlnoResult
            End If
            Return refundno
        Catch ex As Exception
            appSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            conn.Dispose()
        End Try

    End Function
    ''' <summary>
    ''' Loads the receipt header rows for one receipt number, bill code and receipt type on one
    ''' calendar day for the session's HoCode. Each row carries the salutation, doctor, detail
    ''' OPC_SLNO and the consolidated bill type. DISTINCT collapses the duplicates that the
    ''' RECEIPTDETL join produces when receipt lines share the same values. The (+) outer joins keep
    ''' receipts that have no doctor, patient, salutation or OPBILLMAST row.
    ''' </summary>
    Public Function GetPatientDetails(ByVal rpno As String, ByVal blcode As String, ByVal Billtype As String, ByVal rpddate As Date, ByVal refundtype As String) As DataTable
        Dim appSettings As New AppSettings
        Dim cmd As New OleDbCommand
        Dim conn As New OleDbConnection
        Dim sqlQuery As String = ""
        Dim dtPt As New DataTable
        Try
            conn.ConnectionString = appSettings.GetConnectionString()
            conn.Open()
            cmd.Connection = conn

            sqlQuery = "select distinct receiptmast.pt_no , receiptmast.ptc_name , salutation.sac_alias , receiptmast.rpc_slno , receiptmast.do_code ,DOCTOR.DOC_NAME ,receiptmast.rpc_patient , "

            sqlQuery = sqlQuery & "receiptmast.cn_code , nvl ( RECEIPTMAST.RPC_CANCEL , 'N' ) RPC_CANCEL , receiptmast.cu_code , receiptmast.VSC_SLNO ,  "

            sqlQuery = sqlQuery & "NVL ( PTC_CRLIMITPTNO , patient.PT_NO ) ,RECEIPTDETL.OPC_SLNO,RECEIPTMAST.RPC_CACR ,OPBILLMAST.OPC_CACR,Receiptmast.Ins_Slno  "

            sqlQuery = sqlQuery & "from receiptmast,receiptdetl , salutation , patient,opbillmast, doctor where  DOCTOR.DO_CODE (+)=receiptmast.DO_CODE and OPBILLMAST.OPC_SLNO(+) =RECEIPTDETL.OPC_SLNO  "

            ' The four markers are bound next in this order: rpno, blcode, Billtype (matched to
            ' RPC_CACR) and refundtype (matched to OPC_CACR). Because the OPC_CACR test carries
            ' (+), it only narrows the outer-joined OPBILLMAST side and does not remove receipts.
            sqlQuery = sqlQuery & "and RECEIPTDETL.RPC_SLNO =RECEIPTMAST.RPC_SLNO and  receiptmast.rp_no =? and receiptmast.bl_code =? and receiptmast.rpc_cacr =? and OPBILLMAST.OPC_CACR(+) =? AND"
            cmd.Parameters.AddWithValue("?", If(rpno, ""))
            cmd.Parameters.AddWithValue("?", If(blcode, ""))
            cmd.Parameters.AddWithValue("?", If(Billtype, ""))
            cmd.Parameters.AddWithValue("?", If(refundtype, ""))
            ' The BETWEEN covers the whole calendar day: for date D the range is D 00:00:00 to D
            ' 23:59:59, and the time part of rpddate is ignored. InvariantCulture keeps the text
            ' in dd/MM/yyyy whatever the thread culture is, so it matches the to_date mask.
            sqlQuery = sqlQuery & " receiptmast.rpd_date " & " between " & " to_date('" & rpddate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00','dd/MM/yyyy hh24:mi:ss')"
            sqlQuery = sqlQuery & "       and to_date('" & rpddate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59','dd/MM/yyyy hh24:mi:ss') And "
            sqlQuery = sqlQuery & " receiptmast.pt_no =patient.pt_no ( + ) and patient.sa_code =salutation.sa_code ( + ) and "
            ' The hospital filter comes from the session rather than from an argument, so callers
            ' cannot query another hospital's receipts through this method.
            sqlQuery = sqlQuery & " receiptmast.MH_CODE ='" & Web.HttpContext.Current.Session("HoCode") & "'"
            cmd.CommandText = sqlQuery

            ' DataTable.Load reads the reader to its end. The Using block closes the reader before
            ' Finally disposes the command and the connection.
            Using dr As OleDbDataReader = cmd.ExecuteReader()
                dtPt.Load(dr)
            End Using
            Return dtPt
        Catch ex As Exception
            appSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            conn.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Returns the receipt lines that can still be refunded, meaning net minus amount already
    ''' refunded is above zero. Each line carries computed remaining amounts, already-refunded
    ''' deduct and copay, tax fields and placeholder columns ('0.00', 0) that the caller fills in.
    ''' The flag argument chooses how Rpn_Groamt is computed. With any flag other than "Y" or "N",
    ''' including the default "", no Rpn_Groamt column is produced. The rpcslno and rpno filters
    ''' apply only when non-empty.
    ''' </summary>
    Public Function GetItemDetails(ByVal rpcslno As String, ByVal opcslno As String, Optional ByVal rpno As String = "", Optional flag As String = "") As DataTable
        Dim appSettings As New AppSettings
        Dim cmd As New OleDbCommand
        Dim conn As New OleDbConnection
        Dim sqlQuery As String = ""
        Dim dtPt As New DataTable
        Try
            conn.ConnectionString = appSettings.GetConnectionString()
            conn.Open()
            cmd.Connection = conn
            ' The first column is the remaining net amount. For example, rpn_netamt 500 with
            ' rpn_refund 200 gives 300, and a null refund counts as 0.
            sqlQuery = " select (Nvl(receiptdetl.rpn_netamt,0)  -  nvl(receiptdetl.rpn_refund,0))  rpn_netamt,"
            ' With flag "Y", Rpn_Groamt is (deduct + copay − refunded deduct and copay) plus, for
            ' non-scheme lines only, (gross − refunded gross). For example, deduct 50, copay 30,
            ' refunded 20, scheme 'N', gross 1000, refunded gross 400 gives 60 + 600 = 660. The
            ' same line with scheme 'Y' gives 60.
            If (flag = "Y") Then
                sqlQuery = sqlQuery & "((NVL(receiptdetl.RPN_DEDUCT,0)+NVL(receiptdetl.RPN_COPAYMENT,0)) - (Nvl((Select Sum(nvl(REFUNDRECEIPTDETL.RPN_RTCOPAYMENT ,0) + nvl(REFUNDRECEIPTDETL.RPN_RTDEDUCT ,0)) From "
                sqlQuery = sqlQuery & "Refundreceiptdetl Where Rpc_Slno = Receiptdetl.Rpc_Slno "
                sqlQuery = sqlQuery & "And Rpc_Cnt = Receiptdetl.Rpc_Cnt And Pd_Code = Receiptdetl.Pd_Code And Nvl(Rfc_Cancel,'N')<> 'C'),0))) "
                sqlQuery = sqlQuery & " + Decode(Nvl(Rpc_Scheme,'N'),'N',((NVL(receiptdetl.Rpn_Groamt,0)) - (NVL((SELECT SUM(NVL(REFUNDRECEIPTDETL.Rpn_Groamt ,0)) "
                sqlQuery = sqlQuery & "From Refundreceiptdetl Where Rpc_Slno = Receiptdetl.Rpc_Slno "
                sqlQuery = sqlQuery & "And Rpc_Cnt = Receiptdetl.Rpc_Cnt And Pd_Code = Receiptdetl.Pd_Code And Nvl(Rfc_Cancel,'N')<> 'C'),0))),0) Rpn_Groamt, "
            ElseIf (flag = "N") Then
                sqlQuery = sqlQuery & "Nvl(receiptdetl.rpn_groamt,0) - (Nvl((Select Sum(Nvl(Refundreceiptdetl.Rpn_Groamt,0)) From "
                sqlQuery = sqlQuery & "Refundreceiptdetl Where Rpc_Slno = Receiptdetl.Rpc_Slno "
                sqlQuery = sqlQuery & "And Rpc_Cnt = Receiptdetl.Rpc_Cnt And Pd_Code = Receiptdetl.Pd_Code And Nvl(Rfc_Cancel,'N')<> 'C'),0)) Rpn_Groamt, "
            End If
            sqlQuery = sqlQuery & "receiptdetl.rpn_disper, "
            sqlQuery = sqlQuery & "receiptdetl.rpn_disamt,receiptdetl.pd_code,PRODESCRIPTION.PDC_DESC ,receiptdetl.do_code,DOCTOR.DOC_NAME , "
            ' The img column gives the caller an icon path for scheme lines and an empty string
            ' for all other lines.
            sqlQuery = sqlQuery & "receiptdetl.rpc_cnt,RECEIPTDETL.RPC_CODE ,receiptdetl.rpc_patient,receiptdetl.rpc_slno,NVL(receiptdetl.RPC_SCHEME,'N') RPC_SCHEME,case when NVL(receiptdetl.RPC_SCHEME,'N') ='Y' then '../Img/umbrella.png'else'' end img, "
            sqlQuery = sqlQuery & "NVL(receiptdetl.RPN_COPAYMENTPER,0) RPN_COPAYMENTPER,NVL(receiptdetl.RPN_DEDUCT,0) RPN_DEDUCT, "
            sqlQuery = sqlQuery & "NVL(receiptdetl.RPN_COPAYMENT,0) RPN_COPAYMENT,receiptmast.sc_code,receiptmast.ins_slno, "
            ' The literal columns disamt, net, DEDUCT and COPAYMENT start at '0.00' as text. They
            ' exist only so the result has slots the caller can fill.
            sqlQuery = sqlQuery & "nvl(receiptdetl.rpn_refund,0)rpn_refund ,receiptmast.rpc_slno,nvl(OPN_DEDUCTPER,0) OPN_DEDUCTPER,'0.00'disamt, '0.00'net,  '0.00'DEDUCT,'0.00'COPAYMENT,Nvl(Receiptmast.Rpc_Cancel,'N') Cancel, "
            sqlQuery = sqlQuery & "NVL(RECEIPTMAST.RPC_COPERBASEDON,'G') Basedon, "
            ' ExcludeLimit comes from Ins_Categwisecopay for the receipt's insurance serial and
            ' the item's product category, and defaults to 'N' when no such row exists.
            sqlQuery = sqlQuery & "Nvl((Select Inc_Excludelimit From Ins_Categwisecopay Where Ins_Slno = Receiptmast.Ins_Slno "
            sqlQuery = sqlQuery & "And Ins_Categwisecopay.Pc_Code = Procategory.Pc_Code),'N') ExcludeLimit, "
            ' RefundDeduct and RefundCopay total the deduct and copay already returned on this
            ' line by refunds that are not cancelled, using the same three-column match as
            ' Rpn_Groamt.
            sqlQuery = sqlQuery & "(NVL((SELECT SUM(NVL(REFUNDRECEIPTDETL.RPN_RTDEDUCT ,0))"
            sqlQuery = sqlQuery & "FROM Refundreceiptdetl "
            sqlQuery = sqlQuery & " WHERE Rpc_Slno = Receiptdetl.Rpc_Slno "
            sqlQuery = sqlQuery & " AND Rpc_Cnt             = Receiptdetl.Rpc_Cnt "
            sqlQuery = sqlQuery & "AND Pd_Code             = Receiptdetl.Pd_Code "
            sqlQuery = sqlQuery & "AND NVL(Rfc_Cancel,'N')<> 'C'"
            sqlQuery = sqlQuery & " ),0)) RefundDeduct, "
            sqlQuery = sqlQuery & "(NVL((SELECT SUM(NVL(REFUNDRECEIPTDETL.RPN_RTCOPAYMENT ,0))"
            sqlQuery = sqlQuery & "FROM Refundreceiptdetl "
            sqlQuery = sqlQuery & " WHERE Rpc_Slno = Receiptdetl.Rpc_Slno "
            sqlQuery = sqlQuery & " AND Rpc_Cnt             = Receiptdetl.Rpc_Cnt "
            sqlQuery = sqlQuery & "AND Pd_Code             = Receiptdetl.Pd_Code "
            sqlQuery = sqlQuery & "AND NVL(Rfc_Cancel,'N')<> 'C'"
            sqlQuery = sqlQuery & " ),0)) RefundCopay, "

            sqlQuery = sqlQuery & " NVL(RECEIPTMAST.RPN_TOTTAX,0) RPN_TOTTAX,NVL(RECEIPTMAST.RPN_TOTTAXCH,0) RPN_TOTTAXCH,NVL(RECEIPTMAST.RPN_TOTTAXCR,0) RPN_TOTTAXCR,RECEIPTMAST.RPC_TAXONNET,  "
            sqlQuery = sqlQuery & " RECEIPTDETL.RPC_TAXCODE TaxCode,TAX.TXC_DESC TaxDesc,NVL(RECEIPTDETL.RPN_TAXPER,0) TaxPerc,NVL(RECEIPTDETL.RPN_TOTTAX,0) TotTaxAmount,  "
            sqlQuery = sqlQuery & " NVL(RECEIPTDETL.RPN_TOTTAXCH,0) TotTaxAmountCash,NVL(RECEIPTDETL.RPN_TOTTAXCR,0) TotTaxAmountCredit,0 RefundTaxAmt,0 RefundTaxAmtCh,0 RefundTaxAmtCr,NVL(DOCTOR_MULTI.DON_TAXSPLITPER,0)TaxSplitPerc,  "
            ' PENDINGAMOUNT is the header net less collected and refunded amounts. For example,
            ' 1000 − (300 + 100) = 600, with nulls treated as 0.
            sqlQuery = sqlQuery & " NVL(RECEIPTMAST.RPN_PTPAYABLE,0) RPN_PTPAYABLE, (NVL(RECEIPTMAST.RPN_NETAMT,0)-(NVL(RECEIPTMAST.RPN_OUTCOLL,0)+ NVL(RECEIPTMAST.RPN_REFUND,0)))PENDINGAMOUNT "
            sqlQuery = sqlQuery & "from receiptdetl,receiptmast,PRODESCRIPTION,doctor,procategory,progroup,tax,DOCTOR_MULTI "
            sqlQuery = sqlQuery & "where PRODESCRIPTION.PD_CODE =RECEIPTDETL.PD_CODE  "
            ' Markers and parameters are appended together and only when their filter applies,
            ' which keeps the positional order rpcslno, opcslno, rpno aligned. A Nothing argument
            ' compares equal to "" in VB, so it is treated as no filter.
            If (rpcslno <> "") Then
                sqlQuery = sqlQuery & "and  receiptdetl.rpc_slno = ?"
                cmd.Parameters.AddWithValue("?", rpcslno)
            End If
            sqlQuery = sqlQuery & " And Prodescription.Pg_Code = Progroup.Pg_Code And Progroup.Pc_Code = Procategory.Pc_Code "
            sqlQuery = sqlQuery & "  and DOCTOR.DO_CODE (+)=RECEIPTDETL.DO_CODE  and receiptdetl.rpc_slno = receiptmast.rpc_slno  "
            ' An empty opcslno does not mean "no filter": it restricts the result to lines whose
            ' opc_slno is null.
            If (opcslno <> "") Then
                sqlQuery = sqlQuery & "and receiptdetl.opc_slno = ? "
                cmd.Parameters.AddWithValue("?", opcslno)
            Else
                sqlQuery = sqlQuery & " AND receiptdetl.opc_slno is null "
            End If
            If (rpno <> "") Then
                sqlQuery = sqlQuery & "and receiptdetl.rp_no = ? "
                cmd.Parameters.AddWithValue("?", rpno)
            End If
            ' rpn_netamt has no NVL here, so a line with a null net amount gives an unknown
            ' comparison and is left out, as are fully refunded lines.
            sqlQuery = sqlQuery & "  and receiptdetl.rpn_netamt -  nvl(receiptdetl.rpn_refund,0)  > 0 "
            sqlQuery = sqlQuery & "  and RECEIPTDETL.RPC_TAXCODE=TAX.TX_CODE(+) "
            ' DOCTOR_MULTI is outer-joined on both the doctor and the line's hospital code, so
            ' TaxSplitPerc falls back to 0 when the doctor has no row for that hospital.
            sqlQuery = sqlQuery & "  and RECEIPTDETL.DO_CODE=DOCTOR_MULTI.DO_CODE(+) and DOCTOR_MULTI.MH_CODE(+)=RECEIPTDETL.MH_CODE  "
            cmd.CommandText = sqlQuery

            Using dr As OleDbDataReader = cmd.ExecuteReader()
                dtPt.Load(dr)
            End Using
            Return dtPt
        Catch ex As Exception
            appSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            conn.Dispose()
        End Try

    End Function
    ''' <summary>
    ''' Returns the stored detail lines of one refund, identified by RFC_SLNO. Null scheme, deduct
    ''' and copay values are replaced by defaults, and zero-valued columns are added for the caller
    ''' to compute into.
    ''' </summary>
    Public Function GetItemDetailssearch(ByVal rfcslno As String) As DataTable
        Dim appSettings As New AppSettings
        Dim cmd As New OleDbCommand
        Dim conn As New OleDbConnection
        Dim sqlQuery As String = ""
        Dim dtPt As New DataTable
        Try
            conn.ConnectionString = appSettings.GetConnectionString()
            conn.Open()
            cmd.Connection = conn

            sqlQuery = "  SELECT  REFUNDRECEIPTDETL.RPN_GROAMT,    "
            sqlQuery = sqlQuery & "            REFUNDRECEIPTDETL.RFD_DATE,    "
            sqlQuery = sqlQuery & "         REFUNDRECEIPTDETL.RFC_SLNO,    "
            sqlQuery = sqlQuery & "         REFUNDRECEIPTDETL.RPC_CNT,    "
            sqlQuery = sqlQuery & "         REFUNDRECEIPTDETL.RPC_SLNO,    "
            sqlQuery = sqlQuery & "         REFUNDRECEIPTDETL.PT_NO,    "
            sqlQuery = sqlQuery & "         REFUNDRECEIPTDETL.RPC_CODE,    "
            sqlQuery = sqlQuery & "         REFUNDRECEIPTDETL.DO_CODE,    "
            sqlQuery = sqlQuery & "         REFUNDRECEIPTDETL.PD_CODE,    "
            sqlQuery = sqlQuery & "         REFUNDRECEIPTDETL.RFC_PATIENT,            "
            sqlQuery = sqlQuery & "         REFUNDRECEIPTDETL.RPN_DISPER,    "
            sqlQuery = sqlQuery & "         REFUNDRECEIPTDETL.RPN_DISAMT,    "
            sqlQuery = sqlQuery & "         REFUNDRECEIPTDETL.RPN_NETAMT,    "
            sqlQuery = sqlQuery & "         REFUNDRECEIPTDETL.RFC_CANCEL,    "
            sqlQuery = sqlQuery & "         REFUNDRECEIPTDETL.US_CODE , "
            sqlQuery = sqlQuery & "            nvl(REFUNDRECEIPTDETL.RPC_SCHEME,'N') RPC_SCHEME,  "
            sqlQuery = sqlQuery & "             nvl(REFUNDRECEIPTDETL.RPN_RTDEDUCT ,0) RPN_RTDEDUCT,  "
            sqlQuery = sqlQuery & "            nvl(REFUNDRECEIPTDETL.RPN_RTCOPAYMENT ,0) RPN_RTCOPAYMENT, "
            ' These constants give every row numeric columns starting at 0, so the caller can
            ' write into them without adding the columns itself.
            sqlQuery = sqlQuery & "            0.00 rpn_copaymentper, "
            sqlQuery = sqlQuery & "            0.00 temp_deduct,0.00 billednetamt,0.00 refdamt,0.00 rpn_dedper, "
            sqlQuery = sqlQuery & "            REFUNDRECEIPTDETL.MH_CODE "
            sqlQuery = sqlQuery & "    FROM REFUNDRECEIPTDETL   "
            sqlQuery = sqlQuery & "where refundreceiptdetl. RFC_SLNO=? "
            cmd.Parameters.AddWithValue("?", If(rfcslno, ""))

            cmd.CommandText = sqlQuery

            Using dr As OleDbDataReader = cmd.ExecuteReader()
                dtPt.Load(dr)
            End Using
            Return dtPt
        Catch ex As Exception
            appSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            conn.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Saves or cancels a refund in one transaction on one connection. With mode "S" it inserts the
    ''' master row and each detail row, closes the listed refund requests and updates credit limits,
    ''' then returns the new RFC_SLNO. With mode "D" it cancels the detail rows, cancels the master
    ''' once no active detail remains, reverses the credit, reopens requests, may write APPLOG, and
    ''' returns "1". Any exception rolls back and returns "". Any other mode commits nothing and
    ''' returns "".
    ''' </summary>
    Public Function SaveRecieptBillRefund(ByVal RefundRecieptList As List(Of BillRefundDto), ByVal RefundRecieptMast As BillRefundDto, ByVal insSlno As String, Optional ByVal appplog As ApplogDto = Nothing, Optional ByVal mode As String = "", Optional ByVal BasedOnRequest As Boolean = False, Optional ByVal ReqSlno As String = "") As String

        Dim appSettings As New AppSettings
        Dim cmd As New OleDbCommand
        Dim conn As New OleDbConnection
        ' trans is Nothing until BeginTransaction succeeds. If opening the connection fails, the
        ' Catch block finds no transaction and skips Rollback.
        Dim trans As OleDbTransaction
        Dim sqlQuery As String
        Dim sqlQuery1 As String
        Dim result As String
        Dim dbc As New ClassDbFunctions
        Dim splVchar() As String
        Dim splVchar3() As String
        Dim Retyval As Integer = 0

        sqlQuery = ""
        result = ""
        Try
            conn.ConnectionString = appSettings.GetConnectionString
            conn.Open()
            cmd.Connection = conn
            ' OleDb requires every command on a connection with a pending transaction to carry
            ' that transaction. Every statement below reuses this cmd, so all of them join the
            ' same transaction.
            trans = conn.BeginTransaction
            cmd.Transaction = trans

            Dim userwisecashclose As String
            Dim dtConsult As DataTable
            Dim consultVisitDate As String
            If mode = "S" Then
                With RefundRecieptMast
                    ' The serial comes from GEN_RECEIPTRFSLNO for the current year, and its first
                    ' two characters are replaced by MH_CODE. For example, "AB000123" with MH_CODE
                    ' "H1" becomes "H1000123". If the lookup returns Nothing, Remove throws and
                    ' the whole save rolls back.
                    result = GetReceiptRefundslNo(Date.Now.Year, .MH_CODE).Remove(0, 2).Insert(0, .MH_CODE)
                    .RFC_SLNO = result
                    ' RF_NO is generated for the session's HoCode rather than for .MH_CODE. This
                    ' lookup and the serial lookup each open their own connection, so they are
                    ' outside this transaction.
                    .RF_NO = GetReceiptRefundNo(.BL_CODE, .RFC_CACR, Web.HttpContext.Current.Session("HoCode").ToString())
                    ' GetReceiptRefundNo returns Nothing only from its error path. Throwing here
                    ' sends control to Catch, which rolls back and returns "".
                    If .RF_NO Is Nothing Then
                        Throw New InvalidOperationException("Refund number could not be generated")
                    End If

                    sqlQuery = " INSERT INTO ""REFUNDRECEIPTMAST"" ( ""BL_CODE"", ""RFC_CACR"", ""RFC_SLNO"", ""RPC_SLNO"", ""CN_CODE"", ""RFN_GROAMT"",  "
                    sqlQuery = sqlQuery & """RFN_DISAMT"", ""RFN_NETAMT"", ""RFC_FINYEAR"", ""RFC_PATIENT"", ""RFC_CANCEL"", ""US_CODE"", ""RF_NO"", ""RFD_DATE"", "
                    sqlQuery = sqlQuery & " ""RFC_COLLPRINT"", ""RPN_RTTOTDEDUCT"", ""RPN_RTTOTCOPAYMENT"", ""RPN_RTPTPAYABLE"", ""RPN_RTCREDIT"", "
                    sqlQuery = sqlQuery & "  ""RFN_CASH"", ""RFN_CHEQUE"", ""RFC_CHQNO"", ""RFD_CHQDATE"", ""RFC_ACCNO"", ""RFC_BANKNAME"", ""RFN_CARD"",  "
                    sqlQuery = sqlQuery & "  ""RFC_CARDNO"", ""RFC_CARDNAME"", ""RFD_EXPDATE"", ""RFC_CU_CODE"", ""RFC_PATPAYONLY"", ""RPC_CONSOLIDATE"",  "
                    sqlQuery = sqlQuery & "  ""MH_CODE"", ""RFC_MACHINE"", ""RFC_OSUSER"", ""RFC_MODULE"", ""RFC_REMARKS"", ""RFD_RETDATE"", ""RFC_RETUSCODE"", ""RFC_RETCNCODE"",""RPN_RTACTCREDIT"",""RFN_TOTTAX"" ,""RFN_TOTTAXCH"" ,""RFN_TOTTAXCR"" ,""RFC_TAXONNET"",  "
                    sqlQuery = sqlQuery & "  ""RFN_TAXSPLIT1"", ""RFN_TAXSPLIT2"", ""RFN_TAXSPLIT1CH"", ""RFN_TAXSPLIT2CH"", ""RFN_TAXSPLIT1CR"", ""RFN_TAXSPLIT2CR""," &
                        " RFC_BANKTRANSTYPE,BP_CODE,BKC_CODE,SW_CODE ) VALUES  "
                    ' RFC_CANCEL is placed into the statement as text instead of being bound, so
                    ' it must already be a valid SQL value expression. An empty value would leave
                    ' an empty slot between commas and the insert would fail.
                    sqlQuery = sqlQuery & "  ( ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, " & .RFC_CANCEL & ", ?, "
                    sqlQuery = sqlQuery & "   ?, to_date(?,'dd/mm/YYYY hh12:mi:ss AM'), ?, ?, ?, ?, ?, ?, ?, ?,  "
                    cmd.Parameters.Clear()
                    ' These 11 values fill the ten markers before RFC_CANCEL and the one marker
                    ' after it. Every value goes through AddTextParams as a string, and Oracle
                    ' converts it to the column's type.
                    AddTextParams(cmd, .BL_CODE, .RFC_CACR, .RFC_SLNO, .RPC_SLNO, .CN_CODE, .RFN_GROAMT, .RFN_DISAMT, .RFN_NETAMT, .RFC_FINYEAR, .RFC_PATIENT, .US_CODE)
                    ' These ten values cover RF_NO, the RFD_DATE to_date and eight more columns.
                    ' The date is formatted with hh:mm:ss tt in InvariantCulture so the AM/PM text
                    ' matches the hh12:mi:ss AM mask.
                    AddTextParams(cmd, .RF_NO, .RFD_DATE.ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture), .RFC_COLLPRINT, .RPN_RTTOTDEDUCT,
                        .RPN_RTTOTCOPAYMENT, .RPN_RTPTPAYABLE, .RPN_RTCREDIT, .RFN_CASH, .RFN_CHEQUE, .RFC_CHQNO)
                    ' For a Date, "<> Nothing" tests against the default value, so an unset cheque
                    ' date inserts NULL. The marker and its parameter are added in the same branch
                    ' so positions stay aligned.
                    If .RFD_CHQDATE <> Nothing Then
                        sqlQuery = sqlQuery & "to_date(?,'dd/mm/YYYY'),"
                        AddTextParams(cmd, .RFD_CHQDATE.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture))
                    Else
                        sqlQuery = sqlQuery & "NULL,"
                    End If
                    sqlQuery = sqlQuery & "  ?, ?, ?, ?, ?, "
                    ' Apostrophes are stripped from account number, bank name and card name.
                    ' Replace is called on these strings directly, so they must not be Nothing or
                    ' the save rolls back.
                    AddTextParams(cmd, .RFC_ACCNO.Replace("'", ""), .RFC_BANKNAME.Replace("'", ""), .RFN_CARD, .RFC_CARDNO, .RFC_CARDNAME.Replace("'", ""))
                    If .RFD_EXPDATE <> Nothing Then
                        sqlQuery = sqlQuery & "to_date(?,'dd/mm/YYYY'),"
                        AddTextParams(cmd, .RFD_EXPDATE.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture))
                    Else
                        sqlQuery = sqlQuery & "NULL,"
                    End If
                    ' Eight markers here match the eight values that follow, from RFC_CU_CODE to
                    ' RFC_REMARKS.
                    sqlQuery = sqlQuery & "?, ?, ?, ?, ?, ?, ?, ? ,"
                    AddTextParams(cmd, .RFC_CU_CODE, .RFC_PATPAYONLY, .RPC_CONSOLIDATE, .MH_CODE, .RFC_MACHINE, .RFC_OSUSER, .RFC_MODULE, .RFC_REMARKS)
                    If .RFD_RETDATE <> Nothing Then
                        sqlQuery = sqlQuery & "to_date(?,'dd/MM/yyyy hh:mi:ss AM'),"
                        AddTextParams(cmd, .RFD_RETDATE.ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture))
                    Else
                        sqlQuery = sqlQuery & "NULL,"
                    End If
                    ' Seven markers: two return codes, RPN_RTACTCREDIT, three tax totals and
                    ' RFC_TAXONNET.
                    sqlQuery = sqlQuery & " ?, ?, ?, ?, ?, ?, ?,"
                    AddTextParams(cmd, .RFC_RETUSCODE, .RFC_RETCNCODE, .RPN_RTACTCREDIT)
                    ' The three master tax totals are bound with their own .NET types instead of
                    ' being converted to text like the other values.
                    cmd.Parameters.AddWithValue("?", .RFN_TOTTAXMast)
                    cmd.Parameters.AddWithValue("?", .RFN_TOTTAXCHMast)
                    cmd.Parameters.AddWithValue("?", .RFN_TOTTAXCRMast)
                    AddTextParams(cmd, .RFC_TAXONNET)
                    ' Six markers for the tax split columns, then four for RFC_BANKTRANSTYPE,
                    ' BP_CODE, BKC_CODE and SW_CODE, which closes the VALUES list.
                    sqlQuery = sqlQuery & " ?, ?, ?, ?, ?, ?,"
                    AddTextParams(cmd, .RFN_TAXSPLIT1, .RFN_TAXSPLIT2, .RFN_TAXSPLIT1CH, .RFN_TAXSPLIT2CH, .RFN_TAXSPLIT1CR, .RFN_TAXSPLIT2CR)
                    sqlQuery = sqlQuery & "?, ?, ?, ?)"
                    AddTextParams(cmd, .Rfc_Banktranstype, .Bp_Code, .Bkc_Code, .Sw_Code)
                    cmd.CommandText = sqlQuery
                    cmd.ExecuteNonQuery()
                    ' Closes the refund requests listed in ReqSlno and stamps each with this
                    ' refund's serial and user. ReqSlno is comma-separated, and each item is
                    ' trimmed of spaces and single quotes, so "'R1', 'R2'" and "R1,R2" both bind
                    ' R1 and R2. US_CODE and RFC_SLNO are bound first because their markers come
                    ' before the IN list.
                    If BasedOnRequest = True Then
                        If ReqSlno.Trim.Length > 0 Then
                            Dim reqSlnoMarks As New List(Of String)
                            cmd.Parameters.Clear()
                            AddTextParams(cmd, .US_CODE, .RFC_SLNO)
                            For Each reqSlnoItem As String In ReqSlno.Split(","c)
                                reqSlnoMarks.Add("?")
                                AddTextParams(cmd, reqSlnoItem.Trim().Trim("'"c).Trim())
                            Next
                            sqlQuery = " UPDATE REFUNDREQMAST SET RFC_CLOSE='Y', RFC_CLS_USCODE=?, RFD_CLS_DATE=SYSDATE,   "
                            sqlQuery = sqlQuery & " RFC_MODULECONVSLNO=? WHERE RRC_SLNO IN (" & String.Join(",", reqSlnoMarks) & ") "
                            cmd.CommandText = sqlQuery
                            cmd.ExecuteNonQuery()
                        End If
                    End If
                    ' Double Credit Updation
                    If .RFC_CU_CODE <> "" And .RFC_CACR = "R" Or .RFC_CACR = "O" And insSlno <> "" Then
                        ' This block runs when (RFC_CU_CODE is non-empty and RFC_CACR is "R") or
                        ' (RFC_CACR is "O" and insSlno is non-empty), because And binds tighter
                        ' than Or in VB. The visit date read here is used as dtConsult.Rows(0)
                        ' below, so a receipt with no Visitkey row throws and rolls back the save.
                        sqlQuery = "Select Vsd_Date From Visitkey Where Vsc_Slno = (Select Vsc_Slno From Receiptmast Where Rpc_Slno = ?)"
                        cmd.Parameters.Clear()
                        AddTextParams(cmd, .RPC_SLNO)
                        dtConsult = New DataTable
                        cmd.CommandText = sqlQuery
                        Using dr As OleDbDataReader = cmd.ExecuteReader()
                            dtConsult.Load(dr)
                        End Using
                        ' The refund's own customer code is used when it is set. Otherwise, given
                        ' an insurance serial, the customer is looked up through Patinsurance and
                        ' Insurancemaster.
                        Dim insUpdcuCode As String = .RFC_CU_CODE
                        sqlQuery = "Select Cu_Code From Insurancemaster Where In_Code = (Select In_Code From Patinsurance Where Ins_Slno = ?)"
                        If insUpdcuCode = "" And insSlno <> "" Then
                            cmd.CommandText = sqlQuery
                            cmd.Parameters.Clear()
                            AddTextParams(cmd, insSlno)
                            insUpdcuCode = cmd.ExecuteScalar()
                        End If
                        ' Fn_Getcustomercrlimit receives customer, visit date, RPN_RTACTCREDIT as
                        ' a Double, and HoCode. It returns comma-separated text, and only its
                        ' first field is tested for "Y".
                        sqlQuery = "Select Fn_Getcustomercrlimit(?,to_date( ?,'dd/mm/yyyy'),?,?) From Dual"
                        cmd.Parameters.Clear()
                        AddTextParams(cmd, insUpdcuCode, dbc.GetDateString(dtConsult.Rows(0).Item("Vsd_Date"), "dd/MM/yyyy"))
                        cmd.Parameters.AddWithValue("?", Convert.ToDouble(.RPN_RTACTCREDIT))
                        AddTextParams(cmd, Web.HttpContext.Current.Session("HoCode"))
                        cmd.CommandText = sqlQuery
                        splVchar = cmd.ExecuteScalar.ToString().Split(",")
                        If splVchar(0) = "Y" Then
                            ' The refund amount goes in the fourth argument with 0 in the third
                            ' and a final 2. The cancel path swaps the amount and the 0 and passes
                            ' 1, so the two calls mirror each other.
                            sqlQuery = "Begin Proc_Customercrlimit_Upd(?,to_date( ?,'dd/mm/yyyy'),0,?,?,2);End;"
                            cmd.Parameters.Clear()
                            AddTextParams(cmd, insUpdcuCode, dbc.GetDateString(dtConsult.Rows(0).Item("Vsd_Date"), "dd/MM/yyyy"))
                            cmd.Parameters.AddWithValue("?", Convert.ToDouble(.RPN_RTACTCREDIT))
                            AddTextParams(cmd, Web.HttpContext.Current.Session("HoCode"))
                            cmd.CommandText = sqlQuery
                            cmd.ExecuteNonQuery()
                        End If
                        ' The patient daily limit is adjusted only when PT_NO is not blank. Trim
                        ' of Nothing gives "" in VB, so a missing PT_NO also skips this part.
                        If Trim(.PT_NO) <> "" Then
                            sqlQuery = "Select Fn_Getptdailycrlimit(?,?,to_date( ?,'dd/mm/yyyy'),?,?,0) From Dual"
                            cmd.Parameters.Clear()
                            AddTextParams(cmd, .PT_NO, insUpdcuCode, dbc.GetDateString(dtConsult.Rows(0).Item("Vsd_Date"), "dd/MM/yyyy"))
                            cmd.Parameters.AddWithValue("?", Convert.ToDouble(.RPN_RTACTCREDIT))
                            AddTextParams(cmd, Web.HttpContext.Current.Session("HoCode"))
                            cmd.CommandText = sqlQuery
                            splVchar3 = cmd.ExecuteScalar.ToString().Split(",")
                            If splVchar3(0) = "Y" Then
                                ' This mirrors the customer update for the patient daily limit: 0
                                ' then the amount, with 2, while the cancel path uses the amount
                                ' then 0, with 1.
                                sqlQuery = "Begin Proc_Ptdailycrlimit_Upd(?,?,to_date( ?,'dd/mm/yyyy'),0,?,2,?);End;"
                                cmd.Parameters.Clear()
                                AddTextParams(cmd, .PT_NO, insUpdcuCode, dbc.GetDateString(dtConsult.Rows(0).Item("Vsd_Date"), "dd/MM/yyyy"))
                                cmd.Parameters.AddWithValue("?", Convert.ToDouble(.RPN_RTACTCREDIT))
                                AddTextParams(cmd, Web.HttpContext.Current.Session("HoCode"))
                                cmd.CommandText = sqlQuery
                                cmd.ExecuteNonQuery()
                            End If
                        End If
                    End If
                End With
                ' Detail rows are inserted only after the master row, in the same transaction.
                ' Each row is stamped with the master's serial, so every detail row of one save
                ' shares that RFC_SLNO.
                For Each selectionDetl As BillRefundDto In RefundRecieptList

                    With selectionDetl
                        'Detail table saving 
                        .RFC_SLNO = result
                        sqlQuery = " INSERT INTO ""REFUNDRECEIPTDETL"" ( ""RPN_GROAMT"", ""RFD_DATE"", ""RFC_SLNO"", ""RPC_CNT"", ""RPC_SLNO"", ""PT_NO"", "
                        sqlQuery = sqlQuery & " ""RPC_CODE"", ""DO_CODE"", ""PD_CODE"", ""RFC_PATIENT"", ""RPN_DISPER"", ""RPN_DISAMT"", ""RPN_NETAMT"", ""RFC_CANCEL"",  "
                        sqlQuery = sqlQuery & " ""US_CODE"", ""RPC_SCHEME"", ""RPN_RTDEDUCT"", ""RPN_RTCOPAYMENT"", ""MH_CODE"", ""RFC_TAXCODE"", ""RFN_TAXPER"", ""RFN_TOTTAX"", ""RFN_TOTTAXCH"", ""RFN_TOTTAXCR"", "
                        sqlQuery = sqlQuery & " ""RFN_TAXSPLITPER"", ""RFN_TAXSPLIT1"", ""RFN_TAXSPLIT2"", ""RFN_TAXSPLIT1CH"", ""RFN_TAXSPLIT2CH"", ""RFN_TAXSPLIT1CR"", ""RFN_TAXSPLIT2CR"" ) VALUES "
                        sqlQuery = sqlQuery & "  ( ?, to_date(?,'dd/mm/YYYY hh12:mi:ss AM'), ?, ?, ?, ?, ?, "
                        sqlQuery = sqlQuery & "   ?, ?, ?, ?, ?, ?, " & .RFC_CANCEL & ", ?, ?, ?, ?, ?,"
                        sqlQuery = sqlQuery & " ?, ?, ?, ?, ? , "
                        sqlQuery = sqlQuery & "   ?, ?, ?, ?, ?, ?, ? ) "
                        cmd.Parameters.Clear()
                        ' The 30 markers in this insert are bound in exact column order: 7, then
                        ' 11 (skipping the inline RFC_CANCEL), then the tax code, four typed tax
                        ' amounts, and seven split values.
                        AddTextParams(cmd, .RPN_GROAMT, .RFD_DATE.ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture), .RFC_SLNO, .RPC_CNT, .RPC_SLNO, .PT_NO, .RPC_CODE)
                        AddTextParams(cmd, .DO_CODE, .PD_CODE, .RFC_PATIENT, .RPN_DISPER, .RPN_DISAMT, .RPN_NETAMT, .US_CODE, .RPC_SCHEME, .RPN_RTDEDUCT, .RPN_RTCOPAYMENT, .MH_CODE)
                        AddTextParams(cmd, .RFC_TAXCODE)
                        cmd.Parameters.AddWithValue("?", .RFN_TAXPER)
                        cmd.Parameters.AddWithValue("?", .RFN_TOTTAX)
                        cmd.Parameters.AddWithValue("?", .RFN_TOTTAXCH)
                        cmd.Parameters.AddWithValue("?", .RFN_TOTTAXCR)
                        AddTextParams(cmd, .RFN_TAXSPLITPER, .RFN_TAXSPLIT1, .RFN_TAXSPLIT2, .RFN_TAXSPLIT1CH, .RFN_TAXSPLIT2CH, .RFN_TAXSPLIT1CR, .RFN_TAXSPLIT2CR)
                        cmd.CommandText = sqlQuery
                        cmd.ExecuteNonQuery()
                        ' For a line whose RPC_CODE is "CN", this marks the matching visitdetl row
                        ' for the receipt's latest visit and that doctor as vsc_fees 'N' and
                        ' vsd_refund 'Y'. The cancel path sets these back.
                        If .RPC_CODE = "CN" Then
                            sqlQuery = "update visitdetl set vsc_fees='N',vsd_refund='Y' WHERE Vsc_Slno=(Select max(VISITMAST.Vsc_Slno) From Receiptmast,VISITMAST Where "
                            sqlQuery = sqlQuery & " Receiptmast.VSC_SLNO=VISITMAST.VSC_SLNOUNIQ and Receiptmast.Rpc_Slno =VISITMAST.Rpc_Slno AND Receiptmast.Rpc_Slno  = ?)   and do_code=?"
                            cmd.Parameters.Clear()
                            AddTextParams(cmd, .RPC_SLNO, .DO_CODE)
                            cmd.CommandText = sqlQuery
                            cmd.ExecuteNonQuery()
                        End If
                    End With
                Next
            End If

            ' Cancel mode sets RFC_CANCEL on each detail row, keyed by RFC_SLNO and RPC_CNT.
            ' Retyval keeps only the row count of the last update, and it decides later whether
            ' APPLOG is written.
            If mode = "D" Then
                For Each selectionlist As BillRefundDto In RefundRecieptList

                    With selectionlist
                        sqlQuery = " UPDATE ""REFUNDRECEIPTDETL"" SET ""RFC_CANCEL"" = ? WHERE ""RFC_SLNO"" = ? AND ""RPC_CNT"" = ?  "
                        cmd.Parameters.Clear()
                        AddTextParams(cmd, selectionlist.RFC_CANCEL, selectionlist.RFC_SLNO, .RPC_CNT)
                        cmd.CommandText = sqlQuery
                        Retyval = cmd.ExecuteNonQuery()

                    End With
                Next

                ' Counts the detail rows still not cancelled. The master is cancelled and the
                ' credit reversed only when none remain, so a partial cancel leaves the master
                ' active.
                Dim count As Integer = 0
                sqlQuery = " select count(*)counts from REFUNDRECEIPTDETL where ""RFC_SLNO"" = ? and  NVL(""RFC_CANCEL"",'N') <> 'C' "
                cmd.Parameters.Clear()
                AddTextParams(cmd, RefundRecieptMast.RFC_SLNO)
                cmd.CommandText = sqlQuery
                If Not IsDBNull(cmd.ExecuteScalar()) Then
                    count = CInt(cmd.ExecuteScalar())
                End If

                If count < 1 Then
                    With RefundRecieptMast
                        sqlQuery = " UPDATE ""REFUNDRECEIPTMAST"" SET ""RFC_CANCEL"" = ?, ""RFC_CANREMARKS"" = ?,  "
                        sqlQuery = sqlQuery & """BMC_CANUSCODE"" = ?, ""BMD_CANDATE"" = sysdate WHERE ""RFC_SLNO"" = ?  "
                        cmd.Parameters.Clear()
                        AddTextParams(cmd, .RFC_CANCEL, .RFC_CANREMARKS, .BMC_CANUSCODE, .RFC_SLNO)
                        cmd.CommandText = sqlQuery
                        cmd.ExecuteNonQuery()


                        'DoubleCredit
                        Dim actCredit As Double
                        ' The credit to reverse is read from the stored master row and not taken
                        ' from the DTO, so the reversal uses the amount saved at insert. With no
                        ' row, the Nothing result converts to 0.
                        sqlQuery = "Select Nvl(Rpn_Rtactcredit,0) Credit From Refundreceiptmast Where Rfc_Slno = ?"
                        cmd.Parameters.Clear()
                        AddTextParams(cmd, .RFC_SLNO)
                        cmd.CommandText = sqlQuery
                        actCredit = cmd.ExecuteScalar
                        Dim dtMastData As DataTable
                        ' With no GROUP BY, MIN and MAX return exactly one row even when nothing
                        ' matches, and DBNull values then become "". Consult_do_code holds the
                        ' doctor from a "CN" line when there is one, and null otherwise.
                        sqlQuery = "Select min(Refundreceiptmast.Rfc_Cu_Code) Rfc_Cu_Code,min(Refundreceiptmast.Rfc_Cacr) Rfc_Cacr,min(Refundreceiptmast.Rpc_Slno) Rpc_Slno,"
                        sqlQuery = sqlQuery & " max(decode(Refundreceiptdetl.rpc_code,'CN',Refundreceiptdetl.do_code,null)) Consult_do_code From Refundreceiptmast,Refundreceiptdetl Where "
                        sqlQuery = sqlQuery & " Refundreceiptmast.Rfc_Slno = ? and Refundreceiptmast.Rfc_Slno =Refundreceiptdetl.Rfc_Slno "
                        cmd.Parameters.Clear()
                        AddTextParams(cmd, .RFC_SLNO)
                        dtMastData = New DataTable
                        cmd.CommandText = sqlQuery
                        Using dr As OleDbDataReader = cmd.ExecuteReader()
                            dtMastData.Load(dr)
                        End Using
                        If dtMastData.Rows.Count > 0 Then
                            ' The DTO's CACR, customer and receipt serial are overwritten with the
                            ' stored values, so the condition and the reversal below follow the
                            ' saved refund.
                            .RFC_CACR = dtMastData.Rows(0).Item("Rfc_Cacr").ToString
                            .RFC_CU_CODE = dtMastData.Rows(0).Item("Rfc_Cu_Code").ToString
                            .RPC_SLNO = dtMastData.Rows(0).Item("Rpc_Slno").ToString
                            If IsDBNull(dtMastData.Rows(0).Item("Consult_do_code")) = False Then
                                ' This undoes the insert path's visit flag: vsc_fees goes back to
                                ' 'Y' and vsd_refund is cleared for the consultation doctor.
                                sqlQuery = "update visitdetl set vsc_fees='Y',vsd_refund='' WHERE Vsc_Slno=(Select max(VISITMAST.Vsc_Slno) From Receiptmast,VISITMAST Where "
                                sqlQuery = sqlQuery & " Receiptmast.VSC_SLNO=VISITMAST.VSC_SLNOUNIQ and Receiptmast.Rpc_Slno =VISITMAST.Rpc_Slno AND Receiptmast.Rpc_Slno  = ?)   and do_code=?"
                                cmd.Parameters.Clear()
                                AddTextParams(cmd, .RPC_SLNO, dtMastData.Rows(0).Item("Consult_do_code"))
                                cmd.CommandText = sqlQuery
                                cmd.ExecuteNonQuery()
                            End If
                        End If
                        ' The insSlno argument is replaced by the receipt's own Ins_Slno. A DBNull
                        ' result becomes "".
                        sqlQuery = "Select Ins_Slno From Receiptmast Where Rpc_Slno = ?"
                        cmd.Parameters.Clear()
                        AddTextParams(cmd, .RPC_SLNO)
                        cmd.CommandText = sqlQuery
                        insSlno = IIf(IsDBNull(cmd.ExecuteScalar), "", cmd.ExecuteScalar)
                        ' This uses the same precedence as the insert path: (customer set and "R")
                        ' or ("O" and insurance serial set).
                        If .RFC_CU_CODE <> "" And .RFC_CACR = "R" Or .RFC_CACR = "O" And insSlno <> "" Then
                            sqlQuery = "Select Vsd_Date From Visitkey Where Vsc_Slno = (Select Vsc_Slno From Receiptmast Where Rpc_Slno = ?)"
                            cmd.Parameters.Clear()
                            AddTextParams(cmd, .RPC_SLNO)
                            dtConsult = New DataTable
                            cmd.CommandText = sqlQuery
                            Using dr As OleDbDataReader = cmd.ExecuteReader()
                                dtConsult.Load(dr)
                            End Using
                            Dim insUpdcuCode As String = .RFC_CU_CODE
                            sqlQuery = "Select Cu_Code From Insurancemaster Where In_Code = (Select In_Code From Patinsurance Where Ins_Slno = ?)"
                            If insUpdcuCode = "" And insSlno <> "" Then
                                cmd.CommandText = sqlQuery
                                cmd.Parameters.Clear()
                                AddTextParams(cmd, insSlno)
                                insUpdcuCode = cmd.ExecuteScalar()
                            End If
                            sqlQuery = "Select Fn_Getcustomercrlimit(?,to_date( ?,'dd/mm/yyyy'),?,?) From Dual"
                            cmd.Parameters.Clear()
                            AddTextParams(cmd, insUpdcuCode, dbc.GetDateString(dtConsult.Rows(0).Item("Vsd_Date"), "dd/MM/yyyy"))
                            cmd.Parameters.AddWithValue("?", actCredit)
                            AddTextParams(cmd, Web.HttpContext.Current.Session("HoCode"))
                            cmd.CommandText = sqlQuery
                            splVchar = cmd.ExecuteScalar.ToString().Split(",")
                            If splVchar(0) = "Y" Then
                                ' The reversal puts actCredit in the third argument and 0 in the
                                ' fourth with a final 1, the reverse of the insert call.
                                sqlQuery = "Begin Proc_Customercrlimit_Upd(?,to_date( ?,'dd/mm/yyyy'),?,0,?,1);End;"
                                cmd.Parameters.Clear()
                                AddTextParams(cmd, insUpdcuCode, dbc.GetDateString(dtConsult.Rows(0).Item("Vsd_Date"), "dd/MM/yyyy"))
                                cmd.Parameters.AddWithValue("?", actCredit)
                                AddTextParams(cmd, Web.HttpContext.Current.Session("HoCode"))
                                cmd.CommandText = sqlQuery
                                cmd.ExecuteNonQuery()
                            End If
                            If Trim(.PT_NO) <> "" Then
                                sqlQuery = "Select Fn_Getptdailycrlimit(?,?,to_date( ?,'dd/mm/yyyy'),?,?,0) From Dual"
                                cmd.Parameters.Clear()
                                AddTextParams(cmd, .PT_NO, insUpdcuCode, dbc.GetDateString(dtConsult.Rows(0).Item("Vsd_Date"), "dd/MM/yyyy"))
                                cmd.Parameters.AddWithValue("?", actCredit)
                                AddTextParams(cmd, Web.HttpContext.Current.Session("HoCode"))
                                cmd.CommandText = sqlQuery
                                splVchar3 = cmd.ExecuteScalar.ToString().Split(",")
                                If splVchar3(0) = "Y" Then
                                    sqlQuery = "Begin Proc_Ptdailycrlimit_Upd(?,?,to_date( ?,'dd/mm/yyyy'),?,0,1,?);End;"
                                    cmd.Parameters.Clear()
                                    AddTextParams(cmd, .PT_NO, insUpdcuCode, dbc.GetDateString(dtConsult.Rows(0).Item("Vsd_Date"), "dd/MM/yyyy"))
                                    cmd.Parameters.AddWithValue("?", actCredit)
                                    AddTextParams(cmd, Web.HttpContext.Current.Session("HoCode"))
                                    cmd.CommandText = sqlQuery
                                    cmd.ExecuteNonQuery()
                                End If
                            End If
                        End If

                        ' Reopens the 'OPR' requests that this refund closed, found through
                        ' RFC_MODULECONVSLNO, and clears their close user, date and link. This
                        ' pairs with the request closing done in mode "S".
                        sqlQuery = " UPDATE REFUNDREQMAST SET RFC_CLOSE='N', RFC_CLS_USCODE=NULL, RFD_CLS_DATE=NULL,   "
                        sqlQuery = sqlQuery & " RFC_MODULECONVSLNO=NULL WHERE RFC_MODULECONVSLNO = ? AND RFC_TYPE='OPR' "
                        cmd.Parameters.Clear()
                        AddTextParams(cmd, .RFC_SLNO)
                        cmd.CommandText = sqlQuery
                        cmd.ExecuteNonQuery()
                    End With
                End If

                Dim sqlQueryApplog As String
                ' APPLOG is written only when the last detail update changed exactly one row. In
                ' that case appplog must not be Nothing, or the member access throws and the whole
                ' cancel rolls back.
                If Retyval = 1 Then
                    With appplog
                        sqlQueryApplog = " INSERT INTO APPLOG ( APC_MODULE , APD_DATE , APC_DOCNO , APD_DOCDATE , APC_TYPE ,  "
                        sqlQueryApplog = sqlQueryApplog & "APC_BEFORE , APC_ACTION , APC_AFTER , PT_NO , US_CODE , APC_REASON , CREATED_US_CODE  "
                        sqlQueryApplog = sqlQueryApplog & ", apc_mhcode , APC_MACHINE , APC_OSUSER , APC_MODULEFROM ) VALUES ( ? , SYSDATE ,  "
                        sqlQueryApplog = sqlQueryApplog & "? ,SYSDATE, ? , ? , ? , ? ,  "
                        sqlQueryApplog = sqlQueryApplog & "? , ? , ? , ? , ?," _
                            & "?,?,?  )  "
                        cmd.Parameters.Clear()
                        AddTextParams(cmd, .APC_MODULE, .APC_DOCNO, .APC_TYPE, .APC_BEFORE, .APC_ACTION, .APC_AFTER,
                            .PT_NO, .US_CODE, .APC_REASON, .CREATED_US_CODE, .apc_mhcode, .APC_MACHINE, .APC_OSUSER, .APC_MODULEFROM)

                        cmd.CommandText = sqlQueryApplog
                        cmd.ExecuteNonQuery()
                    End With
                End If

                ' "1" is returned whether or not the master itself was cancelled.
                result = "1"

            End If

            ' Commit comes after every statement, so the inserts, credit calls and request updates
            ' succeed or fail together.
            trans.Commit()
            conn.Close()
            Return result
        Catch ex As Exception
            ' Rollback undoes every statement run on this connection. The serial and refund-number
            ' lookups ran on separate connections and are outside this rollback.
            If trans IsNot Nothing Then
                If trans IsNot Nothing Then trans.Rollback()
            End If
            appSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return ""
        Finally
            cmd.Dispose()
            conn.Dispose()
        End Try


    End Function


    ''' <summary>
    ''' Adds one "?" parameter per value, in argument order, always as a string from CStr. Nothing
    ''' and DBNull become "". Dates are formatted by callers before they get here, because CStr
    ''' would use the thread culture.
    ''' </summary>
    Private Shared Sub AddTextParams(ByVal cmd As OleDbCommand, ByVal ParamArray values() As Object)
        For Each value As Object In values
            cmd.Parameters.AddWithValue("?", If(value Is Nothing OrElse IsDBNull(value), "", CStr(value)))
        Next
    End Sub

    ''' <summary>
    ''' Returns one row per refund detail line, ordered by RPC_CNT, for printing. Each row also
    ''' carries the master, receipt, patient, doctor, department, category and tax fields. The
    ''' salutation join has no (+), so a receipt whose SA_CODE has no salutation row returns no rows
    ''' at all.
    ''' </summary>
    Public Function PrintBillRefund(ByVal rfcslno As String) As DataTable

        Dim appSettings As New AppSettings
        Dim cmd As New OleDbCommand
        Dim conn As New OleDbConnection
        Dim sqlQuery As String = ""
        Dim dtRef As New DataTable
        Try
            conn.ConnectionString = appSettings.GetConnectionString()
            conn.Open()
            cmd.Connection = conn
            sqlQuery = "  SELECT REFUNDRECEIPTMAST.RFC_CACR, "
            sqlQuery = sqlQuery & "       REFUNDRECEIPTMAST.RF_NO, "
            sqlQuery = sqlQuery & "       REFUNDRECEIPTMAST.RFD_DATE,  "
            sqlQuery = sqlQuery & "       REFUNDRECEIPTMAST.US_CODE, "
            sqlQuery = sqlQuery & "          (select usc_alias from users where us_code=REFUNDRECEIPTMAST.US_CODE) uscalias, "
            sqlQuery = sqlQuery & "       PRODESCRIPTION.PDC_DESC, "
            sqlQuery = sqlQuery & "       REFUNDRECEIPTDETL.RPN_GROAMT,  "
            sqlQuery = sqlQuery & "       REFUNDRECEIPTDETL.RPN_DISAMT , "
            sqlQuery = sqlQuery & "       RECEIPTMAST.RP_NO, "
            sqlQuery = sqlQuery & "        initcap(SALUTATION.SAC_ALIAS || ' '||receiptmast.PTC_NAME) ptname, "
            sqlQuery = sqlQuery & "       RECEIPTMAST.PT_NO,                     "
            sqlQuery = sqlQuery & "       refundreceiptdetl.DO_CODE, "
            ' Department description and alias come from the doctor's speciality, and only for
            ' doctors with status 'Y'. For any other doctor they come back null.
            sqlQuery = sqlQuery & " (SELECT department.dpc_desc  FROM DOCTOR ,  DEPARTMENT ,  SPECIALITY  WHERE ( SPECIALITY.DP_CODE = DEPARTMENT.DP_CODE ) and   ( SPECIALITY.SP_CODE = DOCTOR.SP_CODE ) and           NVL(DOCTOR.DOC_STATUS,'N') ='Y'  and DOCTOR.DO_CODE =refundreceiptdetl.DO_CODE) dpcdesc, "
            sqlQuery = sqlQuery & " (SELECT DEPARTMENT.DPC_ALIAS  FROM DOCTOR ,  DEPARTMENT ,  SPECIALITY  WHERE ( SPECIALITY.DP_CODE = DEPARTMENT.DP_CODE ) and   ( SPECIALITY.SP_CODE = DOCTOR.SP_CODE ) and           NVL(DOCTOR.DOC_STATUS,'N') ='Y'  and DOCTOR.DO_CODE =refundreceiptdetl.DO_CODE) dpcalias, "
            sqlQuery = sqlQuery & "      (select DOC_NAME from doctor where refundreceiptdetl.DO_CODE=doctor.do_code) docname, "
            sqlQuery = sqlQuery & "        procategory.pcc_alias, "
            sqlQuery = sqlQuery & "      REFUNDRECEIPTDETL.RPN_DISPER, "
            sqlQuery = sqlQuery & "        REFUNDRECEIPTDETL.RPN_NETAMT, "
            sqlQuery = sqlQuery & "      RECEIPTMAST.cu_code, "

            sqlQuery = sqlQuery & "        NVL(REFUNDRECEIPTMAST.RPN_RTTOTDEDUCT,0)RPN_RTTOTDEDUCT,  "
            sqlQuery = sqlQuery & "        NVL(REFUNDRECEIPTMAST.RPN_RTTOTCOPAYMENT,0)RPN_RTTOTCOPAYMENT,  "
            sqlQuery = sqlQuery & "        NVL(REFUNDRECEIPTMAST.RPN_RTPTPAYABLE,0)RPN_RTPTPAYABLE,  "
            sqlQuery = sqlQuery & "        NVL(REFUNDRECEIPTMAST.RPN_RTCREDIT,0)RPN_RTCREDIT  , "
            sqlQuery = sqlQuery & "        nvl(REFUNDRECEIPTDETL.RPC_SCHEME,0) RPC_SCHEME, "
            sqlQuery = sqlQuery & "        ins_slno, "
            sqlQuery = sqlQuery & "        RECEIPTMAST.rp_no,INITCAP (currancy), "
            ' Age shows years when non-zero, else months when non-zero, else days. For example, 0
            ' years and 4 months gives "4 M", and 0, 0 and 12 days gives "12 D".
            sqlQuery = sqlQuery & "        DECODE (NVL (PATIENT.ptn_yearage, 0), "
            sqlQuery = sqlQuery & "              0, DECODE (NVL (PATIENT.ptn_monthage, 0), "
            sqlQuery = sqlQuery & "                             0, TO_CHAR (PATIENT.ptn_dayage) || ' D', "
            sqlQuery = sqlQuery & "                             TO_CHAR (PATIENT.ptn_monthage) || ' M' "
            sqlQuery = sqlQuery & "                            ), "
            sqlQuery = sqlQuery & "              TO_CHAR (PATIENT.ptn_yearage) || ' Y' "
            sqlQuery = sqlQuery & "             ) age, "
            sqlQuery = sqlQuery & "             PATIENT.PTC_LOADD1, PATIENT.PTC_LOADD2, "
            ' Only 'M' stays 'M'. Every other value, including null, prints as 'F'.
            sqlQuery = sqlQuery & "        DECODE (PATIENT.ptc_sex, 'M', 'M', 'F') ptc_sex,receiptmast.sc_code, "
            sqlQuery = sqlQuery & " NVL(REFUNDRECEIPTMAST.RFN_TOTTAX,0)TOTALTAXMAST,NVL(REFUNDRECEIPTMAST.RFN_TAXSPLIT1,0)TAXSPLIT1MAST,NVL(REFUNDRECEIPTMAST.RFN_TAXSPLIT2,0)TAXSPLIT2MAST,  "
            sqlQuery = sqlQuery & " TAX.TXC_DESC,NVL(REFUNDRECEIPTDETL.RFN_TOTTAX,0)TOTALTAXDETL,NVL(REFUNDRECEIPTDETL.RFN_TAXSPLIT1,0)TAXSPLIT1DETL,NVL(REFUNDRECEIPTDETL.RFN_TAXSPLIT2,0)TAXSPLIT2DETL,NVL(REFUNDRECEIPTMAST.RFN_TOTTAXCH,0)RFN_TOTTAXCH,NVL(REFUNDRECEIPTMAST.RFN_TOTTAXCR,0)RFN_TOTTAXCR,NVL(REFUNDRECEIPTMAST.RFC_CANCEL,'N')RFC_CANCEL,    "
            sqlQuery = sqlQuery & "       NVL ( "
            ' rpn_noninsred totals the net amount of this refund's lines whose scheme flag is 'N'
            ' or null, and gives 0 when there are none.
            sqlQuery = sqlQuery & "          (SELECT NVL (SUM (Rdetl.RPN_NETAMT), 0) "
            sqlQuery = sqlQuery & "             FROM refundreceiptdetl Rdetl"
            sqlQuery = sqlQuery & "            WHERE NVL (rpc_scheme, 'N') = 'N' "
            sqlQuery = sqlQuery & "                  AND Rdetl.RFC_SLNO = refundreceiptmast.RFC_SLNO), "
            sqlQuery = sqlQuery & "          0) "
            sqlQuery = sqlQuery & "          rpn_noninsred "
            sqlQuery = sqlQuery & "FROM REFUNDRECEIPTMAST,SALUTATION,REFUNDRECEIPTDETL ,RECEIPTMAST, PRODESCRIPTION,progroup,procategory,hospital,patient,TAX "
            sqlQuery = sqlQuery & "WHERE refundreceiptmast.rfc_slno=refundreceiptdetl.rfc_slno and "
            sqlQuery = sqlQuery & "patient.pt_no(+)=receiptmast.pt_no and "
            sqlQuery = sqlQuery & "refundreceiptmast.rpc_slno=receiptmast.rpc_slno and "
            sqlQuery = sqlQuery & "receiptmast.SA_CODE =SALUTATION.SA_CODE AND "
            sqlQuery = sqlQuery & "REFUNDRECEIPTDETL.RFC_TAXCODE=TAX.TX_CODE(+) AND "
            sqlQuery = sqlQuery & "REFUNDRECEIPTDETL.PD_CODE =PRODESCRIPTION.PD_CODE  AND "
            sqlQuery = sqlQuery & "refundreceiptmast.RFC_SLNO=? and "
            cmd.Parameters.AddWithValue("?", If(rfcslno, ""))
            sqlQuery = sqlQuery & "( PROGROUP.PC_CODE = PROCATEGORY.PC_CODE ) and  "
            sqlQuery = sqlQuery & "( PRODESCRIPTION.PG_CODE = PROGROUP.PG_CODE )  "
            sqlQuery = sqlQuery & "order by refundreceiptdetl.RPC_CNT "
            cmd.CommandText = sqlQuery
            Using dr As OleDbDataReader = cmd.ExecuteReader()
                dtRef.Load(dr)
            End Using

            Return dtRef

        Catch ex As Exception

            appSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            conn.Dispose()
        End Try

    End Function


    ''' <summary>
    ''' Counts the OPDAYCLOSE rows for the counter whose from/to refund range contains rfcslno, and
    ''' returns the count as a string: "0" means no day close covers it.
    ''' </summary>
    Public Function GetOPdaycloseOPBill(ByVal rfcslno As String, ByVal counter As String) As String
        Dim appSettings As New AppSettings
        Dim cmd As New OleDbCommand
        Dim conn As New OleDbConnection
        Dim sqlQuery As String = ""
        Dim cnt As String
        cnt = ""
        Try
            conn.ConnectionString = appSettings.GetConnectionString()
            conn.Open()
            cmd.Connection = conn

            sqlQuery = " select count ( *) from OPDAYCLOSE where ? between OPDAYCLOSE.DAC_FROM_OPBILLREF and OPDAYCLOSE.DAC_TO_OPBILLREF AND OPDAYCLOSE.CN_CODE =? "
            cmd.Parameters.AddWithValue("?", If(rfcslno, ""))
            cmd.Parameters.AddWithValue("?", If(counter, ""))

            cmd.CommandText = sqlQuery
            cnt = cmd.ExecuteScalar()

            Return cnt
        Catch ex As Exception
            appSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            conn.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Runs the delete checks for a refund in order and returns the first failing message, or
    ''' "success". The checks are: consolidated line, already cancelled, credit-refund link, posted
    ''' to FA, cash close or day close, counter, back date. dtRefmast.Rows(0) is read before any
    ''' row-count test, so an unknown rfcslno throws and returns Nothing.
    ''' </summary>
    Public Function CheckRefundBill(ByVal rfcslno As String) As String
        Dim appSettings As New AppSettings
        Dim retVal As Integer
        Dim dtParams As DataTable
        Dim dtTrans As DataTable
        Dim dtConsult As DataTable
        Dim dtRefmast As DataTable
        Dim cmd As New OleDbCommand
        Dim conn As New OleDbConnection
        Dim dbc As New ClassDbFunctions
        Dim sqlQuery As String = ""
        Dim backdate As Date
        Dim chkdate As Date
        Dim userwisecashclose As String
        Dim result As String = "success"
        dtTrans = New DataTable
        dtConsult = New DataTable
        dtParams = New DataTable
        dtRefmast = New DataTable
        Try
            conn.ConnectionString = appSettings.GetConnectionString()
            conn.Open()
            cmd.Connection = conn
            sqlQuery = "Select Rfc_Cancel,Roc_Slno,Trunc(Rfd_Date) Rfd_Date,Mh_Code,Rfd_Date Tdate,Cn_Code,Rfc_Cacr,Rpc_Slno,Us_Code From Refundreceiptmast Where Rfc_Slno = ?"
            cmd.Parameters.AddWithValue("?", If(rfcslno, ""))
            cmd.CommandText = sqlQuery
            Using dr As OleDbDataReader = cmd.ExecuteReader()
                dtRefmast.Load(dr)
            End Using
            cmd.Parameters.Clear()
            sqlQuery = "Select Opc_Slno From Receiptdetl Where Rpc_Slno = '" & dtRefmast.Rows(0).Item("Rpc_Slno") & "'"
            cmd.CommandText = sqlQuery
            Using dr As OleDbDataReader = cmd.ExecuteReader()
                dtConsult.Load(dr)
            End Using
            If dtConsult.Rows.Count > 0 Then
                ' Only the first receipt line's Opc_Slno is tested. A linked line blocks deletion
                ' only for CACR "O" refunds.
                If dtConsult.Rows(0).Item("Opc_Slno").ToString() <> "" AndAlso dtRefmast.Rows(0).Item("Rfc_Cacr") = "O" Then
                    result = "Consolidate Bill generated cannot delete the refund"
                    Return result
                End If
            End If
            If dtRefmast.Rows.Count > 0 Then
                Dim billingfinalcheck As String
                If dtRefmast.Rows(0).Item("Rfc_Cancel").ToString = "C" Then
                    result = "Already Cancelled Refund"
                    Return result
                End If
                ' A refund that is not cancelled and has a Roc_Slno can only be deleted from the
                ' OP credit refund screen.
                sqlQuery = "select nvl(count(*),0) from Refundreceiptmast where rfc_cancel is null and roc_slno is not null and rfc_slno = ?"
                cmd.Parameters.AddWithValue("?", If(rfcslno, ""))
                cmd.CommandText = sqlQuery
                retVal = cmd.ExecuteScalar()
                cmd.Parameters.Clear()
                If retVal > 0 Then
                    result = "Can't Delete through this Option, Deletion Only Possible from OP Credit Refund"
                    Return result
                End If
                ' The OPP posting date for the refund's hospital is read here. With no row,
                ' Nothing converts to the default Date, so the posted check passes.
                sqlQuery = "Select Pod_Date From Post Where Poc_Flag = 'OPP' And Mh_Code = '" & dtRefmast.Rows(0).Item("Mh_Code").ToString & "'"
                cmd.CommandText = sqlQuery
                Dim postdate As Date = cmd.ExecuteScalar()
                sqlQuery = "Select Nvl(Pac_Blkposteddata,'N') Pac_Blkposteddata From Faparam"
                cmd.CommandText = sqlQuery
                Dim blockBefDate As String = cmd.ExecuteScalar()
                Dim chkBldate As Date = dtRefmast.Rows(0).Item("Rfd_Date")
                ' Rfd_Date was truncated in the query, so only the day is compared. A refund dated
                ' on the posting day itself is blocked because the test is <=.
                If chkBldate <= postdate Then
                    result = "Cannot delete,Bill Already Posted into FA"
                    Return result
                End If
                ' The hospital setting picks the closing check. 'Y' checks the refund user's cash
                ' close and 'N' checks the counter's day close. Any other value skips both.
                sqlQuery = "Select Nvl(Mhc_Userwisecashclose,'N') Hoc_Userwisecashclose From Multihospital Where Mh_Code = '" & Web.HttpContext.Current.Session("HoCode") & "' "
                cmd.CommandText = sqlQuery
                userwisecashclose = cmd.ExecuteScalar
                If userwisecashclose = "Y" Then
                    ' Blocks deletion when a cash close by the refund's user, dated on or after
                    ' the refund, of type OpRecRefund for the same hospital, has a serial range
                    ' that includes this refund.
                    sqlQuery = "Select Count(*) From Cashclosemast, Cashclosedetl Where Cashclosemast.Cmc_Slno = Cashclosedetl.Cmc_Slno And Cashclosemast.Us_Code = '" & dtRefmast.Rows(0).Item("Us_Code").ToString & "'  And Cashclosemast.Cmd_Date >= To_Date('" & dbc.GetDateString(dtRefmast.Rows(0).Item("Tdate"), "dd/MM/yyyy") & "','dd/MM/yyyy hh:mi:ss AM') And Cashclosedetl.Cdc_Transtype = 'OpRecRefund' And Cmc_Mhcode = '" & dtRefmast.Rows(0).Item("Mh_Code").ToString & "' And (? Between Cashclosedetl.Cdc_From_Sl And Cashclosedetl.Cdc_To_Sl)"
                    cmd.Parameters.AddWithValue("?", If(rfcslno, ""))
                    cmd.CommandText = sqlQuery
                    retVal = cmd.ExecuteScalar
                    cmd.Parameters.Clear()
                    If retVal > 0 Then
                        result = "Cannot delete, User wise cash close had done"
                        Return result
                    End If
                ElseIf userwisecashclose = "N" Then
                    sqlQuery = "Select Count(*) From Opdayclose Where ? Between Dac_From_Opbillref And Dac_To_Opbillref And Cn_Code = '" & dtRefmast.Rows(0).Item("Cn_Code").ToString & "' And Dac_Mhcode = '" & dtRefmast.Rows(0).Item("Mh_Code").ToString & "' "
                    cmd.Parameters.AddWithValue("?", If(rfcslno, ""))
                    cmd.CommandText = sqlQuery
                    retVal = cmd.ExecuteScalar()
                    cmd.Parameters.Clear()
                    If retVal > 0 Then
                        result = "Cannot delete, Day close had done"
                        Return result
                    End If
                End If
                ' The refund's counter must equal the session's OpCounter. If that session value
                ' is missing, ToString throws and the method returns Nothing.
                If dtRefmast.Rows(0).Item("Cn_Code").ToString <> Web.HttpContext.Current.Session("OpCounter").ToString Then
                    result = "Cannot delete, Billed counter is different"
                    Return result
                End If

                ' Opn_Backdays and the working date decide whether the refund is too old to
                ' delete. Every earlier count was 0 to reach this point, so with no VW_OPPARAM row
                ' retVal stays 0 and this check is skipped.
                sqlQuery = "Select Nvl(Opn_Backdays,0) Backday,Opd_Wdate From VW_OPPARAM where MH_CODE='" & Web.HttpContext.Current.Session("HoCode") & "'"

                cmd.CommandText = sqlQuery
                Using dr As OleDbDataReader = cmd.ExecuteReader()
                    dtParams.Load(dr)
                End Using
                If dtParams.Rows.Count > 0 Then
                    backdate = dtParams.Rows(0).Item("Opd_Wdate")
                    retVal = dtParams.Rows(0).Item("Backday")
                End If
                ' The limit is refund date plus Backday. For example, refund day D with Backday 3
                ' gives D+3: a working date of D+5 blocks deletion and D+2 allows it. A Backday of
                ' 0 turns the check off.
                chkdate = CDate(dtRefmast.Rows(0).Item("Rfd_Date")).AddDays(retVal)
                If retVal > 0 Then
                    If chkdate < backdate Then
                        result = "Cannot delete, Back date Deletion blocked"
                        Return result
                    End If
                End If
            End If

            Return result
        Catch ex As Exception
            appSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            conn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Checks whether a receipt may be refunded and returns "success" or a message. The receipt is
    ''' found by number, bill code, calendar day and session HoCode, and only the first row is
    ''' examined. If no receipt matches, the receipt checks and the request check are all skipped
    ''' and the method returns "success".
    ''' </summary>
    Public Function CheckBilling(ByVal rpNo As String, ByVal blCode As String, ByVal billType As String, ByVal rpdDate As Date, ByVal from As String, ByVal refbillType As String, ByVal machine As String) As String
        Dim retVal As Integer
        Dim appSettings As New AppSettings
        Dim dtgencom As New DataTable
        Dim cmd As New OleDbCommand
        Dim conn As New OleDbConnection
        Dim dbc As New ClassDbFunctions
        Dim sqlQuery As String = ""
        Dim vcompletion As String
        Dim billingstatus As String = ""
        Dim result As String = "success"
        Dim dtRefmast As New DataTable
        Dim opRefund As New OPBillDAL
        Dim refReqaccess As String
        Try
            conn.ConnectionString = appSettings.GetConnectionString()
            conn.Open()
            cmd.Connection = conn
            sqlQuery = "Select Rpc_Slno,Nvl(Rpc_Cancel,'N') Rpc_Cancel,Rpc_Cacr,Vsc_Slno,Do_Code From Receiptmast Where Rp_No = ? " &
                "And Rpd_Date  between  to_date('" & rpdDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00','dd/MM/yyyy hh24:mi:ss')" &
                "  and to_date('" & rpdDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59','dd/MM/yyyy hh24:mi:ss')  " &
                "And Receiptmast.Bl_Code = ? and receiptmast.MH_CODE ='" & Web.HttpContext.Current.Session("HoCode") & "'"
            cmd.Parameters.AddWithValue("?", If(rpNo, ""))
            cmd.Parameters.AddWithValue("?", If(blCode, ""))
            cmd.CommandText = sqlQuery
            Using dr As OleDbDataReader = cmd.ExecuteReader()
                dtRefmast.Load(dr)
            End Using
            cmd.Parameters.Clear()

            If dtRefmast.Rows.Count > 0 Then


                If dtRefmast.Rows(0).Item("Rpc_Cancel") = "C" Then
                    result = "Already cancelled bill"
                    billingstatus = result
                    Return billingstatus
                ElseIf dtRefmast.Rows(0).Item("Rpc_Cacr").ToString = "O" And refbillType = "O" Then
                    dtgencom = opRefund.GetVisitCompletion("'" & dtRefmast.Rows(0).Item("Do_Code") & "'", dtRefmast.Rows(0).Item("Vsc_Slno"))
                    If dtgencom.Rows.Count > 0 Then
                        If dtgencom.Rows(0).Item("OPC_MACHINE").ToString <> machine.Trim() Then
                            vcompletion = dtgencom.Rows(0).Item("OPC_VISITCOMPLETION").ToString
                        End If
                    End If
                    If vcompletion = "Y" Then
                        result = "User " & dtgencom.Rows(0).Item("USC_NAME").ToString & " started preparation of OP Consolidate bill.Machine : " & dtgencom.Rows(0).Item("OPC_MACHINE").ToString & " OS User : " & dtgencom.Rows(0).Item("OPC_OSUSER").ToString & ""
                        billingstatus = result
                        Return billingstatus
                    End If
                End If
                ' Unless the call comes from "opref", a CACR "O" receipt with any line linked to a
                ' consolidated bill is sent to the consolidate refund path.
                If from <> "opref" AndAlso dtRefmast.Rows(0).Item("Rpc_Cacr") = "O" Then
                    sqlQuery = "Select Count(*) From Receiptdetl Where Rpc_Slno = '" & dtRefmast.Rows(0).Item("Rpc_Slno") & "' And Opc_Slno Is Not Null"
                    cmd.CommandText = sqlQuery
                    retVal = cmd.ExecuteScalar
                    If retVal > 0 Then
                        result = "Can't Refund through this Option, Refund Only Possible from Consolidate Refund"
                        billingstatus = result
                        Return billingstatus
                    End If
                End If
            End If
            ' When the hospital requires refund requests, and the call is not from "opref", at
            ' least one open request must exist and every request returned must be approved.
            sqlQuery = "Select Nvl(Opc_Refundwithreq,'N') Opc_Refundwithreq From VW_OPPARAM Where Mh_Code = '" & Web.HttpContext.Current.Session("HoCode") & "'"
            cmd.CommandText = sqlQuery
            refReqaccess = cmd.ExecuteScalar
            If refReqaccess = "Y" And from <> "opref" Then
                Dim ReqDAL As New RefundRequestDAL
                Dim strref As String
                If dtRefmast.Rows.Count > 0 Then

                    ' Only requests for this receipt that are neither cancelled nor closed count.
                    ' Zero such requests blocks the refund.
                    sqlQuery = "Select Count(*) From Refundreqmast Where Rfc_Moduleslno = '" & dtRefmast.Rows(0).Item("Rpc_Slno") & "' And Nvl(Rfc_Cancel,'N') = 'N' And Nvl(Rfc_Close,'N') = 'N'"
                    cmd.CommandText = sqlQuery
                    retVal = cmd.ExecuteScalar()
                    If retVal = 0 Then
                        result = "No Refund Request Found Against This Bill"
                        billingstatus = result
                        Return billingstatus
                    End If


                    strref = ""
                    ' This filter text selects the receipt's open requests, which RefundRequestDAL
                    ' evaluates with HoCode, "OPR", "N" and "ALL". Any row with RFC_APPROVED null
                    ' or 'N' blocks the refund. A Nothing or empty table lets the check pass.
                    strref = "  REFUNDREQMAST.RFC_MODULESLNO='" & dtRefmast.Rows(0).Item("Rpc_Slno") & "' AND NVL(REFUNDREQMAST.RFC_CLOSE,'N')='N'  "
                    Dim Dtrefreq As DataTable
                    Dtrefreq = ReqDAL.GetProcedureForRefundRequestApproval(strref, HttpContext.Current.Session("HoCode"), "OPR", "N", "ALL")
                    If Dtrefreq IsNot Nothing AndAlso Dtrefreq.Rows.Count > 0 AndAlso Dtrefreq.Select("RFC_APPROVED is null or RFC_APPROVED ='N'").Count > 0 Then
                        result = "Can't Refund Without Request Approval"
                        billingstatus = result
                        Return billingstatus
                    End If
                End If
            End If
            billingstatus = result
            Return billingstatus

        Catch ex As Exception
            appSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            conn.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Returns "Y" when the receipt has at least one refund in that hospital whose Rfc_Cancel is
    ''' null or 'N', and "N" otherwise. On an error it returns Nothing.
    ''' </summary>
    Public Function CheckRefund(ByVal rpcSlno As String, ByVal mhCode As String) As String
        Dim appSettings As New AppSettings
        Dim retVal As Integer
        Dim cmd As New OleDbCommand
        Dim conn As New OleDbConnection
        Dim dbc As New ClassDbFunctions
        Dim sqlQuery As String = ""
        Dim ref1 As New OPBillDAL
        Dim check As String = ""
        Dim result As String = "N"
        Try
            conn.ConnectionString = appSettings.GetConnectionString()
            conn.Open()
            cmd.Connection = conn
            sqlQuery = "Select Count(*) From Refundreceiptmast Where Rpc_Slno = ? And Mh_Code = ? And Nvl(Rfc_Cancel,'N') = 'N'"
            cmd.Parameters.AddWithValue("?", If(rpcSlno, ""))
            cmd.Parameters.AddWithValue("?", If(mhCode, ""))
            cmd.CommandText = sqlQuery
            retVal = cmd.ExecuteScalar()
            If retVal > 0 Then
                result = "Y"
            End If
            check = result
            Return check
        Catch ex As Exception
            appSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            conn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Same test as CheckRefund, counting only refunds flagged Rfc_Patpayonly 'Y'.
    ''' </summary>
    Public Function CheckRefundPtpayonly(ByVal rpcSlno As String, ByVal mhCode As String) As String
        Dim appSettings As New AppSettings
        Dim retVal As Integer
        Dim cmd As New OleDbCommand
        Dim conn As New OleDbConnection
        Dim dbc As New ClassDbFunctions
        Dim sqlQuery As String = ""
        Dim ref1 As New OPBillDAL
        Dim check As String = ""
        Dim result As String = "N"
        Try
            conn.ConnectionString = appSettings.GetConnectionString()
            conn.Open()
            cmd.Connection = conn
            sqlQuery = "Select Count(*) From Refundreceiptmast Where Rpc_Slno = ? And Rfc_Patpayonly = 'Y' And Mh_Code = ? And Nvl(Rfc_Cancel,'N') = 'N'"
            cmd.Parameters.AddWithValue("?", If(rpcSlno, ""))
            cmd.Parameters.AddWithValue("?", If(mhCode, ""))
            cmd.CommandText = sqlQuery
            retVal = cmd.ExecuteScalar()
            If retVal > 0 Then
                result = "Y"
            End If
            check = result
            Return check
        Catch ex As Exception
            appSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            conn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns the Opc_Refundwithreq setting for the session's HoCode, 'N' when the column is null.
    ''' The query does not use the mhcode argument.
    ''' </summary>
    Public Function OPRefundRequestReq(ByVal mhcode As String) As String
        Dim sqlQuery As String = ""
        Dim result As String = ""
        Dim dt As New DataTable

        Dim appSettings As New AppSettings
        Dim conn As New OleDbConnection
        Dim cmd As New OleDbCommand
        Dim dbc As New ClassDbFunctions

        Try
            conn.ConnectionString = appSettings.GetConnectionString
            conn.Open()
            cmd.Connection = conn

            Dim check As String = ""
            sqlQuery = " Select Nvl(Opc_Refundwithreq,'N') Opc_Refundwithreq From VW_OPPARAM  Where Mh_Code = '" & Web.HttpContext.Current.Session("HoCode") & "'"
            cmd.CommandText = sqlQuery
            ' Appending "" turns the Nothing that ExecuteScalar gives for a missing row into "",
            ' so callers get an empty string instead of Nothing on that path.
            check = cmd.ExecuteScalar & ""
            Return check

        Catch ex As Exception

            appSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            conn.Dispose()
        End Try
    End Function
End Class
