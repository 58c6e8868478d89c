' Reads bill lines and customer receipt balances from the database through OleDb, using
' Oracle-style SQL (Nvl, Decode, (+) outer joins). Each method opens its own OleDbConnection from
' AppSettings.GetConnectionString, builds the SQL text, binds positional ? parameters in the order
' the placeholders appear, loads the reader into a DataTable, and disposes the command and
' connection in Finally. When hosmulti is "Y", each query gains MH_CODE filters, and one copy of
' MHCode is bound per filter. Errors are logged through AppSettings.SaveTextToFile and turned into
' a Nothing return, so callers must test for Nothing; the methods share no state.
Imports System.Data.OleDb
Imports System.IO
Imports System.Web
Imports System.Configuration

Partial Public Class EClaimDAL
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Returns one row per item of bill slno, netting the billed lines against their matching
    ''' return lines (Mretdetl/Mretmast) by UNION ALL and then SUM, so quantity, Net and Ptpay show
    ''' what is still billed. splitval "Y" takes Doc_Moh from the referring doctor when
    ''' Bmc_Eclaimrefdocode is set; otherwise Doc_Moh is always the billing doctor's Doc_Regno.
    ''' Returns Nothing on any error.
    ''' </summary>
    Public Function GetPBLInvoiceDetails(ByVal slno As String, ByVal splitval As String, ByVal hosmulti As String, ByVal MHCode As String) As DataTable
        Dim oAppSettings As New AppSettings
        Dim oDatatable As DataTable
        Dim oDbCommand As OleDb.OleDbCommand
        Dim oDbConnection As New OleDbConnection
        oDbCommand = New OleDbCommand
        oDatatable = New DataTable

        Dim strCondition As String
        Dim strCondition1 As String

        Dim strQryList As String = ""

        Try

            oDbConnection.ConnectionString = oAppSettings.GetConnectionString
            oDbConnection.Open()

            oDbCommand.Connection = oDbConnection
            ' Each fragment holds one ? placeholder, so when hosmulti is "Y" the parameter list at
            ' the end must grow by two MHCode values. The fragments are spliced into different
            ' positions in the two union branches.
            If hosmulti = "Y" Then
                strCondition1 = " AND Pbillmast.MH_CODE=?"
                strCondition = " And Mretmast.MH_CODE=?"
            Else

                strCondition1 = ""
                strCondition = ""

            End If

            ' Both branches compute Net and Ptpay the same way. They differ only in the outer join
            ' to Refdoctor and the Decode that picks Doc_Moh from it, so an edit to the amount
            ' logic must be made in both strings.
            If splitval = "Y" Then

                ' For a bill line with Bmc_Cacr 'R', Net is amount plus tax when Sc_Code is null,
                ' 0 when Rpc_Scheme is 'N', and otherwise amount plus tax minus copayment. Ptpay
                ' is 0, amount or copayment in those same three cases. Example: amount 100, tax 5,
                ' copayment 20, scheme 'Y' gives Net 85 and Ptpay 20. The return branch applies
                ' the same rules to amount minus discount and negates the result.
                strQryList = "Select Type,Slno,InvDate,Sum(Qty) Qty,Itemdesc,Itemcode,Sum(Net) Net,Doc_Moh,Sum(Loose) Loose,Eclaimtype,Seralias,Servdesc,Doc_Name,Sum(Ptpay) Ptpay,claimFormNo,Ins_Approvalcode " & _
                                "From ( Select 'PBL' Type,Pbilldetl.Bmc_Slno Slno,Pbilldetl.Bmd_Date InvDate,Nvl(Bdn_Qty,0) Qty," & _
                                " Meddesc.Itc_Drgcode Itemdesc,Meddesc.It_Code Itemcode, Decode(Pbillmast.Bmc_Cacr,'R',(Decode(Nvl(Pbillmast.Sc_Code,'-'),'-',Nvl(Pbilldetl.Bdn_Amount,0)+Nvl(Bdn_Tottaxcr,0), Decode(Nvl(Pbilldetl.Rpc_Scheme,'N'),'N',0,(Nvl(Pbilldetl.Bdn_Amount,0)+Nvl(Bdn_Tottaxcr,0))-(Nvl(Pbilldetl.Rpn_Copayment,0))))),0) Net," & _
                                " Decode(Pbillmast.Bmc_Cacr,'R',(Decode(Nvl(Pbillmast.Sc_Code,'-'),'-',0, Decode(Nvl(Pbilldetl.Rpc_Scheme,'N'),'N',(Nvl(Pbilldetl.Bdn_Amount,0)),(Nvl(Pbilldetl.Rpn_Copayment,0)))))) Ptpay, Decode(Nvl(Pbillmast.Bmc_Eclaimrefdocode,'N'), 'N',Doctor.Doc_Regno,Refdoctor.Doc_Regno) Doc_Moh,Nvl(Bdn_Loose,0) Loose,Meddesc.Itc_Eclaimtype Eclaimtype,Meddesc.Itc_Alias Seralias,Meddesc.Itc_Desc Servdesc,Doctor.Doc_Name, " & _
                                " (pbillmast.Bmc_Insclame)claimFormNo,decode(pbilldetl.INS_PHDTLAPPROVALCODE,null,pbillmast.INS_PHAPPROVALCODE,pbilldetl.INS_PHDTLAPPROVALCODE)Ins_Approvalcode " & _
                                "From Pbillmast,Pbilldetl,Meddesc,Doctor,Refdoctor Where Pbillmast.Bmc_Slno = Pbilldetl.Bmc_Slno And Pbillmast.Do_Code = Doctor.Do_Code" & _
                                 " And Pbillmast.Bmc_Eclaimrefdocode = Refdoctor.Do_Code(+) And Pbilldetl.It_Code = Meddesc.It_Code And Nvl(Pbillmast.Bmc_Cancel,'N') = 'N'" & _
                                " And Nvl(Pbilldetl.Bdc_Cancel,'N') = 'N' And Pbillmast.Bmc_Slno = ? " & strCondition1 & "" & _
                                "Union All Select 'PBL' Type,Pbilldetl.Bmc_Slno Slno,Pbilldetl.Bmd_Date InvDate,Nvl(Mrn_Qty,0) * -1 Qty," & _
                                " Meddesc.Itc_Drgcode Itemdesc,Meddesc.It_Code Itemcode, Decode(Mretmast.Mrc_Cacr,'R',(Decode(Nvl(Pbillmast.Sc_Code,'-'),'-',(Nvl(Mretdetl.Mrn_Amount,0)-" & _
                                " Nvl(Mretdetl.Mrn_Disamt,0))+Nvl(Mrn_Tottaxcr,0),Decode(Nvl(Mretdetl.Rpc_Scheme,'N'),'N',0,((Nvl(Mretdetl.Mrn_Amount,0)-Nvl(Mretdetl.Mrn_Disamt,0))+Nvl(Mrn_Tottaxcr,0))-" & _
                                " (Nvl(Mretdetl.Rpn_Rtcopayment,0))))),0) * -1 Net, Decode(Mretmast.Mrc_Cacr,'R',(Decode(Nvl(Pbillmast.Sc_Code,'-'),'-',0,Decode(Nvl(Mretdetl.Rpc_Scheme,'N'),'N'," & _
                                " (Nvl(Mretdetl.Mrn_Amount,0)-Nvl(Mretdetl.Mrn_Disamt,0)),(Nvl(Mretdetl.Rpn_Rtcopayment,0)))))) * -1 Ptpay, Decode(Nvl(Pbillmast.Bmc_Eclaimrefdocode,'N')," & _
                                " 'N',Doctor.Doc_Regno,Refdoctor.Doc_Regno) Doc_Moh,Nvl(Bdn_Loose,0) Loose,Meddesc.Itc_Eclaimtype Eclaimtype,Meddesc.Itc_Alias Seralias," & _
                                "Meddesc.Itc_Desc Servdesc,Doctor.Doc_Name, (pbillmast.Bmc_Insclame)claimFormNo,decode(pbilldetl.INS_PHDTLAPPROVALCODE,null,pbillmast.INS_PHAPPROVALCODE,pbilldetl.INS_PHDTLAPPROVALCODE)Ins_Approvalcode From Pbillmast," & _
                                "Pbilldetl,Mretdetl,Mretmast,Meddesc,Doctor,Refdoctor Where Pbillmast.Bmc_Slno = Pbilldetl.Bmc_Slno" & _
                                " And Pbilldetl.Bmc_Slno = Mretdetl.Bmc_Slno And Pbilldetl.It_Code = Mretdetl.It_Code And Pbilldetl.Itc_Docno = Mretdetl.Itc_Docno" & _
                                " And Pbilldetl.Itc_Doctype = Mretdetl.Itc_Doctype And Pbilldetl.Itc_Slno = Mretdetl.Itc_Slno" & _
                                " And Mretdetl.Mrc_Slno = Mretmast.Mrc_Slno And Pbillmast.Do_Code = " & _
                                "Doctor.Do_Code And Pbillmast.Bmc_Eclaimrefdocode = Refdoctor.Do_Code(+) And Mretdetl.It_Code = Meddesc.It_Code " & strCondition & "And Nvl(Mretmast.Mrc_Cancel,'N') = 'N'" & _
                                " And Nvl(Mretdetl.Mrc_Cancel,'N') = 'N'" & _
                                " And Nvl(Pbillmast.Bmc_Cancel,'N') = 'N' And Nvl(Pbilldetl.Bdc_Cancel,'N') = 'N' And Pbilldetl.Bmc_Slno = ? )"
                ' Grouping merges each bill line with its returns. HAVING drops items whose Net
                ' sums to zero: a full return of the example line (Net -85) cancels the 85 and
                ' removes the item from the result.
                strQryList = strQryList & " Group By Type,Slno,InvDate,Itemdesc,Itemcode,Doc_Moh,Eclaimtype,Seralias,Servdesc,Doc_Name,  claimFormNo,Ins_Approvalcode " & _
                                " Having Sum(Net) <> 0"

            Else

                ' Same bill-minus-returns query as the split branch, but with no Refdoctor join,
                ' so Doc_Moh is always Doctor.Doc_Regno.
                strQryList = "Select Type,Slno,InvDate,Sum(Qty) Qty,Itemdesc,Itemcode,Sum(Net) Net,Doc_Moh,Sum(Loose) Loose,Eclaimtype,Seralias,Servdesc,Doc_Name,Sum(Ptpay) Ptpay,claimFormNo ,Ins_Approvalcode " & _
                                "From ( Select 'PBL' Type,Pbilldetl.Bmc_Slno Slno,Pbilldetl.Bmd_Date InvDate,Nvl(Bdn_Qty,0) Qty," & _
                                " Meddesc.Itc_Drgcode Itemdesc,Meddesc.It_Code Itemcode, Decode(Pbillmast.Bmc_Cacr,'R',(Decode(Nvl(Pbillmast.Sc_Code,'-'),'-',Nvl(Pbilldetl.Bdn_Amount,0)+Nvl(Bdn_Tottaxcr,0), Decode(Nvl(Pbilldetl.Rpc_Scheme,'N'),'N',0," & _
                                " (Nvl(Pbilldetl.Bdn_Amount,0)+Nvl(Bdn_Tottaxcr,0))-(Nvl(Pbilldetl.Rpn_Copayment,0))))),0) Net, Decode(Pbillmast.Bmc_Cacr,'R',(Decode(Nvl(Pbillmast.Sc_Code,'-'),'-',0," & _
                                " Decode(Nvl(Pbilldetl.Rpc_Scheme,'N'),'N',(Nvl(Pbilldetl.Bdn_Amount,0)),(Nvl(Pbilldetl.Rpn_Copayment,0)))))) Ptpay, Doctor.Doc_Regno Doc_Moh,Nvl(Bdn_Loose,0) Loose,Meddesc.Itc_Eclaimtype Eclaimtype,Meddesc.Itc_Alias Seralias,Meddesc.Itc_Desc Servdesc,Doctor.Doc_Name, (pbillmast.Bmc_Insclame)claimFormNo,decode(pbilldetl.INS_PHDTLAPPROVALCODE,null,pbillmast.INS_PHAPPROVALCODE,pbilldetl.INS_PHDTLAPPROVALCODE)Ins_Approvalcode From Pbillmast," & _
                                "Pbilldetl,Meddesc,Doctor Where Pbillmast.Bmc_Slno = Pbilldetl.Bmc_Slno And " & _
                                "Pbillmast.Do_Code = Doctor.Do_Code And Pbilldetl.It_Code = Meddesc.It_Code And Nvl(Pbillmast.Bmc_Cancel,'N') = 'N'" & _
                                " And Nvl(Pbilldetl.Bdc_Cancel,'N') = 'N' And Pbillmast.Bmc_Slno = ? " & strCondition1 & "" & _
                                "Union All Select 'PBL' Type,Pbilldetl.Bmc_Slno Slno,Pbilldetl.Bmd_Date InvDate,Nvl(Mrn_Qty,0) * -1 Qty," & _
                                " Meddesc.Itc_Drgcode Itemdesc,Meddesc.It_Code Itemcode, Decode(Mretmast.Mrc_Cacr,'R',(Decode(Nvl(Pbillmast.Sc_Code,'-'),'-',(Nvl(Mretdetl.Mrn_Amount,0)-" & _
                                " Nvl(Mretdetl.Mrn_Disamt,0))+Nvl(Mrn_Tottaxcr,0),Decode(Nvl(Mretdetl.Rpc_Scheme,'N'),'N',0,((Nvl(Mretdetl.Mrn_Amount,0)-Nvl(Mretdetl.Mrn_Disamt,0))+Nvl(Mrn_Tottaxcr,0))- " & _
                                "(Nvl(Mretdetl.Rpn_Rtcopayment,0))))),0) * -1 Net, Decode(Mretmast.Mrc_Cacr,'R',(Decode(Nvl(Pbillmast.Sc_Code,'-'),'-',0,Decode(Nvl(Mretdetl.Rpc_Scheme,'N'),'N'," & _
                                " (Nvl(Mretdetl.Mrn_Amount,0)-Nvl(Mretdetl.Mrn_Disamt,0)),(Nvl(Mretdetl.Rpn_Rtcopayment,0)))))) * -1 Ptpay, Doctor.Doc_Regno Doc_Moh,Nvl(Bdn_Loose,0) Loose,Meddesc.Itc_Eclaimtype Eclaimtype,Meddesc.Itc_Alias Seralias,Meddesc.Itc_Desc Servdesc,Doctor.Doc_Name, (pbillmast.Bmc_Insclame)claimFormNo,decode(pbilldetl.INS_PHDTLAPPROVALCODE,null,pbillmast.INS_PHAPPROVALCODE,pbilldetl.INS_PHDTLAPPROVALCODE)Ins_Approvalcode From Pbillmast,Pbilldetl,Mretdetl," & _
                                "Mretmast,Meddesc,Doctor Where Pbillmast.Bmc_Slno = Pbilldetl.Bmc_Slno And Pbilldetl.Bmc_Slno = Mretdetl.Bmc_Slno" & _
                                " And Pbilldetl.It_Code = Mretdetl.It_Code And Pbilldetl.Itc_Docno = Mretdetl.Itc_Docno And Pbilldetl.Itc_Doctype = Mretdetl.Itc_Doctype" & _
                                " And Pbilldetl.Itc_Slno = Mretdetl.Itc_Slno And Mretdetl.Mrc_Slno = Mretmast.Mrc_Slno " & strCondition & "And Pbillmast.Do_Code = Doctor.Do_Code" & _
                                " And Mretdetl.It_Code = Meddesc.It_Code And Nvl(Mretmast.Mrc_Cancel,'N') = 'N'" & _
                                " And Nvl(Mretdetl.Mrc_Cancel,'N') = 'N' And Nvl(Pbillmast.Bmc_Cancel,'N') = 'N'" & _
                                " And Nvl(Pbilldetl.Bdc_Cancel,'N') = 'N' And Pbilldetl.Bmc_Slno = ? )"
                ' Same grouping and zero-Net filter as the split branch, so items cancelled by
                ' returns are left out here too.
                strQryList = strQryList & " Group By Type,Slno,InvDate,Itemdesc,Itemcode,Doc_Moh,Eclaimtype,Seralias,Servdesc,Doc_Name, claimFormNo ,Ins_Approvalcode" & _
                                " Having Sum(Net) <> 0"

            End If

            ' The placeholders occur in this order: bill slno in the first branch, MH_CODE in the
            ' first branch, MH_CODE in the return branch, then slno in the return branch. OleDb
            ' binds by position, so the Add calls below must follow that order. A null slno or
            ' MHCode is sent as an empty string.
            oDbCommand.CommandText = strQryList
            oDbCommand.Parameters.AddWithValue("?", If(slno, ""))
            If hosmulti = "Y" Then
                oDbCommand.Parameters.AddWithValue("?", If(MHCode, ""))
                oDbCommand.Parameters.AddWithValue("?", If(MHCode, ""))
            End If
            oDbCommand.Parameters.AddWithValue("?", If(slno, ""))

            ' DataTable.Load takes its columns from the reader, so the column names are the SQL
            ' aliases such as Net, Ptpay and Doc_Moh.
            Using oDbDataReader As OleDbDataReader = oDbCommand.ExecuteReader()
                oDatatable.Load(oDbDataReader)

            End Using
            oDbConnection.Close()
            Return oDatatable
        Catch ex As Exception
            ' The log entry includes the current request's RawUrl. The method then returns Nothing
            ' instead of rethrowing.
            oAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            ' Runs on both the success and the error path, so the connection is released even when
            ' the query fails.
            oDbCommand.Dispose()
            oDbConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Lists receipts from RECPCOLLECTIONMAST that still have a positive balance, with a serial
    ''' number, the payment-mode amounts, totals, allocated amount and extra amount per receipt.
    ''' customer and strCond are spliced into the SQL as raw text rather than bound. customer sits
    ''' directly before Rcn_Balamt, so it must be empty or end with AND. strCond follows an AND, so
    ''' it must be a complete predicate. Only MHCode values are bound, so neither string may contain
    ''' ? placeholders.
    ''' </summary>
    Public Function GetPaymentdetails(ByVal strCond As String, ByVal customer As String, ByVal hosmulti As String, ByVal MHCode As String) As DataTable
        Dim oAppSettings As New AppSettings
        Dim oDatatable As DataTable
        Dim oDbCommand As OleDb.OleDbCommand
        Dim oDbConnection As New OleDbConnection
        oDbCommand = New OleDbCommand
        oDatatable = New DataTable

        Dim strQryList As String = ""
        Try
            oDbConnection.ConnectionString = oAppSettings.GetConnectionString
            oDbConnection.Open()
            oDbCommand.Connection = oDbConnection

            ' PARTITION BY 1 puts every row in one partition, so SI# numbers the whole result 1,
            ' 2, 3… in RC_NO order.
            strQryList = "select  ROW_NUMBER () OVER (PARTITION BY 1 ORDER BY RC_NO) SI#,"
            ' A missing "Extra" setting is treated as "N". Any value other than exactly "Y" also
            ' takes the second formula, which subtracts the extra amount from the balance.
            Dim Extra As String = ConfigurationManager.AppSettings("Extra")
            If IsNothing(Extra) Then
                Extra = "N"
            End If
            If Extra = "Y" Then
                strQryList = strQryList + "sum(totamt-allocatedamt) Balance "
            Else
                strQryList = strQryList + "sum(totamt-(allocatedamt+extraamt)) Balance "
            End If
            strQryList = strQryList + ",RC_NO,RCC_SLNO,RCN_CHK,RCN_NEFT,RCC_CHQDDNO,RCN_CASH,RCN_DD,RCD_DATE,"
            ' The outer query sums three inner branches per receipt. Branch one gives the receipt
            ' total for receipts with a null Rcn_Balamt. Branch two gives the negated refunds for
            ' those same receipts. Branch three gives the stored Rcn_Balamt for receipts where it
            ' is positive.
            strQryList = strQryList + "sum(totamt) totamt,sum(allocatedamt) allocatedamt,sum(extraamt)extraamt from  ( " _
                    + "SELECT sum(nvl(RCN_CHK,0)+nvl(RCN_NEFT,0)+ nvl(RCN_CASH,0)+ nvl(RCN_DD,0)) Balance ,"
            strQryList = strQryList + "RC_NO,RCC_SLNO,nvl(RCN_CHK,0) RCN_CHK,nvl(RCN_NEFT,0) RCN_NEFT,RCC_CHQDDNO,nvl(RCN_CASH,0) RCN_CASH ,nvl(RCN_DD,0) RCN_DD,To_Char(RECPCOLLECTIONMAST.RCD_DATE,'dd/MM/yyyy') RCD_DATE," _
                     + " sum(nvl(RCN_CHK,0)+ nvl(RCN_NEFT,0)+ nvl(RCN_CASH,0)+ nvl(RCN_DD,0)) totamt, sum(nvl(RCN_AMOUNT,0)) allocatedamt,sum(nvl(RCN_ETCAMT,0))extraamt "
            strQryList = strQryList + "  FROM RECPCOLLECTIONMAST "
            ' This filter set (unfinished, not cancelled, positive receipt amount, optional
            ' MH_CODE) is repeated in each of the three branches. A change to one must be copied
            ' to the others, or the branches will cover different receipts.
            strQryList = strQryList + " WHERE   " + customer + "  Rcn_Balamt  is null and  (NVL (RCN_CHK, 0)+nvl(RCN_NEFT,0) + NVL (RCN_CASH, 0) + NVL (RCN_DD, 0))>0 "
            strQryList = strQryList + " and nvl(RECPCOLLECTIONMAST.RCC_FINISH,'N')='N' "
            If hosmulti = "Y" Then
                strQryList = strQryList + " AND RECPCOLLECTIONMAST.MH_CODE=? "
            End If
            strQryList = strQryList + "  AND Nvl(Rcc_Cancel,'N') = 'N' AND "
            strQryList = strQryList + " " + strCond + "   group by  RCC_CHQDDNO,RCD_DATE,RCC_SLNO,Rcn_Balamt,RC_NO,RCN_CHK,RCN_NEFT,RCN_CASH,RCN_DD  "
            strQryList = strQryList + "   union all "
            ' The refund branch reports allocated and extra as 0, so refunds lower only totamt and
            ' Balance. Its refund total adds cheque, cash and DD.
            strQryList = strQryList + "   SELECT sum(nvl(RFN_CHK,0)+ nvl(RFN_CASH,0)+ nvl(RFN_DD,0))*-1 Balance ,RC_NO,RCC_SLNO,nvl(RCN_CHK,0) RCN_CHK,nvl(RCN_NEFT,0) RCN_NEFT," _
                   + "RCC_CHQDDNO,nvl(RCN_CASH,0) RCN_CASH ,nvl(RCN_DD,0) RCN_DD,To_Char(RECPCOLLECTIONMAST.RCD_DATE,'dd/MM/yyyy') RCD_DATE," _
                   + " SUM(NVL(RFN_CHK,0)+ NVL(RFN_CASH,0)+ NVL(RFN_DD,0))*-1 totamt, 0 allocatedamt,0 extraamt "
            strQryList = strQryList + "  FROM RECPCOLLECTIONMAST "
            strQryList = strQryList + " WHERE   " + customer + "  Rcn_Balamt  is null and  (NVL (RCN_CHK, 0)+nvl(RCN_NEFT,0) + NVL (RCN_CASH, 0) + NVL (RCN_DD, 0))>0 "
            strQryList = strQryList + " and nvl(RECPCOLLECTIONMAST.RCC_FINISH,'N')='N' "
            If hosmulti = "Y" Then
                strQryList = strQryList + " AND RECPCOLLECTIONMAST.MH_CODE=? "
            End If
            strQryList = strQryList + "  AND Nvl(Rcc_Cancel,'N') = 'N' AND "
            strQryList = strQryList + " " + strCond + "   group by  RCC_CHQDDNO,RCD_DATE,RCC_SLNO,Rcn_Balamt,RC_NO,RCN_CHK,RCN_NEFT,RCN_CASH,RCN_DD  "
            strQryList = strQryList + "   union all "
            ' The inner Balance here is the stored Rcn_Balamt, while totamt, allocatedamt and
            ' extraamt are still computed from the receipt amounts.
            strQryList = strQryList + "SELECT   Nvl(Rcn_Balamt,0) Balance ,RC_NO,RCC_SLNO,nvl(RCN_CHK,0) RCN_CHK,nvl(RCN_NEFT,0) RCN_NEFT,RCC_CHQDDNO," _
                     + "nvl(RCN_CASH,0) RCN_CASH ,nvl(RCN_DD,0) RCN_DD,To_Char(RECPCOLLECTIONMAST.RCD_DATE,'dd/MM/yyyy') RCD_DATE," _
                     + " sum(nvl(RCN_CHK,0)+nvl(RCN_NEFT,0) + nvl(RCN_CASH,0)+ nvl(RCN_DD,0)) totamt, sum(nvl(RCN_AMOUNT,0)) allocatedamt,sum(nvl(RCN_ETCAMT,0))extraamt "
            strQryList = strQryList + "  FROM RECPCOLLECTIONMAST "
            strQryList = strQryList + " WHERE  " + customer + " Rcn_Balamt>0  and (NVL (RCN_CHK, 0) +nvl(RCN_NEFT,0)+ NVL (RCN_CASH, 0) + NVL (RCN_DD, 0))>0 "
            strQryList = strQryList + " and nvl(RECPCOLLECTIONMAST.RCC_FINISH,'N')='N' "
            If hosmulti = "Y" Then
                strQryList = strQryList + " AND RECPCOLLECTIONMAST.MH_CODE=? "
            End If
            strQryList = strQryList + "  AND Nvl(Rcc_Cancel,'N') = 'N'  AND "
            strQryList = strQryList + " " + strCond + "  group by  RCC_CHQDDNO,RCD_DATE,RCC_SLNO,Rcn_Balamt,RC_NO,RCN_CHK,RCN_NEFT,RCN_CASH,RCN_DD) "
            ' HAVING sums the inner Balance column, not the displayed Balance. Example: cheque
            ' 1000, allocated 600, extra 50, refund 200 gives an inner sum of 800, so the row is
            ' kept. Its displayed Balance is 800-650=150 when Extra is not "Y", and 800-600=200
            ' when it is.
            strQryList = strQryList + "  group by RC_NO,RCC_SLNO,RCN_CHK,RCN_NEFT,RCC_CHQDDNO,RCN_CASH,RCN_DD,RCD_DATE having sum(balance)>0 order by RC_NO   "


            ' With hosmulti "Y" there is one MH_CODE placeholder in each of the three branches,
            ' bound here in order.
            oDbCommand.CommandText = strQryList
            If hosmulti = "Y" Then
                oDbCommand.Parameters.AddWithValue("?", If(MHCode, ""))
                oDbCommand.Parameters.AddWithValue("?", If(MHCode, ""))
                oDbCommand.Parameters.AddWithValue("?", If(MHCode, ""))
            End If
            Using oDbDataReader As OleDbDataReader = oDbCommand.ExecuteReader()
                oDatatable.Load(oDbDataReader)
            End Using
            oDbConnection.Close()
            Return oDatatable
        Catch ex As Exception
            oAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oDbCommand.Dispose()
            oDbConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the cu_code of the first receipt row matching Rcno, and MHCode when hosmulti is "Y".
    ''' If no row matches, Rows(0) throws, and the Catch logs it and returns Nothing. A null cu_code
    ''' comes back as an empty string, because DBNull.ToString gives String.Empty.
    ''' </summary>
    Public Function GetCuReceiptMast(ByVal Rcno As String, ByVal hosmulti As String, ByVal MHCode As String) As String
        Dim oAppSettings As New AppSettings
        Dim oDatatable As DataTable
        Dim oDbCommand As OleDb.OleDbCommand
        Dim oDbConnection As New OleDbConnection
        oDbCommand = New OleDbCommand
        oDatatable = New DataTable

        Dim strQryList As String = ""
        Try
            oDbConnection.ConnectionString = oAppSettings.GetConnectionString
            oDbConnection.Open()
            oDbCommand.Connection = oDbConnection

            ' The Rcno parameter is added before the optional MH_CODE clause, which matches the
            ' order of the placeholders in the text.
            strQryList = " select cu_code from recpcollectionmast where  RC_NO=? "
            oDbCommand.Parameters.AddWithValue("?", If(Rcno, ""))
            If hosmulti = "Y" Then
                strQryList = strQryList + " AND RECPCOLLECTIONMAST.MH_CODE=? "
                oDbCommand.Parameters.AddWithValue("?", If(MHCode, ""))
            End If
            oDbCommand.CommandText = strQryList
            Using oDbDataReader As OleDbDataReader = oDbCommand.ExecuteReader()
                oDatatable.Load(oDbDataReader)
            End Using

            oDbConnection.Close()
            ' Only the first row is read, so if several receipts share an RC_NO and pass the
            ' filter, the others are ignored.
            Return oDatatable.Rows(0).Item("cu_code").ToString()
        Catch ex As Exception
            ' Same logging and Nothing return as the other two methods, so a missing receipt and a
            ' database failure look identical to the caller.
            oAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oDbCommand.Dispose()
            oDbConnection.Dispose()
        End Try
    End Function

End Class
