' Builds a single Oracle-style SQL statement that collects every charge, return and refund line of
' one inpatient discharge bill, then returns the merged lines as a DataTable. Control runs in
' order: read the connection string, open an OleDb connection, escape the inputs, build the
' optional branch filter, concatenate the statement, run it, load the rows, close, and return. The
' first half of the statement keeps a group only if its summed Net is above zero, or if its
' Allowzero or DrgProc flag is not 'N'. The second half adds back pharmacy lines that carry a
' scheme flag and have zero or negative Net, reporting that flag in the Dmc_Cacr column, which is
' an empty string in the first half. Failures are logged through AppSettings and come back as
' Nothing, and all state lives in method locals.
Option Strict Off
Imports Microsoft.VisualBasic
Imports System
Imports System.Web
Imports System.Web.Mail
Imports System.Web.UI.WebControls
Imports System.Data
Imports System.Data.SqlClient
Imports FentaVo.Mediware.CAS.Core
Imports System.Web.UI
Imports System.Data.OracleClient
Imports System.Data.OleDb
Partial Public Class EClaimDAL
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Returns the claim line items of one discharge bill, the one where Disbillmast.Dmc_Slno =
    ''' slno. Rows that share every non-summed column come back as one row, with Loose, Qty, Net and
    ''' Ptpay summed. When Hosmulti is "Y", only rows of the branch in MHcode are kept. No match
    ''' gives an empty table; any exception gives Nothing.
    ''' </summary>
    Public Function Getipdetails(ByVal slno As String, ByVal Hosmulti As String, ByVal MHcode As String) As DataTable

        ' One AppSettings instance serves two roles: it supplies the connection string before the
        ' query runs, and it writes the error log in Catch. It is created before Try, so the Catch
        ' block can still use it when Open or the query throws.
        Dim mDsupl As New AppSettings
        ' The connection is created outside Try so that Finally always has a non-null object to
        ' dispose, even when GetConnectionString or Open throws before any query runs. Disposing a
        ' connection that never opened, or that Close already shut, does no harm for
        ' OleDbConnection.
        Dim mConipdisidsu As New OleDbConnection
        ' The command has no parameters. Every value reaches the database by being spliced into
        ' CommandText as an escaped literal, so the escaping steps below are the only thing
        ' keeping quotes in slno or MHcode from breaking the statement.
        Dim mCmdipdisidsu As New OleDbCommand
        ' Filled by a single Load call, so its columns and their order come from the aliases of
        ' the two outer selects in strSql.
        Dim mDbipdisidsu As New DataTable
        ' Every charge branch splits an item's amount the same way, and the refund branches apply
        ' the refund's own credit and payable values negated. If the discharge bill's Dmc_Cacr is
        ' not 'R', Net gets only the credit-side tax. With no Sc_Code, Net takes the full amount
        ' and Ptpay 0. With Sc_Code and a scheme flag of 'N', Net is 0 and Ptpay takes the full
        ' amount. Otherwise Net is the amount minus the co-payment and Ptpay is the co-payment.
        ' For example, qty 2 at rate 150 with discount 20 and co-payment 50 under a scheme gives
        ' Net 230 and Ptpay 50, before taxes.
        Dim strSql As String = ""


        ' Everything from Open through Load sits inside one Try. A bad connection string, a failed
        ' login and an SQL error in any branch all end the same way: a log entry and a Nothing
        ' result, with no partial table.
        Try

            ' The string is read on every call rather than cached. Because OleDbConnection is
            ' used, it must be an OLE DB connection string naming a Provider, not a plain
            ' SqlClient or OracleClient string.
            mConipdisidsu.ConnectionString = mDsupl.GetConnectionString
            ' The connection opens before the SQL text is built. A failure here skips the whole
            ' build, goes to Catch, and Finally still disposes both objects.
            mConipdisidsu.Open()
            ' The connection must be attached before ExecuteReader runs, or the command has no
            ' connection to run on and the call throws into Catch.
            mCmdipdisidsu.Connection = mConipdisidsu
            ' Doubling single quotes keeps the value inside the '...' literal it is spliced into
            ' in every branch. slno is compared as text with Dmc_Slno.
            slno = Replace(slno, "'", "''")
            ' The filter text is concatenated right after each branch's Dmc_Slno test. In some
            ' places further SQL follows it directly, such as Union All, the room-rent inner Group
            ' By, and the last refund branch's trailing join. So a non-empty value must start with
            ' AND and end with a space. For example, Hosmulti "Y" and MHcode "B2" give " AND
            ' Disbillmast.MH_Code='B2' ", which is applied identically to all branches.
            Dim mStrdup As String
            ' The test is exact and case-sensitive. Only "Y" turns the branch filter on; "y", ""
            ' or Nothing leave every branch unfiltered.
            If Hosmulti = "Y" Then
                ' This clause follows the Dmc_Slno test in every branch. Each branch must
                ' therefore keep Disbillmast in its FROM list under that exact name, or the
                ' statement no longer parses.
                mStrdup = " AND Disbillmast.MH_Code='" & Replace(MHcode, "'", "''") & "' "
            Else
                ' An empty string leaves every WHERE clause exactly as written.
                mStrdup = ""
            End If
            ' The inner Union All yields one raw row per charge, return or refund. The outer Group
            ' By then merges rows that agree on every non-summed column. Refund rows copy Type,
            ' Slno, InvDate and the item codes of the charge they reverse, so they net against it
            ' in the same group. For example, a service of qty 2 at rate 150 with 20 discount
            ' gives Net 280. A refund row for it with Rin_Credit 100 and Qty 0 leaves one SVR row
            ' with Qty 2 and Net 180.
            strSql = "Select Type,Slno,InvDate,Itemdesc,Itemcode,Doc_Moh,Bmc_Cnt,Ins_Approvalcode,Eclaimtype,Seralias,Servdesc, Sum(Loose) Loose,Sum(Qty) Qty,Sum(Net) Net,Sum(Ptpay) Ptpay,claimFormNo,Bmc_Cnt,activityid,Remark,Modifier,Labresult,Toothno,Allowzero,DrgProc,Drg_code,Romcode,'' Dmc_Cacr From ( " & _
"Select 'SVR' Type,Patservice.Sv_Slno Slno,Patservice.Svd_Date InvDate,Nvl(Svn_Qty,0) Qty, " & _
"NVL(Patservice.SVC_CPTCODE,Prodescription.Cpt_Code) Itemdesc,Prodescription.Pd_Code Itemcode,(Decode(Disbillmast.Dmc_Cacr,'R', " & _
    "(Decode( Nvl(Ipadmiss.Sc_Code,'-'),'-',(Nvl(Patservice.Svn_Qty,0)* Nvl(Patservice.Svn_Rate,0))- Nvl(Patservice.Svn_Disamt,0)," & _
    "Decode(Nvl(Patservice.Rpc_Scheme,'N'),'N',0," & _
    "(Nvl(Patservice.Svn_Qty,0) * Nvl(Patservice.Svn_Rate,0))- Nvl(Patservice.Svn_Disamt,0) - Nvl(Patservice.Ip_Copayment,0)))),0)+Nvl(Patservice.SVN_TOTTAXCR,0)) Net, " & _
                      "(Decode(Disbillmast.Dmc_Cacr,'R',(Decode( Nvl(Ipadmiss.Sc_Code,'-'),'-',0,Decode(Nvl(Patservice.Rpc_Scheme,'N'),'N', " & _
                      "(Nvl(Patservice.Svn_Qty,0) * Nvl(Patservice.Svn_Rate,0))- Nvl(Patservice.Svn_Disamt,0), Nvl(Patservice.Ip_Copayment,0)))),0)+Nvl(Patservice.SVN_TOTTAXCH,0)) Ptpay, " & _
    "Doctor.Doc_Regno Doc_Moh,'' Bmc_Cnt,0 Loose,Patservice.SVC_INSAPPROVALCODE Ins_Approvalcode, " & _
    "Nvl(Pdc_Eclaimtype,3) Eclaimtype,Prodescription.Pdc_Alias Seralias,NVL(Patservice.SVC_SCHEMEDESC,Prodescription.Pdc_Desc) Servdesc, " & _
    "(disbillmast.Dmc_Insclaim)claimFormNo,Patservice.svc_activityid activityid,Patservice.SVC_REMARKS Remark ,Patservice.SVC_MODIFIER  Modifier ,'' Labresult,'' Toothno,'' Allowzero , " & _
" Nvl(Prodescription.PDC_DRGPROC,'N') DrgProc,Patservice.SVC_CPTCODE Drg_code,Ipadmiss.IPN_RMCODE Romcode " & _
    " From Patservice,Disbillmast,Ipadmiss,Prodescription,Doctor " & _
    "Where Patservice.Dmc_Slno = Disbillmast.Dmc_Slno And Disbillmast.Ip_No = Ipadmiss.Ip_No And nvl(Patservice.svc_reqdocode,Patservice.Do_Code) = Doctor.Do_Code And " & _
    "Patservice.Pd_Code = Prodescription.Pd_Code And Nvl(Patservice.Svc_Cancel,'N') = 'N' And Disbillmast.Dmc_Slno = '" & slno & "' " & mStrdup & _
"Union All " & _
                      "Select 'OTH' Type,Patsurother.Sr_Slno Slno,Patsurother.Srd_Date InvDate,Nvl(Srn_Qty,0) Qty, Prodescription.Cpt_Code Itemdesc,Prodescription.Pd_Code Itemcode," & _
"(Decode(Disbillmast.Dmc_Cacr,'R', (Decode(Nvl(Ipadmiss.Sc_Code,'-'),'-',Nvl(Patsurother.Pdn_Amount,0) " & _
    ",Decode(Nvl(Patsurother.Rpc_Scheme,'N'),'N',0,(Nvl(Patsurother.Pdn_Amount,0) " & _
    ")-(Nvl(Patsurother.Rpn_Copayment,0))))),0)+Nvl(Patsurother.PSN_TOTTAXCR,0)) Net, " & _
                      "(Decode(Disbillmast.Dmc_Cacr,'R',(Decode( Nvl(Ipadmiss.Sc_Code,'-'),'-',0,Decode(Nvl(Patsurother.Rpc_Scheme,'N'),'N', " & _
    "(Nvl(Patsurother.Pdn_Amount,0)),(Nvl(Patsurother.Rpn_Copayment,0))))),0)+Nvl(Patsurother.PSN_TOTTAXCH,0)) Ptpay, " & _
    "Doctor.Doc_Regno Doc_Moh,'' Bmc_Cnt,0 Loose,'' Ins_Approvalcode, Nvl(Pdc_Eclaimtype,3) Eclaimtype,Prodescription.Pdc_Alias Seralias,Prodescription.Pdc_Desc Servdesc, " & _
    "(disbillmast.Dmc_Insclaim)claimFormNo,Patsurother.src_activityid  activityid,patsurother.PSC_REMARKS Remark,patsurother.PSC_MODIFIER  Modifier, '' Labresult,'' Toothno,'' Allowzero, " & _
                      " '' DrgProc,'' Drg_code,0 Romcode " & _
    " From Patsurother,Patsurgery,Disbillmast,Ipadmiss,Doctor,Prodescription " & _
    "Where Disbillmast.Dmc_Slno = Patsurgery.Dmc_Slno And Patsurgery.Sr_Slno = Patsurother.Sr_Slno And Disbillmast.Ip_No = Ipadmiss.Ip_No And Patsurgery.Src_Chdocode = Doctor.Do_Code " & _
    "And Patsurother.Pd_Code = Prodescription.Pd_Code And Nvl(Disbillmast.Dmc_Cancel,'N') = 'N' And Nvl(Patsurgery.Src_Cancel,'N') = 'N' " & _
    "And Nvl(Patsurother.Src_Cancel,'N') = 'N' AND Prodescription.Pro_surgery <> 'A' " & _
    "And Disbillmast.Dmc_Slno = '" & slno & "' " & mStrdup & _
