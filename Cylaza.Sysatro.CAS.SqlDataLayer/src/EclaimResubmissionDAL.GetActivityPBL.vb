' Reads one bill's item lines from an Oracle database over OleDb for an e-claim resubmission and
' returns them as a DataTable. The split flag and whether an activity id is present choose one of
' four query paths. On the two activity paths, an activity id search runs first, and a drug code
' search runs only if it finds nothing. Every query stacks billed lines with negated return lines,
' then groups and sums them per item so that a return cancels what it reverses. The connection is
' opened for each call and disposed in Finally, and errors are logged through AppSettings.
Imports Cylaza.Sysatro.CAS.Core
Imports System.Data.OleDb
Imports System.Web
Imports System.IO

Partial Public Class EclaimResubmissionDAL
    ''' <summary>
    ''' Returns one bill's pharmacy lines for an e-claim resubmission, with returns netted off
    ''' each line. Only lines whose summed Net is not zero come back. Nothing means the query
    ''' failed; an empty table means nothing matched.
    ''' </summary>
    Public Function GetActivityPBL(ByVal _dto As EclaimResubmissionDto) As DataTable
        ' Created before Try so that the Catch block can still log through it when reading
        ' settings or opening the connection fails.
        Dim _appset As New AppSettings
        ' Declared outside Try so that Finally can dispose it on every path. Its connection string
        ' is set only inside Try.
        Dim lConn As New OleDbConnection
        ' One command object serves both queries of a branch. Its text and parameters are replaced
        ' rather than a new command being built, so each Clear before new values are added
        ' matters.
        Dim lCmd As New OleDbCommand
        ' This is the table returned to the caller. Its columns are the outer select's aliases,
        ' Type through claimFormNo, in select order, so renaming an alias renames the column the
        ' caller sees.
        Dim lDt As New DataTable
        ' Holds whichever SQL text the chosen branch builds. In the activity branches, the drug
        ' code text overwrites the activity text before the shared execution reads it.
        Dim strSql As String = ""
        Dim StrINcr As String
        StrINcr = ""
        Try
            ' The clinical user is stored in the class member sClinicalUser before any query runs.
            ' Because this is inside Try, a failure here skips every query and goes to Catch.
            sClinicalUser = _appset.GetClinicalUser
            ' The connection string is read from AppSettings on each call. Nothing about the
            ' connection is kept between calls.
            lConn.ConnectionString = _appset.GetConnectionString
            ' Opened once and reused by both queries of a branch, so at most two queries run per
            ' call.
            lConn.Open()
            ' Only the exact value "Y" picks the queries that can take the registration number
            ' from the referring doctor. Any other value, Nothing included, uses the billing
            ' doctor's number.
            If _dto.split = "Y" Then
                ' In VB a Nothing string compares equal to "", so a missing ActivityId skips
                ' the activity search and goes straight to the drug code search.
                If _dto.ActivityId <> "" Then
                    ' The inner query stacks billed lines and their returns, and the outer query
                    ' groups them per item, bill line date and doctor and adds them up. Net on a
                    ' billed line depends on Bmc_Cacr, Sc_Code and Rpc_Scheme. With Cacr 'R',
                    ' Sc_Code set, scheme 'Y', amount 100 and copayment 20, Net is 80 and Ptpay is
                    ' 20. With no Sc_Code, amount 100 gives Net 100 and Ptpay 0. With Sc_Code set
                    ' and scheme 'N', Net is 0 and Ptpay is 100. Any Cacr other than 'R' adds 0 to
                    ' Net.
                    strSql = "Select Type,Slno,InvDate,Sum(Qty) Qty,Itemdesc,Itemcode,Sum(Net) Net,Doc_Moh,Sum(Loose) Loose,Eclaimtype,Seralias,initcap(Servdesc)Servdesc,Doc_Name,Sum(Ptpay) Ptpay,claimFormNo From ( " & _
                             "Select distinct 'PBL' Type,Pbilldetl.Bmc_Slno Slno,Pbilldetl.Bmd_Date InvDate,Nvl(Bdn_Qty,0) Qty, " & _
                             "Meddesc.Itc_Drgcode Itemdesc,Meddesc.It_Code Itemcode, " & _
                             "Decode(Pbillmast.Bmc_Cacr,'R',(Decode(Nvl(Pbillmast.Sc_Code,'-'),'-',Nvl(Pbilldetl.Bdn_Amount,0), " & _
                             "Decode(Nvl(Pbilldetl.Rpc_Scheme,'N'),'N',0,(Nvl(Pbilldetl.Bdn_Amount,0))-(Nvl(Pbilldetl.Rpn_Copayment,0))))),0) Net, " & _
                             "Decode(Pbillmast.Bmc_Cacr,'R',(Decode(Nvl(Pbillmast.Sc_Code,'-'),'-',0, " & _
                             "Decode(Nvl(Pbilldetl.Rpc_Scheme,'N'),'N',(Nvl(Pbilldetl.Bdn_Amount,0)),(Nvl(Pbilldetl.Rpn_Copayment,0)))))) Ptpay, " & _
                             "Decode(Nvl(Pbillmast.Bmc_Eclaimrefdocode,'N'), " & _
                             "'N',Doctor.Doc_Regno,Refdoctor.Doc_Regno) Doc_Moh,Nvl(Bdn_Loose,0) Loose,Meddesc.Itc_Eclaimtype Eclaimtype,Meddesc.Itc_Alias Seralias,Meddesc.Itc_Desc Servdesc,Doctor.Doc_Name, " & _
                             " (pbillmast.Bmc_Insclame)claimFormNo" & _
                             " From Pbillmast,Pbilldetl,Meddesc,Doctor,Refdoctor " & _
                             "Where Pbillmast.Bmc_Slno = Pbilldetl.Bmc_Slno And " & _
                             "Pbillmast.Do_Code = Doctor.Do_Code And " & _
                             "Pbillmast.Bmc_Eclaimrefdocode = Refdoctor.Do_Code(+) And " & _
                             "Pbilldetl.It_Code = Meddesc.It_Code And " & _
                             "Nvl(Pbillmast.Bmc_Cancel,'N') = 'N' And " & _
                             "Nvl(Pbilldetl.Bdc_Cancel,'N') = 'N' And " & _
                             "Pbillmast.Bmc_Slno = ? And " & _
                             "Pbilldetl.bdc_activityid =? " & _
                             "Union All Select 'PBL' Type,Pbilldetl.Bmc_Slno Slno,Pbilldetl.Bmd_Date InvDate," & _
                             "Nvl(Mrn_Qty,0) * -1 Qty, Meddesc.Itc_Drgcode Itemdesc,Meddesc.It_Code Itemcode, " & _
                             "Decode(Mretmast.Mrc_Cacr,'R',(Decode(Nvl(Pbillmast.Sc_Code,'-'),'-',Nvl(Mretdetl.Mrn_Amount,0)- Nvl(Mretdetl.Mrn_Disamt,0)," & _
                             "Decode(Nvl(Mretdetl.Rpc_Scheme,'N'),'N',0,(Nvl(Mretdetl.Mrn_Amount,0)-Nvl(Mretdetl.Mrn_Disamt,0))- (Nvl(Mretdetl.Rpn_Rtcopayment,0))))),0) * -1 Net, " & _
                             "Decode(Mretmast.Mrc_Cacr,'R',(Decode(Nvl(Pbillmast.Sc_Code,'-'),'-',0,Decode(Nvl(Mretdetl.Rpc_Scheme,'N'),'N', " & _
                             "(Nvl(Mretdetl.Mrn_Amount,0)-Nvl(Mretdetl.Mrn_Disamt,0)),(Nvl(Mretdetl.Rpn_Rtcopayment,0)))))) * -1 Ptpay, " & _
                             "Decode(Nvl(Pbillmast.Bmc_Eclaimrefdocode,'N'), " & _
                             "'N',Doctor.Doc_Regno,Refdoctor.Doc_Regno) Doc_Moh,Nvl(Bdn_Loose,0) Loose,Meddesc.Itc_Eclaimtype Eclaimtype,Meddesc.Itc_Alias Seralias,Meddesc.Itc_Desc Servdesc,Doctor.Doc_Name," & _
                             " (pbillmast.Bmc_Insclame)claimFormNo" & _
                             " From Pbillmast,Pbilldetl,Mretdetl,Mretmast,Meddesc,Doctor,Refdoctor " & _
                             "Where Pbillmast.Bmc_Slno = Pbilldetl.Bmc_Slno And " & _
                             "Pbilldetl.Bmc_Slno = Mretdetl.Bmc_Slno And " & _
                             "Pbilldetl.It_Code = Mretdetl.It_Code And " & _
                             "Pbilldetl.Itc_Docno = Mretdetl.Itc_Docno And " & _
                             "Pbilldetl.Itc_Doctype = Mretdetl.Itc_Doctype And " & _
                             "Pbilldetl.Itc_Slno = Mretdetl.Itc_Slno And " & _
                             "Mretdetl.Mrc_Slno = Mretmast.Mrc_Slno And " & _
                             "Pbillmast.Do_Code = Doctor.Do_Code And " & _
                             "Pbillmast.Bmc_Eclaimrefdocode = Refdoctor.Do_Code(+) And " & _
                             "Mretdetl.It_Code = Meddesc.It_Code And " & _
                             "Nvl(Mretmast.Mrc_Cancel,'N') = 'N' And " & _
                             "Nvl(Mretdetl.Mrc_Cancel,'N') = 'N' And " & _
                             "Nvl(Pbillmast.Bmc_Cancel,'N') = 'N' And " & _
                             "Nvl(Pbilldetl.Bdc_Cancel,'N') = 'N' And " & _
                             "Pbilldetl.Bmc_Slno = ? And " & _
                             "Pbilldetl.bdc_activityid  =? " & _
                             ") Group By Type,Slno,InvDate,Itemdesc,Itemcode,Doc_Moh,Eclaimtype,Seralias,Servdesc,Doc_Name, " & _
                             " claimFormNo " & _
                             " Having Sum(Net) <> 0"
                    ' OleDb binds "?" by position, not by name. The four values must follow
                    ' the placeholders in order: bill number and activity id for billed rows,
                    ' then the same pair for return rows.
                    lCmd.Parameters.Clear()
                    ' If(..., "") keeps a Nothing property from reaching the provider as the
                    ' parameter value.
                    lCmd.Parameters.AddWithValue("?", If(_dto.BillSlno, ""))
                    ' Fills Pbilldetl.bdc_activityid in the billed half, so only bill lines tagged
                    ' with this activity are read.
                    lCmd.Parameters.AddWithValue("?", If(_dto.ActivityId, ""))
                    ' The second pair feeds the return half. A return row is tied to one bill line
                    ' by bill number, item code, Itc_Docno, Itc_Doctype and Itc_Slno, and its
                    ' amounts are negated. An amount of 30, a discount of 5 and a return copayment
                    ' of 6 under a scheme give Net -19 and Ptpay -6.
                    lCmd.Parameters.AddWithValue("?", If(_dto.BillSlno, ""))
                    ' Netting example: billed Net 80, Ptpay 20 and Qty 10, with that return of Qty
                    ' 3, group to Net 61, Ptpay 14 and Qty 7. If returns cancel the whole Net, for
                    ' example 80 and -80, the group sums to 0 and is dropped. Return rows are
                    ' chosen through the billed line's activity id, not through a column of the
                    ' return tables.
                    lCmd.Parameters.AddWithValue("?", If(_dto.ActivityId, ""))
                    ' This branch runs its first query here rather than at the shared execution,
                    ' because the drug code query must run only when this result is empty.
                    lCmd.Connection = lConn
                    ' Doc_Moh in this text follows Bmc_Eclaimrefdocode. An empty value becomes 'N'
                    ' and picks Doctor.Doc_Regno. A code picks Refdoctor.Doc_Regno through the
                    ' outer join, which yields a null Doc_Moh when no Refdoctor row matches that
                    ' code.
                    lCmd.CommandText = strSql
                    ' Load copies the column schema even when no rows come back. A later Load
                    ' into lDt then adds rows to that same table.
                    Using lDr As OleDbDataReader = lCmd.ExecuteReader()
                        ' Using closes the reader even if Load throws, so the command can be given
                        ' new text and parameters for the fallback query on the same connection.
                        lDt.Load(lDr)
                    End Using
                    ' A match by activity id wins outright. The drug code search below runs
                    ' only when this one found nothing.
                    If lDt.Rows.Count > 0 Then
                        ' Closing here frees the connection before the early return. Finally still
                        ' runs afterwards and disposes it.
                        lConn.Close()
                        ' The caller gets the activity rows alone, with no drug code rows
                        ' alongside them.
                        Return lDt
                    End If
                    'Drugcode based
                    strSql = "Select Type,Slno,InvDate,Sum(Qty) Qty,Itemdesc,Itemcode,Sum(Net) Net,Doc_Moh,Sum(Loose) Loose,Eclaimtype,Seralias,initcap(Servdesc)Servdesc,Doc_Name,Sum(Ptpay) Ptpay,claimFormNo From ( " & _
                          "Select distinct 'PBL' Type,Pbilldetl.Bmc_Slno Slno,Pbilldetl.Bmd_Date InvDate,Nvl(Bdn_Qty,0) Qty, " & _
                          "Meddesc.Itc_Drgcode Itemdesc,Meddesc.It_Code Itemcode, " & _
                          "Decode(Pbillmast.Bmc_Cacr,'R',(Decode(Nvl(Pbillmast.Sc_Code,'-'),'-',Nvl(Pbilldetl.Bdn_Amount,0), " & _
                          "Decode(Nvl(Pbilldetl.Rpc_Scheme,'N'),'N',0,(Nvl(Pbilldetl.Bdn_Amount,0))-(Nvl(Pbilldetl.Rpn_Copayment,0))))),0) Net, " & _
                          "Decode(Pbillmast.Bmc_Cacr,'R',(Decode(Nvl(Pbillmast.Sc_Code,'-'),'-',0, " & _
                          "Decode(Nvl(Pbilldetl.Rpc_Scheme,'N'),'N',(Nvl(Pbilldetl.Bdn_Amount,0)),(Nvl(Pbilldetl.Rpn_Copayment,0)))))) Ptpay, " & _
                          "Decode(Nvl(Pbillmast.Bmc_Eclaimrefdocode,'N'), " & _
                          "'N',Doctor.Doc_Regno,Refdoctor.Doc_Regno) Doc_Moh,Nvl(Bdn_Loose,0) Loose,Meddesc.Itc_Eclaimtype Eclaimtype,Meddesc.Itc_Alias Seralias,Meddesc.Itc_Desc Servdesc,Doctor.Doc_Name, " & _
                          " (pbillmast.Bmc_Insclame)claimFormNo" & _
                          " From Pbillmast,Pbilldetl,Meddesc,Doctor,Refdoctor " & _
                          "Where Pbillmast.Bmc_Slno = Pbilldetl.Bmc_Slno And " & _
                          "Pbillmast.Do_Code = Doctor.Do_Code And " & _
                          "Pbillmast.Bmc_Eclaimrefdocode = Refdoctor.Do_Code(+) And " & _
                          "Pbilldetl.It_Code = Meddesc.It_Code And " & _
                          "Nvl(Pbillmast.Bmc_Cancel,'N') = 'N' And " & _
                          "Nvl(Pbilldetl.Bdc_Cancel,'N') = 'N' And " & _
                          "Pbillmast.Bmc_Slno = ? And " & _
                          "Pbilldetl.Bdc_drgcode=? " & _
                          "Union All Select 'PBL' Type,Pbilldetl.Bmc_Slno Slno,Pbilldetl.Bmd_Date InvDate," & _
                          "Nvl(Mrn_Qty,0) * -1 Qty, Meddesc.Itc_Drgcode Itemdesc,Meddesc.It_Code Itemcode, " & _
                          "Decode(Mretmast.Mrc_Cacr,'R',(Decode(Nvl(Pbillmast.Sc_Code,'-'),'-',Nvl(Mretdetl.Mrn_Amount,0)- Nvl(Mretdetl.Mrn_Disamt,0)," & _
                          "Decode(Nvl(Mretdetl.Rpc_Scheme,'N'),'N',0,(Nvl(Mretdetl.Mrn_Amount,0)-Nvl(Mretdetl.Mrn_Disamt,0))- (Nvl(Mretdetl.Rpn_Rtcopayment,0))))),0) * -1 Net, " & _
                          "Decode(Mretmast.Mrc_Cacr,'R',(Decode(Nvl(Pbillmast.Sc_Code,'-'),'-',0,Decode(Nvl(Mretdetl.Rpc_Scheme,'N'),'N', " & _
                          "(Nvl(Mretdetl.Mrn_Amount,0)-Nvl(Mretdetl.Mrn_Disamt,0)),(Nvl(Mretdetl.Rpn_Rtcopayment,0)))))) * -1 Ptpay, " & _
                          "Decode(Nvl(Pbillmast.Bmc_Eclaimrefdocode,'N'), " & _
                          "'N',Doctor.Doc_Regno,Refdoctor.Doc_Regno) Doc_Moh,Nvl(Bdn_Loose,0) Loose,Meddesc.Itc_Eclaimtype Eclaimtype,Meddesc.Itc_Alias Seralias,Meddesc.Itc_Desc Servdesc,Doctor.Doc_Name," & _
                          " (pbillmast.Bmc_Insclame)claimFormNo" & _
                          " From Pbillmast,Pbilldetl,Mretdetl,Mretmast,Meddesc,Doctor,Refdoctor " & _
                          "Where Pbillmast.Bmc_Slno = Pbilldetl.Bmc_Slno And " & _
                          "Pbilldetl.Bmc_Slno = Mretdetl.Bmc_Slno And " & _
                          "Pbilldetl.It_Code = Mretdetl.It_Code And " & _
                          "Pbilldetl.Itc_Docno = Mretdetl.Itc_Docno And " & _
                          "Pbilldetl.Itc_Doctype = Mretdetl.Itc_Doctype And " & _
                          "Pbilldetl.Itc_Slno = Mretdetl.Itc_Slno And " & _
                          "Mretdetl.Mrc_Slno = Mretmast.Mrc_Slno And " & _
                          "Pbillmast.Do_Code = Doctor.Do_Code And " & _
                          "Pbillmast.Bmc_Eclaimrefdocode = Refdoctor.Do_Code(+) And " & _
                          "Mretdetl.It_Code = Meddesc.It_Code And " & _
                          "Nvl(Mretmast.Mrc_Cancel,'N') = 'N' And " & _
                          "Nvl(Mretdetl.Mrc_Cancel,'N') = 'N' And " & _
                          "Nvl(Pbillmast.Bmc_Cancel,'N') = 'N' And " & _
                          "Nvl(Pbilldetl.Bdc_Cancel,'N') = 'N' And " & _
                          "Pbilldetl.Bmc_Slno = ? And " & _
                          "Mretdetl.Mrc_Drgcode=? " & _
                          ") Group By Type,Slno,InvDate,Itemdesc,Itemcode,Doc_Moh,Eclaimtype,Seralias,Servdesc,Doc_Name, " & _
                          " claimFormNo " & _
                          " Having Sum(Net) <> 0"
                    ' The fallback matches CptCode against Bdc_drgcode on billed rows and
                    ' Mrc_Drgcode on return rows. Both pairs must stay in placeholder order.
                    ' This branch only builds the command; the shared execution after the If
                    ' blocks runs it.
                    lCmd.Parameters.Clear()
                    ' After the activity query the collection held four values, so the Clear just
                    ' before this line keeps these from becoming the fifth to eighth positional
                    ' values.
                    lCmd.Parameters.AddWithValue("?", If(_dto.BillSlno, ""))
                    ' CptCode is compared with Pbilldetl.Bdc_drgcode, the code stored on the bill
                    ' line, not with Meddesc.Itc_Drgcode, which the query only returns as
                    ' Itemdesc.
                    lCmd.Parameters.AddWithValue("?", If(_dto.CptCode, ""))
                    ' The bill number again, for the return half. That half filters on
                    ' Pbilldetl.Bmc_Slno, which the join makes equal to the return's own Bmc_Slno.
                    lCmd.Parameters.AddWithValue("?", If(_dto.BillSlno, ""))
                    ' The return half tests CptCode against Mretdetl.Mrc_Drgcode on its own. Which
                    ' returns are netted therefore depends on the return's code, not on the billed
                    ' line's Bdc_drgcode.
                    lCmd.Parameters.AddWithValue("?", If(_dto.CptCode, ""))
                Else
                    ' With no activity id, the drug code search is the only search, with the
                    ' same referring-doctor rule as above.
                    strSql = "Select Type,Slno,InvDate,Sum(Qty) Qty,Itemdesc,Itemcode,Sum(Net) Net,Doc_Moh,Sum(Loose) Loose,Eclaimtype,Seralias,initcap(Servdesc)Servdesc,Doc_Name,Sum(Ptpay) Ptpay,claimFormNo From ( " & _
                          "Select distinct 'PBL' Type,Pbilldetl.Bmc_Slno Slno,Pbilldetl.Bmd_Date InvDate,Nvl(Bdn_Qty,0) Qty, " & _
                          "Meddesc.Itc_Drgcode Itemdesc,Meddesc.It_Code Itemcode, " & _
                          "Decode(Pbillmast.Bmc_Cacr,'R',(Decode(Nvl(Pbillmast.Sc_Code,'-'),'-',Nvl(Pbilldetl.Bdn_Amount,0), " & _
                          "Decode(Nvl(Pbilldetl.Rpc_Scheme,'N'),'N',0,(Nvl(Pbilldetl.Bdn_Amount,0))-(Nvl(Pbilldetl.Rpn_Copayment,0))))),0) Net, " & _
                          "Decode(Pbillmast.Bmc_Cacr,'R',(Decode(Nvl(Pbillmast.Sc_Code,'-'),'-',0, " & _
                          "Decode(Nvl(Pbilldetl.Rpc_Scheme,'N'),'N',(Nvl(Pbilldetl.Bdn_Amount,0)),(Nvl(Pbilldetl.Rpn_Copayment,0)))))) Ptpay, " & _
                          "Decode(Nvl(Pbillmast.Bmc_Eclaimrefdocode,'N'), " & _
                          "'N',Doctor.Doc_Regno,Refdoctor.Doc_Regno) Doc_Moh,Nvl(Bdn_Loose,0) Loose,Meddesc.Itc_Eclaimtype Eclaimtype,Meddesc.Itc_Alias Seralias,Meddesc.Itc_Desc Servdesc,Doctor.Doc_Name, " & _
                          " (pbillmast.Bmc_Insclame)claimFormNo" & _
                          " From Pbillmast,Pbilldetl,Meddesc,Doctor,Refdoctor " & _
                          "Where Pbillmast.Bmc_Slno = Pbilldetl.Bmc_Slno And " & _
                          "Pbillmast.Do_Code = Doctor.Do_Code And " & _
                          "Pbillmast.Bmc_Eclaimrefdocode = Refdoctor.Do_Code(+) And " & _
                          "Pbilldetl.It_Code = Meddesc.It_Code And " & _
                          "Nvl(Pbillmast.Bmc_Cancel,'N') = 'N' And " & _
                          "Nvl(Pbilldetl.Bdc_Cancel,'N') = 'N' And " & _
                          "Pbillmast.Bmc_Slno = ? And " & _
                          "Pbilldetl.Bdc_drgcode=? " & _
                          "Union All Select 'PBL' Type,Pbilldetl.Bmc_Slno Slno,Pbilldetl.Bmd_Date InvDate," & _
                          "Nvl(Mrn_Qty,0) * -1 Qty, Meddesc.Itc_Drgcode Itemdesc,Meddesc.It_Code Itemcode, " & _
                          "Decode(Mretmast.Mrc_Cacr,'R',(Decode(Nvl(Pbillmast.Sc_Code,'-'),'-',Nvl(Mretdetl.Mrn_Amount,0)- Nvl(Mretdetl.Mrn_Disamt,0)," & _
                          "Decode(Nvl(Mretdetl.Rpc_Scheme,'N'),'N',0,(Nvl(Mretdetl.Mrn_Amount,0)-Nvl(Mretdetl.Mrn_Disamt,0))- (Nvl(Mretdetl.Rpn_Rtcopayment,0))))),0) * -1 Net, " & _
                          "Decode(Mretmast.Mrc_Cacr,'R',(Decode(Nvl(Pbillmast.Sc_Code,'-'),'-',0,Decode(Nvl(Mretdetl.Rpc_Scheme,'N'),'N', " & _
                          "(Nvl(Mretdetl.Mrn_Amount,0)-Nvl(Mretdetl.Mrn_Disamt,0)),(Nvl(Mretdetl.Rpn_Rtcopayment,0)))))) * -1 Ptpay, " & _
                          "Decode(Nvl(Pbillmast.Bmc_Eclaimrefdocode,'N'), " & _
                          "'N',Doctor.Doc_Regno,Refdoctor.Doc_Regno) Doc_Moh,Nvl(Bdn_Loose,0) Loose,Meddesc.Itc_Eclaimtype Eclaimtype,Meddesc.Itc_Alias Seralias,Meddesc.Itc_Desc Servdesc,Doctor.Doc_Name," & _
                          " (pbillmast.Bmc_Insclame)claimFormNo" & _
                          " From Pbillmast,Pbilldetl,Mretdetl,Mretmast,Meddesc,Doctor,Refdoctor " & _
                          "Where Pbillmast.Bmc_Slno = Pbilldetl.Bmc_Slno And " & _
                          "Pbilldetl.Bmc_Slno = Mretdetl.Bmc_Slno And " & _
                          "Pbilldetl.It_Code = Mretdetl.It_Code And " & _
                          "Pbilldetl.Itc_Docno = Mretdetl.Itc_Docno And " & _
                          "Pbilldetl.Itc_Doctype = Mretdetl.Itc_Doctype And " & _
                          "Pbilldetl.Itc_Slno = Mretdetl.Itc_Slno And " & _
                          "Mretdetl.Mrc_Slno = Mretmast.Mrc_Slno And " & _
                          "Pbillmast.Do_Code = Doctor.Do_Code And " & _
                          "Pbillmast.Bmc_Eclaimrefdocode = Refdoctor.Do_Code(+) And " & _
                          "Mretdetl.It_Code = Meddesc.It_Code And " & _
                          "Nvl(Mretmast.Mrc_Cancel,'N') = 'N' And " & _
                          "Nvl(Mretdetl.Mrc_Cancel,'N') = 'N' And " & _
                          "Nvl(Pbillmast.Bmc_Cancel,'N') = 'N' And " & _
                          "Nvl(Pbilldetl.Bdc_Cancel,'N') = 'N' And " & _
                          "Pbilldetl.Bmc_Slno = ? And " & _
                          "Mretdetl.Mrc_Drgcode=? " & _
                          ") Group By Type,Slno,InvDate,Itemdesc,Itemcode,Doc_Moh,Eclaimtype,Seralias,Servdesc,Doc_Name, " & _
                          " claimFormNo " & _
                          " Having Sum(Net) <> 0"
                    ' Nothing has been added to the command on this path yet, so Clear leaves it
                    ' empty either way.
                    lCmd.Parameters.Clear()
                    ' With no activity id, this single query decides the whole result, and an
                    ' empty table here is the final answer.
                    lCmd.Parameters.AddWithValue("?", If(_dto.BillSlno, ""))
                    ' Oracle treats an empty string as null, and a comparison with null is never
                    ' true. A missing CptCode, sent as "", therefore matches no row and yields an
                    ' empty table, not Nothing.
                    lCmd.Parameters.AddWithValue("?", If(_dto.CptCode, ""))
                    ' Nvl(flag,'N') = 'N' on the bill master, bill line, return master and return
                    ' line leaves out cancelled rows. A null flag counts as not cancelled, and any
                    ' other value excludes the row.
                    lCmd.Parameters.AddWithValue("?", If(_dto.BillSlno, ""))
                    ' Ptpay uses Decode without a default, so a line whose Bmc_Cacr is not 'R'
                    ' gets a null Ptpay. Sum skips nulls, and a group made only of such lines
                    ' reports a null Ptpay.
                    lCmd.Parameters.AddWithValue("?", If(_dto.CptCode, ""))
                End If
            Else
                ' Non-split path: Doc_Moh is always the billing doctor's Doc_Regno, and
                ' Refdoctor is not joined. Otherwise the search order matches the split path.
                If _dto.ActivityId <> "" Then
                    ' Same Net, Ptpay, return-netting and Having rules as the split activity
                    ' query. The only differences are the Refdoctor join and Doc_Moh.
                    strSql = "Select Type,Slno,InvDate,Sum(Qty) Qty,Itemdesc,Itemcode,Sum(Net) Net,Doc_Moh,Sum(Loose) Loose,Eclaimtype,Seralias,initcap(Servdesc)Servdesc,Doc_Name,Sum(Ptpay) Ptpay,claimFormNo " & _
                          " From ( " & _
                          "Select distinct 'PBL' Type,Pbilldetl.Bmc_Slno Slno,Pbilldetl.Bmd_Date InvDate,Nvl(Bdn_Qty,0) Qty, " & _
                          "Meddesc.Itc_Drgcode Itemdesc,Meddesc.It_Code Itemcode, " & _
                          "Decode(Pbillmast.Bmc_Cacr,'R',(Decode(Nvl(Pbillmast.Sc_Code,'-'),'-',Nvl(Pbilldetl.Bdn_Amount,0), " & _
                          "Decode(Nvl(Pbilldetl.Rpc_Scheme,'N'),'N',0, " & _
                          "(Nvl(Pbilldetl.Bdn_Amount,0))-(Nvl(Pbilldetl.Rpn_Copayment,0))))),0) Net, " & _
                          "Decode(Pbillmast.Bmc_Cacr,'R',(Decode(Nvl(Pbillmast.Sc_Code,'-'),'-',0, " & _
                          "Decode(Nvl(Pbilldetl.Rpc_Scheme,'N'),'N',(Nvl(Pbilldetl.Bdn_Amount,0)),(Nvl(Pbilldetl.Rpn_Copayment,0)))))) Ptpay, " & _
                          "Doctor.Doc_Regno Doc_Moh,Nvl(Bdn_Loose,0) Loose,Meddesc.Itc_Eclaimtype Eclaimtype,Meddesc.Itc_Alias Seralias,Meddesc.Itc_Desc Servdesc,Doctor.Doc_Name," & _
                          " (pbillmast.Bmc_Insclame)claimFormNo" & _
                          " From Pbillmast,Pbilldetl,Meddesc,Doctor " & _
                          "Where Pbillmast.Bmc_Slno = Pbilldetl.Bmc_Slno And " & _
                          "Pbillmast.Do_Code = Doctor.Do_Code And " & _
                          "Pbilldetl.It_Code = Meddesc.It_Code And " & _
                          "Nvl(Pbillmast.Bmc_Cancel,'N') = 'N' And " & _
                          "Nvl(Pbilldetl.Bdc_Cancel,'N') = 'N' And " & _
                          "Pbillmast.Bmc_Slno = ? And " & _
                          "Pbilldetl.bdc_activityid =? " & _
                          "Union All Select 'PBL' Type,Pbilldetl.Bmc_Slno Slno,Pbilldetl.Bmd_Date InvDate," & _
                          "Nvl(Mrn_Qty,0) * -1 Qty, Meddesc.Itc_Drgcode Itemdesc,Meddesc.It_Code Itemcode, " & _
                          "Decode(Mretmast.Mrc_Cacr,'R',(Decode(Nvl(Pbillmast.Sc_Code,'-'),'-',Nvl(Mretdetl.Mrn_Amount,0)- Nvl(Mretdetl.Mrn_Disamt,0)," & _
                          "Decode(Nvl(Mretdetl.Rpc_Scheme,'N'),'N',0,(Nvl(Mretdetl.Mrn_Amount,0)-Nvl(Mretdetl.Mrn_Disamt,0))- (Nvl(Mretdetl.Rpn_Rtcopayment,0))))),0) * -1 Net, " & _
                          "Decode(Mretmast.Mrc_Cacr,'R',(Decode(Nvl(Pbillmast.Sc_Code,'-'),'-',0,Decode(Nvl(Mretdetl.Rpc_Scheme,'N'),'N', " & _
                          "(Nvl(Mretdetl.Mrn_Amount,0)-Nvl(Mretdetl.Mrn_Disamt,0)),(Nvl(Mretdetl.Rpn_Rtcopayment,0)))))) * -1 Ptpay, " & _
                          "Doctor.Doc_Regno Doc_Moh,Nvl(Bdn_Loose,0) Loose,Meddesc.Itc_Eclaimtype Eclaimtype,Meddesc.Itc_Alias Seralias,Meddesc.Itc_Desc Servdesc,Doctor.Doc_Name," & _
                          " (pbillmast.Bmc_Insclame)claimFormNo" & _
                          " From Pbillmast,Pbilldetl,Mretdetl,Mretmast,Meddesc,Doctor " & _
                          "Where Pbillmast.Bmc_Slno = Pbilldetl.Bmc_Slno And " & _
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
                          "Pbilldetl.Bmc_Slno = ? And " & _
                          "Pbilldetl.bdc_activityid =? " & _
                          ") Group By Type,Slno,InvDate,Itemdesc,Itemcode,Doc_Moh,Eclaimtype,Seralias,Servdesc,Doc_Name, " & _
                          " claimFormNo " & _
                          " Having Sum(Net) <> 0"
                    ' Placeholder order is bill number, activity id, bill number, activity id,
                    ' as in the split path.
                    lCmd.Parameters.Clear()
                    ' This bill number binds to Pbillmast.Bmc_Slno in the billed half, so only
                    ' that one bill is read.
                    lCmd.Parameters.AddWithValue("?", If(_dto.BillSlno, ""))
                    ' An activity id made only of spaces is not equal to "" in VB, so it takes
                    ' this path and is compared exactly as given.
                    lCmd.Parameters.AddWithValue("?", If(_dto.ActivityId, ""))
                    ' The return half's bill filter. Its join on Itc_Docno, Itc_Doctype and
                    ' Itc_Slno ties each return to a single bill line of this bill.
                    lCmd.Parameters.AddWithValue("?", If(_dto.BillSlno, ""))
                    ' Both halves select InvDate from the bill line's Bmd_Date. A return therefore
                    ' groups with the sale it reverses, and its own date plays no part.
                    lCmd.Parameters.AddWithValue("?", If(_dto.ActivityId, ""))
                    ' Connection and text are set here, as in the split path, because this query
                    ' must run before the fallback decision.
                    lCmd.Connection = lConn
                    ' Refdoctor is not in this join, so a bill's referring doctor code has no
                    ' effect on any column of this query.
                    lCmd.CommandText = strSql
                    ' If this throws, Catch logs it and the method returns Nothing, even though
                    ' the drug code search never ran.
                    Using lDr As OleDbDataReader = lCmd.ExecuteReader()
                        ' Servdesc comes back through initcap in the outer select, so 'ORAL SYRUP'
                        ' reads 'Oral Syrup', while grouping still uses the raw value.
                        lDt.Load(lDr)
                    End Using
                    ' A non-empty activity result returns here. An empty one leaves only the
                    ' schema in lDt for the drug code query to fill.
                    If lDt.Rows.Count > 0 Then
                        ' The connection is closed before returning, as in the split path. Finally
                        ' disposes it afterwards.
                        lConn.Close()
                        ' Both searches produce the same columns, so the table itself does not
                        ' show which search produced these rows.
                        Return lDt
                    End If
                    'Drugcode based
                    strSql = "Select Type,Slno,InvDate,Sum(Qty) Qty,Itemdesc,Itemcode,Sum(Net) Net,Doc_Moh,Sum(Loose) Loose,Eclaimtype,Seralias,initcap(Servdesc)Servdesc,Doc_Name,Sum(Ptpay) Ptpay,claimFormNo " & _
                          " From ( " & _
                          "Select distinct 'PBL' Type,Pbilldetl.Bmc_Slno Slno,Pbilldetl.Bmd_Date InvDate,Nvl(Bdn_Qty,0) Qty, " & _
                          "Meddesc.Itc_Drgcode Itemdesc,Meddesc.It_Code Itemcode, " & _
                          "Decode(Pbillmast.Bmc_Cacr,'R',(Decode(Nvl(Pbillmast.Sc_Code,'-'),'-',Nvl(Pbilldetl.Bdn_Amount,0), " & _
                          "Decode(Nvl(Pbilldetl.Rpc_Scheme,'N'),'N',0, " & _
                          "(Nvl(Pbilldetl.Bdn_Amount,0))-(Nvl(Pbilldetl.Rpn_Copayment,0))))),0) Net, " & _
                          "Decode(Pbillmast.Bmc_Cacr,'R',(Decode(Nvl(Pbillmast.Sc_Code,'-'),'-',0, " & _
                          "Decode(Nvl(Pbilldetl.Rpc_Scheme,'N'),'N',(Nvl(Pbilldetl.Bdn_Amount,0)),(Nvl(Pbilldetl.Rpn_Copayment,0)))))) Ptpay, " & _
                          "Doctor.Doc_Regno Doc_Moh,Nvl(Bdn_Loose,0) Loose,Meddesc.Itc_Eclaimtype Eclaimtype,Meddesc.Itc_Alias Seralias,Meddesc.Itc_Desc Servdesc,Doctor.Doc_Name," & _
                          " (pbillmast.Bmc_Insclame)claimFormNo" & _
                          " From Pbillmast,Pbilldetl,Meddesc,Doctor " & _
                          "Where Pbillmast.Bmc_Slno = Pbilldetl.Bmc_Slno And " & _
                          "Pbillmast.Do_Code = Doctor.Do_Code And " & _
                          "Pbilldetl.It_Code = Meddesc.It_Code And " & _
                          "Nvl(Pbillmast.Bmc_Cancel,'N') = 'N' And " & _
                          "Nvl(Pbilldetl.Bdc_Cancel,'N') = 'N' And " & _
                          "Pbillmast.Bmc_Slno = ? And " & _
                          "Pbilldetl.Bdc_drgcode=? " & _
                          "Union All Select 'PBL' Type,Pbilldetl.Bmc_Slno Slno,Pbilldetl.Bmd_Date InvDate," & _
                          "Nvl(Mrn_Qty,0) * -1 Qty, Meddesc.Itc_Drgcode Itemdesc,Meddesc.It_Code Itemcode, " & _
                          "Decode(Mretmast.Mrc_Cacr,'R',(Decode(Nvl(Pbillmast.Sc_Code,'-'),'-',Nvl(Mretdetl.Mrn_Amount,0)- Nvl(Mretdetl.Mrn_Disamt,0)," & _
                          "Decode(Nvl(Mretdetl.Rpc_Scheme,'N'),'N',0,(Nvl(Mretdetl.Mrn_Amount,0)-Nvl(Mretdetl.Mrn_Disamt,0))- (Nvl(Mretdetl.Rpn_Rtcopayment,0))))),0) * -1 Net, " & _
                          "Decode(Mretmast.Mrc_Cacr,'R',(Decode(Nvl(Pbillmast.Sc_Code,'-'),'-',0,Decode(Nvl(Mretdetl.Rpc_Scheme,'N'),'N', " & _
                          "(Nvl(Mretdetl.Mrn_Amount,0)-Nvl(Mretdetl.Mrn_Disamt,0)),(Nvl(Mretdetl.Rpn_Rtcopayment,0)))))) * -1 Ptpay, " & _
                          "Doctor.Doc_Regno Doc_Moh,Nvl(Bdn_Loose,0) Loose,Meddesc.Itc_Eclaimtype Eclaimtype,Meddesc.Itc_Alias Seralias,Meddesc.Itc_Desc Servdesc,Doctor.Doc_Name," & _
                          " (pbillmast.Bmc_Insclame)claimFormNo" & _
                          " From Pbillmast,Pbilldetl,Mretdetl,Mretmast,Meddesc,Doctor " & _
                          "Where Pbillmast.Bmc_Slno = Pbilldetl.Bmc_Slno And " & _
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
                          "Pbilldetl.Bmc_Slno = ? And " & _
                          "Mretdetl.Mrc_Drgcode=? " & _
                          ") Group By Type,Slno,InvDate,Itemdesc,Itemcode,Doc_Moh,Eclaimtype,Seralias,Servdesc,Doc_Name, " & _
                          " claimFormNo " & _
                          " Having Sum(Net) <> 0"
                    ' Bill number and CptCode, twice, in placeholder order. Execution happens
                    ' after the If blocks.
                    lCmd.Parameters.Clear()
                    ' Billed half bill number. Pbillmast and Pbilldetl are joined on Bmc_Slno, so
                    ' filtering on either side selects the same lines.
                    lCmd.Parameters.AddWithValue("?", If(_dto.BillSlno, ""))
                    ' This query has no bdc_activityid filter, so a line that matches by drug code
                    ' comes back even if it carries some other activity id.
                    lCmd.Parameters.AddWithValue("?", If(_dto.CptCode, ""))
                    ' The second bill number feeds Pbilldetl.Bmc_Slno in the return half.
                    lCmd.Parameters.AddWithValue("?", If(_dto.BillSlno, ""))
                    ' CptCode binds to Mretdetl.Mrc_Drgcode for the return half.
                    lCmd.Parameters.AddWithValue("?", If(_dto.CptCode, ""))
                Else
                    ' Non-split with no activity id: a drug code search on the billing doctor
                    ' only.
                    strSql = "Select Type,Slno,InvDate,Sum(Qty) Qty,Itemdesc,Itemcode,Sum(Net) Net,Doc_Moh,Sum(Loose) Loose,Eclaimtype,Seralias,initcap(Servdesc)Servdesc,Doc_Name,Sum(Ptpay) Ptpay,claimFormNo " & _
                        " From ( " & _
                        "Select distinct 'PBL' Type,Pbilldetl.Bmc_Slno Slno,Pbilldetl.Bmd_Date InvDate,Nvl(Bdn_Qty,0) Qty, " & _
                        "Meddesc.Itc_Drgcode Itemdesc,Meddesc.It_Code Itemcode, " & _
                        "Decode(Pbillmast.Bmc_Cacr,'R',(Decode(Nvl(Pbillmast.Sc_Code,'-'),'-',Nvl(Pbilldetl.Bdn_Amount,0), " & _
                        "Decode(Nvl(Pbilldetl.Rpc_Scheme,'N'),'N',0, " & _
                        "(Nvl(Pbilldetl.Bdn_Amount,0))-(Nvl(Pbilldetl.Rpn_Copayment,0))))),0) Net, " & _
                        "Decode(Pbillmast.Bmc_Cacr,'R',(Decode(Nvl(Pbillmast.Sc_Code,'-'),'-',0, " & _
                        "Decode(Nvl(Pbilldetl.Rpc_Scheme,'N'),'N',(Nvl(Pbilldetl.Bdn_Amount,0)),(Nvl(Pbilldetl.Rpn_Copayment,0)))))) Ptpay, " & _
                        "Doctor.Doc_Regno Doc_Moh,Nvl(Bdn_Loose,0) Loose,Meddesc.Itc_Eclaimtype Eclaimtype,Meddesc.Itc_Alias Seralias,Meddesc.Itc_Desc Servdesc,Doctor.Doc_Name," & _
                        " (pbillmast.Bmc_Insclame)claimFormNo" & _
                        " From Pbillmast,Pbilldetl,Meddesc,Doctor " & _
                        "Where Pbillmast.Bmc_Slno = Pbilldetl.Bmc_Slno And " & _
                        "Pbillmast.Do_Code = Doctor.Do_Code And " & _
                        "Pbilldetl.It_Code = Meddesc.It_Code And " & _
                        "Nvl(Pbillmast.Bmc_Cancel,'N') = 'N' And " & _
                        "Nvl(Pbilldetl.Bdc_Cancel,'N') = 'N' And " & _
                        "Pbillmast.Bmc_Slno = ? And " & _
                        "Pbilldetl.Bdc_drgcode=? " & _
                        "Union All Select 'PBL' Type,Pbilldetl.Bmc_Slno Slno,Pbilldetl.Bmd_Date InvDate," & _
                        "Nvl(Mrn_Qty,0) * -1 Qty, Meddesc.Itc_Drgcode Itemdesc,Meddesc.It_Code Itemcode, " & _
                        "Decode(Mretmast.Mrc_Cacr,'R',(Decode(Nvl(Pbillmast.Sc_Code,'-'),'-',Nvl(Mretdetl.Mrn_Amount,0)- Nvl(Mretdetl.Mrn_Disamt,0)," & _
                        "Decode(Nvl(Mretdetl.Rpc_Scheme,'N'),'N',0,(Nvl(Mretdetl.Mrn_Amount,0)-Nvl(Mretdetl.Mrn_Disamt,0))- (Nvl(Mretdetl.Rpn_Rtcopayment,0))))),0) * -1 Net, " & _
                        "Decode(Mretmast.Mrc_Cacr,'R',(Decode(Nvl(Pbillmast.Sc_Code,'-'),'-',0,Decode(Nvl(Mretdetl.Rpc_Scheme,'N'),'N', " & _
                        "(Nvl(Mretdetl.Mrn_Amount,0)-Nvl(Mretdetl.Mrn_Disamt,0)),(Nvl(Mretdetl.Rpn_Rtcopayment,0)))))) * -1 Ptpay, " & _
                        "Doctor.Doc_Regno Doc_Moh,Nvl(Bdn_Loose,0) Loose,Meddesc.Itc_Eclaimtype Eclaimtype,Meddesc.Itc_Alias Seralias,Meddesc.Itc_Desc Servdesc,Doctor.Doc_Name," & _
                        " (pbillmast.Bmc_Insclame)claimFormNo" & _
                        " From Pbillmast,Pbilldetl,Mretdetl,Mretmast,Meddesc,Doctor " & _
                        "Where Pbillmast.Bmc_Slno = Pbilldetl.Bmc_Slno And " & _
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
                        "Pbilldetl.Bmc_Slno = ? And " & _
                        "Mretdetl.Mrc_Drgcode=? " & _
                        ") Group By Type,Slno,InvDate,Itemdesc,Itemcode,Doc_Moh,Eclaimtype,Seralias,Servdesc,Doc_Name, " & _
                        " claimFormNo " & _
                        " Having Sum(Net) <> 0"
                    ' Same positional order as every other drug code branch.
                    lCmd.Parameters.Clear()
                    ' This path never reads ActivityId. Only BillSlno and CptCode shape the
                    ' result.
                    lCmd.Parameters.AddWithValue("?", If(_dto.BillSlno, ""))
                    ' Two bill lines with the same item, bill line date and doctor fold into one
                    ' row whose Qty and Net are summed. For example, Net 40 and Net 60 become 100.
                    lCmd.Parameters.AddWithValue("?", If(_dto.CptCode, ""))
                    ' Bill number for the return half's Pbilldetl.Bmc_Slno filter.
                    lCmd.Parameters.AddWithValue("?", If(_dto.BillSlno, ""))
                    ' CptCode for the return half's Mretdetl.Mrc_Drgcode filter.
                    lCmd.Parameters.AddWithValue("?", If(_dto.CptCode, ""))
                End If
            End If
            ' Every drug code branch reaches this point with only the text and parameters set.
            ' Connection and CommandText are assigned here so one execution serves all four.
            lCmd.Connection = lConn
            ' strSql here always holds drug code text, because each activity branch has either
            ' returned already or replaced its text.
            lCmd.CommandText = strSql
            ' Where an empty activity search ran first, these rows go into the table that
            ' already holds its schema.
            Using lDr As OleDbDataReader = lCmd.ExecuteReader()
                ' When the activity query ran first and found nothing, lDt has zero rows, so the
                ' table ends up holding only drug code rows.
                lDt.Load(lDr)
            End Using
            ' The connection is closed before returning. Finally still disposes both objects
            ' on every path, including errors.
            lConn.Close()
            ' A table with columns but no rows is returned when no group has a nonzero Net. This
            ' path never returns Nothing.
            Return lDt
        Catch ex As Exception
            ' The log line reads HttpContext.Current.Request, so this method expects to run
            ' inside an ASP.NET request.
            _appset.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & _
                                  " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & _
                                  " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & _
                                  " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Callers must check for Nothing separately from an empty table. Any failure, from
            ' opening the connection to loading rows, ends here.
            Return Nothing
        Finally
            ' Disposing here releases the command and connection on success, early return and
            ' error alike.
            lCmd.Dispose()
            ' The command is disposed before the connection it uses. Dispose on an already closed
            ' connection only releases it.
            lConn.Dispose()
        End Try
    End Function

End Class
