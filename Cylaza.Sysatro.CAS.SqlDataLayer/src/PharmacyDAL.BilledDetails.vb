' Reads one pharmacy bill, picked by its bill serial, into a DataTable with one row per bill line.
' Each row repeats the bill header next to the item, tax, insurance, doctor and lookup columns.
' PB_BilledDetails first runs a scalar query on vw_opparam for the session's HoCode to learn the
' payroll setting. It then builds one large Oracle SELECT by string concatenation and runs it on
' the same OleDb command and connection. Switches change the text: Initcap wrapping of item text,
' netting out non-cancelled returns through two inline views, and ordering by item name or by line
' serial. OleDb binds '?' placeholders by position, so each value is added right after the text
' holding its placeholder, and failures are logged and give Nothing.
Imports Cylaza.Sysatro.CAS.Core
Imports System.Data.OleDb
Imports System.Data.OracleClient
Imports System.Web
Partial Public Class PharmacyDAL

#Region " Pharmacy Prescription Dal "

#Region "Prescription Billing"

#Region "PB_BilledDetails"

#End Region

    ''' <summary>
    ''' bmcslno picks the bill. bNameinAsc sorts lines by item description instead of line serial.
    ''' bNotshowRetItem nets returned quantities and amounts out of every money column and drops
    ''' fully returned lines. sLoweCase set to "Y" wraps item, batch, category, manufacturer and
    ''' generic text in Initcap. The caller owns the returned table. On any exception the result is
    ''' Nothing, so callers must check for it.
    ''' </summary>
    Public Function PB_BilledDetails(ByVal bmcslno As String, Optional ByVal bNameinAsc As Boolean = False, Optional ByVal bNotshowRetItem As Boolean = False, Optional ByVal sLoweCase As String = "") As DataTable

        Dim sAppSettingsObj As New AppSettings
        Dim UserAttendCmd As New OleDbCommand
        Dim UserAttendCon As New OleDbConnection
        Dim retDt As New DataTable
        Dim strSql As String
        Dim bEmploycode As String
        Dim strEmpcode As String = ""
        ' Defaults to "N", so the employee-name subquery is left out unless the payroll lookup
        ' below returns exactly "Y".
        bEmploycode = "N"
        Try
            ' The flag is reused as SQL text. "Y" becomes the function name Initcap, and any other
            ' value becomes empty. With it empty, an expression like "(Meddesc.Itc_Desc)" is only
            ' a parenthesised column, so the text keeps its stored case.
            If sLoweCase = "Y" Then
                sLoweCase = "Initcap"
            Else
                sLoweCase = ""
            End If
            UserAttendCon.ConnectionString = sAppSettingsObj.GetConnectionString
            UserAttendCon.Open()
            UserAttendCmd.Connection = UserAttendCon

            strEmpcode = " select nvl(OPC_PAYROLL,'N') OPC_PAYROLL from vw_opparam where " & _
                         " MH_CODE=?"
            ' Needs a live web request with session state. Convert.ToString turns a missing HoCode
            ' into an empty string rather than Nothing.
            UserAttendCmd.Parameters.AddWithValue("?", Convert.ToString(HttpContext.Current.Session("HoCode")))

            UserAttendCmd.CommandText = strEmpcode
            ' When no vw_opparam row matches, ExecuteScalar gives Nothing and the check further
            ' down treats it like "N". The Nvl in the query keeps a null setting from arriving as
            ' DBNull.
            bEmploycode = CType(UserAttendCmd.ExecuteScalar, String)
            ' Clearing here matters because the same command object is reused. Without it, the
            ' HoCode value would take the first '?' slot of the main query and shift every later
            ' bill-serial value by one.
            UserAttendCmd.Parameters.Clear()
            ' The main query returns one row per Pbilldetl line of the bill, with the Pbillmast
            ' header columns repeated on each row.
            strSql = "Select Pbillmast.Bmc_Cacr, "
            strSql += "Pbillmast.Bmc_Ipop, "
            strSql += "Pbillmast.Pt_No, "
            strSql += "Pbillmast.Sa_Code, "
            strSql += "Pbillmast.Hoc_Ptname, "
            strSql += "Pbillmast.Do_Code, "
            strSql += "Pbillmast.Cu_Code, "
            strSql += "Pbillmast.Bmn_Disper, "
            strSql += "Pbillmast.Bd_Code, "
            strSql += "To_Char(Pbillmast.Bmd_Date,'dd/MM/yyyy') Bmd_Date, "
            strSql += "To_Char(Pbillmast.Bmd_Date,'dd/MM/yyyy hh:mi:ss AM') Billdate, "
            strSql += "Pbillmast.Bm_No, "
            strSql += "Pbillmast.Us_Code, "
            strSql += "Users.Usc_Name, "
            strSql += "Pbillmast.Bmc_Slno, "
            strSql += "Pbillmast.Pc_Cntrcode, "
            ' With returns netted out, the summed return header totals are subtracted from the
            ' bill totals. For example, gross 1000 with 200 returned gives Bmn_Gramt 800. For a
            ' bill with no returns the outer-joined Mretmast columns are null, and Nvl makes the
            ' subtraction 0.
            strSql += "Nvl(Pbillmast.Bmn_Gramt,0) " & If(bNotshowRetItem = True, "- Nvl(Mretmast.Mrn_Gramt,0)", "") & " Bmn_Gramt, "
            strSql += "Nvl(Pbillmast.Bmn_Netamt,0) " & If(bNotshowRetItem = True, "- Nvl(Mretmast.Mrn_Netamt,0)", "") & " Bmn_Netamt, "
            strSql += "Pbillmast.Bmn_Collected, "
            strSql += "Pbillmast.Bmn_Balance, "
            strSql += "Pbillmast.Bmn_Adjpaid, "
            strSql += "Pbillmast.Bmn_Adjrecv, "
            strSql += "Nvl(Pbillmast.Bmn_Disamt,'0') " & If(bNotshowRetItem = True, "- Nvl(Mretmast.Mrn_Disamt,0)", "") & " Bmn_Disamt, "
            strSql += "Pbillmast.Ip_No, "
            strSql += "Pbillmast.Da_Code, "
            strSql += "Pbillmast.Bmc_Cashtype, "
            strSql += "Pbillmast.Bmc_Name, "
            strSql += "To_Char(Pbillmast.Bmd_Chqdate,'dd/MM/yyyy') Bmd_Chqdate, "
            strSql += "Nvl(Pbillmast.Rpn_Ptpayable,0) " & If(bNotshowRetItem = True, "- Nvl(Mretmast.Rpn_Rtptpayable,0)", "") & " Rpn_Ptpayable, "
            strSql += "Nvl(Pbillmast.Rpn_Totcopayment,'0') " & If(bNotshowRetItem = True, "- Nvl(Mretmast.Rpn_Rttotcopayment,0)", "") & " Rpn_Totcopayment, "
            strSql += "Pbillmast.Bmc_No, "
            strSql += "Pbillmast.Bmc_Insclame, "
            strSql += "Nvl(Pbillmast.Bmn_Advamount,'0') Bmn_Advamount, "
            strSql += "Pbillmast.Vsc_Slno, "
            strSql += "Pbillmast.Ins_Slno, "
            strSql += "Nvl(Pbillmast.Sc_Code,'') Sc_Code, "
            strSql += "Nvl(Pbillmast.Bmn_Cash,0) " & If(bNotshowRetItem = True, "- Nvl(Mretmast.Mrn_Cash,0)", "") & " Bmn_Cash, "
            strSql += "Pbillmast.Bmc_Chqno, "
            strSql += "Pbillmast.Bmc_Accno, "
            strSql += "To_Char(Pbillmast.Bmd_Expdate,'dd/MM/yyyy') Bmd_Expdate, "
            strSql += "Pbillmast.Bmc_Cardno, "
            strSql += "Pbillmast.Bmc_Cardname, "
            strSql += "Nvl(Pbillmast.Bmn_Credit,0) " & If(bNotshowRetItem = True, "- Nvl(Mretmast.Bmn_Rtcredit,0)", "") & " Bmn_Credit, "
            strSql += "Nvl(Pbillmast.Bmn_Cheque,0) " & If(bNotshowRetItem = True, "- Nvl(Mretmast.Mrn_Cheque,0)", "") & " Bmn_Cheque, "
            strSql += "Nvl(Pbillmast.Bmn_Card,0) " & If(bNotshowRetItem = True, "- Nvl(Mretmast.Mrn_Card,0)", "") & " Bmn_Card, "
            ' Correlated subquery over this bill's lines. The outer Nvl gives '0' when the sum
            ' finds no rows.
            strSql += "(Select Nvl(Sum(Pdetl.Bdn_Amount),'0') From Pbilldetl Pdetl "
            strSql += "Where Nvl(Pdetl.Rpc_Scheme,'N') = 'N' "
            strSql += "And Pdetl.Bmc_Slno = Pbillmast.Bmc_Slno "
            strSql += "And Nvl(Pbilldetl.Rpc_Scheme,'N') = 'Y') Noninsured, "
            ' Decode trace: a cash bill ('C') with no scheme code gets the sum of all its line
            ' amounts. A cash bill with a scheme code matches no branch of the inner Decode and
            ' gets null. Any other Bmc_Cacr value takes the second, scheme-filtered subquery.
            strSql += "Decode(Pbillmast.Bmc_Cacr,'C',Decode(Nvl(Pbillmast.Sc_Code,'N'),'N', "
            strSql += "(Select Sum(Pbilldetl.Bdn_Amount) From Pbilldetl "
            strSql += "Where Pbilldetl.Bmc_Slno = Pbillmast.Bmc_Slno)),  "
            strSql += "(Select Sum(Pdetl.Bdn_Amount) From Pbilldetl Pdetl "
            strSql += "Where Nvl(Pdetl.Rpc_Scheme,'N') = 'N' "
            strSql += "And Pdetl.Bmc_Slno = Pbillmast.Bmc_Slno "
            strSql += "And Nvl(Pbilldetl.Rpc_Scheme,'N') = 'Y')) Nonisured, "
            ' A Y/N flag derived from whether the bill has an insurance serial. A null Ins_Slno
            ' becomes '0' and so 'N'. Staffcredit below does the same with the employee code.
            strSql += "Decode(Nvl(Pbillmast.Ins_Slno,'0'),'0','N','Y') Insurance, "
            strSql += "Decode(Nvl(Pbillmast.Bmc_Empcode,'0'),'0','N','Y') Staffcredit, "
            strSql += "Pbillmast.Co_Code, "
            strSql += "Nvl(Pbillmast.Bmn_Saletaxch,0) " & If(bNotshowRetItem = True, "- Nvl(Mretmast.Mrn_Saletaxch,0)", "") & " Bmn_Saletaxch1, "
            strSql += "Nvl(Pbillmast.Bmn_Cessch,0) " & If(bNotshowRetItem = True, "- Nvl(Mretmast.Mrn_Cessch,0)", "") & " Bmn_Cessch1, "
            strSql += "Nvl(Pbillmast.Bmn_Saletaxcr,0) " & If(bNotshowRetItem = True, "- Nvl(Mretmast.Mrn_Saletaxcr,0)", "") & " Bmn_Saletaxcr1, "
            ' Looks up the department through the bill's doctor and that doctor's speciality,
            ' title-cased, with every '&' doubled in the description.
            strSql += "(Select Initcap(Replace(Department.Dpc_Desc,'&','&&'))  "
            strSql += "From Pbillmast,Doctor,Department,Speciality "
            strSql += "Where Pbillmast.Do_Code = Doctor.Do_Code "
            strSql += "And Pbillmast.Bmc_Slno = Pbilldetl.Bmc_Slno "
            strSql += "And Department.Dp_Code = Speciality.Dp_Code "
            strSql += "And Doctor.Sp_Code = Speciality.Sp_Code) Dpc_Desc, "
            strSql += "Nvl(Pbillmast.Bmn_Cesscr,0) Bmn_Cesscr1, "
            strSql += "Nvl(Pbillmast.Rpn_Finalptpayable,0) " & If(bNotshowRetItem = True, "- Nvl(Mretmast.Rpn_Finalrtptpayable,0)", "") & " Rpn_Finalptpayable, "
            strSql += "Pbillmast.Bmc_Cccode, "
            strSql += "Pbillmast.Ins_Phapprovalcode, "
            strSql += "Pbillmast.Bmn_Yearage, "
            strSql += "Pbillmast.Bmn_Monthage, "
            strSql += "Pbillmast.Bmn_Dayage, "
            strSql += "Nvl(Pbillmast.Bmc_Pinhouse,'N') Bmc_Pinhouse, "
            strSql += "Pbillmast.Bmc_Refdocode, "
            strSql += "Pbillmast.Bmc_Mobileno, "
            strSql += "Pbillmast.Bmc_Loadd2, "
            strSql += "Pbillmast.Bmc_Loadd1, "
            strSql += "Pbillmast.Dc_Code, "
            ' Constant empty columns, so the result always carries Discategory and Disauthority
            ' whatever the joins find.
            strSql += "'' Discategory, "
            strSql += "'' Disauthority, "
            strSql += "Pbillmast.Ca_Code, "
            strSql += "Pbillmast.Bmc_Ptcode, "
            strSql += "Pbillmast.Bmn_Pcolledcash, "
            strSql += "Pbillmast.Bmn_Pbalancecashreturn, "
            strSql += "Pbillmast.Bmc_Ccauthcode, "
            strSql += "Nvl(Pbillmast.Ptc_Sex,'O') Ptc_Sex, "
            strSql += "Nvl(bmc_b2bcustomer,'')bmc_b2bcustomer,Custom.Cuc_Name B2BCuc_Name, "
            strSql += "Meddesc.Mc_Code, "
            ' With sLoweCase empty this is "(Meddesc.Itc_Desc)". With it set, it is
            ' "Initcap(Meddesc.Itc_Desc)". The same pattern applies to batch number, category
            ' alias, manufacturer alias and generic name.
            strSql += "" & sLoweCase & "(Meddesc.Itc_Desc) Itc_Desc, "
            strSql += "Nvl(Meddesc.Itc_Alias,'') Itc_Alias, "
            strSql += "" & sLoweCase & "(Pbilldetl.Itc_Batchno) Itc_Batchno, "
            ' Net quantity when returns are hidden. For example, 10 sold and 4 returned gives
            ' Bdn_Qty 6, and loose units are netted the same way against Bdn_Retlos.
            strSql += "Nvl(Pbilldetl.Bdn_Qty,0) " & If(bNotshowRetItem = True, "- Nvl(Pbilldetl.Bdn_Retqty,0)", "") & " Bdn_Qty, "
            strSql += "Nvl(Pbilldetl.Bdn_Loose,0) " & If(bNotshowRetItem = True, "- Nvl(Pbilldetl.Bdn_Retlos,0)", "") & " Bdn_Loose, "
            strSql += "Pbilldetl.Itn_Mrp, "
            strSql += "Pbilldetl.Ou_Code, "
            strSql += "Pbilldetl.Bm_No, "
            strSql += "Pbilldetl.Bmc_Slno, "
            strSql += "Pbilldetl.It_Code, "
            strSql += "Pbilldetl.Pc_Cntrcode, "
            strSql += "To_Char(Pbilldetl.Itd_Expdate,'dd/MM/yyyy') Itd_Expdate, "
            strSql += "Pbilldetl.Itd_Expdate Expirydate, "
            strSql += "To_Char(Pbilldetl.Bmd_Date,'dd/MM/yyyy') Bmd_Date, "
            strSql += "Pbilldetl.Bmc_Cacr, "
            strSql += "To_Char(Pbilldetl.Itd_Docdt,'dd/MM/yyyy') Itd_Docdt, "
            strSql += "Pbilldetl.Itc_Doctype, "
            strSql += "Pbilldetl.Itn_Prate, "
            strSql += "Pbilldetl.Itn_Strip, "
            strSql += "Pbilldetl.Bdc_Cancel, "
            strSql += "Pbilldetl.Itc_Slno, "
            strSql += "Pbilldetl.Su_Code, "
            strSql += "Pbilldetl.Itn_Pack, "
            strSql += "Pbilldetl.Tx_Code, "
            strSql += "Pbilldetl.Itc_Docno, "
            strSql += "Pbilldetl.Pbc_Itc_Breakable Itc_Breakable, "
            strSql += "Pbilldetl.Pbn_Itn_Breakqty Itn_Breakqty, "
            strSql += "Pbilldetl.Mcc_Stockable, "
            strSql += "Pbilldetl.Mcc_Batchrqd, "
            strSql += "Nvl(Pbilldetl.Txn_Salper,0) Txn_Salper, "
            strSql += "Nvl(Pbilldetl.Pbn_Cessper,0) Cessperc, "
            ' The line amount is reduced by the returned amount after return discount. For
            ' example, 500 billed and a return of 120 with 20 discount gives 500 - (120 - 20) =
            ' 400.
            strSql += "Nvl(Pbilldetl.Bdn_Amount,0) " & If(bNotshowRetItem = True, "- (Nvl(Mretdetl.Mrn_Amount,0) - Nvl(Mretdetl.Mrn_Disamt,0))", "") & " Bdn_Amount, "
            strSql += "Pbilldetl.Bdn_Qoh, "
            strSql += "Pbilldetl.Bdn_Lqoh, "
            strSql += "Pbilldetl.Itc_Purtype, "
            strSql += "Pbilldetl.Itc_Mrptype, "
            strSql += "Nvl(Pbilldetl.Bdn_Retqty,0) Bdn_Retqty, "
            strSql += "Nvl(Pbilldetl.Bdn_Retlos,0) Bdn_Retlos, "
            strSql += "Pbilldetl.Itn_Actmrp, "
            strSql += "Pbilldetl.Bdn_Slno, "
            strSql += "Nvl(Pbilldetl.Opc_Slno,'') Opc_Slno, "
            strSql += "Pbilldetl.Itn_Originalmrp, "
            strSql += "Nvl(Pbilldetl.Bmn_Disamt,'0') " & If(bNotshowRetItem = True, "- Nvl(Mretdetl.Mrn_Disamt,0)", "") & " Detdisamt, "
            strSql += "Pbilldetl.Bmn_Disper Detdisper, "
            strSql += "Nvl(Pbilldetl.Rpn_Copaymentper,'0') Detcoperc, "
            strSql += "Nvl(Pbilldetl.Rpn_Copayment,'0') " & If(bNotshowRetItem = True, "- Nvl(Mretdetl.Rpn_Rtcopayment,0)", "") & " Detcoamt, "
            strSql += "Nvl(Pbilldetl.Rpc_Scheme,'N') Rpc_Scheme, "
            strSql += "Pbilldetl.Pdn_Barcode, "
            strSql += "Nvl(Pbilldetl.Pbc_Itc_Breakable,'N') Pbc_Itc_Breakable, "
            strSql += "Nvl(Pbilldetl.Pbn_Itn_Breakqty,0) Pbn_Itn_Breakqty, "
            strSql += "Nvl(Pbilldetl.Bmn_Saletax,'0') " & If(bNotshowRetItem = True, "- Nvl(Mretdetl.Mrn_Saletax,0)", "") & " Bmn_Saletax, "
            strSql += "Nvl(Pbilldetl.Bmn_Cess,'0') " & If(bNotshowRetItem = True, "- Nvl(Mretdetl.Mrn_Cess,0)", "") & " Bmn_Cess, "
            strSql += "Pbilldetl.Ins_Phdtlapprovalcode, "
            strSql += "Nvl(Pbilldetl.Ins_Medappreq,'N') Ins_Medappreq, "
            strSql += "Pbilldetl.Pbc_Ipoppkcode, "
            strSql += "Nvl(Pbilldetl.Pbc_Ipoppakage,'N') Pbc_Ipoppakage, "
            ' Fixed row-state columns: every row comes back with Saved '1' and Removed and Edited
            ' '0'.
            strSql += "'1' Saved, "
            strSql += "'0' Removed, "
            strSql += "'0' Edited, "
            strSql += "Uom.Unc_Alias, "
            strSql += "Doctor.Doc_Name, "
            strSql += "Doctor.Doc_Qual, "
            strSql += "Salutation.Sac_Alias, "
            strSql += "Pattype.Ptc_Desc, "
            strSql += "Customer.Cuc_Name, "
            strSql += "Refdoctor.Doc_Name Refdoctorn, "
            strSql += "Bed.Bdc_No, "
            strSql += "Discountauthority.Dac_Desc, "
            strSql += "Discountcategory.Dcc_Desc, "
            strSql += "Creditauthauthority.Cac_Desc, "
            strSql += "Department.Dpc_Desc, "
            strSql += "Phaparam.Phc_Tinnumber, "
            strSql += "Pbillmast.Bmn_Billtocken, "
            strSql += "Bmc_Remark, "
            strSql += "Pbillmast.Bmc_Cancel, "
            strSql += "Initcap(Department.Dpc_Alias) Dpc_Alias, "
            strSql += "Nvl(Pbilldetl.Ins_Phdtlapprovalcode,' ') Ins_Phdtlapprovalcode, "
            ' This subquery holds the first '?' of the main query. That is why its bill-serial
            ' value is the first parameter added after the Clear above.
            strSql += "(Select Distinct Nvl(" & sLoweCase & "(Medcategory.Mcc_Alias),'') "
            strSql += "From Medcategory,Pbilldetl "
            strSql += "Where Medcategory.Mc_Code = Meddesc.Mc_Code "
            strSql += "And Meddesc.It_Code = Pbilldetl.It_Code "
            strSql += "And Pbilldetl.Bmc_Slno = Pbillmast.Bmc_Slno "
            strSql += "And Pbillmast.Bmc_Slno = ?) Mcc_Alias, "
            ' A Nothing bill serial is sent as an empty string, not as a null parameter. The same
            ' If(bmcslno, "") form is used for every later placeholder.
            UserAttendCmd.Parameters.AddWithValue("?", If(bmcslno, ""))

            strSql += "(Select Nvl(Sum(Bdn_Amount),0) From Pbilldetl Pdetl "
            strSql += "Where Nvl(Rpc_Scheme,'N') = 'N' "
            strSql += "And Pdetl.Bmc_Slno = Pbillmast.Bmc_Slno "
            strSql += "And Nvl(Pbilldetl.Rpc_Scheme,'N') = 'Y') Noninsuredamt, "
            strSql += "Nvl(Schememast.Scc_Desc,'') Scc_Desc, "
            ' The insurer description is found by reading the bill's own Ins_Slno through a nested
            ' subquery, which uses the second '?'.
            strSql += "(Select Inc_Desc From Insurancemaster,Patinsurance "
            strSql += "Where Insurancemaster.In_Code = Patinsurance.In_Code "
            strSql += "And Ins_Slno = (Select Ins_Slno From Pbillmast Where Bmc_Slno = ?)) Inc_Desc, "
            UserAttendCmd.Parameters.AddWithValue("?", If(bmcslno, ""))
            ' The policy name comes from one of two matches on the bill's hospital: a patient
            ' insurance row matched on third-party code, or one with no third-party code matched
            ' on insurer. UNION ALL stacks both.
            strSql += "(Select Distinct Poc_Name "
            strSql += "From Patinsurance,Policymaster "
            strSql += "Where Patinsurance.Po_Code = Policymaster.Po_Code "
            strSql += "And Patinsurance.Tp_Code = Policymaster.Tp_Code "
            strSql += "And Policymaster.Mh_Code = Pbillmast.Mh_Code "
            strSql += "And Patinsurance.Ptc_Mhcode = Pbillmast.Mh_Code "
            strSql += "And Patinsurance.Ins_Slno (+) = Pbillmast.Ins_Slno "
            strSql += "Union All "
            strSql += "Select Distinct Poc_Name "
            strSql += "From Patinsurance,Policymaster "
            strSql += "Where Patinsurance.Po_Code = Policymaster.Po_Code "
            strSql += "And Patinsurance.In_Code = Policymaster.In_Code "
            strSql += "And Patinsurance.Tp_Code Is Null "
            strSql += "And Policymaster.Mh_Code = Pbillmast.Mh_Code "
            strSql += "And Patinsurance.Ptc_Mhcode = Pbillmast.Mh_Code "
            strSql += "And Patinsurance.Ins_Slno (+) = Pbillmast.Ins_Slno) Po_Name, "
            ' In-patient bills ('IP') read the linked advance amount from Ipadvance, and all
            ' others from Opadvance. Each branch has its own '?' and falls back to 0 when no
            ' advance row matches. For example, an OP bill with no Bmc_Arslno gives Arnamount 0.
            strSql += "Case When Bmc_Ipop = 'IP' Then Nvl((Select Nvl(Arn_Amount,0) Arn_Amount "
            strSql += "From Ipadvance "
            strSql += "Where Ipadvance.Ar_Slno = Pbillmast.Bmc_Arslno "
            strSql += "And Pbillmast.Bmc_Slno = ?),0) "
            UserAttendCmd.Parameters.AddWithValue("?", If(bmcslno, ""))
            strSql += "Else Nvl((Select Nvl(Arn_Amount,0) Arn_Amount  "
            strSql += "From Opadvance "
            strSql += "Where Opadvance.Ar_Slno = Pbillmast.Bmc_Arslno "
            strSql += "And Pbillmast.Bmc_Slno = ?),0) End As Arnamount, "
            UserAttendCmd.Parameters.AddWithValue("?", If(bmcslno, ""))
            ' Common-medicine description for the bill's Co_Code, restricted by the fifth '?'.
            strSql += "(Select Nvl(Commonmedicinemast.Coc_Desc,'') Coc_Desc "
            strSql += "From Commonmedicinemast,Pbillmast "
            strSql += "Where Commonmedicinemast.Co_Code = Pbillmast.Co_Code "
            strSql += "And Pbillmast.Bmc_Slno = ?) Coc_Desc, "
            UserAttendCmd.Parameters.AddWithValue("?", If(bmcslno, ""))
            strSql += "Nvl(Meddesc.Itc_Defsaletype,'N') Itc_Defsaletype, "
            strSql += "Nvl(Meddesc.Itn_Pack,'0') Itn_Pack, "
            strSql += "Nvl(Meddesc.Itn_Strip,'0') Itn_Strip, "
            strSql += "Nvl(Pbilldetl.Bdc_Saletype,'N') Bdc_Saletype, "
            strSql += "Nvl(Pbilldetl.Bdn_Saleqty,'0') Bdn_Saleqty, "
            strSql += "Nvl(Pbillmast.Bmc_Civilcardno,'') Bmc_Civilcardno, "
            strSql += "Nvl(Pbillmast.Bmc_Nationality,'') Bmc_Nationality, "
            strSql += "Nvl(Nationality.Ncc_Nation,'') Ncc_Nation, "
            strSql += "Nvl(Pbilldetl.Bdn_Cgstper,'0') Bdn_Cgstper, "
            ' CGST, SGST and total tax on the line are netted against the matching return-line
            ' sums in the same way as the amounts above.
            strSql += "Nvl(Pbilldetl.Bdn_Cgstamt,'0') " & If(bNotshowRetItem = True, "- Nvl(Mretdetl.Mrn_Cgstamt,0)", "") & " Bdn_Cgstamt, "
            strSql += "Nvl(Pbilldetl.Bdn_Sgstper,'0') Bdn_Sgstper, "
            strSql += "Nvl(Pbilldetl.Bdn_Sgstamt,'0') " & If(bNotshowRetItem = True, "- Nvl(Mretdetl.Mrn_Sgstamt,0)", "") & " Bdn_Sgstamt, "
            strSql += "Nvl(Pbilldetl.Bdc_Taxonnet,'N') Bdc_Taxonnet, "
            strSql += "Nvl(Pbilldetl.Bdn_Tottaxch,0) " & If(bNotshowRetItem = True, "- Nvl(Mretdetl.Mrn_Tottaxch,0)", "") & " Bdn_Tottaxch, "
            strSql += "Nvl(Pbillmast.Bmn_Sgstamt,'0') " & If(bNotshowRetItem = True, "- Nvl(Mretmast.Mrn_Sgstamt,0)", "") & " Tot_Sgstamt, "
            strSql += "Nvl(Pbillmast.Bmn_Cgstamt,'0') " & If(bNotshowRetItem = True, "- Nvl(Mretmast.Mrn_Cgstamt,0)", "") & " Tot_Cgstamt, "
            strSql += "Meddesc.Itc_Hsncode, "
            strSql += "Nvl(Pbilldetl.Bdn_Loose,0) Bdn_Loose, "
            strSql += "" & sLoweCase & "(Medmanuf.Mfc_Alias) Mfc_Alias , "
            ' Taxable value of a line. If tax is on net (Bdc_Taxonnet 'Y'), it is the line amount.
            ' Otherwise the line discount is added back, for example 90 + 10 = 100. With returns
            ' hidden, the matching return value is taken off with the same rule.
            strSql += "Decode(Nvl(Pbilldetl.Bdc_Taxonnet,'N'),'Y',Nvl(Pbilldetl.Bdn_Amount,0),(Nvl(Pbilldetl.Bdn_Amount,0) + Nvl(Pbilldetl.Bmn_Disamt,0))) " & If(bNotshowRetItem = True, "- Decode(Nvl(Pbilldetl.Bdc_Taxonnet,'N'),'Y',(Nvl(Mretdetl.Mrn_Amount,0) - Nvl(Mretdetl.Mrn_Disamt,0)),Nvl(Mretdetl.Mrn_Amount,0))", "") & " Taxableamt, "
            strSql += "Outlet.Ouc_Desc, "
            strSql += "Phcounter.Pcc_Desc, "
            strSql += "Nvl(Pbillmast.Dmc_Slno,'') Dmc_Slno, "
            strSql += "Tax.Txc_Desc, "
            ' Builds a short code by joining one letter per set flag: H hazardous, V high value, R
            ' high risk, C controlled drug. An item flagged hazardous and controlled gives "HC",
            ' and an item with no flags gives null.
            strSql += "Decode(Nvl(Meddesc.Itc_Hazardous,'N'),'Y','H','') "
            strSql += "|| Decode(Nvl(Meddesc.Itc_Highvalue,'N'),'Y','V','') "
            strSql += "|| Decode(Nvl(Meddesc.Itc_Highrisk,'N'),'Y','R','') "
            strSql += "|| Decode(Nvl(Itc_Controlleddrug,'N'),'Y','C','') Medtype, "
            ' Total collected against this bill through receipts. It adds amount, disputed,
            ' discount and TDS from non-cancelled collection lines tagged module 'PBL' whose
            ' module serial is this bill, and gives 0 when none exist.
            strSql += "(Select Nvl(Sum(Nvl(Recpcollectiondetl.Rcn_Amount,0) + Nvl(Recpcollectiondetl.Rcn_Disput,0) +  "
            strSql += "Nvl(Recpcollectiondetl.Rdn_Discount,0) + Nvl(Recpcollectiondetl.Rsn_Tds,0) ),0) Amount "
            strSql += "From Recpcollectionmast,Recpcollectiondetl "
            strSql += "Where Recpcollectionmast.Rcc_Slno = Recpcollectiondetl.Rcc_Slno "
            strSql += "And Modules = 'PBL' "
            strSql += "And Moduleslno = Pbillmast.Bmc_Slno "
            strSql += "And Nvl(Recpcollectiondetl.Rcc_Cancel,'N') = 'N') Crrecvd, "
            strSql += "Pbillmast.Bmc_Banktranstype, "

            strSql += "Nvl(Customer.Cuc_Gstin,'') Cuc_Gstin, "
            strSql += "Nvl(Customer.Cuc_Applyigst,'N') Cuc_Applyigst, "
            strSql += "Nvl(Customer.Cuc_Name,'') Cuc_Name, "
            strSql += "Erxrefno, "
            strSql += "Memberid, "
            strSql += "Pbillmast.Bmc_Banktranstype, "
            strSql += "Pbillmast.Bp_Code, "
            strSql += "Pbillmast.Bmc_Pcardappcode, "
            ' Trimmed Bmc_Swbkcode and Sw_Code joined by a comma, for example "B1,S2". The raw
            ' Bkc_Code column is returned separately as Bkccode.
            strSql += "Rtrim(Ltrim(Pbillmast.BMC_SWBKCODE)) || ',' || Rtrim(Ltrim(Pbillmast.Sw_Code)) Bkc_Code, "
            strSql += "Pbillmast.Bkc_Code Bkccode, "
            strSql += "Nvl(Bmc_Copayded_Insslno,'') Bmc_Copayded_Insslno, "
            strSql += "Nvl(Bmn_Copayded_Credit,0) Bmn_Copayded_Credit, "
            strSql += "Nvl(Bmc_Copayded_Split,'') Bmc_Copayded_Split, "

            ' Credit part of a line. Cash ('C') and 'M' lines give 0. An 'R' line on a bill with
            ' no scheme gives the full line amount. With a scheme, a non-scheme line gives 0 and a
            ' scheme line gives amount minus copayment, for example 500 - 100 = 400. With returns
            ' hidden, the return line's credit is taken off by the same rules, and Nvl makes it 0
            ' when there is no return.
            strSql += "Decode(Pbilldetl.Bmc_Cacr,'C',0,'M',0,'R',Decode(Nvl(Pbillmast.Sc_Code,'-'),'-',Nvl(Pbilldetl.Bdn_Amount,0), "
            strSql += "Decode(Nvl(Pbilldetl.Rpc_Scheme,'N'),'N',0,Nvl(Pbilldetl.Bdn_Amount,0) - (Nvl(Pbilldetl.Rpn_Copayment,0))))) " & " " & If(bNotshowRetItem = True, "- Nvl(Decode(Mretdetl.Mrc_Cacr,'C',0,'M',0,'R',Decode(Nvl(Pbillmast.Sc_Code,'-'),'-',(Nvl(Mretdetl.Mrn_Amount,0)-Nvl(Mretdetl.Mrn_Disamt,0)),Decode(Nvl(Mretdetl.Rpc_Scheme,'N'),'N',0,(Nvl(Mretdetl.Mrn_Amount,0)-Nvl(Mretdetl.Mrn_Disamt,0))-  (Nvl(Mretdetl.Rpn_Rtcopayment,0))))),0)", "") & " Cramt, "

            strSql += "Pbillmast.Cmt_Code, "
            strSql += "(Select Complimentarytype.Cmt_Desc  "
            strSql += "From Complimentarytype "
            strSql += "Where Complimentarytype.Cmt_Code = Pbillmast.Cmt_Code) Cmt_Desc, "
            strSql += "Pbilldetl.Pbc_Acttxcode, "
            strSql += "Nurstation.Nsc_Desc, "
            strSql += "Psrackmast.Rkc_Desc, "
            strSql += "Psrackmast.Rkc_Alias, "
            strSql += "Pbillmast.Bmc_Checkeduscode, "
            strSql += "Pbillmast.Bmc_Dispenseduscode, "
            strSql += "" & sLoweCase & "(Medgencomb.Cmc_Desc) Genericname, "
            ' The smallest drug-request serial for the same bill and item that has a positive sale
            ' quantity. It is null when no such request line exists.
            strSql += "(Select Min(Dr_Slno) From Patdrgbilldet "
            strSql += "Where Patdrgbilldet.Bmc_Slno = Pbilldetl.Bmc_Slno "
            strSql += "And Patdrgbilldet.It_Code = Pbilldetl.It_Code "
            strSql += "And Nvl(Patdrgbilldet.Drn_Saleqty,0) > 0) Medreqslno, "
            strSql += "Pbillmast.Sw_Code, "
            strSql += "Nvl(Pbillmast.Bmc_Igstbill,'N') Bmc_Igstbill, "
            strSql += "Nvl(Pbillmast.Bmn_Igstamt,0) " & If(bNotshowRetItem = True, "- Nvl(Mretmast.Mrn_Igstamt,0)", "") & " Bmn_Igstamt, "
            strSql += "Nvl(Pbilldetl.Bdn_Igstper,0) Bdn_Igstper, "
            ' The return IGST is subtracted only while the matched return line is not cancelled.
            ' An unmatched line has a null Mrc_Cancel, which reads as 'N', and Nvl then makes the
            ' subtracted value 0.
            strSql += "Nvl(Pbilldetl.Bdn_Igstamt,0) " & If(bNotshowRetItem = True, "- Decode(Nvl(Mrc_Cancel,'N'),'N',Nvl(Mretdetl.Mrn_Igstamt,0),0)", "") & " Bdn_Igstamt, "
            strSql += "Bmc_Empcode, "
            strSql += "Bmc_Staffcredit, "
            strSql += "Doctor.Doc_Regno,Pbillmast.BMC_billnoprefix, "
            ' Only when the payroll setting is "Y" does the query reach into Payemploymast for the
            ' staff name, matched on trimmed alias. Otherwise the column is a constant empty
            ' string, so the result shape is the same either way.
            If bEmploycode = "Y" Then
                strSql += "(Select Emc_Alias || ' ' || Emc_Name From Payemploymast Employmast Where Trim(Emc_Alias) = Trim(Bmc_Empcode)) Empname,"
            Else
                strSql += "'' Empname,"
            End If
            strSql += "Pbillmast.Bmc_Finyear, "
            strSql += "Pbillmast.Bmc_Ponumber, "
            strSql += "Pbillmast.Bmc_Ewaybillno, "
            strSql += "Pbillmast.Bmc_Carriername,BMC_SWBKCODE "
            ' The FROM list stays comma-separated: each optional inline view ends with ", " so
            ' Pbilldetl can follow directly.
            strSql += "From Pbillmast,"

            ' Return totals come from an inline view aliased Mretmast, so the select list uses the
            ' same names in both modes. DISTINCT collapses the return header that the join repeats
            ' for each return line, and the totals of all returns are then summed into one row
            ' per bill. Cancelled returns and cancelled return lines are left out.
            If bNotshowRetItem = True Then
                strSql += "(Select Bmc_Slno,Sum(Mrn_Gramt) Mrn_Gramt,Sum(Mrn_Disamt) Mrn_Disamt,Sum(Mrn_Netamt) Mrn_Netamt,Sum(Mrn_Cash) Mrn_Cash,Sum(Mrn_Card) Mrn_Card, "
                strSql += "Sum(Mrn_Cheque) Mrn_Cheque,Sum(Bmn_Rtcredit) Bmn_Rtcredit,Sum(Rpn_Rtptpayable) Rpn_Rtptpayable,Sum(Mrn_Saletaxch) Mrn_Saletaxch, "
                strSql += "Sum(Mrn_Cessch) Mrn_Cessch,Sum(Mrn_Saletaxcr) Mrn_Saletaxcr,Sum(Mrn_Cesscr) Mrn_Cesscr,Sum(Rpn_Finalrtptpayable) Rpn_Finalrtptpayable, "
                strSql += "Sum(Mrn_Sgstamt) Mrn_Sgstamt,Sum(Mrn_Cgstamt) Mrn_Cgstamt,Sum(Mrn_Igstamt) Mrn_Igstamt,Sum(Rpn_Rttotcopayment) Rpn_Rttotcopayment From "
                strSql += "(Select Distinct Mretdetl.Bmc_Slno,Mretmast.Mrc_Slno,Nvl(Mretmast.Mrn_Gramt,0) Mrn_Gramt,Nvl(Mretmast.Mrn_Disamt,0) Mrn_Disamt, "
                strSql += "Nvl(Mretmast.Mrn_Netamt,0) Mrn_Netamt,Nvl(Mretmast.Mrn_Cash,0) Mrn_Cash,Nvl(Mretmast.Mrn_Card,0) Mrn_Card, "
                strSql += "Nvl(Mretmast.Mrn_Cheque,0) Mrn_Cheque,Nvl(Mretmast.Bmn_Rtcredit,0) Bmn_Rtcredit,Nvl(Mretmast.Rpn_Rtptpayable,0) Rpn_Rtptpayable, "
                strSql += "Nvl(Mretmast.Mrn_Saletaxch,0) Mrn_Saletaxch,Nvl(Mretmast.Mrn_Cessch,0) Mrn_Cessch,Nvl(Mretmast.Mrn_Saletaxcr,0) Mrn_Saletaxcr, "
                strSql += "Nvl(Mretmast.Mrn_Cesscr,0) Mrn_Cesscr,Nvl(Mretmast.Rpn_Finalrtptpayable,0) Rpn_Finalrtptpayable,Nvl(Mretmast.Mrn_Sgstamt,0) Mrn_Sgstamt, "
                strSql += "Nvl(Mretmast.Mrn_Cgstamt,0) Mrn_Cgstamt,Nvl(Mretmast.Mrn_Igstamt,0) Mrn_Igstamt,Nvl(Mretmast.Rpn_Rttotcopayment,0) Rpn_Rttotcopayment "
                strSql += "From Mretmast,Mretdetl "
                strSql += "Where Mretmast.Mrc_Slno = Mretdetl.Mrc_Slno "
                strSql += "And Nvl(Mretmast.Mrc_Cancel,'N') = 'N' "
                strSql += "And Nvl(Mretdetl.Mrc_Cancel,'N') = 'N' "
                ' Adds the sixth '?' in text order, the first one inside the FROM clause. It must
                ' be added before the return-line view's value and before the WHERE clause value.
                strSql += "And Mretdetl.Bmc_Slno = ?) Group By Bmc_Slno) Mretmast, "
                UserAttendCmd.Parameters.AddWithValue("?", If(bmcslno, ""))
                ' Return lines come from an inline view aliased Mretdetl that sums every
                ' non-cancelled line of the non-cancelled returns into one row per bill line.
                strSql += "(Select Mretdetl.Bmc_Slno,Mretdetl.It_Code,Mretdetl.Itc_Docno,Mretdetl.Itc_Doctype,Mretdetl.Itc_Slno,Max(Mretdetl.Mrc_Cancel) Mrc_Cancel, "
                strSql += "Max(Mretdetl.Mrc_Cacr) Mrc_Cacr,Max(Mretdetl.Rpc_Scheme) Rpc_Scheme,Sum(Mretdetl.Mrn_Amount) Mrn_Amount,Sum(Mretdetl.Mrn_Disamt) Mrn_Disamt, "
                strSql += "Sum(Mretdetl.Rpn_Rtcopayment) Rpn_Rtcopayment,Sum(Mretdetl.Mrn_Saletax) Mrn_Saletax,Sum(Mretdetl.Mrn_Cess) Mrn_Cess,Sum(Mretdetl.Mrn_Cgstamt) Mrn_Cgstamt, "
                strSql += "Sum(Mretdetl.Mrn_Sgstamt) Mrn_Sgstamt,Sum(Mretdetl.Mrn_Tottaxch) Mrn_Tottaxch,Sum(Mretdetl.Mrn_Igstamt) Mrn_Igstamt From Mretmast,Mretdetl "
                strSql += "Where Mretmast.Mrc_Slno = Mretdetl.Mrc_Slno And Nvl(Mretmast.Mrc_Cancel,'N') = 'N' And Nvl(Mretdetl.Mrc_Cancel,'N') = 'N' And Mretdetl.Bmc_Slno = ? "
                strSql += "Group By Mretdetl.Bmc_Slno,Mretdetl.It_Code,Mretdetl.Itc_Docno,Mretdetl.Itc_Doctype,Mretdetl.Itc_Slno) Mretdetl, "
                ' The return-line view's '?' comes right after the return header view's, so its
                ' value is added here, ahead of the WHERE clause bill serial.
                UserAttendCmd.Parameters.AddWithValue("?", If(bmcslno, ""))
            End If

            strSql += "Pbilldetl,"
            strSql += "Meddesc,"
            strSql += "Uom,"
            strSql += "Doctor,"
            strSql += "Salutation,"
            strSql += "Pattype,"
            strSql += "Customer,"
            strSql += "Refdoctor,"
            strSql += "Bed,"
            strSql += "Discountauthority,"
            strSql += "Discountcategory,"
            strSql += "Creditauthauthority,"
            strSql += "Department,"
            strSql += "Phaparam,"
            strSql += "Speciality,Schememast,Nationality,Medmanuf,Outlet,Phcounter,Tax,Users,Nurstation,Phameddetl,Psrackmast,Medgencomb,Customer Custom "
            ' Every row must belong to this bill. The conditions below add joins and filters, and
            ' their placement keeps the '?' in the WHERE clause last in text order.
            strSql += "Where Pbilldetl.Bmc_Slno = Pbillmast.Bmc_Slno "

            If bNotshowRetItem = True Then
                ' Outer-joined return lines come back with a null Mrc_Cancel when a bill line has
                ' no return. Nvl turns that into 'N', so lines with no return are kept.
                strSql += "And Nvl(Mretdetl.Mrc_Cancel,'N') = 'N' "
                ' The (+) markers make both return views optional, so a bill with no returns still
                ' comes back with zero deductions.
                strSql += "And Pbillmast.Bmc_Slno = Mretmast.Bmc_Slno (+) "
                strSql += "And Pbilldetl.Bmc_Slno = Mretdetl.Bmc_Slno (+) "
                strSql += "And Pbilldetl.It_Code = Mretdetl.It_Code (+) "
                strSql += "And Pbilldetl.Itc_Docno = Mretdetl.Itc_Docno (+) "
                strSql += "And Pbilldetl.Itc_Doctype = Mretdetl.Itc_Doctype (+) "
                strSql += "And Pbilldetl.Itc_Slno = Mretdetl.Itc_Slno (+) "
                ' A line stays only if some packs or some loose units remain after returns. For
                ' example, 10 sold and 10 returned with 0 loose drops the line, while 10 sold and
                ' 9 returned keeps it.
                strSql += "And (Nvl(Pbilldetl.Bdn_Qty,0) - Nvl(Pbilldetl.Bdn_Retqty,0) > 0 "
                strSql += "Or Nvl(Pbilldetl.Bdn_Loose,0) - Nvl(Pbilldetl.Bdn_Retlos,0) > 0) "
            End If

            ' Lookups without (+) are inner joins, so a bill line drops out if its unit, doctor,
            ' salutation, item, outlet parameters, user, speciality or department is not found.
            ' Lookups with (+) only blank their columns when unmatched.
            strSql += "And Uom.Un_Code = Meddesc.Un_Code "
            strSql += "And Doctor.Do_Code = Pbillmast.Do_Code "
            strSql += "And Salutation.Sa_Code = Pbillmast.Sa_Code "
            strSql += "And Pattype.Pt_Code(+) = Pbillmast.Bmc_Ptcode "
            strSql += "And Customer.Cu_Code(+) = Pbillmast.Cu_Code "
            strSql += "And Meddesc.It_Code = Pbilldetl.It_Code "
            strSql += "And Refdoctor.Do_Code (+) = Pbillmast.Bmc_Refdocode "
            strSql += "And Discountauthority.Da_Code(+) = Pbillmast.Da_Code "
            strSql += "And Discountcategory.Dc_Code(+) = Pbillmast.Dc_Code "
            strSql += "And Creditauthauthority.Ca_Code(+) = Pbillmast.Ca_Code "
            strSql += "And Phaparam.Ou_Code = Pbillmast.Ou_Code "
            strSql += "And Bed.Bd_Code(+) = Pbillmast.Bd_Code "
            ' This is the last '?' in the text, so its value is the last parameter added in both
            ' modes: 6 values in all without returns and 8 with them.
            strSql += "And Pbillmast.Bmc_Slno = ? "
            UserAttendCmd.Parameters.AddWithValue("?", If(bmcslno, ""))
            strSql += "And Pbillmast.Do_Code = Doctor.Do_Code "
            strSql += "And Doctor.Sp_Code = Speciality.Sp_Code "
            strSql += "And Speciality.Dp_Code = Department.Dp_Code "
            strSql += "And Pbillmast.Sc_Code = Schememast.Sc_Code(+) "
            strSql += "And Pbillmast.Bmc_Nationality = Nationality.Nc_Code(+) "
            strSql += "And Meddesc.Mf_Code = Medmanuf.Mf_Code(+)"
            strSql += "And Pbillmast.Ou_Code = Outlet.Ou_Code(+)"
            strSql += "And Pbillmast.Pc_Cntrcode = Phcounter.Pc_Cntrcode(+)  "
            strSql += "And Pbilldetl.Tx_Code = Tax.Tx_Code(+) "
            strSql += "And Users.Us_Code = Pbillmast.Us_Code "
            strSql += "And Bed.Ns_Code = Nurstation.Ns_Code(+)"
            strSql += "And Pbilldetl.It_Code = Phameddetl.It_Code(+)"
            strSql += "And Pbilldetl.Ou_Code = Phameddetl.Ou_Code(+)"
            strSql += "And Phameddetl.Rk_Code = Psrackmast.Rk_Code(+)"
            strSql += "And Meddesc.Cm_Code = Medgencomb.Cm_Code(+) "
            strSql += "And Pbillmast.bmc_b2bcustomer = Custom.Cu_Code(+)"

            ' Sort by item description when asked. Otherwise keep the bill's own line order
            ' through the line serial.
            If bNameinAsc = True Then
                strSql += "Order By Meddesc.Itc_Desc Asc "
            Else
                strSql += "Order By Pbilldetl.Bdn_Slno "
            End If

            UserAttendCmd.CommandText = strSql
            ' The reader is closed by the Using block once Load has copied every row and column
            ' into retDt.
            Using Dr As OleDbDataReader = UserAttendCmd.ExecuteReader
                retDt.Load(Dr)
            End Using
            PB_BilledDetails = retDt
        Catch ex As Exception
            ' Logs the class, method, message and requested URL, then returns Nothing instead of
            ' rethrowing. A failure in the payroll lookup or in the main query therefore looks the
            ' same to callers.
            sAppSettingsObj.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            PB_BilledDetails = Nothing
        Finally
            ' Runs on success and failure alike, releasing the command and closing the connection
            ' opened at the start.
            UserAttendCmd.Dispose()
            UserAttendCon.Dispose()
        End Try
    End Function

#End Region



#End Region


End Class