"Union All " & _
                      "Select 'OTH' Type,Patsurother.Sr_Slno Slno,Patsurother.Srd_Date InvDate,Nvl(Srn_Qty,0) Qty, Prodescription.Cpt_Code Itemdesc,Prodescription.Pd_Code Itemcode," & _
 "(Decode(Disbillmast.Dmc_Cacr,'R', (Decode(Nvl(Ipadmiss.Sc_Code,'-'),'-',Nvl(Patsurother.Pdn_Amount,0) " & _
  ",Decode(Nvl(Patsurother.Rpc_Scheme,'N'),'N',0,(Nvl(Patsurother.Pdn_Amount,0) " & _
  ")-(Nvl(Patsurother.Rpn_Copayment,0))))),0)+Nvl(Patsurother.PSN_TOTTAXCR,0)) Net, " & _
                      "(Decode(Disbillmast.Dmc_Cacr,'R',(Decode( Nvl(Ipadmiss.Sc_Code,'-'),'-',0,Decode(Nvl(Patsurother.Rpc_Scheme,'N'),'N', " & _
  "(Nvl(Patsurother.Pdn_Amount,0)),(Nvl(Patsurother.Rpn_Copayment,0))))),0)+Nvl(Patsurother.PSN_TOTTAXCH,0)) Ptpay, " & _
  "Doctor.Doc_Regno Doc_Moh,'' Bmc_Cnt,0 Loose,'' Ins_Approvalcode, Nvl(Pdc_Eclaimtype,3) Eclaimtype,Prodescription.Pdc_Alias Seralias,Prodescription.Pdc_Desc Servdesc, " & _
    "(disbillmast.Dmc_Insclaim)claimFormNo,Patsurother.src_activityid  activityid,patsurother.PSC_REMARKS Remark,patsurother.PSC_MODIFIER  Modifier, '' Labresult,'' Toothno,'' Allowzero , " & _
                      " '' DrgProc,'' Drg_code,0 Romcode " & _
    " From Patsurother,Patsurgery,Disbillmast,Ipadmiss,Doctor,Prodescription " & _
"Where Disbillmast.Dmc_Slno = Patsurgery.Dmc_Slno And Patsurgery.Sr_Slno = Patsurother.Sr_Slno And Disbillmast.Ip_No = Ipadmiss.Ip_No " & _
"And Patsurgery.Src_Andocode = Doctor.Do_Code AND Prodescription.Pro_surgery = 'A' And Patsurother.Pd_Code = Prodescription.Pd_Code " & _
"And Nvl(Disbillmast.Dmc_Cancel,'N') = 'N' And Nvl(Patsurgery.Src_Cancel,'N') = 'N' And Nvl(Patsurother.Src_Cancel,'N') = 'N' " & _
"And Disbillmast.Dmc_Slno = '" & slno & "' " & mStrdup & _
"Union All " & _
                      "Select 'BIL' Type,Billdetl.Bmc_Slno Slno,Billdetl.Bmd_Date InvDate,Nvl(Billdetl.Pdn_Qty,0) Qty," & _
" NVL(Billdetl.Bdc_Cptcode,Prodescription.Cpt_Code) Itemdesc,Prodescription.Pd_Code Itemcode,(Decode(Disbillmast.Dmc_Cacr,'R', " & _
 "(Decode(Nvl(Ipadmiss.Sc_Code,'-'),'-',(Nvl(Billdetl.Pdn_Qty,0) * Nvl(Billdetl.Pdn_Rate,0)) - Nvl(Billdetl.Bmn_Disamt,0),Decode(Nvl(Billdetl.Rpc_Scheme,'N'),'N',0,((Nvl(Billdetl.Pdn_Qty,0) * Nvl(Billdetl.Pdn_Rate,0)) - Nvl(Billdetl.Bmn_Disamt,0))-(Nvl(Billdetl.Rpn_Copayment,0))))),0)+Nvl(Billdetl.BDN_TOTTAXCR,0)) Net, " & _
                      "(Decode(Disbillmast.Dmc_Cacr,'R',(Decode( Nvl(Ipadmiss.Sc_Code,'-'),'-',0,Decode(Nvl(Billdetl.Rpc_Scheme,'N'),'N', " & _
 "((Nvl(Billdetl.Pdn_Qty,0) * Nvl(Billdetl.Pdn_Rate,0)) - Nvl(Billdetl.Bmn_Disamt,0)),(Nvl(Billdetl.Rpn_Copayment,0))))),0)+Nvl(Billdetl.BDN_TOTTAXCH,0)) Ptpay, " & _
 "Doctor.Doc_Regno Doc_Moh,Billdetl.Bmc_Cnt,0 Loose,Billdetl.Ins_Approvalcode, Nvl(Pdc_Eclaimtype,3) Eclaimtype,Prodescription.Pdc_Alias Seralias," & _
 "NVL(Billdetl.BDC_SCHEMEDESC,Prodescription.Pdc_Desc) Servdesc, (disbillmast.Dmc_Insclaim)claimFormNo,billdetl.bdc_activityid activityid,billdetl.BDC_REMARKS  Remark,billdetl.BDC_MODIFIER  Modifier,PRODESCRIPTION.PDC_RESULTREQ_ECLAIM Labresult,Billdetl.BDC_toothno Toothno,Nvl(BILLDETL.BDC_ZERORATE,'N') Allowzero  ,'' DrgProc,'' Drg_code,0 Romcode " & _
 " From Billdetl,Billmast,Disbillmast,Ipadmiss,Doctor,Prodescription " & _
 "Where Disbillmast.Dmc_Slno = Billmast.Dmc_Slno And Billmast.Bmc_Slno = Billdetl.Bmc_Slno And Disbillmast.Ip_No = Ipadmiss.Ip_No " & _
    "And Decode(Nvl(Billmast.Pk_Code,'N'),'N',nvl(billdetl.BDC_REQDOCODE,Billmast.Do_Code),nvl(billdetl.BDC_REQDOCODE,Billdetl.Bmc_Do_Code))  = Doctor.Do_Code " & _
    "And Billdetl.Pd_Code = Prodescription.Pd_Code And Nvl(Disbillmast.Dmc_Cancel,'N') = 'N' And Nvl(Billmast.Bmc_Cancel,'N') = 'N' " & _
    "And Billmast.Bmc_Cacr = 'I' And Disbillmast.Dmc_Slno = '" & slno & "' " & mStrdup & _
"Union All " & _
                      "Select 'BIL' Type,Billmast.Bmc_Slno Slno,Billdetl.Bmd_Date InvDate,0 Qty," & _
" NVl(refundbilldetl.RFC_CPTCODE,Prodescription.Cpt_Code) Itemdesc,Prodescription.Pd_Code Itemcode,(Decode(Disbillmast.Dmc_Cacr,'R', " & _
 "(Decode(Nvl(Ipadmiss.Sc_Code,'-'),'-',Nvl(Refundbilldetl.Rfn_Netamt,0), " & _
    "Decode(Nvl(Refundbilldetl.Rpc_Scheme,'N'),'N',0,(Nvl(Refundbilldetl.Rfn_Netamt,0))- " & _
    "(Nvl(Refundbilldetl.Rpn_Rtcopayment,0))))),0)+Nvl(Refundbilldetl.RFN_TOTTAXCR,0)) * -1 Net, " & _
                      "(Decode(Disbillmast.Dmc_Cacr,'R',(Decode( " & _
 "Nvl(Ipadmiss.Sc_Code,'-'),'-',0,Decode(Nvl(Refundbilldetl.Rpc_Scheme,'N'),'N', " & _
    "(Nvl(Refundbilldetl.Rfn_Netamt,0)),(Nvl(Refundbilldetl.Rpn_Rtcopayment,0))))),0)+Nvl(Refundbilldetl.RFN_TOTTAXCH,0)) * -1 Ptpay, " & _
 "Doctor.Doc_Regno Doc_Moh,Refundbilldetl.Bmc_Cnt,0 Loose,Billdetl.Ins_Approvalcode, Nvl(Pdc_Eclaimtype,3) Eclaimtype,Prodescription.Pdc_Alias Seralias," & _
 "Nvl(refundbilldetl.RFC_SCHEMEDESC,Prodescription.Pdc_Desc) Servdesc, (disbillmast.Dmc_Insclaim)claimFormNo,billdetl.bdc_activityid activityid,billdetl.BDC_REMARKS  Remark,billdetl.BDC_MODIFIER  Modifier, PRODESCRIPTION.PDC_RESULTREQ_ECLAIM Labresult,Billdetl.BDC_toothno Toothno,Nvl(BILLDETL.BDC_ZERORATE,'N') Allowzero   ,'' DrgProc,'' Drg_code,0 Romcode " & _
 " From Disbillmast,Billmast,Billdetl,Refundbillmast,Refundbilldetl,Ipadmiss,Doctor,Prodescription " & _
 "Where Disbillmast.Dmc_Slno = Billmast.Dmc_Slno And Billmast.Bmc_Slno = Refundbillmast.Bmc_Slno And Billmast.Bmc_Slno = Billdetl.Bmc_Slno And Billdetl.Bmc_Slno = Refundbilldetl.Bmc_Slno " & _
    "And Refundbilldetl.Bmc_Cnt = Billdetl.Bmc_Cnt And Refundbillmast.Rfc_Slno = Refundbilldetl.Rfc_Slno And Disbillmast.Ip_No = Ipadmiss.Ip_No " & _
    "And Decode(Nvl(Billmast.Pk_Code,'N'),'N',nvl(billdetl.BDC_REQDOCODE,Billmast.Do_Code),nvl(billdetl.BDC_REQDOCODE,Billdetl.Bmc_Do_Code))  = Doctor.Do_Code " & _
    "And Refundbilldetl.Pd_Code = Prodescription.Pd_Code And Nvl(Disbillmast.Dmc_Cancel,'N') = 'N' And Nvl(Billmast.Bmc_Cancel,'N') = 'N' " & _
    "And Nvl(Refundbillmast.Rfc_Cancel,'N') = 'N' And Billmast.Bmc_Cacr = 'I' And Refundbillmast.Rfc_Cacr = 'I' And Disbillmast.Dmc_Slno = '" & slno & "' " & mStrdup & _
"Union All " & _
                      "Select 'PBL' Type,Pbillmast.Bmc_Slno Slno,Pbillmast.Bmd_Date InvDate,Nvl(Pbilldetl.Bdn_Qty,0) Qty," & _
