' Reads the line items of one bill for one insurer whose insurer credit is not yet fully settled,
' and returns them as a DataTable. The method doubles quotes in both inputs, picks one of five
' Oracle SQL texts by mode, and builds that text by concatenation. Each text unions positive
' charge rows with negated refund, return and collection rows, then sums them per item so that
' only outstanding amounts remain. The query runs through OleDb on a connection string from
' AppSettings, and the reader is loaded into the table. Any exception is logged through
' AppSettings and turns into Nothing, and Finally disposes the command and connection on every
' path.
Imports System.Data.OleDb
Imports Cylaza.Sysatro.CAS.CoreDBAccessObjects
Partial Public Class InsuranceDAL
    'Proc
    Public Function GetProcedureMarking(ByVal mode As String, ByVal bmcSlno As String, ByVal cuCode As String)
        ' Lists a bill's line items that still carry a positive insurer credit. The bill is
        ' identified by bmcSlno and the insurer by cuCode. mode selects which billing module
        ' bmcSlno belongs to: BIL, PBL, OPR, OPC or IPC. The returned table has the columns Sl,
        ' Type, Billno, Billdate, Item, Pd_Code, Pc_Code, Dorder, Slno and Credit. It holds one
        ' row per surviving group, with Credit always greater than 0, and is empty when nothing is
        ' still owed. On any failure the method returns Nothing.
        Dim dbTrans As OleDbTransaction
        ' Declared before the Try so that the Catch block can still reach it for logging, because
        ' a variable declared inside Try is out of scope in Catch. Its constructor runs outside
        ' the exception handler, so a failure while creating it reaches the caller directly
        ' instead of being logged and turned into Nothing.
        Dim objAppSettings As New AppSettings()
        ' The connection and the command are both created empty outside the Try. Finally therefore
        ' always has both objects to dispose, even when reading the connection string or opening
        ' the connection throws.
        Dim dbCon As New OleDbConnection()
        ' The command gets its connection only after Open succeeds, and its text only after a mode
        ' branch has run. ExecuteReader therefore sees an open connection and the single statement
        ' built for the chosen mode.
        Dim dbCmd As New OleDbCommand()
        ' Each mode branch assigns the complete statement in one concatenation, and nothing
        ' appends to sql afterwards, so editing one mode's text cannot change another mode's
        ' query. Within a branch, every Union All part must keep the same nine columns in the same
        ' order (Type, Billno, Billdate, Item, Pd_Code, Pc_Code, Dorder, Slno, Credit), because
        ' Union All matches columns by position and not by name.
        Dim sql As String = ""
        ' This table is only returned from the success path. The catch path returns Nothing, so a
        ' partly filled table is never handed back.
        Dim proc As New DataTable
        Dim errMsg As String = ""
        Dim LCMD As String = ""
        ' Everything from reading the connection string to loading the table sits inside this Try.
        ' The caller gets either a fully loaded table or Nothing, and every kind of failure in
        ' these steps takes the same Catch path, whatever its exception type.
        Try
            ' The connection string comes from AppSettings. The same object writes the error log
            ' in the catch block.
            dbCon.ConnectionString = objAppSettings.GetConnectionString()
            ' If opening the connection fails, control goes to the catch block and the method
            ' returns Nothing. The Finally block still disposes the command and the connection.
            dbCon.Open()
            ' The command runs without a transaction, which is enough because every mode issues
            ' one read-only Select. The connection must already be open at this point, since
            ' ExecuteReader throws on a closed connection.
            dbCmd.Connection = dbCon
            ' Each single quote is doubled. A quote inside the value then becomes a literal quote
            ' character within the '...' literals the queries are built from, instead of ending
            ' the literal early. This must run before any query text is built, and bmcSlno is
            ' treated the same way below.
            cuCode = Replace(cuCode, "'", "''")
            ' bmcSlno is embedded in every branch of every query, including the collection
            ' branches matched on Moduleslno. It needs the same quote doubling as cuCode.
            bmcSlno = Replace(bmcSlno, "'", "''")
            ' Only BIL, PBL, OPR, OPC and IPC build a query, and the comparison is case-sensitive.
            ' Any other mode leaves sql empty. Executing an empty CommandText throws, so the catch
            ' below logs it and the method returns Nothing rather than an empty table.
            If mode = "BIL" Then
                ' BIL mode. Three kinds of row are summed per line item. Bill detail charges count
                ' as positive. Refunds against this bill are multiplied by -1. Amounts already
                ' collected in Recpcollectionprocdetls (Modules 'BIL', Pd_Code present) are also
                ' multiplied by -1. Credit rule, also used by the other modes: when the master's
                ' Sc_Code is null (Nvl turns it into '-'), the whole net amount counts. When
                ' Sc_Code is set, a line counts only if its own Rpc_Scheme is set, and then it is
                ' net less copayment less deduction. Example: net 1000, copayment 100, deduction
                ' 50 gives 1000 with no Sc_Code, 850 under a scheme, and 0 when Rpc_Scheme is
                ' null. The outer Group By nets charges against refunds and collections, and
                ' Having Sum(Credit) > 0 keeps only what is still owed. So 1000 − 200 refunded −
                ' 300 collected = 500 is listed, while 1000 − 1000 = 0 is dropped.
                sql = "Select Row_Number() Over (Partition By 1 Order By Dorder,Pd_Code) Sl, Type,Billno,Billdate,Item,Nvl(Pd_Code,'N') Pd_Code,Pc_Code,Dorder,Slno,Sum(Credit) Credit " & _
                "From ( Select 'BIL' Type,Billdetl.Bm_No Billno,Billdetl.Bmd_Date Billdate,Initcap(Pdc_Desc) Item, Billdetl.Pd_Code,Procategory.Pc_Code,Decode(Procategory.Pcc_Type,'L',1,'O',2,'R',3,'V',4,'D',5,6) Dorder, " & _
                "Billdetl.Bmc_Slno Slno,Decode(Nvl(Billmast.Sc_Code,'-'),'-',(Nvl(Billdetl.Bmn_Netamt,0)), " & _
                "Decode(Nvl(Billdetl.Rpc_Scheme,'N'),'N',0,(Nvl(Billdetl.Bmn_Netamt,0))-(Nvl(Billdetl.Rpn_Copayment,0))-(Nvl(Billdetl.Bmn_Deduct,0)))) Credit " & _
                "From Billmast,Billdetl,Prodescription,Progroup,Procategory " & _
                "Where Billmast.Bmc_Slno = Billdetl.Bmc_Slno " & _
                "And Billdetl.Pd_Code = Prodescription.Pd_Code " & _
                "And Prodescription.Pg_Code = Progroup.Pg_Code " & _
                "And Progroup.Pc_Code = Procategory.Pc_Code " & _
                "And Billmast.Bmc_Cacr = 'R' " & _
                "And Billmast.Cu_Code = '" & cuCode & "' " & _
                "And Billmast.Bmc_Slno = '" & bmcSlno & "' " & _
                "And Nvl(Billmast.Bmc_Cancel,'N') = 'N' " & _
                "And Nvl(Billdetl.Bmc_Cancel,'N') = 'N' " & _
                "Union All " & _
                "Select 'BIL' Type,Billmast.Bm_No Billno,Billmast.Bmd_Date Billdate,Initcap(Pdc_Desc) Item, Refundbilldetl.Pd_Code,Procategory.Pc_Code,Decode(Procategory.Pcc_Type,'L',1,'O',2,'R',3,'V',4,'D',5,6) Dorder, " & _
                "Billmast.Bmc_Slno Slno,Decode(Nvl(Billmast.Sc_Code,'-'),'-',Nvl(Refundbilldetl.Rfn_Netamt,0), " & _
                "Decode(Nvl(Refundbilldetl.Rpc_Scheme,'N'),'N',0,(Nvl(Refundbilldetl.Rfn_Netamt,0))-(Nvl(Refundbilldetl.Rpn_Rtcopayment,0))-(Nvl(Refundbilldetl.Rpn_Rtdeduct,0)))) * -1 Credit " & _
                "From Billmast,Refundbillmast,Refundbilldetl,Prodescription,Progroup,Procategory Where Billmast.Bmc_Slno = Refundbilldetl.Bmc_Slno And Refundbillmast.Rfc_Slno = Refundbilldetl.Rfc_Slno And " & _
                "Refundbilldetl.Pd_Code = Prodescription.Pd_Code And Prodescription.Pg_Code = Progroup.Pg_Code And Progroup.Pc_Code = Procategory.Pc_Code And Billmast.Bmc_Cacr = 'R' And " & _
                "Refundbillmast.Rfc_Cacr = 'R' And Billmast.Cu_Code = '" & cuCode & "' And Refundbillmast.Rfc_Cu_Code = '" & cuCode & "' And Billmast.Bmc_Slno = '" & bmcSlno & "' And " & _
                "Nvl(Billmast.Bmc_Cancel,'N') = 'N' And Nvl(Refundbillmast.Rfc_Cancel,'N') = 'N' And Nvl(Refundbilldetl.Rfc_Cancel,'N') = 'N' " & _
                "Union All " & _
                "Select Serialcode Type,Billno,Billdate,Initcap(Prodescription.Pdc_Desc) Item,Recpcollectionprocdetls.Pd_Code, Recpcollectionprocdetls.Pc_Code,Decode(Procategory.Pcc_Type,'L',1,'O',2,'R',3,'V',4,'D',5,6) Dorder, " & _
                "Serialno Slno,Nvl(Recpcollectionprocdetls.Rpn_Amount,0) * -1 Credit From Recpcollectionprocdetls,Prodescription,Procategory Where Recpcollectionprocdetls.Pd_Code = Prodescription.Pd_Code " & _
                "And Recpcollectionprocdetls.Pc_Code = Procategory.Pc_Code And Recpcollectionprocdetls.Pd_Code Is Not Null And Nvl(Recpcollectionprocdetls.Rcc_Cancel,'N') = 'N' " & _
                "And Recpcollectionprocdetls.Moduleslno = '" & bmcSlno & "' And Recpcollectionprocdetls.Modules = 'BIL' ) Group By Type,Billno,Billdate,Item,Pd_Code,Pc_Code,Dorder,Slno Having Sum(Credit) > 0"
            ElseIf mode = "PBL" Then
                ' PBL mode, pharmacy. Rows are per bill, not per product, so Pd_Code is null
                ' (returned as 'N') and Dorder is always 6. Pc_Code and Item come from
                ' Ipparam.Ipc_Phcode when Bmc_Ipop is 'IP', and from vw_Opparam.Opc_Medccode when
                ' it is 'OP'. Any other Bmc_Ipop gives a null Pc_Code and Item. Under a scheme,
                ' credit is the amount less copayment, with no deduction term. Returns (Mretdetl)
                ' are matched to the sold line on Bmc_Slno, It_Code, Itc_Docno, Itc_Doctype and
                ' Itc_Slno, and are negated after discount and copayment. Example: return 300,
                ' discount 30, copayment 20 gives −250 under a scheme, or −270 with no Sc_Code.
                ' Only collections with a null Pd_Code and Modules 'PBL' are subtracted. Both
                ' parameter sources are joined on MH_CODE, so each charge row appears once for
                ' every matching pair of Ipparam and vw_Opparam rows.
                sql = "Select Row_Number() Over (Partition By 1 Order By Dorder,Pd_Code) Sl, Type,Billno,Billdate,Item,Nvl(Pd_Code,'N') Pd_Code,Pc_Code,Dorder,Slno,Sum(Credit) Credit From ( " & _
                "Select 'PBL' Type,Pbilldetl.Bm_No Billno,Pbilldetl.Bmd_Date Billdate, (Select Initcap(Pcc_Desc) From Procategory Where Pc_Code=Decode(Pbillmast.Bmc_Ipop,'IP',Ipparam.Ipc_Phcode,'OP',vw_Opparam.Opc_Medccode)) Item, " & _
                "Null Pd_Code,Decode(Pbillmast.Bmc_Ipop,'IP',Ipparam.Ipc_Phcode,'OP',vw_Opparam.Opc_Medccode) Pc_Code, 6 Dorder,Pbillmast.Bmc_Slno Slno, Decode(Nvl(Pbillmast.Sc_Code,'-'),'-',Nvl(Pbilldetl.Bdn_Amount,0), " & _
                "Decode(Nvl(Pbilldetl.Rpc_Scheme,'N'),'N',0,(Nvl(Pbilldetl.Bdn_Amount,0))-(Nvl(Pbilldetl.Rpn_Copayment,0)))) Credit From Pbillmast,Pbilldetl,Ipparam,vw_opparam " & _
                "Where Pbillmast.Bmc_Slno = Pbilldetl.Bmc_Slno And Pbillmast.Bmc_Cacr = 'R' And Pbillmast.Cu_Code = '" & cuCode & "' And Pbillmast.MH_CODE = vw_opparam.MH_CODE And Pbillmast.MH_CODE = Ipparam.MH_CODE And " & _
                "Pbillmast.Bmc_Slno = '" & bmcSlno & "' And Nvl(Pbilldetl.Bdc_Cancel,'N') = 'N' And Nvl(Pbillmast.Bmc_Cancel,'N') = 'N' " & _
                "Union All " & _
                "Select 'PBL' Type,Pbilldetl.Bm_No Billno,Pbilldetl.Bmd_Date Billdate, (Select Initcap(Pcc_Desc) From Procategory Where Pc_Code=Decode(Pbillmast.Bmc_Ipop,'IP',Ipparam.Ipc_Phcode,'OP',vw_Opparam.Opc_Medccode)) Item, " & _
                "Null Pd_Code,Decode(Pbillmast.Bmc_Ipop,'IP',Ipparam.Ipc_Phcode,'OP',vw_Opparam.Opc_Medccode) Pc_Code, 6 Dorder,Pbilldetl.Bmc_Slno Slno, Decode(Nvl(Pbillmast.Sc_Code,'-'),'-',Nvl(Mretdetl.Mrn_Amount,0)-Nvl(Mretdetl.Mrn_Disamt,0)," & _
                "Decode(Nvl(Mretdetl.Rpc_Scheme,'N'),'N',0, (Nvl(Mretdetl.Mrn_Amount,0)-Nvl(Mretdetl.Mrn_Disamt,0))-(Nvl(Mretdetl.Rpn_Rtcopayment,0)))) * -1 Credit " & _
                "From Pbillmast,Pbilldetl,Mretdetl,Mretmast,Ipparam,vw_Opparam Where Pbillmast.Bmc_Slno = Pbilldetl.Bmc_Slno And Pbilldetl.Bmc_Slno = Mretdetl.Bmc_Slno And Pbilldetl.It_Code = Mretdetl.It_Code And Pbilldetl.Itc_Docno = Mretdetl.Itc_Docno And " & _
                "Pbilldetl.Itc_Doctype = Mretdetl.Itc_Doctype And Pbilldetl.Itc_Slno = Mretdetl.Itc_Slno And Mretdetl.Mrc_Slno = Mretmast.Mrc_Slno And Pbillmast.Bmc_Cacr = 'R' And Mretmast.Mrc_Cacr = 'R' And Nvl(Pbilldetl.Bdc_Cancel,'N') = 'N' And " & _
                "Nvl(Pbillmast.Bmc_Cancel,'N') = 'N' And Nvl(Mretmast.Mrc_Cancel,'N') = 'N' And Nvl(Mretdetl.Mrc_Cancel,'N') = 'N' And Pbillmast.Cu_Code = '" & cuCode & "' And Mretmast.Cu_Code = '" & cuCode & "' And Pbillmast.Bmc_Slno = '" & bmcSlno & "' And " & _
                "Pbillmast.MH_CODE = vw_opparam.MH_CODE And Pbillmast.MH_CODE = Ipparam.MH_CODE Union All Select Serialcode Type,Billno,Billdate,Initcap(Procategory.Pcc_Desc) Item,Recpcollectionprocdetls.Pd_Code, " & _
                "Recpcollectionprocdetls.Pc_Code,Decode(Procategory.Pcc_Type,'L',1,'O',2,'R',3,'V',4,'D',5,6) Dorder, " & _
                "Serialno Slno,Nvl(Recpcollectionprocdetls.Rpn_Amount,0) * -1 Credit From Recpcollectionprocdetls,Procategory Where Recpcollectionprocdetls.Pc_Code = Procategory.Pc_Code " & _
                "And Recpcollectionprocdetls.Pd_Code Is Null And Nvl(Recpcollectionprocdetls.Rcc_Cancel,'N') = 'N' And Recpcollectionprocdetls.Moduleslno = '" & bmcSlno & "' " & _
                "And Recpcollectionprocdetls.Modules = 'PBL' ) Group By Type,Billno,Billdate,Item,Pd_Code,Pc_Code,Dorder,Slno Having Sum(Credit) > 0"
            ElseIf mode = "OPR" Then
                ' OPR mode, keyed on the receipt Receiptmast.Rpc_Slno. A refund is matched to its
                ' receipt line on Rpc_Slno, Pd_Code and Rpc_Cnt together, so a refund row offsets
                ' only that exact line. Under a scheme, both deduction and copayment are
                ' subtracted, on the receipt and on the refund. Example: receipt net 600, deduct
                ' 60, copay 40 gives 500. A matching refund of net 600 with return deduct 60 and
                ' return copay 40 gives −500, so the group sums to 0 and is dropped. Only
                ' collections with Modules 'OPR' and a Pd_Code are subtracted.
                sql = "Select Row_Number() Over (Partition By 1 Order By Dorder,Pd_Code) Sl, Type,Billno,Billdate,Item,Nvl(Pd_Code,'N') Pd_Code,Pc_Code,Dorder,Slno,Sum(Credit) Credit From ( " & _
                "Select 'OPR' Type,Receiptdetl.Rp_No Billno,Receiptdetl.Rpd_Date Billdate,Initcap(Pdc_Desc) Item, Receiptdetl.Pd_Code,Procategory.Pc_Code,Decode(Procategory.Pcc_Type,'L',1,'O',2,'R',3,'V',4,'D',5,6) Dorder, " & _
                "Receiptdetl.Rpc_Slno Slno,Decode(Nvl(Receiptmast.Sc_Code,'-'),'-',Nvl(Receiptdetl.Rpn_Netamt,0),Decode(Nvl(Receiptdetl.Rpc_Scheme,'N'),'N',0, " & _
                "(Nvl(Receiptdetl.Rpn_Netamt,0))-(Nvl(Receiptdetl.Rpn_Deduct,0))-(Nvl(Receiptdetl.Rpn_Copayment,0)))) Credit " & _
                "From Receiptmast,Receiptdetl,Procategory,Progroup,Prodescription " & _
                "Where Receiptmast.Rpc_Slno = Receiptdetl.Rpc_Slno " & _
                "And Receiptdetl.Pd_Code = Prodescription.Pd_Code " & _
                "And Prodescription.Pg_Code = Progroup.Pg_Code " & _
                "And Progroup.Pc_Code = Procategory.Pc_Code " & _
                "And Receiptmast.Rpc_Cacr = 'R' " & _
                "And Receiptmast.Cu_Code = '" & cuCode & "' " & _
                "And Nvl(Receiptmast.Rpc_Cancel,'N') = 'N' " & _
                "And Nvl(Receiptdetl.Rpc_Cancel,'N') = 'N' " & _
                "And Receiptmast.Rpc_Slno = '" & bmcSlno & "' " & _
                "Union All " & _
                "Select 'OPR' Type,Receiptdetl.Rp_No Billno,Receiptdetl.Rpd_Date Billdate,Initcap(Pdc_Desc) Item, Refundreceiptdetl.Pd_Code,Procategory.Pc_Code,Decode(Procategory.Pcc_Type,'L',1,'O',2,'R',3,'V',4,'D',5,6) Dorder, " & _
                "Receiptdetl.Rpc_Slno Slno,Decode(Nvl(Receiptmast.Sc_Code,'-'),'-',Nvl(Refundreceiptdetl.Rpn_Netamt,0), " & _
                "Decode(Nvl(Refundreceiptdetl.Rpc_Scheme,'N'),'N',0,(Nvl(Refundreceiptdetl.Rpn_Netamt,0))- " & _
                "(Nvl(Refundreceiptdetl.Rpn_Rtdeduct,0))-(Nvl(Refundreceiptdetl.Rpn_Rtcopayment,0)))) * -1 Credit " & _
                "From Receiptmast,Receiptdetl,Refundreceiptmast,Refundreceiptdetl,Prodescription,Progroup,Procategory " & _
                "Where Receiptmast.Rpc_Slno = Receiptdetl.Rpc_Slno " & _
                "And Refundreceiptmast.Rfc_Slno = Refundreceiptdetl.Rfc_Slno " & _
                "And Receiptdetl.Rpc_Slno = Refundreceiptdetl.Rpc_Slno " & _
                "And Receiptdetl.Pd_Code = Refundreceiptdetl.Pd_Code " & _
                "And Receiptdetl.Rpc_Cnt = Refundreceiptdetl.Rpc_Cnt " & _
                "And Refundreceiptdetl.Pd_Code = Prodescription.Pd_Code " & _
                "And Prodescription.Pg_Code = Progroup.Pg_Code " & _
                "And Progroup.Pc_Code = Procategory.Pc_Code " & _
                "And Receiptmast.Rpc_Cacr = 'R' " & _
                "And Refundreceiptmast.Rfc_Cacr = 'R' " & _
                "And Nvl(Receiptmast.Rpc_Cancel,'N') = 'N' And Nvl(Receiptdetl.Rpc_Cancel,'N') = 'N' " & _
                "And Nvl(Refundreceiptmast.Rfc_Cancel,'N') = 'N' And Nvl(Refundreceiptdetl.Rfc_Cancel,'N') = 'N' " & _
                "And Receiptmast.Cu_Code = '" & cuCode & "' And Refundreceiptmast.Rfc_Cu_Code = '" & cuCode & "' And " & _
                "Receiptmast.Rpc_Slno = '" & bmcSlno & "' " & _
                "Union All " & _
                "Select Serialcode Type,Billno,Billdate,Initcap(Prodescription.Pdc_Desc) Item,Recpcollectionprocdetls.Pd_Code, Recpcollectionprocdetls.Pc_Code,Decode(Procategory.Pcc_Type,'L',1,'O',2,'R',3,'V',4,'D',5,6) Dorder, " & _
                "Serialno Slno,Nvl(Recpcollectionprocdetls.Rpn_Amount,0) * -1 Credit From Recpcollectionprocdetls,Prodescription,Procategory " & _
                "Where Recpcollectionprocdetls.Pd_Code = Prodescription.Pd_Code " & _
                "And Recpcollectionprocdetls.Pc_Code = Procategory.Pc_Code And Recpcollectionprocdetls.Pd_Code Is Not Null And Nvl(Recpcollectionprocdetls.Rcc_Cancel,'N') = 'N' " & _
                "And Recpcollectionprocdetls.Moduleslno = '" & bmcSlno & "' And Recpcollectionprocdetls.Modules = 'OPR' ) " & _
                "Group By Type,Billno,Billdate,Item,Pd_Code,Pc_Code,Dorder,Slno Having Sum(Credit) > 0"
            ElseIf mode = "OPC" Then
                ' OPC mode, keyed on Opbillmast.Opc_Slno. Opbillmast.Sc_Code decides the credit
                ' rule for every charge except pharmacy sales, which use Pbillmast.Sc_Code. Nine
                ' surgery components come from Patsurgery, each joined on its own Opslno column to
                ' a vw_Opparam category. The (+) outer join on Procategory keeps a row with null
                ' Item and Dorder 6 when that category is missing. Operation, theater and first
                ' anesthetist fees subtract a discount, while the others do not. Example:
                ' operation 5000, discount 500 and copay 300 give 4500, or 4200 under a scheme.
                ' Receipts, bills and pharmacy bills with Cacr 'O' add their lines, and their
                ' refunds and returns are negated.
                sql = "Select Row_Number() Over (Partition By 1 Order By Dorder,Pd_Code) Sl, Type,Billno,Billdate,Item,Nvl(Pd_Code,'N') Pd_Code,Pc_Code,Dorder,Slno,Sum(Credit) Credit From ( " & _
                "Select 'SUG' Type,Null Billno,Patsurgery.Srd_Date Billdate, Initcap(Procategory.Pcc_Desc) Item, " & _
                "Null Pd_Code,vw_Opparam.Opc_Oper Pc_Code,Decode(Procategory.Pcc_Type,'L',1,'O',2,'R',3,'V',4,'D',5,6) Dorder, Patsurgery.Sr_Slno Slno,Decode(Nvl(Opbillmast.Sc_Code,'-'),'-', Nvl(Srn_Operation,0)-Nvl(Patsurgery.Srn_Operdis,0),Decode(Nvl(Patsurgery.Srn_Operscheme,'N'),'N',0, " & _
                "(Nvl(Srn_Operation,0))-Nvl(Patsurgery.Srn_Operdis,0)-Nvl(Patsurgery.Srn_Opercopayamt,0))) Credit From Opbillmast,Patsurgery,vw_Opparam,Procategory Where Opbillmast.Opc_Slno = Patsurgery.Operation_Opslno " & _
                "And vw_Opparam.Opc_Oper = Procategory.Pc_Code(+) And Nvl(Opbillmast.Opn_Cancel,'N') = 'N' " & _
                "And Nvl(Patsurgery.Src_Cancel,'N') = 'N' And Opbillmast.Opc_Cacr = 'R' And Opbillmast.Cu_Code = '" & cuCode & "' And Opbillmast.Opc_Slno = '" & bmcSlno & "' And Opbillmast.MH_CODE = vw_opparam.MH_CODE " & _
                "Union All " & _
                "Select 'SUG' Type,Null Billno,Patsurgery.Srd_Date Billdate, Initcap(Procategory.Pcc_Desc) Item, Null Pd_Code,vw_Opparam.Opc_Ther Pc_Code,Decode(Procategory.Pcc_Type,'L',1,'O',2,'R',3,'V',4,'D',5,6) Dorder, Patsurgery.Sr_Slno Slno," & _
                "Decode(Nvl(Opbillmast.Sc_Code,'-'),'-',Nvl(Srn_Theater,0)-Nvl(Patsurgery.Srn_Theardis,0), Decode(Nvl(Patsurgery.Srn_Therscheme,'N'),'N',0,(Nvl(Srn_Theater,0))-Nvl(Patsurgery.Srn_Theardis,0)-Nvl(Patsurgery.Srn_Thercopayamt,0))) " & _
                "Credit From Opbillmast,Patsurgery,vw_Opparam,Procategory " & _
                "Where Opbillmast.Opc_Slno = Patsurgery.Theater_Opslno " & _
                "And vw_Opparam.Opc_Ther = Procategory.Pc_Code(+) " & _
                "And Nvl(Opbillmast.Opn_Cancel,'N') = 'N' And Nvl(Patsurgery.Src_Cancel,'N') = 'N' " & _
                "And Opbillmast.Opc_Cacr = 'R' And Opbillmast.Cu_Code = '" & cuCode & "' And Opbillmast.Opc_Slno = '" & bmcSlno & "' " & _
                "And Opbillmast.MH_CODE = vw_opparam.MH_CODE " & _
                "Union All Select 'SUG' Type,Null Billno,Patsurgery.Srd_Date Billdate, Initcap(Procategory.Pcc_Desc) Item, Null Pd_Code,vw_Opparam.Opc_Chief Pc_Code,Decode(Procategory.Pcc_Type,'L',1,'O',2,'R',3,'V',4,'D',5,6) Dorder, Patsurgery.Sr_Slno Slno," & _
                "Decode(Nvl(Opbillmast.Sc_Code,'-'),'-',Nvl(Patsurgery.Srn_Chief,0), Decode(Nvl(Patsurgery.Srn_Chiefscheme,'N'),'N',0,Nvl(Patsurgery.Srn_Chief,0)-Nvl(Patsurgery.Srn_Chiefcopayamt,0))) Credit " & _
                "From Opbillmast,Patsurgery,vw_Opparam,Procategory " & _
                "Where Opbillmast.Opc_Slno = Patsurgery.Chief_Opslno " & _
                "And vw_Opparam.Opc_Chief = Procategory.Pc_Code(+) " & _
                "And Nvl(Opbillmast.Opn_Cancel,'N') = 'N' And Nvl(Patsurgery.Src_Cancel,'N') = 'N' " & _
                "And Opbillmast.Opc_Cacr = 'R' And Opbillmast.Cu_Code = '" & cuCode & "' And Opbillmast.Opc_Slno = '" & bmcSlno & "' " & _
                "And Opbillmast.MH_CODE = vw_opparam.MH_CODE " & _
                "Union All Select 'SUG' Billtype,Null Billno,Patsurgery.Srd_Date Billdate, Initcap(Procategory.Pcc_Desc) Item, Null Pd_Code,vw_Opparam.Opc_1Stasst Pc_Code,Decode(Procategory.Pcc_Type,'L',1,'O',2,'R',3,'V',4,'D',5,6) Dorder, Patsurgery.Sr_Slno Slno," & _
                "Decode(Nvl(Opbillmast.Sc_Code,'-'),'-',Nvl(Patsurgery.Srn_1Stasst,0), Decode(Nvl(Patsurgery.Srn_1Stascheme,'N'),'N',0,Nvl(Patsurgery.Srn_1Stasst,0)-Nvl(Patsurgery.Srn_1Stacopayamt,0))) Credit " & _
                "From Opbillmast,Patsurgery,vw_Opparam,Procategory " & _
                "Where Opbillmast.Opc_Slno = Patsurgery.D1Stasst_Opslno " & _
                "And vw_Opparam.Opc_1Stasst = Procategory.Pc_Code(+) " & _
                "And Nvl(Opbillmast.Opn_Cancel,'N') = 'N' And Nvl(Patsurgery.Src_Cancel,'N') = 'N' " & _
                "And Opbillmast.Opc_Cacr = 'R' And Opbillmast.Cu_Code = '" & cuCode & "' And Opbillmast.Opc_Slno = '" & bmcSlno & "' " & _
                "And Opbillmast.MH_CODE = vw_opparam.MH_CODE " & _
                "Union All Select 'SUG' Type,Null Billno,Patsurgery.Srd_Date Billdate, Initcap(Procategory.Pcc_Desc) Item, Null Pd_Code,vw_Opparam.Opc_2Ndasst Pc_Code,Decode(Procategory.Pcc_Type,'L',1,'O',2,'R',3,'V',4,'D',5,6) Dorder, Patsurgery.Sr_Slno Slno," & _
                "Decode(Nvl(Opbillmast.Sc_Code,'-'),'-',Nvl(Patsurgery.Srn_2Ndasst,0), Decode(Nvl(Patsurgery.Srn_2Ndascheme,'N'),'N',0,Nvl(Patsurgery.Srn_2Ndasst,0)-Nvl(Patsurgery.Srn_2Ndacopayamt,0))) Credit " & _
                "From Opbillmast,Patsurgery,vw_Opparam,Procategory " & _
                "Where Opbillmast.Opc_Slno = Patsurgery.D2Ndasst_Opslno " & _
                "And vw_Opparam.Opc_2Ndasst = Procategory.Pc_Code(+) " & _
                "And Nvl(Opbillmast.Opn_Cancel,'N') = 'N' And Nvl(Patsurgery.Src_Cancel,'N') = 'N' " & _
                "And Opbillmast.Opc_Cacr = 'R' And Opbillmast.Cu_Code = '" & cuCode & "' And Opbillmast.Opc_Slno = '" & bmcSlno & "' " & _
                "And Opbillmast.MH_CODE = vw_opparam.MH_CODE " & _
                "Union All Select 'SUG' Type,Null Billno,Patsurgery.Srd_Date Billdate, Initcap(Procategory.Pcc_Desc) Item, Null Pd_Code,vw_Opparam.Opc_3Rdasst Pc_Code,Decode(Procategory.Pcc_Type,'L',1,'O',2,'R',3,'V',4,'D',5,6) Dorder, Patsurgery.Sr_Slno Slno," & _
                "Decode(Nvl(Opbillmast.Sc_Code,'-'),'-',Nvl(Patsurgery.Srn_3Rdasst,0), Decode(Nvl(Patsurgery.Srn_3Rdascheme,'N'),'N',0,Nvl(Patsurgery.Srn_3Rdasst,0)-Nvl(Patsurgery.Srn_3Rdaopayamt,0))) Credit " & _
                "From Opbillmast,Patsurgery,vw_Opparam,Procategory " & _
                "Where Opbillmast.Opc_Slno = Patsurgery.D3Rdasst_Opslno " & _
                "And vw_Opparam.Opc_3Rdasst = Procategory.Pc_Code(+) " & _
                "And Nvl(Opbillmast.Opn_Cancel,'N') = 'N' And Nvl(Patsurgery.Src_Cancel,'N') = 'N' " & _
                "And Opbillmast.Opc_Cacr = 'R' And Opbillmast.Cu_Code = '" & cuCode & "' And Opbillmast.Opc_Slno = '" & bmcSlno & "' " & _
                "And Opbillmast.MH_CODE = vw_opparam.MH_CODE " & _
                "Union All Select 'SUG' Type,Null Billno,Patsurgery.Srd_Date Billdate, Initcap(Procategory.Pcc_Desc) Item, Null Pd_Code,vw_Opparam.Opc_Guest Pc_Code,Decode(Procategory.Pcc_Type,'L',1,'O',2,'R',3,'V',4,'D',5,6) Dorder, Patsurgery.Sr_Slno Slno," & _
                "Decode(Nvl(Opbillmast.Sc_Code,'-'),'-',Nvl(Patsurgery.Srn_Guest,0), Decode(Nvl(Patsurgery.Srn_Guestscheme,'N'),'N',0,Nvl(Patsurgery.Srn_Guest,0)-Nvl(Patsurgery.Srn_Guestopayamt,0))) Credit " & _
                "From Opbillmast,Patsurgery,vw_Opparam,Procategory Where Opbillmast.Opc_Slno = Patsurgery.Guest_Opslno And vw_Opparam.Opc_Guest = Procategory.Pc_Code(+) " & _
                "And Nvl(Opbillmast.Opn_Cancel,'N') = 'N' And Nvl(Patsurgery.Src_Cancel,'N') = 'N' And Opbillmast.Opc_Cacr = 'R' And Opbillmast.Cu_Code = '" & cuCode & "' " & _
                "And Opbillmast.Opc_Slno = '" & bmcSlno & "' And Opbillmast.MH_CODE = vw_opparam.MH_CODE " & _
                "Union All Select 'SUG' Type,Null Billno,Patsurgery.Srd_Date Billdate, Initcap(Procategory.Pcc_Desc) Item, Null Pd_Code,vw_Opparam.Opc_Anest Pc_Code,Decode(Procategory.Pcc_Type,'L',1,'O',2,'R',3,'V',4,'D',5,6) Dorder, Patsurgery.Sr_Slno Slno," & _
                "Decode(Nvl(Opbillmast.Sc_Code,'-'),'-',(Nvl(Patsurgery.Srn_Antest,0)-Nvl(Patsurgery.Srn_Antdis,0)), " & _
                "Decode(Nvl(Patsurgery.Srn_Ant1Scheme,'N'),'N',0,(Nvl(Patsurgery.Srn_Antest,0)-Nvl(Patsurgery.Srn_Antdis,0)) - Nvl(Patsurgery.Srn_Ant1Opayamt,0))) Credit " & _
                "From Opbillmast,Patsurgery,vw_Opparam,Procategory " & _
                "Where Opbillmast.Opc_Slno = Patsurgery.Antest_Opslno " & _
                "And vw_Opparam.Opc_Anest = Procategory.Pc_Code(+) " & _
                "And Nvl(Opbillmast.Opn_Cancel,'N') = 'N' And Nvl(Patsurgery.Src_Cancel,'N') = 'N' " & _
                "And Opbillmast.Opc_Cacr = 'R' And Opbillmast.Cu_Code = '" & cuCode & "' And Opbillmast.Opc_Slno = '" & bmcSlno & "' " & _
                "And Opbillmast.MH_CODE = vw_opparam.MH_CODE " & _
                "Union All Select 'SUG' Type,Null Billno,Patsurgery.Srd_Date Billdate, Initcap(Procategory.Pcc_Desc) Item, Null Pd_Code,vw_Opparam.Opc_Anest2 Pc_Code,Decode(Procategory.Pcc_Type,'L',1,'O',2,'R',3,'V',4,'D',5,6) Dorder, Patsurgery.Sr_Slno Slno," & _
                "Decode(Nvl(Opbillmast.Sc_Code,'-'),'-',Nvl(Patsurgery.Srn_Antest2,0), Decode(Nvl(Patsurgery.Srn_Ant2Scheme,'N'),'N',0,Nvl(Patsurgery.Srn_Antest2,0)-Nvl(Patsurgery.Srn_Ant2Opayamt,0))) Credit " & _
                "From Opbillmast,Patsurgery,vw_Opparam,Procategory " & _
                "Where Opbillmast.Opc_Slno =  Patsurgery.Antest2_Opslno " & _
                "And vw_Opparam.Opc_Anest2 = Procategory.Pc_Code(+) " & _
                "And Nvl(Opbillmast.Opn_Cancel,'N') = 'N' And Nvl(Patsurgery.Src_Cancel,'N') = 'N' " & _
                "And Opbillmast.Opc_Cacr = 'R' And Opbillmast.Cu_Code = '" & cuCode & "' And Opbillmast.Opc_Slno = '" & bmcSlno & "' " & _
                "And Opbillmast.MH_CODE = vw_opparam.MH_CODE " & _
                "Union All Select 'SUG' Type,Null Billno,Patsurother.Srd_Date Billdate,Initcap(Pdc_Desc) Item, Patsurother.Pd_Code,Procategory.Pc_Code,Decode(Procategory.Pcc_Type,'L',1,'O',2,'R',3,'V',4,'D',5,6) Dorder, Patsurother.Sr_Slno Slno," & _
                "Decode(Nvl(Opbillmast.Sc_Code,'-'),'-',Nvl(Patsurother.Pdn_Amount,0), Decode(Nvl(Patsurother.Rpc_Scheme,'N'),'N',0,(Nvl(Patsurother.Pdn_Amount,0))-(Nvl(Patsurother.Rpn_Copayment,0)))) Credit " & _
                "From Opbillmast,Patsurgery,Patsurother,Prodescription,Progroup,Procategory " & _
                "Where Opbillmast.Opc_Slno = Patsurother.Opc_Slno " & _
                "And Patsurother.Sr_Slno = Patsurgery.Sr_Slno " & _
                "And Patsurother.Pd_Code = Prodescription.Pd_Code " & _
                "And Prodescription.Pg_Code = Progroup.Pg_Code " & _
                "And Progroup.Pc_Code = Procategory.Pc_Code(+) " & _
                "And Nvl(Opbillmast.Opn_Cancel,'N') = 'N' And Nvl(Patsurgery.Src_Cancel,'N') = 'N' And Nvl(Patsurother.Src_Cancel,'N') = 'N' " & _
                "And Opbillmast.Opc_Cacr = 'R' And Opbillmast.Cu_Code = '" & cuCode & "' And Opbillmast.Opc_Slno = '" & bmcSlno & "' " & _
                "Union All Select 'SUG' Type,Null Billno,Patsurdetl.Srd_Date Billdate,Initcap(Procategory.Pcc_Desc) Item, Null Pd_Code,Patsurdetl.Pc_Code,Decode(Procategory.Pcc_Type,'L',1,'O',2,'R',3,'V',4,'D',5,6) Dorder, Patsurdetl.Sr_Slno Slno,Decode(Nvl(Opbillmast.Sc_Code,'-'),'-',Nvl(Patsurdetl.Srn_Amount,0) - Nvl(Patsurdetl.Srn_Discount,0), Decode(Nvl(Patsurdetl.Rpc_Scheme,'N'),'N',0,(Nvl(Patsurdetl.Srn_Amount,0) - Nvl(Patsurdetl.Srn_Discount,0))-(Nvl(Patsurdetl.Rpn_Copayment,0)))) Credit " & _
                "From Opbillmast,Patsurgery,Patsurdetl,Procategory " & _
                "Where Opbillmast.Opc_Slno = Patsurdetl.Opc_Slno " & _
                "And Patsurdetl.Sr_Slno = Patsurgery.Sr_Slno " & _
                "And Patsurdetl.Pc_Code = Procategory.Pc_Code " & _
                "And Nvl(Opbillmast.Opn_Cancel,'N') = 'N' And Nvl(Patsurgery.Src_Cancel,'N') = 'N' " & _
                "And Nvl(Patsurdetl.Src_Cancel,'N') = 'N' " & _
                "And Opbillmast.Opc_Cacr = 'R' And Opbillmast.Cu_Code = '" & cuCode & "' And Opbillmast.Opc_Slno = '" & bmcSlno & "' " & _
                "Union All " & _
                "Select 'REG' Type,Receiptdetl.Rp_No Billno,Receiptdetl.Rpd_Date Billdate,Initcap(Prodescription.Pdc_Desc) Item, Receiptdetl.Pd_Code,Procategory.Pc_Code,Decode(Procategory.Pcc_Type,'L',1,'O',2,'R',3,'V',4,'D',5,6) Dorder, " & _
                "Receiptdetl.Rpc_Slno Slno,Decode(Nvl(Opbillmast.Sc_Code,'-'),'-',Nvl(Receiptdetl.Rpn_Groamt,0) - Nvl(Receiptdetl.Rpn_Disamt,0),Decode(Nvl(Receiptdetl.Rpc_Scheme,'N'),'N',0, " & _
                "(Nvl(Receiptdetl.Rpn_Groamt,0) - Nvl(Receiptdetl.Rpn_Disamt,0))-(Nvl(Receiptdetl.Rpn_Deduct,0))-(Nvl(Receiptdetl.Rpn_Copayment,0)))) Credit " & _
                "From Opbillmast,Receiptmast,Receiptdetl,Prodescription,Progroup,Procategory " & _
                "Where Opbillmast.Opc_Slno = Receiptdetl.Opc_Slno " & _
                "And Receiptdetl.Rpc_Slno = Receiptmast.Rpc_Slno " & _
                "And Receiptdetl.Pd_Code = Prodescription.Pd_Code " & _
                "And Prodescription.Pg_Code = Progroup.Pg_Code " & _
                "And Progroup.Pc_Code = Procategory.Pc_Code " & _
                "And Nvl(Receiptdetl.Rpc_Cancel,'N') = 'N' " & _
                "And Nvl(Receiptmast.Rpc_Cancel,'N') = 'N' And Nvl(Opbillmast.Opn_Cancel,'N') = 'N' " & _
                "And Receiptmast.Rpc_Cacr = 'O' And Opbillmast.Opc_Cacr = 'R' " & _
                "And Opbillmast.Cu_Code = '" & cuCode & "' And Opbillmast.Opc_Slno = '" & bmcSlno & "' " & _
                "Union All " & _
                "Select 'REG' Type,Receiptdetl.Rp_No Billno,Receiptdetl.Rpd_Date Billdate,Initcap(Prodescription.Pdc_Desc) Item, Refundreceiptdetl.Pd_Code,Procategory.Pc_Code,Decode(Procategory.Pcc_Type,'L',1,'O',2,'R',3,'V',4,'D',5,6) Dorder, Receiptdetl.Rpc_Slno Slno," & _
                "Decode(Nvl(Opbillmast.Sc_Code,'-'),'-',Nvl(Refundreceiptdetl.Rpn_Groamt,0) - Nvl(Refundreceiptdetl.Rpn_Disamt,0), Decode(Nvl(Refundreceiptdetl.Rpc_Scheme,'N'),'N',0,(Nvl(Refundreceiptdetl.Rpn_Groamt,0) - Nvl(Refundreceiptdetl.Rpn_Disamt,0))- (Nvl(Refundreceiptdetl.Rpn_Rtdeduct,0))-(Nvl(Refundreceiptdetl.Rpn_Rtcopayment,0)))) * -1 " & _
                "Credit From Opbillmast,Receiptdetl,Receiptmast,Refundreceiptdetl,Prodescription,Progroup,Procategory " & _
                "Where Opbillmast.Opc_Slno = Receiptdetl.Opc_Slno " & _
                "And Receiptdetl.Rpc_Slno = Receiptmast.Rpc_Slno " & _
                "And Receiptdetl.Rpc_Slno = Refundreceiptdetl.Rpc_Slno " & _
                "And Receiptdetl.Rpc_Cnt = Refundreceiptdetl.Rpc_Cnt " & _
                "And Receiptdetl.Pd_Code = Refundreceiptdetl.Pd_Code " & _
                "And Refundreceiptdetl.Pd_Code = Prodescription.Pd_Code " & _
                "And Prodescription.Pg_Code = Progroup.Pg_Code " & _
                "And Progroup.Pc_Code = Procategory.Pc_Code " & _
                "And Nvl(Opbillmast.Opn_Cancel,'N') = 'N' And Nvl(Receiptdetl.Rpc_Cancel,'N') = 'N' And Nvl(Receiptmast.Rpc_Cancel,'N') = 'N' And Nvl(Refundreceiptdetl.Rfc_Cancel,'N') = 'N' " & _
                "And Opbillmast.Opc_Cacr = 'R' And Receiptmast.Rpc_Cacr = 'O' " & _
                "And Opbillmast.Cu_Code = '" & cuCode & "' And Opbillmast.Opc_Slno = '" & bmcSlno & "' " & _
                "Union All " & _
                "Select 'BIL' Type,Billdetl.Bm_No Billno,Billdetl.Bmd_Date Billdate,Initcap(Prodescription.Pdc_Desc) Item, Billdetl.Pd_Code,Procategory.Pc_Code,Decode(Procategory.Pcc_Type,'L',1,'O',2,'R',3,'V',4,'D',5,6) Dorder, " & _
                "Billdetl.Bmc_Slno Slno,Decode(Nvl(Opbillmast.Sc_Code,'-'),'-',(Nvl(Billdetl.Pdn_Qty,0) * Nvl(Billdetl.Pdn_Rate,0)) - Nvl(Billdetl.Bmn_Disamt,0), " & _
                "Decode(Nvl(Billdetl.Rpc_Scheme,'N'),'N',0,((Nvl(Billdetl.Pdn_Qty,0) * Nvl(Billdetl.Pdn_Rate,0)) - Nvl(Billdetl.Bmn_Disamt,0))-(Nvl(Billdetl.Rpn_Copayment,0)))) Credit " & _
                "From Opbillmast,Billdetl,Billmast,Prodescription,Progroup,Procategory " & _
                "Where Opbillmast.Opc_Slno = Billdetl.Opc_Slno " & _
                "And Billdetl.Bmc_Slno = Billmast.Bmc_Slno " & _
                "And Billdetl.Pd_Code = Prodescription.Pd_Code " & _
                "And Prodescription.Pg_Code = Progroup.Pg_Code " & _
                "And Progroup.Pc_Code = Procategory.Pc_Code " & _
                "And Nvl(Opbillmast.Opn_Cancel,'N') = 'N' And Nvl(Billdetl.Bmc_Cancel,'N') = 'N' And Nvl(Billmast.Bmc_Cancel,'N') = 'N' " & _
                "And Billmast.Bmc_Cacr = 'O' And Opbillmast.Opc_Cacr = 'R' " & _
                "And Opbillmast.Cu_Code = '" & cuCode & "' And Opbillmast.Opc_Slno = '" & bmcSlno & "' " & _
                "Union All " & _
                "Select 'BIL' Type,Billdetl.Bm_No Billno,Billdetl.Bmd_Date Billdate,Initcap(Prodescription.Pdc_Desc) Item, Refundbilldetl.Pd_Code,Procategory.Pc_Code,Decode(Procategory.Pcc_Type,'L',1,'O',2,'R',3,'V',4,'D',5,6) Dorder, Billdetl.Bmc_Slno Slno," & _
                "Decode(Nvl(Opbillmast.Sc_Code,'-'),'-',Nvl(Refundbilldetl.Rfn_Netamt,0), Decode(Nvl(Refundbilldetl.Rpc_Scheme,'N'),'N',0,(Nvl(Refundbilldetl.Rfn_Netamt,0))-(Nvl(Refundbilldetl.Rpn_Rtcopayment,0)))) * -1 Credit " & _
                "From Opbillmast,Billdetl,Billmast,Refundbilldetl,Prodescription,Progroup,Procategory " & _
                "Where Opbillmast.Opc_Slno = Billdetl.Opc_Slno " & _
                "And Billdetl.Bmc_Slno = Billmast.Bmc_Slno " & _
                "And Billdetl.Bmc_Slno = Refundbilldetl.Bmc_Slno " & _
                "And Billdetl.Bmc_Cnt = Refundbilldetl.Bmc_Cnt " & _
                "And Billdetl.Pd_Code = Refundbilldetl.Pd_Code " & _
                "And Refundbilldetl.Pd_Code = Prodescription.Pd_Code " & _
                "And Prodescription.Pg_Code = Progroup.Pg_Code " & _
                "And Progroup.Pc_Code = Procategory.Pc_Code " & _
                "And Nvl(Opbillmast.Opn_Cancel,'N') = 'N' And Nvl(Billdetl.Bmc_Cancel,'N' ) = 'N' And Nvl(Billmast.Bmc_Cancel,'N') = 'N' " & _
                "And Opbillmast.Opc_Cacr = 'R' And Billmast.Bmc_Cacr = 'O' " & _
                "And Opbillmast.Cu_Code = '" & cuCode & "' And Opbillmast.Opc_Slno = '" & bmcSlno & "' " & _
                "Union All Select 'PBL' Type,Pbilldetl.Bm_No Billno,Pbilldetl.Bmd_Date Billdate, (Select Initcap(Pcc_Desc) From Procategory Where Pc_Code=Opc_Medccode) Item, " & _
                "Null Pd_Code,vw_Opparam.Opc_Medccode Pc_Code,6 Dorder, Pbilldetl.Bmc_Slno Slno,Decode(Nvl(Pbillmast.Sc_Code,'-'),'-',Nvl(Pbilldetl.Bdn_Amount,0), " & _
                "Decode(Nvl(Pbilldetl.Rpc_Scheme,'N'),'N',0,(Nvl(Pbilldetl.Bdn_Amount,0))-(Nvl(Pbilldetl.Rpn_Copayment,0)))) Credit " & _
                "From Opbillmast,Pbillmast,Pbilldetl,vw_Opparam Where Opbillmast.Opc_Slno = Pbilldetl.Opc_Slno " & _
                "And Pbilldetl.Bmc_Slno = Pbillmast.Bmc_Slno And Nvl(Opbillmast.Opn_Cancel,'N') = 'N' " & _
                "And Nvl(Pbillmast.Bmc_Cancel,'N') = 'N' And Nvl(Pbilldetl.Bdc_Cancel,'N') = 'N' And Opbillmast.Opc_Cacr = 'R' " & _
                "And Pbillmast.Bmc_Cacr = 'O' And Opbillmast.Cu_Code = '" & cuCode & "' And Opbillmast.Opc_Slno = '" & bmcSlno & "' And Opbillmast.MH_CODE = vw_opparam.MH_CODE " & _
                "Union All Select 'PBL' Type,Pbilldetl.Bm_No Billno,Pbilldetl.Bmd_Date, (Select Initcap(Pcc_Desc) From Procategory Where Pc_Code=Opc_Medccode) Item, Null Pd_Code,vw_Opparam.Opc_Medccode Pc_Code,6 Dorder, Pbilldetl.Bmc_Slno Slno," & _
                "Decode(Nvl(Opbillmast.Sc_Code,'-'),'-',Nvl(Mretdetl.Mrn_Amount,0)-Nvl(Mretdetl.Mrn_Disamt,0),Decode(Nvl(Mretdetl.Rpc_Scheme,'N'),'N',0, (Nvl(Mretdetl.Mrn_Amount,0)-Nvl(Mretdetl.Mrn_Disamt,0))-(Nvl(Mretdetl.Rpn_Rtcopayment,0)))) * -1 Credit " & _
                "From Opbillmast,Pbilldetl,Pbillmast,Mretdetl,vw_Opparam " & _
                "Where Opbillmast.Opc_Slno = Pbilldetl.Opc_Slno And Pbilldetl.Bmc_Slno = Pbillmast.Bmc_Slno And Pbilldetl.Bmc_Slno = Mretdetl.Bmc_Slno " & _
                "And Pbilldetl.It_Code = Mretdetl.It_Code And Pbilldetl.Itc_Docno = Mretdetl.Itc_Docno And Pbilldetl.Itc_Doctype = Mretdetl.Itc_Doctype And Pbilldetl.Itc_Slno = Mretdetl.Itc_Slno And Nvl(Opbillmast.Opn_Cancel,'N') = 'N' " & _
                "And Nvl(Pbilldetl.Bdc_Cancel,'N') = 'N' And Nvl(Pbillmast.Bmc_Cancel,'N') = 'N' And Nvl(Mretdetl.Mrc_Cancel,'N') = 'N' And Opbillmast.Opc_Cacr = 'R' " & _
                "And Pbillmast.Bmc_Cacr = 'O' And Opbillmast.Cu_Code = '" & cuCode & "' And Opbillmast.Opc_Slno = '" & bmcSlno & "' And Opbillmast.MH_CODE = vw_opparam.MH_CODE " & _
                "Union All Select Serialcode Type,Billno,Billdate,Initcap(Prodescription.Pdc_Desc) Item,Recpcollectionprocdetls.Pd_Code, Recpcollectionprocdetls.Pc_Code,Decode(Procategory.Pcc_Type,'L',1,'O',2,'R',3,'V',4,'D',5,6) Dorder, " & _
                "Serialno Slno,Nvl(Recpcollectionprocdetls.Rpn_Amount,0) * -1 Credit From Recpcollectionprocdetls,Prodescription,Procategory " & _
                "Where Recpcollectionprocdetls.Pd_Code = Prodescription.Pd_Code " & _
                "And Recpcollectionprocdetls.Pc_Code = Procategory.Pc_Code And Recpcollectionprocdetls.Pd_Code Is Not Null And Nvl(Recpcollectionprocdetls.Rcc_Cancel,'N') = 'N' " & _
                "And Recpcollectionprocdetls.Moduleslno = '" & bmcSlno & "' And Recpcollectionprocdetls.Modules = 'OPC' Union All Select Serialcode Type,Billno,Billdate,Initcap(Procategory.Pcc_Desc) Item,Recpcollectionprocdetls.Pd_Code, " & _
                "Recpcollectionprocdetls.Pc_Code,Decode(Procategory.Pcc_Type,'L',1,'O',2,'R',3,'V',4,'D',5,6) Dorder, Serialno Slno,Nvl(Recpcollectionprocdetls.Rpn_Amount,0) * -1 Credit From Recpcollectionprocdetls,Procategory " & _
                "Where Recpcollectionprocdetls.Pc_Code = Procategory.Pc_Code And Recpcollectionprocdetls.Pd_Code Is Null And Nvl(Recpcollectionprocdetls.Rcc_Cancel,'N') = 'N' " & _
                "And Recpcollectionprocdetls.Moduleslno = '" & bmcSlno & "' And Recpcollectionprocdetls.Modules = 'OPC' ) Group By Type,Billno,Billdate,Item,Pd_Code,Pc_Code,Dorder,Slno Having Sum(Credit) > 0"
            ElseIf mode = "IPC" Then
                ' IPC mode, keyed on Disbillmast.Dmc_Slno, with Ipadmiss.Sc_Code deciding every
                ' scheme test. Charges come from services, visits, room rent, nursing, surgery
                ' components, canteen, and bills and pharmacy bills with Cacr 'I'. Room rent is
                ' first summed per Rm_Slno and category as rate times days less discount, with
                ' copay taken from Disbilldetl. For example, 800 × 3 − 100 = 2300, or 2100 under a
                ' scheme with copay 200, and a zero net drops out in the inner Having. Nursing and
                ' canteen count only without Sc_Code and are otherwise 0. Iprefunditemdetl credits
                ' are negated and selected by Ric_Type BIL, PHY, ROM, SUG or SVR.
                sql = "Select Row_Number() Over (Partition By 1 Order By Dorder,Pd_Code) Sl, Type,Billno,Billdate,Item,Nvl(Pd_Code,'N') Pd_Code,Pc_Code,Dorder,Slno,Sum(Credit) Credit " & _
                "From ( Select 'SVR' Type,Null Billno,Patservice.Svd_Date Billdate,Initcap(Prodescription.Pdc_Desc) Item, Patservice.Pd_Code,Procategory.Pc_Code,Decode(Procategory.Pcc_Type,'L',1,'O',2,'R',3,'V',4,'D',5,6) Dorder, " & _
                "Patservice.Sv_Slno Slno,Decode( Nvl(Ipadmiss.Sc_Code,'-'),'-',(Nvl(Patservice.Svn_Qty,0)* Nvl(Patservice.Svn_Rate,0))- " & _
                "Nvl(Patservice.Svn_Disamt,0),Decode(Nvl(Patservice.Rpc_Scheme,'N'),'N',0, " & _
                "(Nvl(Patservice.Svn_Qty,0) * Nvl(Patservice.Svn_Rate,0))- Nvl(Patservice.Svn_Disamt,0) -Nvl(Patservice.Ip_Copayment,0))) Credit " & _
                "From Disbillmast,Patservice,Ipadmiss,Prodescription,Progroup,Procategory " & _
                "Where Disbillmast.Dmc_Slno = Patservice.Dmc_Slno " & _
                "And Disbillmast.Ip_No = Ipadmiss.Ip_No " & _
                "And Patservice.Pd_Code = Prodescription.Pd_Code " & _
                "And Prodescription.Pg_Code = Progroup.Pg_Code " & _
                "And Progroup.Pc_Code = Procategory.Pc_Code " & _
                "And Nvl(Disbillmast.Dmc_Cancel,'N') = 'N' " & _
                "And Nvl(Patservice.Svc_Cancel,'N') = 'N' " & _
                "And Disbillmast.Dmc_Cacr = 'R' " & _
                "And Disbillmast.Cu_Code = '" & cuCode & "' " & _
                "And Disbillmast.Dmc_Slno = '" & bmcSlno & "' " & _
                "Union All " & _
                "Select 'VIS' Type,Null Billno,Patvisit.Vsd_Date Billdate, Initcap(Procategory.Pcc_Desc) Item, " & _
                "Null Pd_Code,Ipparam.Ipc_Vscode Pc_Code,Decode(Procategory.Pcc_Type,'L',1,'O',2,'R',3,'V',4,'D',5,6) Dorder, Patvisit.Vs_Slno Slno," & _
                "Decode(Nvl(Ipadmiss.Sc_Code,'-'),'-',(Nvl(Patvisit.Vsn_Rate,0) - Nvl(Patvisit.Vsn_Disamt,0)), " & _
                "Decode(Nvl(Patvisit.Rpc_Scheme,'N'),'N',0,(Nvl(Patvisit.Vsn_Rate,0)) - Nvl(Patvisit.Vsn_Disamt,0) - Nvl(Patvisit.Vsn_Copayment,0))) Credit " & _
                "From Disbillmast,Patvisit,Ipadmiss,Ipparam,Procategory Where Disbillmast.Dmc_Slno = Patvisit.Dmc_Slno " & _
                "And Disbillmast.Ip_No = Ipadmiss.Ip_No And ipadmiss.IPC_MHCODE = Ipparam.MH_CODE And Ipparam.Ipc_Vscode = Procategory.Pc_Code(+) And Nvl(Disbillmast.Dmc_Cancel,'N') = 'N' " & _
                "And Nvl(Patvisit.Vsc_Cancel,'N') = 'N' And Disbillmast.Dmc_Cacr = 'R' And Disbillmast.Cu_Code = '" & cuCode & "' And Disbillmast.Dmc_Slno = '" & bmcSlno & "' " & _
                "Union All " & _
                "Select 'ROM' Type,Null Billno,Null Billdate,Item,Null Pd_Code,Pc_Code,Decode(Pcc_Type,'L',1,'O',2,'R',3,'V',4,'D',5,6) Dorder, Rm_Slno Slno," & _
                "Decode(Nvl(Sc_Code,'-'),'-',Netamt,Decode(Nvl(Rpc_Scheme,'N'),'N',0,(Netamt)-(Copay))) Credit " & _
                "From ( Select Disrmrentdetl.Rm_Slno,Initcap(Procategory.Pcc_Desc) Item,Disrmrentdetl.Pc_Code, Sum(Nvl(Disrmrentdetl.Rdn_Disamt,0)) Discount,Sum((Nvl(Disrmrentdetl.Rdn_Amount,0) * Nvl(Disrmrentdetl.Rdn_Days,0)) - Nvl(Disrmrentdetl.Rdn_Disamt,0)) Netamt, " & _
                "0 Deduct,(Select Sum(Nvl(Disbilldetl.Rpn_Copayment,0)) From Disbilldetl Where Dmc_Slno = Disbillmast.Dmc_Slno And Pc_Code = Disrmrentdetl.Pc_Code)  " & _
                "Copay,Ipadmiss.Sc_Code,Disrmrentdetl.Rpc_Scheme,Procategory.Pcc_Type From Disbillmast,Disrmrentdetl,Procategory,Ipadmiss " & _
                "Where Disbillmast.Dmc_Slno = Disrmrentdetl.Dmc_Slno And Disbillmast.Ip_No = Ipadmiss.Ip_No " & _
                "And Disrmrentdetl.Pc_Code = Procategory.Pc_Code And Nvl(Disbillmast.Dmc_Cancel,'N') = 'N' And Disbillmast.Dmc_Cacr = 'R' And Disbillmast.Cu_Code = '" & cuCode & "' And Disbillmast.Dmc_Slno = '" & bmcSlno & "' " & _
                "Group By Disbillmast.Dmc_Slno,Disrmrentdetl.Rm_Slno,Initcap(Procategory.Pcc_Desc),Disrmrentdetl.Pc_Code, Ipadmiss.Sc_Code,Disrmrentdetl.Rpc_Scheme,Procategory.Pcc_Type " & _
                "Having Sum((Nvl(Disrmrentdetl.Rdn_Amount,0) * Nvl(Disrmrentdetl.Rdn_Days,0)) - Nvl(Disrmrentdetl.Rdn_Disamt,0))  <> 0 ) " & _
                "Union All " & _
                "Select 'NUR' Type,Null Billno,Null Billdate, Initcap(Procategory.Pcc_Desc) Item, " & _
                "Null Pd_Code,Ipparam.Ipc_Nucode Pc_Code,Decode(Pcc_Type,'L',1,'O',2,'R',3,'V',4,'D',5,6) Dorder, Disbillmast.Dmc_Slno Slno," & _
                "Decode(Nvl(Ipadmiss.Sc_Code,'-'),'-', Nvl(Disroomdetl.Drn_Nuramt,0) * Nvl(Disroomdetl.Drn_Days,0),0) Credit " & _
                "From Disbillmast,Disroomdetl,Ipadmiss,Ipparam,Procategory Where Disbillmast.Dmc_Slno = Disroomdetl.Dmc_Slno " & _
                "And Disbillmast.Ip_No = Ipadmiss.Ip_No And Ipparam.Ipc_Nucode = Procategory.Pc_Code " & _
                "And ipadmiss.IPC_MHCODE = Ipparam.MH_CODE " & _
                "And Nvl(Disbillmast.Dmc_Cancel,'N') = 'N' " & _
                "And Nvl(Disroomdetl.Dmc_Cancel,'N') = 'N' " & _
                "And Disbillmast.Dmc_Cacr = 'R' " & _
                "And Disbillmast.Cu_Code = '" & cuCode & "' " & _
                "And Disbillmast.Dmc_Slno = '" & bmcSlno & "' " & _
                "Union All " & _
                "Select 'SUG' Type,Null Billno,Patsurgery.Srd_Date Billdate, Initcap(Procategory.Pcc_Desc) Item, Null Pd_Code,Ipparam.Ipc_Oper Pc_Code,Decode(Procategory.Pcc_Type,'L',1,'O',2,'R',3,'V',4,'D',5,6) Dorder, Patsurgery.Sr_Slno Slno,Decode(Nvl(Ipadmiss.Sc_Code,'-'),'-', " & _
                "Nvl(Srn_Operation,0)-Nvl(Patsurgery.Srn_Operdis,0),Decode(Nvl(Patsurgery.Srn_Operscheme,'N'),'N',0, " & _
                "(Nvl(Srn_Operation,0))-Nvl(Patsurgery.Srn_Operdis,0)-Nvl(Patsurgery.Srn_Opercopayamt,0))) Credit From Disbillmast,Patsurgery,Ipadmiss,Ipparam,Procategory Where Disbillmast.Dmc_Slno = Patsurgery.Dmc_Slno " & _
                "And Disbillmast.Ip_No = Ipadmiss.Ip_No And Ipparam.Ipc_Oper = Procategory.Pc_Code(+) " & _
                "And ipadmiss.IPC_MHCODE = Ipparam.MH_CODE " & _
                "And ipadmiss.IPC_MHCODE = Ipparam.MH_CODE " & _
                "And Nvl(Disbillmast.Dmc_Cancel,'N') = 'N' And Nvl(Patsurgery.Src_Cancel,'N') = 'N' " & _
                "And Disbillmast.Dmc_Cacr = 'R' And Disbillmast.Cu_Code = '" & cuCode & "' And Disbillmast.Dmc_Slno = '" & bmcSlno & "' " & _
                "Union All Select 'SUG' Type,Null Billno,Patsurgery.Srd_Date Billdate, Initcap(Procategory.Pcc_Desc) Item, Null Pd_Code,Ipparam.Ipc_Ther Pc_Code,Decode(Procategory.Pcc_Type,'L',1,'O',2,'R',3,'V',4,'D',5,6) Dorder, Patsurgery.Sr_Slno Slno," & _
                "Decode(Nvl(Ipadmiss.Sc_Code,'-'),'-',Nvl(Srn_Theater,0)-Nvl(Patsurgery.Srn_Theardis,0), Decode(Nvl(Patsurgery.Srn_Therscheme,'N'),'N',0,(Nvl(Srn_Theater,0))-Nvl(Patsurgery.Srn_Theardis,0)-Nvl(Patsurgery.Srn_Thercopayamt,0))) Credit From Disbillmast,Patsurgery,Ipadmiss,Ipparam,Procategory Where Disbillmast.Dmc_Slno = Patsurgery.Dmc_Slno " & _
                "And Disbillmast.Ip_No = Ipadmiss.Ip_No And Ipparam.Ipc_Ther = Procategory.Pc_Code(+) " & _
                "And ipadmiss.IPC_MHCODE = Ipparam.MH_CODE " & _
                "And Nvl(Disbillmast.Dmc_Cancel,'N') = 'N' " & _
                "And Nvl(Patsurgery.Src_Cancel,'N') = 'N' " & _
                "And Disbillmast.Dmc_Cacr = 'R' And Disbillmast.Cu_Code = '" & cuCode & "' And Disbillmast.Dmc_Slno = '" & bmcSlno & "' " & _
                "Union All Select 'SUG' Type,Null Billno,Patsurgery.Srd_Date Billdate, Initcap(Procategory.Pcc_Desc) Item, Null Pd_Code,Ipparam.Ipc_Chief Pc_Code,Decode(Procategory.Pcc_Type,'L',1,'O',2,'R',3,'V',4,'D',5,6) Dorder, Patsurgery.Sr_Slno Slno," & _
                "Decode(Nvl(Ipadmiss.Sc_Code,'-'),'-',Nvl(Patsurgery.Srn_Chief,0), Decode(Nvl(Patsurgery.Srn_Chiefscheme,'N'),'N',0,Nvl(Patsurgery.Srn_Chief,0)-Nvl(Patsurgery.Srn_Chiefcopayamt,0))) Credit From Disbillmast,Patsurgery,Ipadmiss,Ipparam,Procategory Where Disbillmast.Dmc_Slno = Patsurgery.Dmc_Slno " & _
                "And Disbillmast.Ip_No = Ipadmiss.Ip_No And Ipparam.Ipc_Chief = Procategory.Pc_Code(+) " & _
                "And ipadmiss.IPC_MHCODE = Ipparam.MH_CODE " & _
                "And Nvl(Disbillmast.Dmc_Cancel,'N') = 'N' " & _
                "And Nvl(Patsurgery.Src_Cancel,'N') = 'N' " & _
                "And Disbillmast.Dmc_Cacr = 'R' And Disbillmast.Cu_Code = '" & cuCode & "' And Disbillmast.Dmc_Slno = '" & bmcSlno & "' " & _
                "Union All Select 'SUG' Billtype,Null Billno,Patsurgery.Srd_Date Billdate, Initcap(Procategory.Pcc_Desc) Item, Null Pd_Code,Ipparam.Ipc_1Stasst Pc_Code,Decode(Procategory.Pcc_Type,'L',1,'O',2,'R',3,'V',4,'D',5,6) Dorder, Patsurgery.Sr_Slno Slno," & _
                "Decode(Nvl(Ipadmiss.Sc_Code,'-'),'-',Nvl(Patsurgery.Srn_1Stasst,0), Decode(Nvl(Patsurgery.Srn_1Stascheme,'N'),'N',0,Nvl(Patsurgery.Srn_1Stasst,0)-Nvl(Patsurgery.Srn_1Stacopayamt,0))) Credit From Disbillmast,Patsurgery,Ipadmiss,Ipparam,Procategory Where Disbillmast.Dmc_Slno = Patsurgery.Dmc_Slno " & _
                "And Disbillmast.Ip_No = Ipadmiss.Ip_No " & _
                "And Ipparam.Ipc_1Stasst = Procategory.Pc_Code(+) " & _
                "And ipadmiss.IPC_MHCODE = Ipparam.MH_CODE " & _
                "And Nvl(Disbillmast.Dmc_Cancel,'N') = 'N' And Nvl(Patsurgery.Src_Cancel,'N') = 'N' And Disbillmast.Dmc_Cacr = 'R' " & _
                "And Disbillmast.Cu_Code = '" & cuCode & "' And Disbillmast.Dmc_Slno = '" & bmcSlno & "' " & _
                "Union All Select 'SUG' Type,Null Billno,Patsurgery.Srd_Date Billdate, Initcap(Procategory.Pcc_Desc) Item, Null Pd_Code,Ipparam.Ipc_2Ndasst Pc_Code,Decode(Procategory.Pcc_Type,'L',1,'O',2,'R',3,'V',4,'D',5,6) Dorder, Patsurgery.Sr_Slno Slno," & _
                "Decode(Nvl(Ipadmiss.Sc_Code,'-'),'-',Nvl(Patsurgery.Srn_2Ndasst,0), Decode(Nvl(Patsurgery.Srn_2Ndascheme,'N'),'N',0,Nvl(Patsurgery.Srn_2Ndasst,0)-Nvl(Patsurgery.Srn_2Ndacopayamt,0))) Credit From Disbillmast,Patsurgery,Ipadmiss,Ipparam,Procategory Where Disbillmast.Dmc_Slno = Patsurgery.Dmc_Slno " & _
                "And Disbillmast.Ip_No = Ipadmiss.Ip_No And Ipparam.Ipc_2Ndasst = Procategory.Pc_Code(+) " & _
                "And ipadmiss.IPC_MHCODE = Ipparam.MH_CODE " & _
                "And Nvl(Disbillmast.Dmc_Cancel,'N') = 'N' And Nvl(Patsurgery.Src_Cancel,'N') = 'N' And Disbillmast.Dmc_Cacr = 'R' " & _
                "And Disbillmast.Cu_Code = '" & cuCode & "' And Disbillmast.Dmc_Slno = '" & bmcSlno & "' " & _
                "Union All Select 'SUG' Type,Null Billno,Patsurgery.Srd_Date Billdate, Initcap(Procategory.Pcc_Desc) Item, Null Pd_Code,Ipparam.Ipc_3Rdasst Pc_Code,Decode(Procategory.Pcc_Type,'L',1,'O',2,'R',3,'V',4,'D',5,6) Dorder, Patsurgery.Sr_Slno Slno," & _
                "Decode(Nvl(Ipadmiss.Sc_Code,'-'),'-',Nvl(Patsurgery.Srn_3Rdasst,0), Decode(Nvl(Patsurgery.Srn_3Rdascheme,'N'),'N',0,Nvl(Patsurgery.Srn_3Rdasst,0)-Nvl(Patsurgery.Srn_3Rdaopayamt,0))) Credit From Disbillmast,Patsurgery,Ipadmiss,Ipparam,Procategory Where Disbillmast.Dmc_Slno = Patsurgery.Dmc_Slno " & _
                "And Disbillmast.Ip_No = Ipadmiss.Ip_No And Ipparam.Ipc_3Rdasst = Procategory.Pc_Code(+) " & _
                "And ipadmiss.IPC_MHCODE = Ipparam.MH_CODE " & _
                "And Nvl(Disbillmast.Dmc_Cancel,'N') = 'N' And Nvl(Patsurgery.Src_Cancel,'N') = 'N' And Disbillmast.Dmc_Cacr = 'R' " & _
                "And Disbillmast.Cu_Code = '" & cuCode & "' And Disbillmast.Dmc_Slno = '" & bmcSlno & "' " & _
                "Union All Select 'SUG' Type,Null Billno,Patsurgery.Srd_Date Billdate, Initcap(Procategory.Pcc_Desc) Item, Null Pd_Code,Ipparam.Ipc_Guest Pc_Code,Decode(Procategory.Pcc_Type,'L',1,'O',2,'R',3,'V',4,'D',5,6) Dorder, Patsurgery.Sr_Slno Slno,Decode(Nvl(Ipadmiss.Sc_Code,'-'),'-',Nvl(Patsurgery.Srn_Guest,0), Decode(Nvl(Patsurgery.Srn_Guestscheme,'N'),'N',0,Nvl(Patsurgery.Srn_Guest,0)-Nvl(Patsurgery.Srn_Guestopayamt,0))) Credit From Disbillmast,Patsurgery,Ipadmiss,Ipparam,Procategory Where Disbillmast.Dmc_Slno = Patsurgery.Dmc_Slno " & _
                "And Disbillmast.Ip_No = Ipadmiss.Ip_No And Ipparam.Ipc_Guest = Procategory.Pc_Code(+) " & _
                "And ipadmiss.IPC_MHCODE = Ipparam.MH_CODE " & _
                "And Nvl(Disbillmast.Dmc_Cancel,'N') = 'N' " & _
                "And Nvl(Patsurgery.Src_Cancel,'N') = 'N' And Disbillmast.Dmc_Cacr = 'R' " & _
                "And Disbillmast.Cu_Code = '" & cuCode & "' And Disbillmast.Dmc_Slno = '" & bmcSlno & "' " & _
                "Union All Select 'SUG' Type,Null Billno,Patsurgery.Srd_Date Billdate, Initcap(Procategory.Pcc_Desc) Item, Null Pd_Code,Ipparam.Ipc_Anest Pc_Code,Decode(Procategory.Pcc_Type,'L',1,'O',2,'R',3,'V',4,'D',5,6) Dorder, Patsurgery.Sr_Slno Slno,Decode(Nvl(Ipadmiss.Sc_Code,'-'),'-',(Nvl(Patsurgery.Srn_Antest,0)-Nvl(Patsurgery.Srn_Antdis,0)), Decode(Nvl(Patsurgery.Srn_Ant1Scheme,'N'),'N',0,(Nvl(Patsurgery.Srn_Antest,0)-Nvl(Patsurgery.Srn_Antdis,0)) - Nvl(Patsurgery.Srn_Ant1Opayamt,0))) Credit From Disbillmast,Patsurgery,Ipadmiss,Ipparam,Procategory Where Disbillmast.Dmc_Slno = Patsurgery.Dmc_Slno " & _
                "And Disbillmast.Ip_No = Ipadmiss.Ip_No And Ipparam.Ipc_Anest = Procategory.Pc_Code(+) " & _
                "And ipadmiss.IPC_MHCODE = Ipparam.MH_CODE " & _
                "And Nvl(Disbillmast.Dmc_Cancel,'N') = 'N' And Nvl(Patsurgery.Src_Cancel,'N') = 'N' And Disbillmast.Dmc_Cacr = 'R' " & _
                "And Disbillmast.Cu_Code = '" & cuCode & "' And Disbillmast.Dmc_Slno = '" & bmcSlno & "' " & _
                "Union All Select 'SUG' Type,Null Billno,Patsurgery.Srd_Date Billdate, Initcap(Procategory.Pcc_Desc) Item, Null Pd_Code,Ipparam.Ipc_Anest2 Pc_Code,Decode(Procategory.Pcc_Type,'L',1,'O',2,'R',3,'V',4,'D',5,6) Dorder, Patsurgery.Sr_Slno Slno," & _
                "Decode(Nvl(Ipadmiss.Sc_Code,'-'),'-',Nvl(Patsurgery.Srn_Antest2,0), Decode(Nvl(Patsurgery.Srn_Ant2Scheme,'N'),'N',0,Nvl(Patsurgery.Srn_Antest2,0)-Nvl(Patsurgery.Srn_Ant2Opayamt,0))) Credit From Disbillmast,Patsurgery,Ipadmiss,Ipparam,Procategory " & _
                "Where Disbillmast.Dmc_Slno = Patsurgery.Dmc_Slno " & _
                "And Disbillmast.Ip_No = Ipadmiss.Ip_No " & _
                "And Ipparam.Ipc_Anest2 = Procategory.Pc_Code(+) " & _
                "And ipadmiss.IPC_MHCODE = Ipparam.MH_CODE " & _
                "And Nvl(Disbillmast.Dmc_Cancel,'N') = 'N' " & _
                "And Nvl(Patsurgery.Src_Cancel,'N') = 'N' " & _
                "And Disbillmast.Dmc_Cacr = 'R' " & _
                "And Disbillmast.Cu_Code = '" & cuCode & "' And Disbillmast.Dmc_Slno = '" & bmcSlno & "' " & _
                "Union All Select 'SUG' Type,Null Billno,Patsurother.Srd_Date Billdate,Initcap(Pdc_Desc) Item, Patsurother.Pd_Code,Procategory.Pc_Code,Decode(Procategory.Pcc_Type,'L',1,'O',2,'R',3,'V',4,'D',5,6) Dorder, Patsurother.Sr_Slno Slno," & _
                "Decode(Nvl(Ipadmiss.Sc_Code,'-'),'-',Nvl(Patsurother.Pdn_Amount,0), Decode(Nvl(Patsurother.Rpc_Scheme,'N'),'N',0,(Nvl(Patsurother.Pdn_Amount,0))-(Nvl(Patsurother.Rpn_Copayment,0)))) Credit " & _
                "From Disbillmast,Patsurgery,Patsurother,Ipadmiss,Prodescription,Progroup,Procategory " & _
                "Where Disbillmast.Dmc_Slno = Patsurgery.Dmc_Slno " & _
                "And Patsurgery.Sr_Slno = Patsurother.Sr_Slno " & _
                "And Disbillmast.Ip_No = Ipadmiss.Ip_No " & _
                "And Patsurother.Pd_Code = Prodescription.Pd_Code " & _
                "And Prodescription.Pg_Code = Progroup.Pg_Code " & _
                "And Progroup.Pc_Code = Procategory.Pc_Code " & _
                "And Nvl(Disbillmast.Dmc_Cancel,'N') = 'N' " & _
                "And Nvl(Patsurgery.Src_Cancel,'N') = 'N' " & _
                "And Nvl(Patsurother.Src_Cancel,'N') = 'N' " & _
                "And Disbillmast.Dmc_Cacr = 'R' " & _
                "And Disbillmast.Cu_Code = '" & cuCode & "' And Disbillmast.Dmc_Slno = '" & bmcSlno & "' " & _
                "Union All Select 'SUG' Type,Null Billno,Patsurdetl.Srd_Date Billdate,Initcap(Procategory.Pcc_Desc) Item, Null Pd_Code,Patsurdetl.Pc_Code,Decode(Procategory.Pcc_Type,'L',1,'O',2,'R',3,'V',4,'D',5,6) Dorder, Patsurdetl.Sr_Slno Slno," & _
                "Decode(Nvl(Ipadmiss.Sc_Code,'-'),'-',Nvl(Patsurdetl.Srn_Amount,0) - Nvl(Patsurdetl.Srn_Discount,0), Decode(Nvl(Patsurdetl.Rpc_Scheme,'N'),'N',0,(Nvl(Patsurdetl.Srn_Amount,0) - Nvl(Patsurdetl.Srn_Discount,0))-(Nvl(Patsurdetl.Rpn_Copayment,0)))) Credit From Disbillmast,Patsurgery,Patsurdetl,Ipadmiss,Procategory " & _
                "Where Disbillmast.Dmc_Slno = Patsurgery.Dmc_Slno " & _
                "And Patsurgery.Sr_Slno = Patsurdetl.Sr_Slno " & _
                "And Disbillmast.Ip_No = Ipadmiss.Ip_No " & _
                "And Patsurdetl.Pc_Code = Procategory.Pc_Code " & _
                "And Nvl(Disbillmast.Dmc_Cancel,'N') = 'N' " & _
                "And Nvl(Patsurgery.Src_Cancel,'N') = 'N' " & _
                "And Nvl(Patsurdetl.Src_Cancel,'N') = 'N' " & _
                "And Disbillmast.Dmc_Cacr = 'R' " & _
                "And Disbillmast.Cu_Code = '" & cuCode & "' And Disbillmast.Dmc_Slno = '" & bmcSlno & "' " & _
                "Union All Select 'CAN' Type,Null Billno,Canbillmast.Cmd_Date Billdate, Initcap(Procategory.Pcc_Desc) Item, Null Pd_Code,Ipparam.Ipc_Canteen Pc_Code,Decode(Procategory.Pcc_Type,'L',1,'O',2,'R',3,'V',4,'D',5,6) Dorder, Canbillmast.Cmc_Slno Slno," & _
                "Decode(Nvl(Ipadmiss.Sc_Code,'-'),'-', Nvl(Canbillmast.Cmn_Netamt,0)-Nvl(Canbillmast.Cmn_Outcoll,0),0) Credit From Disbillmast,Ipadmiss,Canbillmast,Ipparam,Procategory " & _
                "Where Disbillmast.Dmc_Slno = Canbillmast.Dmc_Slno " & _
                "And Disbillmast.Ip_No = Ipadmiss.Ip_No " & _
                "And Ipparam.Ipc_Canteen = Procategory.Pc_Code " & _
                "And ipadmiss.IPC_MHCODE = Ipparam.MH_CODE " & _
                "And Nvl(Disbillmast.Dmc_Cancel,'N') = 'N' And Nvl(Canbillmast.Cmc_Cancel,'N') = 'N' " & _
                "And Canbillmast.Cmc_Cacr = 'I' And Disbillmast.Dmc_Cacr = 'R' And Disbillmast.Cu_Code = '" & cuCode & "' And Disbillmast.Dmc_Slno = '" & bmcSlno & "' " & _
                "Union All " & _
                "Select 'BIL' Type,Billmast.Bm_No Billno,Billmast.Bmd_Date Billdate,Initcap(Prodescription.Pdc_Desc) Item, Billdetl.Pd_Code,Procategory.Pc_Code,Decode(Procategory.Pcc_Type,'L',1,'O',2,'R',3,'V',4,'D',5,6) Dorder, Billmast.Bmc_Slno Slno," & _
                "Decode(Nvl(Ipadmiss.Sc_Code,'-'),'-',(Nvl(Billdetl.Pdn_Qty,0) * Nvl(Billdetl.Pdn_Rate,0)) - Nvl(Billdetl.Bmn_Disamt,0),Decode(Nvl(Billdetl.Rpc_Scheme,'N'),'N',0,((Nvl(Billdetl.Pdn_Qty,0) * Nvl(Billdetl.Pdn_Rate,0)) - Nvl(Billdetl.Bmn_Disamt,0))-(Nvl(Billdetl.Rpn_Copayment,0)))) Credit " & _
                "From Disbillmast,Ipadmiss,Billmast,Billdetl,Prodescription,Progroup,Procategory " & _
                "Where Disbillmast.Ip_No = Ipadmiss.Ip_No " & _
                "And Disbillmast.Dmc_Slno = Billmast.Dmc_Slno " & _
                "And Billmast.Bmc_Slno = Billdetl.Bmc_Slno " & _
                "And Billdetl.Pd_Code = Prodescription.Pd_Code " & _
                "And Prodescription.Pg_Code = Progroup.Pg_Code " & _
                "And Progroup.Pc_Code = Procategory.Pc_Code " & _
                "And Nvl(Disbillmast.Dmc_Cancel,'N') = 'N' " & _
                "And Nvl(Billmast.Bmc_Cancel,'N') = 'N' " & _
                "And Nvl(Billdetl.Bmc_Cancel,'N') = 'N' " & _
                "And Disbillmast.Dmc_Cacr = 'R' " & _
                "And Billmast.Bmc_Cacr = 'I' " & _
                "And Disbillmast.Cu_Code = '" & cuCode & "' " & _
                "And Disbillmast.Dmc_Slno = '" & bmcSlno & "' " & _
                "Union All " & _
                "Select 'BIL' Type,Billmast.Bm_No Billno,Billmast.Bmd_Date Billdate,Initcap(Prodescription.Pdc_Desc) Item, Refundbilldetl.Pd_Code,Procategory.Pc_Code,Decode(Procategory.Pcc_Type,'L',1,'O',2,'R',3,'V',4,'D',5,6) Dorder, Billmast.Bmc_Slno Slno," & _
                "Decode(Nvl(Ipadmiss.Sc_Code,'-'),'-',Nvl(Refundbilldetl.Rfn_Netamt,0), Decode(Nvl(Refundbilldetl.Rpc_Scheme,'N'),'N',0,(Nvl(Refundbilldetl.Rfn_Netamt,0))- " & _
                "(Nvl(Refundbilldetl.Rpn_Rtcopayment,0)))) * -1 Credit From Disbillmast,Ipadmiss,Billmast,Refundbilldetl,Refundbillmast,Prodescription,Progroup,Procategory " & _
                "Where Disbillmast.Ip_No = Ipadmiss.Ip_No " & _
                "And Disbillmast.Dmc_Slno = Billmast.Dmc_Slno " & _
                "And Billmast.Bmc_Slno = Refundbilldetl.Bmc_Slno " & _
                "And Refundbilldetl.Rfc_Slno = Refundbillmast.Rfc_Slno " & _
                "And Refundbilldetl.Pd_Code = Prodescription.Pd_Code " & _
                "And Prodescription.Pg_Code = Progroup.Pg_Code " & _
                "And Progroup.Pc_Code = Procategory.Pc_Code " & _
                "And Nvl(Disbillmast.Dmc_Cancel,'N') = 'N' " & _
                "And Nvl(Billmast.Bmc_Cancel,'N') = 'N' " & _
                "And Nvl(Refundbillmast.Rfc_Cancel,'N') = 'N' " & _
                "And Nvl(Refundbilldetl.Rfc_Cancel,'N') = 'N' " & _
                "And Disbillmast.Dmc_Cacr = 'R' " & _
                "And Billmast.Bmc_Cacr = 'I' " & _
                "And Refundbillmast.Rfc_Cacr = 'I' " & _
                "And Disbillmast.Cu_Code = '" & cuCode & "' " & _
                "And Disbillmast.Dmc_Slno = '" & bmcSlno & "' " & _
                "Union All " & _
                "Select 'PBL' Type,Pbillmast.Bm_No Billno,Pbillmast.Bmd_Date Billdate, (Select Initcap(Pcc_Desc) From Procategory Where Pc_Code=Ipc_Phcode) Item, Null Pd_Code,Ipparam.Ipc_Phcode Pc_Code,6 Dorder,Pbillmast.Bmc_Slno Slno, " & _
                "Decode(Nvl(Ipadmiss.Sc_Code,'-'),'-',Nvl(Pbilldetl.Bdn_Amount,0), Decode(Nvl(Pbilldetl.Rpc_Scheme,'N'),'N',0,(Nvl(Pbilldetl.Bdn_Amount,0))-(Nvl(Pbilldetl.Rpn_Copayment,0)))) Credit " & _
                "From Disbillmast,Ipadmiss,Pbillmast,Pbilldetl,Ipparam Where Disbillmast.Ip_No = Ipadmiss.Ip_No " & _
                "And Disbillmast.Dmc_Slno = Pbillmast.Dmc_Slno " & _
                "And Pbillmast.Bmc_Slno = Pbilldetl.Bmc_Slno " & _
                "And ipadmiss.IPC_MHCODE = Ipparam.MH_CODE " & _
                "And Nvl(Disbillmast.Dmc_Cancel,'N') = 'N' " & _
                "And Nvl(Pbillmast.Bmc_Cancel,'N') = 'N' " & _
                "And Nvl(Pbilldetl.Bdc_Cancel,'N') = 'N' " & _
                "And Disbillmast.Dmc_Cacr = 'R' " & _
                "And Pbillmast.Bmc_Cacr = 'I' " & _
                "And Disbillmast.Cu_Code = '" & cuCode & "' " & _
                "And Disbillmast.Dmc_Slno = '" & bmcSlno & "' " & _
                "Union All " & _
                "Select 'PBL' Type,Pbillmast.Bm_No Billno,Pbillmast.Bmd_Date Billdate, (Select Initcap(Pcc_Desc) From Procategory Where Pc_Code=Ipc_Phcode) Item, Null Pd_Code,Ipparam.Ipc_Phcode Pc_Code,6 Dorder,Pbillmast.Bmc_Slno Slno, " & _
                "Decode(Nvl(Ipadmiss.Sc_Code,'-'),'-',Nvl(Mretdetl.Mrn_Amount,0)- Nvl(Mretdetl.Mrn_Disamt,0),Decode(Nvl(Mretdetl.Rpc_Scheme,'N'),'N',0,(Nvl(Mretdetl.Mrn_Amount,0)-Nvl(Mretdetl.Mrn_Disamt,0))- " & _
                "(Nvl(Mretdetl.Rpn_Rtcopayment,0)))) * - 1 Credit From DIsbillmast,Ipadmiss,Ipparam,Pbillmast,Mretmast,Mretdetl " & _
                "Where Disbillmast.Ip_No = Ipadmiss.Ip_No " & _
                "And ipadmiss.IPC_MHCODE = Ipparam.MH_CODE " & _
                "And Disbillmast.Dmc_Slno = Pbillmast.Dmc_Slno " & _
                "And Pbillmast.Bmc_Slno = Mretdetl.Bmc_Slno " & _
                "And Mretdetl.Mrc_Slno = Mretmast.Mrc_Slno " & _
                "And Nvl(Disbillmast.Dmc_Cancel,'N') = 'N' " & _
                "And Nvl(Pbillmast.Bmc_Cancel,'N') = 'N' " & _
                "And Nvl(Mretmast.Mrc_Cancel,'N') = 'N' " & _
                "And Nvl(Mretdetl.Mrc_Cancel,'N') = 'N' " & _
                "And Disbillmast.Dmc_Cacr = 'R' " & _
                "And Pbillmast.Bmc_Cacr = 'I' " & _
                "And Mretmast.Mrc_Cacr = 'I' " & _
                "And Disbillmast.Cu_Code = '" & cuCode & "' " & _
                "And Disbillmast.Dmc_Slno = '" & bmcSlno & "' " & _
                "Union All " & _
                "Select Iprefunditemdetl.Ric_Type Type,Billmast.Bm_No Billno,Billmast.Bmd_Date Billdate,Initcap(Prodescription.Pdc_Desc) Item, Iprefunditemdetl.Pd_Code,Procategory.Pc_Code,Decode(Procategory.Pcc_Type,'L',1,'O',2,'R',3,'V',4,'D',5,6) Dorder, Billmast.Bmc_Slno Slno," & _
                "Nvl(Iprefunditemdetl.Rin_Credit,0)  * -1 Credit From Iprefunditemdetl,Disbillmast,Billmast,Prodescription,Progroup,Procategory " & _
                "Where Iprefunditemdetl.Dmc_Slno = Disbillmast.Dmc_Slno " & _
                "And Iprefunditemdetl.Rin_Moduleslno = Billmast.Bmc_Slno " & _
                "And Disbillmast.Dmc_Slno = Billmast.Dmc_slno " & _
                "And Iprefunditemdetl.Pd_Code = Prodescription.Pd_Code " & _
                "And Prodescription.Pg_Code = Progroup.Pg_Code " & _
                "And Progroup.Pc_Code = Procategory.Pc_Code " & _
                "And Iprefunditemdetl.Ric_Type = 'BIL' " & _
                "And Nvl(Disbillmast.Dmc_Cancel,'N') = 'N' " & _
                "And Nvl(Billmast.Bmc_Cancel,'N') = 'N' " & _
                "And Nvl(Iprefunditemdetl.Ric_Cancel,'N') = 'N' " & _
                "And Disbillmast.Dmc_Cacr = 'R' " & _
                "And Disbillmast.Cu_Code = '" & cuCode & "' " & _
                "And Disbillmast.Dmc_Slno = '" & bmcSlno & "' " & _
                "Union All " & _
                "Select Iprefunditemdetl.Ric_Type Type,Pbillmast.Bm_No Billno,Pbillmast.Bmd_Date Billdate, (Select Initcap(Pcc_Desc) From Procategory Where Pc_Code=Ipc_Phcode) Item, Null Pd_Code,Ipparam.Ipc_Phcode Pc_Code,6 Dorder,Pbillmast.Bmc_Slno Slno," & _
                "Nvl(Iprefunditemdetl.Rin_Credit,0)  * -1 Credit From Iprefunditemdetl,Disbillmast,Pbillmast,Ipparam " & _
                "Where Iprefunditemdetl.Dmc_Slno = Disbillmast.Dmc_Slno " & _
                "And Disbillmast.MH_CODE = Ipparam.MH_CODE " & _
                "And Disbillmast.Dmc_Slno = Pbillmast.Dmc_Slno " & _
                "And Iprefunditemdetl.Rin_Moduleslno = Pbillmast.Bmc_Slno " & _
                "And Iprefunditemdetl.Ric_Type = 'PHY' " & _
                "And Nvl(Disbillmast.Dmc_Cancel,'N') = 'N' " & _
                "And Nvl(Pbillmast.Bmc_Cancel,'N') = 'N' " & _
                "And Nvl(Iprefunditemdetl.Ric_Cancel,'N') = 'N' " & _
                "And Disbillmast.Dmc_Cacr = 'R' " & _
                "And Disbillmast.Cu_Code = '" & cuCode & "' " & _
                "And Disbillmast.Dmc_Slno = '" & bmcSlno & "' " & _
                "Union All Select Iprefunditemdetl.Ric_Type Type,Null Billno,Null Billdate,Initcap(Procategory.Pcc_Desc) Item, Null Pd_Code,Procategory.Pc_Code,Decode(Procategory.Pcc_Type,'L',1,'O',2,'R',3,'V',4,'D',5,6) Dorder, Iprefunditemdetl.Rin_Moduleslno Slno," & _
                "Nvl(Iprefunditemdetl.Rin_Credit,0)  * -1 Credit From Iprefunditemdetl,Disbillmast,Procategory " & _
                "Where Iprefunditemdetl.Dmc_Slno = Disbillmast.Dmc_Slno " & _
                "And Iprefunditemdetl.Pc_Code = Procategory.Pc_Code " & _
                "And Iprefunditemdetl.Ric_Type = 'ROM' " & _
                "And Nvl(Disbillmast.Dmc_Cancel,'N') = 'N' " & _
                "And Nvl(Iprefunditemdetl.Ric_Cancel,'N') = 'N' " & _
                "And Disbillmast.Dmc_Cacr = 'R' And Disbillmast.Cu_Code = '" & cuCode & "' " & _
                "And Disbillmast.Dmc_Slno = '" & bmcSlno & "' " & _
                "Union All " & _
                "Select Iprefunditemdetl.Ric_Type Type,Null Billno,Patsurgery.Srd_Date Billdate,Initcap(Procategory.Pcc_Desc) Item, Null Pd_Code,Procategory.Pc_Code,Decode(Procategory.Pcc_Type,'L',1,'O',2,'R',3,'V',4,'D',5,6) Dorder, Patsurgery.Sr_Slno Slno," & _
                "Nvl(Iprefunditemdetl.Rin_Credit,0)  * -1 Credit From Iprefunditemdetl,Disbillmast,Patsurgery,Procategory " & _
                "Where Iprefunditemdetl.Dmc_Slno = Disbillmast.Dmc_Slno And Disbillmast.Dmc_Slno = Patsurgery.Dmc_Slno " & _
                "And Iprefunditemdetl.Pc_Code = Procategory.Pc_Code And Iprefunditemdetl.Rin_Moduleslno = Patsurgery.Sr_Slno And Iprefunditemdetl.Ric_Type = 'SUG' And Nvl(Disbillmast.Dmc_Cancel,'N') = 'N' " & _
                "And Nvl(Iprefunditemdetl.Ric_Cancel,'N') = 'N' " & _
                "And Disbillmast.Dmc_Cacr = 'R' And Disbillmast.Cu_Code = '" & cuCode & "' And Disbillmast.Dmc_Slno = '" & bmcSlno & "' " & _
                "Union All " & _
                "Select Iprefunditemdetl.Ric_Type Type,Null Billno,Patservice.Svd_Date Billdate,Initcap(Procategory.Pcc_Desc) Item, Null Pd_Code,Procategory.Pc_Code,Decode(Procategory.Pcc_Type,'L',1,'O',2,'R',3,'V',4,'D',5,6) Dorder, Patservice.Sv_Slno Slno," & _
                "Nvl(Iprefunditemdetl.Rin_Credit,0)  * -1 Credit From Iprefunditemdetl,Disbillmast,Patservice,Procategory Where Iprefunditemdetl.Dmc_Slno = Disbillmast.Dmc_Slno And Disbillmast.Dmc_Slno = Patservice.Dmc_Slno " & _
                "And Iprefunditemdetl.Pc_Code = Procategory.Pc_Code And Iprefunditemdetl.Rin_Moduleslno = Patservice.Sv_Slno And Iprefunditemdetl.Ric_Type = 'SVR' And Nvl(Disbillmast.Dmc_Cancel,'N') = 'N' " & _
                "And Nvl(Iprefunditemdetl.Ric_Cancel,'N') = 'N' And Disbillmast.Dmc_Cacr = 'R' And Disbillmast.Cu_Code = '" & cuCode & "' And Disbillmast.Dmc_Slno = '" & bmcSlno & "' " & _
                "Union All " & _
                "Select Serialcode Type,Billno,Billdate,Initcap(Prodescription.Pdc_Desc) Item,Recpcollectionprocdetls.Pd_Code, Recpcollectionprocdetls.Pc_Code,Decode(Procategory.Pcc_Type,'L',1,'O',2,'R',3,'V',4,'D',5,6) Dorder, " & _
                "Serialno Slno,Nvl(Recpcollectionprocdetls.Rpn_Amount,0) * -1 Credit From Recpcollectionprocdetls,Prodescription,Procategory " & _
                "Where Recpcollectionprocdetls.Pd_Code = Prodescription.Pd_Code " & _
                "And Recpcollectionprocdetls.Pc_Code = Procategory.Pc_Code And Recpcollectionprocdetls.Pd_Code Is Not Null And Nvl(Recpcollectionprocdetls.Rcc_Cancel,'N') = 'N' " & _
                "And Recpcollectionprocdetls.Moduleslno = '" & bmcSlno & "' And Recpcollectionprocdetls.Modules = 'IPC' " & _
                "Union All " & _
                "Select Serialcode Type,Billno,Billdate,Initcap(Procategory.Pcc_Desc) Item,Recpcollectionprocdetls.Pd_Code, " & _
                "Recpcollectionprocdetls.Pc_Code,Decode(Procategory.Pcc_Type,'L',1,'O',2,'R',3,'V',4,'D',5,6) Dorder, " & _
                "Serialno Slno,Nvl(Recpcollectionprocdetls.Rpn_Amount,0) * -1 Credit From Recpcollectionprocdetls,Procategory " & _
                "Where Recpcollectionprocdetls.Pc_Code = Procategory.Pc_Code And Recpcollectionprocdetls.Pd_Code Is Null And Nvl(Recpcollectionprocdetls.Rcc_Cancel,'N') = 'N' " & _
                "And Recpcollectionprocdetls.Moduleslno = '" & bmcSlno & "' And Recpcollectionprocdetls.Modules = 'IPC' ) " & _
                "Group By Type,Billno,Billdate,Item,Pd_Code,Pc_Code,Dorder,Slno " & _
                "Having Sum(Credit) > 0"
            End If
            ' For every mode, the outer select groups by Type, Billno, Billdate, Item, Pd_Code,
            ' Pc_Code, Dorder and Slno. A refund, return or collection row offsets a charge only
            ' when all eight of these match. For collections, this means Serialcode must equal the
            ' charge row's Type. An unmatched negative row forms its own group with a negative
            ' sum, and Having drops it. Column names of a Union All are taken from the first
            ' branch, so the 'Billtype' alias and the missing Billdate alias in later branches
            ' still land in the Type and Billdate columns.
            dbCmd.CommandText = sql
            ' Row_Number is evaluated after Group By and Having, so Sl numbers only the rows that
            ' survive, 1 to n, in a single partition (Partition By 1). Ordering is by Dorder, then
            ' by the raw Pd_Code, which puts nulls last in Oracle's ascending order. Rows with
            ' equal Dorder and Pd_Code, such as the per-component surgery rows, get no fixed
            ' relative order between runs. Dorder maps category type L, O, R, V and D to 1 through
            ' 5, and any other type, or a null from an outer join, to 6.
            Using drComm As OleDbDataReader = dbCmd.ExecuteReader
                ' Load builds the table's columns from the reader's schema even when no rows come
                ' back. Callers can therefore read the column names on an empty result.
                proc.Load(drComm)
            End Using
            ' Closing here returns the connection before the table goes back to the caller.
            ' Dispose in Finally still runs afterwards, and disposing a closed connection has no
            ' further effect.
            dbCon.Close()
            ' DataTable.Load has already copied the rows into proc. The table therefore stays
            ' readable after Finally disposes the command and the connection, which happens once
            ' this return value is set.
            Return proc
        Catch ex As Exception
            If dbTrans IsNot Nothing Then dbTrans.Rollback()
            ' The log entry includes System.Web.HttpContext.Current.Request.RawUrl. The method
            ' therefore expects to run inside an ASP.NET request; without a current context, this
            ' logging line itself throws.
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Callers must test for Nothing, which is what they get on a failed connection, a
            ' failed query or an unknown mode. A successful query with no qualifying items returns
            ' an empty DataTable instead.
            Return Nothing
        Finally
            ' Finally runs on both the success return and the catch return, so the command and
            ' connection are released on every path.
            dbCmd.Dispose()
            ' Disposing a connection that never opened, for example after Open failed, completes
            ' without error. The Catch block's Nothing therefore still reaches the caller
            ' unchanged.
            dbCon.Dispose()

        End Try
    End Function
End Class
