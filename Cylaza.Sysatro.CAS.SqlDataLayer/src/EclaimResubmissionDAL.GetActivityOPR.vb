' Builds a per-item breakdown of one bill's outpatient receipt lines by running Oracle-style SQL
' through OleDb and loading the result into a DataTable. GetActivityOPR reads the clinical user
' and connection string from AppSettings, opens one connection and reuses one command for up to
' two queries. When the DTO carries an activity id, it first tries an activity match and runs a
' CPT-code match only if that yields no rows. Without an activity id, it goes straight to the CPT
' match. Each query unions charge lines with negated refund lines and groups them, so that refunds
' net against charges per item. Errors are logged through AppSettings and reported as Nothing, and
' Finally disposes the command and connection on every path.
Imports Cylaza.Sysatro.CAS.Core
Imports System.Data.OleDb
Imports System.Data.OracleClient
Imports System.Reflection

Imports System.Web
Partial Public Class EclaimResubmissionDAL

#Region "OPR hierarchy"
    ''' <summary>
    ''' Returns the bill's outpatient receipt lines as one row per item, with refunds netted in,
    ''' split into payer (Net) and patient (Ptpay) shares. It matches by activity when one is given
    ''' and falls back to the CPT code when nothing matches. Returns Nothing on any error.
    ''' </summary>
    Public Function GetActivityOPR(ByVal _dto As EclaimResubmissionDto) As DataTable
        ' AppSettings is created outside the Try so that the Catch block can still use it to write
        ' the error log. In VB, a variable declared inside a Try block is not visible in its
        ' Catch.
        Dim appSett As New AppSettings
        ' Holds whichever SQL text is current. On the activity path it is overwritten with the CPT
        ' text before the shared binding runs, so the text executed last depends on which branch
        ' set it.
        Dim sSql As String

        ' The connection and command are created here, unopened, so that Finally can dispose them
        ' on whichever path leaves the method. Creating them cannot fail on bad settings, because
        ' the connection string is assigned later inside the Try.
        Dim myConnection As New OleDbConnection
        ' One command object serves both queries. Its text and parameters are replaced before each
        ' execution instead of a second command being built.
        Dim myCommand As New OleDbCommand
        ' The table starts with no columns. The first Load call creates them from the reader's
        ' schema, and any later Load call adds rows to that same table.
        Dim dtOPR As New DataTable
        Dim sCriteria As String = ""
        Dim sOrderBy As String = ""


        ' Reading configuration, opening the connection and executing SQL all sit inside this Try.
        ' A bad connection string, a failed open or a SQL error therefore all end in the Catch and
        ' give Nothing.
        Try
            ' The clinical user is written to the class-level sClinicalUser, not to a local, so
            ' the value stays on the instance after this call returns.
            sClinicalUser = appSett.GetClinicalUser
            myConnection.ConnectionString = appSett.GetConnectionString
            ' The connection is opened once and stays open across the activity query and the
            ' fallback query, so the fallback needs no second open.
            myConnection.Open()

            '----------get all activities for a bill activity wise
            If _dto.ActivityId <> "" Then  '---Added the condition to check whether the call is for main grid or hierarchy
                ' First branch: charges. Only credit receipts (Rpc_Cacr 'R') carry amounts; other
                ' receipts give Net 0 and a NULL Ptpay, which Sum skips. Without a scheme code
                ' (Sc_Code), the payer takes the whole Netamt. With a scheme code and Rpc_Scheme
                ' 'N', the patient takes it all. Otherwise copayment plus deductible go to the
                ' patient. Example: Netamt 100, copayment 15, deductible 5 gives Net 80 and Ptpay
                ' 20.
                sSql = "Select Type,Slno,InvDate,Itemdesc,Itemcode,Doc_Moh,Eclaimtype,Doc_Concpt,Dtc_Alias,Seralias" & _
                                 ",initcap(Servdesc)Servdesc,Doc_Name,Sum(Qty) Qty,Sum(Net) Net,Sum(Ptpay) Ptpay,Allowzero From (" & _
                                      " Select distinct 'OPR' Type,Receiptdetl.Rpc_Slno Slno,Receiptdetl.Rpd_Date InvDate,1 Qty," & _
                                      " Prodescription.Cpt_Code Itemdesc,Prodescription.Pd_Code Itemcode," & _
                                              " Decode(Receiptmast.Rpc_Cacr,'R',(Decode(Nvl(Receiptmast.Sc_Code,'-'),'-',Nvl(Receiptdetl.Rpn_Netamt,0)," & _
                                              " Decode(Nvl(Receiptdetl.Rpc_Scheme,'N'),'N',0, (Nvl(Receiptdetl.Rpn_Netamt,0) - (Nvl(Receiptdetl.Rpn_Copayment,0)" & _
                                              " + Nvl(Receiptdetl.Rpn_Deduct,0)))))),0) Net," & _
                                              " Decode(Receiptmast.Rpc_Cacr,'R',(Decode(Nvl(Receiptmast.Sc_Code,'-'),'-',0," & _
                                              " Decode(Nvl(Receiptdetl.Rpc_Scheme,'N'),'N',Nvl(Receiptdetl.Rpn_Netamt,0)," & _
                                              " (Nvl(Receiptdetl.Rpn_Copayment,0) + Nvl(Receiptdetl.Rpn_Deduct,0)))))) Ptpay," & _
                                      " Doctor.Doc_Regno Doc_Moh,Nvl(Pdc_Eclaimtype,3) Eclaimtype,''Doc_Concpt,''Dtc_Alias," & _
                                      " Prodescription.Pdc_Alias Seralias,Prodescription.Pdc_Desc Servdesc,Doctor.Doc_Name,Nvl(RECEIPTDETL.RPC_ZERORATE,'N')" & _
                                           " Allowzero From Receiptmast,Receiptdetl,Prodescription,Doctor Where Receiptmast.Rpc_Slno = Receiptdetl.Rpc_Slno" & _
                                      " And Receiptdetl.Do_Code = Doctor.Do_Code" & _
                                      " And Receiptdetl.Pd_Code = Prodescription.Pd_Code" & _
                                      " And Nvl(Receiptdetl.Rpc_Cancel,'N') = 'N'" & _
                                      " And Nvl(Receiptmast.Rpc_Cancel,'N') = 'N'" & _
                                      " And Receiptmast.Rpc_Slno = ?" & _
                                      " And Receiptdetl.rpc_activityid=?" & _
                                      " Union All" & _
                                      " Select 'OPR' Type,Receiptmast.Rpc_Slno Slno,Receiptdetl.Rpd_Date InvDate,0 Qty," & _
                                      " Prodescription.Cpt_Code Itemdesc,Prodescription.Pd_Code Itemcode," & _
                                              " Decode(Refundreceiptmast.Rfc_Cacr,'R',(Decode(Nvl(Receiptmast.Sc_Code,'-'),'-',Nvl(Refundreceiptdetl.Rpn_Groamt,0) - Nvl(Refundreceiptdetl.Rpn_Disamt,0)," & _
                                              "Decode(Nvl(Refundreceiptdetl.Rpc_Scheme,'N'),'N',0,(Nvl(Refundreceiptdetl.Rpn_Groamt,0) - Nvl(Refundreceiptdetl.Rpn_Disamt,0))-(Nvl(Refundreceiptdetl.Rpn_Rtdeduct,0))-(Nvl(Refundreceiptdetl.Rpn_Rtcopayment,0))))),0) * -1 Net," & _
                                              " Decode(Refundreceiptmast.Rfc_Cacr,'R',(Decode(Nvl(Receiptmast.Sc_Code,'-'),'-',0,Decode(Nvl(Refundreceiptdetl.Rpc_Scheme,'N'),'N',(Nvl(Refundreceiptdetl.Rpn_Groamt,0) - Nvl(Refundreceiptdetl.Rpn_Disamt,0))," & _
                                              "(Nvl(Refundreceiptdetl.Rpn_Rtdeduct,0))+(Nvl(Refundreceiptdetl.Rpn_Rtcopayment,0)))))) * -1 Ptpay," & _
                                      " Doctor.Doc_Regno Doc_Moh,Nvl(Pdc_Eclaimtype,3) Eclaimtype,'' Doc_Concpt,''Dtc_Alias," & _
                                      " Prodescription.Pdc_Alias Seralias,Prodescription.Pdc_Desc Servdesc,Doctor.Doc_Name,Nvl(RECEIPTDETL.RPC_ZERORATE,'N') Allowzero From Receiptmast,Receiptdetl,Refundreceiptmast,Refundreceiptdetl," & _
                                      "Prodescription,Doctor Where Receiptmast.Rpc_Slno = Receiptdetl.Rpc_Slno" & _
                                      " And Receiptdetl.Rpc_Slno = Refundreceiptdetl.Rpc_Slno" & _
                                      " And Receiptdetl.Rpc_Cnt = Refundreceiptdetl.Rpc_Cnt" & _
                                      " And Receiptdetl.Pd_Code = Refundreceiptdetl.Pd_Code" & _
                                      " And Refundreceiptmast.Rfc_Slno = Refundreceiptdetl.Rfc_Slno" & _
                                      " And Refundreceiptdetl.Pd_Code = Prodescription.Pd_Code" & _
                                      " And Receiptdetl.Do_Code = Doctor.Do_Code" & _
                                      " And Receiptmast.Rpc_Cacr = 'R'" & _
                                      " And Refundreceiptmast.Rfc_Cacr In ('C','R')" & _
                                      " And Nvl(Receiptmast.Rpc_Cancel,'N') = 'N'" & _
                                      " And Nvl(Refundreceiptmast.Rfc_Cancel,'N') = 'N'" & _
                                      " And Nvl(Receiptdetl.Rpc_Cancel,'N') = 'N'" & _
                                      " And Nvl(Refundreceiptdetl.Rfc_Cancel,'N') = 'N'" & _
                                      " And Receiptdetl.Rpc_Slno = ?" & _
                                      " And Receiptdetl.rpc_activityid =?" & _
                                      " ) Group By Type,Slno,InvDate,Itemdesc,Itemcode,Doc_Moh,Eclaimtype,Doc_Concpt,Dtc_Alias,Seralias,Servdesc,Doc_Name,Allowzero having not  (SUM (Net) = 0 and allowzero='N')"

                ' OleDb binds "?" placeholders by position and ignores the names given to
                ' AddWithValue. The add order must follow the SQL text: bill, activity, bill,
                ' activity, once for each Union branch.
                myCommand.Connection = myConnection
                ' The refund branch multiplies its amounts by -1 so they subtract when summed.
                ' Only refund masters with Rfc_Cacr 'R' carry values; those marked 'C' give Net 0
                ' and a NULL Ptpay. Example under a scheme code with Rpc_Scheme not 'N': Groamt
                ' 100, Disamt 10, Rtdeduct 5 and Rtcopayment 15 give Net -(90 - 20) = -70 and
                ' Ptpay -20. Against a charge of Net 80 and Ptpay 20, the item sums to Net 10 and
                ' Ptpay 0.
                myCommand.CommandText = sSql
                ' The outer query sums the charge and refund rows per item. Its HAVING clause
                ' drops any item whose Net totals zero when Allowzero is 'N'. Example: a charge of
                ' Net 80 and a full refund of Net -80 sum to 0; the item disappears when Allowzero
                ' is 'N' and stays with Net 0 when Allowzero is 'Y'. Qty counts only charge rows,
                ' because refund rows carry Qty 0.
                myCommand.Parameters.Clear()
                ' A null value becomes an empty string, so the query runs and returns no rows
                ' instead of failing on a null parameter.
                myCommand.Parameters.AddWithValue("BillSlno1", If(_dto.BillSlno, ""))
                ' ActivityId cannot be Nothing here, because the branch requires it to differ from
                ' "". The fallback to "" therefore only matters for BillSlno.
                myCommand.Parameters.AddWithValue("ActivityId1", If(_dto.ActivityId, ""))
                ' The second pair repeats the same values because the refund branch has its own
                ' two placeholders. Without them the Union has unbound placeholders, and the
                ' execute ends in the Catch.
                myCommand.Parameters.AddWithValue("BillSlno2", If(_dto.BillSlno, ""))
                ' Refund rows are tied to a receipt line by receipt number, Rpc_Cnt and Pd_Code.
                ' They come only from receipts whose master has Rpc_Cacr 'R' and only from
                ' uncancelled refunds. The activity filter reads the receipt line, so each refund
                ' follows the activity of the line it reverses.
                myCommand.Parameters.AddWithValue("ActivityId2", If(_dto.ActivityId, ""))
                ' The reader is closed here, before the command is reused for the fallback query.
                Using receiptOPR As OleDbDataReader = myCommand.ExecuteReader()
                    ' Load sees one row per surviving group. Distinct applies only to the charge
                    ' branch, so two charge lines identical in every selected column count once in
                    ' Qty and Net, while refund rows are summed one by one.
                    dtOPR.Load(receiptOPR)
                End Using

                ' Any activity match ends the search; the CPT lookup runs only when the activity
                ' returns nothing.
                If dtOPR.Rows.Count > 0 Then
                    ' Rows.Count counts only groups that survived HAVING. A bill whose activity
                    ' lines were fully refunded, with Allowzero 'N', therefore counts as no match
                    ' and goes on to the CPT fallback.
                    myConnection.Close()
                    ' These rows come only from the activity match. The CPT criteria never run on
                    ' this path, so lines that share the CPT code but belong to another activity
                    ' are left out.
                    Return (dtOPR)
                End If

                ' Fallback query, identical to the one above except that it matches the receipt
                ' line by Rpc_cptcode and the refund line by rfc_cptcode. Its parameters are bound
                ' below, shared with the branch that has no activity.
                sSql = "Select Type,Slno,InvDate,Itemdesc,Itemcode,Doc_Moh,Eclaimtype,Doc_Concpt,Dtc_Alias,Seralias" & _
                                 ",initcap(Servdesc)Servdesc,Doc_Name,Sum(Qty) Qty,Sum(Net) Net,Sum(Ptpay) Ptpay,Allowzero From (" & _
                                      " Select distinct 'OPR' Type,Receiptdetl.Rpc_Slno Slno,Receiptdetl.Rpd_Date InvDate,1 Qty," & _
                                      " Prodescription.Cpt_Code Itemdesc,Prodescription.Pd_Code Itemcode," & _
                                              " Decode(Receiptmast.Rpc_Cacr,'R',(Decode(Nvl(Receiptmast.Sc_Code,'-'),'-',Nvl(Receiptdetl.Rpn_Netamt,0)," & _
                                              " Decode(Nvl(Receiptdetl.Rpc_Scheme,'N'),'N',0, (Nvl(Receiptdetl.Rpn_Netamt,0) - (Nvl(Receiptdetl.Rpn_Copayment,0)" & _
                                              " + Nvl(Receiptdetl.Rpn_Deduct,0)))))),0) Net," & _
                                              " Decode(Receiptmast.Rpc_Cacr,'R',(Decode(Nvl(Receiptmast.Sc_Code,'-'),'-',0," & _
                                              " Decode(Nvl(Receiptdetl.Rpc_Scheme,'N'),'N',Nvl(Receiptdetl.Rpn_Netamt,0)," & _
                                              " (Nvl(Receiptdetl.Rpn_Copayment,0) + Nvl(Receiptdetl.Rpn_Deduct,0)))))) Ptpay," & _
                                      " Doctor.Doc_Regno Doc_Moh,Nvl(Pdc_Eclaimtype,3) Eclaimtype,''Doc_Concpt,''Dtc_Alias," & _
                                      " Prodescription.Pdc_Alias Seralias,Prodescription.Pdc_Desc Servdesc,Doctor.Doc_Name,Nvl(RECEIPTDETL.RPC_ZERORATE,'N')" & _
                                           " Allowzero From Receiptmast,Receiptdetl,Prodescription,Doctor Where Receiptmast.Rpc_Slno = Receiptdetl.Rpc_Slno" & _
                                      " And Receiptdetl.Do_Code = Doctor.Do_Code" & _
                                      " And Receiptdetl.Pd_Code = Prodescription.Pd_Code" & _
                                      " And Nvl(Receiptdetl.Rpc_Cancel,'N') = 'N'" & _
                                      " And Nvl(Receiptmast.Rpc_Cancel,'N') = 'N'" & _
                                      " And Receiptmast.Rpc_Slno = ?" & _
                                      " And Receiptdetl.Rpc_cptcode=?" & _
                                      " Union All" & _
                                      " Select 'OPR' Type,Receiptmast.Rpc_Slno Slno,Receiptdetl.Rpd_Date InvDate,0 Qty," & _
                                      " Prodescription.Cpt_Code Itemdesc,Prodescription.Pd_Code Itemcode," & _
                                              " Decode(Refundreceiptmast.Rfc_Cacr,'R',(Decode(Nvl(Receiptmast.Sc_Code,'-'),'-',Nvl(Refundreceiptdetl.Rpn_Groamt,0) - Nvl(Refundreceiptdetl.Rpn_Disamt,0)," & _
                                              "Decode(Nvl(Refundreceiptdetl.Rpc_Scheme,'N'),'N',0,(Nvl(Refundreceiptdetl.Rpn_Groamt,0) - Nvl(Refundreceiptdetl.Rpn_Disamt,0))-(Nvl(Refundreceiptdetl.Rpn_Rtdeduct,0))-(Nvl(Refundreceiptdetl.Rpn_Rtcopayment,0))))),0) * -1 Net," & _
                                              " Decode(Refundreceiptmast.Rfc_Cacr,'R',(Decode(Nvl(Receiptmast.Sc_Code,'-'),'-',0,Decode(Nvl(Refundreceiptdetl.Rpc_Scheme,'N'),'N',(Nvl(Refundreceiptdetl.Rpn_Groamt,0) - Nvl(Refundreceiptdetl.Rpn_Disamt,0))," & _
                                              "(Nvl(Refundreceiptdetl.Rpn_Rtdeduct,0))+(Nvl(Refundreceiptdetl.Rpn_Rtcopayment,0)))))) * -1 Ptpay," & _
                                      " Doctor.Doc_Regno Doc_Moh,Nvl(Pdc_Eclaimtype,3) Eclaimtype,'' Doc_Concpt,''Dtc_Alias," & _
                                      " Prodescription.Pdc_Alias Seralias,Prodescription.Pdc_Desc Servdesc,Doctor.Doc_Name,Nvl(RECEIPTDETL.RPC_ZERORATE,'N') Allowzero From Receiptmast,Receiptdetl,Refundreceiptmast,Refundreceiptdetl," & _
                                      "Prodescription,Doctor Where Receiptmast.Rpc_Slno = Receiptdetl.Rpc_Slno" & _
                                      " And Receiptdetl.Rpc_Slno = Refundreceiptdetl.Rpc_Slno" & _
                                      " And Receiptdetl.Rpc_Cnt = Refundreceiptdetl.Rpc_Cnt" & _
                                      " And Receiptdetl.Pd_Code = Refundreceiptdetl.Pd_Code" & _
                                      " And Refundreceiptmast.Rfc_Slno = Refundreceiptdetl.Rfc_Slno" & _
                                      " And Refundreceiptdetl.Pd_Code = Prodescription.Pd_Code" & _
                                      " And Receiptdetl.Do_Code = Doctor.Do_Code" & _
                                      " And Receiptmast.Rpc_Cacr = 'R'" & _
                                      " And Refundreceiptmast.Rfc_Cacr In ('C','R')" & _
                                      " And Nvl(Receiptmast.Rpc_Cancel,'N') = 'N'" & _
                                      " And Nvl(Refundreceiptmast.Rfc_Cancel,'N') = 'N'" & _
                                      " And Nvl(Receiptdetl.Rpc_Cancel,'N') = 'N'" & _
                                      " And Nvl(Refundreceiptdetl.Rfc_Cancel,'N') = 'N'" & _
                                      " And Receiptdetl.Rpc_Slno = ?" & _
                                      " And Refundreceiptdetl.rfc_cptcode =?" & _
                                      " ) Group By Type,Slno,InvDate,Itemdesc,Itemcode,Doc_Moh,Eclaimtype,Doc_Concpt,Dtc_Alias,Seralias,Servdesc,Doc_Name,Allowzero having not  (SUM (Net) = 0 and allowzero='N')"

            Else
                ' Reached when ActivityId is empty, and also when it is Nothing, since VB's <>
                ' treats Nothing as equal to "". Main-grid calls therefore always match by CPT
                ' code.
                sSql = "Select Type,Slno,InvDate,Itemdesc,Itemcode,Doc_Moh,Eclaimtype,Doc_Concpt,Dtc_Alias,Seralias" & _
                                 ",initcap(Servdesc)Servdesc,Doc_Name,Sum(Qty) Qty,Sum(Net) Net,Sum(Ptpay) Ptpay,Allowzero From (" & _
                                      " Select distinct 'OPR' Type,Receiptdetl.Rpc_Slno Slno,Receiptdetl.Rpd_Date InvDate,1 Qty," & _
                                      " Prodescription.Cpt_Code Itemdesc,Prodescription.Pd_Code Itemcode," & _
                                              " Decode(Receiptmast.Rpc_Cacr,'R',(Decode(Nvl(Receiptmast.Sc_Code,'-'),'-',Nvl(Receiptdetl.Rpn_Netamt,0)," & _
                                              " Decode(Nvl(Receiptdetl.Rpc_Scheme,'N'),'N',0, (Nvl(Receiptdetl.Rpn_Netamt,0) - (Nvl(Receiptdetl.Rpn_Copayment,0)" & _
                                              " + Nvl(Receiptdetl.Rpn_Deduct,0)))))),0) Net," & _
                                              " Decode(Receiptmast.Rpc_Cacr,'R',(Decode(Nvl(Receiptmast.Sc_Code,'-'),'-',0," & _
                                              " Decode(Nvl(Receiptdetl.Rpc_Scheme,'N'),'N',Nvl(Receiptdetl.Rpn_Netamt,0)," & _
                                              " (Nvl(Receiptdetl.Rpn_Copayment,0) + Nvl(Receiptdetl.Rpn_Deduct,0)))))) Ptpay," & _
                                      " Doctor.Doc_Regno Doc_Moh,Nvl(Pdc_Eclaimtype,3) Eclaimtype,''Doc_Concpt,''Dtc_Alias," & _
                                      " Prodescription.Pdc_Alias Seralias,Prodescription.Pdc_Desc Servdesc,Doctor.Doc_Name,Nvl(RECEIPTDETL.RPC_ZERORATE,'N')" & _
                                           " Allowzero From Receiptmast,Receiptdetl,Prodescription,Doctor Where Receiptmast.Rpc_Slno = Receiptdetl.Rpc_Slno" & _
                                      " And Receiptdetl.Do_Code = Doctor.Do_Code" & _
                                      " And Receiptdetl.Pd_Code = Prodescription.Pd_Code" & _
                                      " And Nvl(Receiptdetl.Rpc_Cancel,'N') = 'N'" & _
                                      " And Nvl(Receiptmast.Rpc_Cancel,'N') = 'N'" & _
                                      " And Receiptmast.Rpc_Slno = ?" & _
                                      " And Receiptdetl.Rpc_cptcode=?" & _
                                      " Union All" & _
                                      " Select 'OPR' Type,Receiptmast.Rpc_Slno Slno,Receiptdetl.Rpd_Date InvDate,0 Qty," & _
                                      " Prodescription.Cpt_Code Itemdesc,Prodescription.Pd_Code Itemcode," & _
                                              " Decode(Refundreceiptmast.Rfc_Cacr,'R',(Decode(Nvl(Receiptmast.Sc_Code,'-'),'-',Nvl(Refundreceiptdetl.Rpn_Groamt,0) - Nvl(Refundreceiptdetl.Rpn_Disamt,0)," & _
                                              "Decode(Nvl(Refundreceiptdetl.Rpc_Scheme,'N'),'N',0,(Nvl(Refundreceiptdetl.Rpn_Groamt,0) - Nvl(Refundreceiptdetl.Rpn_Disamt,0))-(Nvl(Refundreceiptdetl.Rpn_Rtdeduct,0))-(Nvl(Refundreceiptdetl.Rpn_Rtcopayment,0))))),0) * -1 Net," & _
                                              " Decode(Refundreceiptmast.Rfc_Cacr,'R',(Decode(Nvl(Receiptmast.Sc_Code,'-'),'-',0,Decode(Nvl(Refundreceiptdetl.Rpc_Scheme,'N'),'N',(Nvl(Refundreceiptdetl.Rpn_Groamt,0) - Nvl(Refundreceiptdetl.Rpn_Disamt,0))," & _
                                              "(Nvl(Refundreceiptdetl.Rpn_Rtdeduct,0))+(Nvl(Refundreceiptdetl.Rpn_Rtcopayment,0)))))) * -1 Ptpay," & _
                                      " Doctor.Doc_Regno Doc_Moh,Nvl(Pdc_Eclaimtype,3) Eclaimtype,'' Doc_Concpt,''Dtc_Alias," & _
                                      " Prodescription.Pdc_Alias Seralias,Prodescription.Pdc_Desc Servdesc,Doctor.Doc_Name,Nvl(RECEIPTDETL.RPC_ZERORATE,'N') Allowzero From Receiptmast,Receiptdetl,Refundreceiptmast,Refundreceiptdetl," & _
                                      "Prodescription,Doctor Where Receiptmast.Rpc_Slno = Receiptdetl.Rpc_Slno" & _
                                      " And Receiptdetl.Rpc_Slno = Refundreceiptdetl.Rpc_Slno" & _
                                      " And Receiptdetl.Rpc_Cnt = Refundreceiptdetl.Rpc_Cnt" & _
                                      " And Receiptdetl.Pd_Code = Refundreceiptdetl.Pd_Code" & _
                                      " And Refundreceiptmast.Rfc_Slno = Refundreceiptdetl.Rfc_Slno" & _
                                      " And Refundreceiptdetl.Pd_Code = Prodescription.Pd_Code" & _
                                      " And Receiptdetl.Do_Code = Doctor.Do_Code" & _
                                      " And Receiptmast.Rpc_Cacr = 'R'" & _
                                      " And Refundreceiptmast.Rfc_Cacr In ('C','R')" & _
                                      " And Nvl(Receiptmast.Rpc_Cancel,'N') = 'N'" & _
                                      " And Nvl(Refundreceiptmast.Rfc_Cancel,'N') = 'N'" & _
                                      " And Nvl(Receiptdetl.Rpc_Cancel,'N') = 'N'" & _
                                      " And Nvl(Refundreceiptdetl.Rfc_Cancel,'N') = 'N'" & _
                                      " And Receiptdetl.Rpc_Slno = ?" & _
                                      " And Refundreceiptdetl.rfc_cptcode =?" & _
                                      " ) Group By Type,Slno,InvDate,Itemdesc,Itemcode,Doc_Moh,Eclaimtype,Doc_Concpt,Dtc_Alias,Seralias,Servdesc,Doc_Name,Allowzero having not  (SUM (Net) = 0 and allowzero='N')"

            End If

            ' This binding serves both the fallback and the branch with no activity. The order
            ' must stay bill, CPT, bill, CPT to match the placeholders.
            myCommand.Connection = myConnection
            ' sSql here is either the CPT text from the Else branch or the fallback text assigned
            ' after an empty activity result. Both texts have the same four placeholders in the
            ' same order, so one binding fits either.
            myCommand.CommandText = sSql
            ' Clearing is required on the fallback path. The command still holds the four activity
            ' parameters, and adding four more without clearing would leave eight values for four
            ' placeholders.
            myCommand.Parameters.Clear()
            ' BillSlno binds to Receiptmast.Rpc_Slno in the charge branch and to
            ' Receiptdetl.Rpc_Slno in the refund branch. The joins equate the two, so both name
            ' the same receipt.
            myCommand.Parameters.AddWithValue("BillSlno1", If(_dto.BillSlno, ""))
            ' CptCode is matched against Rpc_cptcode on the receipt line for charges and against
            ' rfc_cptcode on the refund line for refunds. A refund is therefore found by its own
            ' CPT value, not by the one on the receipt line it reverses.
            myCommand.Parameters.AddWithValue("CptCode1", If(_dto.CptCode, ""))
            myCommand.Parameters.AddWithValue("BillSlno2", If(_dto.BillSlno, ""))
            myCommand.Parameters.AddWithValue("CptCode2", If(_dto.CptCode, ""))
            ' Load adds rows to dtOPR. On the fallback path dtOPR already holds the schema from
            ' the empty activity result and no rows, so only the CPT rows end up in it.
            Using refundReceiptOPR As OleDbDataReader = myCommand.ExecuteReader()
                ' If the CPT query finds nothing, the method still returns a table with zero rows,
                ' not Nothing. On the main-grid path, this Load is the first one and defines the
                ' table's columns.
                dtOPR.Load(refundReceiptOPR)
            End Using

            ' Close releases the connection before the return. The Dispose in Finally then runs on
            ' an already closed connection, which ADO.NET permits.
            myConnection.Close()
            Return (dtOPR)


        Catch ex As Exception
            ' The log line builds its text from HttpContext.Current.Request, so it expects to run
            ' inside a web request.
            appSett.SaveTextToFile("Method : " + MethodBase.GetCurrentMethod().DeclaringType.Name _
                   + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , " + "Exception: " _
                   + ex.Message + " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl + " - " _
                   + MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Callers get Nothing, not an empty table, on failure. They must tell an error
            ' (Nothing) apart from no matching lines (zero rows).
            Return Nothing
        Finally
            ' This runs on every path, including the early return. It releases the connection even
            ' when Close was never reached because of an exception.
            myCommand.Dispose()
            ' The command is disposed before its connection. Both were created before the Try, so
            ' neither is Nothing here, even when opening the connection failed.
            myConnection.Dispose()
        End Try
    End Function


#End Region

End Class