" Meddesc.Itc_Drgcode Itemdesc,Meddesc.It_Code Itemcode,(Decode(Disbillmast.Dmc_Cacr,'R', " & _
 "(Decode(Nvl(Ipadmiss.Sc_Code,'-'),'-',Nvl(Pbilldetl.Bdn_Amount,0), " & _
    "Decode(Nvl(Pbilldetl.Rpc_Scheme,'N'),'N',0,(Nvl(Pbilldetl.Bdn_Amount,0))-(Nvl(Pbilldetl.Rpn_Copayment,0))))),0)+Nvl(Pbilldetl.BDN_TOTTAXCR,0)) Net, " & _
                      "(Decode(Disbillmast.Dmc_Cacr,'R',(Decode( Nvl(Ipadmiss.Sc_Code,'-'),'-',0,Decode(Nvl(Pbilldetl.Rpc_Scheme,'N'),'N', " & _
 "(Nvl(Pbilldetl.Bdn_Amount,0)),(Nvl(Pbilldetl.Rpn_Copayment,0))))),0)+Nvl(Pbilldetl.BDN_TOTTAXCH,0)) Ptpay, " & _
 "Doctor.Doc_Regno Doc_Moh,'' Bmc_Cnt,Nvl(Bdn_Loose,0) Loose,decode(pbilldetl.INS_PHDTLAPPROVALCODE,null,pbillmast.INS_PHAPPROVALCODE,pbilldetl.INS_PHDTLAPPROVALCODE) Ins_Approvalcode, " & _
 "Itc_Eclaimtype Eclaimtype,Meddesc.Itc_Alias Seralias,Meddesc.Itc_Desc Servdesc, (disbillmast.Dmc_Insclaim)claimFormNo,pbilldetl.bdc_activityid activityid,PBILLDETL.PBC_REMARKS Remark,PBILLDETL.PBC_MODIFIER  Modifier,'' Labresult,'' Toothno,'' Allowzero  ,'' DrgProc,'' Drg_code,0 Romcode " & _
 " From Disbillmast,Pbillmast,Pbilldetl,Ipadmiss,Doctor,Meddesc " & _
 "Where Disbillmast.Dmc_Slno = Pbillmast.Dmc_Slno And Pbillmast.Bmc_Slno = Pbilldetl.Bmc_Slno And Disbillmast.Ip_No = Ipadmiss.Ip_No " & _
    "And Pbillmast.Do_Code = Doctor.Do_Code And Pbilldetl.It_Code = Meddesc.It_Code And Nvl(Disbillmast.Dmc_Cancel,'N') = 'N' And Nvl(Pbillmast.Bmc_Cancel,'N') = 'N' " & _
    "And Pbillmast.Bmc_Cacr = 'I' And Disbillmast.Dmc_Slno = '" & slno & "' " & mStrdup & _
"Union All " & _
                      "Select 'PBL' Type,Pbillmast.Bmc_Slno Slno,Pbillmast.Bmd_Date InvDate,Nvl(Mretdetl.Mrn_Qty,0) * -1 Qty," & _
" Meddesc.Itc_Drgcode Itemdesc,Meddesc.It_Code Itemcode,(Decode(Disbillmast.Dmc_Cacr,'R', " & _
    "(Decode(Nvl(Ipadmiss.Sc_Code,'-'),'-',Nvl(Mretdetl.Mrn_Amount,0)- " & _
    "Nvl(Mrn_Disamt,0),Decode(Nvl(Mretdetl.Rpc_Scheme,'N'),'N',0,(Nvl(Mretdetl.Mrn_Amount,0)-Nvl(Mrn_Disamt,0))- " & _
    "(Nvl(Mretdetl.Rpn_Rtcopayment,0))))),0)+Nvl(Mretdetl.MRN_TOTTAXCR,0)) * - 1 Net, " & _
                      "(Decode(Disbillmast.Dmc_Cacr,'R',(Decode( " & _
    "Nvl(Ipadmiss.Sc_Code,'-'),'-',0,Decode(Nvl(Mretdetl.Rpc_Scheme,'N'),'N', " & _
    "(Nvl(Mretdetl.Mrn_Amount,0)-Nvl(Mrn_Disamt,0)),(Nvl(Mretdetl.Rpn_Rtcopayment,0))))),0)+Nvl(Mretdetl.MRN_TOTTAXCH,0)) * -1 Ptpay, " & _
    "Doctor.Doc_Regno Doc_Moh,'' Bmc_Cnt,Nvl(Mrn_Loose,0) * -1 Loose,decode(pbilldetl.INS_PHDTLAPPROVALCODE,null,pbillmast.INS_PHAPPROVALCODE,pbilldetl.INS_PHDTLAPPROVALCODE) Ins_Approvalcode, " & _
    "Itc_Eclaimtype Eclaimtype,Meddesc.Itc_Alias Seralias,Meddesc.Itc_Desc Servdesc, (disbillmast.Dmc_Insclaim)claimFormNo,pbilldetl.bdc_activityid activityid,PBILLDETL.PBC_REMARKS Remark,PBILLDETL.PBC_MODIFIER  Modifier,'' Labresult,'' Toothno,'' Allowzero  ,'' DrgProc,'' Drg_code,0 Romcode " & _
    " From Disbillmast,Pbillmast,Mretdetl,Ipadmiss,Doctor,Meddesc,pbilldetl " & _
    "Where Disbillmast.Dmc_Slno = Pbillmast.Dmc_Slno And Pbillmast.Bmc_Slno =  pbilldetl.Bmc_Slno and Mretdetl.Bmc_Slno=pbilldetl.Bmc_Slno " & _
    " and Mretdetl.ITC_SLNO  =PBILLDETL.ITC_SLNO   and PBILLDETL.IT_CODE=Mretdetl.It_Code   " & _
    " And Pbilldetl.ITC_DOCNO = Mretdetl.Itc_docno And Disbillmast.Ip_No = Ipadmiss.Ip_No And Pbillmast.Do_Code = Doctor.Do_Code " & _
    "And Mretdetl.It_Code = Meddesc.It_Code And Nvl(Disbillmast.Dmc_Cancel,'N') = 'N' And Nvl(Pbillmast.Bmc_Cancel,'N') = 'N' " & _
    "And Nvl(Mretdetl.Mrc_Cancel,'N') = 'N' And Pbillmast.Bmc_Cacr = 'I' And Mretdetl.Mrc_Cacr = 'I' And Disbillmast.Dmc_Slno = '" & slno & "' " & mStrdup & _
"Union All " & _
                      "Select 'VST' Type,Patvisit.Vs_Slno Slno,Vsd_Date Invdate,1 Qty,Procategory.Pcc_Eclaimcode Itemdesc," & _
 "Procategory.Pc_Code Itemcode,(Decode(Disbillmast.Dmc_Cacr,'R',((Decode(Nvl(Ipadmiss.Sc_Code,'-'),'-', " & _
"(Nvl(Patvisit.Vsn_Rate,0) - Nvl(Patvisit.Vsn_Disamt,0)) ,Decode(Nvl(Patvisit.Rpc_Scheme,'N'),'N',0, " & _
    "(Nvl(Patvisit.Vsn_Rate,0)) - Nvl(Patvisit.Vsn_Disamt,0) - Nvl(Patvisit.Vsn_Copayment,0))))),0)+Nvl(Patvisit.VSN_TOTTAXCR,0)) Net, " & _
                      "(Decode(Disbillmast.Dmc_Cacr,'R',(Decode( " & _
"Nvl(Ipadmiss.Sc_Code,'-'),'-',0,Decode(Nvl(Patvisit.Rpc_Scheme,'N'),'N', " & _
    "(Nvl(Patvisit.Vsn_Rate,0) - Nvl(Patvisit.Vsn_Disamt,0)),Nvl(Patvisit.Vsn_Copayment,0)))))+Nvl(Patvisit.VSN_TOTTAXCH,0)) Ptpay, " & _
    "Doctor.Doc_Regno Doc_Moh,'' Bmc_Cnt,0 Loose,'' Ins_Approvalcode, Nvl(Pcc_Eclaimtype,3)" & _
    " Eclaimtype,Procategory.Pcc_Alias Seralias,Procategory.Pcc_Desc Servdesc," & _
    " (disbillmast.Dmc_Insclaim)claimFormNo, Patvisit.vsc_activityid  activityid,patvisit.VSC_REMARKS  Remark,PATVISIT.VSC_MODIFIER  Modifier,'' Labresult,'' Toothno,'' Allowzero  ,'' DrgProc,'' Drg_code,0 Romcode " & _
    " From Patvisit,Disbillmast,Doctor,Procategory,Ipparam,Ipadmiss " & _
"Where Patvisit.Dmc_Slno = Disbillmast.Dmc_Slno And Ipparam.Ipc_Vscode = Procategory.Pc_Code And Patvisit.Do_Code = Doctor.Do_Code And Ipadmiss.Ip_No = Disbillmast.Ip_No " & _
    "And ipadmiss.IPC_MHCODE = Ipparam.MH_CODE And Nvl(Disbillmast.Dmc_Cancel,'N') = 'N' And Nvl(Patvisit.Vsc_Cancel,'N') = " & _
    " 'N' And Disbillmast.Dmc_Cacr = 'R' And Disbillmast.Dmc_Slno = '" & slno & "' " & mStrdup & _
"Union All " & _
                      "Select 'RMR' Type,Rm_Slno Slno,Dmd_Date InvDate,Qty Qty,ItemDesc,Itemcode, " & _
"Decode(Nvl(Sc_Code,'-'),'-',Netamt,Decode(Nvl(Rpc_Scheme,'N'),'N',0,(Netamt)-(Copay*qty))) Net, " & _
"Decode( Nvl(Sc_Code,'-'),'-',0,Decode(Nvl(Rpc_Scheme,'N'),'N', " & _
"Netamt,Copay*Qty)) Ptpay, Doc_Moh,'' Bmc_Cnt,0 Loose,'' Ins_Approvalcode,Eclaimtype,Seralias,Servdesc,claimFormNo,activityid,Remark,Modifier,'' Labresult,'' Toothno,'' Allowzero  ,'' DrgProc,'' Drg_code,0 Romcode " & _
" From " & _
" (  " & _
"Select Disrmrentdetl.ip_no,Disrmrentdetl.Rm_Slno,Disbillmast.Dmc_Slno,Disbillmast.Dmd_Date,roomtype.rtc_cptcode Itemdesc,Disrmrentdetl.rt_Code Itemcode,  " & _
"Disrmrentdetl.Pc_Code, " & _
"Sum(Nvl(Disrmrentdetl.Rdn_Disamt,0)) Discount," & _
"Sum(((Nvl(Disrmrentdetl.Rdn_Amount,0) * Nvl(Disrmrentdetl.Rdn_Days,0)) -  " & _
"Nvl(Disrmrentdetl.Rdn_Disamt,0))+Nvl(Disrmrentdetl.RDN_TOTTAXCR,0)) Netamt,0 Deduct, " & _
"(Select " & _
"Sum((( ( Nvl(a.Rdn_amount,0) - (Nvl(a.Rdn_amount,0)* A.RDN_DISCOUNTPER)/100 )  * rdn_coper)/100)+Nvl(A.RMN_TOTTAXCH,0)) From rmrentdetl a " & _
" Where  a.rm_slno = Disrmrentdetl.Rm_Slno and  a.ip_no = Disrmrentdetl.ip_no And a.Pc_Code = disrmrentdetl.Pc_Code " & _
"And a.rt_Code = disrmrentdetl.rt_Code and a.rpc_scheme='Y' ) Copay," & _
" Doctor.Doc_Regno Doc_Moh,Ipadmiss.Sc_Code,Disrmrentdetl.Rpc_Scheme, " & _
"8 Eclaimtype,roomtype.rtc_Alias Seralias,roomtype.rtc_Desc Servdesc, (disbillmast.Dmc_Insclaim)claimFormNo, " & _
"Disrmrentdetl.Rdn_Days  Qty, disrmrentdetl.rdc_activityid activityid,DISRMRENTDETL.RDC_REMARKS Remark,DISRMRENTDETL.RDC_MODIFIER Modifier " & _
"From " & _
"Disbillmast,Disrmrentdetl,Doctor,roomtype,Ipadmiss " & _
"Where " & _
"Disbillmast.Dmc_Slno = Disrmrentdetl.Dmc_Slno And Disbillmast.Do_Code = Doctor.Do_Code  and Disrmrentdetl.rt_Code = roomtype.rt_Code " & _
" And Disbillmast.Ip_No = Ipadmiss.Ip_No And Nvl(Disbillmast.Dmc_Cancel,'N') = 'N' And Disbillmast.Dmc_Cacr = 'R' " & _
"And Disbillmast.Dmc_Slno = '" & slno & "' " & mStrdup & _
"Group By Disrmrentdetl.ip_no ,Disrmrentdetl.Rm_Slno,Disbillmast.Dmc_Slno,Disbillmast.Dmd_Date,roomtype.rtc_cptcode,Disrmrentdetl.rt_Code, " & _
"Disrmrentdetl.Pc_Code, Doctor.Doc_Regno,Ipadmiss.Sc_Code, " & _
"Disrmrentdetl.Rpc_Scheme," & _
"roomtype.rtc_Alias,roomtype.rtc_Desc, " & _
"(disbillmast.Dmc_Insclaim),Disrmrentdetl.Rdn_Days,disrmrentdetl.rdc_activityid,DISRMRENTDETL.RDC_REMARKS,DISRMRENTDETL.RDC_MODIFIER " & _
"Having " & _
"Sum((Nvl(Disrmrentdetl.Rdn_Amount,0) * Nvl(Disrmrentdetl.Rdn_Days,0)) - " & _
"Nvl(Disrmrentdetl.Rdn_Disamt,0)) <> 0 ) " & _
"Union All " & _
"Select 'NUR' Type,Rm_Slno Slno,Disbillmast.Dmd_Date InvDate,1 Qty,Procategory.Pcc_Eclaimcode Itemdesc, " & _
"Procategory.Pc_Code Itemcode,Decode(Disbillmast.Dmc_Cacr,'R',(Decode(Nvl(Ipadmiss.Sc_Code,'-'),'-', " & _
    "Nvl(Disroomdetl.Drn_Nuramt,0) * Nvl(Disroomdetl.Drn_Days,0),0)),0) Net, " & _
    "Decode(Disbillmast.Dmc_Cacr,'R',(Decode(Nvl(Ipadmiss.Sc_Code,'-'),'-', " & _
    "0, Nvl(Disroomdetl.Drn_Nuramt,0) * Nvl(Disroomdetl.Drn_Days,0))),0) Ptpay, " & _
    "Doctor.Doc_Regno Doc_Moh,'' Bmc_Cnt,0 Loose,'' Ins_Approvalcode, Nvl(Pcc_Eclaimtype,3) Eclaimtype,Procategory.Pcc_Alias Seralias,Procategory.Pcc_Desc Servdesc, " & _
    "(disbillmast.Dmc_Insclaim)claimFormNo, disroomdetl.drc_activityid activityid,disroomdetl.DRC_REMARKS Remark,DISROOMDETL.DRC_MODIFIER  Modifier,'' Labresult,'' Toothno,'' Allowzero  ,'' DrgProc,'' Drg_code,0 Romcode " & _
    " From Disroomdetl,Disbillmast,Ipadmiss,Doctor,Procategory,Ipparam " & _
