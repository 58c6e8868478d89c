' Builds one aggregate SQL statement for a single outpatient bill number, runs it through OleDb
' and hands the grouped lines back in a new DataSet. The inner union maps charge, refund and
' return rows from many tables onto one shared column layout. Refund and return amounts are
' negated, so the outer SUM nets them against the charges of the same grouped line. The statement
' text is fixed except for the optional hospital filter, and the values come from the dto as
' positional parameters whose count must track the '?' markers: 19, plus 2 when Hosmulti is "Y".
' Connection settings and error logging both go through one AppSettings instance, and any failure
' inside the Try turns into a Nothing result.
Imports Cylaza.Sysatro.CAS.Core
Imports System.Reflection
Imports System.Data.OleDb
Imports System.Web

Partial Public Class EclaimResubmissionDAL

    ''' <summary>
    ''' Collects every charge, refund and return on the outpatient bill _dto.Slno and returns a
    ''' DataSet with one table. Each row is a grouped bill item: Net is the insurer's amount and
    ''' Ptpay the patient's share, both summed across the item's charges and refunds. Returns
    ''' Nothing on any failure. An empty table means the bill has no row left after the cancel and
    ''' zero-net filters.
    ''' </summary>
    Public Function OpcNetAmountCalculation(ByVal _dto As EclaimResubmissionDto) As DataSet

        ' One instance serves three roles within the call: it supplies the value stored in
        ' sClinicalUser, the connection string, and the SaveTextToFile logger used in the Catch.
        ' It is created before the Using and the Try so that the Catch can still reach it. An
        ' exception thrown by this constructor itself happens outside the Try and is therefore not
        ' handled by the Catch of this method.
        Dim _appSettings As New Cylaza.Sysatro.CAS.SqlDataLayer.AppSettings
        ' cn is assembled in three steps before it is handed to the command: the nineteen-branch
        ' union body, then the closing parenthesis plus strMHcode, then the Group By and Having
        ' clause. Every piece is constant text, because strMHcode is itself one of two literals;
        ' the bill number and hospital code reach the database only as bound parameters. Any edit
        ' to a branch must keep the parentheses balanced, since the outer select reads the whole
        ' union as one inline view with no alias.
        Dim cn As String = ""

        ' Declared without a value and assigned only from ExecuteReader. If any earlier step
        ' throws, control goes straight to the Catch and the reader is never created, so nothing
        ' needs closing on that path. Once assigned, the Using dr block owns it and closes it
        ' before the explicit connection Close runs.
        Dim dr As OleDb.OleDbDataReader
        ' A fresh table on every call, so no rows from an earlier call can carry over. Its columns
        ' are not declared here; Load creates them from the reader, in the order and with the
        ' aliases of the outer select. Qty and Loose are summed like the amounts: charge rows add
        ' their quantity, refund rows add 0, and pharmacy return rows add Mrn_Qty and Mrn_Loose as
        ' negatives. So a PBL line with 10 units sold and 4 returned shows Qty 6 when its charge
        ' and return rows fall into the same group.
        Dim dt As New DataTable
        ' The returned container. It holds exactly one table, dt, so callers reach the result by
        ' index 0. On the failure path this object is discarded and Nothing is returned instead,
        ' even if dt had already been added before the exception.
        Dim ds As New DataSet
        ' Holds the optional clause placed after the inline view. Its value decides how many '?'
        ' markers the statement has: the empty string gives 19 and the Exists text gives 21. The
        ' parameter block further down tests the same Hosmulti flag, and that shared test is what
        ' keeps the marker count and the parameter count equal.
        Dim strMHcode As String = ""
        Dim hosmulti As String = ""

        ' Both objects are disposed when control leaves this block, whether through the Return in
        ' the Try, through the Return Nothing in the Catch, or through an exception that escapes
        ' the Catch. Because the Try sits inside the Using, the Catch runs while the connection
        ' and command still exist, and disposal follows after the log entry is written. The
        ' command is declared second, so it is disposed before the connection.
        Using objConnection As New OleDb.OleDbConnection, objCommand As New OleDb.OleDbCommand
            Try

                ' The clinical user value is copied into sClinicalUser, which is not declared in
                ' this method, so it keeps its value after the call; nothing later in this method
                ' reads it. The assignment runs before the connection is opened, so it takes
                ' effect even when Open or the query fails afterwards.
                sClinicalUser = _appSettings.GetClinicalUser
                ' The connection string is read fresh on each call and must be set before Open.
                ' The provider it names has to accept positional '?' markers and the Decode, Nvl
                ' and Initcap functions used in the statement, because the command text is passed
                ' to it as written. An empty or invalid string makes Open throw, which ends in the
                ' Catch and a Nothing result.
                objConnection.ConnectionString = _appSettings.GetConnectionString
                ' Opening here, before any SQL is assembled, means a connection failure is logged
                ' without the statement ever being built. The connection must stay open through
                ' ExecuteReader and the whole Load, because the reader pulls its rows over it.
                objConnection.Open()

                ' The command keeps the default CommandType of Text, so cn runs as a plain SQL
                ' statement. The ten SUR and SURD branches also require Opc_Cacr = 'R', so their
                ' Decode on Opc_Cacr always takes the first path. For a bill with any other
                ' Opc_Cacr those branches return nothing, while the OTH, OPR, BIL and PBL charge
                ' branches and their refund and return branches still return rows whose Net and
                ' Ptpay hold only the tax columns.
                objCommand.Connection = objConnection

                ' Only the exact string "Y" switches the extra filter on. Any other value,
                ' including Nothing, leaves strMHcode empty, and then no MHcode parameter is bound
                ' either.
                If _dto.Hosmulti = "Y" Then

                    ' This text holds two positional '?' markers, the bill number and then the
                    ' hospital code, which are bound after the 19 Opc_Slno values. That order works
                    ' only because the text is appended after the closing parenthesis of the
                    ' inline view.
                    strMHcode = " Where Exists (Select 1 From Opbillmast Where Opbillmast.Opc_Slno = ? AND Opbillmast.MH_Code=?) "

                Else

                    ' With the empty text, the closing parenthesis of the inline view is followed
                    ' directly by Group By. The statement then carries exactly 19 markers, all
                    ' matched by the loop below, and the later Hosmulti block adds nothing.
                    strMHcode = ""

                End If


                ' The inline view is 19 branches joined by UNION ALL. Each branch selects the same
                ' 20 columns in the same order, because UNION ALL matches columns by position, not
                ' by alias. A new branch must keep that column order and adds one more
                ' "Opbillmast.Opc_Slno = ?" marker, so the parameter loop count must change with
                ' it.
                cn = "Select Type,Slno,InvDate,Itemdesc,Itemcode,Doc_Moh,Bmc_Cnt,Ins_Approvalcode,Eclaimtype,Seralias,Servdesc,Doc_Concpt,Dtc_Alias, Sum(Loose) Loose,Sum(Qty) Qty,Sum(Net) Net,Sum(Ptpay) Ptpay,claimFormNo,doc_name,Allowzero " & _
                            "From ( " & _
                                "Select distinct 'OTH' Type,Patsurother.Sr_Slno Slno,Patsurother.Srd_Date InvDate,1 Qty, Patsurother.src_cptcode Itemdesc,Prodescription.Pd_Code Itemcode,(Decode(Opbillmast.Opc_Cacr,'R', " & _
                                "(Decode(Nvl(Opbillmast.Sc_Code,'-'),'-',Nvl(Patsurother.Pdn_Amount,0),Decode(Nvl(Patsurother.Rpc_Scheme,'N'),'N',0, " & _
                                "(Nvl(Patsurother.Pdn_Amount,0))-(Nvl(Patsurother.Rpn_Copayment,0))))),0)+Nvl(Patsurother.PSN_TOTTAXCR,0)) Net, " & _
                                "(Decode(Opbillmast.Opc_Cacr,'R', (Decode(Nvl(Opbillmast.Sc_Code,'-'),'-',0, " & _
                                "Decode(Nvl(Patsurother.Rpc_Scheme,'N'),'N',(Nvl(Patsurother.Pdn_Amount,0)),(Nvl(Patsurother.Rpn_Copayment,0))))),0)+Nvl(Patsurother.PSN_TOTTAXCH,0)) Ptpay, " & _
                                "Doctor.Doc_Regno Doc_Moh,'' Bmc_Cnt,0 Loose,'' Ins_Approvalcode,  " & _
                                "Nvl(Pdc_Eclaimtype,3) Eclaimtype,'' Doc_Concpt,'' Dtc_Alias,Prodescription.Pdc_Alias Seralias,Prodescription.Pdc_Desc Servdesc, (opbillmast.Opc_Insclame)claimFormNo,initcap(doctor.doc_name)doc_name,'' Allowzero " & _
                                "From Opbillmast,Patsurgery,Patsurother,Doctor,Prodescription " & _
                                "Where Opbillmast.Opc_Slno = Patsurother.Opc_Slno  " & _
                                "And Patsurgery.Sr_Slno = Patsurother.Sr_Slno " & _
                                "And Patsurgery.Src_Chdocode = Doctor.Do_Code " & _
                                "And Patsurother.Pd_Code = Prodescription.Pd_Code " & _
                                "And Nvl(Opbillmast.Opn_Cancel,'N') = 'N' " & _
                                "And Nvl(Patsurgery.Src_Cancel,'N') = 'N' " & _
                                "And Nvl(Patsurother.Src_Cancel,'N') = 'N' " & _
                                "And Opbillmast.Opc_Slno = ? " & _
                                "Union All " & _
                                "Select distinct 'OPR' Type,Receiptdetl.Rpc_Slno Slno,Receiptdetl.Rpd_Date InvDate,1 Qty, NVL(Receiptdetl.RPC_CPTCODE,Prodescription.Cpt_Code) Itemdesc,Prodescription.Pd_Code Itemcode,(Decode(Opbillmast.Opc_Cacr,'R', " & _
                                "(Decode(Nvl(Opbillmast.Sc_Code,'-'),'-',Nvl(Receiptdetl.Rpn_Groamt,0) - Nvl(Receiptdetl.Rpn_Disamt,0),Decode(Nvl(Receiptdetl.Rpc_Scheme,'N'),'N',0, " & _
                                "(Nvl(Receiptdetl.Rpn_Groamt,0) - Nvl(Receiptdetl.Rpn_Disamt,0))-(Nvl(Receiptdetl.Rpn_Deduct,0))-(Nvl(Receiptdetl.Rpn_Copayment,0))))),0)+Nvl(Receiptdetl.RPN_TOTTAXCR,0)) Net, " & _
                                "(Decode(Opbillmast.Opc_Cacr,'R', (Decode(Nvl(Opbillmast.Sc_Code,'-'),'-',0,Decode(Nvl(Receiptdetl.Rpc_Scheme,'N'),'N',(Nvl(Receiptdetl.Rpn_Groamt,0) - Nvl(Receiptdetl.Rpn_Disamt,0)),(Nvl(Receiptdetl.Rpn_Deduct,0))+(Nvl(Receiptdetl.Rpn_Copayment,0))))),0)+Nvl(Receiptdetl.RPN_TOTTAXCH,0)) Ptpay, " & _
                                "Doctor.Doc_Regno Doc_Moh,'' Bmc_Cnt,0 Loose,'' Ins_Approvalcode, " & _
                                "Nvl(Pdc_Eclaimtype,3) Eclaimtype,Receiptdetl.Rpc_CptCode Doc_Concpt,Doctype.Dtc_Alias,Prodescription.Pdc_Alias Seralias,NVL(Receiptdetl.RPC_SCHEMEDESC,Prodescription.Pdc_Desc) Servdesc, (opbillmast.Opc_Insclame)claimFormNo,initcap(doctor.doc_name)doc_name,Nvl(RECEIPTDETL.RPC_ZERORATE,'N') Allowzero " & _
                                "From Opbillmast,Receiptdetl,Receiptmast,Doctor,Prodescription,Doctype " & _
                                "Where Opbillmast.Opc_Slno = Receiptdetl.Opc_Slno " & _
                                "And Receiptmast.Rpc_Slno = Receiptdetl.Rpc_Slno " & _
                                "And Receiptdetl.Do_Code = Doctor.Do_Code " & _
                                "And Receiptdetl.Pd_Code = Prodescription.Pd_Code " & _
                                "And Doctor.Dt_Code = Doctype.Dt_Code " & _
                                "And Nvl(Opbillmast.Opn_Cancel,'N') = 'N' " & _
                                "And Nvl(Receiptmast.Rpc_Cancel,'N') = 'N' " & _
                                "And Receiptmast.Rpc_Cacr = 'O' " & _
                                "And Opbillmast.Opc_Slno = ? " & _
                                "Union All " & _
                                "Select 'OPR' Type,Receiptdetl.Rpc_Slno Slno,Receiptdetl.Rpd_Date InvDate,0 Qty, NVl(Refundreceiptdetl.RFC_CPTCODE,Prodescription.Cpt_Code) Itemdesc,Prodescription.Pd_Code Itemcode,(Decode(Opbillmast.Opc_Cacr,'R', " & _
                                "(Decode(Nvl(Opbillmast.Sc_Code,'-'),'-',Nvl(Refundreceiptdetl.Rpn_Groamt,0) - Nvl(Refundreceiptdetl.Rpn_Disamt,0),Decode(Nvl(Refundreceiptdetl.Rpc_Scheme,'N'),'N',0," & _
                                "(Nvl(Refundreceiptdetl.Rpn_Groamt,0) - Nvl(Refundreceiptdetl.Rpn_Disamt,0))-(Nvl(Refundreceiptdetl.Rpn_Rtdeduct,0))-(Nvl(Refundreceiptdetl.Rpn_Rtcopayment,0))))),0)+Nvl(Refundreceiptdetl.RFN_TOTTAXCR,0)) * -1 Net, " & _
                                "(Decode(Opbillmast.Opc_Cacr,'R',(Decode(Nvl(Opbillmast.Sc_Code,'-'),'-',0,Decode(Nvl(Refundreceiptdetl.Rpc_Scheme,'N'),'N',(Nvl(Refundreceiptdetl.Rpn_Groamt,0) - Nvl(Refundreceiptdetl.Rpn_Disamt,0)),(Nvl(Refundreceiptdetl.Rpn_Rtdeduct,0))+(Nvl(Refundreceiptdetl.Rpn_Rtcopayment,0))))),0)+Nvl(Refundreceiptdetl.RFN_TOTTAXCH,0)) * -1 Ptpay, " & _
                                "Doctor.Doc_Regno Doc_Moh,'' Bmc_Cnt,0 Loose,'' Ins_Approvalcode, " & _
                                "Nvl(Pdc_Eclaimtype,3) Eclaimtype,Refundreceiptdetl.Rfc_CptCode Doc_Concpt,Doctype.Dtc_Alias,Prodescription.Pdc_Alias Seralias,Nvl(Refundreceiptdetl.RPC_SCHEMEDESC,Prodescription.Pdc_Desc) Servdesc, (opbillmast.Opc_Insclame)claimFormNo,initcap(doctor.doc_name)doc_name,Nvl(RECEIPTDETL.RPC_ZERORATE,'N') Allowzero " & _
                                "From Opbillmast,Receiptdetl,Refundreceiptdetl,Refundreceiptmast,Doctor,Prodescription,Doctype " & _
                                "Where Opbillmast.Opc_Slno = Receiptdetl.Opc_Slno " & _
                                "And Refundreceiptdetl.Rpc_Slno = Receiptdetl.Rpc_Slno " & _
                                "And Refundreceiptdetl.Rpc_Cnt = Receiptdetl.Rpc_Cnt " & _
                                "And Refundreceiptmast.Rfc_Slno = Refundreceiptdetl.Rfc_Slno " & _
                                "And Doctor.Do_Code = Receiptdetl.Do_Code " & _
                                "And Refundreceiptdetl.Pd_Code = Prodescription.Pd_Code " & _
                                "And Doctor.Dt_Code = Doctype.Dt_Code " & _
                                "And Nvl(Opbillmast.Opn_Cancel,'N') = 'N' " & _
                                "And Nvl(Refundreceiptmast.Rfc_Cancel,'N') = 'N' " & _
                                "And Refundreceiptmast.Rfc_Cacr = 'O' " & _
                                "And Opbillmast.Opc_Slno = ? " & _
                                "Union All " & _
                                "Select distinct 'BIL' Type,Billdetl.Bmc_Slno Slno,Billdetl.Bmd_Date InvDate,Nvl(Billdetl.Pdn_Qty,0) Qty, NVL(Billdetl.Bdc_Cptcode,Prodescription.Cpt_Code) Itemdesc,Prodescription.Pd_Code Itemcode,(Decode(Opbillmast.Opc_Cacr,'R', " & _
                                "(Decode(Nvl(Opbillmast.Sc_Code,'-'),'-',(Nvl(Billdetl.Pdn_Qty,0) * Nvl(Billdetl.Pdn_Rate,0)) - Nvl(Billdetl.Bmn_Disamt,0), " & _
                                "Decode(Nvl(Billdetl.Rpc_Scheme,'N'),'N',0,((Nvl(Billdetl.Pdn_Qty,0) * Nvl(Billdetl.Pdn_Rate,0)) - Nvl(Billdetl.Bmn_Disamt,0))-(Nvl(Billdetl.Bmn_Deduct,0))-(Nvl(Billdetl.Rpn_Copayment,0))))),0)+nvl(Billdetl.BDN_TOTTAXCR,0)) Net, " & _
                                "(Decode(Opbillmast.Opc_Cacr,'R', (Decode(Nvl(Opbillmast.Sc_Code,'-'),'-',0,Decode(Nvl(Billdetl.Rpc_Scheme,'N'),'N',((Nvl(Billdetl.Pdn_Qty,0) * Nvl(Billdetl.Pdn_Rate,0)) - Nvl(Billdetl.Bmn_Disamt,0)),(Nvl(Billdetl.Bmn_Deduct,0))+(Nvl(Billdetl.Rpn_Copayment,0))))),0)+Nvl(Billdetl.BDN_TOTTAXCH,0)) Ptpay, " & _
                                "Doctor.Doc_Regno Doc_Moh,Billdetl.Bmc_Cnt,0 Loose,Billdetl.Ins_Approvalcode, " & _
                                "Nvl(Pdc_Eclaimtype,3) Eclaimtype,'' Doc_Concpt,'' Dtc_Alias,Prodescription.Pdc_Alias Seralias,NVL(Billdetl.BDC_SCHEMEDESC,Prodescription.Pdc_Desc) Servdesc, (opbillmast.Opc_Insclame)claimFormNo,initcap(doctor.doc_name)doc_name,Nvl(BILLDETL.BDC_ZERORATE,'N') Allowzero " & _
                                "From Opbillmast,Billmast,Billdetl,Doctor,Prodescription " & _
                                "Where Opbillmast.Opc_Slno = Billdetl.Opc_Slno " & _
                                "And Billmast.Bmc_Slno = Billdetl.Bmc_Slno " & _
                                "And Billdetl.Pd_Code = Prodescription.Pd_Code " & _
                                "And Nvl(Opbillmast.Opn_Cancel,'N') = 'N' " & _
                                "And Nvl(Billmast.Bmc_Cancel,'N') = 'N' " & _
                                "And Billmast.Bmc_Cacr = 'O' " & _
                                "And Decode(Nvl(Billmast.Pk_Code,'N'),'N',nvl(billdetl.BDC_REQDOCODE,Billmast.Do_Code),nvl(billdetl.BDC_REQDOCODE,Billdetl.Bmc_Do_Code))  = Doctor.Do_Code " & _
                                "And Opbillmast.Opc_Slno = ? " & _
                                "Union All " & _
                                "Select 'BIL' Type,Billdetl.Bmc_Slno Slno,Billdetl.Bmd_Date InvDate,0 Qty, NVl(refundbilldetl.RFC_CPTCODE,Prodescription.Cpt_Code) Itemdesc,Prodescription.Pd_Code Itemcode,(Decode(Opbillmast.Opc_Cacr,'R', " & _
                                "(Decode(Nvl(Opbillmast.Sc_Code,'-'),'-',Nvl(Refundbilldetl.Rfn_Netamt,0), " & _
                                "Decode(Nvl(Refundbilldetl.Rpc_Scheme,'N'),'N',0,(Nvl(Refundbilldetl.Rfn_Netamt,0))-(Nvl(Refundbilldetl.Rpn_Rtdeduct,0))- " & _
                                "(Nvl(Refundbilldetl.Rpn_Rtcopayment,0))))),0)+Nvl(Refundbilldetl.RFN_TOTTAXCR,0)) * -1 Net, " & _
                                "(Decode(Opbillmast.Opc_Cacr,'R',(Decode(Nvl(Opbillmast.Sc_Code,'-'),'-',0, " & _
                                "Decode(Nvl(Refundbilldetl.Rpc_Scheme,'N'),'N',(Nvl(Refundbilldetl.Rfn_Netamt,0)),(Nvl(Refundbilldetl.Rpn_Rtdeduct,0))+ " & _
                                "(Nvl(Refundbilldetl.Rpn_Rtcopayment,0))))),0)+Nvl(Refundbilldetl.RFN_TOTTAXCH,0)) * -1 Ptpay, " & _
                                "Doctor.Doc_Regno Doc_Moh,Refundbilldetl.Bmc_Cnt,0 Loose,Billdetl.Ins_Approvalcode, " & _
                                "Nvl(Pdc_Eclaimtype,3) Eclaimtype,'' Doc_Concpt,'' Dtc_Alias,Prodescription.Pdc_Alias Seralias,Nvl(refundbilldetl.RFC_SCHEMEDESC,Prodescription.Pdc_Desc) Servdesc, (opbillmast.Opc_Insclame)claimFormNo,initcap(doctor.doc_name)doc_name,Nvl(BILLDETL.BDC_ZERORATE,'N') Allowzero " & _
                                "From Opbillmast,Billdetl,Billmast,Refundbillmast,Refundbilldetl,Doctor,Prodescription " & _
                                "Where Opbillmast.Opc_Slno = Billdetl.Opc_Slno " & _
                                "And Billmast.Bmc_Slno = Billdetl.Bmc_Slno " & _
                                "And Refundbilldetl.Bmc_Slno = Billdetl.Bmc_Slno " & _
                                "And Refundbilldetl.Bmc_Cnt = Billdetl.Bmc_Cnt " & _
                                "And Refundbillmast.Rfc_Slno = Refundbilldetl.Rfc_Slno " & _
                                "And Refundbilldetl.Pd_Code = Prodescription.Pd_Code " & _
                                "And Nvl(Opbillmast.Opn_Cancel,'N') = 'N' " & _
                                "And Nvl(Billmast.Bmc_Cancel,'N') = 'N' " & _
                                "And Nvl(Refundbillmast.Rfc_Cancel,'N') = 'N' " & _
                                "And Refundbillmast.Rfc_Cacr = 'O' " & _
                                "And Decode(Nvl(Billmast.Pk_Code,'N'),'N',nvl(billdetl.BDC_REQDOCODE,Billmast.Do_Code),nvl(billdetl.BDC_REQDOCODE,Billdetl.Bmc_Do_Code))  = Doctor.Do_Code " & _
                                "And Opbillmast.Opc_Slno = ? " & _
                                "Union All " & _
                                "Select distinct 'PBL' Type,Pbillmast.Bmc_Slno Slno,Pbilldetl.Bmd_Date InvDate,Nvl(Pbilldetl.Bdn_Qty,0) Qty, Pbilldetl.Bdc_Drgcode Itemdesc,Meddesc.It_Code Itemcode,(Decode(Opbillmast.Opc_Cacr,'R', " & _
                                "(Decode(Nvl(Opbillmast.Sc_Code,'-'),'-',Nvl(Pbilldetl.Bdn_Amount,0),Decode(Nvl(Pbilldetl.Rpc_Scheme,'N'),'N',0," & _
                                "(Nvl(Pbilldetl.Bdn_Amount,0))-(Nvl(Pbilldetl.Rpn_Copayment,0))))),0)+Nvl(Pbilldetl.BDN_TOTTAXCR,0)) Net, " & _
                                "(Decode(Opbillmast.Opc_Cacr,'R',(Decode(Nvl(Opbillmast.Sc_Code,'-'),'-',0,Decode(Nvl(Pbilldetl.Rpc_Scheme,'N'),'N', " & _
                                "(Nvl(Pbilldetl.Bdn_Amount,0)),(Nvl(Pbilldetl.Rpn_Copayment,0))))),0)+Nvl(Pbilldetl.BDN_TOTTAXCH,0)) Ptpay, " & _
                                "Doctor.Doc_Regno Doc_Moh,'' Bmc_Cnt,Nvl(Bdn_Loose,0) Loose,'' Ins_Approvalcode, Itc_Eclaimtype Eclaimtype,'' Doc_Concpt,'' Dtc_Alias,Meddesc.Itc_Alias Seralias,Meddesc.Itc_Desc Servdesc, (opbillmast.Opc_Insclame)claimFormNo,initcap(doctor.doc_name)doc_name,'' Allowzero " & _
                                "From Opbillmast,Pbillmast,Pbilldetl,Doctor,Meddesc " & _
                                "Where Opbillmast.Opc_Slno = Pbilldetl.Opc_Slno " & _
                                "And Pbillmast.Bmc_Slno = Pbilldetl.Bmc_Slno " & _
                                "And Pbillmast.Do_Code = Doctor.Do_Code " & _
                                "And Pbilldetl.It_Code = Meddesc.It_Code " & _
                                "And Nvl(Opbillmast.Opn_Cancel,'N') = 'N' " & _
                                "And Nvl(Pbillmast.Bmc_Cancel,'N') = 'N' " & _
                                "And Pbillmast.Bmc_Cacr = 'O' " & _
                                "And Opbillmast.Opc_Slno = ? " & _
                                "Union All " & _
                                "Select 'PBL' Type,Pbillmast.Bmc_Slno Slno,Pbilldetl.Bmd_Date InvDate,Nvl(Mretdetl.Mrn_Qty,0) * -1 Qty, Mretdetl.Mrc_Drgcode Itemdesc,Meddesc.It_Code Itemcode,(Decode(Opbillmast.Opc_Cacr,'R', " & _
                                "(Decode(Nvl(Opbillmast.Sc_Code,'-'),'-',Nvl(Mretdetl.Mrn_Amount,0)- Nvl(Mrn_Disamt,0),Decode(Nvl(Mretdetl.Rpc_Scheme,'N'),'N',0," & _
                                "(Nvl(Mretdetl.Mrn_Amount,0)-Nvl(Mrn_Disamt,0))- (Nvl(Mretdetl.Rpn_Rtcopayment,0))))),0)+Nvl(Mretdetl.MRN_TOTTAXCR,0)) * -1 Net, " & _
                                "(Decode(Opbillmast.Opc_Cacr,'R', (Decode(Nvl(Opbillmast.Sc_Code,'-'),'-',0,Decode(Nvl(Mretdetl.Rpc_Scheme,'N'),'N',(Nvl(Mretdetl.Mrn_Amount,0)-Nvl(Mrn_Disamt,0)), " & _
                                "(Nvl(Mretdetl.Rpn_Rtcopayment,0))))),0)+nvl(Mretdetl.MRN_TOTTAXCH,0)) * -1 Ptpay, " & _
                                "Doctor.Doc_Regno Doc_Moh,'' Bmc_Cnt,Nvl(Mrn_Loose,0) * -1 Loose,'' Ins_Approvalcode, " & _
                                "Itc_Eclaimtype Eclaimtype,'' Doc_Concpt,'' Dtc_Alias,Meddesc.Itc_Alias Seralias,Meddesc.Itc_Desc Servdesc, (opbillmast.Opc_Insclame)claimFormNo,initcap(doctor.doc_name)doc_name,'' Allowzero " & _
                                "From Opbillmast,Pbillmast,Pbilldetl,Mretdetl,Doctor,Meddesc " & _
                                "Where Opbillmast.Opc_Slno = Pbilldetl.Opc_Slno  " & _
                                "And Pbilldetl.Bmc_Slno = Mretdetl.Bmc_Slno " & _
                                "And Pbilldetl.Bmc_Slno = Pbillmast.Bmc_Slno " & _
                                "And Pbilldetl.It_Code = Mretdetl.It_Code " & _
                                "And Pbilldetl.Itc_Docno = Mretdetl.Itc_Docno " & _
                                "And Pbilldetl.Itc_Doctype = Mretdetl.Itc_Doctype " & _
                                "And Pbilldetl.Itc_Slno = Mretdetl.Itc_Slno " & _
                                "And Pbillmast.Do_Code = Doctor.Do_Code " & _
                                "And Mretdetl.It_Code = Meddesc.It_Code " & _
                                "And Nvl(Opbillmast.Opn_Cancel,'N') = 'N' " & _
                                "And Nvl(Pbillmast.Bmc_Cancel,'N') = 'N' " & _
                                "And Pbillmast.Bmc_Cacr = 'O' " & _
                                "And Mretdetl.Mrc_Cacr = 'O' " & _
                                "And Nvl(Mretdetl.Mrc_Cancel,'N') = 'N' " & _
                                "And Opbillmast.Opc_Slno = ? " & _
                                "Union All " & _
                                "Select distinct 'SUR' Type,Sr_Slno Slno,Srd_Date InvDate,1 Qty,Patsurgery.Src_cptcode Itemdesc, Surmast.Sr_Code ItemCode,(Decode(Opbillmast.Opc_Cacr,'R',(Decode(Nvl(Opbillmast.Sc_Code,'-'),'-',Nvl(Srn_Operation,0)-Nvl(Patsurgery.Srn_Operdis,0), " & _
                                "Decode(Nvl(Patsurgery.Srn_Operscheme,'N'),'N',0,(Nvl(Srn_Operation,0))-Nvl(Patsurgery.Srn_Operdis,0)-Nvl(Patsurgery.Srn_Opercopayamt,0)))),0)+Nvl(Patsurgery.SRN_OPERTOTTAXCR,0)) Net, " & _
                                "(Decode(Opbillmast.Opc_Cacr,'R',(Decode(Nvl(Opbillmast.Sc_Code,'-'),'-',0, " & _
                                "Decode(Nvl(Patsurgery.Srn_Operscheme,'N'),'N',(Nvl(Srn_Operation,0)-Nvl(Patsurgery.Srn_Operdis,0)),Nvl(Patsurgery.Srn_Opercopayamt,0)))))+nvl(Patsurgery.SRN_OPERTOTTAXCH,0)) Ptpay, " & _
                                "Doctor.Doc_Regno Doc_Moh,'' Bmc_Cnt,0 Loose,'' Ins_Approvalcode, " & _
                                "Nvl(Src_Eclaimtype,3) Eclaimtype,'' Doc_Concpt,'' Dtc_Alias,Surmast.Src_Alias Seralias,Surmast.Src_Desc Servdesc, (opbillmast.Opc_Insclame)claimFormNo,initcap(doctor.doc_name)doc_name,'' Allowzero " & _
                                "From Patsurgery,Opbillmast,Doctor,Surmast " & _
                                "Where Opbillmast.Opc_Slno = Patsurgery.Operation_Opslno " & _
                                "And Doctor.Do_Code = Patsurgery.Src_Chdocode " & _
                                "And Patsurgery.Sr_Code = Surmast.Sr_Code " & _
                                "And Nvl(Patsurgery.Src_Cancel,'N') = 'N' " & _
                                "And Nvl(Opbillmast.Opn_Cancel,'N') = 'N' " & _
                                "And Opbillmast.Opc_Cacr = 'R' " & _
                                "And Opbillmast.Opc_Slno = ? " & _
                                "Union All " & _
                                "Select distinct 'SUR' Type,Sr_Slno Slno,Srd_Date InvDate,1 Qty,Patsurgery.Src_cptcode Itemdesc, Surmast.Sr_Code ItemCode,(Decode(Opbillmast.Opc_Cacr,'R',(Decode(Nvl(Opbillmast.Sc_Code,'-'),'-',Nvl(Srn_Theater,0)-Nvl(Patsurgery.Srn_Theardis,0), " & _
                                "Decode(Nvl(Patsurgery.Srn_Therscheme,'N'),'N',0,(Nvl(Srn_Theater,0))-Nvl(Patsurgery.Srn_Theardis,0)-Nvl(Patsurgery.Srn_Thercopayamt,0)))),0)+Nvl(Patsurgery.SRN_THEATTOTTAXCR,0)) Net, " & _
                                "(Decode(Opbillmast.Opc_Cacr,'R',(Decode(Nvl(Opbillmast.Sc_Code,'-'),'-',0, " & _
                                "Decode(Nvl(Patsurgery.Srn_Therscheme,'N'),'N',(Nvl(Srn_Theater,0)-Nvl(Patsurgery.Srn_Theardis,0)),Nvl(Patsurgery.Srn_Thercopayamt,0)))))+Nvl(Patsurgery.SRN_THEATTOTTAXCH,0)) Ptpay, " & _
                                "Doctor.Doc_Regno Doc_Moh,'' Bmc_Cnt,0 Loose,'' Ins_Approvalcode, " & _
                                "Nvl(Src_Eclaimtype,3) Eclaimtype,'' Doc_Concpt,'' Dtc_Alias,Surmast.Src_Alias Seralias,Surmast.Src_Desc Servdesc, (opbillmast.Opc_Insclame)claimFormNo,initcap(doctor.doc_name)doc_name,'' Allowzero " & _
                                "From Patsurgery,Opbillmast,Doctor,Surmast " & _
                                "Where Opbillmast.Opc_Slno = Patsurgery.Theater_Opslno " & _
                                "And Doctor.Do_Code = Patsurgery.Src_Chdocode " & _
                                "And Patsurgery.Sr_Code = Surmast.Sr_Code " & _
                                "And Nvl(Patsurgery.Src_Cancel,'N') = 'N' " & _
                                "And Nvl(Opbillmast.Opn_Cancel,'N') = 'N' " & _
                                "And Opbillmast.Opc_Cacr = 'R' " & _
                                "And Opbillmast.Opc_Slno = ? " & _
                                "Union All " & _
                                "Select distinct 'SUR' Type,Sr_Slno Slno,Srd_Date InvDate,1 Qty,Patsurgery.Src_cptcode Itemdesc, Surmast.Sr_Code ItemCode,Decode(Opbillmast.Opc_Cacr,'R',(Decode(Nvl(Opbillmast.Sc_Code,'-'),'-',Nvl(Patsurgery.Srn_Chief,0), " & _
                                "Decode(Nvl(Patsurgery.Srn_Chiefscheme,'N'),'N',0,Nvl(Patsurgery.Srn_Chief,0)-Nvl(Patsurgery.Srn_Chiefcopayamt,0)))),0) Net, " & _
                                "Decode(Opbillmast.Opc_Cacr,'R',(Decode(Nvl(Opbillmast.Sc_Code,'-'),'-',0, " & _
                                "Decode(Nvl(Patsurgery.Srn_Chiefscheme,'N'),'N',Nvl(Patsurgery.Srn_Chief,0),Nvl(Patsurgery.Srn_Chiefcopayamt,0))))) Ptpay, " & _
                                "Doctor.Doc_Regno Doc_Moh,'' Bmc_Cnt,0 Loose,'' Ins_Approvalcode, " & _
                                "Nvl(Src_Eclaimtype,3) Eclaimtype,'' Doc_Concpt,'' Dtc_Alias,Surmast.Src_Alias Seralias,Surmast.Src_Desc Servdesc, (opbillmast.Opc_Insclame)claimFormNo,initcap(doctor.doc_name)doc_name,'' Allowzero " & _
                                "From Patsurgery,Opbillmast,Doctor,Surmast " & _
                                "Where Opbillmast.Opc_Slno = Patsurgery.Chief_Opslno " & _
                                "And Doctor.Do_Code = Patsurgery.Src_Chdocode " & _
                                "And Patsurgery.Sr_Code = Surmast.Sr_Code " & _
                                "And Nvl(Patsurgery.Src_Cancel,'N') = 'N' " & _
                                "And Nvl(Opbillmast.Opn_Cancel,'N') = 'N' " & _
                                "And Opbillmast.Opc_Cacr = 'R' " & _
                                "And Opbillmast.Opc_Slno = ? " & _
                                "Union All " & _
                                "Select distinct 'SUR' Type,Sr_Slno Slno,Srd_Date InvDate,1 Qty,Patsurgery.Src_cptcode Itemdesc, Surmast.Sr_Code ItemCode,Decode(Opbillmast.Opc_Cacr,'R',(Decode(Nvl(Opbillmast.Sc_Code,'-'),'-',Nvl(Patsurgery.Srn_1Stasst,0), " & _
                                "Decode(Nvl(Patsurgery.Srn_1Stascheme,'N'),'N',0,Nvl(Patsurgery.Srn_1Stasst,0)-Nvl(Patsurgery.Srn_1Stacopayamt,0)))),0) Net, " & _
                                "Decode(Opbillmast.Opc_Cacr,'R',(Decode(Nvl(Opbillmast.Sc_Code,'-'),'-',0, " & _
                                "Decode(Nvl(Patsurgery.Srn_1Stascheme,'N'),'N',Nvl(Patsurgery.Srn_1Stasst,0),Nvl(Patsurgery.Srn_1Stacopayamt,0))))) Ptpay, " & _
                                "Doctor.Doc_Regno Doc_Moh,'' Bmc_Cnt,0 Loose,'' Ins_Approvalcode, " & _
                                "Nvl(Src_Eclaimtype,3) Eclaimtype,'' Doc_Concpt,'' Dtc_Alias,Surmast.Src_Alias Seralias,Surmast.Src_Desc Servdesc, (opbillmast.Opc_Insclame)claimFormNo,initcap(doctor.doc_name)doc_name,'' Allowzero " & _
                                "From Patsurgery,Opbillmast,Doctor,Surmast " & _
                                "Where Opbillmast.Opc_Slno = Patsurgery.D1Stasst_Opslno " & _
                                "And Doctor.Do_Code = Patsurgery.Src_1Sdocode " & _
                                "And Patsurgery.Sr_Code = Surmast.Sr_Code " & _
                                "And Nvl(Patsurgery.Src_Cancel,'N') = 'N' " & _
                                "And Nvl(Opbillmast.Opn_Cancel,'N') = 'N' " & _
                                "And Opbillmast.Opc_Cacr = 'R' " & _
                                "And Opbillmast.Opc_Slno = ? " & _
                                "Union All " & _
                                "Select distinct 'SUR' Type,Sr_Slno Slno,Srd_Date InvDate,1 Qty,Patsurgery.Src_cptcode Itemdesc, Surmast.Sr_Code ItemCode,Decode(Opbillmast.Opc_Cacr,'R',(Decode(Nvl(Opbillmast.Sc_Code,'-'),'-',Nvl(Patsurgery.Srn_2Ndasst,0), " & _
                                "Decode(Nvl(Patsurgery.Srn_2Ndascheme,'N'),'N',0,Nvl(Patsurgery.Srn_2Ndasst,0)-Nvl(Patsurgery.Srn_2Ndacopayamt,0)))),0) Net, " & _
                                "Decode(Opbillmast.Opc_Cacr,'R',(Decode(Nvl(Opbillmast.Sc_Code,'-'),'-',0, " & _
                                "Decode(Nvl(Patsurgery.Srn_2Ndascheme,'N'),'N',Nvl(Patsurgery.Srn_2Ndasst,0),Nvl(Patsurgery.Srn_2Ndacopayamt,0))))) Ptpay, " & _
                                "Doctor.Doc_Regno Doc_Moh,'' Bmc_Cnt,0 Loose,'' Ins_Approvalcode, " & _
                                "Nvl(Src_Eclaimtype,3) Eclaimtype,'' Doc_Concpt,'' Dtc_Alias,Surmast.Src_Alias Seralias,Surmast.Src_Desc Servdesc, (opbillmast.Opc_Insclame)claimFormNo,initcap(doctor.doc_name)doc_name,'' Allowzero " & _
                                "From Patsurgery,Opbillmast,Doctor,Surmast " & _
                                "Where Opbillmast.Opc_Slno = Patsurgery.D2Ndasst_Opslno " & _
                                "And Doctor.Do_Code = Patsurgery.Src_2Ndocode " & _
                                "And Patsurgery.Sr_Code = Surmast.Sr_Code " & _
                                "And Nvl(Patsurgery.Src_Cancel,'N') = 'N' " & _
                                "And Nvl(Opbillmast.Opn_Cancel,'N') = 'N' " & _
                                "And Opbillmast.Opc_Cacr = 'R' " & _
                                "And Opbillmast.Opc_Slno = ? " & _
                                "Union All " & _
                                "Select distinct 'SUR' Type,Sr_Slno Slno,Srd_Date InvDate,1 Qty,Patsurgery.Src_cptcode Itemdesc, Surmast.Sr_Code ItemCode,Decode(Opbillmast.Opc_Cacr,'R',(Decode(Nvl(Opbillmast.Sc_Code,'-'),'-',Nvl(Patsurgery.Srn_3Rdasst,0), " & _
                                "Decode(Nvl(Patsurgery.Srn_3Rdascheme,'N'),'N',0,Nvl(Patsurgery.Srn_3Rdasst,0)-Nvl(Patsurgery.Srn_3Rdaopayamt,0)))),0) Net, " & _
                                "Decode(Opbillmast.Opc_Cacr,'R',(Decode(Nvl(Opbillmast.Sc_Code,'-'),'-',0, " & _
                                "Decode(Nvl(Patsurgery.Srn_3Rdascheme,'N'),'N',Nvl(Patsurgery.Srn_3Rdasst,0),Nvl(Patsurgery.Srn_3Rdaopayamt,0))))) Ptpay, " & _
                                "Doctor.Doc_Regno Doc_Moh,'' Bmc_Cnt,0 Loose,'' Ins_Approvalcode, " & _
                                "Nvl(Src_Eclaimtype,3) Eclaimtype,'' Doc_Concpt,'' Dtc_Alias,Surmast.Src_Alias Seralias,Surmast.Src_Desc Servdesc, (opbillmast.Opc_Insclame)claimFormNo,initcap(doctor.doc_name)doc_name,'' Allowzero " & _
                                "From Patsurgery,Opbillmast,Doctor,Surmast " & _
                                "Where Opbillmast.Opc_Slno = Patsurgery.D3Rdasst_Opslno " & _
                                "And Doctor.Do_Code = Patsurgery.Src_3Rdocode " & _
                                "And Patsurgery.Sr_Code = Surmast.Sr_Code " & _
                                "And Nvl(Patsurgery.Src_Cancel,'N') = 'N' " & _
                                "And Nvl(Opbillmast.Opn_Cancel,'N') = 'N' " & _
                                "And Opbillmast.Opc_Cacr = 'R' " & _
                                "And Opbillmast.Opc_Slno = ? " & _
                                "Union All " & _
                                "Select distinct 'SUR' Type,Sr_Slno Slno,Srd_Date InvDate,1 Qty,Patsurgery.Src_cptcode Itemdesc, Surmast.Sr_Code ItemCode,Decode(Opbillmast.Opc_Cacr,'R',(Decode(Nvl(Opbillmast.Sc_Code,'-'),'-',Nvl(Patsurgery.Srn_Guest,0), " & _
                                "Decode(Nvl(Patsurgery.Srn_Guestscheme,'N'),'N',0,Nvl(Patsurgery.Srn_Guest,0)-Nvl(Patsurgery.Srn_Guestopayamt,0)))),0) Net, " & _
                                "Decode(Opbillmast.Opc_Cacr,'R',(Decode(Nvl(Opbillmast.Sc_Code,'-'),'-',0, " & _
                                "Decode(Nvl(Patsurgery.Srn_Guestscheme,'N'),'N',Nvl(Patsurgery.Srn_Guest,0),Nvl(Patsurgery.Srn_Guestopayamt,0))))) Ptpay, " & _
                                "Doctor.Doc_Regno Doc_Moh,'' Bmc_Cnt,0 Loose,'' Ins_Approvalcode, " & _
                                "Nvl(Src_Eclaimtype,3) Eclaimtype,'' Doc_Concpt,'' Dtc_Alias,Surmast.Src_Alias Seralias,Surmast.Src_Desc Servdesc, (opbillmast.Opc_Insclame)claimFormNo,initcap(doctor.doc_name)doc_name,'' Allowzero " & _
                                "From Patsurgery,Opbillmast,Doctor,Surmast " & _
                                "Where Opbillmast.Opc_Slno = Patsurgery.Guest_Opslno " & _
                                "And Doctor.Do_Code = Patsurgery.Src_Gudocode " & _
                                "And Patsurgery.Sr_Code = Surmast.Sr_Code " & _
                                "And Nvl(Patsurgery.Src_Cancel,'N') = 'N' " & _
                                "And Nvl(Opbillmast.Opn_Cancel,'N') = 'N' " & _
                                "And Opbillmast.Opc_Cacr = 'R' " & _
                                "And Opbillmast.Opc_Slno = ? " & _
                                "Union All " & _
                                "Select distinct 'SUR' Type,Sr_Slno Slno,Srd_Date InvDate,1 Qty,Patsurgery.Src_cptcode Itemdesc, Surmast.Sr_Code ItemCode,Decode(Opbillmast.Opc_Cacr,'R',(Decode(Nvl(Opbillmast.Sc_Code,'-'),'-',(Nvl(Patsurgery.Srn_Antest,0)-Nvl(Patsurgery.Srn_Antdis,0)), " & _
                                "Decode(Nvl(Patsurgery.Srn_Ant1Scheme,'N'),'N',0,(Nvl(Patsurgery.Srn_Antest,0)-Nvl(Patsurgery.Srn_Antdis,0)) - Nvl(Patsurgery.Srn_Ant1Opayamt,0)))),0) Net, " & _
                                "Decode(Opbillmast.Opc_Cacr,'R',(Decode(Nvl(Opbillmast.Sc_Code,'-'),'-',0, " & _
                                "Decode(Nvl(Patsurgery.Srn_Ant1Scheme,'N'),'N',(Nvl(Patsurgery.Srn_Antest,0)-Nvl(Patsurgery.Srn_Antdis,0)) , Nvl(Patsurgery.Srn_Ant1Opayamt,0))))) Ptpay,  " & _
                                "Doctor.Doc_Regno Doc_Moh,'' Bmc_Cnt,0 Loose,'' Ins_Approvalcode,Nvl(Src_Eclaimtype,3) Eclaimtype,'' Doc_Concpt,'' Dtc_Alias, " & _
                                "Surmast.Src_Alias Seralias,Surmast.Src_Desc Servdesc, (opbillmast.Opc_Insclame)claimFormNo,initcap(doctor.doc_name)doc_name,'' Allowzero " & _
                                "From Patsurgery,Opbillmast,Doctor,Surmast " & _
                                "Where Opbillmast.Opc_Slno = Patsurgery.Antest_Opslno " & _
                                "And Doctor.Do_Code = Patsurgery.Src_Andocode " & _
                                "And Patsurgery.Sr_Code = Surmast.Sr_Code " & _
                                "And Nvl(Patsurgery.Src_Cancel,'N') = 'N' " & _
                                "And Nvl(Opbillmast.Opn_Cancel,'N') = 'N' And Opbillmast.Opc_Cacr = 'R' " & _
                                "And Opbillmast.Opc_Slno = ? " & _
                                "Union All " & _
                                "Select distinct 'SUR' Type,Sr_Slno Slno,Srd_Date InvDate,1 Qty,Patsurgery.Src_cptcode Itemdesc, Surmast.Sr_Code ItemCode,Decode(Opbillmast.Opc_Cacr,'R',(Decode(Nvl(Opbillmast.Sc_Code,'-'),'-',Nvl(Patsurgery.Srn_Antest2,0), " & _
                                "Decode(Nvl(Patsurgery.Srn_Ant2Scheme,'N'),'N',0,Nvl(Patsurgery.Srn_Antest2,0)-Nvl(Patsurgery.Srn_Ant2Opayamt,0)))),0) Net, " & _
                                "Decode(Opbillmast.Opc_Cacr,'R',(Decode(Nvl(Opbillmast.Sc_Code,'-'),'-',0, " & _
                                "Decode(Nvl(Patsurgery.Srn_Ant2Scheme,'N'),'N',Nvl(Patsurgery.Srn_Antest2,0),Nvl(Patsurgery.Srn_Ant2Opayamt,0))))) Ptpay, " & _
                                "Doctor.Doc_Regno Doc_Moh,'' Bmc_Cnt,0 Loose,'' Ins_Approvalcode, " & _
                                "Nvl(Src_Eclaimtype,3) Eclaimtype,'' Doc_Concpt,'' Dtc_Alias,Surmast.Src_Alias Seralias,Surmast.Src_Desc Servdesc, (opbillmast.Opc_Insclame)claimFormNo,initcap(doctor.doc_name)doc_name,'' Allowzero " & _
                                "From Patsurgery,Opbillmast,Doctor,Surmast " & _
                                "Where Opbillmast.Opc_Slno = Patsurgery.Antest2_Opslno  " & _
                                "And Doctor.Do_Code = Patsurgery.Src_Andocode2 " & _
                                "And Patsurgery.Sr_Code = Surmast.Sr_Code " & _
                                "And Nvl(Patsurgery.Src_Cancel,'N') = 'N' " & _
                                "And Nvl(Opbillmast.Opn_Cancel,'N') = 'N' " & _
                                "And Opbillmast.Opc_Cacr = 'R' " & _
                                "And Opbillmast.Opc_Slno = ? " & _
                                "Union All " & _
                                "Select distinct 'SURD' Type,Patsurgery.Sr_Slno Slno,Patsurgery.Srd_Date InvDate,1 Qty,Initcap(Patsurgery.src_cptcode) Itemdesc, " & _
                                "Procategory.Pc_Code ItemCode,(Decode(Opbillmast.Opc_Cacr,'R',(Decode(Nvl(Opbillmast.Sc_Code,'-'),'-',Nvl(Patsurdetl.Srn_Amount,0)  - Nvl(Patsurdetl.Srn_Discount,0), " & _
                                "Decode(Nvl(Patsurdetl.Rpc_Scheme,'N'),'N',0,(Nvl(Patsurdetl.Srn_Amount,0)  - Nvl(Patsurdetl.Srn_Discount,0))-(Nvl(Patsurdetl.Rpn_Copayment,0))))),0)+Nvl(Patsurdetl.PSN_TOTTAXCR,0)) Net, " & _
                                "(Decode(Opbillmast.Opc_Cacr,'R',(Decode(Nvl(Opbillmast.Sc_Code,'-'),'-',0, " & _
                                "Decode(Nvl(Patsurdetl.Rpc_Scheme,'N'),'N',(Nvl(Patsurdetl.Srn_Amount,0)  - Nvl(Patsurdetl.Srn_Discount,0)),(Nvl(Patsurdetl.Rpn_Copayment,0))))))+Nvl(Patsurdetl.PSN_TOTTAXCH,0)) Ptpay, " & _
                                "Doctor.Doc_Regno Doc_Moh,'' Bmc_Cnt,0 Loose,'' Ins_Approvalcode, " & _
                                "Nvl(Pcc_Eclaimtype,3) Eclaimtype,'' Doc_Concpt,'' Dtc_Alias,Procategory.Pcc_Alias Seralias,Procategory.Pcc_Desc Servdesc, (opbillmast.Opc_Insclame)claimFormNo,initcap(doctor.doc_name)doc_name,'' Allowzero " & _
                                "From Opbillmast,Patsurgery,Patsurdetl,Procategory,Doctor " & _
                                "Where Opbillmast.Opc_Slno = Patsurdetl.Opc_Slno " & _
                                "And Patsurgery.Sr_Slno = Patsurdetl.Sr_Slno " & _
                                "And Patsurdetl.Pc_Code = Procategory.Pc_Code " & _
                                "And Doctor.Do_Code = Patsurgery.Src_Chdocode " & _
                                "And Nvl(Opbillmast.Opn_Cancel,'N') = 'N' " & _
                                "And Nvl(Patsurgery.Src_Cancel,'N') = 'N' " & _
                                "And Nvl(Patsurdetl.Src_Cancel,'N') = 'N' " & _
                                "And Opbillmast.Opc_Cacr = 'R' " & _
                                "And Opbillmast.Opc_Slno = ? " & _
                                "Union All " & _
                                "Select 'BIL' Type,Billdetl.Bmc_Slno Slno,Billdetl.Bmd_Date InvDate,0 Qty, NVl(refundbilldetl.RFC_CPTCODE,Prodescription.Cpt_Code) Itemdesc,Prodescription.Pd_Code Itemcode,(Decode(Opbillrefundmast.Roc_Cacr,'R', " & _
                                "(Decode(Nvl(Opbillmast.Sc_Code,'-'),'-',Nvl(Refundbilldetl.Rfn_Netamt,0), " & _
                                "Decode(Nvl(Refundbilldetl.Rpc_Scheme,'N'),'N',0,(Nvl(Refundbilldetl.Rfn_Netamt,0))-(Nvl(Refundbilldetl.Rpn_Rtdeduct,0))- " & _
                                "(Nvl(Refundbilldetl.Rpn_Rtcopayment,0))))),0)+Nvl(Refundbilldetl.RFN_TOTTAXCR,0)) * -1 Net, " & _
                                "(Decode(Opbillrefundmast.Roc_Cacr,'R',(Decode(Nvl(Opbillmast.Sc_Code,'-'),'-',0, " & _
                                "Decode(Nvl(Refundbilldetl.Rpc_Scheme,'N'),'N',(Nvl(Refundbilldetl.Rfn_Netamt,0)),(Nvl(Refundbilldetl.Rpn_Rtdeduct,0))+ " & _
                                "(Nvl(Refundbilldetl.Rpn_Rtcopayment,0))))))+Nvl(Refundbilldetl.RFN_TOTTAXCH,0)) * -1 Ptpay, " & _
                                "Doctor.Doc_Regno Doc_Moh,Refundbilldetl.Bmc_Cnt,0 Loose,Billdetl.Ins_Approvalcode, " & _
                                "Nvl(Pdc_Eclaimtype,3) Eclaimtype,'' Doc_Concpt,'' Dtc_Alias,Prodescription.Pdc_Alias Seralias,Nvl(refundbilldetl.RFC_SCHEMEDESC,Prodescription.Pdc_Desc) Servdesc, (opbillmast.Opc_Insclame)claimFormNo,initcap(doctor.doc_name)doc_name,Nvl(BILLDETL.BDC_ZERORATE,'N') Allowzero " & _
                                "From Opbillmast,Opbillrefundmast,Billdetl,Billmast,Refundbillmast,Refundbilldetl,Doctor,Prodescription " & _
                                "Where Opbillmast.Opc_Slno = Opbillrefundmast.Opc_Slno  " & _
                                "And Opbillrefundmast.Roc_Slno = Refundbillmast.Roc_Slno " & _
                                "And Opbillmast.Opc_Slno = Billdetl.Opc_Slno " & _
                                "And Billmast.Bmc_Slno = Billdetl.Bmc_Slno " & _
                                "And Refundbilldetl.Bmc_Slno = Billdetl.Bmc_Slno " & _
                                "And Refundbilldetl.Bmc_Cnt = Billdetl.Bmc_Cnt " & _
                                "And Refundbillmast.Rfc_Slno = Refundbilldetl.Rfc_Slno " & _
                                "And Refundbilldetl.Pd_Code = Prodescription.Pd_Code " & _
                                "And Nvl(Opbillmast.Opn_Cancel,'N') = 'N' " & _
                                "And Nvl(Billmast.Bmc_Cancel,'N') = 'N' " & _
                                "And Nvl(Refundbillmast.Rfc_Cancel,'N') = 'N' " & _
                                "And Refundbillmast.Rfc_Cacr = 'R'  " & _
                                "And Opbillrefundmast.Roc_Cacr = 'R' " & _
                                "And Decode(Nvl(Billmast.Pk_Code,'N'),'N',nvl(billdetl.BDC_REQDOCODE,Billmast.Do_Code),nvl(billdetl.BDC_REQDOCODE,Billdetl.Bmc_Do_Code))  = Doctor.Do_Code " & _
                                "And Opbillmast.Opc_Slno = ? " & _
                                "Union All " & _
                                "Select 'OPR' Type,Receiptdetl.Rpc_Slno Slno,Receiptdetl.Rpd_Date InvDate,0 Qty, NVl(Refundreceiptdetl.RFC_CPTCODE,Prodescription.Cpt_Code) Itemdesc,Prodescription.Pd_Code Itemcode,(Decode(Opbillrefundmast.Roc_Cacr,'R', " & _
                                "(Decode(Nvl(Opbillmast.Sc_Code,'-'),'-',Nvl(Refundreceiptdetl.Rpn_Groamt,0) - Nvl(Refundreceiptdetl.Rpn_Disamt,0),Decode(Nvl(Refundreceiptdetl.Rpc_Scheme,'N'),'N',0," & _
                                "(Nvl(Refundreceiptdetl.Rpn_Groamt,0) - Nvl(Refundreceiptdetl.Rpn_Disamt,0))-(Nvl(Refundreceiptdetl.Rpn_Rtdeduct,0))-(Nvl(Refundreceiptdetl.Rpn_Rtcopayment,0))))),0)+Nvl(Refundreceiptdetl.RFN_TOTTAXCR,0)) * -1 Net, " & _
                                "(Decode(Opbillrefundmast.Roc_Cacr,'R',(Decode(Nvl(Opbillmast.Sc_Code,'-'),'-',0,Decode(Nvl(Refundreceiptdetl.Rpc_Scheme,'N'),'N',(Nvl(Refundreceiptdetl.Rpn_Groamt,0) - Nvl(Refundreceiptdetl.Rpn_Disamt,0)),(Nvl(Refundreceiptdetl.Rpn_Rtdeduct,0))+(Nvl(Refundreceiptdetl.Rpn_Rtcopayment,0))))))+Nvl(Refundreceiptdetl.RFN_TOTTAXCH,0)) * -1 Ptpay, " & _
                                "Doctor.Doc_Regno Doc_Moh,'' Bmc_Cnt,0 Loose,'' Ins_Approvalcode, " & _
                                "Nvl(Pdc_Eclaimtype,3) Eclaimtype,Refundreceiptdetl.Rfc_CptCode Doc_Concpt,Doctype.Dtc_Alias,Prodescription.Pdc_Alias Seralias,Nvl(Refundreceiptdetl.RPC_SCHEMEDESC,Prodescription.Pdc_Desc) Servdesc, (opbillmast.Opc_Insclame)claimFormNo,initcap(doctor.doc_name)doc_name,Nvl(RECEIPTDETL.RPC_ZERORATE,'N') Allowzero " & _
                                "From Opbillmast,Opbillrefundmast,Receiptdetl,Refundreceiptdetl,Refundreceiptmast,Doctor,Prodescription,Doctype " & _
                                "Where Opbillmast.Opc_Slno = Opbillrefundmast.Opc_Slno " & _
                                "And Opbillrefundmast.Roc_Slno = Refundreceiptmast.Roc_Slno " & _
                                "And Opbillmast.Opc_Slno = Receiptdetl.Opc_Slno " & _
                                "And Refundreceiptdetl.Rpc_Slno = Receiptdetl.Rpc_Slno  " & _
                                "And Refundreceiptdetl.Rpc_Cnt = Receiptdetl.Rpc_Cnt " & _
                                "And Refundreceiptdetl.Pd_Code = Receiptdetl.Pd_Code " & _
                                "And Refundreceiptmast.Rfc_Slno = Refundreceiptdetl.Rfc_Slno " & _
                                "And Doctor.Do_Code = Receiptdetl.Do_Code " & _
                                "And Refundreceiptdetl.Pd_Code = Prodescription.Pd_Code " & _
                                "And Doctor.Dt_Code = Doctype.Dt_Code " & _
                                "And Nvl(Opbillmast.Opn_Cancel,'N') = 'N' " & _
                                "And Nvl(Refundreceiptmast.Rfc_Cancel,'N') = 'N' " & _
                                "And Refundreceiptmast.Rfc_Cacr = 'R' " & _
                                "And Opbillrefundmast.Roc_Cacr = 'R' " & _
                                "And Opbillmast.Opc_Slno = ? "


                ' The text goes in just after the closing parenthesis of the inline view. It
                ' therefore applies to the rows of every branch of the union, whatever their
                ' order.
                cn += ")" & strMHcode
                ' Every non-aggregated column must appear in the GROUP BY, and rows merge only
                ' when all of them match. The HAVING drops a group whose summed Net is exactly 0
                ' and whose Allowzero is 'N'. For example, a 270 charge and its -270 refund
                ' disappear, but they stay as a zero row when BDC_ZERORATE is 'Y'.
                cn += " Group By Type,Slno,InvDate,Itemdesc,Itemcode,Doc_Moh,Bmc_Cnt,Ins_Approvalcode,Eclaimtype,Seralias,Servdesc,Doc_Concpt,Dtc_Alias,claimFormNo,doc_name,Allowzero  having not  (SUM (Net) = 0 and allowzero='N')"
                ' The text is complete only at this point: Select, then From with the 19 branches
                ' in parentheses, the optional Where Exists, Group By and Having. As a trace of
                ' one charge, take an OPR row on a bill with Opc_Cacr 'R' and a non-null Sc_Code,
                ' with Rpc_Scheme 'Y', Rpn_Groamt 500, Rpn_Disamt 50, Rpn_Deduct 30, Rpn_Copayment
                ' 20 and no tax. Net is 500-50-30-20 = 400 and Ptpay is 30+20 = 50. With Sc_Code
                ' null, Net is 450 and Ptpay 0. With Rpc_Scheme 'N', Net is 0 and Ptpay 450.
                objCommand.CommandText = cn

                ' One value for each Opc_Slno condition of the union, in order
                For i As Integer = 1 To 19
                    ' OleDb binds '?' markers by position, so the "@Slno" names only label the
                    ' parameters. There must be one value per Opc_Slno marker in branch order,
                    ' which is 19 for the union above. A null Slno is sent as an empty string
                    ' rather than left unset.
                    objCommand.Parameters.AddWithValue("@Slno" & i, If(_dto.Slno, ""))
                Next
                ' This test must stay the same as the one that produced strMHcode. Both read
                ' _dto.Hosmulti; if they ever disagree, the marker count and the parameter count
                ' differ, and an unbound marker makes execution fail, so the caller gets Nothing
                ' instead of rows.
                If _dto.Hosmulti = "Y" Then
                    ' These must be added after the loop, because their markers are the last two
                    ' '?' in the statement. When Hosmulti is not "Y" there are no markers, so no
                    ' parameter is added.
                    objCommand.Parameters.AddWithValue("@MHSlno", If(_dto.Slno, ""))
                    ' The Exists subquery refers to no column of the inline view, so it is checked
                    ' once for the whole bill: either every grouped row passes or none does. For
                    ' example, with Hosmulti "Y" and an MHcode that differs from the bill's
                    ' MH_Code, the query returns an empty table rather than Nothing. To a caller
                    ' that looks the same as a bill with no remaining charges.
                    objCommand.Parameters.AddWithValue("@MHcode", If(_dto.MHcode, ""))
                End If

                ' The statement runs here. A syntax error, an unbound marker or a type mismatch
                ' each surfaces as an exception from this call, after the command text and all
                ' parameters are already in place. The reader is forward-only and tied to the open
                ' connection, so it has to be consumed before the connection closes, which the
                ' following block does.
                dr = objCommand.ExecuteReader()
                ' Using on an existing variable disposes the object that dr refers to at the start
                ' of the block. dr is not reassigned inside, so the reader that Load consumes is
                ' the one that gets closed.
                Using dr
                    ' Load takes both the columns and the rows from the reader. The table
                    ' therefore carries the aliases from the outer select, which callers read by
                    ' name. The Using block closes the reader even if Load throws.
                    dt.Load(dr)
                    ' The table is added after Load, so it arrives in the DataSet already filled.
                    ' A DataTable can belong to only one DataSet at a time; dt is created fresh on
                    ' each call, so this Add never meets a table already owned elsewhere. No
                    ' explicit table name is set here.
                    ds.Tables.Add(dt)
                End Using
                ' The enclosing Using also disposes the connection on the exception path. This
                ' explicit Close only ends the connection sooner on success.
                objConnection.Close()

                ' Load has already copied every row into dt, so disposing the command and
                ' connection when the Using ends does not touch the returned data. As an example
                ' of netting, a BIL charge with Qty 2, rate 250, discount 50, deduct 30 and
                ' copayment 20 gives Net 400 and Ptpay 50. Its refund with Rfn_Netamt 200,
                ' Rtdeduct 20 and Rtcopayment 30 gives Net -150, Ptpay -50 and Qty 0. When all
                ' grouping columns agree, the returned row shows Net 250, Ptpay 0 and Qty 2.
                Return ds

            Catch ex As Exception
                ' Every failure is logged with the class, method and request URL, and is then
                ' swallowed.
                _appSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
                ' The exception does not reach the caller. A caller must test for Nothing before
                ' reading Tables(0), and must not treat Nothing as an empty bill.
                Return Nothing

            End Try
        End Using

    End Function

End Class
