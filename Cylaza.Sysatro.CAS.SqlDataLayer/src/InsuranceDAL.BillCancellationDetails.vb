' Reads and clears the records used when cancelling receipt collections and their bill lines, and
' fetches per-bill insurance credit totals. Every method opens its own OleDb connection from
' AppSettings, builds SQL text with positional ? placeholders whose values are added in the order
' they appear in the text, and loads the reader into a DataTable. On any exception a method logs
' its name, the message and the request URL, then returns Nothing. GetBillDetailsforCancel flags
' each collection detail line that has a matching Transblcklog row under module 'WM', and
' DeleteBillDetails removes rows keyed by the same module, screen and serial, which clears that
' flag. Some filters read the web session and all logging reads the current request, so these
' calls expect a live HTTP request.
Imports System.Data
Imports System.Data.OleDb
Imports Cylaza.Sysatro.Cas.Core

Partial Public Class InsuranceDAL

#Region "Print Invoice Reciept Amount Wise"

    ''' <summary>
    ''' Returns the outstanding credit for one non-cancelled bill of the kind selected by mode, with
    ''' insurance description and patient name. The bill header tables are outer-joined (+) to
    ''' Patinsurance and Insurancemaster, so a bill with no insurance still returns a row with a
    ''' null Insurance column.
    ''' </summary>
    Public Function InvoiceDetails(ByVal mode As String, ByVal moduleSlno As String) As DataTable

        Dim obj As New AppSettings
        Dim dt As DataTable
        Dim odbConnt As New OleDbConnection
        Dim odbcmd As New OleDbCommand
        Dim str As String
        Dim oScreen As String = ""
        Dim dtdetails As DataTable
        Dim qrystr As String = ""
        dt = New DataTable
        str = ""
        Dim cond As String = ""
        Try
            odbConnt.ConnectionString = obj.GetConnectionString
            odbConnt.Open()
            odbcmd.Connection = odbConnt
            ' For BIL, the bill part computes Credit as (Bmn_Credit + Rpn_Ptpayable) -
            ' Bmn_Outcoll, and each matching non-cancelled refund adds -Bmn_Rtcredit. The outer
            ' Sum nets them per bill, e.g. 800 + 200 - 100 = 900 less a 150 refund gives 750.
            If mode = "BIL" Then
                ' The same condition text is spliced into both halves of the UNION ALL, so the
                ' query holds two placeholders for the same serial.
                cond = "And Billmast.Bmc_Slno = ? "
                qrystr = "Select Bm_No,Bmc_Slno,Bmd_Date,Insurance,Sum(Credit) Credit,Ptc_Name From" & _
                         " (Select Bm_No,Bmc_Slno,Bmd_Date,Initcap(Inc_Desc) Insurance,(Nvl(Bmn_Credit,0)+Nvl(Rpn_Ptpayable,0))-Nvl(Bmn_Outcoll,0) Credit," & _
                         " Initcap(Ptc_Name) Ptc_Name" & _
                         " From Billmast,Patinsurance,Insurancemaster" & _
                         " Where Billmast.Ins_Slno = Patinsurance.Ins_Slno(+)" & _
                         " And Patinsurance.In_Code = Insurancemaster.In_Code(+)" & _
                         " And Bmc_Cacr = 'R'" & _
                         " And Nvl(Bmc_Cancel,'N') = 'N' " & cond & _
                         "Union All" & _
                         " Select Billmast.Bm_No,Billmast.Bmc_Slno,Billmast.Bmd_Date,Initcap(Inc_Desc) Insurance," & _
                         "Nvl(Refundbillmast.Bmn_Rtcredit,0) * -1 Credit, Initcap(Ptc_Name) Ptc_Name" & _
                         " From Billmast,Patinsurance,Insurancemaster,Refundbillmast" & _
                         " Where Billmast.Ins_Slno = Patinsurance.Ins_Slno(+)" & _
                         " And Patinsurance.In_Code = Insurancemaster.In_Code(+)" & _
                         " And Billmast.Bmc_Slno = Refundbillmast.Bmc_Slno" & _
                         " And Bmc_Cacr = 'R'" & _
                         " And Rfc_Cacr = 'R'" & _
                         " And Nvl(Bmc_Cancel,'N') = 'N'" & _
                         " And Nvl(Rfc_Cancel,'N') = 'N' " & cond & _
                         ") Group By Bm_No,Bmc_Slno,Bmd_Date,Insurance,Ptc_Name "
                ' OleDb binds ? by position, so one value is added per placeholder; both carry the
                ' same serial, with a null serial bound as an empty string.
                odbcmd.Parameters.AddWithValue("?", If(moduleSlno, ""))
                odbcmd.Parameters.AddWithValue("?", If(moduleSlno, ""))
            ElseIf mode = "PBL" Then
                cond = "And Pbillmast.Bmc_Slno = ? "
                ' PBL has no refund half and no grouping: Credit is patient payable plus credit
                ' plus sale-tax credit, minus Bmn_Mretamt and Bmn_Outcoll. Those two columns are
                ' not wrapped in Nvl, so a null in either makes Credit null in Oracle.
                qrystr = "Select Bm_No,Bmc_Slno,Bmd_Date,Initcap(Inc_Desc) Insurance," & _
                      " ((Nvl(Rpn_Ptpayable,0) + Nvl(Bmn_Credit,0)+ NVL(Pbillmast.BMN_SALETAXCR,0)) - (Bmn_Mretamt + Bmn_Outcoll)) Credit, Initcap(Hoc_Ptname) Ptc_Name" & _
                      " From Pbillmast,Patinsurance,Insurancemaster" & _
                      " Where Pbillmast.Ins_Slno = Patinsurance.Ins_Slno(+)" & _
                      " And Patinsurance.In_Code = Insurancemaster.In_Code(+)" & _
                      " And Bmc_Cacr = 'R'" & _
                      " And Nvl(Bmc_Cancel,'N') = 'N' " & cond
                ' A single placeholder here, matching the one cond in the PBL query.
                odbcmd.Parameters.AddWithValue("?", If(moduleSlno, ""))
            ElseIf mode = "OPC" Then
                cond = "And Opbillmast.Opc_Slno = ? "
                ' OPC nets Opn_Credit - Opn_Crrecvd against negated Ron_Credit from
                ' Opbillrefundmast, aliasing the Opbillmast columns to Bm_No, Bmc_Slno and
                ' Bmd_Date so every mode returns the same column names. The patient name comes
                ' from the Patient table instead of the bill row.
                qrystr = "Select Bm_No,Bmc_Slno,Bmd_Date,Insurance,Sum(Credit) Credit,Ptc_Name From ( Select Op_No Bm_No,Opc_Slno Bmc_Slno,Opd_Date Bmd_Date,Initcap(Inc_Desc) Insurance," & _
                         " Nvl(Opn_Credit,0) - Nvl(Opn_Crrecvd,0) Credit, Initcap(Patient.Ptc_Ptname) Ptc_Name" & _
                         " From Opbillmast,Patinsurance,Insurancemaster,Patient" & _
                         " Where Opbillmast.Ins_Slno = Patinsurance.Ins_Slno(+)" & _
                         " And Patinsurance.In_Code = Insurancemaster.In_Code(+)" & _
                         " And Opbillmast.Pt_No = Patient.Pt_No" & _
                         " And Opc_Cacr = 'R'" & _
                         " And Nvl(Opn_Cancel,'N') = 'N' " & cond & _
                         " Union All" & _
                         " Select Opbillmast.Op_No Bm_No,Opbillmast.Opc_Slno Bmc_Slno,Opbillmast.Opd_Date Bmd_Date," & _
                         " Initcap(Inc_Desc) Insurance,Nvl(Opbillrefundmast.Ron_Credit,0) * -1 Credit,Initcap(Patient.Ptc_Ptname) Ptc_Name" & _
                         " From Opbillmast,Patinsurance,Insurancemaster,Patient,Opbillrefundmast" & _
                         " Where Opbillmast.Ins_Slno = Patinsurance.Ins_Slno(+)" & _
                         " And Patinsurance.In_Code = Insurancemaster.In_Code(+)" & _
                         " And Opbillmast.Pt_No = Patient.Pt_No" & _
                         " And Opbillmast.Opc_Slno = Opbillrefundmast.Opc_Slno" & _
                         " And Opbillmast.Opc_Cacr = 'R'" & _
                         " And Opbillrefundmast.Roc_Cacr = 'R'" & _
                         " And Nvl(Opbillmast.Opn_Cancel,'N') = 'N'" & _
                         " And Nvl(Roc_Cancel,'N') = 'N' " & cond & _
                         " ) Group By Bm_No,Bmc_Slno,Bmd_Date,Insurance,Ptc_Name "
                odbcmd.Parameters.AddWithValue("?", If(moduleSlno, ""))
                odbcmd.Parameters.AddWithValue("?", If(moduleSlno, ""))
            ElseIf mode = "OPR" Then
                cond = "And Receiptmast.Rpc_Slno = ? "
                ' OPR works on receipts: (Rpn_Credit + Rpn_Ptpayable) - Rpn_Outcoll, minus
                ' Rpn_Rtcredit from non-cancelled Refundreceiptmast rows, summed per receipt under
                ' the shared column aliases.
                qrystr = "Select Bm_No,Bmc_Slno,Bmd_Date,Insurance,Sum(Credit) Credit,Ptc_Name From ( Select Rp_No Bm_No,Rpc_Slno Bmc_Slno,Rpd_Date Bmd_Date,Initcap(Inc_Desc) Insurance," & _
                         " (Nvl(Rpn_Credit,0) + Nvl(Rpn_Ptpayable,0)) - Nvl(Rpn_Outcoll,0) Credit, Initcap(Ptc_Name) Ptc_Name" & _
                         " From Receiptmast,Patinsurance,Insurancemaster" & _
                         " Where Receiptmast.Ins_Slno = Patinsurance.Ins_Slno(+)" & _
                         " And Patinsurance.In_Code = Insurancemaster.In_Code(+)" & _
                         " And Rpc_Cacr = 'R'" & _
                         " And Nvl(Rpc_Cancel,'N') = 'N' " & cond & _
                         " Union All" & _
                         " Select Receiptmast.Rp_No Bm_No,Receiptmast.Rpc_Slno Bmc_Slno,Receiptmast.Rpd_Date Bmd_Date,Initcap(Inc_Desc) Insurance," & _
                         " Nvl(Refundreceiptmast.Rpn_Rtcredit,0) * -1 Credit,Initcap(Ptc_Name) Ptc_Name" & _
                         " From Receiptmast,Patinsurance,Insurancemaster,Refundreceiptmast" & _
                         " Where Receiptmast.Ins_Slno = Patinsurance.Ins_Slno(+)" & _
                         " And Patinsurance.In_Code = Insurancemaster.In_Code(+)" & _
                         " And Receiptmast.Rpc_Slno = Refundreceiptmast.Rpc_Slno" & _
                         " And Receiptmast.Rpc_Cacr = 'R'" & _
                         " And Refundreceiptmast.Rfc_Cacr = 'R'" & _
                         " And Nvl(Rpc_Cancel,'N') = 'N'" & _
                         " And Nvl(Rfc_Cancel,'N') = 'N' " & cond & _
                         " ) Group By Bm_No,Bmc_Slno,Bmd_Date,Insurance,Ptc_Name "
                odbcmd.Parameters.AddWithValue("?", If(moduleSlno, ""))
                odbcmd.Parameters.AddWithValue("?", If(moduleSlno, ""))
            ElseIf mode = "IPC" Then
                cond = "And Disbillmast.Dmc_Slno = ? "
                ' IPC reaches the insurance through the admission (Ipadmiss.Ins_Slno), not through
                ' the discharge bill itself, then nets Dmn_Credit - Dmn_Crrecvd against negated
                ' Rin_Credit from Iprefundmast.
                qrystr = "Select Bm_No,Bmc_Slno,Bmd_Date,Insurance,Sum(Credit) Credit,Ptc_Name From ( Select Disbillmast.Dm_No Bm_No,Disbillmast.Dmc_Slno Bmc_Slno,Disbillmast.Dmd_Date Bmd_Date,Initcap(Inc_Desc) Insurance," & _
                         " Nvl(Dmn_Credit,0) - Nvl(Dmn_Crrecvd,0) Credit, Initcap(Patient.Ptc_Ptname) Ptc_Name" & _
                         " From Disbillmast,Ipadmiss,Patient,Patinsurance,Insurancemaster" & _
                         " Where Disbillmast.Pt_no = Patient.Pt_No" & _
                         " And Disbillmast.Ip_No = Ipadmiss.Ip_No" & _
                         " And Ipadmiss.Ins_Slno = Patinsurance.Ins_Slno(+)" & _
                         " And Patinsurance.In_Code = Insurancemaster.In_Code(+)" & _
                         " And Disbillmast.Dmc_Cacr = 'R'" & _
                         " And Nvl(Dmc_Cancel,'N') = 'N' " & cond & _
                         " Union All" & _
                         " Select Disbillmast.Dm_No Bm_No,Disbillmast.Dmc_Slno Bmc_Slno,Disbillmast.Dmd_Date Bmd_Date,Initcap(Inc_Desc) Insurance," & _
                         " Nvl(Iprefundmast.Rin_Credit,0) * -1 Credit,Initcap(Patient.Ptc_Ptname) Ptc_Name" & _
                         " From Disbillmast,Ipadmiss,Patient,Patinsurance,Insurancemaster,Iprefundmast" & _
                         " Where Disbillmast.Pt_no = Patient.Pt_No" & _
                         " And Disbillmast.Ip_No = Ipadmiss.Ip_No" & _
                         " And Ipadmiss.Ins_Slno = Patinsurance.Ins_Slno(+)" & _
                         " And Patinsurance.In_Code = Insurancemaster.In_Code(+)" & _
                         " And Disbillmast.Dmc_Slno = Iprefundmast.Dmc_Slno" & _
                         " And Disbillmast.Dmc_Cacr = 'R'" & _
                         " And Iprefundmast.Ric_Cacr = 'R'" & _
                         " And Nvl(Disbillmast.Dmc_Cancel,'N') = 'N'" & _
                         " And Nvl(Iprefundmast.Ric_Cancel,'N') = 'N' " & cond & _
                         " ) Group By Bm_No,Bmc_Slno,Bmd_Date,Insurance,Ptc_Name "
                odbcmd.Parameters.AddWithValue("?", If(moduleSlno, ""))
                odbcmd.Parameters.AddWithValue("?", If(moduleSlno, ""))
            End If

            ' When mode matches no branch, qrystr stays empty and no parameters are bound.
            ' ExecuteReader then throws, and the catch logs the error and returns Nothing.
            odbcmd.CommandText = qrystr
            Using odbr As OleDbDataReader = odbcmd.ExecuteReader
                dt.Load(odbr)
            End Using
            odbConnt.Close()

            dtdetails = dt
            Return dtdetails
        Catch ex As Exception
            ' Logs the declaring class, method name, exception message and raw request URL through
            ' AppSettings, then the caller receives Nothing instead of a table.
            obj.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , " & _
                               "Exception: " & ex.Message & " Exception Path : " & _
                                System.Web.HttpContext.Current.Request.RawUrl & " - " & _
                                 System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            ' Runs on success and on failure alike, so the command and connection are released
            ' even after the early Return in Try or Catch.
            odbcmd.Dispose()
            odbConnt.Dispose()
        End Try

    End Function

