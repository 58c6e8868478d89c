' Data access for refunding outpatient bill lines. The methods load the lines of chosen bills with
' the amount not yet refunded, search refund headers, and load one refund's header and its lines.
' They also check whether a patient's visits on a day have VSD_BILLGENERATED set, and count
' day-close ranges covering a refund serial. Each method is independent: it opens its own OleDb
' connection from AppSettings, runs one Oracle-dialect statement, and disposes command and
' connection in Finally. On error it logs through SaveTextToFile, which reads
' HttpContext.Current.Request. GetOPDayClose then rethrows, while the others return Nothing.
Imports System
Imports System.Data.OleDb
Imports Cylaza.Sysatro.CAS.CoreComponents
Imports System.Data.OracleClient
Imports System.IO
Imports System.Web
Imports System.Math
Imports System.Reflection
Imports System.Web.UI.WebControls
Imports System.Web.HttpContext


Partial Public Class OPBillDAL
    ''' <summary>
    ''' Returns the lines of one or more bills for one ou_code, each with its remaining refundable
    ''' amount and empty working columns. bmcslno is a comma-separated list of bill serials, and
    ''' each serial may be wrapped in single quotes.
    ''' </summary>
    Public Function GetBillItemscoll(ByVal bmcslno As String, ByVal oucode As String) As DataTable
        Dim StrQuery As String = ""
        Dim objAppSettings As New AppSettings
        Dim objOleDbCommand As New OleDbCommand
        Dim objOleDbConnection As New OleDbConnection
        Dim collDT As New DataTable
        Try
            objOleDbConnection.ConnectionString = objAppSettings.GetConnectionString
            objOleDbConnection.Open()
            objOleDbCommand.Connection = objOleDbConnection
            ' A Nothing input becomes an empty string, which still splits into one item. The IN
            ' list therefore always has at least one placeholder.
            Dim slnoItems As String() = If(bmcslno, "").Split(","c)
            Dim slnoMarkers(slnoItems.Length - 1) As String
            For i As Integer = 0 To slnoItems.Length - 1
                Dim slnoValue As String = slnoItems(i).Trim()
                ' Both bare and quoted items are accepted. An item wrapped in single quotes loses
                ' them and has doubled quotes undone, so the input 'A1', 'B''2' yields A1 and B'2.
                ' The length check keeps a lone quote from reaching Substring with a negative
                ' length.
                If slnoValue.Length >= 2 AndAlso slnoValue.StartsWith("'") AndAlso slnoValue.EndsWith("'") Then
                    slnoValue = slnoValue.Substring(1, slnoValue.Length - 2).Replace("''", "'")
                End If
                slnoItems(i) = slnoValue
                ' One marker per item keeps markers and values aligned. The values are bound later
                ' in this same order.
                slnoMarkers(i) = "?"
            Next
            ' REFUNDAMT is the net amount less what has already been refunded. Net 500 with 200
            ' refunded gives 300, and a null BDN_REFUNDAMT counts as 0.
            StrQuery = " select (billdetl.BMN_NETAMT-NVL(billdetl.BDN_REFUNDAMT,'0')) REFUNDAMT,  billdetl.pdn_qty, "
            StrQuery += "billdetl.pdn_rate, "
            StrQuery += "billdetl.bmn_disper , "
            StrQuery += "billdetl.bmn_disamt, "
            StrQuery += "billdetl.pd_code, "
            StrQuery += "  pdc_desc, "
            StrQuery += "billdetl.lb_code, "
            StrQuery += " LABMAST.LBC_DESC, "
            StrQuery += "nvl(billdetl.bdn_refund,0)bdn_refund, "
            StrQuery += "billdetl.bmc_cnt, "
            ' The '0.00' columns are string literals, so rfn_qty, disamt, deduct and copay arrive
            ' in the DataTable as text, not numbers.
            StrQuery += "  '0.00' rfn_qty, "
            StrQuery += "billdetl.bmc_patient, "
            StrQuery += "billdetl.bmn_netamt, "
            StrQuery += "billdetl.bdn_refundamt, "
            StrQuery += "billdetl.bmc_slno,billdetl.bmc_coll,billdetl.bmc_scoll, "
            StrQuery += "pdc_desc,NVL(billdetl.RPC_SCHEME,'N')RPC_SCHEME,NVL(RPN_COPAYMENTPER,0) RPN_COPAYMENTPER, "
            StrQuery += "billmast.sc_applicable,nvl(billdetl.BMN_DEDUCTPER,0)BMN_DEDUCTPER,nvl(billdetl.BMN_DEDUCT,0)BMN_DEDUCT, "
            StrQuery += "BMC_CONSOLIDATEIPOPPKCODE, "
            StrQuery += "nvl(BMC_CONSOLIDATEIPOPSTATUS,'N') ipoppackage, "
            StrQuery += "  '0.00' AS disamt, "
            StrQuery += "       '0.00' AS refundamt, "
            StrQuery += "       '0.00' AS deduct, "
            StrQuery += "       '0.00' AS copay, "
            ' The umbrella image path is set when RPC_SCHEME is 'Y', and the next column's scheme
            ' image when BMC_CONSOLIDATEIPOPSTATUS is 'Y'. Otherwise each column holds an empty
            ' string.
            StrQuery += " case when NVL(billdetl.RPC_SCHEME,'N') ='Y' then '../Img/umbrella.png'else'' end img, "
            StrQuery += " case when nvl(BMC_CONSOLIDATEIPOPSTATUS,'N') ='Y' then '../Img/Scheme.png'else'' end pkimg  "
            StrQuery += "from billdetl, billmast,prodescription, labmast "
            StrQuery += "where billdetl.pd_code =  prodescription.pd_code "
            ' The Oracle (+) makes labmast an outer join, so a line with no lab code or an unknown
            ' one is still returned, with a null LBC_DESC. prodescription and billmast are inner
            ' joins, so a line without a matching product or bill header is dropped.
            StrQuery += "and LABMAST.LB_CODE (+)=BILLDETL.LB_CODE  "
            StrQuery += "and  billdetl.bmc_slno=billmast.bmc_slno  "
            ' Only the markers are spliced into the text, and the values are bound below. Three
            ' items give IN (?,?,?).
            StrQuery += "and billdetl.bmc_slno IN (" & String.Join(",", slnoMarkers) & ") "
            ' This placeholder comes after all the serial markers, so its parameter must be added
            ' last.
            StrQuery += "and billdetl.ou_code=?   "
            objOleDbCommand.CommandText = StrQuery
            ' OleDb ignores the "?" name and binds by position, so the values must be added in the
            ' markers' order.
            For Each slnoValue As String In slnoItems
                objOleDbCommand.Parameters.AddWithValue("?", slnoValue)
            Next
            objOleDbCommand.Parameters.AddWithValue("?", If(oucode, ""))

            Using objOleDbDataReader As OleDbDataReader = objOleDbCommand.ExecuteReader()
                collDT.Load(objOleDbDataReader)
            End Using
            Return collDT
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            objOleDbCommand.Dispose()
            objOleDbConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns refund headers joined to their bill and salutation. Filter is appended as SQL text
    ''' after the join conditions. A non-empty Filter must start with a connective such as AND and
    ''' end with a space, because ORDER BY follows it with no leading space. An empty Filter returns
    ''' every refund.
    ''' </summary>
    Public Function SearchLabRefund(ByVal Filter As String) As DataTable
        Dim StrQuery As String = ""
        Dim objAppSettings As New AppSettings
        Dim objOleDbCommand As New OleDbCommand
        Dim objOleDbConnection As New OleDbConnection
        Dim collDT As New DataTable
        Try
            objOleDbConnection.ConnectionString = objAppSettings.GetConnectionString
            objOleDbConnection.Open()
            objOleDbCommand.Connection = objOleDbConnection
            StrQuery = "  SELECT REFUNDBILLMAST.RFC_slno, "
            StrQuery += "  case when REFUNDBILLMAST.RFC_CACR ='O' then 'OP-Credit' "
            StrQuery += "   when REFUNDBILLMAST.RFC_CACR ='C' then 'Cash' "
            StrQuery += "  when REFUNDBILLMAST.RFC_CACR ='R' then 'Credit' "
            StrQuery += "  when REFUNDBILLMAST.RFC_CACR ='M' then 'Complimentary' "
            StrQuery += "  when REFUNDBILLMAST.RFC_CACR ='I' then 'InPatient' "
            StrQuery += "  end RFC_CACR, "
            StrQuery += "         REFUNDBILLMAST.RFC_CACR, "
            StrQuery += "         REFUNDBILLMAST.RFN_NETAMT, "
            StrQuery += "         REFUNDBILLMAST.RFC_CANCEL, "
            StrQuery += "         REFUNDBILLMAST.RF_NO, "
            StrQuery += "         billmast.pt_no, "
            StrQuery += "         INITCAP (billmast.ptc_name) ptc_name, "
            StrQuery += "         salutation.sac_alias, "
            StrQuery += "         REFUNDBILLMAST.rfd_date, "
            StrQuery += "         REFUNDBILLMAST.us_code "
            StrQuery += "    FROM REFUNDBILLMAST, salutation, billmast "
            StrQuery += "   WHERE     REFUNDBILLMAST.bmc_slno = BILLMAST.bmc_slno "
            StrQuery += "         AND salutation.sa_code = billmast.sa_code "
            ' The filter is inserted verbatim, so this query binds no parameters.
            StrQuery += Filter
            ' Newest refund date first; rows with equal dates are ordered by refund number
            ' ascending.
            StrQuery += "ORDER BY REFUNDBILLMAST.rfd_date DESC, REFUNDBILLMAST.rf_no ASC "
            objOleDbCommand.CommandText = StrQuery
            Using objOleDbDataReader As OleDbDataReader = objOleDbCommand.ExecuteReader()
                collDT.Load(objOleDbDataReader)
            End Using
            Return collDT
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            objOleDbCommand.Dispose()
            objOleDbConnection.Dispose()
        End Try

    End Function
    ''' <summary>
    ''' Returns the header of one refund: its amounts and cancel flag, the original bill and patient
    ''' details, doctor, customer and counter descriptions, and the cash, cheque and card payment
    ''' fields.
    ''' </summary>
    Public Function LoadPatientDetails(ByVal rfslno As String) As DataTable

        Dim StrQuery As String = ""
        Dim objAppSettings As New AppSettings
        Dim objOleDbCommand As New OleDbCommand
        Dim objOleDbConnection As New OleDbConnection
        Dim collDT As New DataTable
        Try
            objOleDbConnection.ConnectionString = objAppSettings.GetConnectionString
            objOleDbConnection.Open()
            objOleDbCommand.Connection = objOleDbConnection
            ' Quoted identifiers are case-sensitive in Oracle, so these upper-case names must
            ' match the stored names exactly. The unquoted names elsewhere are folded to upper
            ' case and reach the same columns.
            StrQuery = " SELECT ""REFUNDBILLMAST"".""RFC_CACR"",    "
            StrQuery += "         ""BILLMAST"".""BMD_DATE"",    "
            StrQuery += "         ""BILLMAST"".""BMC_CACR"",    "
            StrQuery += "         ""BILLMAST"".""BM_NO"",    "
            StrQuery += "         ""REFUNDBILLMAST"".""RFC_SLNO"",    "
            StrQuery += "         ""REFUNDBILLMAST"".""BMC_SLNO"",    "
            StrQuery += "         ""REFUNDBILLMAST"".""RFN_GROAMT"",    "
            StrQuery += "         ""REFUNDBILLMAST"".""RFN_DISAMT"",    "
            StrQuery += "         ""REFUNDBILLMAST"".""RFN_NETAMT"",    "
            StrQuery += "         ""REFUNDBILLMAST"".""RFC_FINYEAR"",    "
            StrQuery += "         ""REFUNDBILLMAST"".""RFC_PATIENT"",    "
            StrQuery += "         ""REFUNDBILLMAST"".""DMC_SLNO"",    "
            StrQuery += "         ""REFUNDBILLMAST"".""RC_CODE"",    "
            StrQuery += "         ""REFUNDBILLMAST"".""RFC_CANCEL"",    "
            StrQuery += "         ""REFUNDBILLMAST"".""US_CODE"",    "
            StrQuery += "         ""REFUNDBILLMAST"".""OU_CODE"",    "
            StrQuery += "         ""REFUNDBILLMAST"".""RF_NO"",    "
            StrQuery += "         ""REFUNDBILLMAST"".""RFD_DATE"",    "
            StrQuery += "         ""REFUNDBILLMAST"".""CN_CODE"",    "
            StrQuery += "         ""BILLMAST"".""PT_NO"",    "
            StrQuery += "         ""BILLMAST"".""PTC_NAME"",    "
            StrQuery += "         ""SALUTATION"".""SAC_ALIAS"", ""BILLMAST"".""SA_CODE"",    "
            StrQuery += "         ""BILLMAST"".""DO_CODE"" , "
            StrQuery += "         ""DOCTOR"".""DOC_NAME"",    "
            StrQuery += "         ""REFUNDBILLMAST"".""RFC_COLLPRINT"",    "
            StrQuery += "         ""BILLMAST"".""CU_CODE"", "
            StrQuery += "         CUSTOMER.CUC_NAME ,    "
            StrQuery += "         ""BILLMAST"".""OU_CODE"" oucode,   "
            StrQuery += "          BILLCOUNTER.BCC_DESC , "
            StrQuery += "         ""BILLMAST"".""PTN_DAYAGE"",    "
            StrQuery += "         ""BILLMAST"".""PTN_MONTHAGE"",    "
            StrQuery += "         ""BILLMAST"".""PTN_YEARAGE"",    "
            StrQuery += "         ""BILLMAST"".""PTC_SEX"" ,nvl(REFUNDBILLMAST.RPN_RTPTPAYABLE,0) RPN_RTPTPAYABLE, "
            StrQuery += "            nvl(REFUNDBILLMAST.RPN_RTTOTCOPAYMENT,0) RPN_RTTOTCOPAYMENT,nvl(REFUNDBILLMAST.BMN_RTCREDIT,0) BMN_RTCREDIT, "
            ' rpn_noninsred sums the refund lines whose scheme is null or 'N'. Lines of 300 with
            ' scheme 'N' and 700 with scheme 'Y' give 300, and a refund with no such lines gives
            ' 0.
            StrQuery += "             nvl((select nvl(sum(RFN_NETAMT),0) from REFUNDBILLDETL where nvl(rpc_scheme,'N')='N'  "
            StrQuery += "                and REFUNDBILLDETL.RFC_SLNO = REFUNDBILLMAST.RFC_SLNO ),0) rpn_noninsred ,  "
            StrQuery += "            REFUNDBILLMAST.RFN_CASH, REFUNDBILLMAST.RFN_CHEQUE,REFUNDBILLMAST.RFC_CHQNO,  "
            StrQuery += "           REFUNDBILLMAST.RFD_CHQDATE,  REFUNDBILLMAST.RFC_ACCNO, REFUNDBILLMAST.RFC_BANKNAME,  "
            StrQuery += "          REFUNDBILLMAST.RFN_CARD,         REFUNDBILLMAST.RFC_CARDNO,  "
            StrQuery += "           REFUNDBILLMAST.RFC_CARDNAME,       REFUNDBILLMAST.RFD_EXPDATE , refundbillmast.rfc_cu_code,0 currfield,REFUNDBILLMAST.mh_code, "
            StrQuery += "         rfc_machine,rfc_osuser,rfc_module,NVL(REFUNDBILLMAST.RPN_RTTOTDEDUCT,0)RPN_RTTOTDEDUCT, "
            StrQuery += "            PATIENT.PTC_PTTYPE,nvl(rfc_inhouse,'N') rfc_inhouse,initcap(pattype.ptc_desc)ptc_desc, "
            StrQuery += "            nvl(ptc_mlc,'N')ptc_mlc,BMC_MOBILENO,BMC_LOADD2,BMC_LOADD1,rfc_ptcode ,billmast.bmc_mlc "
            StrQuery += "    FROM ""REFUNDBILLMAST"",    "
            StrQuery += "         ""BILLMAST"",    "
            StrQuery += "         ""SALUTATION"",    "
            ' SALUTATION, DOCTOR and pattype are inner joins, so a bill without a matching
            ' salutation, doctor or patient type yields no row at all. PATIENT, CUSTOMER and
            ' BILLCOUNTER are outer joins marked (+) and only leave their columns null.
            StrQuery += "         ""DOCTOR"",PATIENT ,pattype ,customer,billcounter "
            StrQuery += "   WHERE ( ""BILLMAST"".""BMC_SLNO"" = ""REFUNDBILLMAST"".""BMC_SLNO"" ) and   "
            StrQuery += "            ( PATIENT.PT_NO(+) = BILLMAST.PT_NO) AND  "
            StrQuery += "         ( ""SALUTATION"".""SA_CODE"" = ""BILLMAST"".""SA_CODE"" ) and   "
            StrQuery += "         ( ""BILLMAST"".""DO_CODE"" = ""DOCTOR"".""DO_CODE"" ) and   "
            StrQuery += "           ( CUSTOMER.CU_CODE (+)=BILLMAST.CU_CODE  ) and   "
            StrQuery += "            BILLMAST.bmc_ptcode = pattype.pt_code and "
            StrQuery += "            BILLCOUNTER.OU_CODE (+)=BILLMAST.OU_CODE and "
            ' The refund serial is the only parameter. An unknown serial gives an empty table, not
            ' Nothing.
            StrQuery += "         ( ( REFUNDBILLMAST.RFC_SLNO = ? ) ) "
            objOleDbCommand.CommandText = StrQuery
            objOleDbCommand.Parameters.AddWithValue("?", If(rfslno, ""))

            Using objOleDbDataReader As OleDbDataReader = objOleDbCommand.ExecuteReader()
                collDT.Load(objOleDbDataReader)
            End Using
            Return collDT
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            objOleDbCommand.Dispose()
            objOleDbConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns the lines of one refund for one ou_code, ordered by BMC_CNT. Its column names follow
    ''' GetBillItemscoll's: img, pkimg, disamt, refundamt, deduct, copay, ipoppackage and
    ''' BMN_DEDUCTPER. Here the amounts come from the saved refund lines instead of '0.00' text, and
    ''' the filler columns are numeric.
    ''' </summary>
    Public Function LoadRefundProcedureDetails(ByVal rfslno As String, ByVal oucode As String) As DataTable

        Dim StrQuery As String = ""
        Dim objAppSettings As New AppSettings
        Dim objOleDbCommand As New OleDbCommand
        Dim objOleDbConnection As New OleDbConnection
        Dim collDT As New DataTable
        Try
            objOleDbConnection.ConnectionString = objAppSettings.GetConnectionString
            objOleDbConnection.Open()
            objOleDbCommand.Connection = objOleDbConnection
            ' billdetl is joined on the bill serial alone, so each refund line meets every line of
            ' its bill. DISTINCT folds the copies that agree, but copies still differ where those
            ' bill lines carry different BMN_DEDUCTPER values.
            StrQuery = " SELECT distinct REFUNDBILLDETL.OU_CODE,  "
            StrQuery += "            REFUNDBILLDETL.RFD_DATE,    "
            StrQuery += "         REFUNDBILLDETL.RFC_SLNO,    "
            StrQuery += "         REFUNDBILLDETL.BMC_CNT,    "
            StrQuery += "         REFUNDBILLDETL.PD_CODE,   "
            StrQuery += "         PRODESCRIPTION.PDC_DESC ,  "
            StrQuery += "         REFUNDBILLDETL.RFC_PATIENT,    "
            StrQuery += "         REFUNDBILLDETL.LB_CODE,    "
            StrQuery += "         LABMAST.LBC_DESC , "
            StrQuery += "         REFUNDBILLDETL.PDN_RATE,    "
            StrQuery += "         REFUNDBILLDETL.PDN_QTY,  "
            StrQuery += "            REFUNDBILLDETL.rfn_qty,case when NVL(REFUNDBILLDETL.RPC_SCHEME,'N') ='Y' then '../Img/umbrella.png'else'' end img,  "
            StrQuery += "         REFUNDBILLDETL.BMN_DISPER ,case when nvl(rfc_ipoppackage,'N') ='Y' then '../Img/Scheme.png'else'' end pkimg,    "
            StrQuery += "         REFUNDBILLDETL.rfN_DISAMT disamt,    "
            StrQuery += "         REFUNDBILLDETL.rfN_NETAMT refundamt,    "
            StrQuery += "         REFUNDBILLDETL.RFC_CANCEL, "
            StrQuery += "            REFUNDBILLDETL.bmc_slno,0.0 bdn_refund, "
            StrQuery += "         REFUNDBILLDETL.PDN_RATE tmprate,    "
            StrQuery += "         REFUNDBILLDETL.US_CODE , ''bmc_coll,nvl(REFUNDBILLDETL.RPC_SCHEME,'N') RPC_SCHEME,nvl(RPN_RTCOPAYMENT ,0) copay, "
            StrQuery += "         0.00 rpn_copaymentper,NVL(REFUNDBILLDETL.rpn_rtdeduct,0)deduct,0.00 rpn_dedper,0.00 temp_deduct,0 currfield,REFUNDBILLDETL.mh_code, "
            StrQuery += "            rfc_ipoppkcode,nvl(rfc_ipoppackage,'N') ipoppackage,NVL(RPN_COPAYMENTPER,0) RPN_COPAYMENTPER, "
            StrQuery += "            nvl(billdetl.BMN_DEDUCTPER,0)BMN_DEDUCTPER "
            StrQuery += "    FROM REFUNDBILLDETL ,prodescription,labmast ,billdetl "
            ' labmast is an outer join, as in GetBillItemscoll, so an absent lab leaves LBC_DESC
            ' null. prodescription and billdetl are inner joins.
            StrQuery += "where   ( LABMAST.LB_CODE(+) =REFUNDBILLDETL.LB_CODE  ) and REFUNDBILLDETL.PD_CODE  =  prodescription.pd_code and "
            StrQuery += "  BILLDETL.BMC_SLNO =REFUNDBILLDETL.BMC_SLNO   and   REFUNDBILLDETL.RFC_SLNO=? and "
            StrQuery += "            REFUNDBILLDETL.ou_code=?  "
            StrQuery += " order by REFUNDBILLDETL.BMC_CNT "
            objOleDbCommand.CommandText = StrQuery
            ' Bound in placeholder order: the refund serial first, then ou_code.
            objOleDbCommand.Parameters.AddWithValue("?", If(rfslno, ""))
            objOleDbCommand.Parameters.AddWithValue("?", If(oucode, ""))

            Using objOleDbDataReader As OleDbDataReader = objOleDbCommand.ExecuteReader()
                collDT.Load(objOleDbDataReader)
            End Using
            Return collDT
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            objOleDbCommand.Dispose()
            objOleDbConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Reports as text whether any VISITKEY row for ptno and vscmhcode on the day vsddate has
    ''' VSD_BILLGENERATED set. It returns Nothing after an error.
    ''' </summary>
    Public Function FindConsoleBillGeneration(ByVal ptno As String, ByVal vsddate As String, ByVal vscmhcode As String) As String
        Dim objAppSettings As New AppSettings
        Dim objOleDbCommand As New OleDbCommand
        Dim objOleDbConnection As New OleDbConnection
        Dim strQuery As String = ""
        Dim mCount As String = ""
        Try
            objOleDbConnection.ConnectionString = objAppSettings.GetConnectionString
            objOleDbConnection.Open()
            objOleDbCommand.Connection = objOleDbConnection
            ' When the column holds only 'Y' or 'N', MAX yields 'Y' if any matching visit has it,
            ' since 'Y' sorts after 'N'. With no matching rows MAX is null, and the outer NVL
            ' turns that into 'N'.
            strQuery = " select  NVL( MAX ( NVL ( VSD_BILLGENERATED , 'N' )),'N') VSD_BILLGENERATED from VISITKEY  "
            ' vsddate is bound twice: once as the start of the day and once with ' 23:59:59'
            ' appended, so the range covers the whole day. It must be in dd/MM/yyyy form, or
            ' to_date fails and Nothing is returned. The four parameters below follow the
            ' placeholders in order.
            strQuery += "where  VISITKEY.VSD_DATE Between to_date(?,'dd/MM/yyyy') and to_date(? || ' 23:59:59','dd/MM/yyyy hh24:mi:ss')  and VISITKEY.pt_no =? and vsc_mhcode =?  "
            objOleDbCommand.CommandText = strQuery
            objOleDbCommand.Parameters.AddWithValue("?", If(vsddate, ""))
            objOleDbCommand.Parameters.AddWithValue("?", If(vsddate, ""))
            objOleDbCommand.Parameters.AddWithValue("?", If(ptno, ""))
            objOleDbCommand.Parameters.AddWithValue("?", If(vscmhcode, ""))
            ' An aggregate without GROUP BY always yields one row, and the NVL keeps its value
            ' non-null. The Object from ExecuteScalar is converted implicitly to String.
            mCount = objOleDbCommand.ExecuteScalar
            Return mCount

        Catch Ex As Exception
            objAppSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & Ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, Ex, "", "")
            Return Nothing
        Finally
            objOleDbCommand.Dispose()
            objOleDbConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Counts BLDAYCLOSE rows for cncode and oucode whose DAC_FROM_REFUND to DAC_TO_REFUND range
    ''' contains rfcslno. A nonzero result means the serial falls inside at least one such range.
    ''' </summary>
    Public Function GetOPDayClose(ByVal rfcslno As String, ByVal cncode As String, ByVal oucode As String) As Integer
        Dim objAppSettings As New AppSettings
        Dim objOleDbCommand As New OleDbCommand
        Dim objOleDbConnection As New OleDbConnection
        Dim strQuery As String = ""
        Dim mCount As Integer = 0
        Try
            objOleDbConnection.ConnectionString = objAppSettings.GetConnectionString
            objOleDbConnection.Open()
            objOleDbCommand.Connection = objOleDbConnection
            ' BETWEEN is inclusive, so a serial equal to either bound is counted.
            strQuery = " select count ( *)counts  from BLDAYCLOSE where ? between BLDAYCLOSE.DAC_FROM_REFUND  "
            strQuery += "and BLDAYCLOSE.DAC_TO_REFUND AND BLDAYCLOSE.CN_CODE =? and ou_code =?  "
            objOleDbCommand.CommandText = strQuery
            objOleDbCommand.Parameters.AddWithValue("?", If(rfcslno, ""))
            objOleDbCommand.Parameters.AddWithValue("?", If(cncode, ""))
            objOleDbCommand.Parameters.AddWithValue("?", If(oucode, ""))
            ' COUNT always returns one row, and its value is converted implicitly to Integer.
            mCount = objOleDbCommand.ExecuteScalar
            Return mCount
        Catch Ex As Exception
            objAppSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & Ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, Ex, "", "")
            ' Unlike the other methods here, this one rethrows after logging. Callers see the
            ' exception instead of a 0, which would read as "no range found".
            Throw
        Finally
            objOleDbCommand.Dispose()
            objOleDbConnection.Dispose()
        End Try
    End Function
End Class
