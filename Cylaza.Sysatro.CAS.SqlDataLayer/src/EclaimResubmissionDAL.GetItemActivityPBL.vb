' Reads the billed items of one bill for e-claim resubmission, taking sale lines and their returns
' from Oracle billing tables over an OleDb connection. GetItemActivityPBL picks its SQL from the
' dto: split "Y" lets Doc_Moh come from a referring doctor, and a non-empty ActivityId makes it
' try an activity-id match before falling back to an item-code match on the same bill. Every query
' unions sale rows with negated return rows and sums them per item and date, so a return nets
' against the sale it belongs to. The resulting DataTable goes back to the caller, while any
' exception is logged and turns into Nothing.
Imports System.Data
Imports System.Data.OracleClient
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Core.Util
Imports System.Configuration
Imports System.Reflection
Imports System.Web


Partial Public Class EclaimResubmissionDAL
    ''' <summary>
    ''' Returns the netted rows, an empty table when the last query tried finds nothing, or Nothing
    ''' when anything throws, so callers must tell Nothing apart from an empty table. At most two
    ''' queries run: the activity-id query and, only if it yields no rows, an item-code query for
    ''' the same bill. The ? placeholders are positional, so each branch must add its parameters in
    ''' the exact order the ? marks appear in strSQL, repeating the bill and key values for the
    ''' return half of the union.
    ''' </summary>
    Public Function GetItemActivityPBL(ByVal _dto As EclaimResubmissionDto) As DataTable

        ' Supplies the connection string and the clinical user, and also writes the error log in
        ' the Catch block.
        Dim ObjAppSettings As New AppSettings
        ' The connection and command are created before Try so that Finally can dispose them on
        ' every exit, including the early returns inside the branches.
        Dim OleDbCon As New OleDb.OleDbConnection
        Dim OleDbCmd As New OleDb.OleDbCommand
        ' One table serves both attempts in a branch. When a fallback query runs, this table
        ' already holds the columns from the first attempt but no rows, because rows there would
        ' have ended the method.
        Dim dt As New DataTable
        Dim strSQL As String = ""
        Dim strSQL1 As String = ""
        ' Holds the session flag. When it is "Y", the split-branch activity query adds an mh_code
        ' filter to both halves of its union. No other query uses it.
        Dim CentralHospital As String = ""

        Dim sSource As String = System.Configuration.ConfigurationManager.AppSettings("Multi")
        If (IsNothing(sSource)) Then
            sSource = "N"
        End If

        Try
            sClinicalUser = ObjAppSettings.GetClinicalUser()

            OleDbCon.ConnectionString = ObjAppSettings.GetConnectionString
            ' Opening inside Try means a bad connection string or an unreachable server is logged
            ' and the method returns Nothing, instead of the exception reaching the caller.
            OleDbCon.Open()

            OleDbCmd.Connection = OleDbCon

            ' Session values are Object. A missing CentralHospital leaves Nothing here, which VB
            ' string comparison treats as "" and therefore as unequal to "Y", so the mh_code
            ' filter is then left out.
            CentralHospital = HttpContext.Current.Session("CentralHospital")

            ' Split "Y" selects queries that take Doc_Moh from the referring doctor when the bill
            ' names one. Any other value goes to the bill summary queries, which always take it
            ' from the bill's own doctor and never filter on mh_code.
            If _dto.split = "Y" Then
                ' VB string equality treats Nothing as "". A missing ActivityId therefore counts
                ' as empty, skips the activity query, and goes straight to the item-code query in
                ' the Else part.
                If Not _dto.ActivityId = "" Then

                    'PBL
                    ''--OP Billing
                    OleDbCmd.Parameters.Clear()
                    ' Sale half of the union. Net and Ptpay are filled only when Bmc_Cacr is 'R';
                    ' otherwise Net is 0 and Ptpay is null, which Sum skips. On a bill with no
                    ' Sc_Code the whole amount is Net. On a bill with Sc_Code, a line whose
                    ' Rpc_Scheme is null or 'N' has Net 0 and Ptpay equal to its amount, and a
                    ' scheme line is split. Example: amount 100 and copayment 20 on a scheme line
                    ' give Net 80 and Ptpay 20. The same line on a bill without Sc_Code gives Net
                    ' 100 and Ptpay 0.
                    strSQL = "Select Type,Slno,InvDate,Sum(Qty) Qty,Itemdesc,Itemcode" & _
                          ",Sum(Net) Net,Doc_Moh,Sum(Loose) Loose,Eclaimtype,Seralias" & _
                          ",initcap(Servdesc)Servdesc,Doc_Name,Sum(Ptpay) Ptpay,claimFormNo From " & _
                          "( Select distinct 'PBL' Type,Pbilldetl.Bmc_Slno Slno," & _
                          "Pbilldetl.Bmd_Date InvDate,Nvl(Bdn_Qty,0) Qty," & _
                          " Meddesc.Itc_Drgcode Itemdesc,Meddesc.It_Code Itemcode, " & _
                          "Decode(Pbillmast.Bmc_Cacr,'R',(Decode(Nvl(Pbillmast.Sc_Code,'-')" & _
                          ",'-',Nvl(Pbilldetl.Bdn_Amount,0), Decode(Nvl(Pbilldetl.Rpc_Scheme,'N')" & _
                          ",'N',0,(Nvl(Pbilldetl.Bdn_Amount,0))-(Nvl(Pbilldetl.Rpn_Copayment,0))))),0)" & _
                          " Net, Decode(Pbillmast.Bmc_Cacr,'R',(Decode(Nvl(Pbillmast.Sc_Code,'-'),'-',0, " & _
                          "Decode(Nvl(Pbilldetl.Rpc_Scheme,'N'),'N',(Nvl(Pbilldetl.Bdn_Amount,0)),(Nvl(Pbilldetl.Rpn_Copayment,0)))))) Ptpay, " & _
                          "Decode(Nvl(Pbillmast.Bmc_Eclaimrefdocode,'N'), 'N',Doctor.Doc_Regno,Refdoctor.Doc_Regno) Doc_Moh," & _
                          "Nvl(Bdn_Loose,0) Loose,Meddesc.Itc_Eclaimtype Eclaimtype,Meddesc.Itc_Alias Seralias," & _
                          "Meddesc.Itc_Desc Servdesc,Doctor.Doc_Name,  (pbillmast.Bmc_Insclame)claimFormNo " & _
                          "From Pbillmast,Pbilldetl,Meddesc,Doctor,Refdoctor Where Pbillmast.Bmc_Slno = Pbilldetl.Bmc_Slno And " & _
                          "Pbillmast.Do_Code = Doctor.Do_Code And " & _
                          "Pbillmast.Bmc_Eclaimrefdocode = Refdoctor.Do_Code(+) And " & _
                         "Pbilldetl.It_Code = Meddesc.It_Code And Nvl(Pbillmast.Bmc_Cancel,'N') = 'N' " & _
                          "And Nvl(Pbilldetl.Bdc_Cancel,'N') = 'N' " & _
                          "And Pbillmast.Bmc_Slno = ? And Pbilldetl.bdc_activityid = ? "
                    ' These fill the first two ? marks, in the sale Select: bill serial, then
                    ' activity id. A Nothing BillSlno is bound as "" rather than Nothing.
                    ' ActivityId needs no such guard, because this branch runs only when it is
                    ' non-empty.
                    OleDbCmd.Parameters.AddWithValue("BillSlno", If(_dto.BillSlno, ""))
                    OleDbCmd.Parameters.AddWithValue("ActivityId", _dto.ActivityId)

                    ' The hoCode ? is appended to the sale Select before Union All is added, so
                    ' its value must be added here, between the sale pair and the return pair.
                    ' Adding it at any other point would shift every later value into the wrong ?
                    ' mark.
                    If CentralHospital = "Y" Then
                        strSQL = strSQL & " and " & _
                                            "Pbillmast.mh_code = ? "
                        ' A missing hoCode session value is bound as "" rather than Nothing.
                        OleDbCmd.Parameters.AddWithValue("hoCode", If(HttpContext.Current.Session("hoCode"), ""))
                    End If


                    ' Return half of the union. Qty, Net and Ptpay are negated so that summing
                    ' them with the sale cancels what was returned; for example, 5 sold and 2
                    ' returned gives Qty 3. Net is filled only when the return's own Mrc_Cacr is
                    ' 'R', and it uses the amount less Mrn_Disamt, less Rpn_Rtcopayment on scheme
                    ' lines. Example: amount 50, discount 10 and return copayment 8 on a scheme
                    ' line give Net -32 and Ptpay -8. InvDate is taken from the sale line, so each
                    ' return falls into its sale's date group.
                    strSQL = strSQL & "Union All Select 'PBL' Type,Pbilldetl.Bmc_Slno Slno," & _
                          "Pbilldetl.Bmd_Date InvDate,Nvl(Mrn_Qty,0) * -1 Qty," & _
                          " Meddesc.Itc_Drgcode Itemdesc,Meddesc.It_Code Itemcode, " & _
                          "Decode(Mretmast.Mrc_Cacr,'R',(Decode(Nvl(Pbillmast.Sc_Code,'-'),'-',Nvl(Mretdetl.Mrn_Amount,0)- " & _
                          "Nvl(Mretdetl.Mrn_Disamt,0)," & _
                          "Decode(Nvl(Mretdetl.Rpc_Scheme,'N'),'N',0,(Nvl(Mretdetl.Mrn_Amount,0)-Nvl(Mretdetl.Mrn_Disamt,0))- " & _
                          "(Nvl(Mretdetl.Rpn_Rtcopayment,0))))),0) " & _
                          "* -1 Net, Decode(Mretmast.Mrc_Cacr,'R',(Decode(Nvl(Pbillmast.Sc_Code,'-'),'-',0," & _
                          "Decode(Nvl(Mretdetl.Rpc_Scheme,'N'),'N', " & _
                          "(Nvl(Mretdetl.Mrn_Amount,0)-Nvl(Mretdetl.Mrn_Disamt,0)),(Nvl(Mretdetl.Rpn_Rtcopayment,0)))))) * -1 Ptpay, " & _
                          "Decode(Nvl(Pbillmast.Bmc_Eclaimrefdocode,'N'), 'N',Doctor.Doc_Regno,Refdoctor.Doc_Regno) Doc_Moh," & _
                          "Nvl(Bdn_Loose,0) Loose," & _
                          "Meddesc.Itc_Eclaimtype Eclaimtype,Meddesc.Itc_Alias Seralias,Meddesc.Itc_Desc Servdesc,Doctor.Doc_Name, (pbillmast.Bmc_Insclame)claimFormNo " & _
                          "From Pbillmast,Pbilldetl,Mretdetl,Mretmast,Meddesc,Doctor,Refdoctor Where Pbillmast.Bmc_Slno = Pbilldetl.Bmc_Slno And " & _
                          "Pbilldetl.Bmc_Slno = Mretdetl.Bmc_Slno And Pbilldetl.It_Code = Mretdetl.It_Code And " & _
                          "Pbilldetl.Itc_Docno = Mretdetl.Itc_Docno And Pbilldetl.Itc_Doctype = Mretdetl.Itc_Doctype And " & _
                          "Pbilldetl.Itc_Slno = Mretdetl.Itc_Slno And Mretdetl.Mrc_Slno = Mretmast.Mrc_Slno And " & _
                          "Pbillmast.Do_Code = Doctor.Do_Code And " & _
                          "Pbillmast.Bmc_Eclaimrefdocode = Refdoctor.Do_Code(+) And Mretdetl.It_Code = Meddesc.It_Code And " & _
                          "Nvl(Mretmast.Mrc_Cancel,'N') = 'N' And Nvl(Mretdetl.Mrc_Cancel,'N') = 'N' And Nvl(Pbillmast.Bmc_Cancel,'N')" & _
                          " = 'N' And Nvl(Pbilldetl.Bdc_Cancel,'N') = 'N' " & _
                          "And Pbilldetl.Bmc_Slno = ? And Pbilldetl.bdc_activityid = ? "
                    ' These fill the bill and activity marks of the return Select. They are the
                    ' third and fourth values, or the fourth and fifth when a hoCode filter was
                    ' added to the sale half.
                    OleDbCmd.Parameters.AddWithValue("BillSlno", If(_dto.BillSlno, ""))
                    OleDbCmd.Parameters.AddWithValue("ActivityId", _dto.ActivityId)


                    If CentralHospital = "Y" Then
                        ' This is appended after the return Select's conditions and before the
                        ' closing ") Group By", so it restricts return rows only. The sale rows
                        ' received their own copy of the filter above.
                        strSQL = strSQL & " and " & _
                                            "Pbillmast.mh_code = ? "
                        OleDbCmd.Parameters.AddWithValue("hoCode", If(HttpContext.Current.Session("hoCode"), ""))
                    End If

                    ' Having Sum(Net) <> 0 drops items returned in full, for example sold for Net
                    ' 80 and returned for -80. It also drops items whose Net is 0 throughout, such
                    ' as lines outside the scheme on a scheme bill, even if they carry Ptpay. The
                    ' sale Select uses distinct, so sale lines that agree in every selected column
                    ' count once before the sums; every return row counts. Grouping on InvDate keeps same-item lines from
                    ' different dates apart.
                    strSQL = strSQL & ") Group By Type,Slno,InvDate,Itemdesc" & _
                                                  ",Itemcode,Doc_Moh,Eclaimtype,Seralias" & _
                                                  ",Servdesc,Doc_Name,  claimFormNo  Having Sum(Net) <> 0"

                    OleDbCmd.Connection = OleDbCon
                    OleDbCmd.CommandText = strSQL
                    ' Using closes the reader before the row count is checked, leaving the command
                    ' free to run the fallback query with new text and parameters.
                    Using odr As OleDb.OleDbDataReader = OleDbCmd.ExecuteReader
                        dt.Load(odr)
                    End Using
                    ' Any row matched by activity id ends the method here. Finally still disposes
                    ' the command and connection after this Return.
                    If dt.Rows.Count > 0 Then
                        OleDbCon.Close()
                        Return dt
                    End If


                    ''--Pharmacy Billing
                    OleDbCmd.Parameters.Clear()
                    ' This fallback runs when nothing matched the activity id, or when every match
                    ' had Net summing to 0 and so was dropped by Having. It uses the same sale and
                    ' return halves, filtered by item code on the bill instead, with no hoCode
                    ' filter. Doc_Moh takes Refdoctor's Doc_Regno when Bmc_Eclaimrefdocode holds
                    ' anything but null or 'N'. The (+) outer join keeps bills that name no
                    ' referring doctor. The query itself runs at the shared execution point after
                    ' the If blocks.
                    strSQL = "Select Type,Slno,InvDate,Sum(Qty) Qty,Itemdesc,Itemcode" & _
                          ",Sum(Net) Net,Doc_Moh,Sum(Loose) Loose,Eclaimtype,Seralias" & _
                          ",initcap(Servdesc)Servdesc,Doc_Name,Sum(Ptpay) Ptpay,claimFormNo From " & _
                          "( Select distinct 'PBL' Type,Pbilldetl.Bmc_Slno Slno," & _
                          "Pbilldetl.Bmd_Date InvDate,Nvl(Bdn_Qty,0) Qty," & _
                          " Meddesc.Itc_Drgcode Itemdesc,Meddesc.It_Code Itemcode, " & _
                          "Decode(Pbillmast.Bmc_Cacr,'R',(Decode(Nvl(Pbillmast.Sc_Code,'-')" & _
                          ",'-',Nvl(Pbilldetl.Bdn_Amount,0), Decode(Nvl(Pbilldetl.Rpc_Scheme,'N')" & _
                          ",'N',0,(Nvl(Pbilldetl.Bdn_Amount,0))-(Nvl(Pbilldetl.Rpn_Copayment,0))))),0)" & _
                          " Net, Decode(Pbillmast.Bmc_Cacr,'R',(Decode(Nvl(Pbillmast.Sc_Code,'-'),'-',0, " & _
                          "Decode(Nvl(Pbilldetl.Rpc_Scheme,'N'),'N',(Nvl(Pbilldetl.Bdn_Amount,0)),(Nvl(Pbilldetl.Rpn_Copayment,0)))))) Ptpay, " & _
                          "Decode(Nvl(Pbillmast.Bmc_Eclaimrefdocode,'N'), 'N',Doctor.Doc_Regno,Refdoctor.Doc_Regno) Doc_Moh," & _
                          "Nvl(Bdn_Loose,0) Loose,Meddesc.Itc_Eclaimtype Eclaimtype,Meddesc.Itc_Alias Seralias," & _
                          "Meddesc.Itc_Desc Servdesc,Doctor.Doc_Name,  (pbillmast.Bmc_Insclame)claimFormNo " & _
                          "From Pbillmast,Pbilldetl,Meddesc,Doctor,Refdoctor Where Pbillmast.Bmc_Slno = Pbilldetl.Bmc_Slno And " & _
                          "Pbillmast.Do_Code = Doctor.Do_Code And " & _
                          "Pbillmast.Bmc_Eclaimrefdocode = Refdoctor.Do_Code(+) And " & _
                         "Pbilldetl.It_Code = Meddesc.It_Code And Nvl(Pbillmast.Bmc_Cancel,'N') = 'N' " & _
                          "And Nvl(Pbilldetl.Bdc_Cancel,'N') = 'N' " & _
                          "And Pbillmast.Bmc_Slno = ? And Pbilldetl.it_code = ? Union All" & _
                          " Select 'PBL' Type,Pbilldetl.Bmc_Slno Slno,Pbilldetl.Bmd_Date InvDate,Nvl(Mrn_Qty,0) * -1 Qty, Meddesc.Itc_Drgcode Itemdesc,Meddesc.It_Code Itemcode, " & _
                          "Decode(Mretmast.Mrc_Cacr,'R',(Decode(Nvl(Pbillmast.Sc_Code,'-'),'-',Nvl(Mretdetl.Mrn_Amount,0)- Nvl(Mretdetl.Mrn_Disamt,0),Decode(Nvl(Mretdetl.Rpc_Scheme,'N'),'N',0,(Nvl(Mretdetl.Mrn_Amount,0)-Nvl(Mretdetl.Mrn_Disamt,0))- (Nvl(Mretdetl.Rpn_Rtcopayment,0))))),0) * -1 Net, " & _
                          "Decode(Mretmast.Mrc_Cacr,'R',(Decode(Nvl(Pbillmast.Sc_Code,'-'),'-',0,Decode(Nvl(Mretdetl.Rpc_Scheme,'N'),'N', (Nvl(Mretdetl.Mrn_Amount,0)-Nvl(Mretdetl.Mrn_Disamt,0)),(Nvl(Mretdetl.Rpn_Rtcopayment,0)))))) * -1 Ptpay, " & _
                          "Decode(Nvl(Pbillmast.Bmc_Eclaimrefdocode,'N'), 'N',Doctor.Doc_Regno,Refdoctor.Doc_Regno) Doc_Moh,Nvl(Bdn_Loose,0) Loose,Meddesc.Itc_Eclaimtype Eclaimtype,Meddesc.Itc_Alias Seralias,Meddesc.Itc_Desc Servdesc,Doctor.Doc_Name, (pbillmast.Bmc_Insclame)claimFormNo " & _
                          "From Pbillmast,Pbilldetl,Mretdetl,Mretmast,Meddesc,Doctor,Refdoctor Where Pbillmast.Bmc_Slno = Pbilldetl.Bmc_Slno And Pbilldetl.Bmc_Slno = Mretdetl.Bmc_Slno And " & _
                          "Pbilldetl.It_Code = Mretdetl.It_Code And Pbilldetl.Itc_Docno = Mretdetl.Itc_Docno And Pbilldetl.Itc_Doctype = Mretdetl.Itc_Doctype And " & _
                          "Pbilldetl.Itc_Slno = Mretdetl.Itc_Slno And Mretdetl.Mrc_Slno = Mretmast.Mrc_Slno And " & _
                          "Pbillmast.Do_Code = Doctor.Do_Code And " & _
                          "Pbillmast.Bmc_Eclaimrefdocode = Refdoctor.Do_Code(+) And Mretdetl.It_Code = Meddesc.It_Code And Nvl(Mretmast.Mrc_Cancel,'N') = 'N' And " & _
                          "Nvl(Mretdetl.Mrc_Cancel,'N') = 'N' And Nvl(Pbillmast.Bmc_Cancel,'N') = 'N' And Nvl(Pbilldetl.Bdc_Cancel,'N') = 'N'" & _
                         " And Pbilldetl.Bmc_Slno = ? And Mretdetl.it_code = ? ) Group By Type,Slno,InvDate,Itemdesc" & _
                                                  ",Itemcode,Doc_Moh,Eclaimtype,Seralias" & _
                                                  ",Servdesc,Doc_Name,  claimFormNo  Having Sum(Net) <> 0"
                    ' These are four positional values: bill and item for the sale Select, then
                    ' bill and item again for the return Select, where the item is matched on
                    ' Mretdetl.it_code. A Nothing ItemCode is bound as "".
                    OleDbCmd.Parameters.AddWithValue("BillSlno", If(_dto.BillSlno, ""))
                    OleDbCmd.Parameters.AddWithValue("ItemCode", If(_dto.ItemCode, ""))
                    OleDbCmd.Parameters.AddWithValue("BillSlno", If(_dto.BillSlno, ""))
                    OleDbCmd.Parameters.AddWithValue("ItemCode", If(_dto.ItemCode, ""))
                Else

                    'IPD Billing
                    OleDbCmd.Parameters.Clear()
                    ' This SQL has the same text as the item-code fallback in the activity branch
                    ' above, but here it runs directly, with no earlier attempt. Rows are kept
                    ' only when neither the bill nor the line is cancelled, with a null cancel
                    ' flag counting as 'N'. Return rows must also have neither the return header
                    ' nor the return line cancelled. The join on Itc_Docno, Itc_Doctype and
                    ' Itc_Slno ties return rows to sale lines of the same bill and item.
                    strSQL = "Select Type,Slno,InvDate,Sum(Qty) Qty,Itemdesc,Itemcode" & _
                             ",Sum(Net) Net,Doc_Moh,Sum(Loose) Loose,Eclaimtype,Seralias" & _
                             ",initcap(Servdesc)Servdesc,Doc_Name,Sum(Ptpay) Ptpay,claimFormNo From " & _
                             "( Select distinct 'PBL' Type,Pbilldetl.Bmc_Slno Slno," & _
                             "Pbilldetl.Bmd_Date InvDate,Nvl(Bdn_Qty,0) Qty," & _
                             " Meddesc.Itc_Drgcode Itemdesc,Meddesc.It_Code Itemcode, " & _
                             "Decode(Pbillmast.Bmc_Cacr,'R',(Decode(Nvl(Pbillmast.Sc_Code,'-')," & _
                             "'-',Nvl(Pbilldetl.Bdn_Amount,0), Decode(Nvl(Pbilldetl.Rpc_Scheme,'N')," & _
                             "'N',0,(Nvl(Pbilldetl.Bdn_Amount,0))-(Nvl(Pbilldetl.Rpn_Copayment,0))))),0) " & _
                             "Net, Decode(Pbillmast.Bmc_Cacr,'R',(Decode(Nvl(Pbillmast.Sc_Code,'-'),'-',0, " & _
                             "Decode(Nvl(Pbilldetl.Rpc_Scheme,'N'),'N',(Nvl(Pbilldetl.Bdn_Amount,0))," & _
                             "(Nvl(Pbilldetl.Rpn_Copayment,0)))))) Ptpay, " & _
                             "Decode(Nvl(Pbillmast.Bmc_Eclaimrefdocode,'N'), 'N',Doctor.Doc_Regno,Refdoctor.Doc_Regno) Doc_Moh," & _
                             "Nvl(Bdn_Loose,0) Loose," & _
                             "Meddesc.Itc_Eclaimtype Eclaimtype,Meddesc.Itc_Alias Seralias" & _
                             ",Meddesc.Itc_Desc Servdesc,Doctor.Doc_Name,  (pbillmast.Bmc_Insclame)claimFormNo" & _
                             " From Pbillmast,Pbilldetl,Meddesc,Doctor,Refdoctor Where " & _
                             "Pbillmast.Bmc_Slno = Pbilldetl.Bmc_Slno And " & _
                             "Pbillmast.Do_Code = Doctor.Do_Code And " & _
                             "Pbillmast.Bmc_Eclaimrefdocode = Refdoctor.Do_Code(+) And " & _
                             "Pbilldetl.It_Code = Meddesc.It_Code And Nvl(Pbillmast.Bmc_Cancel,'N') = 'N' " & _
                             "And Nvl(Pbilldetl.Bdc_Cancel,'N') = 'N' " & _
                             "And Pbillmast.Bmc_Slno = ? And Pbilldetl.it_code = ? Union All Select " & _
                             "'PBL' Type,Pbilldetl.Bmc_Slno Slno,Pbilldetl.Bmd_Date" & _
                             " InvDate,Nvl(Mrn_Qty,0) * -1 Qty, Meddesc.Itc_Drgcode Itemdesc," & _
                             "Meddesc.It_Code Itemcode, Decode(Mretmast.Mrc_Cacr,'R',(Decode(" & _
                             "Nvl(Pbillmast.Sc_Code,'-'),'-',Nvl(Mretdetl.Mrn_Amount,0)- " & _
                             "Nvl(Mretdetl.Mrn_Disamt,0),Decode(Nvl(Mretdetl.Rpc_Scheme,'N'),'N',0,(" & _
                             "Nvl(Mretdetl.Mrn_Amount,0)-Nvl(Mretdetl.Mrn_Disamt,0))- " & _
                             "(Nvl(Mretdetl.Rpn_Rtcopayment,0))))),0) * -1 Net, " & _
                             "Decode(Mretmast.Mrc_Cacr,'R',(Decode(Nvl(Pbillmast.Sc_Code,'-'),'-',0,Decode(" & _
                             "Nvl(Mretdetl.Rpc_Scheme,'N'),'N', (Nvl(Mretdetl.Mrn_Amount,0)-Nvl(" & _
                             "Mretdetl.Mrn_Disamt,0)),(Nvl(Mretdetl.Rpn_Rtcopayment,0)))))) * -1 Ptpay, " & _
                             "Decode(Nvl(Pbillmast.Bmc_Eclaimrefdocode,'N'), 'N',Doctor.Doc_Regno,Refdoctor.Doc_Regno) Doc_Moh,Nvl(Bdn_Loose,0) Loose," & _
                             "Meddesc.Itc_Eclaimtype Eclaimtype,Meddesc.Itc_Alias Seralias,Meddesc.Itc_Desc Servdesc" & _
                             ",Doctor.Doc_Name, (pbillmast.Bmc_Insclame)claimFormNo From Pbillmast,Pbilldetl,Mretdetl,Mretmast,Meddesc,Doctor,Refdoctor " & _
                             "Where Pbillmast.Bmc_Slno = Pbilldetl.Bmc_Slno And " & _
                             "Pbilldetl.Bmc_Slno = Mretdetl.Bmc_Slno And Pbilldetl.It_Code = Mretdetl.It_Code And " & _
                             "Pbilldetl.Itc_Docno = Mretdetl.Itc_Docno And Pbilldetl.Itc_Doctype = Mretdetl.Itc_Doctype And " & _
                             "Pbilldetl.Itc_Slno = Mretdetl.Itc_Slno And Mretdetl.Mrc_Slno = Mretmast.Mrc_Slno And " & _
                             "Pbillmast.Do_Code = Doctor.Do_Code And " & _
                             "Pbillmast.Bmc_Eclaimrefdocode = Refdoctor.Do_Code(+) And Mretdetl.It_Code = Meddesc.It_Code And " & _
                             "Nvl(Mretmast.Mrc_Cancel,'N') = 'N' And Nvl(Mretdetl.Mrc_Cancel,'N') = 'N' And Nvl(Pbillmast.Bmc_Cancel,'N')" & _
                             " = 'N' And " & _
                             "Nvl(Pbilldetl.Bdc_Cancel,'N') = 'N' And Pbilldetl.Bmc_Slno = ? And Mretdetl.it_code = ? " & _
                             ") Group By Type,Slno,InvDate,Itemdesc" & _
                             ",Itemcode,Doc_Moh,Eclaimtype,Seralias" & _
                             ",Servdesc,Doc_Name,  claimFormNo  Having Sum(Net) <> 0"
                    ' These are the same four values, in the same order, as in the other item-code
                    ' queries: sale bill, sale item, return bill, return item.
                    OleDbCmd.Parameters.AddWithValue("BillSlno", If(_dto.BillSlno, ""))
                    OleDbCmd.Parameters.AddWithValue("ItemCode", If(_dto.ItemCode, ""))
                    OleDbCmd.Parameters.AddWithValue("BillSlno", If(_dto.BillSlno, ""))
                    OleDbCmd.Parameters.AddWithValue("ItemCode", If(_dto.ItemCode, ""))
                End If

            Else

                '-- Bill summary
                If Not _dto.ActivityId = "" Then

                    OleDbCmd.Parameters.Clear()
                    ' Bill summary activity query. Doc_Moh is always the bill doctor's Doc_Regno
                    ' here, because there is no Refdoctor join and no Decode on
                    ' Bmc_Eclaimrefdocode. No hoCode filter is applied, even when CentralHospital
                    ' is "Y". Net, Ptpay, negation of returns and grouping follow the same rules
                    ' as the split queries.
                    strSQL = "Select Type,Slno,InvDate,Sum(Qty) Qty,Itemdesc" & _
                             ",Itemcode,Sum(Net) Net,Doc_Moh,Sum(Loose) Loose" & _
                             ",Eclaimtype,Seralias,initcap(Servdesc)Servdesc,Doc_Name" & _
                             ",Sum(Ptpay) Ptpay,claimFormNo  From ( Select distinct 'PBL' " & _
                             "Type,Pbilldetl.Bmc_Slno Slno,Pbilldetl.Bmd_Date InvDate," & _
                             "Nvl(Bdn_Qty,0) Qty, Meddesc.Itc_Drgcode Itemdesc,Meddesc.It_Code Itemcode," & _
                             " Decode(Pbillmast.Bmc_Cacr,'R',(Decode(Nvl(Pbillmast.Sc_Code,'-')," & _
                             "'-',Nvl(Pbilldetl.Bdn_Amount,0), Decode(Nvl(Pbilldetl.Rpc_Scheme,'N')" & _
                             ",'N',0, (Nvl(Pbilldetl.Bdn_Amount,0))-(Nvl(Pbilldetl.Rpn_Copayment,0))))),0)" & _
                             " Net, Decode(Pbillmast.Bmc_Cacr,'R',(Decode(Nvl(Pbillmast.Sc_Code,'-'),'-',0, " & _
                             "Decode(Nvl(Pbilldetl.Rpc_Scheme,'N'),'N',(Nvl(Pbilldetl.Bdn_Amount,0))," & _
                             "(Nvl(Pbilldetl.Rpn_Copayment,0)))))) Ptpay, Doctor.Doc_Regno Doc_Moh," & _
                             "Nvl(Bdn_Loose,0) Loose,Meddesc.Itc_Eclaimtype Eclaimtype,Meddesc.Itc_Alias " & _
                             "Seralias,Meddesc.Itc_Desc Servdesc,Doctor.Doc_Name, " & _
                             "(pbillmast.Bmc_Insclame)claimFormNo " & _
                             "From Pbillmast,Pbilldetl,Meddesc,Doctor Where " & _
                             "Pbillmast.Bmc_Slno = Pbilldetl.Bmc_Slno And " & _
                             "Pbillmast.Do_Code = Doctor.Do_Code And Pbilldetl.It_Code = Meddesc.It_Code " & _
                             "And Nvl(Pbillmast.Bmc_Cancel,'N') = 'N' And Nvl(Pbilldetl.Bdc_Cancel,'N') = " & _
                             "'N' And Pbillmast.Bmc_Slno = ? And Pbilldetl.bdc_activityid = ? " & _
                             "Union All Select 'PBL' Type,Pbilldetl.Bmc_Slno Slno,Pbilldetl.Bmd_Date " & _
                             "InvDate,Nvl(Mrn_Qty,0) * -1 Qty," & _
                             " Meddesc.Itc_Drgcode Itemdesc,Meddesc.It_Code Itemcode, Decode(Mretmast.Mrc_Cacr,'R',(" & _
                             "Decode(Nvl(Pbillmast.Sc_Code,'-'),'-',Nvl(Mretdetl.Mrn_Amount,0)- Nvl(" & _
                             "Mretdetl.Mrn_Disamt,0),Decode(Nvl(Mretdetl.Rpc_Scheme,'N'),'N',0,(Nvl(" & _
                             "Mretdetl.Mrn_Amount,0)-Nvl(Mretdetl.Mrn_Disamt,0))- " & _
                             "(Nvl(Mretdetl.Rpn_Rtcopayment,0))))),0) * -1 Net, Decode(Mretmast.Mrc_Cacr,'R'," & _
                             "(Decode(Nvl(Pbillmast.Sc_Code,'-'),'-',0,Decode(Nvl(Mretdetl.Rpc_Scheme,'N')," & _
                             "'N', (Nvl(Mretdetl.Mrn_Amount,0)-Nvl(Mretdetl.Mrn_Disamt,0))," & _
                             "(Nvl(Mretdetl.Rpn_Rtcopayment,0)))))) * -1 Ptpay, Doctor.Doc_Regno Doc_Moh," & _
                             "Nvl(Bdn_Loose,0) Loose,Meddesc.Itc_Eclaimtype Eclaimtype,Meddesc.Itc_Alias " & _
                             "Seralias,Meddesc.Itc_Desc Servdesc,Doctor.Doc_Name, (pbillmast.Bmc_Insclame)claimFormNo From Pbillmast,Pbilldetl,Mretdetl," & _
                             "Mretmast,Meddesc,Doctor Where " & _
                             "Pbillmast.Bmc_Slno = Pbilldetl.Bmc_Slno And " & _
                             "Pbilldetl.Bmc_Slno = Mretdetl.Bmc_Slno And " & _
                             "Pbilldetl.It_Code = Mretdetl.It_Code And " & _
                             "Pbilldetl.Itc_Docno = Mretdetl.Itc_Docno And " & _
                             "Pbilldetl.Itc_Doctype = Mretdetl.Itc_Doctype And " & _
                             "Pbilldetl.Itc_Slno = Mretdetl.Itc_Slno And " & _
                             "Mretdetl.Mrc_Slno = Mretmast.Mrc_Slno And " & _
                             "Pbillmast.Do_Code = Doctor.Do_Code And " & _
                             "Mretdetl.It_Code = Meddesc.It_Code And " & _
                             "Nvl(Mretmast.Mrc_Cancel,'N') = 'N' And " & _
                             "Nvl(Mretdetl.Mrc_Cancel,'N') = 'N' And " & _
                             "Nvl(Pbillmast.Bmc_Cancel,'N') = 'N' And " & _
                             "Nvl(Pbilldetl.Bdc_Cancel,'N') = 'N' And " & _
                             "Pbilldetl.Bmc_Slno = ? And Pbilldetl.bdc_activityid = ? ) Group By Type,Slno,InvDate,Itemdesc,Itemcode," & _
                             "Doc_Moh,Eclaimtype,Seralias" & _
                             ",Servdesc,Doc_Name,  claimFormNo  Having Sum(Net) <> 0"
                    ' The activity id is bound twice, once for each half of the union, in the
                    ' order the ? marks appear: sale bill, sale activity, return bill, return
                    ' activity.
                    OleDbCmd.Parameters.AddWithValue("BillSlno", If(_dto.BillSlno, ""))
                    OleDbCmd.Parameters.AddWithValue("ActivityId", _dto.ActivityId)
                    OleDbCmd.Parameters.AddWithValue("BillSlno", If(_dto.BillSlno, ""))
                    OleDbCmd.Parameters.AddWithValue("ActivityId", _dto.ActivityId)

                    OleDbCmd.Connection = OleDbCon
                    OleDbCmd.CommandText = strSQL
                    Using odr As OleDb.OleDbDataReader = OleDbCmd.ExecuteReader
                        dt.Load(odr)
                    End Using
                    ' The method returns on the first hit. Otherwise the item-code query below
                    ' replaces the SQL text and parameters, and it runs at the shared execution
                    ' point.
                    If dt.Rows.Count > 0 Then
                        OleDbCon.Close()
                        Return dt
                    End If

                    OleDbCmd.Parameters.Clear()
                    ' Item-code fallback for the summary path. It has the same shape as the
                    ' activity query above, except that the sale half matches on Pbilldetl.it_code
                    ' and the return half on Mretdetl.it_code instead of bdc_activityid.
                    strSQL = "Select Type,Slno,InvDate,Sum(Qty) Qty,Itemdesc" & _
                             ",Itemcode,Sum(Net) Net,Doc_Moh,Sum(Loose) Loose" & _
                             ",Eclaimtype,Seralias,initcap(Servdesc)Servdesc,Doc_Name" & _
                             ",Sum(Ptpay) Ptpay,claimFormNo  From ( Select distinct 'PBL' " & _
                             "Type,Pbilldetl.Bmc_Slno Slno,Pbilldetl.Bmd_Date InvDate," & _
                             "Nvl(Bdn_Qty,0) Qty, Meddesc.Itc_Drgcode Itemdesc,Meddesc.It_Code Itemcode," & _
                             " Decode(Pbillmast.Bmc_Cacr,'R',(Decode(Nvl(Pbillmast.Sc_Code,'-')," & _
                             "'-',Nvl(Pbilldetl.Bdn_Amount,0), Decode(Nvl(Pbilldetl.Rpc_Scheme,'N')" & _
                             ",'N',0, (Nvl(Pbilldetl.Bdn_Amount,0))-(Nvl(Pbilldetl.Rpn_Copayment,0))))),0)" & _
                             " Net, Decode(Pbillmast.Bmc_Cacr,'R',(Decode(Nvl(Pbillmast.Sc_Code,'-'),'-',0, " & _
                             "Decode(Nvl(Pbilldetl.Rpc_Scheme,'N'),'N',(Nvl(Pbilldetl.Bdn_Amount,0))," & _
                             "(Nvl(Pbilldetl.Rpn_Copayment,0)))))) Ptpay, Doctor.Doc_Regno Doc_Moh," & _
                             "Nvl(Bdn_Loose,0) Loose,Meddesc.Itc_Eclaimtype Eclaimtype,Meddesc.Itc_Alias " & _
                             "Seralias,Meddesc.Itc_Desc Servdesc,Doctor.Doc_Name, " & _
                             "(pbillmast.Bmc_Insclame)claimFormNo " & _
                             "From Pbillmast,Pbilldetl,Meddesc,Doctor Where " & _
                             "Pbillmast.Bmc_Slno = Pbilldetl.Bmc_Slno And " & _
                             "Pbillmast.Do_Code = Doctor.Do_Code And Pbilldetl.It_Code = Meddesc.It_Code " & _
                             "And Nvl(Pbillmast.Bmc_Cancel,'N') = 'N' And Nvl(Pbilldetl.Bdc_Cancel,'N') = " & _
                             "'N' And Pbillmast.Bmc_Slno = ? And Pbilldetl.it_code = ? Union All" & _
                             " Select 'PBL' Type,Pbilldetl.Bmc_Slno Slno," & _
                             "Pbilldetl.Bmd_Date InvDate,Nvl(Mrn_Qty,0) * -1 Qty," & _
                             " Meddesc.Itc_Drgcode Itemdesc,Meddesc.It_Code Itemcode, " & _
                             "Decode(Mretmast.Mrc_Cacr,'R',(Decode(Nvl(Pbillmast.Sc_Code,'-'),'-',Nvl(Mretdetl.Mrn_Amount,0)- " & _
                             "Nvl(Mretdetl.Mrn_Disamt,0)," & _
                             "Decode(Nvl(Mretdetl.Rpc_Scheme,'N'),'N',0,(Nvl(Mretdetl.Mrn_Amount,0)-Nvl(Mretdetl.Mrn_Disamt,0))- " & _
                             "(Nvl(Mretdetl.Rpn_Rtcopayment,0))))),0) " & _
                             "* -1 Net, Decode(Mretmast.Mrc_Cacr,'R',(Decode(Nvl(Pbillmast.Sc_Code,'-'),'-',0," & _
                             "Decode(Nvl(Mretdetl.Rpc_Scheme,'N'),'N', " & _
                             "(Nvl(Mretdetl.Mrn_Amount,0)-Nvl(Mretdetl.Mrn_Disamt,0)),(Nvl(Mretdetl.Rpn_Rtcopayment,0)))))) * -1 Ptpay, " & _
                             "Doctor.Doc_Regno Doc_Moh,Nvl(Bdn_Loose,0) Loose,Meddesc.Itc_Eclaimtype Eclaimtype,Meddesc.Itc_Alias Seralias,Meddesc.Itc_Desc Servdesc,Doctor.Doc_Name, " & _
                             "(pbillmast.Bmc_Insclame)claimFormNo From Pbillmast,Pbilldetl,Mretdetl,Mretmast,Meddesc,Doctor Where Pbillmast.Bmc_Slno = Pbilldetl.Bmc_Slno And " & _
                             "Pbilldetl.Bmc_Slno = Mretdetl.Bmc_Slno And " & _
                             "Pbilldetl.It_Code = Mretdetl.It_Code And " & _
                             "Pbilldetl.Itc_Docno = Mretdetl.Itc_Docno And " & _
                             "Pbilldetl.Itc_Doctype = Mretdetl.Itc_Doctype And " & _
                             "Pbilldetl.Itc_Slno = Mretdetl.Itc_Slno And " & _
                             "Mretdetl.Mrc_Slno = Mretmast.Mrc_Slno And " & _
                             "Pbillmast.Do_Code = Doctor.Do_Code And " & _
                             "Mretdetl.It_Code = Meddesc.It_Code And " & _
                             "Nvl(Mretmast.Mrc_Cancel,'N') = 'N' And " & _
                             "Nvl(Mretdetl.Mrc_Cancel,'N') = 'N' And " & _
                             "Nvl(Pbillmast.Bmc_Cancel,'N') = 'N' And " & _
                             "Nvl(Pbilldetl.Bdc_Cancel,'N') = 'N' And Pbilldetl.Bmc_Slno = ? And Mretdetl.it_code = ? ) Group By Type,Slno,InvDate,Itemdesc,Itemcode," & _
                             "Doc_Moh,Eclaimtype,Seralias" & _
                             ",Servdesc,Doc_Name,  claimFormNo  Having Sum(Net) <> 0"
                    ' The Clear above removed the activity values, so only these four item-code
                    ' values are bound.
                    OleDbCmd.Parameters.AddWithValue("BillSlno", If(_dto.BillSlno, ""))
                    OleDbCmd.Parameters.AddWithValue("ItemCode", If(_dto.ItemCode, ""))
                    OleDbCmd.Parameters.AddWithValue("BillSlno", If(_dto.BillSlno, ""))
                    OleDbCmd.Parameters.AddWithValue("ItemCode", If(_dto.ItemCode, ""))

                Else

                    OleDbCmd.Parameters.Clear()
                    ' This SQL has the same text as the summary fallback above and runs directly
                    ' when ActivityId is empty or Nothing.
                    strSQL = "Select Type,Slno,InvDate,Sum(Qty) Qty,Itemdesc" & _
                             ",Itemcode,Sum(Net) Net,Doc_Moh,Sum(Loose) Loose" & _
                             ",Eclaimtype,Seralias,initcap(Servdesc)Servdesc,Doc_Name" & _
                             ",Sum(Ptpay) Ptpay,claimFormNo  From ( Select distinct 'PBL' " & _
                             "Type,Pbilldetl.Bmc_Slno Slno,Pbilldetl.Bmd_Date InvDate," & _
                             "Nvl(Bdn_Qty,0) Qty, Meddesc.Itc_Drgcode Itemdesc,Meddesc.It_Code Itemcode," & _
                             " Decode(Pbillmast.Bmc_Cacr,'R',(Decode(Nvl(Pbillmast.Sc_Code,'-')," & _
                             "'-',Nvl(Pbilldetl.Bdn_Amount,0), Decode(Nvl(Pbilldetl.Rpc_Scheme,'N')" & _
                             ",'N',0, (Nvl(Pbilldetl.Bdn_Amount,0))-(Nvl(Pbilldetl.Rpn_Copayment,0))))),0)" & _
                             " Net, Decode(Pbillmast.Bmc_Cacr,'R',(Decode(Nvl(Pbillmast.Sc_Code,'-'),'-',0, " & _
                             "Decode(Nvl(Pbilldetl.Rpc_Scheme,'N'),'N',(Nvl(Pbilldetl.Bdn_Amount,0))," & _
                             "(Nvl(Pbilldetl.Rpn_Copayment,0)))))) Ptpay, Doctor.Doc_Regno Doc_Moh," & _
                             "Nvl(Bdn_Loose,0) Loose,Meddesc.Itc_Eclaimtype Eclaimtype,Meddesc.Itc_Alias " & _
                             "Seralias,Meddesc.Itc_Desc Servdesc,Doctor.Doc_Name, " & _
                             "(pbillmast.Bmc_Insclame)claimFormNo " & _
                             "From Pbillmast,Pbilldetl,Meddesc,Doctor Where " & _
                             "Pbillmast.Bmc_Slno = Pbilldetl.Bmc_Slno And " & _
                             "Pbillmast.Do_Code = Doctor.Do_Code And Pbilldetl.It_Code = Meddesc.It_Code " & _
                             "And Nvl(Pbillmast.Bmc_Cancel,'N') = 'N' And Nvl(Pbilldetl.Bdc_Cancel,'N') = " & _
                             "'N' And Pbillmast.Bmc_Slno = ? And Pbilldetl.it_code = ? Union All" & _
                             " Select 'PBL' Type,Pbilldetl.Bmc_Slno Slno," & _
                             "Pbilldetl.Bmd_Date InvDate,Nvl(Mrn_Qty,0) * -1 Qty," & _
                             " Meddesc.Itc_Drgcode Itemdesc,Meddesc.It_Code Itemcode, " & _
                             "Decode(Mretmast.Mrc_Cacr,'R',(Decode(Nvl(Pbillmast.Sc_Code,'-'),'-',Nvl(Mretdetl.Mrn_Amount,0)- " & _
                             "Nvl(Mretdetl.Mrn_Disamt,0)," & _
                             "Decode(Nvl(Mretdetl.Rpc_Scheme,'N'),'N',0,(Nvl(Mretdetl.Mrn_Amount,0)-Nvl(Mretdetl.Mrn_Disamt,0))- " & _
                             "(Nvl(Mretdetl.Rpn_Rtcopayment,0))))),0) " & _
                             "* -1 Net, Decode(Mretmast.Mrc_Cacr,'R',(Decode(Nvl(Pbillmast.Sc_Code,'-'),'-',0," & _
                             "Decode(Nvl(Mretdetl.Rpc_Scheme,'N'),'N', " & _
                             "(Nvl(Mretdetl.Mrn_Amount,0)-Nvl(Mretdetl.Mrn_Disamt,0)),(Nvl(Mretdetl.Rpn_Rtcopayment,0)))))) * -1 Ptpay, " & _
                             "Doctor.Doc_Regno Doc_Moh,Nvl(Bdn_Loose,0) Loose,Meddesc.Itc_Eclaimtype Eclaimtype,Meddesc.Itc_Alias Seralias,Meddesc.Itc_Desc Servdesc,Doctor.Doc_Name, " & _
                             "(pbillmast.Bmc_Insclame)claimFormNo From Pbillmast,Pbilldetl,Mretdetl,Mretmast,Meddesc,Doctor Where Pbillmast.Bmc_Slno = Pbilldetl.Bmc_Slno And " & _
                             "Pbilldetl.Bmc_Slno = Mretdetl.Bmc_Slno And " & _
                             "Pbilldetl.It_Code = Mretdetl.It_Code And " & _
                             "Pbilldetl.Itc_Docno = Mretdetl.Itc_Docno And " & _
                             "Pbilldetl.Itc_Doctype = Mretdetl.Itc_Doctype And " & _
                             "Pbilldetl.Itc_Slno = Mretdetl.Itc_Slno And " & _
                             "Mretdetl.Mrc_Slno = Mretmast.Mrc_Slno And " & _
                             "Pbillmast.Do_Code = Doctor.Do_Code And " & _
                             "Mretdetl.It_Code = Meddesc.It_Code And " & _
                             "Nvl(Mretmast.Mrc_Cancel,'N') = 'N' And " & _
                             "Nvl(Mretdetl.Mrc_Cancel,'N') = 'N' And " & _
                             "Nvl(Pbillmast.Bmc_Cancel,'N') = 'N' And " & _
                             "Nvl(Pbilldetl.Bdc_Cancel,'N') = 'N' And Pbilldetl.Bmc_Slno = ? And Mretdetl.it_code = ? ) Group By Type,Slno,InvDate,Itemdesc,Itemcode," & _
                             "Doc_Moh,Eclaimtype,Seralias" & _
                             ",Servdesc,Doc_Name,  claimFormNo  Having Sum(Net) <> 0"
                    ' These are bound in the same order as the ? marks: sale bill, sale item,
                    ' return bill, return item.
                    OleDbCmd.Parameters.AddWithValue("BillSlno", If(_dto.BillSlno, ""))
                    OleDbCmd.Parameters.AddWithValue("ItemCode", If(_dto.ItemCode, ""))
                    OleDbCmd.Parameters.AddWithValue("BillSlno", If(_dto.BillSlno, ""))
                    OleDbCmd.Parameters.AddWithValue("ItemCode", If(_dto.ItemCode, ""))
                End If

            End If
            ' Every path that has not already returned arrives here holding one of the item-code
            ' queries and its four parameters.
            OleDbCmd.Connection = OleDbCon
            OleDbCmd.CommandText = strSQL
            Using odr As OleDb.OleDbDataReader = OleDbCmd.ExecuteReader
                ' In a fallback path, dt already has matching column names and no rows, so Load
                ' adds the fallback rows under the same columns.
                dt.Load(odr)
            End Using
            ' An item-code query that finds nothing returns the empty table here, not Nothing.
            OleDbCon.Close()
            Return dt


        Catch ex As Exception
            ' Logs the class name, the method name, the exception message and the request's
            ' RawUrl, and passes the exception itself to SaveTextToFile.
            ObjAppSettings.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & _
                                   " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , " & _
                                   "Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Failure reaches the caller only as Nothing; no exception is rethrown.
            Return Nothing
        Finally
            ' This runs after every Return, including the early ones, so the command and
            ' connection are disposed even when a query throws before Close is reached.
            OleDbCmd.Dispose()
            OleDbCon.Dispose()

        End Try

    End Function

End Class
