' Reads and updates bill print counts, loads a bill's printable line items, runs database
' discount-check functions, sums earlier discounts on bills and refunds, and looks up scheme
' procedure rates and package details. Each method opens its own OleDb connection from the
' AppSettings connection string, runs one SQL statement with positional "?" placeholders, and
' disposes the command and connection in Finally. No state is kept between calls, so the methods
' can be called in any order. On an exception each method logs through SaveTextToFile with the
' current request's raw URL, then returns a fallback value (False, 0 or Nothing), except
' GetNewBillData, which rethrows.
Imports System.Data
Imports System.Data.OleDb
Imports System
Imports System.Web
Imports System.Web.UI
Imports System.IO
Imports System.Globalization

Imports Cylaza.Sysatro.CAS.SqlServerDAL
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Core.DBUtility.SQLHelper

Partial Public Class BillingDAL

    ''' <summary>
    ''' Sets the stored print-copy count of one bill to the given value and reports success as a
    ''' Boolean rather than throwing.
    ''' </summary>
    Public Function UpdateBillForPrint(ByVal bmcslno As String, ByVal printcount As Integer) As Boolean
        'MasterDAL -- Is a function used to Update Bill Code for Printing Code
        Dim _AppSettings As New AppSettings()
        Dim msSQL As String = ""
        Dim dbConnection As New OleDbConnection
        Dim dbCommand As New OleDbCommand
        Dim lobjClsFun As New ClassDbFunctions
        Dim tran As OleDbTransaction = Nothing
        Try
            dbConnection.ConnectionString = _AppSettings.GetConnectionString
            dbConnection.Open()
            dbCommand.Connection = dbConnection
            ' The single update runs inside a transaction so the catch block can roll it back if
            ' the statement or the commit fails.
            tran = dbConnection.BeginTransaction
            dbCommand.Transaction = tran
            ' Only the bill serial number is a bound parameter; the Integer count is written
            ' straight into the SQL text, so a printcount of 3 yields "BMN_PRINTCOPY = 3".
            msSQL = "     update billmast set BMN_PRINTCOPY =  " & printcount & "  where bmc_slno = ? "
            dbCommand.CommandText = msSQL
            ' Appending "" turns a Nothing serial number into an empty string, so the placeholder
            ' never receives a null reference.
            dbCommand.Parameters.AddWithValue("?", bmcslno & "")
            dbCommand.ExecuteNonQuery()
            tran.Commit()
            ' True comes back whenever the statement runs, even if no billmast row matched,
            ' because the affected-row count is not checked.
            Return True
        Catch ex As Exception
            ' tran is still Nothing if the connection failed to open, so the rollback is guarded.
            If tran IsNot Nothing Then tran.Rollback()
            _AppSettings.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            dbCommand.Dispose()
            dbConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the bill's print-copy count, where a stored null reads as 1 and 0 means the bill was
    ''' not found or the query failed.
    ''' </summary>
    Public Function GetPrintCount(ByVal bmcslno As String) As Integer
        'MasterDAL -- Is a function used to get print count
        Dim _AppSettings As New AppSettings()
        Dim msSQL As String = ""
        Dim dbConnection As New OleDbConnection
        Dim dbCommand As New OleDbCommand
        Dim lobjClsFun As New ClassDbFunctions
        ' The Integer 0 is implicitly converted, so printcnt starts as the string "0".
        Dim printcnt As String = 0
        Try

            dbConnection.ConnectionString = _AppSettings.GetConnectionString
            dbConnection.Open()
            dbCommand.Connection = dbConnection
            ' NVL maps a null BMN_PRINTCOPY to 1, so a bill that has never had a count written
            ' still reads as 1.
            msSQL = "select NVL(BMN_PRINTCOPY,1) BMN_PRINTCOPY from billmast where bmc_slno=?  "
            dbCommand.CommandText = msSQL
            dbCommand.Parameters.AddWithValue("?", bmcslno & "")
            ' When no row matches, ExecuteScalar gives Nothing and the concatenation yields "", so
            ' CInt throws and the catch block returns 0.
            printcnt = dbCommand.ExecuteScalar & ""
            Return CInt(printcnt)
        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return 0
        Finally
            dbCommand.Dispose()
            dbConnection.Dispose()
        End Try
    End Function


    ''' <summary>
    ''' Returns one row per bill line that still has quantity left after refunds, with bill header,
    ''' patient, doctor, department, counter and user details repeated on every row.
    ''' </summary>
    Public Function GetNewBillData(ByVal BmcSlNo As String) As DataTable
        'Info: Get the data of bill mast to Bind in EditDGbillinfo
        Dim _AppSettings As New AppSettings
        Dim dbConnection As New OleDbConnection
        Dim dbCommand As New OleDbCommand
        Dim lodtset As New DataTable
        Dim msSQL As String = ""
        Try
            dbConnection.ConnectionString = _AppSettings.GetConnectionString
            dbConnection.Open()
            dbCommand.Connection = dbConnection
            msSQL = msSQL & "SELECT billmast.BM_NO, "
            msSQL = msSQL & "  billmast.bmd_date, "
            msSQL = msSQL & "  billmast.BMC_CACR, "
            ' billdate is a display string: two-digit day, abbreviated month, four-digit year and
            ' 12-hour time with an am/pm marker.
            msSQL = msSQL & "  TO_CHAR(billmast.bmd_date,'dd-Mon-yyyy HH12:MI pm')billdate, "
            ' f_con_ptno is a database function applied to the patient number; its output format
            ' is defined in the database.
            msSQL = msSQL & "  f_con_ptno(billmast.PT_NO)PT_NO, "
            msSQL = msSQL & "  initcap(salutation.sac_alias) "
            msSQL = msSQL & "  ||' ' "
            msSQL = msSQL & "  ||initcap(billmast.PTC_NAME)PTC_NAME, "
            msSQL = msSQL & "  billmast.PTN_YEARAGE, "
            msSQL = msSQL & "  billmast.PTN_MONTHAGE, "
            msSQL = msSQL & "  billmast.PTN_DAYAGE, "
            msSQL = msSQL & "  billmast.PTC_SEX, "
            msSQL = msSQL & "  initcap(PDC_DESC) PDC_DESC, "
            ' Net quantity is the ordered quantity less any refunded quantity, with a null refund
            ' treated as 0; for example, 5 ordered with 2 refunded gives 3.
            msSQL = msSQL & "  (PDN_QTY - NVL(bdn_refund,0))PDN_QTY, "
            msSQL = msSQL & "  billdetl.PDN_RATE, "
            ' Line amount is net quantity times rate; with 3 left at a rate of 100 this is 300.
            msSQL = msSQL & "  ((PDN_QTY - NVL(bdn_refund,0)) * billdetl.PDN_RATE) BDN_AMOUNT, "
            ' Line discount applies the bill-level percentage to the net line amount; with 300 and
            ' a bmn_disper of 10 it is 300 * 10 / 100 = 30.
            msSQL = msSQL & "  ((PDN_QTY - NVL(bdn_refund,0)) * billdetl.PDN_RATE * bmn_disper / 100) BMN_DISAMT, "
            msSQL = msSQL & "  BILLMAST.DO_CODE , "
            msSQL = msSQL & "  BILLMAST.BD_NO , "
            msSQL = msSQL & "  BILLMAST.US_CODE, "
            ' The bed number is shown only for bills carrying an ip_no; when ip_no is null, DECODE
            ' returns an empty value even if a bed row joined.
            msSQL = msSQL & "  DECODE(NVL(billmast.ip_no,'N'),'N','',bed.bdc_no) bdc_no, "
            msSQL = msSQL & "  billmast.ip_no, "
            msSQL = msSQL & "  billdetl.rpn_copaymentper , "
            msSQL = msSQL & "  billdetl.RPN_COPAYMENT, "
            msSQL = msSQL & "  billdetl.RPC_SCHEME, "
            msSQL = msSQL & "  billmast.RPN_TOTCOPAYMENT, "
            msSQL = msSQL & "  billmast.RPN_PTPAYABLE, "
            msSQL = msSQL & "  billmast.BMN_ADVAMOUNT, "
            msSQL = msSQL & "  billmast.BMN_NETAMT, "
            msSQL = msSQL & "  BMN_GROAMT, "
            msSQL = msSQL & "  cu_code, "
            msSQL = msSQL & "  initcap(DOC_NAME)doc_name, "
            msSQL = msSQL & "  initcap(department.dpc_desc)dpc_desc,initcap(department.DPC_ALIAS)DPC_ALIAS, "
            msSQL = msSQL & "  initcap(users.usc_name)usc_name, "
            msSQL = msSQL & "  initcap(billcounter.bcc_desc)bcc_Desc, "
            msSQL = msSQL & "  initcap(blcounter.cnc_desc)cnc_desc, "
            msSQL = msSQL & "  initcap(pattype.ptc_desc)ptc_desc, "
            msSQL = msSQL & "  BMC_MOBILENO, "
            msSQL = msSQL & "  BMC_LOADD2, "
            msSQL = msSQL & "  BMC_LOADD1 "
            msSQL = msSQL & "FROM billmast, "
            msSQL = msSQL & "  billdetl, "
            msSQL = msSQL & "  salutation, "
            msSQL = msSQL & "  bed, "
            msSQL = msSQL & "  doctor, "
            msSQL = msSQL & "  prodescription, "
            msSQL = msSQL & "  speciality, "
            msSQL = msSQL & "  department, "
            msSQL = msSQL & "  users, "
            msSQL = msSQL & "  billcounter, "
            msSQL = msSQL & "  blcounter, "
            msSQL = msSQL & "  pattype "
            ' The joins use the comma-style FROM list with conditions in WHERE, so an inner join
            ' applies wherever no (+) marker appears.
            msSQL = msSQL & "WHERE billmast.bmc_slno         =billdetl.bmc_slno "
            msSQL = msSQL & "AND billmast.sa_code            =salutation.sa_code "
            ' Department is reached through the bill's doctor, then the doctor's speciality, then
            ' the speciality's department; a bill whose doctor lacks a speciality or department
            ' link returns no rows.
            msSQL = msSQL & "AND doctor.SP_CODE              =speciality.SP_CODE "
            msSQL = msSQL & "AND billcounter.OU_CODE         =billmast.OU_CODE "
            msSQL = msSQL & "AND users.US_CODE               =billmast.US_CODE "
            ' The (+) makes bed an outer join, so bills with no matching bed code are still
            ' returned.
            msSQL = msSQL & "AND bed.bd_code(+)              = BILLMAST.BD_NO "
            msSQL = msSQL & "AND blcounter.CN_CODE           =BILLMAST.CN_CODE "
            msSQL = msSQL & "AND speciality.DP_CODE          =department.DP_CODE "
            msSQL = msSQL & "AND billmast.do_code            =doctor.do_code "
            msSQL = msSQL & "AND billmast.bmc_ptcode         = pattype.pt_code "
            msSQL = msSQL & "AND billdetl.pd_code            = prodescription.pd_code "
            ' This is the only bound parameter; everything else in the statement is fixed text.
            msSQL = msSQL & "AND billmast.bmc_slno           = ? "
            ' Lines whose whole quantity has been refunded are left out, so a fully refunded bill
            ' returns an empty table.
            msSQL = msSQL & "AND PDN_QTY - NVL(bdn_refund,0) > 0"
            dbCommand.CommandText = msSQL
            dbCommand.Parameters.AddWithValue("?", BmcSlNo & "")
            lodtset.Clear()
            Using dr As OleDbDataReader = dbCommand.ExecuteReader
                lodtset.Load(dr)
            End Using
            ' The connection is closed once the reader has been read into the table; Finally then
            ' disposes it again, which is harmless.
            dbConnection.Close()
            Return lodtset
        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Unlike the other methods here, a failure is rethrown wrapped around the original
            ' exception, so callers must catch it rather than test for Nothing.
            Throw New Exception("Failed ", ex)
        Finally
            dbCommand.Dispose()
            dbConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the text result of the database function Available_discount for the patient number;
    ''' "" means the function returned null, and Nothing means the call failed.
    ''' </summary>
    Public Function GetAvailablePatientAvailableDiscount(ByVal Pt_No As String) As String
        Dim _AppSettings As New AppSettings()
        Dim msSQL As String = ""
        Dim dbConnection As New OleDbConnection
        Dim dbCommand As New OleDbCommand
        Dim lobjClsFun As New ClassDbFunctions
        Dim Ptdiscount As String = ""
        Try

            dbConnection.ConnectionString = _AppSettings.GetConnectionString
            dbConnection.Open()
            dbCommand.Connection = dbConnection
            msSQL = "SELECT Available_discount(?) FROM DUAL"
            dbCommand.CommandText = msSQL
            dbCommand.Parameters.AddWithValue("?", Pt_No & "")
            ' Concatenating "" converts a DBNull or Nothing scalar into an empty string, which is
            ' how the null result and the error result stay distinguishable.
            Ptdiscount = dbCommand.ExecuteScalar & ""
            Return Ptdiscount
        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            dbCommand.Dispose()
            dbConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Runs the database function PTWISE_DISCCHECK with the patient number, the previous and
    ''' current discounts, and today's date, and returns its result as text, or Nothing on error.
    ''' </summary>
    Public Function GetPTWiseDiscCheck(ByVal p_patno As String, ByVal p_prevdisc As Decimal, ByVal p_curdisc As Decimal) As String
        Dim _AppSettings As New AppSettings()
        Dim msSQL As String = ""
        Dim dbConnection As New OleDbConnection
        Dim dbCommand As New OleDbCommand
        Dim lobjClsFun As New ClassDbFunctions
        Dim OldNetAmtdis As String = ""
        Try

            dbConnection.ConnectionString = _AppSettings.GetConnectionString
            dbConnection.Open()
            dbCommand.Connection = dbConnection
            ' Invariant-culture formatting always writes a dot as the decimal separator, so 12.5
            ' becomes "12.5" rather than "12,5", which would split into two SQL arguments. The
            ' date comes from the web server's clock, written as dd/MM/yyyy and parsed with the
            ' same mask.
            msSQL = "SELECT PTWISE_DISCCHECK(?," & p_prevdisc.ToString(CultureInfo.InvariantCulture) & "," & p_curdisc.ToString(CultureInfo.InvariantCulture) & ", to_date('" & DateTime.Now.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & "','dd/MM/yyyy')) FROM DUAL"
            dbCommand.CommandText = msSQL
            ' The patient number binds to the only "?" in the text; the two discounts and the date
            ' are already literals in the SQL.
            dbCommand.Parameters.AddWithValue("?", p_patno & "")
            OldNetAmtdis = dbCommand.ExecuteScalar & ""
            Return OldNetAmtdis
        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            dbCommand.Dispose()
            dbConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Same pattern as GetPTWiseDiscCheck, but calls DISC_CHECK with a caller-supplied transaction
    ''' date instead of the current date.
    ''' </summary>
    Public Function GetDiscCheck(ByVal p_patno As String, ByVal p_prevdisc As Decimal, ByVal p_curdisc As Decimal, ByVal p_transdt As Date) As String
        Dim _AppSettings As New AppSettings()
        Dim msSQL As String = ""
        Dim dbConnection As New OleDbConnection
        Dim dbCommand As New OleDbCommand
        Dim lobjClsFun As New ClassDbFunctions
        Dim DiscStr As String = ""
        Try

            dbConnection.ConnectionString = _AppSettings.GetConnectionString
            dbConnection.Open()
            dbCommand.Connection = dbConnection
            ' The .NET mask "HH:mm:ss" is 24-hour, matching Oracle's "hh24:mi:ss"; trunc then
            ' drops the time, so the function always receives midnight of the transaction day.
            msSQL = "SELECT DISC_CHECK(?," & p_prevdisc.ToString(CultureInfo.InvariantCulture) & "," & p_curdisc.ToString(CultureInfo.InvariantCulture) & ", trunc(TO_DATE('" & p_transdt.ToString("dd/MM/yyyy HH:mm:ss", CultureInfo.InvariantCulture) & "', 'dd/MM/yyyy hh24:mi:ss'))) FROM DUAL"
            dbCommand.CommandText = msSQL
            dbCommand.Parameters.AddWithValue("?", p_patno & "")
            DiscStr = dbCommand.ExecuteScalar & ""
            Return DiscStr
        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            dbCommand.Dispose()
            dbConnection.Dispose()
        End Try
    End Function


    ''' <summary>
    ''' Totals the discount amounts on a bill's lines for one mh_code, skipping cancelled lines, and
    ''' returns the total as text.
    ''' </summary>
    Public Function GetTotPrevDiscAmt(ByVal bmcslno As String, ByVal mhcode As String) As String
        'MasterDAL -- Is a function used to  get total Prev Disc Amount of the bill code for print
        Dim _AppSettings As New AppSettings()
        Dim msSQL As String = ""
        Dim dbConnection As New OleDbConnection
        Dim dbCommand As New OleDbCommand
        Dim lobjClsFun As New ClassDbFunctions
        Dim totprevdisc As String = ""
        Try

            dbConnection.ConnectionString = _AppSettings.GetConnectionString
            dbConnection.Open()
            dbCommand.Connection = dbConnection

            ' A null bmc_cancel counts as not cancelled. When no lines match, SUM is null and NVL
            ' returns '0', so a bill with no lines yields "0" rather than "".
            msSQL = "select nvl(sum(BMN_DISAMT),'0')BMN_DISAMT from billdetl where bmc_slno=? and mh_code=? and  nvl(bmc_cancel,'N')<>'C' " & " "

            dbCommand.CommandText = msSQL
            ' The parameters bind by position, so bmcslno must be added before mhcode to match the
            ' order of the placeholders.
            dbCommand.Parameters.AddWithValue("?", bmcslno & "")
            dbCommand.Parameters.AddWithValue("?", mhcode & "")
            totprevdisc = dbCommand.ExecuteScalar & ""
            Return totprevdisc
        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            dbCommand.Dispose()
            dbConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Same total as GetTotPrevDiscAmt, but over refund lines in REFUNDBILLDETL, using the refund
    ''' discount column and the refund cancel flag.
    ''' </summary>
    Public Function GetTotPrevDiscAmtOfBillRefund(ByVal bmcslno As String, ByVal mhcode As String) As String
        'MasterDAL -- Is a function used to  get total Prev Disc Amount of the bill code for print
        Dim _AppSettings As New AppSettings()
        Dim msSQL As String = ""
        Dim dbConnection As New OleDbConnection
        Dim dbCommand As New OleDbCommand
        Dim lobjClsFun As New ClassDbFunctions
        Dim totprevdisc As String = ""
        Try

            dbConnection.ConnectionString = _AppSettings.GetConnectionString
            dbConnection.Open()
            dbCommand.Connection = dbConnection

            ' As with the bill version, a null rfc_cancel counts as live, and no matching refund
            ' lines gives "0".
            msSQL = "select nvl(sum(RFN_DISAMT),'0')RFN_DISAMT from REFUNDBILLDETL where bmc_slno=? and mh_code=? and nvl(rfc_cancel,'N')<>'C' " & " "

            dbCommand.CommandText = msSQL
            dbCommand.Parameters.AddWithValue("?", bmcslno & "")
            dbCommand.Parameters.AddWithValue("?", mhcode & "")
            totprevdisc = dbCommand.ExecuteScalar & ""
            Return totprevdisc
        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            dbCommand.Dispose()
            dbConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Getting the procedure rate and discount amount for the scheme.
    ''' </summary>
    ''' <returns>datatable</returns>
    Public Function GetIPProcRate(ByVal rccode As String, ByVal pdcode As String, ByVal mhcode As String) As DataTable
        ' Returns every PRDESCDETL row matching the rate code, procedure code and mh code, with
        ' null amounts shown as 0. No match gives an empty table, while an error gives Nothing, so
        ' callers must check for both.
        Dim lodat As New DataTable
        Dim _AppSettings As New AppSettings()
        Dim selprodes As String = ""
        Dim dbConnection As New OleDbConnection
        Dim dbCommand As New OleDbCommand
        Dim lobjClsFun As New ClassDbFunctions
        Try
            dbConnection.ConnectionString = _AppSettings.GetConnectionString
            dbConnection.Open()
            dbCommand.Connection = dbConnection
            selprodes = "   select nvl(pdn_amount,'0')pdn_amount,nvl(PDN_DISCAMOUNT,0)PDN_DISCAMOUNT    "
            selprodes = selprodes & "  from   PRDESCDETL      "
            selprodes = selprodes & "  WHERE     rc_Code= ?  and      "
            selprodes = selprodes & "   pd_Code= ? and      "
            selprodes = selprodes & "   PDC_MHCODE= ?  "
            dbCommand.CommandText = selprodes
            ' The order of the Add calls follows the placeholders rc_Code, pd_Code, PDC_MHCODE,
            ' which is also the order of the method's arguments.
            dbCommand.Parameters.AddWithValue("?", rccode & "")
            dbCommand.Parameters.AddWithValue("?", pdcode & "")
            dbCommand.Parameters.AddWithValue("?", mhcode & "")
            Using dr As OleDbDataReader = dbCommand.ExecuteReader
                lodat.Load(dr)
            End Using
            dbConnection.Close()
            Return lodat
        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            dbCommand.Dispose()
            dbConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Getting the package details for the schemes.
    ''' </summary>
    ''' <returns>datatable</returns>
    Public Function GetPackageSchemeDetails(ByVal rccode As String, ByVal pdcode As String, ByVal sccode As String, ByVal paymentMode As String, ByVal pkcode As String) As DataTable
        ' Returns active package detail rows for one rate code, scheme, procedure and package. The
        ' columns differ by payment mode: only the non-"I" query includes PKN_TOTALRATE.
        Dim lodat As New DataTable
        Dim _AppSettings As New AppSettings()
        Dim selprodes As String = ""
        Dim dbConnection As New OleDbConnection
        Dim dbCommand As New OleDbCommand
        Dim lobjClsFun As New ClassDbFunctions
        Try
            dbConnection.ConnectionString = _AppSettings.GetConnectionString
            dbConnection.Open()
            dbCommand.Connection = dbConnection
            ' The comparison is exact and case-sensitive, so only "I" selects the IP package
            ' table; any other value, including Nothing, uses PACKAGEDETAIL_SCHEME.
            If paymentMode = "I" Then
                selprodes = "  select nvl(PACKAGEDETAIL_SCHEME_IP.PK_CODE,' ')PK_CODE,nvl(SC_CODE,' ')SC_CODE,nvl(PD_CODE,' ')PD_CODE, "
                selprodes = selprodes & "nvl(PKN_QTY,'0')PKN_QTY,nvl(PKN_RATE,'0')PKN_RATE,PACKAGEMASTER.PKC_DESC ,PACKAGEMASTER.PKC_STATUS "
                ' The (+) makes PACKAGEMASTER outer-joined, but the PKC_STATUS='Y' condition in
                ' WHERE still removes any detail row without an active master row.
                selprodes = selprodes & "from PACKAGEDETAIL_SCHEME_IP,PACKAGEMASTER where PACKAGEDETAIL_SCHEME_IP.PK_CODE= PACKAGEMASTER.PK_CODE(+)  "
                selprodes = selprodes & " and PACKAGEDETAIL_SCHEME_IP.rc_Code= ?" & _
                " and sc_code=?" & _
                " and pd_code=?" & _
                " and PACKAGEMASTER.PKC_STATUS='Y' "
                selprodes = selprodes & " and PACKAGEDETAIL_SCHEME_IP.PK_CODE=? "
            Else
                selprodes = "  select nvl(PACKAGEDETAIL_SCHEME.PK_CODE,' ')PK_CODE,nvl(SC_CODE,' ')SC_CODE,nvl(PD_CODE,' ')PD_CODE, "
                selprodes = selprodes & "nvl(PKN_QTY,'0')PKN_QTY,nvl(PKN_RATE,'0')PKN_RATE, nvl(PKN_TOTALRATE,'0')PKN_TOTALRATE, "
                selprodes = selprodes & "PACKAGEMASTER.PKC_DESC ,PACKAGEMASTER.PKC_STATUS  from PACKAGEDETAIL_SCHEME,PACKAGEMASTER "
                ' In this branch rc_Code is unqualified, unlike the IP branch; the placeholder
                ' order (rate code, scheme, procedure, package) is the same in both.
                selprodes = selprodes & "where  PACKAGEDETAIL_SCHEME.PK_CODE= PACKAGEMASTER.PK_CODE(+) and rc_Code= ? "
                selprodes = selprodes & "and sc_code=?" & _
                     " and pd_code=?" & _
                     " and PACKAGEMASTER.PKC_STATUS='Y' and PACKAGEDETAIL_SCHEME.PK_CODE=? "
            End If

            dbCommand.CommandText = selprodes
            ' The parameters bind by position in placeholder order (rccode, sccode, pdcode,
            ' pkcode), which differs from the method's argument order; swapping these calls would
            ' match the wrong columns.
            dbCommand.Parameters.AddWithValue("?", rccode & "")
            dbCommand.Parameters.AddWithValue("?", sccode & "")
            dbCommand.Parameters.AddWithValue("?", pdcode & "")
            dbCommand.Parameters.AddWithValue("?", pkcode & "")
            Using dr As OleDbDataReader = dbCommand.ExecuteReader
                lodat.Load(dr)
            End Using
            dbConnection.Close()
            Return lodat
        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            dbCommand.Dispose()
            dbConnection.Dispose()
        End Try
    End Function


End Class
