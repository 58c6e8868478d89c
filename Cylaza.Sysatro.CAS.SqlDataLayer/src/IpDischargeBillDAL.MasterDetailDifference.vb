' Builds and runs one aggregate Oracle query that compares an inpatient's discharge-bill master
' totals with the sum of every individual charge recorded for that patient, and returns the result
' as a DataTable. GetMasterDetailDifference gets the connection string and schema-prefix users
' from AppSettings and reads the hospital's pastry flag from Ipparam. It then concatenates a Union
' All of branch queries whose ten columns are summed by an outer Select. The discharge-master
' branch fills the Mast columns, while every charge branch puts zeros in the Mast columns and
' fills the Det columns and Adjamt, so each output column is a plain total a caller can set
' against its counterpart. Every hospital filter reads Session("Hocode"), so the method needs a
' live HttpContext with that session value set.
Imports System.Data.OleDb
Imports System.Web

Partial Public Class IpDischargeBillDAL


#Region "Discharge bill"


    ''' <returns>Datatable</returns>
    Public Function GetMasterDetailDifference(ByVal dmcSlno As String, ByVal ipNo As String, ByVal topInsSlno As String) As DataTable

        ' AppSettings supplies the connection string, both user prefixes and the error log used in
        ' the Catch block.
        Dim oAppSett As New AppSettings
        ' The command and connection are created outside the Try so the Finally block can dispose
        ' them even when Open or a query throws.
        Dim oDbCommand As New OleDbCommand
        Dim oDbConnection As New OleDbConnection
        Dim sCmdText As String = ""
        ' Filled only when the final query succeeds; on any exception the method returns Nothing
        ' instead of this table.
        Dim oDataTable As New DataTable

        Try
            ' Declared as Object because ExecuteScalar returns Object; it is compared with "Y"
            ' later to decide whether the pastry branch is added.
            Dim sPastCheck As Object

            ' Single quotes are doubled because ipNo and dmcSlno are pasted inside quoted SQL
            ' literals, so an input such as O'Neil becomes O''Neil. topInsSlno is only tested for
            ' emptiness and never placed in the SQL.
            ipNo = Replace(ipNo, "'", "''")
            dmcSlno = Replace(dmcSlno, "'", "''")

            ' The connection must be open before the flag query at ExecuteScalar runs on the same
            ' command.
            oDbConnection.ConnectionString = oAppSett.GetConnectionString()
            oDbConnection.Open()
            sClinicalUser = oAppSett.GetClinicalUser()
            oDbCommand.Connection = oDbConnection

            ' This value is concatenated directly in front of the table name Psbillhdr in the
            ' pastry branch, with no separator added by this code.
            sPastryUser = oAppSett.GetPastryUser()

            ' Nvl turns a null pastry flag into 'N'. If the hospital has no Ipparam row,
            ' ExecuteScalar returns Nothing, which does not equal "Y", so in both cases the pastry
            ' branch is left out.
            sCmdText = "Select Nvl(Ipc_Pastry,'N') Ipc_Pastry From Ipparam Where Mh_Code ='" & HttpContext.Current.Session("Hocode") & "' "
            oDbCommand.CommandText = sCmdText
            sPastCheck = oDbCommand.ExecuteScalar()


            ' The outer Select sums each column across all branches. Adjamt is negated only here,
            ' after the inner branches have already applied their own signs, so a refund's Adjamt,
            ' negated inside its branch, ends up positive in the result.
            sCmdText = "Select Sum(Mastnet) Mastnet, Sum(Mastptpay) Mastptpay, Sum(Mastcredit) Mastcredit, Sum(Masttax) Masttax, Sum(Detnet) Detnet, Sum(Detptpay) Detptpay, Sum(Detcredit) Detcredit, Sum(Dettax) Dettax, Sum(Detpack) Detpack, Sum(Adjamt) * -1 Adjamt From " & _
                       "(Select Nvl(Dmn_Netamt,0) Mastnet, Nvl(Dmn_Ptpayable,0) + Nvl(Dmn_Advancech,0)  "

            ' With a top insurance serial, the master patient-payable also includes the bill's
            ' total copayment. For example, Ptpayable 4000 + Advancech 1000 + Totcopayment 500
            ' gives Mastptpay 5500.
            If topInsSlno <> "" Then
                sCmdText = sCmdText & "+ Nvl(Rpn_Totcopayment,0) "
            End If

            ' The master branch reads one uncancelled discharge bill. Mastcredit adds credit and
            ' advance credit, and Masttax adds the charge-side and credit-side sales tax. The
            ' bill's package amount and package adjustment go into Detpack and Adjamt, because no
            ' charge branch fills those from the master side.
            sCmdText = sCmdText & "Mastptpay, Nvl(Dmn_Credit,0)    + Nvl(Dmn_Advancecr,0) Mastcredit, Nvl(Dmn_Salestaxch,0) + Nvl(Dmn_Salestaxcr,0) Masttax, 0 Detnet, 0 Detptpay, 0 Detcredit, 0 Dettax, Nvl(Dmn_Packageamt,0) Detpack,Nvl(Dmn_Packageadjamt,0) Adjamt From Disbillmast Where Dmc_Slno = '" & dmcSlno & "' And Mh_Code = '" & HttpContext.Current.Session("Hocode").ToString() & "' And Nvl(Dmc_Cancel,'N') = 'N' "

            ' Only when the flag reads 'Y' do the patient's uncollected, uncancelled 'PT' pastry
            ' bills count. Their credit amount is added to both Detnet and Detptpay, so they never
            ' raise Detcredit.
            If sPastCheck = "Y" Then
                sCmdText = sCmdText & "Union All " & _
                                      "Select Sum(0) Mastnet, Sum(0) Mastptpay, Sum(0) Mastcredit, Sum(0) Masttax, Sum(Nvl(X.Creditamount,0)) Detnet, Sum(Nvl(X.Creditamount,0)) Detptpay, 0 Detcredit, 0 Dettax, 0 Detpack, 0 Adjamt From " & sPastryUser & "Psbillhdr X Where Nvl(X.Cancelled,'N')='N'  And X.Ip_No = '" & ipNo & "' And X.Paytype = 'PT'  And X.Collected ='N' "

            End If

            ' The visit branch sets the pattern the charge branches follow. A row with no package
            ' code adds its net (rate minus discount) to Detnet and its tax to Dettax. Under
            ' scheme 'N' the whole net is patient-payable; under scheme 'Y' the patient pays the
            ' copayment and the rest goes to credit. For example, net 1000 with copayment 200
            ' gives Detptpay 200 and Detcredit 800. A row under a package adds nothing to those
            ' columns and instead puts net plus tax into Adjamt. Decode with only a 'Y' arm yields
            ' null otherwise, which Sum ignores. The service, pharmacy-bill, surgery and package
            ' branches that follow apply similar rules.
            sCmdText = sCmdText & "Union All " & _
                                   "Select Sum(0) Mastnet, " & _
                                          "Sum(0) Mastptpay, " & _
                                          "Sum(0) Mastcredit, " & _
                                          "Sum(0) Masttax, " & _
                                          "Sum(Decode(Nvl(X.Pk_Code,'N'),'N',Nvl(X.Vsn_Rate,0) - Nvl(X.Vsn_Disamt,0),0)) Detnet, " & _
                                          "Sum(Decode(Nvl(X.Pk_Code,'N'),'N',Decode(Nvl(Rpc_Scheme,'N'),'N',(Nvl(Vsn_Rate,0) - Nvl(Vsn_Disamt,0)),Nvl(Vsn_Copayment,0)),0)) Detptpay, " & _
                                          "Sum(Decode(Nvl(X.Pk_Code,'N'),'N',Decode(Nvl(Rpc_Scheme,'N'),'Y',(Nvl(Vsn_Rate,0) - Nvl(Vsn_Disamt,0))-Nvl(Vsn_Copayment,0)),0)) Detcredit, " & _
                                          "Sum(Decode(Nvl(X.Pk_Code,'N'),'N',Nvl(Vsn_Tottax,0),0)) Dettax, " & _
                                          "0 Detpack, " & _
                                          "Sum(Decode(Nvl(X.Pk_Code,'N'),'N',0,(Nvl(X.Vsn_Rate,0) -Nvl(X.Vsn_Disamt,0)) + Nvl(Vsn_Tottax,0))) Adjamt " & _
                                   "From Patvisit X " & _
                                   "Where Nvl(X.Vsc_Cancel,'N') = 'N' " & _
                                   "And X.Ip_No = '" & ipNo & "' " & _
                                   "And X.Ivc_Mhcode = '" & HttpContext.Current.Session("Hocode").ToString() & "' " & _
                                   "Union All " & _
                                   "Select Sum(0) Mastnet, " & _
                                          "Sum(0) Mastptpay, " & _
                                          "Sum(0) Mastcredit, " & _
                                          "Sum(0) Masttax, " & _
                                          "Sum(Decode(Nvl(X.Pk_Code,'N'),'N',(Nvl(X.Svn_Qty,0) * Nvl(Svn_Rate,0))-Nvl(Svn_Disamt,0),0)) Detnet, " & _
                                          "Sum(Decode(Nvl(X.Pk_Code,'N'),'N',Decode(Nvl(Rpc_Scheme,'N'),'N',((Nvl(Svn_Qty,0) * Nvl(Svn_Rate,0)) - Nvl(Svn_Disamt,0)),Nvl(Ip_Copayment,0)),0)) Detptpay, " & _
                                          "Sum(Decode(Nvl(X.Pk_Code,'N'),'N',Decode(Nvl(Rpc_Scheme,'N'),'Y',((Nvl(Svn_Qty,0) * Nvl(Svn_Rate,0)) - Nvl(Svn_Disamt,0))-Nvl(Ip_Copayment,0)),0)) Detcredit, " & _
                                          "Sum(Decode(Nvl(X.Pk_Code,'N'),'N',Nvl(Svn_Tottax,0),0)) Dettax, " & _
                                          "0 Detpack, " & _
                                          "Sum(Decode(Nvl(X.Pk_Code,'N'),'N',0,((Nvl(X.Svn_Qty,0) * Nvl(Svn_Rate,0))-Nvl(Svn_Disamt,0))+Nvl(Svn_Tottax,0))) Adjamt " & _
                                   "From Patservice X " & _
                                   "Where Nvl(X.Svc_Cancel,'N') = 'N' " & _
                                   "And X.Ip_No = '" & ipNo & "' " & _
                                   "And X.Svc_Mhcode = '" & HttpContext.Current.Session("Hocode").ToString() & "' " & _
                                   "Union All " & _
                                   "Select Sum(0) Mastnet, " & _
                                          "Sum(0) Mastptpay, " & _
                                          "Sum(0) Mastcredit, " & _
                                          "Sum(0) Masttax, " & _
                                          "Sum(Case When ((Y.Pk_Code Is Null) Or (Y.Pk_Code Is Not Null And X.Pk_Code Is Not Null)) Then ((Nvl(Y.Pdn_Qty,0) * Nvl(Y.Pdn_Rate,0)) - Nvl(Y.Bmn_Disamt,0)) Else 0 End) Detnet, " & _
                                          "Sum(Case When ((Y.Pk_Code Is Null) Or (Y.Pk_Code Is Not Null And X.Pk_Code Is Not Null)) Then Decode(Nvl(Y.Rpc_Scheme,'N'),'N',((Nvl(Y.Pdn_Rate,0) * Nvl(Y.Pdn_Qty,0)) - Nvl(Y.Bmn_Disamt,0)),Nvl(Y.Rpn_Copayment,0) + Nvl(Bmn_Deduct,0)) Else 0 End) Detptpay, " & _
                                          "Sum(Case When ((Y.Pk_Code Is Null) Or (Y.Pk_Code Is Not Null And X.Pk_Code Is Not Null)) Then Decode(Nvl(Y.Rpc_Scheme,'N'),'Y',((Nvl(Y.Pdn_Rate,0) * Nvl(Y.Pdn_Qty,0)) - Nvl(Y.Bmn_Disamt,0))-Nvl(Y.Rpn_Copayment,0) - Nvl(Bmn_Deduct,0)) Else 0 End) Detcredit, " & _
                                          "Sum(Case When ((Y.Pk_Code Is Null) Or (Y.Pk_Code Is Not Null And X.Pk_Code Is Not Null)) Then Nvl(Y.Bdn_Tottax,0) Else 0 End) Dettax, " & _
                                          "0 Detpack, " & _
                                          "Sum(Case When ((Y.Pk_Code Is Null) Or (Y.Pk_Code Is Not Null And X.Pk_Code Is Not Null)) Then 0 Else ((Nvl(Y.Pdn_Qty,0) * Nvl(Y.Pdn_Rate,0)) - Nvl(Y.Bmn_Disamt,0)) +  Nvl(Y.Bdn_Tottax,0) End) Adjamt " & _
                                   "From Billmast X , " & _
                                   "Billdetl Y " & _
                                   "Where X.Bmc_Slno = Y.Bmc_Slno " & _
                                   "And Nvl(X.Bmc_Cancel,'N') = 'N' " & _
                                   "And X.Bmc_Cacr = 'I' " & _
                                   "And X.Ip_No = '" & ipNo & "' " & _
                                   "And X.Mh_Code = '" & HttpContext.Current.Session("Hocode").ToString() & "' " & _
                                   "Union All " & _
                                   "Select Sum(0) Mastnet, " & _
                                          "Sum(0) Mastptpay, " & _
                                          "Sum(0) Mastcredit, " & _
                                          "Sum(0) Masttax, " & _
                                          "Sum(Case When ((Z.Pk_Code Is Null) Or (Z.Pk_Code Is Not Null And X.Pk_Code Is Not Null)) Then Nvl(Y.Rfn_Netamt,0) Else 0 End) * -1 Detnet, " & _
                                          "Sum(Case When ((Z.Pk_Code Is Null) Or (Z.Pk_Code Is Not Null And X.Pk_Code Is Not Null)) Then Decode(Nvl(Y.Rpc_Scheme,'N'),'N',Nvl(Y.Rfn_Netamt,0),Nvl(Y.Rpn_Rtcopayment,0)+Nvl(Rpn_Rtdeduct,0)) Else 0 End) * -1 Detptpay, " & _
                                          "Sum(Case When ((Z.Pk_Code Is Null) Or (Z.Pk_Code Is Not Null And X.Pk_Code Is Not Null)) Then Decode(Nvl(Y.Rpc_Scheme,'N'),'Y',Nvl(Y.Rfn_Netamt,0) - Nvl(Y.Rpn_Rtcopayment,0)-Nvl(Rpn_Rtdeduct,0)) Else 0 End) * -1 Detcredit, " & _
                                          "Sum(Case When ((Z.Pk_Code Is Null) Or (Z.Pk_Code Is Not Null And X.Pk_Code Is Not Null)) Then Nvl(Y.Rfn_Tottax,0) Else 0 End) * -1 Dettax, " & _
                                          "0 Detpack, " & _
                                          "Sum(Case When ((Z.Pk_Code Is Null) Or (Z.Pk_Code Is Not Null And X.Pk_Code Is Not Null)) Then 0 Else Nvl(Y.Rfn_Netamt,0) + Nvl(Y.Rfn_Tottax,0) End) * -1 Adjamt " & _
                                   "From Billmast X, " & _
                                   "Refundbilldetl Y, " & _
                                   "Billdetl Z,"
            ' The refund branch joins each refund line back to its original Billdetl row on bill
            ' serial, product code and Bmc_Cnt to get that row's package code. It counts only
            ' refunds whose refund master is of type 'I', and negates every column so that
            ' returned amounts reduce the detail totals. The following Pbillmast branch adds
            ' pharmacy bills. The Mretdetl branch subtracts returns, treating a bill with no
            ' Sc_Code as fully patient-payable with zero credit. The three Patsurgery branches add
            ' other charges, detail charges, and operation plus theatre fees, each of those fees
            ' checked against its own scheme flag.
            sCmdText = sCmdText & "Refundbillmast R " & _
                                   "Where X.Bmc_Slno = Y.Bmc_Slno " & _
                                   "And Y.Rfc_Slno = R.Rfc_Slno " & _
                                   "And R.Rfc_Cacr In ('I') " & _
                                   "And Z.Bmc_Slno = Y.Bmc_Slno " & _
                                   "And Z.Pd_Code = Y.Pd_Code " & _
                                   "And Z.Bmc_Cnt = Y.Bmc_Cnt " & _
                                   "And Nvl(Y.Rfc_Cancel,'N') = 'N' " & _
                                   "And X.Ip_No = '" & ipNo & "' " & _
                                   "And X.Mh_Code = '" & HttpContext.Current.Session("Hocode").ToString() & "' " & _
                                   "Union All " & _
                                   "Select Sum(0) Mastnet, " & _
                                          "Sum(0) Mastptpay, " & _
                                          "Sum(0) Mastcredit, " & _
                                          "Sum(0) Masttax, " & _
                                          "Sum(Decode(Nvl(Z.Pk_Code,'N'),'N',Nvl(Z.Bdn_Amount,0),0)) Detnet, " & _
                                          "Sum(Decode(Nvl(Z.Pk_Code,'N'),'N',Decode(Nvl(Rpc_Scheme,'N'),'N',Nvl(Z.Bdn_Amount,0),Nvl(Z.Rpn_Copayment,'0')),0)) Detptpay, " & _
                                          "Sum(Decode(Nvl(Z.Pk_Code,'N'),'N',Decode(Nvl(Rpc_Scheme,'N'),'Y',Nvl(Z.Bdn_Amount,0)-Nvl(Z.Rpn_Copayment,'0')),0)) Detcredit, " & _
                                          "Sum(Decode(Nvl(Z.Pk_Code,'N'),'N',Nvl(Z.Bmn_Saletax,0),0)) Dettax, " & _
                                          "0 Detpack, " & _
                                          "Sum(Decode(Nvl(Z.Pk_Code,'N'),'N',0,Nvl(Z.Bdn_Amount,0)+Nvl(Z.Bmn_Saletax,0))) Adjamt " & _
                                   "From Pbillmast X, " & _
                                   "Pbilldetl Z " & _
                                   "Where X.Bmc_Slno = Z.Bmc_Slno " & _
                                   "And Nvl(X.Bmc_Cancel,'N') = 'N' " & _
                                   "And X.Bmc_Cacr = 'I' " & _
                                   "And X.Ip_No = '" & ipNo & "' " & _
                                   "And X.Mh_Code = '" & HttpContext.Current.Session("Hocode").ToString() & "' " & _
                                   "Union All " & _
                                   "Select Sum(0) Mastnet, " & _
                                          "Sum(0) Mastptpay, " & _
                                          "Sum(0) Mastcredit, " & _
                                          "Sum(0) Masttax, " & _
                                          "Sum(Decode(Nvl(Y.Pk_Code,'N'),'N',Nvl(Z.Mrn_Amount,0) -Nvl(Z.Mrn_Disamt,0),0)) *-1 Detnet, " & _
                                          "Sum(Decode(Nvl(Y.Pk_Code,'N'),'N',Decode(Nvl(X.Sc_Code,'-'),'-',(Nvl(Z.Mrn_Amount,0) - Nvl(Z.Mrn_Disamt,0)), Decode(Nvl(Z.Rpc_Scheme,'N'),'N', (Nvl(Z.Mrn_Amount,0)-Nvl(Z.Mrn_Disamt,0)), (Nvl(Z.Rpn_Rtcopayment,0)))),0)) * -1 Detptpay, " & _
                                          "Sum(Decode(Nvl(Y.Pk_Code,'N'),'N',Decode(Nvl(X.Sc_Code,'-'),'-',0, Decode(Nvl(Z.Rpc_Scheme,'N'),'Y', (Nvl(Z.Mrn_Amount,0)-Nvl(Z.Mrn_Disamt,0))- (Nvl(Z.Rpn_Rtcopayment,0)))),0)) * -1 Detcredit, " & _
                                          "Sum(Decode(Nvl(Y.Pk_Code,'N'),'N',Nvl(Z.Mrn_Saletax,0),0)) * -1 Dettax, " & _
                                          "0 Detpack, " & _
                                          "Sum(Decode(Nvl(Y.Pk_Code,'N'),'N',0,(Nvl(Z.Mrn_Amount,0) -Nvl(Z.Mrn_Disamt,0)) + Nvl(Z.Mrn_Saletax,0))) *-1 Adjamt " & _
                                   "From Pbillmast X, " & _
                                   "Pbilldetl Y, " & _
                                   "Mretdetl Z, " & _
                                   "Mretmast " & _
                                   "Where Z.Bmc_Slno = X.Bmc_Slno " & _
                                   "And Nvl(X.Bmc_Cancel,'N') = 'N' " & _
                                   "And Z.Mrc_Cacr In ('I') " & _
                                   "And Nvl(Mretmast.Mrc_Cancel,'N') = 'N' " & _
                                   "And Mretmast.Mrc_Slno =Z.Mrc_Slno " & _
                                   "And Y.Bmc_Slno = Z.Bmc_Slno " & _
                                   "And Y.It_Code = Z.It_Code " & _
                                   "And Y.Itc_Docno = Z.Itc_Docno " & _
                                   "And Y.Itc_Doctype = Z.Itc_Doctype " & _
                                   "And Y.Itc_Slno = Z.Itc_Slno " & _
                                   "And Nvl(Z.Mrc_Cancel,'N')  = 'N' " & _
                                   "And X.Ip_No = '" & ipNo & "' " & _
                                   "And X.Mh_Code = '" & HttpContext.Current.Session("Hocode").ToString() & "' " & _
                                   "Union All " & _
                                   "Select Sum(0) Mastnet, " & _
                                          "Sum(0) Mastptpay, " & _
                                          "Sum(0) Mastcredit, " & _
                                          "Sum(0) Masttax, " & _
                                          "Sum(Decode(Nvl(X.Pk_Code,'N'),'N',Nvl(Y.Pdn_Amount,0),0)) Detnet, " & _
                                          "Sum(Decode(Nvl(X.Pk_Code,'N'),'N',Decode(Nvl(Rpc_Scheme,'N'),'N',Nvl(Y.Pdn_Amount,0),Nvl(Y.Rpn_Copayment,'0')),0)) Detptpay, " & _
                                          "Sum(Decode(Nvl(X.Pk_Code,'N'),'N',Decode(Nvl(Rpc_Scheme,'N'),'Y',Nvl(Y.Pdn_Amount,0)-Nvl(Y.Rpn_Copayment,'0')),0)) Detcredit, " & _
                                          "Sum(Decode(Nvl(X.Pk_Code,'N'),'N',Nvl(Psn_Tottax,0),0)) Dettax, " & _
                                          "0 Detpack, " & _
                                          "Sum(Decode(Nvl(X.Pk_Code,'N'),'N',0,Nvl(Y.Pdn_Amount,0)+Nvl(Psn_Tottax,0))) Adjamt " & _
                                   "From Patsurgery X, " & _
                                   "Patsurother Y " & _
                                   "Where X.Sr_Slno = Y.Sr_Slno " & _
                                   "And Nvl(X.Src_Cancel,'N') = 'N' " & _
                                   "And X.Ip_No = '" & ipNo & "' " & _
                                   "And X.Ptc_Mhcode = '" & HttpContext.Current.Session("Hocode").ToString() & "' " & _
                                   "Union All " & _
                                   "Select Sum(0) Mastnet, " & _
                                          "Sum(0) Mastptpay, " & _
                                          "Sum(0) Mastcredit, " & _
                                          "Sum(0) Masttax, " & _
                                          "Sum(Decode(Nvl(X.Pk_Code,'N'),'N',Nvl(Srn_Amount,0) -Nvl(Srn_Discount,0),0)) Detnet, " & _
                                          "Sum(Decode(Nvl(X.Pk_Code,'N'),'N',Decode(Nvl(Rpc_Scheme,'N'),'N',Nvl(Srn_Amount,0)-Nvl(Srn_Discount,0),Nvl(Y.Rpn_Copayment,'0')),0)) Detptpay, " & _
                                          "Sum(Decode(Nvl(X.Pk_Code,'N'),'N',Decode(Nvl(Rpc_Scheme,'N'),'Y',Nvl(Srn_Amount,0)-Nvl(Srn_Discount,0)-Nvl(Y.Rpn_Copayment,'0')),0)) Detcredit, " & _
                                          "Sum(Decode(Nvl(X.Pk_Code,'N'),'N',Nvl(Psn_Tottax,0),0)) Dettax, " & _
                                          "0 Detpack, " & _
                                          "Sum(Decode(Nvl(X.Pk_Code,'N'),'N',0,(Nvl(Srn_Amount,0) -Nvl(Srn_Discount,0)) + Nvl(Psn_Tottax,0))) Adjamt " & _
                                   "From Patsurgery X, " & _
                                   "Patsurdetl Y " & _
                                   "Where X.Sr_Slno = Y.Sr_Slno " & _
                                   "And Nvl(X.Src_Cancel,'N') = 'N' " & _
                                   "And X.Ip_No = '" & ipNo & "' " & _
                                   "And X.Ptc_Mhcode = '" & HttpContext.Current.Session("Hocode").ToString() & "' " & _
                                   "Union All " & _
                                   "Select Sum(0) Mastnet, " & _
                                          "Sum(0) Mastptpay, " & _
                                          "Sum(0) Mastcredit, " & _
                                          "Sum(0) Masttax, " & _
                                          "Sum(Decode(Nvl(X.Pk_Code,'N'),'N',(Nvl(Srn_Operation,0) - Nvl(Srn_Operdis,0)) + (Nvl(Srn_Theater,0) - Nvl(Srn_Theardis,0)),0)) Detnet, " & _
                                          "Sum(Decode(Nvl(X.Pk_Code,'N'),'N',Nvl(Decode(Nvl(Srn_Operscheme,'N'),'N',Nvl(Srn_Operation,0)-Nvl(Srn_Operdis,0),Nvl(X.Srn_Opercopayamt,0)),0) + Nvl(Decode(Nvl(Srn_Therscheme,'N'),'N',Nvl(Srn_Theater,0)-Nvl(Srn_Theardis,0),Nvl(X.Srn_Thercopayamt,0)),0),0)) Detptpay, " & _
                                          "Sum(Decode(Nvl(X.Pk_Code,'N'),'N',Nvl(Decode(Nvl(Srn_Operscheme,'N'),'Y',Nvl(Srn_Operation,0)-Nvl(Srn_Operdis,0)-Nvl(X.Srn_Opercopayamt,0)),0) + Nvl(Decode(Nvl(Srn_Therscheme,'N'),'Y',Nvl(Srn_Theater,0)-Nvl(Srn_Theardis,0)-Nvl(X.Srn_Thercopayamt,0)),0),0)) Detcredit, " & _
                                          "Sum(Decode(Nvl(X.Pk_Code,'N'),'N',Nvl(Srn_Opertottax,0),0)) + Sum(Decode(Nvl(X.Pk_Code,'N'),'N',Nvl(Srn_Theattottax,0),0)) Dettax, " & _
                                          "0 Detpack, " & _
                                          "Sum(Decode(Nvl(X.Pk_Code,'N'),'N',0,((Nvl(Srn_Operation,0) - Nvl(Srn_Operdis,0)) + (Nvl(Srn_Theater,0) - Nvl(Srn_Theardis,0))) + Nvl(Srn_Opertottax,0) + Nvl(Srn_Theattottax,0))) Adjamt " & _
                                   "From Patsurgery X " & _
                                   "Where Nvl(X.Src_Cancel,'N') = 'N' " & _
                                   "And X.Ip_No = '" & ipNo & "' " & _
                                   "And X.Ptc_Mhcode = '" & HttpContext.Current.Session("Hocode").ToString() & "' " & _
                                   "Union All " & _
                                   "Select Sum(0) Mastnet, " & _
                                          "Sum(0) Mastptpay, " & _
                                          "Sum(0) Mastcredit, " & _
                                          "Sum(0) Masttax, " & _
                                          "Sum(0) Detnet, " & _
                                          "Sum(0) Detptpay, " & _
                                          "Sum(0) Detcredit, " & _
                                          "Sum(0) Dettax, " & _
                                          "Sum(Nvl(Patient_Packagedetl.Pkn_Amount,0)) Detpack, " & _
                                          "Sum(0) Adjamt " & _
                                   "From Patient_Packagedetl,Packagemaster " & _
                                   "Where Patient_Packagedetl.Pk_Code = Packagemaster.Pk_Code " & _
                                   "And Patient_Packagedetl.Ip_No = '" & ipNo & "' " & _
                                   " "

            ' The package-detail branch is switched by a constant condition. With an empty dmcSlno
            ' it adds 'Y' = 'Y', so package amounts feed Detpack. With a bill serial it adds 'Y' =
            ' 'N', which matches no rows, so its sums come back null and the outer Sum ignores
            ' them, leaving Detpack to the master's package amount.
            sCmdText = sCmdText & IIf(dmcSlno = "", "And 'Y' = 'Y'", "And 'Y' = 'N'")

            ' Only packages with a positive approved amount are counted, and the closing
            ' parenthesis ends the inner Union All that the outer Select sums.
            sCmdText = sCmdText & " " & _
                                  "And Nvl(Patient_Packagedetl.Pkn_Appamount,0) > 0 " & _
                                  ") "

            oDbCommand.CommandText = sCmdText
            ' Load reads every row before the Using block disposes the reader, so the returned
            ' table does not depend on the reader or connection.
            Using oDbDataReader As OleDbDataReader = oDbCommand.ExecuteReader()
                oDataTable.Load(oDbDataReader)
            End Using
            ' The outer Select aggregates without a Group By, so the table holds one row even when
            ' no branch matches; in that case its columns are null rather than zero.
            Return oDataTable
        Catch exp As Exception
            ' The log entry records the declaring class, the method name, the exception message
            ' and the request's raw URL, and it also receives the exception itself.
            oAppSett.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name _
                                      & ": " & System.Reflection.MethodBase.GetCurrentMethod().Name & _
                                      ", Exception: " + exp.Message + "Exception Path : " + HttpContext.Current.Request.RawUrl + "- " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, exp, "", "")
            ' Callers receive Nothing rather than an empty table on failure and must test for it
            ' before reading columns.
            Return Nothing
        Finally
            ' The Finally block runs after both Return statements, so the command and connection
            ' are always disposed, whether the method succeeds or fails.
            oDbCommand.Dispose()
            oDbConnection.Dispose()
        End Try
    End Function

#End Region

End Class
