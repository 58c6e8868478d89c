' Lists insurance credit bills, optionally for one customer, that already have a claim status and
' a checked-bill record, together with the amount still due. The single method first reads the
' central-hospital flag. It then concatenates nine UNION ALL branches: consolidated OP, its
' top-up, three inpatient forms, pharmacy, its top-up, general billing and OP direct receipts, all
' sharing one set of optional filters. An outer query joins each row back to INS_CHECKEDBILL at
' its latest verify count and keeps bills with money due. SQL text and '?' parameters grow
' together, because OLE DB binds parameters by position.
Imports Microsoft.VisualBasic
Imports System
Imports System.Data
Imports System.Data.SqlClient
Imports System.Data.OleDb
Imports Cylaza.Sysatro.CAS.ApplicationConfiguration
Imports Cylaza.Sysatro.CAS.TransactionDataObjects
Imports Cylaza.Sysatro.CAS.DataAbstractionLayer
Imports System.Web
Partial Public Class InsuranceDAL

#Region "Function - Get_PendingClaimsReSubmission"


    ''' <summary>
    ''' Returns the matching rows as a DataTable, or Nothing when anything inside the Try fails. A
    ''' Nothing HoCode is sent as an empty string. cust_code and CustomerCode test the same column
    ''' in most branches, so two different values leave those branches empty. OP, IP, Pharmacy and
    ''' Billing switch their modules' branches on or off. PatientID, PatientName, BillNo and
    ''' SerialNo are trimmed without a Nothing check, so callers pass empty strings to skip those
    ''' filters.
    ''' </summary>
    Public Function GetCust_PendingClaimsReSubmission(ByVal HoCode As String, ByVal cust_code As String, ByVal BillFrom As Date, ByVal Billto As Date, ByVal PatientID As String, ByVal PatientName As String, ByVal BillNo As String, ByVal OP As Boolean, ByVal IP As Boolean, ByVal Pharmacy As Boolean, ByVal Billing As Boolean, ByVal SearchMode As String, ByVal SerialNo As String, Optional ByVal BatchNo As String = "", Optional ByVal CustomerCode As String = "") As DataTable
        ' AppSettings supplies both the connection string and the error log used in the Catch.
        Dim Appset As New AppSettings
        Dim OleDbConn As New OleDbConnection
        Dim OleDbCmd As New OleDbCommand
        Dim dtTable As New DataTable
        ' strQuery only ever grows by appending. Each fragment relies on a space or delimiter at
        ' the joint with the next, so keep the leading and trailing blanks when editing.
        Dim strQuery As String = ""
        ' Condition holds the two-sided BETWEEN operand and stays empty when no full date range is
        ' given. Every branch reuses it against its own date column.
        Dim Condition As String = ""
        ' Date is a value type, so comparing it with Nothing tests for the default Date value.
        ' Both ends must be set; if only one is set, no date filter is applied at all.
        If BillFrom <> Nothing And Billto <> Nothing Then
            ' Each end is formatted day-first with the invariant culture, so the TO_DATE mask
            ' always matches. The range runs from 00:00:00 on the first day to 23:59:59 on the
            ' last, so equal From and To dates still cover every bill time of that day. The text
            ' comes from Date values only and is spliced in rather than bound.
            Condition = "to_date('" + BillFrom.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) + " 00:00:00','dd/MM/yyyy hh24:mi:ss')" + " and to_date('" + Billto.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) + " 23:59:59','dd/MM/yyyy hh24:mi:ss')"
        End If
        Try

            ' One connection and one command serve both the flag lookup and the main query.
            ' Parameters are added only after the flag query has run, so that scalar call binds
            ' none.
            OleDbConn.ConnectionString = Appset.GetConnectionString()
            OleDbConn.Open()
            OleDbCmd.Connection = OleDbConn

            Dim strHoSLNo As String
            Dim sqlhoSLno As Object
            ' Reads the central-hospital flag. ExecuteScalar yields the first column of the first
            ' row, so when HOSPITAL has several rows only the first one counts.
            strHoSLNo = "SELECT HOC_CENTRALHOSPITAL FROM HOSPITAL"
            OleDbCmd.CommandText = strHoSLNo
            ' Convert.ToString turns both Nothing (no rows) and DBNull into an empty string. A
            ' missing flag therefore behaves like any value other than Y: there is no MH_CODE
            ' restriction and the IPPARAM lookups run unfiltered.
            sqlhoSLno = Convert.ToString(OleDbCmd.ExecuteScalar())

            ' PC builds an outer projection that shows three check states plus Mailstatus. Every
            ' other mode shows only the verified state. Each name used here must be an alias of
            ' the first UNION branch, because the outer query refers to the columns by name.
            If SearchMode = "PC" Then
                ' StatusCss maps ListedMast.INS_CHECK values F, P and S to class names; any other
                ' value gives NULL. classes maps INN_NUMBER 1 to the completed style and 2 to
                ' consulted. Anything else, NULL included, falls to the arrived style; for
                ' example, INN_NUMBER 3 gives 'Arrived Legends '.
                strQuery = strQuery & "  SELECT DISTINCT DECODE(ListedMast.INS_CHECK,'F','ForVerifiedCheckList','P','ForPartiallyVerifiedCheckList','S','ForNonVerifiedCheckList') StatusCss,DECODE(INN_NUMBER,'1','Completed RowLegends','2','Consulted Legends','Arrived Legends ') classes,"
                ' sno, MODULESLNO and verifyno come from the outer-joined INS_CHECKEDBILL row
                ' (ListedMast), not from the bill branch itself.
                strQuery = strQuery & "  ListedMast.INC_SLNO sno,ListedMast.MODULESLNO, ListedMast.INN_VERIFYCOUNT verifyno,"
                ' These columns are read from ListedClaims under the names given by the first
                ' branch, such as OPC_SLNO and CREDITAMOUNT, whatever later branches call them.
                strQuery = strQuery & " MODULE,MODULENAME,CN_CODE,SERIAL,INSSLNO,PTNO,INS_POLICYNO,SACODE,PATIENTNAME,DUEAMOUNT,INN_NUMBER,Mailstatus,CHECKNO,OUCODE,OUTLET,INSURANCECODE,"
                strQuery = strQuery & "  POCODE,TPCODE,AMOUNTSANCTIONED,OPNO,TO_CHAR(OPDATE,'dd/MM/yyyy') OPDATE,NETAMOUNT,BILL,CON,OPC_SLNO,RPN_PTPAYABLE,CREDITAMOUNT,TO_CHAR(VISITDATE,'dd/MM/yyyy')VISITDATE,"
                strQuery = strQuery & " INSURANCECLAIM, Insurance,Doctor, TPA, IPNO, MH_CODE, TOPUP,Customer,CUCODE  FROM("
            Else
                ' Outside PC, StatusCss is defined only for F. The outer WHERE also demands
                ' INS_CHECK 'F', so every row listed in this mode gets ForVerifiedCheckList.
                strQuery = strQuery + "select distinct decode(ListedMast.INS_CHECK,'F','ForVerifiedCheckList') StatusCss,DECODE(INN_NUMBER,'1','Completed RowLegends','2','Consulted Legends','Arrived Legends ') classes,"
                strQuery = strQuery & "  ListedMast.INC_SLNO sno,ListedMast.MODULESLNO, ListedMast.INN_VERIFYCOUNT verifyno,"
                ' Mailstatus is left out here. The inner branches still compute it, but in this
                ' mode the outer query neither shows nor filters on it.
                strQuery = strQuery & " MODULE,MODULENAME,CN_CODE,SERIAL,INSSLNO,PTNO,INS_POLICYNO,SACODE,PATIENTNAME,DUEAMOUNT,INN_NUMBER,CHECKNO,OUCODE,OUTLET,INSURANCECODE,"
                strQuery = strQuery & "  POCODE,TPCODE,AMOUNTSANCTIONED,OPNO,TO_CHAR(OPDATE,'dd/MM/yyyy') OPDATE,NETAMOUNT,BILL,CON,OPC_SLNO,RPN_PTPAYABLE,CREDITAMOUNT,TO_CHAR(VISITDATE,'dd/MM/yyyy') VISITDATE,"
                strQuery = strQuery & " INSURANCECLAIM, Insurance,Doctor, TPA, IPNO, MH_CODE, TOPUP,Customer,CUCODE  FROM("
            End If

            ' First branch: consolidated OP bills (module OPC) billed on the customer's primary
            ' credit. Its aliases name the columns of the whole UNION ALL. INSSLNO, INS_POLICYNO,
            ' INSURANCECODE and similar columns are empty-string placeholders that keep the
            ' positions aligned with the other branches.
            strQuery = strQuery + "SELECT 'OPC' AS MODULE,'OP CONSOLIDATE BILL' AS MODULENAME,OPBILLMAST.CN_CODE CN_CODE, OPBILLMAST.OPC_SLNO AS SERIAL, '' AS INSSLNO, OPBILLMAST.PT_NO AS PTNO,''  AS INS_POLICYNO,PATIENT.SA_CODE AS SACODE,Initcap(PATIENT.PTC_PTNAME) AS PATIENTNAME,'', "
            ' DUEAMOUNT is the credit less non-cancelled receipts, TDS, discount and disputed
            ' amounts recorded for this serial under module OPC. Each SUM is wrapped in NVL
            ' because SUM over no rows is NULL, and credit minus NULL is NULL, which would fail
            ' the outer DUEAMOUNT>0. Example: credit 1000, receipts 600, TDS 50, discount 0 and
            ' dispute 100 leave 250 due. NETAMOUNT adds tax and cess to the net amount and
            ' subtracts the non-cancelled refunds: net 1000, tax 50, cess 10, refund net 200 and
            ' refund tax 10 give 850. Mailstatus is a scalar subquery and must match at most one
            ' INS_ECLAIMSUB row, or Oracle raises an error for the whole query.
            strQuery = strQuery + " OPBILLMAST.OPN_CREDIT-(SELECT NVL(SUM(RCN_AMOUNT),0) + NVL(SUM(RSN_TDS),0) + NVL(SUM(RDN_DISCOUNT),0) + NVL(SUM(RCN_DISPUT),0)  " + _
                                  "  FROM RECPCOLLECTIONDETL WHERE MODULESLNO=OPBILLMAST.OPC_SLNO AND MODULES='OPC' AND NVL(RCC_CANCEL,'N')='N') DUEAMOUNT,(select Max(INS_CLAIMSTATUS.INN_NUMBER)from INS_CLAIMSTATUS where INS_CLAIMSTATUS.INS_MAINSLNO=opbillmast.OPC_SLNO) INN_NUMBER ,(Select INS_DESP_STATUS from INS_ECLAIMSUB where INS_ECLAIMSUB.INN_SUBNO in(select MAX(INS_SUBNO)from INS_CLAIMSTATUS where INS_CLAIMSTATUS.INS_MAINSLNO= opbillmast.OPC_SLNO)) Mailstatus,INS_CLAIMSTATUS.INS_SLNO as Checkno, (Select Max(INS_CHECKEDBILL.INN_VERIFYCOUNT) from INS_CHECKEDBILL where Ins_CheckedBill.MODULESLNO=opbillmast.OPC_SLNO) verifynum, " + _
                                 "                 (select opc_oucode from VW_OPPARAM where mh_code =?) OUCODE, " + _
                                 " (SELECT OUC_DESC FROM OUTLET WHERE OU_CODE = (SELECT OPC_OUCODE FROM VW_OPPARAM WHERE MH_CODE =?) ) OUTLET , " + _
                                 " '' AS INSURANCECODE,'' AS POCODE, '' AS TPCODE, '' AS AMOUNTSANCTIONED, " + _
                                 "OPBILLMAST.OP_NO AS OPNO,OPBILLMAST.OPD_DATE AS OPDATE, " + _
                                 "Opbillmast.Opn_Netamt + Nvl(Opbillmast.Opn_Tottax,0) + Nvl(OPBILLMAST.OPN_TOTCESS,0) " + _
                                 " - nvl(( select sum( nvl(Opbillrefundmast.RON_NETAMT,0) + nvl(Opbillrefundmast.RON_TOTTAX,0) ) " + _
                                 "   From Opbillrefundmast Where Opbillrefundmast.Roc_Cacr='R' And Nvl(Opbillrefundmast.Roc_Cancel,'N') ='N'" + _
                                 " And Opbillrefundmast.Opc_Slno = Opbillmast.Opc_Slno ),0) " + _
                                 " As Netamount,  " + _
                                 "'OP' As Bill,'N' As Con,Opbillmast.Opc_Slno," + _
                                 "Rpn_Ptpayable - Nvl((Select Sum(Nvl(RON_PTPAYABLE,0)) From Opbillrefundmast " + _
                                 " Where Opbillrefundmast.Roc_Cacr='R' And Nvl(Opbillrefundmast.Roc_Cancel,'N') ='N' " + _
                                 " And Opbillrefundmast.Opc_Slno = Opbillmast.Opc_Slno ),0) As Rpn_Ptpayable, " + _
                                 " OPN_CREDIT - NVL((SELECT SUM(NVL(RON_CREDIT,0)) " + _
                                 "FROM OPBILLREFUNDMAST WHERE OPBILLREFUNDMAST.ROC_CACR='R' AND NVL(OPBILLREFUNDMAST.ROC_CANCEL,'N') ='N' " + _
                                 "AND OPBILLREFUNDMAST.OPC_SLNO = OPBILLMAST.OPC_SLNO ),0) AS CREDITAMOUNT, " + _
                                 " VISITKEY.VSD_DATE AS VISITDATE,'' AS INSURANCECLAIM " + _
                                 " ,'' As INSURANCE,(SELECT InitCap(DOC_NAME) Doctor FROM DOCTOR WHERE DO_CODE = OPBILLMAST.DO_CODE) Doctor,'' As TPA " + _
                                 " ,'' IPNO,OPBILLMAST.MH_CODE,'N' TOPUP,initcap(Customer.cuc_name) As Customer,Customer.cu_code As CUCODE " + _
                                 " FROM PATIENT,OPBILLMAST,Customer,VISITKEY "
            ' These two values bind the '?' marks in the OUCODE and OUTLET subqueries just
            ' appended. OLE DB ignores the '?' names and matches values strictly by order, so each
            ' AddWithValue must follow the text holding its mark. Moving a filter block without
            ' its AddWithValue shifts every later value.
            OleDbCmd.Parameters.AddWithValue("?", If(HoCode, ""))
            OleDbCmd.Parameters.AddWithValue("?", If(HoCode, ""))
            ' INS_CLAIMSTATUS and INS_CHECKEDBILL are inner-joined, so a bill needs at least one
            ' claim-status row and one S or F checked-bill row to appear. Each combination of such
            ' rows yields its own row until the outer DISTINCT and GROUP BY merge identical ones.
            strQuery = strQuery + " ,INS_CLAIMSTATUS "
            strQuery = strQuery + " ,INS_CHECKEDBILL "

            If SearchMode = "BC" Then
            ElseIf SearchMode = "BP" Then
            End If
            ' These are comma joins. PATIENT links by patient number and VISITKEY by visit serial,
            ' so an OP bill with no matching visit row is left out.
            strQuery = strQuery + "WHERE opbillmast.PT_NO  = PATIENT.PT_NO  "
            strQuery = strQuery + "AND  VISITKEY.VSC_SLNO = OPBILLMAST.OP_VISTNO "
            ' When the central flag is Y, bills are narrowed to the hospital held in the web
            ' session's HoCode, not to the HoCode argument. If that session value is Nothing,
            ' ToString throws and the method returns Nothing through the Catch.
            If sqlhoSLno = "Y" Then
                strQuery = strQuery + "     AND opbillmast.MH_CODE=? "
                OleDbCmd.Parameters.AddWithValue("?", HttpContext.Current.Session("HoCode").ToString.Trim)
            End If
            ' CustomerCode and cust_code each add an equality on cu_code. If both hold the same
            ' value the test is repeated; two different values make this branch return nothing.
            If CustomerCode <> "" Then
                strQuery = strQuery + " AND opbillmast.cu_code =? "
                OleDbCmd.Parameters.AddWithValue("?", CustomerCode)
            End If
            If cust_code <> "" Then
                strQuery = strQuery + " AND opbillmast.cu_code =? "
                OleDbCmd.Parameters.AddWithValue("?", cust_code)
            End If
            ' Links the bill to its customer for the Customer and CUCODE columns. Bills whose
            ' cu_code has no CUSTOMER row drop out.
            strQuery = strQuery + " AND opbillmast.cu_code =customer.cu_code "


            ' Outside BP, only live credit bills qualify: OPC_CACR must be 'R', the bill must not
            ' be cancelled (a NULL cancel flag counts as N), and credit must be above zero. BP
            ' skips this test, so in that mode only the outer DUEAMOUNT>0 limits cancelled or
            ' zero-credit bills.
            If SearchMode <> "BP" Then
                strQuery = strQuery + "  and opbillmast.OPC_CACR   = 'R'  and nvl(OPN_CANCEL,'N')='N' and  nvl(OPN_CREDIT,0) > 0 "
            End If
            ' INS_MAINSLNO ties claim-status rows to this bill's serial. Checkno is read from the
            ' joined row.
            strQuery = strQuery + " AND  INS_CLAIMSTATUS.INS_MAINSLNO=opbillmast.OPC_SLNO  "
            ' The checked-bill row must match both the bill number and the serial and be marked S
            ' or F. A bill checked only under another state, or never checked, is excluded from
            ' this branch.
            strQuery = strQuery + " and   Ins_CheckedBill.BILLNO      =    opbillmast.OP_NO AND Ins_CheckedBill.MODULESLNO=opbillmast.OPC_SLNO AND Ins_CheckedBill.Ins_Check in('S','F') "


            If SearchMode = "BC" Then
            ElseIf SearchMode = "BP" Then
                ' In BP, the branches of each module split on INC_TOPBILL: primary-credit branches
                ' take claim rows flagged N, and top-up branches take rows flagged Y. Other modes
                ' ignore INC_TOPBILL.
                strQuery = strQuery + "   AND INS_CLAIMSTATUS.INC_TOPBILL= 'N' "
            End If

            ' Substring match: '%' || ? || '%' wraps the trimmed ID on the server, so 45 finds
            ' both 45 and 1450. Any % or _ in the input act as wildcards.
            If PatientID.Trim.Length > 0 Then
                strQuery = strQuery + "and Patient.PT_NO like  '%' || ? || '%' "
                OleDbCmd.Parameters.AddWithValue("?", PatientID.Trim())
            End If
            ' The name is upper-cased on both sides, which makes the match case-insensitive.
            ' Blanks are trimmed from the input only.
            If PatientName.Trim.Length > 0 Then
                strQuery = strQuery + "and UPPER(Patient.PTC_PTNAME) like  '%' || ? || '%' "
                OleDbCmd.Parameters.AddWithValue("?", PatientName.ToUpper().Trim())
            End If
            ' Bill number and serial below are exact matches after trimming.
            If BillNo.Trim.Length > 0 Then
                strQuery = strQuery + "and opbillmast.OP_NO = ? "
                OleDbCmd.Parameters.AddWithValue("?", BillNo.Trim())
            End If
            If SerialNo.Trim.Length > 0 Then
                strQuery = strQuery + "and opbillmast.OPC_SLNO = ? "
                OleDbCmd.Parameters.AddWithValue("?", SerialNo.Trim())
            End If
            ' Applies the day-inclusive window from Condition to the bill date. The window is
            ' concatenated rather than bound, so it adds no parameter.
            If Condition.Length > 0 Then
                strQuery = strQuery + "and opbillmast.OPD_DATE between " & Condition & " "
            End If
            ' Switches the branch on or off without changing the parameter list. 'OP'='OP' is
            ' always true, while Oracle treats '' as NULL, so 'OP'='' is never true and the branch
            ' returns no rows. For example, OP False empties the OPC, OPC top-up and OPR branches.
            If OP = True Then
                strQuery = strQuery + "and 'OP'='OP' "
            Else
                strQuery = strQuery + "and 'OP'='' "
            End If
            ' UNION ALL keeps duplicates and takes column names from the first branch only. Every
            ' later branch must therefore list the same number of columns in the same order with
            ' compatible types. A later branch's own aliases rename nothing.
            strQuery = strQuery + "union all "
            ' Second branch: the same consolidated OP bills seen through their co-pay deducted
            ' credit, tagged TOPUP 'Y'. The filters repeat those of the first branch, but the
            ' customer filter and the credit test use the co-pay columns.
            strQuery = strQuery + " SELECT 'OPC' AS MODULE,'OP CONSOLIDATE BILL' AS MODULENAME,OPBILLMAST.CN_CODE CN_CODE, OPBILLMAST.OPC_SLNO AS SERIAL, '' AS INSSLNO, OPBILLMAST.PT_NO AS PTNO,''  AS INS_POLICYNO,PATIENT.SA_CODE AS SACODE,Initcap(PATIENT.PTC_PTNAME) AS PATIENTNAME,'', "
            ' DUEAMOUNT starts here from OPN_COPAYDED_CREDIT, read as 0 when NULL. For example,
            ' co-pay credit 300 with 120 collected and 30 TDS leaves 150 due. A NULL co-pay credit
            ' with nothing collected gives 0, which the outer DUEAMOUNT>0 drops.
            strQuery = strQuery + " NVL(OPBILLMAST.OPN_COPAYDED_CREDIT,0)-(SELECT NVL(SUM(RCN_AMOUNT),0) + NVL(SUM(RSN_TDS),0) + NVL(SUM(RDN_DISCOUNT),0) + NVL(SUM(RCN_DISPUT),0)  " + _
                                  "  FROM RECPCOLLECTIONDETL WHERE MODULESLNO=OPBILLMAST.OPC_SLNO AND MODULES='OPC' AND NVL(RCC_CANCEL,'N')='N') DUEAMOUNT ,(select Max(INS_CLAIMSTATUS.INN_NUMBER)from INS_CLAIMSTATUS where INS_CLAIMSTATUS.INS_MAINSLNO=opbillmast.OPC_SLNO) INN_NUMBER,(Select INS_DESP_STATUS from INS_ECLAIMSUB where INS_ECLAIMSUB.INN_SUBNO in(select MAX(INS_SUBNO)from INS_CLAIMSTATUS where INS_CLAIMSTATUS.INS_MAINSLNO= opbillmast.OPC_SLNO)) Mailstatus,INS_CLAIMSTATUS.INS_SLNO as Checkno, (Select Max(INS_CHECKEDBILL.INN_VERIFYCOUNT) from INS_CHECKEDBILL where Ins_CheckedBill.MODULESLNO=opbillmast.OPC_SLNO) verifynum, " + _
                                 "                 (select opc_oucode from VW_OPPARAM where mh_code =?) OUCODE, " + _
                                 " (SELECT OUC_DESC FROM OUTLET WHERE OU_CODE = (SELECT OPC_OUCODE FROM VW_OPPARAM WHERE MH_CODE =?) ) OUTLET , " + _
                                 " '' AS INSURANCECODE, '' AS POCODE, '' AS TPCODE, '' AS AMOUNTSANCTIONED, " + _
                                 " OPBILLMAST.OP_NO AS OPNO,OPBILLMAST.OPD_DATE AS OPDATE, " + _
                                 "Opbillmast.Opn_Netamt + Nvl(Opbillmast.Opn_Tottax,0) + Nvl(OPBILLMAST.OPN_TOTCESS,0)  " + _
                                 " - nvl(( select sum( nvl(Opbillrefundmast.RON_NETAMT,0) + nvl(Opbillrefundmast.RON_TOTTAX,0) ) " + _
                                 "   From Opbillrefundmast Where Opbillrefundmast.Roc_Cacr='R' And Nvl(Opbillrefundmast.Roc_Cancel,'N') ='N'" + _
                                 " And Opbillrefundmast.Opc_Slno = Opbillmast.Opc_Slno ),0) " + _
                                 " As Netamount,  " + _
                                 "'OP' As Bill,'N' As Con,Opbillmast.Opc_Slno," + _
                                 "Rpn_Ptpayable - Nvl((Select Sum(Nvl(RON_PTPAYABLE,0)) From Opbillrefundmast " + _
                                 " Where Opbillrefundmast.Roc_Cacr='R' And Nvl(Opbillrefundmast.Roc_Cancel,'N') ='N' " + _
                                 " And Opbillrefundmast.Opc_Slno = Opbillmast.Opc_Slno ),0) As Rpn_Ptpayable, " + _
                                 "  NVL(OPBILLMAST.OPN_COPAYDED_CREDIT,0) - NVL((SELECT SUM(NVL(RON_COPAYDED_CREDIT,0)) " + _
                                 " FROM OPBILLREFUNDMAST WHERE OPBILLREFUNDMAST.ROC_CACR='R' AND NVL(OPBILLREFUNDMAST.ROC_CANCEL,'N') ='N' " + _
                                 " AND OPBILLREFUNDMAST.OPC_SLNO = OPBILLMAST.OPC_SLNO ),0) AS CREDITAMOUNT"
            ' Binds this branch's OUCODE and OUTLET marks. In the text they follow all the first
            ' branch's marks, which are already added, so the bind order stays aligned.
            OleDbCmd.Parameters.AddWithValue("?", If(HoCode, ""))
            OleDbCmd.Parameters.AddWithValue("?", If(HoCode, ""))
            ' For top-up rows INSURANCECLAIM comes from OPC_TOPUPCLAIM; the first branch puts an
            ' empty string in this slot.
            strQuery = strQuery + " ,VISITKEY.VSD_DATE AS VISITDATE,OPBILLMAST.OPC_TOPUPCLAIM AS INSURANCECLAIM " + _
                                  " ,'' As INSURANCE,(SELECT InitCap(DOC_NAME) Doctor FROM DOCTOR WHERE DO_CODE = OPBILLMAST.DO_CODE) Doctor,'' As  TPA " + _
                                  " ,'' IPNO,OPBILLMAST.MH_CODE,'Y' TOPUP ,initcap(Customer.cuc_name) As Customer,Customer.cu_code As CUCODE"


            strQuery = strQuery + " FROM PATIENT,OPBILLMAST,Customer,VISITKEY "
            strQuery = strQuery + " ,INS_CLAIMSTATUS"
            strQuery = strQuery + " ,Ins_CheckedBill "

            If SearchMode = "BC" Then
            ElseIf SearchMode = "BP" Then
            End If
            strQuery = strQuery + "where OPBILLMAST.PT_NO  = Patient.PT_NO  "
            strQuery = strQuery + "and  visitkey.VSC_SLNO      =    opbillmast.OP_VISTNO "
            If sqlhoSLno = "Y" Then
                strQuery = strQuery + "      AND OPBILLMAST.MH_CODE=? "
                OleDbCmd.Parameters.AddWithValue("?", HttpContext.Current.Session("HoCode").ToString.Trim)
            End If
            If CustomerCode <> "" Then
                ' Top-up rows are matched on the co-pay customer, OPC_COPAYDED_CUCODE. CUSTOMER is
                ' still joined on the primary cu_code below, so Customer and CUCODE show the
                ' primary customer.
                strQuery = strQuery + " AND opbillmast.OPC_COPAYDED_CUCODE =? "
                OleDbCmd.Parameters.AddWithValue("?", CustomerCode)
            End If
            If cust_code <> "" Then
                strQuery = strQuery + " AND opbillmast.OPC_COPAYDED_CUCODE =? "
                OleDbCmd.Parameters.AddWithValue("?", cust_code)
            End If
            strQuery = strQuery + " AND opbillmast.cu_code =customer.cu_code "

            If SearchMode <> "BP" Then
                ' Outside BP, top-up rows qualify on their co-pay credit being above zero rather
                ' than on the primary credit.
                strQuery = strQuery + "  and opbillmast.OPC_CACR   = 'R'  and nvl(OPN_CANCEL,'N')='N' and  nvl(OPN_COPAYDED_CREDIT,0) > 0 "
            End If
            strQuery = strQuery + "   AND INS_CLAIMSTATUS.INS_MAINSLNO=opbillmast.OPC_SLNO  "
            strQuery = strQuery + " and   Ins_CheckedBill.BILLNO      =    opbillmast.OP_NO AND Ins_CheckedBill.MODULESLNO=opbillmast.OPC_SLNO AND Ins_CheckedBill.Ins_Check in('S','F') "


            If SearchMode = "BC" Then
            ElseIf SearchMode = "BP" Then
                ' In BP, top-up branches keep only claim rows flagged INC_TOPBILL 'Y'.
                strQuery = strQuery + "   AND INS_CLAIMSTATUS.INC_TOPBILL= 'Y' "
            End If

            If PatientID.Trim.Length > 0 Then
                strQuery = strQuery + "and Patient.PT_NO like  '%' || ? || '%' "
                OleDbCmd.Parameters.AddWithValue("?", PatientID.Trim())
            End If
            If PatientName.Trim.Length > 0 Then
                strQuery = strQuery + "and UPPER(Patient.PTC_PTNAME) like  '%' || ? || '%' "
                OleDbCmd.Parameters.AddWithValue("?", PatientName.ToUpper().Trim())
            End If
            If BillNo.Trim.Length > 0 Then
                strQuery = strQuery + "and opbillmast.OP_NO = ? "
                OleDbCmd.Parameters.AddWithValue("?", BillNo.Trim())
            End If
            If SerialNo.Trim.Length > 0 Then
                strQuery = strQuery + "and opbillmast.OPC_SLNO = ? "
                OleDbCmd.Parameters.AddWithValue("?", SerialNo.Trim())
            End If
            If Condition.Length > 0 Then
                strQuery = strQuery + "and opbillmast.OPD_DATE between " & Condition & " "
            End If
            If OP = True Then
                strQuery = strQuery + "and 'OP'='OP' "
            Else
                strQuery = strQuery + "and 'OP'='' "
            End If
            strQuery = strQuery + "union all "
            ' Third branch: inpatient discharge bills (module IPC) on primary credit. Patient data
            ' comes from IPADMISS and there is no VISITKEY join, so this branch puts the bill date
            ' in the VISITDATE slot.
            strQuery = strQuery + "select 'IPC' as Module,'IP' as ModuleName,DISBILLMAST.CN_CODE CN_CODE, disbillmast.DMC_SLNO AS Serial, '' As INS_SLNO, disbillmast.PT_NO,'' As INS_POLICYNO ,ipadmiss.sa_code,Initcap(ipadmiss.PTC_PTNAME),'', "
            ' Inpatient DUEAMOUNT adds the credit sales tax to DMN_CREDIT before deducting
            ' collections, matched by serial with MODULES 'IPC'. For example, credit 4000 plus tax
            ' credit 200, less collections 3000 and TDS 100 with no discount or dispute, leaves
            ' 1100 due.
            strQuery = strQuery + " (disbillmast.DMN_CREDIT + disbillmast.DMN_SALESTAXCR )-(select NVL(SUM(RCN_AMOUNT),0) + NVL(SUM(RSN_TDS),0) + NVL(SUM(RDN_DISCOUNT),0) + NVL(SUM(RCN_DISPUT),0)  from RECPCOLLECTIONDETL where moduleslno=disbillmast.DMC_SLNO and modules='IPC' and NVL(RCC_CANCEL,'N')='N') DUEAMOUNT ,(select Max(INS_CLAIMSTATUS.INN_NUMBER)from INS_CLAIMSTATUS where INS_CLAIMSTATUS.INS_MAINSLNO=disbillmast.DMC_SLNO) INN_NUMBER,(Select INS_DESP_STATUS from INS_ECLAIMSUB where INS_ECLAIMSUB.INN_SUBNO in(select MAX(INS_SUBNO)from INS_CLAIMSTATUS where INS_CLAIMSTATUS.INS_MAINSLNO= disbillmast.DMC_SLNO)) Mailstatus,INS_CLAIMSTATUS.INS_SLNO as Checkno, (Select Max(INS_CHECKEDBILL.INN_VERIFYCOUNT) from INS_CHECKEDBILL where Ins_CheckedBill.MODULESLNO=disbillmast.DMC_SLNO) verifynum, "

            ' With the central flag Y, the outlet code is read from HoCode's IPPARAM row, and both
            ' marks are bound right after their text. Otherwise IPPARAM is read unfiltered; as a
            ' scalar subquery it must yield at most one row, or Oracle rejects the whole
            ' statement.
            If sqlhoSLno = "Y" Then
                strQuery = strQuery + "                 (select ou_code from IPPARAM  where mh_code =? ) OUCODE, "
                OleDbCmd.Parameters.AddWithValue("?", If(HoCode, ""))
                strQuery = strQuery + " (select OUC_DESC from outlet where ou_code in (select ou_code from IPPARAM where mh_code =? ) ) OUTLET , "
                OleDbCmd.Parameters.AddWithValue("?", If(HoCode, ""))
            Else
                strQuery = strQuery + "                 (select ou_code from ipparam) OUCODE, "
                strQuery = strQuery + " (SELECT OUC_DESC FROM OUTLET WHERE OU_CODE = (SELECT OU_CODE FROM IPPARAM ) ) OUTLET , "
            End If
            ' These placeholders fill the INSURANCECODE to AMOUNTSANCTIONED slots. Their aliases
            ' differ from the first branch, but only position counts.
            strQuery = strQuery + " '' As IN_CODE,'' As  PO_CODE,'' As  TP_CODE, '' TOT_AMT_SANCTIONED, "
            ' DM_NO and DMD_DATE land in the OPNO and OPDATE slots.
            strQuery = strQuery + "disbillmast.DM_NO ,disbillmast.DMD_DATE,"
            ' Net amount adds all four tax and cess parts, charged and credited, to DMN_NETAMT and
            ' subtracts live refunds. For example, net 5000 plus tax 100 + 50 and cess 10 + 5
            ' gives 5165; a refund of 300 net plus 15 tax leaves 4850.
            strQuery = strQuery + "Disbillmast.Dmn_Netamt+(Nvl(Dmn_Salestaxch,0)+Nvl(Dmn_Salestaxcr,0)+Nvl(Dmn_Cessch,0)+Nvl(Dmn_Cesscr,0))  " + _
                                 " -   nvl(( select sum( nvl(Iprefundmast.RIN_NETAMT,0) + nvl(Iprefundmast.RIN_TOTTAX,0) ) " + _
                                 "  From Iprefundmast Where Iprefundmast.Ric_Cacr='R' And Nvl(Iprefundmast.Ric_Cancel,'N')='N'  " + _
                                 " And Iprefundmast.Dmc_Slno = Disbillmast.Dmc_Slno),0) Dmn_Netamt, " + _
                                 " 'IP' Bill,'N' Con,Disbillmast.Dmc_Slno," + _
                                 " Disbillmast.DMN_FINALPTPAYABLE  -  Nvl((Select Sum(Nvl(RIN_PTPAYABLE,0)) " + _
                                 " From Iprefundmast Where Iprefundmast.Ric_Cacr='R' And Nvl(Iprefundmast.Ric_Cancel,'N')='N'  " + _
                                 " And Iprefundmast.Dmc_Slno = Disbillmast.Dmc_Slno),0) DMN_PTPAYABLE ,  " + _
                                 "disbillmast.DMN_CREDIT -  " + _
                                 "nvl((select sum(nvl(RIN_CREDIT,0)) from IPREFUNDMAST where IPREFUNDMAST.RIC_CACR='R' and " + _
                                 "nvl(IPREFUNDMAST.RIC_CANCEL,'N')='N' and IPREFUNDMAST.dmc_slno = disbillmast.dmc_slno),0), " + _
                                 "disbillmast.DMD_DATE,disbillmast.dmc_insclaim " + _
                                 " ,'' As  Insurance,(SELECT InitCap(DOC_NAME) Doctor FROM DOCTOR WHERE DO_CODE = DISBILLMAST.DO_CODE) Doctor,'' As TPA " + _
                                 " ,disbillmast.IP_NO IPNO,disbillmast.MH_CODE,'N' TOPUP,initcap(Customer.cuc_name) As Customer,Customer.cu_code As CUCODE " + _
                                 "from ipadmiss,disbillmast,customer "
            strQuery = strQuery + " ,INS_CLAIMSTATUS"
            strQuery = strQuery + " ,Ins_CheckedBill "
            If SearchMode = "BC" Then
            ElseIf SearchMode = "BP" Then
            End If

            strQuery = strQuery + "where disbillmast.PT_NO  = ipadmiss.PT_NO  "
            ' In the inpatient branches the customer filters come before the MH_CODE filter,
            ' unlike the OP branches. Their AddWithValue calls follow the same sequence, so the
            ' bind positions match the text.
            If CustomerCode <> "" Then
                strQuery = strQuery + " AND disbillmast.cu_code =? "
                OleDbCmd.Parameters.AddWithValue("?", CustomerCode)
            End If
            If cust_code <> "" Then
                strQuery = strQuery + " AND disbillmast.cu_code =? "
                OleDbCmd.Parameters.AddWithValue("?", cust_code)
            End If
            strQuery = strQuery + " AND disbillmast.cu_code =customer.cu_code "

            If sqlhoSLno = "Y" Then
                strQuery = strQuery + "    AND disbillmast.MH_CODE=? "
                OleDbCmd.Parameters.AddWithValue("?", HttpContext.Current.Session("HoCode").ToString.Trim)
            End If
            If SearchMode <> "BP" Then
                ' This is the same live-credit rule as the OP branch, read from DMC_CACR,
                ' DMC_CANCEL and DMN_CREDIT, and BP skips it as well.
                strQuery = strQuery + "and disbillmast.DMC_CACR   = 'R'  and nvl(disbillmast.DMC_CANCEL,'N')='N' "
                strQuery = strQuery + " and nvl(disbillmast.DMN_CREDIT,0) > 0 "
            End If
            ' Matching on IP_NO as well as PT_NO ties each bill only to admission rows carrying
            ' its own IP number, not to every admission of the patient.
            strQuery = strQuery + "and disbillmast.IP_NO = ipadmiss.IP_NO "
            strQuery = strQuery + "  AND INS_CLAIMSTATUS.INS_MAINSLNO=disbillmast.DMC_SLNO  "
            strQuery = strQuery + "and   Ins_CheckedBill.BILLNO      =    disbillmast.DM_NO AND Ins_CheckedBill.MODULESLNO=disbillmast.DMC_SLNO AND  Ins_CheckedBill.Ins_Check in('S','F') "

            If SearchMode = "BC" Then
            ElseIf SearchMode = "BP" Then
                strQuery = strQuery + "   AND INS_CLAIMSTATUS.INC_TOPBILL= 'N' "
            End If

            ' Patient ID is matched on the bill's PT_NO, while the name is matched on the
            ' admission record.
            If PatientID.Trim.Length > 0 Then
                strQuery = strQuery + "and disbillmast.PT_NO like  '%' || ? || '%' "
                OleDbCmd.Parameters.AddWithValue("?", PatientID.Trim())
            End If
            If PatientName.Trim.Length > 0 Then
                strQuery = strQuery + "and UPPER(ipadmiss.PTC_PTNAME) like  '%' || ? || '%' "
                OleDbCmd.Parameters.AddWithValue("?", PatientName.ToUpper().Trim())
            End If
            If BillNo.Trim.Length > 0 Then
                strQuery = strQuery + "and disbillmast.DM_NO = ? "
                OleDbCmd.Parameters.AddWithValue("?", BillNo.Trim())
            End If
            If SerialNo.Trim.Length > 0 Then
                strQuery = strQuery + "and disbillmast.DMC_SLNO = ? "
                OleDbCmd.Parameters.AddWithValue("?", SerialNo.Trim())
            End If
            If Condition.Length > 0 Then
                strQuery = strQuery + "and disbillmast.DMD_DATE between " & Condition & " "
            End If
            ' IP False empties all three inpatient branches in the same way.
            If IP = True Then
                strQuery = strQuery + "and 'IP'='IP' "
            Else
                strQuery = strQuery + "and 'IP'='' "
            End If
            strQuery = strQuery + "union all "
            ' Fourth branch: inpatient bills seen through the co-pay deducted credit. Its TOPUP
            ' slot holds 'Y' under the alias TOPU, and its customer code slot carries CUCODEP; the
            ' first branch's names are the ones that apply.
            strQuery = strQuery + "SELECT 'IPC' AS MODULE,'IP' AS MODULENAME,DISBILLMAST.CN_CODE CN_CODE, DISBILLMAST.DMC_SLNO AS SERIAL, '' As INS_SLNO, DISBILLMAST.PT_NO,'' As INS_POLICYNO ,IPADMISS.SA_CODE,Initcap(IPADMISS.PTC_PTNAME),'', "
            ' DUEAMOUNT here starts from the co-pay credit alone, without the credit sales tax
            ' that the primary inpatient branch adds.
            strQuery = strQuery + " nvl(DISBILLMAST.DMN_COPAYDED_CREDIT,0)-(SELECT NVL(SUM(RCN_AMOUNT),0) + NVL(SUM(RSN_TDS),0) + NVL(SUM(RDN_DISCOUNT),0) + NVL(SUM(RCN_DISPUT),0)  FROM RECPCOLLECTIONDETL WHERE MODULESLNO=DISBILLMAST.DMC_SLNO AND MODULES='IPC' AND NVL(RCC_CANCEL,'N')='N') DUEAMOUNT,(select Max(INS_CLAIMSTATUS.INN_NUMBER)from INS_CLAIMSTATUS where INS_CLAIMSTATUS.INS_MAINSLNO=disbillmast.DMC_SLNO) INN_NUMBER ,(Select INS_DESP_STATUS from INS_ECLAIMSUB where INS_ECLAIMSUB.INN_SUBNO in(select MAX(INS_SUBNO)from INS_CLAIMSTATUS where INS_CLAIMSTATUS.INS_MAINSLNO= disbillmast.DMC_SLNO)) Mailstatus,INS_CLAIMSTATUS.INS_SLNO as Checkno,(Select Max(INS_CHECKEDBILL.INN_VERIFYCOUNT) from INS_CHECKEDBILL where  Ins_CheckedBill.MODULESLNO=disbillmast.DMC_SLNO) verifynum, "
            If sqlhoSLno = "Y" Then
                strQuery = strQuery + "                 (select ou_code from IPPARAM where mh_code =? ) OUCODE, "
                OleDbCmd.Parameters.AddWithValue("?", If(HoCode, ""))
                strQuery = strQuery + " (select OUC_DESC from outlet where ou_code in (select ou_code from IPPARAM where mh_code =? ) ) OUTLET , "
                OleDbCmd.Parameters.AddWithValue("?", If(HoCode, ""))

            Else
                strQuery = strQuery + "                 (select ou_code from ipparam) OUCODE, "
                strQuery = strQuery + " (SELECT OUC_DESC FROM OUTLET WHERE OU_CODE = (SELECT OU_CODE FROM IPPARAM ) ) OUTLET , "

            End If
            strQuery = strQuery + "'' AsIN_CODE, '' As PO_CODE, '' As TP_CODE, '' TOT_AMT_SANCTIONED, "
            strQuery = strQuery + "DISBILLMAST.DM_NO ,DISBILLMAST.DMD_DATE, "
            strQuery = strQuery + "Disbillmast.Dmn_Netamt+(Nvl(Dmn_Salestaxch,0)+Nvl(Dmn_Salestaxcr,0)+Nvl(Dmn_Cessch,0)+Nvl(Dmn_Cesscr,0))  " + _
                                  " -   nvl(( select sum( nvl(Iprefundmast.RIN_NETAMT,0) + nvl(Iprefundmast.RIN_TOTTAX,0) ) " + _
                                 "  From Iprefundmast Where Iprefundmast.Ric_Cacr='R' And Nvl(Iprefundmast.Ric_Cancel,'N')='N'  " + _
                                 " And Iprefundmast.Dmc_Slno = Disbillmast.Dmc_Slno),0) Dmn_Netamt, " + _
                                 "'IP' Bill,'N' Con,Disbillmast.Dmc_Slno," + _
                                 " Disbillmast.DMN_FINALPTPAYABLE  -  Nvl((Select Sum(Nvl(RIN_PTPAYABLE,0)) " + _
                                 " From Iprefundmast Where Iprefundmast.Ric_Cacr='R' And Nvl(Iprefundmast.Ric_Cancel,'N')='N'  " + _
                                 " And Iprefundmast.Dmc_Slno = Disbillmast.Dmc_Slno),0) DMN_PTPAYABLE ,  " + _
                                 "DISBILLMAST.DMN_COPAYDED_CREDIT -  " + _
                                 "NVL((SELECT SUM(NVL(RIN_COPAYDED_CREDIT,0)) FROM IPREFUNDMAST WHERE IPREFUNDMAST.RIC_CACR='R' AND " + _
                                 "NVL(IPREFUNDMAST.RIC_CANCEL,'N')='N' AND IPREFUNDMAST.DMC_SLNO = DISBILLMAST.DMC_SLNO),0), " + _
                                 "DISBILLMAST.DMD_DATE,DISBILLMAST.DMC_TOPUPCLAIM DMC_INSCLAIM "
            strQuery = strQuery + " ,'' As INSURANCE,(SELECT InitCap(DOC_NAME) Doctor FROM DOCTOR WHERE DO_CODE = DISBILLMAST.DO_CODE) Doctor,'' As TPA " + _
                                  " ,DISBILLMAST.IP_NO IPNO,DISBILLMAST.MH_CODE,'Y' TOPU,initcap(Customer.cuc_name) As Customer,Customer.cu_code As CUCODEP "

            strQuery = strQuery & "FROM IPADMISS,DISBILLMAST,Customer "

            strQuery = strQuery + " ,INS_CLAIMSTATUS "
            strQuery = strQuery + " ,Ins_CheckedBill "
            If SearchMode = "BC" Then
            ElseIf SearchMode = "BP" Then
            End If
            strQuery = strQuery + "where disbillmast.PT_NO  = ipadmiss.PT_NO  "
            If CustomerCode <> "" Then
                ' Both customer arguments test the co-pay customer DMC_COPAYDED_CUCODE here, while
                ' CUSTOMER is still joined on the bill's primary cu_code.
                strQuery = strQuery + " AND disbillmast.DMC_COPAYDED_CUCODE =? "
                OleDbCmd.Parameters.AddWithValue("?", CustomerCode)
            End If
            If cust_code <> "" Then
                strQuery = strQuery + " AND disbillmast.DMC_COPAYDED_CUCODE =? "
                OleDbCmd.Parameters.AddWithValue("?", cust_code)

            End If
            strQuery = strQuery + " AND disbillmast.cu_code =customer.cu_code "


            If sqlhoSLno = "Y" Then
                strQuery = strQuery + "     AND disbillmast.MH_CODE=? "
                OleDbCmd.Parameters.AddWithValue("?", HttpContext.Current.Session("HoCode").ToString.Trim)
            End If
            If SearchMode <> "BP" Then
                strQuery = strQuery + "and disbillmast.DMC_CACR   = 'R'  and nvl(disbillmast.DMC_CANCEL,'N')='N' "
                ' Outside BP, co-pay credit must be above zero.
                strQuery = strQuery + " and nvl(disbillmast.DMN_COPAYDED_CREDIT,0) > 0 "
            End If
            strQuery = strQuery + "and disbillmast.IP_NO = ipadmiss.IP_NO "
            strQuery = strQuery + "  AND INS_CLAIMSTATUS.INS_MAINSLNO=disbillmast.DMC_SLNO  "
            strQuery = strQuery + "and   Ins_CheckedBill.BILLNO      =    disbillmast.DM_NO AND Ins_CheckedBill.MODULESLNO=disbillmast.DMC_SLNO AND  Ins_CheckedBill.Ins_Check in('S','F') "

            If SearchMode = "BC" Then
            ElseIf SearchMode = "BP" Then
                strQuery = strQuery + "   AND INS_CLAIMSTATUS.INC_TOPBILL= 'Y' "
            End If
            If PatientID.Trim.Length > 0 Then
                strQuery = strQuery + "and disbillmast.PT_NO like  '%' || ? || '%' "
                OleDbCmd.Parameters.AddWithValue("?", PatientID.Trim())
            End If
            If PatientName.Trim.Length > 0 Then
                strQuery = strQuery + "and UPPER(ipadmiss.PTC_PTNAME) like  '%' || ? || '%' "
                OleDbCmd.Parameters.AddWithValue("?", PatientName.ToUpper().Trim())
            End If
            If BillNo.Trim.Length > 0 Then
                strQuery = strQuery + "and disbillmast.DM_NO = ? "
                OleDbCmd.Parameters.AddWithValue("?", BillNo.Trim())
            End If
            If SerialNo.Trim.Length > 0 Then
                strQuery = strQuery + "and disbillmast.DMC_SLNO = ? "
                OleDbCmd.Parameters.AddWithValue("?", SerialNo.Trim())
            End If
            If Condition.Length > 0 Then
                strQuery = strQuery + "and disbillmast.DMD_DATE between " & Condition & " "
            End If
            If IP = True Then
                strQuery = strQuery + "and 'IP'='IP' "
            Else
                strQuery = strQuery + "and 'IP'='' "
            End If
            strQuery = strQuery + "union all "
            ' Fifth branch: inpatient bills whose customer comes through DISBILLPAYEEALLOC, one
            ' row per allocation row of the bill. It takes co-pay figures for DUEAMOUNT and
            ' CREDITAMOUNT and is tagged TOPUP 'N'. In BP it keeps claim rows flagged INC_TOPBILL
            ' 'Y'.
            strQuery = strQuery + "SELECT 'IPC' AS MODULE,'IP' AS MODULENAME,DISBILLMAST.CN_CODE CN_CODE, DISBILLMAST.DMC_SLNO AS SERIAL, '' As INS_SLNO, DISBILLMAST.PT_NO,'' As INS_POLICYNO  ,IPADMISS.SA_CODE,Initcap(IPADMISS.PTC_PTNAME),'', "
            strQuery = strQuery + " nvl(DISBILLMAST.DMN_COPAYDED_CREDIT,0)-(SELECT NVL(SUM(RCN_AMOUNT),0) + NVL(SUM(RSN_TDS),0) + NVL(SUM(RDN_DISCOUNT),0) + NVL(SUM(RCN_DISPUT),0)  FROM RECPCOLLECTIONDETL WHERE MODULESLNO=DISBILLMAST.DMC_SLNO AND MODULES='IPC' AND NVL(RCC_CANCEL,'N')='N') DUEAMOUNT,(select Max(INS_CLAIMSTATUS.INN_NUMBER)from INS_CLAIMSTATUS where INS_CLAIMSTATUS.INS_MAINSLNO=disbillmast.DMC_SLNO) INN_NUMBER ,(Select INS_DESP_STATUS from INS_ECLAIMSUB where INS_ECLAIMSUB.INN_SUBNO in(select MAX(INS_SUBNO)from INS_CLAIMSTATUS where INS_CLAIMSTATUS.INS_MAINSLNO= disbillmast.DMC_SLNO)) Mailstatus,INS_CLAIMSTATUS.INS_SLNO as Checkno,(Select Max(INS_CHECKEDBILL.INN_VERIFYCOUNT) from INS_CHECKEDBILL where  Ins_CheckedBill.MODULESLNO=disbillmast.DMC_SLNO) verifynum, "
            If sqlhoSLno = "Y" Then
                strQuery = strQuery + "                 (select ou_code from IPPARAM where mh_code =? ) OUCODE, "
                OleDbCmd.Parameters.AddWithValue("?", If(HoCode, ""))
                strQuery = strQuery + " (select OUC_DESC from outlet where ou_code in (select ou_code from IPPARAM where mh_code =? ) ) OUTLET , "
                OleDbCmd.Parameters.AddWithValue("?", If(HoCode, ""))

            Else
                strQuery = strQuery + "                 (select ou_code from ipparam) OUCODE, "
                strQuery = strQuery + " (SELECT OUC_DESC FROM OUTLET WHERE OU_CODE = (SELECT OU_CODE FROM IPPARAM ) ) OUTLET , "

            End If
            strQuery = strQuery + "'' AsIN_CODE, '' As PO_CODE, '' As TP_CODE, '' TOT_AMT_SANCTIONED, "
            strQuery = strQuery + "DISBILLMAST.DM_NO ,DISBILLMAST.DMD_DATE, "
            strQuery = strQuery + "Disbillmast.Dmn_Netamt+(Nvl(Dmn_Salestaxch,0)+Nvl(Dmn_Salestaxcr,0)+Nvl(Dmn_Cessch,0)+Nvl(Dmn_Cesscr,0))  " + _
                                  " -   nvl(( select sum( nvl(Iprefundmast.RIN_NETAMT,0) + nvl(Iprefundmast.RIN_TOTTAX,0) ) " + _
                                 "  From Iprefundmast Where Iprefundmast.Ric_Cacr='R' And Nvl(Iprefundmast.Ric_Cancel,'N')='N'  " + _
                                 " And Iprefundmast.Dmc_Slno = Disbillmast.Dmc_Slno),0) Dmn_Netamt, " + _
                                 "'IP' Bill,'N' Con,Disbillmast.Dmc_Slno," + _
                                 " Disbillmast.DMN_FINALPTPAYABLE  -  Nvl((Select Sum(Nvl(RIN_PTPAYABLE,0)) " + _
                                 " From Iprefundmast Where Iprefundmast.Ric_Cacr='R' And Nvl(Iprefundmast.Ric_Cancel,'N')='N'  " + _
                                 " And Iprefundmast.Dmc_Slno = Disbillmast.Dmc_Slno),0) DMN_PTPAYABLE ,  " + _
                                 "DISBILLMAST.DMN_COPAYDED_CREDIT -  " + _
                                 "NVL((SELECT SUM(NVL(RIN_COPAYDED_CREDIT,0)) FROM IPREFUNDMAST WHERE IPREFUNDMAST.RIC_CACR='R' AND " + _
                                 "NVL(IPREFUNDMAST.RIC_CANCEL,'N')='N' AND IPREFUNDMAST.DMC_SLNO = DISBILLMAST.DMC_SLNO),0), " + _
                                 "DISBILLMAST.DMD_DATE,DISBILLMAST.DMC_TOPUPCLAIM DMC_INSCLAIM "
            strQuery = strQuery + " ,'' As INSURANCE,(SELECT InitCap(DOC_NAME) Doctor FROM DOCTOR WHERE DO_CODE = DISBILLMAST.DO_CODE) Doctor,'' As TPA " + _
                                  " ,DISBILLMAST.IP_NO IPNO,DISBILLMAST.MH_CODE,'N' TOPU,initcap(Customer.cuc_name) As Customer,Customer.cu_code As CUCODEP "
            ' CUSTOMER is joined on the allocation's cu_code below, so Customer and CUCODE name
            ' the payee rather than the bill's own customer.
            strQuery = strQuery & "FROM IPADMISS,DISBILLMAST,Customer,disbillpayeealloc, "

            strQuery = strQuery + " INS_CLAIMSTATUS "
            strQuery = strQuery + " ,Ins_CheckedBill "
            If SearchMode = "BC" Then
            ElseIf SearchMode = "BP" Then
            End If
            strQuery = strQuery + "where disbillmast.PT_NO  = ipadmiss.PT_NO  "

            ' In this branch the two customer arguments test different columns: CustomerCode tests
            ' the bill's co-pay customer and cust_code tests the allocation's customer.
            If CustomerCode <> "" Then
                strQuery = strQuery + " AND disbillmast.DMC_COPAYDED_CUCODE =? "
                OleDbCmd.Parameters.AddWithValue("?", CustomerCode)
            End If

            If cust_code <> "" Then
                strQuery = strQuery + " AND disbillpayeealloc.cu_code =? "
                OleDbCmd.Parameters.AddWithValue("?", cust_code)

            End If
            strQuery = strQuery + " AND disbillpayeealloc.cu_code             =customer.cu_code "

            If sqlhoSLno = "Y" Then
                strQuery = strQuery + "     AND disbillmast.MH_CODE=? "
                OleDbCmd.Parameters.AddWithValue("?", HttpContext.Current.Session("HoCode").ToString.Trim)
            End If
            If SearchMode <> "BP" Then
                strQuery = strQuery + "and disbillmast.DMC_CACR   = 'R'  and nvl(disbillmast.DMC_CANCEL,'N')='N' "
                ' The live-credit test reads DMN_CREDIT, while DUEAMOUNT above reads the co-pay
                ' credit. A bill must pass both checks.
                strQuery = strQuery + " and nvl(disbillmast.DMN_CREDIT,0) > 0 "
            End If
            ' Ties each allocation row to its own bill; without this condition every allocation
            ' row would pair with every bill.
            strQuery = strQuery + "   and disbillmast.dmc_slno=disbillpayeealloc.dmc_slno"
            strQuery = strQuery + " and disbillmast.IP_NO = ipadmiss.IP_NO "
            strQuery = strQuery + "  AND INS_CLAIMSTATUS.INS_MAINSLNO=disbillmast.DMC_SLNO  "
            strQuery = strQuery + "and   Ins_CheckedBill.BILLNO      =    disbillmast.DM_NO AND Ins_CheckedBill.MODULESLNO=disbillmast.DMC_SLNO AND  Ins_CheckedBill.Ins_Check in('S','F') "

            If SearchMode = "BC" Then
            ElseIf SearchMode = "BP" Then
                strQuery = strQuery + "   AND INS_CLAIMSTATUS.INC_TOPBILL= 'Y' "
            End If
            If PatientID.Trim.Length > 0 Then
                strQuery = strQuery + "and disbillmast.PT_NO like  '%' || ? || '%' "
                OleDbCmd.Parameters.AddWithValue("?", PatientID.Trim())
            End If
            If PatientName.Trim.Length > 0 Then
                strQuery = strQuery + "and UPPER(ipadmiss.PTC_PTNAME) like  '%' || ? || '%' "
                OleDbCmd.Parameters.AddWithValue("?", PatientName.ToUpper().Trim())
            End If
            If BillNo.Trim.Length > 0 Then
                strQuery = strQuery + "and disbillmast.DM_NO = ? "
                OleDbCmd.Parameters.AddWithValue("?", BillNo.Trim())
            End If
            If SerialNo.Trim.Length > 0 Then
                strQuery = strQuery + "and disbillmast.DMC_SLNO = ? "
                OleDbCmd.Parameters.AddWithValue("?", SerialNo.Trim())
            End If
            If Condition.Length > 0 Then
                strQuery = strQuery + "and disbillmast.DMD_DATE between " & Condition & " "
            End If
            If IP = True Then
                strQuery = strQuery + "and 'IP'='IP' "
            Else
                strQuery = strQuery + "and 'IP'='' "
            End If
            strQuery = strQuery + "union all "
            ' Sixth branch: pharmacy bills (module PBL). Patient ID and name come from the bill
            ' itself, PATIENTNAME is upper-cased rather than initial-capped, CN_CODE comes from
            ' PC_CNTRCODE, and IPNO carries the bill's IP number.
            strQuery = strQuery + "select 'PBL' as Module,'Pharmacy' as ModuleName,PBILLMAST.PC_CNTRCODE CN_CODE, pbillmast.BMC_SLNO AS Serial, '' As INS_SLNO, pbillmast.PT_NO,'' As INS_POLICYNO,pbillmast.sa_code,UPPER(pbillmast.HOC_PTNAME),'', "
            ' Pharmacy DUEAMOUNT adds credit tax and cess to the credit and also deducts the
            ' collected pharmacy tax and cess. For example, 500 + 25 + 5 = 530; collections 400,
            ' pharmacy tax 20 and cess 5, with no TDS, discount or dispute, leave 105 due.
            strQuery = strQuery + " (pbillmast.BMN_CREDIT+ nvl(pbillmast.BMN_SALETAXCR,0)+nvl(pbillmast.BMN_CESSCR,0))-(select NVL(SUM(RCN_AMOUNT),0) + NVL(SUM(RSN_TDS),0) + NVL(SUM(RDN_DISCOUNT),0) + NVL(SUM(RCN_DISPUT),0) + NVL(SUM(RSN_PHSALETAX),0) + NVL(SUM(RSN_PHCESS),0)  from RECPCOLLECTIONDETL where moduleslno=pbillmast.BMC_SLNO and modules='PBL' and NVL(RCC_CANCEL,'N')='N') DUEAMOUNT ,(select Max(INS_CLAIMSTATUS.INN_NUMBER)from INS_CLAIMSTATUS where INS_CLAIMSTATUS.INS_MAINSLNO=pbillmast.BMC_SLNO) INN_NUMBER,(Select INS_DESP_STATUS from INS_ECLAIMSUB where INS_ECLAIMSUB.INN_SUBNO in(select MAX(INS_SUBNO)from INS_CLAIMSTATUS where INS_CLAIMSTATUS.INS_MAINSLNO= pbillmast.BMC_SLNO)) Mailstatus,INS_CLAIMSTATUS.INS_SLNO as Checkno, (Select Max(INS_CHECKEDBILL.INN_VERIFYCOUNT) from INS_CHECKEDBILL where  Ins_CheckedBill.MODULESLNO=pbillmast.BMC_SLNO) verifynum, "
            ' The outlet comes from the bill's own OU_CODE, so the pharmacy and billing branches
            ' bind no HoCode values.
            strQuery = strQuery + "                  PBILLMAST.ou_code OUCODE, "
            strQuery = strQuery + " (select OUC_DESC from outlet where ou_code=PBILLMAST.OU_CODE) OUTLET , "
            strQuery = strQuery + "'' As IN_CODE,'' As  PO_CODE,'' As  TP_CODE, '' TOT_AMT_SANCTIONED, "
            strQuery = strQuery + "pbillmast.BM_NO ,pbillmast.BMD_DATE,"
            ' Net adds the four tax and cess parts and subtracts live returns from MRETMAST with
            ' their tax and cess. For example, net 800 plus 40 in tax and cess, less returns of
            ' 100 net and 5 tax, gives 735. The credit slot applies the same idea to credit plus
            ' credit tax and cess.
            strQuery = strQuery + " pbillmast.BMN_NETAMT+ (nvl(BMN_SALETAXCH,0)+nvl(BMN_SALETAXCR,0)+nvl(BMN_CESSCH,0)+nvl(BMN_CESSCR,0))    " + _
                                  " - nvl((select sum( nvl(mretmast.MRN_NETAMT,0) + nvl(mretmast.MRN_SALETAXCH,0) + nvl(MRETMAST.MRN_CESSCR,0)        " + _
                                  " + nvl(mretmast.MRN_SALETAXCR,0) + nvl(mretmast.MRN_CESSCH,0) )    from mretmast where mretmast.MRC_CACR ='R' and nvl(mretmast.MRC_CANCEL,'N')='N'         " + _
                                  "  and mretmast.bmc_slno = pbillmast.bmc_slno ),0) BMN_NETAMT ,       " + _
                                  "'PH' bill,'N' con,pbillmast.BMC_SLNO," + _
                                  " pbillmast.RPN_FINALPTPAYABLE - nvl((select sum( nvl(mretmast.RPN_FINALRTPTPAYABLE,0) )  " + _
                                  "  from mretmast where mretmast.MRC_CACR ='R' and nvl(mretmast.MRC_CANCEL,'N')='N'        " + _
                                  "  and mretmast.bmc_slno = pbillmast.bmc_slno ),0) ,       " + _
                                  "  (pbillmast.BMN_CREDIT+ nvl(pbillmast.BMN_SALETAXCR,0)+nvl(pbillmast.BMN_CESSCR,0)) -       " + _
                                  "  nvl((select sum(nvl(BMN_RTCREDIT,0)   + nvl(MRETMAST.MRN_CESSCR,0) + nvl(mretmast.MRN_SALETAXCR,0)   )           " + _
                                  "   from mretmast where mretmast.MRC_CACR ='R' and nvl(mretmast.MRC_CANCEL,'N')='N'       " + _
                                  "     and mretmast.bmc_slno = pbillmast.bmc_slno ),0) ,    " + _
                                  " pbillmast.BMD_DATE,pbillmast.bmc_insclame "
            strQuery = strQuery + " ,'' As Insurance,(SELECT InitCap(DOC_NAME) Doctor FROM DOCTOR WHERE DO_CODE = PBILLMAST.DO_CODE) Doctor,'' As  TPA " + _
                                  " ,pbillmast.IP_NO IPNO,pbillmast.MH_CODE,'N' TOPUP,initcap(Customer.cuc_name) As Customer,Customer.cu_code As CUCODE  "
            strQuery = strQuery & "from pbillmast,Customer,patient "


            strQuery = strQuery + " ,INS_CLAIMSTATUS "
            strQuery = strQuery + " ,Ins_CheckedBill "
            If SearchMode = "BC" Then
            ElseIf SearchMode = "BP" Then
            End If

            strQuery = strQuery + "where  "
            strQuery = strQuery + "patient.pt_no = pbillmast.pt_no  "
            If SearchMode <> "BP" Then
                strQuery = strQuery + " and nvl(pbillmast.BMN_CREDIT,0) > 0 "
                ' Outside BP, a pharmacy bill also needs BMC_CLAIM 'S'. A NULL claim flag is read
                ' as '0' and fails.
                strQuery = strQuery + " and pbillmast.BMC_CACR   = 'R' and nvl(pbillmast.BMC_CANCEL,'N')='N' and nvl(BMC_CLAIM,'0')='S'  "
            End If
            strQuery = strQuery + "  AND INS_CLAIMSTATUS.INS_MAINSLNO=pbillmast.BMC_SLNO  "
            strQuery = strQuery + "and   Ins_CheckedBill.BILLNO      =    pbillmast.BM_NO AND Ins_CheckedBill.MODULESLNO=pbillmast.BMC_SLNO AND  Ins_CheckedBill.Ins_Check in('S','F') "
            ' Here MH_CODE follows the claim joins and the customer filters come last; values are
            ' bound in that same order.
            If sqlhoSLno = "Y" Then
                strQuery = strQuery + "     AND pbillmast.MH_CODE=? "
                OleDbCmd.Parameters.AddWithValue("?", HttpContext.Current.Session("HoCode").ToString.Trim)
            End If
            If SearchMode = "BC" Then
            ElseIf SearchMode = "BP" Then
                strQuery = strQuery + "   AND INS_CLAIMSTATUS.INC_TOPBILL= 'N' "
            End If

            If PatientID.Trim.Length > 0 Then
                strQuery = strQuery + "and pbillmast.PT_NO like  '%' || ? || '%' "
                OleDbCmd.Parameters.AddWithValue("?", PatientID.Trim())
            End If
            If PatientName.Trim.Length > 0 Then
                strQuery = strQuery + "and UPPER(pbillmast.HOC_PTNAME) like  '%' || ? || '%' "
                OleDbCmd.Parameters.AddWithValue("?", PatientName.ToUpper().Trim())
            End If
            If BillNo.Trim.Length > 0 Then
                strQuery = strQuery + "and pbillmast.BM_NO = ? "
                OleDbCmd.Parameters.AddWithValue("?", BillNo.Trim())
            End If
            If SerialNo.Trim.Length > 0 Then
                strQuery = strQuery + "and pbillmast.BMC_SLNO = ? "
                OleDbCmd.Parameters.AddWithValue("?", SerialNo.Trim())
            End If
            If Condition.Length > 0 Then
                strQuery = strQuery + "and pbillmast.BMD_DATE between " & Condition & " "
            End If
            ' Pharmacy False empties both pharmacy branches.
            If Pharmacy = True Then
                strQuery = strQuery + "and 'PH'='PH' "
            Else
                strQuery = strQuery + "and 'PH'='' "
            End If

            ' The customer filters close the pharmacy branch, after the module switch, so their
            ' values are bound last for this branch.
            If CustomerCode <> "" Then
                strQuery = strQuery + " AND pbillmast.cu_code =? "
                OleDbCmd.Parameters.AddWithValue("?", CustomerCode)
            End If
            If cust_code <> "" Then
                strQuery = strQuery + " AND pbillmast.cu_code =? "
                OleDbCmd.Parameters.AddWithValue("?", cust_code)
            End If
            strQuery = strQuery + " AND pbillmast.cu_code =customer.cu_code "
            strQuery = strQuery + "union all "
            ' Seventh branch: pharmacy bills through the co-pay deducted credit, tagged TOPUP 'Y',
            ' with INSURANCECLAIM taken from BMC_TOPUPCLAIM. Unlike the other top-up branches, its
            ' customer filters still test the primary cu_code.
            strQuery = strQuery + "select 'PBL' as Module,'Pharmacy' as ModuleName,PBILLMAST.PC_CNTRCODE CN_CODE, pbillmast.BMC_SLNO AS Serial, '' As INS_SLNO, pbillmast.PT_NO,'' As INS_POLICYNO  ,pbillmast.sa_code,UPPER(pbillmast.HOC_PTNAME),'', "
            ' DUEAMOUNT starts from BMN_COPAYDED_CREDIT without NVL. A NULL co-pay credit
            ' therefore gives NULL, and the outer DUEAMOUNT>0 drops the row.
            strQuery = strQuery + " pbillmast.BMN_COPAYDED_CREDIT-(select NVL(SUM(RCN_AMOUNT),0) + NVL(SUM(RSN_TDS),0) + NVL(SUM(RDN_DISCOUNT),0) + NVL(SUM(RCN_DISPUT),0) + NVL(SUM(RSN_PHSALETAX),0) + NVL(SUM(RSN_PHCESS),0) from RECPCOLLECTIONDETL where moduleslno=pbillmast.BMC_SLNO and modules='PBL' and NVL(RCC_CANCEL,'N')='N') DUEAMOUNT ,(select Max(INS_CLAIMSTATUS.INN_NUMBER)from INS_CLAIMSTATUS where INS_CLAIMSTATUS.INS_MAINSLNO=pbillmast.BMC_SLNO) INN_NUMBER,(Select INS_DESP_STATUS from INS_ECLAIMSUB where INS_ECLAIMSUB.INN_SUBNO in(select MAX(INS_SUBNO)from INS_CLAIMSTATUS where INS_CLAIMSTATUS.INS_MAINSLNO= pbillmast.BMC_SLNO)) Mailstatus,INS_CLAIMSTATUS.INS_SLNO as Checkno,(Select Max(INS_CHECKEDBILL.INN_VERIFYCOUNT) from INS_CHECKEDBILL where Ins_CheckedBill.MODULESLNO=pbillmast.BMC_SLNO) verifynum, "
            strQuery = strQuery + "                  PBILLMAST.ou_code OUCODE, "
            strQuery = strQuery + " (select OUC_DESC from outlet where ou_code=PBILLMAST.OU_CODE) OUTLET , "
            strQuery = strQuery + "'' As IN_CODE, '' As PO_CODE, '' As TP_CODE, '' TOT_AMT_SANCTIONED, "
            strQuery = strQuery + " pbillmast.BM_NO ,pbillmast.BMD_DATE, "
            ' NETAMOUNT, patient payable and credit amount are the same primary-bill figures as in
            ' the sixth branch; only DUEAMOUNT, TOPUP and INSURANCECLAIM differ.
            strQuery = strQuery + " pbillmast.BMN_NETAMT+ (nvl(BMN_SALETAXCH,0)+nvl(BMN_SALETAXCR,0)+nvl(BMN_CESSCH,0)+nvl(BMN_CESSCR,0))    " + _
                                  " - nvl((select sum( nvl(mretmast.MRN_NETAMT,0) + nvl(mretmast.MRN_SALETAXCH,0) + nvl(MRETMAST.MRN_CESSCR,0)        " + _
                                  " + nvl(mretmast.MRN_SALETAXCR,0) + nvl(mretmast.MRN_CESSCH,0) )    from mretmast where mretmast.MRC_CACR ='R' and nvl(mretmast.MRC_CANCEL,'N')='N'         " + _
                                  "  and mretmast.bmc_slno = pbillmast.bmc_slno ),0) BMN_NETAMT ,       " + _
                                  "'PH' bill,'N' con,pbillmast.BMC_SLNO," + _
                                  " pbillmast.RPN_FINALPTPAYABLE - nvl((select sum( nvl(mretmast.RPN_FINALRTPTPAYABLE,0) )  " + _
                                  "  from mretmast where mretmast.MRC_CACR ='R' and nvl(mretmast.MRC_CANCEL,'N')='N'        " + _
                                  "  and mretmast.bmc_slno = pbillmast.bmc_slno ),0) ,       " + _
                                  "  (pbillmast.BMN_CREDIT+ nvl(pbillmast.BMN_SALETAXCR,0)+nvl(pbillmast.BMN_CESSCR,0)) -       " + _
                                  "  nvl((select sum(nvl(BMN_RTCREDIT,0)   + nvl(MRETMAST.MRN_CESSCR,0) + nvl(mretmast.MRN_SALETAXCR,0)   )           " + _
                                  "   from mretmast where mretmast.MRC_CACR ='R' and nvl(mretmast.MRC_CANCEL,'N')='N'       " + _
                                  "     and mretmast.bmc_slno = pbillmast.bmc_slno ),0) ,    " + _
                                  " pbillmast.BMD_DATE,pbillmast.BMC_TOPUPCLAIM "
            strQuery = strQuery + " ,'' As Insurance,(SELECT InitCap(DOC_NAME) Doctor FROM DOCTOR WHERE DO_CODE = PBILLMAST.DO_CODE) Doctor,'' As TPA " + _
                                  " ,pbillmast.IP_NO IPNO,pbillmast.MH_CODE,'Y' TOPUP,initcap(Customer.cuc_name) As Customer,Customer.cu_code As CUCODE  "
            strQuery = strQuery & "from pbillmast,Customer,patient "


            strQuery = strQuery + " ,INS_CLAIMSTATUS"
            strQuery = strQuery + " ,Ins_CheckedBill "
            If SearchMode = "BC" Then
            ElseIf SearchMode = "BP" Then
            End If
            strQuery = strQuery + "where  patient.pt_no=pbillmast.pt_no "

            If SearchMode <> "BP" Then
                strQuery = strQuery + " and nvl(pbillmast.BMN_COPAYDED_CREDIT,0) > 0 "
                ' Outside BP, the co-pay credit must exceed zero and BMC_TOPUPCLAIM must be 'S',
                ' with NULL read as '0'.
                strQuery = strQuery + " and pbillmast.BMC_CACR   = 'R' and nvl(pbillmast.BMC_CANCEL,'N')='N' and nvl(BMC_TOPUPCLAIM,'0')='S'  "
            End If
            strQuery = strQuery + " AND INS_CLAIMSTATUS.INS_MAINSLNO=pbillmast.BMC_SLNO  "
            strQuery = strQuery + "and   Ins_CheckedBill.BILLNO      =    pbillmast.BM_NO AND Ins_CheckedBill.MODULESLNO=pbillmast.BMC_SLNO AND  Ins_CheckedBill.Ins_Check in('S','F') "
            If sqlhoSLno = "Y" Then
                strQuery = strQuery + "      AND pbillmast.MH_CODE=? "
                OleDbCmd.Parameters.AddWithValue("?", HttpContext.Current.Session("HoCode").ToString.Trim)
            End If
            If SearchMode = "BC" Then
            ElseIf SearchMode = "BP" Then
                strQuery = strQuery + "   AND INS_CLAIMSTATUS.INC_TOPBILL= 'Y' "
            End If
            If PatientID.Trim.Length > 0 Then
                strQuery = strQuery + "and pbillmast.PT_NO like  '%' || ? || '%' "
                OleDbCmd.Parameters.AddWithValue("?", PatientID.Trim())
            End If
            If PatientName.Trim.Length > 0 Then
                strQuery = strQuery + "and UPPER(pbillmast.HOC_PTNAME) like  '%' || ? || '%' "
                OleDbCmd.Parameters.AddWithValue("?", PatientName.ToUpper().Trim())
            End If
            If BillNo.Trim.Length > 0 Then
                strQuery = strQuery + "and pbillmast.BM_NO = ? "
                OleDbCmd.Parameters.AddWithValue("?", BillNo.Trim())
            End If
            If SerialNo.Trim.Length > 0 Then
                strQuery = strQuery + "and pbillmast.BMC_SLNO = ? "
                OleDbCmd.Parameters.AddWithValue("?", SerialNo.Trim())
            End If
            If Condition.Length > 0 Then
                strQuery = strQuery + "and pbillmast.BMD_DATE between " & Condition & " "
            End If
            If Pharmacy = True Then
                strQuery = strQuery + "and 'PH'='PH' "
            Else
                strQuery = strQuery + "and 'PH'='' "
            End If

            If CustomerCode <> "" Then
                strQuery = strQuery + " AND pbillmast.cu_code =? "
                OleDbCmd.Parameters.AddWithValue("?", CustomerCode)
            End If

            If cust_code <> "" Then
                strQuery = strQuery + " AND pbillmast.cu_code =? "
                OleDbCmd.Parameters.AddWithValue("?", cust_code)

            End If
            strQuery = strQuery + " AND pbillmast.cu_code =customer.cu_code "
            strQuery = strQuery + "union all "
            ' Eighth branch: general bills from BILLMAST (module BIL), with the patient name taken
            ' from the bill's own PTC_NAME.
            strQuery = strQuery + "select 'BIL' as Module,'Billing' as ModuleName,BILLMAST.CN_CODE CN_CODE, billmast.BMC_SLNO AS Serial, '' As INS_SLNO, billmast.PT_NO,'' As INS_POLICYNO  ,billmast.sa_code,Initcap(billmast.PTC_NAME) ,'', "
            ' DUEAMOUNT here is the plain credit minus live collections recorded under module BIL.
            strQuery = strQuery + " billmast.BMN_CREDIT-(select NVL(SUM(RCN_AMOUNT),0) + NVL(SUM(RSN_TDS),0) + NVL(SUM(RDN_DISCOUNT),0) + NVL(SUM(RCN_DISPUT),0)  from RECPCOLLECTIONDETL where moduleslno=billmast.BMC_SLNO and modules='BIL' and NVL(RCC_CANCEL,'N')='N') DUEAMOUNT ,(select Max(INS_CLAIMSTATUS.INN_NUMBER)from INS_CLAIMSTATUS where INS_CLAIMSTATUS.INS_MAINSLNO=billmast.BMC_SLNO) INN_NUMBER,(Select INS_DESP_STATUS from INS_ECLAIMSUB where INS_ECLAIMSUB.INN_SUBNO in(select MAX(INS_SUBNO)from INS_CLAIMSTATUS where INS_CLAIMSTATUS.INS_MAINSLNO= billmast.BMC_SLNO)) Mailstatus,INS_CLAIMSTATUS.INS_SLNO as Checkno,(Select Max(INS_CHECKEDBILL.INN_VERIFYCOUNT) from INS_CHECKEDBILL where Ins_CheckedBill.MODULESLNO=billmast.BMC_SLNO) verifynum, "
            strQuery = strQuery + "                  BILLMAST.ou_code OUCODE, "
            strQuery = strQuery + " (select OUC_DESC from outlet where ou_code=BILLMAST.OU_CODE) OUTLET , "
            strQuery = strQuery + "'' As IN_CODE,'' As  PO_CODE,'' As  TP_CODE, '' TOT_AMT_SANCTIONED, "
            strQuery = strQuery + "billmast.BM_NO ,billmast.BMD_DATE, "
            ' Net adds tax and cess and subtracts the net, tax and cess of live refunds. For
            ' example, net 1000 plus tax 50 and cess 10, less a refund of 100 + 5 + 1, gives 954.
            ' The alias vv sits in the CREDITAMOUNT slot and renames nothing.
            strQuery = strQuery + " Nvl(billmast.BMN_NETAMT,0)+ Nvl(billmast.Bmn_Tottax,0) + Nvl(billmast.BMN_TOTCESS,0)             " + _
                                  " - nvl(( select sum( nvl(REFUNDBILLMAST.RFN_NETAMT,0) + nvl(RFN_TOTTAX,0) + nvl(RFN_TOTCESS,0) )             " + _
                                  " from REFUNDBILLMAST where REFUNDBILLMAST.RFC_CACR='R' and nvl(REFUNDBILLMAST.RFC_CANCEL,'N')='N' " + _
                                  " and REFUNDBILLMAST.bmc_slno=billmast.bmc_slno),0) ,                                              " + _
                                  "  'BL' bill,'N' con,  " + _
                                  "  billmast.BMC_SLNO,billmast.RPN_PTPAYABLE  " + _
                                  "  - nvl((select sum(nvl(RPN_RTPTPAYABLE,0))  " + _
                                  "  from REFUNDBILLMAST where REFUNDBILLMAST.RFC_CACR='R' and nvl(REFUNDBILLMAST.RFC_CANCEL,'N')='N'  " + _
                                  "  and REFUNDBILLMAST.bmc_slno=billmast.bmc_slno),0) RPN_PTPAYABLE, " + _
                                  "billmast.BMN_CREDIT - nvl((select sum(nvl(BMN_RTCREDIT,0))   from REFUNDBILLMAST " + _
                                  "where REFUNDBILLMAST.RFC_CACR='R' and nvl(REFUNDBILLMAST.RFC_CANCEL,'N')='N' and REFUNDBILLMAST.bmc_slno=billmast.bmc_slno),0) vv, " + _
                                  "billmast.BMD_DATE,billmast.bic_insclame "
            strQuery = strQuery + " ,'' As Insurance,(SELECT InitCap(DOC_NAME) Doctor FROM DOCTOR WHERE DO_CODE = BILLMAST.DO_CODE) Doctor,'' As  TPA " + _
                                  " ,billmast.IP_NO IPNO,billmast.MH_CODE,'N' TOPUP,initcap(Customer.cuc_name) As Customer,Customer.cu_code As CUCODE  "
            strQuery = strQuery & "from billmast,customer,patient "

            strQuery = strQuery + " ,INS_CLAIMSTATUS "
            strQuery = strQuery + " ,Ins_CheckedBill "
            If SearchMode = "BC" Then
            ElseIf SearchMode = "BP" Then
            End If
            strQuery = strQuery + "where patient.PT_NO  = billmast.PT_NO "

            If SearchMode <> "BP" Then
                strQuery = strQuery + "and nvl(billmast.BMN_CREDIT,0) > 0 "
                ' Outside BP, a general bill needs BIC_CLAIM 'S' (NULL is read as 'N') together
                ' with live credit.
                strQuery = strQuery + "   AND NVL(BIC_CLAIM,'N')    ='S' "
                strQuery = strQuery + "and billmast.BMC_CACR   = 'R' and nvl(billmast.BMC_CANCEL,'N')='N'   "
            End If
            If sqlhoSLno = "Y" Then
                strQuery = strQuery + "    AND billmast.MH_CODE=? "
                OleDbCmd.Parameters.AddWithValue("?", HttpContext.Current.Session("HoCode").ToString.Trim)
            End If
            strQuery = strQuery + "  AND INS_CLAIMSTATUS.INS_MAINSLNO=billmast.BMC_SLNO  "
            strQuery = strQuery + "and   Ins_CheckedBill.BILLNO      =    billmast.BM_NO AND Ins_CheckedBill.MODULESLNO=billmast.BMC_SLNO AND  Ins_CheckedBill.Ins_Check in('S','F') "

            If SearchMode = "BC" Then
            ElseIf SearchMode = "BP" Then
                strQuery = strQuery + "   AND INS_CLAIMSTATUS.INC_TOPBILL= 'N' "
            End If
            If PatientID.Trim.Length > 0 Then
                strQuery = strQuery + "and billmast.PT_NO like  '%' || ? || '%' "
                OleDbCmd.Parameters.AddWithValue("?", PatientID.Trim())
            End If
            If PatientName.Trim.Length > 0 Then
                strQuery = strQuery + "and UPPER(billmast.PTC_NAME) like  '%' || ? || '%' "
                OleDbCmd.Parameters.AddWithValue("?", PatientName.ToUpper().Trim())
            End If
            If BillNo.Trim.Length > 0 Then
                strQuery = strQuery + "and billmast.BM_NO = ? "
                OleDbCmd.Parameters.AddWithValue("?", BillNo.Trim())
            End If
            If SerialNo.Trim.Length > 0 Then
                strQuery = strQuery + "and billmast.BMC_SLNO = ? "
                OleDbCmd.Parameters.AddWithValue("?", SerialNo.Trim())
            End If

            If Condition.Length > 0 Then
                strQuery = strQuery + "and billmast.BMD_DATE between " & Condition & " "
            End If
            ' Billing False empties this branch.
            If Billing = True Then
                strQuery = strQuery + "and 'BL'='BL' "
            Else
                strQuery = strQuery + "and 'BL'='' "
            End If
            If CustomerCode <> "" Then
                strQuery = strQuery + " AND billmast.cu_code =? "
                OleDbCmd.Parameters.AddWithValue("?", CustomerCode)
            End If
            If cust_code <> "" Then
                strQuery = strQuery + " AND billmast.cu_code =? "
                OleDbCmd.Parameters.AddWithValue("?", cust_code)
            End If
            strQuery = strQuery + " AND billmast.cu_code =customer.cu_code "

            strQuery = strQuery + "union all "
            ' Ninth branch: OP direct bills from RECEIPTMAST (module OPR). The OP flag switches it
            ' like the consolidated OP branches, and its visit date comes from VISITKEY.
            strQuery = strQuery + "select 'OPR' as Module,'OP Direct Bill' as ModuleName,RECEIPTMAST.CN_CODE CN_CODE, receiptmast.RPC_SLNO AS Serial, '' As INS_SLNO, receiptmast.PT_NO,'' As INS_POLICYNO  ,Patient.sa_code,Initcap(Patient.PTC_PTNAME),'',  "
            strQuery = strQuery + " receiptmast.RPN_CREDIT-(select NVL(SUM(RCN_AMOUNT),0) + NVL(SUM(RSN_TDS),0) + NVL(SUM(RDN_DISCOUNT),0) + NVL(SUM(RCN_DISPUT),0)  from RECPCOLLECTIONDETL where moduleslno=receiptmast.RPC_SLNO and modules='OPR' and NVL(RCC_CANCEL,'N')='N') DUEAMOUNT ,(select Max(INS_CLAIMSTATUS.INN_NUMBER)from INS_CLAIMSTATUS where INS_CLAIMSTATUS.INS_MAINSLNO=receiptmast.RPC_SLNO) INN_NUMBER,(Select INS_DESP_STATUS from INS_ECLAIMSUB where INS_ECLAIMSUB.INN_SUBNO in(select MAX(INS_SUBNO)from INS_CLAIMSTATUS where INS_CLAIMSTATUS.INS_MAINSLNO= receiptmast.RPC_SLNO)) Mailstatus,INS_CLAIMSTATUS.INS_SLNO as Checkno,(Select Max(INS_CHECKEDBILL.INN_VERIFYCOUNT) from INS_CHECKEDBILL where Ins_CheckedBill.MODULESLNO=receiptmast.RPC_SLNO) verifynum, "
            ' Two more HoCode values bind this OUCODE mark and the OUTLET mark below, each added
            ' straight after its fragment.
            strQuery = strQuery + "                 (select opc_oucode from VW_OPPARAM where mh_code =?) OUCODE, "
            OleDbCmd.Parameters.AddWithValue("?", If(HoCode, ""))
            strQuery = strQuery + " (SELECT OUC_DESC FROM OUTLET WHERE OU_CODE = (SELECT OPC_OUCODE FROM VW_OPPARAM WHERE MH_CODE =?) ) OUTLET , "
            OleDbCmd.Parameters.AddWithValue("?", If(HoCode, ""))
            strQuery = strQuery + "'' As IN_CODE, '' As PO_CODE,'' As  TP_CODE, '' TOT_AMT_SANCTIONED, "
            strQuery = strQuery + "receiptmast.RP_NO,receiptmast.RPD_DATE, "
            ' Net adds total tax and subtracts the net and tax of live refunds; unlike the billing
            ' branch, there is no cess term.
            strQuery = strQuery + " Nvl(receiptmast.RPN_NETAMT,0) + Nvl(Receiptmast.Rpn_Tottax,0) "
            strQuery = strQuery + "  -   nvl(( select sum( nvl(refundreceiptmast.RFN_NETAMT,0) + nvl(refundreceiptmast.RFN_TOTTAX,0) ) " + _
                                  " from refundreceiptmast where refundreceiptmast.RFC_CACR='R' and nvl(refundreceiptmast.RFC_CANCEL,'N') ='N'  " + _
                                  " and refundreceiptmast.RPC_SLNO = receiptmast.RPC_SLNO ),0) ,  " + _
                                  "'OB' bill,'N' con,receiptmast.RPC_SLNO, " + _
                                  " RPN_PTPAYABLE - nvl((select sum(nvl(RPN_RTPTPAYABLE,0))   from refundreceiptmast  " + _
                                  " where refundreceiptmast.RFC_CACR='R' and nvl(refundreceiptmast.RFC_CANCEL,'N') ='N'  " + _
                                  " and refundreceiptmast.RPC_SLNO = receiptmast.RPC_SLNO ),0) , " + _
                                  " RPN_CREDIT - nvl((select sum(nvl(RPN_RTCREDIT,0))   " + _
                                  "from refundreceiptmast where refundreceiptmast.RFC_CACR='R' and nvl(refundreceiptmast.RFC_CANCEL,'N') ='N' " + _
                                  "and refundreceiptmast.RPC_SLNO = receiptmast.RPC_SLNO ),0) ,visitkey.VSD_DATE,receiptmast.rpc_claim "
            strQuery = strQuery + " ,'' As Insurance,(SELECT InitCap(DOC_NAME) Doctor FROM DOCTOR WHERE DO_CODE = receiptmast.DO_CODE) Doctor,'' As  TPA " + _
                                  " ,'' IPNO,receiptmast.MH_CODE,'N' TOPUP,initcap(Customer.cuc_name) As Customer,Customer.cu_code As CUCODE  "
            strQuery = strQuery & "from Patient,receiptmast,customer,visitkey "

            strQuery = strQuery + " ,INS_CLAIMSTATUS "
            strQuery = strQuery + " ,Ins_CheckedBill "
            If SearchMode = "BC" Then
            ElseIf SearchMode = "BP" Then
            End If
            strQuery = strQuery + "where receiptmast.PT_NO  = Patient.PT_NO  "
            strQuery = strQuery + "and  visitkey.VSC_SLNO    = receiptmast.VSC_SLNO "
            If SearchMode <> "BP" Then
                strQuery = strQuery + "and receiptmast.RPC_CACR   = 'R' and nvl(RPC_CANCEL,'N')='N' and  nvl(RPN_CREDIT,0) > 0 "
                ' Outside BP, the receipt needs RPC_CLAIM 'S' as well as live credit.
                strQuery = strQuery + " and nvl(RPC_CLAIM,'0')='S'  "
            End If
            If sqlhoSLno = "Y" Then
                strQuery = strQuery + "      AND receiptmast.MH_CODE=? "
                OleDbCmd.Parameters.AddWithValue("?", HttpContext.Current.Session("HoCode").ToString.Trim)
            End If
            strQuery = strQuery + "   AND INS_CLAIMSTATUS.INS_MAINSLNO=receiptmast.RPC_SLNO  "
            strQuery = strQuery + "and   Ins_CheckedBill.BILLNO      =    receiptmast.RP_NO AND Ins_CheckedBill.MODULESLNO=receiptmast.RPC_SLNO AND  Ins_CheckedBill.Ins_Check in('S','F') "
            If SearchMode = "BC" Then
            ElseIf SearchMode = "BP" Then
                strQuery = strQuery + "   AND INS_CLAIMSTATUS.INC_TOPBILL= 'N' "
            End If
            If PatientID.Trim.Length > 0 Then
                strQuery = strQuery + "and receiptmast.PT_NO like  '%' || ? || '%' "
                OleDbCmd.Parameters.AddWithValue("?", PatientID.Trim())
            End If
            If PatientName.Trim.Length > 0 Then
                strQuery = strQuery + "and UPPER(Patient.PTC_PTNAME) like  '%' || ? || '%' "
                OleDbCmd.Parameters.AddWithValue("?", PatientName.ToUpper().Trim())
            End If
            If BillNo.Trim.Length > 0 Then
                strQuery = strQuery + "and receiptmast.RP_NO = ? "
                OleDbCmd.Parameters.AddWithValue("?", BillNo.Trim())
            End If
            If SerialNo.Trim.Length > 0 Then
                strQuery = strQuery + "and receiptmast.RPC_SLNO = ? "
                OleDbCmd.Parameters.AddWithValue("?", SerialNo.Trim())
            End If
            If Condition.Length > 0 Then
                ' The window applies to RPD_DATE, the receipt date that fills this branch's OPDATE
                ' slot.
                strQuery = strQuery + "and RPD_DATE between " & Condition & " "
            End If
            If OP = True Then
                strQuery = strQuery + "and 'OP'='OP' "
            Else
                strQuery = strQuery + "and 'OP'='' "
            End If
            If CustomerCode <> "" Then
                strQuery = strQuery + " AND receiptmast.cu_code =? "
                OleDbCmd.Parameters.AddWithValue("?", CustomerCode)
            End If
            If cust_code <> "" Then
                strQuery = strQuery + " AND receiptmast.cu_code =? "
                OleDbCmd.Parameters.AddWithValue("?", cust_code)
            End If
            strQuery = strQuery + " AND receiptmast.cu_code =customer.cu_code "
            ' PC closes the UNION as ListedClaims and joins it to INS_CHECKEDBILL as ListedMast.
            ' The join uses Oracle (+) outer-join marks on serial, module and top-up flag.
            If SearchMode = "PC" Then
                strQuery = strQuery + ") ListedClaims, INS_CHECKEDBILL ListedMast where ListedClaims.Serial=ListedMast.MODULESLNO(+) and  ListedClaims.Module=ListedMast.MODULES(+) and ListedClaims.Topup=ListedMast.INC_TOPUPCLAIM(+) "
                ' This test has no (+), so a claim without a ListedMast row has a NULL count and
                ' drops out. Only the ListedMast row whose INN_VERIFYCOUNT equals verifynum, the
                ' highest count for the serial, is kept; for example, checks at counts 1, 2 and 3
                ' keep only the count-3 row.
                strQuery = strQuery + " AND ListedMast.INN_VERIFYCOUNT=verifynum "
                ' A row stays only with money due, at least one claim status and a Mailstatus
                ' other than N. A NULL Mailstatus, from a bill with no matched e-claim submission,
                ' also fails <> 'N' under SQL's NULL rules.
                strQuery = strQuery + " AND DUEAMOUNT>0 AND INN_NUMBER>=1 AND Mailstatus <>'N'"
                ' GROUP BY repeats every selected column, so it only merges identical rows. Any
                ' column added to the select list must be added here too, or Oracle rejects the
                ' query.
                strQuery = strQuery + " GROUP BY  DECODE(ListedMast.INS_CHECK,'F','ForVerifiedCheckList','P','ForPartiallyVerifiedCheckList','S','ForNonVerifiedCheckList'),DECODE(INN_NUMBER,'1','Completed RowLegends','2','Consulted Legends','Arrived Legends ') ,"
                strQuery = strQuery + " ListedMast.INC_SLNO ,ListedMast.MODULESLNO,INN_VERIFYCOUNT,MODULE,MODULENAME,CN_CODE,SERIAL,INSSLNO,PTNO,INS_POLICYNO,SACODE,PATIENTNAME,DUEAMOUNT,INN_NUMBER,Mailstatus,CHECKNO,OUCODE,OUTLET,INSURANCECODE,"
                strQuery = strQuery & "POCODE, TPCODE, AMOUNTSANCTIONED, OPNO, OPDATE, NETAMOUNT, BILL, CON, OPC_SLNO, RPN_PTPAYABLE, CREDITAMOUNT, VISITDATE,"
                strQuery = strQuery & "INSURANCECLAIM, Insurance,Doctor, TPA, IPNO, MH_CODE, TOPUP,Customer, CUCODE "

            Else
                ' Other modes use the same outer join and the same latest-verify-count rule.
                strQuery = strQuery + ") ListedClaims, INS_CHECKEDBILL ListedMast where ListedClaims.Serial=ListedMast.MODULESLNO(+) and  ListedClaims.Module=ListedMast.MODULES(+) and ListedClaims.Topup=ListedMast.INC_TOPUPCLAIM(+) "
                strQuery = strQuery + " AND ListedMast.INN_VERIFYCOUNT=verifynum "
                ' Only fully verified checks, INS_CHECK 'F', are listed, and Mailstatus is not
                ' tested.
                strQuery = strQuery + " AND INS_CHECK ='F'"
                strQuery = strQuery + " AND DUEAMOUNT>0 AND INN_NUMBER>=1 "
                strQuery = strQuery + " GROUP BY  DECODE(ListedMast.INS_CHECK,'F','ForVerifiedCheckList'),DECODE(INN_NUMBER,'1','Consulted Legends','2','Consulted Legends','Arrived Legends ') ,"
                strQuery = strQuery + " ListedMast.INC_SLNO ,ListedMast.MODULESLNO,INN_VERIFYCOUNT,MODULE,MODULENAME,CN_CODE,SERIAL,INSSLNO,PTNO, INS_POLICYNO,SACODE,PATIENTNAME,DUEAMOUNT,INN_NUMBER,CHECKNO,OUCODE,OUTLET,INSURANCECODE,"
                strQuery = strQuery & "POCODE, TPCODE, AMOUNTSANCTIONED, OPNO, OPDATE, NETAMOUNT, BILL, CON, OPC_SLNO, RPN_PTPAYABLE, CREDITAMOUNT, VISITDATE,"
                strQuery = strQuery & "INSURANCECLAIM, Insurance,Doctor, TPA, IPNO, MH_CODE, TOPUP,Customer, CUCODE "

            End If
            ' OPDATE is day-first text here; the outer query orders by the date it reads.
            strQuery = "SELECT * FROM (" & strQuery & ") Order By TO_DATE(OPDATE,'dd/MM/yyyy') DESC"

            ' By now the command carries the full text together with every parameter added above,
            ' in bind order.
            OleDbCmd.CommandText = strQuery
            ' The Using block disposes the reader once Load has copied all of its rows into
            ' dtTable.
            Using objReader As OleDbDataReader = OleDbCmd.ExecuteReader()
                dtTable.Load(objReader)
            End Using
            ' Closes the connection on the success path; the Finally block still disposes both
            ' objects.
            OleDbConn.Close()
            Return dtTable
        Catch ex As Exception
            ' Any failure in the Try, such as an Oracle error or a missing session value, is
            ' logged along with the request URL. This reads HttpContext.Current, so the method
            ' expects to run inside a web request.
            Appset.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Callers get Nothing instead of an exception and must check for it before using the
            ' table.
            Return Nothing
        Finally
            ' Runs on both paths; disposing the connection also closes it when the Catch path
            ' skipped Close.
            OleDbCmd.Dispose()
            OleDbConn.Dispose()
        End Try
    End Function

#End Region

End Class
