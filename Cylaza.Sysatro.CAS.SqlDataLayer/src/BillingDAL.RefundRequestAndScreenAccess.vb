' Reads billing, refund-request, scan-result and screen-lock records for the BillingDAL class
' through OLE DB, using Oracle SQL (NVL, TO_DATE, DUAL). Every method works on its own: it opens a
' fresh connection from AppSettings.GetConnectionString, binds positional "?" parameters, runs one
' query and returns either the first column of the first row as a String or the full result as a
' DataTable. Nothing is shared between calls except the session value "HoCode", which GetAdmitIpNo
' and GetVisitBasedCreditStatus read. On any exception a method logs the failure and returns
' Nothing, so callers cannot tell a failed query from a missing row by the return value alone.
Imports System.IO
Imports System.Data.SqlClient
Imports System.Web
Imports Cylaza.Sysatro.CAS.Core

Partial Public Class BillingDAL

    ''' <summary>
    ''' Returns the SCAN_ENTERED flag of the SCANRESULT row for a bill serial, procedure code and
    ''' count, with NULL mapped to 'N'. If no row matches, ExecuteScalar yields Nothing and that is
    ''' what the caller receives.
    ''' </summary>
    Public Function CheckScanEnteredStatus(ByVal bmcslno As String, ByVal pdcode As String, ByVal bmcCnt As String) As String
        Dim strSql As String = ""
        Dim dt As New DataTable
        Dim appSett As New AppSettings
        Dim dbCon As New OleDb.OleDbConnection
        Dim Com As New OleDb.OleDbCommand
        Dim ocn As New ClassDbFunctions
        Try
            ' Each call opens its own connection, and the Finally block disposes it, so no
            ' connection or transaction carries over to the next method.
            dbCon.ConnectionString = appSett.GetConnectionString
            dbCon.Open()
            Com.Connection = dbCon
            Dim isScanEntered As String = ""
            ' NVL means a matching row with an empty flag comes back as 'N', not DBNull. The
            ' String conversion of the ExecuteScalar result therefore only has to handle real
            ' values or the no-row case.
            strSql = " SELECT NVL(SCAN_ENTERED,'N') SCAN_ENTERED "
            strSql += " FROM SCANRESULT  "
            strSql = strSql + " WHERE BMC_SLNO = ? "
            strSql = strSql + "  and pd_code=? "
            strSql = strSql + "   AND BMC_CNT = ?  "
            Com.CommandText = strSql
            ' OLE DB binds "?" markers by position, not by name, so these three AddWithValue calls
            ' must stay in the same order as BMC_SLNO, pd_code and BMC_CNT in the SQL. A null
            ' argument is sent as an empty string instead of being left unbound.
            Com.Parameters.AddWithValue("?", If(bmcslno, ""))
            Com.Parameters.AddWithValue("?", If(pdcode, ""))
            Com.Parameters.AddWithValue("?", If(bmcCnt, ""))
            isScanEntered = Com.ExecuteScalar
            Return isScanEntered
        Catch ex As Exception
            ' This logging line reads HttpContext.Current.Request.RawUrl, so the method expects to
            ' run inside a web request. The log text holds the declaring type, the method name,
            ' the exception message and the requested URL.
            appSett.SaveTextToFile("Method : " & (System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name) & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            ' Disposal sits in Finally so it happens whether the Try returned a value or the Catch
            ' returned Nothing.
            Com.Dispose()
            dbCon.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Reads the BCC_REFUNDREQUEST_REQ flag from BILLCOUNTER for the given OU code, with NULL
    ''' mapped to 'N'. If the code has no BILLCOUNTER row, the result is Nothing instead of 'N'.
    ''' </summary>
    Public Function RefundRequestStatus(ByVal oucode As String) As String
        Dim strSql As String = ""
        Dim dt As New DataTable
        Dim appSett As New AppSettings
        Dim dbCon As New OleDb.OleDbConnection
        Dim Com As New OleDb.OleDbCommand
        Dim ocn As New ClassDbFunctions
        Try
            dbCon.ConnectionString = appSett.GetConnectionString
            dbCon.Open()
            Com.Connection = dbCon
            Dim isScanEntered As String = ""
            strSql = " SELECT NVL(BCC_REFUNDREQUEST_REQ,'N')  FROM BILLCOUNTER WHERE OU_CODE = ? "
            Com.CommandText = strSql
            Com.Parameters.AddWithValue("?", If(oucode, ""))
            isScanEntered = Com.ExecuteScalar
            Return isScanEntered
        Catch ex As Exception
            appSett.SaveTextToFile("Method : " & (System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name) & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            Com.Dispose()
            dbCon.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Counts refund requests in REFUNDREQMAST that are still open for a module serial and hospital
    ''' code. ReqType defaults to "BIL", so callers that leave it out only count bill-type requests.
    ''' </summary>
    Public Function RefundRequestCount(ByVal bmcslno As String, ByVal mhcode As String, Optional ByVal ReqType As String = "BIL") As String
        Dim strSql As String = ""
        Dim dt As New DataTable
        Dim appSett As New AppSettings
        Dim dbCon As New OleDb.OleDbConnection
        Dim Com As New OleDb.OleDbCommand
        Dim ocn As New ClassDbFunctions
        Try
            dbCon.ConnectionString = appSett.GetConnectionString
            dbCon.Open()
            Com.Connection = dbCon
            Dim isScanEntered As String = ""
            ' A request counts as open only if neither RFC_CANCEL nor RFC_CLOSE is set; NVL treats
            ' NULL as 'N' for both. For example, a bill with one cancelled and one pending request
            ' returns "1".
            strSql = " SELECT COUNT(*)  FROM REFUNDREQMAST WHERE RFC_MODULESLNO = ? AND MH_CODE = ? and nvl(RFC_CANCEL,'N') = 'N' AND nvl(RFC_CLOSE,'N') = 'N'  "
            strSql = strSql & " AND RFC_TYPE = ? "
            Com.CommandText = strSql
            Com.Parameters.AddWithValue("?", If(bmcslno, ""))
            Com.Parameters.AddWithValue("?", If(mhcode, ""))
            Com.Parameters.AddWithValue("?", If(ReqType, ""))
            ' COUNT(*) always produces exactly one row, so for valid input the result is a numeric
            ' string such as "0", never Nothing. Nothing here means the query failed.
            isScanEntered = Com.ExecuteScalar
            Return isScanEntered
        Catch ex As Exception
            appSett.SaveTextToFile("Method : " & (System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name) & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            Com.Dispose()
            dbCon.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Loads the lock-log rows from transblcklog for module 'BL' and screen 'BLED' on one record
    ''' key. It returns the machine, OS user and TRC_EDUSCODE columns of every matching row, and the
    ''' table may be empty.
    ''' </summary>
    Public Function GetMachineDetails(ByVal bmcslno As String) As DataTable
        Dim strSql As String = ""
        Dim dt As New DataTable
        Dim appSett As New AppSettings
        Dim dbCon As New OleDb.OleDbConnection
        Dim Com As New OleDb.OleDbCommand
        Dim ocn As New ClassDbFunctions
        Try
            dbCon.ConnectionString = appSett.GetConnectionString
            dbCon.Open()
            Com.Connection = dbCon
            strSql = " select trc_MACHINE,trc_OSUSER,trc_EDUSCODE "
            strSql = strSql + "from transblcklog where trc_module='BL' and trc_screen='BLED' and trc_pkslno =? "
            Com.CommandText = strSql
            Com.Parameters.AddWithValue("?", If(bmcslno, ""))
            ' DataTable.Load reads every row before the Using block closes the reader, so the
            ' returned table stays usable after the connection is disposed.
            Using dR As OleDb.OleDbDataReader = Com.ExecuteReader
                dt.Load(dR)
            End Using
            Return dt
        Catch ex As Exception
            appSett.SaveTextToFile("Method : " & (System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name) & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            Com.Dispose()
            dbCon.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Looks up the usc_name for a user code. A TRC_EDUSCODE value from GetMachineDetails can be
    ''' passed here to show who holds a screen.
    ''' </summary>
    Public Function GetScreenAccessedUserDetails(ByVal uscode As String) As String
        Dim strSql As String = ""
        Dim dt As New DataTable
        Dim appSett As New AppSettings
        Dim dbCon As New OleDb.OleDbConnection
        Dim Com As New OleDb.OleDbCommand
        Dim ocn As New ClassDbFunctions
        Try
            dbCon.ConnectionString = appSett.GetConnectionString
            dbCon.Open()
            Com.Connection = dbCon
            Dim usName As String = ""
            strSql = " select usc_name from users where us_code=? "
            Com.CommandText = strSql
            Com.Parameters.AddWithValue("?", If(uscode, ""))
            ' An unknown user code gives no row, so usName is Nothing rather than an empty string.
            usName = Com.ExecuteScalar
            Return usName
        Catch ex As Exception
            appSett.SaveTextToFile("Method : " & (System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name) & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            Com.Dispose()
            dbCon.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Counts transblcklog entries for module 'BL' on screen 'RFGN' for one record key, as a
    ''' numeric string. The screen code differs from the 'BLED' rows that GetMachineDetails reads,
    ''' so the two methods look at different lock entries.
    ''' </summary>
    Public Function GetScreenBolckCount(ByVal bmcslno As String) As String
        Dim strSql As String = ""
        Dim dt As New DataTable
        Dim appSett As New AppSettings
        Dim dbCon As New OleDb.OleDbConnection
        Dim Com As New OleDb.OleDbCommand
        Dim ocn As New ClassDbFunctions
        Try
            dbCon.ConnectionString = appSett.GetConnectionString
            dbCon.Open()
            Com.Connection = dbCon
            Dim blckCount As String = ""
            strSql = " select count(trc_module) from transblcklog where  "
            strSql = strSql + " trc_module ='BL' and trc_screen='RFGN' and trc_pkslno=?   "
            Com.CommandText = strSql
            Com.Parameters.AddWithValue("?", If(bmcslno, ""))
            blckCount = Com.ExecuteScalar
            Return blckCount
        Catch ex As Exception
            appSett.SaveTextToFile("Method : " & (System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name) & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            Com.Dispose()
            dbCon.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Calls the database function find_admit_ipno with the patient number and the session's
    ''' "HoCode", and returns its result. A DBNull result becomes an empty string.
    ''' </summary>
    Public Function GetAdmitIpNo(ByVal ptno As String) As String
        Dim appSett As New AppSettings
        Dim dbCon As OleDb.OleDbConnection
        Dim Com As New OleDb.OleDbCommand
        dbCon = New OleDb.OleDbConnection
        Dim ipno As String
        Dim SqlQry As String = ""
        Try
            dbCon.ConnectionString = appSett.GetConnectionString
            dbCon.Open()
            Com.Connection = dbCon
            ' Selecting the function from DUAL returns its value as a one-row, one-column result,
            ' which ExecuteScalar can read directly.
            SqlQry = " select find_admit_ipno(?,?) from dual "
            Com.CommandText = SqlQry
            Com.Parameters.AddWithValue("?", If(ptno, ""))
            ' The second argument comes from session state, not from a parameter. If "HoCode" is
            ' missing, CStr gives Nothing and the If turns it into an empty string.
            Com.Parameters.AddWithValue("?", If(CStr(HttpContext.Current.Session("HoCode")), ""))
            ' IIf evaluates both of its branch expressions before choosing one, so the scalar
            ' query runs during this statement whichever branch is taken. The Not IsDBNull test
            ' then picks between the function's value and "".
            ipno = IIf(Not IsDBNull(Com.ExecuteScalar), Com.ExecuteScalar, "")
            Return ipno
        Catch ex As Exception
            appSett.SaveTextToFile("Method : " & (System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name) & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            Com.Dispose()
            dbCon.Dispose()
        End Try
    End Function


    ''' <summary>
    ''' Returns the highest vsc_slno in VISITKEY for one patient and hospital code on the calendar
    ''' day of bmddate. The time part of bmddate is ignored.
    ''' </summary>
    Public Function GetVisitSlNo(ByVal bmddate As Date, ByVal ptno As String, ByVal mhcode As String) As String
        Dim strSql As String = ""
        Dim dt As New DataTable
        Dim appSett As New AppSettings
        Dim dbCon As New OleDb.OleDbConnection
        Dim Com As New OleDb.OleDbCommand
        Dim ocn As New ClassDbFunctions
        Dim vscSlNo As String = ""
        Try
            dbCon.ConnectionString = appSett.GetConnectionString
            dbCon.Open()
            Com.Connection = dbCon
            strSql = "     select max(vsc_slno)  from VISITKEY "
            ' The day window is built as text. InvariantCulture with "dd/MM/yyyy" makes the string
            ' match the TO_DATE mask whatever the server culture is: day 5 of month 3 becomes
            ' "05/03/" plus the year, and the window runs from 00:00:00 to 23:59:59 of that day.
            strSql = strSql + "  where VISITKEY.VSD_DATE  between TO_DATE('" + bmddate.ToString("dd/MM/yyyy", _
                     System.Globalization.CultureInfo.InvariantCulture) + " 00:00:00', 'dd/MM/yyyy hh24:mi:ss')    "
            strSql = strSql + " and TO_DATE('" + bmddate.ToString("dd/MM/yyyy", _
                  System.Globalization.CultureInfo.InvariantCulture) + " 23:59:59', 'dd/MM/yyyy hh24:mi:ss')  "
            ' Only pt_no and vsc_mhcode are bound as parameters, because the dates are already
            ' part of the SQL text. These two "?" markers are bound in that order.
            strSql = strSql + " and VISITKEY.pt_no=?  and vsc_mhcode=? "
            Com.CommandText = strSql
            Com.Parameters.AddWithValue("?", If(ptno, ""))
            Com.Parameters.AddWithValue("?", If(mhcode, ""))
            ' MAX returns one row even when no visit matches, and its value is then NULL.
            ' Converting that DBNull to String raises an exception, which the Catch logs before
            ' returning Nothing.
            vscSlNo = Com.ExecuteScalar
            Return vscSlNo
        Catch ex As Exception
            appSett.SaveTextToFile("Method : " & (System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name) & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            Com.Dispose()
            dbCon.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Reads VSD_BILLGENERATED, with NULL mapped to 'N', for one visit. The visit is picked by the
    ''' same single-day window as GetVisitSlNo, plus patient, visit serial and hospital code.
    ''' Passing the serial that GetVisitSlNo returns gives the bill flag of that day's latest visit.
    ''' </summary>
    Public Function GetBillGenerated(ByVal bmddate As Date, ByVal ptno As String, ByVal vscslno As String, ByVal mhcode As String) As String
        Dim strSql As String = ""
        Dim dt As New DataTable
        Dim appSett As New AppSettings
        Dim dbCon As New OleDb.OleDbConnection
        Dim Com As New OleDb.OleDbCommand
        Dim ocn As New ClassDbFunctions
        Dim vsdbillgenerated As String = ""
        Try
            dbCon.ConnectionString = appSett.GetConnectionString
            dbCon.Open()
            Com.Connection = dbCon
            strSql = "       select nvl(VSD_BILLGENERATED,'N')  from VISITKEY "
            strSql = strSql + "where VISITKEY.VSD_DATE  between TO_DATE('" + bmddate.ToString("dd/MM/yyyy", _
                       System.Globalization.CultureInfo.InvariantCulture) + " 00:00:00', 'dd/MM/yyyy hh24:mi:ss')    "
            strSql = strSql + " and TO_DATE('" + bmddate.ToString("dd/MM/yyyy", _
                 System.Globalization.CultureInfo.InvariantCulture) + " 23:59:59', 'dd/MM/yyyy hh24:mi:ss') "
            ' The bound values must follow this order: pt_no, then vsc_slno, then vsc_mhcode,
            ' matching the AddWithValue calls below.
            strSql = strSql + "  and VISITKEY.pt_no=? and VISITKEY.vsc_slno=? and vsc_mhcode=? "
            Com.CommandText = strSql
            Com.CommandText = strSql
            Com.Parameters.AddWithValue("?", If(ptno, ""))
            Com.Parameters.AddWithValue("?", If(vscslno, ""))
            Com.Parameters.AddWithValue("?", If(mhcode, ""))
            vsdbillgenerated = Com.ExecuteScalar
            Return vsdbillgenerated
        Catch ex As Exception
            appSett.SaveTextToFile("Method : " & (System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name) & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            Com.Dispose()
            dbCon.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Reads the OPC_VISITBASEDOPCREDIT setting from VW_OPPARAM for the hospital code held in
    ''' session "HoCode", with NULL mapped to 'N'. No row for that code gives Nothing.
    ''' </summary>
    Public Function GetVisitBasedCreditStatus() As String
        Dim strSql As String = ""
        Dim dt As New DataTable
        Dim appSett As New AppSettings
        Dim dbCon As New OleDb.OleDbConnection
        Dim Com As New OleDb.OleDbCommand
        Dim ocn As New ClassDbFunctions
        Dim visitBasedCredit As String = ""
        Try
            dbCon.ConnectionString = appSett.GetConnectionString
            dbCon.Open()
            Com.Connection = dbCon
            strSql = "        select nvl(OPC_VISITBASEDOPCREDIT,'N')  "
            strSql = strSql + "                 from VW_OPPARAM where MH_CODE=?"
            Com.CommandText = strSql
            Com.Parameters.AddWithValue("?", If(CStr(HttpContext.Current.Session("HoCode")), ""))
            visitBasedCredit = Com.ExecuteScalar
            Return visitBasedCredit
        Catch ex As Exception
            appSett.SaveTextToFile("Method : " & (System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name) & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            Com.Dispose()
            dbCon.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns the refund amount of a document as a DataTable with BillType and REFUNDAMT columns.
    ''' The billtype value chooses which table is read, and cancelled rows are left out in every
    ''' branch.
    ''' </summary>
    Public Function GetProcedurerefundAmount(ByVal bmcslno As String, ByVal billtype As String, ByVal pdcode As String, ByVal mhcode As String) As DataTable
        Dim strsql As String = ""
        Dim dt As New DataTable
        Dim appsett As New AppSettings
        Dim dbCon As New OleDb.OleDbConnection
        Dim dbcmd As New OleDb.OleDbCommand
        Dim ocn As New ClassDbFunctions
        Try
            dbCon.ConnectionString = appsett.GetConnectionString
            dbCon.Open()
            dbcmd.Connection = dbCon
            ' "BIL" adds up BDN_REFUNDAMT over the BILLDETL lines of the bill. Because SUM
            ' aggregates, there is always one row, and REFUNDAMT is NULL when nothing matches.
            If billtype = "BIL" Then
                strsql = "   SELECT 'BIL' BillType,sum(BDN_REFUNDAMT) REFUNDAMT "
                strsql = strsql & "   FROM BILLDETL WHERE "
                strsql = strsql & "     BMC_CANCEL is null  "
                ' Only one value is bound to this IN list, so it filters on a single BMC_SLNO, the
                ' same as an equality test.
                strsql = strsql & "   AND BMC_SLNO in (?) "
                strsql = strsql & "   AND MH_CODE = ?"
                dbcmd.CommandText = strsql
                dbcmd.Parameters.AddWithValue("?", If(bmcslno, ""))
                dbcmd.Parameters.AddWithValue("?", If(mhcode, ""))
            ElseIf billtype = "OPR" Then
                strsql = "   SELECT 'OPR' BillType,sum(RPN_REFUND) REFUNDAMT "
                strsql = strsql & "   FROM RECEIPTDETL WHERE "
                strsql = strsql & "     RPC_CANCEL is null  "
                strsql = strsql & "   AND RPC_SLNO =? "
                strsql = strsql & "   AND MH_CODE =?"
                dbcmd.CommandText = strsql
                dbcmd.Parameters.AddWithValue("?", If(bmcslno, ""))
                dbcmd.Parameters.AddWithValue("?", If(mhcode, ""))
            ElseIf billtype = "IPA" Then
                strsql = "   SELECT 'IPA' BillType,ARN_REFUND REFUNDAMT"
                strsql = strsql & "   FROM IPADVANCE "
                strsql = strsql & "   WHERE "
                strsql = strsql & "   ARC_CANCEL is null  "
                strsql = strsql & "   AND AR_SLNO =? "
                strsql = strsql & "   AND IAC_MHCODE =?"
                dbcmd.CommandText = strsql
                dbcmd.Parameters.AddWithValue("?", If(bmcslno, ""))
                dbcmd.Parameters.AddWithValue("?", If(mhcode, ""))
            End If
            ' For a billtype other than the three above, CommandText is still empty here.
            ' ExecuteReader then throws, so the caller gets Nothing after the error is logged.
            Using dR As OleDb.OleDbDataReader = dbcmd.ExecuteReader
                dt.Load(dR)
            End Using
            dbCon.Close()
            Return dt
        Catch ex As Exception
            appsett.SaveTextToFile("Method : " & (System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name) & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            dbcmd.Dispose()
            dbCon.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns BILLMAST's net amount, outstanding collection and refund for one bill. NVL turns
    ''' NULLs into 0, so a caller can compare the three columns numerically without checking for
    ''' DBNull; an unknown bill gives an empty table.
    ''' </summary>
    Public Function GetRefundStatus(ByVal bmcslno As String) As DataTable
        Dim strSql As String = ""
        Dim dt As New DataTable
        Dim appSett As New AppSettings
        Dim dbCon As New OleDb.OleDbConnection
        Dim Com As New OleDb.OleDbCommand
        Dim ocn As New ClassDbFunctions
        Try
            dbCon.ConnectionString = appSett.GetConnectionString
            dbCon.Open()
            Com.Connection = dbCon
            strSql = " select NVL(BMN_NETAMT,0) BMN_NETAMT ,NVL(BMN_OUTCOLL,0) BMN_OUTCOLL,NVL(BMN_REFUND,0) BMN_REFUND FROM BILLMAST WHERE BMC_SLNO=? "
            Com.CommandText = strSql
            Com.Parameters.AddWithValue("?", If(bmcslno, ""))
            Using dR As OleDb.OleDbDataReader = Com.ExecuteReader
                dt.Load(dR)
            End Using
            Return dt
        Catch ex As Exception
            appSett.SaveTextToFile("Method : " & (System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name) & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            Com.Dispose()
            dbCon.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Loads the multihospital settings row for a hospital code. This includes the return-bill-type
    ''' setting and the flags for OP credit collection, partial payment, user cash shift, digital
    ''' bill, diagnostic centre, bill-print collection, lab token generation and pay-mode basis.
    ''' </summary>
    Public Function GetAssameBillType(ByVal mhcode As String) As DataTable
        Dim strSql As String = ""
        Dim dt As New DataTable
        Dim appSett As New AppSettings
        Dim dbCon As New OleDb.OleDbConnection
        Dim Com As New OleDb.OleDbCommand
        Dim ocn As New ClassDbFunctions
        Try
            dbCon.ConnectionString = appSett.GetConnectionString
            dbCon.Open()
            Com.Connection = dbCon
            ' Every flag column except MHC_RETASSAMEBILLTYPE falls back to 'N' through NVL. The
            ' aliases keep the original column names, so callers read the columns by those names.
            strSql = " select nvl(MHC_RETASSAMEBILLTYPE,'') MHC_RETASSAMEBILLTYPE,nvl(MHC_OPCREDITCOLL,'N')MHC_OPCREDITCOLL,NVL(Mhc_Blpartialpay,'N') Mhc_Blpartialpay,"
            strSql += " nvl(MHC_USERCASHSHIFT,'N') MHC_USERCASHSHIFT,nvl(MHC_DIGITALBILL,'N') MHC_DIGITALBILL,nvl(MHC_DIAGNOSTICCenter,'N') MHC_DIAGNOSTICCenter,"
            strSql += " nvl(MHC_BILLPRINTCOLLECTION,'N') MHC_BILLPRINTCOLLECTION, NVL(MHC_TOKENGENLAB,'N') MHC_TOKENGENLAB,Nvl(Mhc_Paymodebasedon,'N') Mhc_Paymodebasedon from multihospital "
            strSql = strSql + " where  mh_code=?   "
            Com.CommandText = strSql
            Com.Parameters.AddWithValue("?", If(mhcode, ""))
            Using dR As OleDb.OleDbDataReader = Com.ExecuteReader
                dt.Load(dR)
            End Using
            Return dt
        Catch ex As Exception
            appSett.SaveTextToFile("Method : " & (System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name) & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            Com.Dispose()
            dbCon.Dispose()
        End Try
    End Function

End Class
