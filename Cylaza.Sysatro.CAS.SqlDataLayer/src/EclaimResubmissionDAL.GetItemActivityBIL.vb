' Loads the billed items of one bill for e-claim resubmission, giving each item's net amount and
' patient-paid amount with refunds subtracted, through OleDb and Oracle SQL functions (Nvl,
' Decode, Initcap). With an activity id it first matches bill lines by activity id and, if nothing
' comes back, runs a second query that matches by item code instead; without one it runs the
' item-code query directly. Each query is a UNION ALL of billed rows and negated refund rows,
' grouped per item. Positional "?" parameters are added in the same order as their placeholders
' appear in the SQL text, so text and parameters must change together. Any exception is logged,
' and the method then returns Nothing.
Imports System.IO
Imports System.Web
Imports Cylaza.Sysatro.CAS.Core
Imports System.Data.OleDb
Imports System.Configuration
Imports System.Data
Imports System.Web.UI.WebControls
Imports System.Text.RegularExpressions
Imports System.Xml.Serialization
Imports System.Web.HttpContext

Partial Public Class EclaimResubmissionDAL

#Region "BIL"
    ''' <summary>
    ''' Returns one row per billed item of the bill in _dto.BillSlno: Type is always 'BIL', Qty, Net
    ''' and Ptpay are summed over billed and refunded rows, and the rest are the grouping columns.
    ''' Net and Ptpay are decimals from the database; Qty counts only billed quantity because refund
    ''' rows add zero.
    ''' </summary>
    Public Function GetItemActivityBIL(ByVal _dto As Cylaza.Sysatro.CAS.Core.EclaimResubmissionDto) As DataTable

        Dim AppSett As New AppSettings
        Dim cnn As New OleDbConnection
        Dim objCmd As New OleDbCommand
        Dim dt As New DataTable
        Dim sQry, sQry1 As String
        Dim sCentralHospital As String
        Dim sMulti As String

        sQry = ""
        sQry1 = ""
        sCentralHospital = ""

        ' A missing Multi key is treated as "N"; the value is not read again in this method.
        sMulti = ConfigurationManager.AppSettings("Multi")
        If IsNothing(sMulti) Then
            sMulti = "N"
        End If

        ' Opening the connection and reading the session happen inside the Try, so a failure there
        ' is also logged and turns into a Nothing result.
        Try

            ' Sets the class-level sClinicalUser from settings before any query runs.
            sClinicalUser = AppSett.GetClinicalUser

            cnn.ConnectionString = AppSett.GetConnectionString
            cnn.Open()
            objCmd.Connection = cnn
            ' When this session flag is "Y", a hospital-code filter is added to both halves of the
            ' activity-id query only; the item-code queries never filter by hospital.
            sCentralHospital = HttpContext.Current.Session("CentralHospital")


            ' In VB a Nothing string equals "", so a null ActivityId also goes to the Else branch.
            If _dto.ActivityId <> "" Then


                ' Net: for a bill whose Bmc_Cacr is 'R' and has no Sc_Code, it is the full line
                ' net; with an Sc_Code and a scheme line (Rpc_Scheme not 'N') it is net minus
                ' deductible minus copayment; with an Sc_Code and a non-scheme line it is 0. Any
                ' other Bmc_Cacr gives 0. Ptpay is the complement: 0, then deductible plus
                ' copayment, or the full net. For example, net 100, deductible 10, copay 5 on a
                ' scheme line gives Net 85 and Ptpay 15. The doctor is the line's requested doctor
                ' if set, else the master or detail doctor depending on whether Pk_Code is null.
                sQry = "Select Type,Slno,InvDate,Sum(Qty) Qty,Itemdesc,Itemcode,Sum(Net) Net,Doc_Moh,Bmc_Cnt,Ins_Approvalcode,Eclaimtype,Seralias," & _
                "initcap(Servdesc)Servdesc,Doc_Name,Sum(Ptpay) Ptpay,Allowzero From ( " & _
                "Select distinct 'BIL' Type,Billdetl.Bmc_Slno Slno,Billdetl.Bmd_Date InvDate,Nvl(Pdn_Qty,0) Qty," & _
                " Prodescription.Cpt_Code Itemdesc,Prodescription.Pd_Code Itemcode," & _
                " Decode(Billmast.Bmc_Cacr,'R',(Decode(Nvl(Billmast.Sc_Code,'-'),'-',Nvl(Billdetl.Bmn_Netamt,0)," & _
                "Decode(Nvl(Billdetl.Rpc_Scheme,'N'),'N',0," & _
                " (Nvl(Billdetl.Bmn_Netamt,0))-(Nvl(Billdetl.Bmn_Deduct,0))-(Nvl(Billdetl.Rpn_Copayment,0))))),0) Net," & _
                " Decode(Billmast.Bmc_Cacr,'R',(Decode(Nvl(Billmast.Sc_Code,'-'),'-',0,Decode(Nvl(Billdetl.Rpc_Scheme,'N'),'N'," & _
                " (Nvl(Billdetl.Bmn_Netamt,0)),(Nvl(Billdetl.Bmn_Deduct,0))+(Nvl(Billdetl.Rpn_Copayment,0)))))) Ptpay," & _
                " Doctor.Doc_Regno Doc_Moh,Billdetl.Bmc_Cnt,Billdetl.Ins_Approvalcode," & _
                " Nvl(Pdc_Eclaimtype,3) Eclaimtype,Prodescription.Pdc_Alias Seralias,Prodescription.Pdc_Desc Servdesc," & _
                "Doctor.Doc_Name,Nvl(BILLDETL.BDC_ZERORATE,'N') Allowzero" & _
                " From Billmast,Billdetl,Prodescription,Doctor" & _
                " Where Billmast.Bmc_Slno = Billdetl.Bmc_Slno" & _
                " And Billdetl.Pd_Code = Prodescription.Pd_Code" & _
                " And Decode(Nvl(Billmast.Pk_Code,'N'),'N',nvl(billdetl.BDC_REQDOCODE,Billmast.Do_Code),nvl(billdetl.BDC_REQDOCODE,Billdetl.Bmc_Do_Code)) " & _
                " = Doctor.Do_Code" & _
                " And Nvl(Billmast.Bmc_Cancel,'N') = 'N'" & _
                " And Nvl(Billdetl.Bmc_Cancel,'N') = 'N'" & _
                " And Billmast.Bmc_Slno = ?" & _
                " And Billdetl.bdc_activityid = ? "
                ' These two values fill the first two placeholders (bill number, then activity
                ' id); a null value is sent as an empty string.
                objCmd.Parameters.AddWithValue("?", If(_dto.BillSlno, ""))
                objCmd.Parameters.AddWithValue("?", If(_dto.ActivityId, ""))

                ' The filter is appended before "Union All", so its parameter must be added here,
                ' between the billed pair and the refund pair, to keep positional order.
                If sCentralHospital = "Y" Then
                    sQry = sQry + " and Billmast.mh_code= ? "
                    objCmd.Parameters.AddWithValue("?", If(CStr(HttpContext.Current.Session("hoCode")), ""))
                End If

                ' Refund half: joins refund lines back to the billed line by bill, line counter
                ' and item code, forces Qty to 0 and multiplies Net and Ptpay by -1. Summing a
                ' billed Net of 85 with a full refund Net of 85 therefore gives 0 for that item.
                sQry = sQry + "Union All" & _
                " Select 'BIL' Type,Billdetl.Bmc_Slno Slno,Billdetl.Bmd_Date InvDate,0 Qty," & _
                " Prodescription.Cpt_Code Itemdesc,Prodescription.Pd_Code Itemcode," & _
                " Decode(Refundbillmast.Rfc_Cacr,'R'," & _
                " (Decode(Nvl(Billmast.Sc_Code,'-'),'-',Nvl(Refundbilldetl.Rfn_Netamt,0)," & _
                " Decode(Nvl(Refundbilldetl.Rpc_Scheme,'N'),'N',0,(Nvl(Refundbilldetl.Rfn_Netamt,0))-(Nvl(Refundbilldetl.Rpn_Rtdeduct,0))-" & _
                " (Nvl(Refundbilldetl.Rpn_Rtcopayment,0))))),0) * -1 Net," & _
                " Decode(Refundbillmast.Rfc_Cacr,'R',(Decode(Nvl(Billmast.Sc_Code,'-'),'-',0," & _
                " Decode(Nvl(Refundbilldetl.Rpc_Scheme,'N'),'N',(Nvl(Refundbilldetl.Rfn_Netamt,0)),(Nvl(Refundbilldetl.Rpn_Rtdeduct,0))+" & _
                " (Nvl(Refundbilldetl.Rpn_Rtcopayment,0)))))) * -1 Ptpay," & _
                " Doctor.Doc_Regno Doc_Moh,Billdetl.Bmc_Cnt,Billdetl.Ins_Approvalcode," & _
                " Nvl(Pdc_Eclaimtype,3) Eclaimtype,Prodescription.Pdc_Alias Seralias,Prodescription.Pdc_Desc Servdesc," & _
                "Doctor.Doc_Name,Nvl(BILLDETL.BDC_ZERORATE,'N') Allowzero" & _
                " From Billmast,Billdetl,Refundbillmast,Refundbilldetl,Prodescription,Doctor" & _
                " Where Billmast.Bmc_Slno = Billdetl.Bmc_Slno" & _
                " And Refundbillmast.Rfc_Slno = Refundbilldetl.Rfc_Slno" & _
                " And Billdetl.Bmc_Slno = Refundbilldetl.Bmc_Slno" & _
                " And Billdetl.Bmc_Cnt = Refundbilldetl.Bmc_Cnt" & _
                " And Billdetl.Pd_Code = Refundbilldetl.Pd_Code" & _
                " And Refundbilldetl.Pd_Code = Prodescription.Pd_Code" & _
                " And Decode(Nvl(Billmast.Pk_Code,'N'),'N',nvl(billdetl.BDC_REQDOCODE,Billmast.Do_Code),nvl(billdetl.BDC_REQDOCODE,Billdetl.Bmc_Do_Code)) " & _
                " = Doctor.Do_Code" & _
                " And Nvl(Billmast.Bmc_Cancel,'N') = 'N'" & _
                " And Nvl(Billdetl.Bmc_Cancel,'N') = 'N'" & _
                " And Nvl(Refundbillmast.Rfc_Cancel,'N') = 'N'" & _
                " And Nvl(Refundbilldetl.Rfc_Cancel,'N') = 'N'" & _
                " And Billdetl.Bmc_Slno = ?" & _
                " And Billdetl.bdc_activityid = ? "
                ' Third and fourth placeholders: the same bill number and activity id, this time
                ' for the refund half.
                objCmd.Parameters.AddWithValue("?", If(_dto.BillSlno, ""))
                objCmd.Parameters.AddWithValue("?", If(_dto.ActivityId, ""))


                ' Same hospital filter for the refund half; its parameter comes last, matching the
                ' final placeholder.
                If sCentralHospital = "Y" Then
                    sQry = sQry + " and Billmast.mh_code= ? "
                    objCmd.Parameters.AddWithValue("?", If(CStr(HttpContext.Current.Session("hoCode")), ""))
                End If

                ' Grouping merges billed and refund rows of the same item and line into one.
                ' HAVING drops items whose summed Net is 0 unless the line's zero-rate flag
                ' (defaulted to 'N') is 'Y'; so a fully refunded item disappears, while an item
                ' flagged 'Y' stays even at 0.
                sQry = sQry + ") Group By Type,Slno,InvDate,Itemdesc,Itemcode,Doc_Moh,Bmc_Cnt,Ins_Approvalcode,Eclaimtype,Seralias," & _
                              "Servdesc,Doc_Name,Allowzero having not  (SUM (Net) = 0 and allowzero='N') "

                objCmd.Connection = cnn
                objCmd.CommandText = sQry

                ' The reader is disposed at the end of the Using block even if Load throws.
                Using dRead As OleDbDataReader = objCmd.ExecuteReader()

                    dt.Load(dRead)

                End Using

                ' Any activity-id match ends the method here; the Finally block still disposes the
                ' command and connection.
                If dt.Rows.Count > 0 Then
                    cnn.Close()
                    Return dt
                End If

                ' The fallback query has its own four placeholders, so the parameters bound above
                ' must be removed or they would be sent ahead of the new ones.
                objCmd.Parameters.Clear()

                ' Fallback when no row matched the activity id: same billed-minus-refund query,
                ' but lines are chosen by item code (Pd_Code) within the bill and without the
                ' hospital filter. dt is reused and is still empty at this point.
                sQry = "Select Type,Slno,InvDate,Sum(Qty) Qty,Itemdesc,Itemcode,Sum(Net) Net,Doc_Moh,Bmc_Cnt,Ins_Approvalcode,Eclaimtype,Seralias," & _
                "initcap(Servdesc)Servdesc,Doc_Name,Sum(Ptpay) Ptpay,Allowzero From ( " & _
                "Select distinct 'BIL' Type,Billdetl.Bmc_Slno Slno,Billdetl.Bmd_Date InvDate,Nvl(Pdn_Qty,0) Qty," & _
                " Prodescription.Cpt_Code Itemdesc,Prodescription.Pd_Code Itemcode," & _
                " Decode(Billmast.Bmc_Cacr,'R',(Decode(Nvl(Billmast.Sc_Code,'-'),'-',Nvl(Billdetl.Bmn_Netamt,0)," & _
                "Decode(Nvl(Billdetl.Rpc_Scheme,'N'),'N',0," & _
                " (Nvl(Billdetl.Bmn_Netamt,0))-(Nvl(Billdetl.Bmn_Deduct,0))-(Nvl(Billdetl.Rpn_Copayment,0))))),0) Net," & _
                " Decode(Billmast.Bmc_Cacr,'R',(Decode(Nvl(Billmast.Sc_Code,'-'),'-',0,Decode(Nvl(Billdetl.Rpc_Scheme,'N'),'N'," & _
                " (Nvl(Billdetl.Bmn_Netamt,0)),(Nvl(Billdetl.Bmn_Deduct,0))+(Nvl(Billdetl.Rpn_Copayment,0)))))) Ptpay," & _
                " Doctor.Doc_Regno Doc_Moh,Billdetl.Bmc_Cnt,Billdetl.Ins_Approvalcode," & _
                " Nvl(Pdc_Eclaimtype,3) Eclaimtype,Prodescription.Pdc_Alias Seralias,Prodescription.Pdc_Desc Servdesc," & _
                "Doctor.Doc_Name,Nvl(BILLDETL.BDC_ZERORATE,'N') Allowzero" & _
                " From Billmast,Billdetl,Prodescription,Doctor" & _
                " Where Billmast.Bmc_Slno = Billdetl.Bmc_Slno" & _
                " And Billdetl.Pd_Code = Prodescription.Pd_Code" & _
                 " And Decode(Nvl(Billmast.Pk_Code,'N'),'N',nvl(billdetl.BDC_REQDOCODE,Billmast.Do_Code),nvl(billdetl.BDC_REQDOCODE,Billdetl.Bmc_Do_Code)) " & _
                " = Doctor.Do_Code" & _
                " And Nvl(Billmast.Bmc_Cancel,'N') = 'N'" & _
                " And Nvl(Billdetl.Bmc_Cancel,'N') = 'N'" & _
                " And Billmast.Bmc_Slno = ?" & _
                " And Billdetl.pd_code= ? " & _
                "Union All" & _
                " Select 'BIL' Type,Billdetl.Bmc_Slno Slno,Billdetl.Bmd_Date InvDate,0 Qty," & _
                " Prodescription.Cpt_Code Itemdesc,Prodescription.Pd_Code Itemcode," & _
                " Decode(Refundbillmast.Rfc_Cacr,'R'," & _
                " (Decode(Nvl(Billmast.Sc_Code,'-'),'-',Nvl(Refundbilldetl.Rfn_Netamt,0)," & _
                " Decode(Nvl(Refundbilldetl.Rpc_Scheme,'N'),'N',0,(Nvl(Refundbilldetl.Rfn_Netamt,0))-(Nvl(Refundbilldetl.Rpn_Rtdeduct,0))-" & _
                " (Nvl(Refundbilldetl.Rpn_Rtcopayment,0))))),0) * -1 Net," & _
                " Decode(Refundbillmast.Rfc_Cacr,'R',(Decode(Nvl(Billmast.Sc_Code,'-'),'-',0," & _
                " Decode(Nvl(Refundbilldetl.Rpc_Scheme,'N'),'N',(Nvl(Refundbilldetl.Rfn_Netamt,0)),(Nvl(Refundbilldetl.Rpn_Rtdeduct,0))+" & _
                " (Nvl(Refundbilldetl.Rpn_Rtcopayment,0)))))) * -1 Ptpay," & _
                " Doctor.Doc_Regno Doc_Moh,Billdetl.Bmc_Cnt,Billdetl.Ins_Approvalcode," & _
                " Nvl(Pdc_Eclaimtype,3) Eclaimtype,Prodescription.Pdc_Alias Seralias,Prodescription.Pdc_Desc Servdesc," & _
                "Doctor.Doc_Name,Nvl(BILLDETL.BDC_ZERORATE,'N') Allowzero" & _
                " From Billmast,Billdetl,Refundbillmast,Refundbilldetl,Prodescription,Doctor" & _
                " Where Billmast.Bmc_Slno = Billdetl.Bmc_Slno" & _
                " And Refundbillmast.Rfc_Slno = Refundbilldetl.Rfc_Slno" & _
                " And Billdetl.Bmc_Slno = Refundbilldetl.Bmc_Slno" & _
                " And Billdetl.Bmc_Cnt = Refundbilldetl.Bmc_Cnt" & _
                " And Billdetl.Pd_Code = Refundbilldetl.Pd_Code" & _
                " And Refundbilldetl.Pd_Code = Prodescription.Pd_Code" & _
                 " And Decode(Nvl(Billmast.Pk_Code,'N'),'N',nvl(billdetl.BDC_REQDOCODE,Billmast.Do_Code),nvl(billdetl.BDC_REQDOCODE,Billdetl.Bmc_Do_Code)) " & _
                " = Doctor.Do_Code" & _
                " And Nvl(Billmast.Bmc_Cancel,'N') = 'N'" & _
                " And Nvl(Billdetl.Bmc_Cancel,'N') = 'N'" & _
                " And Nvl(Refundbillmast.Rfc_Cancel,'N') = 'N'" & _
                " And Nvl(Refundbilldetl.Rfc_Cancel,'N') = 'N'" & _
                " And Billdetl.Bmc_Slno = ?" & _
                " And Refundbilldetl.pd_code = ? " & _
                ") Group By Type,Slno,InvDate,Itemdesc,Itemcode,Doc_Moh,Bmc_Cnt,Ins_Approvalcode,Eclaimtype,Seralias," & _
                "Servdesc,Doc_Name,Allowzero having not  (SUM (Net) = 0 and allowzero='N') "
                ' Order is bill number, item code, bill number, item code, matching the two
                ' placeholders in each half of the union.
                objCmd.Parameters.AddWithValue("?", If(_dto.BillSlno, ""))
                objCmd.Parameters.AddWithValue("?", If(_dto.ItemCode, ""))
                objCmd.Parameters.AddWithValue("?", If(_dto.BillSlno, ""))
                objCmd.Parameters.AddWithValue("?", If(_dto.ItemCode, ""))
            Else
                ' No activity id: the same item-code query as the fallback above, matched by bill
                ' number and Pd_Code.
                sQry = "Select Type,Slno,InvDate,Sum(Qty) Qty,Itemdesc,Itemcode,Sum(Net) Net,Doc_Moh,Bmc_Cnt,Ins_Approvalcode,Eclaimtype,Seralias," & _
                "initcap(Servdesc)Servdesc,Doc_Name,Sum(Ptpay) Ptpay,Allowzero From ( " & _
                "Select distinct 'BIL' Type,Billdetl.Bmc_Slno Slno,Billdetl.Bmd_Date InvDate,Nvl(Pdn_Qty,0) Qty," & _
                " Prodescription.Cpt_Code Itemdesc,Prodescription.Pd_Code Itemcode," & _
                " Decode(Billmast.Bmc_Cacr,'R',(Decode(Nvl(Billmast.Sc_Code,'-'),'-',Nvl(Billdetl.Bmn_Netamt,0)," & _
                "Decode(Nvl(Billdetl.Rpc_Scheme,'N'),'N',0," & _
                " (Nvl(Billdetl.Bmn_Netamt,0))-(Nvl(Billdetl.Bmn_Deduct,0))-(Nvl(Billdetl.Rpn_Copayment,0))))),0) Net," & _
                " Decode(Billmast.Bmc_Cacr,'R',(Decode(Nvl(Billmast.Sc_Code,'-'),'-',0,Decode(Nvl(Billdetl.Rpc_Scheme,'N'),'N'," & _
                " (Nvl(Billdetl.Bmn_Netamt,0)),(Nvl(Billdetl.Bmn_Deduct,0))+(Nvl(Billdetl.Rpn_Copayment,0)))))) Ptpay," & _
                " Doctor.Doc_Regno Doc_Moh,Billdetl.Bmc_Cnt,Billdetl.Ins_Approvalcode," & _
                " Nvl(Pdc_Eclaimtype,3) Eclaimtype,Prodescription.Pdc_Alias Seralias,Prodescription.Pdc_Desc Servdesc," & _
                "Doctor.Doc_Name,Nvl(BILLDETL.BDC_ZERORATE,'N') Allowzero" & _
                " From Billmast,Billdetl,Prodescription,Doctor" & _
                " Where Billmast.Bmc_Slno = Billdetl.Bmc_Slno" & _
                " And Billdetl.Pd_Code = Prodescription.Pd_Code" & _
                 " And Decode(Nvl(Billmast.Pk_Code,'N'),'N',nvl(billdetl.BDC_REQDOCODE,Billmast.Do_Code),nvl(billdetl.BDC_REQDOCODE,Billdetl.Bmc_Do_Code)) " & _
                " = Doctor.Do_Code" & _
                " And Nvl(Billmast.Bmc_Cancel,'N') = 'N'" & _
                " And Nvl(Billdetl.Bmc_Cancel,'N') = 'N'" & _
                " And Billmast.Bmc_Slno = ?" & _
                " And Billdetl.pd_code= ? " & _
                "Union All" & _
                " Select 'BIL' Type,Billdetl.Bmc_Slno Slno,Billdetl.Bmd_Date InvDate,0 Qty," & _
                " Prodescription.Cpt_Code Itemdesc,Prodescription.Pd_Code Itemcode," & _
                " Decode(Refundbillmast.Rfc_Cacr,'R'," & _
                " (Decode(Nvl(Billmast.Sc_Code,'-'),'-',Nvl(Refundbilldetl.Rfn_Netamt,0)," & _
                " Decode(Nvl(Refundbilldetl.Rpc_Scheme,'N'),'N',0,(Nvl(Refundbilldetl.Rfn_Netamt,0))-(Nvl(Refundbilldetl.Rpn_Rtdeduct,0))-" & _
                " (Nvl(Refundbilldetl.Rpn_Rtcopayment,0))))),0) * -1 Net," & _
                " Decode(Refundbillmast.Rfc_Cacr,'R',(Decode(Nvl(Billmast.Sc_Code,'-'),'-',0," & _
                " Decode(Nvl(Refundbilldetl.Rpc_Scheme,'N'),'N',(Nvl(Refundbilldetl.Rfn_Netamt,0)),(Nvl(Refundbilldetl.Rpn_Rtdeduct,0))+" & _
                " (Nvl(Refundbilldetl.Rpn_Rtcopayment,0)))))) * -1 Ptpay," & _
                " Doctor.Doc_Regno Doc_Moh,Billdetl.Bmc_Cnt,Billdetl.Ins_Approvalcode," & _
                " Nvl(Pdc_Eclaimtype,3) Eclaimtype,Prodescription.Pdc_Alias Seralias,Prodescription.Pdc_Desc Servdesc," & _
                "Doctor.Doc_Name,Nvl(BILLDETL.BDC_ZERORATE,'N') Allowzero" & _
                " From Billmast,Billdetl,Refundbillmast,Refundbilldetl,Prodescription,Doctor" & _
                " Where Billmast.Bmc_Slno = Billdetl.Bmc_Slno" & _
                " And Refundbillmast.Rfc_Slno = Refundbilldetl.Rfc_Slno" & _
                " And Billdetl.Bmc_Slno = Refundbilldetl.Bmc_Slno" & _
                " And Billdetl.Bmc_Cnt = Refundbilldetl.Bmc_Cnt" & _
                " And Billdetl.Pd_Code = Refundbilldetl.Pd_Code" & _
                " And Refundbilldetl.Pd_Code = Prodescription.Pd_Code" & _
                 " And Decode(Nvl(Billmast.Pk_Code,'N'),'N',nvl(billdetl.BDC_REQDOCODE,Billmast.Do_Code),nvl(billdetl.BDC_REQDOCODE,Billdetl.Bmc_Do_Code)) " & _
                " = Doctor.Do_Code" & _
                " And Nvl(Billmast.Bmc_Cancel,'N') = 'N'" & _
                " And Nvl(Billdetl.Bmc_Cancel,'N') = 'N'" & _
                " And Nvl(Refundbillmast.Rfc_Cancel,'N') = 'N'" & _
                " And Nvl(Refundbilldetl.Rfc_Cancel,'N') = 'N'" & _
                " And Billdetl.Bmc_Slno = ?" & _
                " And Refundbilldetl.pd_code = ? " & _
                ") Group By Type,Slno,InvDate,Itemdesc,Itemcode,Doc_Moh,Bmc_Cnt,Ins_Approvalcode,Eclaimtype,Seralias," & _
                "Servdesc,Doc_Name,Allowzero having not  (SUM (Net) = 0 and allowzero='N') "
                ' Same parameter order as the fallback: bill number, item code, then again for the
                ' refund half.
                objCmd.Parameters.AddWithValue("?", If(_dto.BillSlno, ""))
                objCmd.Parameters.AddWithValue("?", If(_dto.ItemCode, ""))
                objCmd.Parameters.AddWithValue("?", If(_dto.BillSlno, ""))
                objCmd.Parameters.AddWithValue("?", If(_dto.ItemCode, ""))
            End If

            objCmd.Connection = cnn
            ' This single execution serves both the activity-id fallback and the Else branch,
            ' since both leave their query in sQry with parameters bound.
            objCmd.CommandText = sQry

            Using dRead As OleDbDataReader = objCmd.ExecuteReader()

                dt.Load(dRead)

            End Using

            ' An empty table is returned as is, so zero rows means no matching item, unlike the
            ' Nothing returned on error.
            cnn.Close()

            Return dt

        Catch ex As Exception

            ' The log line records the declaring class, method name, exception message and the
            ' current request URL; it reads HttpContext.Current.Request, so it relies on running
            ' within a web request.
            AppSett.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name _
                    & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message _
                    & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " _
                    & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")

            ' Callers must check for Nothing, which only signals a failure here; a query that
            ' finds nothing returns an empty table instead.
            Return Nothing

        Finally
            ' Runs on every exit path, including the early return after the activity-id match and
            ' the return in the Catch, so the connection is released in all cases.
            objCmd.Dispose()
            cnn.Dispose()
        End Try


    End Function
#End Region

End Class