"Where Disroomdetl.Dmc_Slno = Disbillmast.Dmc_Slno And Ipadmiss.Ip_No = Disbillmast.Ip_No And ipadmiss.IPC_MHCODE = Ipparam.MH_CODE And Disbillmast.Do_Code = Doctor.Do_Code " & _
    "And Ipparam.Ipc_Nucode = Procategory.Pc_Code And Nvl(Disbillmast.Dmc_Cancel,'N') = 'N' And Disbillmast.Dmc_Cacr = 'R' " & _
    "And Disbillmast.Dmc_Slno = '" & slno & "' " & mStrdup & _
"Union All " & _
                      "Select 'SUR' Type,Sr_Slno Slno,Srd_Date Invdate,1 Qty,nvl(patsurgery.src_cptcode,Surmast.Src_Eclaimcode) Itemdesc, " & _
    "Surmast.Sr_Code Itemcode,(Decode(Disbillmast.Dmc_Cacr,'R',(Decode(Nvl(Ipadmiss.Sc_Code,'-'),'-', " & _
    "Nvl(Srn_Operation,0)-Nvl(Patsurgery.Srn_Operdis,0),Decode(Nvl(Patsurgery.Srn_Operscheme,'N'),'N',0, " & _
    "(Nvl(Srn_Operation,0))-Nvl(Patsurgery.Srn_Operdis,0)-Nvl(Patsurgery.Srn_Opercopayamt,0)))),0)+Nvl(Patsurgery.SRN_OPERTOTTAXCR,0)) Net, " & _
                      "(Decode(Disbillmast.Dmc_Cacr,'R',(Decode( " & _
    "Nvl(Ipadmiss.Sc_Code,'-'),'-',0,Decode(Nvl(Patsurgery.Srn_Operscheme,'N'),'N', " & _
    "(Nvl(Srn_Operation,0))-Nvl(Patsurgery.Srn_Operdis,0),Nvl(Patsurgery.Srn_Opercopayamt,0)))))+Nvl(Patsurgery.SRN_OPERTOTTAXCH,0)) Ptpay, " & _
    "Doctor.Doc_Regno Doc_Moh,'' Bmc_Cnt,0 Loose,'' Ins_Approvalcode, " & _
    "Nvl(Src_Eclaimtype,3) Eclaimtype,Surmast.Src_Alias Seralias,Initcap(nvl(patsurgery.SRC_SCHEMEDESC,Surmast.Src_Desc)) Servdesc, (disbillmast.Dmc_Insclaim)claimFormNo, " & _
    "patsurgery.src_activityid  activityid,Patsurgery.PSC_REMARKS  Remark,PATSURGERY.PSC_MODIFIER  Modifier,'' Labresult,'' Toothno,'' Allowzero ,'' DrgProc,'' Drg_code,0 Romcode  From Patsurgery,Disbillmast,Ipadmiss,Doctor,Surmast " & _
                      "Where Disbillmast.Dmc_Slno = Patsurgery.Dmc_Slno And Doctor.Do_Code = Patsurgery.Src_Chdocode " & _
    "And Disbillmast.Ip_No = Ipadmiss.Ip_No And Patsurgery.Sr_Code = Surmast.Sr_Code And Nvl(Patsurgery.Src_Cancel,'N') = 'N' " & _
    "And Nvl(Disbillmast.Dmc_Cancel,'N') = 'N' And Disbillmast.Dmc_Cacr = 'R' And Disbillmast.Dmc_Slno = '" & slno & "' " & mStrdup & _
"Union All " & _
                      "Select 'SUR' Type,Sr_Slno Slno,Srd_Date Invdate,1 Qty,nvl(patsurgery.src_cptcode,Surmast.Src_Eclaimcode) Itemdesc, " & _
    "Surmast.Sr_Code Itemcode,(Decode(Disbillmast.Dmc_Cacr,'R',(Decode(Nvl(Ipadmiss.Sc_Code,'-'),'-',Nvl(Srn_Theater,0)- " & _
    "Nvl(Patsurgery.Srn_Theardis,0),Decode(Nvl(Patsurgery.Srn_Therscheme,'N'),'N',0,(Nvl(Srn_Theater,0))- " & _
    "Nvl(Patsurgery.Srn_Theardis,0)-Nvl(Patsurgery.Srn_Thercopayamt,0)))),0)+Nvl(Patsurgery.SRN_THEATTOTTAXCR,0)) Net, " & _
                      "(Decode(Disbillmast.Dmc_Cacr,'R',(Decode( " & _
    "Nvl(Ipadmiss.Sc_Code,'-'),'-',0,Decode(Nvl(Patsurgery.Srn_Therscheme,'N'),'N', " & _
    "Nvl(Srn_Theater,0) - Nvl(Patsurgery.Srn_Theardis,0),Nvl(Patsurgery.Srn_Thercopayamt,0)))))+Nvl(Patsurgery.SRN_THEATTOTTAXCH,0)) Ptpay, " & _
    "Doctor.Doc_Regno Doc_Moh,'' Bmc_Cnt,0 Loose,'' Ins_Approvalcode," & _
    " Nvl(Src_Eclaimtype,3) Eclaimtype,Surmast.Src_Alias Seralias,Initcap(nvl(patsurgery.SRC_SCHEMEDESC,Surmast.Src_Desc)) Servdesc, (disbillmast.Dmc_Insclaim)claimFormNo, " & _
    " patsurgery.src_activityid  activityid,Patsurgery.PSC_REMARKS  Remark,PATSURGERY.PSC_MODIFIER  Modifier,'' Labresult,'' Toothno,'' Allowzero  ,'' DrgProc,'' Drg_code,0 Romcode  From Patsurgery,Disbillmast,Ipadmiss,Doctor,Surmast " & _
                      "Where Disbillmast.Dmc_Slno = Patsurgery.Dmc_Slno And Doctor.Do_Code = Patsurgery.Src_Chdocode " & _
    "And Disbillmast.Ip_No = Ipadmiss.Ip_No And Patsurgery.Sr_Code = Surmast.Sr_Code And Nvl(Patsurgery.Src_Cancel,'N') = 'N' " & _
    "And Nvl(Disbillmast.Dmc_Cancel,'N') = 'N' And Disbillmast.Dmc_Cacr = 'R' And Disbillmast.Dmc_Slno = '" & slno & "' " & mStrdup & _
"Union All " & _
                      "Select 'SUR' Type,Sr_Slno Slno,Srd_Date Invdate,1 Qty,nvl(patsurgery.src_cptcode,Surmast.Src_Eclaimcode) Itemdesc, " & _
    "Surmast.Sr_Code Itemcode,Decode(Disbillmast.Dmc_Cacr,'R',(Decode(Nvl(Ipadmiss.Sc_Code,'-'),'-',Nvl(Patsurgery.Srn_Chief,0), " & _
    "Decode(Nvl(Patsurgery.Srn_Chiefscheme,'N'),'N',0,Nvl(Patsurgery.Srn_Chief,0)-Nvl(Patsurgery.Srn_Chiefcopayamt,0)))),0) Net, " & _
                      "Decode(Disbillmast.Dmc_Cacr,'R',(Decode( " & _
    "Nvl(Ipadmiss.Sc_Code,'-'),'-',0,Decode(Nvl(Patsurgery.Srn_Chiefscheme,'N'),'N', " & _
    "Nvl(Patsurgery.Srn_Chief,0),Nvl(Patsurgery.Srn_Chiefcopayamt,0))))) Ptpay, " & _
    "Doctor.Doc_Regno Doc_Moh,'' Bmc_Cnt,0 Loose,'' Ins_Approvalcode, Nvl(Src_Eclaimtype,3) Eclaimtype,Surmast.Src_Alias Seralias,Initcap(nvl(patsurgery.SRC_SCHEMEDESC,Surmast.Src_Desc)) Servdesc, (disbillmast.Dmc_Insclaim)claimFormNo, " & _
    "patsurgery.src_activityid  activityid,Patsurgery.PSC_REMARKS  Remark,PATSURGERY.PSC_MODIFIER  Modifier ,'' Labresult,'' Toothno,'' Allowzero  ,'' DrgProc,'' Drg_code,0 Romcode  From Patsurgery,Disbillmast,Ipadmiss,Doctor,Surmast " & _
                      "Where Disbillmast.Dmc_Slno = Patsurgery.Dmc_Slno And Doctor.Do_Code = Patsurgery.Src_Chdocode " & _
    "And Disbillmast.Ip_No = Ipadmiss.Ip_No And Patsurgery.Sr_Code = Surmast.Sr_Code And Nvl(Patsurgery.Src_Cancel,'N') = 'N' " & _
    "And Nvl(Disbillmast.Dmc_Cancel,'N') = 'N' And Disbillmast.Dmc_Cacr = 'R' And Disbillmast.Dmc_Slno = '" & slno & "' " & mStrdup & _
