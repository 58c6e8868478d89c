' Reads insurance, receipt and admission data from an Oracle database through OleDb for inpatient
' admission screens. Each public function opens its own connection string from AppSettings, binds
' positional ? parameters, runs one query and returns a DataTable or a scalar. The connection is
' closed after a successful read and disposed in Finally in every case. Failures are written
' through SaveTextToFile; most functions then return Nothing or an empty string, but
' GetTaxRequiredParameter rethrows. BuildInListParameters turns a comma list of visit numbers into
' bound parameters for the two visit queries, and it must run before any later ? is bound.
Imports System.Data.SqlClient
Imports Cylaza.Sysatro.CAS.Core
Imports System.Web
Imports System.Math

Partial Public Class IPAdmissionDAL
    ''' <summary>
    ''' Returns the patient's insurance rows for one insurance serial number, limited to the
    ''' hospital code held in the session under HoCode. The rows come from two UNION ALL branches:
    ''' one for policies held directly with an insurer and one for policies that go through a TPA.
    ''' On any failure it logs the error and returns Nothing, so callers must check for Nothing
    ''' before reading rows.
    ''' </summary>
    Public Function GetInsurancesDetails(ByVal PatientNo As String, ByVal ValidOnly As Boolean, ByVal Ins_slno As String) As DataTable
        Dim objAppConString As New AppSettings
        Dim oConn As New Data.OleDb.OleDbConnection
        Dim oCmd As New Data.OleDb.OleDbCommand
        Dim dtblinsdetl As New DataTable
        Dim strSQL As String
        Dim strWhereClause As String = ""
        Dim TPAIPAuthorisation As String = ""
        Dim ClinicalUser As String = ""
        Dim CentralHospital As Object
        ClinicalUser = ""
        Try
            oConn.ConnectionString = objAppConString.GetConnectionString()
            oConn.Open()
            ClinicalUser = objAppConString.GetClinicalUser()
            oCmd.Connection = oConn

            strSQL = "SELECT HOC_CENTRALHOSPITAL FROM HOSPITAL"
            oCmd.CommandText = strSQL
            CentralHospital = oCmd.ExecuteScalar


            ' Both UNION ALL branches must list the same number of columns in the same order,
            ' because Oracle matches union columns by position. The direct-insurer branch fills
            ' TPANAME and TPARECEIVERID with empty literals so that its columns line up with the
            ' TPA branch.
            strWhereClause = "SELECT PT_NO PATIENTNO, "
            strWhereClause = strWhereClause & "  '' TPANAME, "
            strWhereClause = strWhereClause & "  INSURANCEMASTER.INC_DESC INSURANCENAME, "
            strWhereClause = strWhereClause & "  INSURANCEMASTER.INC_COPAYDED_SPLIT, "
            strWhereClause = strWhereClause & "  POLICYMASTER.POC_NAME POLICYNAME, "
            strWhereClause = strWhereClause & "  POLICYMASTER.PO_CODE PO_CODE, "
            strWhereClause = strWhereClause & "  INS_POLICYNO POLICYNUMBER, "
            strWhereClause = strWhereClause & "  IND_PFDATE FROMDATE , "
            strWhereClause = strWhereClause & "  IND_PTO TODATE, "
            strWhereClause = strWhereClause & "  INS_SLNO INSURANCESERIALNO, "
            strWhereClause = strWhereClause & "  POLICYMASTER.SC_CODE SCHEMECODE, "
            strWhereClause = strWhereClause & "  POLICYMASTER.POC_IPAPPROVALREQ, "
            strWhereClause = strWhereClause & "  SCHEMEMAST.SCC_DESC SCHEMEDISCRIPTION, "
            strWhereClause = strWhereClause & "  OP_DEDUCTAMT OPDEDUCTAMT, "
            strWhereClause = strWhereClause & "  OP_COPAYMENTPER OPCOPAYMENTPER, "
            strWhereClause = strWhereClause & "  OPN_DEDUCTPER DEDUCTPER, "
            strWhereClause = strWhereClause & "  PH_COPAYMENTPER PHCOPAYMENTPER, "
            strWhereClause = strWhereClause & "  OP_CONCOPAYMENTPER OPCONSULTCOPAYMENTPER, "
            strWhereClause = strWhereClause & "  OP_COPAYFORALL OPCOPAYFORALL, "
            strWhereClause = strWhereClause & "  OP_COPERBASEDON OPCOPERBASEDON, "
            strWhereClause = strWhereClause & "  '' TPARECEIVERID, "
            strWhereClause = strWhereClause & "  INSURANCEMASTER.INC_PAYERID INSURANCEPAYERID, "
            strWhereClause = strWhereClause & "  PATINSURANCE.IND_MAXLIMIT IND_MAXLIMIT, "
            strWhereClause = strWhereClause & "  INSURANCEMASTER.INC_RECEIVERID INSURANCERECEIVERID, "
            strWhereClause = strWhereClause & "  POLICYMASTER.POC_PAYERID POLICYPAYERID, "
            strWhereClause = strWhereClause & "  NVL(PATINSURANCE.INC_MEMBERID ,' ') INSURANCEMEMBERID, "
            ' For displaying card image on insurance tagging
            strWhereClause = strWhereClause & "  INS_CARDFILENAME, "
            strWhereClause = strWhereClause & "  PATINSURANCE.IN_CODE, "
            strWhereClause = strWhereClause & "  NVL(PATINSURANCE.PTC_COPAYDED_INSSLNO,'N') PTC_COPAYDED_INSSLNO, "
            strWhereClause = strWhereClause & "  CUSTOMER.CUC_NAME, "
            strWhereClause = strWhereClause & "  CUSTOMER.CU_CODE "

            strWhereClause = strWhereClause & "FROM PATINSURANCE, "
            strWhereClause = strWhereClause & "  INSURANCEMASTER, "
            strWhereClause = strWhereClause & "  POLICYMASTER, "
            strWhereClause = strWhereClause & "  SCHEMEMAST, "
            strWhereClause = strWhereClause & "  CUSTOMER "

            strWhereClause = strWhereClause & "WHERE PATINSURANCE.IN_CODE  =INSURANCEMASTER.IN_CODE "
            strWhereClause = strWhereClause & "AND PATINSURANCE.PO_CODE    = POLICYMASTER.PO_CODE "
            strWhereClause = strWhereClause & "AND PATINSURANCE.INS_SLNO    = ? "
            ' OleDb binds ? markers by position, not by name, so each AddWithValue sits next to
            ' the SQL fragment it belongs to. The order across the whole union is serial number,
            ' patient, HoCode, HoCode, and then the same four again. Moving a fragment without
            ' moving its parameter shifts every later binding. A Nothing argument is bound as an
            ' empty string.
            oCmd.Parameters.AddWithValue("?", If(Ins_slno, ""))
            strWhereClause = strWhereClause & "AND PATINSURANCE.IN_CODE    = POLICYMASTER.IN_CODE "
            strWhereClause = strWhereClause & "AND POLICYMASTER.SC_CODE    = SCHEMEMAST.SC_CODE "
            strWhereClause = strWhereClause & "AND INSURANCEMASTER.CU_CODE = CUSTOMER.CU_CODE "

            strWhereClause = strWhereClause & "AND PATINSURANCE.PT_NO       =? "
            oCmd.Parameters.AddWithValue("?", If(PatientNo, ""))
            ' This branch takes only rows with no TPA code, and its customer comes through
            ' INSURANCEMASTER.CU_CODE.
            strWhereClause = strWhereClause & "AND PATINSURANCE.TP_CODE   IS NULL "

            strWhereClause = strWhereClause & "AND PATINSURANCE.PTC_MHCODE = ? "
            ' The same session HoCode filters both the patient's insurance row and the policy
            ' master. If the session has no HoCode value, ToString raises an exception that the
            ' Catch logs, and the function returns Nothing.
            oCmd.Parameters.AddWithValue("?", HttpContext.Current.Session("HoCode").ToString.Trim())
            strWhereClause = strWhereClause & "AND POLICYMASTER.MH_CODE    = ? "
            oCmd.Parameters.AddWithValue("?", HttpContext.Current.Session("HoCode").ToString.Trim())

            ' ValidOnly keeps policies whose end date is today or later. trunc(sysdate) drops the
            ' time of day, so a policy ending today still qualifies. The fragment is added to each
            ' branch separately, because a WHERE clause covers only its own SELECT.
            If (ValidOnly) Then
                strWhereClause = strWhereClause & " and IND_PTO >= trunc(sysdate) "
            End If

            strWhereClause = strWhereClause & "UNION ALL "
            strWhereClause = strWhereClause & "SELECT PT_NO PATIENTNO, "
            strWhereClause = strWhereClause & "  TPAMASTER.TPA_NAME TPANAME, "
            strWhereClause = strWhereClause & "  INSURANCEMASTER.INC_DESC INSURANCENAME, "
            strWhereClause = strWhereClause & "  INSURANCEMASTER.INC_COPAYDED_SPLIT, "
            strWhereClause = strWhereClause & "  POLICYMASTER.POC_NAME POLICYNAME, "
            strWhereClause = strWhereClause & "  POLICYMASTER.PO_CODE PO_CODE, "
            strWhereClause = strWhereClause & "  INS_POLICYNO POLICYNUMBER, "
            strWhereClause = strWhereClause & "  IND_PFDATE FROMDATE , "
            strWhereClause = strWhereClause & "  IND_PTO TODATE, "
            strWhereClause = strWhereClause & "  INS_SLNO INSURANCESERIALNO, "
            strWhereClause = strWhereClause & "  POLICYMASTER.SC_CODE SCHEMECODE, "
            strWhereClause = strWhereClause & "  POLICYMASTER.POC_IPAPPROVALREQ, "
            strWhereClause = strWhereClause & "  SCHEMEMAST.SCC_DESC SCHEMEDISCRIPTION, "
            strWhereClause = strWhereClause & "  OP_DEDUCTAMT OPDEDUCTAMT, "
            strWhereClause = strWhereClause & "  OP_COPAYMENTPER OPCOPAYMENTPER, "
            strWhereClause = strWhereClause & "  OPN_DEDUCTPER DEDUCTPER, "
            strWhereClause = strWhereClause & "  PH_COPAYMENTPER PHCOPAYMENTPER, "
            strWhereClause = strWhereClause & "  OP_CONCOPAYMENTPER OPCONSULTCOPAYMENTPER, "
            strWhereClause = strWhereClause & "  OP_COPAYFORALL OPCOPAYFORALL, "
            strWhereClause = strWhereClause & "  OP_COPERBASEDON OPCOPERBASEDON, "
            strWhereClause = strWhereClause & "  TPAMASTER.TPC_RECEIVERID TPARECEIVERID, "
            strWhereClause = strWhereClause & "  INSURANCEMASTER.INC_PAYERID INSURANCEPAYERID, "
            strWhereClause = strWhereClause & "  PATINSURANCE.IND_MAXLIMIT IND_MAXLIMIT, "
            strWhereClause = strWhereClause & "  INSURANCEMASTER.INC_RECEIVERID INSURANCERECEIVERID, "
            strWhereClause = strWhereClause & "  POLICYMASTER.POC_PAYERID POLICYPAYERID, "
            strWhereClause = strWhereClause & "  NVL(PATINSURANCE.INC_MEMBERID ,' ') INSURANCEMEMBERID, "
            ' For displaying card image on insurance tagging
            strWhereClause = strWhereClause & "  INS_CARDFILENAME, "
            strWhereClause = strWhereClause & "  PATINSURANCE.IN_CODE, "
            strWhereClause = strWhereClause & "  NVL(PATINSURANCE.PTC_COPAYDED_INSSLNO,'N') PTC_COPAYDED_INSSLNO, "
            strWhereClause = strWhereClause & "  CUSTOMER.CUC_NAME, "
            strWhereClause = strWhereClause & "  CUSTOMER.CU_CODE "

            strWhereClause = strWhereClause & "FROM PATINSURANCE, "
            strWhereClause = strWhereClause & "  INSURANCEMASTER, "
            strWhereClause = strWhereClause & "  POLICYMASTER, "
            strWhereClause = strWhereClause & "  SCHEMEMAST, "
            strWhereClause = strWhereClause & "  TPAMASTER, "
            strWhereClause = strWhereClause & "  CUSTOMER "

            strWhereClause = strWhereClause & "WHERE PATINSURANCE.IN_CODE =INSURANCEMASTER.IN_CODE "
            strWhereClause = strWhereClause & "AND PATINSURANCE.PO_CODE   = POLICYMASTER.PO_CODE "
            strWhereClause = strWhereClause & "AND PATINSURANCE.INS_SLNO    = ? "
            oCmd.Parameters.AddWithValue("?", If(Ins_slno, ""))
            ' This branch takes only rows that have a TPA code, which must match both the policy
            ' and TPAMASTER. Its customer comes through TPAMASTER.CU_CODE rather than through the
            ' insurer.
            strWhereClause = strWhereClause & "AND PATINSURANCE.TP_CODE   = POLICYMASTER.TP_CODE "
            strWhereClause = strWhereClause & "AND PATINSURANCE.TP_CODE   = TPAMASTER.TP_CODE "
            strWhereClause = strWhereClause & "AND POLICYMASTER.SC_CODE   = SCHEMEMAST.SC_CODE "
            strWhereClause = strWhereClause & "AND TPAMASTER.CU_CODE      = CUSTOMER.CU_CODE "

            strWhereClause = strWhereClause & "AND PATINSURANCE.PT_NO       =? "
            oCmd.Parameters.AddWithValue("?", If(PatientNo, ""))
            strWhereClause = strWhereClause & "AND PATINSURANCE.TP_CODE  IS NOT NULL "

            strWhereClause = strWhereClause & "AND PATINSURANCE.PTC_MHCODE = ? "
            oCmd.Parameters.AddWithValue("?", HttpContext.Current.Session("HoCode").ToString.Trim())
            strWhereClause = strWhereClause & "AND POLICYMASTER.MH_CODE   = ? "
            oCmd.Parameters.AddWithValue("?", HttpContext.Current.Session("HoCode").ToString.Trim())

            If (ValidOnly) Then
                strWhereClause = strWhereClause & " and IND_PTO >= trunc(sysdate) "
            End If


            ' The ORDER BY applies to the combined union and uses the alias from the first branch.
            ' This keeps direct and TPA rows interleaved by serial number.
            strWhereClause = strWhereClause & "ORDER BY INSURANCESERIALNO ASC"
            oCmd.CommandText = strWhereClause
            ' Load reads every row and takes its column names from the query aliases. The Using
            ' block closes the reader before the connection is closed.
            Using dr As System.Data.OleDb.OleDbDataReader = oCmd.ExecuteReader
                dtblinsdetl.Load(dr)
            End Using
            oConn.Close()
            Return dtblinsdetl
        Catch ex As Exception
            objAppConString.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oCmd.Dispose()
            ' Disposal sits in Finally so that the command and connection are released both after
            ' the early Return and after a failure.
            oConn.Dispose()
        End Try
    End Function



    ''' <summary>
    ''' Returns, as a string, the summed remaining balance of all receipts for one advance serial
    ''' number that are not marked cancelled. For example, balances of 100, NULL and 50 give "150",
    ''' and a cancelled receipt for 30 is left out. It returns "0" when no receipts match and ""
    ''' when the query fails.
    ''' </summary>
    Public Function CheckAdvanceRefund(ByVal arslno As String) As String
        Dim objAppConString As New AppSettings
        Dim oConn As New Data.OleDb.OleDbConnection
        Dim oCmd As New Data.OleDb.OleDbCommand
        Dim arbalan As String = ""
        Dim strSQL As String
        Dim strWhereClause As String = ""
        Try
            oConn.ConnectionString = objAppConString.GetConnectionString()
            oConn.Open()
            oCmd.Connection = oConn
            strWhereClause = ""
            ' The inner NVL treats a null balance as zero. The outer NVL turns the NULL that SUM
            ' gives when no receipts match into 0. A NULL IRC_CANCEL reads as 'N', so such
            ' receipts are counted.
            strWhereClause = strWhereClause & "SELECT NVL(SUM(NVL(IRN_BALANCE,0)),0) FROM IPRECEIPT WHERE NVL(IRC_CANCEL,'N')<>'C' AND DMC_SLNO=?"
            oCmd.Parameters.AddWithValue("?", If(arslno, ""))
            oCmd.CommandText = strWhereClause
            ' ExecuteScalar returns the first column of the first row as an Object. Assigning it
            ' to a String converts the Oracle number to its text form.
            arbalan = oCmd.ExecuteScalar
            oConn.Close()
            Return arbalan
        Catch ex As Exception
            objAppConString.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return ""
        Finally
            oCmd.Dispose()
            oConn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Reads the hospital-level credit-card expiry setting, with a NULL column read as 'N'.
    ''' ExecuteScalar takes the first row only. If HOSPITAL has no rows, the result is Nothing
    ''' rather than 'N'.
    ''' </summary>
    Public Function CheckCreditcardExpdt() As String
        Dim objAppConString As New AppSettings
        Dim oConn As New Data.OleDb.OleDbConnection
        Dim oCmd As New Data.OleDb.OleDbCommand
        Dim expdt As String = ""
        Dim strSQL As String
        Dim strWhereClause As String = ""
        Try
            oConn.ConnectionString = objAppConString.GetConnectionString()
            oConn.Open()
            oCmd.Connection = oConn
            strWhereClause = ""
            strWhereClause = strWhereClause & "SELECT NVL(HOC_CREDITCARDEXPDT,'N') FROM HOSPITAL "
            oCmd.CommandText = strWhereClause
            expdt = oCmd.ExecuteScalar
            oConn.Close()
            Return expdt
        Catch ex As Exception
            objAppConString.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' An empty string tells the caller the lookup failed, as distinct from the 'N'
            ' default.
            Return ""
        Finally
            oCmd.Dispose()
            oConn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the patient's outpatient receipts, not marked cancelled, for the given visits and
    ''' the session's hospital code. A receipt is kept only if its net amount less refund is
    ''' positive and it has at least one OP detail line with no Opc_Slno and a positive remaining
    ''' net. Joining Opcounter on Cn_Code also drops any receipt whose counter is not in that table.
    ''' </summary>
    Public Function GetConsultationDataOpTransfer(ByVal ptno As String, ByVal ipno As String, ByVal visitNumbers As String) As DataTable
        Dim objAppConString As New AppSettings
        Dim oConn As New Data.OleDb.OleDbConnection
        Dim oCmd As New Data.OleDb.OleDbCommand
        Dim dtblconsultdetl As New DataTable
        Dim dr As System.Data.OleDb.OleDbDataReader
        Dim strSQL As String = ""

        Try
            oConn.ConnectionString = objAppConString.GetConnectionString()
            oConn.Open()
            oCmd.Connection = oConn
            ' The visit placeholders are bound here, before the three ? parameters below. This
            ' matches the SQL, where the IN list comes before the patient and hospital markers. An
            ' empty visit list becomes IN (NULL), which matches nothing, so the table comes back
            ' with no rows.
            Dim visitList As String = BuildInListParameters(oCmd, visitNumbers)
            ' Copayval adds up each detail line's co-payment. If the line has no refund, its
            ' stored Rpn_Copayment is used. If it has a refund, non-scheme lines count 0 and
            ' scheme lines take the remaining net times the percentage. For example, net 500,
            ' refund 100 and 20 percent give 400 × 0.2 = 80. Noninsued adds up net less refund for
            ' non-scheme lines only. Rpd_Date is returned as 12-hour text with AM/PM. The empty
            ' literal columns and the copy of Rpc_Slno as Old_Rpcslno only give the table those
            ' columns.
            strSQL = "Select Rpc_Cacr,Pt_No,Sa_Code,Ptc_Name,Rpn_Disamt,  to_char(Receiptmast.Rpd_Date,'dd/MM/yyyy hh:mi:ss AM') " _
            & "Rpd_Date,Rp_No,Rpc_Slno,Rpn_Groamt,Nvl(Rpn_Netamt,0) - Nvl(Rpn_Refundop,0) Rpn_Netamt, Rpc_Cancel,Receiptmast.Us_Code," _
            & "'' Ip_No,Rpc_Finyear,'' Dmc_Slno, Rpc_No,Nvl(Rpn_Advamount,0) Rpn_Advamount,Cnc_Desc,Rpn_Refundop,Rpn_Totcopayment, " _
            & "Nvl(Rpn_Ptpayable,0) Rpn_Ptpayable,Ins_Slno, Sc_Code,Rpn_Round,Nvl(Rpn_Collected,0) Rpn_Collected, (Select Sum(Nvl( " _
            & "Decode( Nvl(Rpn_Refundop,0),0,Nvl(Rpn_Copayment,0), Decode(Nvl(Rpc_Scheme,'N'),'N',0, Decode(Nvl(Rpn_Copaymentper,0),0,0, " _
            & "(Nvl(Rpn_Netamt,0) - Nvl(Rpn_Refundop,0))* (Nvl(Rpn_Copaymentper,0)/100)))),0)) From Receiptdetl Where Receiptdetl.Rpc_Slno " _
            & "= Receiptmast.Rpc_Slno) Copayval, (Select Sum(Nvl(Decode(Nvl(Rpc_Scheme,'N'),'N',Nvl(Rpn_Netamt,0) - Nvl(Rpn_Oprefund,0),0),0)) " _
            & "From Receiptdetl Where Receiptdetl.Rpc_Slno = Receiptmast.Rpc_Slno) Noninsued, Rpd_Eddate,Rpn_Credit,Rpc_Transfer,'' Rc_Code,Cu_Code,Do_Code, " _
            & "Rpn_Adjpaid,Rpn_Adjrecv,Rpn_Balance,Rpn_Outstand,Rpc_Patient, Receiptmast.Cn_Code,Nvl(Rpn_Outcoll,0) Rpn_Outcoll,Rpc_Collprint, Rpc_Slno " _
            & "Old_Rpcslno,'' Sel,'' Oldslno,Mh_Code ,NVL(Receiptmast.RPN_TOTTAX,0) RPN_TOTTAX, NVL(Receiptmast.RPC_TAXONNET,'N') RPC_TAXONNET From Receiptmast,Opcounter Where Vsc_Slno In (" & visitList & ") And " _
            & "Rpc_Slno In (Select Distinct A.Rpc_Slno From Receiptdetl A, Receiptmast B Where A.Rpc_Slno = B.Rpc_Slno " _
            & "And A.Opc_Slno Is Null And B.Pt_No = ? And  A.Rpc_Cacr = 'O' And Nvl(A.Rpn_Netamt,0) - Nvl(A.Rpn_Oprefund,0) > 0 And Nvl(A.Rpc_Cancel,'N') = 'N') " _
            & "And Pt_No = ? And Receiptmast.Rpc_Cacr = 'O' And Nvl(Rpc_Cancel,'N') = 'N' And Receiptmast.Cn_Code = Opcounter.Cn_Code And Receiptmast.Mh_Code = ? And Nvl(Receiptmast.Rpn_Netamt,0) - Nvl(Rpn_Refund,0) > 0"
            ' Patient number twice and then HoCode: first for the inner receipt subquery, then for
            ' the outer patient filter, then for Mh_Code.
            oCmd.Parameters.AddWithValue("?", If(ptno, ""))
            oCmd.Parameters.AddWithValue("?", If(ptno, ""))
            oCmd.Parameters.AddWithValue("?", HttpContext.Current.Session("HoCode").ToString.Trim())

            oCmd.CommandText = strSQL
            ' The reader is opened before the Using block and is still disposed when that block
            ' ends.
            dr = oCmd.ExecuteReader
            Using dr
                dtblconsultdetl.Load(dr)
            End Using
            oConn.Close()
            Return dtblconsultdetl
        Catch ex As Exception
            objAppConString.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oCmd.Dispose()
            oConn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the detail lines of one receipt, with product description, product group, tax
    ''' description and computed amounts. Net is the line's net amount less its OP refund. Copayval
    ''' follows the same co-payment rule as the receipt-level query, for a single line.
    ''' </summary>
    Public Function GetConsultationDetlOpTransfer(ByVal rpcSlno As String) As DataTable
        Dim oCmd As New System.Data.OleDb.OleDbCommand
        Dim oConn As New System.Data.OleDb.OleDbConnection
        Dim dtblOutConsDetls As DataTable
        Dim strSQL As String = ""
        dtblOutConsDetls = New DataTable
        Dim objAppconfig As New AppSettings

        Try
            oConn.ConnectionString = objAppconfig.GetConnectionString()
            oConn.Open()
            oCmd.Connection = oConn

            strSQL = "Select Rownum As Slno,Pdc_Desc,Receiptdetl.Pd_Code,Rpn_Qty,Receiptdetl.Rpn_Rate,Rpn_Netamt,Nvl(Rpn_Oprefund,0) " _
            & "Rpn_Oprefund, Rpn_Disamt,Nvl(Rpn_Netamt,0) - Nvl(Rpn_Oprefund,0) Net,Progroup.Pc_Code,NVL(Rpc_Scheme,'N') Rpc_Scheme,Rpn_Copayment,Rpc_Slno,Rpc_Cnt, " _
            & "Nvl(Decode(Nvl(Rpn_Oprefund,0),0,Nvl(Rpn_Copayment,0), Decode(Nvl(Rpc_Scheme,'N'),'N',0, Decode(Nvl(Rpn_Copaymentper,0),0,0, (Nvl(Rpn_Netamt,0) - Nvl(Rpn_Oprefund,0))* (Nvl(Rpn_Copaymentper,0)/100)))),0) Copayval, " _
            & "Nvl(Rpn_Copaymentper,0) Rpn_Copaymentper,Nvl(Rpn_Disper,0) Rpn_Disper,Da_Code, Rp_No,Rpd_Date,Rpc_Cacr,Rpc_Patient,Rpc_Cancel,Receiptdetl.Us_Code,Rpn_Actual, Receiptdetl.Rpc_Oppkcode,Rpc_Slno Old_Rpcslno, " _
            & "Receiptdetl.Mh_Code,Receiptdetl.Do_Code,Receiptdetl.Rpn_Groamt ,Receiptdetl.RPC_TAXCODE,Tax.TXC_DESC,NVL(Receiptdetl.RPN_TAXPER,0) RPN_TAXPER,NVL(Receiptdetl.RPN_TOTTAX,0) RPN_TOTTAX " _
            & "From Receiptdetl,Prodescription,Progroup , Tax Where Receiptdetl.Pd_Code = Prodescription.Pd_Code And Prodescription.Pg_Code = Progroup.Pg_Code " _
            & "And Receiptdetl.Rpc_Slno = ? And ReceiptDetl.RPC_TAXCODE=Tax.TX_CODE(+) "
            oCmd.Parameters.AddWithValue("?", If(rpcSlno, ""))

            oCmd.CommandText = strSQL
            Using dr As System.Data.OleDb.OleDbDataReader = oCmd.ExecuteReader
                dtblOutConsDetls.Load(dr)
            End Using
            oConn.Close()
            Return dtblOutConsDetls
        Catch ex As Exception
            objAppconfig.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oCmd.Dispose()
            oConn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns one row per visit–doctor pair for the listed visits that carry an insurance serial
    ''' number. Only Vsc_Slno and Do_Code are returned. The visit list is split and bound by
    ''' BuildInListParameters, and an empty list gives no rows.
    ''' </summary>
    Public Function GetInsuranceDetailsForVisit(ByVal vscSlno As String) As DataTable
        Dim oCmd As New System.Data.OleDb.OleDbCommand
        Dim oConn As New System.Data.OleDb.OleDbConnection
        Dim dtblOutConsDetls As DataTable
        Dim strSQL As String = ""
        dtblOutConsDetls = New DataTable
        Dim objAppconfig As New AppSettings

        Try
            oConn.ConnectionString = objAppconfig.GetConnectionString()
            oConn.Open()
            oCmd.Connection = oConn

            Dim visitList As String = BuildInListParameters(oCmd, vscSlno)
            strSQL = "Select Visitkey.Vsc_Slno,Do_Code From Visitkey,Visit_Doctors Where  Visitkey.Vsc_Slno =" _
            & " Visit_Doctors.Vsc_Slnouniq And Vsc_Slno In (" & visitList & ")" _
            & " And Ins_Slno Is Not Null"

            oCmd.CommandText = strSQL
            Using dr As System.Data.OleDb.OleDbDataReader = oCmd.ExecuteReader
                dtblOutConsDetls.Load(dr)
            End Using
            oConn.Close()
            Return dtblOutConsDetls
        Catch ex As Exception
            objAppconfig.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oCmd.Dispose()
            oConn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns a one-column table, taxreq, for the admission, with a NULL flag read as 'Y'. An
    ''' unknown admission number gives an empty table rather than a 'Y' row.
    ''' </summary>
    Public Function GetTaxRequiredParameter(ByVal ipno As String) As DataTable
        Dim objAppConString As New AppSettings
        Dim oConn As New Data.OleDb.OleDbConnection
        Dim oCmd As New Data.OleDb.OleDbCommand
        Dim dtblinsdetl As New DataTable
        Dim strSQL As String = ""
        Try
            oConn.ConnectionString = objAppConString.GetConnectionString()
            oConn.Open()
            oCmd.Connection = oConn

            strSQL = "select NVL(IPC_TAXREQ, 'Y') taxreq from IPADMISS where IP_NO = ? "
            oCmd.Parameters.AddWithValue("?", If(ipno, ""))
            oCmd.CommandText = strSQL
            Using dr As System.Data.OleDb.OleDbDataReader = oCmd.ExecuteReader
                dtblinsdetl.Load(dr)
            End Using
            oConn.Close()
            Return dtblinsdetl
        Catch ex As Exception
            objAppConString.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Unlike the other functions here, a failure is rethrown after logging, wrapped with
            ' the original exception as InnerException, so the caller must handle it.
            Throw New Exception("Failed ", ex)
        Finally
            oCmd.Dispose()
            oConn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Adds one ? placeholder and one bound parameter to cmd for each non-empty value in a
    ''' comma-separated list, and returns the placeholders joined for use inside IN ( ). For
    ''' example, " 'A1' , B2 ,, '' " binds A1 and B2 and returns "?,?". The parameters are appended
    ''' in list order, so the call must come before any ? that appears later in the SQL.
    ''' </summary>
    Private Function BuildInListParameters(ByVal cmd As Data.OleDb.OleDbCommand, ByVal values As String) As String
        Dim placeholders As New System.Collections.Generic.List(Of String)
        If values IsNot Nothing Then
            ' Every comma splits the list, including a comma inside quotes, so a quoted value
            ' cannot contain a comma.
            For Each item As String In values.Split(","c)
                Dim v As String = item.Trim()
                ' A value wrapped in single quotes loses the outer pair, and any doubled quote
                ' inside it becomes a single quote. For example, 'O''K' binds O'K. Values are
                ' bound as parameters, so quoting in the input is never placed into the SQL text.
                If v.Length >= 2 AndAlso v.StartsWith("'") AndAlso v.EndsWith("'") Then
                    v = v.Substring(1, v.Length - 2).Replace("''", "'")
                End If
                ' Blank entries, and entries that were only a pair of quotes, are skipped without
                ' taking a placeholder.
                If v.Length = 0 Then Continue For
                placeholders.Add("?")
                cmd.Parameters.AddWithValue("?", v)
            Next
        End If
        ' A null or all-empty input returns "NULL", so the caller's IN list matches no row.
        If placeholders.Count = 0 Then placeholders.Add("NULL")
        Return String.Join(",", placeholders.ToArray())
    End Function
End Class
