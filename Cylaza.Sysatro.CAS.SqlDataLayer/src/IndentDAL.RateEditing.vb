' Handles rate editing and outlet settings for the indent module. The save routine writes, for
' each edited stock row, an audit entry to APPLOG and then updates that row's expiry, rates and
' tax in PHAMEDSTOCK. Read helpers return the tax list, the hospital-level decimal and log-reason
' settings, and an item's category details, and a second save stores outlet parameters. Each
' method opens its own OleDb connection from AppSettings, and both saves put all their statements
' in one transaction. Session values (UserCode, HoCode, IndentOutletCode) supply user and hospital
' scope, so every method needs a live HTTP request with session state.
Imports Cylaza.Sysatro.CAS.Core
Imports System.Data.OleDb
Imports System.Web

Partial Public Class IndentDAL
    ''' <summary>
    ''' Returns True after every item's log insert and stock update have been committed together, or
    ''' False after rolling all of them back if any statement fails. ItemCode, OutletCode and
    ''' ItemName apply to every item in the list. With an empty list, nothing is written, but the
    ''' outlet lookup still runs before the transaction commits.
    ''' </summary>
    Public Function SaveRateEditing(ByVal RateEditingList As List(Of OutletRateEditingDto), ByVal ItemCode As String, ByVal OutletCode As String, ByVal ItemName As String, Optional ByVal Reason As String = "", Optional ByVal callfrom As String = "IT")
        Dim ApplicationSettings As New AppSettings
        Dim oDataTable As New DataTable
        Dim oConnection As New OleDb.OleDbConnection
        Dim oCommand As New OleDb.OleDbCommand
        Dim oDataTableLog As New DataTable

        Dim strSQLQuery As String = ""
        Dim BeforeParam As String = ""
        Dim AfterParam As String = ""
        Dim transaction As OleDbTransaction
        Dim UsrName As String
        Dim InvDec As Object

        ' The connection is opened and the transaction begun before the Try, so a failure here
        ' reaches the caller as an exception instead of a False result.
        oConnection.ConnectionString = ApplicationSettings.GetConnectionString
        oConnection.Open()
        oCommand.Connection = oConnection
        transaction = oConnection.BeginTransaction
        oCommand.Transaction = transaction

        Try
            ' Environment.UserName and, further down, Dns.GetHostName describe the process and
            ' server running this code, not the browser client.
            UsrName = Environment.UserName
            ' The outlet description comes from the session's IndentOutletCode, not from the
            ' OutletCode parameter. It is used only to label the audit text.
            InvDec = GetOutlets(HttpContext.Current.Session("IndentOutletCode"))(0)("OUC_DESC")

            ' One command object is reused for both statements of each item. Its parameters are
            ' cleared before each statement because OleDb binds '?' placeholders by position, not
            ' by name.
            For Each Item In RateEditingList
                With Item
                    'Audit Trail
                    oCommand.Parameters.Clear()
                    ' Quoted literals are interleaved with the '?' markers, so only the markers
                    ' take parameters. Each AddWithValue must stay directly after its marker to
                    ' keep the positional order aligned.
                    strSQLQuery = " INSERT INTO APPLOG (APC_MODULE, "
                    strSQLQuery += "                    APD_DATE, "
                    strSQLQuery += "                    APC_DOCNO, "
                    strSQLQuery += "                    APC_TYPE, "
                    strSQLQuery += "                    APC_BEFORE, "
                    strSQLQuery += "                    APC_ACTION, "
                    strSQLQuery += "                    APC_AFTER, "
                    strSQLQuery += "                    PT_NO, "
                    strSQLQuery += "                    US_CODE, "
                    strSQLQuery += "                    APC_REASON, "
                    strSQLQuery += "                    apc_mhcode, "
                    strSQLQuery += "                    apc_machine, "
                    strSQLQuery += "                    apc_osuser, "
                    strSQLQuery += "                    apc_modulefrom) "
                    strSQLQuery += "     VALUES ('IT', "
                    strSQLQuery += "             SYSDATE, "
                    strSQLQuery += "             '', "
                    strSQLQuery += "             'RATE EDITING', "
                    strSQLQuery += "             ?, "
                    ' With ItemName X, outlet description Y and PrevValue 12.5, the before text is
                    ' "(X )( Y) : 12.5". The after text below has the same shape with a leading
                    ' space and CurrValue.
                    oCommand.Parameters.AddWithValue("?", "(" & ItemName & " )( " & InvDec & ") : " & .PrevValue)
                    strSQLQuery += "             'M', "
                    strSQLQuery += "             ?, "
                    oCommand.Parameters.AddWithValue("?", " ( " & ItemName & " )( " & InvDec & ") : " & .CurrValue)
                    strSQLQuery += "             '', "
                    strSQLQuery += "             ?, "
                    oCommand.Parameters.AddWithValue("?", Convert.ToString(HttpContext.Current.Session("UserCode")))
                    strSQLQuery += "             ?, "
                    ' A Nothing reason is stored as an empty string instead of failing the insert.
                    oCommand.Parameters.AddWithValue("?", If(Reason, ""))
                    strSQLQuery += "             ?, "
                    oCommand.Parameters.AddWithValue("?", Convert.ToString(HttpContext.Current.Session("HoCode")))
                    strSQLQuery += "             ?, "
                    oCommand.Parameters.AddWithValue("?", System.Net.Dns.GetHostName)
                    strSQLQuery += "             ?, "
                    oCommand.Parameters.AddWithValue("?", UsrName.Trim)
                    ' "PB" marks the entry as Pharmacy Billing, and any other value, including the
                    ' default "IT", marks it as Internal Indent. APC_MODULE stays 'IT' in both
                    ' cases.
                    If callfrom = "PB" Then
                        strSQLQuery += "             'Pharmacy Billing'  "
                    Else
                        strSQLQuery += "             'Internal Indent'  "
                    End If

                    strSQLQuery += "        )  "
                    oCommand.CommandText = strSQLQuery
                    oCommand.ExecuteNonQuery()

                    oCommand.Parameters.Clear()
                    strSQLQuery = " UPDATE PHAMEDSTOCK "
                    ' The expiry is formatted with the invariant culture and parsed by to_date
                    ' with the same dd/MM/yyyy mask, so the server's regional settings cannot swap
                    ' day and month. A day-5, month-3 expiry becomes 05/03 followed by the
                    ' four-digit year.
                    strSQLQuery &= "   SET ITD_EXPDATE = to_date('" & .ExpDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy'),"
                    strSQLQuery &= "       ITN_PRATE = ?, "
                    ' Rates are passed as strings, and the database converts them to the column
                    ' type.
                    oCommand.Parameters.AddWithValue("?", Convert.ToString(.PurRate))
                    strSQLQuery &= "       ITN_MRP = ?, "
                    oCommand.Parameters.AddWithValue("?", Convert.ToString(.Mrp))
                    strSQLQuery &= "       ITN_ORIGINALMRP = ?, "
                    oCommand.Parameters.AddWithValue("?", Convert.ToString(.OriginalMrp))
                    strSQLQuery &= "       TX_CODE = ? "
                    oCommand.Parameters.AddWithValue("?", If(.TaxCode, ""))
                    ' Item, document number, document type, serial number, session hospital code
                    ' and outlet together select a single stock batch row. The affected-row count
                    ' is not checked, so a key that matches nothing still lets the loop continue
                    ' and commit.
                    strSQLQuery &= " WHERE IT_CODE = ? "
                    oCommand.Parameters.AddWithValue("?", If(ItemCode, ""))
                    strSQLQuery &= "       AND ITC_DOCNO = ? "
                    oCommand.Parameters.AddWithValue("?", If(.ItemDocNo, ""))
                    strSQLQuery &= "       AND ITC_DOCTYPE = ? "
                    oCommand.Parameters.AddWithValue("?", Convert.ToString(.DocType))
                    strSQLQuery &= "       AND ITC_SLNO = ? "
                    oCommand.Parameters.AddWithValue("?", If(.SlNo, ""))
                    strSQLQuery &= "       AND PHC_MHCODE = ? "
                    oCommand.Parameters.AddWithValue("?", Convert.ToString(HttpContext.Current.Session("HoCode")))
                    strSQLQuery &= "       AND OU_CODE = ? "
                    oCommand.Parameters.AddWithValue("?", If(OutletCode, ""))

                    oCommand.CommandText = strSQLQuery
                    oCommand.ExecuteNonQuery()


                End With

            Next
            ' The commit comes only after the loop, so the audit entries and stock updates for the
            ' whole list succeed or fail together.
            transaction.Commit()
            oConnection.Close()
            Return True
        Catch ex As Exception
            ' Rolling back also removes the APPLOG rows inserted earlier in this call.
            transaction.Rollback()
            ' The log text carries the class and method names, the exception message and the
            ' request's raw URL. The method then reports failure through its return value instead
            ' of rethrowing, so callers must check the result.
            ApplicationSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            oCommand.Dispose()
            oConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns active taxes whose upper-cased description contains the upper-cased SearchVal,
    ''' sorted by description. A Nothing SearchVal makes ToUpper throw, which is logged and yields
    ''' Nothing.
    ''' </summary>
    Public Function GetTax(Optional ByVal SearchVal As String = "") As DataTable
        Dim oDataTable As New DataTable
        Dim ApplicationSettings As New AppSettings
        Dim oConnection As New OleDb.OleDbConnection
        Dim oCommand As New OleDb.OleDbCommand
        Dim strSQLQuery As String = ""
        Try
            oConnection.ConnectionString = ApplicationSettings.GetConnectionString
            oConnection.Open()
            oCommand.Connection = oConnection

            strSQLQuery = " SELECT TAX.TX_CODE, "
            strSQLQuery &= "         INITCAP(TAX.TXC_DESC) TXC_DESC, "
            strSQLQuery &= "         NVL (TAX.TXN_PURPER, 0) TXN_PURPER, "
            strSQLQuery &= "         NVL(TAX.TXN_SALPER, 0) TXN_SALPER, "
            ' The MRP percentage is zero unless TXC_purtaxcalforMRP holds a value other than 'N',
            ' and a null flag counts as 'N'. For example, flag 'Y' with txn_mrpper 5 gives 5, and
            ' a null flag gives 0.
            strSQLQuery &= "         DECODE (NVL (TXC_purtaxcalforMRP, 'N'), 'N', 0, NVL (txn_mrpper, 0)) "
            strSQLQuery &= "            TXN_MRPPER, "
            strSQLQuery &= "         txc_alias, "
            ' A null free-quantity tax flag is reported as 'Y'.
            strSQLQuery &= "         NVL (TXC_FREEQTYTAX, 'Y') TXC_FREEQTYTAX "
            strSQLQuery &= "    FROM TAX "
            strSQLQuery &= "   WHERE (TAX.TXC_STATUS = 'Y') "
            strSQLQuery &= "   And  upper(TAX.TXC_DESC) Like '%' || ? || '%' "
            oCommand.Parameters.AddWithValue("?", SearchVal.ToUpper)
            strSQLQuery &= "ORDER BY TAX.TXC_DESC ASC "

            oCommand.CommandText = strSQLQuery
            Using oDr As OleDbDataReader = oCommand.ExecuteReader
                oDataTable.Load(oDr)
            End Using
            Return oDataTable
        Catch ex As Exception
            ApplicationSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Returning Nothing, not an empty table, is how callers learn that the query failed.
            Return Nothing
        Finally
            oCommand.Dispose()
            oConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Reads every HOSPITAL row with no filter. Each row gives the inventory decimal places,
    ''' defaulting to 4, and the log-reason flag, defaulting to 'N'.
    ''' </summary>
    Public Function GetParamForRateEditing() As DataTable
        Dim oDataTable As New DataTable
        Dim ApplicationSettings As New AppSettings
        Dim oConnection As New OleDb.OleDbConnection
        Dim oCommand As New OleDb.OleDbCommand
        Dim strSQLQuery As String = ""
        Try
            oConnection.ConnectionString = ApplicationSettings.GetConnectionString
            oConnection.Open()
            oCommand.Connection = oConnection

            strSQLQuery = " SELECT NVL(HOSPITAL.HON_INVENTORYDECIMAL,4) HON_INVENTORYDECIMAL, "
            strSQLQuery &= "       NVL (HOSPITAL.HOC_LOGREASON, 'N') HOC_LOGREASON  FROM HOSPITAL  "

            oCommand.CommandText = strSQLQuery
            Using oDr As OleDbDataReader = oCommand.ExecuteReader
                oDataTable.Load(oDr)
            End Using
            Return oDataTable
        Catch ex As Exception
            ApplicationSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oCommand.Dispose()
            oConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns the item's category, group, margin and alias for one item code. A Nothing code is
    ''' sent as an empty string.
    ''' </summary>
    Public Function GetItemCatDetailsForRateEditing(ByVal ItemCode As String) As DataTable
        Dim oDataTable As New DataTable
        Dim ApplicationSettings As New AppSettings
        Dim oConnection As New OleDb.OleDbConnection
        Dim oCommand As New OleDb.OleDbCommand
        Dim strSQLQuery As String = ""
        Try
            oConnection.ConnectionString = ApplicationSettings.GetConnectionString
            oConnection.Open()
            oCommand.Connection = oConnection

            ' A null itn_margin is reported as 0.
            strSQLQuery = " SELECT MEDDESC.MC_CODE,       MEDCATEGORY.MCC_DESC,NVL(itn_margin, 0) itn_margin, "
            strSQLQuery &= "       MEDDESC.MG_CODE,       MEDGROUP.MGC_DESC,MEDDESC.itc_alias "
            ' The joins are inner joins, so an item whose category or group code has no matching
            ' master row returns an empty table.
            strSQLQuery &= "  FROM MEDCATEGORY, MEDDESC, MEDGROUP "
            strSQLQuery &= " WHERE     MEDDESC.MC_CODE = MEDCATEGORY.MC_CODE "
            strSQLQuery &= "       AND MEDDESC.MG_CODE = MEDGROUP.MG_CODE "
            strSQLQuery &= "       AND MEDDESC.IT_CODE = ?  "
            oCommand.Parameters.AddWithValue("?", If(ItemCode, ""))

            oCommand.CommandText = strSQLQuery
            Using oDr As OleDbDataReader = oCommand.ExecuteReader
                oDataTable.Load(oDr)
            End Using
            Return oDataTable
        Catch ex As Exception
            ApplicationSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oCommand.Dispose()
            oConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Updates one outlet's indent settings in a single transaction. It returns True on commit, or
    ''' False after rollback if the update fails.
    ''' </summary>
    Public Function SaveParameters(ByVal Dto As IndentOutletSettingsDto) As Boolean
        Dim ApplicationSettings As New AppSettings
        Dim oConnection As New OleDb.OleDbConnection
        Dim oCommand As New OleDb.OleDbCommand
        Dim strSQLquery As String = ""
        Dim transaction As OleDbTransaction

        oConnection.ConnectionString = ApplicationSettings.GetConnectionString
        oConnection.Open()
        oCommand.Connection = oConnection
        transaction = oConnection.BeginTransaction
        oCommand.Transaction = transaction

        Try
            With Dto
                strSQLquery = " UPDATE OUTLET "
                strSQLquery &= "   SET   OUN_EXPALERTDAYS = ?, "
                oCommand.Parameters.AddWithValue("?", Convert.ToString(.OutletMedExpiry))
                ' Boolean settings are written as literal 'Y'/'N' text and take no parameter. Only
                ' the '?' markers count toward the positional parameter order.
                strSQLquery &= "         OUC_DIRECTDEPTISSUEMARK = '" & IIf(.OutletDirectIssue, "Y", "N") & "', "
                strSQLquery &= "         OUC_REQ_OUTLETITEM = '" & IIf(.OutletItemReq, "Y", "N") & "', "
                strSQLquery &= "         OUC_REQPRIORITY = ?, "
                oCommand.Parameters.AddWithValue("?", If(.OutletPriority, ""))
                strSQLquery &= "         OUC_ZEROSTOCKITEM = '" & IIf(.ZeroStock = True, "Y", "N") & "', "
                strSQLquery &= "         OUN_STREREQDAYS = ?, "
                oCommand.Parameters.AddWithValue("?", Convert.ToString(.OutletReqDays))
                strSQLquery &= "         OUC_MULTIREQ = ?, "
                oCommand.Parameters.AddWithValue("?", If(.OutletMultiReq, ""))
                strSQLquery &= "         OUC_CNTRCODE = ?, "
                oCommand.Parameters.AddWithValue("?", If(.countercode, ""))
                strSQLquery &= "         OUC_DIRECTCONSUMPTIONMARK = '" & IIf(.OutletDirectConsumption, "Y", "N") & "' "

                strSQLquery &= "   WHERE OU_CODE = ?  "
                ' A Nothing OutletCode makes Trim throw inside the Try, so the transaction is
                ' rolled back and False is returned.
                oCommand.Parameters.AddWithValue("?", .OutletCode.Trim)

                ' When GetHospitalSettings reports CentralHospital, the update is also limited to
                ' the outlet's hospital code. This clause is appended last, so its parameter is
                ' added last to match its marker.
                If GetHospitalSettings.CentralHospital Then
                    strSQLquery &= "     AND OUC_MHCODE = ?  "
                    oCommand.Parameters.AddWithValue("?", .OutletMhCode.Trim)
                End If

                oCommand.CommandText = strSQLquery
                oCommand.ExecuteNonQuery()

            End With

            ' Only one statement runs, but committing through the transaction keeps the same
            ' rollback-on-error path as SaveRateEditing.
            transaction.Commit()
            oConnection.Close()
            Return True
        Catch ex As Exception
            transaction.Rollback()
            ApplicationSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            oCommand.Dispose()
            oConnection.Dispose()
        End Try
    End Function
End Class
