' Builds and runs one large Oracle query over an OLE DB connection that lists credit bills still
' awaiting payment across five bill sources: outpatient bills, inpatient discharge bills, pharmacy
' bills, general billing and outpatient receipts. A first scalar query reads the hospital's
' central-hospital flag, and that flag decides whether every branch is limited to the given
' HoCode. Each source is a UNION ALL branch whose credit, refund and co-pay rows are netted into
' one outstanding amount per bill. Only bills with a positive balance are kept. Caller filters are
' then applied on the outer query, and the rows are returned as a DataTable, or Nothing after a
' logged failure.
Imports Cylaza.Sysatro.CAS.CoreLayer
Imports System.Data.Sql
Imports System.Data
Imports System.Security
Imports System.Data.Common
Imports System.Runtime.InteropServices
Partial Public Class InsuranceDAL

    ''' <summary>
    ''' Returns one row per pending bill with the columns Module, IPNO, OPNO, OPC_SLNO, OPDATE,
    ''' PatientName, DUEAMOUNT, PTNO, CN_CODE, INSURANCECLAIM, OUCODE, OUTLET and NETAMOUNT. OP, IP,
    ''' Pharmacy and Billing switch whole branches on or off. The other arguments narrow the result
    ''' only when they are non-empty.
    ''' </summary>
    Public Function GetPendingBills(ByVal HoCode As String, ByVal BillFrom As Date, ByVal Billto As Date, ByVal PatientID As String, ByVal PatientName As String, ByVal BillNo As String, ByVal OP As Boolean _
                                    , ByVal IP As Boolean, ByVal Pharmacy As Boolean, ByVal Billing As Boolean, ByVal SearchMode As String, ByVal SerialNo As String, Optional ByVal BatchNo As String = "", Optional ByVal CustomerCode As String = "", Optional ByVal sClaimNo As String = "") As DataTable

        ' Supplies the connection string and the error log used in the Catch block.
        Dim objAppSettings As New AppSettings()
        Dim cnODBC As New OleDb.OleDbConnection
        Dim comODBC As New OleDb.OleDbCommand
        Dim dtPendingBill As New DataTable
        Dim sqlStr As String = ""
        Dim strBilldate As String = ""

        ' The date filter is built only when both bounds are set. If either is Date.MinValue,
        ' strBilldate stays empty and the date range check is skipped entirely.
        If Not BillFrom = Date.MinValue And Not Billto = Date.MinValue Then
            ' Both days are formatted with the invariant culture so the text always matches the
            ' 'dd/MM/yyyy' Oracle mask. The start gets 00:00:00 and the end gets 23:59:59, so
            ' every bill on the last day falls inside BETWEEN.
            strBilldate = "to_date('" & BillFrom.ToString("dd/MM/yyyy", Globalization.CultureInfo.InvariantCulture) & " 00:00:00','dd/MM/yyyy hh24:mi:ss') and to_date('" & Billto.ToString("dd/MM/yyyy", Globalization.CultureInfo.InvariantCulture) & " 23:59:59','dd/MM/yyyy hh24:mi:ss')"
        End If

        ' Doubles each single quote so the value can sit inside a quoted SQL literal; for example
        ' O'Neil becomes O''Neil. Nothing is passed through unchanged.
        Dim sqlEscape As Func(Of String, String) = Function(value As String) If(value Is Nothing, value, value.Replace("'", "''"))
        HoCode = sqlEscape(HoCode)
        CustomerCode = sqlEscape(CustomerCode)
        PatientID = sqlEscape(PatientID)
        PatientName = sqlEscape(PatientName)
        BillNo = sqlEscape(BillNo)
        SerialNo = sqlEscape(SerialNo)
        sClaimNo = sqlEscape(sClaimNo)

        Try

            ' The connection is opened inside Try so that an open failure is logged and the
            ' Finally block still disposes both objects.
            cnODBC.ConnectionString = objAppSettings.GetConnectionString()
            cnODBC.Open()
            comODBC.Connection = cnODBC

            ' ExecuteScalar takes the first column of the first row. Convert.ToString turns a
            ' Nothing or DBNull result into an empty string, which then compares unequal to "Y".
            sqlStr = "SELECT HOC_CENTRALHOSPITAL FROM HOSPITAL"
            comODBC.CommandText = sqlStr
            ' When this flag is "Y", every branch below gets an MH_CODE = HoCode filter, and the
            ' inpatient outlet lookup is restricted to HoCode's IPPARAM row. Otherwise no hospital
            ' filter is added at all.
            Dim CentralHospitalYes As Object = Convert.ToString(comODBC.ExecuteScalar())

            sqlStr = ""

            ' The outer SELECT wraps the whole UNION ALL. It takes its column names from the first
            ' (OPC) branch, so the outer filters and ORDER BY use those names for every module. It
            ' adds the outlet description by looking up OUCODE and returns NETAMOUNT as an empty
            ' string.
            sqlStr += "select Module,IPNO,OPNO,OPC_SLNO,OPDATE,PatientName,cf_amount DUEAMOUNT,PTNO,CN_CODE,INSURANCECLAIM,OUCODE,(select ouc_desc from outlet where outlet.ou_code= OUCODE) OUTLET,'' NETAMOUNT  from ("
            ' The OPC branch sums the four inner row kinds per outpatient bill to get its net
            ' outstanding credit.
            sqlStr += " SELECT 'OPC' Module,'' IPNO,OP_NO OPNO, "
            sqlStr += "         OPC_SLNO OPC_SLNO, "
            sqlStr += "         OPD_DATE OPDATE, "
            sqlStr += "         PTC_PTNAME PatientName, "
            sqlStr += "         SUM (cf_amount) cf_amount, "
            sqlStr += "         pt_no PTNO, "
            sqlStr += "         CN_CODE , "
            sqlStr += "         OPC_INSCLAME INSURANCECLAIM, "
            sqlStr += "         OUCODE "
            ' Inner row kind 1 is the outstanding insurer credit on an outpatient credit bill
            ' ('R'). It covers only uncancelled bills with a positive balance.
            sqlStr += "    FROM (SELECT OP_NO, "
            sqlStr += "                 OPC_SLNO, "
            sqlStr += "                 OPD_DATE, "
            sqlStr += "                 PATIENT.PTC_PTNAME, "
            ' For example, OPN_CREDIT 1000 and OPN_CRRECVD 400 give 600 here.
            sqlStr += "                 (NVL (OPN_CREDIT, 0) - NVL (OPN_CRRECVD, 0)) cf_amount, "
            sqlStr += "                 opbillmast.pt_no, "
            sqlStr += "                 CN_CODE, "
            sqlStr += "                 OPC_INSCLAME, "
            ' The outpatient outlet code is always looked up by HoCode, whatever the
            ' central-hospital flag says.
            sqlStr += "                 (select opc_oucode from VW_OPPARAM where mh_code='" & HoCode & "') OUCODE "
            sqlStr += "            FROM opbillmast, patient "
            sqlStr += "           WHERE     OPC_CACR = 'R' "
            sqlStr += "                 AND PATIENT.PT_NO = OPBILLMAST.PT_NO "
            sqlStr += "                 AND (NVL (OPN_CREDIT, 0) - NVL (OPN_CRRECVD, 0)) > 0 "
            ' CustomerCode matches the bill's own customer in kinds 1 and 2, but the co-pay
            ' customer (OPC_COPAYDED_CUCODE) in kinds 3 and 4.
            If CustomerCode <> "" Then
                sqlStr += " AND opbillmast.cu_code ='" & CustomerCode & "' "
            End If
            sqlStr += "                 AND NVL (OPN_CANCEL, 'N') = 'N' "
            If CentralHospitalYes = "Y" Then
                sqlStr += "                 AND (opbillmast.MH_CODE = '" & HoCode & "') "
            End If
            ' Inner row kind 2 is each uncancelled refund on such a bill, entered as a negative
            ' amount so the group sum nets it off.
            sqlStr += "          UNION ALL "
            sqlStr += "          SELECT OP_NO, "
            sqlStr += "                 opbillmast.OPC_SLNO, "
            sqlStr += "                 OPD_DATE, "
            sqlStr += "                 PATIENT.PTC_PTNAME, "
            ' Continuing the example, a refund with RON_CREDIT 200 adds -200, leaving 400 due for
            ' the bill.
            sqlStr += "                 (NVL (RON_CREDIT, 0) * -1) cf_amount, "
            sqlStr += "                 PATIENT.pt_no, "
            sqlStr += "                 opbillmast.CN_CODE, "
            sqlStr += "                 OPC_INSCLAME, "
            sqlStr += "                 (select opc_oucode from VW_OPPARAM where mh_code='" & HoCode & "') OUCODE "
            sqlStr += "            FROM opbillrefundmast, opbillmast, PATIENT "
            sqlStr += "           WHERE     opbillrefundmast.OPC_SLNO = opbillmast.opc_slno "
            sqlStr += "                 AND PATIENT.pt_no = opbillmast.pt_no "
            sqlStr += "                 AND OPC_CACR = 'R' "
            sqlStr += "                 AND NVL (ROC_CANCEL, 'N') = 'N' "
            If CustomerCode <> "" Then
                sqlStr += " AND opbillmast.cu_code ='" & CustomerCode & "' "
            End If
            sqlStr += "                 AND NVL (OPN_CANCEL, 'N') = 'N' "
            If CentralHospitalYes = "Y" Then
                sqlStr += "                 AND (opbillmast.MH_CODE = '" & HoCode & "') "
            End If
            ' Inner row kind 3 is the outstanding co-pay deduction credit on the same bills.
            sqlStr += "          UNION ALL "
            sqlStr += "                 SELECT OP_NO, "
            sqlStr += "                 OPC_SLNO, "
            sqlStr += "                 OPD_DATE, "
            sqlStr += "                 PATIENT.PTC_PTNAME, "
            sqlStr += "                 (NVL (OPN_COPAYDED_CREDIT, 0) - NVL (OPN_COPAYDED_CRRECVD, 0)) cf_amount, "
            sqlStr += "                 opbillmast.pt_no, "
            sqlStr += "                 CN_CODE, "
            sqlStr += "                 OPC_INSCLAME, "
            sqlStr += "                 (select opc_oucode from VW_OPPARAM where mh_code='" & HoCode & "') OUCODE "
            sqlStr += "            FROM opbillmast, patient "
            sqlStr += "           WHERE     OPC_CACR = 'R' "
            sqlStr += "                 AND PATIENT.PT_NO = OPBILLMAST.PT_NO "
            sqlStr += "                 AND (NVL (OPN_COPAYDED_CREDIT, 0) - NVL (OPN_COPAYDED_CRRECVD, 0)) > 0 "
            If CustomerCode <> "" Then
                sqlStr += " AND opbillmast.OPC_COPAYDED_CUCODE ='" & CustomerCode & "' "
            End If
            sqlStr += "                 AND NVL (OPN_CANCEL, 'N') = 'N' "
            If CentralHospitalYes = "Y" Then
                sqlStr += "                 AND (opbillmast.MH_CODE = '" & HoCode & "') "
            End If
            ' Inner row kind 4 is the refunds against that co-pay credit, again entered as
            ' negative amounts.
            sqlStr += "          UNION ALL "
            sqlStr += "          SELECT OP_NO, "
            sqlStr += "                 opbillmast.OPC_SLNO, "
            sqlStr += "                 OPD_DATE, "
            sqlStr += "                 PATIENT.PTC_PTNAME, "
            sqlStr += "                 (NVL (RON_COPAYDED_CREDIT, 0) * -1) cf_amount, "
            sqlStr += "                 PATIENT.pt_no, "
            sqlStr += "                 opbillmast.CN_CODE, "
            sqlStr += "                 OPC_INSCLAME, "
            sqlStr += "                 (select opc_oucode from VW_OPPARAM where mh_code='" & HoCode & "') OUCODE "
            sqlStr += "            FROM opbillrefundmast, opbillmast, PATIENT "
            sqlStr += "           WHERE     opbillrefundmast.OPC_SLNO = opbillmast.opc_slno "
            sqlStr += "                 AND PATIENT.pt_no = opbillmast.pt_no "
            sqlStr += "                 AND OPC_CACR = 'R' "
            sqlStr += "                 AND NVL (ROC_CANCEL, 'N') = 'N' "
            If CustomerCode <> "" Then
                sqlStr += " AND opbillmast.OPC_COPAYDED_CUCODE ='" & CustomerCode & "' "
            End If
            sqlStr += "                 AND NVL (OPN_CANCEL, 'N') = 'N' "
            If CentralHospitalYes = "Y" Then
                sqlStr += "                 AND (opbillmast.MH_CODE = '" & HoCode & "') "
            End If
            ' Grouping collapses kinds 1 to 4 into one row per bill. Every grouped column,
            ' including OUCODE, has to match for rows to merge.
            sqlStr += " ) "
            sqlStr += "GROUP BY OP_NO, "
            sqlStr += "         OPC_SLNO, "
            sqlStr += "         OPD_DATE, "
            sqlStr += "         PTC_PTNAME, "
            sqlStr += "         pt_no, "
            sqlStr += "         CN_CODE, "
            sqlStr += "         OPC_INSCLAME, "
            sqlStr += "OUCODE "
            ' Bills whose refunds cancel out the credit are dropped. A sum of exactly 0, such as
            ' 600 minus a 600 refund, is not greater than 0.
            sqlStr += "  HAVING SUM (cf_amount) > 0 "
            ' The flag is appended to HAVING as a constant test. 'OP'='' is always false, so the
            ' OPC branch returns no rows when OP is False.
            If OP Then
                sqlStr += "and 'OP'='OP' "
            Else
                sqlStr += "and 'OP'='' "
            End If
            ' The IPC branch nets five row kinds per discharge bill. Its OPNO column carries DM_NO
            ' and its IPNO column carries the admission number.
            sqlStr += "union all "
            sqlStr += "  SELECT 'IPC',IP_NO,DM_NO, "
            sqlStr += "         DMC_SLNO, "
            sqlStr += "         DMD_DATE, "
            sqlStr += "        PTC_PTNAME, "
            sqlStr += "         SUM (cf_amount) cf_amount, "
            sqlStr += "         pt_no, "
            sqlStr += "         CN_CODE, "
            sqlStr += "         DMC_INSCLAIM, "
            sqlStr += "         OUCODE "
            ' Inpatient kind 1 is credit split across payees in disbillpayeealloc. Both the payee
            ' row and the bill must be uncancelled, and bills sent for approval are skipped.
            sqlStr += "    FROM (SELECT disbillpayeealloc.IP_NO,DM_NO, "
            sqlStr += "                 disbillpayeealloc.DMC_SLNO, "
            sqlStr += "                 DMD_DATE, "
            ' The patient name comes from a scalar subquery instead of a join, so a bill keeps its
            ' row even without a matching patient.
            sqlStr += "                  (SELECT PTC_PTNAME FROM PATIENT WHERE PT_NO=disbillmast.PT_NO) PTC_PTNAME, "
            sqlStr += " (NVL (DPN_CREDIT, 0) - NVL (DPN_CRRECVD, 0))  "
            sqlStr += "                    cf_amount, "
            sqlStr += "                 disbillpayeealloc.pt_no, "
            sqlStr += "                 disbillpayeealloc.CN_CODE, "
            sqlStr += "                 DMC_INSCLAIM, "
            ' Without the central flag, this subquery reads ipparam with no condition. It
            ' therefore needs that table to hold a single row, or Oracle raises a
            ' more-than-one-row error.
            If CentralHospitalYes = "Y" Then
                sqlStr += "                 (select ou_code from IPPARAM where mh_code='" & HoCode & "') OUCODE "
            Else
                sqlStr += "                 (select ou_code from ipparam) OUCODE "
            End If
            sqlStr += "            FROM disbillmast,disbillpayeealloc "
            sqlStr += "           WHERE disbillpayeealloc.DMC_CACR = 'R' and disbillpayeealloc.dmc_slno=disbillmast.dmc_slno  "
            sqlStr += "           And Nvl(Dmc_Sendforapproval,'N') <> 'Y' "
            ' A row qualifies if credit or any tax or cess component still has an uncollected
            ' balance. cf_amount itself counts only the credit balance, so a row kept for tax
            ' alone can add 0 or less to the sum.
            sqlStr += "                 AND ((NVL (DPN_CREDIT, 0) - NVL (DPN_CRRECVD, 0)) > 0 "
            sqlStr += "                      OR (NVL (dmn_servicetax, 0) - NVL (dmn_servicetaxcoll, 0)) > "
            sqlStr += "                            0 "
            sqlStr += "                      OR (NVL (DMN_EDCESSTAX, 0) - NVL (DMN_EDCESSTAXCOLL, 0)) > "
            sqlStr += "                            0 "
            sqlStr += "                      OR (NVL (DMN_SHEDCESSTAX, 0) "
            sqlStr += "                          - NVL (DMN_SHEDCESSTAXCOLL, 0)) > 0 "
            sqlStr += "                      OR (NVL (DMN_FINALSALESTAXCR, 0) "
            sqlStr += "                          - NVL (dmn_salestaxcrcoll, 0)) > 0 "
            sqlStr += "                      OR (NVL (DMN_FINALCESSCR, 0) - NVL (dmn_cesscrcoll, 0)) > "
            sqlStr += "                            0) "
            If CustomerCode <> "" Then
                sqlStr += " AND disbillpayeealloc.cu_code ='" & CustomerCode & "' "
            End If
            sqlStr += "                 AND NVL (DMC_CANCEL, 'N') = 'N' AND NVL (DPC_CANCEL, 'N') = 'N' "
            If CentralHospitalYes = "Y" Then
                sqlStr += "                 AND (disbillmast.MH_CODE = '" & HoCode & "') "
            End If
            sqlStr += "          UNION ALL "
            ' Inpatient kind 2 is bills with no live payee allocation. Their final credit, less
            ' credit received and the sales tax and cess credit already collected, is the amount
            ' due.
            sqlStr += "    SELECT IP_NO,DM_NO, "
            sqlStr += "                 DMC_SLNO, "
            sqlStr += "                 DMD_DATE, "
            sqlStr += "                  (SELECT PTC_PTNAME FROM PATIENT WHERE PT_NO=disbillmast.PT_NO) PTC_PTNAME, "
            sqlStr += " (NVL (DMN_FINALCREDIT, 0) - (NVL (DMN_CRRECVD, 0)+ NVL (dmn_salestaxcrcoll, 0)+ NVL (dmn_cesscrcoll, 0))   ) "
            sqlStr += "                    cf_amount, "
            sqlStr += "                 pt_no, "
            sqlStr += "                 CN_CODE, "
            sqlStr += "                 DMC_INSCLAIM, "
            If CentralHospitalYes = "Y" Then
                sqlStr += "                 (select ou_code from IPPARAM where mh_code='" & HoCode & "') OUCODE "
            Else
                sqlStr += "                 (select ou_code from ipparam) OUCODE "
            End If
            sqlStr += "            FROM disbillmast "
            ' NOT IN keeps kinds 1 and 2 exclusive, so a bill is counted either through its payee
            ' rows or through its own totals, never both.
            sqlStr += "           WHERE disbillmast.DMC_CACR = 'R' and disbillmast.dmc_slno not in (select dmc_slno from disbillpayeealloc where nvl(disbillpayeealloc.dpc_cancel,'N') = 'N')  "
            sqlStr += "           And Nvl(Dmc_Sendforapproval,'N') <> 'Y' "
            sqlStr += "                 AND ((NVL (DMN_FINALCREDIT, 0) - NVL (DMN_CRRECVD, 0)) > 0 "
            sqlStr += "                      OR (NVL (dmn_servicetax, 0) - NVL (dmn_servicetaxcoll, 0)) > "
            sqlStr += "                            0 "
            sqlStr += "                      OR (NVL (DMN_EDCESSTAX, 0) - NVL (DMN_EDCESSTAXCOLL, 0)) > "
            sqlStr += "                            0 "
            sqlStr += "                      OR (NVL (DMN_SHEDCESSTAX, 0) "
            sqlStr += "                          - NVL (DMN_SHEDCESSTAXCOLL, 0)) > 0 "
            sqlStr += "                      OR (NVL (DMN_FINALSALESTAXCR, 0) "
            sqlStr += "                          - NVL (dmn_salestaxcrcoll, 0)) > 0 "
            sqlStr += "                      OR (NVL (DMN_FINALCESSCR, 0) - NVL (dmn_cesscrcoll, 0)) > "
            sqlStr += "                            0) "
            If CustomerCode <> "" Then
                sqlStr += " AND disbillmast.cu_code ='" & CustomerCode & "' "
            End If
            sqlStr += "                 AND NVL (DMC_CANCEL, 'N') = 'N'  "
            If CentralHospitalYes = "Y" Then
                sqlStr += "                 AND (disbillmast.MH_CODE = '" & HoCode & "') "
            End If
            sqlStr += "          UNION ALL "
            ' Inpatient kind 3 is uncancelled refunds on unallocated bills, entered as negative
            ' amounts.
            sqlStr += "          SELECT disbillmast.IP_NO,DM_NO, "
            sqlStr += "                 disbillmast.DMC_SLNO, "
            sqlStr += "                 DMD_DATE, "
            sqlStr += "                  (SELECT PTC_PTNAME FROM PATIENT WHERE PT_NO=disbillmast.PT_NO) PTC_PTNAME, "
            sqlStr += "                 (NVL (RIN_CREDIT, 0) * -1) cf_amount, "
            sqlStr += "                 disbillmast.pt_no, "
            sqlStr += "                 disbillmast.CN_CODE, "
            sqlStr += "                 DMC_INSCLAIM, "
            If CentralHospitalYes = "Y" Then
                sqlStr += "                 (select ou_code from IPPARAM where mh_code='" & HoCode & "') OUCODE "
            Else
                sqlStr += "                 (select ou_code from ipparam) OUCODE "
            End If
            sqlStr += "            FROM disbillmast, IPREFUNDMAST "
            sqlStr += "           WHERE     IPREFUNDMAST.DMC_SLNO = disbillmast.dmc_slno and disbillmast.dmc_slno not in (select dmc_slno from disbillpayeealloc where nvl(disbillpayeealloc.dpc_cancel,'N') = 'N') "
            sqlStr += "           And Nvl(Dmc_Sendforapproval,'N') <> 'Y' "
            sqlStr += "                 AND NVL (IPREFUNDMAST.RIC_CANCEL, 'N') = 'N' "
            sqlStr += "                 AND DMC_CACR = 'R' "
            sqlStr += "                 AND ( (NVL (DMN_CREDIT, 0) - NVL (DMN_CRRECVD, 0)) > 0 "
            sqlStr += "                      OR (NVL (dmn_servicetax, 0) - NVL (dmn_servicetaxcoll, 0)) > "
            sqlStr += "                            0 "
            sqlStr += "                      OR (NVL (DMN_EDCESSTAX, 0) - NVL (DMN_EDCESSTAXCOLL, 0)) > "
            sqlStr += "                            0 "
            sqlStr += "                      OR (NVL (DMN_SHEDCESSTAX, 0) "
            sqlStr += "                          - NVL (DMN_SHEDCESSTAXCOLL, 0)) > 0 "
            sqlStr += "                      OR (NVL (DMN_FINALSALESTAXCR, 0) "
            sqlStr += "                          - NVL (dmn_salestaxcrcoll, 0)) > 0 "
            sqlStr += "                      OR (NVL (DMN_FINALCESSCR, 0) - NVL (dmn_cesscrcoll, 0)) > "
            sqlStr += "                            0) "
            If CustomerCode <> "" Then
                sqlStr += " AND disbillmast.cu_code ='" & CustomerCode & "' "
            End If
            sqlStr += "                 AND NVL (DMC_CANCEL, 'N') = 'N' "
            If CentralHospitalYes = "Y" Then
                sqlStr += "                 AND (disbillmast.MH_CODE = '" & HoCode & "') "
            End If
            sqlStr += "          UNION ALL "
            ' Inpatient kind 4 is the co-pay deduction balance, used only when the bill's co-pay
            ' split flag is 'Y'.
            sqlStr += "          SELECT IP_NO,DM_NO, "
            sqlStr += "                 DMC_SLNO, "
            sqlStr += "                 DMD_DATE, "
            sqlStr += "                  (SELECT PTC_PTNAME FROM PATIENT WHERE PT_NO=disbillmast.PT_NO) PTC_PTNAME, "
            sqlStr += "                 (NVL (DMN_COPAYDED_CREDIT, 0) "
            ' Sales tax credit is added on top of the co-pay balance; for example, 300 minus 100
            ' plus 18 gives 218.
            sqlStr += "                  - (NVL (DMN_COPAYDED_CRRECVD, 0))) + NVL(dmn_salestaxcr, 0) "
            sqlStr += "                    cf_amount, "
            sqlStr += "                 pt_no, "
            sqlStr += "                 CN_CODE, "
            sqlStr += "                 DMC_INSCLAIM, "
            If CentralHospitalYes = "Y" Then
                sqlStr += "                 (select ou_code from IPPARAM where mh_code='" & HoCode & "') OUCODE "
            Else
                sqlStr += "                 (select ou_code from ipparam) OUCODE "
            End If
            sqlStr += "            FROM disbillmast "
            sqlStr += "           WHERE     DMC_CACR = 'R' "
            sqlStr += "                 AND ( (NVL (DMN_COPAYDED_CREDIT, 0) "
            sqlStr += "                        - NVL (DMN_COPAYDED_CRRECVD, 0)) > 0) "
            If CustomerCode <> "" Then
                sqlStr += " AND disbillmast.dmC_COPAYDED_CUCODE ='" & CustomerCode & "' "
            End If
            ' Bills without a co-pay split contribute nothing here, however large their co-pay
            ' columns are.
            sqlStr += "                 AND NVL (DMC_COPAYDED_SPLIT, 'N') = 'Y' "
            sqlStr += "                 AND NVL (DMC_CANCEL, 'N') = 'N' "
            If CentralHospitalYes = "Y" Then
                sqlStr += "                 AND (disbillmast.MH_CODE = '" & HoCode & "') "
            End If
            sqlStr += "          UNION ALL "
            ' Inpatient kind 5 is refunds against co-pay credit, entered as negative amounts. It
            ' uses the refund's own split flag and co-pay customer, and it does not exclude
            ' allocated bills.
            sqlStr += "          SELECT disbillmast.IP_NO,DM_NO, "
            sqlStr += "                 disbillmast.DMC_SLNO, "
            sqlStr += "                 DMD_DATE, "
            sqlStr += "                  (SELECT PTC_PTNAME FROM PATIENT WHERE PT_NO=disbillmast.PT_NO) PTC_PTNAME, "
            sqlStr += "                 (NVL (RIN_COPAYDED_CREDIT, 0) * -1) cf_amount, "
            sqlStr += "                 disbillmast.pt_no, "
            sqlStr += "                 disbillmast.CN_CODE, "
            sqlStr += "                 DMC_INSCLAIM, "
            If CentralHospitalYes = "Y" Then
                sqlStr += "                 (select ou_code from IPPARAM where mh_code='" & HoCode & "') OUCODE "
            Else
                sqlStr += "                 (select ou_code from ipparam) OUCODE "
            End If
            sqlStr += "            FROM disbillmast, IPREFUNDMAST "
            sqlStr += "           WHERE     IPREFUNDMAST.DMC_SLNO = disbillmast.dmc_slno "
            sqlStr += "           And Nvl(Dmc_Sendforapproval,'N') <> 'Y' "
            sqlStr += "                 AND NVL (IPREFUNDMAST.RIC_CANCEL, 'N') = 'N' "
            sqlStr += "                 AND DMC_CACR = 'R' "
            sqlStr += "                 AND ( (NVL (DMN_COPAYDED_CREDIT, 0) "
            sqlStr += "                        - NVL (DMN_COPAYDED_CRRECVD, 0)) > 0) "
            If CustomerCode <> "" Then
                sqlStr += " AND IPREFUNDMAST.RIC_COPAYDED_CUCODE  ='" & CustomerCode & "' "
            End If
            sqlStr += "                 AND NVL (riC_COPAYDED_SPLIT, 'N') = 'Y' "
            sqlStr += "                 AND NVL (DMC_CANCEL, 'N') = 'N' "
            If CentralHospitalYes = "Y" Then
                sqlStr += "                 AND (disbillmast.MH_CODE = '" & HoCode & "') "
            End If
            sqlStr += " ) "
            ' One row per discharge bill. NVL in HAVING makes null kind amounts count as zero in
            ' the net.
            sqlStr += "GROUP BY DM_NO, "
            sqlStr += "IP_NO, "
            sqlStr += "         DMC_SLNO, "
            sqlStr += "         DMD_DATE, "
            sqlStr += "         PTC_PTNAME, "
            sqlStr += "         pt_no, "
            sqlStr += "         CN_CODE, "
            sqlStr += "         DMC_INSCLAIM, "
            sqlStr += "OUCODE "
            sqlStr += "  HAVING SUM (NVL (cf_amount, 0)) > 0 "
            ' Same constant-test trick as for OP: IP False empties the IPC branch.
            If IP Then
                sqlStr += "and 'IP'='IP' "
            Else
                sqlStr += "and 'IP'='' "
            End If
            sqlStr += "union all "
            ' The PBL branch computes each pharmacy bill's balance in a derived table and keeps
            ' only the positive ones.
            sqlStr += " Select 'PBL',Ip_No,Bm_No,Bmc_Slno,Bmd_Date,Hoc_Ptname,Cf_Amount,Pt_No,Pc_Cntrcode,Bmc_Insclame,Oucode From ("
            sqlStr += " SELECT Pbillmast.ip_no,Pbillmast.bm_no,Pbillmast.bmc_slno,Pbillmast.bmd_date,Pbillmast.hoc_ptname, "
            ' The balance is patient payable plus credit, plus uncollected sales tax and cess
            ' credit, minus credit returns and minus bmn_outcoll.
            sqlStr += "( ( nvl(Pbillmast.rpn_ptpayable,0) + nvl(Pbillmast.bmn_credit,0) ) "
            sqlStr += "+ ( nvl(Pbillmast.bmn_saletaxcr,0) - nvl(Pbillmast.bmn_saletaxcrcoll,0) "
            sqlStr += "+ nvl(Pbillmast.bmn_cesscr,0) - nvl(Pbillmast.bmn_cesscrcoll,0) ) "
            ' The return value depends on the bill. With no scheme code, each return line counts
            ' amount minus discount plus tax and cess. With a scheme code, lines not flagged as
            ' scheme count 0 and the rest also deduct the return co-payment.
            sqlStr += "- ( (Nvl((Select (Sum(Decode(Nvl(Pbillmast.Sc_Code,'-'),'-',((Nvl(Mretdetl.Mrn_Amount,0) - Nvl(Mretdetl.Mrn_Disamt,0) )+Nvl(Mretdetl.Mrn_Tottaxcr,0)+Nvl(Mretdetl.Mrn_Cess,0)),"
            sqlStr += "Decode(Nvl(Mretdetl.Rpc_Scheme,'N'),'N',0, "
            sqlStr += "((Nvl(Mretdetl.Mrn_Amount,0) - Nvl(Mretdetl.Mrn_Disamt,0) ) - (Nvl(Mretdetl.Rpn_Rtcopayment,0) ) "
            sqlStr += " + Nvl(Mretdetl.Mrn_Tottaxcr,0)+Nvl(Mretdetl.Mrn_Cess,0) )) ) ) ) Refundamt From "
            ' Only uncancelled credit return lines of this bill are summed. NVL turns a bill with
            ' no returns into 0.
            sqlStr += "Mretdetl Where Nvl(Mrc_Cancel,'N') = 'N' And Mretdetl.Mrc_Cacr = 'R' And Bmc_Slno = Pbillmast.Bmc_Slno),0)) + Pbillmast.bmn_outcoll ) ) cf_amount, "
            sqlStr += "Pbillmast.pt_no,Pbillmast.pc_cntrcode,Pbillmast.bmc_insclame,pbillmast.ou_code oucode "
            sqlStr += "FROM Pbillmast "
            sqlStr += "WHERE Pbillmast.bmc_cacr = 'R' "
            If CustomerCode <> "" Then
                sqlStr += " AND Pbillmast.cu_code  ='" & CustomerCode & "' "
            End If
            sqlStr += "AND Pbillmast.bmc_cancel = 'N' "
            ' Bills whose gross is fully offset by returns are excluded before the balance is
            ' computed.
            sqlStr += "AND (nvl(pbillmast.bmn_gramt,0) - nvl(pbillmast.bmn_mretamt,0) > 0) "
            If CentralHospitalYes = "Y" Then
                sqlStr += "                 AND (pbillmast.MH_CODE = '" & HoCode & "') "
            End If
            ' The Pharmacy flag sits in the derived table's WHERE, so False yields no PBL rows.
            If Pharmacy Then
                sqlStr += "and 'PH'='PH' "
            Else
                sqlStr += "and 'PH'='' "
            End If
            ' Bills whose computed balance is zero or negative are dropped, and a null balance
            ' counts as 0.
            sqlStr += " ) Where Nvl(Cf_Amount,0) > 0 "
            sqlStr += "union all "
            ' The BIL branch covers general billing credit bills that have a null st_slno and a
            ' null bmc_cancel.
            sqlStr += " Select 'BIL',Ip_No,Bm_No,Bmc_Slno,Bmd_Date,ptc_name,Cf_Amount,Pt_No,cn_code,Bic_Insclame,Oucode From ( "
            sqlStr += " SELECT ip_no,bm_no,Billmast.bmc_slno,bmd_date,ptc_name,"
            ' Outstanding is credit minus everything settled against the bill: receipts, TDS,
            ' discounts and disputed amounts from uncancelled 'BIL' collection rows, plus
            ' uncancelled refund credit. For example, 1000 minus (700 collected plus 100 refunded)
            ' gives 200.
            sqlStr += " nvl(bmn_credit,0) - (Nvl((select NVL(SUM(RCN_AMOUNT),0) + NVL(SUM(RSN_TDS),0) + NVL(SUM(RDN_DISCOUNT),0) + NVL(SUM(RCN_DISPUT),0)  "
            sqlStr += " from RECPCOLLECTIONDETL where moduleslno=billmast.BMC_SLNO and modules='BIL' and NVL(RCC_CANCEL,'N')='N'),0)"
            sqlStr += " +Nvl((Select Sum(Nvl(Refundbillmast.Bmn_Rtcredit,0)) From Refundbillmast Where Bmc_Slno = Billmast.Bmc_Slno And Nvl(Rfc_Cancel,'N') = 'N'),0)) cf_amount,"
            sqlStr += " pt_no,cn_code,bic_insclame,billmast.ou_code oucode "
            sqlStr += " FROM billmast Where bmc_cacr = 'R' AND   st_slno IS NULL "
            If CustomerCode <> "" Then
                sqlStr += " AND cu_code  ='" & CustomerCode & "' "
            End If
            sqlStr += "       AND bmc_cancel IS NULL "
            If CentralHospitalYes = "Y" Then
                sqlStr += "                 AND (billmast.MH_CODE = '" & HoCode & "') "
            End If
            ' Billing False adds an always-false condition, so the branch returns no rows.
            If Billing Then
                sqlStr += "and 'BL'='BL' "
            Else
                sqlStr += "and 'BL'='' "
            End If
            ' Only bills with a positive balance after collections and refunds are kept.
            sqlStr += ") Where Nvl(Cf_Amount,0) > 0 "
            sqlStr += "union all "
            ' The OPR branch lists outpatient receipts on credit that still have an uncollected
            ' balance. Its last column is named OUTLET here, but the union takes the name OUCODE
            ' from the first branch.
            sqlStr += "  SELECT 'OPR' Module,'' IPNO,rp_no, "
            sqlStr += "       receiptmast.rpc_slno, "
            sqlStr += "       rpd_date, "
            sqlStr += "       ptc_name, "
            ' The due amount adds total tax credit to the net balance. The positivity check two
            ' lines below leaves out that tax, so a receipt is kept only when the balance before
            ' tax is positive.
            sqlStr += "       (rpn_netamt - (rpn_outcoll + NVL (rpn_refund, 0))) + NVL(rpn_tottaxcr, 0) cf_amount, "
            sqlStr += "       receiptmast.pt_no, "
            sqlStr += "       receiptmast.CN_CODE,RECEIPTMAST.RPC_CLAIM, "
            sqlStr += "                 (select opc_oucode from VW_OPPARAM where mh_code='" & HoCode & "') OUTLET "
            sqlStr += "  FROM receiptmast, patient "
            sqlStr += " WHERE     rpc_cacr = 'R' "
            ' This is an Oracle outer join, so receipts with no patient row still appear and get a
            ' null name.
            sqlStr += "       AND receiptmast.pt_no = patient.pt_no(+) "
            sqlStr += "       AND (rpn_netamt - (rpn_outcoll + NVL (rpn_refund, 0))) > 0 "
            If CustomerCode <> "" Then
                sqlStr += " AND receiptmast.cu_code  ='" & CustomerCode & "' "
            End If
            sqlStr += "       AND NVL (RECEIPTMAST.RPC_CANCEL, 'N') = 'N' "
            If CentralHospitalYes = "Y" Then
                sqlStr += "                 AND (receiptmast.MH_CODE = '" & HoCode & "') "
            End If
            ' The OP flag also governs receipts, and this string closes the outer FROM. The
            ' constant 'I'='I' lets every later filter start with "and".
            If OP Then
                sqlStr += "and 'OP'='OP') WHERE 'I'='I'  "

            Else
                sqlStr += "and 'OP'='') WHERE 'I'='I' "

            End If
            ' The filters below run on the union's column names, so they apply to every module at
            ' once. PTNO matches pt_no in every branch.
            If PatientID.Trim.Length > 0 Then
                sqlStr += "and PTNO =  '" & PatientID.Trim & "' "
            End If

            ' Case-insensitive substring match on the patient name. The input is trimmed and
            ' wrapped in %.
            If PatientName.Trim.Length > 0 Then
                sqlStr += "and Upper(PatientName) like  '%" & PatientName.ToUpper().Trim & "%' "
            End If

            ' BillNo is compared with OPNO, which holds the outpatient bill number, discharge
            ' number, pharmacy or billing bill number, or receipt number, depending on the module.
            If BillNo.Trim.Length > 0 Then
                sqlStr += "and OPNO = '" & BillNo.Trim & "' "
            End If

            ' SerialNo matches the internal serial of each branch (OPC_SLNO, DMC_SLNO, BMC_SLNO or
            ' RPC_SLNO).
            If SerialNo.Trim.Length > 0 Then
                sqlStr += "and OPC_SLNO = '" & SerialNo.Trim & "' "
            End If

            ' The range applies to each module's bill or receipt date, all exposed as OPDATE.
            If strBilldate.Length > 0 Then
                sqlStr += "and OPDATE between " & strBilldate & " "
            End If

            ' The claim filter matches the insurance claim column of each branch, including
            ' RPC_CLAIM for receipts.
            If sClaimNo.Trim.Length > 0 Then
                sqlStr += " and INSURANCECLAIM = '" & sClaimNo.Trim & "' "
            End If

            ' Module codes sort alphabetically, so results come grouped as BIL, IPC, OPC, OPR,
            ' PBL, with the oldest first within each group.
            sqlStr += " Order By Module,OPDATE"
            comODBC.CommandText = sqlStr

            ' Load fills the table from the reader, and Using closes the reader before the
            ' connection is closed.
            Using rdr As OleDb.OleDbDataReader = comODBC.ExecuteReader
                dtPendingBill.Load(rdr)
            End Using

            ' The connection is closed here only on success. The Finally block disposes it on
            ' every path.
            cnODBC.Close()

            Return dtPendingBill

        Catch ex As Exception
            ' Failures are written to the application log with the class name, method name,
            ' exception message and the current request URL, so this depends on running inside an
            ' HTTP request.
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Callers get Nothing rather than an empty table after any error, so they must check
            ' for it before reading rows.
            Return Nothing
        Finally
            ' Runs after both the Return and the Catch, releasing the command and the connection
            ' in every case.
            comODBC.Dispose()
            cnODBC.Dispose()
        End Try

    End Function

End Class
