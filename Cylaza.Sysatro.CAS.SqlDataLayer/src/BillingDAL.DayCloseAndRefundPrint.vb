' Answers billing and lab questions by querying an Oracle database through OleDb. It checks
' whether a bill or refund serial already falls inside a closed cash period, and it returns the
' combined line data for printing a refund next to its original bill. It also returns the
' sample-collection and test-entry flags of a billed item. Every method opens its own connection
' from AppSettings.GetConnectionString, builds SQL with positional ? placeholders and disposes the
' command and connection in Finally. Values from the current HttpContext's Session and Request are
' read, so the methods run inside a web request; on any exception each logs through
' AppSettings.SaveTextToFile and returns Nothing instead of throwing.
Imports System

Imports System.Data
Imports System.Data.OleDb
Imports System.Configuration
Imports System.Web.HttpContext
Imports Cylaza.Sysatro.CAS.Core
Partial Public Class BillingDAL

    ''' <summary>
    ''' Returns how many cash-close records cover the serial rfcslno, so a result above zero means
    ''' the bill (sFrom "B") or refund (sFrom "R") already lies in a closed period. The group-level
    ''' flag Mhc_Userwisecashclose chooses between per-user closes in Cashclosemast/Cashclosedetl
    ''' and outlet-and-counter closes in Bldayclose. On an exception the Nothing returned becomes 0
    ''' as an Int32, the same value as no covering close.
    ''' </summary>
    Public Function GetOPDayclose(ByVal rfcslno As String, ByVal cncode As String, ByVal oucode As String, ByVal usCode As String, ByVal dBilldate As DateTime, ByVal sFrom As String) As Int32
        Dim AppSettings As New AppSettings
        Dim cmdToExecute As New OleDbCommand
        Dim oConn As New OleDbConnection
        Dim i As Int32
        Dim str As String = ""
        i = 0
        Try
            oConn.ConnectionString = AppSettings.GetConnectionString()
            oConn.Open()
            cmdToExecute.Connection = oConn

            ' The flag is read for the session's HoCode, and Nvl turns a null flag into 'N'. If no
            ' Multihospital row matches, ExecuteScalar yields Nothing, the comparison below is
            ' false and the Bldayclose path is taken.
            str = "Select Nvl(Mhc_Userwisecashclose,'N') Hoc_Userwisecashclose From Multihospital Where Mh_Code = ? "
            cmdToExecute.CommandText = str
            cmdToExecute.Parameters.AddWithValue("?", Current.Session("HoCode") & "")
            Dim scUserwisecashclose = cmdToExecute.ExecuteScalar
            ' OleDb binds ? placeholders by position, not by name, so the HoCode value must be
            ' cleared or it would be bound to the first placeholder of the next query.
            cmdToExecute.Parameters.Clear()

            ' In both branches each parameter is added right beside the text fragment holding its
            ' ?, which keeps the binding order equal to the placeholder order in the final SQL.
            If scUserwisecashclose = "Y" Then
                str = "Select Count(*) From Cashclosemast, Cashclosedetl "
                str &= "Where Cashclosemast.Cmc_Slno = Cashclosedetl.Cmc_Slno "
                str &= "And Cashclosemast.Us_Code = ? "
                cmdToExecute.Parameters.AddWithValue("?", usCode & "")
                ' Only closes dated on or after the bill's day count. The date is formatted
                ' without its time, so To_Date yields midnight and a bill at 14:30 still matches a
                ' close made earlier that same day. The invariant culture keeps the digits and
                ' slashes fixed whatever the server's regional settings.
                str &= "And Cashclosemast.Cmd_Date >= To_Date('" & dBilldate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "', 'dd/mm/yyyy') "
                If sFrom = "B" Then
                    str &= "And Cashclosedetl.Cdc_Transtype = 'Billing' "
                ElseIf sFrom = "R" Then
                    str &= "And Cashclosedetl.Cdc_Transtype = 'Billing Refund' "
                End If
                ' A detail row covers the serial when it lies inside its range. For example, a
                ' close recording 100 to 250 counts slip 180, while slip 251 gives 0.
                str &= "And (? Between Cashclosedetl.Cdc_From_Sl And Cashclosedetl.Cdc_To_Sl) "
                cmdToExecute.Parameters.AddWithValue("?", rfcslno & "")
            Else
                ' Bldayclose ranges are matched by outlet (Ou_Code) and counter (Cn_Code); usCode
                ' and dBilldate play no part on this path. Bound order is serial, outlet, counter.
                str = "Select Count(*) From Bldayclose "
                str &= "Where ? Between "
                cmdToExecute.Parameters.AddWithValue("?", rfcslno & "")
                If sFrom = "B" Then
                    str &= "Dac_From_Bl And Dac_To_Bl "
                ElseIf sFrom = "R" Then
                    str &= "Dac_From_Refund And Dac_To_Refund "
                End If
                str &= "And Ou_Code = ? "
                cmdToExecute.Parameters.AddWithValue("?", oucode & "")
                str &= "And Cn_Code = ? "
                cmdToExecute.Parameters.AddWithValue("?", cncode & "")
            End If
            cmdToExecute.CommandText = str
            ' Count(*) comes back as a number and is narrowed to Int32; a serial covered by two
            ' close records gives 2.
            i = cmdToExecute.ExecuteScalar
            Return i
        Catch ex As Exception
            AppSettings.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & _
                                         Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message + " Exception Path : " & Current.Request.RawUrl + " - " + _
                                         Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmdToExecute.Dispose()
            oConn.Dispose()
        End Try
        Return i

    End Function
    ''' <summary>
    ''' Returns one DataTable with the original bill's lines (billtype 'Bill') followed by the
    ''' refund's lines (billtype 'Refund'), for printing a refund alongside what was billed. Both
    ''' SELECTs produce the same column list in the same order, with literal 0, 0.00 or '' filling
    ''' columns that do not apply to that side, so UNION ALL can stack them. Adding a column to one
    ''' half requires adding it at the same position in the other.
    ''' </summary>
    Public Function PrintRefundBalncItem(ByVal bmcslno As String, ByVal rfcslno As String) As DataTable
        Dim str As String = ""
        Dim dt As New DataTable
        Dim AppSettings As New AppSettings
        Dim oConn As New OleDbConnection
        Dim cmdToExecute As New OleDbCommand
        Dim db As New ClassDbFunctions
        Try
            oConn.ConnectionString = AppSettings.GetConnectionString()
            oConn.Open()
            cmdToExecute.Connection = oConn
            ' A missing "Multi" setting counts as "N"; the value picks which policy-name subquery
            ' is built below.
            Dim strMulti As String = ConfigurationManager.AppSettings("Multi")
            If (IsNothing(strMulti)) Then
                strMulti = "N"
            End If
            ' Reads HOC_CENTRALHOSPITAL from the first HOSPITAL row; Convert.ToString turns
            ' Nothing or DBNull into "", which counts as not 'Y'.
            str = "SELECT HOC_CENTRALHOSPITAL FROM HOSPITAL"
            cmdToExecute.CommandText = str
            Dim scCnt = Convert.ToString(cmdToExecute.ExecuteScalar)
            ' Result column names come from this first SELECT. Refund rows therefore put RF_NO
            ' under BM_NO, the refund date under BMD_DATE and refund amounts under the bill's
            ' aliases, and readers use billtype to tell which meaning applies.
            str = " select 'Bill'billtype,billmast.BM_NO, 0 REFUNDAMT, "
            str += "billmast.bmd_date,billmast.BMC_CACR, "
            str += "TO_CHAR(billmast.bmd_date,'dd/mm/yyyy HH12:MI:ss pm')billdate,'' refundDate, "
            str += " billmast.PT_NO PT_NO, "
            str += "initcap(salutation.sac_alias)||' '||initcap(billmast.PTC_NAME)PTC_NAME,  "
            str += "billmast.PTN_YEARAGE,billmast.PTN_MONTHAGE,billmast.PTN_DAYAGE,billmast.PTC_SEX, "
            str += "initcap(PDC_DESC) PDC_DESC,  "
            str += "PDN_QTY,billdetl.PDN_RATE,  "
            ' BDN_AMOUNT is quantity times rate, and BMN_DISAMT applies the bill-level discount
            ' percent to it. For example, 2 units at 150 with bmn_disper 10 give 300 and 30.
            str += "(PDN_QTY  * billdetl.PDN_RATE)  BDN_AMOUNT, "
            str += "((PDN_QTY) * billdetl.PDN_RATE * bmn_disper / 100) BMN_DISAMT, "
            str += "BILLMAST.DO_CODE ,BILLMAST.BD_NO ,BILLMAST.US_CODE, "
            ' Bills with no ip_no decode to 'N' and show an empty bed number; only bills carrying
            ' ip_no show bed.bdc_no.
            str += "decode(nvl(billmast.ip_no,'N'),'N','',bed.bdc_no) bdc_no, "
            str += "billmast.ip_no, "
            str += "BILLMAST.SC_CODE, "
            str += "billdetl.rpn_copaymentper , "
            str += "billdetl.RPN_COPAYMENT, "
            str += "billdetl.RPC_SCHEME, "
            str += "billmast.RPN_TOTCOPAYMENT, "
            str += "billmast.BMN_TOTDEDUCT, "
            str += "billmast.RPN_PTPAYABLE, "
            str += "billmast.BMN_ADVAMOUNT, "
            str += "billdetl.BMN_NETAMT, "
            str += "BDN_REFUNDAMT, "
            str += "BMN_GROAMT, "
            str += "billdetl.BMN_DEDUCTPER, "
            str += "billdetl.BMN_DEDUCT, "
            str += "billmast.bmn_credit, "
            str += "billmast.cu_code, "
            str += "initcap(DOC_NAME)doc_name, "
            str += "initcap(department.dpc_desc)dpc_desc,initcap(department.DPC_ALIAS) DPC_ALIAS, "
            str += "initcap(users.usc_name)usc_name, "
            str += "initcap(billcounter.bcc_desc)bcc_Desc, "
            str += "initcap(blcounter.cnc_desc)cnc_desc,initcap(pattype.ptc_desc)ptc_desc,BMC_MOBILENO,BMC_LOADD2,BMC_LOADD1, "
            str += "BMC_CARDNO,BMC_CHQNO,BMN_CARD,BMN_CHEQUE,BMN_CASH,DEPARTMENT.DPC_ALIAS,outlet.OUC_DESC, "
            ' Bill rows carry the bill's tax totals and zero refund-tax columns, while refund rows
            ' do the reverse. Summing one tax column therefore never mixes bill and refund
            ' amounts.
            str += " NVL(billmast.BMN_TOTTAX,0) BMN_TOTTAX,NVL(billmast.BMN_TOTTAXCH,0) BMN_TOTTAXCH,NVL(billmast.BMN_TOTTAXCR,0) BMN_TOTTAXCR,billmast.BMC_TAXONNET,  "
            str += " 0 RFN_TOTTAX,0 RFN_TOTTAXCH,0 RFN_TOTTAXCR,'' RFC_TAXONNET,  "
            str += " billdetl.BDC_TAXCODE TaxCode,TAX.TXC_DESC TaxDesc,NVL(billdetl.BDN_TAXPER,0) TaxPerc,NVL(billdetl.BDN_TOTTAX,0) TotTaxAmount,  "
            str += " NVL(billdetl.BDN_TOTTAXCH,0) TotTaxAmountCash,NVL(billdetl.BDN_TOTTAXCR,0) TotTaxAmountCredit,0 RefundTaxAmt,0 RefundTaxAmtCh,0 RefundTaxAmtCr,billmast.BMC_CANCEL,   "
            str += "       INC_DESC, "
            str += "       INS_POLICYNO, CUSTOMER.CUC_NAME,CUC_GSTIN, "
            ' The policy-name scalar subquery sits in the select list, so its ? placeholders come
            ' before bmcslno and their parameters must be added first. With Multi "N" it matches
            ' on IN_CODE and is restricted to the session HoCode only when the central-hospital
            ' flag is 'Y'. If the session has no HoCode, ToString throws and the method logs and
            ' returns Nothing.
            If (strMulti = "N") Then
                str += "(SELECT distinct  POC_NAME FROM PATINSURANCE,POLICYMASTER "
                str += " WHERE PATINSURANCE.PO_CODE = POLICYMASTER.PO_CODE "
                str += " AND PATINSURANCE.IN_CODE = POLICYMASTER.IN_CODE "
                If (scCnt = "Y") Then
                    str += " AND POLICYMASTER.MH_CODE = ? "
                    cmdToExecute.Parameters.AddWithValue("?", Current.Session("HoCode").ToString)
                    str += " AND PATINSURANCE.PTC_MHCODE = ? "
                    cmdToExecute.Parameters.AddWithValue("?", Current.Session("HoCode").ToString)
                End If
                str += "            AND PATINSURANCE.INS_SLNO(+) = BILLMAST.INS_SLNO "
                str += ")POC_NAME"
            Else
                str += "(SELECT distinct POC_NAME FROM PATINSURANCE,POLICYMASTER "
                str += " WHERE PATINSURANCE.PO_CODE = POLICYMASTER.PO_CODE "
                str += " AND PATINSURANCE.TP_CODE = POLICYMASTER.TP_CODE"
                str += " AND POLICYMASTER.MH_CODE = ? "
                cmdToExecute.Parameters.AddWithValue("?", Current.Session("HoCode").ToString)
                str += " AND PATINSURANCE.PTC_MHCODE = ? "
                cmdToExecute.Parameters.AddWithValue("?", Current.Session("HoCode").ToString)
                str += "            AND PATINSURANCE.INS_SLNO(+) = BILLMAST.INS_SLNO "
                str += " UNION ALL "
                str += "SELECT distinct POC_NAME FROM PATINSURANCE,POLICYMASTER "
                str += " WHERE PATINSURANCE.PO_CODE = POLICYMASTER.PO_CODE "
                str += " AND PATINSURANCE.IN_CODE = POLICYMASTER.IN_CODE "
                str += " AND PATINSURANCE.TP_CODE IS NULL "
                str += " AND POLICYMASTER.MH_CODE = ? "
                cmdToExecute.Parameters.AddWithValue("?", Current.Session("HoCode").ToString)
                str += " AND PATINSURANCE.PTC_MHCODE = ? "
                cmdToExecute.Parameters.AddWithValue("?", Current.Session("HoCode").ToString)
                str += "            AND PATINSURANCE.INS_SLNO(+) = BILLMAST.INS_SLNO "
                str += ")POC_NAME"
            End If
            str += " ,NVL(BILLMAST.BMN_TAXSPLIT1,0) CGSTAMTMAST,NVL(BILLMAST.BMN_TAXSPLIT2,0) SGSTAMTMAST,PACKAGEMASTER.PKC_DESC,'' RFC_REMARKS, "

            ' Cess columns are zero on bill rows; only refund rows carry cess.
            str += " 0 Rfn_Totcessmast,0 Rfn_Totcesschmast,0 Rfn_Totcesscrmast,0 Cessamt,0 Cessch,0 Cesscr  "

            ' Tables marked (+) are outer-joined, so a bill without a doctor, bed, patient type,
            ' tax code, insurance, customer or package still returns its lines with nulls.
            ' Salutation, users, billcounter, blcounter, outlet and prodescription are inner
            ' joins, and a missing row in any of them drops the line.
            str += " from  billmast, billdetl, salutation,bed,doctor,prodescription, "
            str += "speciality,department,users,billcounter,blcounter,pattype,outlet,tax,patinsurance,INSURANCEMASTER,customer,PACKAGEMASTER "
            str += "where billmast.bmc_slno=billdetl.bmc_slno and "
            str += "billmast.sa_code=salutation.sa_code and "
            str += "SPECIALITY.SP_CODE(+) = DOCTOR.SP_CODE and "
            str += "billcounter.OU_CODE=billmast.OU_CODE and "
            str += "users.US_CODE=billmast.US_CODE and "
            str += "bed.bd_code(+) = BILLMAST.BD_NO and "
            str += "blcounter.CN_CODE=BILLMAST.CN_CODE and "
            str += " DEPARTMENT.DP_CODE(+) = SPECIALITY.DP_CODE and "
            str += " DOCTOR.DO_CODE(+) = billmast.DO_CODE  and "
            str += "billmast.bmc_ptcode = pattype.pt_code(+) and "
            str += "billdetl.pd_code = prodescription.pd_code and  "
            ' bmcslno is bound after this half's subquery parameters, matching where its ? sits in
            ' the text.
            str += "billmast.bmc_slno =?  "
            cmdToExecute.Parameters.AddWithValue("?", bmcslno & "")
            str += "AND billmast.ou_code = outlet.ou_code "
            str += "  and billdetl.BDC_TAXCODE=TAX.TX_CODE(+) "
            str += "   AND PATINSURANCE.INS_SLNO(+) = billmast.INS_SLNO "
            str += "   AND INSURANCEMASTER.IN_CODE(+) = patinsurance.in_code"
            str += "   and CUSTOMER.CU_CODE (+)= billmast.cu_code"
            str += " AND BILLDETL.PK_CODE=PACKAGEMASTER.PK_CODE(+)"

            str += " UNION ALL "
            ' The refund half is keyed by RFC_SLNO and joins back to billmast for patient, doctor
            ' and bed details. REFUNDAMT carries the patient-payable refund (0 when null), and the
            ' card, cheque and cash columns are zero on refund rows.
            str += "select  'Refund'billtype ,REFUNDBILLMAST.RF_NO, NVL(REFUNDBILLMAST.RPN_RTPTPAYABLE,0) REFUNDAMT, "
            str += "REFUNDBILLMAST.rfd_date refunddate,RFC_CACR, "
            str += "TO_CHAR(billmast.bmd_date,'dd-Mon-yyyy HH12:MI pm')billdate,"
            str += "TO_CHAR(REFUNDBILLMAST.RFD_DATE,'dd-Mon-yyyy HH12:MI pm')refundDate, "
            str += "f_con_ptno(billmast.PT_NO)PT_NO, "
            str += "initcap(salutation.sac_alias)||' '||initcap(billmast.PTC_NAME)PTC_NAME,  "
            str += "billmast.PTN_YEARAGE,billmast.PTN_MONTHAGE,billmast.PTN_DAYAGE,billmast.PTC_SEX, "
            str += "initcap(PDC_DESC) PDC_DESC,  "
            str += "RFN_QTY,REFUNDBILLDETL.PDN_RATE, "
            ' The refunded quantity times the rate appears under the BDN_AMOUNT column. For
            ' example, refunding 1 of 2 units at 150 gives 150.
            str += "(rfN_QTY * REFUNDBILLDETL.PDN_RATE) rfN_AMOUNT, "
            str += "REFUNDBILLDETL.RFN_DISAMT , "
            str += "BILLMAST.DO_CODE ,BILLMAST.BD_NO ,BILLMAST.US_CODE, "
            str += "decode(nvl(billmast.ip_no,'N'),'N','',bed.bdc_no) bdc_no, "
            str += "billmast.ip_no, "
            str += "BILLMAST.SC_CODE, "
            str += "0.00 rpn_copaymentper , "
            str += "REFUNDBILLDETL.RPN_RTCOPAYMENT, "
            str += "REFUNDBILLDETL.RPC_SCHEME, "
            str += "REFUNDBILLMAST.RPN_RTTOTCOPAYMENT, "
            str += "REFUNDBILLMAST.RPN_RTTOTDEDUCT, "
            str += "RPN_RTPTPAYABLE, "
            str += "0.00 BMN_ADVAMOUNT, "
            str += "REFUNDBILLDETL.RFN_netAMT, "
            str += "0.00 BDN_REFUNDAMT, "
            str += "REFUNDBILLMAST.RFN_GROAMT, "
            str += "0.00 BMN_DEDUCTPER, "
            str += "0.00 BMN_DEDUCT, "
            str += "refundbillmast.bmn_rtcredit, "
            str += "billmast.cu_code, "
            str += "initcap(DOC_NAME)doc_name, "
            str += "initcap(department.dpc_desc)dpc_desc,initcap(department.DPC_ALIAS) DPC_ALIAS, "
            str += "initcap(users.usc_name)usc_name, "
            str += "initcap(billcounter.bcc_desc)bcc_Desc, "
            str += "initcap(blcounter.cnc_desc)cnc_desc,initcap(pattype.ptc_desc)ptc_desc,BMC_MOBILENO,BMC_LOADD2,BMC_LOADD1, "
            str += "'' BMC_CARDNO,'' BMC_CHQNO,0.00 BMN_CARD,0.00 BMN_CHEQUE,0.00 BMN_CASH,DEPARTMENT.DPC_ALIAS,outlet.OUC_DESC, "
            str += " 0 BMN_TOTTAX,0 BMN_TOTTAXCH,0 BMN_TOTTAXCR,'' BMC_TAXONNET,  "
            str += " NVL(REFUNDBILLMAST.RFN_TOTTAX,0) RFN_TOTTAX,NVL(REFUNDBILLMAST.RFN_TOTTAXCH,0) RFN_TOTTAXCH,NVL(REFUNDBILLMAST.RFN_TOTTAXCR,0) RFN_TOTTAXCR,REFUNDBILLMAST.RFC_TAXONNET RFC_TAXONNET,  "
            str += " REFUNDBILLDETL.RFC_TAXCODE TaxCode,TAX.TXC_DESC TaxDesc,NVL(REFUNDBILLDETL.RFN_TAXPER,0) TaxPerc,  "
            str += " 0 TotTaxAmount,0 TotTaxAmountCash,0 TotTaxAmountCredit,NVL(REFUNDBILLDETL.RFN_TOTTAX,0) RefundTaxAmt,NVL(REFUNDBILLDETL.RFN_TOTTAXCH,0) RefundTaxAmtCh,NVL(REFUNDBILLDETL.RFN_TOTTAXCR,0) RefundTaxAmtCr,refundbillmast.RFC_CANCEL, "
            str += "       INC_DESC, "
            str += "       INS_POLICYNO, CUSTOMER.CUC_NAME,CUC_GSTIN ,"
            If (strMulti = "N") Then
                str += "(SELECT distinct POC_NAME FROM PATINSURANCE,POLICYMASTER "
                str += " WHERE PATINSURANCE.PO_CODE = POLICYMASTER.PO_CODE "
                str += " AND PATINSURANCE.IN_CODE = POLICYMASTER.IN_CODE "
                If (scCnt = "Y") Then
                    str += " AND POLICYMASTER.MH_CODE = ? "
                    cmdToExecute.Parameters.AddWithValue("?", Current.Session("HoCode").ToString)
                    str += " AND PATINSURANCE.PTC_MHCODE = ? "
                    cmdToExecute.Parameters.AddWithValue("?", Current.Session("HoCode").ToString)
                End If
                str += "            AND PATINSURANCE.INS_SLNO(+) = BILLMAST.INS_SLNO "
                str += ")POC_NAME"
            Else
                str += "(SELECT distinct POC_NAME FROM PATINSURANCE,POLICYMASTER "
                str += " WHERE PATINSURANCE.PO_CODE = POLICYMASTER.PO_CODE "
                str += " AND PATINSURANCE.TP_CODE = POLICYMASTER.TP_CODE"
                str += " AND POLICYMASTER.MH_CODE = ? "
                cmdToExecute.Parameters.AddWithValue("?", Current.Session("HoCode").ToString)
                str += " AND PATINSURANCE.PTC_MHCODE = ? "
                cmdToExecute.Parameters.AddWithValue("?", Current.Session("HoCode").ToString)
                str += "            AND PATINSURANCE.INS_SLNO(+) = BILLMAST.INS_SLNO "
                str += " UNION ALL "
                str += "SELECT distinct POC_NAME FROM PATINSURANCE,POLICYMASTER "
                str += " WHERE PATINSURANCE.PO_CODE = POLICYMASTER.PO_CODE "
                str += " AND PATINSURANCE.IN_CODE = POLICYMASTER.IN_CODE "
                str += " AND PATINSURANCE.TP_CODE IS NULL "
                str += " AND POLICYMASTER.MH_CODE = ? "
                cmdToExecute.Parameters.AddWithValue("?", Current.Session("HoCode").ToString)
                str += " AND PATINSURANCE.PTC_MHCODE = ? "
                cmdToExecute.Parameters.AddWithValue("?", Current.Session("HoCode").ToString)
                str += "            AND PATINSURANCE.INS_SLNO(+) = BILLMAST.INS_SLNO "
                str += ")POC_NAME"
            End If
            str += " ,NVL(REFUNDBILLMAST.RFN_TAXSPLIT1,0) CGSTAMTMAST,NVL(REFUNDBILLMAST.RFN_TAXSPLIT2,0) SGSTAMTMAST,PACKAGEMASTER.PKC_DESC,REFUNDBILLMAST.RFC_REMARKS, "
            str += " Nvl(Refundbillmast.Rfn_Totcess,0) Rfn_Totcessmast,Nvl(Refundbillmast.Rfn_Totcessch,0) Rfn_Totcesschmast,Nvl(Refundbillmast.Rfn_Totcesscr,0) Rfn_Totcesscrmast, "
            str += "Nvl(Refundbilldetl.Rfn_Totcess,0) Cessamt,Nvl(Refundbilldetl.Rfn_Totcessch,0) Cessch, Nvl(Refundbilldetl.Rfn_Totcesscr,0) Cesscr "
            str += " from  REFUNDBILLMAST , REFUNDBILLDETL,billmast, salutation,bed,doctor,prodescription, "
            str += "speciality,department,users,billcounter,blcounter,pattype,outlet,tax,patinsurance,INSURANCEMASTER,customer,PACKAGEMASTER "
            str += "WHERE refundbillmast.rfc_slno=refundbilldetl.rfc_slno and "
            ' Together with BILLCOUNTER.OU_CODE = billmast.OU_CODE below, this requires the refund
            ' and its bill to share an outlet, or no refund rows return.
            str += "refundbillmast.OU_CODE = BILLCOUNTER.OU_CODE AND  "
            str += "refundbillmast.bmc_slno=billmast.bmc_slno and "
            str += "billmast.SA_CODE =SALUTATION.SA_CODE AND "
            str += "refundbilldetl.PD_CODE =PRODESCRIPTION.PD_CODE  AND "
            str += "SPECIALITY.SP_CODE(+) = DOCTOR.SP_CODE and "
            str += "BILLCOUNTER.OU_CODE=billmast.OU_CODE and "
            ' Users and blcounter are joined to the refund's own US_CODE and CN_CODE, so on refund
            ' rows usc_name and cnc_desc name the refund's user and counter, not the bill's.
            str += "users.US_CODE=REFUNDBILLMAST.US_CODE and "
            str += "bed.bd_code(+) = BILLMAST.BD_NO and "
            str += "blcounter.CN_CODE=REFUNDBILLMAST.CN_CODE and "
            str += " DEPARTMENT.DP_CODE(+) = SPECIALITY.DP_CODE and "
            str += " DOCTOR.DO_CODE(+) = billmast.DO_CODE  and "
            str += "refundbillmast.rfc_ptcode =pattype.pt_code(+) and "
            ' rfcslno is the last parameter bound. Total counts are 2 with Multi "N" and no
            ' central flag, 6 with Multi "N" and the flag 'Y', and 10 otherwise, each matching the
            ' ? count in the text.
            str += "refundbillmast.RFC_SLNO=?  "
            cmdToExecute.Parameters.AddWithValue("?", rfcslno & "")
            str += " AND billmast.ou_code = outlet.ou_code"
            str += " and REFUNDBILLDETL.RFC_TAXCODE=TAX.TX_CODE(+) "
            str += "   AND PATINSURANCE.INS_SLNO(+) = billmast.INS_SLNO "
            str += "   AND INSURANCEMASTER.IN_CODE(+) = patinsurance.in_code"
            str += "   and CUSTOMER.CU_CODE (+)= billmast.cu_code"
            str += " AND REFUNDBILLDETL.RFC_IPOPPKCODE=PACKAGEMASTER.PK_CODE(+)"
            cmdToExecute.CommandText = str
            ' DataTable.Load takes its columns from the reader's schema, so the table carries the
            ' aliases of the first SELECT.
            Using rdrObj As OleDbDataReader = cmdToExecute.ExecuteReader()
                dt.Load(rdrObj)
            End Using
            Return dt
        Catch ex As Exception
            AppSettings.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & _
                                         Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message + " Exception Path : " & Current.Request.RawUrl + " - " + _
                                         Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmdToExecute.Dispose()
            oConn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns the SMC_ACCEPTED flag of the non-cancelled sample for a product, bill and bill
    ''' count. A null flag reads as 'N'. When no such sample exists, ExecuteScalar gives Nothing,
    ''' which is returned as is; an exception also returns Nothing. If several rows match, the first
    ''' row's value is returned.
    ''' </summary>
    Public Function CheckSampleCollectionStatus(ByVal pdcode As String, ByVal bmcslno As String, ByVal mhcode As String, ByVal bmcCnt As String) As String
        Dim str As String = ""
        Dim dt As New DataTable
        Dim cmdToExecute As New OleDbCommand
        Dim db As New ClassDbFunctions
        Dim oConn As New OleDbConnection
        Dim AppSettings As New AppSettings
        Try
            oConn.ConnectionString = AppSettings.GetConnectionString()
            oConn.Open()
            cmdToExecute.Connection = oConn
            Dim status As String = ""
            ' Parameters are bound in the order pdcode, bmcslno, bmcCnt, matching the three ?
            ' placeholders as they appear.
            str = " SELECT nvl(SMC_ACCEPTED,'N') SMC_ACCEPTED  "
            str += "   FROM SAMPLECOLLECTION  "
            str += "   WHERE PD_CODE = ?   "
            cmdToExecute.Parameters.AddWithValue("?", pdcode & "")
            str += "   AND BMC_SLNO = ?  "
            cmdToExecute.Parameters.AddWithValue("?", bmcslno & "")
            str += "   AND BMC_CNT = ?  "
            cmdToExecute.Parameters.AddWithValue("?", bmcCnt & "")
            ' Cancelled samples are ignored, so a product whose only sample was cancelled returns
            ' Nothing rather than 'N'.
            str += "   AND SMC_CANCEL IS NULL  "

            cmdToExecute.CommandText = str
            status = cmdToExecute.ExecuteScalar
            Return status
        Catch ex As Exception
            AppSettings.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & _
                                         Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message + " Exception Path : " & Current.Request.RawUrl + " - " + _
                                         Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmdToExecute.Dispose()
            oConn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns the TSC_ENTERED flag for a bill, product and bill count, with 'N' for a null flag
    ''' and Nothing when no result row exists or on error. Its argument order (bill first, then
    ''' product) differs from CheckSampleCollectionStatus, so callers must pass values accordingly.
    ''' Unlike the sample check, no cancellation filter is applied.
    ''' </summary>
    Public Function CheckTestEnteredStatus(ByVal bmcslno As String, ByVal pdcode As String, ByVal bmccnt As String) As String
        Dim str As String = ""
        Dim dt As New DataTable
        Dim cmdToExecute As New OleDbCommand
        Dim db As New ClassDbFunctions
        Dim oConn As New OleDbConnection
        Dim AppSettings As New AppSettings
        Try
            oConn.ConnectionString = AppSettings.GetConnectionString()
            oConn.Open()
            cmdToExecute.Connection = oConn
            Dim status As String = ""
            str += "SELECT NVL(TSC_ENTERED,'N')  TSC_ENTERED "
            str += "FROM TESTRESULT  "
            str += "WHERE BMC_SLNO =  ? "
            ' Bound order is bmcslno, pdcode, bmccnt, the same order the ? placeholders take in
            ' the text.
            cmdToExecute.Parameters.AddWithValue("?", bmcslno & "")
            str += " and pd_code=? "
            cmdToExecute.Parameters.AddWithValue("?", pdcode & "")
            str += " AND BMC_CNT = ?  "
            cmdToExecute.Parameters.AddWithValue("?", bmccnt & "")

            cmdToExecute.CommandText = str
            status = cmdToExecute.ExecuteScalar
            Return status
        Catch ex As Exception
            AppSettings.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & _
                                         Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message + " Exception Path : " & Current.Request.RawUrl + " - " + _
                                         Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmdToExecute.Dispose()
            oConn.Dispose()
        End Try
    End Function
End Class