"Union All " & _
                      "Select 'SUR' Type,Sr_Slno Slno,Srd_Date Invdate,1 Qty,nvl(patsurgery.src_cptcode,Surmast.Src_Eclaimcode) Itemdesc, " & _
    "Surmast.Sr_Code Itemcode,Decode(Disbillmast.Dmc_Cacr,'R',(Decode(Nvl(Ipadmiss.Sc_Code,'-'),'-',Nvl(Patsurgery.Srn_1Stasst,0), " & _
    "Decode(Nvl(Patsurgery.Srn_1Stascheme,'N'),'N',0,Nvl(Patsurgery.Srn_1Stasst,0)-Nvl(Patsurgery.Srn_1Stacopayamt,0)))),0) Net, " & _
                      "Decode(Disbillmast.Dmc_Cacr,'R',(Decode( " & _
    "Nvl(Ipadmiss.Sc_Code,'-'),'-',0,Decode(Nvl(Patsurgery.Srn_1Stascheme,'N'),'N', " & _
    "Nvl(Patsurgery.Srn_1Stasst,0),Nvl(Patsurgery.Srn_1Stacopayamt,0))))) Ptpay, " & _
    "Doctor.Doc_Regno Doc_Moh,'' Bmc_Cnt,0 Loose,'' Ins_Approvalcode, Nvl(Src_Eclaimtype,3) Eclaimtype,Surmast.Src_Alias Seralias,Initcap(nvl(patsurgery.SRC_SCHEMEDESC,Surmast.Src_Desc)) Servdesc, (disbillmast.Dmc_Insclaim)claimFormNo, " & _
    "patsurgery.src_activityid  activityid,Patsurgery.PSC_REMARKS  Remark,PATSURGERY.PSC_MODIFIER  Modifier,'' Labresult,'' Toothno,'' Allowzero  ,'' DrgProc,'' Drg_code,0 Romcode  From Patsurgery,Disbillmast,Ipadmiss,Doctor,Surmast " & _
                      "Where Disbillmast.Dmc_Slno = Patsurgery.Dmc_Slno And Doctor.Do_Code = Patsurgery.Src_1Sdocode " & _
    "And Disbillmast.Ip_No = Ipadmiss.Ip_No And Patsurgery.Sr_Code = Surmast.Sr_Code And Nvl(Patsurgery.Src_Cancel,'N') = 'N' " & _
    "And Nvl(Disbillmast.Dmc_Cancel,'N') = 'N' And Disbillmast.Dmc_Cacr = 'R' And Disbillmast.Dmc_Slno = '" & slno & "' " & mStrdup & _
"Union All " & _
                      "Select 'SUR' Type,Sr_Slno Slno,Srd_Date Invdate,1 Qty,nvl(patsurgery.src_cptcode,Surmast.Src_Eclaimcode) Itemdesc, " & _
    "Surmast.Sr_Code Itemcode,Decode(Disbillmast.Dmc_Cacr,'R',(Decode(Nvl(Ipadmiss.Sc_Code,'-'),'-',Nvl(Patsurgery.Srn_2Ndasst,0), " & _
    "Decode(Nvl(Patsurgery.Srn_2Ndascheme,'N'),'N',0,Nvl(Patsurgery.Srn_2Ndasst,0)-Nvl(Patsurgery.Srn_2Ndacopayamt,0)))),0) Net, " & _
                      "Decode(Disbillmast.Dmc_Cacr,'R',(Decode( " & _
    "Nvl(Ipadmiss.Sc_Code,'-'),'-',0,Decode(Nvl(Patsurgery.Srn_2Ndascheme,'N'),'N', " & _
    "Nvl(Patsurgery.Srn_2Ndasst,0),Nvl(Patsurgery.Srn_2Ndacopayamt,0))))) Ptpay, " & _
    "Doctor.Doc_Regno Doc_Moh,'' Bmc_Cnt,0 Loose,'' Ins_Approvalcode, Nvl(Src_Eclaimtype,3) Eclaimtype,Surmast.Src_Alias Seralias,Initcap(nvl(patsurgery.SRC_SCHEMEDESC,Surmast.Src_Desc)) Servdesc, (disbillmast.Dmc_Insclaim)claimFormNo, " & _
    "patsurgery.src_activityid  activityid,Patsurgery.PSC_REMARKS  Remark,PATSURGERY.PSC_MODIFIER  Modifier,'' Labresult,'' Toothno,'' Allowzero  ,'' DrgProc,'' Drg_code,0 Romcode  From Patsurgery,Disbillmast,Ipadmiss,Doctor,Surmast " & _
                      "Where Disbillmast.Dmc_Slno = Patsurgery.Dmc_Slno And Doctor.Do_Code = Patsurgery.Src_2Ndocode " & _
    "And Disbillmast.Ip_No = Ipadmiss.Ip_No And Patsurgery.Sr_Code = Surmast.Sr_Code And Nvl(Patsurgery.Src_Cancel,'N') = 'N' " & _
    "And Nvl(Disbillmast.Dmc_Cancel,'N') = 'N' And Disbillmast.Dmc_Cacr = 'R' And Disbillmast.Dmc_Slno = '" & slno & "' " & mStrdup & _
"Union All " & _
                      "Select 'SUR' Type,Sr_Slno Slno,Srd_Date Invdate,1 Qty,nvl(patsurgery.src_cptcode,Surmast.Src_Eclaimcode) Itemdesc, " & _
    "Surmast.Sr_Code Itemcode,Decode(Disbillmast.Dmc_Cacr,'R',(Decode(Nvl(Ipadmiss.Sc_Code,'-'),'-',Nvl(Patsurgery.Srn_3Rdasst,0), " & _
    "Decode(Nvl(Patsurgery.Srn_3Rdascheme,'N'),'N',0,Nvl(Patsurgery.Srn_3Rdasst,0)-Nvl(Patsurgery.Srn_3Rdaopayamt,0)))),0) Net, " & _
                      "Decode(Disbillmast.Dmc_Cacr,'R',(Decode( " & _
    "Nvl(Ipadmiss.Sc_Code,'-'),'-',0,Decode(Nvl(Patsurgery.Srn_3Rdascheme,'N'),'N', " & _
    "Nvl(Patsurgery.Srn_3Rdasst,0),Nvl(Patsurgery.Srn_3Rdaopayamt,0))))) Ptpay, " & _
    "Doctor.Doc_Regno Doc_Moh,'' Bmc_Cnt,0 Loose,'' Ins_Approvalcode, Nvl(Src_Eclaimtype,3) Eclaimtype,Surmast.Src_Alias Seralias,Initcap(nvl(patsurgery.SRC_SCHEMEDESC,Surmast.Src_Desc)) Servdesc, (disbillmast.Dmc_Insclaim)claimFormNo, " & _
    "patsurgery.src_activityid  activityid,Patsurgery.PSC_REMARKS  Remark,PATSURGERY.PSC_MODIFIER  Modifier,'' Labresult,'' Toothno,'' Allowzero  ,'' DrgProc,'' Drg_code,0 Romcode  From Patsurgery,Disbillmast,Ipadmiss,Doctor,Surmast " & _
                      "Where Disbillmast.Dmc_Slno = Patsurgery.Dmc_Slno And Doctor.Do_Code = Patsurgery.Src_3Rdocode " & _
    "And Disbillmast.Ip_No = Ipadmiss.Ip_No And Patsurgery.Sr_Code = Surmast.Sr_Code And Nvl(Patsurgery.Src_Cancel,'N') = 'N' " & _
    "And Nvl(Disbillmast.Dmc_Cancel,'N') = 'N' And Disbillmast.Dmc_Cacr = 'R' And Disbillmast.Dmc_Slno = '" & slno & "' " & mStrdup & _
"Union All " & _
                      "Select 'SUR' Type,Sr_Slno Slno,Srd_Date Invdate,1 Qty,nvl(patsurgery.src_cptcode,Surmast.Src_Eclaimcode) Itemdesc, " & _
    "Surmast.Sr_Code Itemcode,Decode(Disbillmast.Dmc_Cacr,'R',(Decode(Nvl(Ipadmiss.Sc_Code,'-'),'-',Nvl(Patsurgery.Srn_Guest,0), " & _
    "Decode(Nvl(Patsurgery.Srn_Guestscheme,'N'),'N',0,Nvl(Patsurgery.Srn_Guest,0)-Nvl(Patsurgery.Srn_Guestopayamt,0)))),0) Net, " & _
                      "Decode(Disbillmast.Dmc_Cacr,'R',(Decode( " & _
    "Nvl(Ipadmiss.Sc_Code,'-'),'-',0,Decode(Nvl(Patsurgery.Srn_Guestscheme,'N'),'N', " & _
    "Nvl(Patsurgery.Srn_Guest,0),Nvl(Patsurgery.Srn_Guestopayamt,0))))) Ptpay, " & _
    "Doctor.Doc_Regno Doc_Moh,'' Bmc_Cnt,0 Loose,'' Ins_Approvalcode, Nvl(Src_Eclaimtype,3) Eclaimtype,Surmast.Src_Alias Seralias,Initcap(nvl(patsurgery.SRC_SCHEMEDESC,Surmast.Src_Desc)) Servdesc, (disbillmast.Dmc_Insclaim)claimFormNo, " & _
    "patsurgery.src_activityid  activityid,Patsurgery.PSC_REMARKS  Remark,PATSURGERY.PSC_MODIFIER  Modifier,'' Labresult,'' Toothno,'' Allowzero  ,'' DrgProc,'' Drg_code,0 Romcode  From Patsurgery,Disbillmast,Ipadmiss,Doctor,Surmast " & _
                      "Where Disbillmast.Dmc_Slno = Patsurgery.Dmc_Slno And Doctor.Do_Code = Patsurgery.Src_Gudocode " & _
    "And Disbillmast.Ip_No = Ipadmiss.Ip_No And Patsurgery.Sr_Code = Surmast.Sr_Code And Nvl(Patsurgery.Src_Cancel,'N') = 'N' " & _
    "And Nvl(Disbillmast.Dmc_Cancel,'N') = 'N' And Disbillmast.Dmc_Cacr = 'R' And Disbillmast.Dmc_Slno = '" & slno & "' " & mStrdup & _
"Union All " & _
                      "Select 'SUR' Type,Sr_Slno Slno,Srd_Date Invdate,1 Qty ,nvl(patsurgery.src_cptcode,Surmast.Src_Eclaimcode) Itemdesc, " & _
    "Surmast.Sr_Code Itemcode,Decode(Disbillmast.Dmc_Cacr,'R',(Decode(Nvl(Ipadmiss.Sc_Code,'-'),'-',(Nvl(Patsurgery.Srn_Antest,0)-Nvl(Patsurgery.Srn_Antdis,0)), " & _
    "Decode(Nvl(Patsurgery.Srn_Ant1Scheme,'N'),'N',0,(Nvl(Patsurgery.Srn_Antest,0)-Nvl(Patsurgery.Srn_Antdis,0)) - " & _
    "Nvl(Patsurgery.Srn_Ant1Opayamt,0)))),0) Net, " & _
                      "Decode(Disbillmast.Dmc_Cacr,'R',(Decode( " & _
    "Nvl(Ipadmiss.Sc_Code,'-'),'-',0,Decode(Nvl(Patsurgery.Srn_Ant1Scheme,'N'),'N', " & _
    "(Nvl(Patsurgery.Srn_Antest,0)-Nvl(Patsurgery.Srn_Antdis,0)),Nvl(Patsurgery.Srn_Ant1Opayamt,0))))) Ptpay," & _
    " Doctor.Doc_Regno Doc_Moh,'' Bmc_Cnt,0 Loose,'' Ins_Approvalcode, " & _
    "Nvl(Src_Eclaimtype,3) Eclaimtype,Surmast.Src_Alias Seralias,Initcap(nvl(patsurgery.SRC_SCHEMEDESC,Surmast.Src_Desc)) Servdesc, (disbillmast.Dmc_Insclaim)claimFormNo, " & _
    "patsurgery.src_activityid  activityid,Patsurgery.PSC_REMARKS  Remark,PATSURGERY.PSC_MODIFIER  Modifier,'' Labresult,'' Toothno,'' Allowzero  ,'' DrgProc,'' Drg_code,0 Romcode  From Patsurgery,Disbillmast,Ipadmiss,Doctor,Surmast " & _
                      "Where Disbillmast.Dmc_Slno = Patsurgery.Dmc_Slno And Doctor.Do_Code = Patsurgery.Src_Andocode " & _
    "And Disbillmast.Ip_No = Ipadmiss.Ip_No And Patsurgery.Sr_Code = Surmast.Sr_Code And Nvl(Patsurgery.Src_Cancel,'N') = 'N' " & _
    "And Nvl(Disbillmast.Dmc_Cancel,'N') = 'N' And Disbillmast.Dmc_Cacr = 'R' And Disbillmast.Dmc_Slno = '" & slno & "' " & mStrdup & _
