' Reads the billing figures for one inpatient admission from an Oracle database through OleDb and
' returns each result as a DataTable: lab or general bill lines, one summary row per such bill,
' advance receipts, the patient's admission and billing-customer header, the hospital address
' lines, and pharmacy bill serials. Every method follows the same path. It takes the connection
' string from AppSettings and opens its own connection. It builds the SQL text piece by piece,
' adding positional '?' parameters where the query has them. It loads the reader into a new
' DataTable and disposes the command and connection in Finally. No state is shared between calls,
' so they can run in any order. On any exception the error is logged through
' AppSettings.SaveTextToFile and the method returns Nothing instead of throwing, so callers must
' check for Nothing as well as for an empty table.
Imports System
Imports System.Data
Imports System.Data.OleDb
Imports Cylaza.Sysatro.CAS.Core.BO
Imports System.Configuration
Imports System.Web

Partial Public Class ApproximateDAL


    ''' <summary>
    ''' Returns one row per bill line for admission ipno, taken from BILLMAST bills with BMC_CACR
    ''' 'I' that are not cancelled and carry no DMC_SLNO, dated on or before billdate's calendar
    ''' day. Each line is joined to its doctor, outlet, product description, product group and
    ''' category. Alongside the raw figures it returns a printable bill label, refund-adjusted
    ''' quantity and amount, header discount and deductions, line tax, and the tax of any refund on
    ''' the same line.
    ''' </summary>
    Public Function GetLabOrGeneralBillDetails(ByVal ipno As String, ByVal billdate As DateTime) As DataTable
        Dim clsAppSetting As New AppSettings
        Dim sqlConnection1 As New OleDb.OleDbConnection
        Dim sqlCommand1 As New OleDb.OleDbCommand()
        Dim Sqlstrg1 As String = ""
        Dim ObjDT As New DataTable

        Try
            sqlConnection1.ConnectionString = clsAppSetting.GetConnectionString()
            sqlConnection1.Open()
            sqlCommand1.Connection = sqlConnection1

            ' The label is 'LAB BILL NO : ', then the bill number, a space, and the bill date and
            ' time on a 12-hour clock with AM/PM. For example, bill 123 yields a label that starts
            ' 'LAB BILL NO : 123 '.
            Sqlstrg1 = "  SELECT 'LAB BILL NO : '|| BILLMAST.BM_NO|| ' ' || to_char(BILLMAST.BMD_DATE,'dd/mm/yyyy, hh:mi:ss AM') BillDetl, BILLMAST.BM_NO,    "
            Sqlstrg1 = Sqlstrg1 & "         BILLMAST.BMD_DATE,    "
            Sqlstrg1 = Sqlstrg1 & "         DOCTOR.DOC_NAME,    "
            Sqlstrg1 = Sqlstrg1 & "         OUTLET.OUC_ALIAS , "
            Sqlstrg1 = Sqlstrg1 & "         BILLMAST.dmc_slno, "

            Sqlstrg1 = Sqlstrg1 & "         BILLMAST.bmc_slno    , "
            Sqlstrg1 = Sqlstrg1 & "            prodescription.pdc_desc, nvl(billdetl.pdn_qty,'0') pdn_qty, "
            ' Net quantity and net amount subtract the refund, with a null refund counting as 0.
            ' For example, a quantity of 5 with a refund of 2 gives 3.
            Sqlstrg1 = Sqlstrg1 & "            (billdetl.pdn_qty - nvl(billdetl.bdn_refund,0)) pdn_qty1,     nvl(billdetl.pdn_rate,'0')pdn_rate,nvl(billdetl.BDN_REFUNDAMT,'0') BDN_REFUNDAMT,   "
            Sqlstrg1 = Sqlstrg1 & "            billdetl.bmn_disamt, (billdetl.BMN_NETAMT - nvl(billdetl.BDN_REFUNDAMT,0)) BMN_NETAMT1,nvl(billdetl.RPN_COPAYMENT,0)RPN_COPAYMENT1,  "
            Sqlstrg1 = Sqlstrg1 & "            procategory.pcc_desc, procategory.pc_Code , "
            ' The column aliased BMN_NETAMT carries the gross amount BMN_GROAMT, with null as 0,
            ' not the net amount. The refund-adjusted net comes back as BMN_NETAMT1, so code
            ' reading these columns by name must keep that pairing in mind.
            Sqlstrg1 = Sqlstrg1 & "            (nvl(BMN_GROAMT,0) ) BMN_NETAMT, "


            ' bdn_refund here is the refund amount, not the refund quantity, with null as 0.
            ' RPN_COPAYMENT is returned as stored, null included, while RPN_COPAYMENT1 above turns
            ' a null into 0.
            Sqlstrg1 = Sqlstrg1 & "BILLMAST.OU_CODE,nvl((billdetl.BDN_REFUNDAMT),0) bdn_refund,RPC_SCHEME, RPN_COPAYMENT, RPN_COPAYMENTPER, "
            Sqlstrg1 = Sqlstrg1 & "nvl(BILLMAST.BMN_DISAMT,0) BMN_DISAMTmast, "
            ' insured is 'N' when INS_SLNO is null or literally 'N', and 'Y' for any other value.
            ' TOTTAX adds the charge-side and credit-side line taxes, each read as 0 when null, so
            ' 12.5 and null give 12.5.
            Sqlstrg1 = Sqlstrg1 & "decode(nvl(INS_SLNO,'N'),'N','N','Y') insured ,nvl(BMN_TOTDEDUCT,0) BMN_TOTDEDUCT,Nvl(BDN_TOTTAXCH,0)+NVL(BDN_TOTTAXCR,0) TOTTAX, "

            ' Rettax looks up the refund tax for the same product, bill count and bill serial in
            ' REFUNDBILLDETL, ignoring cancelled refunds, and falls back to 0 when nothing
            ' matches. Because it is a scalar subquery, it must find at most one row per line;
            ' otherwise Oracle raises an error, the catch block runs, and the method returns
            ' Nothing.
            Sqlstrg1 = Sqlstrg1 & " Nvl((Select Nvl(Rfn_Tottax,0) From Refundbilldetl Where Pd_Code =  Billdetl.Pd_Code"
            Sqlstrg1 = Sqlstrg1 & "  And Bmc_Cnt = Billdetl.Bmc_Cnt And Refundbilldetl.Bmc_Slno = Billdetl.Bmc_Slno"
            Sqlstrg1 = Sqlstrg1 & " And Nvl(Rfc_Cancel,'N') = 'N'),0) Rettax "

            Sqlstrg1 = Sqlstrg1 & "    FROM BILLMAST,    "
            Sqlstrg1 = Sqlstrg1 & "         DOCTOR,    "
            Sqlstrg1 = Sqlstrg1 & "         OUTLET  , billdetl, prodescription, progroup, procategory "
            ' All the joins are inner joins with no (+), so a bill line drops out of the result if
            ' its doctor, outlet, product, group or category row does not exist.
            Sqlstrg1 = Sqlstrg1 & "   WHERE ( DOCTOR.DO_CODE = BILLMAST.DO_CODE ) and   "
            Sqlstrg1 = Sqlstrg1 & "         ( OUTLET.OU_CODE = BILLMAST.OU_CODE ) and  "

            Sqlstrg1 = Sqlstrg1 & "            ( billmast.bmc_slno = billdetl.bmc_slno) and  "
            Sqlstrg1 = Sqlstrg1 & "            ( billdetl.pd_code = prodescription.pd_code) and   "
            Sqlstrg1 = Sqlstrg1 & "            ( prodescription.pg_code = progroup.pg_code) and  "
            Sqlstrg1 = Sqlstrg1 & "            ( progroup.pc_code = procategory.pc_code) and "
            Sqlstrg1 = Sqlstrg1 & "         ( ( BILLMAST.IP_NO = ? ) AND   "
            ' OleDb binds '?' markers by position, not by name, so each AddWithValue must run in
            ' the same order as its marker appears in the text. A null ipno is sent as an empty
            ' string rather than as a null reference.
            sqlCommand1.Parameters.AddWithValue("?", If(ipno, String.Empty))
            Sqlstrg1 = Sqlstrg1 & "         ( BILLMAST.BMC_CACR = 'I' ) AND  "
            Sqlstrg1 = Sqlstrg1 & "         ( BILLMAST.BMC_CANCEL is null ) ) and  "
            ' NVL to a single space keeps bills whose DMC_SLNO is null or one space, and drops any
            ' bill that has a DMC_SLNO.
            Sqlstrg1 = Sqlstrg1 & "            nvl(billmast.dmc_slno,' ') =  ' ' and "
            ' billdate is written into the text with the invariant culture as day/month/year plus
            ' 24-hour time, matching the TO_DATE mask, so the server's culture cannot swap day and
            ' month. Because the bill date is truncated to midnight, a bill made late on
            ' billdate's own day still qualifies: a billdate at 09:00 includes a bill at 18:00
            ' that day.
            Sqlstrg1 = Sqlstrg1 & "        trunc(billmast.bmd_date) <= TO_DATE('" + billdate.ToString("dd/MM/yyyy HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) + "', 'dd/MM/yyyy hh24:mi:ss') "

            sqlCommand1.CommandText = Sqlstrg1

            ' ExecuteReader runs the text with the collected parameters, and Load copies the
            ' reader's schema and rows into ObjDT before the Using block closes the reader.
            Using dr As OleDb.OleDbDataReader = sqlCommand1.ExecuteReader()
                ObjDT.Load(dr)
            End Using

            Return ObjDT

        Catch ex As Exception
            Dim strErr As Exception = ex
            ' The log entry names the declaring type and this method, the exception message and
            ' the request's raw URL, and the exception object is passed along with it.
            ' HttpContext.Current is read at this point, so logging depends on the call running
            ' inside a web request.
            clsAppSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & _
                                         " , " & "Exception: " & ex.Message & " " & "Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, strErr, "", "")

            ' Returning Nothing rather than an empty table is how callers can tell a failed query
            ' apart from an admission that has no matching bills.
            Return Nothing
        Finally
            ' Finally runs on both the success and the failure path, so the connection opened
            ' above is released even when the query throws.
            sqlCommand1.Dispose()
            sqlConnection1.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns one summary row per qualifying bill. It uses the same bill filters as
    ''' GetLabOrGeneralBillDetails: type 'I', not cancelled, no DMC_SLNO, and a bill day on or
    ''' before billdate. Only BILLMAST header totals are read, so no product tables are joined.
    ''' Gross, net, co-payment, credit, deductions, discount and the three tax totals each come back
    ''' as 0 when null.
    ''' </summary>
    Public Function GetLabOrGeneralBillDetailsForDetail(ByVal ipno As String, ByVal billdate As DateTime) As DataTable
        Dim clsAppSetting As New AppSettings
        Dim sqlConnection1 As New OleDb.OleDbConnection
        Dim sqlCommand1 As New OleDb.OleDbCommand()
        Dim Sqlstrg1 As String = ""
        Dim ObjDT As New DataTable

        Try
            sqlConnection1.ConnectionString = clsAppSetting.GetConnectionString()
            sqlConnection1.Open()
            sqlCommand1.Connection = sqlConnection1

            ' BM_NO1 joins the outlet description, ' - ', the bill number, two spaces and the bill
            ' date without time. For example, outlet 'LAB' and bill 45 give 'LAB - 45  ' followed
            ' by the date.
            Sqlstrg1 = "SELECT DISTINCT (OUTLET.OUC_DESC "

            Sqlstrg1 = Sqlstrg1 & "  ||' - ' "
            Sqlstrg1 = Sqlstrg1 & "  || BILLMAST.BM_NO "
            Sqlstrg1 = Sqlstrg1 & "  || '  ' "
            Sqlstrg1 = Sqlstrg1 & "  || TO_CHAR(BILLMAST.BMD_DATE,'dd/mm/yyyy'))BM_NO1, "
            ' pdn_qty is a constant empty column; no quantity is read or summed at this header
            ' level.
            Sqlstrg1 = Sqlstrg1 & "  '' pdn_qty, "
            Sqlstrg1 = Sqlstrg1 & "  (NVL(BILLMAST.BMN_GROAMT,0)) BMN_GROAMT, "
            Sqlstrg1 = Sqlstrg1 & "  (NVL(BILLMAST.BMN_NETAMT,0))BMN_NETAMT, "

            Sqlstrg1 = Sqlstrg1 & "  NVL(BILLMAST.RPN_TOTCOPAYMENT,'0')RPN_COPAYMENT,NVL(BILLMAST.BMN_CREDIT,'0')BMN_CREDIT, "
            ' Here insured follows SC_CODE on the bill header, whereas the line-level method tests
            ' INS_SLNO. A null SC_CODE gives 'N' and any other value gives 'Y'.
            Sqlstrg1 = Sqlstrg1 & "  DECODE(NVL(BILLMAST.SC_CODE,'N'),'N','N','Y') insured , "
            Sqlstrg1 = Sqlstrg1 & "  NVL(BILLMAST.BMN_TOTDEDUCT,0) BMN_TOTDEDUCT, "
            Sqlstrg1 = Sqlstrg1 & "  NVL(BILLMAST.BMN_DISAMT,0) BMN_DISAMT,NVL(BILLMAST.BMN_TOTTAX,0) TOTTAX,NVL(BILLMAST.BMN_TOTTAXCH,0) TOTTAXCH,NVL(BILLMAST.BMN_TOTTAXCR,0) TOTTAXCR "
            Sqlstrg1 = Sqlstrg1 & "FROM BILLMAST, "
            Sqlstrg1 = Sqlstrg1 & "  DOCTOR, "
            Sqlstrg1 = Sqlstrg1 & "  OUTLET  "
            Sqlstrg1 = Sqlstrg1 & "WHERE ( DOCTOR.DO_CODE         = BILLMAST.DO_CODE ) "
            Sqlstrg1 = Sqlstrg1 & "AND ( OUTLET.OU_CODE           = BILLMAST.OU_CODE ) "
            Sqlstrg1 = Sqlstrg1 & "AND ( ( BILLMAST.IP_NO         = ? ) "
            sqlCommand1.Parameters.AddWithValue("?", If(ipno, String.Empty))
            Sqlstrg1 = Sqlstrg1 & "AND ( BILLMAST.BMC_CACR        = 'I' ) "
            Sqlstrg1 = Sqlstrg1 & "AND ( BILLMAST.BMC_CANCEL     IS NULL ) ) "
            Sqlstrg1 = Sqlstrg1 & "AND NVL(billmast.dmc_slno,' ') = ' ' "
            ' This is the same day-level cut-off as the line-level method: the bill date is
            ' truncated before it is compared with billdate.
            Sqlstrg1 = Sqlstrg1 & "AND TRUNC(billmast.bmd_date)  <= TO_DATE('" + billdate.ToString("dd/MM/yyyy HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) + "', 'dd/MM/yyyy hh24:mi:ss') "
            ' Every selected column is either listed in this GROUP BY or built only from listed
            ' columns, which Oracle requires. Adding a new BILLMAST column to the SELECT therefore
            ' means adding it here as well. Together with DISTINCT, this leaves one row per
            ' distinct combination of these header values.
            Sqlstrg1 = Sqlstrg1 & "GROUP BY BILLMAST.BM_NO, "
            Sqlstrg1 = Sqlstrg1 & "  BILLMAST.BMD_DATE, "
            Sqlstrg1 = Sqlstrg1 & "  DOCTOR.DOC_NAME, "
            Sqlstrg1 = Sqlstrg1 & "  OUTLET.OUC_DESC , "
            Sqlstrg1 = Sqlstrg1 & "  BILLMAST.BMN_GROAMT, "
            Sqlstrg1 = Sqlstrg1 & "  BILLMAST.BMN_NETAMT, "
            Sqlstrg1 = Sqlstrg1 & "  BILLMAST.bmn_disamt, "
            Sqlstrg1 = Sqlstrg1 & "  BILLMAST.SC_CODE, "
            Sqlstrg1 = Sqlstrg1 & "  BILLMAST.BMN_TOTDEDUCT, "
            Sqlstrg1 = Sqlstrg1 & "  BILLMAST.RPN_TOTCOPAYMENT, "
            Sqlstrg1 = Sqlstrg1 & "  BILLMAST.BMN_CREDIT,  "
            Sqlstrg1 = Sqlstrg1 & "  BILLMAST.BMN_TOTTAX,  "
            Sqlstrg1 = Sqlstrg1 & "  BILLMAST.BMN_TOTTAXCH,  "
            Sqlstrg1 = Sqlstrg1 & "  BILLMAST.BMN_TOTTAXCR"

            sqlCommand1.CommandText = Sqlstrg1

            Using dr As OleDb.OleDbDataReader = sqlCommand1.ExecuteReader()
                ObjDT.Load(dr)
            End Using

            Return ObjDT

        Catch ex As Exception
            Dim strErr As Exception = ex
            clsAppSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & _
                                         " , " & "Exception: " & ex.Message & " " & "Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, strErr, "", "")

            Return Nothing
        Finally
            sqlCommand1.Dispose()
            sqlConnection1.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns the admission's advance receipts from IPADVANCE: non-cancelled advances with no
    ''' DMC_SLNO, one row per distinct combination of refund, ARC_DISBILLONLY flag and ARC_REF. Each
    ''' row also carries ARN_AMOUNT, the total of all qualifying advances for the patient. That same
    ''' total repeats on every row and is not the row's own amount.
    ''' </summary>
    Public Function GetPatientAdvanceDetails(ByVal ipno As String, ByVal billdate As DateTime) As DataTable
        Dim clsAppSetting As New AppSettings
        Dim sqlConnection1 As New OleDb.OleDbConnection
        Dim sqlCommand1 As New OleDb.OleDbCommand()
        Dim Sqlstrg1 As String = ""
        Dim ObjDT As New DataTable

        Try
            sqlConnection1.ConnectionString = clsAppSetting.GetConnectionString()
            sqlConnection1.Open()
            sqlCommand1.Connection = sqlConnection1

            Sqlstrg1 = "    SELECT   'IP Advance' IPAdvance,                IP_NO ,                     "
            ' The total is a scalar subquery, so it covers every qualifying advance regardless of
            ' the grouping below. Each amount counts as 0 when null, and cancelled advances are
            ' left out. For example, advances of 5000 and 2000 give 7000 on every returned row.
            Sqlstrg1 = Sqlstrg1 & "    ( select   sum(nvl(ARN_AMOUNT,'0'))    FROM IPADVANCE " _
                                  & "      WHERE  IPADVANCE.IP_NO = ? " _
                                  & " and   IPADVANCE.ARC_CANCEL is Null    "
            ' This first parameter fills the marker inside the subquery. The second, added after
            ' the outer WHERE, fills the outer marker, so both receive ipno in text order.
            sqlCommand1.Parameters.AddWithValue("?", If(ipno, String.Empty))
            ' The subquery keeps advances whose DMC_SLNO is null or '0', while the outer query
            ' keeps those whose DMC_SLNO is null or a single space.
            Sqlstrg1 = Sqlstrg1 & "     and nvl(ipadvance.dmc_slno,'0') = '0' ) ARN_AMOUNT, " _
                                  & "           nvl(ARN_REFUND,'0')ARN_REFUND ,   "
            ' ind inverts ARC_DISBILLONLY: 'Y' becomes 'N', and any other value, null included,
            ' becomes 'Y'.
            Sqlstrg1 = Sqlstrg1 & "                                                    Decode(NVL(IPADVANCE.ARC_DISBILLONLY,'N'),'Y','N','Y') ind, " _
                                    & " ipadvance.arc_ref,     "
            Sqlstrg1 = Sqlstrg1 & "                                  NVL(IPADVANCE.ARC_DISBILLONLY,'N') ARC_DISBILLONLY        "
            Sqlstrg1 = Sqlstrg1 & "                                    FROM IPADVANCE               WHERE ( IPADVANCE.IP_NO =  ? ) "
            sqlCommand1.Parameters.AddWithValue("?", If(ipno, String.Empty))
            Sqlstrg1 = Sqlstrg1 & "    and           ( IPADVANCE.ARC_CANCEL is Null )   AND NVL(IPADVANCE.dmc_slno,' ') = ' '   "
            ' Grouping on these columns merges advances that share the same refund, flag and
            ' reference into a single row, so individual advance amounts are not returned row by
            ' row.
            Sqlstrg1 = Sqlstrg1 & "   group by IP_NO,ARN_REFUND,ARC_DISBILLONLY,  ipadvance.arc_ref "

            sqlCommand1.CommandText = Sqlstrg1

            Using dr As OleDb.OleDbDataReader = sqlCommand1.ExecuteReader()
                ObjDT.Load(dr)
            End Using

            Return ObjDT

        Catch ex As Exception
            Dim strErr As Exception = ex
            clsAppSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & _
                                         " , " & "Exception: " & ex.Message & " " & "Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, strErr, "", "")

            Return Nothing
        Finally
            sqlCommand1.Dispose()
            sqlConnection1.Dispose()
        End Try
    End Function


    ''' <summary>
    ''' Builds the header for one admission at hospital mhcode whose IPC_STATUS is null. It covers
    ''' patient number, name, bed, nursing station, doctor, insurance flag, admission date, contact
    ''' fields, the advance total and the billing customer. The customer comes from an inline view
    ''' over the patient's insurance, built in one of two forms depending on the 'Multi' app
    ''' setting. When that view has no match, the admission's own CU_CODE is used.
    ''' </summary>
    Public Function GetPatientwiseApproximateBillingDetails(ByVal ipno As String, ByVal billdate As DateTime, ByVal mhcode As String) As DataTable
        Dim clsAppSetting As New AppSettings
        Dim sqlConnection1 As New OleDb.OleDbConnection
        Dim sqlCommand1 As New OleDb.OleDbCommand()
        Dim Sqlstrg1 As String = ""
        Dim ObjDT As New DataTable

        Try


            sqlConnection1.ConnectionString = clsAppSetting.GetConnectionString()
            sqlConnection1.Open()
            sqlCommand1.Connection = sqlConnection1
            ' ExecuteScalar returns the first column of the first HOSPITAL row, or Nothing when
            ' the table is empty. Convert.ToString below turns Nothing or DBNull into an empty
            ' string, so only an exact 'Y' counts as a central hospital.
            Sqlstrg1 = "SELECT HOC_CENTRALHOSPITAL FROM HOSPITAL"
            sqlCommand1.CommandText = Sqlstrg1
            Dim hocentral As Object = sqlCommand1.ExecuteScalar()
            ' A missing 'Multi' key is treated as 'N'. Any value other than exactly 'N' selects
            ' the UNION ALL form of the customer view.
            Dim strMulti As String = ConfigurationManager.AppSettings("Multi")
            If IsNothing(strMulti) Then
                strMulti = "N"
            End If
            ' Slno numbers the rows from 1, ordered by nursing station and then patient name.
            ' pt_no is left-padded with zeros to ten characters, so '123' becomes '0000000123',
            ' and Oracle's LPAD cuts a longer value down to ten.
            Sqlstrg1 = "  SELECT ROW_NUMBER() OVER (ORDER BY NSC_DESC Asc,PTC_PTNAME ASC) AS Slno,LPAD(IPADMISS.PT_NO,10,'0') pt_no ,IPADMISS.IP_NO, SALUTATION.SAC_ALIAS ,  "
            ' The Cu_Code and CUC_NAME decodes read the inline view aliased Customer. When the
            ' view gave no row, the outer join leaves it null and the admission's own CU_CODE is
            ' used instead, with its name looked up in the CUSTOMER table by the scalar subquery.
            Sqlstrg1 = Sqlstrg1 & "   ipadmiss.PTC_PTNAME as PTC_PTNAME,BED.BDC_NO ,  IPADMISS.IP_NO ,  IPADMISS.RC_CODE,Decode(Nvl(Customer.cu_code,'N'),'N',Ipadmiss.Cu_Code,Customer.Cu_Code) Cu_Code,  "
            Sqlstrg1 = Sqlstrg1 & "  decode(nvl(INS_SLNO,'N'),'N','N','Y')insured,IPC_MHCODE,Decode(Nvl(Customer.cu_code,'N'),'N',(Select Cuc_Name From Customer Where Cu_Code = Ipadmiss.Cu_Code),Customer.Cuc_Name) CUC_NAME ,DOCTOR.DOC_NAME, "
            ' Balance and AdvReq are fixed '0.00' text columns, and PTC_EMAIL below is a fixed
            ' empty column; none of them is read from a table.
            Sqlstrg1 = Sqlstrg1 & "   '0.00' Balance, '0.00' AdvReq,NURSTATION.NSC_DESC Nurstation, "
            ' A row whose refund is null counts that refund as 0, so the row still adds to SUM.
            ' With no qualifying advances the total falls back to '0'.
            Sqlstrg1 = Sqlstrg1 & "      (SELECT  nvl(sum(IPADVANCE.ARN_AMOUNT -  nvl(IPADVANCE.ARN_REFUND,0)),'0') "
            Sqlstrg1 = Sqlstrg1 & "  FROM IPADVANCE  WHERE   ( IPADVANCE.ARC_CANCEL is Null )   and nvl(ipadvance.dmc_slno,'0') = '0'   "
            Sqlstrg1 = Sqlstrg1 & "         AND( IPADVANCE.IP_NO = ? )) AdvanceAmount,Nvl(Ipc_Taxreq,'N') Ipc_Taxreq,PTC_MObile,'' PTC_EMAIL, "
            ' This ipno fills the marker in the advance subquery, which is the first '?' in the
            ' text. Every later AddWithValue must keep following the order in which the markers
            ' appear.
            sqlCommand1.Parameters.AddWithValue("?", If(ipno, String.Empty))
            Sqlstrg1 = Sqlstrg1 & "To_Char(Ipadmiss.Ipd_Date,'dd/MM/yyyy') Ipd_Date,Ipadmiss.Ptc_Type,Ipadmiss.Sc_Code,Ipadmiss.Ins_Slno,Ipc_BystanderPhone "
            Sqlstrg1 = Sqlstrg1 & " FROM IPADMISS,SALUTATION,BED,"
            ' In this form each insured admission gets one customer: the TPA's customer when
            ' PATINSURANCE has a TP_CODE, otherwise the insurance company's customer. The (+)
            ' keeps policies that have no TPA row in the join.
            If strMulti = "N" Then
                Sqlstrg1 = Sqlstrg1 & "(SELECT "
                Sqlstrg1 = Sqlstrg1 & "  Decode(Nvl(Patinsurance.Tp_Code,'N'),'N',Insurancemaster.Cu_Code,Tpamaster.Cu_Code) Cu_Code, "
                Sqlstrg1 = Sqlstrg1 & "  Customer.Cuc_Name,Ipadmiss.Ip_No "
                Sqlstrg1 = Sqlstrg1 & "FROM patinsurance , "
                Sqlstrg1 = Sqlstrg1 & "  POLICYMASTER , "
                Sqlstrg1 = Sqlstrg1 & "  ipadmiss, "
                Sqlstrg1 = Sqlstrg1 & "  insurancemaster, "
                Sqlstrg1 = Sqlstrg1 & "  schememast, "
                Sqlstrg1 = Sqlstrg1 & "  Tpamaster, "
                Sqlstrg1 = Sqlstrg1 & "  Customer "
                Sqlstrg1 = Sqlstrg1 & "WHERE patinsurance.in_code =POLICYMASTER.IN_CODE "
                Sqlstrg1 = Sqlstrg1 & "AND patinsurance.PO_CODE   =POLICYMASTER.PO_CODE "
                Sqlstrg1 = Sqlstrg1 & "AND patinsurance.INS_SLNO  =ipadmiss.INS_SLNO "
                Sqlstrg1 = Sqlstrg1 & "AND patinsurance.in_code   = insurancemaster.in_code "
                Sqlstrg1 = Sqlstrg1 & "AND patinsurance.Tp_Code   = Tpamaster.Tp_Code(+) "
                Sqlstrg1 = Sqlstrg1 & "AND POLICYMASTER.SC_CODE   = SCHEMEMAST.SC_CODE "
                Sqlstrg1 = Sqlstrg1 & "AND Decode(Nvl(Patinsurance.Tp_Code,'N'),'N',Insurancemaster.Cu_Code,Tpamaster.Cu_Code) = Customer.Cu_Code "
                Sqlstrg1 = Sqlstrg1 & "AND ipadmiss.IPC_MHCODE    = ? "
                sqlCommand1.Parameters.AddWithValue("?", If(mhcode, String.Empty))
                ' At a central hospital, patient-insurance and policy rows are also limited to the
                ' hospital code held in the session's HoCode, which adds two parameters with that
                ' value. A missing HoCode makes ToString throw, which ends in the catch block and
                ' a Nothing result.
                If Convert.ToString(hocentral) = "Y" Then
                    Sqlstrg1 = Sqlstrg1 & "   AND PATINSURANCE.PTC_MHCODE= ? "
                    sqlCommand1.Parameters.AddWithValue("?", HttpContext.Current.Session("HoCode").ToString.Trim)
                    Sqlstrg1 = Sqlstrg1 & "AND POLICYMASTER.MH_CODE    = ? "
                    sqlCommand1.Parameters.AddWithValue("?", HttpContext.Current.Session("HoCode").ToString.Trim)
                End If
            Else
                ' In this form the customer view is a UNION ALL of two branches, split on
                ' PATINSURANCE.TP_CODE. Policies without a TPA take the insurance company's
                ' customer. Policies with a TPA take the insurance company's customer when
                ' INC_BILLINGCUSTOMERINTPA is 'Y', and the TPA's customer otherwise. Both branches
                ' are always filtered by the session HoCode, whatever the central-hospital flag
                ' holds.
                Sqlstrg1 = Sqlstrg1 & "(SELECT"
                Sqlstrg1 = Sqlstrg1 & "  Insurancemaster.Cu_Code, "
                Sqlstrg1 = Sqlstrg1 & "  Customer.Cuc_Name,Ipadmiss.Ip_No "
                Sqlstrg1 = Sqlstrg1 & "FROM patinsurance , "
                Sqlstrg1 = Sqlstrg1 & "  POLICYMASTER , "
                Sqlstrg1 = Sqlstrg1 & "  ipadmiss, "
                Sqlstrg1 = Sqlstrg1 & "  insurancemaster, "
                Sqlstrg1 = Sqlstrg1 & "  schememast, "
                Sqlstrg1 = Sqlstrg1 & "  CUSTOMER "
                Sqlstrg1 = Sqlstrg1 & "WHERE PATINSURANCE.IN_CODE  =INSURANCEMASTER.IN_CODE "
                Sqlstrg1 = Sqlstrg1 & "AND PATINSURANCE.PO_CODE    = POLICYMASTER.PO_CODE "
                Sqlstrg1 = Sqlstrg1 & "AND PATINSURANCE.IN_CODE    = POLICYMASTER.IN_CODE "
                Sqlstrg1 = Sqlstrg1 & "AND POLICYMASTER.SC_CODE    = SCHEMEMAST.SC_CODE "
                Sqlstrg1 = Sqlstrg1 & "AND INSURANCEMASTER.CU_CODE = CUSTOMER.CU_CODE "
                Sqlstrg1 = Sqlstrg1 & "AND patinsurance.INS_SLNO  = ipadmiss.INS_SLNO "
                Sqlstrg1 = Sqlstrg1 & "AND ipadmiss.IPC_MHCODE    = ? "
                sqlCommand1.Parameters.AddWithValue("?", If(mhcode, String.Empty))
                Sqlstrg1 = Sqlstrg1 & "AND PATINSURANCE.PTC_MHCODE = ? "
                sqlCommand1.Parameters.AddWithValue("?", HttpContext.Current.Session("HoCode").ToString.Trim)
                Sqlstrg1 = Sqlstrg1 & "AND POLICYMASTER.MH_CODE   = ? "
                sqlCommand1.Parameters.AddWithValue("?", HttpContext.Current.Session("HoCode").ToString.Trim)
                Sqlstrg1 = Sqlstrg1 & "AND PATINSURANCE.TP_CODE   IS NULL "
                Sqlstrg1 = Sqlstrg1 & "UNION ALL "
                Sqlstrg1 = Sqlstrg1 & "SELECT "
                Sqlstrg1 = Sqlstrg1 & "  CUSTOMER.Cu_Code, "
                Sqlstrg1 = Sqlstrg1 & "  Customer.Cuc_Name,Ipadmiss.Ip_No "
                Sqlstrg1 = Sqlstrg1 & "FROM PATINSURANCE, "
                Sqlstrg1 = Sqlstrg1 & "  INSURANCEMASTER, "
                Sqlstrg1 = Sqlstrg1 & "  POLICYMASTER, "
                Sqlstrg1 = Sqlstrg1 & "  SCHEMEMAST, "
                Sqlstrg1 = Sqlstrg1 & "  TPAMASTER, "
                Sqlstrg1 = Sqlstrg1 & "  CUSTOMER, "
                Sqlstrg1 = Sqlstrg1 & " ipadmiss "
                Sqlstrg1 = Sqlstrg1 & "WHERE PATINSURANCE.IN_CODE =INSURANCEMASTER.IN_CODE "
                Sqlstrg1 = Sqlstrg1 & "AND PATINSURANCE.PO_CODE   = POLICYMASTER.PO_CODE "
                Sqlstrg1 = Sqlstrg1 & "AND PATINSURANCE.TP_CODE   = POLICYMASTER.TP_CODE "
                Sqlstrg1 = Sqlstrg1 & "AND PATINSURANCE.TP_CODE   = TPAMASTER.TP_CODE "
                Sqlstrg1 = Sqlstrg1 & "AND POLICYMASTER.SC_CODE   = SCHEMEMAST.SC_CODE "
                Sqlstrg1 = Sqlstrg1 & "AND decode(nvl(INSURANCEMASTER.INC_BILLINGCUSTOMERINTPA,'N'),'Y', INSURANCEMASTER.CU_CODE,TPAMASTER.CU_CODE)  = CUSTOMER.CU_CODE "
                ' The IS NULL and IS NOT NULL tests on TP_CODE stop the two branches from both
                ' matching the same insurance row.
                Sqlstrg1 = Sqlstrg1 & "AND PATINSURANCE.TP_CODE  IS NOT NULL "
                Sqlstrg1 = Sqlstrg1 & "AND patinsurance.INS_SLNO  = ipadmiss.INS_SLNO "
                Sqlstrg1 = Sqlstrg1 & "AND ipadmiss.IPC_MHCODE    = ? "
                ' Each branch adds its own mhcode and two HoCode values, so this form binds six
                ' parameters inside the view, against one or three in the other form.
                sqlCommand1.Parameters.AddWithValue("?", If(mhcode, String.Empty))
                Sqlstrg1 = Sqlstrg1 & "AND PATINSURANCE.PTC_MHCODE = ? "
                sqlCommand1.Parameters.AddWithValue("?", HttpContext.Current.Session("HoCode").ToString.Trim)
                Sqlstrg1 = Sqlstrg1 & "AND POLICYMASTER.MH_CODE   = ? "
                sqlCommand1.Parameters.AddWithValue("?", HttpContext.Current.Session("HoCode").ToString.Trim)
            End If
            ' The view is closed and aliased Customer. Its IP_NO joins the admission with (+), so
            ' an uninsured admission still returns a row, with the view's columns null.
            Sqlstrg1 = Sqlstrg1 & " ) Customer,"
            Sqlstrg1 = Sqlstrg1 & "DOCTOR,NURSTATION   "
            Sqlstrg1 = Sqlstrg1 & " WHERE SALUTATION.SA_CODE = IPADMISS.SA_CODE AND  IPADMISS.DO_CODE=DOCTOR.DO_CODE     "
            Sqlstrg1 = Sqlstrg1 & "and BED.BD_CODE = IPADMISS.BD_CODE  and    BED.NS_CODE=NURSTATION.NS_CODE AND  Ipadmiss.Ip_No = Customer.Ip_No(+) "
            Sqlstrg1 = Sqlstrg1 & "and  IPADMISS.IPC_STATUS is null "
            ' These last two markers take ipno and then mhcode, after all of the view's
            ' parameters, matching their position at the end of the text.
            Sqlstrg1 = Sqlstrg1 & "and  Ipadmiss.Ip_no = ? and IPADMISS.IPC_MHCODE= ?  "
            sqlCommand1.Parameters.AddWithValue("?", If(ipno, String.Empty))
            sqlCommand1.Parameters.AddWithValue("?", If(mhcode, String.Empty))
            ' If the view yields several rows for the admission, each becomes its own output row,
            ' ordered by name and numbered by Slno.
            Sqlstrg1 = Sqlstrg1 & "order by ptc_ptname asc "

            sqlCommand1.CommandText = Sqlstrg1

            Using dr As OleDb.OleDbDataReader = sqlCommand1.ExecuteReader()
                ObjDT.Load(dr)
            End Using

            Return ObjDT

        Catch ex As Exception
            Dim strErr As Exception = ex
            clsAppSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & _
                                         " , " & "Exception: " & ex.Message & " " & "Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, strErr, "", "")

            Return Nothing
        Finally
            sqlCommand1.Dispose()
            sqlConnection1.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the four address lines of every HOSPITAL row, with no parameters or filter. In
    ''' Oracle an empty string is null, so the NVL calls on HOC_ADD2 and HOC_ADD4 still leave unset
    ''' lines as DBNull for the caller to handle.
    ''' </summary>
    Public Function GetHospitalDetails() As DataTable
        Dim clsAppSetting As New AppSettings
        Dim sqlConnection1 As New OleDb.OleDbConnection
        Dim sqlCommand1 As New OleDb.OleDbCommand()
        Dim Sqlstrg1 As String = ""
        Dim ObjDT As New DataTable

        Try
            sqlConnection1.ConnectionString = clsAppSetting.GetConnectionString()
            sqlConnection1.Open()
            sqlCommand1.Connection = sqlConnection1

            Sqlstrg1 = " select HOC_ADD1 , nvl ( HOC_ADD2 , '' ) HOC_ADD2, HOC_ADD3 , nvl ( HOC_ADD4 , '' ) HOC_ADD4 from hospital  "


            sqlCommand1.CommandText = Sqlstrg1

            Using dr As OleDb.OleDbDataReader = sqlCommand1.ExecuteReader()
                ObjDT.Load(dr)
            End Using

            Return ObjDT

        Catch ex As Exception
            Dim strErr As Exception = ex
            clsAppSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & _
                                         " , " & "Exception: " & ex.Message & " " & "Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, strErr, "", "")

            Return Nothing
        Finally
            sqlCommand1.Dispose()
            sqlConnection1.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the BMC_SLNO of each PBILLMAST pharmacy bill for the admission dated up to billdate.
    ''' Unlike the lab bill methods, the bill date is not truncated, so the cut-off is exact to the
    ''' second: with billdate at 09:00, a bill at 18:00 that day is left out.
    ''' </summary>
    Public Function GetBmcslnoForPharmacyBilling(ByVal ipno As String, ByVal billdate As DateTime, ByVal mhcode As String) As DataTable
        Dim clsAppSetting As New AppSettings
        Dim sqlConnection1 As New OleDb.OleDbConnection
        Dim sqlCommand1 As New OleDb.OleDbCommand()
        Dim Sqlstrg1 As String = ""
        Dim ObjDT As New DataTable

        Try
            sqlConnection1.ConnectionString = clsAppSetting.GetConnectionString()
            sqlConnection1.Open()
            sqlCommand1.Connection = sqlConnection1

            Sqlstrg1 = " select bmc_slno from pbillmast where ip_no= ?  "
            sqlCommand1.Parameters.AddWithValue("?", If(ipno, String.Empty))
            Sqlstrg1 = Sqlstrg1 & "and bmd_date <= TO_DATE('" + billdate.ToString("dd/MM/yyyy HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) + "', 'dd/MM/yyyy hh24:mi:ss') "

            sqlCommand1.CommandText = Sqlstrg1

            Using dr As OleDb.OleDbDataReader = sqlCommand1.ExecuteReader()
                ObjDT.Load(dr)
            End Using

            Return ObjDT

        Catch ex As Exception
            Dim strErr As Exception = ex
            clsAppSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & _
                                         " , " & "Exception: " & ex.Message & " " & "Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, strErr, "", "")

            Return Nothing
        Finally
            sqlCommand1.Dispose()
            sqlConnection1.Dispose()
        End Try
    End Function

End Class
