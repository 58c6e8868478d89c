' Builds one Oracle query over OLE DB that lists the charge lines of a single outpatient bill,
' gives each line a Net and Ptpay split of its amount, and loads the result into a DataTable.
' Control runs straight through. AppSettings supplies the connection string and the connection
' opens. The bill number and MH code are quote-escaped, Hosmulti decides whether an MH_CODE filter
' is added, and the SQL text is assembled as two grouped UNION ALL blocks. The reader is loaded
' into the table, and Finally disposes the command and connection whichever way the method exits,
' while failures are logged through the same AppSettings instance.
Imports System.Web
Imports System.Data
Imports System.Data.SqlClient
Imports System.Data.OleDb

Partial Public Class EClaimDAL
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Returns one row per charge line on outpatient bill slno, grouped so that refunds and returns
    ''' sum against the lines they reverse. On any failure it returns Nothing rather than an empty
    ''' table, so callers must tell the two apart: an empty table only means no line passed the
    ''' filters. The SQL is Oracle-specific (Nvl, Decode, Initcap).
    ''' </summary>
    Public Function GetOPdetails(ByVal slno As String, ByVal Hosmulti As String, ByVal MHcode As String) As DataTable


        ' This one AppSettings instance supplies the connection string and, in Catch, writes the
        ' error log. It and the two OLE DB objects below are created before Try, so a failure in
        ' any of their constructors reaches the caller as an exception instead of being logged and
        ' turned into Nothing.
        Dim ObjAppSettings As New AppSettings
        ' The query runs over OLE DB, and the connection string from AppSettings decides which
        ' provider serves it.
        Dim SqlConn As OleDb.OleDbConnection = New OleDb.OleDbConnection
        ' No parameters are ever added to this command. Every value reaches the server as literal
        ' text inside CommandText, which is why the quote doubling below matters.
        Dim SqlCmd As OleDb.OleDbCommand = New OleDb.OleDbCommand
        ' A fresh table is made on each call and nothing is cached between calls, so every call
        ' reruns the full query against the database.
        Dim dt As New DataTable
        ' sqlstr ends up holding the whole statement. In each branch, Net and Ptpay come from the
        ' same nested Decode. When the bill's Opc_Cacr is not 'R', it yields 0 and leaves only any
        ' added tax column. With 'R' and no Sc_Code, Net takes the whole amount and Ptpay gets 0.
        ' With Sc_Code set and scheme 'N', Net is 0 and Ptpay takes the whole amount. With scheme
        ' 'Y', the amount is split. Example: a receipt line with gross 100, discount 10, deduct 5,
        ' copayment 15 and scheme 'Y' gives Net = 90-5-15 = 70 and Ptpay = 5+15 = 20, each plus
        ' its tax column.
        Dim sqlstr As String = ""
        ' When condition stays empty it adds only blank space after the slno test in each branch,
        ' so every WHERE clause stays valid without the MH_CODE test.
        Dim condition As String = ""
        Try

            ' The connection is opened before the SQL is built. A failure in GetConnectionString
            ' or Open is therefore caught below, logged, and reported as Nothing.
            SqlConn.ConnectionString = ObjAppSettings.GetConnectionString()
            SqlConn.Open()
            ' The command must be tied to the open connection before ExecuteReader runs.
            ' CommandText is set later, which is fine because nothing executes until the reader is
            ' requested.
            SqlCmd.Connection = SqlConn
            ' Doubling single quotes lets slno and MHcode sit inside the quoted literals of the
            ' SQL text. Every branch embeds slno, so this must run before sqlstr is assembled.
            ' Hosmulti is only compared, never embedded.
            slno = Replace(slno, "'", "''")
            ' If slno arrives as Nothing or empty, it ends up as '' in the SQL. Oracle reads '' as
            ' NULL, so Opc_Slno = '' matches no bill and the method returns an empty table, not
            ' Nothing. MHcode is escaped here even when Hosmulti is not "Y" and the value is never
            ' used.
            MHcode = Replace(MHcode, "'", "''")
            ' The comparison is exact and case-sensitive. Only "Y" adds the MH_CODE filter; any
            ' other value, including Nothing or "y", reads the bill across all MH_CODE values.
            ' condition follows the slno filter in every branch, including the pharmacy block, so
            ' any new branch needs both.
            If Hosmulti = "Y" Then
                ' Example: Hosmulti "Y" and MHcode "A1" give condition " AND
                ' Opbillmast.MH_CODE='A1'", which is placed after the slno test of each branch. An
                ' empty MHcode with "Y" yields MH_CODE='', which Oracle treats as NULL, so no
                ' branch returns any rows.
                condition = " AND Opbillmast.MH_CODE='" & MHcode & "'"
            End If

            ' The inner query is a UNION ALL of branches tagged by Type ('OTH', 'OPR', 'BIL',
            ' 'PBL', 'SUR', 'SURD'). UNION ALL matches columns by position and takes the names
            ' from the first branch. Every branch must therefore list the same 24 columns in the
            ' same order. The 'SURD' branch aliases its patient share as Net a second time, yet by
            ' position it still lands in Ptpay.
            sqlstr = "Select Type,Slno,InvDate,Itemdesc,Itemcode,Doc_Moh,Bmc_Cnt,Ins_Approvalcode,Eclaimtype," & _
            "Seralias,Servdesc,Doc_Concpt,Dtc_Alias, Sum(Loose) Loose,Sum(Qty) Qty," & _
            "Sum(Net) Net,Sum(Ptpay) Ptpay,claimFormNo,activityid,Remark,Modifier,Labresult,Toothno,Allowzero," & _
            "''Opc_Cacr From ( Select 'OTH' Type,Patsurother.Sr_Slno Slno,Patsurother.Srd_Date InvDate,Nvl(Srn_Qty,0) Qty, " & _
            "Prodescription.Cpt_Code Itemdesc,Prodescription.Pd_Code Itemcode,(Decode(Opbillmast.Opc_Cacr,'R', (Decode(Nvl(Opbillmast.Sc_Code,'-'),'-',Nvl(Patsurother.Pdn_Amount,0),Decode(Nvl(Patsurother.Rpc_Scheme,'N'),'N',0,(Nvl(Patsurother.Pdn_Amount,0))-(Nvl(Patsurother.Rpn_Copayment,0))))),0)+Nvl(Patsurother.PSN_TOTTAXCR,0)) Net, " & _
            "(Decode(Opbillmast.Opc_Cacr,'R', (Decode(Nvl(Opbillmast.Sc_Code,'-'),'-',0, Decode(Nvl(Patsurother.Rpc_Scheme,'N'),'N',(Nvl(Patsurother.Pdn_Amount,0)),(Nvl(Patsurother.Rpn_Copayment,0))))),0)+Nvl(Patsurother.PSN_TOTTAXCH,0)) Ptpay, Doctor.Doc_Regno Doc_Moh,'' Bmc_Cnt,0 " & _
            "Loose,'' Ins_Approvalcode, Nvl(Pdc_Eclaimtype,3) Eclaimtype," & _
            "'' Doc_Concpt,'' Dtc_Alias,Prodescription.Pdc_Alias Seralias,Prodescription.Pdc_Desc Servdesc, (opbillmast.Opc_Insclame)claimFormNo, " & _
            " Patsurother.src_activityid  activityid, patsurother.PSC_REMARKS Remark,patsurother.PSC_MODIFIER  Modifier,'' Labresult,'' Toothno,'' Allowzero From Opbillmast,Patsurgery,Patsurother,Doctor,Prodescription " & _
            "Where Opbillmast.Opc_Slno = Patsurother.Opc_Slno And " & _
            "Patsurgery.Sr_Slno = Patsurother.Sr_Slno And " & _
            "Patsurgery.Src_Chdocode = Doctor.Do_Code And " & _
            "Patsurother.Pd_Code = Prodescription.Pd_Code And " & _
            "Nvl(Opbillmast.Opn_Cancel,'N') = 'N' And " & _
            "Nvl(Patsurgery.Src_Cancel,'N') = 'N' And " & _
            "Nvl(Patsurother.Src_Cancel,'N') = 'N' And " & _
            "Opbillmast.Opc_Slno = '" & slno & "' " & condition & " " & _
            "Union All Select 'OTH' Type,Patsurother.Sr_Slno Slno,Patsurother.Srd_Date InvDate,Nvl(Srn_Qty,0) Qty, " & _
            "Prodescription.Cpt_Code Itemdesc,Prodescription.Pd_Code Itemcode,(Decode(Opbillmast.Opc_Cacr,'R', (Decode(Nvl(Opbillmast.Sc_Code,'-'),'-',Nvl(Patsurother.Pdn_Amount,0),Decode(Nvl(Patsurother.Rpc_Scheme,'N'),'N',0,(Nvl(Patsurother.Pdn_Amount,0))-(Nvl(Patsurother.Rpn_Copayment,0))))),0)+Nvl(Patsurother.PSN_TOTTAXCR,0)) Net, " & _
            "(Decode(Opbillmast.Opc_Cacr,'R', (Decode(Nvl(Opbillmast.Sc_Code,'-'),'-',0, Decode(Nvl(Patsurother.Rpc_Scheme,'N'),'N',(Nvl(Patsurother.Pdn_Amount,0)),(Nvl(Patsurother.Rpn_Copayment,0))))),0)+Nvl(Patsurother.PSN_TOTTAXCH,0)) Ptpay, Doctor.Doc_Regno Doc_Moh,'' Bmc_Cnt,0 " & _
            "Loose,'' Ins_Approvalcode, Nvl(Pdc_Eclaimtype,3) Eclaimtype," & _
            "'' Doc_Concpt,'' Dtc_Alias,Prodescription.Pdc_Alias Seralias,Prodescription.Pdc_Desc Servdesc, (opbillmast.Opc_Insclame)claimFormNo, " & _
            " Patsurother.src_activityid  activityid, patsurother.PSC_REMARKS Remark,patsurother.PSC_MODIFIER  Modifier,'' Labresult,'' Toothno,'' Allowzero From Opbillmast,Patsurgery,Patsurother,Doctor,Prodescription " & _
            "Where Opbillmast.Opc_Slno = Patsurother.Opc_Slno And " & _
            "Patsurgery.Sr_Slno = Patsurother.Sr_Slno And " & _
            "Patsurgery.Src_Andocode = Doctor.Do_Code And " & _
            "Patsurother.Pd_Code = Prodescription.Pd_Code And " & _
            "Nvl(Opbillmast.Opn_Cancel,'N') = 'N' And " & _
            "Nvl(Patsurgery.Src_Cancel,'N') = 'N' AND Prodescription.Pro_surgery = 'A' And " & _
            "Nvl(Patsurother.Src_Cancel,'N') = 'N' And " & _
            "Opbillmast.Opc_Slno = '" & slno & "' " & condition & " " & _
            "Union All Select 'OPR' Type,Receiptdetl.Rpc_Slno Slno,Receiptdetl.Rpd_Date InvDate,1 Qty, " & _
            "NVL(Receiptdetl.RPC_CPTCODE,Prodescription.Cpt_Code) Itemdesc,Prodescription.Pd_Code Itemcode,(Decode(Opbillmast.Opc_Cacr,'R', (Decode(Nvl(Opbillmast.Sc_Code,'-'),'-',Nvl(Receiptdetl.Rpn_Groamt,0) - Nvl(Receiptdetl.Rpn_Disamt,0),Decode(Nvl(Receiptdetl.Rpc_Scheme,'N'),'N',0, (Nvl(Receiptdetl.Rpn_Groamt,0) - Nvl(Receiptdetl.Rpn_Disamt,0))-(Nvl(Receiptdetl.Rpn_Deduct,0))-(Nvl(Receiptdetl.Rpn_Copayment,0))))),0)+Nvl(Receiptdetl.RPN_TOTTAXCR,0)) Net, " & _
            "(Decode(Opbillmast.Opc_Cacr,'R', (Decode(Nvl(Opbillmast.Sc_Code,'-'),'-',0,Decode(Nvl(Receiptdetl.Rpc_Scheme,'N'),'N',(Nvl(Receiptdetl.Rpn_Groamt,0) - " & _
            "Nvl(Receiptdetl.Rpn_Disamt,0)),(Nvl(Receiptdetl.Rpn_Deduct,0))+(Nvl(Receiptdetl.Rpn_Copayment,0))))),0)+Nvl(Receiptdetl.RPN_TOTTAXCH,0)) Ptpay, Doctor.Doc_Regno Doc_Moh,(receiptdetl.rpc_cnt) Bmc_Cnt,0 " & _
            "Loose,'' Ins_Approvalcode, Nvl(Pdc_Eclaimtype,3) Eclaimtype,Doctype.Cpt_Code Doc_Concpt,Doctype.Dtc_Alias,Prodescription.Pdc_Alias Seralias," & _
            "NVL(Receiptdetl.RPC_SCHEMEDESC,Prodescription.Pdc_Desc) Servdesc, (opbillmast.Opc_Insclame)claimFormNo , " & _
            "receiptdetl.rpc_activityid  activityid,Receiptdetl.RPC_REMARKS Remark ,Receiptdetl.RPC_MODIFIER  Modifier,'' Labresult,'' Toothno,Nvl(RECEIPTDETL.RPC_ZERORATE,'N') Allowzero " & _
            "From Opbillmast,Receiptdetl,Receiptmast,Doctor,Prodescription,Doctype " & _
            "Where Opbillmast.Opc_Slno = Receiptdetl.Opc_Slno And " & _
            "Receiptmast.Rpc_Slno = Receiptdetl.Rpc_Slno And " & _
            "Receiptdetl.Do_Code = Doctor.Do_Code And " & _
            "Receiptdetl.Pd_Code = Prodescription.Pd_Code And " & _
            "Doctor.Dt_Code = Doctype.Dt_Code And " & _
            "Nvl(Opbillmast.Opn_Cancel,'N') = 'N' And " & _
            "Nvl(Receiptmast.Rpc_Cancel,'N') = 'N' And " & _
            "Receiptmast.Rpc_Cacr = 'O' And " & _
            "Opbillmast.Opc_Slno = '" & slno & "' " & condition & " " & _
            "Union All Select 'OPR' Type,Receiptdetl.Rpc_Slno Slno,Receiptdetl.Rpd_Date InvDate,0 Qty, " & _
            "NVl(Refundreceiptdetl.RFC_CPTCODE,Prodescription.Cpt_Code) Itemdesc,Prodescription.Pd_Code Itemcode," & _
            "(Decode(Opbillmast.Opc_Cacr,'R', (Decode(Nvl(Opbillmast.Sc_Code,'-'),'-',Nvl(Refundreceiptdetl.Rpn_Groamt,0) - Nvl(Refundreceiptdetl.Rpn_Disamt,0),Decode(Nvl(Refundreceiptdetl.Rpc_Scheme,'N'),'N',0,(Nvl(Refundreceiptdetl.Rpn_Groamt,0) - Nvl(Refundreceiptdetl.Rpn_Disamt,0))-(Nvl(Refundreceiptdetl.Rpn_Rtdeduct,0))-(Nvl(Refundreceiptdetl.Rpn_Rtcopayment,0))))),0)+nvl(Refundreceiptdetl.RFN_TOTTAXCR,0)) * -1 Net, " & _
            "(Decode(Opbillmast.Opc_Cacr,'R',(Decode(Nvl(Opbillmast.Sc_Code,'-'),'-',0,Decode(Nvl(Refundreceiptdetl.Rpc_Scheme,'N'),'N',(Nvl(Refundreceiptdetl.Rpn_Groamt,0) - Nvl(Refundreceiptdetl.Rpn_Disamt,0)),(Nvl(Refundreceiptdetl.Rpn_Rtdeduct,0))+(Nvl(Refundreceiptdetl.Rpn_Rtcopayment,0))))),0)+Nvl(Refundreceiptdetl.RFN_TOTTAXCH,0)) * -1 Ptpay, " & _
            "Doctor.Doc_Regno Doc_Moh,(refundreceiptdetl.rpc_cnt) Bmc_Cnt,0 Loose,'' Ins_Approvalcode, Nvl(Pdc_Eclaimtype,3) Eclaimtype,Doctype.Cpt_Code Doc_Concpt,Doctype.Dtc_Alias,Prodescription.Pdc_Alias Seralias," & _
            "Nvl(Refundreceiptdetl.RPC_SCHEMEDESC,Prodescription.Pdc_Desc) Servdesc, (opbillmast.Opc_Insclame)claimFormNo , " & _
            "receiptdetl.rpc_activityid  activityid ,Receiptdetl.RPC_REMARKS Remark ,Receiptdetl.RPC_MODIFIER  Modifier,'' Labresult,'' Toothno,Nvl(RECEIPTDETL.RPC_ZERORATE,'N') Allowzero " & _
            "From Opbillmast,Receiptdetl,Refundreceiptdetl,Refundreceiptmast,Doctor,Prodescription,Doctype " & _
            "Where Opbillmast.Opc_Slno = Receiptdetl.Opc_Slno And Refundreceiptdetl.Rpc_Slno = Receiptdetl.Rpc_Slno And Refundreceiptdetl.Rpc_Cnt = Receiptdetl.Rpc_Cnt And Refundreceiptmast.Rfc_Slno = Refundreceiptdetl.Rfc_Slno And Doctor.Do_Code = Receiptdetl.Do_Code And Refundreceiptdetl.Pd_Code = Prodescription.Pd_Code And Doctor.Dt_Code = Doctype.Dt_Code And Nvl(Opbillmast.Opn_Cancel,'N') = 'N' And Nvl(Refundreceiptmast.Rfc_Cancel,'N') = 'N' And Refundreceiptmast.Rfc_Cacr = 'O' And " & _
            "Opbillmast.Opc_Slno = '" & slno & "' " & condition & " " & _
            "Union All Select 'BIL' Type,Billdetl.Bmc_Slno Slno,Billdetl.Bmd_Date InvDate,Nvl(Billdetl.Pdn_Qty,0) Qty, " & _
            "NVL(Billdetl.Bdc_Cptcode,Prodescription.Cpt_Code) Itemdesc,Prodescription.Pd_Code Itemcode,(Decode(Opbillmast.Opc_Cacr,'R', (Decode(Nvl(Opbillmast.Sc_Code,'-'),'-',(Nvl(Billdetl.Pdn_Qty,0) * " & _
            "Nvl(Billdetl.Pdn_Rate,0)) - Nvl(Billdetl.Bmn_Disamt,0), Decode(Nvl(Billdetl.Rpc_Scheme,'N'),'N',0,((Nvl(Billdetl.Pdn_Qty,0) * Nvl(Billdetl.Pdn_Rate,0)) - Nvl(Billdetl.Bmn_Disamt,0))-(Nvl(Billdetl.Bmn_Deduct,0))-(Nvl(Billdetl.Rpn_Copayment,0))))),0)+Nvl(Billdetl.BDN_TOTTAXCR,0)) Net, (Decode(Opbillmast.Opc_Cacr,'R', (Decode(Nvl(Opbillmast.Sc_Code,'-'),'-',0,Decode(Nvl(Billdetl.Rpc_Scheme,'N'),'N',((Nvl(Billdetl.Pdn_Qty,0) * Nvl(Billdetl.Pdn_Rate,0)) - " & _
            "Nvl(Billdetl.Bmn_Disamt,0)),(Nvl(Billdetl.Bmn_Deduct,0))+(Nvl(Billdetl.Rpn_Copayment,0))))),0)+Nvl(Billdetl.BDN_TOTTAXCH,0)) Ptpay, Doctor.Doc_Regno Doc_Moh,Billdetl.Bmc_Cnt,0 " & _
            "Loose,Billdetl.Ins_Approvalcode, Nvl(Pdc_Eclaimtype,3) Eclaimtype,'' Doc_Concpt,'' Dtc_Alias,Prodescription.Pdc_Alias Seralias, " & _
            "NVL(Billdetl.BDC_SCHEMEDESC,Prodescription.Pdc_Desc) Servdesc, (opbillmast.Opc_Insclame)claimFormNo , " & _
            "billdetl.bdc_activityid  activityid,billdetl.BDC_REMARKS  Remark,billdetl.BDC_MODIFIER  Modifier,Prodescription.PDC_RESULTREQ_ECLAIM Labresult,Billdetl.BDC_toothno Toothno,Nvl(BILLDETL.BDC_ZERORATE,'N') Allowzero " & _
            "From Opbillmast,Billmast,Billdetl,Doctor,Prodescription " & _
            "Where Opbillmast.Opc_Slno = Billdetl.Opc_Slno And " & _
            "Billmast.Bmc_Slno = Billdetl.Bmc_Slno And " & _
            "Billdetl.Pd_Code = Prodescription.Pd_Code And " & _
            "Nvl(Opbillmast.Opn_Cancel,'N') = 'N' And " & _
            "Nvl(Billmast.Bmc_Cancel,'N') = 'N' And " & _
            "Billmast.Bmc_Cacr = 'O' And " & _
            "Decode(Nvl(Billmast.Pk_Code,'N'),'N',nvl(billdetl.BDC_REQDOCODE,Billmast.Do_Code),nvl(billdetl.BDC_REQDOCODE,Billdetl.Bmc_Do_Code))  = Doctor.Do_Code And " & _
            "Opbillmast.Opc_Slno = '" & slno & "' " & condition & " " & _
            "Union All Select 'BIL' Type,Billdetl.Bmc_Slno Slno,Billdetl.Bmd_Date InvDate,0 Qty, " & _
            "NVl(refundbilldetl.RFC_CPTCODE,Prodescription.Cpt_Code) Itemdesc,Prodescription.Pd_Code Itemcode,(Decode(Opbillmast.Opc_Cacr,'R', (Decode(Nvl(Opbillmast.Sc_Code,'-'),'-',Nvl(Refundbilldetl.Rfn_Netamt,0), Decode(Nvl(Refundbilldetl.Rpc_Scheme,'N'),'N',0,(Nvl(Refundbilldetl.Rfn_Netamt,0))-(Nvl(Refundbilldetl.Rpn_Rtdeduct,0))- (Nvl(Refundbilldetl.Rpn_Rtcopayment,0))))),0)+Nvl(Refundbilldetl.RFN_TOTTAXCR,0)) * -1 Net, " & _
            "(Decode(Opbillmast.Opc_Cacr,'R',(Decode(Nvl(Opbillmast.Sc_Code,'-'),'-',0, Decode(Nvl(Refundbilldetl.Rpc_Scheme,'N'),'N',(Nvl(Refundbilldetl.Rfn_Netamt,0)),(Nvl(Refundbilldetl.Rpn_Rtdeduct,0))+ (Nvl(Refundbilldetl.Rpn_Rtcopayment,0))))),0)+nvl(Refundbilldetl.RFN_TOTTAXCH,0)) * -1 Ptpay, " & _
            "Doctor.Doc_Regno Doc_Moh,Refundbilldetl.Bmc_Cnt,0 " & _
            "Loose,Billdetl.Ins_Approvalcode, Nvl(Pdc_Eclaimtype,3) Eclaimtype,'' Doc_Concpt,'' Dtc_Alias,Prodescription.Pdc_Alias Seralias," & _
            "Nvl(Billdetl.BDC_SCHEMEDESC,Prodescription.Pdc_Desc) Servdesc, (opbillmast.Opc_Insclame)claimFormNo, " & _
            "billdetl.bdc_activityid  activityid,billdetl.BDC_REMARKS  Remark,billdetl.BDC_MODIFIER  Modifier,Prodescription.PDC_RESULTREQ_ECLAIM Labresult,Billdetl.BDC_toothno Toothno,Nvl(BILLDETL.BDC_ZERORATE,'N') Allowzero " & _
            " From Opbillmast,Billdetl,Billmast,Refundbillmast,Refundbilldetl,Doctor,Prodescription " & _
            "Where Opbillmast.Opc_Slno = Billdetl.Opc_Slno And " & _
            "Billmast.Bmc_Slno = Billdetl.Bmc_Slno And " & _
            "Refundbilldetl.Bmc_Slno = Billdetl.Bmc_Slno And " & _
            "Refundbilldetl.Bmc_Cnt = Billdetl.Bmc_Cnt And " & _
            "Refundbillmast.Rfc_Slno = Refundbilldetl.Rfc_Slno And " & _
            "Refundbilldetl.Pd_Code = Prodescription.Pd_Code And " & _
            "Nvl(Opbillmast.Opn_Cancel,'N') = 'N' And " & _
            "Nvl(Billmast.Bmc_Cancel,'N') = 'N' And " & _
            "Nvl(Refundbillmast.Rfc_Cancel,'N') = 'N' And " & _
            "Refundbillmast.Rfc_Cacr = 'O' And " & _
            "Decode(Nvl(Billmast.Pk_Code,'N'),'N',nvl(billdetl.BDC_REQDOCODE,Billmast.Do_Code),nvl(billdetl.BDC_REQDOCODE,Billdetl.Bmc_Do_Code))  = Doctor.Do_Code And " & _
            "Opbillmast.Opc_Slno = '" & slno & "' " & condition & " " & _
            "Union All Select 'PBL' Type,Pbillmast.Bmc_Slno Slno,Pbilldetl.Bmd_Date InvDate,Nvl(Pbilldetl.Bdn_Qty,0) Qty, " & _
            "Meddesc.Itc_Drgcode Itemdesc,Meddesc.It_Code Itemcode,(Decode(Opbillmast.Opc_Cacr,'R', (Decode(Nvl(Opbillmast.Sc_Code,'-'),'-',Nvl(Pbilldetl.Bdn_Amount,0),Decode(Nvl(Pbilldetl.Rpc_Scheme,'N'),'N',0, (Nvl(Pbilldetl.Bdn_Amount,0))-(Nvl(Pbilldetl.Rpn_Copayment,0))))),0)+Nvl(Pbilldetl.BDN_TOTTAXCR,0)) Net, " & _
            "(Decode(Opbillmast.Opc_Cacr,'R',(Decode(Nvl(Opbillmast.Sc_Code,'-'),'-',0,Decode(Nvl(Pbilldetl.Rpc_Scheme,'N'),'N', " & _
            "(Nvl(Pbilldetl.Bdn_Amount,0)),(Nvl(Pbilldetl.Rpn_Copayment,0))))),0)+Nvl(Pbilldetl.BDN_TOTTAXCH,0)) Ptpay, Doctor.Doc_Regno Doc_Moh,'' Bmc_Cnt,Nvl(Bdn_Loose,0) " & _
            "Loose,decode(pbilldetl.INS_PHDTLAPPROVALCODE,null,pbillmast.INS_PHAPPROVALCODE,pbilldetl.INS_PHDTLAPPROVALCODE) Ins_Approvalcode, Itc_Eclaimtype Eclaimtype,'' Doc_Concpt,'' Dtc_Alias,Meddesc.Itc_Alias Seralias, " & _
            "Meddesc.Itc_Desc Servdesc, (opbillmast.Opc_Insclame)claimFormNo , " & _
            "pbilldetl.bdc_activityid  activityid,PBILLDETL.PBC_REMARKS  Remark,PBILLDETL.PBC_MODIFIER  Modifier,'' Labresult,'' Toothno,'' Allowzero From Opbillmast,Pbillmast,Pbilldetl,Doctor,Meddesc " & _
            "Where Opbillmast.Opc_Slno = Pbilldetl.Opc_Slno And Pbillmast.Bmc_Slno = Pbilldetl.Bmc_Slno And Pbillmast.Do_Code = Doctor.Do_Code And Pbilldetl.It_Code = Meddesc.It_Code And Nvl(Opbillmast.Opn_Cancel,'N') = 'N' And Nvl(Pbillmast.Bmc_Cancel,'N') = 'N' And Pbillmast.Bmc_Cacr = 'O' And " & _
            "Opbillmast.Opc_Slno = '" & slno & "' " & condition & " " & _
            "Union All Select 'PBL' Type,Pbillmast.Bmc_Slno Slno,Pbilldetl.Bmd_Date InvDate,Nvl(Mretdetl.Mrn_Qty,0) * -1 Qty, " & _
            "Meddesc.Itc_Drgcode Itemdesc,Meddesc.It_Code Itemcode," & _
            "(Decode(Opbillmast.Opc_Cacr,'R', (Decode(Nvl(Opbillmast.Sc_Code,'-'),'-',Nvl(Mretdetl.Mrn_Amount,0)- Nvl(Mrn_Disamt,0),Decode(Nvl(Mretdetl.Rpc_Scheme,'N'),'N',0,(Nvl(Mretdetl.Mrn_Amount,0)-Nvl(Mrn_Disamt,0))- (Nvl(Mretdetl.Rpn_Rtcopayment,0))))),0)+Nvl(Mretdetl.MRN_TOTTAXCR,0)) * -1 Net, " & _
            "(Decode(Opbillmast.Opc_Cacr,'R', (Decode(Nvl(Opbillmast.Sc_Code,'-'),'-',0,Decode(Nvl(Mretdetl.Rpc_Scheme,'N'),'N',(Nvl(Mretdetl.Mrn_Amount,0)-Nvl(Mrn_Disamt,0)), (Nvl(Mretdetl.Rpn_Rtcopayment,0))))),0)+Nvl(Mretdetl.MRN_TOTTAXCH,0)) * -1 Ptpay, Doctor.Doc_Regno Doc_Moh,'' Bmc_Cnt,Nvl(Mrn_Loose,0) * -1  " & _
            "Loose,decode(pbilldetl.INS_PHDTLAPPROVALCODE,null,pbillmast.INS_PHAPPROVALCODE,pbilldetl.INS_PHDTLAPPROVALCODE) Ins_Approvalcode, Itc_Eclaimtype Eclaimtype,'' Doc_Concpt,'' Dtc_Alias,Meddesc.Itc_Alias Seralias,Meddesc.Itc_Desc Servdesc, (opbillmast.Opc_Insclame)claimFormNo, " & _
            "Pbilldetl.bdc_activityid  activityid,PBILLDETL.PBC_REMARKS  Remark,PBILLDETL.PBC_MODIFIER  Modifier,'' Labresult,'' Toothno,'' Allowzero From Opbillmast,Pbillmast,Pbilldetl,Mretdetl,Doctor,Meddesc " & _
            "Where Opbillmast.Opc_Slno = Pbilldetl.Opc_Slno And " & _
            "Pbilldetl.Bmc_Slno = Mretdetl.Bmc_Slno And " & _
            "Pbilldetl.Bmc_Slno = Pbillmast.Bmc_Slno And " & _
            "Pbilldetl.It_Code = Mretdetl.It_Code And " & _
            "Pbilldetl.Itc_Docno = Mretdetl.Itc_Docno And " & _
            "Pbilldetl.Itc_Doctype = Mretdetl.Itc_Doctype And " & _
            "Pbilldetl.Itc_Slno = Mretdetl.Itc_Slno And " & _
            "Pbillmast.Do_Code = Doctor.Do_Code And " & _
            "Mretdetl.It_Code = Meddesc.It_Code And " & _
            "Nvl(Opbillmast.Opn_Cancel,'N') = 'N' And " & _
            "Nvl(Pbillmast.Bmc_Cancel,'N') = 'N' And " & _
            "Pbillmast.Bmc_Cacr = 'O' And " & _
            "Mretdetl.Mrc_Cacr = 'O' And " & _
            "Nvl(Mretdetl.Mrc_Cancel,'N') = 'N' And " & _
            "Opbillmast.Opc_Slno = '" & slno & "' " & condition & " " & _
            "Union All Select 'SUR' Type,Sr_Slno Slno,Srd_Date InvDate,1 Qty,nvl(patsurgery.src_cptcode,Surmast.Src_Eclaimcode) Itemdesc, Surmast.Sr_Code ItemCode, " & _
            "(Decode(Opbillmast.Opc_Cacr,'R',(Decode(Nvl(Opbillmast.Sc_Code,'-'),'-',Nvl(Srn_Operation,0)-Nvl(Patsurgery.Srn_Operdis,0), Decode(Nvl(Patsurgery.Srn_Operscheme,'N'),'N',0,(Nvl(Srn_Operation,0))-Nvl(Patsurgery.Srn_Operdis,0)-Nvl(Patsurgery.Srn_Opercopayamt,0)))),0)+Nvl(Patsurgery.SRN_OPERTOTTAXCR,0)) Net, (Decode(Opbillmast.Opc_Cacr,'R',(Decode(Nvl(Opbillmast.Sc_Code,'-'),'-',0, Decode(Nvl(Patsurgery.Srn_Operscheme,'N'),'N',(Nvl(Srn_Operation,0)-Nvl(Patsurgery.Srn_Operdis,0)),Nvl(Patsurgery.Srn_Opercopayamt,0)))))+nvl(Patsurgery.SRN_OPERTOTTAXCH,0)) " & _
            "Ptpay,Doctor.Doc_Regno Doc_Moh,'' Bmc_Cnt,0 " & _
            "Loose,'' Ins_Approvalcode, " & _
            "Nvl(Src_Eclaimtype,3) Eclaimtype,'' Doc_Concpt,'' Dtc_Alias,Surmast.Src_Alias Seralias,Initcap(nvl(patsurgery.SRC_SCHEMEDESC,Surmast.Src_Desc)) Servdesc, (opbillmast.Opc_Insclame)claimFormNo, " & _
            "patsurgery.src_activityid  activityid,Patsurgery.PSC_REMARKS  Remark,PATSURGERY.PSC_MODIFIER  Modifier,'' Labresult,'' Toothno,'' Allowzero From Patsurgery,Opbillmast,Doctor,Surmast Where Opbillmast.Opc_Slno = Patsurgery.Operation_Opslno " & _
            "And Doctor.Do_Code = Patsurgery.Src_Chdocode And Patsurgery.Sr_Code = Surmast.Sr_Code And Nvl(Patsurgery.Src_Cancel,'N') = 'N' And Nvl(Opbillmast.Opn_Cancel,'N') = 'N' And Opbillmast.Opc_Cacr = 'R' " & _
            "And Opbillmast.Opc_Slno = '" & slno & "' " & condition & " " & _
            "Union All Select 'SUR' Type,Sr_Slno Slno,Srd_Date InvDate,1 Qty,nvl(patsurgery.src_cptcode,Surmast.Src_Eclaimcode) Itemdesc, Surmast.Sr_Code ItemCode, " & _
            "(Decode(Opbillmast.Opc_Cacr,'R',(Decode(Nvl(Opbillmast.Sc_Code,'-'),'-',Nvl(Srn_Theater,0)-Nvl(Patsurgery.Srn_Theardis,0), Decode(Nvl(Patsurgery.Srn_Therscheme,'N'),'N',0,(Nvl(Srn_Theater,0))-Nvl(Patsurgery.Srn_Theardis,0)-Nvl(Patsurgery.Srn_Thercopayamt,0)))),0)+Nvl(Patsurgery.SRN_THEATTOTTAXCR,0)) Net, " & _
            "(Decode(Opbillmast.Opc_Cacr,'R',(Decode(Nvl(Opbillmast.Sc_Code,'-'),'-',0, Decode(Nvl(Patsurgery.Srn_Therscheme,'N'),'N',(Nvl(Srn_Theater,0)-Nvl(Patsurgery.Srn_Theardis,0)),Nvl(Patsurgery.Srn_Thercopayamt,0)))))+Nvl(Patsurgery.SRN_THEATTOTTAXCH,0)) Ptpay,Doctor.Doc_Regno Doc_Moh,'' Bmc_Cnt,0 " & _
            "Loose,'' Ins_Approvalcode, Nvl(Src_Eclaimtype,3) Eclaimtype,'' Doc_Concpt,'' Dtc_Alias,Surmast.Src_Alias Seralias,Initcap(nvl(patsurgery.SRC_SCHEMEDESC,Surmast.Src_Desc)) Servdesc, (opbillmast.Opc_Insclame)claimFormNo, " & _
            "patsurgery.src_activityid  activityid,Patsurgery.PSC_REMARKS  Remark,PATSURGERY.PSC_MODIFIER  Modifier,'' Labresult,'' Toothno,'' Allowzero From Patsurgery,Opbillmast,Doctor,Surmast Where Opbillmast.Opc_Slno = Patsurgery.Theater_Opslno " & _
            "And Doctor.Do_Code = Patsurgery.Src_Chdocode And Patsurgery.Sr_Code = Surmast.Sr_Code And Nvl(Patsurgery.Src_Cancel,'N') = 'N' And Nvl(Opbillmast.Opn_Cancel,'N') = 'N' And Opbillmast.Opc_Cacr = 'R' " & _
            "And Opbillmast.Opc_Slno = '" & slno & "' " & condition & " " & _
            "Union All Select 'SUR' Type,Sr_Slno Slno,Srd_Date InvDate,1 Qty,nvl(patsurgery.src_cptcode,Surmast.Src_Eclaimcode) Itemdesc, Surmast.Sr_Code ItemCode, " & _
            "Decode(Opbillmast.Opc_Cacr,'R',(Decode(Nvl(Opbillmast.Sc_Code,'-'),'-',Nvl(Patsurgery.Srn_Chief,0), Decode(Nvl(Patsurgery.Srn_Chiefscheme,'N'),'N',0,Nvl(Patsurgery.Srn_Chief,0)-Nvl(Patsurgery.Srn_Chiefcopayamt,0)))),0) Net, " & _
            "Decode(Opbillmast.Opc_Cacr,'R',(Decode(Nvl(Opbillmast.Sc_Code,'-'),'-',0, Decode(Nvl(Patsurgery.Srn_Chiefscheme,'N'),'N',Nvl(Patsurgery.Srn_Chief,0),Nvl(Patsurgery.Srn_Chiefcopayamt,0))))) Ptpay,Doctor.Doc_Regno Doc_Moh,'' Bmc_Cnt,0 " & _
            "Loose,'' Ins_Approvalcode, Nvl(Src_Eclaimtype,3) Eclaimtype,'' Doc_Concpt,'' Dtc_Alias,Surmast.Src_Alias Seralias,Initcap(nvl(patsurgery.SRC_SCHEMEDESC,Surmast.Src_Desc)) Servdesc, (opbillmast.Opc_Insclame)claimFormNo, " & _
            "patsurgery.src_activityid  activityid,Patsurgery.PSC_REMARKS  Remark,PATSURGERY.PSC_MODIFIER  Modifier,'' Labresult,'' Toothno,'' Allowzero From Patsurgery,Opbillmast,Doctor,Surmast Where Opbillmast.Opc_Slno = " & _
            "Patsurgery.Chief_Opslno And Doctor.Do_Code = Patsurgery.Src_Chdocode And Patsurgery.Sr_Code = Surmast.Sr_Code And Nvl(Patsurgery.Src_Cancel,'N') = 'N' And Nvl(Opbillmast.Opn_Cancel,'N') = 'N' And Opbillmast.Opc_Cacr = 'R' " & _
            "And Opbillmast.Opc_Slno = '" & slno & "' " & condition & " " & _
            "Union All Select 'SUR' Type,Sr_Slno Slno,Srd_Date InvDate,1 Qty,nvl(patsurgery.src_cptcode,Surmast.Src_Eclaimcode) Itemdesc, Surmast.Sr_Code ItemCode, " & _
            "Decode(Opbillmast.Opc_Cacr,'R',(Decode(Nvl(Opbillmast.Sc_Code,'-'),'-',Nvl(Patsurgery.Srn_1Stasst,0), Decode(Nvl(Patsurgery.Srn_1Stascheme,'N'),'N',0,Nvl(Patsurgery.Srn_1Stasst,0)-Nvl(Patsurgery.Srn_1Stacopayamt,0)))),0) Net, " & _
            "Decode(Opbillmast.Opc_Cacr,'R',(Decode(Nvl(Opbillmast.Sc_Code,'-'),'-',0, Decode(Nvl(Patsurgery.Srn_1Stascheme,'N'),'N',Nvl(Patsurgery.Srn_1Stasst,0),Nvl(Patsurgery.Srn_1Stacopayamt,0))))) Ptpay,Doctor.Doc_Regno Doc_Moh,'' Bmc_Cnt,0 " & _
            "Loose,'' Ins_Approvalcode, Nvl(Src_Eclaimtype,3) Eclaimtype,'' Doc_Concpt,'' Dtc_Alias,Surmast.Src_Alias Seralias,Initcap(nvl(patsurgery.SRC_SCHEMEDESC,Surmast.Src_Desc)) Servdesc, (opbillmast.Opc_Insclame)claimFormNo, " & _
            "patsurgery.src_activityid  activityid,Patsurgery.PSC_REMARKS  Remark,PATSURGERY.PSC_MODIFIER  Modifier,'' Labresult,'' Toothno,'' Allowzero From Patsurgery,Opbillmast,Doctor,Surmast Where Opbillmast.Opc_Slno = " & _
            "Patsurgery.D1Stasst_Opslno And Doctor.Do_Code = Patsurgery.Src_1Sdocode And Patsurgery.Sr_Code = Surmast.Sr_Code And Nvl(Patsurgery.Src_Cancel,'N') = 'N' And Nvl(Opbillmast.Opn_Cancel,'N') = 'N' And Opbillmast.Opc_Cacr = 'R' " & _
            "And Opbillmast.Opc_Slno = '" & slno & "' " & condition & " " & _
            "Union All Select 'SUR' Type,Sr_Slno Slno,Srd_Date InvDate,1 Qty,nvl(patsurgery.src_cptcode,Surmast.Src_Eclaimcode) Itemdesc, Surmast.Sr_Code ItemCode, " & _
            "Decode(Opbillmast.Opc_Cacr,'R',(Decode(Nvl(Opbillmast.Sc_Code,'-'),'-',Nvl(Patsurgery.Srn_2Ndasst,0), Decode(Nvl(Patsurgery.Srn_2Ndascheme,'N'),'N',0,Nvl(Patsurgery.Srn_2Ndasst,0)-Nvl(Patsurgery.Srn_2Ndacopayamt,0)))),0) Net, " & _
            "Decode(Opbillmast.Opc_Cacr,'R',(Decode(Nvl(Opbillmast.Sc_Code,'-'),'-',0, Decode(Nvl(Patsurgery.Srn_2Ndascheme,'N'),'N',Nvl(Patsurgery.Srn_2Ndasst,0),Nvl(Patsurgery.Srn_2Ndacopayamt,0))))) Ptpay,Doctor.Doc_Regno Doc_Moh,'' Bmc_Cnt,0 " & _
            "Loose,'' Ins_Approvalcode, Nvl(Src_Eclaimtype,3) Eclaimtype,'' Doc_Concpt,'' Dtc_Alias,Surmast.Src_Alias Seralias,Initcap(nvl(patsurgery.SRC_SCHEMEDESC,Surmast.Src_Desc)) Servdesc, (opbillmast.Opc_Insclame)claimFormNo , " & _
            "patsurgery.src_activityid  activityid,Patsurgery.PSC_REMARKS  Remark,PATSURGERY.PSC_MODIFIER  Modifier,'' Labresult,'' Toothno,'' Allowzero From Patsurgery,Opbillmast,Doctor,Surmast Where Opbillmast.Opc_Slno = " & _
            "Patsurgery.D2Ndasst_Opslno And Doctor.Do_Code = Patsurgery.Src_2Ndocode And Patsurgery.Sr_Code = Surmast.Sr_Code And Nvl(Patsurgery.Src_Cancel,'N') = 'N' And Nvl(Opbillmast.Opn_Cancel,'N') = 'N' And Opbillmast.Opc_Cacr = 'R' " & _
            "And Opbillmast.Opc_Slno = '" & slno & "' " & condition & " " & _
            "Union All Select 'SUR' Type,Sr_Slno Slno,Srd_Date InvDate,1 Qty,nvl(patsurgery.src_cptcode,Surmast.Src_Eclaimcode) Itemdesc, Surmast.Sr_Code ItemCode, " & _
            "Decode(Opbillmast.Opc_Cacr,'R',(Decode(Nvl(Opbillmast.Sc_Code,'-'),'-',Nvl(Patsurgery.Srn_3Rdasst,0), Decode(Nvl(Patsurgery.Srn_3Rdascheme,'N'),'N',0,Nvl(Patsurgery.Srn_3Rdasst,0)-Nvl(Patsurgery.Srn_3Rdaopayamt,0)))),0) Net, " & _
            "Decode(Opbillmast.Opc_Cacr,'R',(Decode(Nvl(Opbillmast.Sc_Code,'-'),'-',0, Decode(Nvl(Patsurgery.Srn_3Rdascheme,'N'),'N',Nvl(Patsurgery.Srn_3Rdasst,0),Nvl(Patsurgery.Srn_3Rdaopayamt,0))))) Ptpay,Doctor.Doc_Regno Doc_Moh,'' Bmc_Cnt,0 " & _
            "Loose,'' Ins_Approvalcode, Nvl(Src_Eclaimtype,3) Eclaimtype,'' Doc_Concpt,'' Dtc_Alias,Surmast.Src_Alias Seralias,Initcap(nvl(patsurgery.SRC_SCHEMEDESC,Surmast.Src_Desc)) Servdesc, (opbillmast.Opc_Insclame)claimFormNo, " & _
            "patsurgery.src_activityid  activityid,Patsurgery.PSC_REMARKS  Remark,PATSURGERY.PSC_MODIFIER  Modifier ,'' Labresult,'' Toothno,'' Allowzero From Patsurgery,Opbillmast,Doctor,Surmast Where Opbillmast.Opc_Slno = " & _
            "Patsurgery.D3Rdasst_Opslno And Doctor.Do_Code = Patsurgery.Src_3Rdocode And Patsurgery.Sr_Code = Surmast.Sr_Code And Nvl(Patsurgery.Src_Cancel,'N') = 'N' And Nvl(Opbillmast.Opn_Cancel,'N') = 'N' And Opbillmast.Opc_Cacr = 'R' " & _
            "And Opbillmast.Opc_Slno = '" & slno & "' " & condition & " " & _
            "Union All Select 'SUR' Type,Sr_Slno Slno,Srd_Date InvDate,1 Qty,nvl(patsurgery.src_cptcode,Surmast.Src_Eclaimcode) Itemdesc, Surmast.Sr_Code ItemCode, " & _
            "Decode(Opbillmast.Opc_Cacr,'R',(Decode(Nvl(Opbillmast.Sc_Code,'-'),'-',Nvl(Patsurgery.Srn_Guest,0), Decode(Nvl(Patsurgery.Srn_Guestscheme,'N'),'N',0,Nvl(Patsurgery.Srn_Guest,0)-Nvl(Patsurgery.Srn_Guestopayamt,0)))),0) Net, " & _
            "Decode(Opbillmast.Opc_Cacr,'R',(Decode(Nvl(Opbillmast.Sc_Code,'-'),'-',0, Decode(Nvl(Patsurgery.Srn_Guestscheme,'N'),'N',Nvl(Patsurgery.Srn_Guest,0),Nvl(Patsurgery.Srn_Guestopayamt,0))))) Ptpay,Doctor.Doc_Regno Doc_Moh,'' Bmc_Cnt,0 " & _
            "Loose,'' Ins_Approvalcode, Nvl(Src_Eclaimtype,3) Eclaimtype,'' Doc_Concpt,'' Dtc_Alias,Surmast.Src_Alias Seralias,Initcap(nvl(patsurgery.SRC_SCHEMEDESC,Surmast.Src_Desc)) Servdesc, (opbillmast.Opc_Insclame)claimFormNo ,patsurgery.src_activityid " & _
            " activityid,Patsurgery.PSC_REMARKS  Remark,PATSURGERY.PSC_MODIFIER  Modifier,'' Labresult,'' Toothno,'' Allowzero From Patsurgery,Opbillmast,Doctor,Surmast Where Opbillmast.Opc_Slno = Patsurgery.Guest_Opslno And Doctor.Do_Code = Patsurgery.Src_Gudocode " & _
            "And Patsurgery.Sr_Code = Surmast.Sr_Code And Nvl(Patsurgery.Src_Cancel,'N') = 'N' And Nvl(Opbillmast.Opn_Cancel,'N') = 'N' And Opbillmast.Opc_Cacr = 'R' And Opbillmast.Opc_Slno = '" & slno & "' " & condition & " " & _
            "Union All Select 'SUR' Type,Sr_Slno Slno,Srd_Date InvDate,1 Qty,nvl(patsurgery.src_cptcode,Surmast.Src_Eclaimcode) Itemdesc, Surmast.Sr_Code ItemCode, " & _
            "Decode(Opbillmast.Opc_Cacr,'R',(Decode(Nvl(Opbillmast.Sc_Code,'-'),'-',(Nvl(Patsurgery.Srn_Antest,0)-Nvl(Patsurgery.Srn_Antdis,0)), Decode(Nvl(Patsurgery.Srn_Ant1Scheme,'N'),'N',0,(Nvl(Patsurgery.Srn_Antest,0)-Nvl(Patsurgery.Srn_Antdis,0)) - " & _
            "Nvl(Patsurgery.Srn_Ant1Opayamt,0)))),0) Net, " & _
            "Decode(Opbillmast.Opc_Cacr,'R',(Decode(Nvl(Opbillmast.Sc_Code,'-'),'-',0, Decode(Nvl(Patsurgery.Srn_Ant1Scheme,'N'),'N',(Nvl(Patsurgery.Srn_Antest,0)-Nvl(Patsurgery.Srn_Antdis,0)) , Nvl(Patsurgery.Srn_Ant1Opayamt,0))))) Ptpay,Doctor.Doc_Regno Doc_Moh," & _
            "'' Bmc_Cnt,0 Loose,'' Ins_Approvalcode,Nvl(Src_Eclaimtype,3) Eclaimtype,'' Doc_Concpt,'' Dtc_Alias, Surmast.Src_Alias Seralias,Initcap(nvl(patsurgery.SRC_SCHEMEDESC,Surmast.Src_Desc)) Servdesc, (opbillmast.Opc_Insclame)claimFormNo ," & _
            "patsurgery.src_activityid  activityid,Patsurgery.PSC_REMARKS  Remark,PATSURGERY.PSC_MODIFIER  Modifier,'' Labresult,'' Toothno,'' Allowzero From Patsurgery,Opbillmast,Doctor,Surmast Where Opbillmast.Opc_Slno = Patsurgery.Antest_Opslno And " & _
            "Doctor.Do_Code = Patsurgery.Src_Andocode And Patsurgery.Sr_Code = Surmast.Sr_Code And Nvl(Patsurgery.Src_Cancel,'N') = 'N' And Nvl(Opbillmast.Opn_Cancel,'N') = 'N' And Opbillmast.Opc_Cacr = 'R' " & _
            "And Opbillmast.Opc_Slno = '" & slno & "' " & condition & " " & _
            "Union All Select 'SUR' Type,Sr_Slno Slno,Srd_Date InvDate,1 Qty,nvl(patsurgery.src_cptcode,Surmast.Src_Eclaimcode) Itemdesc, Surmast.Sr_Code ItemCode, " & _
            "Decode(Opbillmast.Opc_Cacr,'R',(Decode(Nvl(Opbillmast.Sc_Code,'-'),'-',Nvl(Patsurgery.Srn_Antest2,0), Decode(Nvl(Patsurgery.Srn_Ant2Scheme,'N'),'N',0,Nvl(Patsurgery.Srn_Antest2,0)-Nvl(Patsurgery.Srn_Ant2Opayamt,0)))),0) Net, " & _
            "Decode(Opbillmast.Opc_Cacr,'R',(Decode(Nvl(Opbillmast.Sc_Code,'-'),'-',0, Decode(Nvl(Patsurgery.Srn_Ant2Scheme,'N'),'N',Nvl(Patsurgery.Srn_Antest2,0),Nvl(Patsurgery.Srn_Ant2Opayamt,0))))) Ptpay, " & _
            "Doctor.Doc_Regno Doc_Moh,'' Bmc_Cnt,0 Loose, '' Ins_Approvalcode," & _
            "Nvl(Src_Eclaimtype,3) Eclaimtype,'' Doc_Concpt,'' Dtc_Alias,Surmast.Src_Alias Seralias,Initcap(nvl(patsurgery.SRC_SCHEMEDESC,Surmast.Src_Desc)) Servdesc, (opbillmast.Opc_Insclame)claimFormNo ,patsurgery.src_activityid " & _
            "activityid,Patsurgery.PSC_REMARKS  Remark,PATSURGERY.PSC_MODIFIER  Modifier,'' Labresult,'' Toothno ,'' Allowzero From Patsurgery,Opbillmast,Doctor,Surmast " & _
            "Where Opbillmast.Opc_Slno = Patsurgery.Antest2_Opslno And Doctor.Do_Code = Patsurgery.Src_Andocode2 And Patsurgery.Sr_Code = Surmast.Sr_Code And Nvl(Patsurgery.Src_Cancel,'N') = 'N' And Nvl(Opbillmast.Opn_Cancel,'N') = 'N' " & _
            "And Opbillmast.Opc_Cacr = 'R' And Opbillmast.Opc_Slno = '" & slno & "' " & condition & " Union All " & _
            "Select 'SURD' Type,Patsurgery.Sr_Slno Slno,Patsurgery.Srd_Date InvDate,1 Qty,Initcap(Procategory.Pcc_Desc) Itemdesc, Procategory.Pc_Code ItemCode, " & _
            "(Decode(Opbillmast.Opc_Cacr,'R',(Decode(Nvl(Opbillmast.Sc_Code,'-'),'-',Nvl(Patsurdetl.Srn_Amount,0)  - Nvl(Patsurdetl.Srn_Discount,0), Decode(Nvl(Patsurdetl.Rpc_Scheme,'N'),'N',0,(Nvl(Patsurdetl.Srn_Amount,0)  - Nvl(Patsurdetl.Srn_Discount,0))-(Nvl(Patsurdetl.Rpn_Copayment,0))))),0)+ " & _
            "Nvl(Patsurdetl.PSN_TOTTAXCR,0)) Net, (Decode(Opbillmast.Opc_Cacr,'R',(Decode(Nvl(Opbillmast.Sc_Code,'-'),'-',0, Decode(Nvl(Patsurdetl.Rpc_Scheme,'N'),'N', " & _
            "(Nvl(Patsurdetl.Srn_Amount,0)  - Nvl(Patsurdetl.Srn_Discount,0)),(Nvl(Patsurdetl.Rpn_Copayment,0))))))+nvl(Patsurdetl.PSN_TOTTAXCH,0)) Net,Doctor.Doc_Regno Doc_Moh,'' Bmc_Cnt,0 " & _
            "Loose,'' Ins_Approvalcode," & _
            "Nvl(Pcc_Eclaimtype,3) Eclaimtype,'' Doc_Concpt,'' Dtc_Alias,Procategory.Pcc_Alias Seralias,Procategory.Pcc_Desc Servdesc, (opbillmast.Opc_Insclame)claimFormNo,patsurdetl.src_activityid " & _
            "activityid,Patsurdetl.PSC_REMARKS  Remark  ,PATSURDETL.PSC_MODIFIER  Modifier,'' Labresult,'' Toothno,'' Allowzero From Opbillmast,Patsurgery,Patsurdetl,Procategory,Doctor Where Opbillmast.Opc_Slno = Patsurdetl.Opc_Slno And Patsurgery.Sr_Slno = Patsurdetl.Sr_Slno " & _
            "And Patsurdetl.Pc_Code = Procategory.Pc_Code And Doctor.Do_Code = Patsurgery.Src_Chdocode And Nvl(Opbillmast.Opn_Cancel,'N') = 'N' And Nvl(Patsurgery.Src_Cancel,'N') = 'N' And Nvl(Patsurdetl.Src_Cancel,'N') = 'N' " & _
            "And Opbillmast.Opc_Cacr = 'R' And Opbillmast.Opc_Slno = '" & slno & "' " & condition & " " & _
            "Union All Select 'BIL' Type,Billdetl.Bmc_Slno Slno,Billdetl.Bmd_Date InvDate,0 Qty, NVl(refundbilldetl.RFC_CPTCODE,Prodescription.Cpt_Code) Itemdesc,Prodescription.Pd_Code Itemcode, " & _
            "(Decode(Opbillrefundmast.Roc_Cacr,'R', (Decode(Nvl(Opbillmast.Sc_Code,'-'),'-',Nvl(Refundbilldetl.Rfn_Netamt,0), Decode(Nvl(Refundbilldetl.Rpc_Scheme,'N'),'N',0,(Nvl(Refundbilldetl.Rfn_Netamt,0))-(Nvl(Refundbilldetl.Rpn_Rtdeduct,0))- " & _
            "(Nvl(Refundbilldetl.Rpn_Rtcopayment,0))))),0)+Nvl(Refundbilldetl.RFN_TOTTAXCR,0)) * -1 Net, " & _
            "(Decode(Opbillrefundmast.Roc_Cacr,'R',(Decode(Nvl(Opbillmast.Sc_Code,'-'),'-',0, Decode(Nvl(Refundbilldetl.Rpc_Scheme,'N'),'N',(Nvl(Refundbilldetl.Rfn_Netamt,0)),(Nvl(Refundbilldetl.Rpn_Rtdeduct,0))+ " & _
            "(Nvl(Refundbilldetl.Rpn_Rtcopayment,0))))))+Nvl(Refundbilldetl.RFN_TOTTAXCH,0)) * -1 Ptpay, Doctor.Doc_Regno Doc_Moh,Refundbilldetl.Bmc_Cnt,0 Loose,Billdetl.Ins_Approvalcode, Nvl(Pdc_Eclaimtype,3) Eclaimtype,'' Doc_Concpt," & _
            "'' Dtc_Alias,Prodescription.Pdc_Alias Seralias,Nvl(Billdetl.BDC_SCHEMEDESC,Prodescription.Pdc_Desc) Servdesc, (opbillmast.Opc_Insclame)claimFormNo , " & _
            "billdetl.bdc_activityid  activityid,billdetl.BDC_REMARKS  Remark,billdetl.BDC_MODIFIER  Modifier,Prodescription.PDC_RESULTREQ_ECLAIM Labresult,Billdetl.BDC_toothno Toothno,Nvl(BILLDETL.BDC_ZERORATE,'N') Allowzero From Opbillmast,Opbillrefundmast,Billdetl,Billmast,Refundbillmast,Refundbilldetl,Doctor,Prodescription Where Opbillmast.Opc_Slno = Opbillrefundmast.Opc_Slno And Opbillrefundmast.Roc_Slno = Refundbillmast.Roc_Slno And " & _
            "Opbillmast.Opc_Slno = Billdetl.Opc_Slno And Billmast.Bmc_Slno = Billdetl.Bmc_Slno And Refundbilldetl.Bmc_Slno = Billdetl.Bmc_Slno And Refundbilldetl.Bmc_Cnt = Billdetl.Bmc_Cnt And Refundbillmast.Rfc_Slno = Refundbilldetl.Rfc_Slno And Refundbilldetl.Pd_Code = Prodescription.Pd_Code And Nvl(Opbillmast.Opn_Cancel,'N') = 'N' " & _
                    "And Nvl(Billmast.Bmc_Cancel,'N') = 'N' And Nvl(Refundbillmast.Rfc_Cancel,'N') = 'N' And Refundbillmast.Rfc_Cacr = 'R'  And Opbillrefundmast.Roc_Cacr = 'R' And Decode(Nvl(Billmast.Pk_Code,'N'),'N',nvl(billdetl.BDC_REQDOCODE,Billmast.Do_Code),nvl(billdetl.BDC_REQDOCODE,Billdetl.Bmc_Do_Code))  = " & _
            "Doctor.Do_Code And Opbillmast.Opc_Slno = '" & slno & "' " & condition & " " & _
            "Union All Select 'OPR' Type,Receiptdetl.Rpc_Slno Slno,Receiptdetl.Rpd_Date InvDate,0 Qty, " & _
            "NVL(Receiptdetl.RPC_CPTCODE,Prodescription.Cpt_Code) Itemdesc,Prodescription.Pd_Code Itemcode, " & _
            "(Decode(Opbillrefundmast.Roc_Cacr,'R', (Decode(Nvl(Opbillmast.Sc_Code,'-'),'-',Nvl(Refundreceiptdetl.Rpn_Groamt,0) - Nvl(Refundreceiptdetl.Rpn_Disamt,0),Decode(Nvl(Refundreceiptdetl.Rpc_Scheme,'N'),'N',0,(Nvl(Refundreceiptdetl.Rpn_Groamt,0) - Nvl(Refundreceiptdetl.Rpn_Disamt,0))-(Nvl(Refundreceiptdetl.Rpn_Rtdeduct,0))-(Nvl(Refundreceiptdetl.Rpn_Rtcopayment,0))))),0)+Nvl(Refundreceiptdetl.RFN_TOTTAXCR,0)) * -1 Net, " & _
            "(Decode(Opbillrefundmast.Roc_Cacr,'R',(Decode(Nvl(Opbillmast.Sc_Code,'-'),'-',0,Decode(Nvl(Refundreceiptdetl.Rpc_Scheme,'N'),'N',(Nvl(Refundreceiptdetl.Rpn_Groamt,0) - Nvl(Refundreceiptdetl.Rpn_Disamt,0)),(Nvl(Refundreceiptdetl.Rpn_Rtdeduct,0))+(Nvl(Refundreceiptdetl.Rpn_Rtcopayment,0))))))+Nvl(Refundreceiptdetl.RFN_TOTTAXCH,0)) * -1 Ptpay,Doctor.Doc_Regno Doc_Moh,(refundreceiptdetl.rpc_cnt) Bmc_Cnt,0  Loose, " & _
            "'' Ins_Approvalcode,Nvl(Pdc_Eclaimtype,3) Eclaimtype,Doctype.Cpt_Code Doc_Concpt,Doctype.Dtc_Alias,Prodescription.Pdc_Alias Seralias," & _
            "NVL(Receiptdetl.RPC_SCHEMEDESC,Prodescription.Pdc_Desc) Servdesc, (opbillmast.Opc_Insclame)claimFormNo," & _
            " receiptdetl.rpc_activityid  activityid  ,Receiptdetl.RPC_REMARKS Remark ,Receiptdetl.RPC_MODIFIER  Modifier,'' Labresult,'' Toothno,Nvl(RECEIPTDETL.RPC_ZERORATE,'N') Allowzero  From Opbillmast,Opbillrefundmast,Receiptdetl,Refundreceiptdetl,Refundreceiptmast,Doctor,Prodescription,Doctype " & _
            "Where Opbillmast.Opc_Slno = Opbillrefundmast.Opc_Slno And Opbillrefundmast.Roc_Slno = Refundreceiptmast.Roc_Slno And Opbillmast.Opc_Slno = Receiptdetl.Opc_Slno And Refundreceiptdetl.Rpc_Slno = Receiptdetl.Rpc_Slno And Refundreceiptdetl.Rpc_Cnt = Receiptdetl.Rpc_Cnt And Refundreceiptdetl.Pd_Code = Receiptdetl.Pd_Code And Refundreceiptmast.Rfc_Slno = Refundreceiptdetl.Rfc_Slno And Doctor.Do_Code = Receiptdetl.Do_Code And " & _
            "Refundreceiptdetl.Pd_Code = Prodescription.Pd_Code And Doctor.Dt_Code = Doctype.Dt_Code And Nvl(Opbillmast.Opn_Cancel,'N') = 'N' And Nvl(Refundreceiptmast.Rfc_Cancel,'N') = 'N' And Refundreceiptmast.Rfc_Cacr = 'R' And Opbillrefundmast.Roc_Cacr = 'R' And Opbillmast.Opc_Slno = '" & slno & "' " & condition & ") " & _
            "Group By Type,Slno,InvDate,Itemdesc,Itemcode,Doc_Moh,Bmc_Cnt,Ins_Approvalcode,Eclaimtype," & _
            "Seralias,Servdesc,Doc_Concpt,Dtc_Alias,claimFormNo, activityid,Remark,Modifier,Labresult,Toothno,Allowzero having not  (SUM (Net) <= 0 and allowzero='N')"


            ' This block adds pharmacy lines whose insurer share sums to exactly zero while the
            ' line's scheme flag is 'Y'. Its Opc_Cacr column carries that flag, which the first
            ' block's rows do not, and it is part of the grouping key. The block reads no return
            ' rows (Mretdetl), so returned quantities are not netted here. It must keep the same
            ' 25 columns, in the same order, as the first block.
            sqlstr = sqlstr & _
            " Union All Select Type,Slno,InvDate,Itemdesc,Itemcode,Doc_Moh,Bmc_Cnt,Ins_Approvalcode,Eclaimtype," & _
            "Seralias,Servdesc,Doc_Concpt,Dtc_Alias, Sum(Loose) Loose,Sum(Qty) Qty," & _
            "Sum(Net) Net,Sum(Ptpay) Ptpay,claimFormNo,activityid,Remark,Modifier,Labresult,Toothno,Allowzero,Opc_Cacr  From ( " & _
            " Select 'PBL' Type,Pbillmast.Bmc_Slno Slno,Pbilldetl.Bmd_Date InvDate,Nvl(Pbilldetl.Bdn_Qty,0) Qty, " & _
            "Meddesc.Itc_Drgcode Itemdesc,Meddesc.It_Code Itemcode,(Decode(Opbillmast.Opc_Cacr,'R', (Decode(Nvl(Opbillmast.Sc_Code,'-'),'-',Nvl(Pbilldetl.Bdn_Amount,0),Decode(Nvl(Pbilldetl.Rpc_Scheme,'N'),'N',0, (Nvl(Pbilldetl.Bdn_Amount,0))-(Nvl(Pbilldetl.Rpn_Copayment,0))))),0)+Nvl(Pbilldetl.BDN_TOTTAXCR,0)) Net, " & _
            "(Decode(Opbillmast.Opc_Cacr,'R',(Decode(Nvl(Opbillmast.Sc_Code,'-'),'-',0,Decode(Nvl(Pbilldetl.Rpc_Scheme,'N'),'N', " & _
            "(Nvl(Pbilldetl.Bdn_Amount,0)),(Nvl(Pbilldetl.Rpn_Copayment,0))))),0)+Nvl(Pbilldetl.BDN_TOTTAXCH,0)) Ptpay, " & _
            "Doctor.Doc_Regno Doc_Moh,'' Bmc_Cnt,Nvl(Bdn_Loose,0) " & _
            "Loose,decode(pbilldetl.INS_PHDTLAPPROVALCODE,null,pbillmast.INS_PHAPPROVALCODE,pbilldetl.INS_PHDTLAPPROVALCODE) Ins_Approvalcode, " & _
            "Itc_Eclaimtype Eclaimtype,'' Doc_Concpt,'' Dtc_Alias,Meddesc.Itc_Alias Seralias, " & _
            "Meddesc.Itc_Desc Servdesc, (opbillmast.Opc_Insclame)claimFormNo , " & _
            "pbilldetl.bdc_activityid  activityid,PBILLDETL.PBC_REMARKS  Remark,PBILLDETL.PBC_MODIFIER  Modifier,'' Labresult,'' Toothno,'' Allowzero,nvl(Pbilldetl.Rpc_Scheme,'N')Opc_Cacr" & _
            " From Opbillmast,Pbillmast,Pbilldetl,Doctor,Meddesc " & _
            "Where Opbillmast.Opc_Slno = Pbilldetl.Opc_Slno " & _
            "And Pbillmast.Bmc_Slno = Pbilldetl.Bmc_Slno And Pbillmast.Do_Code = Doctor.Do_Code And Pbilldetl.It_Code = Meddesc.It_Code And Nvl(Opbillmast.Opn_Cancel,'N') = 'N' And Nvl(Pbillmast.Bmc_Cancel,'N') = 'N' And Pbillmast.Bmc_Cacr = 'O' " & _
            "And Opbillmast.Opc_Slno = '" & slno & "' " & condition & ")  " & _
           " Group By Type,Slno,InvDate,Itemdesc,Itemcode,Doc_Moh,Bmc_Cnt,Ins_Approvalcode,Eclaimtype," & _
            "Seralias,Servdesc,Doc_Concpt,Dtc_Alias,claimFormNo, activityid,Remark,Modifier,Labresult,Toothno,Allowzero,Opc_Cacr Having (Sum(Net) = 0 and Opc_Cacr='Y')"

            ' The first block's HAVING keeps a group when Sum(Net) is above 0 or when Allowzero is
            ' not 'N'. Oracle treats the '' literal as NULL. For the OTH, PBL, SUR and SURD
            ' branches, which emit '' as Allowzero, the test allowzero='N' is therefore unknown,
            ' and the group survives only when Sum(Net) > 0. OPR and BIL rows take Allowzero from
            ' the zero-rate flag, which defaults to 'N'. A line flagged 'Y' is kept even when
            ' Sum(Net) is 0 or below.
            SqlCmd.CommandText = sqlstr
            ' Using closes the reader before the connection is closed. Load takes column names
            ' from the query aliases, so the names callers read are Type, Slno, Net, Ptpay and so
            ' on, as aliased in the first branch.
            Using rdr As OleDb.OleDbDataReader = SqlCmd.ExecuteReader()
                ' A refund row has Qty 0 and negated Net and Ptpay. Because the Group By key
                ' covers every non-summed column, it folds into the charge it reverses only when
                ' all those columns match. Example: a BIL line with Qty 2 and Net 90, plus a
                ' refund of 90, gives one group with Qty 2 and Net 0, which the HAVING drops
                ' unless Allowzero is 'Y'. Pharmacy returns also subtract their Qty and Loose. The
                ' SUR branches give one row per fee part. Parts that share Src_Chdocode and every
                ' other key column, such as the operation, theater and chief fees, can sum into a
                ' single row.
                dt.Load(rdr)
            End Using
            ' Close runs only on success. On failure, the Dispose calls in Finally release the
            ' connection.
            SqlConn.Close()
            ' Every returned row has an Opc_Cacr column. Rows from the first block hold DBNull
            ' there, because '' is NULL in Oracle, and rows from the second block hold 'Y', since
            ' its HAVING keeps only that flag. Callers can use this to tell the two blocks apart.
            ' The statement has no ORDER BY, so rows come back in whatever order the server
            ' returns them.
            Return dt
        Catch ex As Exception
            ' This reads HttpContext.Current.Request, so the method must run inside an ASP.NET
            ' request. Outside one, this line itself throws from the Catch and the original
            ' exception is not logged. The exception object is passed along with its message.
            ObjAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Callers get Nothing here, not a partial table, even when some rows had already
            ' loaded.
            Return Nothing
        Finally
            ' Finally also runs after Return dt above, so the command and connection are disposed
            ' on both paths. Calling Dispose after Close is harmless for OleDbConnection.
            SqlCmd.Dispose()
            ' dt is not disposed because it is the value returned on success, and from then on it
            ' belongs to the caller.
            SqlConn.Dispose()
        End Try
    End Function

End Class