"Union All " & _
                      "Select 'SUR' Type,Sr_Slno Slno,Srd_Date Invdate,1 Qty,nvl(patsurgery.src_cptcode,Surmast.Src_Eclaimcode) Itemdesc, " & _
    "Surmast.Sr_Code Itemcode,Decode(Disbillmast.Dmc_Cacr,'R',(Decode(Nvl(Ipadmiss.Sc_Code,'-'),'-',Nvl(Patsurgery.Srn_Antest2,0), " & _
    "Decode(Nvl(Patsurgery.Srn_Ant2Scheme,'N'),'N',0,Nvl(Patsurgery.Srn_Antest2,0)-Nvl(Patsurgery.Srn_Ant2Opayamt,0)))),0) Net, " & _
                      "Decode(Disbillmast.Dmc_Cacr,'R',(Decode( " & _
    "Nvl(Ipadmiss.Sc_Code,'-'),'-',0,Decode(Nvl(Patsurgery.Srn_Ant2Scheme,'N'),'N', " & _
    "Nvl(Patsurgery.Srn_Antest2,0),Nvl(Patsurgery.Srn_Ant2Opayamt,0))))) Ptpay, " & _
    "Doctor.Doc_Regno Doc_Moh,'' Bmc_Cnt,0 Loose,'' Ins_Approvalcode, Nvl(Src_Eclaimtype,3) Eclaimtype,Surmast.Src_Alias Seralias,Initcap(nvl(patsurgery.SRC_SCHEMEDESC,Surmast.Src_Desc)) Servdesc, (disbillmast.Dmc_Insclaim)claimFormNo, " & _
    "patsurgery.src_activityid  activityid,Patsurgery.PSC_REMARKS  Remark,PATSURGERY.PSC_MODIFIER  Modifier,'' Labresult,'' Toothno,'' Allowzero  ,'' DrgProc,'' Drg_code,0 Romcode  From Patsurgery,Disbillmast,Ipadmiss,Doctor,Surmast " & _
                      "Where Disbillmast.Dmc_Slno = Patsurgery.Dmc_Slno And Doctor.Do_Code = Patsurgery.Src_Andocode2 " & _
    "And Disbillmast.Ip_No = Ipadmiss.Ip_No And Patsurgery.Sr_Code = Surmast.Sr_Code And Nvl(Patsurgery.Src_Cancel,'N') = 'N' " & _
    "And Nvl(Disbillmast.Dmc_Cancel,'N') = 'N' And Disbillmast.Dmc_Cacr = 'R' And Disbillmast.Dmc_Slno = '" & slno & "' " & mStrdup & _
"Union All " & _
                      "Select 'SURD' Type,Patsurgery.Sr_Slno Slno,Patsurgery.Srd_Date Invdate,1 Qty,Procategory.Pcc_Eclaimcode Itemdesc," & _
 " Procategory.Pc_Code Itemcode,(Decode(Disbillmast.Dmc_Cacr,'R',(Decode(Nvl(Ipadmiss.Sc_Code,'-'),'-', " & _
    "Nvl(Patsurdetl.Srn_Amount,0)  " & _
    "- Nvl(Patsurdetl.Srn_Discount,0),Decode(Nvl(Patsurdetl.Rpc_Scheme,'N'),'N',0,(Nvl(Patsurdetl.Srn_Amount,0)  " & _
    "- Nvl(Patsurdetl.Srn_Discount,0))-(Nvl(Patsurdetl.Rpn_Copayment,0))))),0)+Nvl(Patsurdetl.PSN_TOTTAXCR,0)) Net, " & _
                      "(Decode(Disbillmast.Dmc_Cacr,'R',(Decode( " & _
    "Nvl(Ipadmiss.Sc_Code,'-'),'-',0,Decode(Nvl(Patsurdetl.Rpc_Scheme,'N'),'N', " & _
    "(Nvl(Patsurdetl.Srn_Amount,0) - Nvl(Patsurdetl.Srn_Discount,0)),(Nvl(Patsurdetl.Rpn_Copayment,0))))))+Nvl(Patsurdetl.PSN_TOTTAXCH,0)) Ptpay, " & _
    "Doctor.Doc_Regno Doc_Moh,'' Bmc_Cnt,0 Loose,'' Ins_Approvalcode, " & _
  "Nvl(Pcc_Eclaimtype,3) Eclaimtype,Procategory.Pcc_Alias Seralias,Procategory.Pcc_Desc Servdesc, (disbillmast.Dmc_Insclaim)claimFormNo, patsurdetl.src_activityid  activityid,Patsurdetl.PSC_REMARKS  Remark  ,PATSURDETL.PSC_MODIFIER  Modifier,'' Labresult,'' Toothno,'' Allowzero  ,'' DrgProc,'' Drg_code,0 Romcode " & _
" From Disbillmast,Patsurgery,Patsurdetl,Ipadmiss,Procategory,Doctor " & _
                      "Where Disbillmast.Dmc_Slno = Patsurgery.Dmc_Slno And Patsurgery.Sr_Slno = Patsurdetl.Sr_Slno " & _
 "And Disbillmast.Ip_No = Ipadmiss.Ip_No And Patsurdetl.Pc_Code = Procategory.Pc_Code And Doctor.Do_Code = Patsurgery.Src_Chdocode " & _
    "And Nvl(Disbillmast.Dmc_Cancel,'N') = 'N' And Nvl(Patsurgery.Src_Cancel,'N') = 'N' And Nvl(Patsurdetl.Src_Cancel,'N') = 'N' " & _
    "And Disbillmast.Dmc_Cacr = 'R' And Disbillmast.Dmc_Slno = '" & slno & "' " & mStrdup & _
"Union All " & _
                      "Select 'CAN' Type,Cmc_Slno Slno,Cmd_Date Invdate,1 Qty,Procategory.Pcc_Eclaimcode Itemdesc, " & _
    "Procategory.Pc_Code Itemcode,Decode(Disbillmast.Dmc_Cacr,'R',(Decode(Nvl(Ipadmiss.Sc_Code,'-'),'-', " & _
"Nvl(Canbillmast.Cmn_Netamt,0)-Nvl(Canbillmast.Cmn_Outcoll,0),0)),0) Net, Decode(Disbillmast.Dmc_Cacr,'R',(Decode(Nvl(Ipadmiss.Sc_Code,'-'),'-',0, " & _
"Nvl(Canbillmast.Cmn_Netamt,0)-Nvl(Canbillmast.Cmn_Outcoll,0)))) Ptpay, Doctor.Doc_Regno Doc_Moh,'' Bmc_Cnt,0 Loose,'' Ins_Approvalcode, Nvl(Pcc_Eclaimtype,3) Eclaimtype,Procategory.Pcc_Alias Seralias,Procategory.Pcc_Desc Servdesc, (disbillmast.Dmc_Insclaim)claimFormNo,canbillmast.cmc_activityid  activityid,CANBILLMAST.CMC_REMARKS  Remark,CANBILLMAST.CMC_MODIFIER  Modifier,'' Labresult,'' Toothno,'' Allowzero   ,'' DrgProc,'' Drg_code,0 Romcode " & _
    " From Canbillmast,Disbillmast,Ipadmiss,Doctor,Ipparam,Procategory " & _
"Where Disbillmast.Dmc_Slno = Canbillmast.Dmc_Slno And Disbillmast.Ip_No = Ipadmiss.Ip_No And ipadmiss.IPC_MHCODE = Ipparam.MH_CODE And Disbillmast.Do_Code = Doctor.Do_Code " & _
 "And Ipparam.Ipc_Canteen = Procategory.Pc_Code And Nvl(Canbillmast.Cmc_Cancel,'N') = 'N' And Nvl(Disbillmast.Dmc_Cancel,'N') = 'N' " & _
    "And Disbillmast.Dmc_Cacr = 'R' And Canbillmast.Cmc_Cacr = 'I' And Disbillmast.Dmc_Slno = '" & slno & "' " & mStrdup & _
"Union All " & _
                      "Select 'SVR' Type,Patservice.Sv_Slno Slno,Patservice.Svd_Date InvDate,0 Qty, " & _
"NVL(Patservice.SVC_CPTCODE,Prodescription.Cpt_Code) Itemdesc,Prodescription.Pd_Code Itemcode,(Nvl(Rin_Credit,0)+Nvl(RIN_TOTTAXCR,0)) * -1 Net, " & _
                      "(Nvl(Rin_Ptpayable,0)+Nvl(RIN_TOTTAXCH,0)) * -1 Ptpay,Doctor.Doc_Regno Doc_Moh,'' Bmc_Cnt,0 Loose,Patservice.SVC_INSAPPROVALCODE Ins_Approvalcode, " & _
    "Nvl(Pdc_Eclaimtype,3) Eclaimtype,Prodescription.Pdc_Alias Seralias,NVL(Patservice.SVC_SCHEMEDESC,Prodescription.Pdc_Desc) Servdesc, (disbillmast.Dmc_Insclaim)claimFormNo, " & _
    "patservice.svc_activityid  activityid,Patservice.SVC_REMARKS Remark,Patservice.SVC_MODIFIER  Modifier,'' Labresult,'' Toothno,'' Allowzero, Nvl(Prodescription.PDC_DRGPROC,'N') DrgProc,Patservice.SVC_CPTCODE Drg_code,Ipadmiss.IPN_RMCODE Romcode  From Patservice,Disbillmast,Ipadmiss,Prodescription,Doctor,Iprefunditemdetl " & _
"Where Patservice.Dmc_Slno = Disbillmast.Dmc_Slno And Disbillmast.Ip_No = Ipadmiss.Ip_No And nvl(Patservice.svc_reqdocode,Patservice.Do_Code) = Doctor.Do_Code And Patservice.Pd_Code = Prodescription.Pd_Code " & _
    "And Disbillmast.Dmc_Slno = Iprefunditemdetl.Dmc_Slno " & _
 "And Iprefunditemdetl.Rin_Moduleslno = Patservice.Sv_Slno And Iprefunditemdetl.Ric_Type = 'SVR' And Iprefunditemdetl.Ric_Cacr = 'R' " & _
    "And Nvl(Iprefunditemdetl.Ric_Cancel,'N') = 'N' " & _
 "And Nvl(Patservice.Svc_Cancel,'N') = 'N' And Disbillmast.Dmc_Slno =  '" & slno & "' " & mStrdup & _
