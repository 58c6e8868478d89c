' Builds Oracle-dialect SQL text over OleDb to list rows with an outstanding balance for one
' Cu_Code across receipt, outpatient, inpatient, pharmacy and billing tables, and to read rows of
' Rejection_Category. Each method opens its own connection from AppSettings.GetConnectionString,
' builds its SQL by string concatenation, loads the reader into a DataTable and returns it. On any
' exception it logs through AppSettings.SaveTextToFile and returns Nothing. The search builds one
' filter fragment per source table, appends each fragment to that table's select, joins the chosen
' selects with Union All, and wraps the union in a grouping query.
Imports System.Data.OleDb
Imports System.Web

Imports Cylaza.Sysatro.CAS.CoreClasses


Partial Public Class InsuranceDAL

    ''' <summary>
    ''' Each section is included only when its mode argument equals the exact literal: modeop "OP",
    ''' modeip "IP", modeph "PHAR", modebi "BIL". At least one must match, because the outer query
    ''' wraps whatever union text was built. InvNo and PtNo are read with Length, so they must be
    ''' strings rather than Nothing. Dates left at Nothing, which is Date.MinValue, mean no bound.
    ''' The result is a DataTable from the outer query, or Nothing after a logged failure.
    ''' </summary>
    Public Function SearchInvoiceDataFiltr(ByVal recNo As String, ByVal modeip As String, ByVal modeop As String, ByVal modeph As String, ByVal modebi As String, ByVal cuCode As String, Optional InvNo As String = "", Optional PtNo As String = "", Optional PatName As String = "", Optional FrmDate As Date = Nothing, Optional ToDate As Date = Nothing, Optional chk As Boolean = False) ' chk matches names starting with PatName

        Dim oledbTrans As OleDbTransaction
        ' mCommandText collects the Union All of the per-module selects, and mCommandText1 is the
        ' outer grouping query built around it.
        Dim mCommandText, mCommandText1 As String
        Dim CommParam As AppSettings = New AppSettings
        Dim oleDbConnection As New OleDbConnection
        Dim oleDbCommand As New OleDbCommand
        ' There is one filter fragment per source table: sSqlBlank for Billmast, sSqlBlank1 for
        ' Pbillmast, bSQL_Public1 for Receiptmast, bSQL for Opbillmast and bSQL1 for Disbillmast.
        ' Every piece starts with "And", so a fragment can be appended directly after the fixed
        ' Where conditions of its select.
        Dim sSqlBlank, sSqlBlank1, bSQL_Public1, bSQL, sSql, bSQL1 As String
        Dim dtResult As New DataTable

        ' Starting each fragment as an empty string means that a filter left blank adds nothing,
        ' and later concatenation never starts from Nothing.
        sSqlBlank = ""
        sSqlBlank1 = ""
        bSQL1 = ""
        bSQL_Public1 = ""
        bSQL = ""
        sSql = ""

        Try
            oleDbConnection.ConnectionString = CommParam.GetConnectionString
            oleDbConnection.Open()
            oleDbCommand.Connection = oleDbConnection

            ' Apostrophes are doubled so that a quote inside the value stays within the SQL string
            ' literal it is placed in. A Nothing cuCode is left unchanged and concatenates as
            ' empty text.
            If cuCode IsNot Nothing Then cuCode = cuCode.Replace("'", "''")

            If InvNo.Length > 0 Then
                InvNo = InvNo.Replace("'", "''")
                ' The same invoice number is compared with each table's own number column (Bm_No,
                ' Rp_No, Op_No, Dm_No), so one value filters every module.
                sSqlBlank = "And Billmast.Bm_No = '" & InvNo & "' "
                sSqlBlank1 = "And Pbillmast.Bm_No = '" & InvNo & "' "
                bSQL_Public1 = "And Receiptmast.Rp_No = '" & InvNo & "' "
                bSQL = "And Opbillmast.Op_No = '" & InvNo & "' "
                bSQL1 = "And Disbillmast.Dm_No = '" & InvNo & "' "
            End If

            If PtNo.Length > 0 Then
                PtNo = PtNo.Replace("'", "''")
                sSqlBlank = sSqlBlank + "And Billmast.Pt_No = '" & PtNo & "' "
                sSqlBlank1 = sSqlBlank1 + "And Pbillmast.Pt_No = '" & PtNo & "' "
                bSQL_Public1 = bSQL_Public1 + "And Receiptmast.Pt_No = '" & PtNo & "' "
                bSQL = bSQL + "And Opbillmast.Pt_No = '" & PtNo & "' "
                bSQL1 = bSQL1 + "And Disbillmast.Pt_No = '" & PtNo & "' "
            End If

            ' When chk is True the match is on a prefix ('ABC%'); otherwise the name may appear
            ' anywhere ('%ABC%'). For example, "o'neil " becomes O''NEIL after escaping,
            ' upper-casing and trimming, and gives Like '%O''NEIL%'. Oracle LIKE is case-sensitive
            ' and only the input is upper-cased, so the comparison is made against the stored
            ' case.
            If PatName <> "" Then
                PatName = PatName.Replace("'", "''")
                If chk = True Then
                    sSqlBlank = sSqlBlank + "And Trim(Billmast.Ptc_Name) Like '" & PatName.ToUpper().Trim & "%' "
                    sSqlBlank1 = sSqlBlank1 + "And Trim(Pbillmast.Hoc_Ptname) Like '" & PatName.ToUpper().Trim & "%' "
                    bSQL_Public1 = bSQL_Public1 + "And Trim(Receiptmast.Ptc_Name) Like '" & PatName.ToUpper().Trim & "%' "
                    ' The OP and IP selects join Patient, so their name filter uses
                    ' Patient.Ptc_Ptname instead of a name column on the bill table.
                    bSQL = bSQL + "And Trim(Patient.Ptc_Ptname) Like '" & PatName.ToUpper().Trim & "%' "
                    bSQL1 = bSQL1 + "And Trim(Patient.Ptc_Ptname) Like '" & PatName.ToUpper().Trim & "%' "

                Else
                    sSqlBlank = sSqlBlank + "And Trim(Billmast.Ptc_Name) Like '%" & PatName.ToUpper().Trim & "%' "
                    sSqlBlank1 = sSqlBlank1 + "And Trim(Pbillmast.Hoc_Ptname) Like '%" & PatName.ToUpper().Trim & "%' "
                    bSQL_Public1 = bSQL_Public1 + "And Trim(Receiptmast.Ptc_Name) Like '%" & PatName.ToUpper().Trim & "%' "
                    bSQL = bSQL + "And Trim(Patient.Ptc_Ptname) Like '%" & PatName.ToUpper().Trim & "%' "
                    bSQL1 = bSQL1 + "And Trim(Patient.Ptc_Ptname) Like '%" & PatName.ToUpper().Trim & "%' "

                End If
            End If

            ' There are three date cases. With only FrmDate, the result is limited to that single
            ' day, from 00:00:00 to 23:59:59. With only ToDate, the same single-day window is used
            ' for ToDate. With both, the window runs from FrmDate 00:00:00 to ToDate 23:59:59.
            ' With neither, no date filter is added. The Format pattern dd/MM/yyyy follows the
            ' same field order as the To_Date mask.
            If FrmDate <> Nothing And ToDate = Nothing Then
                sSqlBlank = sSqlBlank & "And Billmast.Bmd_Date >= To_Date('" & Format(FrmDate, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                sSqlBlank = sSqlBlank & "And Billmast.Bmd_Date <= To_Date('" & Format(FrmDate, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
                sSqlBlank1 = sSqlBlank1 & "And Pbillmast.Bmd_Date >= To_Date('" & Format(FrmDate, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                sSqlBlank1 = sSqlBlank1 & "And Pbillmast.Bmd_Date <= To_Date('" & Format(FrmDate, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
                bSQL = bSQL & "And Opbillmast.Opd_Date >= To_Date('" & Format(FrmDate, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                bSQL = bSQL & "And Opbillmast.Opd_Date <= To_Date('" & Format(FrmDate, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
                bSQL1 = bSQL1 & "And Disbillmast.Dmd_Date >= To_Date('" & Format(FrmDate, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                bSQL1 = bSQL1 & "And Disbillmast.Dmd_Date <= To_Date('" & Format(FrmDate, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
                bSQL_Public1 = bSQL_Public1 + "And Receiptmast.Rpd_Date >= To_Date('" & Format(FrmDate, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                bSQL_Public1 = bSQL_Public1 + "And Receiptmast.Rpd_Date <= To_Date('" & Format(FrmDate, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
            End If

            ' This is the ToDate-only case. It mirrors the FrmDate-only block and limits every
            ' table to the single day ToDate.
            If FrmDate = Nothing And ToDate <> Nothing Then
                sSqlBlank = sSqlBlank & "And Billmast.Bmd_Date >= To_Date('" & Format(ToDate, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                sSqlBlank = sSqlBlank & "And Billmast.Bmd_Date <= To_Date('" & Format(ToDate, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
                sSqlBlank1 = sSqlBlank1 & "And Pbillmast.Bmd_Date >= To_Date('" & Format(ToDate, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                sSqlBlank1 = sSqlBlank1 & "And Pbillmast.Bmd_Date <= To_Date('" & Format(ToDate, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
                bSQL = bSQL & "And Opbillmast.Opd_Date >= To_Date('" & Format(ToDate, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                bSQL = bSQL & "And Opbillmast.Opd_Date <= To_Date('" & Format(ToDate, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
                bSQL1 = bSQL1 & "And Disbillmast.Dmd_Date >= To_Date('" & Format(ToDate, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                bSQL1 = bSQL1 & "And Disbillmast.Dmd_Date <= To_Date('" & Format(ToDate, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
                bSQL_Public1 = bSQL_Public1 + "And Receiptmast.Rpd_Date >= To_Date('" & Format(ToDate, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                bSQL_Public1 = bSQL_Public1 + "And Receiptmast.Rpd_Date <= To_Date('" & Format(ToDate, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
            End If

            ' For a range from day D1 to day D2, each table gets Date >= D1 00:00:00 and Date <=
            ' D2 23:59:59, so the whole of D2 is included.
            If (FrmDate <> Nothing And ToDate <> Nothing) Then
                sSqlBlank = sSqlBlank & "And Billmast.Bmd_Date >= To_Date('" & Format(FrmDate, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                sSqlBlank = sSqlBlank & "And Billmast.Bmd_Date <= To_Date('" & Format(ToDate, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
                sSqlBlank1 = sSqlBlank1 & "And Pbillmast.Bmd_Date >= To_Date('" & Format(FrmDate, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                sSqlBlank1 = sSqlBlank1 & "And Pbillmast.Bmd_Date <= To_Date('" & Format(ToDate, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
                bSQL = bSQL & "And Opbillmast.Opd_Date >= To_Date('" & Format(FrmDate, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                bSQL = bSQL & "And Opbillmast.Opd_Date <= To_Date('" & Format(ToDate, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
                bSQL1 = bSQL1 & "And Disbillmast.Dmd_Date >= To_Date('" & Format(FrmDate, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                bSQL1 = bSQL1 & "And Disbillmast.Dmd_Date <= To_Date('" & Format(ToDate, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
                bSQL_Public1 = bSQL_Public1 + "And Receiptmast.Rpd_Date >= To_Date('" & Format(FrmDate, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                bSQL_Public1 = bSQL_Public1 + "And Receiptmast.Rpd_Date <= To_Date('" & Format(ToDate, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
            End If

            ' The OP section unions two selects: Receiptmast rows with Ord 1 and Opbillmast rows
            ' with Ord 2. The (+) outer joins to Patinsurance and Insurancemaster keep rows that
            ' have no insurance link, with a null Insurance. Each branch also requires a positive
            ' pending amount on the bill's own columns before the balance is computed.
            If modeop = "OP" Then
                ' Every Union All branch must return the same eleven columns in the same order
                ' (Bmd_Date, Bm_No, Type, Ptc_Name, Netamt, Settled, Balance, Insurance, Ord,
                ' Bmc_Slno, Pt_No), because the outer query selects and groups by these aliases.
                ' The receipt Balance is credit minus non-cancelled refunds minus OPR collections,
                ' counting amount, TDS, discount and disputed sums. Example: credit 1000, refunds
                ' 200, collections 300 plus TDS 50 gives 450.
                mCommandText = " Select Rpd_Date Bmd_Date,Rp_No Bm_No,'Receipt' Type,Initcap(Ptc_Name) Ptc_Name, " _
                + " Nvl(Rpn_Credit,0) Netamt,Nvl(Rpn_Outcoll,0) Settled, " _
                + " RPN_CREDIT - nvl((select sum(nvl(RPN_RTCREDIT,0))    from refundreceiptmast" _
                + " where refundreceiptmast.RFC_CACR='R' and nvl(refundreceiptmast.RFC_CANCEL,'N') ='N'  " _
                + " and refundreceiptmast.RPC_SLNO = receiptmast.RPC_SLNO ),0)  " _
                + " - (select NVL(SUM(RCN_AMOUNT),0) + NVL(SUM(RSN_TDS),0) + NVL(SUM(RDN_DISCOUNT),0) + NVL(SUM(RCN_DISPUT),0)  " _
                + " from RECPCOLLECTIONDETL where moduleslno=receiptmast.RPC_SLNO and modules='OPR' and NVL(RCC_CANCEL,'N')='N') " _
                + " Balance, " _
                + " Initcap(Inc_Desc) Insurance,1 Ord,Rpc_Slno Bmc_Slno,Receiptmast.Pt_No " _
                + " From Receiptmast,Patinsurance,Insurancemaster " _
                + " Where Receiptmast.Ins_Slno = Patinsurance.Ins_Slno(+) " _
                + " And Patinsurance.In_Code = Insurancemaster.In_Code(+) " _
                + " And Nvl(Rpc_Cancel,'N') = 'N' " _
                + " And Rpc_Cacr = 'R' And Receiptmast.Cu_Code = '" & cuCode & "' " & bSQL_Public1 _
                + " And (Nvl(Rpn_Credit,0) + Nvl(Rpn_Ptpayable,0)) - Nvl(Rpn_Outcoll,0) > 0 " _
                + " Union All " _
                + " Select Opd_Date Bmd_Date,Op_No Bm_No,'Op' Type,Initcap(Patient.Ptc_Ptname) Ptc_Name, " _
                + " Nvl(Opn_Credit,0) Netamt,Nvl(Opn_Crrecvd,0) Settled,  " _
                + " Opn_Credit - Nvl((Select Sum(Nvl(Ron_Credit,0)) From Opbillrefundmast " _
                + "   Where Opbillrefundmast.Roc_Cacr='R' And Nvl(Opbillrefundmast.Roc_Cancel,'N') ='N'  " _
                + " And Opbillrefundmast.Opc_Slno = Opbillmast.Opc_Slno ),0) Balance, " _
                + " Initcap(Inc_Desc) Insurance,2 Ord,Opc_Slno Bmc_Slno,Patient.Pt_No " _
                + " From Opbillmast,Patinsurance,Insurancemaster,Patient " _
                + " Where Opbillmast.Ins_Slno = Patinsurance.Ins_Slno(+) " _
                + " And Patinsurance.In_Code = Insurancemaster.In_Code(+) " _
                + " And Opbillmast.Pt_No = Patient.Pt_No " _
                + " And Nvl(Opn_Cancel,'N') = 'N' " _
                + " And Opc_Cacr = 'R' And Opbillmast.Cu_Code = '" & cuCode & "' " & bSQL _
                + " And Nvl(Opn_Credit,0) - Nvl(Opn_Crrecvd,0) > 0 "

            End If

            ' mCommandText has no initializer, so it is still Nothing if OP did not match. VB's
            ' string <> treats Nothing as equal to "", so Union All is placed only between two
            ' selects and never before the first one.
            If modeip = "IP" Then
                If mCommandText <> "" Then
                    mCommandText = mCommandText + " Union All "
                End If

                ' There are two IP branches, both with Ord 3, and insurance comes through Ipadmiss
                ' rather than the bill. The first branch uses Dmn_Finalcredit minus refunds minus
                ' IPC collections and filters on Disbillmast.Cu_Code. The second uses the payee
                ' allocation Dpn_Credit minus co-pay refund credits minus the same collections,
                ' and filters on disbillpayeealloc.cu_code. If one bill matches both branches,
                ' their rows share every grouping column, so the outer query merges them into one
                ' row with summed values.
                mCommandText = mCommandText + " Select Disbillmast.Dmd_Date Bmd_Date,Dm_No Bm_No,'Ip' Type,Initcap(Patient.Ptc_Ptname) Ptc_Name, " _
                     + " Nvl(Dmn_Credit,0) Netamt,Nvl(Dmn_Crrecvd,0) Settled,  " _
                     + " Nvl(Disbillmast.Dmn_Finalcredit,0) - " _
                     + " Nvl((Select Sum(Nvl(Rin_Credit,0)) From Iprefundmast    " _
                     + " Where Iprefundmast.Ric_Cacr='R' And Nvl(Iprefundmast.Ric_Cancel,'N')='N' " _
                     + " And Iprefundmast.Dmc_Slno = Disbillmast.Dmc_Slno),0) " _
                     + "   -(select NVL(SUM(RCN_AMOUNT),0) + NVL(SUM(RSN_TDS),0) + NVL(SUM(RDN_DISCOUNT),0) " _
                     + "  + NVL(SUM(RCN_DISPUT),0) " _
                     + "  from RECPCOLLECTIONDETL   " _
                     + " where moduleslno=DISBILLMAST.DMC_SLNO and modules='IPC' " _
                     + "  and NVL(RCC_CANCEL,'N')='N')" _
                     + " Balance, " _
                     + " Initcap(Inc_Desc) Insurance,3 Ord,Disbillmast.Dmc_Slno Bmc_Slno,Patient.Pt_No " _
                     + " From Disbillmast,Patinsurance,Insurancemaster,Patient,Ipadmiss " _
                     + " Where Disbillmast.Ip_No = Ipadmiss.Ip_No " _
                     + " And Ipadmiss.Ins_Slno = Patinsurance.Ins_Slno(+) " _
                     + " And Patinsurance.In_Code = Insurancemaster.In_Code(+) " _
                     + " And Disbillmast.Pt_No = Patient.Pt_No " _
                     + " And Nvl(Dmc_Cancel,'N') = 'N' " _
                     + " And Disbillmast.Dmc_Cacr = 'R' And Disbillmast.Cu_Code = '" & cuCode & "' " & bSQL1 _
                     + " And Nvl(Dmn_Credit,0) - Nvl(Dmn_Crrecvd,0) > 0 " _
                     + " Union All " _
                     + " Select Disbillmast.Dmd_Date Bmd_Date,Dm_No Bm_No,'Ip' Type,Initcap(Patient.Ptc_Ptname) Ptc_Name, " _
                     + "  Nvl(Dmn_Credit,0) Netamt,Nvl(Dmn_Crrecvd,0) Settled," _
                     + " Nvl(disbillpayeealloc.DPN_CREDIT,0) " _
                     + "   -  Nvl((Select Sum(Nvl(RIN_COPAYDED_CREDIT,0)) From Iprefundmast    " _
                     + " Where Iprefundmast.Ric_Cacr='R'  " _
                     + " And Nvl(Iprefundmast.Ric_Cancel,'N')='N' " _
                     + " And Iprefundmast.Dmc_Slno = Disbillmast.Dmc_Slno),0) " _
                     + "   -(select NVL(SUM(RCN_AMOUNT),0) + NVL(SUM(RSN_TDS),0) + NVL(SUM(RDN_DISCOUNT),0) " _
                     + "  + NVL(SUM(RCN_DISPUT),0) " _
                     + "  from RECPCOLLECTIONDETL   " _
                     + " where moduleslno=DISBILLMAST.DMC_SLNO and modules='IPC' " _
                     + "  and NVL(RCC_CANCEL,'N')='N')" _
                     + " Balance, " _
                     + " Initcap(Inc_Desc) Insurance,3 Ord,Disbillmast.Dmc_Slno Bmc_Slno,Patient.Pt_No  " _
                     + " From Disbillmast, Patinsurance,Insurancemaster,Patient,Ipadmiss  ,disbillpayeealloc " _
                     + " Where Disbillmast.Ip_No = Ipadmiss.Ip_No" _
                     + " And Ipadmiss.Ins_Slno = Patinsurance.Ins_Slno(+) " _
                     + " And Patinsurance.In_Code = Insurancemaster.In_Code(+)  " _
                     + " And Disbillmast.Pt_No = Patient.Pt_No   " _
                     + " and disbillmast.dmc_slno=disbillpayeealloc.dmc_slno  " _
                     + " And Nvl(Dmc_Cancel,'N') = 'N' " _
                     + " And Disbillmast.Dmc_Cacr = 'R' " _
                     + " And  disbillpayeealloc.cu_code = '" & cuCode & "'  " & bSQL1

            End If

            ' The pharmacy select carries Ord 5, so it sorts last even though it is appended
            ' before billing. Its Balance adds sale-tax and cess credit to Bmn_Credit. It then
            ' subtracts non-cancelled returns, together with their tax and cess, and PBL
            ' collections, which also include pharmacy sale tax and cess.
            If modeph = "PHAR" Then
                If mCommandText <> "" Then
                    mCommandText = mCommandText + " Union All "
                End If
                mCommandText = mCommandText + " Select Bmd_Date,Bm_No,'Pharmacy' Type,Initcap(Hoc_Ptname) Ptc_Name, " _
                   + " Nvl(Bmn_Credit,0) Netamt,(Bmn_Mretamt + Bmn_Outcoll) Settled,  " _
                   + " (pbillmast.BMN_CREDIT+ nvl(pbillmast.BMN_SALETAXCR,0)+nvl(pbillmast.BMN_CESSCR,0)) -  " _
                   + "  nvl((select sum(nvl(BMN_RTCREDIT,0) " _
                   + "  + nvl(MRETMAST.MRN_CESSCR,0) + nvl(mretmast.MRN_SALETAXCR,0) " _
                   + "  ) " _
                   + "     from mretmast where mretmast.MRC_CACR ='R' and nvl(mretmast.MRC_CANCEL,'N')='N'  " _
                   + "     and mretmast.bmc_slno = pbillmast.bmc_slno ),0) " _
                   + "    -(select NVL(SUM(RCN_AMOUNT),0) + NVL(SUM(RSN_TDS),0)  " _
                   + "   + NVL(SUM(RDN_DISCOUNT),0) + NVL(SUM(RCN_DISPUT),0) + NVL(SUM(RSN_PHSALETAX),0) + NVL(SUM(RSN_PHCESS),0) " _
                   + " from RECPCOLLECTIONDETL where moduleslno=pbillmast.BMC_SLNO and modules='PBL' " _
                   + "  and NVL(RCC_CANCEL,'N')='N') Balance, " _
                   + " Initcap(Inc_Desc) Insurance,5 Ord,Bmc_Slno,Pbillmast.Pt_No " _
                   + " From Pbillmast,Patinsurance,Insurancemaster " _
                   + " Where Pbillmast.Ins_Slno = Patinsurance.Ins_Slno(+)" _
                   + "  And Patinsurance.In_Code = Insurancemaster.In_Code(+) " _
                   + " And Nvl(Bmc_Cancel,'N') = 'N' " _
                   + " And Bmc_Cacr = 'R' " _
                   + " And ((Nvl(Rpn_Ptpayable,0) + Nvl(Bmn_Credit,0)+NVL(Pbillmast.BMN_SALETAXCR,0)) - (Bmn_Mretamt + Bmn_Outcoll)) > 0 " _
                   + " And Pbillmast.Cu_Code = '" & cuCode & "' " & sSqlBlank1
            End If

            ' The billing select carries Ord 4. Its Balance is credit minus non-cancelled
            ' REFUNDBILLMAST credits minus BIL collections. Its pre-filter accepts any nonzero
            ' pending amount, but the outer Having still drops rows whose summed balance is not
            ' positive.
            If modebi = "BIL" Then
                If mCommandText <> "" Then
                    mCommandText = mCommandText + " Union All "
                End If
                mCommandText = mCommandText + " Select Bmd_Date,Bm_No,'Billing' Type,Initcap(Ptc_Name) Ptc_Name, " _
                   + " Nvl(Bmn_Credit,0) Netamt," _
                   + " Nvl(Bmn_Outcoll,0) Settled, " _
                   + "  billmast.BMN_CREDIT - nvl((select sum(nvl(BMN_RTCREDIT,0))  " _
                   + " from REFUNDBILLMAST    where REFUNDBILLMAST.RFC_CACR='R' and nvl(REFUNDBILLMAST.RFC_CANCEL,'N')='N' " _
                   + "      and REFUNDBILLMAST.bmc_slno=billmast.bmc_slno),0) " _
                   + "  -(select NVL(SUM(RCN_AMOUNT),0) + NVL(SUM(RSN_TDS),0) + NVL(SUM(RDN_DISCOUNT),0) " _
                   + "  + NVL(SUM(RCN_DISPUT),0) " _
                   + "  from RECPCOLLECTIONDETL where moduleslno=billmast.BMC_SLNO and modules='BIL' " _
                   + "  and NVL(RCC_CANCEL,'N')='N') Balance, " _
                   + "  Initcap(Inc_Desc) Insurance,4 Ord,Bmc_Slno ,Billmast.Pt_No " _
                   + " From Billmast,Patinsurance,Insurancemaster " _
                   + " Where Billmast.Ins_Slno = Patinsurance.Ins_Slno(+) " _
                   + " And Patinsurance.In_Code = Insurancemaster.In_Code(+) " _
                   + " And Nvl(Bmc_Cancel,'N') = 'N' " _
                   + " And Bmc_Cacr = 'R' " _
                   + " And (Nvl(Bmn_Credit,0)+Nvl(Rpn_Ptpayable,0))-Nvl(Bmn_Outcoll,0) <> 0 " _
                   + " And Billmast.Cu_Code = '" & cuCode & "' " & sSqlBlank
            End If

            ' The outer query groups the union by its identifying columns and sums Netamt, Settled
            ' and Balance. Having Sum(Balance) > 0 keeps only groups with money still due.
            ' Row_Number over a single partition numbers the whole result as Sl, ordered by module
            ' (Ord), then date, number and name. Balance is returned as text through To_Char.
            ' Every row also gets the constant columns LockStatus 0 and Data.
            mCommandText1 = " Select Row_Number() Over (Partition By 1 Order By Ord,Bmd_Date,Bm_No,Ptc_Name) Sl, " _
                            + " Bmd_Date,Bm_No,Ptc_Name,Sum(Netamt) Netamt,Sum(Settled) Settled, " _
                            + " To_Char(Sum(Balance) ) Balance,Insurance,Type,Ord,Bmc_Slno,Pt_No,0 LockStatus,'' Data" _
                            + " From ( " & mCommandText & " ) Group By Bmd_Date,Bm_No,Ptc_Name,Insurance,Type,Ord,Bmc_Slno,Pt_No " _
                            + " Having Sum(Balance) > 0"


            ' The command runs on the open connection with no transaction attached. The Using
            ' block closes the reader before Finally disposes the command and the connection.
            oleDbCommand.CommandText = mCommandText1
            Using sdr As OleDbDataReader = oleDbCommand.ExecuteReader()
                dtResult.Load(sdr)
            End Using

            ' The result is returned by assigning to the function name, so execution continues
            ' into Finally before the method returns.
            SearchInvoiceDataFiltr = dtResult

        Catch ex As Exception
            If oledbTrans IsNot Nothing Then oledbTrans.Rollback()
            ' The log entry combines the class and method names, the exception message and
            ' HttpContext.Current.Request.RawUrl, so this path expects to run inside an HTTP
            ' request.
            CommParam.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.[Name] & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.[Name], ex, "", "")
            ' Failures are not rethrown. Callers see Nothing and must check for it instead of
            ' catching an exception.
            SearchInvoiceDataFiltr = Nothing
        Finally
            ' Finally runs on both success and failure paths, so the connection is released even
            ' when the query or the logging fails.
            oleDbCommand.Dispose()
            oleDbConnection.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' The result depends on flag and mode. Flag "F" with mode "P" returns only category code '00'.
    ''' Flag "F" with any other mode returns all categories, or the one matching rejcatg. Flag "D"
    ''' returns numbered display columns, filtered by rejcatg used as a raw condition. Any other
    ''' flag leaves sql empty, so ExecuteReader throws on the empty CommandText and the method
    ''' returns Nothing.
    ''' </summary>
    Public Function RejectionCategoryofBillsettlement(ByVal flag As String, ByVal mode As String, Optional rejcatg As String = "") As Object
        Dim oleDbTrans As OleDbTransaction
        Dim CommParam As AppSettings = New AppSettings
        Dim sql = ""
        Dim oleDbConnection As New OleDbConnection
        Dim oleDbCommand As New OleDbCommand
        Dim dtResult As New DataTable
        Try

            oleDbConnection.ConnectionString = CommParam.GetConnectionString
            oleDbConnection.Open()
            oleDbCommand.Connection = oleDbConnection

            If flag = "F" Then
                If mode = "P" Then
                    ' Trim on the column lets a stored code with surrounding spaces still equal
                    ' the literal '00'.
                    sql = "Select Rjc_Code,Rjc_Reason From Rejection_Category Where Trim(Rjc_Code) = '00'"
                Else
                    sql = "Select Rjc_Code,Rjc_Reason From Rejection_Category "
                    If rejcatg.Length > 0 Then
                        ' The code is trimmed and left-padded with zeros to two characters before
                        ' it is escaped. For example, "7" becomes '07', while "12" and "123" are
                        ' left unchanged, because PadLeft never truncates. The comparison is
                        ' against the trimmed Rjc_Code.
                        sql = sql & " Where Trim(Rjc_Code) = '" & rejcatg.Trim.PadLeft(2, "0"c).Replace("'", "''") & "'"
                    End If
                End If
            ElseIf flag = "D" Then
                ' The double-quoted aliases give display headers such as Sl#, Code, Reason and
                ' Description. Row_Number over one partition numbers every category in Rjc_Code
                ' order.
                sql = "Select Row_Number() Over (Partition By 1 Order By Rjc_Code) ""Sl#"", "
                sql = sql & " Rjc_Code ""Code"",Rjc_Reason ""Reason"",Rjc_Descr ""Description"" "
                sql = sql & " From Rejection_Category "
                If rejcatg.Length > 0 Then
                    ' For flag "D", rejcatg is appended verbatim as the whole Where condition, so
                    ' the caller passes a complete predicate such as Rjc_Code = '05' rather than a
                    ' bare code.
                    sql = sql & " where " & rejcatg
                End If
            End If

            oleDbCommand.CommandText = sql
            Using sdr As OleDbDataReader = oleDbCommand.ExecuteReader()
                dtResult.Load(sdr)
            End Using

            ' Close the Connection
            oleDbConnection.Close()

            ' The loaded table is returned through the function name, and Finally still disposes
            ' the command and the connection afterwards.
            RejectionCategoryofBillsettlement = dtResult

        Catch ex As Exception
            If oleDbTrans IsNot Nothing Then oleDbTrans.Rollback()
            ' The log format is the same as in the search method: class and method names, message
            ' and request RawUrl, which again needs HttpContext.Current.
            CommParam.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.[Name] & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.[Name], ex, "", "")
            ' Callers receive Nothing on any failure, including the empty-SQL case produced by an
            ' unrecognised flag.
            RejectionCategoryofBillsettlement = Nothing
        Finally
            oleDbCommand.Dispose()
            oleDbConnection.Dispose()
        End Try
    End Function


End Class
