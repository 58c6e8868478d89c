' Reads lab billing and lab refund data from an Oracle database through OLE DB. Each function
' builds its own connection from AppSettings, runs one query and disposes the command and
' connection in Finally. GetBillItemForLabBilling lists bill lines that still have a refundable
' balance, with zeroed refund columns, and SearchLabRefund lists refund headers.
' LoadPatientDetails and LoadRefundProcedureDetails reload one saved refund's header and lines,
' and the lines reuse many of the bill-line column names. FindConsoleBillGeneration reports
' whether a patient's visits on one day are flagged as billed. No state is shared between calls,
' and on any error each function logs the message with the request URL and returns Nothing instead
' of throwing.
Imports FentaVo.CAS.Core
Imports FentaVo.CAS.DTO.Masters
Imports FentaVo.CAS.DTO.Masters.Billing
Imports FentaVo.CAS.DTO.Masters.Consultation
Imports FentaVo.CAS.DTO.Masters.Inventory
Imports FentaVo.CAS.DTO.Masters.Tax

Imports FentaVo.CAS.DTO.Transactions
Imports FentaVo.CAS.DTO.Transactions.Billing
Imports FentaVo.CAS.DTO.Transactions.Consultation
Imports FentaVo.CAS.DTO.Transactions.Inventory
Imports FentaVo.CAS.DTO.Transactions.Lab
Imports FentaVo.CAS.DTO.Transactions.Radiology

Imports FentaVo.CAS.DataContracts
Imports System.Data.OracleClient
Imports System.Data.OleDb

Imports FentaVo.CAS.DTO.Reports.EstimateBill
Imports System.Data.SqlTypes
Imports FentaVo.CAS.DTO.Transactions.BedManagement

