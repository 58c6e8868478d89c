' Reads, saves and deletes per-outlet monthly issue limits for items, and also looks up purchase
' order numbers held in the transaction block log and an outlet's drug license fields. Every
' method builds its SQL by appending text and binds values to positional ? markers, so each
' AddWithValue call must stay in the same order as its marker in the text.
' GetLockedPurchaseOrderes and GetDrugLicenseNoOutlet use the class-level _sqlCon, _OleDbCommand
' and _appSetting fields, while the issue limit methods create their own connection, command and
' AppSettings. SaveMonthlyIssueLimit and DeleteItemIssueLimit both end by calling
' LoadMonthlyIssueLimit, so the caller gets the refreshed list for the MH code. The SQL uses
' Oracle-style TRUNC, SYSDATE, TO_DATE and the || operator.
Option Strict On
Imports Cylaza.Sysatro.CAS.Core
Imports System.Data
Imports System.Data.OleDb
Imports System.Web


Partial Public Class PharmacyStoreDAL


    ''' <summary>
    ''' Runs one scalar query per entry and appends each PO_NO it finds, followed by a comma. For
    ''' example, entries whose queries return P1, nothing and P2 give "P1,P2,", and an empty list
    ''' gives an empty string. Any exception is logged and the result is Nothing, so callers must
    ''' tell Nothing apart from an empty string.
    ''' </summary>
    Public Function GetLockedPurchaseOrderes(LstTransBlockLoc As List(Of TransBlockLoc), Optional _ScreenCode As String = "") As String
        Dim strQuery As String = ""
        Dim strResult As String = ""
        Dim strScalar As String = ""

        Try
            _sqlCon.ConnectionString = _appSetting.GetConnectionString
            _sqlCon.Open()
            _OleDbCommand.Connection = _sqlCon

            ' Parameters are cleared at the top of each pass because the shared command keeps them
            ' between executions. Without this, the previous entry's values would be bound ahead
            ' of the current ones.
            For Each _iPk As TransBlockLoc In LstTransBlockLoc
                _OleDbCommand.Parameters.Clear()
                strQuery = "SELECT PORDMAST.PO_NO "
                strQuery = strQuery & "FROM Transblcklog, "
                strQuery = strQuery & "  PORDMAST "
                strQuery = strQuery & "WHERE TRANSBLCKLOG.TRC_PKSLNO=PORDMAST.POC_SLNO "
                strQuery = strQuery & "AND TRANSBLCKLOG.TRC_PKSLNO  =? "
                ' A null SerialNo, ModuleCode or ScreenCode is bound as an empty string, so every
                ' marker always has a value.
                _OleDbCommand.Parameters.AddWithValue("?", If(_iPk.SerialNo, ""))
                strQuery = strQuery & "AND Trc_Module               =? "
                _OleDbCommand.Parameters.AddWithValue("?", If(_iPk.ModuleCode, ""))
                ' The parenthesis opened here and closed after the optional OR keeps the screen
                ' alternatives together, so the OR cannot bypass the serial number and module
                ' conditions.
                strQuery = strQuery & "AND (TRANSBLCKLOG.TRC_SCREEN  =? "
                _OleDbCommand.Parameters.AddWithValue("?", If(_iPk.ScreenCode, ""))

                ' With a non-empty _ScreenCode, a row matches on either the entry's own screen or
                ' this extra screen. With the default empty value, only the entry's screen counts
                ' and the command carries three parameters instead of four.
                If _ScreenCode <> "" Then
                    strQuery = strQuery & "OR TRANSBLCKLOG.TRC_SCREEN   =?"
                    _OleDbCommand.Parameters.AddWithValue("?", _ScreenCode)
                End If
                strQuery = strQuery & ") "

                _OleDbCommand.CommandText = strQuery
                ' ExecuteScalar yields the first column of the first row, so only one PO number
                ' per entry is collected even if several rows match. With no row it returns
                ' Nothing, and CStr keeps that as Nothing.
                strScalar = CStr(_OleDbCommand.ExecuteScalar)
                ' Entries whose query found no row add nothing, not even a comma.
                If Not IsNothing(strScalar) Then
                    strResult = strResult & strScalar & ","
                End If
            Next
            Return strResult
        Catch ex As Exception
            ' The log text reads HttpContext.Current.Request.RawUrl, so the method expects to run
            ' inside a web request.
            _appSetting.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            ' Runs on every path, including after Return, and disposes the class-level command and
            ' connection.
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Loads every limit row whose item limit and outlet both belong to MHcode, joins OUTLET for
    ''' the outlet description, and maps each row into a StoreIssueLimitDto. On any exception it
    ''' logs the error and falls out of the function, so the result is Nothing rather than an empty
    ''' list.
    ''' </summary>
    Public Function LoadMonthlyIssueLimit(MHcode As String) As List(Of StoreIssueLimitDto)
        Dim ttrackings As New DataTable
        Dim _appSettings As New AppSettings
        Dim _OleDbCommand As New OleDbCommand
        Dim _sqlCon As New OleDbConnection
        Dim ttrak As New List(Of StoreIssueLimitDto)
        Try

            Dim strQuery As String
            strQuery = ""

            _sqlCon.ConnectionString = _appSettings.GetConnectionString
            _sqlCon.Open()
            _OleDbCommand.Connection = _sqlCon

            strQuery += "SELECT OUTLETITEMLIMIT.IT_CODE, "
            strQuery += "  OUTLETITEMLIMIT.OU_CODE, "
            strQuery += " OUTLET.OUC_DESC OU_DESC, "
            strQuery += "  OUTLETITEMLIMIT.Oln_Year, "
            strQuery += "  OUTLETITEMLIMIT.Oln_Jan, "
            strQuery += "  OUTLETITEMLIMIT.Oln_Feb, "
            strQuery += "  OUTLETITEMLIMIT.Oln_Mar, "
            strQuery += "  OUTLETITEMLIMIT.Oln_Apr, "
            strQuery += "  OUTLETITEMLIMIT.Oln_May, "
            strQuery += "  OUTLETITEMLIMIT.Oln_Jun, "
            strQuery += "  OUTLETITEMLIMIT.Oln_Jul, "
            strQuery += "  OUTLETITEMLIMIT.Oln_Aug, "
            strQuery += "  OUTLETITEMLIMIT.Oln_Sep, "
            strQuery += "  OUTLETITEMLIMIT.Oln_Oct, "
            strQuery += "  OUTLETITEMLIMIT.Oln_Nov, "
            strQuery += "  OUTLETITEMLIMIT.Oln_Dec, "
            strQuery += "  OUTLETITEMLIMIT.Mh_Code, "
            ' ROW_NUMBER numbers the rows by OU_CODE descending, so the highest outlet code gets
            ' 1. This value becomes SLNO. Rows that share an OU_CODE get distinct numbers, but
            ' their order among themselves is unspecified.
            strQuery += " Row_Number() Over (Order By OUTLETITEMLIMIT.OU_CODE Desc) slno "
            strQuery += "FROM OUTLETITEMLIMIT,OUTLET "
            strQuery += " WHERE Outletitemlimit.Ou_Code= Outlet.Ou_Code "
            ' The same MHcode is bound twice, here and for Ouc_Mhcode below, so a row is returned
            ' only if both the limit and its outlet carry that code.
            strQuery += " AND Outletitemlimit.Mh_Code=? "
            _OleDbCommand.Parameters.AddWithValue("?", If(MHcode, ""))
            strQuery += " AND Outlet.Ouc_Mhcode=? "
            _OleDbCommand.Parameters.AddWithValue("?", If(MHcode, ""))
            _OleDbCommand.CommandText = strQuery
            ' The reader is loaded fully into the DataTable and closed by Using before any
            ' mapping, so conversion errors in the loop happen after the reader is released.
            Using reader As OleDbDataReader = _OleDbCommand.ExecuteReader()
                ttrackings.Load(reader)
            End Using


            ' Each DataRow becomes one DTO, in the order the rows came back. The query has no
            ' ORDER BY, so that order need not follow SLNO.
            For Each dtRow As DataRow In ttrackings.Rows

                Dim _outletissueLimit As New StoreIssueLimitDto

                ' DataRow lookups by name ignore case, so "SLNO" finds the lowercase slno alias.
                _outletissueLimit.SLNO = CInt(dtRow("SLNO"))
                _outletissueLimit.IT_CODE = CStr(dtRow("IT_CODE"))
                _outletissueLimit.OU_CODE = CStr(dtRow("OU_CODE"))
                _outletissueLimit.OU_DESC = CStr(dtRow("OU_DESC"))
                ' CDate and CDbl throw on a NULL (DBNull) column. One row with an empty year or
                ' month therefore sends the whole call to the catch, and no partial list is
                ' returned.
                _outletissueLimit.OLN_YEAR = CDate(dtRow("Oln_Year"))
                _outletissueLimit.OLN_JAN = CDbl(dtRow("Oln_Jan"))
                _outletissueLimit.OLN_FEB = CDbl(dtRow("Oln_Feb"))
                _outletissueLimit.OLN_MAR = CDbl(dtRow("Oln_Mar"))
                _outletissueLimit.OLN_APR = CDbl(dtRow("Oln_Apr"))
                _outletissueLimit.OLN_MAY = CDbl(dtRow("Oln_May"))
                _outletissueLimit.OLN_JUN = CDbl(dtRow("Oln_Jun"))
                _outletissueLimit.OLN_JUL = CDbl(dtRow("Oln_Jul"))
                _outletissueLimit.OLN_AUG = CDbl(dtRow("Oln_Aug"))
                _outletissueLimit.OLN_SEP = CDbl(dtRow("Oln_Sep"))
                _outletissueLimit.OLN_OCT = CDbl(dtRow("Oln_Oct"))
                _outletissueLimit.OLN_NOV = CDbl(dtRow("Oln_Nov"))
                _outletissueLimit.OLN_DEC = CDbl(dtRow("Oln_Dec"))
                _outletissueLimit.MH_CODE = CStr(dtRow("Mh_Code"))
                ttrak.Add(_outletissueLimit)
            Next
            Return ttrak

        Catch ex As Exception
            ' There is no Return here, unlike the catch in GetLockedPurchaseOrderes; reaching End
            ' Function gives the default Nothing.
            _appSettings.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
        Finally
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Uses the same query and mapping as LoadMonthlyIssueLimit plus an IT_CODE filter, so it
    ''' returns one item's limits across the MH code's outlets. A change to the column list or the
    ''' mapping has to be made in both methods.
    ''' </summary>
    Public Function LoadMonthlyIssueLimitDDL(MHcode As String, Item As String) As List(Of StoreIssueLimitDto)
        Dim ttrackings As New DataTable
        Dim _appSettings As New AppSettings
        Dim _OleDbCommand As New OleDbCommand
        Dim _sqlCon As New OleDbConnection
        Dim ttrak As New List(Of StoreIssueLimitDto)
        Try

            Dim strQuery As String
            strQuery = ""

            _sqlCon.ConnectionString = _appSettings.GetConnectionString
            _sqlCon.Open()
            _OleDbCommand.Connection = _sqlCon

            strQuery += "SELECT OUTLETITEMLIMIT.IT_CODE, "
            strQuery += "  OUTLETITEMLIMIT.OU_CODE, "
            strQuery += " OUTLET.OUC_DESC OU_DESC, "
            strQuery += "  OUTLETITEMLIMIT.Oln_Year, "
            strQuery += "  OUTLETITEMLIMIT.Oln_Jan, "
            strQuery += "  OUTLETITEMLIMIT.Oln_Feb, "
            strQuery += "  OUTLETITEMLIMIT.Oln_Mar, "
            strQuery += "  OUTLETITEMLIMIT.Oln_Apr, "
            strQuery += "  OUTLETITEMLIMIT.Oln_May, "
            strQuery += "  OUTLETITEMLIMIT.Oln_Jun, "
            strQuery += "  OUTLETITEMLIMIT.Oln_Jul, "
            strQuery += "  OUTLETITEMLIMIT.Oln_Aug, "
            strQuery += "  OUTLETITEMLIMIT.Oln_Sep, "
            strQuery += "  OUTLETITEMLIMIT.Oln_Oct, "
            strQuery += "  OUTLETITEMLIMIT.Oln_Nov, "
            strQuery += "  OUTLETITEMLIMIT.Oln_Dec, "
            strQuery += "  OUTLETITEMLIMIT.Mh_Code, "
            ' ROW_NUMBER is computed after the item filter, so SLNO counts from 1 within this
            ' item's rows only.
            strQuery += " Row_Number() Over (Order By OUTLETITEMLIMIT.OU_CODE Desc) slno "
            strQuery += "FROM OUTLETITEMLIMIT,OUTLET "
            strQuery += " WHERE Outletitemlimit.Ou_Code= Outlet.Ou_Code "
            strQuery += " AND Outletitemlimit.Mh_Code=? "
            _OleDbCommand.Parameters.AddWithValue("?", If(MHcode, ""))
            strQuery += " AND Outlet.Ouc_Mhcode=? "
            _OleDbCommand.Parameters.AddWithValue("?", If(MHcode, ""))
            ' This third marker's parameter is added after both MHcode values, which matches the
            ' order of the markers in the text.
            strQuery += " AND  OUTLETITEMLIMIT.IT_CODE=?"
            _OleDbCommand.Parameters.AddWithValue("?", If(Item, ""))
            _OleDbCommand.CommandText = strQuery
            Using reader As OleDbDataReader = _OleDbCommand.ExecuteReader()
                ttrackings.Load(reader)
            End Using


            For Each dtRow As DataRow In ttrackings.Rows

                Dim _outletissueLimit As New StoreIssueLimitDto

                _outletissueLimit.SLNO = CInt(dtRow("SLNO"))
                _outletissueLimit.IT_CODE = CStr(dtRow("IT_CODE"))
                _outletissueLimit.OU_CODE = CStr(dtRow("OU_CODE"))
                _outletissueLimit.OU_DESC = CStr(dtRow("OU_DESC"))
                _outletissueLimit.OLN_YEAR = CDate(dtRow("Oln_Year"))
                _outletissueLimit.OLN_JAN = CDbl(dtRow("Oln_Jan"))
                _outletissueLimit.OLN_FEB = CDbl(dtRow("Oln_Feb"))
                _outletissueLimit.OLN_MAR = CDbl(dtRow("Oln_Mar"))
                _outletissueLimit.OLN_APR = CDbl(dtRow("Oln_Apr"))
                _outletissueLimit.OLN_MAY = CDbl(dtRow("Oln_May"))
                _outletissueLimit.OLN_JUN = CDbl(dtRow("Oln_Jun"))
                _outletissueLimit.OLN_JUL = CDbl(dtRow("Oln_Jul"))
                _outletissueLimit.OLN_AUG = CDbl(dtRow("Oln_Aug"))
                _outletissueLimit.OLN_SEP = CDbl(dtRow("Oln_Sep"))
                _outletissueLimit.OLN_OCT = CDbl(dtRow("Oln_Oct"))
                _outletissueLimit.OLN_NOV = CDbl(dtRow("Oln_Nov"))
                _outletissueLimit.OLN_DEC = CDbl(dtRow("Oln_Dec"))
                _outletissueLimit.MH_CODE = CStr(dtRow("Mh_Code"))
                ttrak.Add(_outletissueLimit)
            Next
            Return ttrak

        Catch ex As Exception
            _appSettings.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
        Finally
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Applies each DTO's flagged actions inside one transaction, then commits and reloads all
    ''' limits for MHCODE. The flags are checked independently in the order SaveNew, Update, Delete,
    ''' so an item with both SaveNew and Delete set is inserted and then removed in the same call.
    ''' On an exception the commit is skipped, the error is logged and the result is Nothing.
    ''' </summary>
    Public Function SaveMonthlyIssueLimit(storeIssueList As List(Of StoreIssueLimitDto), MHCODE As String) As List(Of StoreIssueLimitDto)


        Dim _appSettings As New AppSettings
        Dim _OleDbCommand As New OleDbCommand
        Dim _sqlCon As New OleDbConnection
        Dim dt As DataTable
        Dim Dt1 As DataTable
        Dt1 = New DataTable
        dt = New DataTable
        Dim transaction As OleDbTransaction
        Dim Str As String = ""
        Dim strMsg As String = ""
        Dim MSgName As String = ""

        ' The connection is opened and the transaction begun before the Try, so a failure at this
        ' point goes to the caller instead of being logged.
        _sqlCon.ConnectionString = _appSettings.GetConnectionString
        _sqlCon.Open()
        _OleDbCommand.Connection = _sqlCon
        transaction = _sqlCon.BeginTransaction()
        ' Once BeginTransaction has been called, the command must be enlisted in the transaction
        ' before it can execute on this connection.
        _OleDbCommand.Transaction = transaction



        Try

            For Each ItemIssue In storeIssueList

                If ItemIssue.SaveNew = True Then
                    Str = ""
                    ' Cleared before each statement because the same command is reused for every
                    ' insert, update and delete in the loop.
                    _OleDbCommand.Parameters.Clear()
                    Str += "INSERT "
                    Str += "INTO outletitemlimit "
                    Str += "  ( "
                    Str += "    IT_CODE, "
                    Str += "    OU_CODE, "
                    Str += "    OLN_YEAR, "
                    Str += "    OLN_JAN, "
                    Str += "    OLN_FEB, "
                    Str += "    OLN_MAR, "
                    Str += "    OLN_APR, "
                    Str += "    OLN_MAY, "
                    Str += "    OLN_JUN, "
                    Str += "    OLN_JUL, "
                    Str += "    OLN_AUG, "
                    Str += "    OLN_SEP, "
                    Str += "    OLN_OCT, "
                    Str += "    OLN_NOV, "
                    Str += "    OLN_DEC, "
                    Str += "    MH_CODE "
                    Str += "  ) "
                    Str += "  VALUES "
                    Str += "  ( "
                    Str += " ?, "
                    _OleDbCommand.Parameters.AddWithValue("?", If(ItemIssue.IT_CODE, ""))
                    Str += " ?, "
                    _OleDbCommand.Parameters.AddWithValue("?", If(ItemIssue.OU_CODE, ""))
                    ' The inserted OLN_YEAR is the database server's current date truncated to the
                    ' first day of its year, so the DTO's OLN_YEAR is ignored for new rows.
                    Str += " TRUNC(SysDate,'YEAR'), "
                    Str += " ?, "
                    ' Monthly limits are bound as strings produced by CStr from the Double values,
                    ' and the database converts them back to numbers.
                    _OleDbCommand.Parameters.AddWithValue("?", CStr(ItemIssue.OLN_JAN))
                    Str += " ?, "
                    _OleDbCommand.Parameters.AddWithValue("?", CStr(ItemIssue.OLN_FEB))
                    Str += " ?, "
                    _OleDbCommand.Parameters.AddWithValue("?", CStr(ItemIssue.OLN_MAR))
                    Str += " ?, "
                    _OleDbCommand.Parameters.AddWithValue("?", CStr(ItemIssue.OLN_APR))
                    Str += " ?, "
                    _OleDbCommand.Parameters.AddWithValue("?", CStr(ItemIssue.OLN_MAY))
                    Str += " ?, "
                    _OleDbCommand.Parameters.AddWithValue("?", CStr(ItemIssue.OLN_JUN))
                    Str += " ?, "
                    _OleDbCommand.Parameters.AddWithValue("?", CStr(ItemIssue.OLN_JUL))
                    Str += " ?, "
                    _OleDbCommand.Parameters.AddWithValue("?", CStr(ItemIssue.OLN_AUG))
                    Str += " ?, "
                    _OleDbCommand.Parameters.AddWithValue("?", CStr(ItemIssue.OLN_SEP))
                    Str += " ?, "
                    _OleDbCommand.Parameters.AddWithValue("?", CStr(ItemIssue.OLN_OCT))
                    Str += " ?, "
                    _OleDbCommand.Parameters.AddWithValue("?", CStr(ItemIssue.OLN_NOV))
                    Str += " ?, "
                    _OleDbCommand.Parameters.AddWithValue("?", CStr(ItemIssue.OLN_DEC))
                    Str += " ? "
                    _OleDbCommand.Parameters.AddWithValue("?", If(ItemIssue.MH_CODE, ""))
                    Str += "  )"

                    _OleDbCommand.CommandText = Str
                    _OleDbCommand.ExecuteNonQuery()
                End If

                If ItemIssue.Update = True Then
                    Str = ""
                    _OleDbCommand.Parameters.Clear()
                    Str += "UPDATE outletitemlimit "
                    Str += "SET "
                    ' OU_CODE and OLN_YEAR are set to the same DTO values used in the WHERE
                    ' clause, so these two assignments leave them unchanged and only the monthly
                    ' columns change.
                    Str += " OU_CODE=?,  "
                    _OleDbCommand.Parameters.AddWithValue("?", If(ItemIssue.OU_CODE, ""))
                    Str += " OLN_YEAR=TO_DATE (?, 'dd/MM/yyyy'),  "
                    ' Dates are formatted with the invariant culture as a two-digit day, two-digit
                    ' month and four-digit year, matching the 'dd/MM/yyyy' mask given to TO_DATE.
                    ' The format string and the mask must be changed together.
                    _OleDbCommand.Parameters.AddWithValue("?", ItemIssue.OLN_YEAR.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture))
                    Str += " OLN_JAN=?,  "
                    _OleDbCommand.Parameters.AddWithValue("?", CStr(ItemIssue.OLN_JAN))
                    Str += " OLN_FEB=?,  "
                    _OleDbCommand.Parameters.AddWithValue("?", CStr(ItemIssue.OLN_FEB))
                    Str += " OLN_MAR=?,  "
                    _OleDbCommand.Parameters.AddWithValue("?", CStr(ItemIssue.OLN_MAR))
                    Str += " OLN_APR=?,  "
                    _OleDbCommand.Parameters.AddWithValue("?", CStr(ItemIssue.OLN_APR))
                    Str += " OLN_MAY=?,  "
                    _OleDbCommand.Parameters.AddWithValue("?", CStr(ItemIssue.OLN_MAY))
                    Str += " OLN_JUN=?,  "
                    _OleDbCommand.Parameters.AddWithValue("?", CStr(ItemIssue.OLN_JUN))
                    Str += " OLN_JUL=?,  "
                    _OleDbCommand.Parameters.AddWithValue("?", CStr(ItemIssue.OLN_JUL))
                    Str += " OLN_AUG=?,  "
                    _OleDbCommand.Parameters.AddWithValue("?", CStr(ItemIssue.OLN_AUG))
                    Str += " OLN_SEP=?,  "
                    _OleDbCommand.Parameters.AddWithValue("?", CStr(ItemIssue.OLN_SEP))
                    Str += " OLN_OCT=?,  "
                    _OleDbCommand.Parameters.AddWithValue("?", CStr(ItemIssue.OLN_OCT))
                    Str += " OLN_NOV=?,  "
                    _OleDbCommand.Parameters.AddWithValue("?", CStr(ItemIssue.OLN_NOV))
                    Str += " OLN_DEC=?  "
                    _OleDbCommand.Parameters.AddWithValue("?", CStr(ItemIssue.OLN_DEC))
                    ' The row is identified by item, outlet, year and MH code. OLN_YEAR must
                    ' therefore match the stored date, day and month included; a DTO loaded by
                    ' LoadMonthlyIssueLimit carries that stored value.
                    Str += "WHERE   IT_CODE =?" &
                        " AND   OU_CODE =?" &
                        " AND  OLN_YEAR =TO_DATE (?, 'dd/MM/yyyy')" &
                        " AND  MH_CODE=? " & " "
                    ' The four key values are added after the fourteen SET values because their
                    ' markers come last in the text, giving eighteen parameters in all.
                    _OleDbCommand.Parameters.AddWithValue("?", If(ItemIssue.IT_CODE, ""))
                    _OleDbCommand.Parameters.AddWithValue("?", If(ItemIssue.OU_CODE, ""))
                    _OleDbCommand.Parameters.AddWithValue("?", ItemIssue.OLN_YEAR.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture))
                    _OleDbCommand.Parameters.AddWithValue("?", If(ItemIssue.MH_CODE, ""))
                    _OleDbCommand.CommandText = Str
                    _OleDbCommand.ExecuteNonQuery()


                End If

                ' Runs even when the same item was inserted or updated earlier in this pass, and
                ' uses the same four key values as the update.
                If ItemIssue.Delete = True Then
                    Str = ""
                    _OleDbCommand.Parameters.Clear()
                    Str += "DELETE FROM outletitemlimit "
                    Str += "WHERE  IT_CODE=? AND OU_CODE=? AND OLN_YEAR=TO_DATE (?, 'dd/MM/yyyy') AND MH_CODE=?  "
                    _OleDbCommand.Parameters.AddWithValue("?", If(ItemIssue.IT_CODE, ""))
                    _OleDbCommand.Parameters.AddWithValue("?", If(ItemIssue.OU_CODE, ""))
                    _OleDbCommand.Parameters.AddWithValue("?", ItemIssue.OLN_YEAR.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture))
                    _OleDbCommand.Parameters.AddWithValue("?", If(ItemIssue.MH_CODE, ""))
                    _OleDbCommand.CommandText = Str
                    _OleDbCommand.ExecuteNonQuery()

                End If

            Next

            ' Commit is reached only when every statement in the loop has succeeded.
            transaction.Commit()
            Me._sqlCon.Close()

            Dim listout As List(Of StoreIssueLimitDto)
            ' The reload opens its own connection after the commit. Only MHCODE decides which rows
            ' come back, whatever MH_CODE values the DTOs carried.
            listout = LoadMonthlyIssueLimit(MHCODE)
            Return listout


        Catch ex As Exception
            ' The error is logged, the transaction is left uncommitted, and the function ends
            ' without a Return, which gives Nothing.
            _appSettings.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")

        Finally

            ' Disposes the local command and connection on every path.
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()

        End Try
    End Function

    ''' <summary>
    ''' This method has no Catch and no transaction, so the delete commits on its own and any
    ''' error reaches the caller unlogged.
    ''' </summary>
    Public Function DeleteItemIssueLimit(ItCode As String, Oucode As String, Year As String, Mhcode As String) As List(Of StoreIssueLimitDto)


        Dim _appSettings As New AppSettings
        Dim _OleDbCommand As New OleDbCommand
        Dim _sqlCon As New OleDbConnection
        Try
        _sqlCon.ConnectionString = _appSettings.GetConnectionString
        _sqlCon.Open()
        _OleDbCommand.Connection = _sqlCon


        Dim strQuery As String = ""
        strQuery = ""
        strQuery += "DELETE FROM outletitemlimit "
        strQuery += "WHERE  IT_CODE=? AND OU_CODE=? AND OLN_YEAR=TO_DATE (?, 'dd/MM/yyyy') AND MH_CODE=?  "
        _OleDbCommand.Parameters.AddWithValue("?", If(ItCode, ""))
        _OleDbCommand.Parameters.AddWithValue("?", If(Oucode, ""))
        ' Year is text passed straight into TO_DATE, so it must already be a two-digit day,
        ' two-digit month and four-digit year separated by slashes.
        _OleDbCommand.Parameters.AddWithValue("?", If(Year, ""))
        _OleDbCommand.Parameters.AddWithValue("?", If(Mhcode, ""))
        _OleDbCommand.CommandText = strQuery
        _OleDbCommand.ExecuteNonQuery()
        Finally
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try

        ' The list is reloaded after Finally has disposed the delete's connection.
        ' LoadMonthlyIssueLimit opens a fresh connection and returns every limit for Mhcode, not
        ' just the affected item.
        Dim listout As List(Of StoreIssueLimitDto)
        listout = LoadMonthlyIssueLimit(Mhcode)
        Return listout


    End Function


    ''' <summary>
    ''' Returns the PHARMACY rows for an outlet, with the four drug license parts both separately
    ''' and joined as LICNO, plus the license date. An outlet with no row gives an empty table, and
    ''' an exception is logged and gives Nothing.
    ''' </summary>
    Public Function GetDrugLicenseNoOutlet(OUCode As String) As DataTable
        Dim dt As DataTable
        Dim strQuery As String = ""
        dt = New DataTable
        Try

            _sqlCon.ConnectionString = _appSetting.GetConnectionString
            _sqlCon.Open()
            _OleDbCommand.Connection = _sqlCon
            ' The || operator joins the four parts with no separator. Oracle treats a NULL part as
            ' an empty string, so LICNO holds whichever parts are present.
            strQuery = " SELECT PHC_DLNO1||PHC_DLNO2||PHC_DLNO3||PHC_DLNO4 LICNO, PHD_DLDATE, "
            strQuery += "PHC_DLNO1,PHC_DLNO2,PHC_DLNO3,PHC_DLNO4"
            strQuery += "  FROM PHARMACY WHERE OU_CODE = ? "
            ' Clearing first is needed because this is the class-level command, which may still
            ' carry parameters from an earlier call.
            _OleDbCommand.Parameters.Clear()
            _OleDbCommand.Parameters.AddWithValue("?", If(OUCode, ""))
            _OleDbCommand.CommandText = strQuery
            Using reader As OleDbDataReader = _OleDbCommand.ExecuteReader()
                dt.Load(reader)
            End Using
            Return dt
        Catch ex As Exception
            _appSetting.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try
    End Function
End Class
