' Loads the priced procedure lines of one outpatient receipt or one bill, with any refunds against
' them netted in. GetProcedureDetails picks one of four Oracle queries from the dto's module and
' from whether a procedure code was given. It binds the bill number, plus a CPT code when
' filtering, as positional parameters, then reads the result into a DataSet holding a single
' table. Each query unions billed rows with negated refund rows, then groups and sums them so each
' procedure line reports its Net, Ptpay and quantity. Any failure is logged and gives Nothing
' instead of a DataSet.
Imports Cylaza.Sysatro.CAS.Core
Imports System.Data.OleDb
Imports System.Web
Imports System.Data.OracleClient
Imports System.Reflection

Partial Public Class EclaimResubmissionDAL

#Region "Methods"

    ''' <summary>
    ''' Opens its own connection per call and disposes it before returning. The result is a DataSet
    ''' with one table on success, or Nothing after any exception. Callers must test for Nothing
    ''' before reading Tables(0).
    ''' </summary>
    Public Function GetProcedureDetails(ByVal _dto As EclaimResubmissionDto) As DataSet
        Dim strSql As String = ""
        Dim ora_con As New OleDbConnection
        Dim ora_cmd As New OleDbCommand
        Dim ora_reader As OleDbDataReader
        Dim dt As DataTable = New DataTable
        Dim ora_da As OleDbDataAdapter
        Dim ds As DataSet = New DataSet
        Dim strReg As String = ""
        Dim _oAppSettings As New AppSettings

        Try
            sClinicalUser = _oAppSettings.GetClinicalUser
            ' The connection is opened before any query is chosen, so a failed connect also goes
            ' to the Catch and returns Nothing.
            ora_con.ConnectionString = _oAppSettings.GetConnectionString
            ora_con.Open()
            ' Modules must be exactly "OPR" or "BIL". Any other value leaves strSql empty and no
            ' parameters bound, so ExecuteReader throws and the method returns Nothing through the
            ' Catch.
            If _dto.Modules = "OPR" Then
                ' Under Visual Basic string equality a Nothing PdCode equals "", so a missing code
                ' takes this unfiltered branch rather than the filtered one.
                If _dto.PdCode = "" Then
                    ' Net is the insurer's share and Ptpay the patient's, and only receipts with
                    ' Rpc_Cacr 'R' give a nonzero Net. With no Sc_Code the whole net amount is
                    ' Net. With Sc_Code but no line scheme, the whole amount is Ptpay. With a
                    ' scheme, copayment plus deduct go to Ptpay: net 100, copayment 15 and deduct
                    ' 5 give Net 80 and Ptpay 20. The second branch adds refunds as rows with Qty
                    ' 0 and negated amounts, so a refund of 30 on that line leaves Net 50 and the
                    ' quantity unchanged. Refunds count only against receipts with Rpc_Cacr 'R',
                    ' and their amount is gross minus discount. DISTINCT in the billed branch counts
                    ' identical rows once; every refund row counts. The HAVING clause drops a procedure whose Net sums to
                    ' zero, such as a fully refunded one, unless its zero-rate flag is set.
                    ' Doc_Concpt and Dtc_Alias are always empty for OPR.
                    strSql = "Select Type,Slno,InvDate,Itemdesc,Itemcode,Doc_Moh," &
"Eclaimtype,Doc_Concpt,Dtc_Alias,Seralias,initcap(Servdesc)Servdesc,Doc_Name,Sum(Qty) Qty,Sum(Net) Net,Sum(Ptpay) Ptpay,Allowzero From ( Select distinct 'OPR' Type,Receiptdetl.Rpc_Slno Slno,Receiptdetl.Rpd_Date InvDate,1 Qty, " &
"Prodescription.Cpt_Code Itemdesc,Prodescription.Pd_Code Itemcode, Decode(Receiptmast.Rpc_Cacr,'R',(Decode(Nvl(Receiptmast.Sc_Code,'-'),'-',Nvl(Receiptdetl.Rpn_Netamt,0), " &
"Decode(Nvl(Receiptdetl.Rpc_Scheme,'N'),'N',0, (Nvl(Receiptdetl.Rpn_Netamt,0) - (Nvl(Receiptdetl.Rpn_Copayment,0) " &
"+ Nvl(Receiptdetl.Rpn_Deduct,0)))))),0) Net, Decode(Receiptmast.Rpc_Cacr,'R',(Decode(Nvl(Receiptmast.Sc_Code,'-'),'-',0, " &
"Decode(Nvl(Receiptdetl.Rpc_Scheme,'N'),'N',Nvl(Receiptdetl.Rpn_Netamt,0), (Nvl(Receiptdetl.Rpn_Copayment,0) + Nvl(Receiptdetl.Rpn_Deduct,0)))))) Ptpay, Doctor.Doc_Regno Doc_Moh,Nvl(Pdc_Eclaimtype,3) Eclaimtype,''Doc_Concpt,''Dtc_Alias, " &
"Prodescription.Pdc_Alias Seralias,Prodescription.Pdc_Desc Servdesc,Doctor.Doc_Name,Nvl(RECEIPTDETL.RPC_ZERORATE,'N') Allowzero " &
"From Receiptmast,Receiptdetl,Prodescription,Doctor Where Receiptmast.Rpc_Slno = Receiptdetl.Rpc_Slno And Receiptdetl.Do_Code = Doctor.Do_Code " &
"And Receiptdetl.Pd_Code = Prodescription.Pd_Code And Nvl(Receiptdetl.Rpc_Cancel,'N') = 'N' And Nvl(Receiptmast.Rpc_Cancel,'N') = 'N' And Receiptmast.Rpc_Slno = ? " &
"Union All Select 'OPR' Type,Receiptmast.Rpc_Slno Slno,Receiptdetl.Rpd_Date InvDate,0 Qty, Prodescription.Cpt_Code Itemdesc,Prodescription.Pd_Code Itemcode, " &
"Decode(Refundreceiptmast.Rfc_Cacr,'R',(Decode(Nvl(Receiptmast.Sc_Code,'-'),'-',Nvl(Refundreceiptdetl.Rpn_Groamt,0) - Nvl(Refundreceiptdetl.Rpn_Disamt,0),Decode(Nvl(Refundreceiptdetl.Rpc_Scheme,'N'),'N',0,(Nvl(Refundreceiptdetl.Rpn_Groamt,0) - Nvl(Refundreceiptdetl.Rpn_Disamt,0))-(Nvl(Refundreceiptdetl.Rpn_Rtdeduct,0))-(Nvl(Refundreceiptdetl.Rpn_Rtcopayment,0))))),0) * -1 Net, " &
"Decode(Refundreceiptmast.Rfc_Cacr,'R',(Decode(Nvl(Receiptmast.Sc_Code,'-'),'-',0,Decode(Nvl(Refundreceiptdetl.Rpc_Scheme,'N'),'N',(Nvl(Refundreceiptdetl.Rpn_Groamt,0) - Nvl(Refundreceiptdetl.Rpn_Disamt,0)),(Nvl(Refundreceiptdetl.Rpn_Rtdeduct,0))+(Nvl(Refundreceiptdetl.Rpn_Rtcopayment,0)))))) * -1 Ptpay, Doctor.Doc_Regno Doc_Moh,Nvl(Pdc_Eclaimtype,3) Eclaimtype,'' Doc_Concpt,''Dtc_Alias, " &
"Prodescription.Pdc_Alias Seralias,Prodescription.Pdc_Desc Servdesc,Doctor.Doc_Name,Nvl(RECEIPTDETL.RPC_ZERORATE,'N') Allowzero From Receiptmast,Receiptdetl,Refundreceiptmast,Refundreceiptdetl,Prodescription,Doctor " &
"Where Receiptmast.Rpc_Slno = Receiptdetl.Rpc_Slno And Receiptdetl.Rpc_Slno = Refundreceiptdetl.Rpc_Slno And Receiptdetl.Rpc_Cnt = Refundreceiptdetl.Rpc_Cnt And " &
"Receiptdetl.Pd_Code = Refundreceiptdetl.Pd_Code And Refundreceiptmast.Rfc_Slno = Refundreceiptdetl.Rfc_Slno And Refundreceiptdetl.Pd_Code = Prodescription.Pd_Code " &
"And Receiptdetl.Do_Code = Doctor.Do_Code And Receiptmast.Rpc_Cacr = 'R' And Refundreceiptmast.Rfc_Cacr In ('C','R') And Nvl(Receiptmast.Rpc_Cancel,'N') = 'N' " &
"And Nvl(Refundreceiptmast.Rfc_Cancel,'N') = 'N' And Nvl(Receiptdetl.Rpc_Cancel,'N') = 'N' And Nvl(Refundreceiptdetl.Rfc_Cancel,'N') = 'N' And Receiptdetl.Rpc_Slno = ? " &
") Group By Type,Slno,InvDate,Itemdesc,Itemcode,Doc_Moh,Eclaimtype,Doc_Concpt,Dtc_Alias,Seralias,Servdesc,Doc_Name,Allowzero having not  (SUM (Net) = 0 and allowzero='N')"
                    ' OleDb binds ? markers by position, not by name. The first value fills the
                    ' billed branch's Receiptmast.Rpc_Slno and the second fills the refund
                    ' branch's Receiptdetl.Rpc_Slno. If() sends an empty string in place of a
                    ' Nothing bill number.
                    ora_cmd.Parameters.AddWithValue("?", If(_dto.Billno, ""))
                    ora_cmd.Parameters.AddWithValue("?", If(_dto.Billno, ""))
                ElseIf _dto.PdCode <> "" Then
                    ' Same receipt query as above, except both union branches also require
                    ' Prodescription.Cpt_Code to match. Only the chosen procedure's billed and
                    ' refunded rows are summed, so the HAVING test applies to that procedure
                    ' alone. The branch is entered on a non-empty PdCode, but the value bound to
                    ' the filter is the dto's CptCode.
                    strSql = "Select Type,Slno,InvDate,Itemdesc,Itemcode,Doc_Moh," &
"Eclaimtype,Doc_Concpt,Dtc_Alias,Seralias,initcap(Servdesc)Servdesc,Doc_Name,Sum(Qty) Qty,Sum(Net) Net,Sum(Ptpay) Ptpay,Allowzero From ( Select distinct 'OPR' Type,Receiptdetl.Rpc_Slno Slno,Receiptdetl.Rpd_Date InvDate,1 Qty, " &
"Prodescription.Cpt_Code Itemdesc,Prodescription.Pd_Code Itemcode, Decode(Receiptmast.Rpc_Cacr,'R',(Decode(Nvl(Receiptmast.Sc_Code,'-'),'-',Nvl(Receiptdetl.Rpn_Netamt,0), " &
"Decode(Nvl(Receiptdetl.Rpc_Scheme,'N'),'N',0, (Nvl(Receiptdetl.Rpn_Netamt,0) - (Nvl(Receiptdetl.Rpn_Copayment,0) " &
"+ Nvl(Receiptdetl.Rpn_Deduct,0)))))),0) Net, Decode(Receiptmast.Rpc_Cacr,'R',(Decode(Nvl(Receiptmast.Sc_Code,'-'),'-',0, " &
"Decode(Nvl(Receiptdetl.Rpc_Scheme,'N'),'N',Nvl(Receiptdetl.Rpn_Netamt,0), (Nvl(Receiptdetl.Rpn_Copayment,0) + Nvl(Receiptdetl.Rpn_Deduct,0)))))) Ptpay, Doctor.Doc_Regno Doc_Moh,Nvl(Pdc_Eclaimtype,3) Eclaimtype,''Doc_Concpt,''Dtc_Alias, " &
"Prodescription.Pdc_Alias Seralias,Prodescription.Pdc_Desc Servdesc,Doctor.Doc_Name,Nvl(RECEIPTDETL.RPC_ZERORATE,'N') Allowzero " &
"From Receiptmast,Receiptdetl,Prodescription,Doctor Where Receiptmast.Rpc_Slno = Receiptdetl.Rpc_Slno And Receiptdetl.Do_Code = Doctor.Do_Code " &
"And Receiptdetl.Pd_Code = Prodescription.Pd_Code And Nvl(Receiptdetl.Rpc_Cancel,'N') = 'N' And Nvl(Receiptmast.Rpc_Cancel,'N') = 'N' And Receiptmast.Rpc_Slno = ? " &
"And Prodescription.Cpt_Code = ? Union All Select 'OPR' Type,Receiptmast.Rpc_Slno Slno,Receiptdetl.Rpd_Date InvDate,0 Qty, Prodescription.Cpt_Code Itemdesc,Prodescription.Pd_Code Itemcode, " &
"Decode(Refundreceiptmast.Rfc_Cacr,'R',(Decode(Nvl(Receiptmast.Sc_Code,'-'),'-',Nvl(Refundreceiptdetl.Rpn_Groamt,0) - Nvl(Refundreceiptdetl.Rpn_Disamt,0),Decode(Nvl(Refundreceiptdetl.Rpc_Scheme,'N'),'N',0,(Nvl(Refundreceiptdetl.Rpn_Groamt,0) - Nvl(Refundreceiptdetl.Rpn_Disamt,0))-(Nvl(Refundreceiptdetl.Rpn_Rtdeduct,0))-(Nvl(Refundreceiptdetl.Rpn_Rtcopayment,0))))),0) * -1 Net, " &
"Decode(Refundreceiptmast.Rfc_Cacr,'R',(Decode(Nvl(Receiptmast.Sc_Code,'-'),'-',0,Decode(Nvl(Refundreceiptdetl.Rpc_Scheme,'N'),'N',(Nvl(Refundreceiptdetl.Rpn_Groamt,0) - Nvl(Refundreceiptdetl.Rpn_Disamt,0)),(Nvl(Refundreceiptdetl.Rpn_Rtdeduct,0))+(Nvl(Refundreceiptdetl.Rpn_Rtcopayment,0)))))) * -1 Ptpay, Doctor.Doc_Regno Doc_Moh,Nvl(Pdc_Eclaimtype,3) Eclaimtype,'' Doc_Concpt,''Dtc_Alias, " &
"Prodescription.Pdc_Alias Seralias,Prodescription.Pdc_Desc Servdesc,Doctor.Doc_Name,Nvl(RECEIPTDETL.RPC_ZERORATE,'N') Allowzero From Receiptmast,Receiptdetl,Refundreceiptmast,Refundreceiptdetl,Prodescription,Doctor " &
"Where Receiptmast.Rpc_Slno = Receiptdetl.Rpc_Slno And Receiptdetl.Rpc_Slno = Refundreceiptdetl.Rpc_Slno And Receiptdetl.Rpc_Cnt = Refundreceiptdetl.Rpc_Cnt And " &
"Receiptdetl.Pd_Code = Refundreceiptdetl.Pd_Code And Refundreceiptmast.Rfc_Slno = Refundreceiptdetl.Rfc_Slno And Refundreceiptdetl.Pd_Code = Prodescription.Pd_Code " &
"And Receiptdetl.Do_Code = Doctor.Do_Code And Receiptmast.Rpc_Cacr = 'R' And Refundreceiptmast.Rfc_Cacr In ('C','R') And Nvl(Receiptmast.Rpc_Cancel,'N') = 'N' And Nvl(Refundreceiptmast.Rfc_Cancel,'N') = 'N' And Nvl(Receiptdetl.Rpc_Cancel,'N') = 'N' " &
"And Nvl(Refundreceiptdetl.Rfc_Cancel,'N') = 'N' And Receiptdetl.Rpc_Slno = ? And Prodescription.Cpt_Code = ? " &
") Group By Type,Slno,InvDate,Itemdesc,Itemcode,Doc_Moh,Eclaimtype,Doc_Concpt,Dtc_Alias,Seralias,Servdesc,Doc_Name,Allowzero having not  (SUM (Net) = 0 and allowzero='N')"
                    ' Four markers appear in text order: bill number, CPT code, bill number, CPT
                    ' code. Reordering these calls would compare the bill number against Cpt_Code
                    ' and return no rows.
                    ora_cmd.Parameters.AddWithValue("?", If(_dto.Billno, ""))
                    ora_cmd.Parameters.AddWithValue("?", If(_dto.CptCode, ""))
                    ora_cmd.Parameters.AddWithValue("?", If(_dto.Billno, ""))
                    ora_cmd.Parameters.AddWithValue("?", If(_dto.CptCode, ""))
                End If
            ElseIf _dto.Modules = "BIL" Then
                ' Both bill queries return a different column set from the receipt ones: Qty comes
                ' fourth, Bmc_Cnt and Ins_Approvalcode are added, and Doc_Concpt and Dtc_Alias are
                ' absent. Grouping also takes in Bmc_Cnt and Ins_Approvalcode, so each bill line
                ' stays its own row even when two lines share a procedure. The doctor is the
                ' line's BDC_REQDOCODE when set. Otherwise it is the master's Do_Code when Pk_Code
                ' is null, or the line's Bmc_Do_Code when a Pk_Code is present.
                If _dto.PdCode = "" Then
                    ' Billed rows take Qty from Pdn_Qty and refund rows give 0, so Sum(Qty) is the
                    ' billed quantity. With a scheme, deduct and copayment come out of Bmn_Netamt:
                    ' net 200, deduct 10 and copayment 30 give Net 160 and Ptpay 40. Refund rows
                    ' negate Rfn_Netamt directly, with no gross-minus-discount step, and only add
                    ' to Net when Refundbillmast.Rfc_Cacr is 'R'. Ptpay's Decode has no default,
                    ' so rows whose flag is not 'R' give a null Ptpay. A line made only of such
                    ' rows sums to null.
                    strSql = "Select Type,Slno,InvDate,Sum(Qty) Qty,Itemdesc,Itemcode,Sum(Net) Net,Doc_Moh,Bmc_Cnt,Ins_Approvalcode,Eclaimtype,Seralias,initcap(Servdesc)Servdesc,Doc_Name,Sum(Ptpay) Ptpay,Allowzero From ( Select distinct 'BIL' Type,Billdetl.Bmc_Slno Slno,Billdetl.Bmd_Date InvDate,Nvl(Pdn_Qty,0) Qty, Prodescription.Cpt_Code Itemdesc," &
"Prodescription.Pd_Code Itemcode, Decode(Billmast.Bmc_Cacr,'R',(Decode(Nvl(Billmast.Sc_Code,'-'),'-',Nvl(Billdetl.Bmn_Netamt,0),Decode(Nvl(Billdetl.Rpc_Scheme,'N'),'N',0, " &
"(Nvl(Billdetl.Bmn_Netamt,0))-(Nvl(Billdetl.Bmn_Deduct,0))-(Nvl(Billdetl.Rpn_Copayment,0))))),0) Net, Decode(Billmast.Bmc_Cacr,'R',(Decode(Nvl(Billmast.Sc_Code,'-'),'-',0,Decode(Nvl(Billdetl.Rpc_Scheme,'N'),'N', " &
"(Nvl(Billdetl.Bmn_Netamt,0)),(Nvl(Billdetl.Bmn_Deduct,0))+(Nvl(Billdetl.Rpn_Copayment,0)))))) Ptpay, Doctor.Doc_Regno Doc_Moh,Billdetl.Bmc_Cnt,Billdetl.Ins_Approvalcode, " &
"Nvl(Pdc_Eclaimtype,3) Eclaimtype,Prodescription.Pdc_Alias Seralias,Prodescription.Pdc_Desc Servdesc,Doctor.Doc_Name,Nvl(BILLDETL.BDC_ZERORATE,'N') Allowzero " &
"From Billmast,Billdetl,Prodescription,Doctor Where Billmast.Bmc_Slno = Billdetl.Bmc_Slno And Billdetl.Pd_Code = Prodescription.Pd_Code And Decode(Nvl(Billmast.Pk_Code,'N'),'N'" &
 ",nvl(billdetl.BDC_REQDOCODE,Billmast.Do_Code),nvl(billdetl.BDC_REQDOCODE,Billdetl.Bmc_Do_Code)) " &
" = Doctor.Do_Code And Nvl(Billmast.Bmc_Cancel,'N') = 'N' And Nvl(Billdetl.Bmc_Cancel,'N') = 'N' And Billmast.Bmc_Slno = ? " &
"Union All Select 'BIL' Type,Billdetl.Bmc_Slno Slno,Billdetl.Bmd_Date InvDate,0 Qty, Prodescription.Cpt_Code Itemdesc,Prodescription.Pd_Code Itemcode, " &
"Decode(Refundbillmast.Rfc_Cacr,'R', (Decode(Nvl(Billmast.Sc_Code,'-'),'-',Nvl(Refundbilldetl.Rfn_Netamt,0), " &
"Decode(Nvl(Refundbilldetl.Rpc_Scheme,'N'),'N',0,(Nvl(Refundbilldetl.Rfn_Netamt,0))-(Nvl(Refundbilldetl.Rpn_Rtdeduct,0))- " &
"(Nvl(Refundbilldetl.Rpn_Rtcopayment,0))))),0) * -1 Net, Decode(Refundbillmast.Rfc_Cacr,'R',(Decode(Nvl(Billmast.Sc_Code,'-'),'-',0, " &
"Decode(Nvl(Refundbilldetl.Rpc_Scheme,'N'),'N',(Nvl(Refundbilldetl.Rfn_Netamt,0)),(Nvl(Refundbilldetl.Rpn_Rtdeduct,0))+ " &
"(Nvl(Refundbilldetl.Rpn_Rtcopayment,0)))))) * -1 Ptpay, Doctor.Doc_Regno Doc_Moh,Billdetl.Bmc_Cnt,Billdetl.Ins_Approvalcode, " &
"Nvl(Pdc_Eclaimtype,3) Eclaimtype,Prodescription.Pdc_Alias Seralias,Prodescription.Pdc_Desc Servdesc,Doctor.Doc_Name,Nvl(BILLDETL.BDC_ZERORATE,'N') Allowzero From Billmast,Billdetl,Refundbillmast,Refundbilldetl,Prodescription,Doctor " &
 "Where Billmast.Bmc_Slno = Billdetl.Bmc_Slno And Refundbillmast.Rfc_Slno = Refundbilldetl.Rfc_Slno And Billdetl.Bmc_Slno = Refundbilldetl.Bmc_Slno And Billdetl.Bmc_Cnt = Refundbilldetl.Bmc_Cnt And Billdetl.Pd_Code = Refundbilldetl.Pd_Code And " &
"Refundbilldetl.Pd_Code = Prodescription.Pd_Code And Decode(Nvl(Billmast.Pk_Code,'N'),'N',nvl(billdetl.BDC_REQDOCODE,Billmast.Do_Code),nvl(billdetl.BDC_REQDOCODE,Billdetl.Bmc_Do_Code))  = Doctor.Do_Code And Nvl(Billmast.Bmc_Cancel,'N') = 'N' And Nvl(Billdetl.Bmc_Cancel,'N') = 'N' And Nvl(Refundbillmast.Rfc_Cancel,'N') = 'N' " &
"And Nvl(Refundbilldetl.Rfc_Cancel,'N') = 'N' And Billdetl.Bmc_Slno = ? ) Group By Type,Slno,InvDate,Itemdesc,Itemcode,Doc_Moh,Bmc_Cnt,Ins_Approvalcode,Eclaimtype,Seralias,Servdesc,Doc_Name,Allowzero having not  (SUM (Net) = 0 and allowzero='N') "
                    ' The first marker filters Billmast.Bmc_Slno in the billed branch and the
                    ' second filters Billdetl.Bmc_Slno in the refund branch. Both take the same
                    ' bill number.
                    ora_cmd.Parameters.AddWithValue("?", If(_dto.Billno, ""))
                    ora_cmd.Parameters.AddWithValue("?", If(_dto.Billno, ""))

                ElseIf _dto.PdCode <> "" Then
                    ' Bill query restricted to one CPT code in both union branches. A refund row
                    ' is matched to its bill line through Bmc_Slno, Bmc_Cnt and Pd_Code, so it
                    ' lands in that line's group and reduces its Net. A line fully refunded to
                    ' zero Net is then dropped unless BDC_ZERORATE is set.
                    strSql = "Select Type,Slno,InvDate,Sum(Qty) Qty,Itemdesc,Itemcode,Sum(Net) Net,Doc_Moh,Bmc_Cnt,Ins_Approvalcode,Eclaimtype,Seralias,initcap(Servdesc)Servdesc,Doc_Name,Sum(Ptpay) Ptpay,Allowzero From ( Select distinct 'BIL' Type,Billdetl.Bmc_Slno Slno,Billdetl.Bmd_Date InvDate,Nvl(Pdn_Qty,0) Qty, Prodescription.Cpt_Code Itemdesc," &
"Prodescription.Pd_Code Itemcode, Decode(Billmast.Bmc_Cacr,'R',(Decode(Nvl(Billmast.Sc_Code,'-'),'-',Nvl(Billdetl.Bmn_Netamt,0),Decode(Nvl(Billdetl.Rpc_Scheme,'N'),'N',0, " &
"(Nvl(Billdetl.Bmn_Netamt,0))-(Nvl(Billdetl.Bmn_Deduct,0))-(Nvl(Billdetl.Rpn_Copayment,0))))),0) Net, Decode(Billmast.Bmc_Cacr,'R',(Decode(Nvl(Billmast.Sc_Code,'-'),'-',0,Decode(Nvl(Billdetl.Rpc_Scheme,'N'),'N', " &
"(Nvl(Billdetl.Bmn_Netamt,0)),(Nvl(Billdetl.Bmn_Deduct,0))+(Nvl(Billdetl.Rpn_Copayment,0)))))) Ptpay, Doctor.Doc_Regno Doc_Moh,Billdetl.Bmc_Cnt,Billdetl.Ins_Approvalcode, " &
"Nvl(Pdc_Eclaimtype,3) Eclaimtype,Prodescription.Pdc_Alias Seralias,Prodescription.Pdc_Desc Servdesc,Doctor.Doc_Name,Nvl(BILLDETL.BDC_ZERORATE,'N') Allowzero " &
"From Billmast,Billdetl,Prodescription,Doctor Where Billmast.Bmc_Slno = Billdetl.Bmc_Slno And Billdetl.Pd_Code = Prodescription.Pd_Code And Decode(Nvl(Billmast.Pk_Code,'N'),'N',nvl(billdetl.BDC_REQDOCODE,Billmast.Do_Code)" &
",nvl(billdetl.BDC_REQDOCODE,Billdetl.Bmc_Do_Code))  = Doctor.Do_Code And Nvl(Billmast.Bmc_Cancel,'N') = 'N' " &
"And Nvl(Billdetl.Bmc_Cancel,'N') = 'N' And Billmast.Bmc_Slno = ? And Prodescription.Cpt_Code = ? " &
"Union All Select 'BIL' Type,Billdetl.Bmc_Slno Slno,Billdetl.Bmd_Date InvDate,0 Qty, Prodescription.Cpt_Code Itemdesc,Prodescription.Pd_Code Itemcode, " &
"Decode(Refundbillmast.Rfc_Cacr,'R', (Decode(Nvl(Billmast.Sc_Code,'-'),'-',Nvl(Refundbilldetl.Rfn_Netamt,0), " &
"Decode(Nvl(Refundbilldetl.Rpc_Scheme,'N'),'N',0,(Nvl(Refundbilldetl.Rfn_Netamt,0))-(Nvl(Refundbilldetl.Rpn_Rtdeduct,0))- " &
"(Nvl(Refundbilldetl.Rpn_Rtcopayment,0))))),0) * -1 Net, Decode(Refundbillmast.Rfc_Cacr,'R',(Decode(Nvl(Billmast.Sc_Code,'-'),'-',0, " &
"Decode(Nvl(Refundbilldetl.Rpc_Scheme,'N'),'N',(Nvl(Refundbilldetl.Rfn_Netamt,0)),(Nvl(Refundbilldetl.Rpn_Rtdeduct,0))+ " &
"(Nvl(Refundbilldetl.Rpn_Rtcopayment,0)))))) * -1 Ptpay, Doctor.Doc_Regno Doc_Moh,Billdetl.Bmc_Cnt,Billdetl.Ins_Approvalcode, " &
"Nvl(Pdc_Eclaimtype,3) Eclaimtype,Prodescription.Pdc_Alias Seralias,Prodescription.Pdc_Desc Servdesc,Doctor.Doc_Name,Nvl(BILLDETL.BDC_ZERORATE,'N') Allowzero From Billmast,Billdetl,Refundbillmast,Refundbilldetl,Prodescription,Doctor " &
"Where Billmast.Bmc_Slno = Billdetl.Bmc_Slno And Refundbillmast.Rfc_Slno = Refundbilldetl.Rfc_Slno And Billdetl.Bmc_Slno = Refundbilldetl.Bmc_Slno And Billdetl.Bmc_Cnt = Refundbilldetl.Bmc_Cnt And Billdetl.Pd_Code = Refundbilldetl.Pd_Code And " &
"Refundbilldetl.Pd_Code = Prodescription.Pd_Code And Decode(Nvl(Billmast.Pk_Code,'N'),'N',nvl(billdetl.BDC_REQDOCODE,Billmast.Do_Code),nvl(billdetl.BDC_REQDOCODE,Billdetl.Bmc_Do_Code))  = Doctor.Do_Code And Nvl(Billmast.Bmc_Cancel,'N') = 'N' And Nvl(Billdetl.Bmc_Cancel,'N') = 'N' And Nvl(Refundbillmast.Rfc_Cancel,'N') = 'N' " &
"And Nvl(Refundbilldetl.Rfc_Cancel,'N') = 'N' And Billdetl.Bmc_Slno = ? And Prodescription.Cpt_Code = ? " &
") Group By Type,Slno,InvDate,Itemdesc,Itemcode,Doc_Moh,Bmc_Cnt,Ins_Approvalcode,Eclaimtype,Seralias,Servdesc,Doc_Name,Allowzero having not  (SUM (Net) = 0 and allowzero='N') "
                    ' Order must follow the markers in the text: bill number, CPT code for the
                    ' billed branch, then bill number, CPT code for the refund branch.
                    ora_cmd.Parameters.AddWithValue("?", If(_dto.Billno, ""))
                    ora_cmd.Parameters.AddWithValue("?", If(_dto.CptCode, ""))
                    ora_cmd.Parameters.AddWithValue("?", If(_dto.Billno, ""))
                    ora_cmd.Parameters.AddWithValue("?", If(_dto.CptCode, ""))
                End If

            End If

            ' The connection and text are attached only now, after the branch has added its
            ' parameters. All four paths share this single execution step.
            ora_cmd.Connection = ora_con
            ora_cmd.CommandText = strSql
            ' DataTable.Load reads every row and takes its columns from the query's aliases. A
            ' bill with no matching lines gives a table with columns but no rows, not Nothing.
            ora_reader = ora_cmd.ExecuteReader
            ' The Using block disposes the reader once Load has consumed it, before the connection
            ' is closed.
            Using ora_reader
                dt.Load(ora_reader)
                ds.Tables.Add(dt)
            End Using
            ' Closed explicitly on the success path. The Finally block disposes the connection on
            ' both paths regardless.
            ora_con.Close()
            Return ds
        Catch ex As Exception
            ' The log line names the declaring class and method through reflection and adds the
            ' exception message and the current request's raw URL. It therefore reads
            ' HttpContext.Current and expects to run inside a web request.
            _oAppSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' A connect failure, a query error and an unknown module all look the same to the
            ' caller: a plain Nothing.
            Return Nothing
        Finally
            ' Finally runs after either Return. Disposing the connection also releases it when an
            ' exception skipped the Close above.
            ora_cmd.Dispose()
            ora_con.Dispose()
        End Try
    End Function

#End Region
End Class
