' Both methods fetch the billable line items of one document for a claim: one reads outpatient
' receipts and the other reads bills, each from an OLE DB connection whose string comes from
' AppSettings. Each builds one Oracle-dialect query. The query joins active original lines with
' their active refund lines, with refund amounts negated, then groups and sums so that every item
' comes out net of its refunds. When Hosmulti is "Y" an extra placeholder filter is added to both
' halves of the query, so four positional values are bound instead of two. On any exception the
' error is logged through AppSettings and Nothing is returned rather than a table.
#Region "Imports"

Imports System.Data
Imports System.Data.OracleClient
Imports System.Web
Imports Cylaza.Sysatro.CAS.Core

Imports System.Data.SqlClient
Imports System.Security.Cryptography
Imports System.IO

Imports System.Reflection
Imports System.Web.HttpContext

Imports System.Web.HttpServerUtility
Imports System.Data.OleDb



#End Region

Partial Public Class EClaimDAL
    Inherits System.Web.UI.Page

#Region "Get OPR and BIL Details"
    ''' <summary>
    ''' Returns one row per grouped receipt item, with Net and Ptpay summed across the original line
    ''' and its refunds. Net and Ptpay only take the line amounts when Rpc_Cacr is 'R'; otherwise
    ''' only the tax parts remain. Example for a scheme receipt whose line has Rpc_Scheme 'Y', net
    ''' 100, copayment 20, deduct 10, TOTTAXCR 5 and TOTTAXCH 1: Net = 100 - 30 + 5 = 75 and Ptpay =
    ''' 30 + 1 = 31. With no Sc_Code, Net = 100 + 5 and Ptpay = 0 + 1.
    ''' </summary>
    Public Function GetOPRdetails(ByVal slno As String, ByVal Hosmulti As String, ByVal MHcode As String) As DataTable
        ' AppSettingobj supplies both the connection string and the error logger used in the Catch
        ' block.
        Dim AppSettingobj As New AppSettings
        Dim oleconn As OleDbConnection = New OleDbConnection
        Dim oleCmd As OleDbCommand = New OleDbCommand
        Dim dt As DataTable = New DataTable
        Dim qry As String = ""
        Dim Strfil As String = ""

        Try
            oleconn.ConnectionString = AppSettingobj.GetConnectionString
            oleconn.Open()
            oleCmd.Connection = oleconn

            ' Strfil holds a placeholder, not a value, and is concatenated into both union
            ' branches, so the value must be bound twice below.
            If Hosmulti = "Y" Then
                Strfil = " AND Receiptmast.MH_CODE=?"
            End If

            ' The first branch contributes Qty 1 for each uncancelled receipt line. The second
            ' branch matches refund lines to their original line by serial number, line count and
            ' product code. It contributes Qty 0 and negated amounts, so the outer Sum nets them
            ' out. The refund branch tests the receipt's Sc_Code but the refund master's Rfc_Cacr.
            ' The HAVING clause drops a group whose summed Net is zero or less unless Allowzero is
            ' not 'N'. For example, a 100 line fully refunded sums to 0 and is dropped when
            ' Allowzero is 'N', but kept when it is 'Y'.
            qry = "Select Type,Slno,InvDate,Itemdesc,Itemcode,Doc_Moh,Eclaimtype,Seralias,Servdesc,Doc_Concpt,Dtc_Alias, Sum(Qty) Qty,Sum(Net) Net,Sum(Ptpay) Ptpay,bmc_cnt ,activityid,Remark,Modifier,Allowzero" &
                " From (" &
                " Select 'OPR' Type,Receiptdetl.Rpc_Slno Slno,Receiptdetl.Rpd_Date InvDate,1 Qty, " &
                "NVL(Receiptdetl.RPC_CPTCODE,Prodescription.Cpt_Code) Itemdesc,Prodescription.Pd_Code Itemcode, " &
                "(Decode(Receiptmast.Rpc_Cacr,'R',(Decode(Nvl(Receiptmast.Sc_Code,'-'),'-',Nvl(Receiptdetl.Rpn_Netamt,0), " &
                "Decode(Nvl(Receiptdetl.Rpc_Scheme,'N'),'N',0, (Nvl(Receiptdetl.Rpn_Netamt,0) - " &
                "(Nvl(Receiptdetl.Rpn_Copayment,0) + Nvl(Receiptdetl.Rpn_Deduct,0)))))),0)+ Nvl(Receiptdetl.RPN_TOTTAXCR,0)) Net, " &
                "(Decode(Receiptmast.Rpc_Cacr,'R',(Decode(Nvl(Receiptmast.Sc_Code,'-'),'-',0, " &
                "Decode(Nvl(Receiptdetl.Rpc_Scheme,'N'),'N',Nvl(Receiptdetl.Rpn_Netamt,0), " &
                "(Nvl(Receiptdetl.Rpn_Copayment,0) + Nvl(Receiptdetl.Rpn_Deduct,0))))),0)+Nvl(Receiptdetl.RPN_TOTTAXCH,0)) Ptpay, " &
                "Doctor.Doc_Regno Doc_Moh,Nvl(Pdc_Eclaimtype,3) Eclaimtype,Doctype.Cpt_Code Doc_Concpt,Doctype.Dtc_Alias, " &
                "Prodescription.Pdc_Alias Seralias,NVL(Receiptdetl.RPC_SCHEMEDESC,Prodescription.Pdc_Desc) Servdesc,(receiptdetl.rpc_cnt)bmc_cnt, receiptdetl.rpc_activityid  activityid,Receiptdetl.RPC_REMARKS Remark ,Receiptdetl.RPC_MODIFIER  Modifier,Nvl(RECEIPTDETL.RPC_ZERORATE,'N') Allowzero " &
                "From Receiptmast,Receiptdetl,Prodescription,Doctor,Doctype " &
                "Where Receiptmast.Rpc_Slno = Receiptdetl.Rpc_Slno " &
                 "And Receiptdetl.Do_Code = Doctor.Do_Code " &
                 "And Doctor.Dt_Code = Doctype.Dt_Code " &
                "And Receiptdetl.Pd_Code = Prodescription.Pd_Code " &
                "And Nvl(Receiptdetl.Rpc_Cancel,'N') = 'N' " &
                "And Nvl(Receiptmast.Rpc_Cancel,'N') = 'N' " &
                "And Receiptmast.Rpc_Slno = ? " & Strfil &
                "Union All " &
                "Select 'OPR' Type,Receiptmast.Rpc_Slno Slno,Receiptdetl.Rpd_Date InvDate,0 Qty, " &
                "NVl(Refundreceiptdetl.RFC_CPTCODE,Prodescription.Cpt_Code) Itemdesc,Prodescription.Pd_Code Itemcode, " &
                "(Decode(Refundreceiptmast.Rfc_Cacr,'R',(Decode(Nvl(Receiptmast.Sc_Code,'-'),'-',Nvl(Refundreceiptdetl.Rpn_Groamt,0) - Nvl(Refundreceiptdetl.Rpn_Disamt,0),Decode(Nvl(Refundreceiptdetl.Rpc_Scheme,'N'),'N',0,(Nvl(Refundreceiptdetl.Rpn_Groamt,0) - Nvl(Refundreceiptdetl.Rpn_Disamt,0))-(Nvl(Refundreceiptdetl.Rpn_Rtdeduct,0))-(Nvl(Refundreceiptdetl.Rpn_Rtcopayment,0))))),0)+Nvl(Refundreceiptdetl.RFN_TOTTAXCR,0)) * -1 Net, " &
                "(Decode(Refundreceiptmast.Rfc_Cacr,'R',(Decode(Nvl(Receiptmast.Sc_Code,'-'),'-',0,Decode(Nvl(Refundreceiptdetl.Rpc_Scheme,'N'),'N',(Nvl(Refundreceiptdetl.Rpn_Groamt,0) - Nvl(Refundreceiptdetl.Rpn_Disamt,0)),(Nvl(Refundreceiptdetl.Rpn_Rtdeduct,0))+(Nvl(Refundreceiptdetl.Rpn_Rtcopayment,0))))),0)+Nvl(Refundreceiptdetl.RFN_TOTTAXCH,0)) * -1 Ptpay, " &
                "Doctor.Doc_Regno Doc_Moh,Nvl(Pdc_Eclaimtype,3) Eclaimtype,Doctype.Cpt_Code Doc_Concpt,Doctype.Dtc_Alias, " &
                "Prodescription.Pdc_Alias Seralias,Nvl(Refundreceiptdetl.RPC_SCHEMEDESC,Prodescription.Pdc_Desc) Servdesc,(refundreceiptdetl.rpc_cnt)bmc_cnt, receiptdetl.rpc_activityid  activityid,Receiptdetl.RPC_REMARKS Remark ,Receiptdetl.RPC_MODIFIER  Modifier,Nvl(RECEIPTDETL.RPC_ZERORATE,'N') Allowzero " &
                "From Receiptmast,Receiptdetl,Refundreceiptmast,Refundreceiptdetl,Prodescription,Doctor,Doctype " &
                "Where Receiptmast.Rpc_Slno = Receiptdetl.Rpc_Slno " &
                 "And Receiptdetl.Rpc_Slno = Refundreceiptdetl.Rpc_Slno " &
                "And Receiptdetl.Rpc_Cnt = Refundreceiptdetl.Rpc_Cnt " &
                "And Receiptdetl.Pd_Code = Refundreceiptdetl.Pd_Code " &
                "And Doctor.Dt_Code = Doctype.Dt_Code " &
                "And Refundreceiptmast.Rfc_Slno = Refundreceiptdetl.Rfc_Slno " &
                "And Refundreceiptdetl.Pd_Code = Prodescription.Pd_Code " &
                "And Receiptdetl.Do_Code = Doctor.Do_Code " &
                "And Receiptmast.Rpc_Cacr = 'R' " &
                "And Refundreceiptmast.Rfc_Cacr In ('C','R') " &
                "And Nvl(Receiptmast.Rpc_Cancel,'N') = 'N' " &
                "And Nvl(Refundreceiptmast.Rfc_Cancel,'N') = 'N' " &
                "And Nvl(Receiptdetl.Rpc_Cancel,'N') = 'N' " &
                "And Nvl(Refundreceiptdetl.Rfc_Cancel,'N') = 'N' " &
                "And Receiptdetl.Rpc_Slno = ? " & Strfil &
                ") " &
                "Group By Type,Slno,InvDate,Itemdesc,Itemcode,Doc_Moh,Eclaimtype,Seralias,Servdesc,Doc_Concpt,Dtc_Alias,bmc_cnt,activityid,Remark,Modifier,Allowzero having not  (SUM (Net) <= 0 and allowzero='N')"

            oleCmd.CommandText = qry
            ' OLE DB binds by position and ignores these names. The order must therefore follow
            ' the ? marks in the text: slno, optional MHcode, slno again, optional MHcode again. A
            ' Nothing argument is bound as an empty string.
            oleCmd.Parameters.AddWithValue("slno", If(slno, ""))
            If Hosmulti = "Y" Then
                oleCmd.Parameters.AddWithValue("MHcode", If(MHcode, ""))
            End If
            oleCmd.Parameters.AddWithValue("slno2", If(slno, ""))
            If Hosmulti = "Y" Then
                oleCmd.Parameters.AddWithValue("MHcode2", If(MHcode, ""))
            End If
            ' Load drains the reader into dt, and the Using closes the reader before the
            ' connection is closed.
            Using dr As OleDbDataReader = oleCmd.ExecuteReader
                dt.Load(dr)
            End Using
            ' The Finally block still disposes the command and connection when an exception skips
            ' this Close.
            oleconn.Close()
            Return dt

        Catch ex As Exception
            ' The log entry records the method and class names, the exception message and the
            ' current request's raw URL.
            AppSettingobj.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Callers must treat Nothing as a failure. An empty DataTable instead means that no
            ' item survived the filters and the HAVING clause.
            Return Nothing
        Finally
            oleCmd.Dispose()
            oleconn.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Same pattern for bills. Qty comes from Pdn_Qty, with null counting as 0, and is summed. The
    ''' result also carries the approval code, the lab-result flag from Prodescription and the tooth
    ''' number. Line amounts split the same way as for receipts: Net = net amount - deduct -
    ''' copayment, and Ptpay is their sum, when the scheme flag is set.
    ''' </summary>
    Public Function GetBILMASTdetails(ByVal slno As String, ByVal Hosmulti As String, ByVal MHcode As String) As DataTable
        Dim AppSettingobj As New AppSettings
        Dim oleconn As OleDbConnection = New OleDbConnection
        Dim oleCmd As OleDbCommand = New OleDbCommand
        Dim dt As DataTable = New DataTable
        Dim qry As String = ""
        Dim Strfil As String = ""

        Try
            oleconn.ConnectionString = AppSettingobj.GetConnectionString
            oleconn.Open()
            oleCmd.Connection = oleconn

            ' The hospital filter here is on Billmast.MH_CODE and, as in the receipt query,
            ' appears in both union branches.
            If Hosmulti = "Y" Then
                Strfil = " AND Billmast.MH_CODE=?"
            End If

            ' The doctor is chosen per line. BDC_REQDOCODE is used when present. Otherwise, if
            ' Pk_Code is null or 'N', the bill master's Do_Code is used; if not, the detail's
            ' Bmc_Do_Code. The refund branch uses Rfn_Netamt directly as the refunded amount,
            ' negated. Refund lines are matched to the original line by Bmc_Slno, Bmc_Cnt and
            ' Pd_Code. Because Bmc_Cnt is a grouping column, two lines with the same product stay
            ' separate. For example, an original line with Qty 3 and Net 90 plus one refund row of
            ' 30 yields Qty 3 and Net 60.
            qry = "Select Type,Slno,InvDate,Sum(Qty) Qty,Itemdesc,Itemcode,Sum(Net) Net,Doc_Moh,Bmc_Cnt,Ins_Approvalcode,Eclaimtype,Seralias,Servdesc,Sum(Ptpay) Ptpay,activityid,Remark,Modifier, Labresult,Toothno,Allowzero From ( " &
                "Select 'BIL' Type,Billdetl.Bmc_Slno Slno,Billdetl.Bmd_Date InvDate,Nvl(Pdn_Qty,0) Qty, " &
                "NVL(Billdetl.Bdc_Cptcode,Prodescription.Cpt_Code) Itemdesc,Prodescription.Pd_Code Itemcode, " &
                "(Decode(Billmast.Bmc_Cacr,'R',(Decode(Nvl(Billmast.Sc_Code,'-'),'-',Nvl(Billdetl.Bmn_Netamt,0),Decode(Nvl(Billdetl.Rpc_Scheme,'N'),'N',0, (Nvl(Billdetl.Bmn_Netamt,0))-(Nvl(Billdetl.Bmn_Deduct,0))-(Nvl(Billdetl.Rpn_Copayment,0))))),0)+Nvl(Billdetl.BDN_TOTTAXCR,0)) Net, " &
                "(Decode(Billmast.Bmc_Cacr,'R',(Decode(Nvl(Billmast.Sc_Code,'-'),'-',0,Decode(Nvl(Billdetl.Rpc_Scheme,'N'),'N', (Nvl(Billdetl.Bmn_Netamt,0)),(Nvl(Billdetl.Bmn_Deduct,0))+(Nvl(Billdetl.Rpn_Copayment,0))))),0)+Nvl(Billdetl.BDN_TOTTAXCH,0)) Ptpay, " &
                "Doctor.Doc_Regno Doc_Moh,Billdetl.Bmc_Cnt,Billdetl.Ins_Approvalcode, " &
                "Nvl(Pdc_Eclaimtype,3) Eclaimtype,billdetl.bdc_activityid  activityid,Prodescription.Pdc_Alias Seralias,NVL(Billdetl.BDC_SCHEMEDESC,Prodescription.Pdc_Desc) Servdesc,billdetl.BDC_REMARKS  Remark,billdetl.BDC_MODIFIER  Modifier,Prodescription.PDC_RESULTREQ_ECLAIM  Labresult,Billdetl.BDC_toothno Toothno,Nvl(BILLDETL.BDC_ZERORATE,'N') Allowzero  " &
                "From Billmast,Billdetl,Prodescription,Doctor " &
                "Where Billmast.Bmc_Slno = Billdetl.Bmc_Slno " &
                "And Billdetl.Pd_Code = Prodescription.Pd_Code " &
                 "And Decode(Nvl(Billmast.Pk_Code,'N'),'N',nvl(billdetl.BDC_REQDOCODE,Billmast.Do_Code),nvl(billdetl.BDC_REQDOCODE,Billdetl.Bmc_Do_Code))  = Doctor.Do_Code " &
                "And Nvl(Billmast.Bmc_Cancel,'N') = 'N' " &
                "And Nvl(Billdetl.Bmc_Cancel,'N') = 'N' " &
                "And Billmast.Bmc_Slno = ? " & Strfil &
                "Union All " &
                "Select 'BIL' Type,Billdetl.Bmc_Slno Slno,Billdetl.Bmd_Date InvDate,0 Qty, " &
                "NVl(refundbilldetl.RFC_CPTCODE,Prodescription.Cpt_Code) Itemdesc,Prodescription.Pd_Code Itemcode, " &
                "(Decode(Refundbillmast.Rfc_Cacr,'R', (Decode(Nvl(Billmast.Sc_Code,'-'),'-',Nvl(Refundbilldetl.Rfn_Netamt,0), " &
                "Decode(Nvl(Refundbilldetl.Rpc_Scheme,'N'),'N',0,(Nvl(Refundbilldetl.Rfn_Netamt,0))-(Nvl(Refundbilldetl.Rpn_Rtdeduct,0))- " &
                "(Nvl(Refundbilldetl.Rpn_Rtcopayment,0))))),0)+Nvl(Refundbilldetl.RFN_TOTTAXCR,0)) * -1 Net, " &
                "(Decode(Refundbillmast.Rfc_Cacr,'R',(Decode(Nvl(Billmast.Sc_Code,'-'),'-',0, " &
                "Decode(Nvl(Refundbilldetl.Rpc_Scheme,'N'),'N',(Nvl(Refundbilldetl.Rfn_Netamt,0)),(Nvl(Refundbilldetl.Rpn_Rtdeduct,0))+ " &
                "(Nvl(Refundbilldetl.Rpn_Rtcopayment,0))))),0)+Nvl(Refundbilldetl.RFN_TOTTAXCH,0)) * -1 Ptpay, " &
                "Doctor.Doc_Regno Doc_Moh,Billdetl.Bmc_Cnt,Billdetl.Ins_Approvalcode, " &
                "Nvl(Pdc_Eclaimtype,3) Eclaimtype,billdetl.bdc_activityid  activityid,Prodescription.Pdc_Alias Seralias,Nvl(refundbilldetl.RFC_SCHEMEDESC,Prodescription.Pdc_Desc) Servdesc,billdetl.BDC_REMARKS  Remark,billdetl.BDC_MODIFIER  Modifier,Prodescription.PDC_RESULTREQ_ECLAIM Labresult,Billdetl.BDC_toothno Toothno,Nvl(BILLDETL.BDC_ZERORATE,'N') Allowzero  " &
                "From Billmast,Billdetl,Refundbillmast,Refundbilldetl,Prodescription,Doctor " &
                "Where Billmast.Bmc_Slno = Billdetl.Bmc_Slno " &
                "And Refundbillmast.Rfc_Slno = Refundbilldetl.Rfc_Slno " &
                "And Billdetl.Bmc_Slno = Refundbilldetl.Bmc_Slno " &
                "And Billdetl.Bmc_Cnt = Refundbilldetl.Bmc_Cnt " &
                "And Billdetl.Pd_Code = Refundbilldetl.Pd_Code " &
                "And Refundbilldetl.Pd_Code = Prodescription.Pd_Code " &
                "And Decode(Nvl(Billmast.Pk_Code,'N'),'N',nvl(billdetl.BDC_REQDOCODE,Billmast.Do_Code),nvl(billdetl.BDC_REQDOCODE,Billdetl.Bmc_Do_Code))  = Doctor.Do_Code " &
                "And Nvl(Billmast.Bmc_Cancel,'N') = 'N' " &
                "And Nvl(Billdetl.Bmc_Cancel,'N') = 'N' " &
                "And Nvl(Refundbillmast.Rfc_Cancel,'N') = 'N' " &
                "And Nvl(Refundbilldetl.Rfc_Cancel,'N') = 'N' " &
                "And Billdetl.Bmc_Slno = ? " & Strfil &
                ") " &
                "Group By Type,Slno,InvDate,Itemdesc,Itemcode,Doc_Moh,Bmc_Cnt,Ins_Approvalcode,Eclaimtype,Seralias,Servdesc,activityid,Remark,Modifier,Labresult,Toothno,Allowzero having not  (SUM (Net) <= 0 and allowzero='N') "

            oleCmd.CommandText = qry
            ' The binding order must match the four ? marks exactly as in the receipt query;
            ' adding a placeholder anywhere means inserting its value at the same position here.
            oleCmd.Parameters.AddWithValue("slno", If(slno, ""))
            If Hosmulti = "Y" Then
                oleCmd.Parameters.AddWithValue("MHcode", If(MHcode, ""))
            End If
            oleCmd.Parameters.AddWithValue("slno2", If(slno, ""))
            If Hosmulti = "Y" Then
                oleCmd.Parameters.AddWithValue("MHcode2", If(MHcode, ""))
            End If
            ' The reader is loaded and closed before the explicit connection Close below.
            Using dr As OleDbDataReader = oleCmd.ExecuteReader
                dt.Load(dr)
            End Using
            oleconn.Close()
            Return dt

        Catch ex As Exception
            ' This uses the same log format as the receipt method, so the entries differ only by
            ' method name.
            AppSettingobj.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' As with receipts, Nothing signals a failure and is distinct from an empty result.
            Return Nothing
        Finally
            oleCmd.Dispose()
            oleconn.Dispose()
        End Try

    End Function

#End Region

End Class
