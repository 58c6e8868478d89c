' Reads outpatient receipts and their refunds from an Oracle database over OLE DB. Each function
' opens its own connection from AppSettings.GetConnectionString, builds a fixed SELECT, binds one
' positional parameter, loads the reader into a new DataTable and disposes the command and
' connection in Finally. The RFC_SLNO column returned by Get_BillRefundList is the key that
' Get_Searchpatref and Get_Searchdetails take to fetch one refund's header and its lines. Calls
' share no state. Any failure is logged and returned as Nothing, so callers must tell Nothing
' apart from an empty table.
Imports System.Data
Imports System.Data.Oledb
Imports Fx = Cylaza.Sysatro.CAS.Core
Imports System.IO
Imports System.Math
Imports System.Web

Partial Public Class OPBillDAL

    ''' <summary>
    ''' Returns the receipt header whose RPC_SLNO equals rpcslno. Descriptions for patient type,
    ''' salutation, customer and doctor are resolved by scalar subqueries. A serial that matches
    ''' nothing gives an empty table; only an exception gives Nothing.
    ''' </summary>
    Public Function Get_Searchpat(ByVal rpcslno As String) As System.Data.DataTable
        Dim ap As New AppSettings
        Dim con1 As OleDbConnection
        Dim memcmd As OleDbCommand = New OleDbCommand
        con1 = New OleDbConnection
        Dim dtSearch As DataTable
        Dim strsql As String = ""
        Dim dtPTDetails As New DataTable
        Try
            ' Each call reads the connection string afresh and opens a private connection, so
            ' nothing carries over between calls.
            con1.ConnectionString = ap.GetConnectionString
            con1.Open()

            memcmd.Connection = con1

            strsql = " SELECT  RECEIPTMAST.BL_CODE , "
            strsql = strsql & "             receiptmast.rpc_type,  "
            strsql = strsql & "          RECEIPTMAST.PT_NO , "
            ' The patient type description takes two lookups: PT_NO to patient.pt_code, then
            ' pt_code to pattype. A receipt with no PT_NO yields a null here rather than losing
            ' the row. If either lookup matches more than one row, Oracle raises an error, which
            ' ends in the Catch.
            strsql = strsql & "          (select PTC_DESC from pattype where pattype.pt_code= (select pt_code from patient where patient.pt_no=RECEIPTMAST.PT_NO)  ) ptcdesc, "
            strsql = strsql & "             receiptmast.sa_code, "
            strsql = strsql & "             (select sac_alias from salutation where salutation.sa_code=receiptmast.sa_code) sacname, "
            strsql = strsql & "          RECEIPTMAST.PTC_NAME , "
            strsql = strsql & "          RECEIPTMAST.RPC_CACR , "
            strsql = strsql & "             RECEIPTMAST.CU_CODE , "
            strsql = strsql & "             (select cuc_name from customer where customer.cu_code=RECEIPTMAST.CU_CODE) cucname, "
            strsql = strsql & "          RECEIPTMAST.DO_CODE , "
            strsql = strsql & "          (select doc_name from doctor where doctor.do_code= RECEIPTMAST.DO_CODE ) doname, "
            strsql = strsql & "          RECEIPTMAST.RPN_NETAMT , "
            strsql = strsql & "          RECEIPTMAST.RPD_DATE , "
            strsql = strsql & "          RECEIPTMAST.RP_NO ,          "
            strsql = strsql & "          RECEIPTMAST.RPC_ENT , "
            strsql = strsql & "          RECEIPTMAST.CN_CODE , "
            strsql = strsql & "          RECEIPTMAST.RPC_SLNO , "
            strsql = strsql & "          RECEIPTMAST.RPN_GROAMT , "
            strsql = strsql & "          RECEIPTMAST.RPN_DISAMT , "
            strsql = strsql & "          RECEIPTMAST.RPN_REFUND , "
            strsql = strsql & "          RECEIPTMAST.RPN_COLLECTED , "
            strsql = strsql & "          RECEIPTMAST.RPN_ADJPAID , "
            strsql = strsql & "          RECEIPTMAST.RPN_ADJRECV , "
            strsql = strsql & "               RECEIPTMAST.RPN_BALANCE , "
            strsql = strsql & "            RECEIPTMAST.RPN_OUTSTAND , "
            strsql = strsql & "            RECEIPTMAST.RPC_CANCEL , "
            strsql = strsql & "            RECEIPTMAST.US_CODE , "
            strsql = strsql & "            RECEIPTMAST.RPC_PATIENT, "
            strsql = strsql & "            RECEIPTMAST.rpc_finyear   ,  "
            strsql = strsql & "             RECEIPTMAST.rpc_westbill, "
            strsql = strsql & "             RECEIPTMAST.RPC_COLLPRINT, "
            strsql = strsql & "             RECEIPTMAST.RPC_CASHTYPE, "
            strsql = strsql & "             RECEIPTMAST.RPC_NAME, "
            strsql = strsql & "             RECEIPTMAST.RPC_ACCNO, "
            strsql = strsql & "             RECEIPTMAST.RPD_CHQDATE,RECEIPTMAST.RPC_CARDNO,RECEIPTMAST.RPD_EXPDATE,RECEIPTMAST.RPC_CARDNAME, "
            strsql = strsql & "          RECEIPTMAST.RPC_NO,RECEIPTMAST.VSC_SLNO ,RECEIPTMAST.RPN_TOTDEDUCT,RECEIPTMAST.RPN_TOTCOPAYMENT,RECEIPTMAST.RPN_PTPAYABLE ,RECEIPTMAST.RPN_CREDIT, "
            strsql = strsql & "             RECEIPTMAST.RPN_CASH, RECEIPTMAST.RPN_CARD,RECEIPTMAST.RPN_CHEQUE,RECEIPTMAST.INS_SLNO,RECEIPTMAST.sc_code,RECEIPTMAST.RPN_ROUND, "
            ' Sums RPN_NETAMT over this receipt's detail lines whose rpc_scheme is null or 'N'.
            ' Example: lines of 200 (null), 150 ('N') and 300 ('Y') give 350. With no qualifying
            ' lines SUM is null, and NVL turns it into 0.
            strsql = strsql & "            nvl((select nvl(sum(RPN_NETAMT),0) from receiptdetl "
            strsql = strsql & "            where nvl(rpc_scheme,'N')='N' and receiptdetl.rpc_slno = RECEIPTMAST.rpc_slno ),0) rpn_noninsred, "
            strsql = strsql & "         RECEIPTMAST.rpc_esibillno,RECEIPTMAST.rpc_esino,RECEIPTMAST.rpd_esiadmopdate,RECEIPTMAST.rpd_esidisdate, "
            strsql = strsql & "            RECEIPTMAST.MH_CODE,receiptmast.rpc_machine ,receiptmast.rpc_osuser ,receiptmast.rpc_module,rpn_outcoll, "
            ' currfield is a constant 0, so the table carries that column without the query
            ' computing it. NVL makes RPC_INHOUSE and ptc_mlc 'N' when null, which also covers
            ' receipts that have no patient row.
            strsql = strsql & "            nvl(RPC_INHOUSE,'N') RPC_INHOUSE,0 currfield,RECEIPTMAST.rpc_ptcode,nvl(patient.ptc_mlc,'N') ptc_mlc,RPC_CCAUTHCODE,RPC_CARDAPPCODE, "
            strsql = strsql & "            rpn_colledcash,rpn_balancecashreturn,patient.PTC_CRLIMITPTNO PTC_CRLIMITPTNO,RECEIPTMAST.rpc_canremarks, "
            strsql = strsql & "            RPC_CUSTAPPROVALNO,RPD_CUSTAPPROVALDT,BMC_CANUSCODE,BMD_CANDATE,RECEIPTMAST.RPC_COLLCNCODE ,RECEIPTMAST.RPC_COLLUSCODE,RPD_COLLDATE   "
            strsql = strsql & "         FROM RECEIPTMAST, patient   "
            ' The (+) marks an Oracle outer join on PATIENT. Receipts without a matching patient,
            ' including those with a null PT_NO, are still returned, with the patient columns
            ' null.
            strsql = strsql & "        WHERE RECEIPTMAST.RPC_SLNO = ?  and RECEIPTMAST.PT_NO = PATIENT.PT_NO(+) "
            memcmd.CommandText = strsql
            ' OLE DB binds "?" by position, not by name. The If keeps a value bound when rpcslno
            ' is Nothing. Oracle treats the empty string as NULL, and NULL equals no serial, so
            ' the result is an empty table.
            memcmd.Parameters.AddWithValue("?", If(rpcslno, String.Empty))
            Using rdr As OleDb.OleDbDataReader = memcmd.ExecuteReader
                ' Load reads every row into the table, and the Using closes the reader before
                ' Finally disposes its command and connection.
                dtPTDetails.Load(rdr)
            End Using
            dtSearch = dtPTDetails
            Return dtSearch
        Catch ex As Exception
            ' The failure is logged with the method name and request URL, then swallowed. The
            ' caller sees only a Nothing return.
            ap.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            ' Runs on success and on failure, including when Open itself throws, so the connection
            ' is released in every path.
            memcmd.Dispose()
            con1.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Lists refunds for one mh_code whose RFD_DATE falls in the given day range, newest first.
    ''' Each row carries the refunded receipt's patient and doctor, the bill series alias and the
    ''' refunding user's name.
    ''' </summary>
    Public Function Get_BillRefundList(ByVal mhcode As String, ByVal fdate As DateTime, ByVal tdate As DateTime) As System.Data.DataTable
        Dim ap As New AppSettings
        Dim con1 As OleDbConnection
        Dim memcmd As OleDbCommand = New OleDbCommand
        con1 = New OleDbConnection
        Dim dtSearch As DataTable
        Dim strsql As String = ""
        Dim dtPTDetails As New DataTable
        Try
            con1.ConnectionString = ap.GetConnectionString
            con1.Open()

            memcmd.Connection = con1

            strsql = " SELECT REFUNDreceiptMAST.RF_NO, "
            strsql = strsql & "       REFUNDreceiptMAST.RFD_DATE, "
            strsql = strsql & "       REFUNDreceiptMAST.RFC_slno, "
            strsql = strsql & "       REFUNDreceiptMAST.RPC_slno, "
            strsql = strsql & "       REFUNDreceiptMAST.RFC_CACR, "
            strsql = strsql & "       receiptmast.pt_no, "
            strsql = strsql & "       receiptmast.DO_CODE, "
            strsql = strsql & "       REFUNDreceiptMAST.RFN_NETAMT, "
            ' NVL turns a missing tax into 0, both in its own column and in the TotAmount sum.
            strsql = strsql & "       NVL(REFUNDreceiptMAST.RFN_TOTTAX,0)RFN_TOTTAX, "
            ' A NULL in either operand would make the whole sum NULL, hence both NVLs. Example:
            ' RFN_NETAMT 100 with RFN_TOTTAX null gives 0 + 100 = 100.
            strsql = strsql & "      (NVL(REFUNDreceiptMAST.RFN_TOTTAX,0) + NVL( REFUNDreceiptMAST.RFN_NETAMT,0)) TotAmount, "
            strsql = strsql & "       REFUNDreceiptMAST.RFC_CANCEL, "
            strsql = strsql & "       BILLSL.BLC_ALIAS, "
            ' In Oracle, DECODE treats NULL as matching NULL. A receipt without PT_NO therefore
            ' shows the name typed on the receipt, while a registered patient shows the name from
            ' PATIENT.
            strsql = strsql & "         DECODE (RECEIPTMAST.PT_NO, "
            strsql = strsql & "                 NULL, RECEIPTMAST.ptc_name, "
            strsql = strsql & "                 PATIENT.PTC_PTNAME) "
            strsql = strsql & "            PTC_PTNAME, "
            strsql = strsql & "            PATIENT.PTC_PATIENTIMAGENAME, "
            strsql = strsql & "       receiptmast.ptc_name, "
            strsql = strsql & "       PATIENT.PTC_LOADD1, "
            strsql = strsql & "       PATIENT.PTC_LOADD2, "
            strsql = strsql & "       PATIENT.PTC_LOADD3, "
            strsql = strsql & "       PATIENT.PTC_LOADD4, "
            strsql = strsql & "       PATIENT.PTC_LOPIN, "
            strsql = strsql & "       PATIENT.PTC_LOPHONE, "
            ' The salutation follows the same rule: the receipt's sa_code for walk-ins, the
            ' patient's sa_code otherwise.
            strsql = strsql & "         (select SAC_ALIAS from salutation where salutation.sa_code=DECODE (RECEIPTMAST.PT_NO, NULL, RECEIPTMAST.sa_code, PATIENT.sa_code))          "
            strsql = strsql & "            sa_code, "
            ' INITCAP capitalises the first letter of each word in the user name, for display.
            strsql = strsql & "       INITCAP (users.usc_name) usc_name "
            strsql = strsql & "  FROM REFUNDreceiptMAST, "
            strsql = strsql & "       receiptmast, "
            strsql = strsql & "       patient, "
            strsql = strsql & "       users, "
            strsql = strsql & "       BILLSL "
            ' BILLSL, RECEIPTMAST and USERS are inner joins. A refund without a matching bill
            ' series, receipt or user row is left out of the list; only PATIENT is optional.
            strsql = strsql & " WHERE     (BILLSL.BL_CODE = REFUNDreceiptMAST.BL_CODE)  and RECEIPTMAST.BL_CODE= REFUNDreceiptMAST.BL_CODE "
            strsql = strsql & "       AND RECEIPTMAST.PT_NO = PATIENT.PT_NO(+) "
            strsql = strsql & "       AND REFUNDreceiptMAST.rpc_slno = receiptMAST.rpc_slno "
            strsql = strsql & "       AND (REFUNDreceiptMAST.US_CODE = USERS.US_CODE) "
            ' Only the day of each DateTime is used, formatted with the invariant culture so the
            ' slashes match the TO_DATE mask. fdate starts at 00:00:00 and tdate ends at 23:59:59,
            ' so both end days are included whole. If fdate is later than tdate, the result is
            ' empty.
            strsql = strsql & "        AND RFD_DATE between TO_DATE ('" & fdate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00',  'dd/MM/yyyy hh24:mi:ss')"
            strsql = strsql & "     AND TO_DATE ('" & tdate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59',  'dd/MM/yyyy hh24:mi:ss')  "
            ' This is the only positional parameter, since the dates are literals. Any "?" added
            ' earlier in the text must have its parameter added before this one.
            strsql = strsql & "       AND REFUNDreceiptMAST.mh_code = ? "
            ' Newest refund date first; refunds on the same date are ordered by descending RF_NO.
            strsql = strsql & "   order by RFD_DATE DESC ,RF_NO DESC "
            memcmd.CommandText = strsql
            memcmd.Parameters.AddWithValue("?", If(mhcode, String.Empty))
            Using rdr As OleDb.OleDbDataReader = memcmd.ExecuteReader
                dtPTDetails.Load(rdr)
            End Using
            dtSearch = dtPTDetails
            Return dtSearch
        Catch ex As Exception
            ap.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            memcmd.Dispose()
            con1.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the refund header whose RFC_SLNO equals rfcslno, joined to the receipt it refunds
    ''' for the original bill number, date, patient, doctor and billed total.
    ''' </summary>
    Public Function Get_Searchpatref(ByVal rfcslno As String) As System.Data.DataTable
        Dim ap As New AppSettings
        Dim con1 As OleDbConnection
        Dim memcmd As OleDbCommand = New OleDbCommand
        con1 = New OleDbConnection
        Dim dtSearch As DataTable
        Dim strsql As String = ""
        Dim dtPTDetails As New DataTable
        Try
            con1.ConnectionString = ap.GetConnectionString
            con1.Open()

            memcmd.Connection = con1

            strsql = " SELECT REFUNDRECEIPTMAST.BL_CODE, "
            ' The bill series description is looked up by the refund's BL_CODE.
            strsql = strsql & "     (select blc_desc from billsl where billsl.bl_code=REFUNDRECEIPTMAST.BL_CODE )bildesc,  RECEIPTMAST.rp_no, "
            strsql = strsql & "       RECEIPTMAST.rpd_date, "
            strsql = strsql & "       RECEIPTMAST.rpc_cacr, "
            strsql = strsql & "       REFUNDRECEIPTMAST.RFC_CACR, "
            strsql = strsql & "       REFUNDRECEIPTMAST.RFC_SLNO, "
            strsql = strsql & "       REFUNDRECEIPTMAST.RPC_SLNO, "
            strsql = strsql & "       REFUNDRECEIPTMAST.CN_CODE, "
            strsql = strsql & "       REFUNDRECEIPTMAST.RFN_GROAMT, "
            strsql = strsql & "       REFUNDRECEIPTMAST.RFN_DISAMT, "
            strsql = strsql & "       REFUNDRECEIPTMAST.RFN_NETAMT, "
            strsql = strsql & "       REFUNDRECEIPTMAST.RFC_FINYEAR, "
            strsql = strsql & "       REFUNDRECEIPTMAST.RFC_PATIENT, "
            strsql = strsql & "       REFUNDRECEIPTMAST.RFC_CANCEL, "
            strsql = strsql & "       REFUNDRECEIPTMAST.US_CODE, "
            strsql = strsql & "       RECEIPTMAST.PT_NO, "
            strsql = strsql & "          (select PTC_DESC from pattype where pattype.pt_code= (select pt_code from patient where patient.pt_no=RECEIPTMAST.PT_NO)  ) ptcdesc, "
            ' LENGTH of a null PT_NO is null, and NVL maps it to 0. A receipt with no patient
            ' number therefore uses the receipt's PTC_NAME; any other receipt uses
            ' patient.ptc_ptname.
            strsql = strsql & "       DECODE (NVL (LENGTH (RECEIPTMAST.PT_NO), 0), "
            strsql = strsql & "               0, RECEIPTMAST.PTC_NAME, "
            strsql = strsql & "               patient.ptc_ptname) "
            strsql = strsql & "          ptc_name, "
            strsql = strsql & "       RECEIPTMAST.DO_CODE, "
            strsql = strsql & "          (select doc_name from doctor where doctor.do_code= RECEIPTMAST.DO_CODE ) doname, "
            strsql = strsql & "       REFUNDRECEIPTMAST.RF_NO, "
            strsql = strsql & "       REFUNDRECEIPTMAST.RFD_DATE, "
            strsql = strsql & "       salutation.sac_alias, "
            strsql = strsql & "       REFUNDRECEIPTMAST.RFC_COLLPRINT, "
            ' NVL turns these four refund totals to 0 when null, so the caller gets numbers rather
            ' than DBNull.
            strsql = strsql & "       NVL (REFUNDRECEIPTMAST.RPN_RTTOTDEDUCT, 0) RPN_RTTOTDEDUCT, "
            strsql = strsql & "       NVL (REFUNDRECEIPTMAST.RPN_RTTOTCOPAYMENT, 0) RPN_RTTOTCOPAYMENT, "
            strsql = strsql & "       NVL (REFUNDRECEIPTMAST.RPN_RTPTPAYABLE, 0) RPN_RTPTPAYABLE, "
            strsql = strsql & "       NVL (REFUNDRECEIPTMAST.RPN_RTCREDIT, 0) RPN_RTCREDIT, "
            ' Sums RPN_NETAMT over the refund's own detail lines whose rpc_scheme is null or 'N'.
            ' It gives 0 when there are none, like the receipt-side figure in Get_Searchpat but
            ' keyed on RFC_SLNO.
            strsql = strsql & "       NVL ( "
            strsql = strsql & "          (SELECT NVL (SUM (RPN_NETAMT), 0) "
            strsql = strsql & "             FROM refundreceiptdetl "
            strsql = strsql & "            WHERE NVL (rpc_scheme, 'N') = 'N' "
            strsql = strsql & "                  AND refundreceiptdetl.RFC_SLNO = refundreceiptmast.RFC_SLNO), "
            strsql = strsql & "          0) "
            strsql = strsql & "          rpn_noninsred, "
            strsql = strsql & "       REFUNDRECEIPTMAST.RFN_CASH, "
            strsql = strsql & "       REFUNDRECEIPTMAST.RFN_CHEQUE, "
            strsql = strsql & "       REFUNDRECEIPTMAST.RFC_CHQNO, "
            strsql = strsql & "       REFUNDRECEIPTMAST.RFD_CHQDATE, "
            strsql = strsql & "       REFUNDRECEIPTMAST.RFC_ACCNO, "
            strsql = strsql & "       REFUNDRECEIPTMAST.RFC_BANKNAME, "
            strsql = strsql & "       REFUNDRECEIPTMAST.RFN_CARD, "
            strsql = strsql & "       REFUNDRECEIPTMAST.RFC_CARDNO, "
            strsql = strsql & "       REFUNDRECEIPTMAST.RFC_CARDNAME, "
            strsql = strsql & "       REFUNDRECEIPTMAST.RFD_EXPDATE, "
            strsql = strsql & "       refundreceiptmast.RFC_CU_CODE, "
            ' Customer name comes from the refund's RFC_CU_CODE, while cu_code below is the
            ' original receipt's customer. The two can differ.
            strsql = strsql & "             (select cuc_name from customer where customer.cu_code=refundreceiptmast.RFC_CU_CODE) cucname, "
            ' A null RFC_PATPAYONLY is reported as 'N'.
            strsql = strsql & "       NVL (REFUNDRECEIPTMAST.RFC_PATPAYONLY, 'N') RFC_PATPAYONLY, "
            strsql = strsql & "       RECEIPTMAST.cu_code, "
            strsql = strsql & "       RPC_CONSOLIDATE, "
            strsql = strsql & "       REFUNDRECEIPTMAST.MH_CODE, "
            strsql = strsql & "       REFUNDRECEIPTMAST.RFC_MACHINE, "
            strsql = strsql & "       REFUNDRECEIPTMAST.RFC_OSUSER, "
            strsql = strsql & "       REFUNDRECEIPTMAST.RFC_MODULE, "
            strsql = strsql & "       INITCAP (REFUNDRECEIPTMAST.rfc_remarks) rfc_remarks, "
            ' Constant columns give the table these fields without reading them. In Oracle '' is
            ' NULL, so RPC_OPPKCODE always comes back null.
            strsql = strsql & "       '' RPC_OPPKCODE, "
            strsql = strsql & "       'N' RPC_OPPAKAGE, "
            strsql = strsql & "       REFUNDRECEIPTMAST.BMC_CANUSCODE, "
            ' A null RPC_COPERBASEDON on the receipt is reported as 'G'.
            strsql = strsql & "       REFUNDRECEIPTMAST.BMD_CANDATE, REFUNDRECEIPTMAST.RFC_RETCNCODE , REFUNDRECEIPTMAST.RFC_RETUSCODE,Nvl(Receiptmast.RPC_COPERBASEDON,'G') RPC_COPERBASEDON,  "
            ' TOTALBILLED is the original receipt's net plus its tax, each null read as 0.
            ' Example: net 500 with tax 25 gives 525; net 500 with null tax gives 500.
            strsql = strsql & " NVL(REFUNDRECEIPTMAST.RFN_TOTTAX,0) RFN_TOTTAX,NVL(REFUNDRECEIPTMAST.RFN_TOTTAXCH,0) RFN_TOTTAXCH,NVL(REFUNDRECEIPTMAST.RFN_TOTTAXCR,0) RFN_TOTTAXCR,REFUNDRECEIPTMAST.RFC_TAXONNET,NVL(NVL(RECEIPTMAST.RPN_NETAMT,0)+NVL(RECEIPTMAST.RPN_TOTTAX,0),0) TOTALBILLED  "
            strsql = strsql & "  FROM REFUNDRECEIPTMAST, "
            strsql = strsql & "       patient, "
            strsql = strsql & "       salutation, "
            strsql = strsql & "       RECEIPTMAST "
            ' The refund must match its receipt on both BL_CODE and RPC_SLNO. The outer joins keep
            ' refunds of walk-in receipts or of receipts without a salutation code.
            strsql = strsql & " WHERE     (REFUNDRECEIPTMAST.BL_CODE = RECEIPTMAST.BL_CODE) "
            strsql = strsql & "       AND refundreceiptmast.RFC_SLNO = ? "
            strsql = strsql & "       AND RECEIPTMAST.pt_no = patient.pt_no(+) "
            ' The salutation is taken from the receipt's sa_code, not from the patient record.
            strsql = strsql & "       AND RECEIPTMAST.sa_code = salutation.sa_code(+) "
            strsql = strsql & "       AND refundreceiptmast.bl_code = receiptmast.bl_code "
            strsql = strsql & "       AND refundreceiptmast.rpc_slno = receiptmast.rpc_slno "

            memcmd.CommandText = strsql
            ' Same binding rule as above: a Nothing serial binds an empty string and returns an
            ' empty table.
            memcmd.Parameters.AddWithValue("?", If(rfcslno, String.Empty))
            Using rdr As OleDb.OleDbDataReader = memcmd.ExecuteReader
                dtPTDetails.Load(rdr)
            End Using
            dtSearch = dtPTDetails
            Return dtSearch
        Catch ex As Exception
            ap.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            memcmd.Dispose()
            con1.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the detail lines of the refund whose RFC_SLNO equals rfcslno. Each line has its
    ''' product and doctor names, the copayment percentage of the matching receipt line, and tax
    ''' figures.
    ''' </summary>
    Public Function Get_Searchdetails(ByVal rfcslno As String) As System.Data.DataTable
        Dim ap As New AppSettings
        Dim con1 As OleDbConnection
        Dim memcmd As OleDbCommand = New OleDbCommand
        con1 = New OleDbConnection
        Dim dtSearch As DataTable
        Dim strsql As String = ""
        Dim dtPTDetails As New DataTable
        Try
            con1.ConnectionString = ap.GetConnectionString
            con1.Open()

            memcmd.Connection = con1

            strsql = "   SELECT  REFUNDRECEIPTDETL.RPN_GROAMT,    "
            strsql = strsql & "            REFUNDRECEIPTDETL.RFD_DATE,    "
            strsql = strsql & "         REFUNDRECEIPTDETL.RFC_SLNO,    "
            strsql = strsql & "         REFUNDRECEIPTDETL.RPC_CNT,    "
            strsql = strsql & "         REFUNDRECEIPTDETL.RPC_SLNO,    "
            strsql = strsql & "         REFUNDRECEIPTDETL.PT_NO,    "
            strsql = strsql & "         REFUNDRECEIPTDETL.RPC_CODE,    "
            strsql = strsql & "         REFUNDRECEIPTDETL.DO_CODE,    "
            strsql = strsql & "         REFUNDRECEIPTDETL.PD_CODE,    "
            ' Both descriptions come from scalar subqueries, so a line whose product or doctor
            ' code has no match still appears, with a null name.
            strsql = strsql & "         (select pdc_desc from prodescription where prodescription.pd_code= REFUNDRECEIPTDETL.PD_CODE) pdc_desc,   "
            strsql = strsql & "          (select doc_name from doctor where doctor.do_code= REFUNDRECEIPTDETL.DO_CODE) doc_name,    "
            strsql = strsql & "         REFUNDRECEIPTDETL.RFC_PATIENT,            "
            strsql = strsql & "         REFUNDRECEIPTDETL.RPN_DISPER,    "
            strsql = strsql & "         REFUNDRECEIPTDETL.RPN_DISAMT,    "
            strsql = strsql & "         REFUNDRECEIPTDETL.RPN_NETAMT,    "
            strsql = strsql & "         REFUNDRECEIPTDETL.RFC_CANCEL,    "
            strsql = strsql & "         REFUNDRECEIPTDETL.US_CODE , "
            ' NVL maps a null scheme flag to 'N', the value the rpn_noninsred sums above count.
            strsql = strsql & "            nvl(REFUNDRECEIPTDETL.RPC_SCHEME,'N') RPC_SCHEME,  "
            strsql = strsql & "             nvl(REFUNDRECEIPTDETL.RPN_RTDEDUCT ,0) RPN_RTDEDUCT,  "
            strsql = strsql & "            nvl(REFUNDRECEIPTDETL.RPN_RTCOPAYMENT ,0) RPN_RTCOPAYMENT, "
            ' Finds the original receipt line by receipt serial, product code and RPC_CNT. With no
            ' matching line the column is null, because the inner NVL only applies to a row that
            ' exists. If more than one line matches, Oracle raises an error, which ends in the
            ' Catch.
            strsql = strsql & "            (SELECT NVL(RECEIPTDETL.RPN_COPAYMENTPER,0) FROM RECEIPTDETL WHERE RECEIPTDETL.RPC_SLNO = REFUNDRECEIPTDETL.RPC_SLNO"
            strsql = strsql & "            AND RECEIPTDETL.PD_CODE = REFUNDRECEIPTDETL.PD_CODE AND RECEIPTDETL.RPC_CNT = REFUNDRECEIPTDETL.RPC_CNT) rpn_copaymentper,  "
            ' Constant zero columns that the query does not compute, included so the returned
            ' table already has them.
            strsql = strsql & "            0.00 temp_deduct,0.00 billednetamt,0.00 refdamt,"
            ' rpn_dedper reads the same RPN_COPAYMENTPER expression as rpn_copaymentper, so both
            ' columns carry the same value.
            strsql = strsql & "            (SELECT NVL(RECEIPTDETL.RPN_COPAYMENTPER,0) FROM RECEIPTDETL WHERE RECEIPTDETL.RPC_SLNO = REFUNDRECEIPTDETL.RPC_SLNO"
            strsql = strsql & "            AND RECEIPTDETL.PD_CODE = REFUNDRECEIPTDETL.PD_CODE AND RECEIPTDETL.RPC_CNT = REFUNDRECEIPTDETL.RPC_CNT) rpn_dedper, "
            strsql = strsql & "            REFUNDRECEIPTDETL.MH_CODE, "
            ' TotTaxAmount, TotTaxAmountCash, TotTaxAmountCredit and TaxSplitPerc are constant
            ' zeros. Tax percentage and the refunded tax amounts are read from the line, with null
            ' read as 0.
            strsql = strsql & " 0 TotTaxAmount,0 TotTaxAmountCash,0 TotTaxAmountCredit,REFUNDRECEIPTDETL.RFC_TAXCODE TaxCode,TAX.TXC_DESC TaxDesc,NVL(REFUNDRECEIPTDETL.RFN_TAXPER,0) TaxPerc,NVL(REFUNDRECEIPTDETL.RFN_TOTTAX,0) RefundTaxAmt,  "
            strsql = strsql & " NVL(REFUNDRECEIPTDETL.RFN_TOTTAXCH,0) RefundTaxAmtCh,NVL(REFUNDRECEIPTDETL.RFN_TOTTAXCR,0) RefundTaxAmtCr,0 TaxSplitPerc   "
            strsql = strsql & "    FROM REFUNDRECEIPTDETL,TAX   "
            strsql = strsql & "where refundreceiptdetl. RFC_SLNO=? "
            ' TAX is an outer join, so a line with no tax code is still returned, with TaxDesc
            ' null.
            strsql = strsql & "and REFUNDRECEIPTDETL.RFC_TAXCODE=TAX.TX_CODE(+) "

            memcmd.CommandText = strsql
            ' Same positional binding as the other methods; a Nothing serial returns an empty
            ' table.
            memcmd.Parameters.AddWithValue("?", If(rfcslno, String.Empty))
            Using rdr As OleDb.OleDbDataReader = memcmd.ExecuteReader
                dtPTDetails.Load(rdr)
            End Using
            dtSearch = dtPTDetails
            Return dtSearch
        Catch ex As Exception
            ' As elsewhere, the exception is logged and the method returns Nothing instead of
            ' rethrowing.
            ap.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            memcmd.Dispose()
            con1.Dispose()
        End Try
    End Function

End Class
