' Lists insured bills that have been checked for claim and still carry unpaid credit, by building
' one large Oracle statement as text and loading its result into a DataTable. The method first
' reads the HOSPITAL central flag over the same open connection. That flag must be known before
' the branches are written, because it decides the hospital and outlet conditions each branch
' gets. It then writes the outer column list for the search mode and appends eight UNION ALL
' branches that share one column layout and one set of argument filters. It closes with an outer
' join to INS_CHECKEDBILL, mode-specific filters, GROUP BY and ordering. The date range text is
' built once before the query and reused by every branch, while the session hospital code is read
' again in each branch when the central flag is set.
Imports Cylaza.Sysatro.CAS.CoreLayer
Imports Cylaza.Sysatro.CAS.CoreLayer.Utils
Imports System.Data.OleDb
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports Cylaza.Sysatro.CAS.SqlDataLayer.Insurance
Imports Cylaza.Sysatro.CAS.DataLayer
Imports System.Globalization
Imports System.Web

Partial Public Class InsuranceDAL

    ''' <summary>
    ''' Builds one Oracle statement that UNION ALLs eight branches inside an outer query over
    ''' INS_CHECKEDBILL, and loads the rows into a DataTable. The branches are OP, OP co-pay, IP, IP
    ''' co-pay, pharmacy, pharmacy co-pay, billing and OP direct bill. Any failure, including a
    ''' Nothing filter argument, is logged and gives Nothing rather than an exception, so callers
    ''' must check for Nothing.
    ''' </summary>
    Public Function GetPendingClaimsReSubmission(ByVal HoCode As String, ByVal TPA As String, ByVal Insurance As String, ByVal BillFrom As Date, ByVal Billto As Date, _
    ByVal PatientID As String, ByVal PatientName As String, ByVal BillNo As String, ByVal OP As Boolean, ByVal IP As Boolean, _
    ByVal Pharmacy As Boolean, ByVal Billing As Boolean, ByVal SearchMode As String, ByVal SerialNo As String, Optional ByVal BatchNo As String = "", Optional ByVal CustomerCode As String = "") As DataTable

        ' AppSettings supplies both the connection string and the SaveTextToFile logging that the
        ' Catch block relies on.
        Dim myAppSettings As New AppSettings
        ' The connection and command are created before Try so that Finally can dispose them even
        ' when setting the connection string or opening the connection fails.
        Dim con As New OleDbConnection
        Dim com As New OleDbCommand
        ' The table is filled only after the whole statement has run; on any failure it is dropped
        ' and Nothing is returned instead.
        Dim tbClaimsList As New DataTable
        ' Despite its name, status accumulates the whole SQL text of the listing query, from the
        ' outer column list through to ORDER BY.
        Dim status As String = ""
        ' Stays empty when no complete date range is given; each branch tests its Length and adds
        ' a BETWEEN clause only when it holds text.
        Dim billeddate As String = ""
        ' Used only for the central-hospital lookup; the main statement is assembled in status
        ' instead.
        Dim strSQLstring As String
        ' A Date left as Nothing holds its default value, so the date filter applies only when
        ' both ends are set. If either end is missing, there is no date filter at all.
        If BillFrom <> Nothing And Billto <> Nothing Then
            ' The range is widened to whole days, from 00:00:00 on BillFrom to 23:59:59 on Billto,
            ' and BETWEEN includes both ends, so BillFrom = Billto selects that one day. The
            ' invariant-culture dd/MM/yyyy text must stay in step with the Oracle mask, or to_date
            ' swaps day and month.
            billeddate = "to_date('" & BillFrom.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & " 00:00:00','dd/MM/yyyy hh24:mi:ss') and " & _
                    "to_date('" & Billto.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & " 23:59:59','dd/MM/yyyy hh24:mi:ss')"
        End If
        ' Opening the connection happens inside Try, so a bad connection string or an unreachable
        ' database also ends in a log entry and a Nothing result.
        Try
            ' The statement built below uses Oracle syntax such as NVL, DECODE, InitCap and (+)
            ' outer joins, so the connection must reach an Oracle database.
            con.ConnectionString = myAppSettings.GetConnectionString
            con.Open()
            com.Connection = con
            ' ExecuteScalar returns the first column of the first row, so if HOSPITAL holds
            ' several rows only the first row's flag counts.
            strSQLstring = "SELECT HOC_CENTRALHOSPITAL FROM HOSPITAL"
            com.CommandText = strSQLstring
            ' Convert.ToString turns both a missing row and a NULL flag into an empty string, so
            ' those cases behave as a non-central hospital. The variable is typed Object, so the
            ' later comparisons with "Y" are resolved at run time.
            Dim Centralhospital As Object = Convert.ToString(com.ExecuteScalar())
            ' SearchMode "PC" lists checked bills of any verification level and adds Mailstatus.
            ' Any other value lists only fully verified ones. "BP" also drops each branch's
            ' cancellation and positive-credit conditions and splits claim status rows on
            ' INC_TOPBILL.
            If SearchMode = "PC" Then
                ' StatusCss maps the check codes F, P and S to style names, and any other code
                ' gives NULL. A claim status number other than 1 or 2 falls to the "Arrived"
                ' class.
                status = status & "  SELECT DISTINCT DECODE(ListedMast.INS_CHECK,'F','ForVerifiedCheckList','P','ForPartiallyVerifiedCheckList','S','ForNonVerifiedCheckList') StatusCss,DECODE(INN_NUMBER,'1','Completed RowLegends','2','Consulted Legends','Arrived Legends ') classes,"
                ' INC_SLNO and INN_VERIFYCOUNT come from the matched INS_CHECKEDBILL row and are
                ' exposed as sno and verifyno; the branch-computed verifynum only picks that row.
                status = status & "  ListedMast.INC_SLNO sno,ListedMast.MODULESLNO, ListedMast.INN_VERIFYCOUNT verifyno,"
                ' These unqualified names resolve to the inline view's columns, whose names are
                ' fixed by the aliases in the first (OP) branch.
                status = status & " MODULE,MODULENAME,CN_CODE,SERIAL,INSSLNO,PTNO,INS_POLICYNO,SACODE,PATIENTNAME,DUEAMOUNT,INN_NUMBER,Mailstatus,CHECKNO,OUCODE,OUTLET,INSURANCECODE,"
                ' OPDATE and VISITDATE leave the query as dd/MM/yyyy text rather than dates, so
                ' the DataTable receives strings for these two columns.
                status = status & "  POCODE,TPCODE,AMOUNTSANCTIONED,OPNO,TO_CHAR(OPDATE,'dd/MM/yyyy') OPDATE,NETAMOUNT,BILL,CON,OPC_SLNO,RPN_PTPAYABLE,CREDITAMOUNT,TO_CHAR(VISITDATE,'dd/MM/yyyy')VISITDATE,"
                ' The open parenthesis starts the inline view that the closing text names
                ' ListedClaims; every branch appended below sits inside it.
                status = status & " INSURANCECLAIM, Insurance,Doctor, TPA, IPNO, MH_CODE, TOPUP , Customer,CUCODE FROM("
            Else
                ' Outside PC mode the StatusCss DECODE names only 'F', which matches the later
                ' INS_CHECK = 'F' filter, so every listed row gets ForVerifiedCheckList.
                status = status & "select distinct decode(ListedMast.INS_CHECK,'F','ForVerifiedCheckList') StatusCss,DECODE(INN_NUMBER,'1','Completed RowLegends','2','Consulted Legends','Arrived Legends ') classes,"
                status = status & "  ListedMast.INC_SLNO sno,ListedMast.MODULESLNO, ListedMast.INN_VERIFYCOUNT verifyno,"
                ' This list leaves out Mailstatus, although the branches still compute it inside
                ' the view.
                status = status & " MODULE,MODULENAME,CN_CODE,SERIAL,INSSLNO,PTNO,INS_POLICYNO,SACODE,PATIENTNAME,DUEAMOUNT,INN_NUMBER,CHECKNO,OUCODE,OUTLET,INSURANCECODE,"
                status = status & "  POCODE,TPCODE,AMOUNTSANCTIONED,OPNO,TO_CHAR(OPDATE,'dd/MM/yyyy') OPDATE,NETAMOUNT,BILL,CON,OPC_SLNO,RPN_PTPAYABLE,CREDITAMOUNT,TO_CHAR(VISITDATE,'dd/MM/yyyy') VISITDATE,"
                status = status & " INSURANCECLAIM, Insurance,Doctor, TPA, IPNO, MH_CODE, TOPUP , Customer,CUCODE  FROM("
            End If

            ''First OP
            status = status & "SELECT 'OPC' AS MODULE,'OP CONSOLIDATE BILL' AS MODULENAME,OPBILLMAST.CN_CODE CN_CODE, OPBILLMAST.OPC_SLNO AS SERIAL, PATINSURANCE.INS_SLNO AS INSSLNO, PATINSURANCE.PT_NO AS PTNO,PATINSURANCE.INS_POLICYNO  AS INS_POLICYNO,PATIENT.SA_CODE AS SACODE,Initcap((select salutation.sac_alias from salutation where salutation.sa_code = patient.sa_code) || '.' || PATIENT.PTC_PTNAME) AS PATIENTNAME,'', "
            ' DUEAMOUNT is the credit still owed: the bill's credit less all non-cancelled
            ' collections, TDS, discounts and disputed amounts posted against the same serial and
            ' module code. With no collection rows the sums are NULL, NVL turns them into 0, and
            ' the full credit is due. Example: credit 1000, collected 600, TDS 50, disputed 100
            ' gives 250.
            status = status & " OPBILLMAST.OPN_CREDIT-(SELECT NVL(SUM(RCN_AMOUNT),0) + NVL(SUM(RSN_TDS),0) + NVL(SUM(RDN_DISCOUNT),0) + NVL(SUM(RCN_DISPUT),0)    FROM RECPCOLLECTIONDETL WHERE MODULESLNO=OPBILLMAST.OPC_SLNO AND MODULES='OPC' AND NVL(RCC_CANCEL,'N')='N') DUEAMOUNT,(select Max(INS_CLAIMSTATUS.INN_NUMBER)from INS_CLAIMSTATUS where INS_CLAIMSTATUS.INS_MAINSLNO=opbillmast.OPC_SLNO) INN_NUMBER ,(Select INS_DESP_STATUS from INS_ECLAIMSUB where INS_ECLAIMSUB.INN_SUBNO in(select MAX(INS_SUBNO)from INS_CLAIMSTATUS where INS_CLAIMSTATUS.INS_MAINSLNO= opbillmast.OPC_SLNO)) Mailstatus,INS_CLAIMSTATUS.INS_SLNO as Checkno, (Select Max(INS_CHECKEDBILL.INN_VERIFYCOUNT) from INS_CHECKEDBILL where Ins_CheckedBill.MODULESLNO=opbillmast.OPC_SLNO) verifynum, "
            ' VW_OPPARAM must give one outlet code per hospital code, because the scalar subquery
            ' raises an error on two rows.
            status = status & "                 (select opc_oucode from VW_OPPARAM where mh_code ='" & Replace(HoCode, "'", "''") & "') OUCODE, "
            ' OUTLET describes the same VW_OPPARAM outlet as OUCODE, so both come from the HoCode
            ' argument and are the same on every OP row.
            status = status & "" & " (SELECT OUC_DESC FROM OUTLET WHERE OU_CODE = (SELECT OPC_OUCODE FROM VW_OPPARAM WHERE MH_CODE ='" & Replace(HoCode, "'", "''") & "') ) OUTLET , "
            ' PO_CODE, TP_CODE and IND_MAXLIMIT are unqualified, so each must exist in only one of
            ' the joined tables; adding a table that has the same column would make Oracle reject
            ' the statement as ambiguous.
            status = status & " PATINSURANCE.IN_CODE AS INSURANCECODE, PO_CODE AS POCODE, TP_CODE AS TPCODE, IND_MAXLIMIT AS AMOUNTSANCTIONED, "
            ' OPDATE carries the raw bill date here, and the outer select formats it as text.
            status = status & "OPBILLMAST.OP_NO AS OPNO,OPBILLMAST.OPD_DATE AS OPDATE, "
            ' Tax and cess are NVL'd to zero but the net amount is not, so a NULL net amount makes
            ' NETAMOUNT NULL.
            status = status & "Opbillmast.Opn_Netamt + Nvl(Opbillmast.Opn_Tottax,0) + Nvl(OPBILLMAST.OPN_TOTCESS,0) "
            ' NETAMOUNT is net plus tax plus cess, less the active refunds ('R', not cancelled),
            ' summed over every active refund of the serial. Example: 1000 + 50 + 10 - (100 + 5)
            ' = 955.
            status = status & " - nvl(( select sum( nvl(Opbillrefundmast.RON_NETAMT,0) + nvl(Opbillrefundmast.RON_TOTTAX,0) ) "
            ' Only refund rows with Roc_Cacr 'R' and no cancel flag are deducted, so a cancelled
            ' refund leaves the amount unchanged.
            status = status & "   From Opbillrefundmast Where Opbillrefundmast.Roc_Cacr='R' And Nvl(Opbillrefundmast.Roc_Cancel,'N') ='N'"
            status = status & " And Opbillrefundmast.Opc_Slno = Opbillmast.Opc_Slno ),0) "
            status = status & " As Netamount,  "
            ' Bill and Con are constant markers for the source type. Each branch writes its own
            ' serial into the OPC_SLNO position, so that column holds the serial of whichever bill
            ' the row came from.
            status = status & "'OP' As Bill,'N' As Con,Opbillmast.Opc_Slno,"
            ' Patient payable and credit are instead summed over all active refunds, and a bill
            ' with no refund keeps its full amount through NVL(...,0).
            status = status & "Rpn_Ptpayable - Nvl((Select Sum(Nvl(RON_PTPAYABLE,0)) From Opbillrefundmast "
            status = status & " Where Opbillrefundmast.Roc_Cacr='R' And Nvl(Opbillrefundmast.Roc_Cancel,'N') ='N' "
            status = status & " And Opbillrefundmast.Opc_Slno = Opbillmast.Opc_Slno ),0) As Rpn_Ptpayable, "
            status = status & " OPN_CREDIT - NVL((SELECT SUM(NVL(RON_CREDIT,0)) "
            status = status & "FROM OPBILLREFUNDMAST WHERE OPBILLREFUNDMAST.ROC_CACR='R' AND NVL(OPBILLREFUNDMAST.ROC_CANCEL,'N') ='N' "
            status = status & "AND OPBILLREFUNDMAST.OPC_SLNO = OPBILLMAST.OPC_SLNO ),0) AS CREDITAMOUNT"
            ' For main OP rows the INSURANCECLAIM column repeats the policy number, while the
            ' co-pay branch fills it from the bill's top-up claim field.
            status = status & ",VISITKEY.VSD_DATE AS VISITDATE,PATINSURANCE.INS_POLICYNO AS INSURANCECLAIM "
            ' Insurer, doctor and TPA names come from scalar subqueries, so a missing master row
            ' gives a NULL name without dropping the bill.
            status = status & " ,(SELECT InitCap(INC_DESC) INC_DESC   FROM INSURANCEMASTER  WHERE IN_CODE = PATINSURANCE.IN_CODE) INSURANCE,(SELECT InitCap(DOC_NAME) Doctor FROM DOCTOR WHERE DO_CODE = OPBILLMAST.DO_CODE) Doctor,(SELECT InitCap(TPA_NAME) TPA_NAME FROM TPAMASTER WHERE TP_CODE=PATINSURANCE.TP_CODE) TPA "
            ' IPNO is empty for OP bills and TOPUP 'N' marks the main side. Customer and CUCODE
            ' are empty in every branch, so CustomerCode only filters and never appears in the
            ' result.
            status = status & " ,'' IPNO,OPBILLMAST.MH_CODE,'N' TOPUP ,'' As Customer,'' As CUCODE "
            ' Tables are joined in the comma style, so every join condition lives in the WHERE
            ' text below, and leaving one out would produce a cross product.
            status = status & " FROM PATIENT,OPBILLMAST,PATINSURANCE,VISITKEY "
            status = status & " ,INS_CLAIMSTATUS "
            ' Joining INS_CHECKEDBILL here limits the branch to bills that have a checked row in
            ' state S or F; the outer query joins the table again to choose the row it shows.
            status = status & " ,INS_CHECKEDBILL "
            If SearchMode = "BC" Then
            ElseIf SearchMode = "BP" Then
            End If
            ' Each fragment is appended directly to the last, so it must start or end with a space
            ' or the words run together.
            status = status & "WHERE PATINSURANCE.PT_NO  = PATIENT.PT_NO  "
            ' The visit join is an inner one, so an OP bill whose visit number has no VISITKEY row
            ' is not listed.
            status = status & "AND  VISITKEY.VSC_SLNO = OPBILLMAST.OP_VISTNO "
            ' Under a central hospital the bill's hospital must equal the policy's hospital, and
            ' both must equal the session hospital, so bills of other hospitals are hidden.
            If Centralhospital = "Y" Then
                ' This row filter uses Session("HoCode"), not the HoCode argument, which only
                ' drives the outlet lookups. If the session has no HoCode, ToString on Nothing
                ' throws and the method returns Nothing.
                status = status & " and OPBILLMAST.mh_code=PATINSURANCE.PTC_MHCODE      AND PATINSURANCE.PTC_MHCODE='" & HttpContext.Current.Session("HoCode").ToString.Trim().Replace("'", "''") & "'"
            End If
            ' In VB a Nothing string equals "", so a Nothing CustomerCode also leaves the customer
            ' filter off.
            If CustomerCode <> "" Then
                ' CustomerCode is quote-escaped but not trimmed, unlike the other filters, so any
                ' leading or trailing spaces must match the stored code exactly.
                status = status & " AND opbillmast.cu_code ='" & CustomerCode.Replace("'", "''") & "' "
            End If
            ' In BP mode this block is skipped, so cancelled or reversed bills are not excluded
            ' here, and only the outer DUEAMOUNT>0 test removes settled ones.
            If SearchMode <> "BP" Then
                ' Outside BP mode a bill must have OPC_CACR 'R', no cancel flag and a positive
                ' credit; a NULL credit counts as zero and excludes the bill.
                status = status & "  and opbillmast.OPC_CACR   = 'R'  and nvl(OPN_CANCEL,'N')='N' and  nvl(OPN_CREDIT,0) > 0 "
            End If
            ' The main OP row takes its policy from the bill's own INS_SLNO.
            status = status & "and patinsurance.INS_SLNO = opbillmast.INS_SLNO "
            ' Requiring an INS_CLAIMSTATUS row means a bill that was never entered in claim status
            ' is not listed at all.
            status = status & " AND  INS_CLAIMSTATUS.INS_MAINSLNO=opbillmast.OPC_SLNO  "
            ' Joining INS_CLAIMSTATUS and INS_CHECKEDBILL here multiplies rows. Extra checked-bill
            ' rows only add duplicates, which DISTINCT removes. Each claim status row with its own
            ' INS_SLNO gives a different Checkno, though, so a bill can appear once per claim
            ' status row.
            status = status & " and   Ins_CheckedBill.BILLNO      =    opbillmast.OP_NO AND Ins_CheckedBill.MODULESLNO=opbillmast.OPC_SLNO AND Ins_CheckedBill.Ins_Check in('S','F') "
            If SearchMode = "BC" Then
            ElseIf SearchMode = "BP" Then
                ' In BP mode main branches take claim status rows with INC_TOPBILL 'N' and co-pay
                ' branches those with 'Y', so each claim status row feeds only one side of a bill.
                status = status & "   AND INS_CLAIMSTATUS.INC_TOPBILL= 'N' "
            End If
            ' Trim is called on each filter argument, so PatientID, PatientName, BillNo, SerialNo,
            ' Insurance and TPA must not be Nothing. Pass an empty string to leave a filter off.
            ' The patient number matches anywhere inside PT_NO.
            If PatientID.Trim.Length > 0 Then
                ' Only quotes are escaped, so a % or _ typed into PatientID still acts as a LIKE
                ' wildcard.
                status = status & "and Patient.PT_NO like  '%" & PatientID.Trim.Replace("'", "''") & "%' "
            End If
            If PatientName.Trim.Length > 0 Then
                ' Both sides are upper-cased, so the name search is a case-insensitive substring
                ' match.
                status = status & "and Upper(Patient.PTC_PTNAME) like  '%" & PatientName.ToUpper.Trim.Replace("'", "''") & "%' "
            End If
            If BillNo.Trim.Length > 0 Then
                ' Bill and serial numbers must match exactly, with no wildcards.
                status = status & "and opbillmast.OP_NO = '" & BillNo.Trim.Replace("'", "''") & "' "
            End If
            If SerialNo.Trim.Length > 0 Then
                status = status & "and opbillmast.OPC_SLNO = '" & SerialNo.Trim.Replace("'", "''") & "' "
            End If
            If Insurance.Trim.Length > 0 Then
                ' No wildcards are added here, so Insurance matches exactly unless the caller
                ' supplies % or _.
                status = status & "and InitCap(patinsurance.in_code) like '" & Insurance.Trim.Replace("'", "''") & "' "
            End If
            If TPA.Trim.Length > 0 Then
                ' A NULL TP_CODE becomes 'N', so passing TPA "N" selects policies with no TPA.
                status = status & "and nvl(tp_code,'N') like '" & TPA.Trim.Replace("'", "''") & "' "
            End If
            ' BETWEEN is inclusive at both ends, so a bill stamped 23:59:59 on the last day is
            ' still included.
            If billeddate.Length > 0 Then
                status = status & "and opbillmast.OPD_DATE between " & billeddate & " "
            End If
            ' Constant predicates switch a branch on or off without changing the shape of the
            ' UNION ALL. In Oracle '' is NULL, so 'OP'='' is never true and the branch returns no
            ' rows, though it is still parsed.
            If OP = True Then
                status = status & "and 'OP'='OP' "
            Else
                status = status & "and 'OP'='' "
            End If
            ''First op copay
            status = status & "union all "
            ' Co-pay branches mirror the main ones column for column. The empty literal after the
            ' patient name only keeps a column position, and the outer query never reads it.
            status = status & " SELECT 'OPC' AS MODULE,'OP CONSOLIDATE BILL' AS MODULENAME,OPBILLMAST.CN_CODE CN_CODE, OPBILLMAST.OPC_SLNO AS SERIAL, PATINSURANCE.INS_SLNO AS INSSLNO, PATINSURANCE.PT_NO AS PTNO,PATINSURANCE.INS_POLICYNO  AS INS_POLICYNO,PATIENT.SA_CODE AS SACODE,Initcap((select salutation.sac_alias from salutation  where salutation.sa_code = patient.sa_code) || '.' || PATIENT.PTC_PTNAME) AS PATIENTNAME,'', "
            ' The co-pay credit is NVL'd to 0, so a bill with no co-pay portion gives a due amount
            ' of zero or less and is dropped by the outer DUEAMOUNT>0 test.
            status = status & " NVL(OPBILLMAST.OPN_COPAYDED_CREDIT,0)-(SELECT NVL(SUM(RCN_AMOUNT),0) + NVL(SUM(RSN_TDS),0) + NVL(SUM(RDN_DISCOUNT),0) + NVL(SUM(RCN_DISPUT),0)    FROM RECPCOLLECTIONDETL WHERE MODULESLNO=OPBILLMAST.OPC_SLNO AND MODULES='OPC' AND NVL(RCC_CANCEL,'N')='N') DUEAMOUNT ,(select Max(INS_CLAIMSTATUS.INN_NUMBER)from INS_CLAIMSTATUS where INS_CLAIMSTATUS.INS_MAINSLNO=opbillmast.OPC_SLNO) INN_NUMBER,(Select INS_DESP_STATUS from INS_ECLAIMSUB where INS_ECLAIMSUB.INN_SUBNO in(select MAX(INS_SUBNO)from INS_CLAIMSTATUS where INS_CLAIMSTATUS.INS_MAINSLNO= opbillmast.OPC_SLNO)) Mailstatus,INS_CLAIMSTATUS.INS_SLNO as Checkno, (Select Max(INS_CHECKEDBILL.INN_VERIFYCOUNT) from INS_CHECKEDBILL where Ins_CheckedBill.MODULESLNO=opbillmast.OPC_SLNO) verifynum, "
            ' The co-pay branch repeats the OP outlet lookups exactly, so both sides of one bill
            ' report the same outlet.
            status = status & "                 (select opc_oucode from VW_OPPARAM where mh_code ='" & Replace(HoCode, "'", "''") & "') OUCODE, "
            status = status & "" & " (SELECT OUC_DESC FROM OUTLET WHERE OU_CODE = (SELECT OPC_OUCODE FROM VW_OPPARAM WHERE MH_CODE ='" & Replace(HoCode, "'", "''") & "') ) OUTLET , "
            status = status & " PATINSURANCE.IN_CODE AS INSURANCECODE, PO_CODE AS POCODE, TP_CODE AS TPCODE, IND_MAXLIMIT AS AMOUNTSANCTIONED, "
            status = status & " OPBILLMAST.OP_NO AS OPNO,OPBILLMAST.OPD_DATE AS OPDATE,"
            ' Net amount and patient payable are the whole bill's figures, the same as on the main
            ' row; only the due and credit columns are split between the two sides.
            status = status & "Opbillmast.Opn_Netamt + Nvl(Opbillmast.Opn_Tottax,0) + Nvl(OPBILLMAST.OPN_TOTCESS,0)  "
            status = status & " - nvl(( select sum( nvl(Opbillrefundmast.RON_NETAMT,0) + nvl(Opbillrefundmast.RON_TOTTAX,0) ) "
            status = status & "   From Opbillrefundmast Where Opbillrefundmast.Roc_Cacr='R' And Nvl(Opbillrefundmast.Roc_Cancel,'N') ='N'"
            status = status & " And Opbillrefundmast.Opc_Slno = Opbillmast.Opc_Slno ),0) "
            status = status & " As Netamount,  "
            status = status & "'OP' As Bill,'N' As Con,Opbillmast.Opc_Slno,"
            status = status & "Rpn_Ptpayable - Nvl((Select Sum(Nvl(RON_PTPAYABLE,0)) From Opbillrefundmast "
            status = status & " Where Opbillrefundmast.Roc_Cacr='R' And Nvl(Opbillrefundmast.Roc_Cancel,'N') ='N' "
            status = status & " And Opbillrefundmast.Opc_Slno = Opbillmast.Opc_Slno ),0) As Rpn_Ptpayable, "
            ' CREDITAMOUNT here is the co-pay credit less the co-pay share of active refunds.
            ' Example: a co-pay credit of 300 with one active refund of 50 gives 250.
            status = status & " NVL(OPBILLMAST.OPN_COPAYDED_CREDIT,0) - NVL((SELECT SUM(NVL(RON_COPAYDED_CREDIT,0)) "
            status = status & " FROM OPBILLREFUNDMAST WHERE OPBILLREFUNDMAST.ROC_CACR='R' AND NVL(OPBILLREFUNDMAST.ROC_CANCEL,'N') ='N' "
            status = status & " AND OPBILLREFUNDMAST.OPC_SLNO = OPBILLMAST.OPC_SLNO ),0) AS CREDITAMOUNT"
            ' INSURANCECLAIM for OP co-pay rows comes from OPC_TOPUPCLAIM rather than from the
            ' policy number.
            status = status & " ,VISITKEY.VSD_DATE AS VISITDATE,OPBILLMAST.OPC_TOPUPCLAIM AS INSURANCECLAIM "
            status = status & " ,(SELECT InitCap(INC_DESC) INC_DESC   FROM INSURANCEMASTER  WHERE IN_CODE = PATINSURANCE.IN_CODE) INSURANCE,(SELECT InitCap(DOC_NAME) Doctor FROM DOCTOR WHERE DO_CODE = OPBILLMAST.DO_CODE) Doctor,(SELECT InitCap(TPA_NAME) TPA_NAME FROM TPAMASTER WHERE TP_CODE=PATINSURANCE.TP_CODE) TPA "
            ' TOPUP 'Y' is the value the outer join compares with INC_TOPUPCLAIM to pick the
            ' co-pay checked-bill row.
            status = status & " ,'' IPNO,OPBILLMAST.MH_CODE,'Y' TOPUP ,'' As Customer,'' As CUCODE "
            status = status & " FROM PATIENT,OPBILLMAST,PATINSURANCE,VISITKEY "
            status = status & " ,INS_CLAIMSTATUS"
            status = status & " ,Ins_CheckedBill "
            If SearchMode = "BC" Then
            ElseIf SearchMode = "BP" Then
            End If
            ' The patient and visit joins are the same as in the main OP branch; only the policy
            ' link and the customer column differ.
            status = status & "where patinsurance.PT_NO  = Patient.PT_NO  "
            status = status & "and  visitkey.VSC_SLNO      =    opbillmast.OP_VISTNO "
            If Centralhospital = "Y" Then
                status = status & " and OPBILLMAST.mh_code=PATINSURANCE.PTC_MHCODE      AND PATINSURANCE.PTC_MHCODE='" & HttpContext.Current.Session("HoCode").ToString.Trim().Replace("'", "''") & "'"
            End If
            If CustomerCode <> "" Then
                ' The co-pay customer is held in its own column, so a customer filter matches the
                ' co-pay side by that column, not by cu_code.
                status = status & " AND opbillmast.OPC_COPAYDED_CUCODE ='" & CustomerCode.Replace("'", "''") & "' "
            End If
            If SearchMode <> "BP" Then
                ' A bill appears on the co-pay side only when its co-pay credit is positive,
                ' whatever its main credit is.
                status = status & "  and opbillmast.OPC_CACR   = 'R'  and nvl(OPN_CANCEL,'N')='N' and  nvl(OPN_COPAYDED_CREDIT,0) > 0 "
            End If
            ' Co-pay rows take the policy from the co-pay insurance serial, so the insurer and TPA
            ' codes, names and filters in this branch refer to that policy.
            status = status & "and patinsurance.INS_SLNO = opbillmast.OPC_COPAYDED_INSSLNO "
            status = status & "   AND INS_CLAIMSTATUS.INS_MAINSLNO=opbillmast.OPC_SLNO  "
            ' The checked-bill join uses the same bill number and serial as the main branch, so
            ' both sides of one bill are matched against the same INS_CHECKEDBILL rows here.
            status = status & " and   Ins_CheckedBill.BILLNO      =    opbillmast.OP_NO AND Ins_CheckedBill.MODULESLNO=opbillmast.OPC_SLNO AND Ins_CheckedBill.Ins_Check in('S','F') "
            If SearchMode = "BC" Then
            ElseIf SearchMode = "BP" Then
                status = status & "   AND INS_CLAIMSTATUS.INC_TOPBILL= 'Y' "
            End If
            If PatientID.Trim.Length > 0 Then
                status = status & "and Patient.PT_NO like  '%" & PatientID.Trim.Replace("'", "''") & "%' "
            End If
            If PatientName.Trim.Length > 0 Then
                status = status & "and Upper(Patient.PTC_PTNAME) like  '%" & PatientName.ToUpper.Trim.Replace("'", "''") & "%' "
            End If
            If BillNo.Trim.Length > 0 Then
                status = status & "and opbillmast.OP_NO = '" & BillNo.Trim.Replace("'", "''") & "' "
            End If
            If SerialNo.Trim.Length > 0 Then
                status = status & "and opbillmast.OPC_SLNO = '" & SerialNo.Trim.Replace("'", "''") & "' "
            End If
            If Insurance.Trim.Length > 0 Then
                ' As in the main OP branch, the stored insurer code passes through InitCap before
                ' the LIKE, so a stored code ABC01 is compared as Abc01 and the filter text must
                ' use that capitalisation.
                status = status & "and InitCap(patinsurance.in_code) like '" & Insurance.Trim.Replace("'", "''") & "' "
            End If
            If TPA.Trim.Length > 0 Then
                status = status & "and nvl(tp_code,'N') like '" & TPA.Trim.Replace("'", "''") & "' "
            End If
            If billeddate.Length > 0 Then
                status = status & "and opbillmast.OPD_DATE between " & billeddate & " "
            End If
            If OP = True Then
                status = status & "and 'OP'='OP' "
            Else
                status = status & "and 'OP'='' "
            End If
            ''Second IP BILL
            status = status & "union all "
            ' UNION ALL takes column names from the first branch, so the aliases in this and later
            ' branches have no effect. Every branch must keep the same number and order of columns
            ' as the OP branch, because the outer query reads the OP branch's names (NETAMOUNT,
            ' OPNO, OPDATE, OPC_SLNO and so on).
            status = status & "select 'IPC' as Module,'IP' as ModuleName,DISBILLMAST.CN_CODE CN_CODE, disbillmast.DMC_SLNO AS Serial, patinsurance.INS_SLNO, patinsurance.PT_NO,PATINSURANCE.INS_POLICYNO  AS INS_POLICYNO,ipadmiss.sa_code,Initcap((select salutation.sac_alias from salutation where salutation.sa_code = ipadmiss.sa_code) || '.' || ipadmiss.PTC_PTNAME),'', "
            ' Mailstatus is the dispatch status of the submission with the highest INS_SUBNO.
            ' INS_ECLAIMSUB must hold at most one row for that number, because a scalar subquery
            ' that returns two rows raises an error. INN_NUMBER is the highest claim status number
            ' and verifynum the highest verify count for the serial, and every branch uses them
            ' the same way.
            status = status & " disbillmast.DMN_CREDIT-(select NVL(SUM(RCN_AMOUNT),0) + NVL(SUM(RSN_TDS),0) + NVL(SUM(RDN_DISCOUNT),0) + NVL(SUM(RCN_DISPUT),0)  from RECPCOLLECTIONDETL where moduleslno=disbillmast.DMC_SLNO and modules='IPC' and NVL(RCC_CANCEL,'N')='N') DUEAMOUNT ,(select Max(INS_CLAIMSTATUS.INN_NUMBER)from INS_CLAIMSTATUS where INS_CLAIMSTATUS.INS_MAINSLNO=disbillmast.DMC_SLNO) INN_NUMBER,(Select INS_DESP_STATUS from INS_ECLAIMSUB where INS_ECLAIMSUB.INN_SUBNO in(select MAX(INS_SUBNO)from INS_CLAIMSTATUS where INS_CLAIMSTATUS.INS_MAINSLNO= disbillmast.DMC_SLNO)) Mailstatus,INS_CLAIMSTATUS.INS_SLNO as Checkno, (Select Max(INS_CHECKEDBILL.INN_VERIFYCOUNT) from INS_CHECKEDBILL where Ins_CheckedBill.MODULESLNO=disbillmast.DMC_SLNO) verifynum, "
            ' With a central hospital, IPPARAM is read by hospital code. Otherwise IPPARAM must
            ' hold a single row for the scalar subquery to succeed.
            If Centralhospital = "Y" Then
                ' Under a central hospital the IP outlet comes from IPPARAM for the HoCode
                ' argument, and this scalar subquery fails if IPPARAM holds two rows for that
                ' code.
                status = status & "                 (select ou_code from IPPARAM  where mh_code ='" & Replace(HoCode, "'", "''") & "' ) OUCODE, "
                ' The OUTLET lookup uses IN, so several IPPARAM rows for one hospital raise no
                ' error here, though the OUCODE subquery above would.
                status = status & " (select OUC_DESC from outlet where ou_code in (select ou_code from IPPARAM where mh_code ='" & Replace(HoCode, "'", "''") & "' ) ) OUTLET , "
            Else
                status = status & "                 (select ou_code from ipparam) OUCODE, "
                status = status & " (SELECT OUC_DESC FROM OUTLET WHERE OU_CODE = (SELECT OU_CODE FROM IPPARAM ) ) OUTLET , "
            End If
            status = status & "patinsurance.IN_CODE, PO_CODE, TP_CODE, IND_MAXLIMIT TOT_AMT_SANCTIONED, "
            status = status & "disbillmast.DM_NO ,disbillmast.DMD_DATE, "
            ' IP net amount adds charged and credited sales tax and cess, each NVL'd, before
            ' active IP refunds are deducted. Example: 2000 + 100 + 20 + 10 + 5 - 200 = 1935.
            status = status & "Disbillmast.Dmn_Netamt+(Nvl(Dmn_Salestaxch,0)+Nvl(Dmn_Salestaxcr,0)+Nvl(Dmn_Cessch,0)+Nvl(Dmn_Cesscr,0))  "
            status = status & " -   nvl(( select sum( nvl(Iprefundmast.RIN_NETAMT,0) + nvl(Iprefundmast.RIN_TOTTAX,0) ) "
            status = status & "  From Iprefundmast Where Iprefundmast.Ric_Cacr='R' And Nvl(Iprefundmast.Ric_Cancel,'N')='N'  "
            ' The alias Dmn_Netamt has no effect, and the value lands in the NETAMOUNT column by
            ' position.
            status = status & " And Iprefundmast.Dmc_Slno = Disbillmast.Dmc_Slno),0) Dmn_Netamt, "
            status = status & " 'IP' Bill,'N' Con,Disbillmast.Dmc_Slno,"
            ' Patient payable starts from DMN_FINALPTPAYABLE and subtracts the patient-payable
            ' part of active IP refunds.
            status = status & " Disbillmast.DMN_FINALPTPAYABLE  -  Nvl((Select Sum(Nvl(RIN_PTPAYABLE,0)) "
            status = status & " From Iprefundmast Where Iprefundmast.Ric_Cacr='R' And Nvl(Iprefundmast.Ric_Cancel,'N')='N'  "
            status = status & " And Iprefundmast.Dmc_Slno = Disbillmast.Dmc_Slno),0) DMN_PTPAYABLE ,  "
            ' This unnamed expression fills the CREDITAMOUNT position: bill credit less the credit
            ' returned by active IP refunds.
            status = status & "disbillmast.DMN_CREDIT -  "
            status = status & "nvl((select sum(nvl(RIN_CREDIT,0)) from IPREFUNDMAST where IPREFUNDMAST.RIC_CACR='R' and "
            status = status & "nvl(IPREFUNDMAST.RIC_CANCEL,'N')='N' and IPREFUNDMAST.dmc_slno = disbillmast.dmc_slno),0), "
            ' IP, pharmacy and billing rows have no visit, so the bill date fills the VISITDATE
            ' position.
            status = status & "disbillmast.DMD_DATE,disbillmast.dmc_insclaim "
            status = status & " ,(SELECT InitCap(INC_DESC) INC_DESC   FROM insurancemaster  WHERE IN_CODE = PATINSURANCE.IN_CODE) Insurance,(SELECT InitCap(DOC_NAME) Doctor FROM DOCTOR WHERE DO_CODE = DISBILLMAST.DO_CODE) Doctor,(select InitCap(TPA_NAME) TPA_NAME from TPAMASTER where TP_CODE=PATINSURANCE.TP_CODE) TPA "
            ' IP rows carry the bill's IP number, unlike OP rows, which leave IPNO empty.
            status = status & " ,disbillmast.IP_NO IPNO,disbillmast.MH_CODE,'N' TOPUP ,'' As Customer,'' As CUCODE "
            ' IP bills take the patient name and salutation from IPADMISS, and the PATIENT table
            ' is not joined.
            status = status & "from ipadmiss,disbillmast,patinsurance "
            status = status & " ,INS_CLAIMSTATUS"
            status = status & " ,Ins_CheckedBill "
            If SearchMode = "BC" Then
            ElseIf SearchMode = "BP" Then
            End If
            ' The policy must belong to the admitted patient, and the INS_SLNO link below ties
            ' bill, admission and policy together.
            status = status & "where patinsurance.PT_NO  = ipadmiss.PT_NO  "
            If CustomerCode <> "" Then
                ' The main IP customer filter reads the bill's cu_code; because all conditions are
                ' ANDed, its place before the hospital filter does not change the result.
                status = status & " AND disbillmast.cu_code ='" & CustomerCode.Replace("'", "''") & "' "
            End If
            If Centralhospital = "Y" Then
                status = status & " and disBILLMAST.mh_code=PATINSURANCE.PTC_MHCODE      AND PATINSURANCE.PTC_MHCODE='" & HttpContext.Current.Session("HoCode").ToString.Trim().Replace("'", "''") & "'"
            End If
            If SearchMode <> "BP" Then
                ' Outside BP mode only IP bills with DMC_CACR 'R', no cancel flag and a positive
                ' credit are listed.
                status = status & "and disbillmast.DMC_CACR   = 'R'  and nvl(disbillmast.DMC_CANCEL,'N')='N' "
                status = status & " and nvl(disbillmast.DMN_CREDIT,0) > 0 "
            End If
            ' The bill joins its admission by IP number, so a bill with no IPADMISS row is not
            ' listed.
            status = status & "and disbillmast.IP_NO = ipadmiss.IP_NO "
            ' The main IP row takes its policy from the admission's INS_SLNO rather than from the
            ' bill.
            status = status & "and patinsurance.INS_SLNO = ipadmiss.INS_SLNO "
            status = status & "  AND INS_CLAIMSTATUS.INS_MAINSLNO=disbillmast.DMC_SLNO  "
            status = status & "and   Ins_CheckedBill.BILLNO      =    disbillmast.DM_NO AND Ins_CheckedBill.MODULESLNO=disbillmast.DMC_SLNO AND  Ins_CheckedBill.Ins_Check in('S','F') "
            If SearchMode = "BC" Then
            ElseIf SearchMode = "BP" Then
                status = status & "   AND INS_CLAIMSTATUS.INC_TOPBILL= 'N' "
            End If
            If PatientID.Trim.Length > 0 Then
                ' Here the PatientID filter reads the policy's PT_NO, which the join keeps equal
                ' to the admission's patient number.
                status = status & "and patinsurance.PT_NO like  '%" & PatientID.Trim.Replace("'", "''") & "%' "
            End If
            If PatientName.Trim.Length > 0 Then
                ' The name filter reads the name held on the admission.
                status = status & "and Upper(ipadmiss.PTC_PTNAME) like  '%" & PatientName.ToUpper.Trim.Replace("'", "''") & "%' "
            End If
            If BillNo.Trim.Length > 0 Then
                status = status & "and disbillmast.DM_NO = '" & BillNo.Trim.Replace("'", "''") & "' "
            End If
            If SerialNo.Trim.Length > 0 Then
                status = status & "and disbillmast.DMC_SLNO = '" & SerialNo.Trim.Replace("'", "''") & "' "
            End If
            If Insurance.Trim.Length > 0 Then
                ' Unlike the OP branches, in_code is compared as stored, without InitCap, so the
                ' same Insurance text can match differently here.
                status = status & "and patinsurance.in_code like '" & Insurance.Trim.Replace("'", "''") & "' "
            End If
            If TPA.Trim.Length > 0 Then
                status = status & "and nvl(tp_code,'N') like '" & TPA.Trim.Replace("'", "''") & "' "
            End If
            If billeddate.Length > 0 Then
                ' IP rows are filtered by the bill date DMD_DATE.
                status = status & "and disbillmast.DMD_DATE between " & billeddate & " "
            End If
            If IP = True Then
                status = status & "and 'IP'='IP' "
            Else
                status = status & "and 'IP'='' "
            End If
            '' second ip copay
            status = status & "union all "
            ' The IP co-pay branch repeats the main IP columns except for the due, credit, claim
            ' and TOPUP values.
            status = status & "SELECT 'IPC' AS MODULE,'IP' AS MODULENAME,DISBILLMAST.CN_CODE CN_CODE, DISBILLMAST.DMC_SLNO AS SERIAL, PATINSURANCE.INS_SLNO, PATINSURANCE.PT_NO,PATINSURANCE.INS_POLICYNO  AS INS_POLICYNO,IPADMISS.SA_CODE,Initcap((select salutation.sac_alias from salutation where salutation.sa_code = ipadmiss.sa_code) || '.' || IPADMISS.PTC_PTNAME),'', "
            ' Due on the co-pay side is the NVL'd co-pay credit less all active IPC collections
            ' for the serial. Example: a co-pay credit of 400 with 150 collected gives 250.
            status = status & " nvl(DISBILLMAST.DMN_COPAYDED_CREDIT,0)-(SELECT NVL(SUM(RCN_AMOUNT),0) + NVL(SUM(RSN_TDS),0) + NVL(SUM(RDN_DISCOUNT),0) + NVL(SUM(RCN_DISPUT),0)  FROM RECPCOLLECTIONDETL WHERE MODULESLNO=DISBILLMAST.DMC_SLNO AND MODULES='IPC' AND NVL(RCC_CANCEL,'N')='N') DUEAMOUNT,(select Max(INS_CLAIMSTATUS.INN_NUMBER)from INS_CLAIMSTATUS where INS_CLAIMSTATUS.INS_MAINSLNO=disbillmast.DMC_SLNO) INN_NUMBER ,(Select INS_DESP_STATUS from INS_ECLAIMSUB where INS_ECLAIMSUB.INN_SUBNO in(select MAX(INS_SUBNO)from INS_CLAIMSTATUS where INS_CLAIMSTATUS.INS_MAINSLNO= disbillmast.DMC_SLNO)) Mailstatus,INS_CLAIMSTATUS.INS_SLNO as Checkno,(Select Max(INS_CHECKEDBILL.INN_VERIFYCOUNT) from INS_CHECKEDBILL where  Ins_CheckedBill.MODULESLNO=disbillmast.DMC_SLNO) verifynum, "
            If Centralhospital = "Y" Then
                status = status & "                 (select ou_code from IPPARAM where mh_code ='" & Replace(HoCode, "'", "''") & "' ) OUCODE, "
                status = status & " (select OUC_DESC from outlet where ou_code in (select ou_code from IPPARAM where mh_code ='" & Replace(HoCode, "'", "''") & "' ) ) OUTLET , "
            Else
                status = status & "                 (select ou_code from ipparam) OUCODE, "
                status = status & " (SELECT OUC_DESC FROM OUTLET WHERE OU_CODE = (SELECT OU_CODE FROM IPPARAM ) ) OUTLET , "
            End If
            status = status & "PATINSURANCE.IN_CODE, PO_CODE, TP_CODE, IND_MAXLIMIT TOT_AMT_SANCTIONED, "
            status = status & "DISBILLMAST.DM_NO ,DISBILLMAST.DMD_DATE, "
            status = status & "Disbillmast.Dmn_Netamt+(Nvl(Dmn_Salestaxch,0)+Nvl(Dmn_Salestaxcr,0)+Nvl(Dmn_Cessch,0)+Nvl(Dmn_Cesscr,0))  "
            status = status & " -   nvl(( select sum( nvl(Iprefundmast.RIN_NETAMT,0) + nvl(Iprefundmast.RIN_TOTTAX,0) ) "
            status = status & "  From Iprefundmast Where Iprefundmast.Ric_Cacr='R' And Nvl(Iprefundmast.Ric_Cancel,'N')='N'  "
            status = status & " And Iprefundmast.Dmc_Slno = Disbillmast.Dmc_Slno),0) Dmn_Netamt, "
            status = status & "'IP' Bill,'N' Con,Disbillmast.Dmc_Slno,"
            status = status & " Disbillmast.DMN_FINALPTPAYABLE  -  Nvl((Select Sum(Nvl(RIN_PTPAYABLE,0)) "
            status = status & " From Iprefundmast Where Iprefundmast.Ric_Cacr='R' And Nvl(Iprefundmast.Ric_Cancel,'N')='N'  "
            status = status & " And Iprefundmast.Dmc_Slno = Disbillmast.Dmc_Slno),0) DMN_PTPAYABLE ,  "
            ' The bill's co-pay credit is not NVL'd in this column, so a NULL co-pay credit gives
            ' a NULL CREDITAMOUNT even though DUEAMOUNT treats it as zero.
            status = status & "DISBILLMAST.DMN_COPAYDED_CREDIT -  "
            status = status & "NVL((SELECT SUM(NVL(RIN_COPAYDED_CREDIT,0)) FROM IPREFUNDMAST WHERE IPREFUNDMAST.RIC_CACR='R' AND "
            status = status & "NVL(IPREFUNDMAST.RIC_CANCEL,'N')='N' AND IPREFUNDMAST.DMC_SLNO = DISBILLMAST.DMC_SLNO),0), "
            ' INSURANCECLAIM for IP co-pay rows comes from DMC_TOPUPCLAIM.
            status = status & "DISBILLMAST.DMD_DATE,DISBILLMAST.DMC_TOPUPCLAIM DMC_INSCLAIM "
            status = status & " ,(SELECT InitCap(INC_DESC) INC_DESC   FROM INSURANCEMASTER  WHERE IN_CODE = PATINSURANCE.IN_CODE) INSURANCE,(SELECT InitCap(DOC_NAME) Doctor FROM DOCTOR WHERE DO_CODE = DISBILLMAST.DO_CODE) Doctor,(SELECT InitCap(TPA_NAME) TPA_NAME FROM TPAMASTER WHERE TP_CODE=PATINSURANCE.TP_CODE) TPA "
            ' TOPUP 'Y' sends this row to the checked-bill row whose INC_TOPUPCLAIM is 'Y' in the
            ' outer join.
            status = status & " ,DISBILLMAST.IP_NO IPNO,DISBILLMAST.MH_CODE,'Y' TOPUP ,'' As Customer,'' As CUCODE "
            status = status & "FROM IPADMISS,DISBILLMAST,PATINSURANCE "
            status = status & " ,INS_CLAIMSTATUS "
            status = status & " ,Ins_CheckedBill "
            If SearchMode = "BC" Then
            ElseIf SearchMode = "BP" Then
            End If
            status = status & "where patinsurance.PT_NO  = ipadmiss.PT_NO  "
            ' The co-pay policy comes from DMC_COPAYDED_INSSLNO, and the PT_NO join above still
            ' requires it to belong to the admitted patient.
            status = status & "and patinsurance.INS_SLNO = disbillmast.DMC_COPAYDED_INSSLNO "
            If CustomerCode <> "" Then
                ' The IP co-pay customer is matched on DMC_COPAYDED_CUCODE, not on cu_code.
                status = status & " AND disbillmast.DMC_COPAYDED_CUCODE ='" & CustomerCode.Replace("'", "''") & "' "
            End If
            If Centralhospital = "Y" Then
                status = status & " and disBILLMAST.mh_code=PATINSURANCE.PTC_MHCODE      AND PATINSURANCE.PTC_MHCODE='" & HttpContext.Current.Session("HoCode").ToString.Trim().Replace("'", "''") & "'"
            End If
            If SearchMode <> "BP" Then
                status = status & "and disbillmast.DMC_CACR   = 'R'  and nvl(disbillmast.DMC_CANCEL,'N')='N' "
                ' Outside BP mode the co-pay row needs a positive co-pay credit, so a bill with
                ' none shows only on the main side.
                status = status & " and nvl(disbillmast.DMN_COPAYDED_CREDIT,0) > 0 "
            End If
            ' Unlike the main IP branch, the co-pay branch does not link the policy through the
            ' admission's INS_SLNO.
            status = status & "and disbillmast.IP_NO = ipadmiss.IP_NO "
            status = status & "  AND INS_CLAIMSTATUS.INS_MAINSLNO=disbillmast.DMC_SLNO  "
            status = status & "and   Ins_CheckedBill.BILLNO      =    disbillmast.DM_NO AND Ins_CheckedBill.MODULESLNO=disbillmast.DMC_SLNO AND  Ins_CheckedBill.Ins_Check in('S','F') "
            If SearchMode = "BC" Then
            ElseIf SearchMode = "BP" Then
                status = status & "   AND INS_CLAIMSTATUS.INC_TOPBILL= 'Y' "
            End If
            If PatientID.Trim.Length > 0 Then
                status = status & "and patinsurance.PT_NO like  '%" & PatientID.Trim.Replace("'", "''") & "%' "
            End If
            If PatientName.Trim.Length > 0 Then
                status = status & "and Upper(ipadmiss.PTC_PTNAME) like  '%" & PatientName.ToUpper.Trim.Replace("'", "''") & "%' "
            End If
            If BillNo.Trim.Length > 0 Then
                status = status & "and disbillmast.DM_NO = '" & BillNo.Trim.Replace("'", "''") & "' "
            End If
            If SerialNo.Trim.Length > 0 Then
                status = status & "and disbillmast.DMC_SLNO = '" & SerialNo.Trim.Replace("'", "''") & "' "
            End If
            If Insurance.Trim.Length > 0 Then
                status = status & "and patinsurance.in_code like '" & Insurance.Trim.Replace("'", "''") & "' "
            End If
            If TPA.Trim.Length > 0 Then
                status = status & "and nvl(tp_code,'N') like '" & TPA.Trim.Replace("'", "''") & "' "
            End If
            If billeddate.Length > 0 Then
                status = status & "and disbillmast.DMD_DATE between " & billeddate & " "
            End If
            If IP = True Then
                status = status & "and 'IP'='IP' "
            Else
                status = status & "and 'IP'='' "
            End If
            ''Third Pharmacy BILL
            status = status & "union all "
            ' Pharmacy bills carry the patient name and salutation themselves and link to the
            ' policy only through INS_SLNO, with no join to PATIENT. Names here are upper-cased,
            ' while other branches use InitCap.
            status = status & "select 'PBL' as Module,'Pharmacy' as ModuleName,PBILLMAST.PC_CNTRCODE CN_CODE, pbillmast.BMC_SLNO AS Serial, patinsurance.INS_SLNO, patinsurance.PT_NO,PATINSURANCE.INS_POLICYNO  AS INS_POLICYNO,pbillmast.sa_code,UPPER((select salutation.sac_alias from salutation where salutation.sa_code = pbillmast.sa_code) || '.' || pbillmast.HOC_PTNAME),'', "
            ' Pharmacy credit includes credited sales tax and cess, and the collections side adds
            ' pharmacy tax and cess receipts. Example: 800 + 40 + 8 = 848 credit, less 500
            ' collected, 20 tax and 4 cess received, gives 324 due.
            status = status & " (pbillmast.BMN_CREDIT+ nvl(pbillmast.BMN_SALETAXCR,0)+nvl(pbillmast.BMN_CESSCR,0))-(select NVL(SUM(RCN_AMOUNT),0) + NVL(SUM(RSN_TDS),0) + NVL(SUM(RDN_DISCOUNT),0) + NVL(SUM(RCN_DISPUT),0) + NVL(SUM(RSN_PHSALETAX),0) + NVL(SUM(RSN_PHCESS),0) from RECPCOLLECTIONDETL where moduleslno=pbillmast.BMC_SLNO and modules='PBL' and NVL(RCC_CANCEL,'N')='N') DUEAMOUNT ,(select Max(INS_CLAIMSTATUS.INN_NUMBER)from INS_CLAIMSTATUS where INS_CLAIMSTATUS.INS_MAINSLNO=pbillmast.BMC_SLNO) INN_NUMBER,(Select INS_DESP_STATUS from INS_ECLAIMSUB where INS_ECLAIMSUB.INN_SUBNO in(select MAX(INS_SUBNO)from INS_CLAIMSTATUS where INS_CLAIMSTATUS.INS_MAINSLNO= pbillmast.BMC_SLNO)) Mailstatus,INS_CLAIMSTATUS.INS_SLNO as Checkno, (Select Max(INS_CHECKEDBILL.INN_VERIFYCOUNT) from INS_CHECKEDBILL where  Ins_CheckedBill.MODULESLNO=pbillmast.BMC_SLNO) verifynum, "
            ' Pharmacy rows take the outlet code from the bill itself rather than from a parameter
            ' table, so the HoCode argument has no effect on them.
            status = status & "                  PBILLMAST.ou_code OUCODE, "
            status = status & " (select OUC_DESC from outlet where ou_code=PBILLMAST.OU_CODE) OUTLET , "
            status = status & "patinsurance.IN_CODE, PO_CODE, TP_CODE, IND_MAXLIMIT TOT_AMT_SANCTIONED, "
            ' The pharmacy bill number and date fill the OPNO and OPDATE positions.
            status = status & "pbillmast.BM_NO ,pbillmast.BMD_DATE,"
            ' Pharmacy net adds charged and credited tax and cess, each NVL'd, while the bill's
            ' own net amount is not NVL'd.
            status = status & " pbillmast.BMN_NETAMT+ (nvl(BMN_SALETAXCH,0)+nvl(BMN_SALETAXCR,0)+nvl(BMN_CESSCH,0)+nvl(BMN_CESSCR,0))    "
            ' Pharmacy returns are summed over all active mretmast rows, so several returns per
            ' bill are allowed here.
            status = status & " - nvl((select sum( nvl(mretmast.MRN_NETAMT,0) + nvl(mretmast.MRN_SALETAXCH,0) + nvl(MRETMAST.MRN_CESSCR,0)        "
            status = status & " + nvl(mretmast.MRN_SALETAXCR,0) + nvl(mretmast.MRN_CESSCH,0) )    from mretmast where mretmast.MRC_CACR ='R' and nvl(mretmast.MRC_CANCEL,'N')='N'         "
            status = status & "  and mretmast.bmc_slno = pbillmast.bmc_slno ),0) BMN_NETAMT ,       "
            status = status & "'PH' bill,'N' con,pbillmast.BMC_SLNO,"
            ' Patient payable is the final payable less the final patient payable of active
            ' returns.
            status = status & " pbillmast.RPN_FINALPTPAYABLE - nvl((select sum( nvl(mretmast.RPN_FINALRTPTPAYABLE,0) )  "
            status = status & "  from mretmast where mretmast.MRC_CACR ='R' and nvl(mretmast.MRC_CANCEL,'N')='N'        "
            status = status & "  and mretmast.bmc_slno = pbillmast.bmc_slno ),0) ,       "
            ' CREDITAMOUNT is credit plus credited tax and cess, less the credit, cess and tax of
            ' active returns. Example: 848 less one return of 100 + 2 + 10 gives 736.
            status = status & "  (pbillmast.BMN_CREDIT+ nvl(pbillmast.BMN_SALETAXCR,0)+nvl(pbillmast.BMN_CESSCR,0)) -       "
            status = status & " nvl((select sum(nvl(BMN_RTCREDIT,0)   + nvl(MRETMAST.MRN_CESSCR,0) + nvl(mretmast.MRN_SALETAXCR,0)   )          "
            status = status & "   from mretmast where mretmast.MRC_CACR ='R' and nvl(mretmast.MRC_CANCEL,'N')='N'       "
            status = status & "     and mretmast.bmc_slno = pbillmast.bmc_slno ),0) ,    "
            ' INSURANCECLAIM for pharmacy rows comes from the bill's bmc_insclame value.
            status = status & " pbillmast.BMD_DATE,pbillmast.bmc_insclame "
            status = status & " ,(SELECT InitCap(INC_DESC) INC_DESC  FROM insurancemaster  WHERE IN_CODE = PATINSURANCE.IN_CODE) Insurance,(SELECT InitCap(DOC_NAME) Doctor FROM DOCTOR WHERE DO_CODE = PBILLMAST.DO_CODE) Doctor,(select InitCap(TPA_NAME) TPA_NAME from TPAMASTER where TP_CODE=PATINSURANCE.TP_CODE) TPA "
            status = status & " ,pbillmast.IP_NO IPNO,pbillmast.MH_CODE,'N' TOPUP ,'' As Customer,'' As CUCODE "
            ' Pharmacy joins only PBILLMAST and the policy, so a bill whose INS_SLNO has no policy
            ' row is not listed.
            status = status & "from pbillmast,patinsurance "
            status = status & " ,INS_CLAIMSTATUS "
            status = status & " ,Ins_CheckedBill "
            If SearchMode = "BC" Then
            ElseIf SearchMode = "BP" Then
            End If
            status = status & "where  "
            ' The main pharmacy row links the policy by the bill's own INS_SLNO.
            status = status & "patinsurance.INS_SLNO = pbillmast.INS_SLNO  "

            If SearchMode <> "BP" Then
                ' Outside BP mode a pharmacy bill needs a positive credit, BMC_CACR 'R', no cancel
                ' flag and a claim flag of 'S'.
                status = status & "and nvl(pbillmast.BMN_CREDIT,0) > 0 "
                ' NVL(...,'0')='S' means a bill with no claim flag is never listed outside BP
                ' mode.
                status = status & "and pbillmast.BMC_CACR   = 'R' and nvl(pbillmast.BMC_CANCEL,'N')='N' and nvl(BMC_CLAIM,'0')='S'  "
            End If
            status = status & "  AND INS_CLAIMSTATUS.INS_MAINSLNO=pbillmast.BMC_SLNO  "
            status = status & "and   Ins_CheckedBill.BILLNO      =    pbillmast.BM_NO AND Ins_CheckedBill.MODULESLNO=pbillmast.BMC_SLNO AND  Ins_CheckedBill.Ins_Check in('S','F') "
            ' The pharmacy hospital condition follows the claim joins; all conditions are ANDed,
            ' so its position does not change the result.
            If Centralhospital = "Y" Then
                status = status & " and PBILLMAST.mh_code=PATINSURANCE.PTC_MHCODE      AND PATINSURANCE.PTC_MHCODE='" & HttpContext.Current.Session("HoCode").ToString.Trim().Replace("'", "''") & "'"
            End If
            If SearchMode = "BC" Then
            ElseIf SearchMode = "BP" Then
                status = status & "   AND INS_CLAIMSTATUS.INC_TOPBILL= 'N' "
            End If
            If PatientID.Trim.Length > 0 Then
                status = status & "and patinsurance.PT_NO like  '%" & PatientID.Trim.Replace("'", "''") & "%' "
            End If
            If PatientName.Trim.Length > 0 Then
                ' The name filter reads the name stored on the pharmacy bill, upper-cased on both
                ' sides.
                status = status & "and UPPER(pbillmast.HOC_PTNAME) like  '%" & PatientName.ToUpper.Trim.Replace("'", "''") & "%' "
            End If
            If BillNo.Trim.Length > 0 Then
                status = status & "and pbillmast.BM_NO = '" & BillNo.Trim.Replace("'", "''") & "' "
            End If
            If SerialNo.Trim.Length > 0 Then
                status = status & "and pbillmast.BMC_SLNO = '" & SerialNo.Trim.Replace("'", "''") & "' "
            End If
            If Insurance.Trim.Length > 0 Then
                status = status & "and patinsurance.in_code like '" & Insurance.Trim.Replace("'", "''") & "' "
            End If
            If TPA.Trim.Length > 0 Then
                status = status & "and nvl(tp_code,'N') like '" & TPA.Trim.Replace("'", "''") & "' "
            End If
            If billeddate.Length > 0 Then
                ' Pharmacy rows are filtered by BMD_DATE.
                status = status & "and pbillmast.BMD_DATE between " & billeddate & " "
            End If
            If Pharmacy = True Then
                status = status & "and 'PH'='PH' "
            Else
                status = status & "and 'PH'='' "
            End If
            ' The pharmacy customer filter comes after the branch flag, and ANDed conditions give
            ' the same result in any order.
            If CustomerCode <> "" Then
                status = status & " AND pbillmast.cu_code ='" & CustomerCode.Replace("'", "''") & "' "
            End If
            ''Third phrmacy bill copay
            status = status & "union all "
            ' The pharmacy co-pay branch keeps the main pharmacy column layout and differs only in
            ' DUEAMOUNT, INSURANCECLAIM and TOPUP.
            status = status & "select 'PBL' as Module,'Pharmacy' as ModuleName,PBILLMAST.PC_CNTRCODE CN_CODE, pbillmast.BMC_SLNO AS Serial, patinsurance.INS_SLNO, patinsurance.PT_NO,PATINSURANCE.INS_POLICYNO  AS INS_POLICYNO,pbillmast.sa_code,UPPER((select salutation.sac_alias from salutation where salutation.sa_code = pbillmast.sa_code) || '.' || pbillmast.HOC_PTNAME),'', "
            ' Due here is BMN_COPAYDED_CREDIT, not NVL'd, less all active PBL collections
            ' including pharmacy tax and cess, so a NULL co-pay credit gives a NULL due, which
            ' fails DUEAMOUNT>0.
            status = status & " pbillmast.BMN_COPAYDED_CREDIT-(select NVL(SUM(RCN_AMOUNT),0) + NVL(SUM(RSN_TDS),0) + NVL(SUM(RDN_DISCOUNT),0) + NVL(SUM(RCN_DISPUT),0) + NVL(SUM(RSN_PHSALETAX),0) + NVL(SUM(RSN_PHCESS),0)  from RECPCOLLECTIONDETL where moduleslno=pbillmast.BMC_SLNO and modules='PBL' and NVL(RCC_CANCEL,'N')='N') DUEAMOUNT ,(select Max(INS_CLAIMSTATUS.INN_NUMBER)from INS_CLAIMSTATUS where INS_CLAIMSTATUS.INS_MAINSLNO=pbillmast.BMC_SLNO) INN_NUMBER,(Select INS_DESP_STATUS from INS_ECLAIMSUB where INS_ECLAIMSUB.INN_SUBNO in(select MAX(INS_SUBNO)from INS_CLAIMSTATUS where INS_CLAIMSTATUS.INS_MAINSLNO= pbillmast.BMC_SLNO)) Mailstatus,INS_CLAIMSTATUS.INS_SLNO as Checkno,(Select Max(INS_CHECKEDBILL.INN_VERIFYCOUNT) from INS_CHECKEDBILL where Ins_CheckedBill.MODULESLNO=pbillmast.BMC_SLNO) verifynum, "
            status = status & "                  PBILLMAST.ou_code OUCODE, "
            status = status & " (select OUC_DESC from outlet where ou_code=PBILLMAST.OU_CODE) OUTLET , "
            status = status & "patinsurance.IN_CODE, PO_CODE, TP_CODE, IND_MAXLIMIT TOT_AMT_SANCTIONED, "
            status = status & "pbillmast.BM_NO ,pbillmast.BMD_DATE,"
            status = status & " pbillmast.BMN_NETAMT+ (nvl(BMN_SALETAXCH,0)+nvl(BMN_SALETAXCR,0)+nvl(BMN_CESSCH,0)+nvl(BMN_CESSCR,0))    "
            status = status & " - nvl((select sum( nvl(mretmast.MRN_NETAMT,0) + nvl(mretmast.MRN_SALETAXCH,0) + nvl(MRETMAST.MRN_CESSCR,0)        "
            status = status & " + nvl(mretmast.MRN_SALETAXCR,0) + nvl(mretmast.MRN_CESSCH,0) )    from mretmast where mretmast.MRC_CACR ='R' and nvl(mretmast.MRC_CANCEL,'N')='N'         "
            status = status & "  and mretmast.bmc_slno = pbillmast.bmc_slno ),0) BMN_NETAMT ,       "
            status = status & "'PH' bill,'N' con,pbillmast.BMC_SLNO,"
            status = status & " pbillmast.RPN_FINALPTPAYABLE - nvl((select sum( nvl(mretmast.RPN_FINALRTPTPAYABLE,0) )  "
            status = status & "  from mretmast where mretmast.MRC_CACR ='R' and nvl(mretmast.MRC_CANCEL,'N')='N'        "
            status = status & "  and mretmast.bmc_slno = pbillmast.bmc_slno ),0) ,       "
            status = status & "  (pbillmast.BMN_CREDIT+ nvl(pbillmast.BMN_SALETAXCR,0)+nvl(pbillmast.BMN_CESSCR,0)) -       "
            status = status & "  nvl((select sum(nvl(BMN_RTCREDIT,0)   + nvl(MRETMAST.MRN_CESSCR,0) + nvl(mretmast.MRN_SALETAXCR,0)   )         "
            status = status & "   from mretmast where mretmast.MRC_CACR ='R' and nvl(mretmast.MRC_CANCEL,'N')='N'       "
            status = status & "     and mretmast.bmc_slno = pbillmast.bmc_slno ),0) ,    "
            ' BMC_TOPUPCLAIM fills INSURANCECLAIM and, outside BP mode, must also equal 'S' for
            ' the row to be listed.
            status = status & " pbillmast.BMD_DATE,pbillmast.BMC_TOPUPCLAIM "
            status = status & " ,(SELECT InitCap(INC_DESC) INC_DESC  FROM insurancemaster  WHERE IN_CODE = PATINSURANCE.IN_CODE) Insurance,(SELECT InitCap(DOC_NAME) Doctor FROM DOCTOR WHERE DO_CODE = PBILLMAST.DO_CODE) Doctor,(select InitCap(TPA_NAME) TPA_NAME from TPAMASTER where TP_CODE=PATINSURANCE.TP_CODE) TPA "
            status = status & " ,pbillmast.IP_NO IPNO,pbillmast.MH_CODE,'Y' TOPUP ,'' As Customer,'' As CUCODE "
            status = status & "from pbillmast,patinsurance "
            status = status & " ,INS_CLAIMSTATUS"
            status = status & " ,Ins_CheckedBill "
            If SearchMode = "BC" Then
            ElseIf SearchMode = "BP" Then
            End If
            status = status & "where  "
            ' The pharmacy co-pay policy comes from BMC_COPAYDED_INSSLNO.
            status = status & "patinsurance.INS_SLNO = pbillmast.BMC_COPAYDED_INSSLNO  "

            If SearchMode <> "BP" Then
                ' A pharmacy co-pay row needs a positive co-pay credit, whatever the main credit
                ' is.
                status = status & "and nvl(pbillmast.BMN_COPAYDED_CREDIT,0) > 0 "
                status = status & "and pbillmast.BMC_CACR   = 'R' and nvl(pbillmast.BMC_CANCEL,'N')='N' and nvl(BMC_TOPUPCLAIM,'0')='S'  "
            End If
            status = status & " AND INS_CLAIMSTATUS.INS_MAINSLNO=pbillmast.BMC_SLNO  "
            status = status & "and   Ins_CheckedBill.BILLNO      =    pbillmast.BM_NO AND Ins_CheckedBill.MODULESLNO=pbillmast.BMC_SLNO AND  Ins_CheckedBill.Ins_Check in('S','F') "
            If Centralhospital = "Y" Then
                status = status & " and PBILLMAST.mh_code=PATINSURANCE.PTC_MHCODE      AND PATINSURANCE.PTC_MHCODE='" & HttpContext.Current.Session("HoCode").ToString.Trim().Replace("'", "''") & "'"
            End If
            If SearchMode = "BC" Then
            ElseIf SearchMode = "BP" Then
                status = status & "   AND INS_CLAIMSTATUS.INC_TOPBILL= 'Y' "
            End If
            If PatientID.Trim.Length > 0 Then
                status = status & "and patinsurance.PT_NO like  '%" & PatientID.Trim.Replace("'", "''") & "%' "
            End If
            If PatientName.Trim.Length > 0 Then
                status = status & "and UPPER(pbillmast.HOC_PTNAME) like  '%" & PatientName.ToUpper.Trim.Replace("'", "''") & "%' "
            End If
            If BillNo.Trim.Length > 0 Then
                status = status & "and pbillmast.BM_NO = '" & BillNo.Trim.Replace("'", "''") & "' "
            End If
            If SerialNo.Trim.Length > 0 Then
                status = status & "and pbillmast.BMC_SLNO = '" & SerialNo.Trim.Replace("'", "''") & "' "
            End If
            If Insurance.Trim.Length > 0 Then
                status = status & "and patinsurance.in_code like '" & Insurance.Trim.Replace("'", "''") & "' "
            End If
            If TPA.Trim.Length > 0 Then
                status = status & "and nvl(tp_code,'N') like '" & TPA.Trim.Replace("'", "''") & "' "
            End If
            If billeddate.Length > 0 Then
                status = status & "and pbillmast.BMD_DATE between " & billeddate & " "
            End If
            If Pharmacy = True Then
                status = status & "and 'PH'='PH' "
            Else
                status = status & "and 'PH'='' "
            End If
            If CustomerCode <> "" Then
                ' Unlike the OP and IP co-pay branches, the pharmacy co-pay customer filter reads
                ' cu_code.
                status = status & " AND pbillmast.cu_code ='" & CustomerCode.Replace("'", "''") & "' "
            End If
            ''4th Billing
            status = status & "union all "
            ' Billing bills hold the patient name themselves and join the policy by both PT_NO and
            ' INS_SLNO.
            status = status & "select 'BIL' as Module,'Billing' as ModuleName,BILLMAST.CN_CODE CN_CODE, billmast.BMC_SLNO AS Serial, patinsurance.INS_SLNO, patinsurance.PT_NO,PATINSURANCE.INS_POLICYNO  AS INS_POLICYNO,billmast.sa_code,Initcap((select salutation.sac_alias from salutation where salutation.sa_code = billmast.sa_code) || '.' || billmast.PTC_NAME) ,'', "
            ' Billing due is credit less active BIL collections, without the pharmacy tax and cess
            ' columns.
            status = status & " billmast.BMN_CREDIT-(select NVL(SUM(RCN_AMOUNT),0) + NVL(SUM(RSN_TDS),0) + NVL(SUM(RDN_DISCOUNT),0) + NVL(SUM(RCN_DISPUT),0)  from RECPCOLLECTIONDETL where moduleslno=billmast.BMC_SLNO and modules='BIL' and NVL(RCC_CANCEL,'N')='N') DUEAMOUNT ,(select Max(INS_CLAIMSTATUS.INN_NUMBER)from INS_CLAIMSTATUS where INS_CLAIMSTATUS.INS_MAINSLNO=billmast.BMC_SLNO) INN_NUMBER,(Select INS_DESP_STATUS from INS_ECLAIMSUB where INS_ECLAIMSUB.INN_SUBNO in(select MAX(INS_SUBNO)from INS_CLAIMSTATUS where INS_CLAIMSTATUS.INS_MAINSLNO= billmast.BMC_SLNO)) Mailstatus,INS_CLAIMSTATUS.INS_SLNO as Checkno,(Select Max(INS_CHECKEDBILL.INN_VERIFYCOUNT) from INS_CHECKEDBILL where Ins_CheckedBill.MODULESLNO=billmast.BMC_SLNO) verifynum, "
            ' Like pharmacy, billing rows take the outlet from the bill itself.
            status = status & "                  BILLMAST.ou_code OUCODE, "
            status = status & " (select OUC_DESC from outlet where ou_code=BILLMAST.OU_CODE) OUTLET , "
            status = status & "patinsurance.IN_CODE, PO_CODE, TP_CODE, IND_MAXLIMIT TOT_AMT_SANCTIONED, "
            status = status & "billmast.BM_NO ,billmast.BMD_DATE, "
            ' Every part of the billing net amount is NVL'd, so a missing net, tax or cess counts
            ' as zero. Example: 500 + 25 + 5 - 30 refunded gives 500.
            status = status & " Nvl(billmast.BMN_NETAMT,0)+ Nvl(billmast.Bmn_Tottax,0) + Nvl(billmast.BMN_TOTCESS,0)             "
            status = status & " - nvl(( select sum( nvl(REFUNDBILLMAST.RFN_NETAMT,0) + nvl(RFN_TOTTAX,0) + nvl(RFN_TOTCESS,0) )             "
            status = status & " from REFUNDBILLMAST where REFUNDBILLMAST.RFC_CACR='R' and nvl(REFUNDBILLMAST.RFC_CANCEL,'N')='N' "
            status = status & " and REFUNDBILLMAST.bmc_slno=billmast.bmc_slno),0) ,                                              "
            status = status & "  'BL' bill,'N' con,  "
            ' Patient payable is the bill's RPN_PTPAYABLE less the patient payable of active
            ' refund bills.
            status = status & "  billmast.BMC_SLNO,billmast.RPN_PTPAYABLE  "
            status = status & "  - nvl((select sum(nvl(RPN_RTPTPAYABLE,0))  "
            status = status & "  from REFUNDBILLMAST where REFUNDBILLMAST.RFC_CACR='R' and nvl(REFUNDBILLMAST.RFC_CANCEL,'N')='N'  "
            status = status & "  and REFUNDBILLMAST.bmc_slno=billmast.bmc_slno),0) RPN_PTPAYABLE, "
            ' CREDITAMOUNT is the bill's credit less BMN_RTCREDIT of active refund bills.
            status = status & " billmast.BMN_CREDIT - nvl((select sum(nvl(BMN_RTCREDIT,0))   from REFUNDBILLMAST "
            status = status & "where REFUNDBILLMAST.RFC_CACR='R' and nvl(REFUNDBILLMAST.RFC_CANCEL,'N')='N' and REFUNDBILLMAST.bmc_slno=billmast.bmc_slno),0) , "
            ' INSURANCECLAIM for billing rows comes from bic_insclame.
            status = status & "billmast.BMD_DATE,billmast.bic_insclame "
            status = status & " ,(SELECT InitCap(INC_DESC) INC_DESC   FROM insurancemaster  WHERE IN_CODE = PATINSURANCE.IN_CODE) Insurance,(SELECT InitCap(DOC_NAME) Doctor FROM DOCTOR WHERE DO_CODE = BILLMAST.DO_CODE) Doctor,(select InitCap(TPA_NAME) TPA_NAME from TPAMASTER where TP_CODE=PATINSURANCE.TP_CODE) TPA "
            ' Billing has no co-pay branch, so every billing row carries TOPUP 'N'.
            status = status & " ,billmast.IP_NO IPNO,billmast.MH_CODE,'N' TOPUP ,'' As Customer,'' As CUCODE "
            status = status & "from billmast,patinsurance "
            status = status & " ,INS_CLAIMSTATUS "
            status = status & " ,Ins_CheckedBill "
            If SearchMode = "BC" Then
            ElseIf SearchMode = "BP" Then
            End If
            ' The policy must belong to the bill's patient and must also match the bill's
            ' INS_SLNO, joined further down.
            status = status & "where patinsurance.PT_NO  = billmast.PT_NO "
            If SearchMode <> "BP" Then
                status = status & "and nvl(billmast.BMN_CREDIT,0) > 0 "
                ' Outside BP mode BIC_CLAIM must be 'S'; a NULL flag becomes 'N' and is excluded.
                status = status & "   AND NVL(BIC_CLAIM,'N')    ='S' "
                status = status & "and billmast.BMC_CACR   = 'R' and nvl(billmast.BMC_CANCEL,'N')='N'   "
            End If
            status = status & "and patinsurance.INS_SLNO = billmast.INS_SLNO "
            If Centralhospital = "Y" Then
                status = status & " and BILLMAST.mh_code=PATINSURANCE.PTC_MHCODE      AND PATINSURANCE.PTC_MHCODE='" & HttpContext.Current.Session("HoCode").ToString.Trim().Replace("'", "''") & "'"
            End If
            status = status & "  AND INS_CLAIMSTATUS.INS_MAINSLNO=billmast.BMC_SLNO  "
            status = status & "and   Ins_CheckedBill.BILLNO      =    billmast.BM_NO AND Ins_CheckedBill.MODULESLNO=billmast.BMC_SLNO AND  Ins_CheckedBill.Ins_Check in('S','F') "
            If SearchMode = "BC" Then
            ElseIf SearchMode = "BP" Then
                status = status & "   AND INS_CLAIMSTATUS.INC_TOPBILL= 'N' "
            End If
            If PatientID.Trim.Length > 0 Then
                status = status & "and patinsurance.PT_NO like  '%" & PatientID.Trim.Replace("'", "''") & "%' "
            End If
            If PatientName.Trim.Length > 0 Then
                status = status & "and Upper(billmast.PTC_NAME) like  '%" & PatientName.ToUpper.Trim.Replace("'", "''") & "%' "
            End If
            If BillNo.Trim.Length > 0 Then
                status = status & "and billmast.BM_NO = '" & BillNo.Trim.Replace("'", "''") & "' "
            End If
            If SerialNo.Trim.Length > 0 Then
                status = status & "and billmast.BMC_SLNO = '" & SerialNo.Trim.Replace("'", "''") & "' "
            End If
            If Insurance.Trim.Length > 0 Then
                status = status & "and patinsurance.in_code like '" & Insurance.Trim.Replace("'", "''") & "' "
            End If
            If TPA.Trim.Length > 0 Then
                status = status & "and nvl(tp_code,'N') like '" & TPA.Trim.Replace("'", "''") & "' "
            End If
            If billeddate.Length > 0 Then
                status = status & "and billmast.BMD_DATE between " & billeddate & " "
            End If
            If Billing = True Then
                status = status & "and 'BL'='BL' "
            Else
                status = status & "and 'BL'='' "
            End If
            If CustomerCode <> "" Then
                status = status & " AND billmast.cu_code ='" & CustomerCode.Replace("'", "''") & "' "
            End If
            '' 5th OP Direct Bill
            status = status & "union all "

            ' Direct bills take the visit date from VISITKEY and the outlet from VW_OPPARAM, as
            ' the OP branches do.
            status = status & "select 'OPR' as Module,'OP Direct Bill' as ModuleName,RECEIPTMAST.CN_CODE CN_CODE, receiptmast.RPC_SLNO AS Serial, patinsurance.INS_SLNO, patinsurance.PT_NO,PATINSURANCE.INS_POLICYNO  AS INS_POLICYNO,Patient.sa_code,Initcap((select salutation.sac_alias from salutation where salutation.sa_code = patient.sa_code) || '.' ||Patient.PTC_PTNAME),'',  "
            ' Direct-bill due is receipt credit less active OPR collections.
            status = status & " receiptmast.RPN_CREDIT-(select NVL(SUM(RCN_AMOUNT),0) + NVL(SUM(RSN_TDS),0) + NVL(SUM(RDN_DISCOUNT),0) + NVL(SUM(RCN_DISPUT),0)  from RECPCOLLECTIONDETL where moduleslno=receiptmast.RPC_SLNO and modules='OPR' and NVL(RCC_CANCEL,'N')='N') DUEAMOUNT ,(select Max(INS_CLAIMSTATUS.INN_NUMBER)from INS_CLAIMSTATUS where INS_CLAIMSTATUS.INS_MAINSLNO=receiptmast.RPC_SLNO) INN_NUMBER,(Select INS_DESP_STATUS from INS_ECLAIMSUB where INS_ECLAIMSUB.INN_SUBNO in(select MAX(INS_SUBNO)from INS_CLAIMSTATUS where INS_CLAIMSTATUS.INS_MAINSLNO= receiptmast.RPC_SLNO)) Mailstatus,INS_CLAIMSTATUS.INS_SLNO as Checkno,(Select Max(INS_CHECKEDBILL.INN_VERIFYCOUNT) from INS_CHECKEDBILL where Ins_CheckedBill.MODULESLNO=receiptmast.RPC_SLNO) verifynum, "
            status = status & "                 (select opc_oucode from VW_OPPARAM where mh_code ='" & Replace(HoCode, "'", "''") & "') OUCODE, "
            status = status & "" & " (SELECT OUC_DESC FROM OUTLET WHERE OU_CODE = (SELECT OPC_OUCODE FROM VW_OPPARAM WHERE MH_CODE ='" & Replace(HoCode, "'", "''") & "') ) OUTLET , "
            status = status & "patinsurance.IN_CODE, PO_CODE, TP_CODE, IND_MAXLIMIT TOT_AMT_SANCTIONED, "
            ' The receipt number and date fill the OPNO and OPDATE positions.
            status = status & "receiptmast.RP_NO,receiptmast.RPD_DATE, "
            ' Direct-bill net adds tax but no cess, both NVL'd, before active refund receipts are
            ' deducted.
            status = status & " Nvl(receiptmast.RPN_NETAMT,0) + Nvl(Receiptmast.Rpn_Tottax,0) "
            status = status & "  -   nvl(( select sum( nvl(refundreceiptmast.RFN_NETAMT,0) + nvl(refundreceiptmast.RFN_TOTTAX,0) ) "
            status = status & " from refundreceiptmast where refundreceiptmast.RFC_CACR='R' and nvl(refundreceiptmast.RFC_CANCEL,'N') ='N'  "
            status = status & " and refundreceiptmast.RPC_SLNO = receiptmast.RPC_SLNO ),0) ,  "

            ' 'OB' marks direct bills in the Bill column.
            status = status & "'OB' bill,'N' con,receiptmast.RPC_SLNO, "

            status = status & " RPN_PTPAYABLE - nvl((select sum(nvl(RPN_RTPTPAYABLE,0))   from refundreceiptmast  "
            status = status & " where refundreceiptmast.RFC_CACR='R' and nvl(refundreceiptmast.RFC_CANCEL,'N') ='N'  "
            status = status & " and refundreceiptmast.RPC_SLNO = receiptmast.RPC_SLNO ),0) , "

            status = status & " RPN_CREDIT - nvl((select sum(nvl(RPN_RTCREDIT,0))   "
            status = status & "from refundreceiptmast where refundreceiptmast.RFC_CACR='R' and nvl(refundreceiptmast.RFC_CANCEL,'N') ='N' "
            ' VISITDATE comes from the visit key, and INSURANCECLAIM comes from rpc_claim.
            status = status & "and refundreceiptmast.RPC_SLNO = receiptmast.RPC_SLNO ),0) ,visitkey.VSD_DATE,receiptmast.rpc_claim "
            status = status & " ,(SELECT InitCap(INC_DESC) INC_DESC   FROM insurancemaster  WHERE IN_CODE = PATINSURANCE.IN_CODE) Insurance,(SELECT InitCap(DOC_NAME) Doctor FROM DOCTOR WHERE DO_CODE = receiptmast.DO_CODE) Doctor,(select InitCap(TPA_NAME) TPA_NAME from TPAMASTER where TP_CODE=PATINSURANCE.TP_CODE) TPA "
            ' Direct bills have no co-pay branch, so TOPUP is always 'N' here.
            status = status & " ,'' IPNO,receiptmast.MH_CODE,'N' TOPUP ,'' As Customer,'' As CUCODE "
            status = status & "from Patient,receiptmast,patinsurance,visitkey "
            status = status & " ,INS_CLAIMSTATUS "
            status = status & " ,Ins_CheckedBill "
            If SearchMode = "BC" Then
            ElseIf SearchMode = "BP" Then
            End If
            status = status & "where patinsurance.PT_NO  = Patient.PT_NO  "
            ' The visit is joined by the receipt's own VSC_SLNO, so a receipt with no visit row is
            ' not listed.
            status = status & "and  visitkey.VSC_SLNO    = receiptmast.VSC_SLNO "
            If SearchMode <> "BP" Then
                status = status & "and receiptmast.RPC_CACR   = 'R' and nvl(RPC_CANCEL,'N')='N' and  nvl(RPN_CREDIT,0) > 0 "
                ' A NULL claim flag becomes '0' and fails the 'S' test.
                status = status & " and nvl(RPC_CLAIM,'0')='S'  "
            End If
            ' The policy link uses the receipt's own INS_SLNO.
            status = status & "and patinsurance.INS_SLNO = receiptmast.INS_SLNO "
            If Centralhospital = "Y" Then
                status = status & " and RECEIPTMAST.mh_code=PATINSURANCE.PTC_MHCODE      AND PATINSURANCE.PTC_MHCODE='" & HttpContext.Current.Session("HoCode").ToString.Trim().Replace("'", "''") & "'"
            End If
            status = status & "   AND INS_CLAIMSTATUS.INS_MAINSLNO=receiptmast.RPC_SLNO  "
            status = status & "and   Ins_CheckedBill.BILLNO      =    receiptmast.RP_NO AND Ins_CheckedBill.MODULESLNO=receiptmast.RPC_SLNO AND  Ins_CheckedBill.Ins_Check in('S','F') "
            If SearchMode = "BC" Then
            ElseIf SearchMode = "BP" Then
                status = status & "   AND INS_CLAIMSTATUS.INC_TOPBILL= 'N' "
            End If
            If PatientID.Trim.Length > 0 Then
                status = status & "and patinsurance.PT_NO like  '%" & PatientID.Trim.Replace("'", "''") & "%' "
            End If
            If PatientName.Trim.Length > 0 Then
                status = status & "and Upper(Patient.PTC_PTNAME) like  '%" & PatientName.ToUpper.Trim.Replace("'", "''") & "%' "
            End If
            If BillNo.Trim.Length > 0 Then
                status = status & "and receiptmast.RP_NO = '" & BillNo.Trim.Replace("'", "''") & "' "
            End If
            If SerialNo.Trim.Length > 0 Then
                status = status & "and receiptmast.RPC_SLNO = '" & SerialNo.Trim.Replace("'", "''") & "' "
            End If
            If Insurance.Trim.Length > 0 Then
                status = status & "and patinsurance.in_code like '" & Insurance.Trim.Replace("'", "''") & "' "
            End If
            If TPA.Trim.Length > 0 Then
                status = status & "and nvl(tp_code,'N') like '" & TPA.Trim.Replace("'", "''") & "' "
            End If
            If billeddate.Length > 0 Then
                ' RPD_DATE is unqualified, so that column name must stay unique among the joined
                ' tables.
                status = status & "and RPD_DATE between " & billeddate & " "
            End If
            ' The OP flag also governs the direct-bill branch, so OP = False hides three branches.
            If OP = True Then
                status = status & "and 'OP'='OP' "
            Else
                status = status & "and 'OP'='' "
            End If
            If CustomerCode <> "" Then
                status = status & " AND receiptmast.cu_code ='" & CustomerCode.Replace("'", "''") & "' "
            End If
            If SearchMode = "PC" Then
                ' The outer query pairs each claim row with its checked-bill row by serial, module
                ' code and top-up flag. Main branches emit TOPUP 'N' and co-pay branches 'Y', so a
                ' co-pay row only meets the checked-bill row whose INC_TOPUPCLAIM is 'Y'.
                status = status & ") ListedClaims, INS_CHECKEDBILL ListedMast where ListedClaims.Serial=ListedMast.MODULESLNO(+) and  ListedClaims.Module=ListedMast.MODULES(+) and ListedClaims.Topup=ListedMast.INC_TOPUPCLAIM(+) "
                ' This condition has no (+) marker, so a claim with no matching INS_CHECKEDBILL
                ' row compares NULL with verifynum and is dropped. Of the checked-bill rows that
                ' do match, only the one with the highest verify count for the serial is kept.
                status = status & " AND ListedMast.INN_VERIFYCOUNT=verifynum "
                ' In Oracle a NULL Mailstatus fails "<> 'N'", so PC mode drops a claim whose
                ' latest submission has no INS_ECLAIMSUB row, as well as one marked 'N'.
                ' INN_NUMBER>=1 needs at least one INS_CLAIMSTATUS row, and DUEAMOUNT>0 drops
                ' settled claims.
                status = status & " AND DUEAMOUNT>0 AND INN_NUMBER>=1 AND Mailstatus <>'N'"
                ' Oracle requires each non-aggregated select expression to appear in GROUP BY, so
                ' these DECODEs must stay textually in step with the PC select list.
                status = status & " GROUP BY  DECODE(ListedMast.INS_CHECK,'F','ForVerifiedCheckList','P','ForPartiallyVerifiedCheckList','S','ForNonVerifiedCheckList'),DECODE(INN_NUMBER,'1','Completed RowLegends','2','Consulted Legends','Arrived Legends ') ,"
                ' Grouping on every selected column collapses identical rows, as DISTINCT already
                ' does, so the result holds one row per distinct combination of values.
                status = status & " ListedMast.INC_SLNO ,ListedMast.MODULESLNO,INN_VERIFYCOUNT,MODULE,MODULENAME,CN_CODE,SERIAL,INSSLNO,PTNO,INS_POLICYNO,SACODE,PATIENTNAME,DUEAMOUNT,INN_NUMBER,Mailstatus,CHECKNO,OUCODE,OUTLET,INSURANCECODE,"
                status = status & "POCODE, TPCODE, AMOUNTSANCTIONED, OPNO, OPDATE, NETAMOUNT, BILL, CON, OPC_SLNO, RPN_PTPAYABLE, CREDITAMOUNT, VISITDATE,"
                status = status & "INSURANCECLAIM, Insurance,Doctor, TPA, IPNO, MH_CODE, TOPUP , Customer, CUCODE"
            Else
                ' The join keys are the same as in PC mode: serial, module code and top-up flag,
                ' outer-joined to INS_CHECKEDBILL.
                status = status & ") ListedClaims, INS_CHECKEDBILL ListedMast where ListedClaims.Serial=ListedMast.MODULESLNO(+) and  ListedClaims.Module=ListedMast.MODULES(+) and ListedClaims.Topup=ListedMast.INC_TOPUPCLAIM(+) "
                status = status & " AND ListedMast.INN_VERIFYCOUNT=verifynum "
                ' Outside PC mode only fully verified ('F') checked bills are listed. Mailstatus
                ' is neither selected nor filtered, so the returned table has one column fewer
                ' than in PC mode.
                status = status & " AND INS_CHECK ='F'"
                ' Mailstatus is not tested here, so a claim whose latest submission has no
                ' INS_ECLAIMSUB row can still appear.
                status = status & " AND DUEAMOUNT>0 AND INN_NUMBER>=1 "
                status = status & " GROUP BY  DECODE(ListedMast.INS_CHECK,'F','ForVerifiedCheckList'),DECODE(INN_NUMBER,'1','Consulted Legends','2','Consulted Legends','Arrived Legends ') ,"
                status = status & " ListedMast.INC_SLNO ,ListedMast.MODULESLNO,INN_VERIFYCOUNT,MODULE,MODULENAME,CN_CODE,SERIAL,INSSLNO,PTNO, INS_POLICYNO,SACODE,PATIENTNAME,DUEAMOUNT,INN_NUMBER,CHECKNO,OUCODE,OUTLET,INSURANCECODE,"
                status = status & "POCODE, TPCODE, AMOUNTSANCTIONED, OPNO, OPDATE, NETAMOUNT, BILL, CON, OPC_SLNO, RPN_PTPAYABLE, CREDITAMOUNT, VISITDATE,"
                status = status & "INSURANCECLAIM, Insurance,Doctor, TPA, IPNO, MH_CODE, TOPUP , Customer, CUCODE"
            End If
            ' Non-OP branches put their own bill date into the OPDATE position, so this one
            ' ordering spans the rows of all eight branches together.
            status = status & " Order By OPDATE DESC"
            ' The statement is sent as a single command text with no bound parameters, so every
            ' argument value is already embedded with its quotes doubled.
            com.CommandText = status
            ' Using closes the reader before the connection is closed. Finally disposes the
            ' command and connection on both the success and failure paths.
            Using objDR As OleDbDataReader = com.ExecuteReader
                ' Load creates the table's columns from the reader's schema, so the column names
                ' are the outer select's aliases, such as sno, verifyno, StatusCss and classes.
                tbClaimsList.Load(objDR)
            End Using
            ' The connection is closed only on the success path, and Finally disposes it in every
            ' case.
            con.Close()
            ' Returning from inside Try still runs Finally before the caller receives the table.
            Return tbClaimsList
        Catch ex As Exception
            ' The log entry holds the class and method names, the message and the request URL, so
            ' it needs a current HttpContext.
            myAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Callers get Nothing, not an empty table, when anything in the build or the query
            ' fails.
            Return Nothing
        Finally
            ' Disposal runs after the Return in Try as well as the one in Catch, so neither path
            ' leaves the command or connection open.
            com.Dispose()
            con.Dispose()
        End Try
    End Function

End Class
