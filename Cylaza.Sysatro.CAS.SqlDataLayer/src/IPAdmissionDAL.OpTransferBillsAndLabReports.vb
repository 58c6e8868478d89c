' Reads bill and report rows for one bill serial or one patient: lab bill lines, pharmacy bill
' headers and their item lines, and the matching rows of several report and grouping tables. Every
' public method follows the same path: it opens its own OleDb connection from AppSettings, builds
' Oracle-dialect SQL with positional ? markers, binds values in marker order, loads the reader
' into a new DataTable and returns it. On any exception the method writes the error and request
' URL through SaveTextToFile and returns Nothing, so callers must tell Nothing (failure) apart
' from an empty table (no rows). The lab and pharmacy queries also filter on the session's HoCode
' value, and SplitInListValues turns a comma-separated visit list into separate parameters for
' GetPharmacyDataOpTransfer. Every result carries bmc_slno a second time under the alias
' old_bmcslno.
Imports System
Imports System.Data
Imports System.Data.OleDb
Imports System.Data.OracleClient
Imports System.Web
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.SqlDataLayer.FrameworkModule
Partial Public Class IPAdmissionDAL

    ''' <summary>
    ''' Returns the billdetl lines of one bill for the session's hospital, joined to prodescription
    ''' and progroup by inner joins, so lines whose product or group row is missing are left out.
    ''' slno comes from rownum, which Oracle assigns before applying the ORDER BY, so it numbers
    ''' rows in fetch order rather than in bmc_cnt order.
    ''' </summary>
    Public Function GetLabBillDetlOpTransfer(ByVal bmSlno As String) As DataTable
        Dim GeneralData As New AppSettings
        Dim dbComm As OleDbCommand = New OleDbCommand
        Dim dbConn As OleDbConnection = New OleDbConnection
        Dim sql As String = ""
        Dim ds As New DataTable
        Try
            ' The connection string comes from AppSettings on each call; no connection is shared
            ' between the methods of this class.
            dbConn.ConnectionString = GeneralData.GetConnectionString
            dbConn.Open()
            dbComm.Connection = dbConn
            sql = " select rownum as slno,PDC_DESC, billdetl.PD_CODE,PDN_QTY,billdetl.PDN_RATE, BMN_NETAMT,BMN_DISAMT,  "
            sql = sql + "BMN_NETAMT net,progroup.PC_CODE,NVL(RPC_SCHEME,'N') RPC_SCHEME, RPN_COPAYMENT,BMC_SLNO, BMC_CNT,BDN_REFUND, "
            sql = sql + "RPN_COPAYMENT copayval,nvl(RPN_COPAYMENTPER,0) RPN_COPAYMENTPER,nvl(BMN_DISPER,0) BMN_DISPER , lb_code,da_code,Billdetl.Dc_Code, "
            sql = sql + "billdetl.ou_code ,BM_NO ,BMD_DATE ,BMC_CACR ,BMC_PATIENT ,BMC_CANCEL , billdetl.us_code, bmc_coll, "
            sql = sql + "bdn_actual , bdn_refundamt ,BILLDETL.PK_CODE ,  bmc_slno old_bmcslno , bmd_coll, bmc_do_code, "
            sql = sql + "BILLDETL.MH_CODE,BILLDETL.BDC_TAXCODE,TAX.TXC_DESC,NVL(BILLDETL.BDN_TAXPER,0) BDN_TAXPER,NVL(BILLDETL.BDN_TAXSPLITPER,0) BDN_TAXSPLITPER,NVL(BILLDETL.BDN_TOTTAX,0) BDN_TOTTAX, "
            ' BDN_REFUNDOP is computed as RFN_TOTTAXCR plus RFN_TOTTAXCH from the refundbilldetl
            ' row with the same serial, count and product, each defaulted to 0, plus the line's
            ' own BDN_REFUNDOP; for example 5 + 3 + 10 gives 18. Each scalar subquery must find at
            ' most one row, because Oracle raises an error on more, and the Catch then turns that
            ' error into Nothing.
            sql = sql + "nvl((select RFN_TOTTAXCR from refundbilldetl where refundbilldetl.bmc_slno=billdetl.bmc_slno and refundbilldetl.bmc_cnt=billdetl.bmc_cnt "
            sql = sql + "and refundbilldetl.pd_code    =billdetl.pd_code),0) + "
            sql = sql + "nvl((select RFN_TOTTAXCH from refundbilldetl where refundbilldetl.bmc_slno=billdetl.bmc_slno and refundbilldetl.bmc_cnt=billdetl.bmc_cnt "
            sql = sql + "and refundbilldetl.pd_code    =billdetl.pd_code),0) + nvl(BDN_REFUNDOP,0) BDN_REFUNDOP,BMC_SCOLL  "
            sql = sql + "from billdetl,prodescription,progroup , TAX "
            sql = sql + "WHERE billdetl.pd_code=prodescription.pd_code and  prodescription.pg_code=progroup.PG_CODE "
            sql = sql + "and billdetl.BMC_SLNO = ?  and billdetl.mh_code = ?  "
            ' The Oracle (+) makes TAX an outer join, so lines with no tax code or an unknown one
            ' are still returned, with TXC_DESC null.
            sql = sql + "and billdetl.bdc_taxcode=TAX.tx_code(+)   "
            sql = sql + "order by bmc_cnt "
            dbComm.CommandText = sql
            ' OleDb binds parameters by position and ignores these names, so the serial must be
            ' added before the hospital code to match the order of the ? markers. A Nothing serial
            ' is sent as an empty string instead of Nothing.
            dbComm.Parameters.AddWithValue("@BMC_SLNO", If(bmSlno, String.Empty))
            ' If the session holds no HoCode, ToString on Nothing throws inside the Try, and the
            ' method returns Nothing instead of a table.
            dbComm.Parameters.AddWithValue("@MH_CODE", HttpContext.Current.Session("HoCode").ToString())
            ' Load reads every row, and the Using closes the reader before the connection is
            ' closed.
            Using reader As OleDbDataReader = dbComm.ExecuteReader()
                ds.Load(reader)
            End Using
            dbConn.Close()
            Return ds
        Catch ex As Exception
            ' Logs the declaring type, the method name, the message and the raw request URL, and
            ' returns Nothing, which callers must treat as a failure.
            GeneralData.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            ' Dispose runs on both the success and the failure path, so the connection is released
            ' even when Open or ExecuteReader throws before the Close in the Try.
            dbComm.Dispose()
            dbConn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the pharmacy bill headers of one patient for the given visits and the session's
    ''' hospital. A header is returned only if it is not cancelled, has BMC_CACR 'O', and has at
    ''' least one detail line that is not cancelled, has BMC_CACR 'O' and has a null opc_slno.
    ''' </summary>
    Public Function GetPharmacyDataOpTransfer(ByVal ptno As String, ByVal ipno As String, ByVal visitNumbers As String) As DataTable

        Dim dbComm As OleDbCommand = New OleDbCommand
        Dim dbConn As OleDbConnection = New OleDbConnection
        Dim sql As String = ""
        Dim dt As New DataTable
        Dim GeneralData As New AppSettings
        ' dtFinal is the table that is filled and returned.
        Dim dtFinal = New DataTable()
        ' visitNumbers may hold quoted or unquoted values separated by commas; each value becomes
        ' its own bound parameter instead of being pasted into the SQL text.
        Dim visitValues As System.Collections.Generic.List(Of String) = SplitInListValues(visitNumbers)
        Dim visitPlaceholders As New System.Text.StringBuilder()
        ' Writes one ? per visit value; for example, "'V1','V2'" gives two values and the list
        ' "?,?".
        For i As Integer = 0 To visitValues.Count - 1
            If i > 0 Then visitPlaceholders.Append(",")
            visitPlaceholders.Append("?")
        Next
        ' With no values the list becomes IN (NULL), which matches no row, so an empty or Nothing
        ' visit string returns an empty table rather than causing a syntax error from IN ().
        If visitValues.Count = 0 Then visitPlaceholders.Append("NULL")
        Try
            dbConn.ConnectionString = GeneralData.GetConnectionString
            dbConn.Open()
            dbComm.Connection = dbConn
            sql = " SELECT  PBILLMAST.BMC_CACR ,PBILLMAST.BMC_IPOP , PBILLMAST.PT_NO , PBILLMAST.sa_code , PBILLMAST.HOC_PTNAME ,      "
            sql = sql + "          PBILLMAST.DO_CODE , PBILLMAST.CU_CODE ,PBILLMAST.BMN_DISPER , PBILLMAST.OU_CODE , PBILLMAST.BD_CODE ,  "
            sql = sql + "    to_char(PBILLMAST.BMD_DATE,'dd/MM/yyyy hh:mi:ss AM') BMD_DATE, PBILLMAST.BM_NO , PBILLMAST.BMC_SLNO , PBILLMAST.PC_CNTRCODE , PBILLMAST.BMN_GRAMT ,           "
            sql = sql + "          PBILLMAST.BMN_NETAMT BMN_NETAMT,BMN_NETAMT NETAMT, PBILLMAST.BMC_CANCEL , PBILLMAST.BMC_CLOSE ,  "
            sql = sql + "          PBILLMAST.BMN_COLLECTED , PBILLMAST.BMN_BALANCE , PBILLMAST.BMN_ADJPAID , PBILLMAST.BMN_ADJRECV ,  "
            sql = sql + "          PBILLMAST.US_CODE , PBILLMAST.BMN_DISAMT , PBILLMAST.BMC_PATIENT ,  PBILLMAST.BMN_OUTSTAND ,    "
            sql = sql + "          PBILLMAST.IP_NO , PBILLMAST.BMC_FINYEAR  , pbillmast.mrc_slno, pbillmast.bmd_candate, "
            sql = sql + "             pbillmast.dmc_slno, PBILLMAST.DA_CODE, PBILLMAST.BMC_CASHTYPE,  PBILLMAST.BMC_NAME,    "
            sql = sql + "          PBILLMAST.BMC_ACCNO, PBILLMAST.BMD_CHQDATE, PBILLMAST.BMC_NO,BMN_ADVAMOUNT,VSC_SLNO,PHC_NAME,nvl(BMN_MRETAMTOP,0) BMN_MRETAMTOP, "
            sql = sql + "             INS_SLNO, SC_CODE, nvl(RPN_PTPAYABLE,0) RPN_PTPAYABLE , nvl(RPN_TOTCOPAYMENT,0) RPN_TOTCOPAYMENT ,nvl(BMN_CREDIT,0) BMN_CREDIT ,BMD_EDDATE,bmc_transfer, "
            ' DECODE yields OU_CODE when PHAPARAM.PHC_BILLNO is 'P' or null, and PC_CNTRCODE
            ' otherwise. This column has no alias.
            sql = sql + "             bmc_slno old_bmcslno    ,'' sel  ,DECODE(NVL(PHAPARAM.PHC_BILLNO, 'P'), 'P', PBILLMAST.OU_CODE,pbillmast.PC_CNTRCODE) , PBILLMAST.BMC_CONVSLNO, "
            ' vat adds the charge and credit sale tax and cess, each defaulted to 0; for example
            ' 10 + 2 + 0 + 1 gives 13.
            sql = sql + "            PBILLMAST.MH_CODE    ,(nvl(bmn_saletaxch,0) + nvl(bmn_cessch,0) + nvl(bmn_saletaxcr,0) + nvl(bmn_cesscr,0)) vat,nvl(RPN_FINALPTPAYABLE,0)RPN_FINALPTPAYABLE,PTC_SEX,BMC_NATIONALITY,BMC_PTCODE,BMC_MOBILENO, "
            ' Totals the tax on non-cancelled mretmast rows for the bill. SUM over no rows is
            ' null, which NVL turns into 0.
            sql = sql + "          nvl((select Sum(MRN_SALETAXCH) from mretmast where mretmast.bmc_slno=PBILLMAST.bmc_slno And Nvl(Mretmast.Mrc_Cancel,'N') = 'N' ),0) MRN_SALETAXCH, "
            sql = sql + "          nvl((select Sum(MRN_SALETAXCR) from mretmast where mretmast.bmc_slno=PBILLMAST.bmc_slno And Nvl(Mretmast.Mrc_Cancel,'N') = 'N'),0) MRN_SALETAXCR "
            sql = sql + "        FROM PBILLMAST,pharmacy , PHAPARAM "
            sql = sql + "        WHERE  "
            sql = sql + "          pharmacy.OU_cODE = PHAPARAM.OU_CODE AND            "
            sql = sql + "            PBILLMAST.ou_code=pharmacy.ou_code  AND  "
            ' The subquery takes the first patient marker, and the outer pt_no test takes the
            ' second, so the same patient number is bound twice.
            sql = sql + "            bmc_slno in ( select distinct a.bmc_slno from Pbilldetl a, Pbillmast b where a.bmc_slno = b.bmc_slno and "
            sql = sql + "                       b.pt_no=?  and a.opc_slno is null and a.BMC_CACR ='O' AND NVL(A.BDC_CANCEL,'N') ='N') "
            sql = sql + "        and  pt_no=?  "
            ' Only the generated placeholder text is concatenated here; the visit values
            ' themselves are bound below.
            sql = sql + "        and  vsc_slno in  (" + visitPlaceholders.ToString() + ") "
            sql = sql + "        AND NVL(bmc_cancel,'N') ='N' AND       PBILLMAST.bmc_CACR='O'  and pbillmast.mh_code = ? "
            dbComm.CommandText = sql
            ' The binding order must follow the markers in the text: the patient for the subquery,
            ' the patient for the outer filter, the visit values in list order, then the hospital
            ' code.
            dbComm.Parameters.AddWithValue("@PT_NO1", If(ptno, String.Empty))
            dbComm.Parameters.AddWithValue("@PT_NO2", If(ptno, String.Empty))
            For i As Integer = 0 To visitValues.Count - 1
                ' The index only keeps the parameter names distinct, because OleDb matches values
                ' by position.
                dbComm.Parameters.AddWithValue("@VSC_SLNO" & i.ToString(), visitValues(i))
            Next
            dbComm.Parameters.AddWithValue("@MH_CODE", HttpContext.Current.Session("HoCode").ToString())
            Using reader As OleDbDataReader = dbComm.ExecuteReader()
                dtFinal.Load(reader)
            End Using
            dbConn.Close()
            Return dtFinal
        Catch ex As Exception
            GeneralData.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            ' Returns Nothing on any error, including a missing HoCode in the session.
            Return Nothing
        Finally
            dbComm.Dispose()
            dbConn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the item lines of one pharmacy bill for the session's hospital. MEDDESC is an inner
    ''' join, so a line whose IT_CODE has no MEDDESC row is dropped, while TAX is outer-joined.
    ''' There is no ORDER BY, so the row order and rownum slno follow whatever order Oracle returns.
    ''' </summary>
    Public Function GetPharmacyBillDetlOpTransfer(ByVal BMC_SLNO As String) As DataTable

        Dim GeneralData As New AppSettings
        Dim dbComm As OleDbCommand = New OleDbCommand
        Dim dbConn As OleDbConnection = New OleDbConnection
        Dim sql As String = ""
        Dim ds As New DataTable
        Try
            dbConn.ConnectionString = GeneralData.GetConnectionString
            dbConn.Open()
            dbComm.Connection = dbConn
            sql = "   SELECT  rownum as slno, MEDDESC.MC_CODE ,            "
            sql = sql + "             MEDDESC.ITC_DESC ,            "
            sql = sql + "          PBILLDETL.ITC_BATCHNO ,       "
            sql = sql + "          PBILLDETL.BDN_QTY ,  "
            sql = sql + "          PBILLDETL.BDN_LOOSE , "
            sql = sql + "          PBILLDETL.ITN_MRP ,  "
            sql = sql + "          PBILLDETL.OU_CODE ,  "
            sql = sql + "          PBILLDETL.BM_NO ,    "
            sql = sql + "          PBILLDETL.BMC_SLNO , "
            sql = sql + "          PBILLDETL.IT_CODE , "
            sql = sql + "          PBILLDETL.PC_CNTRCODE , "
            sql = sql + "          PBILLDETL.ITD_EXPDATE , "
            sql = sql + "          PBILLDETL.BMD_DATE , "
            sql = sql + "          PBILLDETL.BMC_CACR , "
            sql = sql + "          PBILLDETL.ITD_DOCDT , "
            sql = sql + "          PBILLDETL.ITC_DOCTYPE , "
            sql = sql + "          PBILLDETL.ITN_PRATE , "
            sql = sql + "          PBILLDETL.ITN_STRIP , "
            sql = sql + "          PBILLDETL.BDC_CANCEL , "
            sql = sql + "          PBILLDETL.ITC_SLNO , "
            sql = sql + "          PBILLDETL.SU_CODE , "
            sql = sql + "          PBILLDETL.ITN_PACK , "
            sql = sql + "          PBILLDETL.TX_CODE , "
            sql = sql + "          PBILLDETL.ITC_DOCNO , "
            sql = sql + "          MEDDESC.ITC_BREAKABLE , "
            sql = sql + "          MEDDESC.ITN_BREAKQTY , "
            sql = sql + "          PBILLDETL.MCC_STOCKABLE , "
            sql = sql + "          PBILLDETL.MCC_BATCHRQD , "
            sql = sql + "          NVL(PBILLDETL.TXN_SALPER,0) TXN_SALPER, "
            sql = sql + "          PBILLDETL.TXN_SALPER , "
            sql = sql + "          PBILLDETL.BDN_AMOUNT , "
            sql = sql + "          PBILLDETL.BDN_QOH , "
            sql = sql + "          PBILLDETL.BDN_LQOH , "
            sql = sql + "          PBILLDETL.ITC_PURTYPE , "
            sql = sql + "          PBILLDETL.ITC_MRPTYPE , "
            sql = sql + "          PBILLDETL.BDN_RETQTY , "
            sql = sql + "          PBILLDETL.BDN_RETLOS , "
            sql = sql + "          PBILLDETL.ITN_ACTMRP    , pbilldetl.bdn_slno , "
            sql = sql + "             pbilldetl.itn_originalmrp, "
            sql = sql + "          pbilldetl.BMN_DISAMT, "
            ' GROSS is the literal 0.00 in every row, and RPC_SCHEME defaults to 'N' when it is
            ' null.
            sql = sql + "          pbilldetl.bmn_disper,RPN_COPAYMENTPER,RPN_copayment,NVL(RPC_SCHEME,'N') RPC_SCHEME,0.00 GROSS , bmc_slno old_bmcslno, "
            ' The NVL defaults give callers 0 for missing tax amounts and percentages, and 'N' for
            ' missing flags, instead of DBNull.
            sql = sql + "            PBILLDETL.MH_CODE, TAX.TXC_DESC , NVL(PBILLDETL.BMN_SALETAX,0) BMN_SALETAX,NVL(PBILLDETL.BDC_TAXONNET,'N') BDC_TAXONNET , "
            sql = sql + " NVL(PBILLDETL.BDN_CGSTPER,0) BDN_CGSTPER , NVL(PBILLDETL.BDN_SGSTPER,0) BDN_SGSTPER,Nvl(Pbilldetl.Bdc_Saletype,'N') Bdc_Saletype, "
            sql = sql + "Nvl(Pbn_Cessper,0) Pbn_Cessper "
            sql = sql + "        FROM PBILLDETL ,           MEDDESC  , TAX    "
            ' The first marker is the bill serial and the second is the hospital code, which is
            ' the order of the AddWithValue calls below.
            sql = sql + "        WHERE ( MEDDESC.IT_CODE = PBILLDETL.IT_CODE ) and          ( ( BMC_SLNO = ? ) )   and pbilldetl.mh_code = ?  "
            sql = sql + "        AND PBILLDETL.TX_CODE=TAX.TX_CODE(+)  "

            dbComm.CommandText = sql
            ' A Nothing serial is sent as an empty string, in the same way as in the other
            ' methods.
            dbComm.Parameters.AddWithValue("@BMC_SLNO", If(BMC_SLNO, String.Empty))
            dbComm.Parameters.AddWithValue("@MH_CODE", HttpContext.Current.Session("HoCode").ToString())
            Using reader As OleDbDataReader = dbComm.ExecuteReader()
                ds.Load(reader)
            End Using
            dbConn.Close()
            Return ds
        Catch ex As Exception
            GeneralData.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            dbComm.Dispose()
            dbConn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns GTTREPORT rows for a bill serial, with no hospital filter. IN (?) holds a single
    ''' marker, so the whole argument is bound as one value and matches only a BMC_SLNO equal to
    ''' that entire string; a comma list is not split here as it is for the visits.
    ''' </summary>
    Public Function GetGTTREPORTData(ByVal BmcSlNo As String) As DataTable
        Dim GeneralData As New AppSettings
        Dim dbComm As OleDbCommand = New OleDbCommand
        Dim dbConn As OleDbConnection = New OleDbConnection
        Dim sql As String = ""
        Dim ds As New DataTable
        Try
            dbConn.ConnectionString = GeneralData.GetConnectionString
            dbConn.Open()
            dbComm.Connection = dbConn
            ' GTC_SLNO is returned with the serial and its old_bmcslno copy.
            sql = "SELECT BMC_SLNO , GTC_SLNO  ,  bmc_slno old_bmcslno FROM GTTREPORT WHERE BMC_SLNO in (?) "
            dbComm.CommandText = sql
            dbComm.Parameters.AddWithValue("@BMC_SLNO", If(BmcSlNo, String.Empty))
            Using reader As OleDbDataReader = dbComm.ExecuteReader()
                ds.Load(reader)
            End Using
            dbConn.Close()
            Return ds
        Catch ex As Exception
            GeneralData.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            dbComm.Dispose()
            dbConn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns TESTRESULT rows for a bill serial. TSC_MHCODE is selected but not filtered, so rows
    ''' of every hospital code are included, and the single marker in IN (?) binds the argument as
    ''' one value.
    ''' </summary>
    Public Function GetTESTRESULTData(ByVal BmcSlNo As String) As DataTable
        Dim GeneralData As New AppSettings
        Dim dbComm As OleDbCommand = New OleDbCommand
        Dim dbConn As OleDbConnection = New OleDbConnection
        Dim sql As String = ""
        Dim ds As New DataTable
        Try
            dbConn.ConnectionString = GeneralData.GetConnectionString
            dbConn.Open()
            dbComm.Connection = dbConn
            ' Each row gives a bill serial, count and product code together with the sub product
            ' code and IP_NO.
            sql = " SELECT BMC_SLNO , BMC_CNT, PD_CODE,TSC_PDCODESUB ,IP_NO ,  bmc_slno old_bmcslno,TESTRESULT.TSC_MHCODE FROM TESTRESULT WHERE BMC_SLNO in (?)"
            dbComm.CommandText = sql
            dbComm.Parameters.AddWithValue("@BMC_SLNO", If(BmcSlNo, String.Empty))
            Using reader As OleDbDataReader = dbComm.ExecuteReader()
                ds.Load(reader)
            End Using
            dbConn.Close()
            Return ds
        Catch ex As Exception
            GeneralData.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            dbComm.Dispose()
            dbConn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the micromast serials (MRC_SLNO) for one bill serial, with no hospital filter; the
    ''' argument is bound as one value.
    ''' </summary>
    Public Function GetmicromastData(ByVal BmcSlNo As String) As DataTable
        Dim dbComm As OleDbCommand = New OleDbCommand
        Dim dbConn As OleDbConnection = New OleDbConnection
        Dim sql As String = ""
        Dim ds As New DataTable
        Dim GeneralData As New AppSettings

        Try
            dbConn.ConnectionString = GeneralData.GetConnectionString
            dbConn.Open()
            dbComm.Connection = dbConn
            sql = "SELECT BMC_SLNO , MRC_SLNO  ,  bmc_slno old_bmcslno FROM micromast WHERE BMC_SLNO in (?) "
            dbComm.CommandText = sql
            dbComm.Parameters.AddWithValue("@BMC_SLNO", If(BmcSlNo, String.Empty))
            Using reader As OleDbDataReader = dbComm.ExecuteReader()
                ds.Load(reader)
            End Using
            dbConn.Close()
            Return ds
        Catch ex As Exception
            GeneralData.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            dbComm.Dispose()
            dbConn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the normrepomast serials (NRC_SLNO) for one bill serial, with no hospital filter;
    ''' the argument is bound as one value.
    ''' </summary>
    Public Function GetnormrepomastData(ByVal BmcSlNo As String) As DataTable
        Dim dbComm As OleDbCommand = New OleDbCommand
        Dim dbConn As OleDbConnection = New OleDbConnection
        Dim sql As String = ""
        Dim ds As New DataTable
        Dim GeneralData As New AppSettings

        Try
            dbConn.ConnectionString = GeneralData.GetConnectionString
            dbConn.Open()
            dbComm.Connection = dbConn
            sql = "SELECT BMC_SLNO , NRC_SLNO ,  bmc_slno old_bmcslno  FROM normrepomast WHERE BMC_SLNO in (?) "
            dbComm.CommandText = sql
            dbComm.Parameters.AddWithValue("@BMC_SLNO", If(BmcSlNo, String.Empty))
            Using reader As OleDbDataReader = dbComm.ExecuteReader()
                ds.Load(reader)
            End Using
            dbConn.Close()
            Return ds
        Catch ex As Exception
            GeneralData.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            dbComm.Dispose()
            dbConn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the packagebillingdetails rows (serial and bmc_cnt) for one bill serial, with no
    ''' hospital filter; the argument is bound as one value.
    ''' </summary>
    Public Function GetpackagebillingdetailsData(ByVal BmcSlNo As String) As DataTable
        Dim dbComm As OleDbCommand = New OleDbCommand
        Dim dbConn As OleDbConnection = New OleDbConnection
        Dim sql As String = ""
        Dim ds As New DataTable
        Dim GeneralData As New AppSettings

        Try
            dbConn.ConnectionString = GeneralData.GetConnectionString
            dbConn.Open()
            dbComm.Connection = dbConn
            sql = " SELECT BMC_SLNO , bmc_cnt  ,  bmc_slno old_bmcslno FROM packagebillingdetails WHERE BMC_SLNO in (?) "
            dbComm.CommandText = sql
            dbComm.Parameters.AddWithValue("@BMC_SLNO", If(BmcSlNo, String.Empty))
            Using reader As OleDbDataReader = dbComm.ExecuteReader()
                ds.Load(reader)
            End Using
            dbConn.Close()
            Return ds
        Catch ex As Exception
            GeneralData.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            dbComm.Dispose()
            dbConn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the patientgroup rows (ptc_slno) for one bill serial, with no hospital filter; the
    ''' argument is bound as one value.
    ''' </summary>
    Public Function GetpatientgroupData(ByVal BmcSlNo As String) As DataTable
        Dim dbComm As OleDbCommand = New OleDbCommand
        Dim dbConn As OleDbConnection = New OleDbConnection
        Dim GeneralData As New AppSettings
        Dim sql As String = ""
        Dim ds As New DataTable
        Try
            dbConn.ConnectionString = GeneralData.GetConnectionString
            dbConn.Open()
            dbComm.Connection = dbConn
            sql = " SELECT BMC_SLNO , ptc_slno ,  bmc_slno old_bmcslno  FROM patientgroup WHERE BMC_SLNO in (?) "
            dbComm.CommandText = sql
            dbComm.Parameters.AddWithValue("@BMC_SLNO", If(BmcSlNo, String.Empty))
            Using reader As OleDbDataReader = dbComm.ExecuteReader()
                ds.Load(reader)
            End Using
            dbConn.Close()
            Return ds
        Catch ex As Exception
            GeneralData.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            dbComm.Dispose()
            dbConn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Splits on every comma, trims each piece, removes one pair of surrounding single quotes,
    ''' turns doubled quotes into single ones, and drops empty pieces. For example, " 'A', 'O''B'
    ''' ,,C" gives A, O'B and C. Quotes do not protect commas: "'a,b'" splits into "'a" and "b'",
    ''' and each keeps its one quote.
    ''' </summary>
    Private Shared Function SplitInListValues(ByVal values As String) As System.Collections.Generic.List(Of String)
        Dim result As New System.Collections.Generic.List(Of String)
        ' Nothing gives an empty list, which the caller turns into IN (NULL).
        If values Is Nothing Then Return result
        For Each item As String In values.Split(","c)
            Dim v As String = item.Trim()
            ' The length check keeps a lone "'" from reaching Substring(1, -1), which would throw;
            ' such a piece is kept as it is.
            If v.Length >= 2 AndAlso v.StartsWith("'") AndAlso v.EndsWith("'") Then
                v = v.Substring(1, v.Length - 2).Replace("''", "'")
            End If
            ' A quoted empty value "''" becomes an empty string after stripping and is dropped
            ' here, like the blank piece between two adjacent commas.
            If v.Length > 0 Then result.Add(v)
        Next
        Return result
    End Function

End Class
