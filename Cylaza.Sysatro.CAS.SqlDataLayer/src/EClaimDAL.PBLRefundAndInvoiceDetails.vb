' Reads e-claim money figures through OLE DB, using Oracle SQL functions such as Nvl and Decode,
' for a bill refund, a stored conversion record, and receipt and bill invoices. Each function
' opens its own connection from AppSettings, builds SQL with positional "?" markers, and adds a
' hospital-code filter only when its multi flag is exactly "Y". It then loads every row into a new
' DataTable. Parameters are bound by position, so the order of AddWithValue calls must match the
' order of "?" in the text. On any exception the method logs the message and the request's raw
' URL, then returns Nothing, so callers must test for Nothing before using the table.
Imports System.Data.SqlClient
Imports System
Imports System.Data
Imports Cylaza.Sysatro.CAS.Core
Imports System.Data.OleDb
Imports System.Data.DataRow
Imports System.Web.UI
Imports System.Linq
Imports System.Web
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls

Partial Public Class EClaimDAL
    Inherits System.Web.UI.Page


    'Subroutine used to get PBL refund Details
    Public Function GetPBLrefunddetials(ByVal slno As String, ByVal hosmulti As String, ByVal MHCode As String) As DataTable

        ' AppSettings supplies the connection string and also writes the error log in the Catch
        ' block.
        Dim objAppSettings As New AppSettings
        Dim oCommand As OleDbCommand
        Dim oConnection As New OleDbConnection
        oCommand = New OleDbCommand
        Dim ods As New DataTable
        Dim strsql As String = ""

        Try
            ' Opening inside Try means a failed open is logged and returns Nothing, and Finally
            ' still disposes the command and the connection.
            oConnection.ConnectionString = objAppSettings.GetConnectionString
            oConnection.Open()
            oCommand.Connection = oConnection
            Dim strmulti As String
            ' The comparison is case-sensitive, so "y", an empty string or Nothing all leave the
            ' hospital filter off.
            If hosmulti = "Y" Then
                ' This filter sits before the Bmc_Slno marker in the SQL, so the MH code parameter
                ' must be added before slno.
                strmulti = " AND Mretmast.MH_CODE=? "
            Else
                strmulti = ""
            End If
            ' With no GROUP BY, the query always returns exactly one row, holding NULL sums when
            ' nothing matches. Only non-cancelled 'R' return lines are summed. Ptpay and Credit
            ' split each line's Net between them. With no scheme code on the bill, Credit takes
            ' all of Net. With a line scheme of 'N', Ptpay takes all of Net. Otherwise Ptpay gets
            ' the copayment and Credit gets the rest. For example, amount 100, discount 10 and
            ' copayment 15 on a scheme line give Net 90, Ptpay 15 and Credit 75.
            strsql = "Select Sum((Nvl(Mretdetl.Mrn_Amount,0)-Nvl(Mretdetl.Mrn_Disamt,0))) Net, " & _
                     "Sum(Decode(Mretmast.Mrc_Cacr,'R',(Decode(Nvl(Pbillmast.Sc_Code,'-'),'-',0,Decode(Nvl(Mretdetl.Rpc_Scheme,'N'),'N', " & _
                     "(Nvl(Mretdetl.Mrn_Amount,0)-Nvl(Mretdetl.Mrn_Disamt,0)),(Nvl(Mretdetl.Rpn_Rtcopayment,0))))))) Ptpay, " & _
                     "Sum(Decode(Mretmast.Mrc_Cacr,'R',(Decode(Nvl(Pbillmast.Sc_Code,'-'),'-',Nvl(Mretdetl.Mrn_Amount,0)- " & _
                     "Nvl(Mretdetl.Mrn_Disamt,0),Decode(Nvl(Mretdetl.Rpc_Scheme,'N'),'N',0,(Nvl(Mretdetl.Mrn_Amount,0)-Nvl(Mretdetl.Mrn_Disamt,0))- " & _
                     "(Nvl(Mretdetl.Rpn_Rtcopayment,0))))),0)) Credit From Mretdetl,Mretmast,Pbillmast " & _
                     "Where Mretdetl.Mrc_Slno = Mretmast.Mrc_Slno " & strmulti & _
                     "And Mretdetl.Bmc_Slno = Pbillmast.Bmc_Slno And Mretmast.Mrc_Cacr = 'R' " & _
                     "And Mretdetl.Bmc_Slno = ? And Nvl(Mretdetl.Mrc_Cancel,'N') = 'N' " & _
                     "And Nvl(Mretmast.Mrc_Cancel,'N') = 'N'"
            oCommand.CommandText = strsql
            If hosmulti = "Y" Then
                ' If(...) turns a Nothing argument into an empty string, so a null reference is
                ' never bound.
                oCommand.Parameters.AddWithValue("?", If(MHCode, ""))
            End If
            oCommand.Parameters.AddWithValue("?", If(slno, ""))
            ' Load pulls every row before the reader is disposed, so the table stays usable after
            ' the connection closes.
            Using dr As OleDbDataReader = oCommand.ExecuteReader
                ods.Load(dr)
            End Using
            oConnection.Close()
            Return ods
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oCommand.Dispose()
            oConnection.Dispose()
        End Try

    End Function


    'Subroutine used to get package conversion Details
    Public Function GetconversionDetails(ByVal slno As String, ByVal Smodule As String, ByVal hospmulti As String, ByVal MHCode As String) As DataTable

        ' Returns the original and substituted credit, net and patient-pay figures stored in
        ' Eclaim_Mast for one module and module serial number.
        Dim objAppsettings As New AppSettings
        Dim oCmd As OleDbCommand
        Dim oCon As New OleDbConnection
        oCmd = New OleDbCommand
        Dim dset As New DataTable
        Dim strsql As String = ""
        Dim strmulti As String
        Try
            oCon.ConnectionString = objAppsettings.GetConnectionString
            oCon.Open()
            oCmd.Connection = oCon
            If hospmulti = "Y" Then
                ' Here the filter is appended at the end of the SQL, so the MH code is bound last,
                ' unlike in the refund query.
                strmulti = " AND EMC_MHCODE=? "
            Else
                strmulti = ""
            End If
            ' Nvl turns missing amounts into 0. Every matching Eclaim_Mast row is returned, and no
            ' match gives an empty table rather than Nothing.
            strsql = "Select Nvl(Emn_Subcredit,0) Subcredit,Nvl(Emn_Subnet,0) Subnet,Nvl(Emn_Subptpay,0) Subptpay, " & _
                     "Nvl(Emn_Orgcredit,0) Orgcredit,Nvl(Emn_Orgptpay,0) Orgptpay,Nvl(Emn_Orgnet,0) Orgnet From Eclaim_Mast " & _
                     "Where Emc_Module = ? And Emc_Moduleslno = ?" & strmulti
            oCmd.CommandText = strsql
            ' The binding order is Smodule, then slno, then the optional MH code, which matches
            ' the "?" order in the SQL.
            oCmd.Parameters.AddWithValue("?", If(Smodule, ""))
            oCmd.Parameters.AddWithValue("?", If(slno, ""))
            If hospmulti = "Y" Then
                oCmd.Parameters.AddWithValue("?", If(MHCode, ""))
            End If
            Using dr As OleDbDataReader = oCmd.ExecuteReader
                dset.Load(dr)
            End Using
            oCon.Close()
            Return dset
        Catch ex As Exception
            objAppsettings.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oCmd.Dispose()
            oCon.Dispose()
        End Try

    End Function


    ''' <summary>
    ''' Builds receipt invoice lines, netting each receipt line against its refund lines, with one
    ''' output row per distinct item, doctor and description combination.
    ''' </summary>
    Public Function GetOPRInvoiceDetails(ByVal slno As String, ByVal hosmulti As String, ByVal MHCode As String) As DataTable
        Dim objAppSettings As New AppSettings
        Dim oCmd As OleDbCommand
        Dim oCon As New OleDbConnection
        oCmd = New OleDbCommand
        Dim dts As New DataTable

        Dim strmulti As String
        Dim strsql As String = ""

        Try
            oCon.ConnectionString = objAppSettings.GetConnectionString
            oCon.Open()
            oCmd.Connection = oCon
            ' strmulti is placed in both branches of the UNION ALL, so when it is active the MH
            ' code is bound twice.
            If hosmulti = "Y" Then
                strmulti = " AND Receiptmast.MH_CODE=? "
            Else
                strmulti = ""
            End If

            ' The first branch gives each live line of the receipt a quantity of 1. For 'R'
            ' receipts, Net is the insurer's share: the full net amount when there is no scheme
            ' code, 0 when the line scheme is 'N', and otherwise net minus copayment and
            ' deduction. The second branch matches refunds by serial, line count and product, uses
            ' quantity 0, and negates the amounts. HAVING drops groups whose Net sums to zero.
            ' That removes fully refunded lines, and also lines paid entirely by the patient.
            strsql = "Select Type,Slno,InvDate,Itemdesc,Itemcode,Doc_Moh,Eclaimtype,Doc_Concpt,Dtc_Alias,Seralias,Servdesc,Doc_Name," & _
                     "Sum(Qty) Qty,Sum(Net) Net,Sum(Ptpay) Ptpay From ( Select 'OPR' Type,Receiptdetl.Rpc_Slno Slno,Receiptdetl.Rpd_Date InvDate,1 " & _
                     "Qty, NVL(Receiptdetl.RPC_CPTCODE,Prodescription.Cpt_Code) Itemdesc,Prodescription.Pd_Code Itemcode, Decode(Receiptmast.Rpc_Cacr,'R',(Decode(Nvl(Receiptmast.Sc_Code,'-')," & _
                     "'-',Nvl(Receiptdetl.Rpn_Netamt,0), Decode(Nvl(Receiptdetl.Rpc_Scheme,'N'),'N',0, (Nvl(Receiptdetl.Rpn_Netamt,0) - " & _
                     "(Nvl(Receiptdetl.Rpn_Copayment,0) + Nvl(Receiptdetl.Rpn_Deduct,0)))))),0) Net, " & _
                     "Decode(Receiptmast.Rpc_Cacr,'R',(Decode(Nvl(Receiptmast.Sc_Code,'-'),'-',0, " & _
                     "Decode(Nvl(Receiptdetl.Rpc_Scheme,'N'),'N',Nvl(Receiptdetl.Rpn_Netamt,0), " & _
                     "(Nvl(Receiptdetl.Rpn_Copayment,0) + Nvl(Receiptdetl.Rpn_Deduct,0)))))) Ptpay, Doctor.Doc_Regno Doc_Moh,Nvl(Pdc_Eclaimtype,3) Eclaimtype,'' Doc_Concpt,''Dtc_Alias, Prodescription.Pdc_Alias Seralias,NVL(Receiptdetl.RPC_SCHEMEDESC,Prodescription.Pdc_Desc) Servdesc,Doctor.Doc_Name From Receiptmast,Receiptdetl,Prodescription,Doctor " & _
                     "Where Receiptmast.Rpc_Slno = Receiptdetl.Rpc_Slno And Receiptdetl.Do_Code = Doctor.Do_Code " & _
                     "And Receiptdetl.Pd_Code = Prodescription.Pd_Code And Nvl(Receiptdetl.Rpc_Cancel,'N') = 'N' " & _
                     "And Nvl(Receiptmast.Rpc_Cancel,'N') = 'N' And Receiptmast.Rpc_Slno = ? " & strmulti & _
                     "Union All Select 'OPR' Type,Receiptmast.Rpc_Slno Slno,Receiptdetl.Rpd_Date InvDate,0 Qty, " & _
                     "NVl(Refundreceiptdetl.RFC_CPTCODE,Prodescription.Cpt_Code) Itemdesc,Prodescription.Pd_Code Itemcode, Decode(Refundreceiptmast.Rfc_Cacr," & _
                     "'R',(Decode(Nvl(Receiptmast.Sc_Code,'-'),'-',Nvl(Refundreceiptdetl.Rpn_Groamt,0) - " & _
                     "Nvl(Refundreceiptdetl.Rpn_Disamt,0),Decode(Nvl(Refundreceiptdetl.Rpc_Scheme,'N'),'N',0," & _
                     "(Nvl(Refundreceiptdetl.Rpn_Groamt,0) - Nvl(Refundreceiptdetl.Rpn_Disamt,0))-(Nvl(Refundreceiptdetl.Rpn_Rtdeduct,0))" & _
                     "-(Nvl(Refundreceiptdetl.Rpn_Rtcopayment,0))))),0) * -1 Net, Decode(Refundreceiptmast.Rfc_Cacr,'R'," & _
                     "(Decode(Nvl(Receiptmast.Sc_Code,'-'),'-',0,Decode(Nvl(Refundreceiptdetl.Rpc_Scheme,'N'),'N'," & _
                     "(Nvl(Refundreceiptdetl.Rpn_Groamt,0) - Nvl(Refundreceiptdetl.Rpn_Disamt,0)),(Nvl(Refundreceiptdetl.Rpn_Rtdeduct,0))+" & _
                     "(Nvl(Refundreceiptdetl.Rpn_Rtcopayment,0)))))) * -1 Ptpay, Doctor.Doc_Regno Doc_Moh,Nvl(Pdc_Eclaimtype,3) Eclaimtype,'' Doc_Concpt,''Dtc_Alias, " & _
                     "Prodescription.Pdc_Alias Seralias,Nvl(Refundreceiptdetl.RPC_SCHEMEDESC,Prodescription.Pdc_Desc) Servdesc,Doctor.Doc_Name From Receiptmast,Receiptdetl,Refundreceiptmast," & _
                     "Refundreceiptdetl,Prodescription,Doctor Where Receiptmast.Rpc_Slno = Receiptdetl.Rpc_Slno And Receiptdetl.Rpc_Slno = Refundreceiptdetl.Rpc_Slno" & _
                     " And Receiptdetl.Rpc_Cnt = Refundreceiptdetl.Rpc_Cnt And Receiptdetl.Pd_Code = Refundreceiptdetl.Pd_Code And Refundreceiptmast.Rfc_Slno = " & _
                     "Refundreceiptdetl.Rfc_Slno And Refundreceiptdetl.Pd_Code = Prodescription.Pd_Code And Receiptdetl.Do_Code = Doctor.Do_Code And Receiptmast.Rpc_Cacr = 'R'" & _
                     " And Refundreceiptmast.Rfc_Cacr In ('C','R') And Nvl(Receiptmast.Rpc_Cancel,'N') = 'N' And Nvl(Refundreceiptmast.Rfc_Cancel,'N') = 'N' And Nvl(Receiptdetl.Rpc_Cancel,'N')" & _
                     " = 'N' And Nvl(Refundreceiptdetl.Rfc_Cancel,'N') = 'N' And Receiptdetl.Rpc_Slno = ? " & strmulti & _
                     ") Group By Type,Slno,InvDate,Itemdesc,Itemcode,Doc_Moh,Eclaimtype,Doc_Concpt,Dtc_Alias,Seralias,Servdesc,Doc_Name Having Sum(Net) <> 0"
            ' For example, a scheme line with net 200, copayment 20 and deduction 10 gives Net 170
            ' and Ptpay 30. A full refund of gross 200 with the same deduction and copayment gives
            ' -170 and -30, so the group's Net is 0 and the row is dropped.
            oCmd.CommandText = strsql
            ' The binding order is slno, MH, slno, MH, matching the "?" markers in the first
            ' branch and then the refund branch.
            oCmd.Parameters.AddWithValue("?", If(slno, ""))
            If hosmulti = "Y" Then
                oCmd.Parameters.AddWithValue("?", If(MHCode, ""))
            End If
            oCmd.Parameters.AddWithValue("?", If(slno, ""))
            If hosmulti = "Y" Then
                oCmd.Parameters.AddWithValue("?", If(MHCode, ""))
            End If
            ' When no group survives HAVING, the method returns an empty table, not Nothing.
            Using dr As OleDbDataReader = oCmd.ExecuteReader
                dts.Load(dr)
            End Using
            ' Closing here and disposing in Finally leaves the connection released on both paths.
            oCon.Close()
            Return dts
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oCmd.Dispose()
            oCon.Dispose()
        End Try
    End Function


    ''' <summary>
    ''' Builds bill invoice lines together with their refunds. It adds tax amounts, approval codes,
    ''' the line count and the product's lab-result flag.
    ''' </summary>
    Public Function GetBILInvoiceDetails(ByVal slno As String, ByVal hosmulti As String, ByVal MHCode As String) As DataTable
        Dim objAppSettings As New AppSettings
        Dim oCmd As OleDbCommand
        Dim oCon As New OleDbConnection
        oCmd = New OleDbCommand
        Dim dts As New DataTable

        Dim strmulti As String
        Dim strsql As String = ""

        Try
            oCon.ConnectionString = objAppSettings.GetConnectionString
            oCon.Open()
            oCmd.Connection = oCon
            ' The same filter text goes into both UNION branches, so the MH code is bound once per
            ' branch.
            If hosmulti = "Y" Then
                strmulti = " and Billmast.MH_CODE=? "
            Else
                strmulti = ""
            End If
            ' Net is the insurer's share plus BDN_TOTTAXCR, and Ptpay is the patient's share plus
            ' BDN_TOTTAXCH. For bills that are not 'R', only the tax amounts remain. For example,
            ' net 500, deduction 25, copayment 50 and taxes of 10 and 5 on a scheme line give Net
            ' 435 and Ptpay 80. The doctor comes from the line's requesting doctor when one is
            ' set. Otherwise it is the bill's doctor when Pk_Code is null or 'N', and the line's
            ' Bmc_Do_Code when not. Grouping includes Bmc_Cnt, so each bill line stays its own
            ' row, with its refunds netted into it.
            strsql = "Select Type,Slno,InvDate,Sum(Qty) Qty,Itemdesc,Itemcode,Sum(Net) Net,Doc_Moh,Bmc_Cnt,Ins_Approvalcode,Eclaimtype,Seralias,Servdesc,Doc_Name," & _
                     "Sum(Ptpay) Ptpay,Labresult From ( Select 'BIL' Type,Billdetl.Bmc_Slno Slno,Billdetl.Bmd_Date InvDate,Nvl(Pdn_Qty,0)" & _
                     " Qty, NVL(Billdetl.Bdc_Cptcode,Prodescription.Cpt_Code) Itemdesc,Prodescription.Pd_Code Itemcode, (Decode(Billmast.Bmc_Cacr,'R',(Decode(Nvl(Billmast.Sc_Code,'-'),'-',Nvl(Billdetl.Bmn_Netamt,0)," & _
                     "Decode(Nvl(Billdetl.Rpc_Scheme,'N'),'N',0, (Nvl(Billdetl.Bmn_Netamt,0))-(Nvl(Billdetl.Bmn_Deduct,0))-(Nvl(Billdetl.Rpn_Copayment,0))))),0)+Nvl(Billdetl.BDN_TOTTAXCR,0)) Net, " & _
                     "(Decode(Billmast.Bmc_Cacr,'R',(Decode(Nvl(Billmast.Sc_Code,'-'),'-',0,Decode(Nvl(Billdetl.Rpc_Scheme,'N'),'N', " & _
                     "(Nvl(Billdetl.Bmn_Netamt,0)),(Nvl(Billdetl.Bmn_Deduct,0))+(Nvl(Billdetl.Rpn_Copayment,0))))),0)+Nvl(Billdetl.BDN_TOTTAXCH,0)) Ptpay, Doctor.Doc_Regno Doc_Moh,Billdetl.Bmc_Cnt," & _
                     "Billdetl.Ins_Approvalcode, Nvl(Pdc_Eclaimtype,3) Eclaimtype,Prodescription.Pdc_Alias Seralias,NVL(Billdetl.BDC_SCHEMEDESC,Prodescription.Pdc_Desc) Servdesc,Doctor.Doc_Name,PRODESCRIPTION.PDC_RESULTREQ_ECLAIM Labresult From Billmast,Billdetl," & _
                     "Prodescription,Doctor Where Billmast.Bmc_Slno = Billdetl.Bmc_Slno And Billdetl.Pd_Code = Prodescription.Pd_Code" & _
                     " And Decode(Nvl(Billmast.Pk_Code,'N'),'N',nvl(billdetl.BDC_REQDOCODE,Billmast.Do_Code),nvl(billdetl.BDC_REQDOCODE,Billdetl.Bmc_Do_Code))  = Doctor.Do_Code And Nvl(Billmast.Bmc_Cancel,'N')" & _
                     " = 'N' And Nvl(Billdetl.Bmc_Cancel,'N') = 'N' And Billmast.Bmc_Slno = ? " & strmulti & _
                     "Union All Select 'BIL' Type,Billdetl.Bmc_Slno Slno,Billdetl.Bmd_Date " & _
                     "InvDate,0 Qty, NVl(refundbilldetl.RFC_CPTCODE,Prodescription.Cpt_Code) Itemdesc,Prodescription.Pd_Code Itemcode, (Decode(Refundbillmast.Rfc_Cacr,'R', " & _
                     "(Decode(Nvl(Billmast.Sc_Code,'-'),'-',Nvl(Refundbilldetl.Rfn_Netamt,0), Decode(Nvl(Refundbilldetl.Rpc_Scheme,'N'),'N',0,(Nvl(Refundbilldetl.Rfn_Netamt,0))-(Nvl(Refundbilldetl.Rpn_Rtdeduct,0))-" & _
                     " (Nvl(Refundbilldetl.Rpn_Rtcopayment,0))))),0)+Nvl(Refundbilldetl.RFN_TOTTAXCR,0)) * -1 Net, (Decode(Refundbillmast.Rfc_Cacr,'R',(Decode(Nvl(Billmast.Sc_Code,'-'),'-',0, " & _
                     "Decode(Nvl(Refundbilldetl.Rpc_Scheme,'N'),'N',(Nvl(Refundbilldetl.Rfn_Netamt,0)),(Nvl(Refundbilldetl.Rpn_Rtdeduct,0))+ (Nvl(Refundbilldetl.Rpn_Rtcopayment,0))))),0)+Nvl(Refundbilldetl.RFN_TOTTAXCH,0)) * -1 Ptpay," & _
                     " Doctor.Doc_Regno Doc_Moh,Billdetl.Bmc_Cnt,Billdetl.Ins_Approvalcode, Nvl(Pdc_Eclaimtype,3) Eclaimtype,Prodescription.Pdc_Alias Seralias,Nvl(refundbilldetl.RFC_SCHEMEDESC,Prodescription.Pdc_Desc)" & _
                     " Servdesc,Doctor.Doc_Name,PRODESCRIPTION.PDC_RESULTREQ_ECLAIM Labresult From Billmast,Billdetl,Refundbillmast,Refundbilldetl,Prodescription,Doctor Where Billmast.Bmc_Slno = " & _
                     "Billdetl.Bmc_Slno And Refundbillmast.Rfc_Slno = Refundbilldetl.Rfc_Slno And Billdetl.Bmc_Slno = Refundbilldetl.Bmc_Slno And Billdetl.Bmc_Cnt = Refundbilldetl.Bmc_Cnt And " & _
                     "Billdetl.Pd_Code = Refundbilldetl.Pd_Code And Refundbilldetl.Pd_Code = Prodescription.Pd_Code" & _
                     " And Decode(Nvl(Billmast.Pk_Code,'N'),'N',nvl(billdetl.BDC_REQDOCODE,Billmast.Do_Code),nvl(billdetl.BDC_REQDOCODE,Billdetl.Bmc_Do_Code))  = Doctor.Do_Code And Nvl(Billmast.Bmc_Cancel,'N')" & _
                     " = 'N' And Nvl(Billdetl.Bmc_Cancel,'N') = 'N' And Nvl(Refundbillmast.Rfc_Cancel,'N') = 'N' And Nvl(Refundbilldetl.Rfc_Cancel,'N') = 'N' And Billdetl.Bmc_Slno" & _
                     " = ? " & strmulti & ") Group By Type,Slno,InvDate,Itemdesc,Itemcode,Doc_Moh,Bmc_Cnt,Ins_Approvalcode,Eclaimtype,Seralias,Servdesc,Doc_Name,Labresult Having Sum(Net) <> 0 "
            oCmd.CommandText = strsql
            ' The binding order is slno, optional MH, slno, optional MH, the same pattern as the
            ' receipt query.
            oCmd.Parameters.AddWithValue("?", If(slno, ""))
            If hosmulti = "Y" Then
                oCmd.Parameters.AddWithValue("?", If(MHCode, ""))
            End If
            oCmd.Parameters.AddWithValue("?", If(slno, ""))
            If hosmulti = "Y" Then
                oCmd.Parameters.AddWithValue("?", If(MHCode, ""))
            End If
            ' Rows whose Net sums to zero are already excluded by HAVING, so an empty table means
            ' nothing is left to claim.
            Using dr As OleDbDataReader = oCmd.ExecuteReader
                dts.Load(dr)
            End Using
            oCon.Close()
            Return dts
        Catch ex As Exception
            ' Logging uses HttpContext.Current, so the message records the page request that
            ' triggered the failure before Nothing is returned.
            objAppSettings.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oCmd.Dispose()
            oCon.Dispose()
        End Try
    End Function

End Class
