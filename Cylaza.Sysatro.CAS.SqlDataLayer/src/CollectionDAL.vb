' Data access for daily user collection records, run against an Oracle database over OLE DB. Each
' method opens its own connection from the AppSettings connection string and disposes the command
' and connection in Finally. Each method logs any failure through AppSettings.SaveTextToFile.
' GetDoc_No and CheckEditRights then rethrow a wrapped exception, while GetSysdate returns
' Nothing. InsertUserCollectionDetails either creates or updates a collection inside one
' transaction. It writes an audit row to APPLOG, and when detlFlag is "true" it rebuilds the
' per-bill-type detail rows and recalculates the actual totals from them.
Imports Cylaza.Sysatro.CAS.Core
Imports System.Web
Imports System.Data.OleDb
Imports System.Globalization
Imports System.Data

Partial Public Class CollectionDAL


    ''' <summary>
    ''' Reads the database server clock rather than the web server clock, so timestamps agree with
    ''' SYSDATE values the database writes elsewhere.
    ''' </summary>
    Public Function GetSysdate() As String

        Dim _myCommand As New OleDbCommand
        Dim _myConnection As New OleDbConnection
        Dim _appSett As New AppSettings
        Dim _sql As String = ""

        Try
            _myConnection.ConnectionString = _appSett.GetConnectionString
            _myConnection.Open()
            _myCommand.Connection = _myConnection

            ' Oracle hh is a 12-hour field and the AM element prints AM or PM to match the time,
            ' so 15:05:09 comes back as 03:05:09 PM. This is the same dd/MM/yyyy hh12 pattern the
            ' insert and update statements parse back with TO_DATE.
            _sql = "select to_char(sysdate,'dd/MM/yyyy hh:mi:ss AM')dt from dual"
            _myCommand.CommandText = _sql
            Dim dt As String = _myCommand.ExecuteScalar
            Return dt

        Catch ex As System.Exception
            ' The log message reads HttpContext.Current.Request.RawUrl, so this Catch expects to
            ' run inside an ASP.NET request. The same logging block is repeated in every method of
            ' the class.
            _appSett.SaveTextToFile("Method : " + _
                                    System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + _
                                    System.Reflection.MethodBase.GetCurrentMethod().Name + _
                                    " , Exception: " + ex.Message + _
                                    " Exception Path : " + HttpContext.Current.Request.RawUrl + _
                                     " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Unlike the other methods, failure here is not rethrown; callers must check for
            ' Nothing.
            Return Nothing

        Finally
            _myCommand.Dispose()
            _myConnection.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Fills COL_DOCNO on the passed object itself and returns that same instance, so the caller's
    ''' reference sees the change too.
    ''' </summary>
    Public Function GetDoc_No(ByVal _usColDto As UserCollectionDto) As UserCollectionDto

        Dim _myCommand As New OleDbCommand
        Dim _myConnection As New OleDbConnection
        Dim _appSett As New AppSettings
        Dim _sql As String = ""

        Try
            _myConnection.ConnectionString = _appSett.GetConnectionString
            _myConnection.Open()
            _myCommand.Connection = _myConnection

            ' The fixed 'CL' and 'DUC' arguments and the MH code select the numbering series.
            ' InsertUserCollectionDetails calls the same function with the same arguments on its
            ' insert path.
            _sql = "select Fn_Getbillno('CL','DUC',?) from dual"
            _myCommand.CommandText = _sql
            ' Appending "" turns a Nothing MH code into an empty string, so a parameter value is
            ' always bound. The same idiom is used throughout the class.
            _myCommand.Parameters.AddWithValue("?", _usColDto.COL_MHCODE & "")
            _usColDto.COL_DOCNO = _myCommand.ExecuteScalar()

            Return _usColDto

        Catch ex As System.Exception
            _appSett.SaveTextToFile("Method : " + _
                                    System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + _
                                    System.Reflection.MethodBase.GetCurrentMethod().Name + _
                                    " , Exception: " + ex.Message + _
                                    " Exception Path : " + HttpContext.Current.Request.RawUrl + _
                                     " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Throw New System.Exception("Failed to Get the Details.", ex)

        Finally
            _myCommand.Dispose()
            _myConnection.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Returns the row count from the query below. With the DUC_SLNO filter this is 1 when the
    ''' record exists and is dated on or after the posting cut-off, and 0 otherwise.
    ''' </summary>
    Public Function CheckEditRights(ByVal _usColDto As UserCollectionDto) As Integer

        Dim _myCommand As New OleDbCommand
        Dim _myConnection As New OleDbConnection
        Dim _appSett As New AppSettings
        Dim _sql As String = ""
        Dim cntr As Integer

        Try
            _myConnection.ConnectionString = _appSett.GetConnectionString
            _myConnection.Open()
            _myCommand.Connection = _myConnection

            _sql = "SELECT COUNT(*) FROM DAILYUSERCOLLECTION "
            ' The scalar subquery takes POD_DATE from the POST row flagged 'UCP'. When that
            ' subquery yields null, NVL substitutes the record's own DUD_DATE, so the comparison
            ' is always true and the record counts as editable. Oracle raises an error if more
            ' than one 'UCP' row exists, and that error surfaces as the wrapped exception below.
            _sql += " WHERE(NVL((SELECT POST.POD_DATE FROM POST WHERE POC_FLAG='UCP'),DAILYUSERCOLLECTION.DUD_DATE) )<=DAILYUSERCOLLECTION.DUD_DATE "
            _sql += " AND DUC_SLNO                                                    =? "
            _myCommand.CommandText = _sql
            _myCommand.Parameters.AddWithValue("?", _usColDto.COL_DUCSLNO & "")
            ' ExecuteScalar returns COUNT(*) as an Oracle number boxed as Decimal; the assignment
            ' relies on VB implicit conversion to Integer.
            cntr = _myCommand.ExecuteScalar()
            Return cntr

        Catch ex As System.Exception
            _appSett.SaveTextToFile("Method : " + _
                                    System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + _
                                    System.Reflection.MethodBase.GetCurrentMethod().Name + _
                                    " , Exception: " + ex.Message + _
                                    " Exception Path : " + HttpContext.Current.Request.RawUrl + _
                                     " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Throw New System.Exception("Failed to Get the Details.", ex)

        Finally
            _myCommand.Dispose()
            _myConnection.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' An empty COL_DUCSLNO selects the insert path; any other value updates that existing serial
    ''' number. Every statement shares one command bound to one transaction, so all writes commit
    ''' together or roll back together. Returns the serial number, which on the insert path is newly
    ''' generated.
    ''' </summary>
    Public Function InsertUserCollectionDetails(ByVal _usColDto As UserCollectionDto, Optional ByVal detlFlag As String = "") As String

        ' Holds the affected-row count from the main insert or update, used to detect that nothing
        ' was written.
        Dim MID As Integer = 0
        Dim _myCommand As New OleDbCommand
        Dim _myConnection As New OleDbConnection
        Dim tran As OleDb.OleDbTransaction
        Dim _appSett As New AppSettings
        Dim _mySqlstr As String = ""
        Dim esql As String = ""
        Dim dt As New DataTable
        Dim _myDbFunctions As New ClassDbFunctions

        Try
            _myConnection.ConnectionString = _appSett.GetConnectionString
            _myConnection.Open()
            _myCommand.Connection = _myConnection

            tran = _myConnection.BeginTransaction
            ' Every later ExecuteNonQuery and ExecuteScalar on _myCommand runs inside this
            ' transaction. The command is reused for each statement, so Parameters.Clear must
            ' precede each new set of bindings.
            _myCommand.Transaction = tran

            If _usColDto.COL_DUCSLNO = "" Then

                ' The document number is generated before the serial number and the audit row,
                ' because both the APPLOG row and the main insert store COL_DOCNO.
                _mySqlstr = "select Fn_Getbillno('CL','DUC',?) from dual"
                _myCommand.CommandText = _mySqlstr
                _myCommand.Parameters.Clear()
                _myCommand.Parameters.AddWithValue("?", _usColDto.COL_MHCODE & "")
                _usColDto.COL_DOCNO = _myCommand.ExecuteScalar()

                ' The serial number comes from a database function keyed by year and MH code. It
                ' becomes the key for the main row and every detail row, and it is the method's
                ' return value.
                _mySqlstr = "  select FN_DAILYUSERCOLLECTION_SLNO(?,?) from dual"
                _myCommand.CommandText = _mySqlstr
                _myCommand.Parameters.Clear()
                _myCommand.Parameters.AddWithValue("?", _usColDto.COL_YEAR & "")
                _myCommand.Parameters.AddWithValue("?", _usColDto.COL_MHCODE & "")
                _usColDto.COL_DUCSLNO = _myCommand.ExecuteScalar()


                ' The audit row records action 'I' with reason 'Insert' and the caller-supplied
                ' before and after text. It takes the user code and head-office code from session
                ' state.
                _mySqlstr = " INSERT INTO APPLOG (APC_MODULE, "
                _mySqlstr += "                    APD_DATE, "
                _mySqlstr += "                    APC_DOCNO, "
                _mySqlstr += "                    APC_TYPE, "
                _mySqlstr += "                    APC_BEFORE, "
                _mySqlstr += "                    APC_ACTION, "
                _mySqlstr += "                    APC_AFTER, "
                _mySqlstr += "                    US_CODE, "
                _mySqlstr += "                    APC_REASON, "
                _mySqlstr += "                    apc_mhcode, "
                _mySqlstr += "                    apc_machine, "
                _mySqlstr += "                    apc_modulefrom) "
                _mySqlstr += "     VALUES ('CL', "
                _mySqlstr += "             SYSDATE, "
                _mySqlstr += "             ?, "
                _mySqlstr += "             'DAILY USER COLLECTION', "
                _mySqlstr += "             ?, "
                _mySqlstr += "             'I', "
                _mySqlstr += "             ?, "
                _mySqlstr += "             ?, "
                _mySqlstr += "             'Insert', "
                _mySqlstr += "             ?, "
                _mySqlstr += "             ?, "
                _mySqlstr += "             'Collection')  "
                _myCommand.CommandText = _mySqlstr
                _myCommand.Parameters.Clear()
                _myCommand.Parameters.AddWithValue("?", _usColDto.COL_DOCNO & "")
                _myCommand.Parameters.AddWithValue("?", _usColDto.COL_BEFORE & "")
                _myCommand.Parameters.AddWithValue("?", _usColDto.COL_AFTER & "")
                _myCommand.Parameters.AddWithValue("?", HttpContext.Current.Session("UserCode") & "")
                _myCommand.Parameters.AddWithValue("?", HttpContext.Current.Session("HoCode") & "")
                ' Dns.GetHostName gives the name of the machine running this code, that is the web
                ' server, not the browser client.
                _myCommand.Parameters.AddWithValue("?", System.Net.Dns.GetHostName & "")
                _myCommand.ExecuteNonQuery()

                _mySqlstr = "INSERT "
                _mySqlstr += "INTO dailyusercollection "
                _mySqlstr += "  ( "
                _mySqlstr += "    DUC_SLNO, "
                _mySqlstr += "    DU_NO, "
                _mySqlstr += "    DUC_USCODE, "
                _mySqlstr += "    DUD_DATE, "
                _mySqlstr += "    DUN_AMOUNT, "
                _mySqlstr += "    DUN_CASH, "
                _mySqlstr += "    DUC_REMARKS, "
                _mySqlstr += "    US_CODE, "
                _mySqlstr += "    DUC_FINYEAR, "
                _mySqlstr += "    MH_CODE,DUN_ACTAMOUNT "
                _mySqlstr += "  ) "
                _mySqlstr += "  VALUES "
                _mySqlstr += "  ( ?, "
                _mySqlstr += "    ?, "
                _mySqlstr += "    ?, "
                ' The value bound here is formatted below with hh and tt under InvariantCulture.
                ' For example, 15:05:09 becomes "03:05:09 PM", which this hh12 and am mask parses
                ' back to the same time.
                _mySqlstr += "    TO_DATE (?,'dd/MM/yyyy hh12:mi:ss am') ,"
                _mySqlstr += "    ?, "
                _mySqlstr += "    ?, "
                _mySqlstr += "?,"
                _mySqlstr += "    ?, "
                _mySqlstr += "    ?, "
                _mySqlstr += "    ?,? "
                _mySqlstr += "  )"

                _myCommand.CommandText = _mySqlstr
                _myCommand.Parameters.Clear()
                ' OLE DB binds "?" placeholders by position, so these Add calls must stay in
                ' exactly the column order of the INSERT list above.
                _myCommand.Parameters.AddWithValue("?", _usColDto.COL_DUCSLNO & "")
                _myCommand.Parameters.AddWithValue("?", _usColDto.COL_DOCNO & "")
                _myCommand.Parameters.AddWithValue("?", _usColDto.COL_USER & "")
                _myCommand.Parameters.AddWithValue("?", _usColDto.COL_DATE.ToString("dd/MM/yyyy hh:mm:ss tt", CultureInfo.InvariantCulture))
                ' COL_AMT fills both DUN_AMOUNT and DUN_CASH, so the two columns start equal on
                ' insert.
                _myCommand.Parameters.AddWithValue("?", _usColDto.COL_AMT)
                _myCommand.Parameters.AddWithValue("?", _usColDto.COL_AMT)

                Dim param1 As OleDbParameter
                ' Remarks are bound as an explicit VarChar parameter rather than through
                ' AddWithValue. Calling Trim requires COL_REMARKS to be non-Nothing; otherwise the
                ' exception rolls back everything written so far.
                param1 = New OleDbParameter("?", OleDbType.VarChar)
                param1.Value = _usColDto.COL_REMARKS.Trim().Trim()
                _myCommand.Parameters.Add(param1)

                _myCommand.Parameters.AddWithValue("?", _usColDto.COL_USCODE & "")
                _myCommand.Parameters.AddWithValue("?", _usColDto.COL_FINYEAR & "")
                _myCommand.Parameters.AddWithValue("?", _usColDto.COL_MHCODE & "")
                _myCommand.Parameters.AddWithValue("?", _usColDto.COL_ACTAMT)

                MID = _myCommand.ExecuteNonQuery()

                ' A zero count throws on purpose, so the Catch rolls back the audit row and
                ' doesn't report success.
                If MID <= 0 Then
                    Throw New System.Exception("Daily User Collection Not updated..")
                End If

                ' The comparison is case-sensitive string equality, so only the exact lowercase
                ' "true" triggers the detail rebuild.
                If detlFlag = "true" Then
                    ' Builds the function call text for FillDatatableFromFunction with the session
                    ' head-office code and the collection user inline, each single quote doubled.
                    ' The two TO_DATE bounds span COL_DATE's whole day, from "dd/MM/yyyy 12:00:00
                    ' AM" to "dd/MM/yyyy 11:59:59 PM" of that same date, whatever time COL_DATE
                    ' carries.
                    _mySqlstr = "fN_getuserCashCloseBills('" & (HttpContext.Current.Session("HoCode") & "").Replace("'", "''") & "','" & (_usColDto.COL_USER & "").Replace("'", "''") & "'," _
            & " TO_DATE ('" & _usColDto.COL_DATE.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & " 12:00:00 AM','dd/MM/yyyy hh12:mi:ss am'),"
                    _mySqlstr = _mySqlstr + "TO_DATE ('" & _usColDto.COL_DATE.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & " 11:59:59 PM','dd/MM/yyyy hh12:mi:ss am'))"
                    dt = _myDbFunctions.FillDatatableFromFunction(_mySqlstr)

                    ' Each returned row becomes one DAILYUSERCOLLECTIONDETL row. The code reads
                    ' the columns bltype, StartBill, EndBill, BillCount, Cash, Card, Cheque,
                    ' Credit and Bank by name.
                    For i = 0 To dt.Rows.Count - 1


                        esql = " INSERT INTO DAILYUSERCOLLECTIONDETL (DUC_SLNO, DUC_MODULE, DUC_TRANSTYPE, DUC_FROM_SL, DUC_TO_SL, DUN_BILLCOUNT," _
                            & "DUN_CASH, DUN_CARD, DUN_CHEQUE, DUN_CREDIT, DUN_BANK) "
                        esql += "VALUES(?,'CL',?,?,?,?,?,?,?,?,?) "


                        _myCommand.CommandText = esql
                        _myCommand.Parameters.Clear()
                        _myCommand.Parameters.AddWithValue("?", _usColDto.COL_DUCSLNO & "")
                        _myCommand.Parameters.AddWithValue("?", dt.Rows(i)("bltype") & "")
                        _myCommand.Parameters.AddWithValue("?", dt.Rows(i)("StartBill") & "")
                        _myCommand.Parameters.AddWithValue("?", dt.Rows(i)("EndBill") & "")
                        _myCommand.Parameters.AddWithValue("?", dt.Rows(i)("BillCount"))
                        _myCommand.Parameters.AddWithValue("?", dt.Rows(i)("Cash"))
                        _myCommand.Parameters.AddWithValue("?", dt.Rows(i)("Card"))
                        _myCommand.Parameters.AddWithValue("?", dt.Rows(i)("Cheque"))
                        _myCommand.Parameters.AddWithValue("?", dt.Rows(i)("Credit"))
                        _myCommand.Parameters.AddWithValue("?", dt.Rows(i)("Bank"))
                        _myCommand.ExecuteNonQuery()
                        ' The totals add onto whatever the DTO already holds, so callers should
                        ' pass them at zero. Starting at 0 with rows of Cash 100 and 250 gives
                        ' COL_CASH 350. A DBNull in any of these columns makes the addition throw
                        ' and rolls back the transaction.
                        _usColDto.COL_CASH = _usColDto.COL_CASH + dt.Rows(i)("Cash")
                        _usColDto.COL_CARD = _usColDto.COL_CARD + dt.Rows(i)("Card")
                        _usColDto.COL_CHEQUE = _usColDto.COL_CHEQUE + dt.Rows(i)("Cheque")
                        _usColDto.COL_CREDIT = _usColDto.COL_CREDIT + dt.Rows(i)("Credit")
                        _usColDto.COL_BANK = _usColDto.COL_BANK + dt.Rows(i)("Bank")
                        _usColDto.COL_BILLCNT = _usColDto.COL_BILLCNT + dt.Rows(i)("BillCount")

                    Next
                    ' Only the cash total becomes the actual amount; card, cheque, credit and bank
                    ' totals stay on the DTO but are not summed in. In the example above,
                    ' DUN_ACTAMOUNT becomes 350.
                    _usColDto.COL_ACTAMT = _usColDto.COL_CASH
                    ' This overwrites the DUN_ACTAMOUNT inserted a moment earlier from the
                    ' caller's COL_ACTAMT, and sets the bill count derived from the detail rows.
                    _mySqlstr = "UPDATE DAILYUSERCOLLECTION "
                    _mySqlstr = _mySqlstr + "SET DUN_ACTAMOUNT=?, "
                    _mySqlstr = _mySqlstr + " DUN_ACTBILLCOUNT=? "
                    _mySqlstr = _mySqlstr + "WHERE duc_slno=? "
                    _myCommand.CommandText = _mySqlstr
                    _myCommand.Parameters.Clear()
                    _myCommand.Parameters.AddWithValue("?", _usColDto.COL_ACTAMT)
                    _myCommand.Parameters.AddWithValue("?", _usColDto.COL_BILLCNT)
                    _myCommand.Parameters.AddWithValue("?", _usColDto.COL_DUCSLNO & "")
                    _myCommand.ExecuteNonQuery()
                End If

            Else

                ' On the update path the existing COL_DOCNO from the caller is logged, with action
                ' 'E' and reason 'Update'. No new document or serial number is generated.
                _mySqlstr = " INSERT INTO APPLOG (APC_MODULE, "
                _mySqlstr += "                    APD_DATE, "
                _mySqlstr += "                    APC_DOCNO, "
                _mySqlstr += "                    APC_TYPE, "
                _mySqlstr += "                    APC_BEFORE, "
                _mySqlstr += "                    APC_ACTION, "
                _mySqlstr += "                    APC_AFTER, "
                _mySqlstr += "                    US_CODE, "
                _mySqlstr += "                    APC_REASON, "
                _mySqlstr += "                    apc_mhcode, "
                _mySqlstr += "                    apc_machine, "
                _mySqlstr += "                    apc_modulefrom) "
                _mySqlstr += "     VALUES ('CL', "
                _mySqlstr += "             SYSDATE, "
                _mySqlstr += "             ?, "
                _mySqlstr += "             'DAILY USER COLLECTION', "
                _mySqlstr += "             ?, "
                _mySqlstr += "             'E', "
                _mySqlstr += "             ?, "
                _mySqlstr += "             ?, "
                _mySqlstr += "             'Update', "
                _mySqlstr += "             ?, "
                _mySqlstr += "             ?, "
                _mySqlstr += "             'Collection')  "
                _myCommand.CommandText = _mySqlstr
                _myCommand.Parameters.Clear()
                _myCommand.Parameters.AddWithValue("?", _usColDto.COL_DOCNO & "")
                _myCommand.Parameters.AddWithValue("?", _usColDto.COL_BEFORE & "")
                _myCommand.Parameters.AddWithValue("?", _usColDto.COL_AFTER & "")
                _myCommand.Parameters.AddWithValue("?", HttpContext.Current.Session("UserCode") & "")
                _myCommand.Parameters.AddWithValue("?", HttpContext.Current.Session("HoCode") & "")
                _myCommand.Parameters.AddWithValue("?", System.Net.Dns.GetHostName & "")
                _myCommand.ExecuteNonQuery()

                If detlFlag = "true" Then
                    ' Existing detail rows are deleted before they are regenerated, so saving the
                    ' same collection again replaces its details instead of duplicating them.
                    _myCommand.CommandText = "delete from DAILYUSERCOLLECTIONDETL where DUC_SLNO=?"
                    _myCommand.Parameters.Clear()
                    _myCommand.Parameters.AddWithValue("?", _usColDto.COL_DUCSLNO & "")
                    _myCommand.ExecuteNonQuery()


                    ' Same day-span query as on the insert path, built from the possibly edited
                    ' user and date, so changing either re-derives the details for the new user
                    ' and day.
                    _mySqlstr = "fN_getuserCashCloseBills('" & (HttpContext.Current.Session("HoCode") & "").Replace("'", "''") & "','" & (_usColDto.COL_USER & "").Replace("'", "''") & "'," _
        & " TO_DATE ('" & _usColDto.COL_DATE.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & " 12:00:00 AM','dd/MM/yyyy hh12:mi:ss am'),"
                    _mySqlstr = _mySqlstr + "TO_DATE ('" & _usColDto.COL_DATE.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & " 11:59:59 PM','dd/MM/yyyy hh12:mi:ss am'))"
                    dt = _myDbFunctions.FillDatatableFromFunction(_mySqlstr)

                    For i = 0 To dt.Rows.Count - 1

                        esql = " INSERT INTO DAILYUSERCOLLECTIONDETL (DUC_SLNO, DUC_MODULE, DUC_TRANSTYPE, DUC_FROM_SL, DUC_TO_SL, DUN_BILLCOUNT," _
                            & "DUN_CASH, DUN_CARD, DUN_CHEQUE, DUN_CREDIT, DUN_BANK) "
                        esql += "VALUES(?,'CL',?,?,?,?,?,?,?,?,?) "
                        _myCommand.CommandText = esql
                        _myCommand.Parameters.Clear()
                        _myCommand.Parameters.AddWithValue("?", _usColDto.COL_DUCSLNO & "")
                        _myCommand.Parameters.AddWithValue("?", dt.Rows(i)("bltype") & "")
                        _myCommand.Parameters.AddWithValue("?", dt.Rows(i)("StartBill") & "")
                        _myCommand.Parameters.AddWithValue("?", dt.Rows(i)("EndBill") & "")
                        _myCommand.Parameters.AddWithValue("?", dt.Rows(i)("BillCount"))
                        _myCommand.Parameters.AddWithValue("?", dt.Rows(i)("Cash"))
                        _myCommand.Parameters.AddWithValue("?", dt.Rows(i)("Card"))
                        _myCommand.Parameters.AddWithValue("?", dt.Rows(i)("Cheque"))
                        _myCommand.Parameters.AddWithValue("?", dt.Rows(i)("Credit"))
                        _myCommand.Parameters.AddWithValue("?", dt.Rows(i)("Bank"))
                        _myCommand.ExecuteNonQuery()
                        _usColDto.COL_CASH = _usColDto.COL_CASH + dt.Rows(i)("Cash")
                        _usColDto.COL_CARD = _usColDto.COL_CARD + dt.Rows(i)("Card")
                        _usColDto.COL_CHEQUE = _usColDto.COL_CHEQUE + dt.Rows(i)("Cheque")
                        _usColDto.COL_CREDIT = _usColDto.COL_CREDIT + dt.Rows(i)("Credit")
                        _usColDto.COL_BANK = _usColDto.COL_BANK + dt.Rows(i)("Bank")
                        _usColDto.COL_BILLCNT = _usColDto.COL_BILLCNT + dt.Rows(i)("BillCount")

                    Next
                    ' The update just below sets the same two values again. When detlFlag is not
                    ' "true", the caller's COL_ACTAMT and COL_BILLCNT are written unchanged.
                    _usColDto.COL_ACTAMT = _usColDto.COL_CASH
                    _mySqlstr = "UPDATE DAILYUSERCOLLECTION "
                    _mySqlstr = _mySqlstr + "SET DUN_ACTAMOUNT=?, "
                    _mySqlstr = _mySqlstr + " DUN_ACTBILLCOUNT=? "
                    _mySqlstr = _mySqlstr + "WHERE duc_slno=? "
                    _myCommand.CommandText = _mySqlstr
                    _myCommand.Parameters.Clear()
                    _myCommand.Parameters.AddWithValue("?", _usColDto.COL_ACTAMT)
                    _myCommand.Parameters.AddWithValue("?", _usColDto.COL_BILLCNT)
                    _myCommand.Parameters.AddWithValue("?", _usColDto.COL_DUCSLNO & "")
                    _myCommand.ExecuteNonQuery()
                End If

                ' The final update rewrites the editable header fields. As with the insert,
                ' COL_AMT goes to both DUN_AMOUNT and DUN_CASH, and the parameter order must match
                ' the SET list followed by the WHERE key.
                _mySqlstr = "UPDATE DAILYUSERCOLLECTION "
                _mySqlstr = _mySqlstr + "SET DUC_USCODE=?, "
                _mySqlstr = _mySqlstr + "  DUD_DATE    =  TO_DATE (?,'dd/MM/yyyy hh12:mi:ss am') ,"
                _mySqlstr = _mySqlstr + "  DUN_AMOUNT  =?, "
                _mySqlstr = _mySqlstr + "  DUN_CASH    =?, "
                _mySqlstr = _mySqlstr + "  DUC_REMARKS =?, "
                _mySqlstr = _mySqlstr + "  US_CODE     =?, "
                _mySqlstr = _mySqlstr + "  DUN_ACTAMOUNT=?, "
                _mySqlstr = _mySqlstr + "  DUN_ACTBILLCOUNT=? "
                _mySqlstr = _mySqlstr + " WHERE duc_slno=? "
                _myCommand.CommandText = _mySqlstr
                _myCommand.Parameters.Clear()
                _myCommand.Parameters.AddWithValue("?", _usColDto.COL_USER & "")
                _myCommand.Parameters.AddWithValue("?", _usColDto.COL_DATE.ToString("dd/MM/yyyy hh:mm:ss tt", CultureInfo.InvariantCulture))
                _myCommand.Parameters.AddWithValue("?", _usColDto.COL_AMT)
                _myCommand.Parameters.AddWithValue("?", _usColDto.COL_AMT)

                Dim param1 As OleDbParameter
                param1 = New OleDbParameter("?", OleDbType.VarChar)
                param1.Value = _usColDto.COL_REMARKS.Trim().Trim()
                _myCommand.Parameters.Add(param1)

                _myCommand.Parameters.AddWithValue("?", _usColDto.COL_USCODE & "")
                _myCommand.Parameters.AddWithValue("?", _usColDto.COL_ACTAMT)
                _myCommand.Parameters.AddWithValue("?", _usColDto.COL_BILLCNT)
                _myCommand.Parameters.AddWithValue("?", _usColDto.COL_DUCSLNO & "")

                MID = _myCommand.ExecuteNonQuery()
                ' Zero rows means no record has this DUC_SLNO; throwing rolls back the APPLOG row
                ' and any detail changes already made.
                If MID <= 0 Then
                    Throw New System.Exception("Daily User Collection Not updated..")
                End If
            End If

            ' Commit happens only after every statement on the chosen path has succeeded.
            tran.Commit()

            Return _usColDto.COL_DUCSLNO

        Catch ex As System.Exception
            ' Rolls back every statement issued through this transaction before the failure is
            ' logged.
            If tran IsNot Nothing Then tran.Rollback()
            _appSett.SaveTextToFile("Method : " + _
                                    System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + _
                                    System.Reflection.MethodBase.GetCurrentMethod().Name + _
                                    " , Exception: " + ex.Message + _
                                    " Exception Path : " + HttpContext.Current.Request.RawUrl + _
                                     " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False

        Finally
            _myCommand.Dispose()
            _myConnection.Dispose()
        End Try

    End Function

End Class