#End Region

#Region "Delete Old Bills"

    ''' <summary>
    ''' Deletes the Transblcklog entries under module 'WM' whose screen is 'S' followed by modules
    ''' and whose Trc_Pkslno equals bmcSlno. These are the same rows GetBillDetailsforCancel joins
    ''' on to set its Trc_Pkslno flag.
    ''' </summary>
    Public Function DeleteBillDetails(ByVal modules As String, ByVal bmcSlno As String) As DataTable
        Dim obj As New AppSettings
        Dim odbConnt As New OleDbConnection
        Dim odbcmd As New OleDbCommand
        Dim dt As New DataTable
        Dim ds As New DataSet
        Try
            odbConnt.ConnectionString = obj.GetConnectionString
            odbConnt.Open()
            odbcmd.Connection = odbConnt
            Dim str As String = ""

            str += "DELETE "
            str += "FROM Transblcklog "
            str += "WHERE Trc_Module = 'WM' "
            str += "AND Trc_Screen   = 'S' "
            ' Oracle's || concatenates 'S' with the bound module code, so for modules "BIL" the
            ' row must have Trc_Screen = 'SBIL'.
            str += "  ||? "
            odbcmd.Parameters.AddWithValue("?", If(modules, ""))
            str += "AND Trc_Pkslno = ?"
            odbcmd.Parameters.AddWithValue("?", If(bmcSlno, ""))

            odbcmd.CommandText = str
            ' The DELETE runs through ExecuteReader, and the statement yields no result set, so
            ' callers get back a DataTable rather than a count of deleted rows.
            Using odbr As OleDbDataReader = odbcmd.ExecuteReader
                dt.Load(odbr)
            End Using
            odbConnt.Close()
            Return dt
        Catch ex As Exception
            obj.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , " & _
                              "Exception: " & ex.Message & " Exception Path : " & _
                               System.Web.HttpContext.Current.Request.RawUrl & " - " & _
                                System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            odbcmd.Dispose()
            odbConnt.Dispose()
        End Try
    End Function

#End Region

#Region "GetBillDetailsforCancellation"

    ''' <summary>
    ''' Lists open collection receipts (not finished and not cancelled) with customer, cheque or
    ''' NEFT reference, net amount, collected and extra amounts, and the balance still unsettled by
    ''' detail lines. rcsno filters on Rc_No, bilno restricts to collections holding that bill, and
    ''' strCond adds caller-supplied SQL.
    ''' </summary>
    Public Function GetBillDetailsforCancellation(ByVal rcsno As String, Optional bilno As String = "", Optional ByVal strCond As String = "") As DataTable
        Dim obj As New AppSettings
        Dim odbConnt As New OleDbConnection
        Dim odbcmd As New OleDbCommand
        Dim dt As New DataTable
        Dim ds As New DataSet
        Try
            odbConnt.ConnectionString = obj.GetConnectionString
            odbConnt.Open()
            odbcmd.Connection = odbConnt
            Dim central As Object
            central = System.Web.HttpContext.Current.Session("CentralHospital")
            Dim str As String = ""
            Dim strExtraconfig As String
            ' Partitioning by the constant 1 puts every row in one partition, so Sl numbers the
            ' whole result 1..n in Rcc_Slno, Rcd_Date order.
            str += "SELECT Row_Number() Over (Partition BY 1 Order By Rcc_Slno,Rcd_Date) Sl, "
            str += " Rcc_Slno,RCC_NEFTREFNO, "
            str += "  TO_CHAR (Rcd_Date, 'dd/mm/yyyy') Rcd_Date,  "
            ' bilno is added to both the outer and the inner select lists only when a bill number
            ' is given, because the inner query joins Recpcollectiondetl only in that case.
            If bilno <> "" Then
                str += "  bilno, "
            End If
            str += "  Customer, "
            str += "  Rcc_Chqddno, "
            str += "   Amount, "
            str += "  Rc_No,CollectedAmt,ExtraAmt, "
            str += " (Amount - Settled) Balance, "
            str += "  Rcc_Finyear "
            str += "FROM (   "
            str += "SELECT Recpcollectionmast.Rcc_Slno,Recpcollectionmast.RCC_NEFTREFNO, "
            str += "  Recpcollectionmast.Rcd_Date,"
            If bilno <> "" Then
                str += "   Recpcollectiondetl.billno bilno,"
            End If
            str += "  Initcap(Cuc_Name) Customer, "
            str += "  Rcc_Chqddno, "
            ' Net received amount: cash, cheque, DD, card and NEFT receipts minus cash, cheque, DD
            ' and card refunds, each null treated as 0. For example, 1000 cash + 500 NEFT - 200
            ' cash refund gives 1300.
            str += "    (NVL(Rcn_Cash,0) + NVL(Rcn_Chk,0) + NVL(Rcn_Dd,0) + NVL(Rcn_Card,0) + NVL(RCN_NEFT,0)) - (NVL(Rfn_Cash,0) + NVL(Rfn_Chk,0) + NVL(Rfn_Dd,0) + NVL(Rfn_Card,0)) Amount, "
            str += "  Recpcollectionmast.Rc_No, "
            str += "NVL(Recpcollectionmast.Rcn_Amount,0) CollectedAmt, "
            str += "NVL(Recpcollectionmast.RCN_ETCAMT,0) ExtraAmt, "
            str += "   NVL( "
            str += "  (SELECT "
            ' The "Extra" app setting decides what counts as settled; a missing setting is treated
            ' as "N". With "Y" only Rcn_Amount is summed, otherwise Rcn_Extamt is included. With
            ' Amount 1300 and detail lines of 600 amount plus 50 extra, Balance is 700 under "Y"
            ' and 650 otherwise.
            strExtraconfig = System.Configuration.ConfigurationManager.AppSettings("Extra")
            If IsNothing(strExtraconfig) Then
                strExtraconfig = "N"
            End If
            If strExtraconfig = "Y" Then
                str += "SUM(NVL(Rcn_Amount,0)) CollectedAmt "
            Else
                str += "SUM(NVL(Rcn_Amount,0)+NVL(Rcn_Extamt,0)) CollectedAmt "
            End If
            str += "  FROM Recpcollectiondetl "

            str += "  WHERE Rcc_Slno          = Recpcollectionmast.Rcc_Slno  "
            str += "  AND NVL(Rcc_Cancel,'N') = 'N' "
            ' This placeholder sits inside the correlated subquery, which comes before the rcsno
            ' and bilno placeholders in the text, so its session hoCode value must be added first
            ' to keep the positional binding aligned.
            If central = "Y" Then
                str += " and Recpcollectiondetl.mh_code=? "
                odbcmd.Parameters.AddWithValue("?", Convert.ToString(System.Web.HttpContext.Current.Session("hoCode")))
            End If
            str += "  ),0) Settled, "

            str += "  Rcc_Finyear  "
            str += "FROM Recpcollectionmast, "
            ' Joining Recpcollectiondetl in the outer query can return one row per matching detail
            ' line. Sl then numbers each of them.
            If bilno <> "" Then
                str += " Recpcollectiondetl, "
            End If
            str += "  Customer "
            str += "WHERE Recpcollectionmast.Cu_Code = Customer.Cu_Code  "
            ' An empty rcsno adds no Rc_No filter, so every open collection that passes the other
            ' conditions is returned.
            If rcsno <> "" Then
                str += "AND Recpcollectionmast.Rc_No                        = ? "
                odbcmd.Parameters.AddWithValue("?", rcsno)
            End If
            If bilno <> "" Then
                str += "AND Recpcollectiondetl.Rcc_Slno     = Recpcollectionmast.Rcc_Slno  "
                str += "AND Recpcollectiondetl.billno = ? "
                odbcmd.Parameters.AddWithValue("?", bilno)
            End If
            str += "AND NVL(Recpcollectionmast.Rcc_Finish,'N')          = 'N'  "
            str += "AND NVL(Recpcollectionmast.Rcc_Cancel,'N')          = 'N' "
            ' strCond is appended verbatim after the fixed AND clauses and before the
            ' central-hospital filter, so it must supply its own leading AND and add no
            ' placeholders.
            If strCond <> "" Then
                str += strCond
            End If
            ' The outer hoCode placeholder comes last in the text, so its value is added last.
            ' When the session's CentralHospital is "Y", both the subquery and the outer query
            ' bind hoCode, giving two values.
            If central = "Y" Then
                str += " and Recpcollectionmast.mh_code=? "
                odbcmd.Parameters.AddWithValue("?", Convert.ToString(System.Web.HttpContext.Current.Session("hoCode")))
            End If
            str += " ) "

            odbcmd.CommandText = str
            Using odbr As OleDbDataReader = odbcmd.ExecuteReader
                dt.Load(odbr)
            End Using
            odbConnt.Close()
            Return dt
        Catch ex As Exception
            obj.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , " & _
                               "Exception: " & ex.Message & " Exception Path : " & _
                                System.Web.HttpContext.Current.Request.RawUrl & " - " & _
                                 System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            odbcmd.Dispose()
            odbConnt.Dispose()
        End Try
    End Function

#End Region

#Region "Code to Get Bill details for Canceling"

    ''' <summary>
    ''' Returns the non-cancelled detail lines of one collection (Rcc_Slno = rcsno), each amount
    ''' formatted with decFormat. It also returns whether the line is locked in Transblcklog and how
    ''' many non-cancelled processing rows reference it.
    ''' </summary>
    Public Function GetBillDetailsforCancel(ByVal decFormat As String, ByVal rcsno As String, Optional ByVal bill_no As String = "") As DataTable
        Dim obj As New AppSettings
        Dim odbConnt As New OleDbConnection
        Dim odbcmd As New OleDbCommand
        Dim dt As New DataTable
        Dim ds As New DataSet
        Try
            odbConnt.ConnectionString = obj.GetConnectionString
            odbConnt.Open()
            odbcmd.Connection = odbConnt
            Dim str As String = ""

            ' A format wrapped in single quotes is unwrapped and its doubled quotes collapsed
            ' before binding, e.g. "'99,99,999.99'" becomes "99,99,999.99" and "'a''b'" becomes
            ' "a'b". A null decFormat becomes an empty string.
            Dim numFormat As String = If(decFormat, "").Trim()
            If numFormat.Length >= 2 AndAlso numFormat.StartsWith("'") AndAlso numFormat.EndsWith("'") Then
                numFormat = numFormat.Substring(1, numFormat.Length - 2).Replace("''", "'")
            End If

            str += "SELECT Row_Number() Over (Partition BY 1 Order By Recpcollectiondetl.Rcd_Entereddate) Sl, "
            str += "  Recpcollectiondetl.Rcc_Slno, "
            str += "  Recpcollectionmast.RC_NO, "
            str += "  Recpcollectionmast.RCD_DATE, "
            str += "  Recpcollectiondetl.Rcn_Sl, "
            str += "  Recpcollectiondetl.Rcd_Entereddate, "
            str += "  Moduleslno, "
            str += "  Billno, "
            str += "   salutation.SAC_ALIAS, "
            ' Six TO_CHAR calls each take the format as a placeholder, so the same value is added
            ' six times, in text order, before the WHERE-clause placeholders.
            str += "  TO_CHAR(NVL(Recpcollectiondetl.Rcn_Amount,0),?) Rcn_Amount, "
            odbcmd.Parameters.AddWithValue("?", numFormat)
            str += "  TO_CHAR(NVL(Recpcollectiondetl.Rcn_Pendamt,0),? ) Rcn_Pendamt, "
            odbcmd.Parameters.AddWithValue("?", numFormat)
            str += "  TO_CHAR(NVL(Recpcollectiondetl.Rcn_Extamt,0),?) Rcn_Extamt, "
            odbcmd.Parameters.AddWithValue("?", numFormat)
            str += "  TO_CHAR(NVL(Recpcollectiondetl.RCN_DISPUT,0),?) RCN_DISPUT, "
            odbcmd.Parameters.AddWithValue("?", numFormat)
            str += "  TO_CHAR(NVL(Recpcollectiondetl.RDN_DISCOUNT,0),?) RDN_DISCOUNT, "
            odbcmd.Parameters.AddWithValue("?", numFormat)
            str += "  TO_CHAR(NVL(Recpcollectiondetl.RCN_PENDAMT,0),?) RCN_PENDAMT, "
            odbcmd.Parameters.AddWithValue("?", numFormat)
            str += "  Recpcollectiondetl.Rcc_Remarks, "
            str += "  Recpcollectiondetl.Rjc_Reason, "
            str += "  Recpcollectiondetl.Billdate, "
            str += "  Initcap(Recpcollectiondetl.Ptc_Ptname) Ptc_Ptname, "
            str += "  Recpcollectionmast.Rcc_Finish,  Recpcollectionmast.Rcc_Finremarks,"
            str += "  Modules, "
            ' The outer join leaves Trc_Pkslno null when no lock row matches. DECODE maps that to
            ' 0 and a matching row to 1.
            str += "  DECODE(NVL(Trc_Pkslno,'N'),'N',0,1) Trc_Pkslno, "
            ' DetCount counts non-cancelled Recpcollectionprocdetls rows for the same collection
            ' serial and detail line number Rcn_Sl.
            str += "  (SELECT COUNT(*) "
            str += "  FROM Recpcollectionprocdetls "
            str += "  WHERE Rcc_Slno                                  = Recpcollectionmast.Rcc_Slno "
            str += "  AND Rcn_Sl                                      = Recpcollectiondetl.Rcn_Sl "
            str += "  AND NVL(Recpcollectionprocdetls.Rcc_Cancel,'N') = 'N' "
            str += "  ) DetCount "
            str += "FROM Recpcollectiondetl, "
            str += "  Recpcollectionmast,salutation,patient, "
            ' Only 'WM' log rows are considered; the screen and key are matched below by outer
            ' join.
            str += "  (SELECT Trc_Pkslno,Trc_Screen FROM Transblcklog WHERE Trc_Module = 'WM' "
            str += "  ) A "
            ' Patient and salutation are outer-joined, so a line whose patient or salutation is
            ' missing still appears with a null SAC_ALIAS.
            str += "WHERE Recpcollectiondetl.Rcc_Slno = Recpcollectionmast.Rcc_Slno And PAtient.pt_no(+)=Recpcollectiondetl.pt_no And salutation.SA_CODE(+)=patient.sa_CODE   AND     Recpcollectiondetl.Rcc_Slno = ? "
            odbcmd.Parameters.AddWithValue("?", If(rcsno, ""))
            ' The bill filter is skipped for an empty bill_no and for any numeric zero such as "0"
            ' or "0.00". Otherwise the value is bound as given.
            If bill_no <> "" AndAlso Not (IsNumeric(bill_no) AndAlso CDbl(bill_no) = 0) Then
                str += "AND Recpcollectiondetl.billno = ? "
                odbcmd.Parameters.AddWithValue("?", bill_no)
            End If
            str += "And Nvl(Recpcollectiondetl.Rcc_Cancel,'N') = 'N'   "
            str += "And Recpcollectiondetl.Moduleslno = A.Trc_Pkslno(+)  "
            ' A lock row matches when its screen is 'S' plus the line's Modules value and its key
            ' equals Moduleslno, mirroring the screen built in DeleteBillDetails.
            str += "And 'S'||Recpcollectiondetl.Modules = A.Trc_Screen(+) "
            str += "And Nvl(Recpcollectionmast.Rcc_Cancel,'N') = 'N'"


            odbcmd.CommandText = str
            Using odbr As OleDbDataReader = odbcmd.ExecuteReader
                dt.Load(odbr)
            End Using
            odbConnt.Close()
            Return dt
        Catch ex As Exception
            obj.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , " & _
                               "Exception: " & ex.Message & " Exception Path : " & _
                                System.Web.HttpContext.Current.Request.RawUrl & " - " & _
                                 System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            odbcmd.Dispose()
            odbConnt.Dispose()
        End Try

    End Function

