' Data-access routines for outpatient billing: they release and list edit blocks in transblcklog,
' and they read a console bill's header, detail lines, linked advances, day-close status and
' per-doctor visit counts. Each method opens its own OleDb connection from
' AppSettings.GetConnectionString, runs parameterized SQL, and disposes the command and connection
' in Finally, so no connection state is shared between calls. OleDb binds "?" markers by position,
' so the order of AddWithValue calls must match the marker order in the SQL text. On error the
' readers log through SaveTextToFile and return False or Nothing, while GetOPDayClose rethrows.
' Several queries read "HoCode" from the web session, so they need a live HttpContext with that
' value set.
Imports System.Data.OleDb
Imports System.Web
Imports System.Globalization
Imports Cylaza.Sysatro.CAS.Core
Imports System.Reflection
Imports System.Collections.Generic

Partial Public Class OPBillDAL

#Region "Constructors and Destructors"



#End Region


#Region "Functions"


    ''' <summary>
    ''' Removes the block rows that match the item's module, screen, key serial and machine inside
    ''' one transaction. It returns True once committed, and False after a rollback and a log entry
    ''' on any failure.
    ''' </summary>
    Public Function DeleteBlockForEditing(ByVal Blockitem As OPBillDto, Optional ByVal mode As String = "") As Boolean

        Dim ObjSettings As New AppSettings
        ' Left unassigned until BeginTransaction runs, so it is still Nothing if opening the
        ' connection fails, which is why the Catch block tests it before rolling back.
        Dim ObjDbTrans As OleDbTransaction
        Dim ObjDbConn As OleDbConnection
        Dim ObjDbCmd As New OleDbCommand
        Dim SqlStr As String
        Dim TotalCount As Integer = 0
        SqlStr = ""

        ObjDbConn = New OleDbConnection

        Try
            ObjDbConn.ConnectionString = ObjSettings.GetConnectionString()
            ObjDbConn.Open()
            ObjDbCmd.Connection = ObjDbConn
            ObjDbTrans = ObjDbConn.BeginTransaction()
            ObjDbCmd.Transaction = ObjDbTrans

            With Blockitem

                ' The four markers are bound in this order: module, screen, key serial, machine. A
                ' Nothing property is bound as an empty string rather than left unbound.
                SqlStr = " delete from transblcklog where trc_module =? and trc_screen =? and trc_pkslno =? and  trc_MACHINE=? "

                ObjDbCmd.CommandText = SqlStr
                ObjDbCmd.Parameters.AddWithValue("?", If(.trc_module, String.Empty))
                ObjDbCmd.Parameters.AddWithValue("?", If(.trc_screen, String.Empty))
                ObjDbCmd.Parameters.AddWithValue("?", If(.trc_pkslno, String.Empty))
                ObjDbCmd.Parameters.AddWithValue("?", If(.Cur_Machine, String.Empty))
                ' The affected-row count is ignored, so deleting zero rows still commits and
                ' returns True.
                ObjDbCmd.ExecuteNonQuery()

            End With

            ObjDbTrans.Commit()

            ObjDbConn.Close()
            Return True

        Catch ex As Exception
            If ObjDbTrans IsNot Nothing Then
                If ObjDbTrans IsNot Nothing Then ObjDbTrans.Rollback()
            End If
            ' The log message takes the class and method names by reflection and the request's raw
            ' URL, so this line itself needs HttpContext.Current to be non-null.
            ObjSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            ' Disposing here also closes the connection on the error path, where the Close call
            ' above was never reached.
            ObjDbCmd.Dispose()
            ObjDbConn.Dispose()
        End Try

    End Function


    ''' <summary>
    ''' Lists who currently holds blocks on an OP screen for one key serial, with the editor's user
    ''' name and web session id. Here mode is the screen filter and defaults to an empty string.
    ''' </summary>
    Public Function SelectBlockListForEditing(ByVal trcpkslno As String, Optional ByVal mode As String = "") As DataTable
        Dim ObjSettings As New AppSettings
        Dim ObjDataReader As OleDbDataReader
        Dim ObjDbCmd As New OleDbCommand
        Dim SqlStr As String

        Dim ObjDbConn As OleDbConnection
        ObjDbConn = New OleDbConnection
        Dim ObjDataTable As New DataTable
        
        SqlStr = ""

        Try
            ObjDbConn.ConnectionString = ObjSettings.GetConnectionString()
            ObjDbConn.Open()
            ObjDbCmd.Connection = ObjDbConn

            SqlStr = " select trc_MACHINE , trc_OSUSER , trc_EDUSCODE,USERS.USC_NAME,Trc_Websessionid  from transblcklog,users "

            ' The module is the literal 'OP'; only screen and key serial are bound, in that order.
            ' The join to users is an inner join, so a block whose editor code has no users row is
            ' left out.
            SqlStr &= " where USERS.US_CODE =TRANSBLCKLOG.TRC_EDUSCODE  and  trc_module ='" & "OP" & "' and trc_screen =? and trc_pkslno =?   "

            ObjDbCmd.CommandText = SqlStr
            ObjDbCmd.Parameters.AddWithValue("?", If(mode, String.Empty))
            ObjDbCmd.Parameters.AddWithValue("?", If(trcpkslno, String.Empty))
            ObjDataReader = ObjDbCmd.ExecuteReader()

            ' Load reads every row before the Return, and the Using still disposes the reader when
            ' Return leaves the block.
            Using (ObjDataReader)

                ObjDataTable.Load(ObjDataReader)

                Return ObjDataTable
            End Using

        Catch ex As Exception
            ObjSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Failure yields Nothing, while no matching blocks yields an empty table, so callers
            ' must tell the two apart.
            Return Nothing
        Finally
            ObjDbCmd.Dispose()
            ObjDbConn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Reads the header row of one console bill for the session's hospital, adding customer and
    ''' doctor names and two computed totals. Customer and doctor are outer-joined, so the row is
    ''' returned even when those codes have no match.
    ''' </summary>
    Public Function GetConsoleBillMast(ByVal opcslno As String) As DataTable
        Dim ObjSettings As New AppSettings
        Dim ObjDataReader As OleDbDataReader
        Dim ObjDbCmd As New OleDbCommand
        Dim SqlStr As String

        Dim ObjDbConn As OleDbConnection
        ObjDbConn = New OleDbConnection
        Dim ObjDataTable As New DataTable
        SqlStr = ""

        Try
            ObjDbConn.ConnectionString = ObjSettings.GetConnectionString()
            ObjDbConn.Open()
            ObjDbCmd.Connection = ObjDbConn
            SqlStr = " select OPC_SLNO, OP_NO, FOLIO, OPC_CACR, OPD_DATE, OP_VISTNO, PT_NO, OPBILLMAST.CU_CODE, OPBILLMAST.DO_CODE,  "
            SqlStr &= "OPN_OPRECIPT, OPN_SURGERY, OPN_BILLING, OPN_PHARMACY, OPN_GROSS, OPN_DISCOUNT,  "
            SqlStr &= "OPN_ADVANCE, OPN_NETAMT, OPN_RECVD, OPN_CANCEL, OPBILLMAST.US_CODE, OPC_DESC, OPC_FINYEAR,  "
            SqlStr &= "BL_CODE,CN_CODE,OPN_REFUND,INS_SLNO, SC_CODE,RPN_TOTDEDUCT, RPN_TOTCOPAYMENT, RPN_PTPAYABLE, "
            ' Correlated sum of the not-insured amount over this bill's detail lines. NVL treats
            ' null lines as zero, but a bill with no detail lines gives null here.
            SqlStr &= "(select sum(nvl(RPN_NOTINSURED,0)) from OPBILLdetl where OPBILLdetl.opc_slno=OPBILLMAST.OPC_SLNO) RPN_NOTINSURED, "
            SqlStr &= "NVL(OPN_CASH,0) OPN_CASH, NVL(OPN_CHEQUE,0) OPN_CHEQUE, OPC_CHQNO,OPD_CHQDATE, OPC_ACCNO, OPC_BANK, NVL(OPN_CARD,0) OPN_CARD,OPD_EXPDATE, OPC_CARDNO, OPC_CARDNAME, "
            SqlStr &= "OPN_CREDIT,nvl(RPN_ORGCOPAYMENT,0) RPN_ORGCOPAYMENT ,OPC_INSCLAME,opc_empcode,opn_billsl,ins_opapprovalcode,mh_code, "
            ' PTC_INHOUSE is a constant 'N' column, not read from any table.
            SqlStr &= "OPC_MACHINE ,OPC_OSUSER  ,OPC_MODULE,'N' PTC_INHOUSE,opn_colledcash,opn_balancecashreturn,BMC_CCAUTHCODE,opc_cardappcode,opc_mlc, "
            SqlStr &= "CUSTOMER.CUC_NAME ,DOCTOR.DOC_NAME,"

            ' Crrecvd totals amount plus dispute, discount and TDS over receipt collection lines
            ' tagged 'OPC' for this bill. For example, amount 500 and discount 50 with null
            ' dispute and TDS gives 550; no lines gives 0 through the outer Nvl.
            SqlStr &= "(Select Nvl(Sum(Nvl(Recpcollectiondetl.Rcn_Amount,0) + Nvl(Recpcollectiondetl.Rcn_Disput,0) + Nvl(Recpcollectiondetl.Rdn_Discount,0)"
            SqlStr &= "+ Nvl(Recpcollectiondetl.Rsn_Tds,0)),0) Amount "
            SqlStr &= " From Recpcollectionmast, Recpcollectiondetl"
            SqlStr &= " Where Recpcollectionmast.Rcc_Slno = Recpcollectiondetl.Rcc_Slno "
            SqlStr &= " And Modules = 'OPC' "
            SqlStr &= " And Moduleslno  = Opbillmast.Opc_Slno"
            ' A null cancel flag counts as 'N', so only lines marked with another value are left
            ' out of the received total.
            SqlStr &= " And Nvl(Recpcollectiondetl.Rcc_Cancel,'N') = 'N') Crrecvd"


            SqlStr &= " from OPBILLMAST,customer,doctor "

            ' The (+) marker on the customer and doctor side makes those joins outer, so a bill
            ' with a missing customer or doctor code still matches.
            SqlStr &= " where CUSTOMER.CU_CODE (+)=OPBILLMAST.CU_CODE  and DOCTOR.DO_CODE (+)=OPBILLMAST.DO_CODE and OPC_SLNO=? "
            SqlStr &= " AND OPBILLMAST.MH_CODE = ? "
            ObjDbCmd.CommandText = SqlStr
            ObjDbCmd.Parameters.AddWithValue("?", If(opcslno, String.Empty))
            ' The bill serial is bound first, then the session hospital code. If the session value
            ' is missing, ToString throws, and the method logs the error and returns Nothing.
            ObjDbCmd.Parameters.AddWithValue("?", HttpContext.Current.Session("HoCode").ToString())
            ObjDataReader = ObjDbCmd.ExecuteReader()

            Using (ObjDataReader)

                ObjDataTable.Load(ObjDataReader)

                Return ObjDataTable
            End Using

        Catch ex As Exception
            ObjSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            ObjDbCmd.Dispose()
            ObjDbConn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns one row per detail line of a bill, with its category description, its own gross and
    ''' net, and the bill header's totals, copay split and tax columns repeated on every row. The
    ''' inner join to procategory drops detail lines whose category code has no match.
    ''' </summary>
    Public Function GetConsoleBillDetail(ByVal opcslno As String) As DataTable
        Dim ObjSettings As New AppSettings
        Dim ObjDataReader As OleDbDataReader
        Dim ObjDbCmd As New OleDbCommand
        Dim SqlStr As String
        Dim ObjDbConn As OleDbConnection
        ObjDbConn = New OleDbConnection
        Dim ObjDataTable As New DataTable
        SqlStr = ""

        Try
            ObjDbConn.ConnectionString = ObjSettings.GetConnectionString()
            ObjDbConn.Open()
            ObjDbCmd.Connection = ObjDbConn
            ' rownum is assigned before ORDER BY is applied, so slno follows retrieval order and
            ' may not rise with PC_CODE.
            SqlStr = " SELECT rownum slno,OPBILLDETL.OP_NO, "
            SqlStr &= "         OPBILLDETL.OPC_SLNO, "
            SqlStr &= "         OPBILLDETL.FOLIO, "
            SqlStr &= "         OPBILLDETL.OPD_DATE, "
            SqlStr &= "        OPBILLDETL. OPC_CACR, "
            SqlStr &= "         OPBILLDETL.PC_CODE, "
            SqlStr &= "         PROCATEGORY.PCC_DESC, "
            SqlStr &= "         OPDN_OPRECIPT, "
            SqlStr &= "         OPDN_SURGERY, "
            SqlStr &= "         OPDN_BILLING, "
            SqlStr &= "         OPDN_PHARMACY, "
            SqlStr &= "         OPDN_DISCOUNT, "
            SqlStr &= "         OPDN_REFUND, "
            SqlStr &= "         OPBILLDETL.RPN_PTPAYABLE, "
            SqlStr &= "         RPN_DEDUCT, "
            SqlStr &= "         RPN_COPAYMENT, "
            SqlStr &= "         RPN_NOTINSURED, "
            SqlStr &= "         OPBILLDETL.mh_code, "
            ' Because rownum is in the GROUP BY, each group holds a single row, so these SUMs just
            ' total that line. For example, receipt 100, surgery 0, billing 50 and null pharmacy
            ' give gross 150; with discount 10 and null refund, net is 140.
            SqlStr &= "         SUM ( "
            SqlStr &= "              NVL (OPDN_OPRECIPT, 0) "
            SqlStr &= "            + NVL (OPDN_SURGERY, 0) "
            SqlStr &= "            + NVL (OPDN_BILLING, 0) "
            SqlStr &= "            + NVL (OPDN_PHARMACY, 0)) "
            SqlStr &= "            gross, "
            SqlStr &= "         (SUM ( "
            SqlStr &= "               NVL (OPDN_OPRECIPT, 0) "
            SqlStr &= "             + NVL (OPDN_SURGERY, 0) "
            SqlStr &= "             + NVL (OPDN_BILLING, 0) "
            SqlStr &= "             + NVL (OPDN_PHARMACY, 0)) "
            SqlStr &= "          - SUM (NVL (OPDN_DISCOUNT, 0) + NVL (OPDN_REFUND, 0))) "
            SqlStr &= "            net, "
            SqlStr &= "             OPBILLMAST.OPN_GROSS,OPBILLMAST.OPN_DISCOUNT ,OPBILLMAST.OPN_REFUND ,OPBILLMAST.OPN_NETAMT ,OPBILLMAST.OPN_CREDIT,  "
            SqlStr &= "                   OPBILLMAST.RPN_PTPAYABLE totalpatpay,OPBILLMAST.RPN_TOTCOPAYMENT,OPBILLMAST.RPN_TOTDEDUCT,Nvl(OPBILLMAST.Rpn_Orgcopayment,0) Rpn_Orgcopayment,  "
            ' The split flag defaults to 'N'. The customer name comes from a scalar subquery and
            ' is null when the copay customer code is null or unmatched.
            SqlStr &= "    NVL(OPBILLMAST.OPC_COPAYDED_SPLIT,'N') OPC_COPAYDED_SPLIT, OPBILLMAST.OPC_COPAYDED_INSSLNO,OPBILLMAST.OPC_COPAYDED_CUCODE, OPBILLMAST.OPN_COPAYDED_CREDIT , "
            SqlStr &= "   (select CUC_NAME from CUSTOMER where CUSTOMER.CU_CODE=OPBILLMAST.OPC_COPAYDED_CUCODE)  OPC_COPAYDED_CUSTNAME, "
            SqlStr &= " NVL(OPN_SALETAXCH,0) OPN_SALETAXCH,NVL(OPN_SALETAXCR,0) OPN_SALETAXCR,nvl(OPN_SALETAXCOPAYDED,0) OPN_SALETAXCOPAYDED, "
            ' CGST and SGST are exposed as Split1 and Split2, and the charge and credit tax splits
            ' as Split1ch, Split2ch, Split1cr and Split2cr, so callers read them by these aliases.
            SqlStr &= " Nvl(OPN_CGST,0) Split1,Nvl(OPN_SGST,0) Split2,"
            SqlStr &= " Nvl(OPN_TAXSPLIT1CH,0) Split1ch,Nvl(OPN_TAXSPLIT2CH,0) Split2ch,"
            SqlStr &= " Nvl(OPN_TAXSPLIT1CR,0) Split1cr,Nvl(OPN_TAXSPLIT2CR,0) Split2cr, "
            SqlStr &= " Nvl(Opn_Totcess,0) Totcess,Nvl(Opn_Cessch,0) Cessch,Nvl(Opn_Cesscr,0) Cesscr,Nvl(Opn_Cesscopayded,0) Opn_Cesscopayded "
            SqlStr &= "    FROM OPBILLDETL, procategory ,opbillmast "
            SqlStr &= "   WHERE PROCATEGORY.PC_CODE = OPBILLDETL.PC_CODE and "
            SqlStr &= "   OPBILLMAST.OPC_SLNO =OPBILLDETL.OPC_SLNO     "
            SqlStr &= "   AND OPBILLDETL.OPC_SLNO = ? "
            ' Every non-aggregated select expression must also appear here, including the exact
            ' Nvl(OPBILLMAST.Rpn_Orgcopayment,0) form. A column added to the select list must be
            ' added here too, or the query fails.
            SqlStr &= "GROUP BY rownum,OPBILLDETL.OP_NO, "
            SqlStr &= "        OPBILLDETL. OPC_SLNO, "
            SqlStr &= "         OPBILLDETL.FOLIO, "
            SqlStr &= "         OPBILLDETL.OPD_DATE, "
            SqlStr &= "         OPBILLDETL.OPC_CACR, "
            SqlStr &= "         OPBILLDETL.PC_CODE, "
            SqlStr &= "         PROCATEGORY.PCC_DESC, "
            SqlStr &= "         OPDN_OPRECIPT, "
            SqlStr &= "         OPDN_SURGERY, "
            SqlStr &= "         OPDN_BILLING, "
            SqlStr &= "         OPDN_PHARMACY, "
            SqlStr &= "         OPDN_DISCOUNT, "
            SqlStr &= "         OPDN_REFUND, "
            SqlStr &= "         OPBILLDETL.RPN_PTPAYABLE, "
            SqlStr &= "         RPN_DEDUCT, "
            SqlStr &= "         RPN_COPAYMENT, "
            SqlStr &= "         RPN_NOTINSURED, "
            SqlStr &= "         OPBILLDETL.mh_code,OPBILLMAST. OPN_GROSS,OPBILLMAST.OPN_DISCOUNT ,OPBILLMAST.OPN_REFUND ,OPBILLMAST.OPN_NETAMT, "
            SqlStr &= "         OPBILLMAST.OPN_CREDIT,OPBILLMAST.RPN_PTPAYABLE,OPBILLMAST.RPN_TOTCOPAYMENT,OPBILLMAST.RPN_TOTDEDUCT, "
            SqlStr &= "         OPBILLMAST.OPC_COPAYDED_INSSLNO,OPBILLMAST.OPC_COPAYDED_CUCODE, OPBILLMAST.OPN_COPAYDED_CREDIT, "
            SqlStr &= "         OPC_COPAYDED_SPLIT,Nvl(OPBILLMAST.Rpn_Orgcopayment,0),OPN_SALETAXCH,OPN_SALETAXCR,OPN_SALETAXCOPAYDED, "
            SqlStr &= "         OPN_CGST,OPN_SGST,OPN_TAXSPLIT1CH,OPN_TAXSPLIT2CH,OPN_TAXSPLIT1CR,OPN_TAXSPLIT2CR,"
            SqlStr &= "         Opn_Totcess,Opn_Cessch,Opn_Cesscr,Opn_Cesscopayded"
            SqlStr &= "         ORDER BY OPBILLDETL.PC_CODE "
            ObjDbCmd.CommandText = SqlStr
            ObjDbCmd.Parameters.AddWithValue("?", If(opcslno, String.Empty))
            ObjDataReader = ObjDbCmd.ExecuteReader()

            Using (ObjDataReader)

                ObjDataTable.Load(ObjDataReader)

                Return ObjDataTable
            End Using

        Catch ex As Exception
            ObjSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            ObjDbCmd.Dispose()
            ObjDbConn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Lists the advances linked to a bill in opbilladv, joined to their opadvance rows and limited
    ''' to the 'OPC' module. ARN_SETTLEDAMT adds settled and refunded amounts with nulls as zero, so
    ''' settled 300 with a null refund gives 300. Cancelled links are returned with their OAC_CANCEL
    ''' flag, not filtered out.
    ''' </summary>
    Public Function GetConsoleAdvance(ByVal opcslno As String) As DataTable
        Dim ObjSettings As New AppSettings
        Dim ObjDataReader As OleDbDataReader
        Dim ObjDbCmd As New OleDbCommand
        Dim SqlStr As String
        Dim ObjDbConn As OleDbConnection
        ObjDbConn = New OleDbConnection
        Dim ObjDataTable As New DataTable
        SqlStr = ""

        Try
            ObjDbConn.ConnectionString = ObjSettings.GetConnectionString()
            ObjDbConn.Open()
            ObjDbCmd.Connection = ObjDbConn
            SqlStr = " select OPC_SLNO, opbilladv.AR_SLNO, OAC_AMOUNT,OAC_CANCEL, OAC_MHCODE,OPADVANCE.AR_NO ,OPADVANCE.ARN_AMOUNT,(nvl(ARD_SETTLED,0)+ nvl(ARN_REFUND,0)) ARN_SETTLEDAMT,OPADVANCE.ARD_DATE ,OPADVANCE.ARC_DESCRIPTION    "
            SqlStr &= " from opbilladv,opadvance "
            SqlStr &= "where OPADVANCE.AR_SLNO =OPBILLADV.AR_SLNO  and OPC_SLNO=? AND OAC_MODULE = 'OPC' "
            ObjDbCmd.CommandText = SqlStr
            ObjDbCmd.Parameters.AddWithValue("?", If(opcslno, String.Empty))
            ObjDataReader = ObjDbCmd.ExecuteReader()

            Using (ObjDataReader)

                ObjDataTable.Load(ObjDataReader)

                Return ObjDataTable
            End Using

        Catch ex As Exception
            ObjSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            ObjDbCmd.Dispose()
            ObjDbConn.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Returns how many closing records cover this bill serial. The hospital's user-wise cash-close
    ''' setting chooses between checking the user's cash closes from the bill date onward and
    ''' checking the counter's day-close refund ranges.
    ''' </summary>
    Public Function GetOPDayClose(ByVal opcslno As String, ByVal cncode As String, ByVal usCode As String, ByVal dBillDate As Date) As Integer
        Dim ObjSettings As New AppSettings
        Dim ObjDbConn As OleDbConnection
        Dim ObjDbCmd As New OleDbCommand
        ObjDbConn = New OleDbConnection

        Dim SqlStr As String
        SqlStr = ""
        Dim NcDayClose As Integer = 0

        Dim strClose As Object

        Try
            ObjDbConn.ConnectionString = ObjSettings.GetConnectionString()
            ObjDbConn.Open()
            ObjDbCmd.Connection = ObjDbConn


            ' Nvl turns a null setting into 'N'. Any value other than "Y" falls to the
            ' counter-based Opdayclose check.
            SqlStr = "Select Nvl(Mhc_Userwisecashclose,'N') Hoc_Userwisecashclose From Multihospital Where Mh_Code = ? "
            ObjDbCmd.CommandText = SqlStr
            ObjDbCmd.Parameters.AddWithValue("?", If(HttpContext.Current.Session("HoCode"), String.Empty))
            strClose = ObjDbCmd.ExecuteScalar()

            ' The same command is reused, so the hospital-code parameter must be cleared;
            ' otherwise it would shift every positional binding in the second query.
            ObjDbCmd.Parameters.Clear()

            If strClose = "Y" Then
                ' Counts 'Billing Refund' cash-close details for this user whose close date is on
                ' or after the bill date and whose serial range contains the bill serial.
                SqlStr = "Select Count(*) From Cashclosemast, Cashclosedetl "
                SqlStr += "Where Cashclosemast.Cmc_Slno = Cashclosedetl.Cmc_Slno "
                SqlStr += "And Cashclosemast.Us_Code = ? "
                SqlStr += "And Cashclosemast.Cmd_Date >= To_Date(?, 'dd/mm/yyyy') "
                SqlStr += "And Cashclosedetl.Cdc_Transtype = 'Billing Refund' "
                SqlStr += "And (? Between Cashclosedetl.Cdc_From_Sl And Cashclosedetl.Cdc_To_Sl) "
                ObjDbCmd.Parameters.AddWithValue("?", If(usCode, String.Empty))
                ' The date is formatted with the invariant culture to match the 'dd/mm/yyyy' mask
                ' of To_Date, so day 5 of month 3 becomes "05/03/" plus the four-digit year on any
                ' server culture.
                ObjDbCmd.Parameters.AddWithValue("?", dBillDate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture))
                ObjDbCmd.Parameters.AddWithValue("?", If(opcslno, String.Empty))
            Else
                ' In this branch the bill serial is bound before the counter code, the reverse of
                ' the user-wise branch. Each branch's binding order follows its own marker order.
                SqlStr = "Select Count(*) From Opdayclose "
                SqlStr += "Where ? Between "
                SqlStr += "Dac_From_Refund And Dac_To_Refund "
                SqlStr += "And Cn_Code = ? "
                ObjDbCmd.Parameters.AddWithValue("?", If(opcslno, String.Empty))
                ObjDbCmd.Parameters.AddWithValue("?", If(cncode, String.Empty))
            End If


            ' Parameters are independent of the text, so setting CommandText after binding them is
            ' valid. The scalar count is converted implicitly to Integer on assignment.
            ObjDbCmd.CommandText = SqlStr
            ' A count above zero means the bill falls in a closed period. An error is logged and
            ' passed on to the caller.
            NcDayClose = ObjDbCmd.ExecuteScalar()

            Return NcDayClose

        Catch ex As Exception
            ObjSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Throw passes the original exception on with its stack, so callers get an exception
            ' here instead of a sentinel value.
            Throw
        Finally
            ObjDbCmd.Dispose()
            ObjDbConn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the OPN_COUNT of each listed doctor on one visit, with a null count read as 0. The
    ''' docode argument is a comma-separated list whose items may be single-quoted, and each item
    ''' gets its own marker.
    ''' </summary>
    Public Function GetOPNCOUNT(ByVal vscslno As String, ByVal docode As String) As DataTable
        Dim ObjSettings As New AppSettings
        Dim ObjDataReader As OleDbDataReader
        Dim ObjDbCmd As New OleDbCommand
        Dim SqlStr As String

        Dim ObjDbConn As OleDbConnection
        ObjDbConn = New OleDbConnection
        Dim ObjDataTable As New DataTable
        SqlStr = ""


        Try
            ObjDbConn.ConnectionString = ObjSettings.GetConnectionString()
            ObjDbConn.Open()
            ObjDbCmd.Connection = ObjDbConn

            ' For example, docode "'D1', 'O''B'" splits into "D1" and "O'B" with placeholders
            ' "?,?". A Nothing or empty docode yields one empty item and one marker.
            Dim DoCodes As String() = If(docode, String.Empty).Split(","c)
            Dim DoPlaceholders As New List(Of String)
            For i As Integer = 0 To DoCodes.Length - 1
                DoCodes(i) = DoCodes(i).Trim()
                ' Quotes are stripped only when an item is at least two characters long and both
                ' starts and ends with one; doubled quotes inside then collapse to one, so the
                ' value matches the stored code.
                If DoCodes(i).Length >= 2 AndAlso DoCodes(i).StartsWith("'") AndAlso DoCodes(i).EndsWith("'") Then
                    DoCodes(i) = DoCodes(i).Substring(1, DoCodes(i).Length - 2).Replace("''", "'")
                End If
                DoPlaceholders.Add("?")
            Next

            SqlStr = " select nvl(OPN_COUNT,0)OPN_COUNT from visit_doctors where VSC_SLNOUNIQ =? and DO_CODE in(" & String.Join(",", DoPlaceholders.ToArray()) & ") "

            ObjDbCmd.CommandText = SqlStr
            ' The visit serial's marker comes before the IN list, so it is bound first and the
            ' doctor codes follow in list order.
            ObjDbCmd.Parameters.AddWithValue("?", If(vscslno, String.Empty))
            For Each DoItem As String In DoCodes
                ObjDbCmd.Parameters.AddWithValue("?", DoItem)
            Next
            ObjDataReader = ObjDbCmd.ExecuteReader()

            Using (ObjDataReader)

                ObjDataTable.Load(ObjDataReader)

                Return ObjDataTable
            End Using

        Catch ex As Exception
            ObjSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            ObjDbCmd.Dispose()
            ObjDbConn.Dispose()
        End Try
    End Function

#End Region

End Class
