' Reads billing data for e-claim resubmission over OLE DB, using Oracle SQL (Nvl, Decode, initcap,
' (+) outer joins), and returns each result as a DataSet holding one table. GetProcedureDetailsPBL
' nets a bill's item lines against their matching return lines and groups them per item, choosing
' one of four query texts from the split flag and whether PdCode is empty. GetIpcBillAmount
' fetches the amounts and insurance identifiers of one discharge bill, appending join and filter
' clauses according to the Multi app setting, the DTO's Hosmulti and TopUp flags and the tpain
' argument. Both methods refresh the class-level sClinicalUser and take their connection string
' from AppSettings. Both bind positional ? parameters in the same order the placeholders appear,
' and on any exception they log through AppSettings.SaveTextToFile and return Nothing.
Imports System.Data
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports System.Configuration
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Core.EclaimResubmissionDto
Imports System.Web

Partial Public Class EclaimResubmissionDAL

	''' <summary>
	''' Returns one row per bill item, with quantity, Net and Ptpay already netted against returns.
	''' The split flag decides whether the practitioner number may come from the e-claim referring
	''' doctor. A non-empty PdCode narrows the rows to items whose Itc_Drgcode equals CptCode; the
	''' branch tests PdCode, but the bound filter value is CptCode.
	''' </summary>
	Public Function GetProcedureDetailsPBL(ByVal _dto As EclaimResubmissionDto) As DataSet

        ' One AppSettings instance supplies the clinical user, the connection string and, in the
        ' Catch block, the error log.
        Dim oAppsettings As New AppSettings

        Dim sQuery As String = ""
        ' The connection and command are created before Try so that Finally can dispose them even
        ' when Open or a query step throws.
        Dim oConnection As OleDbConnection = New OleDbConnection
        Dim oCommand As OleDbCommand = New OleDbCommand
        Dim sPrevUser As String = ""
        Dim oDt As DataTable = New DataTable
        ' The loaded table is the only table added here, so callers read the result at Tables(0).
        Dim oDs As DataSet = New DataSet

        Try
            ' Assigns the class-level sClinicalUser on every call; nothing else in this method
            ' reads it.
            sClinicalUser = oAppsettings.GetClinicalUser()

            oConnection.ConnectionString = oAppsettings.GetConnectionString()
            ' The connection is opened before any query text is chosen, so a connection failure
            ' goes straight to the Catch block and the method returns Nothing.
            oConnection.Open()

            '--------- TRANSACTIONS ----------\\
            If _dto.split = "Y" Then
                ' With split "Y", Doc_Moh is the referring doctor's Doc_Regno when
                ' Bmc_Eclaimrefdocode is set, and the bill doctor's otherwise. Refdoctor is
                ' outer-joined with (+) so bills without a referring doctor still match. A PdCode
                ' of Nothing compares equal to "" in Visual Basic, so it also takes this
                ' unfiltered branch.
                If _dto.PdCode = "" Then

                    '------ BLOCK ONE ------\\
                    '--PROCEDURES FROM PACKAGE

                    sQuery = "Select Type,Slno,InvDate,Sum(Qty) Qty,Itemdesc,Itemcode,Sum(Net) Net," & _
                             "Doc_Moh,Sum(Loose) Loose,Eclaimtype,Seralias,initcap(Servdesc)Servdesc,Doc_Name,Sum(Ptpay) Ptpay,claimFormNo From " & _
                             "( Select distinct 'PBL' Type,Pbilldetl.Bmc_Slno Slno,Pbilldetl.Bmd_Date InvDate,Nvl(Bdn_Qty,0) Qty, " & _
                             "Meddesc.Itc_Drgcode Itemdesc,Meddesc.It_Code Itemcode, " & _
                             "Decode(Pbillmast.Bmc_Cacr,'R',(Decode(Nvl(Pbillmast.Sc_Code,'-'),'-',Nvl(Pbilldetl.Bdn_Amount,0), " & _
                             "Decode(Nvl(Pbilldetl.Rpc_Scheme,'N'),'N',0,(Nvl(Pbilldetl.Bdn_Amount,0))-(Nvl(Pbilldetl.Rpn_Copayment,0))))),0) Net, " & _
                             "Decode(Pbillmast.Bmc_Cacr,'R',(Decode(Nvl(Pbillmast.Sc_Code,'-'),'-',0, " & _
                             "Decode(Nvl(Pbilldetl.Rpc_Scheme,'N'),'N',(Nvl(Pbilldetl.Bdn_Amount,0)),(Nvl(Pbilldetl.Rpn_Copayment,0)))))) Ptpay, " & _
                             "Decode(Nvl(Pbillmast.Bmc_Eclaimrefdocode,'N'), 'N',Doctor.Doc_Regno,Refdoctor.Doc_Regno) Doc_Moh,Nvl(Bdn_Loose,0) Loose," & _
                             "Meddesc.Itc_Eclaimtype Eclaimtype,Meddesc.Itc_Alias Seralias,Meddesc.Itc_Desc Servdesc,Doctor.Doc_Name, " & _
                             " (pbillmast.Bmc_Insclame)claimFormNo " & _
                             "From Pbillmast,Pbilldetl,Meddesc,Doctor,Refdoctor Where Pbillmast.Bmc_Slno = Pbilldetl.Bmc_Slno " & _
                             "And Pbillmast.Do_Code = Doctor.Do_Code And Pbillmast.Bmc_Eclaimrefdocode = Refdoctor.Do_Code(+) And " & _
                             "Pbilldetl.It_Code = Meddesc.It_Code And Nvl(Pbillmast.Bmc_Cancel,'N') = 'N' And Nvl(Pbilldetl.Bdc_Cancel,'N') = 'N' And " & _
                             "Pbillmast.Bmc_Slno = ? Union All Select 'PBL' Type,Pbilldetl.Bmc_Slno Slno," & _
                             "Pbilldetl.Bmd_Date InvDate,Nvl(Mrn_Qty,0) * -1 Qty, Meddesc.Itc_Drgcode Itemdesc,Meddesc.It_Code Itemcode, " & _
                             "Decode(Mretmast.Mrc_Cacr,'R',(Decode(Nvl(Pbillmast.Sc_Code,'-'),'-',Nvl(Mretdetl.Mrn_Amount,0)- " & _
                             "Nvl(Mretdetl.Mrn_Disamt,0),Decode(Nvl(Mretdetl.Rpc_Scheme,'N'),'N',0,(Nvl(Mretdetl.Mrn_Amount,0)-Nvl(Mretdetl.Mrn_Disamt,0))- " & _
                             "(Nvl(Mretdetl.Rpn_Rtcopayment,0))))),0) * -1 Net, " & _
                             "Decode(Mretmast.Mrc_Cacr,'R',(Decode(Nvl(Pbillmast.Sc_Code,'-'),'-',0,Decode(Nvl(Mretdetl.Rpc_Scheme,'N'),'N', " & _
                             "(Nvl(Mretdetl.Mrn_Amount,0)-Nvl(Mretdetl.Mrn_Disamt,0)),(Nvl(Mretdetl.Rpn_Rtcopayment,0)))))) * -1 Ptpay, " & _
                             "Decode(Nvl(Pbillmast.Bmc_Eclaimrefdocode,'N'), 'N',Doctor.Doc_Regno,Refdoctor.Doc_Regno) Doc_Moh,Nvl(Bdn_Loose,0) Loose," & _
                             "Meddesc.Itc_Eclaimtype Eclaimtype,Meddesc.Itc_Alias Seralias,Meddesc.Itc_Desc Servdesc,Doctor.Doc_Name, " & _
                             "(pbillmast.Bmc_Insclame)claimFormNo From Pbillmast,Pbilldetl,Mretdetl,Mretmast,Meddesc,Doctor,Refdoctor Where " & _
                             "Pbillmast.Bmc_Slno = Pbilldetl.Bmc_Slno And Pbilldetl.Bmc_Slno = Mretdetl.Bmc_Slno And Pbilldetl.It_Code = Mretdetl.It_Code " & _
                             "And Pbilldetl.Itc_Docno = Mretdetl.Itc_Docno And Pbilldetl.Itc_Doctype = Mretdetl.Itc_Doctype " & _
                             "And Pbilldetl.Itc_Slno = Mretdetl.Itc_Slno And Mretdetl.Mrc_Slno = Mretmast.Mrc_Slno And " & _
                             "Pbillmast.Do_Code = Doctor.Do_Code And Pbillmast.Bmc_Eclaimrefdocode = Refdoctor.Do_Code(+) " & _
                             "And Mretdetl.It_Code = Meddesc.It_Code And Nvl(Mretmast.Mrc_Cancel,'N') = 'N' And Nvl(Mretdetl.Mrc_Cancel,'N') = 'N' " & _
                             "And Nvl(Pbillmast.Bmc_Cancel,'N') = 'N' And Nvl(Pbilldetl.Bdc_Cancel,'N') = 'N' And Pbilldetl.Bmc_Slno = ? ) " & _
                             "Group By Type,Slno,InvDate,Itemdesc,Itemcode,Doc_Moh,Eclaimtype,Seralias,Servdesc,Doc_Name, " & _
                             " claimFormNo  Having Sum(Net) <> 0"
                    ' The inner query unions the bill's detail lines with return lines matched on
                    ' bill number, It_Code, Itc_Docno, Itc_Doctype and Itc_Slno, negating each
                    ' return's Qty, Net and Ptpay. Returns keep the bill line's Bmd_Date, so they
                    ' land in the same group as the line they reverse. Having Sum(Net) <> 0 drops
                    ' items that net to zero. Example: 2 units billed at Net 80 and 1 returned at
                    ' Net -40 give Qty 1 and Net 40, while returning both gives Net 0 and no row.
                    oCommand.Parameters.AddWithValue("?", If(_dto.Billno, ""))
                    ' OLE DB binds ? by position, not by name, so Billno is added once per
                    ' Bmc_Slno placeholder, bill side first. A Nothing Billno is sent as an empty
                    ' string.
                    oCommand.Parameters.AddWithValue("?", If(_dto.Billno, ""))

                ElseIf Not _dto.PdCode = "" Then

                    '----BLOCK TWO ------\\
                    '---PROCEDURES BY NON PACKAGE
                    sQuery = "Select Type,Slno,InvDate,Sum(Qty) Qty,Itemdesc,Itemcode,Sum(Net) Net," & _
                             "Doc_Moh,Sum(Loose) Loose,Eclaimtype,Seralias,initcap(Servdesc)Servdesc,Doc_Name,Sum(Ptpay) Ptpay,claimFormNo From " & _
                             "( Select distinct 'PBL' Type,Pbilldetl.Bmc_Slno Slno,Pbilldetl.Bmd_Date InvDate,Nvl(Bdn_Qty,0) Qty, " & _
                             "Meddesc.Itc_Drgcode Itemdesc,Meddesc.It_Code Itemcode, " & _
                             "Decode(Pbillmast.Bmc_Cacr,'R',(Decode(Nvl(Pbillmast.Sc_Code,'-'),'-',Nvl(Pbilldetl.Bdn_Amount,0), " & _
                             "Decode(Nvl(Pbilldetl.Rpc_Scheme,'N'),'N',0,(Nvl(Pbilldetl.Bdn_Amount,0))-(Nvl(Pbilldetl.Rpn_Copayment,0))))),0) Net, " & _
                             "Decode(Pbillmast.Bmc_Cacr,'R',(Decode(Nvl(Pbillmast.Sc_Code,'-'),'-',0, " & _
                             "Decode(Nvl(Pbilldetl.Rpc_Scheme,'N'),'N',(Nvl(Pbilldetl.Bdn_Amount,0)),(Nvl(Pbilldetl.Rpn_Copayment,0)))))) Ptpay, " & _
                             "Decode(Nvl(Pbillmast.Bmc_Eclaimrefdocode,'N'), 'N',Doctor.Doc_Regno,Refdoctor.Doc_Regno) Doc_Moh,Nvl(Bdn_Loose,0) Loose," & _
                             "Meddesc.Itc_Eclaimtype Eclaimtype,Meddesc.Itc_Alias Seralias,Meddesc.Itc_Desc Servdesc,Doctor.Doc_Name, " & _
                             " (pbillmast.Bmc_Insclame)claimFormNo " & _
                             "From Pbillmast,Pbilldetl,Meddesc,Doctor,Refdoctor Where Pbillmast.Bmc_Slno = Pbilldetl.Bmc_Slno " & _
                             "And Pbillmast.Do_Code = Doctor.Do_Code And Pbillmast.Bmc_Eclaimrefdocode = Refdoctor.Do_Code(+) And " & _
                             "Pbilldetl.It_Code = Meddesc.It_Code And Nvl(Pbillmast.Bmc_Cancel,'N') = 'N' And " & _
                             "Nvl(Pbilldetl.Bdc_Cancel,'N') = 'N' And " & _
                             "Pbillmast.Bmc_Slno = ? And Meddesc.Itc_Drgcode = ? Union All " & _
                             "Select 'PBL' Type,Pbilldetl.Bmc_Slno Slno," & _
                             "Pbilldetl.Bmd_Date InvDate,Nvl(Mrn_Qty,0) * -1 Qty, Meddesc.Itc_Drgcode Itemdesc,Meddesc.It_Code Itemcode, " & _
                             "Decode(Mretmast.Mrc_Cacr,'R',(Decode(Nvl(Pbillmast.Sc_Code,'-'),'-',Nvl(Mretdetl.Mrn_Amount,0)- " & _
                             "Nvl(Mretdetl.Mrn_Disamt,0),Decode(Nvl(Mretdetl.Rpc_Scheme,'N'),'N',0,(Nvl(Mretdetl.Mrn_Amount,0)-Nvl(Mretdetl.Mrn_Disamt,0))- " & _
                             "(Nvl(Mretdetl.Rpn_Rtcopayment,0))))),0) * -1 Net, " & _
                             "Decode(Mretmast.Mrc_Cacr,'R',(Decode(Nvl(Pbillmast.Sc_Code,'-'),'-',0,Decode(Nvl(Mretdetl.Rpc_Scheme,'N'),'N', " & _
                             "(Nvl(Mretdetl.Mrn_Amount,0)-Nvl(Mretdetl.Mrn_Disamt,0)),(Nvl(Mretdetl.Rpn_Rtcopayment,0)))))) * -1 Ptpay, " & _
                             "Decode(Nvl(Pbillmast.Bmc_Eclaimrefdocode,'N'), 'N',Doctor.Doc_Regno,Refdoctor.Doc_Regno) Doc_Moh,Nvl(Bdn_Loose,0) Loose," & _
                             "Meddesc.Itc_Eclaimtype Eclaimtype,Meddesc.Itc_Alias Seralias,Meddesc.Itc_Desc Servdesc,Doctor.Doc_Name, " & _
                             "(pbillmast.Bmc_Insclame)claimFormNo From Pbillmast,Pbilldetl,Mretdetl,Mretmast,Meddesc,Doctor,Refdoctor Where " & _
                             "Pbillmast.Bmc_Slno = Pbilldetl.Bmc_Slno And Pbilldetl.Bmc_Slno = Mretdetl.Bmc_Slno And Pbilldetl.It_Code = Mretdetl.It_Code " & _
                             "And Pbilldetl.Itc_Docno = Mretdetl.Itc_Docno And Pbilldetl.Itc_Doctype = Mretdetl.Itc_Doctype " & _
                             "And Pbilldetl.Itc_Slno = Mretdetl.Itc_Slno And Mretdetl.Mrc_Slno = Mretmast.Mrc_Slno And " & _
                             "Pbillmast.Do_Code = Doctor.Do_Code And Pbillmast.Bmc_Eclaimrefdocode = Refdoctor.Do_Code(+) " & _
                             "And Mretdetl.It_Code = Meddesc.It_Code And Nvl(Mretmast.Mrc_Cancel,'N') = 'N' And Nvl(Mretdetl.Mrc_Cancel,'N') = 'N' " & _
                             "And Nvl(Pbillmast.Bmc_Cancel,'N') = 'N' And " & _
                             "Nvl(Pbilldetl.Bdc_Cancel,'N') = 'N' And Pbilldetl.Bmc_Slno = ? And " & _
                             "Meddesc.Itc_Drgcode = ? ) " & _
                             "Group By Type,Slno,InvDate,Itemdesc,Itemcode,Doc_Moh,Eclaimtype,Seralias,Servdesc,Doc_Name, " & _
                             " claimFormNo  Having Sum(Net) <> 0"
                    ' Four placeholders in text order: bill number and item code for the bill
                    ' side, then the same pair for the return side. Reordering these calls would
                    ' compare a bill number against Itc_Drgcode.
                    oCommand.Parameters.AddWithValue("?", If(_dto.Billno, ""))
                    ' The item filter is bound from CptCode; PdCode only selects this branch.
                    oCommand.Parameters.AddWithValue("?", If(_dto.CptCode, ""))
                    oCommand.Parameters.AddWithValue("?", If(_dto.Billno, ""))
                    oCommand.Parameters.AddWithValue("?", If(_dto.CptCode, ""))
                End If

            Else

                ' Without split "Y" (including split Nothing), Doc_Moh is always the bill doctor's
                ' Doc_Regno and Refdoctor is not joined; the netting and grouping match the split
                ' branch.
                If _dto.PdCode = "" Then

                    '------ BLOCK ONE ------\\
                    '--PROCEDURES FROM PACKAGE

                    sQuery = "Select Type,Slno,InvDate,Sum(Qty) Qty,Itemdesc,Itemcode,Sum(Net) Net," & _
                           "Doc_Moh,Sum(Loose) Loose,Eclaimtype,Seralias,initcap(Servdesc)Servdesc,Doc_Name,Sum(Ptpay) Ptpay,claimFormNo  From " & _
                           "( Select distinct 'PBL' Type,Pbilldetl.Bmc_Slno Slno,Pbilldetl.Bmd_Date InvDate,Nvl(Bdn_Qty,0) Qty, " & _
                           "Meddesc.Itc_Drgcode Itemdesc,Meddesc.It_Code Itemcode, " & _
                           "Decode(Pbillmast.Bmc_Cacr,'R',(Decode(Nvl(Pbillmast.Sc_Code,'-'),'-',Nvl(Pbilldetl.Bdn_Amount,0), " & _
                           "Decode(Nvl(Pbilldetl.Rpc_Scheme,'N'),'N',0, " & _
                           "(Nvl(Pbilldetl.Bdn_Amount,0))-(Nvl(Pbilldetl.Rpn_Copayment,0))))),0) Net, " & _
                           "Decode(Pbillmast.Bmc_Cacr,'R',(Decode(Nvl(Pbillmast.Sc_Code,'-'),'-',0, " & _
                           "Decode(Nvl(Pbilldetl.Rpc_Scheme,'N'),'N',(Nvl(Pbilldetl.Bdn_Amount,0)),(Nvl(Pbilldetl.Rpn_Copayment,0)))))) Ptpay, " & _
                           "Doctor.Doc_Regno Doc_Moh,Nvl(Bdn_Loose,0) Loose,Meddesc.Itc_Eclaimtype Eclaimtype,Meddesc.Itc_Alias Seralias,Meddesc.Itc_Desc Servdesc,Doctor.Doc_Name, " & _
            "(pbillmast.Bmc_Insclame)claimFormNo From Pbillmast,Pbilldetl,Meddesc,Doctor Where Pbillmast.Bmc_Slno = Pbilldetl.Bmc_Slno" & _
                           " And Pbillmast.Do_Code = Doctor.Do_Code And Pbilldetl.It_Code = Meddesc.It_Code And " & _
                           "Nvl(Pbillmast.Bmc_Cancel,'N') = 'N' And Nvl(Pbilldetl.Bdc_Cancel,'N') = 'N' And Pbillmast.Bmc_Slno = ?" & _
                           " Union All Select 'PBL' Type,Pbilldetl.Bmc_Slno Slno,Pbilldetl.Bmd_Date " & _
                           "InvDate,Nvl(Mrn_Qty,0) * -1 Qty, Meddesc.Itc_Drgcode Itemdesc," & _
                           "Meddesc.It_Code Itemcode, Decode(Mretmast.Mrc_Cacr,'R',(Decode(Nvl(Pbillmast.Sc_Code,'-'),'-',Nvl(Mretdetl.Mrn_Amount,0)- " & _
                           "Nvl(Mretdetl.Mrn_Disamt,0),Decode(Nvl(Mretdetl.Rpc_Scheme,'N'),'N',0,(Nvl(Mretdetl.Mrn_Amount,0)-Nvl(Mretdetl.Mrn_Disamt,0))- " & _
                           "(Nvl(Mretdetl.Rpn_Rtcopayment,0))))),0) * -1 Net, " & _
                           "Decode(Mretmast.Mrc_Cacr,'R',(Decode(Nvl(Pbillmast.Sc_Code,'-'),'-',0,Decode(Nvl(Mretdetl.Rpc_Scheme,'N'),'N', " & _
                           "(Nvl(Mretdetl.Mrn_Amount,0)-Nvl(Mretdetl.Mrn_Disamt,0)),(Nvl(Mretdetl.Rpn_Rtcopayment,0)))))) * -1 Ptpay, " & _
                           "Doctor.Doc_Regno Doc_Moh,Nvl(Bdn_Loose,0) Loose,Meddesc.Itc_Eclaimtype Eclaimtype,Meddesc.Itc_Alias Seralias,Meddesc.Itc_Desc Servdesc,Doctor.Doc_Name, " & _
                           "(pbillmast.Bmc_Insclame)claimFormNo From Pbillmast,Pbilldetl,Mretdetl,Mretmast,Meddesc,Doctor Where Pbillmast.Bmc_Slno = " & _
                           "Pbilldetl.Bmc_Slno And Pbilldetl.Bmc_Slno = Mretdetl.Bmc_Slno And Pbilldetl.It_Code = Mretdetl.It_Code " & _
                           "And Pbilldetl.Itc_Docno = Mretdetl.Itc_Docno And Pbilldetl.Itc_Doctype = Mretdetl.Itc_Doctype And " & _
                           "Pbilldetl.Itc_Slno = Mretdetl.Itc_Slno And Mretdetl.Mrc_Slno = Mretmast.Mrc_Slno And " & _
                           "Pbillmast.Do_Code = Doctor.Do_Code And Mretdetl.It_Code = Meddesc.It_Code And " & _
                           "Nvl(Mretmast.Mrc_Cancel,'N') = 'N' And Nvl(Mretdetl.Mrc_Cancel,'N') = 'N' And Nvl(Pbillmast.Bmc_Cancel,'N') = 'N' And " & _
                           "Nvl(Pbilldetl.Bdc_Cancel,'N') = 'N' And Pbilldetl.Bmc_Slno = ? ) " & _
                           "Group By Type,Slno,InvDate,Itemdesc,Itemcode,Doc_Moh,Eclaimtype,Seralias,Servdesc,Doc_Name, " & _
                           " claimFormNo  Having Sum(Net) <> 0"
                    ' In every variant, Net and Ptpay depend on the Cacr of the bill or return.
                    ' When Cacr is not 'R', Net is 0 and Ptpay is NULL, which Sum skips. When
                    ' Sc_Code is absent, Net is the full amount and Ptpay is 0. When Rpc_Scheme is
                    ' 'N', Net is 0 and Ptpay is the full amount. Otherwise Net is the amount
                    ' minus the copayment and Ptpay is the copayment. Example: amount 100 with
                    ' copayment 20 gives Net 80 and Ptpay 20. Return amounts are taken after
                    ' Mrn_Disamt.
                    oCommand.Parameters.AddWithValue("?", If(_dto.Billno, ""))
                    ' Same binding as the split branch: Billno for each of the two Bmc_Slno
                    ' placeholders.
                    oCommand.Parameters.AddWithValue("?", If(_dto.Billno, ""))

                ElseIf Not _dto.PdCode = "" Then

                    '----BLOCK TWO ------\\
                    '---PROCEDURES BY NON PACKAGE
                    sQuery = "Select Type,Slno,InvDate,Sum(Qty) Qty,Itemdesc,Itemcode,Sum(Net) Net," &
                           "Doc_Moh,Sum(Loose) Loose,Eclaimtype,Seralias,initcap(Servdesc)Servdesc,Doc_Name,Sum(Ptpay) Ptpay,claimFormNo  From " &
                           "( Select distinct 'PBL' Type,Pbilldetl.Bmc_Slno Slno,Pbilldetl.Bmd_Date InvDate,Nvl(Bdn_Qty,0) Qty, " &
                           "Meddesc.Itc_Drgcode Itemdesc,Meddesc.It_Code Itemcode, " &
                           "Decode(Pbillmast.Bmc_Cacr,'R',(Decode(Nvl(Pbillmast.Sc_Code,'-'),'-',Nvl(Pbilldetl.Bdn_Amount,0), " &
                           "Decode(Nvl(Pbilldetl.Rpc_Scheme,'N'),'N',0, " &
                           "(Nvl(Pbilldetl.Bdn_Amount,0))-(Nvl(Pbilldetl.Rpn_Copayment,0))))),0) Net, " &
                           "Decode(Pbillmast.Bmc_Cacr,'R',(Decode(Nvl(Pbillmast.Sc_Code,'-'),'-',0, " &
                           "Decode(Nvl(Pbilldetl.Rpc_Scheme,'N'),'N',(Nvl(Pbilldetl.Bdn_Amount,0)),(Nvl(Pbilldetl.Rpn_Copayment,0)))))) Ptpay, " &
                           "Doctor.Doc_Regno Doc_Moh,Nvl(Bdn_Loose,0) Loose,Meddesc.Itc_Eclaimtype Eclaimtype,Meddesc.Itc_Alias Seralias,Meddesc.Itc_Desc Servdesc,Doctor.Doc_Name, " &
             "(pbillmast.Bmc_Insclame)claimFormNo From Pbillmast,Pbilldetl,Meddesc,Doctor Where Pbillmast.Bmc_Slno = Pbilldetl.Bmc_Slno" &
                           " And Pbillmast.Do_Code = Doctor.Do_Code And Pbilldetl.It_Code = Meddesc.It_Code And Nvl(Pbillmast.Bmc_Cancel,'N') = 'N' And " &
                           "Nvl(Pbilldetl.Bdc_Cancel,'N') = 'N' And Pbillmast.Bmc_Slno = ? And Meddesc.Itc_Drgcode = ?" &
                           " Union All Select 'PBL' Type,Pbilldetl.Bmc_Slno Slno,Pbilldetl.Bmd_Date " &
                           "InvDate,Nvl(Mrn_Qty,0) * -1 Qty, Meddesc.Itc_Drgcode Itemdesc," &
                           "Meddesc.It_Code Itemcode, Decode(Mretmast.Mrc_Cacr,'R',(Decode(Nvl(Pbillmast.Sc_Code,'-'),'-',Nvl(Mretdetl.Mrn_Amount,0)- " &
                           "Nvl(Mretdetl.Mrn_Disamt,0),Decode(Nvl(Mretdetl.Rpc_Scheme,'N'),'N',0,(Nvl(Mretdetl.Mrn_Amount,0)-Nvl(Mretdetl.Mrn_Disamt,0))- " &
                           "(Nvl(Mretdetl.Rpn_Rtcopayment,0))))),0) * -1 Net, " &
                           "Decode(Mretmast.Mrc_Cacr,'R',(Decode(Nvl(Pbillmast.Sc_Code,'-'),'-',0,Decode(Nvl(Mretdetl.Rpc_Scheme,'N'),'N', " &
                           "(Nvl(Mretdetl.Mrn_Amount,0)-Nvl(Mretdetl.Mrn_Disamt,0)),(Nvl(Mretdetl.Rpn_Rtcopayment,0)))))) * -1 Ptpay, " &
                           "Doctor.Doc_Regno Doc_Moh,Nvl(Bdn_Loose,0) Loose,Meddesc.Itc_Eclaimtype Eclaimtype,Meddesc.Itc_Alias Seralias,Meddesc.Itc_Desc Servdesc,Doctor.Doc_Name, " &
                           "(pbillmast.Bmc_Insclame)claimFormNo From Pbillmast,Pbilldetl,Mretdetl,Mretmast,Meddesc,Doctor Where Pbillmast.Bmc_Slno = " &
                           "Pbilldetl.Bmc_Slno And Pbilldetl.Bmc_Slno = Mretdetl.Bmc_Slno And Pbilldetl.It_Code = Mretdetl.It_Code " &
                           "And Pbilldetl.Itc_Docno = Mretdetl.Itc_Docno And Pbilldetl.Itc_Doctype = Mretdetl.Itc_Doctype And " &
                           "Pbilldetl.Itc_Slno = Mretdetl.Itc_Slno And Mretdetl.Mrc_Slno = Mretmast.Mrc_Slno And " &
                           "Pbillmast.Do_Code = Doctor.Do_Code And Mretdetl.It_Code = Meddesc.It_Code And " &
                           "Nvl(Mretmast.Mrc_Cancel,'N') = 'N' And Nvl(Mretdetl.Mrc_Cancel,'N') = 'N' And Nvl(Pbillmast.Bmc_Cancel,'N') = 'N' And " &
                           "Nvl(Pbilldetl.Bdc_Cancel,'N') = 'N' And Pbilldetl.Bmc_Slno = ? And Meddesc.Itc_Drgcode = ? ) " &
                           "Group By Type,Slno,InvDate,Itemdesc,Itemcode,Doc_Moh,Eclaimtype,Seralias,Servdesc,Doc_Name, " &
                           " claimFormNo  Having Sum(Net) <> 0"
                    ' Same order as the split branch: Billno, CptCode, Billno, CptCode, following
                    ' the placeholders in the text.
                    oCommand.Parameters.AddWithValue("?", If(_dto.Billno, ""))
                    oCommand.Parameters.AddWithValue("?", If(_dto.CptCode, ""))
                    oCommand.Parameters.AddWithValue("?", If(_dto.Billno, ""))
                    oCommand.Parameters.AddWithValue("?", If(_dto.CptCode, ""))
                End If
            End If

            ' Every split/PdCode combination assigns sQuery and its parameters above, so the
            ' command is never run with empty text.
            oCommand.Connection = oConnection
            oCommand.CommandText = sQuery

            ' The Using block closes the reader even if Load throws; Load consumes every row
            ' before the table is attached.
            Using orsReader As OleDbDataReader = oCommand.ExecuteReader()

                oDt.Load(orsReader)
                oDs.Tables.Add(oDt)
            End Using

            ' Close runs only on success; on the failure path, the Dispose calls in Finally
            ' release the connection.
            oConnection.Close()

            GetProcedureDetailsPBL = oDs

        Catch ex As Exception
            ' The log entry carries the class and method names, the exception message and the
            ' current request's RawUrl. This relies on the method running during a web request,
            ' where HttpContext.Current is set.
            oAppsettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' The exception is not rethrown, so callers must test the result for Nothing.
            GetProcedureDetailsPBL = Nothing
        Finally
            oCommand.Dispose()
            oConnection.Dispose()
        End Try

    End Function


    ''' <summary>
    ''' Returns the amounts and insurance identifiers of the discharge bill whose Dmc_Slno equals
    ''' Slno, only when its Dmc_Cacr is 'R' and it is not cancelled; returns Nothing on failure. The
    ''' optional tpain ("I" or "T") has an effect only when both the Multi setting and Hosmulti are
    ''' "Y".
    ''' </summary>
    Public Function GetIpcBillAmount(ByVal _dto As EclaimResubmissionDto, Optional tpain As String = "") As DataSet
        Dim oAppsettings As New AppSettings

        Dim sQuery As String = ""
        Dim oConnection As OleDbConnection = New OleDbConnection
        Dim oCommand As OleDbCommand = New OleDbCommand
        Dim sPrevUser As String = ""
        Dim oDt As DataTable = New DataTable
        Dim oDs As DataSet = New DataSet
        ' Holds the optional hospital clause, which is non-empty exactly when Hosmulti is "Y".
        Dim filter As String = ""
        Dim multi = ConfigurationManager.AppSettings("Multi")

        ' A missing Multi key is treated as "N", which keeps the plain In_Code join below.
        If IsNothing(multi) Then

            multi = "N"
        End If
        Try

            ' Assigns the class-level sClinicalUser on every call; this method does not read it
            ' afterwards.
            sClinicalUser = oAppsettings.GetClinicalUser()

            oConnection.ConnectionString = oAppsettings.GetConnectionString()
            oConnection.Open()

            oCommand.Connection = oConnection
            ' The hospital clause is stored now but appended after the policy clauses, so its
            ' placeholder comes later in the text than Policymaster.mh_code.
            If _dto.Hosmulti = "Y" Then
                filter = " AND Disbillmast.MH_Code=? "
            Else
                filter = ""
            End If
            ' Net adds both sales-tax columns to Dmn_Netamt, counting each NULL as 0; for example,
            ' 1000 + 50 + NULL gives 1050. Inc_Memberid falls back to Ins_Policyno when the member
            ' id is null. Patient is outer-joined, so a missing patient row leaves Ptc_Civilcardno
            ' null instead of dropping the bill. The trailing space is needed because every later
            ' fragment is concatenated directly onto this text.
            sQuery = "Select 'O' Type,Ipadmiss.Ip_No,Disbillmast.Dmc_Slno Slno,Dm_No BillNo,Disbillmast.Dmc_Cacr BillMode," &
                     "(Nvl(Dmn_Netamt,0)+(nvl(DMN_SALESTAXCH,0)+nvl(DMN_SALESTAXCR,0))) Net, " &
                     "Nvl(Dmn_Ptpayable,0) Ptpay,Nvl(Dmn_Credit,0) Credit,Disbillmast.Pt_No,Ipadmiss.Ipd_Date StartDate,Ipadmiss.Ipd_Disc EndDate, " &
                     "Decode(Nvl(Patinsurance.Inc_Memberid,'N'),'N',Patinsurance.Ins_Policyno,Patinsurance.Inc_Memberid) Inc_Memberid," &
                     " Patient.Ptc_Civilcardno,Disbillmast.Dmd_Date BillDate,Poc_Payerid,(disbillmast.Dmc_Insclaim)ClaimFormNo,inc_payerid " &
                     "From Disbillmast,Ipadmiss,Patinsurance,Patient,Policymaster,insurancemaster " &
                     "Where Disbillmast.Ip_No = Ipadmiss.Ip_No And Disbillmast.Pt_No = Patient.Pt_No(+) And " &
                     "patinsurance.in_code=insurancemaster.in_code And Patinsurance.Po_Code = Policymaster.Po_Code " &
                     "And Disbillmast.Dmc_Cacr In ('R') And Nvl(Disbillmast.Dmc_Cancel,'N') = 'N' " &
                     "And Disbillmast.Dmc_Slno = ? "
            ' This is the first positional parameter, for Dmc_Slno. Every later parameter must be
            ' added in the same order as its clause is appended.
            oCommand.Parameters.AddWithValue("?", If(_dto.Slno, ""))

            ' The multi-hospital policy path needs both the configured Multi value and the DTO's
            ' Hosmulti to be "Y". On this path the policy must belong to MHcode.
            If multi = "Y" And _dto.Hosmulti = "Y" Then
                sQuery = sQuery & "AND Policymaster.mh_code=? "
                ' Binds the second placeholder. Because Hosmulti is "Y" on this path, the filter
                ' below adds a third placeholder, which is also bound to MHcode.
                oCommand.Parameters.AddWithValue("?", If(_dto.MHcode, ""))

                ' Any other tpain, including the default empty string, adds no code join.
                ' Patinsurance is then linked to Policymaster only through Po_Code.
                If tpain = "I" Then
                    sQuery = sQuery & "And Patinsurance.In_Code = Policymaster.In_Code "
                ElseIf tpain = "T" Then
                    sQuery = sQuery & "And Patinsurance.Tp_Code = Policymaster.Tp_Code "
                End If

            Else
                ' Outside the multi-hospital path, the patient insurance and the policy must
                ' always share In_Code.
                sQuery = sQuery & "And Patinsurance.In_Code = Policymaster.In_Code "
            End If


            ' Appended after the policy clauses so that its placeholder matches the order of the
            ' parameter added next.
            sQuery = sQuery & filter
            If filter <> "" Then
                ' This is bound only when the clause was appended; otherwise the parameter count
                ' would exceed the placeholders.
                oCommand.Parameters.AddWithValue("?", If(_dto.MHcode, ""))
            End If


            ' TopUp chooses which of the patient's insurance rows belongs to the bill: the one in
            ' Disbillmast.dmc_copayded_insslno, or otherwise the one on the admission. Exactly one
            ' of these joins is always added, and neither adds a parameter.
            If _dto.TopUp = True Then
                sQuery = sQuery & "And Disbillmast.dmc_copayded_insslno = Patinsurance.Ins_Slno "
            Else
                sQuery = sQuery & "And Ipadmiss.Ins_Slno = Patinsurance.Ins_Slno "
            End If


            ' The text is set only after all fragments are appended, so its placeholders line up
            ' with the parameters already added.
            oCommand.CommandText = sQuery

            ' The Using block closes the reader even if Load throws. The loaded table becomes
            ' Tables(0) of the result.
            Using orsReader As OleDbDataReader = oCommand.ExecuteReader()

                oDt.Load(orsReader)
                oDs.Tables.Add(oDt)
            End Using

            ' Close runs only on success; Finally disposes the command and connection on every
            ' path.
            oConnection.Close()

            GetIpcBillAmount = oDs

        Catch ex As Exception
            ' Logs the same way as GetProcedureDetailsPBL, which also relies on a current web
            ' request for RawUrl.
            oAppsettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' The exception is swallowed, so a Nothing result is the only sign of failure.
            GetIpcBillAmount = Nothing
        Finally
            oCommand.Dispose()
            oConnection.Dispose()
        End Try

    End Function

End Class
