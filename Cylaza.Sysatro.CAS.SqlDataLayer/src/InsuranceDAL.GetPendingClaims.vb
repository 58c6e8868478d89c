' Assembles one Oracle SQL text by appending to a single string, runs it over OleDb and hands back
' the rows, or Nothing after logging an error. The connection is opened first because the HOSPITAL
' flag read through it decides which hospital-code conditions each branch gets. SearchMode then
' picks the outer wrapper, the extra tables and their join conditions, while the OP, IP, Pharmacy
' and Billing flags leave every branch in the text but make unwanted ones return no rows. The
' hospital filter comes from Session("HoCode") in the current web request, while the HoCode
' argument only feeds the outlet lookups. The same command object carries the flag query and then
' the main query, and the Finally block disposes both the command and the connection.
Imports System.Data.OleDb
Imports System.Web

Partial Public Class InsuranceDAL
    ''' <summary>
    ''' Builds one Oracle query that unions nine bill sources and returns the rows as a
    ''' DataTable, or Nothing after logging if anything fails. The sources are OP consolidated,
    ''' its copayded part, three IP variants, pharmacy, its copayded part, general billing and
    ''' OP direct. Every branch must return the same number of columns in the same order. Column
    ''' names come from the first branch only, so a new column has to go at the same position in
    ''' all nine.
    ''' </summary>
    Public Function GetPendingClaims(ByVal HoCode As String, ByVal TPA As String, ByVal Insurance As String, ByVal BillFrom As Date, ByVal Billto As Date, ByVal PatientID As String, ByVal PatientName As String, ByVal BillNo As String, ByVal OP As Boolean, ByVal IP As Boolean, ByVal Pharmacy As Boolean, ByVal Billing As Boolean, ByVal SearchMode As String, ByVal SerialNo As String, Optional ByVal BatchNo As String = "", Optional ByVal CustomerCode As String = "", Optional ByVal sClaimNo As String = "") As DataTable
        ' Created before the Try so the Catch block can still use it to write the error log. It
        ' also supplies the connection string.
        Dim Appset As New AppSettings

        ' Declared outside the Try so that Finally can dispose it even when opening fails.
        Dim Con As New OleDbConnection
        Dim Cmd As New OleDbCommand
        ' Starts empty and is filled only by Load. It reaches the caller only on the success path;
        ' every failure returns Nothing instead.
        Dim dtPendingClaims As New DataTable
        Dim IsMultiheading As Boolean

        ' Holds the whole statement as it grows. Branches are appended in a fixed order, and that
        ' order matters for the column names, which come from the first branch. The final Order By
        ' decides the row order.
        Dim qry As String = ""
        IsMultiheading = False
        ' Either stays empty or holds the full "to_date(...) and to_date(...)" range. Each branch
        ' checks its length before adding a Between condition.
        Dim Wh As String = ""
        ' A Date compared with Nothing tests against Date.MinValue. The range is built only
        ' when both dates are set; if either is missing, no date condition is added to any
        ' branch.
        If Not BillFrom = Nothing And Not Billto = Nothing Then
            ' InvariantCulture keeps "/" as the separator on any server culture, so the text
            ' matches the Oracle mask. The upper bound is 23:59:59 on Billto, and Between is
            ' inclusive, so the whole last day is in range.
            Wh = "to_date('" + BillFrom.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) + " 00:00:00','dd/MM/yyyy hh24:mi:ss') and to_date('" + Billto.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) + " 23:59:59','dd/MM/yyyy hh24:mi:ss')"
        End If

        ' Everything that can fail sits inside this Try: opening the connection, both queries, the
        ' session reads and loading the table. Any failure ends in the single Catch below.
        Try
            ' One connection serves both the HOSPITAL check and the main query.
            Con.ConnectionString = Appset.GetConnectionString
            ' If the connection string is wrong or the server cannot be reached, this throws.
            ' Control then goes to the Catch, which returns Nothing.
            Con.Open()
            ' A single command object is bound once and reused. Its CommandText is replaced before
            ' the main query runs.
            Cmd.Connection = Con

            '''''CHECK MULTI HEADING'''''''''''''
            Dim sMulti As String = "SELECT HOC_CENTRALHOSPITAL FROM HOSPITAL"
            ' ExecuteScalar returns Nothing when HOSPITAL has no rows and DBNull when the value is
            ' NULL. Convert.ToString turns both into an empty string, so only an exact "Y" turns
            ' the hospital filters on.
            Cmd.CommandText = sMulti
            ' Only the first column of the first HOSPITAL row is read. A value of "Y" switches
            ' every branch to the hospital-code filters below.
            Dim MultiRes As Object = Convert.ToString(Cmd.ExecuteScalar)
            '''''''''''''''''''''''''''''''''''''''

            'Master Query: Pending claim items
            If SearchMode = "PC" Then
                ' Decode treats NULL as matching NULL, so a bill with no checklist row gets
                ' 'ForNonVerifiedCheckList'. An Ins_Check other than F, P or NULL gives NULL,
                ' since no default is given.
                qry = qry + "Select Decode(Listedmast.Ins_Check,'F','ForVerifiedCheckList','P','ForPartiallyVerifiedCheckList',Null,'ForNonVerifiedCheckList') Statuscss, "
                ' Listedclaims is the alias of the wrapped union. With .* the output is Statuscss
                ' followed by every union column in branch order.
                qry = qry + "Listedclaims.*  From ("
            Else
                ' Wrapping the union in a subquery lets the claim-number filter below refer to
                ' the union's column names.
                qry = qry + "Select * From ("
            End If

            'OP consolidated bills
            qry = qry + "Select 'OPC' As Module,'OP CONSOLIDATE BILL' As Modulename,Opbillmast.Cn_Code Cn_Code,Opbillmast.Opc_Slno As Serial, "
            ' These aliases become the column names of the returned table: Module, Modulename,
            ' Cn_Code, Serial, Insslno, Ptno, Ins_Policyno, Sacode and so on. Later branches may
            ' leave their columns unaliased or use other aliases, and it makes no difference.
            qry = qry + "Patinsurance.Ins_Slno As Insslno,Opbillmast.Pt_No As Ptno,Patinsurance.Ins_Policyno As Ins_Policyno,Patient.Sa_Code As Sacode,"
            ' The unnamed '' column holds a position that every branch repeats, so later
            ' columns line up across the union.
            qry = qry + "Initcap((Select Salutation.Sac_Alias From Salutation Where Salutation.Sa_Code = Patient.Sa_Code) || '.' || Patient.Ptc_Ptname) As Patientname,'', "
            ' Due is the credit less every non-cancelled collection for this serial and
            ' module: amount, TDS, discount and disputed. An aggregate without GROUP BY always
            ' returns one row, so with no collections the due equals the credit. For example,
            ' credit 1000, collected 600, TDS 50, discount 20 and disputed 30 give a due of
            ' 300.
            qry = qry + "Opbillmast.Opn_Credit-(Select Nvl(Sum(Rcn_Amount),0) + Nvl(Sum(Rsn_Tds),0) + Nvl(Sum(Rdn_Discount),0) + Nvl(Sum(Rcn_Disput),0) "
            ' The collection lookup is keyed only on serial and module 'OPC'. The copayded branch
            ' below runs the same lookup, so one set of collections is subtracted from both the
            ' main and the copayded due of the same bill.
            qry = qry + "From Recpcollectiondetl Where Moduleslno=Opbillmast.Opc_Slno And Modules = 'OPC' And Nvl(Rcc_Cancel,'N') = 'N') Dueamount , "
            ' The HoCode argument only picks the outlet shown on OP rows. This scalar subquery
            ' fails the whole query if Vw_Opparam holds more than one row for that code.
            qry = qry + "(Select Opc_Oucode From Vw_Opparam Where Mh_Code = '" & Replace(HoCode, "'", "''") & "') Oucode, "
            ' Oucode and Outlet are both derived from the Vw_Opparam row for HoCode. When that row
            ' is missing, both columns come back NULL on every OP consolidated row.
            qry = qry + "(Select Ouc_Desc From Outlet Where Ou_Code = (Select Opc_Oucode From Vw_Opparam Where Mh_Code = '" & Replace(HoCode, "'", "''") & "')) Outlet , "
            ' Po_Code, Tp_Code and Ind_Maxlimit are unqualified, so Oracle resolves each of them
            ' by column name among the tables in this branch's FROM list.
            qry = qry + "Patinsurance.In_Code As Insurancecode, Po_Code As Pocode, Tp_Code As Tpcode, Ind_Maxlimit As Amountsanctioned, "
            ' Opdate is text in dd/mm/yyyy form, not a date. The final Order By converts this
            ' alias back with To_Date so that the sort is by date.
            qry = qry + "Opbillmast.Op_No As Opno,To_Char (Opbillmast.Opd_Date, 'dd/mm/yyyy') Opdate,"
            ' Net amount is net plus tax plus cess, less the net and tax of all non-cancelled
            ' refunds. Nvl turns "no refund" into zero, so the bill's own total is shown.
            qry = qry + "Opbillmast.Opn_Netamt + Nvl(Opbillmast.Opn_Tottax,0) + Nvl(OPBILLMAST.OPN_TOTCESS,0) "
            ' Worked example: net 900 plus tax 90 plus cess 10 gives 1000. Refunds with net 100
            ' and tax 10 bring Netamount to 890. Only refunds with cacr 'R' that are not cancelled
            ' are counted.
            qry = qry + " - nvl(( select sum( nvl(Opbillrefundmast.RON_NETAMT,0) + nvl(Opbillrefundmast.RON_TOTTAX,0) ) "
            qry = qry + "   From Opbillrefundmast Where Opbillrefundmast.Roc_Cacr='R' And Nvl(Opbillrefundmast.Roc_Cancel,'N') ='N'"
            qry = qry + " And Opbillrefundmast.Opc_Slno = Opbillmast.Opc_Slno ),0) "
            qry = qry + " As Netamount,  "
            ' Bill holds a short code for each source: OP, IP, PH, BL or OB. Con is always 'N'.
            ' The Opc_Slno column repeats the serial so that a caller has it under a second name.
            qry = qry + "'OP' As Bill,'N' As Con,Opbillmast.Opc_Slno,"
            ' Patient payable and credit are each reduced by the sum of non-cancelled refunds
            ' for the same bill serial. Nvl around the Sum makes the deduction zero when there
            ' are none.
            qry = qry + "Rpn_Ptpayable - Nvl((Select Sum(Nvl(RON_PTPAYABLE,0)) From Opbillrefundmast "
            qry = qry + " Where Opbillrefundmast.Roc_Cacr='R' And Nvl(Opbillrefundmast.Roc_Cancel,'N') ='N' "
            qry = qry + " And Opbillrefundmast.Opc_Slno = Opbillmast.Opc_Slno ),0) As Rpn_Ptpayable, "
            ' Creditamount takes off refunds only and ignores collections. For a credit of 1000
            ' with refunds of 100, Creditamount is 900 whatever has been collected, whereas
            ' Dueamount also subtracts collections.
            qry = qry + "Opn_Credit - Nvl((Select Sum(Nvl(Ron_Credit,0)) "
            qry = qry + "From Opbillrefundmast Where Opbillrefundmast.Roc_Cacr='R' And Nvl(Opbillrefundmast.Roc_Cancel,'N') ='N' "
            qry = qry + "And Opbillrefundmast.Opc_Slno = Opbillmast.Opc_Slno ),0) As Creditamount,"
            ' In this branch both Ins_Policyno and Insuranceclaim carry the policy number. The
            ' copayded branch puts its topup claim value in the Insuranceclaim slot instead.
            qry = qry + "To_Char (Visitkey.Vsd_Date, 'dd/mm/yyyy') Visitdate,Patinsurance.Ins_Policyno As Insuranceclaim, "
            ' Each name lookup is a scalar subquery that returns NULL when no master row matches.
            ' Initcap only changes the letter case of the name.
            qry = qry + "(Select Initcap(Inc_Desc) Inc_Desc   From Insurancemaster  Where In_Code = Patinsurance.In_Code) Insurance,"
            qry = qry + "(Select Initcap(Doc_Name) Doctor From Doctor Where Do_Code = Opbillmast.Do_Code) Doctor,"
            qry = qry + "(Select Initcap(Tpa_Name) Tpa_Name From Tpamaster Where Tp_Code=Patinsurance.Tp_Code) Tpa, "
            ' Oracle stores '' as NULL, so Ipno, Customer and Cucode come back as DBNull here.
            ' Customer and Cucode are empty in every branch.
            qry = qry + "'' Ipno,Opbillmast.Mh_Code,'N' Topup,'' As Customer,'' As Cucode "
            ' The tables are listed with commas, and every join, including the (+) outer joins, is
            ' written as a condition in the Where clause that follows.
            qry = qry + "From Patient,Opbillmast,Patinsurance,Visitkey "
            ' SearchMode decides the extra tables. BC joins the checklist table, BP joins
            ' claim status and submission batches, and any other mode adds neither.
            If SearchMode = "BC" Then
                ' The leading comma adds the table to the FROM list built just above. It has to be
                ' appended before the Where clause starts.
                qry = qry + ",Ins_Checkedbill "
            ElseIf SearchMode = "BP" Then
                qry = qry + ",Ins_Claimstatus,Ins_Eclaimsub "
            End If

            ' The (+) on the Patinsurance side keeps bills that have no insurance row. Their
            ' insurance, TPA and policy columns then come back NULL.
            qry = qry + "Where Opbillmast.Pt_No = Patinsurance.Pt_No(+) "
            qry = qry + "And Opbillmast.Pt_No = Patient.Pt_No "
            ' Visitkey is an inner join, so an OP consolidated bill whose visit number has no
            ' Visitkey row is left out of this branch.
            qry = qry + "And Visitkey.Vsc_Slno = Opbillmast.Op_Vistno "

            ' With "Y", the insurance row must carry the same hospital code, and only bills of
            ' the code in Session("HoCode") are kept. That session value, not the HoCode
            ' argument, does the filtering. A missing session entry throws here, and the
            ' method then returns Nothing.
            If MultiRes = "Y" Then
                qry = qry + "And Opbillmast.Mh_Code = Patinsurance.Ptc_Mhcode(+) "
                qry = qry + "And Opbillmast.Mh_Code = '" & System.Web.HttpContext.Current.Session("HoCode").ToString.Trim.Replace("'", "''") & "'"
            End If

            ' Unlike the other text filters, CustomerCode is not trimmed here, so a value made
            ' only of spaces still adds a condition. This branch matches the bill's own Cu_Code.
            If Not CustomerCode = "" Then
                qry = qry + " And Opbillmast.Cu_Code = '" & CustomerCode.Replace("'", "''") & "' "
            End If
            ' Outside BP, only open bills are listed: cacr 'R', claim flag not 'S', not
            ' cancelled and credit above zero. BP rows come through Ins_Claimstatus instead,
            ' so none of these conditions apply there.
            If Not SearchMode = "BP" Then
                ' Worked example: an open bill with a NULL Opc_Claim is read as 'N' and passes. A
                ' bill whose Opc_Claim is 'S' is excluded. So is a bill with a credit of 0 or
                ' NULL, because Nvl makes it 0 and the test needs more than 0.
                qry = qry + "And Opbillmast.Opc_Cacr = 'R' And Nvl(Opbillmast.Opc_Claim,'N') !='S' And Nvl(Opn_Cancel,'N') = 'N' And  Nvl(Opn_Credit,0) > 0 "
            End If
            ' The insurance row is tied both by patient number and by the bill's Ins_Slno. Both
            ' conditions carry (+), so the outer join still holds.
            qry = qry + "and patinsurance.INS_SLNO(+) = opbillmast.INS_SLNO "
            ' BC matches the checklist on bill number and serial only. It does not check the
            ' checklist's module or topup value, unlike the PC join at the end of the query.
            If SearchMode = "BC" Then
                ' BC keeps only bills whose checklist row has Ins_Check 'F'.
                qry = qry + " And Ins_Checkedbill.Billno = Opbillmast.Op_No And Ins_Checkedbill.Moduleslno = Opbillmast.Opc_Slno And Ins_Checkedbill.Ins_Check = 'F' "
            ElseIf SearchMode = "BP" Then
                ' Inc_Topbill 'N' picks the claim rows of the main part; the copayded branches
                ' use 'Y' for the same bill serial. Ins_Module must equal this branch's module
                ' code.
                qry = qry + "And Ins_Claimstatus.Inc_Topbill = 'N' And Ins_Claimstatus.Ins_Subno = Ins_Eclaimsub.Inn_Subno "
                qry = qry + "And Ins_Claimstatus.Ins_Mainslno = Opbillmast.Opc_Slno And Ins_Claimstatus.Ins_Module = 'OP' "

                ' A blank batch means all batches. The value is inserted as given, without
                ' trimming.
                If BatchNo.Trim.Length > 0 Then
                    qry = qry + "And Ins_Claimstatus.Ins_Subno = '" & BatchNo.Replace("'", "''") & "'"
                End If
            End If

            If PatientID.Trim.Length > 0 Then
                ' This is a substring match. Quotes are doubled so the value stays inside the
                ' literal, but % and _ typed by the user still act as LIKE wildcards.
                qry = qry + "And Patient.Pt_No Like  '%" & PatientID.Trim.Replace("'", "''") & "%' "
            End If
            If PatientName.Trim.Length > 0 Then
                ' Both sides are uppercased, so the name match ignores case.
                qry = qry + "And Upper(Patient.Ptc_Ptname) Like  '%" & PatientName.ToUpper.Trim.Replace("'", "''") & "%' "
            End If
            If BillNo.Trim.Length > 0 Then
                ' The bill number must match exactly after trimming. Unlike the patient fields, it
                ' is not a LIKE match.
                qry = qry + "And Opbillmast.Op_No = '" & BillNo.Trim.Replace("'", "''") & "' "
            End If
            If SerialNo.Trim.Length > 0 Then
                ' This restricts the branch to one bill serial. The same SerialNo is compared
                ' against each branch's own serial column.
                qry = qry + "And Opbillmast.Opc_Slno = '" & SerialNo.Trim.Replace("'", "''") & "' "
            End If
            ' This condition has no (+), so once an insurer is given, bills with no matching
            ' Patinsurance row drop out of this branch.
            If Insurance.Trim.Length > 0 Then
                qry = qry + "And Patinsurance.In_Code = '" & Insurance.Trim.Replace("'", "''") & "' "
            End If
            If TPA.Trim.Length > 0 Then
                ' Tp_Code is unqualified and is resolved by name among this branch's tables, just
                ' as in the select list.
                qry = qry + "And Tp_Code = '" & TPA.Trim.Replace("'", "''") & "' "
            End If
            If Wh.Length > 0 Then
                ' Wh already holds both bounds, so this single condition covers the whole day
                ' range from 00:00:00 to 23:59:59.
                qry = qry + "And Opbillmast.Opd_Date Between " + Wh + " "
            End If
            If OP = True Then
                ' In Oracle an empty string is NULL, so 'OP' = '' is never true and this
                ' branch yields no rows. The branch text stays in the union either way, which
                ' keeps the column layout fixed. The OP flag drives both consolidated branches
                ' and the OP direct-bill branch.
                qry = qry + "And 'OP' = 'OP' "
            Else
                qry = qry + "And 'OP' = '' "
            End If

            ' Union All keeps every row from every branch without removing duplicates. A bill that
            ' qualifies for both its main and copayded parts appears twice, and the Topup column
            ' tells the two apart.
            qry = qry + "Union All "

            'OP consolidated bills, copayded part
            qry = qry + " Select 'OPC' As Module,'OP CONSOLIDATE BILL' As Modulename,Opbillmast.Cn_Code Cn_Code, Opbillmast.Opc_Slno As Serial, "
            qry = qry + " Patinsurance.Ins_Slno As Insslno, Opbillmast.Pt_No As Ptno,Patinsurance.Ins_Policyno  As Ins_Policyno,Patient.Sa_Code As Sacode, "
            qry = qry + "Initcap((Select Salutation.Sac_Alias From Salutation Where Salutation.Sa_Code = Patient.Sa_Code) || '.' || Patient.Ptc_Ptname) As Patientname,'', "
            ' Due is the copayded credit, or zero when null, less the collections recorded for
            ' this serial under module 'OPC'.
            qry = qry + " Nvl(Opbillmast.Opn_Copayded_Credit,0)-(Select Nvl(Sum(Rcn_Amount),0) + Nvl(Sum(Rsn_Tds),0) + Nvl(Sum(Rdn_Discount),0) + Nvl(Sum(Rcn_Disput),0) "
            ' Worked example: a copayded credit of 300 with collections of 100 under 'OPC' for the
            ' same serial gives a due of 200. Those same collections are also subtracted in the
            ' main branch.
            qry = qry + "From Recpcollectiondetl Where Moduleslno=Opbillmast.Opc_Slno And Modules='OPC' And Nvl(Rcc_Cancel,'N')='N') Dueamount , "
            qry = qry + "(Select Opc_Oucode From Vw_Opparam Where Mh_Code ='" & Replace(HoCode, "'", "''") & "') Oucode, "
            qry = qry + "(Select Ouc_Desc From Outlet Where Ou_Code = (Select Opc_Oucode From Vw_Opparam Where Mh_Code ='" & Replace(HoCode, "'", "''") & "')) Outlet , "
            qry = qry + " Patinsurance.In_Code As Insurancecode, Po_Code As Pocode, Tp_Code As Tpcode, Ind_Maxlimit As Amountsanctioned, "
            qry = qry + " Opbillmast.Op_No As Opno,To_Char (Opbillmast.Opd_Date, 'dd/mm/yyyy') Opdate,"
            qry = qry + "Opbillmast.Opn_Netamt + Nvl(Opbillmast.Opn_Tottax,0) + Nvl(OPBILLMAST.OPN_TOTCESS,0)  "
            qry = qry + " - nvl(( select sum( nvl(Opbillrefundmast.RON_NETAMT,0) + nvl(Opbillrefundmast.RON_TOTTAX,0) ) "
            qry = qry + "   From Opbillrefundmast Where Opbillrefundmast.Roc_Cacr='R' And Nvl(Opbillrefundmast.Roc_Cancel,'N') ='N'"
            qry = qry + " And Opbillrefundmast.Opc_Slno = Opbillmast.Opc_Slno ),0) "
            qry = qry + " As Netamount,  "
            qry = qry + "'OP' As Bill,'N' As Con,Opbillmast.Opc_Slno,"
            qry = qry + "Rpn_Ptpayable - Nvl((Select Sum(Nvl(RON_PTPAYABLE,0)) From Opbillrefundmast "
            qry = qry + " Where Opbillrefundmast.Roc_Cacr='R' And Nvl(Opbillrefundmast.Roc_Cancel,'N') ='N' "
            qry = qry + " And Opbillrefundmast.Opc_Slno = Opbillmast.Opc_Slno ),0) As Rpn_Ptpayable, "
            ' Worked example: a copayded credit of 300 less live refunds whose copayded credit
            ' totals 50 gives Creditamount 250.
            qry = qry + " Nvl(Opbillmast.Opn_Copayded_Credit,0) - Nvl((Select Sum(Nvl(Ron_Copayded_Credit,0)) "
            qry = qry + " From Opbillrefundmast Where Opbillrefundmast.Roc_Cacr='R' And Nvl(Opbillrefundmast.Roc_Cancel,'N') ='N' "
            qry = qry + " And Opbillrefundmast.Opc_Slno = Opbillmast.Opc_Slno ),0) As Creditamount,"
            ' The topup claim value takes the Insuranceclaim position here. The Visitdate column
            ' still comes from Visitkey.
            qry = qry + " To_Char (Visitkey.Vsd_Date, 'dd/mm/yyyy') Visitdate,Opbillmast.Opc_Topupclaim As Insuranceclaim, "
            qry = qry + "(Select Initcap(Inc_Desc) Inc_Desc   From Insurancemaster  Where In_Code = Patinsurance.In_Code) Insurance, "
            qry = qry + "(Select Initcap(Doc_Name) Doctor From Doctor Where Do_Code = Opbillmast.Do_Code) Doctor, "
            qry = qry + "(Select Initcap(Tpa_Name) Tpa_Name From Tpamaster Where Tp_Code=Patinsurance.Tp_Code) Tpa, "
            ' The 'Y' literal in the Topup position marks this as the copayded row. The PC
            ' checklist join at the end depends on this value.
            qry = qry + "'' Ipno,Opbillmast.Mh_Code,'Y' Topup,'' As Customer,'' As Cucode "
            qry = qry + "From Patient,Opbillmast,Patinsurance,Visitkey "
            If SearchMode = "BC" Then
                qry = qry + " ,Ins_CheckedBill "
            ElseIf SearchMode = "BP" Then
                qry = qry + " ,INS_CLAIMSTATUS,INS_ECLAIMSUB "
            End If
            ' The same outer join as in the main branch, written with Patinsurance on the left.
            ' The (+) still sits on the Patinsurance side.
            qry = qry + "where patinsurance.PT_NO(+) = Opbillmast.PT_NO  "
            qry = qry + "And Opbillmast.Pt_No = Patient.Pt_No "
            qry = qry + "and  visitkey.VSC_SLNO = opbillmast.OP_VISTNO "
            If MultiRes = "Y" Then
                qry = qry + " And Opbillmast.Mh_Code = Patinsurance.Ptc_Mhcode(+) "
                qry = qry + "And Opbillmast.Mh_Code = '" & System.Web.HttpContext.Current.Session("HoCode").ToString.Trim.Replace("'", "''") & "'"
            End If
            If Not CustomerCode = "" Then
                ' For the copayded part, the customer filter matches the copayded customer code
                ' instead of the bill's Cu_Code.
                qry = qry + " And Opbillmast.Opc_Copayded_Cucode ='" & CustomerCode.Replace("'", "''") & "' "
            End If
            If Not SearchMode = "BP" Then
                ' The open test reads Opc_Topupclaim instead of Opc_Claim, and requires a
                ' copayded credit above zero.
                qry = qry + "And Opbillmast.Opc_Cacr = 'R' And Nvl(Opbillmast.Opc_Topupclaim,'N') != 'S' "
                qry = qry + "And Nvl(Opn_Cancel,'N')='N' And  Nvl(Opn_Copayded_Credit,0) > 0 "
            End If
            ' The insurance row is picked by the copayded insurance serial, so the insurer, TPA
            ' and policy columns can differ from the main branch for the same bill.
            qry = qry + "And Patinsurance.Ins_Slno(+) = Opbillmast.Opc_Copayded_Insslno "

            If SearchMode = "BC" Then
                qry = qry + " And   Ins_Checkedbill.Billno =Opbillmast.Op_No And Ins_Checkedbill.Moduleslno = Opbillmast.Opc_Slno And Ins_Checkedbill.Ins_Check = 'F' "
            ElseIf SearchMode = "BP" Then
                ' Inc_Topbill 'Y' selects the claim-status rows that belong to the copayded part
                ' of this serial.
                qry = qry + "And Ins_Claimstatus.Inc_Topbill = 'Y' And Ins_Claimstatus.Ins_Subno = Ins_Eclaimsub.Inn_Subno "
                qry = qry + "And Ins_Claimstatus.Ins_Mainslno = Opbillmast.Opc_Slno And Ins_Claimstatus.Ins_Module = 'OP' "
                If BatchNo.Trim.Length > 0 Then
                    qry = qry + "And Ins_Claimstatus.Ins_Subno = '" & BatchNo.Replace("'", "''") & "'"
                End If
            End If

            If PatientID.Trim.Length > 0 Then
                qry = qry + "And Patient.Pt_No Like  '%" & PatientID.Trim.Replace("'", "''") & "%' "
            End If
            If PatientName.Trim.Length > 0 Then
                qry = qry + "And Upper(Patient.Ptc_Ptname) Like  '%" & PatientName.ToUpper.Trim.Replace("'", "''") & "%' "
            End If
            If BillNo.Trim.Length > 0 Then
                qry = qry + "And Opbillmast.Op_No = '" & BillNo.Trim.Replace("'", "''") & "' "
            End If
            If SerialNo.Trim.Length > 0 Then
                qry = qry + "And Opbillmast.Opc_Slno = '" & SerialNo.Trim.Replace("'", "''") & "' "
            End If
            If Insurance.Trim.Length > 0 Then
                qry = qry + "And Patinsurance.In_Code = '" & Insurance.Trim.Replace("'", "''") & "' "
            End If
            If TPA.Trim.Length > 0 Then
                qry = qry + "And Tp_Code='" & TPA.Trim.Replace("'", "''") & "' "
            End If
            If Wh.Length > 0 Then
                qry = qry + "And Opbillmast.Opd_Date Between " + Wh + " "
            End If
            If OP = True Then
                ' As in the branch above, a false OP flag empties this branch through the NULL
                ' comparison.
                qry = qry + "And 'OP' = 'OP' "
            Else
                qry = qry + "And 'OP' = '' "
            End If

            qry = qry + "Union All "

            'IP bills without payee allocation
            qry = qry + "Select 'IPC' As Module,'IP' As Modulename,Disbillmast.Cn_Code Cn_Code, Disbillmast.Dmc_Slno As Serial, "
            qry = qry + " Patinsurance.Ins_Slno,Disbillmast.Pt_No,Patinsurance.Ins_Policyno  As Ins_Policyno,Ipadmiss.Sa_Code, "
            qry = qry + "Initcap((Select Salutation.Sac_Alias From Salutation Where Salutation.Sa_Code = Ipadmiss.Sa_Code) ||'.'|| Ipadmiss.Ptc_Ptname),'', "
            ' The due starts from Dmn_Finalcredit. Without Nvl, a NULL final credit makes the
            ' whole Dueamount NULL.
            qry = qry + "Disbillmast.Dmn_Finalcredit-(Select Nvl(Sum(Rcn_Amount),0) + Nvl(Sum(Rsn_Tds),0) + Nvl(Sum(Rdn_Discount),0) + Nvl(Sum(Rcn_Disput),0) "
            qry = qry + "From Recpcollectiondetl Where Moduleslno=Disbillmast.Dmc_Slno And Modules='IPC' And Nvl(Rcc_Cancel,'N')='N') Dueamount , "
            ' With "Y", the outlet comes from the Ipparam row of HoCode. Otherwise Ipparam is
            ' read without a condition and must hold exactly one row, or the scalar subquery
            ' fails.
            If MultiRes = "Y" Then
                ' Oucode uses "=" and fails when more than one Ipparam row matches, while Outlet
                ' uses "In" and accepts several.
                qry = qry + "(Select Ou_Code From Ipparam  Where Mh_Code ='" & Replace(HoCode, "'", "''") & "' ) Oucode, "
                qry = qry + "(Select Ouc_Desc From Outlet Where Ou_Code In (Select Ou_Code From Ipparam Where Mh_Code ='" & Replace(HoCode, "'", "''") & "' ) ) Outlet , "
            Else
                qry = qry + "(Select Ou_Code From Ipparam) Oucode, "
                qry = qry + "(Select Ouc_Desc From Outlet Where Ou_Code = (Select Ou_Code From Ipparam ) ) Outlet , "
            End If
            qry = qry + "Patinsurance.In_Code, Po_Code, Tp_Code, Ind_Maxlimit Tot_Amt_Sanctioned, "
            qry = qry + "Disbillmast.Dm_No , To_Char (Disbillmast.Dmd_Date, 'dd/mm/yyyy') Dmd_Date, "
            ' The net amount adds charged and credited sales tax and cess. Worked example: net
            ' 2000 plus 100, 50, 10 and 5 gives 2165, from which live refund net and tax are then
            ' subtracted.
            qry = qry + "Disbillmast.Dmn_Netamt+(Nvl(Dmn_Salestaxch,0)+Nvl(Dmn_Salestaxcr,0)+Nvl(Dmn_Cessch,0)+Nvl(Dmn_Cesscr,0))  "
            qry = qry + " -   nvl(( select sum( nvl(Iprefundmast.RIN_NETAMT,0) + nvl(Iprefundmast.RIN_TOTTAX,0) ) "
            qry = qry + "  From Iprefundmast Where Iprefundmast.Ric_Cacr='R' And Nvl(Iprefundmast.Ric_Cancel,'N')='N'  "
            qry = qry + " And Iprefundmast.Dmc_Slno = Disbillmast.Dmc_Slno),0) Dmn_Netamt, "
            qry = qry + " 'IP' Bill,'N' Con,Disbillmast.Dmc_Slno,"
            ' The patient payable starts from DMN_FINALPTPAYABLE and loses each live refund's
            ' patient payable for the same serial.
            qry = qry + " Disbillmast.DMN_FINALPTPAYABLE  -  Nvl((Select Sum(Nvl(RIN_PTPAYABLE,0)) "
            qry = qry + " From Iprefundmast Where Iprefundmast.Ric_Cacr='R' And Nvl(Iprefundmast.Ric_Cancel,'N')='N'  "
            qry = qry + " And Iprefundmast.Dmc_Slno = Disbillmast.Dmc_Slno),0) DMN_PTPAYABLE ,  "
            ' The credit column comes from the final credit less refund credit, and collections
            ' are not included. It sits in the Creditamount position.
            qry = qry + "Nvl(Disbillmast.Dmn_Finalcredit,0) -  "
            qry = qry + "Nvl((Select Sum(Nvl(Rin_Credit,0)) From Iprefundmast Where Iprefundmast.Ric_Cacr='R' And "
            qry = qry + "Nvl(Iprefundmast.Ric_Cancel,'N')='N' And Iprefundmast.Dmc_Slno = Disbillmast.Dmc_Slno),0), "
            ' IP bills have no visit key, so the bill date is repeated in the Visitdate position.
            ' Dmc_Insclaim fills the Insuranceclaim position.
            qry = qry + "To_Char (Disbillmast.Dmd_Date, 'dd/mm/yyyy') Dmd_Date,Disbillmast.Dmc_Insclaim, "
            qry = qry + " (Select Initcap(Inc_Desc) Inc_Desc   From Insurancemaster  Where In_Code = Patinsurance.In_Code) Insurance, "
            qry = qry + "(Select Initcap(Doc_Name) Doctor From Doctor Where Do_Code = Disbillmast.Do_Code) Doctor, "
            qry = qry + "(Select Initcap(Tpa_Name) Tpa_Name From Tpamaster Where Tp_Code=Patinsurance.Tp_Code) Tpa, "
            ' Ipno is set only by the IP, pharmacy and billing branches. The OP branches leave it
            ' NULL.
            qry = qry + " Disbillmast.Ip_No Ipno,Disbillmast.Mh_Code,'N' Topup,'' As Customer,'' As Cucode "
            ' IP bills take the patient name and salutation from Ipadmiss. The Patient table is
            ' not joined in this branch.
            qry = qry + "From Ipadmiss,Disbillmast,Patinsurance "
            If SearchMode = "BC" Then
                qry = qry + " ,Ins_Checkedbill "
            ElseIf SearchMode = "BP" Then
                qry = qry + " ,Ins_Claimstatus,Ins_Eclaimsub "
            End If
            ' Patinsurance is outer-joined through the admission's patient number, not through the
            ' bill.
            qry = qry + "Where Patinsurance.Pt_No(+)  = Ipadmiss.Pt_No  "
            ' A bill whose Dmc_Sendforapproval is 'Y' is left out of this branch in every
            ' SearchMode, BP included. The allocated branch below has no such condition.
            qry = qry + " And  Nvl(Disbillmast.Dmc_Sendforapproval,'N') <> 'Y'  "
            ' Allocated bills are listed by the next branch instead, so an IP bill comes from
            ' one of the two, never both.
            qry = qry + " and disbillmast.dmc_slno not in (select dmc_slno from disbillpayeealloc where nvl(disbillpayeealloc.dpc_cancel,'N') = 'N') "
            ' This branch filters on the bill's Cu_Code, while the allocated branch filters on the
            ' allocation's customer.
            If Not CustomerCode = "" Then
                qry = qry + " AND disbillmast.cu_code ='" & CustomerCode.Replace("'", "''") & "' "
            End If
            If MultiRes = "Y" Then
                qry = qry + " And Ipadmiss.Ipc_Mhcode = Patinsurance.Ptc_Mhcode(+) "
                qry = qry + " And Ipadmiss.Ipc_Mhcode = '" & System.Web.HttpContext.Current.Session("HoCode").ToString.Trim.Replace("'", "''") & "'"
            End If
            If Not SearchMode = "BP" Then
                ' Here the open test checks Dmn_Credit, while the due and credit columns are
                ' computed from Dmn_Finalcredit.
                qry = qry + "And Disbillmast.Dmc_Cacr   = 'R' And Nvl(Disbillmast.Dmc_Claim,'N') !='S' And Nvl(Disbillmast.Dmc_Cancel,'N')='N' "
                qry = qry + " And Nvl(Disbillmast.Dmn_Credit,0) > 0 "
            End If
            qry = qry + "And Disbillmast.Ip_No = Ipadmiss.Ip_No "
            ' The insurance serial comes from the admission, so every bill of one admission shows
            ' the same insurance row.
            qry = qry + "And Patinsurance.Ins_Slno(+) = Ipadmiss.Ins_Slno "
            If SearchMode = "BC" Then
                qry = qry + "And Ins_Checkedbill.Billno = Disbillmast.Dm_No And Ins_Checkedbill.Moduleslno = Disbillmast.Dmc_Slno And  Ins_Checkedbill.Ins_Check = 'F' "
            ElseIf SearchMode = "BP" Then
                qry = qry + " And Ins_Claimstatus.Inc_Topbill = 'N' And Ins_Claimstatus.Ins_Subno = Ins_Eclaimsub.Inn_Subno "
                ' IP claim-status rows use the module code 'IP', while the Module column of these
                ' rows says 'IPC'.
                qry = qry + "And Ins_Claimstatus.Ins_Mainslno = Disbillmast.Dmc_Slno  And Ins_Claimstatus.Ins_Module='IP' "
                If BatchNo.Trim.Length > 0 Then
                    qry = qry + " And Ins_Claimstatus.Ins_Subno='" & BatchNo.Replace("'", "''") & "'"
                End If
            End If
            If PatientID.Trim.Length > 0 Then
                ' IP branches apply the patient ID and name filters to Ipadmiss, because Patient
                ' is not joined here.
                qry = qry + "And Ipadmiss.Pt_No Like  '%" & PatientID.Trim.Replace("'", "''") & "%' "
            End If
            If PatientName.Trim.Length > 0 Then
                qry = qry + "And Upper(Ipadmiss.Ptc_Ptname) Like  '%" & PatientName.ToUpper.Trim.Replace("'", "''") & "%' "
            End If
            If BillNo.Trim.Length > 0 Then
                qry = qry + "And Disbillmast.Dm_No = '" & BillNo.Trim.Replace("'", "''") & "' "
            End If
            If SerialNo.Trim.Length > 0 Then
                qry = qry + "And Disbillmast.Dmc_Slno = '" & SerialNo.Trim.Replace("'", "''") & "' "
            End If
            If Insurance.Trim.Length > 0 Then
                qry = qry + "And Patinsurance.In_Code = '" & Insurance.Trim.Replace("'", "''") & "' "
            End If
            If TPA.Trim.Length > 0 Then
                qry = qry + "And Tp_Code = '" & TPA.Trim.Replace("'", "''") & "' "
            End If
            If Wh.Length > 0 Then
                ' IP bills are filtered by discharge-bill date, so Wh applies to Dmd_Date in this
                ' branch.
                qry = qry + "And Disbillmast.Dmd_Date Between " + Wh + " "
            End If
            If IP = True Then
                ' A false IP flag empties this branch; the IP flag drives all three IP
                ' branches.
                qry = qry + "And 'IP' = 'IP' "
            Else
                qry = qry + "And 'IP' = '' "
            End If

            qry = qry + "Union All "

            'IP bills allocated to payees
            qry = qry + "Select 'IPC' As Module,'IP' As Modulename,Disbillmast.Cn_Code Cn_Code, Disbillmast.Dmc_Slno As Serial, "
            qry = qry + " Patinsurance.Ins_Slno,Disbillmast.Pt_No,Patinsurance.Ins_Policyno  As Ins_Policyno,Ipadmiss.Sa_Code, "
            qry = qry + "Initcap((Select Salutation.Sac_Alias From Salutation Where Salutation.Sa_Code = Ipadmiss.Sa_Code) ||'.'|| Ipadmiss.Ptc_Ptname),'', "
            ' The due starts from the allocation's credit, but the collections summed are for the
            ' whole bill serial under 'IPC'. Worked example: allocations of 600 and 400 with
            ' collections of 300 give dues of 300 and 100.
            qry = qry + "Nvl(Disbillpayeealloc.Dpn_Credit,0)-(Select Nvl(Sum(Rcn_Amount),0) + Nvl(Sum(Rsn_Tds),0) + Nvl(Sum(Rdn_Discount),0) + Nvl(Sum(Rcn_Disput),0) "
            qry = qry + "From Recpcollectiondetl Where Moduleslno=Disbillmast.Dmc_Slno And Modules='IPC' And Nvl(Rcc_Cancel,'N')='N') Dueamount , "
            If MultiRes = "Y" Then
                qry = qry + "(Select Ou_Code From Ipparam  Where Mh_Code ='" & Replace(HoCode, "'", "''") & "' ) Oucode, "
                qry = qry + "(Select Ouc_Desc From Outlet Where Ou_Code In (Select Ou_Code From Ipparam Where Mh_Code ='" & Replace(HoCode, "'", "''") & "' ) ) Outlet , "
            Else
                qry = qry + "(Select Ou_Code From Ipparam) Oucode, "
                qry = qry + "(Select Ouc_Desc From Outlet Where Ou_Code = (Select Ou_Code From Ipparam ) ) Outlet , "
            End If
            qry = qry + "Patinsurance.In_Code, Po_Code, Tp_Code, Ind_Maxlimit Tot_Amt_Sanctioned, "
            qry = qry + "Disbillmast.Dm_No , To_Char (Disbillmast.Dmd_Date, 'dd/mm/yyyy') Dmd_Date, "
            qry = qry + "Disbillmast.Dmn_Netamt+(Nvl(Dmn_Salestaxch,0)+Nvl(Dmn_Salestaxcr,0)+Nvl(Dmn_Cessch,0)+Nvl(Dmn_Cesscr,0))  "
            qry = qry + " -   nvl(( select sum( nvl(Iprefundmast.RIN_NETAMT,0) + nvl(Iprefundmast.RIN_TOTTAX,0) ) "
            qry = qry + "  From Iprefundmast Where Iprefundmast.Ric_Cacr='R' And Nvl(Iprefundmast.Ric_Cancel,'N')='N'  "
            qry = qry + " And Iprefundmast.Dmc_Slno = Disbillmast.Dmc_Slno),0) Dmn_Netamt, "
            qry = qry + "'IP' Bill,'N' Con,Disbillmast.Dmc_Slno,"
            qry = qry + " Disbillmast.DMN_FINALPTPAYABLE  -  Nvl((Select Sum(Nvl(RIN_PTPAYABLE,0)) "
            qry = qry + " From Iprefundmast Where Iprefundmast.Ric_Cacr='R' And Nvl(Iprefundmast.Ric_Cancel,'N')='N'  "
            qry = qry + " And Iprefundmast.Dmc_Slno = Disbillmast.Dmc_Slno),0) DMN_PTPAYABLE ,  "
            ' Creditamount is the allocation credit less live refund credit for the whole bill
            ' serial. The refund sum is not split across allocations.
            qry = qry + "Nvl(Disbillpayeealloc.Dpn_Credit,0) -  "
            qry = qry + "Nvl((Select Sum(Nvl(Rin_Credit,0)) From Iprefundmast Where Iprefundmast.Ric_Cacr='R' And "
            qry = qry + "Nvl(Iprefundmast.Ric_Cancel,'N')='N' And Iprefundmast.Dmc_Slno = Disbillmast.Dmc_Slno),0), "
            qry = qry + "To_Char (Disbillmast.Dmd_Date, 'dd/mm/yyyy') Dmd_Date,Disbillmast.Dmc_Insclaim, "
            qry = qry + " (Select Initcap(Inc_Desc) Inc_Desc   From Insurancemaster  Where In_Code = Patinsurance.In_Code) Insurance, "
            qry = qry + "(Select Initcap(Doc_Name) Doctor From Doctor Where Do_Code = Disbillmast.Do_Code) Doctor, "
            qry = qry + "(Select Initcap(Tpa_Name) Tpa_Name From Tpamaster Where Tp_Code = Patinsurance.Tp_Code) Tpa, "
            qry = qry + " Disbillmast.Ip_No Ipno,Disbillmast.Mh_Code,'N' Topup,'' As Customer,'' As Cucode "
            ' Disbillpayeealloc joins the FROM list. Its Dmc_Slno link and its cancel test follow
            ' in the Where clause.
            qry = qry + "From Ipadmiss,Disbillmast,Disbillpayeealloc,Patinsurance "
            If SearchMode = "BC" Then
                qry = qry + " ,Ins_CheckedBill "
            ElseIf SearchMode = "BP" Then
                qry = qry + " ,Ins_Claimstatus,Ins_Eclaimsub "
            End If
            qry = qry + "Where Patinsurance.Pt_No(+)  = Ipadmiss.Pt_No  "
            If Not CustomerCode = "" Then
                ' In this branch the customer filter matches the allocation's customer, not
                ' the bill's.
                qry = qry + " And Disbillpayeealloc.Cu_Code ='" & CustomerCode.Replace("'", "''") & "' "
            End If
            If MultiRes = "Y" Then
                qry = qry + " And Ipadmiss.Ipc_Mhcode = Patinsurance.Ptc_Mhcode(+) "
                qry = qry + " And Ipadmiss.Ipc_Mhcode = '" & System.Web.HttpContext.Current.Session("HoCode").ToString.Trim.Replace("'", "''") & "'"
            End If
            If Not SearchMode = "BP" Then
                qry = qry + "And Disbillmast.Dmc_Cacr = 'R' And Nvl(Disbillmast.Dmc_Claim,'N') !='S' And Nvl(Disbillmast.Dmc_Cancel,'N')='N' "
                ' The open test here needs the allocation's own credit above zero, not the bill's
                ' Dmn_Credit.
                qry = qry + " And Nvl(Disbillpayeealloc.Dpn_Credit,0) > 0 "
            End If
            ' This inner join keeps only bills that have an allocation row. A cancelled
            ' allocation is dropped here; a bill with only cancelled allocations is listed by the previous branch.
            qry = qry + "And Disbillmast.Dmc_Slno = Disbillpayeealloc.Dmc_Slno "
            qry = qry + "And Nvl(Disbillpayeealloc.Dpc_Cancel,'N') = 'N' "
            qry = qry + "And Disbillmast.Ip_No = Ipadmiss.Ip_No "
            ' As in the unallocated branch, the insurance row comes from the admission's Ins_Slno.
            qry = qry + "And Patinsurance.Ins_Slno(+) = Ipadmiss.Ins_Slno "
            If SearchMode = "BC" Then
                qry = qry + "And Ins_Checkedbill.Billno = Disbillmast.Dm_No And Ins_Checkedbill.Moduleslno = Disbillmast.Dmc_Slno And  Ins_Checkedbill.Ins_Check = 'F' "
            ElseIf SearchMode = "BP" Then
                qry = qry + "And Ins_Claimstatus.Inc_Topbill = 'N' And Ins_Claimstatus.Ins_Subno = Ins_Eclaimsub.Inn_Subno "
                qry = qry + "And Ins_Claimstatus.Ins_Mainslno = Disbillmast.Dmc_Slno  And Ins_Claimstatus.Ins_Module='IP' "
                If BatchNo.Trim.Length > 0 Then
                    qry = qry + " And Ins_Claimstatus.Ins_Subno='" & BatchNo.Replace("'", "''") & "'"
                End If
            End If
            If PatientID.Trim.Length > 0 Then
                qry = qry + "And Ipadmiss.Pt_No Like  '%" & PatientID.Trim.Replace("'", "''") & "%' "
            End If
            If PatientName.Trim.Length > 0 Then
                qry = qry + "And Upper(Ipadmiss.Ptc_Ptname) Like  '%" & PatientName.ToUpper.Trim.Replace("'", "''") & "%' "
            End If
            If BillNo.Trim.Length > 0 Then
                qry = qry + "And Disbillmast.Dm_No = '" & BillNo.Trim.Replace("'", "''") & "' "
            End If
            If SerialNo.Trim.Length > 0 Then
                qry = qry + "And Disbillmast.Dmc_Slno = '" & SerialNo.Trim.Replace("'", "''") & "' "
            End If
            If Insurance.Trim.Length > 0 Then
                qry = qry + "And Patinsurance.In_Code = '" & Insurance.Trim.Replace("'", "''") & "' "
            End If
            If TPA.Trim.Length > 0 Then
                qry = qry + "And Tp_Code = '" & TPA.Trim.Replace("'", "''") & "' "
            End If
            If Wh.Length > 0 Then
                qry = qry + "And Disbillmast.Dmd_Date Between " + Wh + " "
            End If
            If IP = True Then
                qry = qry + "And 'IP' = 'IP' "
            Else
                qry = qry + "And 'IP' = '' "
            End If

            qry = qry + "Union All "

            'IP bills, copayded part
            qry = qry + "Select 'IPC' As Module,'IP' As Modulename,Disbillmast.Cn_Code Cn_Code, Disbillmast.Dmc_Slno As Serial, Patinsurance.Ins_Slno, "
            qry = qry + " Disbillmast.Pt_No,Patinsurance.Ins_Policyno  As Ins_Policyno,Ipadmiss.Sa_Code, "
            qry = qry + "Initcap((Select Salutation.Sac_Alias From Salutation Where Salutation.Sa_Code = Ipadmiss.Sa_Code) ||'.'|| Ipadmiss.Ptc_Ptname),'', "
            ' Worked example: a copayded credit of 500 with collections of 120 under 'IPC' for the
            ' serial gives a due of 380. The other IP branches subtract the same collections.
            qry = qry + " Nvl(Disbillmast.Dmn_Copayded_Credit,0)-(Select Nvl(Sum(Rcn_Amount),0) + Nvl(Sum(Rsn_Tds),0) + Nvl(Sum(Rdn_Discount),0) + Nvl(Sum(Rcn_Disput),0) "
            qry = qry + " From Recpcollectiondetl Where Moduleslno=Disbillmast.Dmc_Slno And Modules='IPC' And Nvl(Rcc_Cancel,'N')='N') Dueamount , "
            If MultiRes = "Y" Then
                qry = qry + " (Select Ou_Code From Ipparam Where Mh_Code ='" & Replace(HoCode, "'", "''") & "' ) Oucode, "
                qry = qry + " (Select Ouc_Desc From Outlet Where Ou_Code In (Select Ou_Code From Ipparam Where Mh_Code ='" & Replace(HoCode, "'", "''") & "' ) ) Outlet , "
            Else
                qry = qry + " (Select Ou_Code From Ipparam) Oucode, "
                qry = qry + " (Select Ouc_Desc From Outlet Where Ou_Code = (Select Ou_Code From Ipparam ) ) Outlet , "
            End If
            qry = qry + "Patinsurance.In_Code, Po_Code, Tp_Code, Ind_Maxlimit Tot_Amt_Sanctioned, "
            qry = qry + "Disbillmast.Dm_No ,To_Char (Disbillmast.Dmd_Date, 'dd/mm/yyyy') Dmd_Date, "
            qry = qry + "Disbillmast.Dmn_Netamt+(Nvl(Dmn_Salestaxch,0)+Nvl(Dmn_Salestaxcr,0)+Nvl(Dmn_Cessch,0)+Nvl(Dmn_Cesscr,0))  "
            qry = qry + " -   nvl(( select sum( nvl(Iprefundmast.RIN_NETAMT,0) + nvl(Iprefundmast.RIN_TOTTAX,0) ) "
            qry = qry + "  From Iprefundmast Where Iprefundmast.Ric_Cacr='R' And Nvl(Iprefundmast.Ric_Cancel,'N')='N'  "
            qry = qry + " And Iprefundmast.Dmc_Slno = Disbillmast.Dmc_Slno),0) Dmn_Netamt, "
            qry = qry + "'IP' Bill,'N' Con,Disbillmast.Dmc_Slno,"
            qry = qry + " Disbillmast.DMN_FINALPTPAYABLE  -  Nvl((Select Sum(Nvl(RIN_PTPAYABLE,0)) "
            qry = qry + " From Iprefundmast Where Iprefundmast.Ric_Cacr='R' And Nvl(Iprefundmast.Ric_Cancel,'N')='N'  "
            qry = qry + " And Iprefundmast.Dmc_Slno = Disbillmast.Dmc_Slno),0) DMN_PTPAYABLE ,  "
            ' Dmn_Copayded_Credit is not wrapped in Nvl, so a NULL value gives a NULL credit
            ' column. Outside BP such bills are already removed by the "> 0" test further down.
            qry = qry + "Disbillmast.Dmn_Copayded_Credit -  "
            qry = qry + "Nvl((Select Sum(Nvl(Rin_Copayded_Credit,0)) From Iprefundmast Where Iprefundmast.Ric_Cacr='R' And "
            qry = qry + "Nvl(Iprefundmast.Ric_Cancel,'N')='N' And Iprefundmast.Dmc_Slno = Disbillmast.Dmc_Slno),0), "
            ' The topup claim value is aliased Dmc_Insclaim so that it lines up with the other IP
            ' branches, but the result's column name still comes from the first branch.
            qry = qry + "To_Char (Disbillmast.Dmd_Date, 'dd/mm/yyyy') Dmd_Date,Disbillmast.Dmc_Topupclaim Dmc_Insclaim,"
            qry = qry + " (Select Initcap(Inc_Desc) Inc_Desc   From Insurancemaster  Where In_Code = Patinsurance.In_Code) Insurance, "
            qry = qry + "(Select Initcap(Doc_Name) Doctor From Doctor Where Do_Code = Disbillmast.Do_Code) Doctor, "
            qry = qry + "(Select Initcap(Tpa_Name) Tpa_Name From Tpamaster Where Tp_Code=Patinsurance.Tp_Code) Tpa, "
            ' 'Y' in the Topup position marks this as the IP copayded row for the PC checklist
            ' join.
            qry = qry + " Disbillmast.Ip_No Ipno,Disbillmast.Mh_Code,'Y' Topup,'' As Customer,'' As Cucode "
            qry = qry + "From Ipadmiss,Disbillmast,Patinsurance "
            If SearchMode = "BC" Then
                qry = qry + " ,Ins_CheckedBill "
            ElseIf SearchMode = "BP" Then
                qry = qry + " ,Ins_Claimstatus,Ins_Eclaimsub "
            End If
            ' These joins have no (+), so the bill needs a Patinsurance row matching the
            ' copayded insurance serial.
            qry = qry + "Where Patinsurance.Pt_No  = Ipadmiss.Pt_No  "
            qry = qry + "And Patinsurance.Ins_Slno = Disbillmast.Dmc_Copayded_Insslno "
            If Not CustomerCode = "" Then
                ' The customer filter matches the copayded customer code of the bill.
                qry = qry + " And Disbillmast.Dmc_Copayded_Cucode ='" & CustomerCode.Replace("'", "''") & "' "
            End If
            If MultiRes = "Y" Then
                ' Here the hospital match goes through Patinsurance.Ptc_Mhcode rather than
                ' Ipadmiss.
                qry = qry + " And Disbillmast.Mh_Code = Patinsurance.Ptc_Mhcode "
                qry = qry + "And Patinsurance.Ptc_Mhcode='" & System.Web.HttpContext.Current.Session("HoCode").ToString.Trim.Replace("'", "''") & "'"
            End If
            If Not SearchMode = "BP" Then
                qry = qry + "And Disbillmast.Dmc_Cacr = 'R' And Nvl(Disbillmast.Dmc_Topupclaim,'N') != 'S' And Nvl(Disbillmast.Dmc_Cancel,'N') = 'N' "
                ' The credit test reads the copayded credit, not Dmn_Credit of the whole bill.
                qry = qry + " And Nvl(Disbillmast.Dmn_Copayded_Credit,0) > 0 "
            End If
            qry = qry + "And Disbillmast.Ip_No = Ipadmiss.Ip_No "
            If SearchMode = "BC" Then
                qry = qry + "And   Ins_Checkedbill.Billno = Disbillmast.Dm_No And Ins_Checkedbill.Moduleslno = Disbillmast.Dmc_Slno And  Ins_Checkedbill.Ins_Check = 'F' "
            ElseIf SearchMode = "BP" Then
                qry = qry + " And Ins_Claimstatus.Inc_Topbill = 'Y' And Ins_Claimstatus.Ins_Subno = Ins_Eclaimsub.Inn_Subno "
                ' Copayded IP claim-status rows use Inc_Topbill 'Y' with module 'IP'.
                qry = qry + "And Ins_Claimstatus.Ins_Mainslno = Disbillmast.Dmc_Slno  And Ins_Claimstatus.Ins_Module = 'IP' "
                If BatchNo.Trim.Length > 0 Then
                    qry = qry + " And Ins_Claimstatus.Ins_Subno = '" & BatchNo.Replace("'", "''") & "'"
                End If
            End If
            If PatientID.Trim.Length > 0 Then
                ' The patient ID here is taken from Patinsurance.Pt_No, which equals
                ' Ipadmiss.Pt_No because of the inner join above.
                qry = qry + "And Patinsurance.Pt_No Like  '%" & PatientID.Trim.Replace("'", "''") & "%' "
            End If
            If PatientName.Trim.Length > 0 Then
                qry = qry + "And Upper(Ipadmiss.Ptc_Ptname) Like  '%" & PatientName.ToUpper.Trim.Replace("'", "''") & "%' "
            End If
            If BillNo.Trim.Length > 0 Then
                qry = qry + "And Disbillmast.Dm_No = '" & BillNo.Trim.Replace("'", "''") & "' "
            End If
            If SerialNo.Trim.Length > 0 Then
                qry = qry + "And Disbillmast.Dmc_Slno = '" & SerialNo.Trim.Replace("'", "''") & "' "
            End If
            If Insurance.Trim.Length > 0 Then
                qry = qry + "And Patinsurance.In_Code = '" & Insurance.Trim.Replace("'", "''") & "' "
            End If
            If TPA.Trim.Length > 0 Then
                qry = qry + "And Tp_Code='" & TPA.Trim.Replace("'", "''") & "' "
            End If
            If Wh.Length > 0 Then
                qry = qry + "And Disbillmast.Dmd_Date Between " + Wh + " "
            End If
            If IP = True Then
                qry = qry + "And 'IP'='IP' "
            Else
                qry = qry + "And 'IP'='' "
            End If

            qry = qry + "union all "

            'Pharmacy bills
            qry = qry + "select 'PBL' as Module,'Pharmacy' as ModuleName,PBILLMAST.PC_CNTRCODE CN_CODE, pbillmast.BMC_SLNO AS Serial, "
            qry = qry + "patinsurance.INS_SLNO, Pbillmast.PT_NO,PATINSURANCE.INS_POLICYNO  AS INS_POLICYNO,pbillmast.sa_code, "
            ' This branch uses UPPER instead of Initcap, so pharmacy names in the main branch come
            ' back in capitals. The copayded branch uses INITCAP.
            qry = qry + "UPPER((SELECT SALUTATION.SAC_ALIAS FROM SALUTATION WHERE SALUTATION.SA_CODE = PBILLMAST.SA_CODE) ||'.'|| pbillmast.HOC_PTNAME),'', "
            ' Worked example: credit 500 plus sale tax credit 25 plus cess credit 5 gives 530.
            ' Live returns of 30 bring it to 500. Collections of 200 plus pharmacy sale tax 10
            ' bring the due to 290.
            qry = qry + " (pbillmast.BMN_CREDIT+ nvl(pbillmast.BMN_SALETAXCR,0)+nvl(pbillmast.BMN_CESSCR,0)) "
            qry = qry + " - nvl((select sum(nvl(BMN_RTCREDIT,0)   + nvl(MRETMAST.MRN_CESSCR,0) + nvl(mretmast.MRN_SALETAXCR,0)   )     "
            qry = qry + " from mretmast where mretmast.MRC_CACR ='R' and nvl(mretmast.MRC_CANCEL,'N')='N'      "
            qry = qry + " and mretmast.bmc_slno = pbillmast.bmc_slno ),0) "
            qry = qry + " -(select NVL(SUM(RCN_AMOUNT),0) + NVL(SUM(RSN_TDS),0) "
            ' The pharmacy due also subtracts collected pharmacy sale tax and cess, which the
            ' other modules' collection sums leave out.
            qry = qry + "+ NVL(SUM(RDN_DISCOUNT),0) + NVL(SUM(RCN_DISPUT),0) + NVL(SUM(RSN_PHSALETAX),0) + NVL(SUM(RSN_PHCESS),0)  from RECPCOLLECTIONDETL where moduleslno=pbillmast.BMC_SLNO and modules='PBL' "
            qry = qry + "and NVL(RCC_CANCEL,'N')='N') DUEAMOUNT , "
            ' Pharmacy rows take the outlet from the bill itself; HoCode is not used.
            qry = qry + "                  PBILLMAST.ou_code OUCODE, "
            qry = qry + " (select OUC_DESC from outlet where ou_code=PBILLMAST.OU_CODE) OUTLET , "
            qry = qry + "patinsurance.IN_CODE, PO_CODE, TP_CODE, IND_MAXLIMIT TOT_AMT_SANCTIONED, "
            qry = qry + "pbillmast.BM_NO ,TO_CHAR ( pbillmast.BMD_DATE, 'dd/mm/yyyy') BMD_DATE, "
            ' The pharmacy net amount adds both charged and credited sale tax and cess, then takes
            ' off the same parts of live returns.
            qry = qry + " pbillmast.BMN_NETAMT+ (nvl(BMN_SALETAXCH,0)+nvl(BMN_SALETAXCR,0)+nvl(BMN_CESSCH,0)+nvl(BMN_CESSCR,0))    "
            qry = qry + " - nvl((select sum( nvl(mretmast.MRN_NETAMT,0) + nvl(mretmast.MRN_SALETAXCH,0) + nvl(MRETMAST.MRN_CESSCR,0)        "
            qry = qry + " + nvl(mretmast.MRN_SALETAXCR,0) + nvl(mretmast.MRN_CESSCH,0) )    from mretmast where mretmast.MRC_CACR ='R' and nvl(mretmast.MRC_CANCEL,'N')='N'         "
            qry = qry + "  and mretmast.bmc_slno = pbillmast.bmc_slno ),0) BMN_NETAMT ,       "
            qry = qry + "'PH' bill,'N' con,pbillmast.BMC_SLNO,"
            ' The patient payable is RPN_FINALPTPAYABLE less live returns' final patient payable.
            ' The column is unaliased, and the name comes from the first branch.
            qry = qry + " pbillmast.RPN_FINALPTPAYABLE - nvl((select sum( nvl(mretmast.RPN_FINALRTPTPAYABLE,0) )  "
            qry = qry + "  from mretmast where mretmast.MRC_CACR ='R' and nvl(mretmast.MRC_CANCEL,'N')='N'        "
            qry = qry + "  and mretmast.bmc_slno = pbillmast.bmc_slno ),0) ,       "
            ' Creditamount repeats the due's first part, credit plus taxes less returns, but
            ' without subtracting collections.
            qry = qry + "  (pbillmast.BMN_CREDIT+ nvl(pbillmast.BMN_SALETAXCR,0)+nvl(pbillmast.BMN_CESSCR,0)) -       "
            qry = qry + "  nvl((select sum(nvl(BMN_RTCREDIT,0)   + nvl(MRETMAST.MRN_CESSCR,0) + nvl(mretmast.MRN_SALETAXCR,0)   )           "
            qry = qry + "   from mretmast where mretmast.MRC_CACR ='R' and nvl(mretmast.MRC_CANCEL,'N')='N'       "
            qry = qry + "     and mretmast.bmc_slno = pbillmast.bmc_slno ),0) ,    "
            ' The pharmacy claim flag column bmc_insclame fills the Insuranceclaim position.
            qry = qry + " TO_CHAR ( pbillmast.BMD_DATE, 'dd/mm/yyyy') BMD_DATE,pbillmast.bmc_insclame,        "
            qry = qry + " (SELECT InitCap(INC_DESC) INC_DESC  FROM insurancemaster  WHERE IN_CODE = PATINSURANCE.IN_CODE) Insurance, "
            qry = qry + "(SELECT InitCap(DOC_NAME) Doctor FROM DOCTOR WHERE DO_CODE = PBILLMAST.DO_CODE) Doctor, "
            qry = qry + "(select InitCap(TPA_NAME) TPA_NAME from TPAMASTER where TP_CODE=PATINSURANCE.TP_CODE) TPA, "
            qry = qry + " pbillmast.IP_NO IPNO,pbillmast.MH_CODE,'N' TOPUP,'' As Customer,'' As CUCODE "
            ' Pharmacy bills carry their own patient name and salutation, so neither Patient nor
            ' Ipadmiss is joined.
            qry = qry + "from pbillmast,patinsurance "
            If SearchMode = "BC" Then
                qry = qry + " ,Ins_CheckedBill "
            ElseIf SearchMode = "BP" Then
                qry = qry + " ,INS_CLAIMSTATUS,INS_ECLAIMSUB "
            End If
            ' Patinsurance is tied only through the bill's INS_SLNO, with no patient-number
            ' condition in this branch.
            qry = qry + "where patinsurance.INS_SLNO(+) = pbillmast.INS_SLNO  "
            If Not SearchMode = "BP" Then
                qry = qry + "and nvl(pbillmast.BMN_CREDIT,0) > 0 "
                qry = qry + "and pbillmast.BMC_CACR   = 'R' and nvl(pbillmast.BMC_CANCEL,'N')='N' "
                ' Nvl(BMC_CLAIM,'0')='0' passes only a null or '0' flag, so a flag of 'S' is
                ' already excluded here.
                qry = qry + "and nvl(BMC_CLAIM,'0')='0' AND NVL(pbillmast.BMC_CLAIM,'N') !='S' "
            End If
            If MultiRes = "Y" Then
                qry = qry + "and PBILLMAST.mh_code = PATINSURANCE.PTC_MHCODE(+) "
                qry = qry + "AND PBILLMAST.mh_code = '" & System.Web.HttpContext.Current.Session("HoCode").ToString.Trim.Replace("'", "''") & "'"
            End If
            If SearchMode = "BC" Then
                qry = qry + "and   Ins_CheckedBill.BILLNO = pbillmast.BM_NO AND Ins_CheckedBill.MODULESLNO = pbillmast.BMC_SLNO AND  Ins_CheckedBill.Ins_Check = 'F' "
            ElseIf SearchMode = "BP" Then
                qry = qry + " AND INS_CLAIMSTATUS.INC_TOPBILL = 'N' AND INS_CLAIMSTATUS.INS_SUBNO = INS_ECLAIMSUB.INN_SUBNO "
                qry = qry + "AND INS_CLAIMSTATUS.INS_MAINSLNO = pbillmast.BMC_SLNO   AND INS_CLAIMSTATUS.INS_MODULE = 'PH' "
                If BatchNo.Trim.Length > 0 Then
                    qry = qry + " AND INS_CLAIMSTATUS.INS_SUBNO = '" & BatchNo.Replace("'", "''") & "'"
                End If
            End If
            If PatientID.Trim.Length > 0 Then
                qry = qry + "and Pbillmast.PT_NO like  '%" & PatientID.Trim.Replace("'", "''") & "%' "
            End If
            If PatientName.Trim.Length > 0 Then
                qry = qry + "and Upper(pbillmast.HOC_PTNAME) like  '%" & PatientName.ToUpper.Trim.Replace("'", "''") & "%' "
            End If
            If BillNo.Trim.Length > 0 Then
                qry = qry + "and pbillmast.BM_NO = '" & BillNo.Trim.Replace("'", "''") & "' "
            End If
            If SerialNo.Trim.Length > 0 Then
                qry = qry + "and pbillmast.BMC_SLNO = '" & SerialNo.Trim.Replace("'", "''") & "' "
            End If
            If Insurance.Trim.Length > 0 Then
                qry = qry + "and patinsurance.in_code = '" & Insurance.Trim.Replace("'", "''") & "' "
            End If
            If TPA.Trim.Length > 0 Then
                qry = qry + "and tp_code = '" & TPA.Trim.Replace("'", "''") & "' "
            End If
            If Wh.Length > 0 Then
                qry = qry + "and pbillmast.BMD_DATE between " + Wh + " "
            End If
            If Pharmacy = True Then
                ' A false Pharmacy flag empties this branch and the pharmacy copayded branch
                ' below.
                qry = qry + "and 'PH' = 'PH' "
            Else
                qry = qry + "and 'PH' = '' "
            End If
            ' This customer condition comes after the module flag, but every condition is ANDed,
            ' so its position does not change the result.
            If Not CustomerCode = "" Then
                qry = qry + " AND pbillmast.cu_code ='" & CustomerCode.Replace("'", "''") & "' "
            End If

            qry = qry + "union all "

            'Pharmacy bills, copayded part
            qry = qry + "select 'PBL' as Module,'Pharmacy' as ModuleName,PBILLMAST.PC_CNTRCODE CN_CODE, pbillmast.BMC_SLNO AS Serial, "
            ' Ptno comes from Patinsurance here, and the inner join below makes it the insured
            ' patient of the copayded serial.
            qry = qry + "patinsurance.INS_SLNO, patinsurance.PT_NO,PATINSURANCE.INS_POLICYNO  AS INS_POLICYNO,pbillmast.sa_code, "
            qry = qry + "INITCAP((SELECT SALUTATION.SAC_ALIAS FROM SALUTATION WHERE SALUTATION.SA_CODE = PBILLMAST.SA_CODE) ||'.'|| pbillmast.HOC_PTNAME),'', "
            ' The due and the credit in this branch both start from the bill's full BMN_CREDIT,
            ' not BMN_COPAYDED_CREDIT. The figures therefore match the main pharmacy row, while
            ' the filter below uses the copayded credit.
            qry = qry + " (pbillmast.BMN_CREDIT+ nvl(pbillmast.BMN_SALETAXCR,0)+nvl(pbillmast.BMN_CESSCR,0)) "
            qry = qry + " - nvl((select sum(nvl(BMN_RTCREDIT,0)   + nvl(MRETMAST.MRN_CESSCR,0) + nvl(mretmast.MRN_SALETAXCR,0)   )     "
            qry = qry + " from mretmast where mretmast.MRC_CACR ='R' and nvl(mretmast.MRC_CANCEL,'N')='N'      "
            qry = qry + " and mretmast.bmc_slno = pbillmast.bmc_slno ),0) "
            qry = qry + " -(select NVL(SUM(RCN_AMOUNT),0) + NVL(SUM(RSN_TDS),0) "
            qry = qry + "+ NVL(SUM(RDN_DISCOUNT),0) + NVL(SUM(RCN_DISPUT),0) + NVL(SUM(RSN_PHSALETAX),0) + NVL(SUM(RSN_PHCESS),0)  from RECPCOLLECTIONDETL where moduleslno=pbillmast.BMC_SLNO and modules='PBL' "
            qry = qry + "and NVL(RCC_CANCEL,'N')='N') DUEAMOUNT , "
            qry = qry + " PBILLMAST.ou_code OUCODE,(select OUC_DESC from outlet where ou_code=PBILLMAST.OU_CODE) OUTLET , "
            qry = qry + "patinsurance.IN_CODE, PO_CODE, TP_CODE, IND_MAXLIMIT TOT_AMT_SANCTIONED, "
            qry = qry + "pbillmast.BM_NO ,TO_CHAR(pbillmast.BMD_DATE, 'dd/mm/yyyy') BMD_DATE, "
            qry = qry + " pbillmast.BMN_NETAMT+ (nvl(BMN_SALETAXCH,0)+nvl(BMN_SALETAXCR,0)+nvl(BMN_CESSCH,0)+nvl(BMN_CESSCR,0))    "
            qry = qry + " - nvl((select sum( nvl(mretmast.MRN_NETAMT,0) + nvl(mretmast.MRN_SALETAXCH,0) + nvl(MRETMAST.MRN_CESSCR,0)        "
            qry = qry + " + nvl(mretmast.MRN_SALETAXCR,0) + nvl(mretmast.MRN_CESSCH,0) )    from mretmast where mretmast.MRC_CACR ='R' and nvl(mretmast.MRC_CANCEL,'N')='N'         "
            qry = qry + "  and mretmast.bmc_slno = pbillmast.bmc_slno ),0) BMN_NETAMT ,       "
            qry = qry + "'PH' bill,'N' con,pbillmast.BMC_SLNO,"
            qry = qry + " pbillmast.RPN_FINALPTPAYABLE - nvl((select sum( nvl(mretmast.RPN_FINALRTPTPAYABLE,0) )  "
            qry = qry + "  from mretmast where mretmast.MRC_CACR ='R' and nvl(mretmast.MRC_CANCEL,'N')='N'        "
            qry = qry + "  and mretmast.bmc_slno = pbillmast.bmc_slno ),0) ,       "
            qry = qry + "  (pbillmast.BMN_CREDIT+ nvl(pbillmast.BMN_SALETAXCR,0)+nvl(pbillmast.BMN_CESSCR,0)) -       "
            qry = qry + "  nvl((select sum(nvl(BMN_RTCREDIT,0)   + nvl(MRETMAST.MRN_CESSCR,0) + nvl(mretmast.MRN_SALETAXCR,0)   )           "
            qry = qry + "   from mretmast where mretmast.MRC_CACR ='R' and nvl(mretmast.MRC_CANCEL,'N')='N'       "
            qry = qry + "     and mretmast.bmc_slno = pbillmast.bmc_slno ),0) ,    "
            ' The topup claim flag fills the Insuranceclaim position for the copayded pharmacy
            ' row.
            qry = qry + " TO_CHAR ( pbillmast.BMD_DATE, 'dd/mm/yyyy') BMD_DATE,pbillmast.BMC_TOPUPCLAIM, "
            qry = qry + " (SELECT InitCap(INC_DESC) INC_DESC  FROM insurancemaster  WHERE IN_CODE = PATINSURANCE.IN_CODE) Insurance, "
            qry = qry + "(SELECT InitCap(DOC_NAME) Doctor FROM DOCTOR WHERE DO_CODE = PBILLMAST.DO_CODE) Doctor, "
            qry = qry + "(select InitCap(TPA_NAME) TPA_NAME from TPAMASTER where TP_CODE=PATINSURANCE.TP_CODE) TPA, "
            qry = qry + " pbillmast.IP_NO IPNO,pbillmast.MH_CODE,'Y' TOPUP,'' As Customer,'' As CUCODE "
            qry = qry + "from pbillmast,patinsurance "
            If SearchMode = "BC" Then
                qry = qry + " ,Ins_CheckedBill "
            ElseIf SearchMode = "BP" Then
                qry = qry + " ,INS_CLAIMSTATUS,INS_ECLAIMSUB "
            End If
            ' This is an inner join on the copayded insurance serial, so pharmacy bills without
            ' such a Patinsurance row drop out of this branch.
            qry = qry + "where patinsurance.INS_SLNO = pbillmast.BMC_COPAYDED_INSSLNO  "
            If Not SearchMode = "BP" Then
                ' Open copayded bills need a copayded credit above zero and a topup claim flag
                ' that is null or '0'.
                qry = qry + "and nvl(pbillmast.BMN_COPAYDED_CREDIT,0) > 0 "
                qry = qry + "and pbillmast.BMC_CACR = 'R' and nvl(pbillmast.BMC_CANCEL,'N') = 'N' "
                qry = qry + "and nvl(BMC_TOPUPCLAIM,'0') = '0' AND NVL(pbillmast.BMC_TOPUPCLAIM,'N') != 'S' "
            End If
            If MultiRes = "Y" Then
                ' Both conditions are inner (no (+)), so the copayded insurance row must carry the
                ' session's hospital code.
                qry = qry + " and PBILLMAST.mh_code = PATINSURANCE.PTC_MHCODE AND PATINSURANCE.PTC_MHCODE='" & System.Web.HttpContext.Current.Session("HoCode").ToString.Trim.Replace("'", "''") & "'"
            End If
            If SearchMode = "BC" Then
                qry = qry + "and   Ins_CheckedBill.BILLNO      =    pbillmast.BM_NO AND Ins_CheckedBill.MODULESLNO=pbillmast.BMC_SLNO AND  Ins_CheckedBill.Ins_Check='F' "
            ElseIf SearchMode = "BP" Then
                qry = qry + " AND INS_CLAIMSTATUS.INC_TOPBILL= 'Y' AND INS_CLAIMSTATUS.INS_SUBNO=INS_ECLAIMSUB.INN_SUBNO  AND INS_CLAIMSTATUS.INS_MAINSLNO=pbillmast.BMC_SLNO  AND INS_CLAIMSTATUS.INS_MODULE='PH' "
                If BatchNo.Trim.Length > 0 Then
                    qry = qry + " AND INS_CLAIMSTATUS.INS_SUBNO='" & BatchNo.Replace("'", "''") & "'"
                End If
            End If
            If PatientID.Trim.Length > 0 Then
                qry = qry + "and patinsurance.PT_NO like  '%" & PatientID.Trim.Replace("'", "''") & "%' "
            End If
            If PatientName.Trim.Length > 0 Then
                qry = qry + "and Upper(pbillmast.HOC_PTNAME) like  '%" & PatientName.ToUpper.Trim.Replace("'", "''") & "%' "
            End If
            If BillNo.Trim.Length > 0 Then
                qry = qry + "and pbillmast.BM_NO = '" & BillNo.Trim.Replace("'", "''") & "' "
            End If
            If SerialNo.Trim.Length > 0 Then
                qry = qry + "and pbillmast.BMC_SLNO = '" & SerialNo.Trim.Replace("'", "''") & "' "
            End If
            If Insurance.Trim.Length > 0 Then
                qry = qry + "and patinsurance.in_code = '" & Insurance.Trim.Replace("'", "''") & "' "
            End If
            If TPA.Trim.Length > 0 Then
                qry = qry + "and tp_code = '" & TPA.Trim.Replace("'", "''") & "' "
            End If
            If Wh.Length > 0 Then
                qry = qry + "and pbillmast.BMD_DATE between " + Wh + " "
            End If
            If Pharmacy = True Then
                qry = qry + "and 'PH'='PH' "
            Else
                qry = qry + "and 'PH'='' "
            End If
            If Not CustomerCode = "" Then
                ' The customer filter matches the bill's cu_code, even though this is the copayded
                ' branch.
                qry = qry + " AND pbillmast.cu_code ='" & CustomerCode.Replace("'", "''") & "' "
            End If

            qry = qry + "union all "

            'BL claims
            qry = qry + "select 'BIL' as Module,'Billing' as ModuleName,BILLMAST.CN_CODE CN_CODE, billmast.BMC_SLNO AS Serial, "
            qry = qry + " patinsurance.INS_SLNO, Billmast.PT_NO,PATINSURANCE.INS_POLICYNO  AS INS_POLICYNO,billmast.sa_code, "
            qry = qry + "Initcap((SELECT SALUTATION.SAC_ALIAS FROM SALUTATION WHERE SALUTATION.SA_CODE = BILLMAST.SA_CODE ) ||'.'|| billmast.PTC_NAME) ,'', "
            ' Worked example: credit 800 less live refund credit 100 gives 700. Collections of 250
            ' with no TDS, discount or dispute leave a due of 450.
            qry = qry + " billmast.BMN_CREDIT "
            qry = qry + " - nvl((select sum(nvl(BMN_RTCREDIT,0))   "
            qry = qry + " from REFUNDBILLMAST       where REFUNDBILLMAST.RFC_CACR='R' and nvl(REFUNDBILLMAST.RFC_CANCEL,'N')='N' "
            qry = qry + " and REFUNDBILLMAST.bmc_slno=billmast.bmc_slno),0) "
            qry = qry + " -(select NVL(SUM(RCN_AMOUNT),0) + NVL(SUM(RSN_TDS),0) + NVL(SUM(RDN_DISCOUNT),0) + NVL(SUM(RCN_DISPUT),0)  "
            qry = qry + "  from RECPCOLLECTIONDETL where moduleslno=billmast.BMC_SLNO and modules='BIL' and NVL(RCC_CANCEL,'N')='N') DUEAMOUNT , "
            qry = qry + "                  BILLMAST.ou_code OUCODE,(select OUC_DESC from outlet where ou_code=BILLMAST.OU_CODE) OUTLET , "
            qry = qry + "patinsurance.IN_CODE, PO_CODE, TP_CODE, IND_MAXLIMIT TOT_AMT_SANCTIONED, "
            qry = qry + "billmast.BM_NO ,TO_CHAR ( billmast.BMD_DATE, 'dd/mm/yyyy') BMD_DATE, "
            ' Each part goes through Nvl, so a NULL net amount counts as zero here. The OP and IP
            ' branches do not wrap their net amount this way.
            qry = qry + " Nvl(billmast.BMN_NETAMT,0)+ Nvl(billmast.Bmn_Tottax,0) + Nvl(billmast.BMN_TOTCESS,0)             "
            qry = qry + " - nvl(( select sum( nvl(REFUNDBILLMAST.RFN_NETAMT,0) + nvl(RFN_TOTTAX,0) + nvl(RFN_TOTCESS,0) )             "
            qry = qry + " from REFUNDBILLMAST where REFUNDBILLMAST.RFC_CACR='R' and nvl(REFUNDBILLMAST.RFC_CANCEL,'N')='N' "
            qry = qry + " and REFUNDBILLMAST.bmc_slno=billmast.bmc_slno),0) ,                                              "
            qry = qry + "  'BL' bill,'N' con,  "
            ' Billmast.BMC_SLNO fills the serial-repeat position, and the patient payable follows
            ' it, less live refund payable.
            qry = qry + "  billmast.BMC_SLNO,billmast.RPN_PTPAYABLE  "
            qry = qry + "  - nvl((select sum(nvl(RPN_RTPTPAYABLE,0))  "
            qry = qry + "  from REFUNDBILLMAST where REFUNDBILLMAST.RFC_CACR='R' and nvl(REFUNDBILLMAST.RFC_CANCEL,'N')='N'  "
            qry = qry + "  and REFUNDBILLMAST.bmc_slno=billmast.bmc_slno),0) RPN_PTPAYABLE, "
            qry = qry + " billmast.BMN_CREDIT - nvl((select sum(nvl(BMN_RTCREDIT,0))   from REFUNDBILLMAST                  "
            qry = qry + "where REFUNDBILLMAST.RFC_CACR='R' and nvl(REFUNDBILLMAST.RFC_CANCEL,'N')='N' and REFUNDBILLMAST.bmc_slno=billmast.bmc_slno),0), "
            ' The bill date again fills the Visitdate position, and bic_insclame fills
            ' Insuranceclaim.
            qry = qry + "TO_CHAR ( billmast.BMD_DATE, 'dd/mm/yyyy') BMD_DATE,billmast.bic_insclame, "
            qry = qry + " (SELECT InitCap(INC_DESC) INC_DESC   FROM insurancemaster  WHERE IN_CODE = PATINSURANCE.IN_CODE) Insurance, "
            qry = qry + "(SELECT InitCap(DOC_NAME) Doctor FROM DOCTOR WHERE DO_CODE = BILLMAST.DO_CODE) Doctor, "
            qry = qry + "(select InitCap(TPA_NAME) TPA_NAME from TPAMASTER where TP_CODE=PATINSURANCE.TP_CODE) TPA, "
            qry = qry + " billmast.IP_NO IPNO,billmast.MH_CODE,'N' TOPUP,'' As Customer,'' As CUCODE "
            qry = qry + "from billmast,patinsurance "
            If SearchMode = "BC" Then
                qry = qry + " ,Ins_CheckedBill "
            ElseIf SearchMode = "BP" Then
                qry = qry + " ,INS_CLAIMSTATUS,INS_ECLAIMSUB "
            End If
            ' Patinsurance is outer-joined by the bill's patient number and, a few conditions
            ' later, by its INS_SLNO.
            qry = qry + "where patinsurance.PT_NO(+)  = billmast.PT_NO "
            If Not SearchMode = "BP" Then
                qry = qry + "and nvl(billmast.BMN_CREDIT,0) > 0 "
                ' Only a NULL or '0' BIC_CLAIM passes, so the "!= 'S'" test that follows adds
                ' nothing to it.
                qry = qry + "  and nvl(BIC_CLAIM,'0')='0' "
                qry = qry + "and billmast.BMC_CACR   = 'R' and nvl(billmast.BMC_CANCEL,'N')='N' AND NVL(billmast.BIC_CLAIM,'N') !='S'  "
            End If
            qry = qry + "and patinsurance.INS_SLNO(+) = billmast.INS_SLNO "
            If MultiRes = "Y" Then
                qry = qry + " and BILLMAST.mh_code=PATINSURANCE.PTC_MHCODE(+) "
                qry = qry + "AND BILLMAST.mh_code='" & System.Web.HttpContext.Current.Session("HoCode").ToString.Trim.Replace("'", "''") & "'"
            End If
            If SearchMode = "BC" Then
                qry = qry + "and Ins_CheckedBill.BILLNO = billmast.BM_NO AND Ins_CheckedBill.MODULESLNO=billmast.BMC_SLNO AND  Ins_CheckedBill.Ins_Check='F' "
            ElseIf SearchMode = "BP" Then
                qry = qry + " AND INS_CLAIMSTATUS.INC_TOPBILL = 'N' AND INS_CLAIMSTATUS.INS_SUBNO = INS_ECLAIMSUB.INN_SUBNO "
                ' Billing claim-status rows use module code 'BL'.
                qry = qry + "AND INS_CLAIMSTATUS.INS_MAINSLNO = billmast.BMC_SLNO   AND INS_CLAIMSTATUS.INS_MODULE = 'BL' "
                If BatchNo.Trim.Length > 0 Then
                    qry = qry + " AND INS_CLAIMSTATUS.INS_SUBNO='" & BatchNo.Replace("'", "''") & "'"
                End If
            End If
            If PatientID.Trim.Length > 0 Then
                qry = qry + "and Billmast.PT_NO like  '%" & PatientID.Trim.Replace("'", "''") & "%' "
            End If
            If PatientName.Trim.Length > 0 Then
                qry = qry + "and Upper(billmast.PTC_NAME) like  '%" & PatientName.ToUpper.Trim.Replace("'", "''") & "%' "
            End If
            If BillNo.Trim.Length > 0 Then
                qry = qry + "and billmast.BM_NO = '" & BillNo.Trim.Replace("'", "''") & "' "
            End If
            If SerialNo.Trim.Length > 0 Then
                qry = qry + "and billmast.BMC_SLNO = '" & SerialNo.Trim.Replace("'", "''") & "' "
            End If
            If Insurance.Trim.Length > 0 Then
                qry = qry + "and patinsurance.in_code = '" & Insurance.Trim.Replace("'", "''") & "' "
            End If
            If TPA.Trim.Length > 0 Then
                qry = qry + "and tp_code = '" & TPA.Trim.Replace("'", "''") & "' "
            End If
            If Wh.Length > 0 Then
                qry = qry + "and billmast.BMD_DATE between " + Wh + " "
            End If
            If Billing = True Then
                ' A false Billing flag empties the general billing branch.
                qry = qry + "and 'BL' = 'BL' "
            Else
                qry = qry + "and 'BL' = '' "
            End If
            If Not CustomerCode = "" Then
                qry = qry + " AND billmast.cu_code ='" & CustomerCode.Replace("'", "''") & "' "
            End If

            qry = qry + "union all "

            'OP direct bills
            qry = qry + "select 'OPR' as Module,'OP Direct Bill' as ModuleName,RECEIPTMAST.CN_CODE CN_CODE, receiptmast.RPC_SLNO AS Serial, "
            qry = qry + "patinsurance.INS_SLNO, Receiptmast.PT_NO,PATINSURANCE.INS_POLICYNO  AS INS_POLICYNO,Patient.sa_code, "
            qry = qry + "Initcap((SELECT SALUTATION.SAC_ALIAS FROM SALUTATION WHERE SALUTATION.SA_CODE = PATIENT.SA_CODE) ||'.'||  Patient.PTC_PTNAME),'',  "
            ' Worked example: receipt credit 600 less live refund credit 50 gives 550. Collections
            ' of 200 under 'OPR' leave a due of 350.
            qry = qry + " receiptmast.RPN_CREDIT "
            qry = qry + " - nvl((select sum(nvl(RPN_RTCREDIT,0))   "
            qry = qry + " from refundreceiptmast where refundreceiptmast.RFC_CACR='R'   "
            qry = qry + "  and nvl(refundreceiptmast.RFC_CANCEL,'N') ='N' and refundreceiptmast.RPC_SLNO = receiptmast.RPC_SLNO ),0) "
            qry = qry + " - (select NVL(SUM(RCN_AMOUNT),0) + NVL(SUM(RSN_TDS),0) + NVL(SUM(RDN_DISCOUNT),0) + NVL(SUM(RCN_DISPUT),0)  "
            qry = qry + "from RECPCOLLECTIONDETL where moduleslno=receiptmast.RPC_SLNO and modules='OPR' and NVL(RCC_CANCEL,'N')='N') DUEAMOUNT , "
            ' As in the OP consolidated branches, the outlet comes from Vw_Opparam for the HoCode
            ' argument.
            qry = qry + "                 (select opc_oucode from VW_OPPARAM where mh_code ='" & Replace(HoCode, "'", "''") & "') OUCODE, "
            qry = qry + " (SELECT OUC_DESC FROM OUTLET WHERE OU_CODE = (SELECT OPC_OUCODE FROM VW_OPPARAM WHERE MH_CODE ='" & Replace(HoCode, "'", "''") & "') ) OUTLET , "
            qry = qry + "patinsurance.IN_CODE, PO_CODE, TP_CODE, IND_MAXLIMIT TOT_AMT_SANCTIONED, "
            qry = qry + "receiptmast.RP_NO, TO_CHAR ( receiptmast.RPD_DATE, 'dd/mm/yyyy') RPD_DATE,"
            ' The receipt net amount adds only total tax, with no cess. Refund net and tax are
            ' subtracted.
            qry = qry + " Nvl(receiptmast.RPN_NETAMT,0) + Nvl(Receiptmast.Rpn_Tottax,0) "
            qry = qry + "  -   nvl(( select sum( nvl(refundreceiptmast.RFN_NETAMT,0) + nvl(refundreceiptmast.RFN_TOTTAX,0) ) "
            qry = qry + " from refundreceiptmast where refundreceiptmast.RFC_CACR='R' and nvl(refundreceiptmast.RFC_CANCEL,'N') ='N'  "
            qry = qry + " and refundreceiptmast.RPC_SLNO = receiptmast.RPC_SLNO ),0) ,  "
            ' Bill is 'OB' here, which is also the Ins_Module value this branch uses in BP.
            qry = qry + "'OB' bill,'N' con,receiptmast.RPC_SLNO, "
            qry = qry + " RPN_PTPAYABLE - nvl((select sum(nvl(RPN_RTPTPAYABLE,0))   from refundreceiptmast  "
            qry = qry + " where refundreceiptmast.RFC_CACR='R' and nvl(refundreceiptmast.RFC_CANCEL,'N') ='N'  "
            qry = qry + " and refundreceiptmast.RPC_SLNO = receiptmast.RPC_SLNO ),0) , "
            qry = qry + " RPN_CREDIT - nvl((select sum(nvl(RPN_RTCREDIT,0))   "
            qry = qry + "from refundreceiptmast where refundreceiptmast.RFC_CACR='R' and nvl(refundreceiptmast.RFC_CANCEL,'N') ='N' "
            ' The receipt's visit date fills Visitdate, and rpc_claim fills Insuranceclaim.
            qry = qry + "and refundreceiptmast.RPC_SLNO = receiptmast.RPC_SLNO ),0) ,TO_CHAR (VISITKEY.VSD_DATE, 'dd/mm/yyyy') VSD_DATE,receiptmast.rpc_claim, "
            qry = qry + " (SELECT InitCap(INC_DESC) INC_DESC   FROM insurancemaster  WHERE IN_CODE = PATINSURANCE.IN_CODE) Insurance, "
            qry = qry + "(SELECT InitCap(DOC_NAME) Doctor FROM DOCTOR WHERE DO_CODE = receiptmast.DO_CODE) Doctor, "
            qry = qry + "(select InitCap(TPA_NAME) TPA_NAME from TPAMASTER where TP_CODE=PATINSURANCE.TP_CODE) TPA, "
            qry = qry + "'' IPNO,receiptmast.MH_CODE,'N' TOPUP,'' As Customer,'' As CUCODE "
            qry = qry + "from Patient,receiptmast,patinsurance,visitkey "
            If SearchMode = "BC" Then
                qry = qry + " ,Ins_CheckedBill "
            ElseIf SearchMode = "BP" Then
                qry = qry + " ,INS_CLAIMSTATUS,INS_ECLAIMSUB "
            End If
            qry = qry + "where patinsurance.PT_NO(+)  = Receiptmast.PT_NO  "
            ' Patient is outer-joined, so a receipt without a patient row is still listed with
            ' an empty name. A name filter drops it, because Upper of NULL never matches LIKE.
            qry = qry + "And Receiptmast.Pt_No = Patient.Pt_No(+) "
            ' Visitkey is inner-joined, so a receipt without a matching visit row is left out.
            qry = qry + "and  visitkey.VSC_SLNO    = receiptmast.VSC_SLNO "
            If Not SearchMode = "BP" Then
                ' Outside BP, a receipt must have cacr 'R', must not be cancelled and must have a
                ' credit above zero.
                qry = qry + "and receiptmast.RPC_CACR   = 'R' and nvl(RPC_CANCEL,'N')='N' and  nvl(RPN_CREDIT,0) > 0 "
                qry = qry + " and nvl(RPC_CLAIM,'0')='0'  AND NVL(receiptmast.rpc_cLAIM,'N') !='S'  "
            End If
            qry = qry + "and patinsurance.INS_SLNO(+) = receiptmast.INS_SLNO "
            If MultiRes = "Y" Then
                qry = qry + " and RECEIPTMAST.mh_code=PATINSURANCE.PTC_MHCODE(+)"
                qry = qry + "AND RECEIPTMAST.mh_code ='" & System.Web.HttpContext.Current.Session("HoCode").ToString.Trim.Replace("'", "''") & "'"
            End If
            If SearchMode = "BC" Then
                qry = qry + "and Ins_CheckedBill.BILLNO = receiptmast.RP_NO "
                qry = qry + "AND Ins_CheckedBill.MODULESLNO = receiptmast.RPC_SLNO AND  Ins_CheckedBill.Ins_Check = 'F' "
            ElseIf SearchMode = "BP" Then
                qry = qry + " AND INS_CLAIMSTATUS.INC_TOPBILL = 'N' AND INS_CLAIMSTATUS.INS_SUBNO = INS_ECLAIMSUB.INN_SUBNO "
                ' The Module column says 'OPR', but claim-status rows for these receipts are
                ' matched with Ins_Module 'OB'.
                qry = qry + "AND INS_CLAIMSTATUS.INS_MAINSLNO = receiptmast.RPC_SLNO  AND INS_CLAIMSTATUS.INS_MODULE = 'OB' "
                If BatchNo.Trim.Length > 0 Then
                    qry = qry + " AND INS_CLAIMSTATUS.INS_SUBNO = '" & BatchNo.Replace("'", "''") & "'"
                End If
            End If
            If PatientID.Trim.Length > 0 Then
                ' The patient ID is matched on the receipt's own PT_NO, so it still applies when
                ' the outer-joined Patient row is missing.
                qry = qry + "and Receiptmast.PT_NO like  '%" & PatientID.Trim.Replace("'", "''") & "%' "
            End If
            If PatientName.Trim.Length > 0 Then
                qry = qry + "and Upper(Patient.PTC_PTNAME) like  '%" & PatientName.ToUpper.Trim.Replace("'", "''") & "%' "
            End If
            If BillNo.Trim.Length > 0 Then
                qry = qry + "and receiptmast.RP_NO = '" & BillNo.Trim.Replace("'", "''") & "' "
            End If
            If SerialNo.Trim.Length > 0 Then
                qry = qry + "and receiptmast.RPC_SLNO = '" & SerialNo.Trim.Replace("'", "''") & "' "
            End If
            If Insurance.Trim.Length > 0 Then
                qry = qry + "and patinsurance.in_code = '" & Insurance.Trim.Replace("'", "''") & "' "
            End If
            If TPA.Trim.Length > 0 Then
                qry = qry + "and tp_code = '" & TPA.Trim.Replace("'", "''") & "' "
            End If
            If Wh.Length > 0 Then
                ' RPD_DATE is unqualified and resolves by column name among the joined tables.
                qry = qry + "and RPD_DATE between " + Wh + " "
            End If
            If OP = True Then
                qry = qry + "and 'OP' = 'OP' "
            Else
                qry = qry + "and 'OP' = '' "
            End If
            If Not CustomerCode = "" Then
                qry = qry + " AND receiptmast.cu_code ='" & CustomerCode.Replace("'", "''") & "' "
            End If

            ' Only PC adds the status wrapper. Other modes close the union with a plain
            ' parenthesis below.
            If SearchMode = "PC" Then
                ' An outer join to INS_CHECKEDBILL on Serial, Module and Topup, so bills with
                ' no checklist row are still listed. The Module and Topup literals of each
                ' branch are the join keys here; changing them changes which checklist row a
                ' bill matches.
                qry = qry + ") ListedClaims, INS_CHECKEDBILL ListedMast where ListedClaims.Serial=ListedMast.MODULESLNO(+) and  ListedClaims.Module=ListedMast.MODULES(+) and ListedClaims.Topup=ListedMast.INC_TOPUPCLAIM(+) "
            Else
                ' This closes the "Select * From (" opened at the top. The subquery needs no alias
                ' for the outer Where and Order By to use its columns.
                qry = qry + ")"
                If Not sClaimNo.Trim = "" Then
                    ' Ins_Policyno is the first branch's alias, so the claim number is matched
                    ' against the policy or claim value each branch puts there. This filter is
                    ' only added outside PC mode; in PC mode sClaimNo has no effect.
                    qry = qry + " where INS_POLICYNO='" & sClaimNo.Trim.Replace("'", "''") & "' "
                End If
            End If
            ' OPDATE is the first branch's alias and names that column for every branch. Its
            ' values are To_Char text in dd/mm/yyyy form, so the descending order converts
            ' them back to dates before comparing.
            qry = qry + " Order By To_Date(OPDATE,'dd/mm/yyyy') DESC"
            ' The same command now carries the main query, replacing the HOSPITAL check text.
            Cmd.CommandText = qry
            ' Load takes the column names from the reader, so they are the first branch's
            ' aliases, plus Statuscss in front in PC mode. Using closes the reader before the
            ' connection is closed.
            Using dr As OleDbDataReader = Cmd.ExecuteReader
                ' Load reads every row into the table, and a result with no rows leaves the table
                ' empty but not Nothing.
                dtPendingClaims.Load(dr)
            End Using
            ' This closes the connection on success; Finally disposes it on every path.
            Con.Close()

            ' Returning inside the Try still runs the Finally block before control leaves the
            ' method.
            Return dtPendingClaims
        Catch ex As Exception
            ' The error is logged and Nothing is returned, so callers must test for Nothing
            ' rather than for an empty table. The log line reads HttpContext.Current.Request
            ' and needs a live request.
            Appset.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Nothing is the only failure signal. The exception itself is not rethrown to the
            ' caller.
            Return Nothing
        Finally
            ' This runs after both the return and the catch. Disposing the connection also
            ' closes it when an exception left it open.
            Cmd.Dispose()
            ' Disposal follows the command. It runs after the explicit Close on success and after
            ' the Catch on failure.
            Con.Dispose()
        End Try
    End Function
End Class