#End Region

#Region "Get Customer Details "

    ''' <summary>
    ''' Returns customer name, cheque or NEFT reference and net amount for one non-cancelled
    ''' collection serial, restricted to finished or unfinished collections according to fltr.
    ''' </summary>
    Public Function GetCustomerDetailsforDisplay(ByVal rcsno As String, ByVal fltr As String) As DataTable
        Dim obj As New AppSettings
        Dim odbConnt As New OleDbConnection
        Dim odbcmd As New OleDbCommand
        Dim dt As New DataTable
        Dim ds As New DataSet
        Try
            odbConnt.ConnectionString = obj.GetConnectionString
            odbConnt.Open()
            odbcmd.Connection = odbConnt
            Dim str As String = ""

            str += "SELECT Initcap(Cuc_Name) Cuc_Name, "
            str += "  Rcc_Chqddno,RCC_NEFTREFNO, "
            ' Same net-amount formula as in GetBillDetailsforCancellation: receipts through five
            ' channels minus refunds through four, with nulls as 0.
            str += "  (NVL(Rcn_Cash,0) + NVL(Rcn_Chk,0) + NVL(Rcn_Dd,0) + NVL(Rcn_Card,0) + NVL(RCN_NEFT,0)) - (NVL(Rfn_Cash,0) + NVL(Rfn_Chk,0) + NVL(Rfn_Dd,0) + NVL(Rfn_Card,0)) Amount "
            str += "FROM Recpcollectionmast, "
            str += "  Customer "
            str += "WHERE Recpcollectionmast.Cu_Code = Customer.Cu_Code "
            str += "AND Recpcollectionmast.Rcc_Slno  = ? "
            odbcmd.Parameters.AddWithValue("?", If(rcsno, ""))
            ' fltr is a string compared with the number 1, so "1" selects finished collections and
            ' any other numeric text selects unfinished ones. Text that cannot convert to a number
            ' throws, and the catch returns Nothing.
            If fltr = 1 Then
                str += "AND NVL(Rcc_Finish,'N')          = 'Y' "
            Else
                str += "AND NVL(Rcc_Finish,'N')          = 'N' "
            End If
            str += "AND NVL(Rcc_Cancel,'N')          = 'N'"

            odbcmd.CommandText = str
            Using odbr As OleDbDataReader = odbcmd.ExecuteReader
                dt.Load(odbr)
            End Using
            odbConnt.Close()
            Return dt
        Catch ex As Exception
            obj.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , " & _
                               "Exception: " & ex.Message & " Exception Path : " & _
                                System.Web.HttpContext.Current.Request.RawUrl & " - " & _
                                 System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            odbcmd.Dispose()
            odbConnt.Dispose()
        End Try

    End Function

#End Region

End Class
