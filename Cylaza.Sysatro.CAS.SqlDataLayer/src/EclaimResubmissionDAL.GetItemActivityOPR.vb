' Reads the billing lines of one outpatient receipt for e-claim resubmission and returns them as a
' DataTable in which each service line's receipt amounts are netted against its refunds.
' GetItemActivityOPR opens an OleDb connection from AppSettings. When an activity id is given it
' first searches by bill serial and activity id. If that returns no rows, or no activity id was
' given, it searches by bill serial and item code instead. Each query unions receipt rows with
' negated refund rows, then groups and sums them, and drops any group whose summed net is zero
' unless that line is zero-rated. Errors are logged and the method returns Nothing, so callers
' must check for it.
Imports System
Imports Cylaza.Sysatro.CAS.Core
Imports System.Data
Imports System.Data.OleDb
Imports System.Web
Imports System.Configuration
Partial Public Class EclaimResubmissionDAL


#Region "Get Tables"


    ''' <summary>
    ''' Get Item Activity Details
    ''' </summary>
    Public Function GetItemActivityOPR(ByVal _dto As EclaimResubmissionDto) As DataTable
        Dim oAppSettings As New AppSettings
        Dim oDbConn As New OleDbConnection
        Dim oDbCmd As New OleDbCommand
        Dim oDatatable As New DataTable
        Dim sql As String = ""
        Dim opr_items As String = ""
        Dim ophUser As String = ""
        Dim Multi As String
        Multi = ConfigurationManager.AppSettings("Multi")
        If IsNothing(Multi) Then
            Multi = "N"
        End If
        Try

            ' Puts the clinical user from AppSettings into sClinicalUser, which is not a local of
            ' this method, so the value outlives the call.
            sClinicalUser = oAppSettings.GetClinicalUser()

            oDbConn.ConnectionString = oAppSettings.GetConnectionString()
            oDbConn.Open()
            ' Needs a live web request, because both the session flag and the hoCode filter below
            ' come from HttpContext.Current.Session. When CentralHospital is "Y", every
            ' activity-id query is limited to that hoCode.
            ophUser = HttpContext.Current.Session("CentralHospital")
            oDbCmd.Connection = oDbConn
            ' An empty ActivityId skips straight to the item-code query in the Else branch. A
            ' non-empty one tries the activity-id query first and falls back to item code only
            ' when it returns no rows.
            If _dto.ActivityId <> "" Then
                ' Inner receipt branch for Receiptmast Rpc_Cacr 'R'. With no Sc_Code, Net is the
                ' whole Rpn_Netamt and Ptpay is 0. With an Sc_Code and Rpc_Scheme 'N', Net is 0
                ' and Ptpay is Rpn_Netamt. Otherwise Net is Rpn_Netamt minus copayment and deduct,
                ' and Ptpay is copayment plus deduct. For example, Netamt 100, copayment 10 and
                ' deduct 5 under a scheme give Net 85 and Ptpay 15. For any other Cacr, Net is 0
                ' and the Ptpay DECODE has no default, so it yields NULL, which SUM ignores. Each
                ' receipt row counts as Qty 1, and DISTINCT merges identical receipt rows.
                sql = "Select Type,Slno,InvDate,Itemdesc,Itemcode,Doc_Moh,Eclaimtype,Doc_Concpt,Dtc_Alias," & _
                         "Seralias,initcap(Servdesc) Servdesc,Doc_Name,Sum(Qty) Qty,Sum(Net) Net,Sum(Ptpay) Ptpay,Allowzero " & _
                         "From ( Select distinct 'OPR' Type,Receiptdetl.Rpc_Slno Slno,Receiptdetl.Rpd_Date InvDate,1 Qty, Prodescription.Cpt_Code Itemdesc,Prodescription.Pd_Code Itemcode, " & _
                         "Decode(Receiptmast.Rpc_Cacr,'R',(Decode(Nvl(Receiptmast.Sc_Code,'-'),'-',Nvl(Receiptdetl.Rpn_Netamt,0), " & _
                         "Decode(Nvl(Receiptdetl.Rpc_Scheme,'N'),'N',0, " & _
                         "(Nvl(Receiptdetl.Rpn_Netamt,0) - (Nvl(Receiptdetl.Rpn_Copayment,0) + Nvl(Receiptdetl.Rpn_Deduct,0)))))),0) Net, " & _
                         "Decode(Receiptmast.Rpc_Cacr,'R',(Decode(Nvl(Receiptmast.Sc_Code,'-'),'-',0, " & _
                         "Decode(Nvl(Receiptdetl.Rpc_Scheme,'N'),'N',Nvl(Receiptdetl.Rpn_Netamt,0), " & _
                         "(Nvl(Receiptdetl.Rpn_Copayment,0) + Nvl(Receiptdetl.Rpn_Deduct,0)))))) Ptpay, " & _
                         "Doctor.Doc_Regno Doc_Moh,Nvl(Pdc_Eclaimtype,3) Eclaimtype,''Doc_Concpt,''Dtc_Alias, " & _
                         "Prodescription.Pdc_Alias Seralias,Prodescription.Pdc_Desc Servdesc,Doctor.Doc_Name,Nvl(RECEIPTDETL.RPC_ZERORATE,'N') Allowzero " & _
                         "From Receiptmast,Receiptdetl,Prodescription,Doctor " & _
                         "Where Receiptmast.Rpc_Slno = Receiptdetl.Rpc_Slno And Receiptdetl.Do_Code = Doctor.Do_Code And " & _
                         "Receiptdetl.Pd_Code = Prodescription.Pd_Code And Nvl(Receiptdetl.Rpc_Cancel,'N') = 'N' And Nvl(Receiptmast.Rpc_Cancel,'N') = 'N' And " & _
                         "Receiptmast.Rpc_Slno = ? And Receiptdetl.rpc_activityid = ? "
                ' OleDb binds parameters by position, not by name. The two values added here fill
                ' the first two ? marks, bill serial then activity id. A null DTO value becomes an
                ' empty string rather than an unbound parameter.
                oDbCmd.Parameters.AddWithValue("?", If(_dto.BillSlno, ""))
                oDbCmd.Parameters.AddWithValue("?", If(_dto.ActivityId, ""))
                ' This optional filter and its parameter are appended together. That keeps the
                ' third ? aligned with the hoCode value whether or not the filter is present.
                If ophUser = "Y" Then
                    sql = sql & " and Receiptmast.mh_code= ? "
                    oDbCmd.Parameters.AddWithValue("?", If(CStr(HttpContext.Current.Session("hoCode")), ""))
                End If
                ' Refund branch. Each refund detail is matched to its receipt detail on Rpc_Slno,
                ' Rpc_Cnt and Pd_Code, so it carries the receipt's date, doctor and slno and
                ' groups with the original line. Qty is 0, so refunds never change the summed
                ' quantity. Net and Ptpay use the same scheme split on gross minus discount, with
                ' Rtdeduct and Rtcopayment as the patient share. Both are multiplied by -1, so a
                ' full refund of the 85 example adds Net -85 and Ptpay -15.
                sql = sql & "Union All Select 'OPR' Type,Receiptmast.Rpc_Slno Slno,Receiptdetl.Rpd_Date InvDate,0 Qty, Prodescription.Cpt_Code Itemdesc,Prodescription.Pd_Code Itemcode, " & _
                         "Decode(Refundreceiptmast.Rfc_Cacr,'R',(Decode(Nvl(Receiptmast.Sc_Code,'-'),'-',Nvl(Refundreceiptdetl.Rpn_Groamt,0) - Nvl(Refundreceiptdetl.Rpn_Disamt,0)," & _
                         "Decode(Nvl(Refundreceiptdetl.Rpc_Scheme,'N'),'N',0," & _
                         "(Nvl(Refundreceiptdetl.Rpn_Groamt,0) - Nvl(Refundreceiptdetl.Rpn_Disamt,0))-(Nvl(Refundreceiptdetl.Rpn_Rtdeduct,0))-(Nvl(Refundreceiptdetl.Rpn_Rtcopayment,0))))),0) * -1 Net, " & _
                         "Decode(Refundreceiptmast.Rfc_Cacr,'R',(Decode(Nvl(Receiptmast.Sc_Code,'-'),'-',0," & _
                         "Decode(Nvl(Refundreceiptdetl.Rpc_Scheme,'N'),'N',(Nvl(Refundreceiptdetl.Rpn_Groamt,0) - Nvl(Refundreceiptdetl.Rpn_Disamt,0))," & _
                         "(Nvl(Refundreceiptdetl.Rpn_Rtdeduct,0))+(Nvl(Refundreceiptdetl.Rpn_Rtcopayment,0)))))) * -1 Ptpay, " & _
                         "Doctor.Doc_Regno Doc_Moh,Nvl(Pdc_Eclaimtype,3) Eclaimtype,'' Doc_Concpt,''Dtc_Alias, " & _
                         "Prodescription.Pdc_Alias Seralias,Prodescription.Pdc_Desc Servdesc,Doctor.Doc_Name,Nvl(RECEIPTDETL.RPC_ZERORATE,'N') Allowzero " & _
                         "From Receiptmast,Receiptdetl,Refundreceiptmast,Refundreceiptdetl,Prodescription,Doctor " & _
                         "Where Receiptmast.Rpc_Slno = Receiptdetl.Rpc_Slno And Receiptdetl.Rpc_Slno = Refundreceiptdetl.Rpc_Slno And " & _
                         "Receiptdetl.Rpc_Cnt = Refundreceiptdetl.Rpc_Cnt And Receiptdetl.Pd_Code = Refundreceiptdetl.Pd_Code And Refundreceiptmast.Rfc_Slno = Refundreceiptdetl.Rfc_Slno And " & _
                         "Refundreceiptdetl.Pd_Code = Prodescription.Pd_Code And Receiptdetl.Do_Code = Doctor.Do_Code And Receiptmast.Rpc_Cacr = 'R' And Refundreceiptmast.Rfc_Cacr In ('C','R') And " & _
                         "Nvl(Receiptmast.Rpc_Cancel,'N') = 'N' And Nvl(Refundreceiptmast.Rfc_Cancel,'N') = 'N' And Nvl(Receiptdetl.Rpc_Cancel,'N') = 'N' And Nvl(Refundreceiptdetl.Rfc_Cancel,'N') = 'N' And " & _
                         "Receiptdetl.Rpc_Slno = ? And Receiptdetl.rpc_activityid = ? "
                ' These values fill the ? marks of the refund half. They must come after any
                ' hoCode added for the receipt half, because bind order follows text order.
                oDbCmd.Parameters.AddWithValue("?", If(_dto.BillSlno, ""))
                oDbCmd.Parameters.AddWithValue("?", If(_dto.ActivityId, ""))
                If ophUser = "Y" Then
                    sql = sql & " and Receiptmast.mh_code= ? "
                    oDbCmd.Parameters.AddWithValue("?", If(CStr(HttpContext.Current.Session("hoCode")), ""))
                End If
                ' Closes the inner union and groups on every descriptive column, including
                ' InvDate, so the same item on different dates stays on separate rows. Continuing
                ' the example, receipt 85 plus refund -85 sums to Net 0, and the row is dropped
                ' unless RPC_ZERORATE made Allowzero something other than 'N'.
                sql = sql & ") Group By Type,Slno,InvDate,Itemdesc,Itemcode,Doc_Moh,Eclaimtype,Doc_Concpt,Dtc_Alias,Seralias,Servdesc,Doc_Name,Allowzero having not  (SUM (Net) = 0 and allowzero='N')"


                oDbCmd.Connection = oDbConn
                oDbCmd.CommandText = sql
                ' Runs the activity-id query. The reader is disposed before the connection is
                ' reused for a possible second query.
                Using oOleReader = oDbCmd.ExecuteReader
                    oDatatable.Load(oOleReader)
                End Using

                ' A non-empty result is returned here, and the Finally block still disposes the
                ' command and connection.
                If oDatatable.Rows.Count > 0 Then
                    oDbConn.Close()

                    Return oDatatable
                Else
                    ' The same command object is reused for the fallback. Without clearing, the
                    ' old activity-id parameters would bind to the new ? marks ahead of the
                    ' item-code values.
                    oDbCmd.Parameters.Clear()
                    ' Fallback query with the same shape and amount rules as above. It filters on
                    ' the item's Pd_Code instead of activity id and applies no hoCode filter. Its
                    ' four ? marks are bill serial and item code for the receipt half, then the
                    ' same pair for the refund half.
                    sql = "Select Type,Slno,InvDate,Itemdesc,Itemcode,Doc_Moh,Eclaimtype,Doc_Concpt,Dtc_Alias," & _
                     "Seralias,initcap(Servdesc) Servdesc,Doc_Name,Sum(Qty) Qty,Sum(Net) Net,Sum(Ptpay) Ptpay,Allowzero " & _
                     "From ( Select distinct 'OPR' Type,Receiptdetl.Rpc_Slno Slno,Receiptdetl.Rpd_Date InvDate,1 Qty, Prodescription.Cpt_Code Itemdesc,Prodescription.Pd_Code Itemcode, " & _
                     "Decode(Receiptmast.Rpc_Cacr,'R',(Decode(Nvl(Receiptmast.Sc_Code,'-'),'-',Nvl(Receiptdetl.Rpn_Netamt,0), " & _
                     "Decode(Nvl(Receiptdetl.Rpc_Scheme,'N'),'N',0, " & _
                     "(Nvl(Receiptdetl.Rpn_Netamt,0) - (Nvl(Receiptdetl.Rpn_Copayment,0) + Nvl(Receiptdetl.Rpn_Deduct,0)))))),0) Net, " & _
                     "Decode(Receiptmast.Rpc_Cacr,'R',(Decode(Nvl(Receiptmast.Sc_Code,'-'),'-',0, " & _
                     "Decode(Nvl(Receiptdetl.Rpc_Scheme,'N'),'N',Nvl(Receiptdetl.Rpn_Netamt,0), " & _
                     "(Nvl(Receiptdetl.Rpn_Copayment,0) + Nvl(Receiptdetl.Rpn_Deduct,0)))))) Ptpay, " & _
                     "Doctor.Doc_Regno Doc_Moh,Nvl(Pdc_Eclaimtype,3) Eclaimtype,''Doc_Concpt,''Dtc_Alias, " & _
                     "Prodescription.Pdc_Alias Seralias,Prodescription.Pdc_Desc Servdesc,Doctor.Doc_Name,Nvl(RECEIPTDETL.RPC_ZERORATE,'N') Allowzero " & _
                     "From Receiptmast,Receiptdetl,Prodescription,Doctor " & _
                     "Where Receiptmast.Rpc_Slno = Receiptdetl.Rpc_Slno And Receiptdetl.Do_Code = Doctor.Do_Code And " & _
                     "Receiptdetl.Pd_Code = Prodescription.Pd_Code And Nvl(Receiptdetl.Rpc_Cancel,'N') = 'N' And Nvl(Receiptmast.Rpc_Cancel,'N') = 'N' And " & _
                     "Receiptmast.Rpc_Slno = ? And Receiptdetl.pd_code= ? " & _
                      "Union All Select 'OPR' Type,Receiptmast.Rpc_Slno Slno,Receiptdetl.Rpd_Date InvDate,0 Qty, Prodescription.Cpt_Code Itemdesc,Prodescription.Pd_Code Itemcode, " & _
                     "Decode(Refundreceiptmast.Rfc_Cacr,'R',(Decode(Nvl(Receiptmast.Sc_Code,'-'),'-',Nvl(Refundreceiptdetl.Rpn_Groamt,0) - Nvl(Refundreceiptdetl.Rpn_Disamt,0)," & _
                     "Decode(Nvl(Refundreceiptdetl.Rpc_Scheme,'N'),'N',0," & _
                     "(Nvl(Refundreceiptdetl.Rpn_Groamt,0) - Nvl(Refundreceiptdetl.Rpn_Disamt,0))-(Nvl(Refundreceiptdetl.Rpn_Rtdeduct,0))-(Nvl(Refundreceiptdetl.Rpn_Rtcopayment,0))))),0) * -1 Net, " & _
                     "Decode(Refundreceiptmast.Rfc_Cacr,'R',(Decode(Nvl(Receiptmast.Sc_Code,'-'),'-',0," & _
                     "Decode(Nvl(Refundreceiptdetl.Rpc_Scheme,'N'),'N',(Nvl(Refundreceiptdetl.Rpn_Groamt,0) - Nvl(Refundreceiptdetl.Rpn_Disamt,0))," & _
                     "(Nvl(Refundreceiptdetl.Rpn_Rtdeduct,0))+(Nvl(Refundreceiptdetl.Rpn_Rtcopayment,0)))))) * -1 Ptpay, " & _
                     "Doctor.Doc_Regno Doc_Moh,Nvl(Pdc_Eclaimtype,3) Eclaimtype,'' Doc_Concpt,''Dtc_Alias, " & _
                     "Prodescription.Pdc_Alias Seralias,Prodescription.Pdc_Desc Servdesc,Doctor.Doc_Name,Nvl(RECEIPTDETL.RPC_ZERORATE,'N') Allowzero " & _
                     "From Receiptmast,Receiptdetl,Refundreceiptmast,Refundreceiptdetl,Prodescription,Doctor " & _
                     "Where Receiptmast.Rpc_Slno = Receiptdetl.Rpc_Slno And Receiptdetl.Rpc_Slno = Refundreceiptdetl.Rpc_Slno And " & _
                     "Receiptdetl.Rpc_Cnt = Refundreceiptdetl.Rpc_Cnt And Receiptdetl.Pd_Code = Refundreceiptdetl.Pd_Code And Refundreceiptmast.Rfc_Slno = Refundreceiptdetl.Rfc_Slno And " & _
                     "Refundreceiptdetl.Pd_Code = Prodescription.Pd_Code And Receiptdetl.Do_Code = Doctor.Do_Code And Receiptmast.Rpc_Cacr = 'R' And Refundreceiptmast.Rfc_Cacr In ('C','R') And " & _
                     "Nvl(Receiptmast.Rpc_Cancel,'N') = 'N' And Nvl(Refundreceiptmast.Rfc_Cancel,'N') = 'N' And Nvl(Receiptdetl.Rpc_Cancel,'N') = 'N' And Nvl(Refundreceiptdetl.Rfc_Cancel,'N') = 'N' And " & _
                     "Receiptdetl.Rpc_Slno = ? And Refundreceiptdetl.pd_code = ? ) Group By Type,Slno,InvDate,Itemdesc,Itemcode,Doc_Moh,Eclaimtype,Doc_Concpt,Dtc_Alias,Seralias,Servdesc,Doc_Name,Allowzero having not  (SUM (Net) = 0 and allowzero='N')"
                    ' These are bound in the order of the ? marks in the text. The query itself
                    ' runs after the If block, loading into the same DataTable, which is empty at
                    ' this point.
                    oDbCmd.Parameters.AddWithValue("?", If(_dto.BillSlno, ""))
                    oDbCmd.Parameters.AddWithValue("?", If(_dto.ItemCode, ""))
                    oDbCmd.Parameters.AddWithValue("?", If(_dto.BillSlno, ""))
                    oDbCmd.Parameters.AddWithValue("?", If(_dto.ItemCode, ""))
                End If
            Else
                ' Used when no ActivityId is supplied. The SQL and the four parameters are
                ' identical to the fallback above, so a change to the amount logic must be made in
                ' all four SQL strings, including the activity-id queries.
                sql = "Select Type,Slno,InvDate,Itemdesc,Itemcode,Doc_Moh,Eclaimtype,Doc_Concpt,Dtc_Alias," & _
                         "Seralias,initcap(Servdesc) Servdesc,Doc_Name,Sum(Qty) Qty,Sum(Net) Net,Sum(Ptpay) Ptpay,Allowzero " & _
                         "From ( Select distinct 'OPR' Type,Receiptdetl.Rpc_Slno Slno,Receiptdetl.Rpd_Date InvDate,1 Qty, Prodescription.Cpt_Code Itemdesc,Prodescription.Pd_Code Itemcode, " & _
                         "Decode(Receiptmast.Rpc_Cacr,'R',(Decode(Nvl(Receiptmast.Sc_Code,'-'),'-',Nvl(Receiptdetl.Rpn_Netamt,0), " & _
                         "Decode(Nvl(Receiptdetl.Rpc_Scheme,'N'),'N',0, " & _
                         "(Nvl(Receiptdetl.Rpn_Netamt,0) - (Nvl(Receiptdetl.Rpn_Copayment,0) + Nvl(Receiptdetl.Rpn_Deduct,0)))))),0) Net, " & _
                         "Decode(Receiptmast.Rpc_Cacr,'R',(Decode(Nvl(Receiptmast.Sc_Code,'-'),'-',0, " & _
                         "Decode(Nvl(Receiptdetl.Rpc_Scheme,'N'),'N',Nvl(Receiptdetl.Rpn_Netamt,0), " & _
                         "(Nvl(Receiptdetl.Rpn_Copayment,0) + Nvl(Receiptdetl.Rpn_Deduct,0)))))) Ptpay, " & _
                         "Doctor.Doc_Regno Doc_Moh,Nvl(Pdc_Eclaimtype,3) Eclaimtype,''Doc_Concpt,''Dtc_Alias, " & _
                         "Prodescription.Pdc_Alias Seralias,Prodescription.Pdc_Desc Servdesc,Doctor.Doc_Name,Nvl(RECEIPTDETL.RPC_ZERORATE,'N') Allowzero " & _
                         "From Receiptmast,Receiptdetl,Prodescription,Doctor " & _
                         "Where Receiptmast.Rpc_Slno = Receiptdetl.Rpc_Slno And Receiptdetl.Do_Code = Doctor.Do_Code And " & _
                         "Receiptdetl.Pd_Code = Prodescription.Pd_Code And Nvl(Receiptdetl.Rpc_Cancel,'N') = 'N' And Nvl(Receiptmast.Rpc_Cancel,'N') = 'N' And " & _
                         "Receiptmast.Rpc_Slno = ? And Receiptdetl.pd_code= ? " & _
                          "Union All Select 'OPR' Type,Receiptmast.Rpc_Slno Slno,Receiptdetl.Rpd_Date InvDate,0 Qty, Prodescription.Cpt_Code Itemdesc,Prodescription.Pd_Code Itemcode, " & _
                         "Decode(Refundreceiptmast.Rfc_Cacr,'R',(Decode(Nvl(Receiptmast.Sc_Code,'-'),'-',Nvl(Refundreceiptdetl.Rpn_Groamt,0) - Nvl(Refundreceiptdetl.Rpn_Disamt,0)," & _
                         "Decode(Nvl(Refundreceiptdetl.Rpc_Scheme,'N'),'N',0," & _
                         "(Nvl(Refundreceiptdetl.Rpn_Groamt,0) - Nvl(Refundreceiptdetl.Rpn_Disamt,0))-(Nvl(Refundreceiptdetl.Rpn_Rtdeduct,0))-(Nvl(Refundreceiptdetl.Rpn_Rtcopayment,0))))),0) * -1 Net, " & _
                         "Decode(Refundreceiptmast.Rfc_Cacr,'R',(Decode(Nvl(Receiptmast.Sc_Code,'-'),'-',0," & _
                         "Decode(Nvl(Refundreceiptdetl.Rpc_Scheme,'N'),'N',(Nvl(Refundreceiptdetl.Rpn_Groamt,0) - Nvl(Refundreceiptdetl.Rpn_Disamt,0))," & _
                         "(Nvl(Refundreceiptdetl.Rpn_Rtdeduct,0))+(Nvl(Refundreceiptdetl.Rpn_Rtcopayment,0)))))) * -1 Ptpay, " & _
                         "Doctor.Doc_Regno Doc_Moh,Nvl(Pdc_Eclaimtype,3) Eclaimtype,'' Doc_Concpt,''Dtc_Alias, " & _
                         "Prodescription.Pdc_Alias Seralias,Prodescription.Pdc_Desc Servdesc,Doctor.Doc_Name,Nvl(RECEIPTDETL.RPC_ZERORATE,'N') Allowzero " & _
                         "From Receiptmast,Receiptdetl,Refundreceiptmast,Refundreceiptdetl,Prodescription,Doctor " & _
                         "Where Receiptmast.Rpc_Slno = Receiptdetl.Rpc_Slno And Receiptdetl.Rpc_Slno = Refundreceiptdetl.Rpc_Slno And " & _
                         "Receiptdetl.Rpc_Cnt = Refundreceiptdetl.Rpc_Cnt And Receiptdetl.Pd_Code = Refundreceiptdetl.Pd_Code And Refundreceiptmast.Rfc_Slno = Refundreceiptdetl.Rfc_Slno And " & _
                         "Refundreceiptdetl.Pd_Code = Prodescription.Pd_Code And Receiptdetl.Do_Code = Doctor.Do_Code And Receiptmast.Rpc_Cacr = 'R' And Refundreceiptmast.Rfc_Cacr In ('C','R') And " & _
                         "Nvl(Receiptmast.Rpc_Cancel,'N') = 'N' And Nvl(Refundreceiptmast.Rfc_Cancel,'N') = 'N' And Nvl(Receiptdetl.Rpc_Cancel,'N') = 'N' And Nvl(Refundreceiptdetl.Rfc_Cancel,'N') = 'N' And " & _
                         "Receiptdetl.Rpc_Slno = ? And Refundreceiptdetl.pd_code = ? ) Group By Type,Slno,InvDate,Itemdesc,Itemcode,Doc_Moh,Eclaimtype,Doc_Concpt,Dtc_Alias,Seralias,Servdesc,Doc_Name,Allowzero having not  (SUM (Net) = 0 and allowzero='N')"
                oDbCmd.Parameters.AddWithValue("?", If(_dto.BillSlno, ""))
                oDbCmd.Parameters.AddWithValue("?", If(_dto.ItemCode, ""))
                oDbCmd.Parameters.AddWithValue("?", If(_dto.BillSlno, ""))
                oDbCmd.Parameters.AddWithValue("?", If(_dto.ItemCode, ""))

            End If

            ' A shared execution point for both item-code paths. In the activity-id path it is
            ' reached only when the first query returned no rows.
            oDbCmd.Connection = oDbConn
            oDbCmd.CommandText = sql

            ' Loads into the DataTable, which may be empty, so callers get a table with no rows
            ' rather than Nothing when nothing matches.
            Using oOleReader = oDbCmd.ExecuteReader
                oDatatable.Load(oOleReader)
            End Using

            oDbConn.Close()
            Return oDatatable

        Catch ex As Exception
            ' Logs the class name, method name, exception message and the current request URL
            ' through AppSettings. The exception is not rethrown.
            oAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Returning Nothing, not an empty table, is how callers can tell a failure apart from
            ' "no matching lines".
            Return Nothing
        Finally
            ' Runs on every exit, including the early return and the error path, so the OleDb
            ' command and connection are always released.
            oDbCmd.Dispose()
            oDbConn.Dispose()
        End Try
    End Function


#End Region


End Class
