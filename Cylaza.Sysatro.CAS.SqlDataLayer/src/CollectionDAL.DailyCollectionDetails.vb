' Reads and cancels daily user collection records in the DAILYUSERCOLLECTION table over OLE DB
' connections built from the AppSettings connection string. The cancel path writes an APPLOG audit
' row and flags the collection record inside one transaction, so both changes commit or neither
' does. The two listing queries share one column list and user joins, and they differ only in how
' their filters arrive. Both limit rows to the session HoCode when the HOSPITAL table reports a
' central hospital. Each method opens and disposes its own connection and logs failures through
' SaveTextToFile. QuoteLiteral escapes values that are spliced directly into the function-call
' text.
Imports System.Data.Sql
Imports System.Data.SqlClient
Imports Cylaza.Sysatro.CAS.Core
Imports System.Collections.Generic

Partial Public Class CollectionDAL



    ''' <summary>
    ''' Returns True only when the audit insert succeeds and the update changes at least one row. On
    ''' any exception it rolls back, logs and returns False rather than throwing.
    ''' </summary>
    Public Function CancelUserCollectionDetails(ByVal _usColDto As UserCollectionDto) As Boolean

        Dim cmd As New System.Data.OleDb.OleDbCommand
        Dim con As System.Data.OleDb.OleDbConnection
        Dim TRAN As System.Data.OleDb.OleDbTransaction = Nothing
        Dim Sqlstring As String
        Dim obj As New AppSettings

        con = New OleDb.OleDbConnection

        Try

            con.ConnectionString = obj.GetConnectionString()
            con.Open()
            cmd.Connection = con
            ' Both statements run through this one command, so it carries the transaction. OLE DB
            ' refuses to execute a command that has no Transaction set while the connection has a
            ' pending local transaction.
            TRAN = con.BeginTransaction()
            cmd.Transaction = TRAN


            Sqlstring = " INSERT INTO APPLOG (APC_MODULE, "
            Sqlstring = Sqlstring & "                    APD_DATE, "
            Sqlstring = Sqlstring & "                    APC_DOCNO, "
            Sqlstring = Sqlstring & "                    APC_TYPE, "
            Sqlstring = Sqlstring & "                    APC_BEFORE, "
            Sqlstring = Sqlstring & "                    APC_ACTION, "
            Sqlstring = Sqlstring & "                    APC_AFTER, "
            Sqlstring = Sqlstring & "                    US_CODE, "
            Sqlstring = Sqlstring & "                    APC_REASON, "
            Sqlstring = Sqlstring & "                    apc_mhcode, "
            Sqlstring = Sqlstring & "                    apc_machine, "
            Sqlstring = Sqlstring & "                    apc_modulefrom) "
            ' OLE DB binds "?" markers by position and ignores the names given to AddWithValue.
            ' Each parameter is therefore added right after its marker is appended, giving the
            ' order document number, before value, user code, HoCode. The module, type, action,
            ' reason and source values are fixed literals.
            Sqlstring = Sqlstring & "     VALUES ('" & "CL" & "', "
            Sqlstring = Sqlstring & "             SYSDATE, "
            Sqlstring = Sqlstring & "             ?, "
            ' A null DTO value is replaced by an empty string, so the parameter value is never
            ' Nothing.
            cmd.Parameters.AddWithValue("?", If(_usColDto.COL_DOCNO, ""))
            Sqlstring = Sqlstring & "             '" & "DAILY USER COLLECTION" & "', "
            Sqlstring = Sqlstring & "             ?, "
            cmd.Parameters.AddWithValue("?", If(_usColDto.COL_BEFORE, ""))
            Sqlstring = Sqlstring & "             '" & "C" & "', "
            Sqlstring = Sqlstring & "             '" & "Cancelled" & "', "
            Sqlstring = Sqlstring & "             ?, "
            ' Convert.ToString turns a missing session entry into an empty string instead of
            ' throwing.
            cmd.Parameters.AddWithValue("?", Convert.ToString(System.Web.HttpContext.Current.Session("UserCode")))
            Sqlstring = Sqlstring & "             '" & "Cancel" & "', "
            Sqlstring = Sqlstring & "             ?, "
            cmd.Parameters.AddWithValue("?", Convert.ToString(System.Web.HttpContext.Current.Session("HoCode")))
            ' The machine recorded is the host running this code, taken from Dns.GetHostName.
            Sqlstring = Sqlstring & "             '" & System.Net.Dns.GetHostName() & "', "
            Sqlstring = Sqlstring & "             '" & "Collection" & "')  "

            cmd.CommandText = Sqlstring

            cmd.ExecuteNonQuery()

            ' Without clearing, the four audit parameters would stay on the command and be bound
            ' ahead of the update's single marker.
            cmd.Parameters.Clear()
            Sqlstring = "UPDATE DAILYUSERCOLLECTION SET DUC_CANCEL='Y' WHERE duc_slno=? "
            cmd.Parameters.AddWithValue("?", If(_usColDto.COL_DUCSLNO, ""))
            cmd.CommandText = Sqlstring
            ' A count of zero means no row has that serial number. Throwing sends control to the
            ' catch block, which rolls back the audit row already inserted.
            Dim count As Integer = cmd.ExecuteNonQuery()
            If count <= 0 Then
                Throw New Exception("Daily User Collection Not updated..")
            End If

            TRAN.Commit()

            Return True
        Catch ex As Exception

            ' TRAN is still Nothing if Open or BeginTransaction failed, and then there is nothing
            ' to roll back.
            If TRAN IsNot Nothing Then
                If TRAN IsNot Nothing Then TRAN.Rollback()
            End If
            obj.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")

            Return False
        Finally

            ' Runs on every path, including after the Return statements above.
            cmd.Dispose()
            con.Dispose()

        End Try

    End Function


    ''' <summary>
    ''' Builds the listing from the DTO, adding an AND clause only for each non-empty field. When
    ''' COL_DUCSLNO is given, the date range is skipped and rows are chosen by serial number alone.
    ''' Returns Nothing on failure, so callers must test for Nothing rather than for an empty table.
    ''' </summary>
    Public Function GetUserDailyCollectionDetails(ByVal _ucolDto As UserCollectionDto) As DataTable

        Dim obj As New AppSettings
        Dim cmd As New System.Data.OleDb.OleDbCommand
        Dim con As New System.Data.OleDb.OleDbConnection
        Dim dt As New DataTable
        Dim strsql As String = ""
        Dim cashHo As Object
        Try

            con.ConnectionString = obj.GetConnectionString()
            con.Open()
            cmd.Connection = con
            ' ExecuteScalar returns the first column of the first HOSPITAL row, and NVL maps a
            ' null flag to 'N'.
            strsql = "SELECT NVL(HOC_CENTRALHOSPITAL,'N') FROM HOSPITAL"
            cmd.CommandText = strsql
            cashHo = cmd.ExecuteScalar

            ' SLNO numbers rows by date, newest first, matching the final ORDER BY so row 1 is the
            ' latest. U1 is joined on DUC_USCODE (the collection's user) and U2 on US_CODE (the
            ' entering user). DECODE gives 'Cancelled' for 'Y' and null otherwise.
            strsql = "SELECT   ROW_NUMBER() OVER (  ORDER BY DUD_DATE DESC) SLNO, "
            strsql = strsql & "  DUC_SLNO, "
            strsql = strsql & "  INITCAP(U1.USC_NAME) ""USER"","
            strsql = strsql & "  DU_NO, "
            strsql = strsql & "  DUC_USCODE USER_CODE, "
            strsql = strsql & "  to_char(dud_date,'dd/MM/yyyy hh12:mi:ss AM') ""DATE"", "
            strsql = strsql & "  DUN_AMOUNT AMOUNT, "
            strsql = strsql & "  DUN_ACTAMOUNT ACT_AMOUNT, "
            strsql = strsql & "  DUN_ACTBILLCOUNT BILLCOUNT, "
            strsql = strsql & "  INITCAP(DUC_REMARKS) REMARKS , "
            strsql = strsql & "  DECODE(NVL(DUC_CANCEL,'N'),'Y','Cancelled') STATUS, "
            strsql = strsql & "  INITCAP(U2.USC_NAME) ""ENTEREDUSER"""
            strsql = strsql & "  FROM DAILYUSERCOLLECTION, USERS U1,  USERS U2 "
            strsql = strsql & "  WHERE U1.US_CODE=DAILYUSERCOLLECTION.DUC_USCODE "
            strsql = strsql & "    AND U2.US_CODE=DAILYUSERCOLLECTION.US_CODE "
            ' Clauses are appended in the same order their parameters are added: user code,
            ' document number, cancel flag, HoCode, then serial numbers.
            If _ucolDto.COL_USCODE <> "" Then
                strsql = strsql & " AND DUC_USCODE=? "
                cmd.Parameters.AddWithValue("?", _ucolDto.COL_USCODE)
            End If
            If _ucolDto.COL_DOCNO <> "" Then
                strsql = strsql & " AND DU_NO=? "
                cmd.Parameters.AddWithValue("?", _ucolDto.COL_DOCNO)
            End If
            If _ucolDto.COL_CANCEL <> "" Then
                strsql = strsql & " AND NVL(DUC_CANCEL,'N')=? "
                cmd.Parameters.AddWithValue("?", _ucolDto.COL_CANCEL)
            End If
            ' When the central flag is 'Y', only rows whose MH_CODE equals the trimmed session
            ' HoCode are returned.
            If cashHo = "Y" Then
                strsql = strsql & "  AND DAILYUSERCOLLECTION.MH_CODE=? "
                cmd.Parameters.AddWithValue("?", System.Web.HttpContext.Current.Session("HoCode").ToString.Trim)
            End If
            If _ucolDto.COL_DUCSLNO <> "" Then
                ' Each comma-separated serial number gets its own marker and parameter. For
                ' example, "12,15" yields " AND DUC_SLNO in (?,?) " bound to "12" then "15".
                Dim lst As String() = _ucolDto.COL_DUCSLNO.Split(",")
                If lst.Count > 0 Then
                    Dim marks As New List(Of String)
                    For Each slno As String In lst
                        marks.Add("?")
                        cmd.Parameters.AddWithValue("?", slno)
                    Next
                    strsql = strsql & " AND DUC_SLNO in (" & String.Join(",", marks) & ") "
                Else
                    strsql = strsql & " AND DUC_SLNO=? "
                    cmd.Parameters.AddWithValue("?", _ucolDto.COL_DUCSLNO)
                End If

            Else
                ' Invariant culture keeps the day/month order matching the dd/MM/yyyy mask. The
                ' range runs from 00:00:00 of the from-date to 23:59:59 of the to-date, so both
                ' end days are included.
                strsql = strsql & " AND DUD_DATE >=TO_DATE ('" & _ucolDto.COL_FDATE.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00', 'dd/MM/yyyy hh24:mi:ss') "
                strsql = strsql & " AND DUD_DATE <=TO_DATE ('" & _ucolDto.COL_TDATE.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59', 'dd/MM/yyyy hh24:mi:ss') "
            End If


            strsql = strsql & "     ORDER BY DUD_DATE DESC "
            cmd.CommandText = strsql
            ' Load reads every row before the Using block closes the reader.
            Using rDr As System.Data.OleDb.OleDbDataReader = cmd.ExecuteReader()
                dt.Load(rDr)
            End Using
            con.Close()

            Return dt

        Catch ex As Exception

            obj.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")

            Return Nothing

        Finally

            cmd.Dispose()
            con.Dispose()

        End Try

    End Function


    ''' <summary>
    ''' Runs the same query as GetUserDailyCollectionDetails, but the date range is always applied
    ''' and filters come as optional arguments. pUsname matches the collection user's name, while
    ''' cUsname and cUsCode match the entering user. Returns Nothing on failure.
    ''' </summary>
    Public Function GetDailyCollectionDetails(ByVal fdate As Date, ByVal tdate As Date, Optional ByVal docno As String = "", Optional ByVal pUsname As String = "", Optional ByVal cUsCode As String = "", Optional ByVal cUsname As String = "", Optional ByVal cancelFlag As String = "") As DataTable

        Dim obj As New AppSettings
        Dim cmd As New System.Data.OleDb.OleDbCommand
        Dim con As New System.Data.OleDb.OleDbConnection
        Dim dt As New DataTable
        Dim strsql As String = ""
        Dim cashHo As Object

        Try

            con.ConnectionString = obj.GetConnectionString()
            con.Open()
            cmd.Connection = con
            strsql = "SELECT NVL(HOC_CENTRALHOSPITAL,'N') FROM HOSPITAL"
            cmd.CommandText = strsql
            cashHo = cmd.ExecuteScalar

            strsql = "SELECT   ROW_NUMBER() OVER (  ORDER BY DUD_DATE DESC) SLNO, "
            strsql = strsql & "  DUC_SLNO, "
            strsql = strsql & "  INITCAP(U1.USC_NAME) ""USER"","
            strsql = strsql & "  DU_NO, "
            strsql = strsql & "  DUC_USCODE USER_CODE, "
            strsql = strsql & "  to_char(dud_date,'dd/MM/yyyy hh12:mi:ss AM') ""DATE"", "
            strsql = strsql & "  DUN_AMOUNT AMOUNT, "
            strsql = strsql & "  DUN_ACTAMOUNT ACT_AMOUNT, "
            strsql = strsql & "  DUN_ACTBILLCOUNT BILLCOUNT, "
            strsql = strsql & "  INITCAP(DUC_REMARKS) REMARKS , "
            strsql = strsql & "  DECODE(NVL(DUC_CANCEL,'N'),'Y','Cancelled') STATUS, "
            strsql = strsql & "  INITCAP(U2.USC_NAME) ""ENTEREDUSER"""
            strsql = strsql & "  FROM DAILYUSERCOLLECTION, USERS U1,  USERS U2 "
            strsql = strsql & "  WHERE U1.US_CODE=DAILYUSERCOLLECTION.DUC_USCODE "
            strsql = strsql & "    AND U2.US_CODE=DAILYUSERCOLLECTION.US_CODE "
            ' The document-number and HoCode markers precede the date clauses, which hold no
            ' markers, and the name, code and cancel filters come after. Parameters are added in
            ' that same order.
            If docno.Length > 0 Then
                strsql = strsql & " AND DU_NO=? "
                cmd.Parameters.AddWithValue("?", docno)
            End If
            If cashHo = "Y" Then
                strsql = strsql & "  AND DAILYUSERCOLLECTION.MH_CODE=? "
                cmd.Parameters.AddWithValue("?", System.Web.HttpContext.Current.Session("HoCode").ToString.Trim)
            End If
            strsql = strsql & " AND DUD_DATE >=TO_DATE ('" & fdate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00', 'dd/MM/yyyy hh24:mi:ss') "
            strsql = strsql & " AND DUD_DATE <=TO_DATE ('" & tdate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59', 'dd/MM/yyyy hh24:mi:ss') "

            If pUsname.Length > 0 Then
                ' Upper-casing both the column and the argument makes the match case-insensitive,
                ' and the SQL wraps the value in % for a substring search. For example, "ann"
                ' matches a stored name of "JOANNE".
                strsql = strsql & " AND upper(U1.USC_NAME) like '%' || ? || '%' "
                cmd.Parameters.AddWithValue("?", pUsname.ToUpper.Replace("'", ""))
            End If

            If cUsname.Length > 0 Then
                strsql = strsql & " AND upper(U2.USC_NAME) like '%' || ? || '%' "
                cmd.Parameters.AddWithValue("?", cUsname.ToUpper.Replace("'", ""))
            End If

            If cUsCode.Length > 0 Then
                strsql = strsql & " AND U2.US_CODE= ? "
                ' Upper-casing the argument lets a lower-case code match stored values, and
                ' likewise lets 'y' match the 'Y' cancel flag compared below.
                cmd.Parameters.AddWithValue("?", cUsCode.ToUpper)
            End If

            If cancelFlag.Length > 0 Then
                strsql = strsql & " AND NVL(DUC_CANCEL,'N')= ? "
                cmd.Parameters.AddWithValue("?", cancelFlag.ToUpper)
            End If
            strsql = strsql & "     ORDER BY DUD_DATE DESC "
            cmd.CommandText = strsql
            Using rDr As System.Data.OleDb.OleDbDataReader = cmd.ExecuteReader()
                dt.Load(rDr)
            End Using
            con.Close()

            Return dt

        Catch ex As Exception

            obj.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")

            Return Nothing

        Finally

            cmd.Dispose()
            con.Dispose()

        End Try

    End Function


    ''' <summary>
    ''' Builds a call to fN_getuserCashCloseBills with the session HoCode, the user and the start
    ''' and end of COL_DATE, then returns the table produced by FillDatatableFromFunction. Unlike
    ''' the other reads, a failure is logged and rethrown as a new generic exception.
    ''' </summary>
    Public Function GetUserCashCloseBills(ByVal _usColDto As UserCollectionDto) As DataTable

        Dim obj As New AppSettings
        Dim facade As ClassDbFunctions
        Dim cmd As New System.Data.OleDb.OleDbCommand
        Dim con As New System.Data.OleDb.OleDbConnection
        Dim dt As New DataTable
        facade = New ClassDbFunctions
        Dim strsql As String = ""
        Try

            con.ConnectionString = obj.GetConnectionString()
            con.Open()
            cmd.Connection = con
            ' These values sit inside quoted literals in the call text rather than in parameters,
            ' so QuoteLiteral doubles any single quotes they contain.
            strsql = "fN_getuserCashCloseBills('" & QuoteLiteral(System.Web.HttpContext.Current.Session("HoCode")) & "','" & QuoteLiteral(_usColDto.COL_USER) & "',"
            ' The two bounds use a 12-hour mask, 12:00:00 AM to 11:59:59 PM, to cover the whole of
            ' COL_DATE.
            strsql = strsql & " TO_DATE ('" & _usColDto.COL_DATE.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 12:00:00 AM','dd/MM/yyyy hh12:mi:ss am'),"
            strsql = strsql & "TO_DATE ('" & _usColDto.COL_DATE.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 11:59:59 PM','dd/MM/yyyy hh12:mi:ss am'))"
            dt = facade.FillDatatableFromFunction(strsql)

            con.Close()

            Return dt

        Catch ex As Exception
            obj.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' The caller receives only this fixed message; the original exception detail is kept
            ' only in the log.
            Throw New Exception("Failed to History.")
        Finally

            cmd.Dispose()
            con.Dispose()

        End Try

    End Function

    ''' <summary>
    ''' Convert.ToString turns Nothing into an empty string, and each single quote is doubled, so
    ''' a'b becomes a''b and stays inside its SQL literal.
    ''' </summary>
    Private Shared Function QuoteLiteral(ByVal value As Object) As String
        Return Convert.ToString(value).Replace("'", "''")
    End Function


End Class
