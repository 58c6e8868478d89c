' Builds and runs one Oracle query that lists bills carrying a customer credit, drawn from OP
' consolidated bills, IP discharge bills, pharmacy bills, billing-module bills and OP direct
' receipts. Where the bill table holds a copay-deducted credit, the query also returns a separate
' top-up row for it. GetCust_PendingClaims first reads HOSPITAL.HOC_CENTRALHOSPITAL to decide
' whether every branch is limited to the session's hospital code. It then appends nine SELECT
' branches joined by UNION ALL, each carrying the same optional filters. SearchMode picks the
' extra joins: checked bills, claim submissions, or a wrapper that tags each row with its
' verification state. The rows come back in a DataTable with the latest bill date first, or
' Nothing after a logged failure.
Imports Cylaza.Sysatro.CAS.SqlDataLayer.DataUtil
Imports Cylaza.Sysatro.CAS.CoreBusinessLayer

Partial Public Class InsuranceDAL


    ''' <summary>
    ''' Returns one row per matching bill branch in a fixed column layout. Empty strings switch off
    ''' the PatientID, PatientName, BillNo, SerialNo, BatchNo, cust_code and CustomerCode filters,
    ''' and the four Boolean flags include or exclude whole modules. A Nothing in PatientID,
    ''' PatientName, BillNo or SerialNo hits .Trim and ends in the failure path. The method needs a
    ''' current HttpContext with a session whenever the central-hospital flag is 'Y', and the Catch
    ''' block also reads the current request. Callers must tell Nothing (failure) apart from an
    ''' empty table (no match).
    ''' </summary>
    Public Function GetCust_PendingClaims(ByVal HoCode As String, ByVal cust_code As String, ByVal BillFrom As Date, ByVal Billto As Date, ByVal PatientID As String, ByVal PatientName As String, ByVal BillNo As String, ByVal OP As Boolean, ByVal IP As Boolean, ByVal Pharmacy As Boolean, ByVal Billing As Boolean, ByVal SearchMode As String, ByVal SerialNo As String, Optional ByVal BatchNo As String = "", Optional ByVal CustomerCode As String = "") As DataTable
        ' objAppSettings supplies the connection string and receives both the final SQL text and
        ' any exception through SaveTextToFile.
        Dim objAppSettings As New AppSettings
        Dim cmd As OleDb.OleDbCommand
        Dim conDB As OleDb.OleDbConnection = New OleDb.OleDbConnection


        cmd = New OleDb.OleDbCommand
        Dim dt As DataTable = New DataTable
        ' SqlStr grows by plain concatenation. Each fragment relies on the one before it ending in
        ' a space or a quote, so a new fragment needs its own leading or trailing space to keep
        ' keywords apart.
        Dim SqlStr As String = ""
        ' SqlDateStr stays empty unless both dates are given. Every branch checks its length
        ' before adding a date condition, so this one value drives the date filter of all nine
        ' branches.
        Dim SqlDateStr As String = ""

        ' A Date compared with Nothing is tested against the default Date value, so passing
        ' Nothing for either bound leaves out the date filter. Giving only one bound also disables
        ' it.
        If (BillFrom <> Nothing) And (Billto <> Nothing) Then
            ' Both bounds are formatted with the invariant culture so the text always matches the
            ' dd/MM/yyyy mask given to Oracle's to_date. The start is pinned to 00:00:00 and the
            ' end to 23:59:59, so a range whose From and To fall on the same day covers that whole
            ' day, including bills stamped late in the evening.
            SqlDateStr = "to_date('" & BillFrom.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00','dd/MM/yyyy hh24:mi:ss') and to_date('" & Billto.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59','dd/MM/yyyy hh24:mi:ss')"
        End If

        Try
            ' The connection must be open before the central-hospital lookup below. The same
            ' command object is reused for both the lookup and the main query.
            conDB.ConnectionString = objAppSettings.GetConnectionString
            conDB.Open()
            cmd.Connection = conDB

            Dim sqlcmd As String
            ' HOC_CENTRALHOSPITAL decides whether rows are restricted to one hospital code. If
            ' HOSPITAL holds several rows, ExecuteScalar takes the value from the first row
            ' returned.
            sqlcmd = "SELECT HOC_CENTRALHOSPITAL FROM HOSPITAL"

            cmd.CommandText = sqlcmd
            ' Convert.ToString turns a null or DBNull result into an empty string, so a missing
            ' flag behaves like any value other than 'Y' in the later checks.
            Dim ret As Object = Convert.ToString(cmd.ExecuteScalar)
            ' Mode PC wraps all branches in an outer query so each row can be matched to
            ' INS_CHECKEDBILL. The closing half of that wrapper is appended after the last branch.
            If SearchMode = "PC" Then
                ' DECODE treats a NULL INS_CHECK as equal to NULL, so rows with no checked-bill
                ' match get ForNonVerifiedCheckList. F gives ForVerifiedCheckList, P gives
                ' ForPartiallyVerifiedCheckList, and any other INS_CHECK value gives a NULL
                ' StatusCss.
                SqlStr = SqlStr & "select   decode(ListedMast.INS_CHECK,'F','ForVerifiedCheckList','P','ForPartiallyVerifiedCheckList',NULL,'ForNonVerifiedCheckList') StatusCss, ListedClaims.*  from ("
            Else
                ' Every other mode still opens a derived table, so the closing parenthesis and the
                ' ORDER BY at the end apply the same way in all modes.
                SqlStr = SqlStr & "select *  from ("
            End If
            ' First branch: OP consolidated bills on their main credit. Oracle names the UNION ALL
            ' result columns after this branch, so these aliases (MODULE, SERIAL, OPDATE, TOPUP
            ' and the rest) are what the PC wrapper, the ORDER BY and the DataTable see. Every
            ' later branch must list the same number of columns in the same order, whatever
            ' aliases it uses.
            SqlStr = SqlStr & "SELECT 'OPC' AS MODULE,'OP CONSOLIDATE BILL' AS MODULENAME,OPBILLMAST.CN_CODE CN_CODE, OPBILLMAST.OPC_SLNO AS SERIAL, '' AS INSSLNO, OPBILLMAST.PT_NO AS PTNO,''  AS INS_POLICYNO,PATIENT.SA_CODE AS SACODE,Initcap((SELECT SALUTATION.SAC_ALIAS FROM  SALUTATION WHERE SALUTATION.SA_CODE = PATIENT.SA_CODE) || '.' || PATIENT.PTC_PTNAME) AS PATIENTNAME,'', "
            ' DUEAMOUNT is the credit less all non-cancelled collections, TDS, discounts and
            ' disputed amounts recorded for this serial under module OPC. With credit 1000 and
            ' collections of 600, TDS 50, discount 30 and disputed 20, due is 300. NVL around each
            ' SUM means a bill with no collections shows a due equal to its full credit.
            SqlStr = SqlStr & " OPBILLMAST.OPN_CREDIT-(SELECT NVL(SUM(RCN_AMOUNT),0) + NVL(SUM(RSN_TDS),0) + NVL(SUM(RDN_DISCOUNT),0) + NVL(SUM(RCN_DISPUT),0)    FROM RECPCOLLECTIONDETL WHERE MODULESLNO=OPBILLMAST.OPC_SLNO AND MODULES='OPC' AND NVL(RCC_CANCEL,'N')='N') DUEAMOUNT , "
            ' The OP outlet code comes from VW_OPPARAM for the HoCode parameter, not from the bill
            ' row, so every OP row in one call shows the same outlet.
            SqlStr = SqlStr & "                 (select opc_oucode from VW_OPPARAM where mh_code ='" & Replace(HoCode, "'", "''") & "') OUCODE, "
            SqlStr = SqlStr & " (SELECT OUC_DESC FROM OUTLET WHERE OU_CODE = (SELECT OPC_OUCODE FROM VW_OPPARAM WHERE MH_CODE ='" & Replace(HoCode, "'", "''") & "') ) OUTLET , "
            ' Empty literals hold the insurance, policy, TPA and sanctioned-amount positions so
            ' the column count lines up with the other branches.
            SqlStr = SqlStr & " '' AS INSURANCECODE, '' AS POCODE, '' AS TPCODE, '' AS AMOUNTSANCTIONED, "

            ' OPDATE is returned as dd/mm/yyyy text; the final ORDER BY converts it back to a date
            ' for sorting.
            SqlStr = SqlStr & "OPBILLMAST.OP_NO AS OPNO,TO_CHAR (OPBILLMAST.OPD_DATE, 'dd/mm/yyyy') OPDATE,"
            ' Net amount is bill net plus tax plus cess, less the bill's non-cancelled credit
            ' refunds. Example: 5000 + 250 + 50 less a refund of 280 + 20 gives 5000.
            SqlStr = SqlStr & "Opbillmast.Opn_Netamt + Nvl(Opbillmast.Opn_Tottax,0) + Nvl(OPBILLMAST.OPN_TOTCESS,0) "
            SqlStr = SqlStr & " - nvl(( select sum( nvl(Opbillrefundmast.RON_NETAMT,0) + nvl(Opbillrefundmast.RON_TOTTAX,0) ) "
            SqlStr = SqlStr & "   From Opbillrefundmast Where Opbillrefundmast.Roc_Cacr='R' And Nvl(Opbillrefundmast.Roc_Cancel,'N') ='N'"
            SqlStr = SqlStr & " And Opbillrefundmast.Opc_Slno = Opbillmast.Opc_Slno ),0) "
            SqlStr = SqlStr & " As Netamount,  "
            ' Each OP consolidated row gets Bill 'OP' and the constant Con 'N'. The raw serial is
            ' repeated as its own column next to SERIAL.
            SqlStr = SqlStr & "'OP' As Bill,'N' As Con,Opbillmast.Opc_Slno,"
            ' Patient payable is reduced by the patient-payable part of non-cancelled credit
            ' refunds; for example, 700 payable less a refund of 100 gives 600.
            SqlStr = SqlStr & "Rpn_Ptpayable - Nvl((Select Sum(Nvl(RON_PTPAYABLE,0)) From Opbillrefundmast "
            SqlStr = SqlStr & " Where Opbillrefundmast.Roc_Cacr='R' And Nvl(Opbillrefundmast.Roc_Cancel,'N') ='N' "
            SqlStr = SqlStr & " And Opbillrefundmast.Opc_Slno = Opbillmast.Opc_Slno ),0) As Rpn_Ptpayable, "
            ' CREDITAMOUNT is the billed credit less credit returned through non-cancelled
            ' refunds: credit 1000 with refunds crediting 200 gives 800. It differs from
            ' DUEAMOUNT, which deducts collections rather than refunds.
            SqlStr = SqlStr & " OPN_CREDIT - NVL((SELECT SUM(NVL(RON_CREDIT,0)) "
            SqlStr = SqlStr & "FROM OPBILLREFUNDMAST WHERE OPBILLREFUNDMAST.ROC_CACR='R' AND NVL(OPBILLREFUNDMAST.ROC_CANCEL,'N') ='N' "
            SqlStr = SqlStr & "AND OPBILLREFUNDMAST.OPC_SLNO = OPBILLMAST.OPC_SLNO ),0) AS CREDITAMOUNT"
            ' Main-credit OP rows leave INSURANCECLAIM empty; only the top-up branch fills that
            ' position from the bill.
            SqlStr = SqlStr & ",  TO_CHAR (VISITKEY.VSD_DATE, 'dd/mm/yyyy') VISITDATE,'' AS INSURANCECLAIM "
            SqlStr = SqlStr & " ,'' INSURANCE,(SELECT InitCap(DOC_NAME) Doctor FROM DOCTOR WHERE DO_CODE = OPBILLMAST.DO_CODE) Doctor, '' TPA "
            ' TOPUP 'N' marks the main-credit row. The PC wrapper matches it against
            ' INC_TOPUPCLAIM, so the main and top-up rows of one bill can carry different
            ' verification states.
            SqlStr = SqlStr & " ,'' IPNO,OPBILLMAST.MH_CODE,'N' TOPUP,initcap(Customer.cuc_name) As Customer,Customer.cu_code As CUCODE "
            ' Tables are joined in the old comma style, so every table added here needs a matching
            ' condition in the WHERE part or it multiplies the rows.
            SqlStr = SqlStr & " FROM PATIENT,OPBILLMAST,Customer,VISITKEY "
            ' BC and BP add their tables here and their join conditions further down, so both
            ' halves must change together.
            If SearchMode = "BC" Then
                SqlStr = SqlStr & " ,INS_CHECKEDBILL "
            ElseIf SearchMode = "BP" Then
                SqlStr = SqlStr & " ,INS_CLAIMSTATUS,INS_ECLAIMSUB "
            End If

            SqlStr = SqlStr & "WHERE OPBILLMAST.PT_NO  = PATIENT.PT_NO  "
            SqlStr = SqlStr & "AND  VISITKEY.VSC_SLNO = OPBILLMAST.OP_VISTNO "

            ' When the central-hospital flag is 'Y', rows are limited to the hospital code held in
            ' the session. That code may differ from the HoCode parameter used for the outlet
            ' lookup. Single quotes are doubled, so a value such as a'b becomes the literal
            ' 'a''b'.
            If ret = "Y" Then
                SqlStr = SqlStr & "    AND opbillmast.mh_code='" & System.Web.HttpContext.Current.Session("HoCode").ToString.Trim.Replace("'", "''") & "'"
            End If

            ' CustomerCode and cust_code filter the same column and are both ANDed, so passing two
            ' different codes returns no OP rows.
            If CustomerCode <> "" Then
                SqlStr = SqlStr & " AND opbillmast.cu_code ='" & CustomerCode.Replace("'", "''") & "' "
            End If


            If (cust_code <> "") Then
                SqlStr = SqlStr & " AND opbillmast.cu_code ='" & cust_code.Replace("'", "''") & "' "
            End If
            ' The customer join is always added, so a bill whose cu_code has no CUSTOMER row is
            ' never listed.
            SqlStr = SqlStr & " AND opbillmast.cu_code =customer.cu_code "

            ' Outside BP mode only live credit bills qualify: credit type 'R', not cancelled,
            ' claim flag not 'S', and credit above zero. BP mode drops these checks because it
            ' lists bills already placed in a claim submission.
            If SearchMode <> "BP" Then
                SqlStr = SqlStr & "and opbillmast.OPC_CACR   = 'R' AND NVL(opbillmast.OPC_CLAIM,'N') !='S' and nvl(OPN_CANCEL,'N')='N' and  nvl(OPN_CREDIT,0) > 0 "
            End If
            ' BC keeps bills that have a fully checked ('F') INS_CHECKEDBILL row, matched on both
            ' bill number and serial.
            If SearchMode = "BC" Then
                SqlStr = SqlStr & " and   Ins_CheckedBill.BILLNO      =    opbillmast.OP_NO AND Ins_CheckedBill.MODULESLNO=opbillmast.OPC_SLNO AND Ins_CheckedBill.Ins_Check='F' "
            ElseIf SearchMode = "BP" Then
                ' BP keeps bills tied to a claim status row for module OP with top-up flag 'N'.
                ' That row is joined through the submission number to INS_ECLAIMSUB, so only bills
                ' with a submission header qualify.
                SqlStr = SqlStr & " AND INS_CLAIMSTATUS.INC_TOPBILL= 'N' AND INS_CLAIMSTATUS.INS_SUBNO=INS_ECLAIMSUB.INN_SUBNO   AND INS_CLAIMSTATUS.INS_MAINSLNO=opbillmast.OPC_SLNO  AND INS_CLAIMSTATUS.INS_MODULE='OP' "
                ' A blank batch number returns every submission; otherwise only the given
                ' INS_SUBNO is returned.
                If BatchNo.Trim.Length > 0 Then
                    SqlStr = SqlStr & " AND INS_CLAIMSTATUS.INS_SUBNO='" & BatchNo.Replace("'", "''") & "'"
                End If
            End If
            ' Patient ID is a substring match, so entering 12 also finds patients whose number
            ' merely contains 12.
            If (PatientID.Trim.Length > 0) Then
                SqlStr = SqlStr & "and Patient.PT_NO like  '%" & PatientID.Trim.Replace("'", "''") & "%' "
            End If

            ' Both sides are upper-cased, which makes the name search case-insensitive as well as
            ' substring-based.
            If (PatientName.Trim.Length > 0) Then
                SqlStr = SqlStr & "and Upper(Patient.PTC_PTNAME) like  '%" & PatientName.ToUpper.Trim.Replace("'", "''") & "%' "
            End If

            ' Bill number and serial are exact matches after trimming.
            If (BillNo.Trim.Length > 0) Then
                SqlStr = SqlStr & "and opbillmast.OP_NO = '" & BillNo.Trim.Replace("'", "''") & "' "
            End If

            If (SerialNo.Trim.Length > 0) Then
                SqlStr = SqlStr & "and opbillmast.OPC_SLNO = '" & SerialNo.Trim.Replace("'", "''") & "' "
            End If

            ' The OP branch filters on the bill date, not on the visit date shown in VISITDATE.
            If (SqlDateStr.Length > 0) Then
                SqlStr = SqlStr & "and opbillmast.OPD_DATE between " & SqlDateStr & " "
            End If

            ' The module flags never remove a branch from the SQL. Instead, an always-true or
            ' always-false literal comparison is appended, so the UNION ALL shape stays constant
            ' and a cleared flag just makes the branch return no rows.
            If (OP = True) Then
                SqlStr = SqlStr & "and 'OP'='OP' "
            Else
                SqlStr = SqlStr & "and 'OP'='' "
            End If


            ' Second branch: the same OP consolidated bills, this time for the copay-deducted
            ' (top-up) credit. It produces a separate row for each bill alongside the main one.
            SqlStr = SqlStr & "union all "
            SqlStr = SqlStr & " SELECT 'OPC' AS MODULE,'OP CONSOLIDATE BILL' AS MODULENAME,OPBILLMAST.CN_CODE CN_CODE, OPBILLMAST.OPC_SLNO AS SERIAL, '' AS INSSLNO, OPBILLMAST.PT_NO AS PTNO,''  AS INS_POLICYNO,PATIENT.SA_CODE AS SACODE,Initcap((SELECT SALUTATION.SAC_ALIAS FROM SALUTATION WHERE SALUTATION.SA_CODE = PATIENT.SA_CODE) || '.' || PATIENT.PTC_PTNAME) AS PATIENTNAME,'', "
            ' Top-up due is the copay-deducted credit less the bill's collections for module OPC;
            ' with 400 copay credit and nothing collected, due is 400. Collections are looked up
            ' by serial and module only, so the same collections are deducted in both the main and
            ' the top-up row.
            SqlStr = SqlStr & " NVL(OPBILLMAST.OPN_COPAYDED_CREDIT,0)-(SELECT NVL(SUM(RCN_AMOUNT),0) + NVL(SUM(RSN_TDS),0) + NVL(SUM(RDN_DISCOUNT),0) + NVL(SUM(RCN_DISPUT),0)    FROM RECPCOLLECTIONDETL WHERE MODULESLNO=OPBILLMAST.OPC_SLNO AND MODULES='OPC' AND NVL(RCC_CANCEL,'N')='N') DUEAMOUNT , "
            SqlStr = SqlStr & "                 (select opc_oucode from VW_OPPARAM where mh_code ='" & Replace(HoCode, "'", "''") & "') OUCODE, "
            SqlStr = SqlStr & " (SELECT OUC_DESC FROM OUTLET WHERE OU_CODE = (SELECT OPC_OUCODE FROM VW_OPPARAM WHERE MH_CODE ='" & Replace(HoCode, "'", "''") & "') ) OUTLET , "
            SqlStr = SqlStr & " '' AS INSURANCECODE, '' AS POCODE, '' AS TPCODE, '' AS AMOUNTSANCTIONED, "
            SqlStr = SqlStr & " OPBILLMAST.OP_NO AS OPNO,TO_CHAR (OPBILLMAST.OPD_DATE, 'dd/mm/yyyy') OPDATE,"
            SqlStr = SqlStr & "Opbillmast.Opn_Netamt + Nvl(Opbillmast.Opn_Tottax,0) + Nvl(OPBILLMAST.OPN_TOTCESS,0)  "
            SqlStr = SqlStr & " - nvl(( select sum( nvl(Opbillrefundmast.RON_NETAMT,0) + nvl(Opbillrefundmast.RON_TOTTAX,0) ) "
            SqlStr = SqlStr & "   From Opbillrefundmast Where Opbillrefundmast.Roc_Cacr='R' And Nvl(Opbillrefundmast.Roc_Cancel,'N') ='N'"
            SqlStr = SqlStr & " And Opbillrefundmast.Opc_Slno = Opbillmast.Opc_Slno ),0) "
            SqlStr = SqlStr & " As Netamount,  "
            SqlStr = SqlStr & "'OP' As Bill,'N' As Con,Opbillmast.Opc_Slno,"
            SqlStr = SqlStr & "Rpn_Ptpayable - Nvl((Select Sum(Nvl(RON_PTPAYABLE,0)) From Opbillrefundmast "
            SqlStr = SqlStr & " Where Opbillrefundmast.Roc_Cacr='R' And Nvl(Opbillrefundmast.Roc_Cancel,'N') ='N' "
            SqlStr = SqlStr & " And Opbillrefundmast.Opc_Slno = Opbillmast.Opc_Slno ),0) As Rpn_Ptpayable, "
            ' Top-up CREDITAMOUNT subtracts only the copay-deducted part of refunds: 400 less 50
            ' refunded gives 350.
            SqlStr = SqlStr & "  NVL(OPBILLMAST.OPN_COPAYDED_CREDIT,0) - NVL((SELECT SUM(NVL(RON_COPAYDED_CREDIT,0)) "
            SqlStr = SqlStr & " FROM OPBILLREFUNDMAST WHERE OPBILLREFUNDMAST.ROC_CACR='R' AND NVL(OPBILLREFUNDMAST.ROC_CANCEL,'N') ='N' "
            SqlStr = SqlStr & " AND OPBILLREFUNDMAST.OPC_SLNO = OPBILLMAST.OPC_SLNO ),0) AS CREDITAMOUNT"
            ' INSURANCECLAIM here holds OPC_TOPUPCLAIM, the same top-up claim flag that the
            ' pending filter tests.
            SqlStr = SqlStr & " ,TO_CHAR (VISITKEY.VSD_DATE, 'dd/mm/yyyy') VISITDATE,OPBILLMAST.OPC_TOPUPCLAIM AS INSURANCECLAIM "
            SqlStr = SqlStr & " ,'' INSURANCE,(SELECT InitCap(DOC_NAME) Doctor FROM DOCTOR WHERE DO_CODE = OPBILLMAST.DO_CODE) Doctor,'' TPA "
            ' TOPUP 'Y' separates this row from the main row of the same bill in the PC wrapper's
            ' join.
            SqlStr = SqlStr & " ,'' IPNO,OPBILLMAST.MH_CODE,'Y' TOPUP,initcap(Customer.cuc_name) As Customer,Customer.cu_code As CUCODE "
            SqlStr = SqlStr & " FROM PATIENT,OPBILLMAST,Customer,VISITKEY "
            If SearchMode = "BC" Then
                SqlStr = SqlStr & " ,Ins_CheckedBill "
            ElseIf SearchMode = "BP" Then
                SqlStr = SqlStr & " ,INS_CLAIMSTATUS,INS_ECLAIMSUB "
            End If
            SqlStr = SqlStr & "where OPBILLMAST.PT_NO  = Patient.PT_NO  "
            SqlStr = SqlStr & "and  visitkey.VSC_SLNO      =    opbillmast.OP_VISTNO "
            If ret = "Y" Then
                SqlStr = SqlStr & "     AND OPBILLMAST.mh_code='" & System.Web.HttpContext.Current.Session("HoCode").ToString.Trim.Replace("'", "''") & "'"
            End If

            ' Customer filters on the top-up branches test the copay-deducted customer code. The
            ' CUSTOMER join below still uses the bill's main cu_code, so the Customer column shows
            ' the main customer even when the filter matched the top-up one.
            If CustomerCode <> "" Then
                SqlStr = SqlStr & " AND opbillmast.OPC_COPAYDED_CUCODE ='" & CustomerCode.Replace("'", "''") & "' "
            End If


            If (cust_code <> "") Then
                SqlStr = SqlStr & " AND opbillmast.OPC_COPAYDED_CUCODE ='" & cust_code.Replace("'", "''") & "' "
            End If
            SqlStr = SqlStr & " AND opbillmast.cu_code =customer.cu_code "
            ' Pending filters for top-up rows test the top-up claim flag and require a positive
            ' copay-deducted credit.
            If SearchMode <> "BP" Then
                SqlStr = SqlStr & "and opbillmast.OPC_CACR   = 'R' AND NVL(opbillmast.OPC_TOPUPCLAIM,'N') !='S' and nvl(OPN_CANCEL,'N')='N' and  nvl(OPN_COPAYDED_CREDIT,0) > 0 "
            End If
            ' The checked-bill match ignores module and top-up, so one 'F' row qualifies both the
            ' main and the top-up row of that bill.
            If SearchMode = "BC" Then
                SqlStr = SqlStr & " and   Ins_CheckedBill.BILLNO      =    opbillmast.OP_NO AND Ins_CheckedBill.MODULESLNO=opbillmast.OPC_SLNO AND Ins_CheckedBill.Ins_Check='F' "
            ElseIf SearchMode = "BP" Then
                ' BP ties top-up rows to claim status rows flagged INC_TOPBILL 'Y', which keeps
                ' the main and top-up submissions of one bill apart.
                SqlStr = SqlStr & " AND INS_CLAIMSTATUS.INC_TOPBILL= 'Y' AND INS_CLAIMSTATUS.INS_SUBNO=INS_ECLAIMSUB.INN_SUBNO  AND INS_CLAIMSTATUS.INS_MAINSLNO=opbillmast.OPC_SLNO AND INS_CLAIMSTATUS.INS_MODULE='OP' "
                If BatchNo.Trim.Length > 0 Then
                    SqlStr = SqlStr & " AND INS_CLAIMSTATUS.INS_SUBNO='" & BatchNo.Replace("'", "''") & "'"
                End If
            End If
            If (PatientID.Trim.Length > 0) Then
                SqlStr = SqlStr & "and Patient.PT_NO like  '%" & PatientID.Trim.Replace("'", "''") & "%' "
            End If
            If (PatientName.Trim.Length > 0) Then
                SqlStr = SqlStr & "and Upper(Patient.PTC_PTNAME) like  '%" & PatientName.ToUpper.Trim.Replace("'", "''") & "%' "
            End If
            If (BillNo.Trim.Length > 0) Then
                SqlStr = SqlStr & "and opbillmast.OP_NO = '" & BillNo.Trim.Replace("'", "''") & "' "
            End If

            If (SerialNo.Trim.Length > 0) Then
                SqlStr = SqlStr & "and opbillmast.OPC_SLNO = '" & SerialNo.Trim.Replace("'", "''") & "' "
            End If

            If (SqlDateStr.Length > 0) Then
                SqlStr = SqlStr & "and opbillmast.OPD_DATE between " & SqlDateStr & " "
            End If
            ' This is the same OP switch as in the main branch, so this branch also returns no
            ' rows when OP is False.
            If (OP = True) Then
                SqlStr = SqlStr & "and 'OP'='OP' "
            Else
                SqlStr = SqlStr & "and 'OP'='' "
            End If

            SqlStr = SqlStr & "union all "
            ' Third branch: IP discharge bills on their main credit. Patient salutation and name
            ' come from IPADMISS rather than PATIENT, and MODULE is IPC while the Bill column is
            ' IP.
            SqlStr = SqlStr & "select 'IPC' as Module,'IP' as ModuleName,DISBILLMAST.CN_CODE CN_CODE, disbillmast.DMC_SLNO AS Serial, '' AS INSSLNO, disbillmast.PT_NO,''  AS INS_POLICYNO,ipadmiss.sa_code,Initcap((SELECT SALUTATION.SAC_ALIAS FROM SALUTATION WHERE SALUTATION.SA_CODE = IPADMISS.SA_CODE) ||'.'|| ipadmiss.PTC_PTNAME),'', "
            ' IP due is the discharge credit less collections recorded under module IPC; credit
            ' 5000 with 3000 collected and 200 TDS gives 1800.
            SqlStr = SqlStr & " disbillmast.DMN_CREDIT-(select NVL(SUM(RCN_AMOUNT),0) + NVL(SUM(RSN_TDS),0) + NVL(SUM(RDN_DISCOUNT),0) + NVL(SUM(RCN_DISPUT),0)  from RECPCOLLECTIONDETL where moduleslno=disbillmast.DMC_SLNO and modules='IPC' and NVL(RCC_CANCEL,'N')='N') DUEAMOUNT , "
            ' For a central hospital the IP outlet comes from the IPPARAM row for HoCode.
            ' Otherwise IPPARAM is read without a condition, and as a scalar subquery that read
            ' needs the table to hold no more than one row or Oracle raises an error.
            If ret = "Y" Then
                SqlStr = SqlStr & "                 (select ou_code from IPPARAM  where mh_code ='" & Replace(HoCode, "'", "''") & "' ) OUCODE, "
                SqlStr = SqlStr & " (select OUC_DESC from outlet where ou_code in (select ou_code from IPPARAM where mh_code ='" & Replace(HoCode, "'", "''") & "' ) ) OUTLET , "
            Else
                SqlStr = SqlStr & "                 (select ou_code from ipparam) OUCODE, "
                SqlStr = SqlStr & " (SELECT OUC_DESC FROM OUTLET WHERE OU_CODE = (SELECT OU_CODE FROM IPPARAM ) ) OUTLET , "
            End If

            SqlStr = SqlStr & " '' AS IN_CODE, '' AS PO_CODE, '' AS TP_CODE, '' TOT_AMT_SANCTIONED, "
            ' DM_NO and DMD_DATE fill the positions that the first branch names OPNO and OPDATE.
            SqlStr = SqlStr & "disbillmast.DM_NO , TO_CHAR (disbillmast.DMD_DATE, 'dd/mm/yyyy') DMD_DATE,"
            ' IP net amount adds sales tax and cess, both charged and credit parts, then deducts
            ' non-cancelled credit refunds. For example, 20000 + 300 + 200 + 50 + 50 less a refund
            ' of 500 + 100 gives 20000.
            SqlStr = SqlStr & "Disbillmast.Dmn_Netamt+(Nvl(Dmn_Salestaxch,0)+Nvl(Dmn_Salestaxcr,0)+Nvl(Dmn_Cessch,0)+Nvl(Dmn_Cesscr,0))  "
            SqlStr = SqlStr & " -   nvl(( select sum( nvl(Iprefundmast.RIN_NETAMT,0) + nvl(Iprefundmast.RIN_TOTTAX,0) ) "
            SqlStr = SqlStr & "  From Iprefundmast Where Iprefundmast.Ric_Cacr='R' And Nvl(Iprefundmast.Ric_Cancel,'N')='N'  "
            SqlStr = SqlStr & " And Iprefundmast.Dmc_Slno = Disbillmast.Dmc_Slno),0) Dmn_Netamt, "
            SqlStr = SqlStr & " 'IP' Bill,'N' Con,Disbillmast.Dmc_Slno,"
            ' Patient payable starts from DMN_FINALPTPAYABLE and deducts the patient-payable part
            ' of refunds.
            SqlStr = SqlStr & " Disbillmast.DMN_FINALPTPAYABLE  -  Nvl((Select Sum(Nvl(RIN_PTPAYABLE,0)) "
            SqlStr = SqlStr & " From Iprefundmast Where Iprefundmast.Ric_Cacr='R' And Nvl(Iprefundmast.Ric_Cancel,'N')='N'  "
            SqlStr = SqlStr & " And Iprefundmast.Dmc_Slno = Disbillmast.Dmc_Slno),0) DMN_PTPAYABLE ,  "
            ' This credit column has no alias; its name comes from CREDITAMOUNT in the first
            ' branch.
            SqlStr = SqlStr & "disbillmast.DMN_CREDIT -  "
            SqlStr = SqlStr & "nvl((select sum(nvl(RIN_CREDIT,0)) from IPREFUNDMAST where IPREFUNDMAST.RIC_CACR='R' and "
            SqlStr = SqlStr & "nvl(IPREFUNDMAST.RIC_CANCEL,'N')='N' and IPREFUNDMAST.dmc_slno = disbillmast.dmc_slno),0), "
            ' For IP rows the bill date is repeated in the VISITDATE position, and dmc_insclaim
            ' fills INSURANCECLAIM.
            SqlStr = SqlStr & "TO_CHAR (disbillmast.DMD_DATE, 'dd/mm/yyyy') DMD_DATE,disbillmast.dmc_insclaim "
            SqlStr = SqlStr & " ,'' Insurance,(SELECT InitCap(DOC_NAME) Doctor FROM DOCTOR WHERE DO_CODE = DISBILLMAST.DO_CODE) Doctor,'' TPA "
            ' IP rows carry the admission's IP_NO, whereas OP rows leave IPNO empty.
            SqlStr = SqlStr & " ,disbillmast.IP_NO IPNO,disbillmast.MH_CODE,'N' TOPUP,initcap(Customer.cuc_name) As Customer,Customer.cu_code As CUCODE "
            SqlStr = SqlStr & "from ipadmiss,disbillmast,customer "
            If SearchMode = "BC" Then
                SqlStr = SqlStr & " ,Ins_CheckedBill "
            ElseIf SearchMode = "BP" Then
                SqlStr = SqlStr & " ,INS_CLAIMSTATUS,INS_ECLAIMSUB "
            End If
            ' Discharge bills join IPADMISS on both patient and IP number (the second condition is
            ' added further down), which ties each bill to its own admission.
            SqlStr = SqlStr & "where disbillmast.PT_NO  = ipadmiss.PT_NO  "

            If CustomerCode <> "" Then
                SqlStr = SqlStr & " AND disbillmast.cu_code ='" & CustomerCode.Replace("'", "''") & "' "
            End If

            If (cust_code <> "") Then
                SqlStr = SqlStr & " AND disbillmast.cu_code ='" & cust_code.Replace("'", "''") & "' "
            End If
            SqlStr = SqlStr & " AND disbillmast.cu_code =customer.cu_code "
            ' This is the same session hospital restriction as in the OP branches, applied here to
            ' the discharge bill's MH_CODE.
            If ret = "Y" Then
                SqlStr = SqlStr & "    AND disbillmast.mh_code='" & System.Web.HttpContext.Current.Session("HoCode").ToString.Trim.Replace("'", "''") & "'"
            End If
            ' IP pending filters mirror the OP ones: credit type 'R', claim flag not 'S', not
            ' cancelled, and a positive main credit.
            If SearchMode <> "BP" Then
                SqlStr = SqlStr & "and disbillmast.DMC_CACR   = 'R' AND NVL(disbillmast.DMC_CLAIM,'N') !='S' and nvl(disbillmast.DMC_CANCEL,'N')='N' "
                SqlStr = SqlStr & " and nvl(disbillmast.DMN_CREDIT,0) > 0 "
            End If
            SqlStr = SqlStr & "and disbillmast.IP_NO = ipadmiss.IP_NO "
            If SearchMode = "BC" Then
                SqlStr = SqlStr & "and   Ins_CheckedBill.BILLNO      =    disbillmast.DM_NO AND Ins_CheckedBill.MODULESLNO=disbillmast.DMC_SLNO AND  Ins_CheckedBill.Ins_Check='F' "
            ElseIf SearchMode = "BP" Then
                ' BP matches IP claim status rows on the discharge serial with module 'IP'.
                SqlStr = SqlStr & " AND INS_CLAIMSTATUS.INC_TOPBILL= 'N' and INS_CLAIMSTATUS.INS_SUBNO=INS_ECLAIMSUB.INN_SUBNO  AND INS_CLAIMSTATUS.INS_MAINSLNO=disbillmast.DMC_SLNO  AND INS_CLAIMSTATUS.INS_MODULE='IP' "
                If BatchNo.Trim.Length > 0 Then
                    SqlStr = SqlStr & " AND INS_CLAIMSTATUS.INS_SUBNO='" & BatchNo.Replace("'", "''") & "'"
                End If
            End If
            If (PatientID.Trim.Length > 0) Then
                SqlStr = SqlStr & "and disbillmast.PT_NO like  '%" & PatientID.Trim.Replace("'", "''") & "%' "
            End If

            ' The IP name search runs on IPADMISS.PTC_PTNAME, the same column the row displays.
            If (PatientName.Trim.Length > 0) Then
                SqlStr = SqlStr & "and Upper(ipadmiss.PTC_PTNAME) like  '%" & PatientName.ToUpper.Trim.Replace("'", "''") & "%' "
            End If
            If (BillNo.Trim.Length > 0) Then
                SqlStr = SqlStr & "and disbillmast.DM_NO = '" & BillNo.Trim.Replace("'", "''") & "' "
            End If
            If (SerialNo.Trim.Length > 0) Then
                SqlStr = SqlStr & "and disbillmast.DMC_SLNO = '" & SerialNo.Trim.Replace("'", "''") & "' "
            End If

            If (SqlDateStr.Length > 0) Then
                SqlStr = SqlStr & "and disbillmast.DMD_DATE between " & SqlDateStr & " "
            End If


            ' The IP flag drives all three discharge-bill branches through this literal switch.
            If (IP = True) Then
                SqlStr = SqlStr & "and 'IP'='IP' "
            Else
                SqlStr = SqlStr & "and 'IP'='' "
            End If

            SqlStr = SqlStr & "union all "
            ' Fourth branch: IP discharge bills on their copay-deducted credit, otherwise shaped
            ' like the main IP branch.
            SqlStr = SqlStr & "SELECT 'IPC' AS MODULE,'IP' AS MODULENAME,DISBILLMAST.CN_CODE CN_CODE, DISBILLMAST.DMC_SLNO AS SERIAL, '' AS INS_SLNO, DISBILLMAST.PT_NO,'' AS INS_POLICYNO,IPADMISS.SA_CODE,Initcap((SELECT SALUTATION.SAC_ALIAS FROM SALUTATION WHERE SALUTATION.SA_CODE  = IPADMISS.SA_CODE) ||'.'|| IPADMISS.PTC_PTNAME),'', "
            ' Due starts from the copay-deducted credit, read as 0 when NULL, and deducts the same
            ' IPC collections as the main IP row.
            SqlStr = SqlStr & " nvl(DISBILLMAST.DMN_COPAYDED_CREDIT,0)-(SELECT NVL(SUM(RCN_AMOUNT),0) + NVL(SUM(RSN_TDS),0) + NVL(SUM(RDN_DISCOUNT),0) + NVL(SUM(RCN_DISPUT),0)  FROM RECPCOLLECTIONDETL WHERE MODULESLNO=DISBILLMAST.DMC_SLNO AND MODULES='IPC' AND NVL(RCC_CANCEL,'N')='N') DUEAMOUNT , "
            If ret = "Y" Then
                SqlStr = SqlStr & "                 (select ou_code from IPPARAM where mh_code ='" & Replace(HoCode, "'", "''") & "' ) OUCODE, "
                SqlStr = SqlStr & " (select OUC_DESC from outlet where ou_code in (select ou_code from IPPARAM where mh_code ='" & Replace(HoCode, "'", "''") & "' ) ) OUTLET , "
            Else
                SqlStr = SqlStr & "                 (select ou_code from ipparam) OUCODE, "
                SqlStr = SqlStr & " (SELECT OUC_DESC FROM OUTLET WHERE OU_CODE = (SELECT OU_CODE FROM IPPARAM ) ) OUTLET , "
            End If
            SqlStr = SqlStr & " '' AS IN_CODE, '' As PO_CODE, '' As TP_CODE, '' TOT_AMT_SANCTIONED, "
            SqlStr = SqlStr & "DISBILLMAST.DM_NO ,TO_CHAR (disbillmast.DMD_DATE, 'dd/mm/yyyy') DMD_DATE,"
            SqlStr = SqlStr & "Disbillmast.Dmn_Netamt+(Nvl(Dmn_Salestaxch,0)+Nvl(Dmn_Salestaxcr,0)+Nvl(Dmn_Cessch,0)+Nvl(Dmn_Cesscr,0))  "
            SqlStr = SqlStr & " -   nvl(( select sum( nvl(Iprefundmast.RIN_NETAMT,0) + nvl(Iprefundmast.RIN_TOTTAX,0) ) "
            SqlStr = SqlStr & "  From Iprefundmast Where Iprefundmast.Ric_Cacr='R' And Nvl(Iprefundmast.Ric_Cancel,'N')='N'  "
            SqlStr = SqlStr & " And Iprefundmast.Dmc_Slno = Disbillmast.Dmc_Slno),0) Dmn_Netamt, "
            SqlStr = SqlStr & "'IP' Bill,'N' Con,Disbillmast.Dmc_Slno,"
            SqlStr = SqlStr & " Disbillmast.DMN_FINALPTPAYABLE  -  Nvl((Select Sum(Nvl(RIN_PTPAYABLE,0)) "
            SqlStr = SqlStr & " From Iprefundmast Where Iprefundmast.Ric_Cacr='R' And Nvl(Iprefundmast.Ric_Cancel,'N')='N'  "
            SqlStr = SqlStr & " And Iprefundmast.Dmc_Slno = Disbillmast.Dmc_Slno),0) DMN_PTPAYABLE ,  "
            ' Top-up credit uses DMN_COPAYDED_CREDIT without NVL, so a NULL copay credit yields a
            ' NULL credit. Outside BP mode, the positive-credit filter keeps such bills out
            ' anyway.
            SqlStr = SqlStr & "DISBILLMAST.DMN_COPAYDED_CREDIT -  "
            SqlStr = SqlStr & "NVL((SELECT SUM(NVL(RIN_COPAYDED_CREDIT,0)) FROM IPREFUNDMAST WHERE IPREFUNDMAST.RIC_CACR='R' AND "
            SqlStr = SqlStr & "NVL(IPREFUNDMAST.RIC_CANCEL,'N')='N' AND IPREFUNDMAST.DMC_SLNO = DISBILLMAST.DMC_SLNO),0), "
            ' DMC_TOPUPCLAIM supplies the claim flag for the top-up row.
            SqlStr = SqlStr & "TO_CHAR (disbillmast.DMD_DATE, 'dd/mm/yyyy') DMD_DATE,DISBILLMAST.DMC_TOPUPCLAIM DMC_INSCLAIM "
            SqlStr = SqlStr & " ,'' INSURANCE,(SELECT InitCap(DOC_NAME) Doctor FROM DOCTOR WHERE DO_CODE = DISBILLMAST.DO_CODE) Doctor,'' TPA "
            SqlStr = SqlStr & " ,DISBILLMAST.IP_NO IPNO,DISBILLMAST.MH_CODE,'Y' TOPUP,initcap(Customer.cuc_name) As Customer,Customer.cu_code As CUCODE  "
            SqlStr = SqlStr & "FROM IPADMISS,DISBILLMAST,Customer "
            If SearchMode = "BC" Then
                SqlStr = SqlStr & " ,Ins_CheckedBill "
            ElseIf SearchMode = "BP" Then
                SqlStr = SqlStr & " ,INS_CLAIMSTATUS,INS_ECLAIMSUB "
            End If
            SqlStr = SqlStr & "where DISBILLMAST.PT_NO  = ipadmiss.PT_NO  "

            ' On this branch, both customer filters test the copay-deducted customer code.
            If CustomerCode <> "" Then
                SqlStr = SqlStr & " AND disbillmast.DMC_COPAYDED_CUCODE ='" & CustomerCode.Replace("'", "''") & "' "
            End If


            If (cust_code <> "") Then
                SqlStr = SqlStr & " AND disbillmast.DMC_COPAYDED_CUCODE ='" & cust_code.Replace("'", "''") & "' "
            End If
            SqlStr = SqlStr & " AND disbillmast.cu_code =customer.cu_code "

            If ret = "Y" Then
                SqlStr = SqlStr & "      AND disBILLMAST.mh_code='" & System.Web.HttpContext.Current.Session("HoCode").ToString.Trim.Replace("'", "''") & "'"
            End If
            ' Top-up pending checks use DMC_TOPUPCLAIM and require a positive copay-deducted
            ' credit.
            If SearchMode <> "BP" Then
                SqlStr = SqlStr & "and disbillmast.DMC_CACR   = 'R' AND NVL(disbillmast.DMC_TOPUPCLAIM,'N') !='S' and nvl(disbillmast.DMC_CANCEL,'N')='N' "
                SqlStr = SqlStr & " and nvl(disbillmast.DMN_COPAYDED_CREDIT,0) > 0 "
            End If
            SqlStr = SqlStr & "and disbillmast.IP_NO = ipadmiss.IP_NO "
            If SearchMode = "BC" Then
                SqlStr = SqlStr & "and   Ins_CheckedBill.BILLNO      =    disbillmast.DM_NO AND Ins_CheckedBill.MODULESLNO=disbillmast.DMC_SLNO AND  Ins_CheckedBill.Ins_Check='F' "
            ElseIf SearchMode = "BP" Then
                ' BP pairs these rows with claim status rows flagged as top-up bills.
                SqlStr = SqlStr & " AND INS_CLAIMSTATUS.INC_TOPBILL= 'Y' and INS_CLAIMSTATUS.INS_SUBNO=INS_ECLAIMSUB.INN_SUBNO  AND INS_CLAIMSTATUS.INS_MAINSLNO=disbillmast.DMC_SLNO  AND INS_CLAIMSTATUS.INS_MODULE='IP' "
                If BatchNo.Trim.Length > 0 Then
                    SqlStr = SqlStr & " AND INS_CLAIMSTATUS.INS_SUBNO='" & BatchNo.Replace("'", "''") & "'"
                End If
            End If
            If (PatientID.Trim.Length > 0) Then
                SqlStr = SqlStr & "and disbillmast.PT_NO like  '%" & PatientID.Trim.Replace("'", "''") & "%' "
            End If

            If (PatientName.Trim.Length > 0) Then
                SqlStr = SqlStr & "and Upper(ipadmiss.PTC_PTNAME) like  '%" & PatientName.ToUpper.Trim.Replace("'", "''") & "%' "
            End If
            If (BillNo.Trim.Length > 0) Then
                SqlStr = SqlStr & "and disbillmast.DM_NO = '" & BillNo.Trim.Replace("'", "''") & "' "
            End If
            If (SerialNo.Trim.Length > 0) Then
                SqlStr = SqlStr & "and disbillmast.DMC_SLNO = '" & SerialNo.Trim.Replace("'", "''") & "' "
            End If

            If (SqlDateStr.Length > 0) Then
                SqlStr = SqlStr & "and disbillmast.DMD_DATE between " & SqlDateStr & " "
            End If


            If (IP = True) Then
                SqlStr = SqlStr & "and 'IP'='IP' "
            Else
                SqlStr = SqlStr & "and 'IP'='' "
            End If
            SqlStr = SqlStr & "union all "
            ' Fifth branch: IP discharge bills split across payees in DISBILLPAYEEALLOC. It gives
            ' one row per non-cancelled allocation, showing that payee's customer name.
            SqlStr = SqlStr & "SELECT 'IPC' AS MODULE,'IP' AS MODULENAME,DISBILLMAST.CN_CODE CN_CODE, DISBILLMAST.DMC_SLNO AS SERIAL, '' AS INS_SLNO, DISBILLMAST.PT_NO,'' AS INS_POLICYNO,IPADMISS.SA_CODE,Initcap((SELECT SALUTATION.SAC_ALIAS FROM SALUTATION WHERE SALUTATION.SA_CODE = IPADMISS.SA_CODE) ||'.'|| IPADMISS.PTC_PTNAME),'', "
            ' Due is the allocation's credit less all IPC collections for the whole bill, because
            ' collections are matched by bill serial only. An allocation of 2000 on a bill with
            ' 500 collected shows 1500.
            SqlStr = SqlStr & " nvl(disbillpayeealloc.DPN_CREDIT,0)-(SELECT NVL(SUM(RCN_AMOUNT),0) + NVL(SUM(RSN_TDS),0) + NVL(SUM(RDN_DISCOUNT),0) + NVL(SUM(RCN_DISPUT),0)  FROM RECPCOLLECTIONDETL WHERE MODULESLNO=DISBILLMAST.DMC_SLNO AND MODULES='IPC' AND NVL(RCC_CANCEL,'N')='N') DUEAMOUNT , "
            If ret = "Y" Then
                SqlStr = SqlStr & "                 (select ou_code from IPPARAM where mh_code ='" & Replace(HoCode, "'", "''") & "' ) OUCODE, "
                SqlStr = SqlStr & " (select OUC_DESC from outlet where ou_code in (select ou_code from IPPARAM where mh_code ='" & Replace(HoCode, "'", "''") & "' ) ) OUTLET , "
            Else
                SqlStr = SqlStr & "                 (select ou_code from ipparam) OUCODE, "
                SqlStr = SqlStr & " (SELECT OUC_DESC FROM OUTLET WHERE OU_CODE = (SELECT OU_CODE FROM IPPARAM ) ) OUTLET , "
            End If
            SqlStr = SqlStr & " '' AS IN_CODE, '' As PO_CODE, '' As TP_CODE, '' TOT_AMT_SANCTIONED, "
            SqlStr = SqlStr & " DISBILLMAST.DM_NO ,TO_CHAR (disbillmast.DMD_DATE, 'dd/mm/yyyy') DMD_DATE,"
            SqlStr = SqlStr & "Disbillmast.Dmn_Netamt+(Nvl(Dmn_Salestaxch,0)+Nvl(Dmn_Salestaxcr,0)+Nvl(Dmn_Cessch,0)+Nvl(Dmn_Cesscr,0))  "
            SqlStr = SqlStr & " -   nvl(( select sum( nvl(Iprefundmast.RIN_NETAMT,0) + nvl(Iprefundmast.RIN_TOTTAX,0) ) "
            SqlStr = SqlStr & "  From Iprefundmast Where Iprefundmast.Ric_Cacr='R' And Nvl(Iprefundmast.Ric_Cancel,'N')='N'  "
            SqlStr = SqlStr & " And Iprefundmast.Dmc_Slno = Disbillmast.Dmc_Slno),0) Dmn_Netamt, "
            SqlStr = SqlStr & "'IP' Bill,'N' Con,Disbillmast.Dmc_Slno,"
            SqlStr = SqlStr & " Disbillmast.DMN_FINALPTPAYABLE  -  Nvl((Select Sum(Nvl(RIN_PTPAYABLE,0)) "
            SqlStr = SqlStr & " From Iprefundmast Where Iprefundmast.Ric_Cacr='R' And Nvl(Iprefundmast.Ric_Cancel,'N')='N'  "
            SqlStr = SqlStr & " And Iprefundmast.Dmc_Slno = Disbillmast.Dmc_Slno),0) DMN_PTPAYABLE ,  "
            ' Credit is the allocation's DPN_CREDIT less the copay-deducted part of the bill's
            ' refunds.
            SqlStr = SqlStr & "disbillpayeealloc.DPN_CREDIT -  "
            SqlStr = SqlStr & "NVL((SELECT SUM(NVL(RIN_COPAYDED_CREDIT,0)) FROM IPREFUNDMAST WHERE IPREFUNDMAST.RIC_CACR='R' AND "
            SqlStr = SqlStr & "NVL(IPREFUNDMAST.RIC_CANCEL,'N')='N' AND IPREFUNDMAST.DMC_SLNO = DISBILLMAST.DMC_SLNO),0), "
            ' The claim flag shown is the main DMC_CLAIM and TOPUP is 'N'. In PC mode these rows
            ' therefore share checked-bill matches with the main IP rows of the same serial.
            SqlStr = SqlStr & "TO_CHAR (disbillmast.DMD_DATE, 'dd/mm/yyyy') DMD_DATE,DISBILLMAST.DMC_CLAIM DMC_INSCLAIM "
            SqlStr = SqlStr & " ,'' INSURANCE,(SELECT InitCap(DOC_NAME) Doctor FROM DOCTOR WHERE DO_CODE = DISBILLMAST.DO_CODE) Doctor,'' TPA "
            SqlStr = SqlStr & " ,DISBILLMAST.IP_NO IPNO,DISBILLMAST.MH_CODE,'N' TOPUP,initcap(Customer.cuc_name) As Customer,Customer.cu_code As CUCODE  "
            ' DISBILLPAYEEALLOC is the fourth table here; its join to the bill is added after the
            ' pending filters.
            SqlStr = SqlStr & "FROM IPADMISS,DISBILLMAST,Customer,disbillpayeealloc "
            If SearchMode = "BC" Then
                SqlStr = SqlStr & " ,Ins_CheckedBill "
            ElseIf SearchMode = "BP" Then
                SqlStr = SqlStr & " ,INS_CLAIMSTATUS,INS_ECLAIMSUB "
            End If
            SqlStr = SqlStr & "where DISBILLMAST.PT_NO  = ipadmiss.PT_NO  "

            ' CustomerCode tests the copay-deducted customer on the bill, while cust_code tests
            ' the allocation's own customer. The two parameters therefore filter different columns
            ' in this branch.
            If CustomerCode <> "" Then
                SqlStr = SqlStr & " AND disbillmast.DMC_COPAYDED_CUCODE ='" & CustomerCode.Replace("'", "''") & "' "
            End If

            If (cust_code <> "") Then
                SqlStr = SqlStr & " AND disbillpayeealloc.cu_code ='" & cust_code.Replace("'", "''") & "' "
            End If
            ' The Customer and CUCODE columns come from the allocation's customer, not the bill's.
            SqlStr = SqlStr & " AND disbillpayeealloc.cu_code             =customer.cu_code "

            If ret = "Y" Then
                SqlStr = SqlStr & "      AND disBILLMAST.mh_code='" & System.Web.HttpContext.Current.Session("HoCode").ToString.Trim.Replace("'", "''") & "'"
            End If
            ' Pending checks here look at the bill's main claim flag and main credit, not at the
            ' allocation.
            If SearchMode <> "BP" Then
                SqlStr = SqlStr & "and disbillmast.DMC_CACR   = 'R' AND NVL(disbillmast.DMC_CLAIM,'N') !='S' and nvl(disbillmast.DMC_CANCEL,'N')='N' "
                SqlStr = SqlStr & " and nvl(disbillmast.DMN_CREDIT,0) > 0 "
            End If
            ' Only non-cancelled allocations count, and this holds in every mode, BP included.
            SqlStr = SqlStr & " And Nvl(Disbillpayeealloc.Dpc_Cancel,'N') = 'N'   and disbillmast.dmc_slno=disbillpayeealloc.dmc_slno"
            SqlStr = SqlStr & " and disbillmast.IP_NO = ipadmiss.IP_NO "
            If SearchMode = "BC" Then
                SqlStr = SqlStr & "and   Ins_CheckedBill.BILLNO      =    disbillmast.DM_NO AND Ins_CheckedBill.MODULESLNO=disbillmast.DMC_SLNO AND  Ins_CheckedBill.Ins_Check='F' "
            ElseIf SearchMode = "BP" Then
                SqlStr = SqlStr & " AND INS_CLAIMSTATUS.INC_TOPBILL= 'N' and INS_CLAIMSTATUS.INS_SUBNO=INS_ECLAIMSUB.INN_SUBNO  AND INS_CLAIMSTATUS.INS_MAINSLNO=disbillmast.DMC_SLNO  AND INS_CLAIMSTATUS.INS_MODULE='IP' "
                If BatchNo.Trim.Length > 0 Then
                    SqlStr = SqlStr & " AND INS_CLAIMSTATUS.INS_SUBNO='" & BatchNo.Replace("'", "''") & "'"
                End If
            End If
            If (PatientID.Trim.Length > 0) Then
                SqlStr = SqlStr & "and disbillmast.PT_NO like  '%" & PatientID.Trim.Replace("'", "''") & "%' "
            End If

            If (PatientName.Trim.Length > 0) Then
                SqlStr = SqlStr & "and Upper(ipadmiss.PTC_PTNAME) like  '%" & PatientName.ToUpper.Trim.Replace("'", "''") & "%' "
            End If
            If (BillNo.Trim.Length > 0) Then
                SqlStr = SqlStr & "and disbillmast.DM_NO = '" & BillNo.Trim.Replace("'", "''") & "' "
            End If
            If (SerialNo.Trim.Length > 0) Then
                SqlStr = SqlStr & "and disbillmast.DMC_SLNO = '" & SerialNo.Trim.Replace("'", "''") & "' "
            End If

            If (SqlDateStr.Length > 0) Then
                SqlStr = SqlStr & "and disbillmast.DMD_DATE between " & SqlDateStr & " "
            End If


            If (IP = True) Then
                SqlStr = SqlStr & "and 'IP'='IP' "
            Else
                SqlStr = SqlStr & "and 'IP'='' "
            End If
            SqlStr = SqlStr & "union all "
            ' Sixth branch: pharmacy bills on their main credit. Name, salutation and outlet all
            ' come from the bill row itself, so pharmacy rows do not use the HoCode parameter for
            ' OUCODE.
            SqlStr = SqlStr & "select 'PBL' as Module,'Pharmacy' as ModuleName,PBILLMAST.PC_CNTRCODE CN_CODE, pbillmast.BMC_SLNO AS Serial, '' As INS_SLNO, pbillmast.PT_NO,'' AS INS_POLICYNO,pbillmast.sa_code,INITCAP((SELECT SALUTATION.SAC_ALIAS FROM SALUTATION WHERE SALUTATION.SA_CODE = PBILLMAST.SA_CODE) ||'.'|| pbillmast.HOC_PTNAME)  ,'', "
            ' Pharmacy credit includes the sales tax and cess credit parts, and the deduction adds
            ' the pharmacy sales tax and cess collected. Credit 800 + 40 + 10 = 850 less
            ' collections 500 + 40 + 10 gives a due of 300.
            SqlStr = SqlStr & "(pbillmast.BMN_CREDIT+ nvl(pbillmast.BMN_SALETAXCR,0)+nvl(pbillmast.BMN_CESSCR,0))-(select NVL(SUM(RCN_AMOUNT),0) + NVL(SUM(RSN_TDS),0) + NVL(SUM(RDN_DISCOUNT),0) + NVL(SUM(RCN_DISPUT),0) + NVL(SUM(RSN_PHSALETAX),0) + NVL(SUM(RSN_PHCESS),0)  from RECPCOLLECTIONDETL where moduleslno=pbillmast.BMC_SLNO and modules='PBL' and NVL(RCC_CANCEL,'N')='N') DUEAMOUNT , "
            SqlStr = SqlStr & "                  PBILLMAST.ou_code OUCODE, "
            SqlStr = SqlStr & " (select OUC_DESC from outlet where ou_code=PBILLMAST.OU_CODE) OUTLET , "
            SqlStr = SqlStr & " '' As IN_CODE,'' As PO_CODE,'' As TP_CODE, '' TOT_AMT_SANCTIONED, "
            SqlStr = SqlStr & " pbillmast.BM_NO ,TO_CHAR ( pbillmast.BMD_DATE, 'dd/mm/yyyy') BMD_DATE,"
            ' Net amount adds all four tax parts and deducts non-cancelled credit returns along
            ' with their tax and cess.
            SqlStr = SqlStr & " pbillmast.BMN_NETAMT+ (nvl(BMN_SALETAXCH,0)+nvl(BMN_SALETAXCR,0)+nvl(BMN_CESSCH,0)+nvl(BMN_CESSCR,0))    "
            SqlStr = SqlStr & " - nvl((select sum( nvl(mretmast.MRN_NETAMT,0) + nvl(mretmast.MRN_SALETAXCH,0) + nvl(MRETMAST.MRN_CESSCR,0)        "
            SqlStr = SqlStr & " + nvl(mretmast.MRN_SALETAXCR,0) + nvl(mretmast.MRN_CESSCH,0) )    from mretmast where mretmast.MRC_CACR ='R' and nvl(mretmast.MRC_CANCEL,'N')='N'         "
            SqlStr = SqlStr & "  and mretmast.bmc_slno = pbillmast.bmc_slno ),0) BMN_NETAMT ,       "
            SqlStr = SqlStr & "'PH' bill,'N' con,pbillmast.BMC_SLNO,"
            ' Patient payable is the final payable less what non-cancelled returns give back to
            ' the patient.
            SqlStr = SqlStr & " pbillmast.RPN_FINALPTPAYABLE - nvl((select sum( nvl(mretmast.RPN_FINALRTPTPAYABLE,0) )  "
            SqlStr = SqlStr & "  from mretmast where mretmast.MRC_CACR ='R' and nvl(mretmast.MRC_CANCEL,'N')='N'        "
            SqlStr = SqlStr & "  and mretmast.bmc_slno = pbillmast.bmc_slno ),0) ,       "
            ' CREDITAMOUNT uses the same tax-inclusive credit as DUEAMOUNT, less the returned
            ' credit and its tax and cess.
            SqlStr = SqlStr & "  (pbillmast.BMN_CREDIT+ nvl(pbillmast.BMN_SALETAXCR,0)+nvl(pbillmast.BMN_CESSCR,0)) -       "
            SqlStr = SqlStr & "  nvl((select sum(nvl(BMN_RTCREDIT,0)   + nvl(MRETMAST.MRN_CESSCR,0) + nvl(mretmast.MRN_SALETAXCR,0)   )          "
            SqlStr = SqlStr & "   from mretmast where mretmast.MRC_CACR ='R' and nvl(mretmast.MRC_CANCEL,'N')='N'       "
            SqlStr = SqlStr & "     and mretmast.bmc_slno = pbillmast.bmc_slno ),0) ,    "
            ' bmc_insclame fills INSURANCECLAIM for pharmacy rows.
            SqlStr = SqlStr & " TO_CHAR ( pbillmast.BMD_DATE, 'dd/mm/yyyy') BMD_DATE,pbillmast.bmc_insclame  "
            SqlStr = SqlStr & " ,'' As  Insurance,(SELECT InitCap(DOC_NAME) Doctor FROM DOCTOR WHERE DO_CODE = PBILLMAST.DO_CODE) Doctor,'' As TPA "
            SqlStr = SqlStr & " ,pbillmast.IP_NO IPNO,pbillmast.MH_CODE,'N' TOPUP,initcap(Customer.cuc_name) As Customer,Customer.cu_code As CUCODE  "
            SqlStr = SqlStr & "from pbillmast,Customer,patient "
            If SearchMode = "BC" Then
                SqlStr = SqlStr & " ,Ins_CheckedBill "
            ElseIf SearchMode = "BP" Then
                SqlStr = SqlStr & " ,INS_CLAIMSTATUS,INS_ECLAIMSUB "
            End If
            ' PATIENT is outer-joined, so pharmacy bills without a patient record still appear in
            ' this branch.
            SqlStr = SqlStr & "where  patient.pt_no(+)=pbillmast.pt_no "
            SqlStr = SqlStr & " AND pbillmast.cu_code =customer.cu_code "
            If SearchMode <> "BP" Then
                SqlStr = SqlStr & "and nvl(pbillmast.BMN_CREDIT,0) > 0 "
                ' The claim flag must be NULL or '0' here, which is stricter than the OP and IP
                ' branches, where only 'S' is excluded.
                SqlStr = SqlStr & "and pbillmast.BMC_CACR   = 'R' and nvl(pbillmast.BMC_CANCEL,'N')='N' and nvl(BMC_CLAIM,'0')='0' AND NVL(pbillmast.BMC_CLAIM,'N') !='S' "
            End If
            If ret = "Y" Then
                SqlStr = SqlStr & "      AND pbillmast.MH_CODE='" & System.Web.HttpContext.Current.Session("HoCode").ToString.Trim.Replace("'", "''") & "'"
            End If
            If SearchMode = "BC" Then
                SqlStr = SqlStr & "and   Ins_CheckedBill.BILLNO      =    pbillmast.BM_NO AND Ins_CheckedBill.MODULESLNO=pbillmast.BMC_SLNO AND  Ins_CheckedBill.Ins_Check='F' "
            ElseIf SearchMode = "BP" Then
                ' Pharmacy claim status rows use module 'PH'.
                SqlStr = SqlStr & " AND INS_CLAIMSTATUS.INC_TOPBILL= 'N' AND INS_CLAIMSTATUS.INS_SUBNO=INS_ECLAIMSUB.INN_SUBNO  AND INS_CLAIMSTATUS.INS_MAINSLNO=pbillmast.BMC_SLNO   AND INS_CLAIMSTATUS.INS_MODULE='PH' "
                If BatchNo.Trim.Length > 0 Then
                    SqlStr = SqlStr & " AND INS_CLAIMSTATUS.INS_SUBNO='" & BatchNo.Replace("'", "''") & "'"
                End If
            End If
            If (PatientID.Trim.Length > 0) Then
                SqlStr = SqlStr & "and pbillmast.PT_NO like  '%" & PatientID.Trim.Replace("'", "''") & "%' "
            End If

            If (PatientName.Trim.Length > 0) Then
                ' The name search uses the name stored on the pharmacy bill, so it also works for
                ' bills with no PATIENT row.
                SqlStr = SqlStr & "and Upper(pbillmast.HOC_PTNAME) like  '%" & PatientName.ToUpper.Trim.Replace("'", "''") & "%' "
            End If
            If (BillNo.Trim.Length > 0) Then
                SqlStr = SqlStr & "and pbillmast.BM_NO = '" & BillNo.Trim.Replace("'", "''") & "' "
            End If
            If (SerialNo.Trim.Length > 0) Then
                SqlStr = SqlStr & "and pbillmast.BMC_SLNO = '" & SerialNo.Trim.Replace("'", "''") & "' "
            End If

            If (SqlDateStr.Length > 0) Then
                SqlStr = SqlStr & "and pbillmast.BMD_DATE between " & SqlDateStr & " "
            End If

            If (Pharmacy = True) Then
                SqlStr = SqlStr & "and 'PH'='PH' "
            Else
                SqlStr = SqlStr & "and 'PH'='' "
            End If

            ' In this branch the customer filters come after the module switch. Order inside the
            ' WHERE does not matter because every condition is ANDed.
            If CustomerCode <> "" Then
                SqlStr = SqlStr & " AND pbillmast.cu_code ='" & CustomerCode.Replace("'", "''") & "' "
            End If

            If (cust_code <> "") Then
                SqlStr = SqlStr & " AND pbillmast.cu_code ='" & cust_code.Replace("'", "''") & "' "
            End If
            SqlStr = SqlStr & "union all "

            ' Seventh branch: pharmacy bills on their copay-deducted credit.
            SqlStr = SqlStr & "select 'PBL' as Module,'Pharmacy' as ModuleName,PBILLMAST.PC_CNTRCODE CN_CODE, pbillmast.BMC_SLNO AS Serial, '' As INS_SLNO, pbillmast.PT_NO,'' AS INS_POLICYNO,pbillmast.sa_code,INITCAP((SELECT SALUTATION.SAC_ALIAS FROM SALUTATION WHERE SALUTATION.SA_CODE = PBILLMAST.SA_CODE) ||'.'|| pbillmast.HOC_PTNAME),'', "
            ' Due deducts the same pharmacy collections as the main row, this time from the
            ' copay-deducted credit. Without NVL, a NULL copay credit leaves due NULL, and only BP
            ' mode can return such a row.
            SqlStr = SqlStr & " pbillmast.BMN_COPAYDED_CREDIT-(select NVL(SUM(RCN_AMOUNT),0) + NVL(SUM(RSN_TDS),0) + NVL(SUM(RDN_DISCOUNT),0) + NVL(SUM(RCN_DISPUT),0) + NVL(SUM(RSN_PHSALETAX),0) + NVL(SUM(RSN_PHCESS),0)  from RECPCOLLECTIONDETL where moduleslno=pbillmast.BMC_SLNO and modules='PBL' and NVL(RCC_CANCEL,'N')='N') DUEAMOUNT , "
            SqlStr = SqlStr & "                  PBILLMAST.ou_code OUCODE, "
            SqlStr = SqlStr & " (select OUC_DESC from outlet where ou_code=PBILLMAST.OU_CODE) OUTLET , "
            SqlStr = SqlStr & "'' As IN_CODE, '' As PO_CODE, '' As TP_CODE, '' TOT_AMT_SANCTIONED, "
            SqlStr = SqlStr & " pbillmast.BM_NO ,TO_CHAR ( pbillmast.BMD_DATE, 'dd/mm/yyyy') BMD_DATE,"
            SqlStr = SqlStr & " pbillmast.BMN_NETAMT+ (nvl(BMN_SALETAXCH,0)+nvl(BMN_SALETAXCR,0)+nvl(BMN_CESSCH,0)+nvl(BMN_CESSCR,0))    "
            SqlStr = SqlStr & " - nvl((select sum( nvl(mretmast.MRN_NETAMT,0) + nvl(mretmast.MRN_SALETAXCH,0) + nvl(MRETMAST.MRN_CESSCR,0)        "
            SqlStr = SqlStr & " + nvl(mretmast.MRN_SALETAXCR,0) + nvl(mretmast.MRN_CESSCH,0) )    from mretmast where mretmast.MRC_CACR ='R' and nvl(mretmast.MRC_CANCEL,'N')='N'         "
            SqlStr = SqlStr & "  and mretmast.bmc_slno = pbillmast.bmc_slno ),0) BMN_NETAMT ,       "
            SqlStr = SqlStr & "'PH' bill,'N' con,pbillmast.BMC_SLNO,"
            SqlStr = SqlStr & " pbillmast.RPN_FINALPTPAYABLE - nvl((select sum( nvl(mretmast.RPN_FINALRTPTPAYABLE,0) )  "
            SqlStr = SqlStr & "  from mretmast where mretmast.MRC_CACR ='R' and nvl(mretmast.MRC_CANCEL,'N')='N'        "
            SqlStr = SqlStr & "  and mretmast.bmc_slno = pbillmast.bmc_slno ),0) ,       "
            SqlStr = SqlStr & "  (pbillmast.BMN_CREDIT+ nvl(pbillmast.BMN_SALETAXCR,0)+nvl(pbillmast.BMN_CESSCR,0)) -       "
            SqlStr = SqlStr & " nvl((select sum(nvl(BMN_RTCREDIT,0)   + nvl(MRETMAST.MRN_CESSCR,0) + nvl(mretmast.MRN_SALETAXCR,0)   )          "
            SqlStr = SqlStr & "   from mretmast where mretmast.MRC_CACR ='R' and nvl(mretmast.MRC_CANCEL,'N')='N'       "
            SqlStr = SqlStr & "     and mretmast.bmc_slno = pbillmast.bmc_slno ),0) ,    "
            ' BMC_TOPUPCLAIM fills INSURANCECLAIM for top-up pharmacy rows.
            SqlStr = SqlStr & " TO_CHAR ( pbillmast.BMD_DATE, 'dd/mm/yyyy') BMD_DATE,pbillmast.BMC_TOPUPCLAIM "
            SqlStr = SqlStr & " ,'' As  Insurance,(SELECT InitCap(DOC_NAME) Doctor FROM DOCTOR WHERE DO_CODE = PBILLMAST.DO_CODE) Doctor,'' As TPA "
            SqlStr = SqlStr & " ,pbillmast.IP_NO IPNO,pbillmast.MH_CODE,'Y' TOPUP,initcap(Customer.cuc_name) As Customer,Customer.cu_code As CUCODE "
            SqlStr = SqlStr & "from pbillmast,Customer,patient "
            If SearchMode = "BC" Then
                SqlStr = SqlStr & " ,Ins_CheckedBill "
            ElseIf SearchMode = "BP" Then
                SqlStr = SqlStr & " ,INS_CLAIMSTATUS,INS_ECLAIMSUB "
            End If
            ' Unlike the main pharmacy branch, PATIENT is inner-joined here, so a top-up row needs
            ' a matching patient record.
            SqlStr = SqlStr & "where   patient.pt_no=pbillmast.pt_no  "
            SqlStr = SqlStr & " AND pbillmast.cu_code =customer.cu_code "

            If SearchMode <> "BP" Then
                SqlStr = SqlStr & "and nvl(pbillmast.BMN_COPAYDED_CREDIT,0) > 0 "
                ' Top-up pending rows need a positive copay credit and a top-up claim flag that is
                ' NULL or '0'.
                SqlStr = SqlStr & "and pbillmast.BMC_CACR   = 'R' and nvl(pbillmast.BMC_CANCEL,'N')='N' and nvl(BMC_TOPUPCLAIM,'0')='0' AND NVL(pbillmast.BMC_TOPUPCLAIM,'N') !='S' "
            End If
            If ret = "Y" Then
                SqlStr = SqlStr & " AND pbillmast.MH_CODE='" & System.Web.HttpContext.Current.Session("HoCode").ToString.Trim.Replace("'", "''") & "'"
            End If
            If SearchMode = "BC" Then
                SqlStr = SqlStr & "and   Ins_CheckedBill.BILLNO      =    pbillmast.BM_NO AND Ins_CheckedBill.MODULESLNO=pbillmast.BMC_SLNO AND  Ins_CheckedBill.Ins_Check='F' "
            ElseIf SearchMode = "BP" Then
                ' BP matches pharmacy claim status rows flagged as top-up bills.
                SqlStr = SqlStr & " AND INS_CLAIMSTATUS.INC_TOPBILL= 'Y' AND INS_CLAIMSTATUS.INS_SUBNO=INS_ECLAIMSUB.INN_SUBNO  AND INS_CLAIMSTATUS.INS_MAINSLNO=pbillmast.BMC_SLNO  AND INS_CLAIMSTATUS.INS_MODULE='PH' "
                If BatchNo.Trim.Length > 0 Then
                    SqlStr = SqlStr & " AND INS_CLAIMSTATUS.INS_SUBNO='" & BatchNo.Replace("'", "''") & "'"
                End If
            End If
            If (PatientID.Trim.Length > 0) Then
                SqlStr = SqlStr & "and pbillmast.PT_NO like  '%" & PatientID.Trim.Replace("'", "''") & "%' "
            End If

            If (PatientName.Trim.Length > 0) Then
                SqlStr = SqlStr & "and Upper(pbillmast.HOC_PTNAME) like  '%" & PatientName.ToUpper.Trim.Replace("'", "''") & "%' "
            End If
            If (BillNo.Trim.Length > 0) Then
                SqlStr = SqlStr & "and pbillmast.BM_NO = '" & BillNo.Trim.Replace("'", "''") & "' "
            End If
            If (SerialNo.Trim.Length > 0) Then
                SqlStr = SqlStr & "and pbillmast.BMC_SLNO = '" & SerialNo.Trim.Replace("'", "''") & "' "
            End If

            If (SqlDateStr.Length > 0) Then
                SqlStr = SqlStr & "and pbillmast.BMD_DATE between " & SqlDateStr & " "
            End If

            If (Pharmacy = True) Then
                SqlStr = SqlStr & "and 'PH'='PH' "
            Else
                SqlStr = SqlStr & "and 'PH'='' "
            End If
            If CustomerCode <> "" Then
                SqlStr = SqlStr & " AND pbillmast.cu_code ='" & CustomerCode.Replace("'", "''") & "' "
            End If


            If (cust_code <> "") Then
                SqlStr = SqlStr & " AND pbillmast.cu_code ='" & cust_code.Replace("'", "''") & "' "
            End If
            SqlStr = SqlStr & "union all "
            ' Eighth branch: billing-module bills on their main credit only; no top-up branch is
            ' built for this module.
            SqlStr = SqlStr & "select 'BIL' as Module,'Billing' as ModuleName,BILLMAST.CN_CODE CN_CODE, billmast.BMC_SLNO AS Serial, '' As INS_SLNO, billmast.PT_NO,''  AS INS_POLICYNO,billmast.sa_code,Initcap((SELECT SALUTATION.SAC_ALIAS FROM SALUTATION WHERE SALUTATION.SA_CODE = BILLMAST.SA_CODE) ||'.'|| billmast.PTC_NAME) ,'', "
            ' Due is the credit less BIL collections; credit 1200 with 200 collected and a 100
            ' discount gives 900.
            SqlStr = SqlStr & " billmast.BMN_CREDIT-(select NVL(SUM(RCN_AMOUNT),0) + NVL(SUM(RSN_TDS),0) + NVL(SUM(RDN_DISCOUNT),0) + NVL(SUM(RCN_DISPUT),0)  from RECPCOLLECTIONDETL where moduleslno=billmast.BMC_SLNO and modules='BIL' and NVL(RCC_CANCEL,'N')='N') DUEAMOUNT , "
            SqlStr = SqlStr & "                  BILLMAST.ou_code OUCODE, "
            SqlStr = SqlStr & " (select OUC_DESC from outlet where ou_code=BILLMAST.OU_CODE) OUTLET , "
            SqlStr = SqlStr & "'' As IN_CODE, '' As PO_CODE,'' As  TP_CODE, '' TOT_AMT_SANCTIONED, "
            SqlStr = SqlStr & "billmast.BM_NO ,TO_CHAR ( billmast.BMD_DATE, 'dd/mm/yyyy') BMD_DATE, "
            ' Net adds tax and cess and deducts refunds with their own tax and cess: 3000 + 150 +
            ' 30 less 300 + 15 + 3 gives 2862.
            SqlStr = SqlStr & " Nvl(billmast.BMN_NETAMT,0)+ Nvl(billmast.Bmn_Tottax,0) + Nvl(billmast.BMN_TOTCESS,0)             "
            SqlStr = SqlStr & " - nvl(( select sum( nvl(REFUNDBILLMAST.RFN_NETAMT,0) + nvl(RFN_TOTTAX,0) + nvl(RFN_TOTCESS,0) )             "
            SqlStr = SqlStr & " from REFUNDBILLMAST where REFUNDBILLMAST.RFC_CACR='R' and nvl(REFUNDBILLMAST.RFC_CANCEL,'N')='N' "
            SqlStr = SqlStr & " and REFUNDBILLMAST.bmc_slno=billmast.bmc_slno),0) ,                                              "
            SqlStr = SqlStr & "  'BL' bill,'N' con,  "
            ' Patient payable is reduced by the patient share of non-cancelled refunds.
            SqlStr = SqlStr & "  billmast.BMC_SLNO,billmast.RPN_PTPAYABLE  "
            SqlStr = SqlStr & "  - nvl((select sum(nvl(RPN_RTPTPAYABLE,0))  "
            SqlStr = SqlStr & "  from REFUNDBILLMAST where REFUNDBILLMAST.RFC_CACR='R' and nvl(REFUNDBILLMAST.RFC_CANCEL,'N')='N'  "
            SqlStr = SqlStr & "  and REFUNDBILLMAST.bmc_slno=billmast.bmc_slno),0) RPN_PTPAYABLE, "
            ' Credit is reduced by the refunded credit recorded in REFUNDBILLMAST.
            SqlStr = SqlStr & " billmast.BMN_CREDIT - nvl((select sum(nvl(BMN_RTCREDIT,0))   from REFUNDBILLMAST "
            SqlStr = SqlStr & "where REFUNDBILLMAST.RFC_CACR='R' and nvl(REFUNDBILLMAST.RFC_CANCEL,'N')='N' and REFUNDBILLMAST.bmc_slno=billmast.bmc_slno),0), "
            ' bic_insclame fills INSURANCECLAIM for billing rows.
            SqlStr = SqlStr & "TO_CHAR ( billmast.BMD_DATE, 'dd/mm/yyyy') BMD_DATE,billmast.bic_insclame "
            SqlStr = SqlStr & " ,'' As  Insurance,(SELECT InitCap(DOC_NAME) Doctor FROM DOCTOR WHERE DO_CODE = BILLMAST.DO_CODE) Doctor,'' As  TPA "
            SqlStr = SqlStr & " ,billmast.IP_NO IPNO,billmast.MH_CODE,'N' TOPUP,initcap(Customer.cuc_name) As Customer,Customer.cu_code As CUCODE "
            SqlStr = SqlStr & "from billmast,Customer,patient "
            If SearchMode = "BC" Then
                SqlStr = SqlStr & " ,Ins_CheckedBill "
            ElseIf SearchMode = "BP" Then
                SqlStr = SqlStr & " ,INS_CLAIMSTATUS,INS_ECLAIMSUB "
            End If
            ' As in the main pharmacy branch, PATIENT is outer-joined, and the displayed name
            ' comes from the bill.
            SqlStr = SqlStr & "where billmast.PT_NO  = patient.PT_NO(+) "
            If SearchMode <> "BP" Then
                SqlStr = SqlStr & "and nvl(billmast.BMN_CREDIT,0) > 0 "
                ' A billing row counts as pending only when its claim flag is NULL or '0'.
                SqlStr = SqlStr & "  and nvl(BIC_CLAIM,'0')='0' "
                SqlStr = SqlStr & "and billmast.BMC_CACR   = 'R' and nvl(billmast.BMC_CANCEL,'N')='N' AND NVL(billmast.BIC_CLAIM,'N') !='S'  "
            End If
            If ret = "Y" Then
                SqlStr = SqlStr & "      AND billmast.MH_CODE='" & System.Web.HttpContext.Current.Session("HoCode").ToString.Trim.Replace("'", "''") & "'"
            End If
            If SearchMode = "BC" Then
                SqlStr = SqlStr & "and   Ins_CheckedBill.BILLNO      =    billmast.BM_NO AND Ins_CheckedBill.MODULESLNO=billmast.BMC_SLNO AND  Ins_CheckedBill.Ins_Check='F' "
            ElseIf SearchMode = "BP" Then
                ' Billing claim status rows use module 'BL'.
                SqlStr = SqlStr & " AND INS_CLAIMSTATUS.INC_TOPBILL= 'N' AND INS_CLAIMSTATUS.INS_SUBNO=INS_ECLAIMSUB.INN_SUBNO  AND INS_CLAIMSTATUS.INS_MAINSLNO=billmast.BMC_SLNO   AND INS_CLAIMSTATUS.INS_MODULE='BL' "
                If BatchNo.Trim.Length > 0 Then
                    SqlStr = SqlStr & " AND INS_CLAIMSTATUS.INS_SUBNO='" & BatchNo.Replace("'", "''") & "'"
                End If
            End If
            If (PatientID.Trim.Length > 0) Then
                SqlStr = SqlStr & "and billmast.PT_NO like  '%" & PatientID.Trim.Replace("'", "''") & "%' "
            End If
            If (PatientName.Trim.Length > 0) Then
                SqlStr = SqlStr & "and Upper(billmast.PTC_NAME) like  '%" & PatientName.ToUpper.Trim.Replace("'", "''") & "%' "
            End If

            If (BillNo.Trim.Length > 0) Then
                SqlStr = SqlStr & "and billmast.BM_NO = '" & BillNo.Trim.Replace("'", "''") & "' "
            End If

            If (SerialNo.Trim.Length > 0) Then
                SqlStr = SqlStr & "and billmast.BMC_SLNO = '" & SerialNo.Trim.Replace("'", "''") & "' "
            End If

            If (SqlDateStr.Length > 0) Then
                SqlStr = SqlStr & "and billmast.BMD_DATE between " & SqlDateStr & " "
            End If

            ' The Billing flag is the only switch governing this branch.
            If (Billing = True) Then
                SqlStr = SqlStr & "and 'BL'='BL' "
            Else
                SqlStr = SqlStr & "and 'BL'='' "
            End If
            If CustomerCode <> "" Then
                SqlStr = SqlStr & " AND billmast.cu_code ='" & CustomerCode.Replace("'", "''") & "' "
            End If

            If (cust_code <> "") Then
                SqlStr = SqlStr & " AND billmast.cu_code ='" & cust_code.Replace("'", "''") & "' "
            End If
            ' In this branch the CUSTOMER join is appended last, after the customer filters.
            SqlStr = SqlStr & " AND billmast.cu_code =customer.cu_code "
            SqlStr = SqlStr & "union all "

            ' Ninth branch: OP direct bills from RECEIPTMAST, module OPR, main credit only.
            SqlStr = SqlStr & "select 'OPR' as Module,'OP Direct Bill' as ModuleName,RECEIPTMAST.CN_CODE CN_CODE, receiptmast.RPC_SLNO AS Serial, '' As INS_SLNO, receiptmast.PT_NO,'' AS INS_POLICYNO,Patient.sa_code,Initcap((SELECT SALUTATION.SAC_ALIAS FROM SALUTATION WHERE SALUTATION.SA_CODE = PATIENT.SA_CODE)  ||'.'|| Patient.PTC_PTNAME),'',  "
            ' Due here deducts both refunded credit and collections: credit 1000, with 200
            ' refunded and 300 collected, gives 500.
            SqlStr = SqlStr & " receiptmast.RPN_CREDIT "
            SqlStr = SqlStr & " - nvl((select sum(nvl(RPN_RTCREDIT,0))   "
            SqlStr = SqlStr & " from refundreceiptmast where refundreceiptmast.RFC_CACR='R'   "
            SqlStr = SqlStr & "  and nvl(refundreceiptmast.RFC_CANCEL,'N') ='N' and refundreceiptmast.RPC_SLNO = receiptmast.RPC_SLNO ),0) "
            SqlStr = SqlStr & " - (select NVL(SUM(RCN_AMOUNT),0) + NVL(SUM(RSN_TDS),0) + NVL(SUM(RDN_DISCOUNT),0) + NVL(SUM(RCN_DISPUT),0)  from RECPCOLLECTIONDETL where moduleslno=receiptmast.RPC_SLNO and modules='OPR' and NVL(RCC_CANCEL,'N')='N') DUEAMOUNT , "
            ' The outlet follows the OP parameters for HoCode, as in the OP consolidated branches.
            SqlStr = SqlStr & "                 (select opc_oucode from VW_OPPARAM where mh_code ='" & Replace(HoCode, "'", "''") & "') OUCODE, "
            SqlStr = SqlStr & " (SELECT OUC_DESC FROM OUTLET WHERE OU_CODE = (SELECT OPC_OUCODE FROM VW_OPPARAM WHERE MH_CODE ='" & Replace(HoCode, "'", "''") & "') ) OUTLET , "
            SqlStr = SqlStr & "'' As IN_CODE, '' As PO_CODE, '' As TP_CODE, '' TOT_AMT_SANCTIONED, "
            SqlStr = SqlStr & "receiptmast.RP_NO, TO_CHAR ( receiptmast.RPD_DATE, 'dd/mm/yyyy') RPD_DATE, "
            ' Net adds tax only (no cess) and deducts the refunds' net and tax.
            SqlStr = SqlStr & " Nvl(receiptmast.RPN_NETAMT,0) + Nvl(Receiptmast.Rpn_Tottax,0) "
            SqlStr = SqlStr & "  -   nvl(( select sum( nvl(refundreceiptmast.RFN_NETAMT,0) + nvl(refundreceiptmast.RFN_TOTTAX,0) ) "
            SqlStr = SqlStr & " from refundreceiptmast where refundreceiptmast.RFC_CACR='R' and nvl(refundreceiptmast.RFC_CANCEL,'N') ='N'  "
            SqlStr = SqlStr & " and refundreceiptmast.RPC_SLNO = receiptmast.RPC_SLNO ),0) ,  "
            SqlStr = SqlStr & "'OB' bill,'N' con,receiptmast.RPC_SLNO, "
            SqlStr = SqlStr & " RPN_PTPAYABLE - nvl((select sum(nvl(RPN_RTPTPAYABLE,0))   from refundreceiptmast  "
            SqlStr = SqlStr & " where refundreceiptmast.RFC_CACR='R' and nvl(refundreceiptmast.RFC_CANCEL,'N') ='N'  "
            SqlStr = SqlStr & " and refundreceiptmast.RPC_SLNO = receiptmast.RPC_SLNO ),0) , "
            SqlStr = SqlStr & " RPN_CREDIT - nvl((select sum(nvl(RPN_RTCREDIT,0))   "
            SqlStr = SqlStr & "from refundreceiptmast where refundreceiptmast.RFC_CACR='R' and nvl(refundreceiptmast.RFC_CANCEL,'N') ='N' "
            ' VISITDATE here is the visit's date from VISITKEY, and rpc_claim fills
            ' INSURANCECLAIM.
            SqlStr = SqlStr & "and refundreceiptmast.RPC_SLNO = receiptmast.RPC_SLNO ),0) ,TO_CHAR (VISITKEY.VSD_DATE, 'dd/mm/yyyy') VSD_DATE,receiptmast.rpc_claim "
            SqlStr = SqlStr & " ,'' As  Insurance,(SELECT InitCap(DOC_NAME) Doctor FROM DOCTOR WHERE DO_CODE = receiptmast.DO_CODE) Doctor,'' As TPA "
            SqlStr = SqlStr & " ,'' IPNO,receiptmast.MH_CODE,'N' TOPUP,initcap(Customer.cuc_name) As Customer,Customer.cu_code As CUCODE "
            SqlStr = SqlStr & "from Patient,receiptmast,customer,visitkey "
            If SearchMode = "BC" Then
                SqlStr = SqlStr & " ,Ins_CheckedBill "
            ElseIf SearchMode = "BP" Then
                SqlStr = SqlStr & " ,INS_CLAIMSTATUS,INS_ECLAIMSUB "
            End If
            ' PATIENT is outer-joined but VISITKEY is inner-joined, so a receipt is listed only if
            ' its visit record exists.
            SqlStr = SqlStr & "where receiptmast.PT_NO  = Patient.PT_NO(+)  "
            SqlStr = SqlStr & "and  visitkey.VSC_SLNO    = receiptmast.VSC_SLNO "
            If SearchMode <> "BP" Then
                SqlStr = SqlStr & "and receiptmast.RPC_CACR   = 'R' and nvl(RPC_CANCEL,'N')='N' and  nvl(RPN_CREDIT,0) > 0 "
                ' A pending receipt needs a claim flag that is NULL or '0'.
                SqlStr = SqlStr & " and nvl(RPC_CLAIM,'0')='0'  AND NVL(receiptmast.rpc_cLAIM,'N') !='S'  "
            End If
            If ret = "Y" Then
                SqlStr = SqlStr & "      AND receiptmast.MH_CODE='" & System.Web.HttpContext.Current.Session("HoCode").ToString.Trim.Replace("'", "''") & "'"
            End If
            If SearchMode = "BC" Then
                SqlStr = SqlStr & "and   Ins_CheckedBill.BILLNO      =    receiptmast.RP_NO AND Ins_CheckedBill.MODULESLNO=receiptmast.RPC_SLNO AND  Ins_CheckedBill.Ins_Check='F' "
            ElseIf SearchMode = "BP" Then
                ' Direct OP bills use module 'OB' in claim status rows.
                SqlStr = SqlStr & " AND INS_CLAIMSTATUS.INC_TOPBILL= 'N' AND INS_CLAIMSTATUS.INS_SUBNO=INS_ECLAIMSUB.INN_SUBNO  AND INS_CLAIMSTATUS.INS_MAINSLNO=receiptmast.RPC_SLNO  AND INS_CLAIMSTATUS.INS_MODULE='OB' "
                If BatchNo.Trim.Length > 0 Then
                    SqlStr = SqlStr & " AND INS_CLAIMSTATUS.INS_SUBNO='" & BatchNo.Replace("'", "''") & "'"
                End If
            End If
            If (PatientID.Trim.Length > 0) Then
                SqlStr = SqlStr & "and receiptmast.PT_NO like  '%" & PatientID.Trim.Replace("'", "''") & "%' "
            End If
            If (PatientName.Trim.Length > 0) Then
                SqlStr = SqlStr & "and Upper(Patient.PTC_PTNAME) like  '%" & PatientName.ToUpper.Trim.Replace("'", "''") & "%' "
            End If
            If (BillNo.Trim.Length > 0) Then
                SqlStr = SqlStr & "and receiptmast.RP_NO = '" & BillNo.Trim.Replace("'", "''") & "' "
            End If

            If (SerialNo.Trim.Length > 0) Then
                SqlStr = SqlStr & "and receiptmast.RPC_SLNO = '" & SerialNo.Trim.Replace("'", "''") & "' "
            End If
            If (SqlDateStr.Length > 0) Then
                ' Direct bills are filtered on the receipt date.
                SqlStr = SqlStr & "and RPD_DATE between " & SqlDateStr & " "
            End If
            ' The OP flag also governs direct OP bills, so clearing it empties three branches.
            If (OP = True) Then
                SqlStr = SqlStr & "and 'OP'='OP' "
            Else
                SqlStr = SqlStr & "and 'OP'='' "
            End If
            If CustomerCode <> "" Then
                SqlStr = SqlStr & " AND receiptmast.cu_code ='" & CustomerCode.Replace("'", "''") & "' "
            End If


            If (cust_code <> "") Then
                SqlStr = SqlStr & " AND receiptmast.cu_code ='" & cust_code.Replace("'", "''") & "' "
            End If
            SqlStr = SqlStr & " AND receiptmast.cu_code =customer.cu_code "
            ' The PC wrapper outer-joins INS_CHECKEDBILL on serial, module and top-up flag, using
            ' the first branch's aliases. Rows without a checked entry are kept and get the
            ' non-verified StatusCss.
            If SearchMode = "PC" Then
                SqlStr = SqlStr & ") ListedClaims, INS_CHECKEDBILL ListedMast where ListedClaims.Serial=ListedMast.MODULESLNO(+) and  ListedClaims.Module=ListedMast.MODULES(+) and ListedClaims.Topup=ListedMast.INC_TOPUPCLAIM(+) "
            Else
                ' Other modes just close the derived table.
                SqlStr = SqlStr & ")"
            End If
            ' Sorting the dd/mm/yyyy text directly would order by day before month, so the string
            ' is converted back to a date and the newest bills come first. Rows with the same date
            ' have no defined order.
            SqlStr = SqlStr & " Order By to_date(OPDATE,'dd/mm/yyyy') DESC"

            cmd.CommandText = SqlStr
            ' The finished SQL is handed to SaveTextToFile before it runs, so the exact statement
            ' is passed on even when execution then fails.
            objAppSettings.SaveTextToFile(SqlStr, Nothing, "", "")
            ' Load builds the columns from the reader, taking their names from the first branch.
            ' The Using block closes the reader before the connection is closed.
            Using odr As OleDb.OleDbDataReader = cmd.ExecuteReader
                dt.Load(odr)
            End Using
            conDB.Close()

            ' An empty table means the query ran but nothing matched.
            Return dt
        Catch ex As Exception
            ' Any failure, whether from the connection, a Nothing parameter or bad SQL, is logged
            ' with the method name, the message and the request URL. Reading Request here needs a
            ' current HttpContext.
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Nothing tells the caller the query failed, as distinct from an empty result.
            Return Nothing
        Finally
            ' Finally disposes both objects on success and on failure. Disposing the connection
            ' also closes it when an exception skipped the Close above.
            cmd.Dispose()
            conDB.Dispose()
        End Try

    End Function

End Class