"Union All " & _
                      "Select 'OTH' Type,Patsurother.Sr_Slno Slno,Patsurother.Srd_Date InvDate,0 Qty, " & _
 "Nvl(Iprefunditemdetl.RIC_CPTCODE,Prodescription.Cpt_Code) Itemdesc,Prodescription.Pd_Code Itemcode,(Nvl(Rin_Credit,0)+Nvl(RIN_TOTTAXCR,0)) * -1 Net, " & _
                      "(Nvl(Rin_Ptpayable,0)+Nvl(RIN_TOTTAXCH,0)) * -1 Ptpay,Doctor.Doc_Regno Doc_Moh,'' Bmc_Cnt,0 Loose,'' Ins_Approvalcode, " & _
  "Nvl(Pdc_Eclaimtype,3) Eclaimtype,Prodescription.Pdc_Alias Seralias,Nvl(Iprefunditemdetl.RIC_SCHEMEDESC,Prodescription.Pdc_Desc) Servdesc, " & _
    "(disbillmast.Dmc_Insclaim)claimFormNo, Patsurother.src_activityid  activityid,patsurother.PSC_REMARKS Remark,patsurother.PSC_MODIFIER  Modifier,'' Labresult,'' Toothno,'' Allowzero ,'' DrgProc,'' Drg_code,0 Romcode  From Patsurother,Patsurgery,Disbillmast,Ipadmiss,Doctor,Prodescription,Iprefunditemdetl " & _
"Where Disbillmast.Dmc_Slno = Iprefunditemdetl.Dmc_Slno And Iprefunditemdetl.Rin_Moduleslno = Patsurother.Sr_Slno " & _
"And Disbillmast.Dmc_Slno = Patsurgery.Dmc_Slno And Patsurgery.Sr_Slno = Patsurother.Sr_Slno And Disbillmast.Ip_No = Ipadmiss.Ip_No " & _
    "And Patsurgery.Src_Chdocode = Doctor.Do_Code And Patsurother.Pd_Code = Prodescription.Pd_Code " & _
 "And Nvl(Disbillmast.Dmc_Cancel,'N') = 'N' And Iprefunditemdetl.Ric_Type = 'SUG' And Iprefunditemdetl.Sr_Fee = 'OT' And Patsurother.Pd_Code = Iprefunditemdetl.Pd_Code " & _
    " And Iprefunditemdetl.Ric_Cacr = 'R' And Nvl(Patsurgery.Src_Cancel,'N') = 'N' " & _
    "And Nvl(Patsurother.Src_Cancel,'N') = 'N' And Nvl(Iprefunditemdetl.Ric_Cancel,'N') = 'N' And Disbillmast.Dmc_Slno =  '" & slno & "' " & mStrdup & _
"Union All " & _
                      "Select 'BIL' Type,Billdetl.Bmc_Slno Slno,Billdetl.Bmd_Date InvDate,0 Qty, " & _
 "NVL(Billdetl.Bdc_Cptcode,Prodescription.Cpt_Code) Itemdesc,Prodescription.Pd_Code Itemcode,(Nvl(Rin_Credit,0)+Nvl(RIN_TOTTAXCR,0)) * -1 Net, " & _
                      "(Nvl(Rin_Ptpayable,0)+Nvl(RIN_TOTTAXCH,0)) * -1 Ptpay,Doctor.Doc_Regno Doc_Moh,Billdetl.Bmc_Cnt,0 Loose,Billdetl.Ins_Approvalcode, " & _
  "Nvl(Pdc_Eclaimtype,3) Eclaimtype,Prodescription.Pdc_Alias Seralias,NVL(Billdetl.BDC_SCHEMEDESC,Prodescription.Pdc_Desc) Servdesc, (disbillmast.Dmc_Insclaim)claimFormNo " & _
  ",billdetl.bdc_activityid activityid,billdetl.BDC_REMARKS  Remark,billdetl.BDC_MODIFIER  Modifier,PRODESCRIPTION.PDC_RESULTREQ_ECLAIM Labresult,Billdetl.BDC_toothno Toothno,Nvl(BILLDETL.BDC_ZERORATE,'N') Allowzero ,'' DrgProc,'' Drg_code,0 Romcode  From Billdetl,Billmast,Disbillmast,Ipadmiss,Doctor,Prodescription,Iprefunditemdetl " & _
"Where Disbillmast.Dmc_Slno = Billmast.Dmc_Slno And Billmast.Bmc_Slno = Billdetl.Bmc_Slno " & _
    "And Decode(Nvl(Billmast.Pk_Code,'N'),'N',nvl(billdetl.BDC_REQDOCODE,Billmast.Do_Code),nvl(billdetl.BDC_REQDOCODE,Billdetl.Bmc_Do_Code))  = Doctor.Do_Code " & _
    "And Disbillmast.Ip_No = Ipadmiss.Ip_No And Billdetl.Bmc_Slno = Iprefunditemdetl.Rin_Moduleslno And Billdetl.Pd_Code = Iprefunditemdetl.Pd_Code " & _
    "And Billdetl.Bmc_Cnt = Iprefunditemdetl.Bmc_Cnt And Disbillmast.Dmc_Slno = Iprefunditemdetl.Dmc_Slno " & _
    "And Iprefunditemdetl.Ric_Type = 'BIL' And Billdetl.Pd_Code = Prodescription.Pd_Code And Nvl(Disbillmast.Dmc_Cancel,'N') = 'N' " & _
    "And Nvl(Billmast.Bmc_Cancel,'N') = 'N' And Billmast.Bmc_Cacr = 'I'  And Iprefunditemdetl.Ric_Cacr = 'R' " & _
"And Nvl(Iprefunditemdetl.Ric_Cancel,'N') = 'N' And Disbillmast.Dmc_Slno =  '" & slno & "' " & mStrdup & _
"Union All " & _
                      "Select 'PBL' Type,Pbillmast.Bmc_Slno Slno,Pbillmast.Bmd_Date Invdate,0 Qty, " & _
 "Meddesc.Itc_Drgcode Itemdesc,Meddesc.It_Code Itemcode,(Nvl(Rin_Credit,0)+Nvl(RIN_TOTTAXCR,0)) * -1 Net, " & _
                      "(Nvl(Rin_Ptpayable,0)+Nvl(RIN_TOTTAXCH,0)) * -1 Ptpay,Doctor.Doc_Regno Doc_Moh,'' Bmc_Cnt," & _
 "Nvl(Rin_Loose,0) * -1 Loose, decode(pbilldetl.INS_PHDTLAPPROVALCODE,null,pbillmast.INS_PHAPPROVALCODE,pbilldetl.INS_PHDTLAPPROVALCODE) Ins_Approvalcode,Itc_Eclaimtype Eclaimtype,Meddesc.Itc_Alias Seralias,Meddesc.Itc_Desc Servdesc, " & _
    "(disbillmast.Dmc_Insclaim)claimFormNo,pbilldetl.bdc_activityid activityid ,PBILLDETL.PBC_REMARKS  Remark,PBILLDETL.PBC_MODIFIER  Modifier,'' Labresult,'' Toothno,'' Allowzero ,'' DrgProc,'' Drg_code,0 Romcode " & _
 " From Disbillmast,Pbillmast,Pbilldetl,Ipadmiss,Doctor,Meddesc,Iprefunditemdetl " & _
"Where Disbillmast.Dmc_Slno = Pbillmast.Dmc_Slno And Pbillmast.Bmc_Slno = Pbilldetl.Bmc_Slno " & _
    "And Disbillmast.Ip_No = Ipadmiss.Ip_No And Pbillmast.Do_Code = Doctor.Do_Code And Pbilldetl.It_Code = Meddesc.It_Code " & _
    "And Disbillmast.Dmc_Slno = Iprefunditemdetl.Dmc_Slno And Pbilldetl.It_Code = Iprefunditemdetl.Pd_Code " & _
    "And Pbilldetl.Itc_Docno = Iprefunditemdetl.Itc_Docno And Pbilldetl.Itc_Doctype = Iprefunditemdetl.Itc_Doctype And Pbillmast.Bmc_Slno = Iprefunditemdetl.Rin_Moduleslno " & _
    "And Iprefunditemdetl.Ric_Type = 'PHY' And Nvl(Disbillmast.Dmc_Cancel,'N') = 'N' And Nvl(Pbillmast.Bmc_Cancel,'N') = 'N' " & _
    "And Nvl(Iprefunditemdetl.Ric_Cancel,'N') = 'N' And Pbillmast.Bmc_Cacr = 'I'  And Iprefunditemdetl.Ric_Cacr = 'R' " & _
    "And Disbillmast.Dmc_Slno = '" & slno & "' " & mStrdup & _
"Union All " & _
                      "Select 'VST' Type,Patvisit.Vs_Slno Slno,Vsd_Date Invdate,0 Qty,Procategory.Pcc_Eclaimcode Itemdesc," & _
 "Procategory.Pc_Code Itemcode,(Nvl(Rin_Credit,0)+Nvl(RIN_TOTTAXCR,0)) * -1 Net,(Nvl(Rin_Ptpayable,0)+Nvl(RIN_TOTTAXCH,0)) * -1 Ptpay, Doctor.Doc_Regno Doc_Moh,'' Bmc_Cnt,0 Loose,'' Ins_Approvalcode, Nvl(Pcc_Eclaimtype,3) Eclaimtype,Procategory.Pcc_Alias Seralias,Procategory.Pcc_Desc Servdesc, (disbillmast.Dmc_Insclaim)claimFormNo,Patvisit.vsc_activityid  activityid,patvisit.VSC_REMARKS  Remark,PATVISIT.VSC_MODIFIER  Modifier,'' Labresult,'' Toothno,'' Allowzero ,'' DrgProc,'' Drg_code,0 Romcode  From Patvisit,Disbillmast,Doctor,Procategory,Ipparam,Ipadmiss,Iprefunditemdetl " & _
"Where Patvisit.Dmc_Slno = Disbillmast.Dmc_Slno And Ipparam.Ipc_Vscode = Procategory.Pc_Code And Patvisit.Do_Code = Doctor.Do_Code " & _
" And Ipadmiss.Ip_No = Disbillmast.Ip_No And ipadmiss.IPC_MHCODE = Ipparam.MH_CODE And Disbillmast.Dmc_Slno = Iprefunditemdetl.Dmc_Slno And " & _
"Patvisit.Vs_Slno = Iprefunditemdetl.Rin_Moduleslno And Iprefunditemdetl.Pc_Code = Ipparam.Ipc_Vscode And Iprefunditemdetl.Ric_Type = 'IPV' " & _
" And Nvl(Disbillmast.Dmc_Cancel,'N') = 'N' And Nvl(Patvisit.Vsc_Cancel,'N') =  'N' And Nvl(Iprefunditemdetl.Ric_Cancel,'N') = 'N' " & _
" And Disbillmast.Dmc_Cacr = 'R'  And Iprefunditemdetl.Ric_Cacr = 'R' And Disbillmast.Dmc_Slno = '" & slno & "' " & mStrdup & _
"Union All " & _
                      "Select 'RMR' Type,Rm_Slno Slno,Disbillmast.Dmd_Date Invdate,0 Qty, roomtype.rtc_cptcode Itemdesc,roomtype.rt_Code Itemcode,(Nvl(Rin_Credit,0)+Nvl(RIN_TOTTAXCR,0)) * -1 Net, " & _
                      "(Nvl(Rin_Ptpayable,0)+Nvl(RIN_TOTTAXCH,0)) * -1 Ptpay,Doctor.Doc_Regno Doc_Moh,'' Bmc_Cnt,0 Loose,'' Ins_Approvalcode, 8 Eclaimtype,roomtype.rtc_Alias Seralias,roomtype.rtc_Desc Servdesc, (disbillmast.Dmc_Insclaim)claimFormNo,disrmrentdetl .rdc_activityid activityid,DISRMRENTDETL.RDC_REMARKS Remark,DISRMRENTDETL.RDC_MODIFIER Modifier,'' Labresult,'' Toothno,'' Allowzero ,'' DrgProc,'' Drg_code,0 Romcode  From Disbillmast,Doctor,roomtype,Iprefunditemdetl,disrmrentdetl " & _