Partial Public Class BillingDAL


    ''' <summary>
    ''' Returns one row per lab bill line that still has an unrefunded balance, with the bill's tax
    ''' totals, scheme, package and tax details, and zeroed refund, discount, deduction, copay, tax
    ''' and cess columns. bmcslno holds one or more bill serials joined by the three-character
    ''' separator quote, comma, quote. oucode restricts the lines to one outlet and billdate caps
    ''' the bill date. opcslno, when not empty, further restricts the lines. Callers must check for
    ''' Nothing, which is returned when the query fails.
    ''' </summary>
    Public Function GetBillItemForLabBilling(ByVal bmcslno As String, ByVal oucode As String, ByVal billdate As Date, Optional ByVal opcslno As String = "") As DataTable
        Dim strSql As String = ""
        Dim dataTable As New DataTable
        Dim appSettings As New AppSettings
        Dim dbConnection As New Data.OleDb.OleDbConnection
        Dim dbCommand As New Data.OleDb.OleDbCommand
        Dim Fdata As New ClassDbFunctions

        Try

            dbConnection.ConnectionString = appSettings.GetConnectionString
            dbConnection.Open()

            'Set the Connection
            dbCommand.Connection = dbConnection


            ' Each NVL turns a missing refund, copay, deduction, scheme, collection or tax value
            ' into 0 or 'N', so the columns it wraps never come back null.
            strSql = " select billdetl.pdn_qty, "
            strSql += "billdetl.pdn_rate, "
            strSql += "billdetl.bmn_disper , "
            strSql += "billdetl.bmn_disamt, "
            strSql += "billdetl.pd_code, "
            strSql += "  pdc_desc, "
            strSql += "billdetl.lb_code, "
            strSql += " LABMAST.LBC_DESC, "

            strSql += "nvl(billdetl.bdn_refund,0)bdn_refund, "
            strSql += "billdetl.bmc_cnt, "
            ' rfn_qty and the disamt, refundamt, deduct and copay columns below are the text
            ' literal '0.00'. Every row starts with zero in these slots, and they arrive as
            ' strings rather than numbers.
            strSql += "  '0.00' rfn_qty, "
            strSql += "billdetl.bmc_patient, "
            strSql += "billdetl.bmn_netamt, "
            strSql += "billdetl.bdn_refundamt, "
            strSql += "billdetl.bmc_slno,NVL(billdetl.bmc_coll,'N')bmc_coll, "
            strSql += "pdc_desc,NVL(billdetl.RPC_SCHEME,'N')RPC_SCHEME,NVL(RPN_COPAYMENTPER,0) RPN_COPAYMENTPER, NVL(RPN_COPAYMENT,0) RPN_COPAYMENT,"
            strSql += "billmast.sc_applicable,nvl(billdetl.BMN_DEDUCTPER,0)BMN_DEDUCTPER,nvl(billdetl.BMN_DEDUCT,0)BMN_DEDUCT, "
            strSql += "BMC_CONSOLIDATEIPOPPKCODE, "
            strSql += "nvl(BMC_CONSOLIDATEIPOPSTATUS,'N') ipoppackage, "
            strSql += "  '0.00' AS disamt, "
            strSql += "       '0.00' AS refundamt, "
            strSql += "       '0.00' AS deduct, "
            strSql += "       '0.00' AS copay, "
            ' These CASE columns give a relative image path when the line is under a scheme
            ' (RPC_SCHEME 'Y') or belongs to a consolidated IP/OP package, and no path otherwise.
            strSql += " case when NVL(billdetl.RPC_SCHEME,'N') ='Y' then '../Img/umbrella.png'else'' end img, "
            strSql += " case when nvl(BMC_CONSOLIDATEIPOPSTATUS,'N') ='Y' then '../Img/Scheme.png'else'' end pkimg,nvl(BILLDETL.BDC_RADACCEPTED,'N') BDC_RADACCEPTED,  "

            strSql += "procategory.pcc_type, NVL(BILLDETL.bmc_scoll,'N')bmc_scoll, "
            strSql += " NVL(billmast.BMN_TOTTAX,0) BMN_TOTTAX,NVL(billmast.BMN_TOTTAXCH,0) BMN_TOTTAXCH,NVL(billmast.BMN_TOTTAXCR,0) BMN_TOTTAXCR,billmast.BMC_TAXONNET,  "
            strSql += " billdetl.BDC_TAXCODE TaxCode,TAX.TXC_DESC TaxDesc,NVL(billdetl.BDN_TAXPER,0) TaxPerc,NVL(billdetl.BDN_TOTTAX,0) TotTaxAmount,  "
            ' GrossAmount is quantity times rate, so PDN_QTY 2 at PDN_RATE 150 gives 300. The
            ' refund tax columns are numeric 0 here, unlike the '0.00' text columns above.
            strSql += " NVL(billdetl.BDN_TOTTAXCH,0) TotTaxAmountCash,NVL(billdetl.BDN_TOTTAXCR,0) TotTaxAmountCredit,0 RefundTaxAmt,0 RefundTaxAmtCh,0 RefundTaxAmtCr,(billdetl.PDN_QTY  * billdetl.PDN_RATE)  GrossAmount,   "
            ' TaxSplitPerc comes from prodescription_multi, while the three cess amount columns
            ' start at numeric 0 beside the stored cess percentage.
            strSql += " NVL(prodescription_multi.PDN_TAXSPLITPER,0)TaxSplitPerc,Nvl(Bdn_Cessper,0) CessPerc,0 Cessamt,0 Cessch,0 Cesscr "

            ' These are comma joins. The (+) marks below make LABMAST and TAX outer joins, so
            ' lines without a lab code or tax code still appear with null descriptions.
            ' prodescription, progroup, procategory and prodescription_multi are inner joins, so a
            ' line whose product lacks a group, a category or a prodescription_multi row for its
            ' MH_CODE is left out.
            strSql += "from billdetl, billmast,prodescription, labmast,PROCATEGORY,PROGROUP,tax,prodescription_multi "
            strSql += "where billdetl.pd_code =  prodescription.pd_code "
            strSql += "and LABMAST.LB_CODE (+)=BILLDETL.LB_CODE  "
            strSql += "and  billdetl.bmc_slno=billmast.bmc_slno  "
            strSql += "and prodescription.pg_code=progroup.pg_code "
            strSql += "and progroup.pc_code=procategory.pc_code "
            ' A line is kept when its net amount is zero or null (DECODE maps that case to 1) or
            ' when net minus refunded is still positive. Net 500 with 200 refunded gives 300 and
            ' is kept. Net 500 with 500 refunded gives 0 and is dropped.
            strSql += "AND decode(NVL(BILLDETL.BMN_NETAMT,0),0,1, (NVL(BILLDETL.BMN_NETAMT,0) - NVL(BILLDETL.BDN_REFUNDAMT,0))) > 0 "
            ' billdate is formatted as dd/MM/yyyy with the invariant culture and paired with
            ' 23:59:59, so bills from any hour of billdate itself are included whatever the server
            ' culture.
            strSql += "and billmast.bmd_date <= TO_DATE('" & billdate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59', 'dd/MM/yyyy hh24:mi:ss')    "
            ' Each serial gets its own positional ? mark. OLE DB binds parameters by position, so
            ' parameters must be added in the same order as the marks, and no other ? may come
            ' before them in the text. That holds because every other value is written inline. For
            ' example, "S1','S2" splits into S1 and S2, giving "?,?" with parameters bmc_slno0 and
            ' bmc_slno1.
            Dim slnoMarks As String = ""
            ' Appending "" turns a Nothing bmcslno into a string, and Split always returns at
            ' least one element, so the IN list always has at least one mark.
            For Each slno As String In (bmcslno & "").Split(New String() {"','"}, StringSplitOptions.None)
                If slnoMarks <> "" Then slnoMarks += ","
                slnoMarks += "?"
                ' The running parameter count makes each name unique. Only the order of the
                ' parameters affects binding.
                dbCommand.Parameters.AddWithValue("bmc_slno" & dbCommand.Parameters.Count, slno)
            Next
            strSql += "and billdetl.bmc_slno in (" & slnoMarks & ") "
            ' oucode, and opcslno below, are written into the text with each single quote doubled.
            strSql += "and billdetl.ou_code='" & Replace(oucode, "'", "''") & "'   "
            ' When opcslno is left empty, lines of the bills from every OP serial are returned.
            If opcslno <> "" Then
                strSql += "and billdetl.opc_slno='" & Replace(opcslno, "'", "''") & "'   "
            End If
            strSql += "  and billdetl.BDC_TAXCODE=TAX.TX_CODE(+) "
            ' Matching on both MH_CODE and PD_CODE picks the one prodescription_multi row whose
            ' tax split percentage applies to the line.
            strSql += "  and prodescription_multi.MH_CODE=billdetl.MH_CODE and prodescription_multi.PD_CODE=billdetl.PD_CODE "
            dbCommand.CommandText = strSql

            ' dataTable.Load builds its columns from the reader, so column names follow the SELECT
            ' aliases above and are what callers index by.
            Using dbDataReader As Data.OleDb.OleDbDataReader = dbCommand.ExecuteReader()
                dataTable.Load(dbDataReader)
            End Using

            Return dataTable
        Catch ex As Exception
            appSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            ' Finally runs after both Return statements, so the command and connection are
            ' released on success and on failure alike.
            dbCommand.Dispose()
            dbConnection.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' This  method  is for  loading refund 
    ''' </summary>
    ''' <param name="Filter">additional where clause; when empty the latest 200 rows are loaded</param>
    ''' <returns>DataTable</returns>
    Public Function SearchLabRefund(ByVal Filter As String) As DataTable
        Dim strSql As String = ""
        Dim dataTable As New DataTable
        Dim appSettings As New AppSettings
        Dim dbConnection As New Data.OleDb.OleDbConnection
        Dim dbCommand As New Data.OleDb.OleDbCommand
        Dim Fdata As New ClassDbFunctions

        Try

            dbConnection.ConnectionString = appSettings.GetConnectionString
            dbConnection.Open()

            'Set the Connection
            dbCommand.Connection = dbConnection


            strSql = "  SELECT REFUNDBILLMAST.RFC_slno,billmast.BMC_IPOP, "
            strSql += "  case when REFUNDBILLMAST.RFC_CACR ='O' then 'OP-Credit' "
            strSql += "   when REFUNDBILLMAST.RFC_CACR ='C' then 'Cash' "
            strSql += "  when REFUNDBILLMAST.RFC_CACR ='R' then 'Credit' "
            strSql += "  when REFUNDBILLMAST.RFC_CACR ='M' then 'Complimentary' "
            strSql += "  when REFUNDBILLMAST.RFC_CACR ='I' then 'InPatient' "
            strSql += "  end RFC_CACR, "
            strSql += "         REFUNDBILLMAST.RFC_CACR, "
            ' The reported net is the refund net plus cash tax, credit tax and cess, each NVL'd to
            ' 0. For example, 1000 with 50 cash tax, no credit tax and 10 cess gives 1060. A null
            ' RFN_NETAMT still makes the whole total null.
            strSql += "         (REFUNDBILLMAST.RFN_NETAMT + nvl(rfn_tottaxch,0) + nvl(rfn_tottaxcr,0)+ nvl(rfn_totcess,0)) RFN_NETAMT , "
            strSql += "        NVL(REFUNDBILLMAST.RFC_CANCEL,'N') RFC_CANCEL, "
            strSql += "         REFUNDBILLMAST.RF_NO, "
            strSql += "         billmast.pt_no, "
            strSql += "         INITCAP (billmast.ptc_name) ptc_name, "
            strSql += "         salutation.sac_alias, "
            ' rfd_date is returned as dd/MM/yyyy text, but the final ORDER BY sorts on the
            ' underlying date column, so rows come out newest first by date, not by text.
            strSql += "         to_char(REFUNDBILLMAST.rfd_date,'dd/MM/yyyy')rfd_date, "
            strSql += "         REFUNDBILLMAST.us_code "
            strSql += "    FROM REFUNDBILLMAST, salutation, billmast "
            strSql += "   WHERE     REFUNDBILLMAST.bmc_slno = BILLMAST.bmc_slno "
            strSql += "         AND salutation.sa_code = billmast.sa_code "
            ' A Nothing filter makes Filter.Length throw inside the Try, so the method logs the
            ' error and returns Nothing.
            If Filter.Length <= 0 Then
                ' With no filter, the inline view orders all refunds newest first and ROWNUM then
                ' keeps the first 200. The ORDER BY must stay inside the subquery, because ROWNUM
                ' is assigned before an ORDER BY at the same level. The outer query sorts the 200
                ' again.
                strSql += " And REFUNDBILLMAST.RFC_SLNO IN (SELECT RFC_SLNO FROM (SELECT REFUNDBILLMAST.RFC_SLNO FROM REFUNDBILLMAST, salutation, billmast "
                strSql += " WHERE REFUNDBILLMAST.bmc_slno = BILLMAST.bmc_slno AND salutation.sa_code = billmast.sa_code "
                strSql += " ORDER BY REFUNDBILLMAST.rfd_date DESC) WHERE ROWNUM <= 200) "
            Else
                ' Filter is appended right after the salutation join condition. It must therefore
                ' start with its own AND and end with whitespace, because the ORDER BY below is
                ' added with no leading space.
                strSql += Filter
            End If
            strSql += "ORDER BY REFUNDBILLMAST.rfd_date DESC "
            dbCommand.CommandText = strSql

            Using dbDataReader As Data.OleDb.OleDbDataReader = dbCommand.ExecuteReader()
                dataTable.Load(dbDataReader)
            End Using

            Return dataTable
        Catch ex As Exception
            appSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            dbCommand.Dispose()
            dbConnection.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' This  method  is for  loading Patient Details
    ''' </summary>
    ''' <param name="rfslno">refund slno  </param>
    ''' <returns>DataTable</returns>
    Public Function LoadPatientDetails(ByVal rfslno As String) As DataTable
        Dim strSql As String = ""
        Dim dataTable As New DataTable
        Dim appSettings As New AppSettings
        Dim dbConnection As New Data.OleDb.OleDbConnection
        Dim dbCommand As New Data.OleDb.OleDbCommand
        Dim Fdata As New ClassDbFunctions

        Try

            dbConnection.ConnectionString = appSettings.GetConnectionString
            dbConnection.Open()
            dbCommand.Connection = dbConnection
            ' Reads one refund header by RFC_SLNO, together with its bill, patient, doctor,
            ' customer, patient type and counter details. Quoted upper-case identifiers name the
            ' same objects as the unquoted names, because Oracle stores unquoted names in upper
            ' case.
            strSql = " SELECT ""REFUNDBILLMAST"".""RFC_CACR"",    "
            strSql += "         ""BILLMAST"".""BMD_DATE"",    "
            strSql += "         ""BILLMAST"".""BMC_CACR"",    "
            strSql += "         ""BILLMAST"".""BM_NO"",    "
            strSql += "         ""REFUNDBILLMAST"".""RFC_SLNO"",    "
            strSql += "         ""REFUNDBILLMAST"".""BMC_SLNO"",    "
            strSql += "         ""REFUNDBILLMAST"".""RFN_GROAMT"",    "
            strSql += "         ""REFUNDBILLMAST"".""RFN_DISAMT"",    "
            strSql += "         ""REFUNDBILLMAST"".""RFN_NETAMT"",    "
            strSql += "         ""REFUNDBILLMAST"".""RFC_FINYEAR"",    "
            strSql += "         ""REFUNDBILLMAST"".""RFC_PATIENT"",    "
            strSql += "         ""REFUNDBILLMAST"".""DMC_SLNO"",    "
            strSql += "         ""REFUNDBILLMAST"".""RC_CODE"",    "
            strSql += "         ""REFUNDBILLMAST"".""RFC_CANCEL"",    "
            strSql += "         ""REFUNDBILLMAST"".""US_CODE"",    "
            strSql += "         ""REFUNDBILLMAST"".""OU_CODE"",    "
            strSql += "         ""REFUNDBILLMAST"".""RF_NO"",    "
            strSql += "         ""REFUNDBILLMAST"".""RFD_DATE"",    "
            strSql += "         ""REFUNDBILLMAST"".""CN_CODE"", REFUNDBILLMAST.RFC_REMARKS,   "
            strSql += "         ""BILLMAST"".""PT_NO"",    "
            strSql += "         ""BILLMAST"".""PTC_NAME"",    "
            strSql += "         ""SALUTATION"".""SAC_ALIAS"", ""BILLMAST"".""SA_CODE"",    "
            strSql += "         ""BILLMAST"".""DO_CODE"" , "
            strSql += "         ""DOCTOR"".""DOC_NAME"",    "
            strSql += "         ""REFUNDBILLMAST"".""RFC_COLLPRINT"",    "
            strSql += "         ""BILLMAST"".""CU_CODE"", "
            strSql += "         CUSTOMER.CUC_NAME ,    "
            ' The bill's outlet code is aliased oucode so it does not clash with the refund's
            ' OU_CODE selected above.
            strSql += "         ""BILLMAST"".""OU_CODE"" oucode,   "
            strSql += "          BILLCOUNTER.BCC_DESC , "
            strSql += "         ""BILLMAST"".""PTN_DAYAGE"",    "
            strSql += "         ""BILLMAST"".""PTN_MONTHAGE"",    "
            strSql += "         ""BILLMAST"".""PTN_YEARAGE"",    "
            strSql += "         ""BILLMAST"".""PTC_SEX"" ,nvl(REFUNDBILLMAST.RPN_RTPTPAYABLE,0) RPN_RTPTPAYABLE, "
            strSql += "            nvl(REFUNDBILLMAST.RPN_RTTOTCOPAYMENT,0) RPN_RTTOTCOPAYMENT,nvl(REFUNDBILLMAST.BMN_RTCREDIT,0) BMN_RTCREDIT, "

            ' rpn_noninsred sums the net amounts of this refund's detail lines that are not under
            ' a scheme (RPC_SCHEME null or 'N'). Lines of 200 without a scheme and 300 with one
            ' give 200. When no such lines exist, NVL yields 0.
            strSql += "             nvl((select nvl(sum(RFN_NETAMT),0) from REFUNDBILLDETL where nvl(rpc_scheme,'N')='N'  "
            strSql += "                and REFUNDBILLDETL.RFC_SLNO = REFUNDBILLMAST.RFC_SLNO ),0) rpn_noninsred ,  "

            strSql += "            REFUNDBILLMAST.RFN_CASH, REFUNDBILLMAST.RFN_CHEQUE,REFUNDBILLMAST.RFC_CHQNO,  "
            strSql += "           REFUNDBILLMAST.RFD_CHQDATE,  REFUNDBILLMAST.RFC_ACCNO, REFUNDBILLMAST.RFC_BANKNAME,  "
            strSql += "          REFUNDBILLMAST.RFN_CARD,         REFUNDBILLMAST.RFC_CARDNO,  "
            strSql += "           REFUNDBILLMAST.RFC_CARDNAME,       REFUNDBILLMAST.RFD_EXPDATE , refundbillmast.rfc_cu_code,0 currfield,REFUNDBILLMAST.mh_code, "
            strSql += "         rfc_machine,rfc_osuser,rfc_module,NVL(REFUNDBILLMAST.RPN_RTTOTDEDUCT,0)RPN_RTTOTDEDUCT, "
            strSql += "            PATIENT.PTC_PTTYPE,nvl(rfc_inhouse,'N') rfc_inhouse,initcap(pattype.ptc_desc)ptc_desc, "
            ' When BMN_RTACTCREDIT is null it defaults to the text '0', not a number.
            strSql += "            nvl(ptc_mlc,'N')ptc_mlc,BMC_MOBILENO,BMC_EMAIL,BMC_LOADD2,BMC_LOADD1,rfc_ptcode ,billmast.bmc_mlc,nvl(BMN_RTACTCREDIT,'0')BMN_RTACTCREDIT, "

            strSql += " NVL(REFUNDBILLMAST.RFN_TOTTAX,0) RFN_TOTTAX,NVL(REFUNDBILLMAST.RFN_TOTTAXCH,0) RFN_TOTTAXCH,NVL(REFUNDBILLMAST.RFN_TOTTAXCR,0) RFN_TOTTAXCR,REFUNDBILLMAST.RFC_TAXONNET,  "
            strSql += "Nvl(Refundbillmast.Rfn_Totcess,0) Rfn_Totcess,Nvl(Refundbillmast.Rfn_Totcessch,0) Rfn_Totcessch,Nvl(Refundbillmast.Rfn_Totcesscr,0) Rfn_Totcesscr "
            strSql += "    FROM ""REFUNDBILLMAST"",    "
            strSql += "         ""BILLMAST"",    "
            strSql += "         ""SALUTATION"",    "
            strSql += "         ""DOCTOR"",PATIENT ,pattype ,customer,billcounter "
            ' SALUTATION and DOCTOR are inner joins, so a refund whose bill has no matching
            ' salutation or doctor returns no row. PATIENT, CUSTOMER, PATTYPE and BILLCOUNTER are
            ' outer joins that leave their columns null when unmatched. BILLCOUNTER joins on
            ' OU_CODE alone, so each counter sharing the bill's outlet adds another row.
            strSql += "   WHERE ( ""BILLMAST"".""BMC_SLNO"" = ""REFUNDBILLMAST"".""BMC_SLNO"" ) and   "
            strSql += "            ( PATIENT.PT_NO(+) = BILLMAST.PT_NO) AND  "
            strSql += "         ( ""SALUTATION"".""SA_CODE"" = ""BILLMAST"".""SA_CODE"" ) and   "
            strSql += "         ( ""BILLMAST"".""DO_CODE"" = ""DOCTOR"".""DO_CODE"" ) and   "
            strSql += "           ( CUSTOMER.CU_CODE (+)=BILLMAST.CU_CODE  ) and   "
            strSql += "            BILLMAST.bmc_ptcode = pattype.pt_code(+) and "
            strSql += "            BILLCOUNTER.OU_CODE (+)=BILLMAST.OU_CODE and "
            ' The refund serial is written inline with single quotes doubled. An unknown serial
            ' gives an empty table rather than Nothing.
            strSql += "         ( ( REFUNDBILLMAST.RFC_SLNO = '" & Replace(rfslno, "'", "''") & "' ) ) "
            dbCommand.CommandText = strSql

            Using dbDataReader As Data.OleDb.OleDbDataReader = dbCommand.ExecuteReader()
                dataTable.Load(dbDataReader)
            End Using

            Return dataTable
        Catch ex As Exception
            appSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            dbCommand.Dispose()
            dbConnection.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' This  method  is for  loading refundprocedure
    ''' </summary>
    ''' <param name="rfslno">refund slno  </param>
    ''' <returns>DataTable</returns>
    Public Function LoadRefundProcedureDetails(ByVal rfslno As String, ByVal oucode As String) As DataTable
        Dim strSql As String = ""
        Dim dataTable As New DataTable
        Dim appSettings As New AppSettings
        Dim dbConnection As New Data.OleDb.OleDbConnection
        Dim dbCommand As New Data.OleDb.OleDbCommand
        Dim Fdata As New ClassDbFunctions

        Try

            dbConnection.ConnectionString = appSettings.GetConnectionString
            dbConnection.Open()
            dbCommand.Connection = dbConnection
            ' Returns the saved lines of one refund in one outlet, ordered by BMC_CNT. Many
            ' columns use the aliases of GetBillItemForLabBilling, such as bmn_disamt, refundamt,
            ' copay, deduct, TaxCode, RefundTaxAmt and Cessamt, so both results share those names.
            ' The difference is which side is filled: here the refund columns hold stored values
            ' while the bill-side tax totals, tax split and bdn_refund are constant zeros, which
            ' is the reverse of that method. DISTINCT drops rows that are identical in every
            ' selected column.
            strSql = " SELECT distinct REFUNDBILLDETL.OU_CODE,  "
            strSql += "            REFUNDBILLDETL.RFD_DATE,    "
            strSql += "         REFUNDBILLDETL.RFC_SLNO,    "
            strSql += "         REFUNDBILLDETL.BMC_CNT,    "
            strSql += "         REFUNDBILLDETL.PD_CODE,   "
            strSql += "         PRODESCRIPTION.PDC_DESC ,  "
            strSql += "         REFUNDBILLDETL.RFC_PATIENT,    "
            strSql += "         REFUNDBILLDETL.LB_CODE,    "
            strSql += "         LABMAST.LBC_DESC , "
            strSql += "         REFUNDBILLDETL.PDN_RATE,    "
            strSql += "         REFUNDBILLDETL.PDN_QTY,  "
            strSql += "            REFUNDBILLDETL.rfn_qty,case when NVL(REFUNDBILLDETL.RPC_SCHEME,'N') ='Y' then '../Img/umbrella.png'else'' end img,  "
            strSql += "         REFUNDBILLDETL.BMN_DISPER ,case when nvl(rfc_ipoppackage,'N') ='Y' then '../Img/Scheme.png'else'' end pkimg,    "
            strSql += "         REFUNDBILLDETL.rfN_DISAMT bmn_disamt,    "
            strSql += "         REFUNDBILLDETL.rfN_NETAMT refundamt,    "
            strSql += "         REFUNDBILLDETL.RFC_CANCEL, "
            strSql += "            REFUNDBILLDETL.bmc_slno,0.0 bdn_refund, "
            strSql += "         REFUNDBILLDETL.PDN_RATE tmprate,nvl(procategory.pcc_type,' ')pcc_type,  "
            strSql += "         REFUNDBILLDETL.US_CODE , nvl(billdetl.bmc_coll,'N')bmc_coll,nvl(REFUNDBILLDETL.RPC_SCHEME,'N') RPC_SCHEME,nvl(RPN_RTCOPAYMENT ,0.00) copay, "
            strSql += "         0.00 rpn_copaymentper, 0.00 RPN_COPAYMENT,NVL(REFUNDBILLDETL.rpn_rtdeduct,0.00)deduct,0.00 rpn_dedper,0.00 temp_deduct,0 currfield,REFUNDBILLDETL.mh_code, "
            strSql += "            rfc_ipoppkcode,nvl(rfc_ipoppackage,'N') ipoppackage,NVL(RPN_COPAYMENTPER,0.00) RPN_COPAYMENTPER, "
            strSql += "            nvl(billdetl.BMN_DEDUCTPER,0)BMN_DEDUCTPER, nvl(billdetl.BMN_DEDUCT,0)BMN_DEDUCT,  "

            strSql += " 0 TotTaxAmount,0 TotTaxAmountCash,0 TotTaxAmountCredit,REFUNDBILLDETL.RFC_TAXCODE TaxCode,TAX.TXC_DESC TaxDesc,NVL(REFUNDBILLDETL.RFN_TAXPER,0) TaxPerc,NVL(REFUNDBILLDETL.RFN_TOTTAX,0) RefundTaxAmt,  "
            strSql += " NVL(REFUNDBILLDETL.RFN_TOTTAXCH,0) RefundTaxAmtCh,NVL(REFUNDBILLDETL.RFN_TOTTAXCR,0) RefundTaxAmtCr ,0 TaxSplitPerc,NVL(BILLDETL.bmc_scoll,'N')bmc_scoll,nvl(BILLDETL.BDC_RADACCEPTED,'N') BDC_RADACCEPTED,billdetl.bmn_netamt, "
            strSql += " Nvl(refundbilldetl.Rfn_Cessper,0) Cessperc,Nvl(Rfn_Totcess,0) Cessamt,Nvl(Rfn_Totcessch,0) Cessch, Nvl(Rfn_Totcesscr,0) Cesscr "
            strSql += "    FROM REFUNDBILLDETL ,prodescription,labmast ,billdetl,progroup,procategory,tax "
            ' Each refund line is matched to its original bill line by BMC_SLNO, PD_CODE and
            ' BMC_CNT, and bmc_coll, the deduction columns and bmn_netamt come from that bill
            ' line. LABMAST and TAX are outer joins, while product group and category are inner
            ' joins.
            strSql += "where   ( LABMAST.LB_CODE(+) =REFUNDBILLDETL.LB_CODE  ) and REFUNDBILLDETL.PD_CODE  =  prodescription.pd_code and prodescription.pg_code=progroup.pg_code and "
            strSql += "   progroup.pc_code=procategory.pc_code and BILLDETL.BMC_SLNO =REFUNDBILLDETL.BMC_SLNO AND REFUNDBILLDETL.PD_CODE=billdetl.PD_CODE AND REFUNDBILLDETL.BMC_CNT=billdetl.BMC_CNT and  REFUNDBILLDETL.RFC_SLNO='" & Replace(rfslno, "'", "''") & "' and "
            strSql += "            REFUNDBILLDETL.ou_code='" & Replace(oucode, "'", "''") & "'  "
            strSql += " AND REFUNDBILLDETL.RFC_TAXCODE=TAX.TX_CODE(+) "
            strSql += " order by REFUNDBILLDETL.BMC_CNT "

            dbCommand.CommandText = strSql

            Using dbDataReader As Data.OleDb.OleDbDataReader = dbCommand.ExecuteReader()
                dataTable.Load(dbDataReader)
            End Using

            Return dataTable
        Catch ex As Exception
            appSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            dbCommand.Dispose()
            dbConnection.Dispose()
        End Try

    End Function

    'Function checkbill should be generating for  this patient
    Public Function FindConsoleBillGeneration(ByVal ptno As String, ByVal vsddate As Date, ByVal vscmhcode As String) As String
        Dim dbOuputMessage As String
        Dim appset As New AppSettings
        'checkbill
        'Create connection object
        Dim Connection As New Data.OleDb.OleDbConnection
        'Create the command object
        Dim dbCommand As New System.Data.OleDb.OleDbCommand

        Dim strsql As String = ""
        dbOuputMessage = ""

        Try
            Connection.ConnectionString = appset.GetConnectionString
            Connection.Open()

            'Set the Connection
            dbCommand.Connection = Connection


            ' MAX is taken over each visit's flag, with a null flag read as 'N'. Because 'Y' sorts
            ' after 'N', any visit flagged 'Y' for this patient and vsc_mhcode on that day makes
            ' the result 'Y'.
            strsql = " select max ( nvl ( VSD_BILLGENERATED , 'N' ) )VSD_BILLGENERATED from VISITKEY  "
            ' The range runs from 00:00:00 to 23:59:59 of vsddate, both formatted with the
            ' invariant culture.
            strsql += "where VISITKEY.VSD_DATE between TO_DATE('" & vsddate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00', 'dd/MM/yyyy hh24:mi:ss')    "
            strsql += " and TO_DATE('" & vsddate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59', 'dd/MM/yyyy hh24:mi:ss') "
            strsql += "and VISITKEY.pt_no ='" & Replace(ptno, "'", "''") & "' and vsc_mhcode ='" & Replace(vscmhcode, "'", "''") & "'  "
            dbCommand.CommandText = strsql
            ' With no matching visits MAX returns null. Concatenating "" turns the scalar into a
            ' string, so the caller gets an empty string rather than 'N' in that case.
            dbOuputMessage = dbCommand.ExecuteScalar() & ""
            Return dbOuputMessage
        Catch ex As Exception
            appset.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            dbCommand.Dispose()
            Connection.Dispose()
        End Try
    End Function

End Class
