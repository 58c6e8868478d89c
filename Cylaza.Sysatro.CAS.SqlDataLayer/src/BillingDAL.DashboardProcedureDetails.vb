' Reads and writes billing records for a procedure dashboard through OleDb, using Oracle SQL (NVL,
' SYSDATE, ROWNUM, (+) outer joins). Each public function opens its own connection from
' AppSettings.GetConnectionString, builds a SQL string, binds positional parameters and then
' either loads the rows into a DataTable or runs a single insert. Each one disposes its command
' and connection in Finally, so no connection outlives a call. On any exception, each function
' logs the class name, method name, message and request URL through SaveTextToFile and returns
' Nothing, so callers must test for Nothing rather than catch. The only outside state read is
' HttpContext: the session value HoCode in BL_BilledDetails and the request URL in logging.
Imports System.Data
Imports System.Data.OleDb
Imports System.Math
Imports System.IO
Imports System.Web

Partial Public Class BillingDAL

    ''' <summary>
    ''' Returns one PAC_REJECT flag per matching request-detail row, and NVL turns a null flag into
    ''' 'N'. The IN list receives a single bound value.
    ''' </summary>
    Public Function BL_RequestedStatusByProcedure(ByVal pdcode As String, ByVal prslno As String) As Data.DataTable
        Dim sSql As String = ""
        Dim rsMain As New DataTable()
        Dim ProviderSetting As New AppSettings()
        Dim dconRead As New OleDb.OleDbConnection()
        Dim cmdREad As New OleDb.OleDbCommand()
        Dim cls As New ClassDbFunctions()
        Try
            ' Takes the connection string from AppSettings on every call, so each query runs on a
            ' fresh connection.
            dconRead.ConnectionString = ProviderSetting.GetConnectionString()
            dconRead.Open()
            cmdREad.Connection = dconRead

            sSql = " select NVL(PAC_REJECT,'N')PAC_REJECT "
            sSql += "  from "
            sSql += "  PATPROCDREQDET "
            sSql += "where  PD_CODE =? and pr_slno in(?) "

            cmdREad.CommandText = sSql
            ' OleDb ignores parameter names and binds by position, so these two calls must stay in
            ' the order of the ? markers: PD_CODE first, then pr_slno. If(x, "") binds an empty
            ' string in place of Nothing.
            cmdREad.Parameters.AddWithValue("@pdcode", If(pdcode, ""))
            cmdREad.Parameters.AddWithValue("@prslno", If(prslno, ""))

            ' DataTable.Load reads every row, and Using closes the reader before the connection is
            ' closed below.
            Using dtrRead As OleDbDataReader = cmdREad.ExecuteReader
                rsMain.Load(dtrRead)
            End Using

            ' On success the connection is closed here. On failure only the Dispose in Finally
            ' closes it.
            dconRead.Close()
            Return rsMain

        Catch Exception As Exception
            ProviderSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & Exception.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, Exception, "", "")
            Return Nothing

        Finally
            cmdREad.Dispose()
            dconRead.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' prodesc is pasted verbatim after WHERE, so the caller must pass a complete SQL condition and
    ''' no parameters are bound. An empty prodesc leaves "where order by", which fails, so the
    ''' method returns Nothing.
    ''' </summary>
    Public Function BL_CommonProcedure(ByVal prodesc As String) As Data.DataTable
        Dim sSql As String = ""
        Dim rsMain As New DataTable()
        Dim ProviderSetting As New AppSettings()
        Dim dconRead As New OleDb.OleDbConnection()
        Dim cmdREad As New OleDb.OleDbCommand()
        Dim cls As New ClassDbFunctions()
        Try
            dconRead.ConnectionString = ProviderSetting.GetConnectionString()
            dconRead.Open()
            cmdREad.Connection = dconRead

            sSql = " select  COMMONPROCEDUREMAST.CO_CODE CO_CODE,COMMONPROCEDUREMAST.COC_DESC  COC_DESC from COMMONPROCEDUREMAST where " + prodesc + " order by COMMONPROCEDUREMAST.COC_DESC"


            cmdREad.CommandText = sSql

            Using dtrRead As OleDbDataReader = cmdREad.ExecuteReader
                rsMain.Load(dtrRead)
            End Using

            ' There is no explicit Close here. Disposing the connection in Finally closes it.
            Return rsMain

        Catch Exception As Exception
            ProviderSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & Exception.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, Exception, "", "")
            Return Nothing

        Finally
            cmdREad.Dispose()
            dconRead.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Builds one grid-ready row per active procedure (Pdc_Status 'Y') in common procedure Mprocode
    ''' for hospital code mhcode. The constant columns give the row the same shape the bill grid
    ''' uses for new lines.
    ''' </summary>
    Public Function BL_CommonProcdetail(ByVal Mprocode As String, ByVal mhcode As String, ByVal oucode As String) As Data.DataTable
        Dim sSql As String = ""
        Dim rsMain As New DataTable()
        Dim ProviderSetting As New AppSettings()
        Dim dconRead As New OleDb.OleDbConnection()
        Dim cmdREad As New OleDb.OleDbCommand()
        Dim cls As New ClassDbFunctions()
        Try
            dconRead.ConnectionString = ProviderSetting.GetConnectionString()
            dconRead.Open()
            cmdREad.Connection = dconRead

            ' Slno is ROWNUM and ItemSlno is ROWNUM+1, so the first row gets Slno 1 and ItemSlno
            ' 2.
            sSql = "Select Rownum Slno,G.Pc_Code Categorycode,"
            ' PDC_DESC treats a null CPT code and a CPT code of '0' alike. Description "X-Ray"
            ' with alias "XR1" and no CPT gives "X-Ray (XR1)", and with CPT "71045" it gives
            ' "X-Ray (XR1) (71045)".
            sSql += "            CASE"
            sSql += "     WHEN NVL(V.CPT_CODE,'0')='0'"
            sSql += "     THEN (V.PDC_DESC"
            sSql += "       || ' ('"
            sSql += "       || V.PDC_ALIAS"
            sSql += "       ||')')"
            sSql += "     ELSE (V.PDC_DESC"
            sSql += "       || ' ('"
            sSql += "       || V.PDC_ALIAS"
            sSql += "       ||') ('"
            sSql += "       ||V.CPT_CODE"
            sSql += "       ||')')"
            sSql += "   END AS PDC_DESC,"
            ' Category tests only IS NULL, so a CPT of '0' shows as "(0)XR1" here even though
            ' PDC_DESC above treats it as absent. A real CPT gives "(71045)XR1".
            sSql += "   CASE"
            sSql += "     WHEN V.CPT_CODE IS NULL"
            sSql += "     THEN V.PDC_ALIAS"
            sSql += "     ELSE ('('"
            sSql += "       || V.CPT_CODE"
            sSql += "       || ')'"
            sSql += "       ||V.PDC_ALIAS )"
            sSql += "   END Category,"
            sSql += "Nvl(V.Pdc_Dedcons,'N') Pdc_Dedcons,"
            sSql += "V.Pd_Code Procedurecode,V.Pdc_Desc Procedure,'' Labcode,'' Lab,D.Con_Qty Units,V.Pdn_Rate Rate,"
            ' NetAmt is quantity times rate converted to numbers, e.g. Con_Qty 2 and Pdn_Rate 150
            ' give 300. Discount, deduction and co-pay start as '0.00' strings, and the Saved,
            ' Edited and Removed flags start at '0'.
            sSql += "'0.00' Disc,'0.00' Discamt,Nvl(H.Pcc_Type,'') Pcc_Type,(To_Number(D.Con_Qty)*To_Number(V.Pdn_Rate)) NetAmt,"
            sSql += "'0.00'Ded,'0.00' Deduct,'0.00' Co,'0.00' CoPayAmt,'' DiscAuthCode,'' DiscAuth,'False' Insured,'False' Pk,"
            sSql += "'' Discountcategorycode,'' Discountcategory,'' Pickupby,'0' Removed,'0' Edited,'0' Saved,"
            ' Tax, tax code and tax percentages come from the Tax table through the procedure's
            ' tax code. NVL yields 0 or an empty string when no tax row matches.
            sSql += "(Rownum+1) ItemSlno,'' Pickupdate,Nvl(Pdc_Ratedit,'N') Pdc_Ratedit,Nvl(Initcap(Tx.Txc_Desc),'') Tax,"
            sSql += "Nvl(V.Pdc_Taxcode,'') TaxCode,Nvl(Tx.Txn_Salper,0) Taxsaleper,Nvl(Pdn_Taxsplitper,0) Pdn_Taxsplitper, "
            sSql += "Nvl(V.Pdc_Allowzerorate,'N') Allowzerorate, "
            sSql += "Nvl(Pdn_Minimumrate,0) Minrate,Nvl(Pdn_Maximumrate,0) Maxrate,Nvl(Tx.Txn_Cessper,0) Cessper "
            ' These are Oracle (+) outer joins. The filters on D.Co_Code and V.Mh_Code carry no
            ' (+), so a procedure with no Commonproceduredetl row for this code is dropped rather
            ' than returned with nulls.
            sSql += "From Commonproceduredetl D,Vw_Prodescription V,Progroup G,Procategory H,Tax Tx  "
            sSql += "Where (D.Pd_Code(+) = V.Pd_Code) And (V.Pg_Code(+) = G.Pg_Code) "
            sSql += "And G.Pc_Code(+) = H.Pc_Code And Tx.Tx_Code(+) = V.Pdc_Taxcode "
            sSql += "And D.Co_Code = ? And V.Mh_Code =? And V.Pdc_Status ='Y' "

            cmdREad.CommandText = sSql
            ' Positional binding again: the common procedure code fills D.Co_Code and the hospital
            ' code fills V.Mh_Code, in that order.
            cmdREad.Parameters.AddWithValue("@Mprocode", If(Mprocode, ""))
            cmdREad.Parameters.AddWithValue("@mhcode", If(mhcode, ""))

            Using dtrRead As OleDbDataReader = cmdREad.ExecuteReader
                rsMain.Load(dtrRead)
            End Using

            Return rsMain

        Catch Exception As Exception
            ProviderSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & Exception.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, Exception, "", "")
            Return Nothing

        Finally
            cmdREad.Dispose()
            dconRead.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Writes one APPLOG audit row recording a lab billing cancellation: module 'BL', type 'LAB
    ''' BILLING', action 'C', with both dates set by the database's SYSDATE. Returns the
    ''' affected-row count converted to a string (normally "1"), or Nothing on failure.
    ''' </summary>
    Public Function BL_InsertRemarks(ByVal slno As String, ByVal usercode As String, ByVal remarks As String, ByVal ptno As String) As String
        Dim sSql As String = ""
        Dim serrormsg As String
        Dim ProviderSetting As New AppSettings()
        Dim cmdML As New OleDb.OleDbCommand()
        Dim dconML As New OleDb.OleDbConnection()
        Dim clsDbFunction As New ClassDbFunctions()
        Try

            dconML.ConnectionString = ProviderSetting.GetConnectionString
            dconML.Open()
            cmdML.Connection = dconML

            sSql = " INSERT INTO APPLOG ( "
            sSql += "   APC_MODULE, APD_DATE,  "
            sSql += "   APC_DOCNO, APD_DOCDATE, APC_TYPE,  "
            sSql += "   APC_BEFORE, APC_ACTION, APC_AFTER,  "
            sSql += "   PT_NO, US_CODE, APC_REASON,  "
            sSql += "   DA_CODE)  "
            sSql += "VALUES ("
            sSql += " 'BL', "
            sSql += " SYSDATE , "
            sSql += " ?, "
            sSql += " SYSDATE , "
            sSql += " 'LAB BILLING', "
            sSql += " '', "
            sSql += " 'C', "
            ' APC_AFTER is built in SQL as 'CANCEL BILLING ' followed by the patient number bound
            ' to this marker.
            sSql += " 'CANCEL BILLING ' || ?, "
            sSql += " ?, "
            sSql += " ? , "
            sSql += " ?, "
            sSql += " ' ') "

            cmdML.CommandText = sSql
            ' The binding order follows the markers: APC_DOCNO, the APC_AFTER suffix, PT_NO,
            ' US_CODE, then APC_REASON. ptno is bound twice because a positional marker cannot be
            ' reused. Trim on a Nothing argument throws, so a null slno, usercode, remarks or ptno
            ' ends in the Catch and a return of Nothing.
            cmdML.Parameters.AddWithValue("@slno", slno.Trim())
            cmdML.Parameters.AddWithValue("@ptnoafter", ptno.Trim())
            cmdML.Parameters.AddWithValue("@ptno", ptno.Trim())
            cmdML.Parameters.AddWithValue("@usercode", usercode.Trim())
            ' Left keeps at most the first 50 characters of the trimmed remarks. Shorter text
            ' passes through unchanged.
            cmdML.Parameters.AddWithValue("@remarks", Left(remarks.Trim(), 50))
            ' ExecuteNonQuery returns an Integer, which VB converts implicitly to the String held
            ' in serrormsg.
            serrormsg = cmdML.ExecuteNonQuery()

            dconML.Close()
            Return serrormsg

        Catch Exception As Exception
            ProviderSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & Exception.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, Exception, "", "")
            Return Nothing

        Finally
            cmdML.Dispose()
            dconML.Dispose()

        End Try
    End Function
    ''' <summary>
    ''' Runs two queries on one connection. It first reads the payroll flag for the session's
    ''' hospital, then loads the bill for bmcslno with one row per detail line, ordered by Bmc_Cnt.
    ''' Header columns repeat on every line.
    ''' </summary>
    Public Function BL_BilledDetails(ByVal bmcslno As String, Optional ByVal sAliasbased As String = "") As Data.DataTable
        Dim sSql As String = ""
        Dim rsMain As New DataTable()
        Dim ProviderSetting As New AppSettings()
        Dim dconRead As New OleDb.OleDbConnection()
        Dim cmdREad As New OleDb.OleDbCommand()
        Dim cls As New ClassDbFunctions()

        Dim str As String = "N"
        Try
            dconRead.ConnectionString = ProviderSetting.GetConnectionString()
            dconRead.Open()
            cmdREad.Connection = dconRead

            sSql = " select nvl(OPC_PAYROLL,'N') OPC_PAYROLL from vw_opparam where  MH_CODE=?"
            cmdREad.CommandText = sSql
            ' If the session has no HoCode, DBNull is bound and "MH_CODE = NULL" matches nothing.
            ' ExecuteScalar then returns Nothing, and str = "Y" is False in VB, so the EmpName
            ' lookup is left out.
            cmdREad.Parameters.AddWithValue("@HoCode", If(HttpContext.Current.Session("HoCode"), DBNull.Value))
            str = cmdREad.ExecuteScalar
            ' The parameters are cleared so that the second query's two markers bind from the
            ' first position again.
            cmdREad.Parameters.Clear()

            sSql = "Select S.Sac_Alias,B.Sa_Code,B.Ptc_Name,B.Ptc_Sex,B.Ptn_Dayage,B.Ptn_Monthage,B.Ptn_Yearage,B.Bmc_Loadd1, "
            sSql += "B.Bmc_Loadd2,B.Bmc_Mobileno,B.Bmc_Nationality,B.Bmc_Ptcode,P.Ptc_Desc, B.Ou_Code,B.Bm_No Bm_No, "
            ' Bmd_Date is returned twice: as a date-only string and as a 12-hour timestamp with
            ' AM/PM.
            sSql += "To_Char(B.Bmd_Date,'dd/MM/yyyy') Bmd_Date, To_Char(B.Bmd_Date,'dd/mm/yyyy hh:mi:ss AM') Bmd_Datei, "
            sSql += "B.Cn_Code,B.Bmc_Cacr Bmc_Cacr,B.Bmc_Ipop Bmc_Ipop,B.Pt_No Pt_No,B.Do_Code Do_Code,C.Doc_Name Doc_Name,C.DOC_QUAL, "
            sSql += "Bd.Bd_Code Bd_No,B.Ip_No Ip_No,B.Rpn_Ptpayable,D.Bmc_Cnt,V.Pd_Code Procedurecode,V.Pdc_Desc Procedure, "

            ' With sAliasbased "C" the CPT code comes first, as in "71045(XR1)". Any other value
            ' gives "(71045)XR1". A null CPT returns the bare alias either way.
            If sAliasbased = "C" Then
                sSql += "   CASE"
                sSql += "     WHEN V.CPT_CODE IS NULL"
                sSql += "     THEN V.PDC_ALIAS"
                sSql += "     ELSE ( V.CPT_CODE || '(' || V.PDC_ALIAS || ')')"
                sSql += "  END Alias,"
            Else
                sSql += "   CASE"
                sSql += "     WHEN V.CPT_CODE IS NULL"
                sSql += "     THEN V.PDC_ALIAS"
                sSql += "     ELSE ('('"
                sSql += "       || V.CPT_CODE"
                sSql += "       || ')'"
                sSql += "       ||V.PDC_ALIAS )"
                sSql += "   END Alias,"
            End If

            sSql += "G.Pc_Code Categorycode,Prc.Pcc_Desc Category,D.Lb_Code Labcode,L.Lbc_Desc Lab, "
            sSql += "Nvl(D.Pdn_Qty,'0') Units,Nvl(D.Pdn_Rate,'0') Rate,Nvl(D.Bmn_Disper,'0') Disc,Nvl(D.Bmn_Disamt,'0') Discamt, "
            sSql += "Nvl(D.Bmn_Netamt,'0') Netamt,Nvl(V.Pdc_Dedcons,'N')Pdc_Dedcons,Nvl(B.Vsc_Slno,'') Vsc_Slno, "
            sSql += "Nvl(D.Bmn_Deductper,'0') Ded,Nvl(D.Bmn_Deduct,'0') Deduct,Nvl(D.Rpn_Copaymentper,'0') Co, "
            sSql += "Nvl(D.Rpn_Copayment,'0') Copayamt,D.Da_Code Discauthcode,A.Dac_Desc Discauth,D.Dc_Code Discountcategorycode, "
            sSql += "Dc.Dcc_Desc Discountcategory,'1' Saved,'0' Removed,'1' Edited,(Rownum) Itemslno, "
            sSql += "Nvl(D.Bmc_Consolidateipopstatus,'N') Pk,Nvl(D.Rpc_Scheme,'N') Insured, "
            sSql += "B.Bmc_Remarks Bmc_Remarks,Nvl(B.Rpn_Ptpayable,'0')Rpn_Ptpayable,Nvl(B.Bmn_Netamt,0) Bmn_Netamt, "
            sSql += "Nvl(B.Bmn_Credit,'0') Bmn_Credit,Nvl(B.Bmn_Groamt,'0') Bmn_Groamt,Nvl(B.Bmn_Disamt,'0') Bmn_Disamt, "
            sSql += "Nvl(B.Bmn_Totdeduct,'0') Bmn_Totdeduct,Nvl(B.Bmn_Advamount,'0') Bmn_Advamount,Dd.Dpc_Desc, "
            sSql += "B.Pk_Code Pk_Code,D.Pk_Code Pkcode,Nvl(D.Pk_Code,' ')Packagecode,Pk.Pkc_Desc, "
            sSql += "Nvl(B.Bmc_Docode,'') Bmc_Docode,Nvl(Pcc_Type,'')Pcc_Type,Rc.Doc_Name Refdoc_Name,B.Cu_Code, "
            sSql += "Ct.Cuc_Name,Nvl(B.Bmn_Refund,'0') Bmn_Refund,D.Bdc_Pickupby,Bd.Bdc_No,Nvl(B.Ins_Slno,'') Ins_Slno, "
            sSql += "Nvl(B.Sc_Code,'')Sc_Code,Nvl(B.Bmn_Colledcash,'0') Bmn_Colledcash, B.Bmc_Accno, "
            sSql += "To_Char(B.Bmd_Chqdate,'dd/MM/yyyy') Bmd_Chqdate,Nvl(B.Bmn_Cash,'0') Bmn_Cash,Nvl(B.Bmn_Cheque,'0') Bmn_Cheque, "
            sSql += "Nvl(B.Bmn_Card,'0')Bmn_Card, B.Bmc_Chqno, To_Char(B.Bmd_Expdate,'dd/mm/yyyy') Bmd_Expdate,B.Bmc_Cardno, "
            sSql += "B.Bmc_Cardname, B.Bmc_Cardappcode,Nvl(B.Bmn_Balancecashreturn,'0')Bmn_Balancecashreturn,B.Bmc_Ccauthcode, "
            sSql += "B.Bmc_Name,Nvl(B.Rpn_Totcopayment,'0')Rpn_Totcopayment,Nvl(B.Bmc_Cancel,'N')Bmc_Cancel,U.Ouc_Desc, "
            sSql += "Us.Usc_Name,Nvl(B.Bmd_Colldate,'') Bmd_Colldate, "
            sSql += "To_Char(D.Bdc_Pickupdate,'dd/MM/yyyy hh:mi:ss AM') As Bdc_Pickupdate,Initcap(Dd.Dpc_Alias) Dpc_Alias, "
            sSql += "Nvl(D.Ins_Approvalcode,'')Ins_Approvalcode,Nvl(D.Bmc_Scoll,'N')Bmc_Scoll, "
            ' Noninsuredamt sums net amounts of lines without a scheme, but only when the bill has
            ' a scheme code. Otherwise the subquery matches no rows and NVL returns 0.
            sSql += "Nvl(D.Bmc_Approvalreq,'N')Bmc_Approvalreq,(Select Nvl(Sum(Bmn_Netamt),0) From Billdetl  "
            sSql += "Where Nvl(Rpc_Scheme,'N')='N' And Billdetl.Bmc_Slno    = B.Bmc_Slno AND B.sc_code is not null) Noninsuredamt, "
            sSql += "Nvl(Schememast.Scc_Desc,'')Scc_Desc,Nvl(D.Opc_Slno,'')Opc_Slno,Nvl(B.Dmc_Slno,'')Dmc_Slno, "
            sSql += "Nvl(Nr.Nsc_Desc,'')Nsc_Desc,Nvl(B.Bmc_Coperbasedon,'N')Bmc_Coperbasedon, "
            ' Detlnetamt and Detltotdisamt sum net and discount amounts over package lines only
            ' when the bill itself has a package code, and are 0 otherwise.
            sSql += "(Select Currancy From Hospital )Currancy,(Select Nvl(Sum(Billdetl.Bmn_Netamt),0) "
            sSql += "From Billdetl Where Billdetl.Pk_Code Is Not Null And B.Pk_Code Is Not Null "
            sSql += "And Billdetl.Bmc_Slno = B.Bmc_Slno) Detlnetamt,(Select Nvl(Sum(Billdetl.Bmn_Disamt),0) "
            sSql += "From Billdetl Where Billdetl.Pk_Code Is Not Null And B.Pk_Code Is Not Null "
            sSql += "And Billdetl.Bmc_Slno = B.Bmc_Slno) Detltotdisamt,0 Arnamount,B.Sw_Code,B.Bp_Code,B.Bmc_Banktranstype, "
            sSql += "B.Bkc_Code, Nvl(V.Pdc_Ratedit,'N')Pdc_Ratedit, Nvl(D.Bdc_Remarks,'')Bdc_Remarks, "
            sSql += "Nvl(V.Pdc_Ratedit,'')Pdc_Ratedit,Nvl(D.Bdc_Toothno,'0')Bdc_Toothno,Nvl(Bmc_Do_Code,'') Bmc_Do_Code, "
            ' Crrecvd totals the four amount columns of non-cancelled collection details linked to
            ' this bill through Modules 'BIL' and Moduleslno, with each term defaulted to 0.
            sSql += "(Select Nvl(Sum(Nvl(Recpcollectiondetl.Rcn_Amount,0) + Nvl(Recpcollectiondetl.Rcn_Disput,0) +  "
            sSql += "Nvl(Recpcollectiondetl.Rdn_Discount,0)+ Nvl(Recpcollectiondetl.Rsn_Tds,0)),0) Amount "
            sSql += "From Recpcollectionmast, Recpcollectiondetl Where Recpcollectionmast.Rcc_Slno = Recpcollectiondetl.Rcc_Slno "
            sSql += "And Modules = 'BIL' And Moduleslno  = B.Bmc_Slno And Nvl(Recpcollectiondetl.Rcc_Cancel,'N') = 'N') Crrecvd, "
            sSql += "Nvl(D.Pr_Slno,'')Pr_Slno,Nvl(D.Bdc_Radaccepted,'N') Bdc_Radaccepted,Nvl(B.Rc_Code,'') Rc_Code, "
            ' This subquery holds the first ? marker in the statement, before the WHERE marker.
            ' The first bound parameter therefore fills it, and both receive bmcslno.
            sSql += "(Select Nvl(Rtc_Desc,'') Rtc_Desc From Roomtype Where Rt_Code In (Select Rt_Code From Bed "
            sSql += "Where Bed.Bd_Code = B.Bd_No And B.Bmc_Slno =?) And Rtc_Mhcode = B.Mh_Code) Rtc_Desc, "
            sSql += "Nvl(Rh.Rhc_Desc,'') Rhc_Desc,Nvl(B.Rh_Code,'') Rh_Code,Nvl(V.Cpt_Code,' ') Cpt_Code, "
            sSql += "Ct.Cuc_Gstin Cuc_Gstin,Nvl(Initcap(Tx.Txc_Desc),'') Tax,Nvl(D.Bdc_Taxcode,'') Taxcode, "
            sSql += "Nvl(Bdn_Taxper,0) Taxsaleper,Nvl(Bdn_Tottax,0) Taxamt,Nvl(B.Bmn_Tottax,0) Bmn_Tottax, "
            sSql += "Nvl(B.Bmn_Tottaxch,0) Bmn_Tottaxch,Nvl(B.Bmn_Tottaxcr,0) Bmn_Tottaxcr,Nvl(D.Pr_Slno,'') Pr_Slno, "
            sSql += "Nvl(D.Bdc_Radaccepted,'N') Bdc_Radaccepted,Nvl(D.Bdc_Zerorate,'N') Allowzerorate, "
            sSql += "Nvl(D.Bdn_Taxsplitper,0) Bdn_Taxsplitper,Nvl(D.Bdn_Taxsplit1,0) Bdn_Taxsplit1, "
            sSql += "Nvl(D.Bdn_Taxsplit2,0) Bdn_Taxsplit2,Nvl(D.Bdn_Tottaxch,0) Bdn_Tottaxch, "
            sSql += "Nvl(D.Bdn_Taxsplit1ch,0) Bdn_Taxsplit1ch,Nvl(D.Bdn_Taxsplit2ch,0) Bdn_Taxsplit2ch, "
            sSql += "Nvl(D.Bdn_Tottaxcr,0) Bdn_Tottaxcr,Nvl(D.Bdn_Taxsplit1cr,0) Bdn_Taxsplit1cr, "
            sSql += "Nvl(D.Bdn_Taxsplit2cr,0) Bdn_Taxsplit2cr,Nvl(Bic_Claim,'') Bic_Claim,Bmc_Taxonnet, "
            sSql += "Nvl(Pdn_Minimumrate,0) Minrate,Nvl(Pdn_Maximumrate,0) Maxrate, "
            sSql += "B.CMT_CODE,(select complimentarytype.CMT_DESC from complimentarytype where complimentarytype.CMT_Code=B.CMT_CODE) CMT_DESC, "
            sSql += "Schemedetl.SCHEME_DESC, Schemedetl.SHORT_CODE, Schemedetl.SCHEME_CPTCODE,"
            sSql += "Nvl(D.Bdn_Cessper,0) Bdn_Cessper,Nvl(D.Bdn_Totcess,0) Bdn_Totcess,Nvl(D.Bdn_Totcessch,0) Bdn_Totcessch,Nvl(D.Bdn_Totcesscr,0) Bdn_Totcesscr, "
            sSql += "Nvl(B.Bmn_Totcess,0) Bmn_Totcess,D.Pp_Code,B.BMC_EMAIL,B.Us_Code,Nvl(D.Bdn_Refundamt,0) Bdn_Refundamt,Bmc_Empcode,Bmc_Staffcredit,B.BMC_billnoprefix, "
            ' The employee name is looked up only when the payroll flag is 'Y'. Otherwise an empty
            ' EmpName column keeps the result shape the same.
            If str = "Y" Then
                sSql += "(Select Emc_Alias || ' ' || Emc_Name From Payemploymast Where Trim(Emc_Alias) = Trim(Bmc_Empcode)) EmpName,"
            Else
                sSql += "'' EmpName, "
            End If
            sSql += "B.bmn_token,Nvl(D.Bdn_Refund,0) Refqty,Nvl(B.bmc_b2bcustomer,'')bmc_b2bcustomer,Cst.Cuc_Name B2BCuc_Name,BMC_SWBKCODE "
            ' The inner joins (Salutation, Doctor, Vw_Prodescription, Progroup, Outlet, Users)
            ' drop any line whose referenced row is missing. The left joins keep the line and
            ' return nulls instead.
            sSql += "From Billmast B "
            sSql += "Join Billdetl D On (D.Bmc_Slno= B.Bmc_Slno) "
            sSql += "Join Salutation S On (S.Sa_Code = B.Sa_Code) "
            sSql += "Join Doctor C On (C.Do_Code = B.Do_Code) "
            sSql += "Left Join Speciality Sp On (C.Sp_Code=Sp.Sp_Code) "
            sSql += "Left Join Department Dd On (Sp.Dp_Code=Dd.Dp_Code ) "
            ' A procedure is matched on both its code and the line's hospital code, so the alias
            ' and rate details come from that hospital's entry.
            sSql += "Join Vw_Prodescription V On (V.Pd_Code =D.Pd_Code And V.Mh_Code =D.Mh_Code) "
            sSql += "Join Progroup G On (G.Pg_Code = V.Pg_Code ) "
            sSql += "Left Join Procategory Prc On (Prc.Pc_Code= G.Pc_Code) "
            sSql += "Left Join Pattype P On (P.Pt_Code = B.Bmc_Ptcode) "
            sSql += "Left Join Discountauthority A On (A.Da_Code = D.Da_Code) "
            sSql += "Left Join Discountcategory Dc On (Dc.Dc_Code = D.Dc_Code ) "
            sSql += "Left Join Labmast L On L.Lb_Code = D.Lb_Code "
            sSql += "Left Join Refdoctor Rc On (Rc.Do_Code = B.Bmc_Docode) "
            sSql += "Left Join Refhosp Rh On (Rh.Rh_Code = B.Rh_Code) "
            sSql += "Left Join Packagemaster Pk On (Pk.Pk_Code = B.Pk_Code) "
            sSql += "Left Join Customer Ct On (Ct.Cu_Code = B.Cu_Code) "
            sSql += "Left Join Bed Bd On Bd.Bd_Code = B.Bd_No "
            sSql += "Left Join Tax Tx On Tx.Tx_Code = D.Bdc_Taxcode "
            sSql += "Left Join Nurstation Nr "
            sSql += "On Nr.Ns_Code = Bd.Ns_Code "
            sSql += "Join Outlet U On B.Ou_Code = U.Ou_Code "
            sSql += "Join Users  Us On B.Us_Code = Us.Us_Code "
            sSql += "Left Join Schememast On B.Sc_Code  = Schememast.Sc_Code "
            sSql += "Left Join Schemedetl On B.Sc_Code  = Schemedetl.Sc_Code and D.pd_code=Schemedetl.pd_code "
            sSql += "Left Join Customer Cst On (Cst.Cu_Code = B.bmc_b2bcustomer)"
            sSql += "Where  B.Bmc_Slno = ? "
            sSql += "Order By D.Bmc_Cnt Asc "
            cmdREad.CommandText = sSql
            ' The first value fills the room-type subquery and the second fills B.Bmc_Slno.
            ' Swapping them changes nothing because both carry bmcslno, but adding a marker would
            ' shift every position.
            cmdREad.Parameters.AddWithValue("@bmcslnoroom", If(bmcslno, ""))
            cmdREad.Parameters.AddWithValue("@bmcslno", If(bmcslno, ""))

            Using dtrRead As OleDbDataReader = cmdREad.ExecuteReader
                rsMain.Load(dtrRead)
            End Using
            ' An unknown bill number returns an empty table, not Nothing. Nothing means an error
            ' was logged.
            Return rsMain

        Catch Exception As Exception
            ProviderSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & Exception.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, Exception, "", "")
            Return Nothing

        Finally
            cmdREad.Dispose()
            dconRead.Dispose()
        End Try
    End Function
End Class