"Where Disbillmast.Dmc_Slno = disrmrentdetl.Dmc_Slno And Disbillmast.Do_Code = Doctor.Do_Code and Disrmrentdetl.rt_Code = roomtype.rt_Code  And " & _
" Iprefunditemdetl.rin_moduleslno = disrmrentdetl.rm_slno And Iprefunditemdetl.Ric_Type = 'ROM' And Nvl(Iprefunditemdetl.Ric_Cancel,'N') = 'N' And " & _
"Nvl(Disbillmast.Dmc_Cancel,'N') = 'N' And Iprefunditemdetl.Ric_Cacr = 'R' And Disbillmast.Dmc_Slno =  '" & slno & "' " & mStrdup & _
"Union All " & _
                      "Select 'SUR' Type,Sr_Slno Slno,Srd_Date Invdate,0 Qty,nvl(patsurgery.src_cptcode,Surmast.Src_Eclaimcode) Itemdesc, " & _
 "Surmast.Sr_Code Itemcode,(Nvl(Rin_Credit,0)+Nvl(RIN_TOTTAXCR,0)) * -1 Net,(Nvl(Rin_Ptpayable,0)+Nvl(RIN_TOTTAXCH,0)) * -1 Ptpay, Doctor.Doc_Regno Doc_Moh,'' Bmc_Cnt,0 Loose,'' Ins_Approvalcode, Nvl(Src_Eclaimtype,3) Eclaimtype,Surmast.Src_Alias Seralias,Initcap(nvl(patsurgery.SRC_SCHEMEDESC,Surmast.Src_Desc)) Servdesc, (disbillmast.Dmc_Insclaim)claimFormNo,patsurgery.src_activityid  activityid,Patsurgery.PSC_REMARKS  Remark,PATSURGERY.PSC_MODIFIER  Modifier,'' Labresult,'' Toothno,'' Allowzero ,'' DrgProc,'' Drg_code,0 Romcode  From Patsurgery,Disbillmast,Ipadmiss,Doctor,Surmast,Iprefunditemdetl " & _
"Where Disbillmast.Dmc_Slno = Patsurgery.Dmc_Slno And Doctor.Do_Code = Patsurgery.Src_Chdocode " & _
" And Disbillmast.Ip_No = Ipadmiss.Ip_No And Patsurgery.Sr_Code = Surmast.Sr_Code And Disbillmast.Dmc_Slno = Iprefunditemdetl.Dmc_Slno And " & _
"Iprefunditemdetl.Ric_Type = 'SUG' And Iprefunditemdetl.Sr_Fee Not In ('OT','DT') And Nvl(Patsurgery.Src_Cancel,'N') = 'N' " & _
" And Nvl(Disbillmast.Dmc_Cancel,'N') = 'N' And Nvl(Iprefunditemdetl.Ric_Cancel,'N') = 'N' And Disbillmast.Dmc_Cacr = 'R' " & _
" And Iprefunditemdetl.Ric_Cacr = 'R' and patsurgery.sr_slno=IPREFUNDITEMDETL.RIN_MODULESLNO  And Disbillmast.Dmc_Slno =  '" & slno & "' " & mStrdup & _
"Union All " & _
                      "Select 'SURD' Type,Patsurgery.Sr_Slno Slno,Patsurgery.Srd_Date Invdate,0 Qty,Procategory.Pcc_Eclaimcode Itemdesc, Procategory.Pc_Code Itemcode," & _
"(Nvl(Rin_Credit,0)+Nvl(RIN_TOTTAXCR,0)) * -1 Net,(Nvl(Rin_Ptpayable,0)+Nvl(RIN_TOTTAXCH,0)) * -1 Ptpay, " & _
    "Doctor.Doc_Regno Doc_Moh,'' Bmc_Cnt,0 Loose,'' Ins_Approvalcode, Nvl(Pcc_Eclaimtype,3) Eclaimtype,Procategory.Pcc_Alias Seralias,Procategory.Pcc_Desc Servdesc, (disbillmast.Dmc_Insclaim)claimFormNo,patsurdetl.src_activityid activityid ,Patsurdetl.PSC_REMARKS  Remark  ,PATSURDETL.PSC_MODIFIER  Modifier,'' Labresult,'' Toothno,'' Allowzero ,'' DrgProc,'' Drg_code,0 Romcode  From Disbillmast,Patsurgery,Patsurdetl,Ipadmiss,Procategory,Doctor,Iprefunditemdetl " & _
    "Where Disbillmast.Dmc_Slno = Patsurgery.Dmc_Slno And Patsurgery.Sr_Slno = Patsurdetl.Sr_Slno " & _
    "And Disbillmast.Ip_No = Ipadmiss.Ip_No And Patsurdetl.Pc_Code = Procategory.Pc_Code And Doctor.Do_Code = Patsurgery.Src_Chdocode " & _
    "And Disbillmast.Dmc_Slno = Iprefunditemdetl.Dmc_Slno And Patsurdetl.Pc_Code = Iprefunditemdetl.Pc_Code And " & _
    "Iprefunditemdetl.Ric_Type = 'SUG' And Iprefunditemdetl.Sr_Fee = 'DT' And Nvl(Disbillmast.Dmc_Cancel,'N') = 'N' And " & _
    "Nvl(Patsurgery.Src_Cancel,'N') = 'N' And Nvl(Patsurdetl.Src_Cancel,'N') = 'N' And Nvl(Iprefunditemdetl.Ric_Cancel,'N') = 'N' " & _
    "And Disbillmast.Dmc_Cacr = 'R'  And Iprefunditemdetl.Ric_Cacr = 'R' And Disbillmast.Dmc_Slno = '" & slno & "' " & mStrdup & _
"and patsurgery.sr_slno=IPREFUNDITEMDETL.RIN_MODULESLNO ) " & _
"Group By Type,Slno,InvDate,Itemdesc,Itemcode,Doc_Moh,Bmc_Cnt,Ins_Approvalcode,Eclaimtype,Seralias,Servdesc,claimFormNo,activityid,Remark,Modifier,Labresult,Toothno,Allowzero,DrgProc,Drg_code,Romcode " & _
" having not  (SUM (Net) <= 0 and allowzero='N' AND DrgProc='N') "
            ' The second half adds back pharmacy lines that the first half's Having drops. These
            ' are lines with a scheme flag of 'Y' whose summed Net is 0 or less, such as a scheme
            ' item fully covered by co-payment (amount 40, copayment 40, Net 0, Ptpay 40). Returns
            ' and refunds are not part of this half, so these rows show gross issued amounts only.
            ' The outer column list must keep the first half's order, since Union All pairs
            ' columns by position and not by alias.
            strSql = strSql & " Union All Select Type,Slno,InvDate,Itemdesc,Itemcode,Doc_Moh,Bmc_Cnt,Ins_Approvalcode,Eclaimtype,Seralias,Servdesc, Sum(Loose) Loose,Sum(Qty) Qty,Sum(Net) Net,Sum(Ptpay) Ptpay,claimFormNo,Bmc_Cnt,activityid,Remark,Modifier,Labresult,Toothno,Allowzero,DrgProc,Drg_code,Romcode,Dmc_Cacr From ( " & _
                      "Select 'PBL' Type,Pbillmast.Bmc_Slno Slno,Pbillmast.Bmd_Date InvDate,Nvl(Pbilldetl.Bdn_Qty,0) Qty," & _
 " Meddesc.Itc_Drgcode Itemdesc,Meddesc.It_Code Itemcode,(Decode(Disbillmast.Dmc_Cacr,'R', " & _
 "(Decode(Nvl(Ipadmiss.Sc_Code,'-'),'-',Nvl(Pbilldetl.Bdn_Amount,0), " & _
    "Decode(Nvl(Pbilldetl.Rpc_Scheme,'N'),'N',0,(Nvl(Pbilldetl.Bdn_Amount,0))-(Nvl(Pbilldetl.Rpn_Copayment,0))))),0)+nvl(Pbilldetl.BDN_TOTTAXCR,0)) Net, " & _
                      "(Decode(Disbillmast.Dmc_Cacr,'R',(Decode( Nvl(Ipadmiss.Sc_Code,'-'),'-',0,Decode(Nvl(Pbilldetl.Rpc_Scheme,'N'),'N', " & _
 "(Nvl(Pbilldetl.Bdn_Amount,0)),(Nvl(Pbilldetl.Rpn_Copayment,0))))),0)+Nvl(Pbilldetl.BDN_TOTTAXCH,0)) Ptpay, " & _
  "Doctor.Doc_Regno Doc_Moh,'' Bmc_Cnt,Nvl(Bdn_Loose,0) Loose,decode(pbilldetl.INS_PHDTLAPPROVALCODE,null,pbillmast.INS_PHAPPROVALCODE,pbilldetl.INS_PHDTLAPPROVALCODE) Ins_Approvalcode, " & _
    "Itc_Eclaimtype Eclaimtype,Meddesc.Itc_Alias Seralias,Meddesc.Itc_Desc Servdesc, (disbillmast.Dmc_Insclaim)claimFormNo,pbilldetl.bdc_activityid activityid,PBILLDETL.PBC_REMARKS Remark,PBILLDETL.PBC_MODIFIER  Modifier,'' Labresult,'' Toothno,'' Allowzero,nvl(Pbilldetl.Rpc_Scheme,'N')Dmc_Cacr ,'' DrgProc,'' Drg_code,0 Romcode  " & _
 " From Disbillmast,Pbillmast,Pbilldetl,Ipadmiss,Doctor,Meddesc " & _
 "Where Disbillmast.Dmc_Slno = Pbillmast.Dmc_Slno And Pbillmast.Bmc_Slno = Pbilldetl.Bmc_Slno And Disbillmast.Ip_No = Ipadmiss.Ip_No " & _
    "And Pbillmast.Do_Code = Doctor.Do_Code And Pbilldetl.It_Code = Meddesc.It_Code And Nvl(Disbillmast.Dmc_Cancel,'N') = 'N' And Nvl(Pbillmast.Bmc_Cancel,'N') = 'N' " & _
    "And Pbillmast.Bmc_Cacr = 'I' And Disbillmast.Dmc_Slno = '" & slno & "' " & mStrdup & ") Group By Type,Slno,InvDate,Itemdesc,Itemcode,Doc_Moh,Bmc_Cnt,Ins_Approvalcode,Eclaimtype,Seralias,Servdesc,claimFormNo,activityid,Remark,Modifier,Labresult,Toothno,Allowzero,DrgProc,Drg_code,Romcode,Dmc_Cacr Having (Sum(Net) <= 0  and Dmc_Cacr='Y')"

            ' The whole statement is sent as one command, so an error in any branch fails the
            ' entire result.
            mCmdipdisidsu.CommandText = strSql
            ' The Using block closes the reader before the connection is closed or disposed, which
            ' frees the connection for Close.
            Using DR As OleDbDataReader = mCmdipdisidsu.ExecuteReader
                ' An empty result still yields a table with the column schema, not Nothing.
                mDbipdisidsu.Load(DR)
            End Using
            ' Reached only on success; on the exception path, Dispose in Finally closes the
            ' connection instead.
            mConipdisidsu.Close()
            ' Finally still runs after this Return, disposing the command and connection once the
            ' table is already filled.
            Return mDbipdisidsu
        Catch ex As Exception
            ' The log line reads HttpContext.Current.Request, so this path expects to run inside a
            ' web request.
            mDsupl.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")

            ' Callers must check for Nothing separately from an empty table, since both mean no
            ' rows but only Nothing signals a failure.
            Return Nothing
        Finally
            ' Runs on every path, so each call opens and releases its own connection.
            mCmdipdisidsu.Dispose()
            ' Runs after the command is disposed, on both the success and the exception paths. On
            ' success Close has already run, so this only releases the object. On failure this is
            ' what closes a connection left open by an exception thrown after Open.
            mConipdisidsu.Dispose()
        End Try

    End Function

End Class
