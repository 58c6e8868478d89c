' Builds one Oracle query listing collected, non-cancelled bills and their refunds for a date
' range, and loads it into a DataTable; a second method lists a hospital's active cash counters.
' GetCollectedBills glues SELECT branches together with UNION ALL according to the module code:
' pharmacy bills and returns, OP receipts and refunds, and billing bills and refunds. Every branch
' emits the same columns in the same order. Each branch reads the hospital code from the ASP.NET
' session, so both methods need a live HttpContext. Optional bill-number, patient-name and counter
' filters add a "?" placeholder and bind a parameter in the same step, because OLE DB binds by
' position. Both methods log any failure and return Nothing instead of throwing.
Imports Cylaza.Sysatro.CAS.Core
Imports System.Data
Imports System.Data.SqlClient
Imports System.Data.OleDb
Imports System.Web


Partial Public Class CollectionDAL

    '***********************************************************************************************
    '*    Method/Function Name   :  
    '*    Input Parameters       :      DateTime,MODULE
    '*    Return Value           :      DataTable
    '*    Processing             :      Get Bill details
    '*    Output Parameters      :  
    '*    Date of Creation       :      2013-06-26
    '*    Date of Modification   :      2013-07-29
    '*    Modification history   :      2013-07-29
    '***********************************************************************************************
    Public Function GetCollectedBills(ByVal fdate As DateTime, ByVal tdate As DateTime, ByVal mdl As String, Optional ByVal billno As String = "", Optional ByVal ptname As String = "", Optional ByVal COUNTERCODE As String = "", Optional ByVal sfiltercondition As String = "") As DataTable
        Dim objAppSettings As New AppSettings
        Dim objData As DataTable
        Dim sqlconn As New OleDbConnection
        Dim sqlcmd As New OleDbCommand
        objData = New DataTable
        Dim strQuery As String = ""
        ' Everything from opening the connection to loading the reader sits in this Try, so any
        ' failure, including a missing session value, ends in the Catch below and the caller gets
        ' Nothing.
        Try
            sqlconn.ConnectionString = objAppSettings.GetConnectionString
            sqlconn.Open()
            sqlcmd.Connection = sqlconn


            ' An empty mdl selects every module. "PH", "OP" and "LB" select only their own branch
            ' pair, and any other code adds no branch here.
            If mdl = "" Or mdl = "PH" Then
                strQuery += "SELECT 'Pharmacy'  Module, "
                strQuery += "  BM_NO BillNo, "
                strQuery += "  Decode (BMC_CACR,'C','Cash','Credit') BillMode, "
                strQuery += "  BMD_DATE BMD_DATE , "
                strQuery += "  BMD_COLLDATE CollectedDate, "
                strQuery += "  BMC_SLNO, "
                strQuery += "  PT_NO ptno, "
                strQuery += "  initcap(salutation.sac_alias)||'. '|| initcap(HOC_PTNAME) ptname, "
                strQuery += "  PBILLMAST.DO_CODE, "
                strQuery += "  BMN_NETAMT net, "
                strQuery += "  RPN_FINALPTPAYABLE ptpayable, "
                strQuery += "  PBILLMAST.BMN_CASH CASH, "
                strQuery += "  PBILLMAST.BMN_CARD CARD, "
                strQuery += "  PBILLMAST.BMN_CHEQUE CHEQUE, "
                strQuery += "  PBILLMAST.US_CODE, "
                strQuery += "  OU_CODE , "
                strQuery += "  PC_CNTRCODE CN_CODE, "
                strQuery += "  '' BL_CODE,INITCAP(u1.USC_NAME) USNAME, "
                strQuery += "  INITCAP(u2.USC_NAME) CUSNAME, "
                strQuery += "  PBILLMAST.BMC_COLLUSCODE CUSCODE,TO_CHAR(BMD_COLLDATE,'dd/mm/yyyy hh:mi:ss am') Collecteddt, "
                ' RFNELIGIBLE counts the bill's detail lines where quantity still exceeds returned
                ' quantity, with nulls read as 0. For example, lines with 5/5 and 3/1 give 1, so a
                ' result above 0 means something can still be returned.
                strQuery += "  (SELECT COUNT(*) FROM PBILLDETL WHERE BMC_SLNO=PBILLMAST.BMC_SLNO AND NVL(BDN_QTY,0)>NVL(BDN_RETQTY,0)) RFNELIGIBLE,'' billserial "
                strQuery += "FROM PBILLMAST,SALUTATION,USERS u1,USERS u2 "
                ' Only the date part of fdate and tdate is used. Invariant culture fixes the
                ' dd/MM/yyyy order, and the added 12:00:00 AM and 11:59:59 PM make the range cover
                ' whole days. Passing the same day for both keeps that day from midnight to one
                ' second before the next midnight.
                strQuery += "WHERE  BMD_COLLDATE          >= TO_DATE ('" + fdate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) + " 12:00:00 AM','dd/MM/yyyy hh12:mi:ss am') "
                strQuery += "AND BMD_COLLDATE          <= TO_DATE ('" + tdate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) + " 11:59:59 PM','dd/MM/yyyy hh12:mi:ss am') "
                strQuery += "AND BMC_CACR          IN ( 'C','R') "
                strQuery += "AND nvl(BMC_CANCEL,'N')         = 'N' "
                ' Bills with a patient-payable amount of zero or less are left out, as are
                ' credit-mode rows outside 'C' and 'R' and cancelled rows, where a null cancel
                ' flag counts as not cancelled.
                strQuery += "AND RPN_FINALPTPAYABLE > 0 "
                strQuery += "AND PBILLMAST.SA_CODE=SALUTATION.SA_CODE "
                strQuery += "AND PBILLMAST.BMC_COLLUSCODE=u2.US_CODE "
                strQuery += "AND PBILLMAST.US_CODE=u1.US_CODE "
                ' Rows with no collecting counter are dropped, so only bills actually collected at
                ' a counter appear. The u2 join supplies the collector's name and u1 the
                ' creator's.
                strQuery += "AND PBILLMAST.BMC_COLLCNCODE IS NOT NULL "
                ' sfiltercondition is pasted in as raw SQL text right after the MH_CODE
                ' placeholder. It must therefore begin with its own AND, carry no "?" of its own,
                ' and refer only to columns this branch can resolve.
                strQuery += "AND MH_CODE            = ?  " + sfiltercondition
                ' The hospital code comes from the session key "HoCode", trimmed. If that key is
                ' missing, ToString throws and the method returns Nothing.
                sqlcmd.Parameters.AddWithValue("?", HttpContext.Current.Session.Item("HoCode").ToString.Trim)
                If billno <> "" Then
                    ' The bill number matches as a substring anywhere in BM_NO. For example, "12"
                    ' finds both 1203 and 5512.
                    strQuery += "  AND BM_NO LIKE '%' || ? || '%' "
                    sqlcmd.Parameters.AddWithValue("?", billno)
                End If
                If ptname <> "" Then
                    ' The column is upper-cased but ptname is bound as given, so only an
                    ' upper-case search text can match.
                    strQuery += " AND upper(HOC_PTNAME) LIKE '%' || ? || '%' "
                    sqlcmd.Parameters.AddWithValue("?", ptname)
                End If

                If COUNTERCODE <> "" Then
                    strQuery += "  AND PBILLMAST.BMC_COLLCNCODE = ? "
                    sqlcmd.Parameters.AddWithValue("?", COUNTERCODE)
                End If

                ' Every UNION ALL branch has to list the same number of columns in the same order
                ' with compatible types. Constant '' and 1 columns fill the places a branch has no
                ' data for.
                strQuery += "UNION ALL "

                ' Returns take their dates, amounts and users from the return record (MRETMAST).
                ' Their collected-date column is the return date, and they are filtered on the
                ' return counter instead of the collection counter.
                strQuery += "SELECT 'Pharmacy Return' Module, "
                strQuery += "  MR_NO BillNo, "
                strQuery += "  Decode (MRC_CACR,'C','Cash','Credit') BillMode, "
                strQuery += "  MRD_DATE BMD_DATE, "
                strQuery += "  MRD_RETDATE CollectedDate, "
                strQuery += "  MRC_SLNO BMC_SLNO, "
                strQuery += "  PT_NO ptno, "
                strQuery += "  initcap(salutation.sac_alias)||'. '|| initcap(HOC_PTNAME) ptname, "
                strQuery += "  MRETMAST.DO_CODE, "
                strQuery += "  MRN_NETAMT net, "
                strQuery += "  RPN_FINALRTPTPAYABLE ptpayable, "
                strQuery += "  MRETMAST.MRN_CASH CASH, "
                strQuery += "  MRETMAST.MRN_CARD CARD, "
                strQuery += "  MRETMAST.MRN_CHEQUE CHEQUE, "
                strQuery += "  MRETMAST.US_CODE , "
                strQuery += "  '' OU_CODE, "
                strQuery += "  '' CN_CODE, "
                strQuery += "  '' BL_CODE,INITCAP(u1.USC_NAME) USNAME, "
                strQuery += "  INITCAP(u2.USC_NAME) CUSNAME, "
                strQuery += "  MRETMAST.MRC_RETUSCODE CUSCODE,TO_CHAR(MRD_RETDATE,'dd/mm/yyyy hh:mi:ss am') Collecteddt, "
                ' Return rows always report RFNELIGIBLE as 1, and billserial stays empty here.
                strQuery += "  1 RFNELIGIBLE,'' billserial "
                strQuery += "FROM MRETMAST,SALUTATION,USERS u1,USERS u2 "
                strQuery += "WHERE MRD_RETDATE            >= TO_DATE ('" + fdate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) + " 12:00:00 AM','dd/MM/yyyy hh12:mi:ss am') "
                strQuery += "AND MRD_RETDATE            <= TO_DATE ('" + tdate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) + " 11:59:59 PM','dd/MM/yyyy hh12:mi:ss am') "
                strQuery += "AND MRC_CACR            IN ( 'C','R') "
                strQuery += "AND nvl(MRC_CANCEL,'N')           = 'N' "
                strQuery += "AND RPN_FINALRTPTPAYABLE > 0 "
                strQuery += "AND MRETMAST.SA_CODE=SALUTATION.SA_CODE "
                strQuery += "AND MRETMAST.MRC_RETUSCODE=u2.US_CODE "
                strQuery += "AND MRETMAST.US_CODE=u1.US_CODE "
                strQuery += "AND MRETMAST.MRC_RETCNCODE IS NOT NULL "
                strQuery += "AND MH_CODE              = ?  " + sfiltercondition
                sqlcmd.Parameters.AddWithValue("?", HttpContext.Current.Session.Item("HoCode").ToString.Trim)
                If billno <> "" Then
                    strQuery += "  AND MR_NO LIKE '%' || ? || '%' "
                    sqlcmd.Parameters.AddWithValue("?", billno)
                End If
                If ptname <> "" Then
                    strQuery += " AND upper(HOC_PTNAME) LIKE '%' || ? || '%' "
                    sqlcmd.Parameters.AddWithValue("?", ptname)
                End If

                If COUNTERCODE <> "" Then
                    strQuery += "  AND MRETMAST.MRC_RETCNCODE = ? "
                    sqlcmd.Parameters.AddWithValue("?", COUNTERCODE)
                End If
            End If
            ' The joining UNION ALL is added only in all-module mode. With a single module there
            ' is no earlier branch to join.
            If mdl = "" Then
                strQuery += "UNION ALL "
            End If
            If mdl = "" Or mdl = "OP" Then
                Dim strfiltercond As String

                ' strfiltercond stays Nothing when no filter is given, and concatenating Nothing
                ' adds no text. Each Replace qualifies every CN_CODE in the filter. For example,
                ' "AND CN_CODE='A'" becomes "AND REFUNDRECEIPTMAST.CN_CODE='A'" for the refund
                ' branch.
                If Len(sfiltercondition) > 0 Then
                    strfiltercond = sfiltercondition
                    strfiltercond = strfiltercond.Replace("CN_CODE", "REFUNDRECEIPTMAST.CN_CODE")
                End If

                ' OP receipts use RECEIPTMAST. Unlike the other bill branches, this one fills both
                ' CN_CODE and BL_CODE from the receipt, and it takes its patient name from
                ' PTC_NAME.
                strQuery += "SELECT 'OP' Module, "
                strQuery += "  RP_NO BillNo, "
                strQuery += "  Decode (RPC_CACR,'C','Cash','Credit') BillMode, "
                strQuery += "  RPD_DATE BMD_DATE, "
                strQuery += "  RPD_COLLDATE CollectedDate, "
                strQuery += "  RPC_SLNO BMC_SLNO, "
                strQuery += "  PT_NO ptno, "
                strQuery += "  initcap(salutation.sac_alias)||'. '|| initcap(PTC_NAME) ptname, "
                strQuery += "  RECEIPTMAST.DO_CODE, "
                strQuery += "  RPN_NETAMT net , "
                strQuery += "  RPN_PTPAYABLE ptpayable, "
                strQuery += "  RECEIPTMAST.RPN_CASH CASH, "
                strQuery += "  RECEIPTMAST.RPN_CARD CARD, "
                strQuery += "  RECEIPTMAST.RPN_CHEQUE CHEQUE, "
                strQuery += "  RECEIPTMAST.US_CODE, "
                strQuery += "  '' OU_CODE, "
                strQuery += "  CN_CODE, "
                strQuery += "  BL_CODE,INITCAP(u1.USC_NAME) USNAME, "
                strQuery += "  INITCAP(u2.USC_NAME) CUSNAME, "
                strQuery += "  RECEIPTMAST.RPC_COLLUSCODE CUSCODE ,TO_CHAR(RPD_COLLDATE,'dd/mm/yyyy hh:mi:ss am') Collecteddt, "
                strQuery += "  1 RFNELIGIBLE,'' billserial "
                strQuery += "FROM RECEIPTMAST,SALUTATION,USERS u1,USERS u2 "
                strQuery += "WHERE RPD_COLLDATE     >= TO_DATE ('" + fdate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) + " 12:00:00 AM','dd/MM/yyyy hh12:mi:ss am') "
                strQuery += "AND RPD_COLLDATE     <= TO_DATE ('" + tdate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) + " 11:59:59 PM','dd/MM/yyyy hh12:mi:ss am') "
                strQuery += "AND RPC_CACR     IN ( 'C','R') "
                strQuery += "AND nvl(RPC_CANCEL,'N')    = 'N' "
                strQuery += "AND RPN_PTPAYABLE > 0 "
                strQuery += "AND RECEIPTMAST.SA_CODE=SALUTATION.SA_CODE "
                strQuery += "AND RECEIPTMAST.RPC_COLLUSCODE=u2.US_CODE "
                strQuery += "AND RECEIPTMAST.US_CODE=u1.US_CODE "
                strQuery += "AND RECEIPTMAST.RPC_COLLCNCODE IS NOT NULL "
                ' The receipt branch gets the unmodified sfiltercondition. Only the refund branch
                ' below gets the qualified copy.
                strQuery += "AND MH_CODE       = ?  " + sfiltercondition
                sqlcmd.Parameters.AddWithValue("?", HttpContext.Current.Session.Item("HoCode").ToString.Trim)


                If billno <> "" Then
                    strQuery += "  AND RP_NO LIKE '%' || ? || '%' "
                    sqlcmd.Parameters.AddWithValue("?", billno)
                End If
                If ptname <> "" Then
                    strQuery += " AND upper(PTC_NAME) LIKE '%' || ? || '%' "
                    sqlcmd.Parameters.AddWithValue("?", ptname)
                End If

                If COUNTERCODE <> "" Then
                    strQuery += "  AND RECEIPTMAST.RPC_COLLCNCODE = ? "
                    sqlcmd.Parameters.AddWithValue("?", COUNTERCODE)
                End If


                ' This UNION ALL is always added inside the OP block, because receipts and refunds
                ' are always listed as a pair.
                strQuery += "UNION ALL "

                ' Refunds join their parent receipt through RPC_SLNO. The receipt supplies the
                ' patient name, doctor and salutation, while amounts, dates, users and counter
                ' come from the refund record.
                strQuery += "SELECT  'OP Return' Module, "
                strQuery += "  RF_NO BillNo, "
                strQuery += "  Decode (RFC_CACR,'C','Cash','Credit') BillMode, "
                strQuery += "  RFD_DATE BMD_DATE, "
                strQuery += "  RFD_RETDATE CollectedDate, "
                strQuery += "  RFC_SLNO BMC_SLNO, "
                strQuery += "  PT_NO ptno, "
                strQuery += "  initcap(salutation.sac_alias)||'. '|| initcap(PTC_NAME) ptname, "
                strQuery += "  RECEIPTMAST.DO_CODE, "
                strQuery += "  RFN_NETAMT net, "
                strQuery += "  RPN_RTPTPAYABLE ptpayable, "
                strQuery += "  REFUNDRECEIPTMAST.RFN_CASH CASH, "
                strQuery += "  REFUNDRECEIPTMAST.RFN_CARD CARD, "
                strQuery += "  REFUNDRECEIPTMAST.RFN_CHEQUE CHEQUE, "
                strQuery += "  REFUNDRECEIPTMAST.US_CODE, "
                strQuery += "  '' OU_CODE, "
                strQuery += "  '' CN_CODE, "
                strQuery += "  '' BL_CODE,INITCAP(u1.USC_NAME) USNAME, "
                strQuery += "  INITCAP(u2.USC_NAME) CUSNAME, "
                strQuery += "  REFUNDRECEIPTMAST.RFC_RETUSCODE CUSCODE,TO_CHAR(RFD_RETDATE,'dd/mm/yyyy hh:mi:ss am') Collecteddt, "
                strQuery += "  1 RFNELIGIBLE,'' billserial "
                strQuery += "FROM REFUNDRECEIPTMAST, "
                strQuery += "  RECEIPTMAST,SALUTATION,USERS u1,USERS u2 "
                strQuery += "WHERE REFUNDRECEIPTMAST.RPC_SLNO= RECEIPTMAST.RPC_SLNO "
                strQuery += "AND RFD_RETDATE                    >= TO_DATE ('" + fdate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) + " 12:00:00 AM','dd/MM/yyyy hh12:mi:ss am') "
                strQuery += "AND RFD_RETDATE                    <= TO_DATE ('" + tdate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) + " 11:59:59 PM','dd/MM/yyyy hh12:mi:ss am') "
                strQuery += "AND RFC_CACR                    IN ( 'C','R') "
                strQuery += "AND nvl(REFUNDRECEIPTMAST.RFC_CANCEL,'N') = 'N' "
                strQuery += "AND RPN_RTPTPAYABLE              > 0 "
                strQuery += "AND RECEIPTMAST.SA_CODE=SALUTATION.SA_CODE "
                strQuery += "AND REFUNDRECEIPTMAST.RFC_RETUSCODE=u2.US_CODE "
                strQuery += "AND REFUNDRECEIPTMAST.US_CODE=u1.US_CODE "
                strQuery += "AND REFUNDRECEIPTMAST.RFC_RETCNCODE IS NOT NULL "
                ' MH_CODE is qualified with the refund table here, and the filter is the rewritten
                ' copy, because both joined tables are in scope in this branch.
                strQuery += "AND REFUNDRECEIPTMAST.MH_CODE    = ?  " + strfiltercond
                sqlcmd.Parameters.AddWithValue("?", HttpContext.Current.Session.Item("HoCode").ToString.Trim)


                If billno <> "" Then
                    strQuery += "  AND RF_NO LIKE '%' || ? || '%' "
                    sqlcmd.Parameters.AddWithValue("?", billno)
                End If
                If ptname <> "" Then
                    strQuery += " AND upper(PTC_NAME) LIKE '%' || ? || '%' "
                    sqlcmd.Parameters.AddWithValue("?", ptname)
                End If

                If COUNTERCODE <> "" Then
                    strQuery += "  AND REFUNDRECEIPTMAST.RFC_RETCNCODE = ? "
                    sqlcmd.Parameters.AddWithValue("?", COUNTERCODE)
                End If

            End If


            ' In all-module mode this joins the OP pair to the billing pair that follows.
            If mdl = "" Then
                strQuery += "UNION ALL "
            End If


            If mdl = "" Or mdl = "LB" Then
                Dim strfiltercond As String

                ' The billing refund branch uses this copy, with every OU_CODE qualified as
                ' REFUNDBILLMAST.OU_CODE. The billing bill branch itself keeps the original
                ' filter.
                If Len(sfiltercondition) > 0 Then
                    strfiltercond = sfiltercondition
                    strfiltercond = strfiltercond.Replace("OU_CODE", "REFUNDBILLMAST.OU_CODE")
                End If

                ' The billing branch mirrors the pharmacy bill branch, but it reads BILLMAST and
                ' takes patient names from PTC_NAME.
                strQuery += "SELECT   'Billing' Module, "
                strQuery += "  BM_NO BillNo, "
                strQuery += "  Decode (BMC_CACR,'C','Cash','Credit') BillMode, "
                strQuery += "  BMD_DATE bmd_date, "
                strQuery += "  BMD_COLLDATE CollectedDate, "
                strQuery += "  BMC_SLNO, "
                strQuery += "  PT_NO ptno, "
                strQuery += "  initcap(salutation.sac_alias)||'. '|| initcap(PTC_NAME) ptname, "
                strQuery += "  BILLMAST.DO_CODE, "
                strQuery += "  BMN_NETAMT net, "
                strQuery += "  RPN_PTPAYABLE ptpayable, "
                strQuery += "  BILLMAST.BMN_CASH CASH, "
                strQuery += "  BILLMAST.BMN_CARD CARD, "
                strQuery += "  BILLMAST.BMN_CHEQUE CHEQUE, "
                strQuery += "  BILLMAST.US_CODE, "
                strQuery += "  OU_CODE, "
                strQuery += "  CN_CODE, "
                strQuery += "  '' BL_CODE,INITCAP(u1.USC_NAME) USNAME, "
                strQuery += "  INITCAP(u2.USC_NAME) CUSNAME, "
                strQuery += "  BILLMAST.BMC_COLLUSCODE CUSCODE,TO_CHAR(BMD_COLLDATE,'dd/mm/yyyy hh:mi:ss am') Collecteddt, "
                ' As with pharmacy, this counts BILLDETL lines whose quantity is still above the
                ' refunded quantity, with nulls read as 0.
                strQuery += "  (SELECT COUNT(*) FROM BILLDETL WHERE BMC_SLNO=BILLMAST.BMC_SLNO AND NVL(PDN_QTY,0)>NVL(BDN_REFUND,0)) RFNELIGIBLE,'' billserial "
                strQuery += "FROM BILLMAST,SALUTATION,USERS u1,USERS u2 "
                strQuery += "WHERE BMD_COLLDATE     >= TO_DATE ('" + fdate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) + " 12:00:00 AM','dd/MM/yyyy hh12:mi:ss am') "
                strQuery += "AND BMD_COLLDATE     <= TO_DATE ('" + tdate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) + " 11:59:59 PM','dd/MM/yyyy hh12:mi:ss am') "
                strQuery += "AND BMC_CACR     IN ( 'C','R') "
                strQuery += "AND nvl(BMC_CANCEL,'N')    = 'N' "
                strQuery += "AND RPN_PTPAYABLE > 0 "
                strQuery += "AND BILLMAST.SA_CODE=SALUTATION.SA_CODE "
                strQuery += "AND BILLMAST.BMC_COLLUSCODE=u2.US_CODE "
                strQuery += "AND BILLMAST.US_CODE=u1.US_CODE "
                strQuery += "AND BILLMAST.BMC_COLLCNCODE IS NOT NULL "
                strQuery += "AND MH_CODE       = ?  " + sfiltercondition
                sqlcmd.Parameters.AddWithValue("?", HttpContext.Current.Session.Item("HoCode").ToString.Trim)


                If billno <> "" Then
                    strQuery += "  AND BM_NO LIKE '%' || ? || '%' "
                    sqlcmd.Parameters.AddWithValue("?", billno)
                End If
                If ptname <> "" Then
                    strQuery += " AND upper(PTC_NAME) LIKE '%' || ? || '%' "
                    sqlcmd.Parameters.AddWithValue("?", ptname)
                End If

                If COUNTERCODE <> "" Then
                    strQuery += "  AND BILLMAST.BMC_COLLCNCODE = ? "
                    sqlcmd.Parameters.AddWithValue("?", COUNTERCODE)
                End If

                strQuery += "UNION ALL "

                strQuery += "SELECT 'Billing Return' Module, "
                strQuery += "  RF_NO BillNo, "
                strQuery += "  Decode (RFC_CACR,'C','Cash','Credit') BillMode, "
                strQuery += "  RFD_DATE BMD_DATE, "
                strQuery += "  RFD_RETDATE CollectedDate, "
                strQuery += "  RFC_SLNO BMC_SLNO, "
                strQuery += "  PT_NO ptno, "
                strQuery += "  initcap(salutation.sac_alias)||'. '||INITCAP(PTC_NAME) ptname, "
                strQuery += "  BILLMAST.DO_CODE, "
                strQuery += "  RFN_NETAMT net, "
                strQuery += "  RPN_RTPTPAYABLE ptpayable, "
                strQuery += "  REFUNDBILLMAST.RFN_CASH CASH, "
                strQuery += "  REFUNDBILLMAST.RFN_CARD CARD, "
                strQuery += "  REFUNDBILLMAST.RFN_CHEQUE CHEQUE, "
                strQuery += "  REFUNDBILLMAST.US_CODE, "
                strQuery += "  '' OU_CODE, "
                strQuery += "  '' CN_CODE, "
                strQuery += "  '' BL_CODE,INITCAP(u1.USC_NAME) USNAME, "
                strQuery += "  INITCAP(u2.USC_NAME) CUSNAME, "
                strQuery += "  REFUNDBILLMAST.RFC_RETUSCODE CUSCODE,TO_CHAR(RFD_RETDATE,'dd/mm/yyyy hh:mi:ss am') Collecteddt, "
                ' billserial is filled only in this branch. It carries the original bill's serial,
                ' which links a refund row back to its bill.
                strQuery += "  1 RFNELIGIBLE,BILLMAST.BMC_SLNO billserial "
                strQuery += "FROM REFUNDBILLMAST, "
                strQuery += "  BILLMAST,SALUTATION,USERS u1,USERS u2 "
                ' Each refund is joined to its original bill through BMC_SLNO. The bill supplies
                ' the patient name, salutation and doctor.
                strQuery += "WHERE REFUNDBILLMAST.BMC_SLNO = BILLMAST.BMC_SLNO "
                strQuery += "AND RFD_RETDATE              >=TO_DATE ('" + fdate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) + " 12:00:00 AM','dd/MM/yyyy hh12:mi:ss am') "
                strQuery += "AND RFD_RETDATE              <=TO_DATE ('" + tdate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) + " 11:59:59 PM','dd/MM/yyyy hh12:mi:ss am') "
                strQuery += "AND RFC_CACR              IN ( 'C','R') "
                strQuery += "AND nvl(RFC_CANCEL,'N')             = 'N' "
                strQuery += "AND RPN_RTPTPAYABLE        > 0 "
                strQuery += "AND BILLMAST.SA_CODE=SALUTATION.SA_CODE "
                strQuery += "AND REFUNDBILLMAST.RFC_RETUSCODE=u2.US_CODE "
                strQuery += "AND REFUNDBILLMAST.US_CODE=u1.US_CODE "
                strQuery += "AND REFUNDBILLMAST.RFC_RETCNCODE IS NOT NULL "
                strQuery += "AND REFUNDBILLMAST.MH_CODE = ?  " + strfiltercond
                sqlcmd.Parameters.AddWithValue("?", HttpContext.Current.Session.Item("HoCode").ToString.Trim)
                If billno <> "" Then
                    strQuery += "  AND RF_NO LIKE '%' || ? || '%' "
                    sqlcmd.Parameters.AddWithValue("?", billno)
                End If
                If ptname <> "" Then
                    strQuery += " AND upper(PTC_NAME) LIKE '%' || ? || '%' "
                    sqlcmd.Parameters.AddWithValue("?", ptname)
                End If

                If COUNTERCODE <> "" Then
                    strQuery += "  AND REFUNDBILLMAST.RFC_RETCNCODE = ? "
                    sqlcmd.Parameters.AddWithValue("?", COUNTERCODE)
                End If
            End If

            If mdl = "" Or mdl = "IP" Then
                Dim strfiltercond As String
                Dim strfiltercond1 As String

                If mdl = "IP" And Len(sfiltercondition) > 0 Then
                    strfiltercond = sfiltercondition
                    strfiltercond = strfiltercond.Replace("CN_CODE", "IPREFUNDMAST.CN_CODE")
                    strfiltercond1 = sfiltercondition
                    strfiltercond1 = strfiltercond1.Replace("CN_CODE", "IPRECEIPT.CN_CODE")
                End If


            End If

            ' The ORDER BY applies to the whole union. It sorts on the BMD_DATE alias, which every
            ' branch sets to its bill or return date, newest first.
            strQuery = strQuery + "ORDER BY BMD_DATE DESC"


            ' Parameters were added in the same order their placeholders were appended, branch by
            ' branch. Any new condition must be appended and bound at the same point to keep
            ' positions aligned.
            sqlcmd.CommandText = strQuery

            Using dr As OleDbDataReader = sqlcmd.ExecuteReader
                objData.Load(dr)
            End Using
            sqlconn.Close()
            ' Returning from inside Try still runs the Finally block, so the command and
            ' connection are disposed on success as well.
            Return objData

        Catch ex As Exception
            ' Building the log text reads the current request's RawUrl, so it also relies on an
            ' ASP.NET request being present.
            objAppSettings.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            sqlcmd.Dispose()
            sqlconn.Dispose()
        End Try
    End Function

    '***********************************************************************************************
    '*    Method/Function Name   :  
    '*    Input Parameters       :      String,String
    '*    Return Value           :      DataTable
    '*    Processing             :      Get Counter details
    '*    Output Parameters      :  
    '*    Date of Creation       :      2021-01-29
    '*    Date of Modification   :      2021-01-29
    '*    Modification history   :      2021-01-29
    '***********************************************************************************************
    Public Function GetCounter(ByVal MHoCode As String, Optional ByVal cntrCode As String = "") As DataTable
        Dim objAppSettings As New AppSettings
        Dim objData As DataTable
        Dim sqlconn As New OleDbConnection
        Dim sqlcmd As New OleDbCommand
        Dim strQuery As String = ""
        objData = New DataTable
        Try
            sqlconn.ConnectionString = objAppSettings.GetConnectionString
            sqlconn.Open()
            sqlcmd.Connection = sqlconn
            ' Lists counters of the given hospital whose status is 'Y', with their code,
            ' description, BL_CODE and OPDC_CODE.
            strQuery = " select OPCOUNTER.CN_CODE ,OPCOUNTER.CNC_DESC ,OPCOUNTER.BL_CODE,OPCOUNTER.OPDC_CODE   from opcounter "
            strQuery = strQuery + "where OPCOUNTER.OPC_MHCODE = ? and OPCOUNTER.CNC_STATUS ='Y' "
            ' A Nothing hospital code is bound as an empty string instead of failing.
            sqlcmd.Parameters.AddWithValue("?", If(MHoCode, ""))
            ' A non-empty cntrCode narrows the result to that one counter. Its parameter is added
            ' after the hospital code, matching the placeholder order.
            If cntrCode <> "" Then
                strQuery = strQuery + " AND OPCOUNTER.CN_CODE= ? "
                sqlcmd.Parameters.AddWithValue("?", cntrCode)
            End If


            sqlcmd.CommandText = strQuery
            Using dr As OleDbDataReader = sqlcmd.ExecuteReader
                objData.Load(dr)
            End Using
            ' The connection is not closed explicitly here. Disposing it in Finally releases it on
            ' both the success and the failure path.
            Return objData
        Catch ex As Exception
            ' As in the other method, a failure is logged with the request path and the caller
            ' receives Nothing, so callers must check for it before use.
            objAppSettings.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            sqlcmd.Dispose()
            sqlconn.Dispose()
        End Try
    End Function

End Class
