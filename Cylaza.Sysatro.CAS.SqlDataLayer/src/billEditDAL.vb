' Loads an inpatient admission's details, its unsettled lab and pharmacy bills, advances and
' surgery charges from an Oracle database over OLE DB, and writes edited bill totals back. Every
' read method opens its own connection from the AppSettings connection string, binds positional
' '?' parameters in the order the placeholders appear in the SQL text, then either loads the rows
' into a DataTable or returns one scalar, and disposes the connection in Finally. On any error a
' read method writes a log entry through AppSettings.SaveTextToFile and returns Nothing, so
' callers detect failure by a Nothing result rather than an exception. Two methods read the
' facility code from the ASP.NET session key "HoCode", and every read method's log entry reads the
' current request URL, so they expect to run inside a web request. SaveBillEditLabBill alone uses
' the class-level connection, command and transaction, updating bill headers, their detail rows
' and an audit log inside one transaction.
Imports Cylaza.Sysatro.CAS.Core
Imports System.Data.OleDb
Imports System.Web

Public Class billEditDAL
    Dim sClinicalUser As String = ""
    ''' <summary>
    ''' Supplies the connection string and the log writer to findIpno, GetBillAmount, GetScCode,
    ''' GetBillEditInsuraceCopay and SaveBillEditLabBill; the remaining methods create their own
    ''' local AppSettings instead.
    ''' </summary>
    Private _appSetting As New AppSettings
    ''' <summary>
    ''' This connection, the command, the transaction and ssql are used only by SaveBillEditLabBill;
    ''' every other method declares locals with the same names (Visual Basic names are
    ''' case-insensitive, so SSQL hides ssql too), and inside those methods the locals are what the
    ''' code touches.
    ''' </summary>
    Private _sqlCon As New OleDbConnection
    Private _oleDbCommand As New OleDbCommand
    Private _genFunction As New ClassDbFunctions
    Private _oleDbTrans As OleDbTransaction
    Private _dt As New DataTable
    Private ssql As String = ""

    ''' <summary>
    ''' OLE DB has no way to send a .NET Nothing as a parameter value, so every AddWithValue call in
    ''' this class passes its argument through here; Nothing becomes DBNull.Value and reaches the
    ''' database as NULL, while any other value, including an empty string or zero, is passed
    ''' through unchanged.
    ''' </summary>
    Private Shared Function DbValue(ByVal value As Object) As Object
        If value Is Nothing Then
            Return DBNull.Value
        End If
        Return value
    End Function

    ''' <summary>
    ''' Runs the database function FIND_ADMIT_IPNO with the patient number and the session's HoCode
    ''' and returns its single result as a string, or Nothing when the call or the conversion fails.
    ''' </summary>
    Public Function findIpno(ByVal ptno As String) As String
        Dim myDbCommand As New OleDbCommand
        Dim mysqlcon As New OleDbConnection
        Dim strsql As String = ""
        Dim result As String
        Dim Spt_Fname As String = ""
        Try
            mysqlcon.ConnectionString = _appSetting.GetConnectionString
            mysqlcon.Open()
            myDbCommand.Connection = mysqlcon
            Dim SSQL As String
            ' Selecting from dual makes Oracle evaluate the function exactly once and return a
            ' one-row, one-column result, which is what ExecuteScalar expects.
            SSQL = " select  FIND_ADMIT_IPNO(?,?) from dual "
            ' OLE DB binds '?' placeholders by position, not by name, so this first AddWithValue
            ' fills the first argument of the function and the next call fills the second;
            ' swapping the two calls would swap the arguments.
            myDbCommand.Parameters.AddWithValue("?", DbValue(ptno))
            ' The facility code comes from session state rather than from a parameter; a missing
            ' HoCode entry converts to Nothing and is sent as NULL, while a request without
            ' session state throws and ends in the catch block.
            myDbCommand.Parameters.AddWithValue("?", DbValue(CStr(HttpContext.Current.Session("HoCode"))))
            myDbCommand.CommandText = SSQL
            ' Assigning the Object from ExecuteScalar to a String relies on implicit conversion:
            ' no row gives Nothing, and a NULL column value cannot convert to String, so that case
            ' is logged and reported as Nothing too.
            result = myDbCommand.ExecuteScalar()
            Return result
        Catch ex As Exception
            ' The log line names the declaring type and method through reflection and appends the
            ' request's raw URL, so this handler needs HttpContext.Current as well; the caller
            ' then sees only the Nothing return.
            _appSetting.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            myDbCommand.Dispose()
            mysqlcon.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the admission's patient, doctor, bed, room category, customer, package and insurance
    ''' policy details for one inpatient number as a DataTable, which is empty when no admission
    ''' matches and Nothing on error.
    ''' </summary>
    Public Function GetBillEditPatientData(ipNo As String) As DataTable

        ' These locals hide the class fields of the same names, so each call works on its own
        ' connection, command and table and never touches the objects SaveBillEditLabBill uses.
        Dim _appSetting As New AppSettings
        Dim _sqlCon As New OleDbConnection
        Dim _oleDbCommand As New OleDbCommand
        Dim _dt As New DataTable
        Dim ssql As String = ""

        Try

            _sqlCon.ConnectionString = _appSetting.GetConnectionString
            _sqlCon.Open()
            _oleDbCommand.Connection = _sqlCon

            ssql = " SELECT  ipadmiss.sa_code, "
            ssql = ssql & "       ptc_ptname, "
            ssql = ssql & "       ipd_date, "
            ssql = ssql & "       ipadmiss.do_code, "
            ssql = ssql & "       ROOMCATEGORY.rc_code, "
            ssql = ssql & "       rs_code, "
            ssql = ssql & "       ipd_disc, "
            ssql = ssql & "       bed.bd_code, "
            ssql = ssql & "       dmc_slno, "
            ssql = ssql & "       ipd_disc, "
            ssql = ssql & "       ptc_loadd1, "
            ssql = ssql & "       ptc_loadd2, "
            ssql = ssql & "       ptc_loadd3, "
            ssql = ssql & "       ptc_loadd4, "
            ssql = ssql & "       ipd_part, "
            ssql = ssql & "       NVL(ipadmiss.ins_slno,'') ins_slno, "
            ssql = ssql & "       ipadmiss.cu_code, "
            ssql = ssql & "       NVL(ipadmiss.pk_code,'') pk_code, "
            ssql = ssql & "       SALUTATION.SAC_ALIAS, "
            ssql = ssql & "       DOCTOR.DOC_ALIAS, "
            ssql = ssql & "       BED.BDC_NO, "
            ssql = ssql & "       ROOMCATEGORY.RCC_DESC, "
            ssql = ssql & "       CUSTOMER.CUC_NAME, "
            ssql = ssql & "       PACKAGEMASTER.PKC_DESC, "
            ssql = ssql & "       PACKAGEMASTER.PKN_AMOUNT, "
            ssql = ssql & "       POLICYMASTER.POC_NAME,PATINSURANCE.INS_POLICYNO "
            ssql = ssql & "  FROM ipadmiss, "
            ssql = ssql & "       salutation, "
            ssql = ssql & "       doctor, "
            ssql = ssql & "       bed, "
            ssql = ssql & "       roomcategory, "
            ssql = ssql & "       customer, "
            ssql = ssql & "       packagemaster, "
            ssql = ssql & "       PATINSURANCE, "
            ssql = ssql & "       policymaster "
            ' Salutation, bed and room category are plain joins, so an admission without a
            ' matching row in any of them returns no row at all; the joins marked (+) are Oracle
            ' outer joins, so a missing doctor, customer, package, insurance or policy leaves
            ' those columns NULL instead.
            ssql = ssql & " WHERE     SALUTATION.SA_CODE = IPADMISS.SA_CODE "
            ssql = ssql & "       AND IPADMISS.DO_CODE = DOCTOR.DO_CODE(+) "
            ssql = ssql & "       AND IPADMISS.BD_CODE = BED.BD_CODE "
            ssql = ssql & "       AND IPADMISS.RC_CODE = ROOMCATEGORY.RC_CODE "
            ssql = ssql & "       AND IPADMISS.CU_CODE = CUSTOMER.CU_CODE(+) "
            ssql = ssql & "       AND IPADMISS.PK_CODE = PACKAGEMASTER.PK_CODE(+) "
            ssql = ssql & "       AND  ipadmiss.ins_slno=PATINSURANCE.INS_SLNO(+)  "
            ' The policy row must match the insurance record on both PO_CODE and IN_CODE, each
            ' with the outer-join marker, so a policy that agrees on only one of the two codes is
            ' treated as absent.
            ssql = ssql & "       AND PATINSURANCE.PO_CODE=POLICYMASTER.PO_CODE(+) "
            ssql = ssql & "       AND POLICYMASTER.IN_CODE(+)=PATINSURANCE.IN_CODE "
            ssql = ssql & "       AND ipadmiss.ip_no=?"
            ' The only placeholder in this statement is the ip_no filter, so one parameter is
            ' enough.
            _oleDbCommand.Parameters.AddWithValue("?", DbValue(ipNo))

            _oleDbCommand.CommandText = ssql
            ' DataTable.Load takes its column names from the select list, so callers read the
            ' aliased columns such as ins_slno and pk_code by those aliases; the Using block
            ' closes the reader before the connection is closed.
            Using reader As OleDbDataReader = _oleDbCommand.ExecuteReader
                _dt.Load(reader)
            End Using
            _sqlCon.Close()
            Return _dt

        Catch ex As Exception
            _appSetting.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _oleDbCommand.Dispose()
            ' Disposal in Finally releases the connection on every path, including when Open or
            ' the query throws before the explicit Close above is reached.
            _sqlCon.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Returns BMN_NETAMT of the bill whose BMC_SLNO equals BillNo; with no As clause the
    ''' function's return type is Object, though the value has already been converted to String.
    ''' </summary>
    Public Function GetBillAmount(ByVal BillNo As String)
        Dim myDbCommand As New OleDbCommand
        Dim mysqlcon As New OleDbConnection
        Dim strsql As String = ""
        Dim result As String
        Dim Spt_Fname As String = ""
        Try
            mysqlcon.ConnectionString = _appSetting.GetConnectionString
            mysqlcon.Open()
            myDbCommand.Connection = mysqlcon
            Dim SSQL As String
            SSQL = " select BILLMAST.BMN_NETAMT from billmast where BILLMAST.BMC_SLNO=? "
            myDbCommand.Parameters.AddWithValue("?", DbValue(BillNo))
            myDbCommand.CommandText = SSQL
            ' A bill serial that matches no row yields Nothing; a NULL net amount fails the String
            ' conversion, is logged, and also returns Nothing.
            result = myDbCommand.ExecuteScalar()
            Return result
        Catch ex As Exception
            _appSetting.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            myDbCommand.Dispose()
            mysqlcon.Dispose()
        End Try
    End Function


    ''' <summary>
    ''' Returns the sc_code stored on the admission with the given ip_no, Nothing when there is no
    ''' such admission, and also Nothing (after logging) when sc_code is NULL.
    ''' </summary>
    Public Function GetScCode(ByVal ipno As String) As String
        Dim myDbCommand As New OleDbCommand
        Dim mysqlcon As New OleDbConnection
        Dim strsql As String = ""
        Dim result As String
        Dim Spt_Fname As String = ""
        Try
            mysqlcon.ConnectionString = _appSetting.GetConnectionString
            mysqlcon.Open()
            myDbCommand.Connection = mysqlcon
            Dim SSQL As String
            SSQL = "select sc_code from ipadmiss where ip_no =? "
            myDbCommand.Parameters.AddWithValue("?", DbValue(ipno))
            myDbCommand.CommandText = SSQL
            result = myDbCommand.ExecuteScalar()
            Return result
        Catch ex As Exception
            _appSetting.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            myDbCommand.Dispose()
            mysqlcon.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Lists the advance payments of one admission that are still open for settlement, with the
    ''' date pre-formatted as text and the payment type spelled out for display.
    ''' </summary>
    Public Function GetBillEditAdvanceData(ipno As String) As DataTable
        Dim _appSetting As New AppSettings
        Dim _sqlCon As New OleDbConnection
        Dim _oleDbCommand As New OleDbCommand
        Dim _dt As New DataTable
        Dim ssql As String = ""

        Try

            _sqlCon.ConnectionString = _appSetting.GetConnectionString
            _sqlCon.Open()
            _oleDbCommand.Connection = _sqlCon

            ssql = "  SELECT   IPADVANCE.AR_SLNO , "
            ' to_char turns the date into dd/MM/yyyy text, so callers receive a string column
            ' here, unlike GetAdvanceData, which returns the raw date value.
            ssql = ssql & "           to_char(IPADVANCE.ARD_DATE,'dd/MM/yyyy') ARD_DATE , "
            ssql = ssql & "           IPADVANCE.IP_NO ,    "
            ssql = ssql & "           IPADVANCE.ARC_DESCRIPTION ,  "
            ssql = ssql & "           IPADVANCE.ARN_AMOUNT , "
            ssql = ssql & "           IPADVANCE.ARN_REFUND , "
            ' The type code is translated C to Cash, R to Credit and Q to Cheque; any other code,
            ' or NULL, comes back as NULL because decode has no default here.
            ssql = ssql & "          decode(IPADVANCE.ARC_TYPE,'C','Cash','R','Credit','Q','Cheque') ARC_TYPE, "
            ssql = ssql & "           IPADVANCE.ARC_CHEQUNO , "
            ssql = ssql & "           IPADVANCE.ARC_CHEQDATE , "
            ssql = ssql & "           IPADVANCE.ARC_BANK , "
            ssql = ssql & "           IPADVANCE.ARC_CANCEL , "
            ssql = ssql & "           IPADVANCE.US_CODE     , "
            ssql = ssql & "               ipadvance.dmc_slno,  "
            ' Every row carries the constant 'Y' in the ind column.
            ssql = ssql & "              'Y' ind, ipadvance.ar_no, ipadvance.arc_ref "
            ssql = ssql & "        FROM IPADVANCE       "
            ssql = ssql & "        WHERE ( IPADVANCE.IP_NO = ? ) and  "
            _oleDbCommand.Parameters.AddWithValue("?", DbValue(ipno))
            ' Only advances that are not cancelled, have no dmc_slno (NULL or '0') and are not
            ' flagged ARC_DISBILLONLY = 'Y' are returned; an advance marked for the discharge bill
            ' only is left out.
            ssql = ssql & "         ( IPADVANCE.ARC_CANCEL is Null )   and nvl(ipadvance.dmc_slno,'0') = '0' "
            ssql = ssql & "             AND NVL(IPADVANCE.ARC_DISBILLONLY,'N')='N' "
            _oleDbCommand.CommandText = ssql
            Using reader As OleDbDataReader = _oleDbCommand.ExecuteReader
                _dt.Load(reader)
            End Using
            _sqlCon.Close()
            Return _dt

        Catch ex As Exception
            _appSetting.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _oleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the lab and service bill lines of one inpatient admission dated on or before
    ''' admDate, joined to doctor, outlet and product description, group and category; dmcSlno, when
    ''' supplied, also admits lines already tagged with that value.
    ''' </summary>
    Public Function GetBillEditLabData(ByVal ipno As String, admDate As Date, Optional ByVal dmcSlno As String = "") As DataTable

        Dim _appSetting As New AppSettings
        Dim _sqlCon As New OleDbConnection
        Dim _oleDbCommand As New OleDbCommand
        Dim _dt As New DataTable
        Dim ssql As String = ""

        Try

            _sqlCon.ConnectionString = _appSetting.GetConnectionString
            _sqlCon.Open()
            _oleDbCommand.Connection = _sqlCon

            ssql = "   SELECT BILLMAST.BM_NO,    "
            ssql = ssql & "         BILLMAST.BMD_DATE,    "
            ssql = ssql & "         DOCTOR.DOC_NAME,    "
            ssql = ssql & "         OUTLET.OUC_ALIAS , "
            ssql = ssql & "         BILLMAST.dmc_slno, "
            ssql = ssql & "         BILLMAST.bmc_slno    , "
            ssql = ssql & "            prodescription.pdc_desc, "
            ' Quantity and line net are returned after subtracting refunds, for example 5 billed
            ' with 2 refunded gives pdn_qty 3; bdn_refund is re-derived as refunded quantity times
            ' rate, so 2 refunded at rate 150 gives 300.
            ssql = ssql & "            (billdetl.pdn_qty - billdetl.bdn_refund) pdn_qty,     billdetl.pdn_rate,billdetl.bmn_disamt,  "
            ssql = ssql & "            (billdetl.BMN_NETAMT - (BDN_REFUNDAMT)) BMN_NETAMT,  "
            ssql = ssql & "            procategory.pcc_desc, procategory.pc_Code ,BILLMAST.BMN_NETAMT,BILLMAST.OU_CODE, "
            ssql = ssql & "            nvl((billdetl.bdn_refund * billdetl.pdn_rate),0) bdn_refund, "
            ssql = ssql & "            nvl(RPC_SCHEME,'N') RPC_SCHEME,nvl(RPN_COPAYMENT,0) RPN_COPAYMENT , "
            ssql = ssql & "            BMC_CONSOLIDATEIPOPPKCODE,nvl(bmc_consolidateipopstatus,'N') bmc_consolidateipopstatus,OUTLET.OUC_DESC,BILLMAST.BMN_CREDIT,Billdetl.Pk_Code "
            ssql = ssql & "FROM BILLMAST,    "
            ssql = ssql & "         DOCTOR,    "
            ssql = ssql & "         OUTLET  , billdetl, prodescription, progroup, procategory "
            ssql = ssql & "   WHERE ( DOCTOR.DO_CODE = BILLMAST.DO_CODE ) and   "
            ssql = ssql & "         ( OUTLET.OU_CODE = BILLMAST.OU_CODE ) and  "
            ssql = ssql & "            ( billmast.bmc_slno = billdetl.bmc_slno) and  "
            ssql = ssql & "            ( billdetl.pd_code = prodescription.pd_code) and   "
            ssql = ssql & "            ( prodescription.pg_code = progroup.pg_code) and  "
            ssql = ssql & "            ( progroup.pc_code = procategory.pc_code) and "
            ' The parameter is added right after the text containing its placeholder, which keeps
            ' the AddWithValue order aligned with the '?' order while the optional clauses below
            ' insert more placeholders.
            ssql = ssql & "         ( ( BILLMAST.IP_NO = ? ) AND   "
            _oleDbCommand.Parameters.AddWithValue("?", DbValue(ipno))
            ssql = ssql & "         ( BILLMAST.BMC_CACR = 'I' ) AND  "
            ssql = ssql & "            ( (billdetl.BMN_NETAMT = 0) OR  "
            ' With a dmcSlno, NVL(dmc_slno, ?) = ? is true both for bills with no dmc_slno and for
            ' bills tagged with that same value: for dmcSlno D5, a NULL row becomes D5 = D5, a D5
            ' row matches, and a D6 row does not; both placeholders receive the same value, so two
            ' parameters are added.
            If dmcSlno <> "" Then
                ssql = ssql & " NVL (billmast.dmc_slno, ?) = ?) and "
                _oleDbCommand.Parameters.AddWithValue("?", DbValue(dmcSlno))
                _oleDbCommand.Parameters.AddWithValue("?", DbValue(dmcSlno))
            Else
                ' Without a dmcSlno only bills whose dmc_slno is NULL (or a single space) pass,
                ' since NVL maps NULL to ' ' before the comparison.
                ssql = ssql & " NVL (billmast.dmc_slno, ' ') = ' ') and "
            End If
            ssql = ssql & "         ( BILLMAST.BMC_CANCEL is null ) ) and  "
            ' The same dmc_slno condition is applied again outside the grouped clause, again with
            ' two parameters, so the parameter count for a non-empty dmcSlno is five in total.
            If dmcSlno <> "" Then
                ssql = ssql & " NVL (billmast.dmc_slno, ?) = ? and "
                _oleDbCommand.Parameters.AddWithValue("?", DbValue(dmcSlno))
                _oleDbCommand.Parameters.AddWithValue("?", DbValue(dmcSlno))
            Else
                ssql = ssql & " NVL (billmast.dmc_slno, ' ') = ' ' and "
            End If
            ' admDate is written into the SQL as text in the invariant culture, so the day/month
            ' order and the AM/PM designator match the Oracle mask whatever the server's culture;
            ' trunc drops the bill's time, so any bill on admDate's calendar day is included
            ' regardless of its time.
            ssql = ssql & "            trunc(billmast.bmd_date) <= to_date('" & admDate.ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy hh:mi:ss AM')  "


            _oleDbCommand.CommandText = ssql
            Using reader As OleDbDataReader = _oleDbCommand.ExecuteReader
                _dt.Load(reader)
            End Using
            _sqlCon.Close()
            Return _dt

        Catch ex As Exception
            _appSetting.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _oleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Returns the bill headers of one admission for inpatient bills that are not cancelled and
    ''' whose dmc_slno equals DmcSlNo, ordered by outlet description and then bill date.
    ''' </summary>
    Public Function GetBillEditLabTopData(ByVal ipno As String, DmcSlNo As String) As DataTable

        Dim _appSetting As New AppSettings
        Dim _sqlCon As New OleDbConnection
        Dim _oleDbCommand As New OleDbCommand
        Dim _dt As New DataTable
        Dim ssql As String = ""

        Try

            _sqlCon.ConnectionString = _appSetting.GetConnectionString
            _sqlCon.Open()
            _oleDbCommand.Connection = _sqlCon

            ssql = " SELECT  BILLMAST.BMC_CACR ,BILLMAST.PT_NO , BILLMAST.sa_code , BILLMAST.PTC_NAME,       "
            ssql = ssql & "          BILLMAST.DO_CODE , BILLMAST.CU_CODE ,BILLMAST.OU_CODE,BILLMAST.CN_CODE, "
            ' BMD_DATE comes back as text in dd/MM/yyyy hh:mi:ss AM form, while the amount columns
            ' are wrapped in NVL so callers get 0 instead of NULL.
            ssql = ssql & "          TO_CHAR (BILLMAST.BMD_DATE, 'dd/MM/yyyy hh:mi:ss AM') BMD_DATE , BILLMAST.BM_NO , BILLMAST.BMC_SLNO ,NVL(BILLMAST.BMN_GROAMT,0) BMN_GROAMT,            "
            ssql = ssql & "          (NVL(BILLMAST.BMN_NETAMT,0)) BMN_NETAMT, BILLMAST.BMC_CANCEL , "
            ssql = ssql & "          BILLMAST.US_CODE , NVL(BILLMAST.BMN_DISAMT,0)  BMN_DISAMT ,  BILLMAST.IP_NO , billmast.dmc_slno, "
            ' RPN_TOTCOPAYMENT adds the total copayment and the total deduction, each defaulted to
            ' 0, so 40 copayment and 15 deduction give 55.
            ssql = ssql & "          nvl( BMN_REFUND,0) BMN_REFUND,INS_SLNO, SC_CODE, NVL(RPN_PTPAYABLE,0) RPN_PTPAYABLE, (NVL(RPN_TOTCOPAYMENT,0)+NVL(BMN_TOTDEDUCT,0)) RPN_TOTCOPAYMENT,NVL(BMN_CREDIT,0) BMN_CREDIT, "
            ssql = ssql & "            BMD_EDDATE,nvl(SC_APPLICABLE,'N') SC_APPLICABLE,BCC_DESC,bmn_round,bmn_collected,RC_CODE, "
            ssql = ssql & "            bmc_recedited,BILLMAST.MH_CODE,OUTLET.OUC_DESC,NVL(BMN_TOTTAXCH,0) TAXCH,NVL(BMN_TOTTAXCR,0) TAXCR,Users.usc_name UserName "
            ssql = ssql & "        FROM BILLMAST,billcounter,outlet,Users "
            ' Bills are joined to billcounter and outlet by outlet code, so a bill whose outlet
            ' has no billcounter row is not returned; the user join is an outer join, so a missing
            ' user only leaves UserName NULL.
            ssql = ssql & "        WHERE     BILLMAST.ou_code = billcounter.ou_code  AND NVL(bmc_cancel,'N') ='N' "
            ssql = ssql & "            AND OUTLET.OU_CODE=BILLMAST.OU_CODE "
            ssql = ssql & "            AND BILLMAST.US_CODE=USERS.US_CODE(+) "
            ' DmcSlNo is compared with NVL(dmc_slno, ' '), so to fetch bills with no dmc_slno the
            ' caller must pass a single space; passing Nothing sends NULL and matches nothing.
            ssql = ssql & "           and  BILLMAST.bmc_CACR='I'  AND  BILLMAST.IP_NO =?  and nvl(billmast.dmc_slno,' ') = ? "
            _oleDbCommand.Parameters.AddWithValue("?", DbValue(ipno))
            _oleDbCommand.Parameters.AddWithValue("?", DbValue(DmcSlNo))
            ssql = ssql & "            order by OUC_DESC,BILLMAST.BMD_DATE  "

            _oleDbCommand.CommandText = ssql
            Using reader As OleDbDataReader = _oleDbCommand.ExecuteReader
                _dt.Load(reader)
            End Using
            _sqlCon.Close()
            Return _dt

        Catch ex As Exception
            _appSetting.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _oleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Returns the detail lines of one bill, identified by its BMC_SLNO, with product descriptions,
    ''' discount, copayment, package, tax and refund values.
    ''' </summary>
    Public Function GetBillEditLabDetlData(ByVal BmcSlNo As String) As DataTable

        Dim _appSetting As New AppSettings
        Dim _sqlCon As New OleDbConnection
        Dim _oleDbCommand As New OleDbCommand
        Dim _dt As New DataTable
        Dim ssql As String = ""

        Try

            _sqlCon.ConnectionString = _appSetting.GetConnectionString
            _sqlCon.Open()
            _oleDbCommand.Connection = _sqlCon

            ssql = " SELECT rownum Slno,prodescription.pdc_desc,billdetl.pdn_qty, billdetl.pdn_rate,BMN_DISPER ,billdetl.bmn_disamt,  "
            ssql = ssql & "billdetl.BMN_NETAMT, NVL(billdetl.rpc_scheme,'N') rpc_scheme,RPN_COPAYMENTPER,RPN_COPAYMENT,billdetl.pd_code,bmc_slno, "
            ssql = ssql & "BMC_CNT,nvl(BDN_REFUND,0) BDN_REFUND,bmc_rateinfo,PK_CODE,nvl(PKC_STATUS,'N')PKC_STATUS, "
            ssql = ssql & "BMC_CONSOLIDATEIPOPPKCODE,nvl(BMC_CONSOLIDATEIPOPSTATUS,'N')BMC_CONSOLIDATEIPOPSTATUS, "
            ' disedit is 'N' when BMC_CONSOLIDATEIPOPSTATUS is 'Y' and 'Y' otherwise, including
            ' when the status is NULL, which NVL turns into 'N'.
            ssql = ssql & "decode(nvl(BMC_CONSOLIDATEIPOPSTATUS,'N'),'Y','N','Y') disedit, "
            ssql = ssql & "BILLDETL.MH_CODE, "
            ' cn_code and ou_code are fetched from the bill header through scalar subqueries on
            ' the same BMC_SLNO, so every line of the bill carries the header's values.
            ssql = ssql & "(select nvl(cn_code,'')cn_code from billmast where billdetl.bmc_slno=billmast.bmc_slno)cn_code,"
            ssql = ssql & "(select nvl(ou_code,'')ou_code from billmast where billdetl.bmc_slno=billmast.bmc_slno)ou_code, "
            ssql = ssql & "Nvl(BDN_TOTTAXCH,0) Taxch,Nvl(BDN_TOTTAXCR,0) Taxcr,Nvl(Bdn_Taxper,0) Taxper "
            ssql = ssql & "FROM billdetl, prodescription where ( billdetl.pd_code = prodescription.pd_code)  "
            ssql = ssql & "and (billdetl.bmc_slno=?) "
            _oleDbCommand.Parameters.AddWithValue("?", DbValue(BmcSlNo))

            _oleDbCommand.CommandText = ssql
            Using reader As OleDbDataReader = _oleDbCommand.ExecuteReader
                _dt.Load(reader)
            End Using
            _sqlCon.Close()
            Return _dt

        Catch ex As Exception
            _appSetting.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _oleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Returns IP_COPERBASEDON from the patient's insurance record, with 'N' in place of NULL; no
    ''' record gives Nothing, and with several records ExecuteScalar takes the first row returned.
    ''' </summary>
    Public Function GetBillEditInsuraceCopay(ByVal ptno As String) As String
        Dim myDbCommand As New OleDbCommand
        Dim mysqlcon As New OleDbConnection
        Dim strsql As String = ""
        Dim result As String
        Dim Spt_Fname As String = ""
        Try
            mysqlcon.ConnectionString = _appSetting.GetConnectionString
            mysqlcon.Open()
            myDbCommand.Connection = mysqlcon
            Dim SSQL As String
            SSQL = "select NVL(PATINSURANCE.IP_COPERBASEDON,'N') from patinsurance where PATINSURANCE.PT_NO=? "
            myDbCommand.Parameters.AddWithValue("?", DbValue(ptno))
            myDbCommand.CommandText = SSQL
            result = myDbCommand.ExecuteScalar()
            Return result
        Catch ex As Exception
            _appSetting.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            myDbCommand.Dispose()
            mysqlcon.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Writes edited bill totals back in one database transaction: for each bill, updates its
    ''' BILLMAST header, then its BILLDETL lines, then inserts an APPLOG row when the net amount
    ''' differs from the amount before editing. It returns True after commit and False after a
    ''' rollback; failures while opening the connection or starting the transaction happen outside
    ''' the Try and reach the caller as exceptions. _AppLogDto is not read.
    ''' </summary>
    Public Function SaveBillEditLabBill(_AppLogDto As ApplogDto, _BillEditDtoList As List(Of BillEditDto)) As Boolean

        Dim result As Integer = 0
        Do
            _sqlCon.ConnectionString = _appSetting.GetConnectionString
            _sqlCon.Open()
            _oleDbCommand.Connection = _sqlCon
            ' The transaction must be started before any update so that a failure on any later
            ' bill undoes the headers and lines already written for earlier ones.
            _oleDbTrans = _sqlCon.BeginTransaction()
            ' OLE DB rejects commands on a connection with a pending transaction unless the
            ' command's Transaction property is set to it, so this assignment must precede the
            ' first ExecuteNonQuery.
            _oleDbCommand.Transaction = _oleDbTrans
            Try
                Dim billbefore As String
                Dim billafter As String
                For Each item In _BillEditDtoList
                    ' The one command object is reused for every statement, so its parameters are
                    ' cleared before each new statement; leftover parameters would shift every
                    ' positional '?' binding.
                    _oleDbCommand.Parameters.Clear()
                    ssql = "UPDATE ""BILLMAST"" "
                    ssql = ssql + "   SET ""BMN_GROAMT"" = ?, "
                    _oleDbCommand.Parameters.AddWithValue("?", DbValue(item.BMN_GROAMT))
                    ssql = ssql + "       ""BMN_NETAMT"" = ?, "
                    _oleDbCommand.Parameters.AddWithValue("?", DbValue(item.BMN_NETAMT))
                    ssql = ssql + "       ""BMN_DISAMT"" = ?, "
                    _oleDbCommand.Parameters.AddWithValue("?", DbValue(item.BMN_DISAMT))
                    ssql = ssql + "       ""RPN_PTPAYABLE"" = ?,"
                    _oleDbCommand.Parameters.AddWithValue("?", DbValue(item.RPN_PTPAYABLE))
                    ssql = ssql + "       ""RPN_TOTCOPAYMENT"" = ?, "
                    _oleDbCommand.Parameters.AddWithValue("?", DbValue(item.RPN_TOTCOPAYMENT))
                    ssql = ssql + "       ""BMN_CREDIT"" = ?, "
                    _oleDbCommand.Parameters.AddWithValue("?", DbValue(item.BMN_CREDIT))
                    ssql = ssql + "       ""BMN_COLLECTED"" = ?, "
                    _oleDbCommand.Parameters.AddWithValue("?", DbValue(item.BMN_COLLECTED))
                    ' BMC_RECEDITED is set to a fixed text, marking the bill as changed through
                    ' this path.
                    ssql = ssql + "       ""BMC_RECEDITED"" = 'From Dischage Bill' "
                    ssql = ssql + " WHERE ""BMC_SLNO"" = ? "
                    _oleDbCommand.Parameters.AddWithValue("?", DbValue(item.BMC_SLNO))
                    _oleDbCommand.CommandText = ssql
                    ' The affected-row count is stored but not checked, so an update that matches
                    ' no bill still lets the save continue and commit.
                    result = _oleDbCommand.ExecuteNonQuery
                    ' Each bill carries its own list of edited lines in billEditDtoList; they are
                    ' written after the header and within the same transaction.
                    For Each items In item.billEditDtoList
                        _oleDbCommand.Parameters.Clear()
                        ssql = "UPDATE ""BILLDETL"" "
                        ssql = ssql + "   SET ""BMN_DISPER"" = ?, "
                        _oleDbCommand.Parameters.AddWithValue("?", DbValue(items.BMN_DISPER))
                        ssql = ssql + "       ""BMN_DISAMT"" = ?, "
                        _oleDbCommand.Parameters.AddWithValue("?", DbValue(items.BMN_DISAMT))
                        ssql = ssql + "       ""BMN_NETAMT"" = ?, "
                        _oleDbCommand.Parameters.AddWithValue("?", DbValue(items.BMN_NETAMT))
                        ssql = ssql + "       ""RPN_COPAYMENT"" = ?, "
                        _oleDbCommand.Parameters.AddWithValue("?", DbValue(items.RPN_COPAYMENT))
                        ssql = ssql + "       ""MH_CODE"" = ? "
                        _oleDbCommand.Parameters.AddWithValue("?", DbValue(items.MH_CODE))
                        ' Only the detail row with BMC_CNT equal to '001' for the given BMC_SLNO
                        ' is updated by each statement.
                        ssql = ssql + " WHERE ""BMC_SLNO"" = ? AND ""BMC_CNT"" = '001' "
                        _oleDbCommand.Parameters.AddWithValue("?", DbValue(items.BMC_SLNO))
                        _oleDbCommand.CommandText = ssql
                        result = _oleDbCommand.ExecuteNonQuery
                    Next

                    billbefore = "After Edit from Discharge Net Amount is " & item.BMN_NETAMT
                    billafter = "Befor Edit from Discharge Bill  Net Amount is" & item.APC_BEFORE
                    ' An audit row is inserted only when the amounts differ numerically: an edited
                    ' net of 1200 against 1500 before writes a log row, while 1500 against 1500
                    ' writes none.
                    If Convert.ToDouble(item.BMN_NETAMT) <> Convert.ToDouble(item.APC_BEFORE) Then

                        _oleDbCommand.Parameters.Clear()
                        ' Both APD_DATE and APD_DOCDATE receive today's date with no time part,
                        ' written in the invariant culture so the dd/MM/yyyy text always matches
                        ' the Oracle mask.
                        ssql = " INSERT INTO APPLOG ( APC_MODULE , APD_DATE , APC_DOCNO , APD_DOCDATE , APC_TYPE , APC_BEFORE , APC_ACTION , APC_AFTER , PT_NO , US_CODE , APC_REASON , CREATED_US_CODE , APC_MHCODE ) VALUES ( 'IP' ,to_date('" & System.DateTime.Today.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy') , ? ,to_date('" & System.DateTime.Today.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy') , 'Billing' , ? , 'M' , ? , ? , ? , 'Edit from Discharge Bill' , ? , ? ) "
                        ' Parameters follow the '?' order of the VALUES list: APC_DOCNO,
                        ' APC_BEFORE, APC_AFTER, PT_NO, US_CODE, CREATED_US_CODE and APC_MHCODE,
                        ' with the user code supplied twice for the two user columns.
                        _oleDbCommand.Parameters.AddWithValue("?", DbValue(item.BMC_SLNO))
                        _oleDbCommand.Parameters.AddWithValue("?", DbValue(billafter))
                        _oleDbCommand.Parameters.AddWithValue("?", DbValue(billbefore))
                        _oleDbCommand.Parameters.AddWithValue("?", DbValue(item.Pt_no))
                        _oleDbCommand.Parameters.AddWithValue("?", DbValue(item.UserCode))
                        _oleDbCommand.Parameters.AddWithValue("?", DbValue(item.UserCode))
                        _oleDbCommand.Parameters.AddWithValue("?", DbValue(item.MH_CODE))
                        _oleDbCommand.CommandText = ssql
                        result = _oleDbCommand.ExecuteNonQuery
                    End If
                Next
                ' Commit is reached only after every bill, line and log statement has run without
                ' an exception.
                _oleDbTrans.Commit()
                _sqlCon.Close()
                Return True

            Catch ex As Exception
                ' Any exception inside the Try, including a failed number conversion above, undoes
                ' all updates and log rows of this call and is reported only as False, without
                ' being logged.
                _oleDbTrans.Rollback()
                Return False
            Finally
                _oleDbCommand.Dispose()
                _sqlCon.Dispose()
            End Try
        Loop

    End Function

    ''' <summary>
    ''' Returns the inpatient pharmacy bills of one admission dated on or before UpToDate that are
    ''' not cancelled, have no dmc_slno and still have an amount left after outside collections,
    ''' with return, tax and package totals per bill; with no As clause the return type is Object.
    ''' </summary>
    Public Function GetBillEditPharmacyData(ipNo As String, UpToDate As String)

        Dim _appSetting As New AppSettings
        Dim _sqlCon As New OleDbConnection
        Dim _oleDbCommand As New OleDbCommand
        Dim _dt As New DataTable
        Dim ssql As String = ""

        Try

            _sqlCon.ConnectionString = _appSetting.GetConnectionString
            _sqlCon.Open()
            _oleDbCommand.Connection = _sqlCon

            ssql = "  SELECT PBILLMAST.BM_NO,    "
            ssql = ssql & "         PBILLMAST.BMD_DATE,    "
            ssql = ssql & "         DOCTOR.DOC_NAME,    "
            ssql = ssql & "         bmn_netamt - nvl(BMN_MRETAMTIP,0) ,  "
            ssql = ssql & "            pbillmast.dmc_slno, "
            ssql = ssql & "           pbillmast.bmc_slno,ou_code,bmn_netamt - (nvl(BMN_OUTCOLL,0)) net , "
            ssql = ssql & "             nvl(bmn_mretamt,0) mret,nvl(BMN_DISAMT,0) BMN_DISAMT, "
            ssql = ssql & "            pbillmast.bmn_gramt,nvl(RPN_PTPAYABLE,0) RPN_PTPAYABLE, nvl(BMN_CREDIT,0) BMN_CREDIT, "
            ssql = ssql & "            nvl(RPN_TOTCOPAYMENT,0) RPN_TOTCOPAYMENT, "
            ' Each subquery sums the bill's non-cancelled inpatient return lines, split by
            ' RPC_SCHEME: a return of 100 with discount 10 and copayment 20 adds 90 to
            ' MRETNONINSURED when the scheme is 'N', or 70 to MRETCREDIT when it is 'Y', and 20 to
            ' MRETCOPAY either way.
            ssql = ssql & "           (select sum(decode(nvl(RPC_SCHEME,'N'),'N',(MRN_AMOUNT - nvl(MRN_DISAMT,0)) ,0)) from mretdetl  "
            ssql = ssql & "            where mretdetl.MRC_CANCEL= 'N' and mretdetl.MRC_CACR='I' and  "
            ssql = ssql & "           mretdetl.bmc_slno=PBILLMAST.bmc_slno) MRETNONINSURED, "
            ssql = ssql & "            (select sum(nvl(RPN_RTCOPAYMENT,0)) from mretdetl where mretdetl.MRC_CANCEL= 'N'  "
            ssql = ssql & "           and mretdetl.MRC_CACR='I' and mretdetl.bmc_slno= PBILLMAST.bmc_slno) MRETCOPAY, "
            ssql = ssql & "            (select sum(decode(nvl(RPC_SCHEME,'N'),'N',0,((MRN_AMOUNT - nvl(MRN_DISAMT,0)) - nvl(RPN_RTCOPAYMENT,0) ))) from mretdetl  "
            ssql = ssql & "            where mretdetl.MRC_CANCEL= 'N' and mretdetl.MRC_CACR='I'  "
            ssql = ssql & "            and mretdetl.bmc_slno=PBILLMAST.bmc_slno)MRETCREDIT, "
            ssql = ssql & "            (select sum(MRN_AMOUNT) from mretdetl where mretdetl.MRC_CANCEL= 'N' and  "
            ssql = ssql & "            mretdetl.MRC_CACR='I' and mretdetl.bmc_slno=PBILLMAST.bmc_slno) MRETgross, "
            ssql = ssql & "            (select sum(nvl(MRN_DISAMT,0)) from mretdetl where mretdetl.MRC_CANCEL= 'N' and mretdetl.MRC_CACR='I'  "
            ssql = ssql & "         and mretdetl.bmc_slno=PBILLMAST.bmc_slno) MRETdis, "
            ssql = ssql & "            nvl(BMN_SALETAXCH,0)    noninstax, "
            ssql = ssql & "            nvl(BMN_CESSCH    ,0)         noninscess, "
            ssql = ssql & "            nvl(BMN_SALETAXCR,0)    instax,     "
            ssql = ssql & "            nvl(BMN_CESSCR    ,0)      inscess, "
            ' Returned sales tax and cess are split the same way, scheme 'N' into the noninsurance
            ' columns and scheme 'Y' into the insurance columns; a bill with no return lines gets
            ' NULL in these sums, since SUM over no rows is NULL.
            ssql = ssql & "            (select sum(decode(nvl(RPC_SCHEME,'N'),'N',nvl(MRN_SALETAX,0),0)) from mretdetl  "
            ssql = ssql & "            where mretdetl.MRC_CANCEL= 'N' and mretdetl.MRC_CACR='I' and mretdetl.bmc_slno=PBILLMAST.bmc_slno) noninstaxRET, "
            ssql = ssql & "            (select sum(decode(nvl(RPC_SCHEME,'N'),'N',nvl(MRN_CESS,0),0)) from mretdetl  "
            ssql = ssql & "            where mretdetl.MRC_CANCEL= 'N' and mretdetl.MRC_CACR='I' and mretdetl.bmc_slno=PBILLMAST.bmc_slno) noninsCESSRET, "
            ssql = ssql & "            (select sum(decode(nvl(RPC_SCHEME,'N'),'Y', nvl(MRN_SALETAX,0),0)) from mretdetl  "
            ssql = ssql & "            where mretdetl.MRC_CANCEL= 'N' and mretdetl.MRC_CACR='I' and mretdetl.bmc_slno=PBILLMAST.bmc_slno) instaxRET, "
            ssql = ssql & "            (select sum(decode(nvl(RPC_SCHEME,'N'),'Y', nvl(MRN_CESS,0),0)) from mretdetl  "
            ssql = ssql & "            where mretdetl.MRC_CANCEL= 'N' and mretdetl.MRC_CACR='I' and mretdetl.bmc_slno=PBILLMAST.bmc_slno) insCESSRET, "
            ' The package totals are the only subqueries wrapped in NVL, so pkamount and
            ' pkretamount are 0 rather than NULL when no package lines exist.
            ssql = ssql & "            nvl((select sum(nvl(BDN_AMOUNT,0)) from pbilldetl where PBC_IPOPPAKAGE='Y' and "
            ssql = ssql & "             pbilldetl.bmc_slno = PBILLMAST.bmc_slno),0) pkamount, "
            ssql = ssql & "           nvl((select sum(nvl(MRN_AMOUNT,0) - nvl(MRN_DISAMT,0) ) from mretdetl where MRC_IPOPPACKAGE='Y' and "
            ssql = ssql & "         mretdetl.bmc_slno = PBILLMAST.bmc_slno and MRC_CANCEL='N' and MRC_CACR='I' ),0) pkretamount "
            ssql = ssql & "    FROM PBILLMAST, DOCTOR   "
            ssql = ssql & "   WHERE ( DOCTOR.DO_CODE = PBILLMAST.DO_CODE ) and   "
            ssql = ssql & "         ( ( PBILLMAST.IP_NO = ? ) AND   "
            _oleDbCommand.Parameters.AddWithValue("?", DbValue(ipNo))
            ssql = ssql & "         ( PBILLMAST.BMC_CANCEL = 'N' ) AND   "
            ' Only bills with no dmc_slno (NULL or a single space) are listed.
            ssql = ssql & "         ( PBILLMAST.BMC_CACR = 'I' ) ) and nvl(pbillmast.dmc_slno, ' ') = ' ' and  "
            ' UpToDate is text that Oracle parses with the mask dd/MM/yyyy hh:mi:ss AM, so it must
            ' be in that exact form or the query fails and Nothing is returned; the final
            ' condition keeps bills whose net exceeds BMN_OUTCOLL, so a bill of 800 with 800
            ' collected outside is left out, and a NULL BMN_OUTCOLL also excludes the bill.
            ssql = ssql & "            pbillmast.bmd_Date <= to_date(?,'dd/MM/yyyy hh:mi:ss AM') AND (PBILLMAST.BMN_NETAMT - PBILLMAST.BMN_OUTCOLL) > 0 "
            _oleDbCommand.Parameters.AddWithValue("?", DbValue(UpToDate))

            _oleDbCommand.CommandText = ssql
            Using reader As OleDbDataReader = _oleDbCommand.ExecuteReader
                _dt.Load(reader)
            End Using
            _sqlCon.Close()
            Return _dt

        Catch ex As Exception
            _appSetting.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _oleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Returns the lab and service bill lines of one admission dated on or before UpToDate that
    ''' have no dmc_slno, are not cancelled and still have an amount outstanding after refunds and
    ''' outside collections; with no As clause the return type is Object.
    ''' </summary>
    Public Function GetLabData(ipNo As String, UpToDate As String)

        Dim _appSetting As New AppSettings
        Dim _sqlCon As New OleDbConnection
        Dim _oleDbCommand As New OleDbCommand
        Dim _dt As New DataTable
        Dim ssql As String = ""

        Try

            _sqlCon.ConnectionString = _appSetting.GetConnectionString
            _sqlCon.Open()
            _oleDbCommand.Connection = _sqlCon

            ssql = "  SELECT BILLMAST.BM_NO,    "
            ssql = ssql & "         BILLMAST.BMD_DATE,    "
            ssql = ssql & "         DOCTOR.DOC_NAME,    "
            ssql = ssql & "         OUTLET.OUC_ALIAS , "
            ssql = ssql & "         BILLMAST.dmc_slno, "
            ssql = ssql & "         BILLMAST.bmc_slno    , "
            ssql = ssql & "            prodescription.pdc_desc, "
            ssql = ssql & "            (billdetl.pdn_qty - billdetl.bdn_refund) pdn_qty,     billdetl.pdn_rate,billdetl.bmn_disamt,  "
            ssql = ssql & "            (billdetl.BMN_NETAMT - (BDN_REFUNDAMT)) BMN_NETAMT,  "
            ssql = ssql & "            procategory.pcc_desc, procategory.pc_Code ,BILLMAST.BMN_NETAMT,BILLMAST.OU_CODE, "
            ssql = ssql & "            nvl((billdetl.bdn_refund * billdetl.pdn_rate),0) bdn_refund, "
            ssql = ssql & "            nvl(RPC_SCHEME,'N') RPC_SCHEME,nvl(RPN_COPAYMENT,0) RPN_COPAYMENT , "
            ssql = ssql & "            BMC_CONSOLIDATEIPOPPKCODE,nvl(bmc_consolidateipopstatus,'N') bmc_consolidateipopstatus "
            ssql = ssql & "FROM BILLMAST,    "
            ssql = ssql & "         DOCTOR,    "
            ssql = ssql & "         OUTLET  , billdetl, prodescription, progroup, procategory "
            ssql = ssql & "   WHERE ( DOCTOR.DO_CODE = BILLMAST.DO_CODE ) and   "
            ssql = ssql & "         ( OUTLET.OU_CODE = BILLMAST.OU_CODE ) and  "
            ssql = ssql & "            ( billmast.bmc_slno = billdetl.bmc_slno) and  "
            ssql = ssql & "            ( billdetl.pd_code = prodescription.pd_code) and   "
            ssql = ssql & "            ( prodescription.pg_code = progroup.pg_code) and  "
            ssql = ssql & "            ( progroup.pc_code = procategory.pc_code) and "
            ssql = ssql & "         ( ( BILLMAST.IP_NO = ? ) AND   "
            _oleDbCommand.Parameters.AddWithValue("?", DbValue(ipNo))
            ssql = ssql & "         ( BILLMAST.BMC_CACR = 'I' ) AND  "
            ssql = ssql & "            ( (((billdetl.BMN_NETAMT - (billdetl.bdn_refund * billdetl.pdn_rate)) - billmast.bmn_outcoll) > 0 ) or (billdetl.BMN_NETAMT = 0) OR  nvl(billmast.dmc_slno,' ') = ' ') and "
            ' A line is kept only when its net minus refunded value minus the bill's outside
            ' collection is positive: a 500 line with 1 unit refunded at 100 and 300 collected
            ' gives 100 and is kept, while 400 collected gives 0 and drops it.
            ssql = ssql & "            ((billdetl.BMN_NETAMT - (billdetl.bdn_refund * billdetl.pdn_rate) - billmast.bmn_outcoll) > 0 ) and "
            ssql = ssql & "         ( BILLMAST.BMC_CANCEL is null ) ) and  "
            ssql = ssql & "            nvl(billmast.dmc_slno,' ') = ' ' and "
            ' UpToDate must match dd/MM/yyyy hh:mi:ss AM, and here the comparison uses the full
            ' bill date and time, unlike the truncated comparison in GetBillEditLabData.
            ssql = ssql & "            billmast.bmd_date <= to_date(?,'dd/MM/yyyy hh:mi:ss AM')  "
            _oleDbCommand.Parameters.AddWithValue("?", DbValue(UpToDate))

            _oleDbCommand.CommandText = ssql
            Using reader As OleDbDataReader = _oleDbCommand.ExecuteReader
                _dt.Load(reader)
            End Using
            _sqlCon.Close()
            Return _dt

        Catch ex As Exception
            _appSetting.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _oleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Returns the same advance rows as GetBillEditAdvanceData, selected by the same conditions,
    ''' but with ARD_DATE as a date value and ARC_TYPE as the raw code instead of display text.
    ''' </summary>
    Public Function GetAdvanceData(ipNo As String) As DataTable
        Dim _appSetting As New AppSettings
        Dim _sqlCon As New OleDbConnection
        Dim _oleDbCommand As New OleDbCommand
        Dim _dt As New DataTable
        Dim ssql As String = ""

        Try

            _sqlCon.ConnectionString = _appSetting.GetConnectionString
            _sqlCon.Open()
            _oleDbCommand.Connection = _sqlCon

            ssql = "  SELECT   IPADVANCE.AR_SLNO , "
            ssql = ssql & "           IPADVANCE.ARD_DATE , "
            ssql = ssql & "           IPADVANCE.IP_NO ,    "
            ssql = ssql & "           IPADVANCE.ARC_DESCRIPTION ,  "
            ssql = ssql & "           IPADVANCE.ARN_AMOUNT , "
            ssql = ssql & "           IPADVANCE.ARN_REFUND , "
            ssql = ssql & "           IPADVANCE.ARC_TYPE , "
            ssql = ssql & "           IPADVANCE.ARC_CHEQUNO , "
            ssql = ssql & "           IPADVANCE.ARC_CHEQDATE , "
            ssql = ssql & "           IPADVANCE.ARC_BANK , "
            ssql = ssql & "           IPADVANCE.ARC_CANCEL , "
            ssql = ssql & "           IPADVANCE.US_CODE     , "
            ssql = ssql & "               ipadvance.dmc_slno,  "
            ssql = ssql & "              'Y' ind, ipadvance.ar_no, ipadvance.arc_ref "
            ssql = ssql & "        FROM IPADVANCE       "
            ssql = ssql & "        WHERE ( IPADVANCE.IP_NO = ? ) and  "
            _oleDbCommand.Parameters.AddWithValue("?", DbValue(ipNo))
            ssql = ssql & "         ( IPADVANCE.ARC_CANCEL is Null )   and nvl(ipadvance.dmc_slno,'0') = '0' "
            ssql = ssql & "             AND NVL(IPADVANCE.ARC_DISBILLONLY,'N')='N' "

            _oleDbCommand.CommandText = ssql
            Using reader As OleDbDataReader = _oleDbCommand.ExecuteReader
                _dt.Load(reader)
            End Using
            _sqlCon.Close()
            Return _dt

        Catch ex As Exception
            _appSetting.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _oleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the surgery records of one admission that are not cancelled, have no dmc_slno and
    ''' are dated on or before UpTodate, with each fee, copayment and discount column plus computed
    ''' totals.
    ''' </summary>
    Public Function GETpatsurgDATA(ipno As String, UpTodate As String) As DataTable

        Dim _appSetting As New AppSettings
        Dim _sqlCon As New OleDbConnection
        Dim _oleDbCommand As New OleDbCommand
        Dim _dt As New DataTable
        Dim ssql As String = ""

        Try

            _sqlCon.ConnectionString = _appSetting.GetConnectionString
            _sqlCon.Open()
            _oleDbCommand.Connection = _sqlCon

            ssql = " SELECT PATSURGERY.SR_SLNO, "
            ssql = ssql & "       PATSURGERY.IP_NO, "
            ssql = ssql & "       PATSURGERY.SRD_DATE, "
            ssql = ssql & "       PATSURGERY.RC_CODE, "
            ssql = ssql & "       PATSURGERY.BD_CODE, "
            ssql = ssql & "       PATSURGERY.SR_CODE, "
            ssql = ssql & "       PATSURGERY.SRN_CHIEF, "
            ssql = ssql & "       PATSURGERY.SRC_CHDOCODE, "
            ssql = ssql & "       PATSURGERY.SRN_1STASST, "
            ssql = ssql & "       PATSURGERY.SRC_1SDOCODE, "
            ssql = ssql & "       PATSURGERY.SRN_2NDASST, "
            ssql = ssql & "       PATSURGERY.SRC_2NDOCODE, "
            ssql = ssql & "       PATSURGERY.SRN_3RDASST, "
            ssql = ssql & "       PATSURGERY.SRC_3RDOCODE, "
            ssql = ssql & "       PATSURGERY.SRN_GUEST, "
            ssql = ssql & "       PATSURGERY.SRC_GUDOCODE, "
            ssql = ssql & "       PATSURGERY.SRN_ANTEST, "
            ssql = ssql & "       PATSURGERY.SRC_ANDOCODE, "
            ssql = ssql & "       PATSURGERY.SRN_ANTEST2, "
            ssql = ssql & "       PATSURGERY.SRC_ANDOCODE2, "
            ssql = ssql & "       PATSURGERY.SRC_PATIENT, "
            ssql = ssql & "       PATSURGERY.SRC_CANCEL, "
            ssql = ssql & "       PATSURGERY.US_CODE, "
            ssql = ssql & "       PATSURGERY.AN_CODE, "
            ssql = ssql & "       patsurgery.dmc_slno, "
            ssql = ssql & "       patsurgery.srn_operation, "
            ssql = ssql & "       patsurgery.srn_theater, "
            ssql = ssql & "       patsurgery.srn_operdis, "
            ssql = ssql & "       patsurgery.srn_theardis, "
            ssql = ssql & "       patsurgery.srn_antdis, "
            ssql = ssql & "       patsurgery.srn_hours, "
            ssql = ssql & "       INS_SLNO, "
            ssql = ssql & "       SC_CODE, "
            ssql = ssql & "       SRN_OPERSCHEME, "
            ssql = ssql & "       SRN_OPERCOPAYPER, "
            ssql = ssql & "       SRN_OPERCOPAYAMT, "
            ssql = ssql & "       SRN_THERSCHEME, "
            ssql = ssql & "       SRN_THERCOPAYPER, "
            ssql = ssql & "       SRN_THERCOPAYAMT, "
            ssql = ssql & "       SRN_CHIEFSCHEME, "
            ssql = ssql & "       SRN_CHIEFCOPAYPER, "
            ssql = ssql & "       SRN_CHIEFCOPAYAMT, "
            ssql = ssql & "       SRN_1STASCHEME, "
            ssql = ssql & "       SRN_1STACOPAYPER, "
            ssql = ssql & "       SRN_1STACOPAYAMT, "
            ssql = ssql & "       SRN_2NDASCHEME, "
            ssql = ssql & "       SRN_2NDACOPAYPER, "
            ssql = ssql & "       SRN_2NDACOPAYAMT, "
            ssql = ssql & "       SRN_3RDASCHEME, "
            ssql = ssql & "       SRN_3RDACOPAYPER, "
            ssql = ssql & "       SRN_3RDAOPAYAMT, "
            ssql = ssql & "       SRN_GUESTSCHEME, "
            ssql = ssql & "       SRN_GUESTCOPAYPER, "
            ssql = ssql & "       SRN_GUESTOPAYAMT, "
            ssql = ssql & "       SRN_ANT1SCHEME, "
            ssql = ssql & "       SRN_ANT1COPAYPER, "
            ssql = ssql & "       SRN_ANT1OPAYAMT, "
            ssql = ssql & "       SRN_ANT2SCHEME, "
            ssql = ssql & "       SRN_ANT2COPAYPER, "
            ssql = ssql & "       SRN_ANT2OPAYAMT, "
            ssql = ssql & "       SRC_TRANSFER, "
            ssql = ssql & "       SRN_OPERDISPER, "
            ssql = ssql & "       SRN_THEARDISPER, "
            ssql = ssql & "       SRN_ANTDISPER, "
            ' AMT adds the nine fee columns with NULL counted as 0: chief 1000, operation 500 and
            ' theatre 300 with the rest NULL give 1800.
            ssql = ssql & "       (  NVL (srn_chief, 0) "
            ssql = ssql & "        + NVL (SRN_GUEST, 0) "
            ssql = ssql & "        + NVL (srn_1stasst, 0) "
            ssql = ssql & "        + NVL (srn_2ndasst, 0) "
            ssql = ssql & "        + NVL (srn_3rdasst, 0) "
            ssql = ssql & "        + NVL (SRN_ANTEST, 0) "
            ssql = ssql & "        + NVL (SRN_ANTEST2, 0) "
            ssql = ssql & "        + NVL (srn_operation, 0) "
            ssql = ssql & "        + NVL (srn_theater, 0)) "
            ssql = ssql & "          AMT, "
            ' DIS adds the operation, theatre and anaesthesia discounts the same way, so a single
            ' operation discount of 100 gives DIS 100.
            ssql = ssql & "       (NVL (srn_operdis, 0) + NVL (srn_theardis, 0) + NVL (srn_antdis, 0)) "
            ssql = ssql & "          DIS, "
            ssql = ssql & "       SRC_PKCODE, "
            ssql = ssql & "       NVL (SRC_PACKAGE, 'N') SRC_PACKAGE, "
            ssql = ssql & "       PTC_MHCODE, "
            ssql = ssql & "       SRN_HOSRATEANTEST, "
            ssql = ssql & "       SRN_HOSRATETHEATER, "
            ssql = ssql & "       SRN_HOSRATEOPERATION "
            ssql = ssql & "  FROM PATSURGERY "
            ssql = ssql & " WHERE     (patsurgery.IP_NO = ?) "
            _oleDbCommand.Parameters.AddWithValue("?", DbValue(ipno))
            ssql = ssql & "       AND (patsurgery.SRC_CANCEL IS NULL) "
            ssql = ssql & "       AND NVL (patsurgery.dmc_slno, ' ') = ' '  and "
            ' UpTodate is parsed by Oracle with the dd/MM/yyyy hh:mi:ss AM mask, so a surgery
            ' timed later on the same day than the given time is excluded.
            ssql = ssql & " patsurgery.srd_date <= to_date(?,'dd/MM/yyyy hh:mi:ss AM') "
            _oleDbCommand.Parameters.AddWithValue("?", DbValue(UpTodate))

            _oleDbCommand.CommandText = ssql
            Using reader As OleDbDataReader = _oleDbCommand.ExecuteReader
                _dt.Load(reader)
            End Using
            _sqlCon.Close()
            Return _dt

        Catch ex As Exception
            _appSetting.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _oleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Reads the nine procedure-code columns from the ipparam row whose MH_CODE equals the
    ''' session's HoCode; a facility with no ipparam row yields an empty table, and a missing HoCode
    ''' entry is sent as NULL, which matches no row.
    ''' </summary>
    Public Function GetProcedureCodeSurg() As DataTable
        Dim _appSetting As New AppSettings
        Dim _sqlCon As New OleDbConnection
        Dim _oleDbCommand As New OleDbCommand
        Dim _dt As New DataTable
        Dim ssql As String = ""

        Try
            _sqlCon.ConnectionString = _appSetting.GetConnectionString
            _sqlCon.Open()
            _oleDbCommand.Connection = _sqlCon
            ssql = " select  ipc_chief, ipc_1stasst, ipc_2ndasst, ipc_3rdasst, ipc_guest, ipc_anest,ipc_anest2, ipc_ther, ipc_oper from ipparam where MH_CODE=?"
            _oleDbCommand.Parameters.AddWithValue("?", DbValue(CStr(HttpContext.Current.Session("HoCode"))))
            _oleDbCommand.CommandText = ssql
            Using reader As OleDbDataReader = _oleDbCommand.ExecuteReader
                _dt.Load(reader)
            End Using

            _sqlCon.Close()
            Return _dt

        Catch ex As Exception
            _appSetting.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _oleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try
    End Function

End Class
