' Gathers the billable lines of one outpatient visit from eight sources into a single DataTable
' for printing. GetConsolidatedPrint opens an OleDb connection from AppSettings and assembles one
' Oracle-dialect statement in three string pieces, so that only the receipt description changes
' with docNameInVisitOnly. It then binds the same visit key to all eight positional placeholders
' and loads the sorted result. Nothing is shared between calls: connection, command and table are
' all local, and Finally disposes command and connection. Errors are written to the log file
' through AppSettings and turned into a Nothing return.
Imports FentaVo.Sysatro.CAS.Core
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports System.Data
Imports System.Data.SqlClient.SqlException
Imports System.Web.HttpContext

Partial Public Class OPBillDAL

#Region "Print Bill"

    ''' <summary>
    ''' Builds every printable bill line for one visit, whose key is opcslno. It returns a table of
    ''' 33 columns, or Nothing if any step fails. Callers must test for Nothing before they read
    ''' rows. A visit with no lines gives an empty table that still has its columns.
    ''' </summary>
    Public Function GetConsolidatedPrint(ByVal opcslno As String, Optional ByVal docNameInVisitOnly As String = "N") As DataTable

        ' AppSettings supplies both the connection string and the SaveTextToFile logger. It is
        ' created before the Try, so the Catch can still log with it. An exception thrown by its
        ' constructor is not caught here and reaches the caller directly.
        Dim appset As New AppSettings()
        Dim oRetTable As DataTable
        ' The command and connection are declared outside the Try so that the Finally block can
        ' reach them.
        Dim oCommand As OleDbCommand
        Dim oConnection As OleDbConnection
        ' Holds the statement text, which is built in three pieces. The head ends just before the
        ' receipt branch's description. One of two description fragments follows. The tail holds
        ' the rest of the receipt branch, the other four branches and the outer ORDER BY. That
        ' ORDER BY sorts on Billtype first, so every billtype 1 line (services, packages,
        ' receipts, pharmacy) precedes every surgery line. Within each Billtype, lines are sorted
        ' by category description, then bill number, then item description.
        Dim sqltext As String = ""


        ' Both objects are constructed before the Try is entered, so the Dispose calls in Finally
        ' never meet Nothing, even when opening the connection fails.
        oCommand = New OleDbCommand()
        oConnection = New OleDbConnection
        ' The table starts empty and is filled only by Load. On the failure path it is dropped and
        ' Nothing is returned instead.
        oRetTable = New DataTable

        ' Everything from opening the connection through loading the rows runs inside this Try. A
        ' bad connection string, a database error during execution and a failed read therefore all
        ' end in the same Catch.
        Try



            ' The connection string is fetched from AppSettings on every call, and the connection
            ' lives only for this one query.
            oConnection.ConnectionString = appset.GetConnectionString
            ' The connection is opened before the statement text is built, so a connection failure
            ' skips the string work and goes straight to the Catch.
            oConnection.Open()
            ' In the pharmacy branch below, Rpn_Rate depends on Itc_Mrptype: 'N' takes Itn_Mrp as
            ' is, 'B' divides it by Itn_Pack and Itn_Strip, and any other value divides it by
            ' Itn_Strip only. Groamt is that rate times Bdn_Qty plus a loose rate, further divided
            ' by Itn_Breakqty, times Bdn_Loose. Each part is 0 when its quantity is 0. Type 'B'
            ' with Mrp 120, Pack 2, Strip 10, Breakqty 2, Bdn_Qty 3 and Bdn_Loose 4 gives rate 6,
            ' loose rate 3 and Groamt 18 + 12 = 30.
            oCommand.Connection = oConnection

            ' Eight branches joined by Union All. Billtype 1 covers services without a package,
            ' package services, receipts and pharmacy. Billtype 2 covers operation charges,
            ' theater charges, other surgery items and surgery details. Union All matches columns
            ' by position, not by alias, so the names from the first branch are the ones the outer
            ' select sees. Any change to one branch's column order must be made in all eight. The
            ' outer select drops the Taxsplit columns each branch computes.
            sqltext = "Select Billtype,Slno,Rpd_Date,Rp_No,Pc_Code,Pcc_Desc,Pd_Code,Pdc_Desc,Cpt_Code, " _
           & "Pdc_Alias,Rpn_Qty,Rpn_Rate,Groamt,Rpn_Disamt,Rpn_Netamt,Adv,Rpn_Refund,Rpn_Deduct, " _
           & "Rpn_Copayment,Rpc_Scheme,Pcn_Oporder,Disper,Rpn_Copaymentper,Rpn_Ptpayable,Paypay,Cramt, " _
           & "Taxper,Taxch,Taxcr,Tottax,Cessch,Cesscr,Totcess " _
           & "From( " _
           & "Select 1 Billtype,Billdetl.Bmc_Slno Slno,Billdetl.Bmd_Date Rpd_Date,Billdetl.Bm_No Rp_No, " _
           & "Procategory.Pc_Code,Procategory.Pcc_Desc,Billdetl.Pd_Code,Initcap(Pdc_Desc) Pdc_Desc,Cpt_Code,Pdc_Alias,Nvl(Pdn_Qty,0) Rpn_Qty, " _
           & "Nvl(Billdetl.Pdn_Rate,0) Rpn_Rate,Nvl(Pdn_Qty,0) * Nvl(Billdetl.Pdn_Rate,0) Groamt, " _
           & "Nvl(Bmn_Disamt,0) Rpn_Disamt,Nvl(Bmn_Netamt,0) Rpn_Netamt,0 Adv,Nvl(Bdn_Refundop,0) Rpn_Refund, " _
           & "Nvl(Bmn_Deduct,0) Rpn_Deduct,Nvl(Rpn_Copayment,0) Rpn_Copayment,Nvl(Rpc_Scheme,'N') Rpc_Scheme, " _
           & "Nvl(Pcn_Oporder,0) Pcn_Oporder,Nvl(Bmn_Disper,0) Disper,Nvl(Rpn_Copaymentper,0) Rpn_Copaymentper, " _
           & "Nvl(Opbillmast.Rpn_Ptpayable,0) Rpn_Ptpayable, " _
           & "Decode(Opc_Cacr,'C',Nvl(Bmn_Netamt,0),'M',0,'R',Decode(Nvl(Opbillmast.Sc_Code, '-'),'-',0, " _
           & "Decode(Nvl(Rpc_Scheme,'N'),'N',Nvl(Bmn_Netamt,0),Nvl(Bmn_Deduct,0) + Nvl(Rpn_Copayment,0)))) Paypay, " _
           & "Decode(Opc_Cacr,'C',0,'M',0,'R',Decode(Nvl(Opbillmast.Sc_Code,'-'),'-',Nvl(Bmn_Netamt,0), " _
           & "Decode(Nvl(Rpc_Scheme,'N'),'N',0,Nvl(Bmn_Netamt,0) - " _
           & "(Nvl(Bmn_Deduct,0) + Nvl(Rpn_Copayment,0))))) Cramt, " _
           & "Nvl(Bdn_Taxper,0) Taxper,Nvl(Bdn_Tottaxch,0) Taxch,Nvl(Bdn_Tottaxcr,0) Taxcr,Nvl(Bdn_Tottax,0) Tottax, " _
           & "Nvl(Billdetl.Bdn_Taxsplit1,0) Taxsplit1,Nvl(Billdetl.Bdn_Taxsplit2,0) Taxsplit2, " _
           & "Nvl(Billdetl.Bdn_Taxsplit1ch,0) Taxsplit1ch,Nvl(Billdetl.Bdn_Taxsplit2ch,0) Taxsplit2ch, " _
           & "Nvl(Billdetl.Bdn_Taxsplit1cr,0) Taxsplit1cr,Nvl(Billdetl.Bdn_Taxsplit2cr,0) Taxsplit2cr, " _
           & "Nvl(Bdn_Totcessch,0) Cessch,Nvl(Bdn_Totcesscr,0) Cesscr,Nvl(Billdetl.Bdn_Totcess,0) Totcess " _
           & "From Billdetl,Vw_Prodescription,Billcounter,Procategory,Progroup,Opbillmast " _
           & "Where Opbillmast.Opc_Slno         = Billdetl.Opc_Slno " _
           & "And Billdetl.Pd_Code              = Vw_Prodescription.Pd_Code " _
           & "And Opbillmast.Mh_Code            = Vw_Prodescription.Mh_Code " _
           & "And Billcounter.Ou_Code           = Billdetl.Ou_Code " _
           & "And Billdetl.Pk_Code             Is Null " _
           & "And Vw_Prodescription.Pg_Code        = Progroup.Pg_Code " _
           & "And Progroup.Pc_Code              = Procategory.Pc_Code " _
           & "And ((Nvl(Pdn_Qty,0) * Nvl(Billdetl.Pdn_Rate,0)) > 0 Or Nvl(Billdetl.Bdc_Zerorate,'N') = 'Y') " _
           & "And Billdetl.Opc_Slno             = ? " _
           & "Union All " _
           & "Select 1 Billtype,Billdetl.Bmc_Slno Slno,Billdetl.Bmd_Date Rpd_Date,Billdetl.Bm_No Rp_No, " _
           & "Packagemaster.Pk_Code Pc_Code,'Package' Pcc_Desc,Billdetl.Pd_Code,Initcap(Pdc_Desc) Pdc_Desc,Cpt_Code, " _
           & "Pkc_Desc Pdc_Alias,Nvl(Pdn_Qty,0) Rpn_Qty,Nvl(Billdetl.Pdn_Rate,0) Rpn_Rate,Nvl(Pdn_Qty,0) * Nvl(Billdetl.Pdn_Rate,0) Groamt, " _
           & "Nvl(Bmn_Disamt,0) Rpn_Disamt,Nvl(Bmn_Netamt,0) Rpn_Netamt,0 Adv,Nvl(Bdn_Refundop,0) Rpn_Refund, " _
           & "Nvl(Bmn_Deduct,0) Rpn_Deduct,Nvl(Rpn_Copayment,0) Rpn_Copayment,Nvl(Rpc_Scheme,'N') Rpc_Scheme, " _
           & "Nvl(Pcn_Oporder,0) Pcn_Oporder,Nvl(Bmn_Disper,0) Disper,Nvl(Rpn_Copaymentper,0) Rpn_Copaymentper, " _
           & "Nvl(Opbillmast.Rpn_Ptpayable,0) Rpn_Ptpayable, " _
           & "Decode(Opc_Cacr,'C',Nvl(Bmn_Netamt,0),'M',0,'R',Decode(Nvl(Opbillmast.Sc_Code, '-'),'-',0, " _
           & "Decode(Nvl(Rpc_Scheme,'N'),'N',Nvl(Bmn_Netamt,0),Nvl(Bmn_Deduct,0) + Nvl(Rpn_Copayment,0)))) Paypay, " _
           & "Decode(Opc_Cacr,'C',0,'M',0,'R',Decode(Nvl(Opbillmast.Sc_Code,'-'),'-',Nvl(Bmn_Netamt,0), " _
           & "Decode(Nvl(Rpc_Scheme,'N'),'N',0,Nvl(Bmn_Netamt,0) - " _
           & "(Nvl(Bmn_Deduct,0) + Nvl(Rpn_Copayment,0))))) Cramt, " _
           & "Nvl(Bdn_Taxper,0) Taxper,Nvl(Bdn_Tottaxch,0) Taxch,Nvl(Bdn_Tottaxcr,0) Taxcr,Nvl(Bdn_Tottax,0) Tottax, " _
           & "Nvl(Billdetl.Bdn_Taxsplit1,0) Taxsplit1,Nvl(Billdetl.Bdn_Taxsplit2,0) Taxsplit2, " _
           & "Nvl(Billdetl.Bdn_Taxsplit1ch,0) Taxsplit1ch,Nvl(Billdetl.Bdn_Taxsplit2ch,0) Taxsplit2ch, " _
           & "Nvl(Billdetl.Bdn_Taxsplit1cr,0) Taxsplit1cr,Nvl(Billdetl.Bdn_Taxsplit2cr,0) Taxsplit2cr, " _
           & "Nvl(Bdn_Totcessch,0) Cessch,Nvl(Bdn_Totcesscr,0) Cesscr,Nvl(Billdetl.Bdn_Totcess,0) Totcess " _
           & "From Billdetl,Vw_Prodescription,Billcounter,Procategory,Progroup,Packagemaster,Opbillmast " _
           & "Where Opbillmast.Opc_Slno  = Billdetl.Opc_Slno " _
           & "And Billdetl.Pd_Code       = Vw_Prodescription.Pd_Code " _
           & "And Opbillmast.Mh_Code     = Vw_Prodescription.Mh_Code " _
           & "And Billdetl.Pk_Code       = Packagemaster.Pk_Code " _
           & "And Billcounter.Ou_Code    = Billdetl.Ou_Code " _
           & "And Vw_Prodescription.Pg_Code = Progroup.Pg_Code " _
           & "And Progroup.Pc_Code       = Procategory.Pc_Code " _
           & "And Billdetl.Pk_Code      Is Not Null " _
           & "And Billdetl.Opc_Slno      = ? " _
           & "Union All " _
           & "Select 1 Billtype,Receiptdetl.Rpc_Slno Slno,Receiptdetl.Rpd_Date, Receiptdetl.Rp_No,Procategory.Pc_Code,Procategory.Pcc_Desc,Receiptdetl.Pd_Code, "

            ' Only an exact, case-sensitive "Y" adds the doctor's name to the description. It
            ' affects the receipt branch only. Initcap covers the description, the "-[Dr." text
            ' and the name, and the closing "]" is added after it.
            If docNameInVisitOnly = "Y" Then
                ' Oracle's || joins the pieces, and Initcap capitalises the first letter of each
                ' word and lowers the rest. A description 'blood test' with doctor name 'ABC'
                ' therefore becomes 'Blood Test-[Dr.Abc]'. A null doctor name is treated by || as
                ' empty and gives 'Blood Test-[Dr.]'. The alias stays Pdc_Desc and the fragment
                ' ends with a comma, so the column position and the Cpt_Code that follows in the
                ' tail are unchanged.
                sqltext = sqltext & "initcap((pdc_desc)||'-['||'Dr.'|| Doctor.Doc_Name)||']' Pdc_Desc,"
            Else
                ' Without the flag, the description is plain Initcap(Pdc_Desc), as in the other
                ' branches that read Vw_Prodescription. The Doctor join in the tail still applies
                ' either way.
                sqltext = sqltext & " Initcap(Pdc_Desc) Pdc_Desc, "
            End If

            ' Receipt quantity defaults to 1 when null, where the other branches default to 0.
            ' Receipt lines are inner-joined to Doctor whatever docNameInVisitOnly holds, so a
            ' receipt without a matching Do_Code is left out. Receipt lines also need Rpn_Groamt
            ' above zero or Rpc_Zerorate = 'Y'.
            sqltext = sqltext & "Cpt_Code,Pdc_Alias,Nvl(Rpn_Qty,1) Rpn_Qty,Nvl(Rpn_Rate,0) Rpn_Rate, " _
           & "Nvl(Rpn_Groamt,0) Groamt,Nvl(Rpn_Disamt,0) Rpn_Disamt,Nvl(Rpn_Netamt,0) Rpn_Netamt, " _
           & "0 As Adv,Nvl(Receiptdetl.Rpn_Oprefund,0) Rpn_Refund,Nvl(Rpn_Deduct,0) Rpn_Deduct, " _
           & "Nvl(Rpn_Copayment,0) Rpn_Copayment,Nvl (Rpc_Scheme, 'N') Rpc_Scheme, " _
           & "Nvl(Pcn_Oporder,0) Pcn_Oporder,Nvl(Rpn_Disper,0) Rpn_Disper,Nvl(Rpn_Copaymentper,0) Rpn_Copaymentper, " _
           & "Nvl(Opbillmast.Rpn_Ptpayable,0) Rpn_Ptpayable, " _
           & "Decode(Opc_Cacr,'C',Rpn_Netamt,'M',0,'R',Decode(Nvl(Opbillmast.Sc_Code,'-'),'-',0, " _
           & "Decode(Nvl(Rpc_Scheme,'N'),'N',Nvl(Rpn_Netamt,0),Nvl(Rpn_Deduct,0) + Nvl(Rpn_Copayment,0)))) Paypay, " _
           & "Decode(Opc_Cacr,'C',0,'M',0,'R',Decode(Nvl(Opbillmast.Sc_Code,'-'),'-',Nvl(Rpn_Netamt,0), " _
           & "Decode(Nvl(Rpc_Scheme,'N'),'N',0,Nvl(Rpn_Netamt,0) - " _
           & "(Nvl(Rpn_Deduct,0) + Nvl(Rpn_Copayment,0))))) Cramt, " _
           & "Nvl(Rpn_Taxper,0) Taxper,Nvl(Rpn_Tottaxch,0) Taxch,Nvl(Rpn_Tottaxcr,0) Taxcr,Nvl(Rpn_Tottax,0) Tottax, " _
           & "Nvl(Receiptdetl.Rpn_Taxsplit1,0) Taxsplit1,Nvl(Receiptdetl.Rpn_Taxsplit2,0) Taxsplit2, " _
           & "Nvl(Receiptdetl.Rpn_Taxsplit1ch,0) Taxsplit1ch,Nvl(Receiptdetl.Rpn_Taxsplit2ch,0) Taxsplit2ch, " _
           & "Nvl(Receiptdetl.Rpn_Taxsplit1cr,0) Taxsplit1cr,Nvl(Receiptdetl.Rpn_Taxsplit2cr,0) Taxsplit2cr, " _
           & "0 Cessch,0 Cesscr,0 Totcess " _
           & "From Receiptdetl,Vw_Prodescription,Progroup,Procategory,Opbillmast,Doctor " _
           & "Where Opbillmast.Opc_Slno  = Receiptdetl.Opc_Slno " _
           & "And Opbillmast.Mh_Code     = Vw_Prodescription.Mh_Code And Receiptdetl.Pd_Code    = Vw_Prodescription.Pd_Code " _
           & "And Vw_Prodescription.Pg_Code = Progroup.Pg_Code And Progroup.Pc_Code       = Procategory.Pc_Code " _
           & "And (Nvl(Rpn_Groamt,0) > 0 Or Nvl(Receiptdetl.Rpc_Zerorate,'N') = 'Y') " _
           & "And   receiptdetl.Do_Code     = Doctor.Do_Code " _
           & "And Receiptdetl.Opc_Slno   = ? " _
           & "Union All " _
           & "Select 1 Billtype,Pbilldetl.Bmc_Slno Slno,Pbilldetl.Bmd_Date Rpd_Date,Pbilldetl.Bm_No Rp_No, " _
           & "Procategory.Pc_Code,Procategory.Pcc_Desc,Pbilldetl.It_Code Pd_Code,Initcap(Meddesc.Itc_Desc) Pdc_Desc,Itc_Drgcode Cpt_Code, " _
           & "Meddesc.Itc_Alias Pdc_Alias,Nvl(Bdn_Qty,0) + Nvl(Bdn_Loose,0) Rpn_Qty, " _
           & "Decode(Pbilldetl.Itc_Mrptype,'N',Pbilldetl.Itn_Mrp,'B',Nvl(Pbilldetl.Itn_Mrp,0)/Nvl(Pbilldetl.Itn_Pack,0)/Nvl(Pbilldetl.Itn_Strip,0), " _
           & "Nvl(Pbilldetl.Itn_Mrp,0)/Nvl(Pbilldetl.Itn_Strip,0)) Rpn_Rate, " _
           & "Decode(Nvl(Bdn_Qty,0),0,0,Decode(Pbilldetl.Itc_Mrptype,'N',Nvl(Pbilldetl.Itn_Mrp,0),'B',Nvl(Pbilldetl.Itn_Mrp,0)/Nvl(Pbilldetl.Itn_Pack,0)/Nvl(Pbilldetl.Itn_Strip,0)," _
           & "Nvl(Pbilldetl.Itn_Mrp,0)/Nvl(Pbilldetl.Itn_Strip,0)) * (Pbilldetl.Bdn_Qty)) + Decode(Nvl(Bdn_Loose,0),0,0,Decode(Pbilldetl.Itc_Mrptype,'N',Nvl(Pbilldetl.Itn_Mrp,0)/Nvl(Meddesc.Itn_Breakqty,0),'B', " _
           & "Nvl(Pbilldetl.Itn_Mrp,0)/Nvl(Meddesc.Itn_Breakqty,0)/Nvl(Pbilldetl.Itn_Pack,0)/Nvl(Pbilldetl.Itn_Strip,0)," _
           & "Nvl(Pbilldetl.Itn_Mrp,0)/Nvl(Pbilldetl.Itn_Strip,0)/Nvl(Meddesc.Itn_Breakqty,0)) * Nvl(Pbilldetl.Bdn_Loose,0)) Groamt, " _
           & "Nvl(Bmn_Disamt,0) Rpn_Disamt,Nvl(Bdn_Amount,0) Rpn_Netamt,0 Adv,Nvl(Pbilldetl.Bdn_Refundop,0) Rpn_Refund,0 Rpn_Deduct,Nvl(Rpn_Copayment,0) Rpn_Copayment, " _
           & "Rpc_Scheme,Nvl(Pcn_Oporder,0) Pcn_OPorder,Nvl(Bmn_Disper,0) Disper,Nvl(Rpn_Copaymentper,0) Rpn_Copaymentper, " _
           & "Nvl(Opbillmast.Rpn_Ptpayable,0) Rpn_Ptpayable, " _
           & "Decode(Opc_Cacr,'C',Bdn_Amount,'M',0,'R',Decode(Nvl(Opbillmast.Sc_Code,'-'),'-',0,Decode(Nvl(Rpc_Scheme,'N'),'N',Bdn_Amount,Nvl(Rpn_Copayment,0)))) Paypay, " _
           & "Decode(Opc_Cacr,'C',0,'M',0,'R',Decode(Nvl(Opbillmast.Sc_Code, '-'),'-',Bdn_Amount,Decode(Nvl(Rpc_Scheme,'N'),'N',0,Bdn_Amount - Nvl(Rpn_Copayment,0)))) Cramt, " _
           & "Nvl(Txn_Salper,0) Taxper,Nvl(Bdn_Tottaxch,0) Taxch,Nvl(Bdn_Tottaxcr,0) Taxcr,Nvl(Bmn_Saletax,0) Tottax, " _
           & "Nvl(Pbilldetl.Bdn_Sgstamt,0) Taxsplit1,Nvl(Pbilldetl.Bdn_Cgstamt,0) Taxsplit2, " _
           & "Nvl(Pbilldetl.Bdn_Taxsplit1ch,0) Taxsplit1ch,Nvl(Pbilldetl.Bdn_Taxsplit2ch,0) Taxsplit2ch, " _
           & "Nvl(Pbilldetl.Bdn_Taxsplit1cr,0) Taxsplit1cr,Nvl(Pbilldetl.Bdn_Taxsplit2cr,0) Taxsplit2cr, " _
           & "Decode(Nvl(Opbillmast.Sc_Code,'-'),'-',Nvl(Pbilldetl.Bmn_Cess,0),Decode(Nvl(Pbilldetl.Rpc_Scheme,'N'),'N', " _
           & "Nvl(Pbilldetl.Bmn_Cess,0),0)) Cessch, " _
           & "Decode(Nvl(Opbillmast.Sc_Code,'-'),'-',0,Decode(Nvl(Pbilldetl.Rpc_Scheme,'N'),'N',0, " _
           & "Nvl(Pbilldetl.Bmn_Cess,0))) Cesscr, " _
           & "Nvl(Pbilldetl.Bmn_Cess,0) Totcess " _
           & "From Pbilldetl,Meddesc,Pharmacy,vw_Opparam,Procategory,Opbillmast " _
           & "Where Opbillmast.Opc_Slno = Pbilldetl.Opc_Slno " _
           & "And Pbilldetl.It_Code     = Meddesc.It_Code " _
           & "And Pbilldetl.Ou_Code     = Pharmacy.Ou_Code " _
           & "And vw_Opparam.Opc_Medccode  = Procategory.Pc_Code " _
           & "And Pbilldetl.Opc_Slno    = ? " _
           & "And Opbillmast.MH_CODE    = vw_Opparam.MH_CODE " _
           & "Union All " _
           & "Select 2 Billtype,Sr_Slno Slno,Srd_Date Rpd_Date,'' Rp_No,Surmast.Sr_Code Pc_Code, " _
           & "Src_Desc Pcc_Desc,Opc_Oper Pd_Code,Initcap(Nvl(Pcc_Desc,'Operation Charge')) Pdc_Desc,Pcc_Eclaimcode Cpt_Code,Pcc_Alias Pdc_Alias,1 Rpn_Qty, " _
           & "Nvl(Patsurgery.Srn_Operation,0) Rpn_Rate,Nvl(Patsurgery.Srn_Operation,0) Rpn_Groamt, " _
           & "Nvl(Patsurgery.Srn_Operdis,0) Rpn_Disamt,Nvl(Patsurgery.Srn_Operation,0) - Nvl(Patsurgery.Srn_Operdis,0) Rpn_Netamt, " _
           & "0 Adv,0 Rpn_Refund,0 Rpn_Deduct,Nvl(Srn_Opercopayamt,0) Rpn_Copayment,Nvl(Srn_Operscheme,'N') Rpc_Scheme, " _
           & "Nvl(Pcn_Oporder,0) Pcn_Oporder,Nvl(Srn_Operdisper,0) Disper,Nvl(Srn_Opercopayper,0) Rpn_Copaymentper, " _
           & "Nvl(Opbillmast.Rpn_Ptpayable,0) Rpn_Ptpayable, " _
           & "Decode(Opc_Cacr,'C',(Nvl(Srn_Operation,0) - Nvl(Srn_Operdis,0)),'M',0,'R',Decode(Nvl(Opbillmast.Sc_Code,'-'),'-',0,Decode(Nvl(Srn_Operscheme,'N'),'N',(Nvl(Srn_Operation,0) - Nvl(Srn_Operdis,0)), " _
           & "Nvl(Srn_Opercopayamt,0)))) Paypay, " _
           & "Decode(Opc_Cacr,'C',0,'M',0,'R',Decode(Nvl(Opbillmast.Sc_Code,'-'),'-',(Nvl(Srn_Operation,0) - Nvl(Srn_Operdis,0)),Decode(Nvl(Srn_Operscheme, " _
           & "'N'),'N',0,(Nvl(Srn_Operation,0) - Nvl(Srn_Operdis,0)) - Nvl(Srn_Opercopayamt,0)))) Cramt, " _
           & "Nvl(Srn_Opertaxper,0) Taxper,Nvl(Srn_Opertottaxch,0) Taxch,Nvl(Srn_Opertottaxcr,0) Taxcr,Nvl(Srn_Opertottax,0) Tottax, " _
           & "Nvl(Patsurgery.Srn_Opertaxsplit1,0) Taxsplit1,Nvl(Patsurgery.Srn_Opertaxsplit2,0) Taxsplit2, " _
           & "Nvl(Patsurgery.Srn_Opertaxsplit1ch,0) Taxsplit1ch,Nvl(Patsurgery.Srn_Opertaxsplit2ch,0) Taxsplit2ch, " _
           & "Nvl(Patsurgery.Srn_Opertaxsplit1cr,0) Taxsplit1cr,Nvl(Patsurgery.Srn_Opertaxsplit2cr,0) Taxsplit2cr, " _
           & "0 Cessch,0 Cesscr,0 Totcess " _
           & "From Patsurgery,Surmast,vw_Opparam,Opbillmast,Procategory " _
           & "Where Opbillmast.Opc_Slno         = Operation_Opslno " _
           & "And Patsurgery.Sr_Code            = Surmast.Sr_Code " _
           & "And vw_Opparam.Opc_Oper              = Procategory.Pc_Code " _
           & "And Patsurgery.Srn_Operation      > 0 And Nvl(Patsurgery.Src_Cancel,'N')='N' " _
           & "And Operation_Opslno              = ? " _
           & "And Opbillmast.MH_CODE    = vw_Opparam.MH_CODE " _
           & "Union All " _
           & "Select 2 Billtype,Sr_Slno Slno,Srd_Date Rpd_Date,'' Rp_No,Surmast.Sr_Code Pc_Code, Src_Desc Pcc_Desc," _
           & "Opc_Ther Pd_Code,Initcap(Nvl(Pcc_Desc,'Theater Charge')) Pdc_Desc,Pcc_Eclaimcode Cpt_Code,Pcc_Alias Pdc_Alias,1 Rpn_Qty, " _
           & "Nvl(Patsurgery.Srn_Theater,0)  Rpn_Rate,Nvl(Patsurgery.Srn_Theater,0) Groamt,Nvl(Patsurgery.Srn_Theardis,0) Rpn_Disamt, " _
           & "Nvl(Patsurgery.Srn_Theater,0) - Nvl(Patsurgery.Srn_Theardis,0) Net,0 Adv,0 Rpn_Refund,0 Rpn_Deduct, " _
           & "Nvl(Srn_Thercopayamt,0) Rpn_Copayment,Nvl(Srn_Therscheme, " _
           & "'N') Rpc_Scheme,Nvl(Pcn_Oporder,0) Pcn_Oporder, " _
           & "Nvl(Srn_Theardisper,0) Disper,Nvl(Srn_Thercopayper,0) Rpn_Copaymentper,Nvl(Opbillmast.Rpn_Ptpayable,0) Rpn_Ptpayable, " _
           & "Decode(Opc_Cacr,'C',(Nvl(Srn_Theater,0) - Nvl(Srn_Theardis,0)),'M',0,'R',Decode(Nvl(Opbillmast.Sc_Code,'-'),'-',0,Decode(Nvl(Srn_Therscheme,'N'),'N',(Nvl(Srn_Theater,0) - Nvl(Srn_Theardis,0)), " _
           & "Nvl(Srn_Thercopayamt,0)))) Paypay, " _
           & "Decode(Opc_Cacr,'C',0,'M',0,'R',Decode(Nvl(Opbillmast.Sc_Code,'-'),'-',(Nvl(Srn_Theater,0) - Nvl(Srn_Theardis,0)),Decode(Nvl(Srn_Therscheme,'N'),'N',0,(Nvl(Srn_Theater,0) - Nvl(Srn_Theardis,0)) - Nvl (Srn_Thercopayamt, 0)))) Cramt, " _
           & "Nvl(Srn_Theattaxper,0) Taxper,Nvl(Srn_Theattottaxch,0) Taxch,Nvl(Srn_Theattottaxcr,0) Taxcr,Nvl(Srn_Theattottax,0) Tottax, " _
           & "Nvl(Patsurgery.Srn_Theattaxsplit1,0) Taxsplit1,Nvl(Patsurgery.Srn_Theattaxsplit2,0) Taxsplit2, " _
           & "Nvl(Patsurgery.Srn_Theattaxsplit1ch,0) Taxsplit1ch,Nvl(Patsurgery.Srn_Theattaxsplit2ch,0) Taxsplit2ch, " _
           & "Nvl(Patsurgery.Srn_Theattaxsplit1cr,0) Taxsplit1cr,Nvl(Patsurgery.Srn_Theattaxsplit2cr,0) Taxsplit2cr, " _
           & "0 Cessch,0 Cesscr,0 Totcess " _
           & "From Patsurgery,Surmast,vw_Opparam,Opbillmast,Procategory " _
           & "Where Opbillmast.Opc_Slno         = Patsurgery.Theater_Opslno " _
           & "And Patsurgery.Sr_Code            = Surmast.Sr_Code " _
           & "And Procategory.Pc_Code           = vw_Opparam.Opc_Ther " _
           & "And Nvl(Patsurgery.Src_Cancel,'N')='N' " _
           & "And Nvl(Patsurgery.Srn_Theater,0) > 0 " _
           & "And Patsurgery.Theater_Opslno     = ? " _
           & "And Opbillmast.MH_CODE    = vw_Opparam.MH_CODE " _
           & "Union All " _
           & "Select 2 Billtype,Patsurother.Sr_Slno Slno,Patsurother.Srd_Date Rpd_Date,'' Rp_No,Surmast.Sr_Code Pc_Code, " _
           & "Src_Desc Pcc_Desc,Patsurother.Pd_Code,Initcap(Pdc_Desc) Pdc_Desc,Cpt_Code,Pdc_Alias, " _
           & "Nvl(Patsurother.Srn_Qty,0) Rpn_Qty,Nvl(Patsurother.Srn_Rate,0) Rpn_Rate, " _
           & "Nvl(Patsurother.Srn_Qty,0) * Nvl(Patsurother.Srn_Rate,0) Rpn_Groamt, " _
           & "Nvl(Patsurother.Srn_Discount,0) Rpn_Disamt,Nvl(Patsurother.Pdn_Amount,0) Net, " _
           & "0 Adv,0 Rpn_Refund,0 Rpn_Deduct,Nvl(Rpn_Copayment,0) Rpn_Copayment,Nvl(Rpc_Scheme,'N') Rpc_Scheme, " _
           & "Nvl(Pcn_Oporder,0),Decode(Nvl((Nvl(Patsurother.Srn_Qty,0) * Nvl(Patsurother.Srn_Rate,0)),0),0,0,((Nvl(Patsurother.Srn_Discount,0) * 100) / (Nvl(Patsurother.Srn_Qty,0) * Nvl(Patsurother.Srn_Rate,0)))) Disper, " _
           & "Nvl(Rpn_Copaymentper,0) Rpn_Copaymentper,Nvl(Opbillmast.Rpn_Ptpayable,0) Rpn_Ptpayable, " _
           & "Decode(Opc_Cacr,'C',Nvl(Patsurother.Pdn_Amount,0),'M',0,'R',Decode(Nvl(Opbillmast.Sc_Code,'-'),'-',0,Decode(Nvl(Rpc_Scheme,'N'),'N',Nvl(Patsurother.Pdn_Amount,0),Nvl(Rpn_Copayment,0)))) Paypay, " _
           & "Decode(Opc_Cacr,'C',0,'M',0,'R',Decode(Nvl(Opbillmast.Sc_Code,'-'),'-',Nvl(Patsurother.Pdn_Amount,0),Decode(Nvl(Rpc_Scheme,'N'),'N',0,Nvl(Patsurother.Pdn_Amount,0) - " _
           & "Nvl(Rpn_Copayment, " _
           & "0)))) Cramt, " _
           & "Nvl(Psn_Taxper,0) Taxper,Nvl(Psn_Tottaxch,0) Taxch,Nvl(Psn_Tottaxcr,0) Taxcr,Nvl(Psn_Tottax,0) Tottax, " _
           & "Nvl(Patsurother.Psn_Taxsplit1,0) Taxsplit1,Nvl(Patsurother.Psn_Taxsplit2,0) Taxsplit2, " _
           & "Nvl(Patsurother.Psn_Taxsplit1ch,0) Taxsplit1ch,Nvl(Patsurother.Psn_Taxsplit2ch,0) Taxsplit2ch, " _
           & "Nvl(Patsurother.Psn_Taxsplit1cr,0) Taxsplit1cr,Nvl(Patsurother.Psn_Taxsplit2cr,0) Taxsplit2cr, " _
           & "0 Cessch,0 Cesscr,0 Totcess " _
           & "From Patsurother,Prodescription,Patsurgery,Surmast,Progroup,Procategory,Opbillmast " _
           & "Where Patsurother.Opc_Slno                       = Opbillmast.Opc_Slno " _
           & "And Patsurother.Pd_Code                          = Prodescription.Pd_Code " _
           & "And Patsurgery.Sr_Code                           = Surmast.Sr_Code " _
           & "And Patsurother.Sr_Slno                          = Patsurgery.Sr_Slno " _
           & "And Prodescription.Pg_Code                       = Progroup.Pg_Code " _
           & "And Progroup.Pc_Code                             = Procategory.Pc_Code " _
           & "And (Nvl(Patsurother.Srn_Qty,0) * Nvl(Patsurother.Srn_Rate,0)) > 0 And Patsurother.Opc_Slno                         = ? " _
           & "Union All " _
           & "Select 2 Billtype,Patsurdetl.Sr_Slno Slno,Patsurdetl.Srd_Date Rpd_Date,'' Rp_No, " _
           & "Surmast.Sr_Code Pc_Code,Src_Desc Pcc_Desc,Patsurdetl.Pc_Code Pd_Code, " _
           & "Initcap(Pcc_Desc) Pdc_Desc,Pcc_Eclaimcode Cpt_Code,Pcc_Alias Pdc_Alias,1 Qty, " _
           & "Nvl(Patsurdetl.Srn_Amount,0) Rpn_Rate,Nvl(Patsurdetl.Srn_Amount,0) Groamt, " _
           & "Nvl(Patsurdetl.Srn_Discount,0) Rpn_Disamt,Nvl(Patsurdetl.Srn_Amount,0) - Nvl(Patsurdetl.Srn_Discount,0) Rpn_Netamt, " _
           & "0 Adv,0 Rpn_Refund,0 Rpn_Deduct,Nvl(Rpn_Copayment,0) Rpn_Copayment,Nvl(Rpc_Scheme,'N') Rpc_Scheme," _
           & "Nvl(Pcn_Oporder,0) Pcn_Oporder, " _
           & "Decode(Nvl (Patsurdetl.Srn_Amount,0),0,0,((Nvl(Patsurdetl.Srn_Discount,0) * 100) / Nvl(Patsurdetl.Srn_Amount,0))) Disper, " _
           & "Nvl(Rpn_Copaymentper,0) Rpn_Copaymentper,Nvl(Opbillmast.Rpn_Ptpayable,0) Rpn_Ptpayable, " _
           & "Decode(Opc_Cacr,'C',(Nvl(Patsurdetl.Srn_Amount,0) - Nvl(Patsurdetl.Srn_Discount,0)),'M',0,'R', " _
           & "Decode(Nvl(Opbillmast.Sc_Code,'-'),'-',0,Decode(Nvl(Rpc_Scheme,'N'),'N',Nvl(Patsurdetl.Srn_Amount,0) - Nvl(Patsurdetl.Srn_Discount,0),Nvl(Rpn_Copayment,0)))) Paypay, " _
           & "Decode(Opc_Cacr,'C',0,'M',0,'R',Decode(Nvl(Opbillmast.Sc_Code,'-'),'-',Nvl(Patsurdetl.Srn_Amount,0) - Nvl(Patsurdetl.Srn_Discount,0), " _
           & "Decode(Nvl(Rpc_Scheme,'N'),'N',0,Nvl(Patsurdetl.Srn_Amount,0) - Nvl(Patsurdetl.Srn_Discount,0) - Nvl(Rpn_Copayment,0)))) Cramt, " _
           & "0 Taxper,Nvl(Psn_Tottaxch,0) Taxch,Nvl(Psn_Tottaxcr,0) Taxcr,Nvl(Psn_Tottax,0) Tottax, " _
           & "Nvl(Patsurdetl.Psn_Tottaxsplit1,0) Taxsplit1,Nvl(Patsurdetl.Psn_Tottaxsplit2,0) Taxsplit2, " _
           & "Nvl(Patsurdetl.Psn_Taxsplit1ch,0) Taxsplit1ch,Nvl(Patsurdetl.Psn_Taxsplit2ch,0) Taxsplit2ch, " _
           & "Nvl(Patsurdetl.Psn_Taxsplit1cr,0) Taxsplit1cr,Nvl(Patsurdetl.Psn_Taxsplit2cr,0) Taxsplit2cr, " _
           & "0 Cessch,0 Cesscr,0 Totcess " _
           & "From Patsurdetl,Procategory,Patsurgery,Surmast,Opbillmast " _
           & "Where Patsurdetl.Opc_Slno = Opbillmast.Opc_Slno " _
           & "And Patsurdetl.Pc_Code    = Procategory.Pc_Code " _
           & "And Patsurgery.Sr_Code    = Surmast.Sr_Code " _
           & "And Patsurdetl.Sr_Slno    = Patsurgery.Sr_Slno " _
           & "And Nvl(Patsurdetl.Srn_Amount,0) > 0 " _
           & "And Patsurdetl.Opc_Slno   = ? ) " _
           & "Order By Billtype,Pcc_Desc,Rp_No,Pdc_Desc "

            ' Each branch splits its net amount into Paypay and Cramt by Opbillmast's Opc_Cacr.
            ' 'C' puts the whole net in Paypay, and 'M' gives 0 to both. 'R' with no Sc_Code puts
            ' the whole net in Cramt. 'R' with Sc_Code and scheme 'N' puts it all in Paypay.
            ' Otherwise Paypay is deduction plus copayment, and Cramt is the remainder: net 1000,
            ' deduction 100 and copayment 50 give Paypay 150 and Cramt 850. Pharmacy and surgery
            ' branches use the copayment alone. Decode has no default here, so any other Opc_Cacr
            ' leaves both columns null.
            oCommand.CommandText = sqltext
            ' OleDb placeholders are positional, and the statement holds exactly one "?" per
            ' branch, eight in all. Adding or removing a branch must change this count, or
            ' execution fails. All eight receive the same visit key.
            For paramIndex As Integer = 1 To 8
                ' Nothing is replaced so that every placeholder receives a String value.
                oCommand.Parameters.AddWithValue("?", If(opcslno, ""))
            Next
            ' Load reads every row before the Using closes the reader, so the table still holds
            ' its data after the connection is disposed.
            Using oDataReader As OleDbDataReader = oCommand.ExecuteReader()
                ' Load builds the columns from the reader's schema using the outer select's names,
                ' so later aliases such as Net or Rpn_Disper never appear. The rows have passed
                ' their branch filters. Services need a positive gross or Bdc_Zerorate 'Y', and
                ' receipts need a positive Rpn_Groamt or Rpc_Zerorate 'Y'. Operation and theater
                ' lines need a positive charge and Src_Cancel null or 'N'. Other surgery items
                ' need a positive quantity times rate, and surgery details a positive Srn_Amount.
                ' Package and pharmacy lines have no amount filter.
                oRetTable.Load(oDataReader)
            End Using

            ' Finally still runs before the caller receives this table. In the other-surgery and
            ' surgery-detail rows, Disper is discount × 100 / gross, or 0 when gross is 0: a
            ' discount of 50 on 2 × 250 gives 10. Operation lines are matched on Operation_Opslno
            ' and theater lines on Theater_Opslno, so one Patsurgery row can bill its operation to
            ' one visit and its theater charge to another.
            Return oRetTable

        Catch ex As System.Exception
            ' The log entry reads HttpContext.Current.Request, so this method has to run inside an
            ' ASP.NET request. Without one, this line throws from inside the Catch and the Nothing
            ' return is never reached.
            appset.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Failure is reported only through the log and this Nothing. No exception reaches the
            ' caller.
            Return Nothing
            'Write the error to the Log
        Finally
            ' This runs on both the success and the failure path. Disposing the connection also
            ' closes it.
            oCommand.Dispose()
            ' The reader's Using block has already closed it by this point, so only the command
            ' and connection are left to release.
            oConnection.Dispose()
        End Try
    End Function


#End Region

End Class
