' Reads and saves frequency (dose-schedule) data held in Oracle-style tables, through either an
' OracleClient or an OleDb connection. GetFrequencies left-joins the active master rows to the
' caller's favourite rows, and SaveFrequencyFavourites rewrites those favourite rows inside one
' transaction. GetFrequencyFirstDosetime finds the next scheduled time, and CheckValidMedicine
' tests whether an active item code exists. Every query takes its values through AddParameter or
' AddOleDbParameter, which add the value to the command and return the placeholder text. The SQL
' text and the parameter collection must therefore be built in the same order. The sClinicalUser
' field is reloaded from settings at the start of the methods that use it.
Imports System.Data
Imports System
Imports System.Data.SqlClient
Imports System.Web
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Core.Exceptions
Imports Cylaza.Sysatro.CAS.CoreClasses

Public Class FrequencyDAL
    ''' <summary>
    ''' Schema prefix put in front of table names; GetFrequencies and SaveFrequencyFavourites
    ''' overwrite it on each call, so it is per-call state kept on the instance.
    ''' </summary>
    Private sClinicalUser As String = ""

    ''' <summary>
    ''' Returns every active master row with favourite flags for DoCode, ConsultType and the session
    ''' HOCODE, optionally limited to favourites and filtered by text; after logging, any exception
    ''' gives Nothing.
    ''' </summary>
    Public Function GetFrequencies(ByVal DoCode As String, Optional ByVal bFavourites As Boolean = True, Optional ByVal sFilter As String = "", Optional ByVal ConsultType As String = "O",
                                    Optional ByVal Regionallan As String = "N") As DataTable

        Dim _appSettings As New AppSettings
        Dim SqlConn As New OleDb.OleDbConnection
        Dim SqlCmd As OleDb.OleDbCommand = New OleDb.OleDbCommand
        Dim dtmed As New DataTable
        Dim strSql As String = ""
        Dim sMedWhere As String = ""
        Dim OraConn As New OracleClient.OracleConnection
        Dim OraCmd As New OracleClient.OracleCommand

        Try
            sClinicalUser = _appSettings.GetClinicalUser()
            ' Regionallan "Y" opens the OracleClient connection from GetConnectionStringForFunc;
            ' any other value opens OleDb. Only one connection is opened, but Finally disposes
            ' both.
            If Regionallan = "Y" Then
                OraConn.ConnectionString = _appSettings.GetConnectionStringForFunc()
                OraConn.Open()
                OraCmd.Connection = OraConn
            Else

                SqlConn.ConnectionString = _appSettings.GetConnectionString()
                SqlConn.Open()
                SqlCmd.Connection = SqlConn


            End If


            ' The (+) marks on B make this an outer join, so master rows with no favourite row
            ' still appear; the B conditions also carry (+), so they narrow the join instead of
            ' dropping master rows.
            strSql = "    SELECT A.FM_CODE,"
            strSql = strSql & "  A.DS_CODE,"
            strSql = strSql & "     A.DSC_DESC,"
            strSql = strSql & "     A.DSC_ALIAS DSC_ALIAS,"
            strSql = strSql & "     A.QTY,"
            strSql = strSql & "     A.DURATION,"
            strSql = strSql & "     A.DURTYPE,"
            strSql = strSql & "     NVL(A.DSC_AUTOFREQTIMECHANGE,'N') AUTOTIMECHANGE,"
            ' dosagecount is 'Y' when any freqsubdetl row exists for the code, and 'N' when the
            ' count is 0.
            strSql = strSql & "  DECODE("
            strSql = strSql & " (SELECT COUNT(*) FROM freqsubdetl WHERE freqsubdetl.fm_code(+)=A.fm_code"
            strSql = strSql & " ),0,'N','Y') dosagecount,"
            strSql = strSql & " DECODE( B.DS_CODE,NULL,'N','Y') Favourite , "
            strSql = strSql & "  NVL(B.DR_RANK,0) drrank ,"
            ' firstDoseTime is the earliest freqdetl time later than the current HH24MI, prefixed
            ' with today's date; when none is later, NVL falls back to the earliest time prefixed
            ' with tomorrow's date. Example: times 08:00 and 20:00 at 21:30 give tomorrow's date
            ' and 08:00 AM.
            strSql = strSql & " NVL((SELECT decode(MIN(FMN_TIME),null,'', to_char(sysdate,'dd/MM/yyyy') ||' ' || TO_CHAR (MIN(FMN_TIME), 'hh:mi AM')) "
            strSql = strSql & " FROM freqdetl "
            strSql = strSql & " WHERE TO_NUMBER (TO_CHAR (FMN_TIME, 'HH24MI')) >TO_NUMBER (TO_CHAR (sysdate, 'HH24MI'))"
            strSql = strSql & " AND freqdetl.fm_code(+)                        =A.fm_code"
            strSql = strSql & " ), (SELECT to_char(sysdate+1,'dd/MM/yyyy') ||' ' || TO_CHAR (MIN(FMN_TIME), 'hh:mi AM')"
            strSql = strSql & " FROM freqdetl "
            strSql = strSql & " WHERE freqdetl.fm_code(+) =A.fm_code"
            strSql = strSql & " )) firstDoseTime,nvl(DSC_ONETIMEONLY,'N') DSC_ONETIMEONLY "
            strSql = strSql & "   FROM " & sClinicalUser & "dosagemast A," & sClinicalUser & " drdosage B"
            strSql = strSql & "  WHERE "
            strSql = strSql & "          DSC_Status='Y'"
            strSql = strSql & "          AND A.DS_CODE=B.DS_CODE(+)"
            ' Each AddParameter call appends its value and returns its placeholder, so
            ' concatenation order equals binding order: OleDb "?" binds by position, and Oracle
            ' names run :p0, :p1, and so on.
            strSql = strSql & "          AND B.DO_CODE(+)=" & AddParameter(Regionallan = "Y", OraCmd, SqlCmd, DoCode)
            strSql = strSql & "          AND  B.CONSULT_TYPE(+)=" & AddParameter(Regionallan = "Y", OraCmd, SqlCmd, ConsultType)
            ' Requiring a matched B row discards unmatched master rows, so the result holds
            ' favourites only.
            If bFavourites Then
                strSql = strSql & "          and  decode( B.DS_CODE,null,'N','Y')='Y'"
            End If
            strSql = strSql & "  AND B.DDC_MHCODE(+)= " & AddParameter(Regionallan = "Y", OraCmd, SqlCmd, HttpContext.Current.Session("HOCODE"))
            ' The Oracle branch matches and sorts on DSC_DOSAGEREGLANG, case-insensitively,
            ' because both the column and the filter are upper-cased.
            If Regionallan = "Y" Then
                If sFilter <> String.Empty Then
                    strSql = strSql & "          AND upper(DSC_DOSAGEREGLANG) LIKE '%' || " & AddParameter(True, OraCmd, SqlCmd, sFilter.ToUpper()) & " || '%'"
                End If

                strSql = strSql & "  order by DSC_DOSAGEREGLANG "
                OraCmd.CommandText = strSql
                ' Load reads every row before the reader is disposed, and the table outlives the
                ' connection.
                Using oracleReader = OraCmd.ExecuteReader()
                    dtmed.Load(oracleReader)
                End Using
                OraConn.Close()
            Else
                ' The OleDb branch applies the same substring match to DSC_ALIAS.
                If sFilter <> String.Empty Then
                    strSql = strSql & "          AND upper(DSC_ALIAS) LIKE '%' || " & AddParameter(False, OraCmd, SqlCmd, sFilter.ToUpper()) & " || '%'"
                End If
                ' A second parameter carries the same filter because positional "?" values cannot
                ' be reused. Rows sort by where the filter first occurs in the alias, then by
                ' alias; for filter "BD", "BD 1" (position 1) comes before "TBD" (position 2).
                ' With no filter, rows sort by rank, then alias.
                If sFilter.Length > 0 Then
                    strSql = strSql & "          ORDER BY instr(upper(DSC_ALIAS)," & AddParameter(False, OraCmd, SqlCmd, sFilter.ToUpper()) & "),  A.DSC_ALIAS   "
                Else
                    strSql = strSql & "          ORDER BY NVL(B.DR_RANK,0),  A.DSC_ALIAS  "
                End If


                SqlCmd.CommandText = strSql
                Using SqlReader = SqlCmd.ExecuteReader()
                    dtmed.Load(SqlReader)
                End Using
                SqlConn.Close()
            End If

            Return dtmed
        Catch ex As Exception
            ' Logs the class, method, message and request URL; callers receive Nothing and must
            ' check for it.
            _appSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            SqlCmd.Dispose()
            SqlConn.Dispose()
            OraCmd.Dispose()
            OraConn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' For each DTO, deletes the row keyed by DoCode, dscode and ConsultType, then inserts it again
    ''' only when Favourites is True. An unmarked item is therefore removed, and a marked one is
    ''' rewritten with its rank, session hospital code, user and sysdate. Returns True after commit;
    ''' any failure throws.
    ''' </summary>
    Public Function SaveFrequencyFavourites(ByVal _FreqList As List(Of FrequencyDTO)) As Boolean
        Dim _appSettings As New AppSettings
        Dim iDataLayer As New ClassDbFunctions
        Dim SqlConn As New OleDb.OleDbConnection
        Dim sqlCmd As OleDb.OleDbCommand = New OleDb.OleDbCommand
        Dim transaction As OleDb.OleDbTransaction = Nothing
        Dim iSerial As Integer = 0
        Dim sqlStr As String = ""
        Dim sSerialStr As String = ""

        Try
            sClinicalUser = _appSettings.GetClinicalUser()
            SqlConn.ConnectionString = _appSettings.GetConnectionString()
            SqlConn.Open()
            sqlCmd.Connection = SqlConn
            transaction = SqlConn.BeginTransaction
            sqlCmd.Transaction = transaction

            For Each FreqObj As FrequencyDTO In _FreqList
                With FreqObj
                    ' Parameters are cleared per statement so the "?" positions and the p0
                    ' numbering start afresh for each command.
                    sqlCmd.Parameters.Clear()
                    sqlStr = "DELETE FROM  " & sClinicalUser & " DRDOSAGE WHERE DO_CODE=? "
                    AddOleDbParameter(sqlCmd, .DoCode)
                    sqlStr = sqlStr & " AND DS_CODE=?"
                    AddOleDbParameter(sqlCmd, .dscode)
                    sqlStr = sqlStr & " AND CONSULT_TYPE=?"
                    AddOleDbParameter(sqlCmd, .ConsultType)
                    sqlCmd.CommandText = sqlStr
                    sqlCmd.ExecuteNonQuery()

                    If .Favourites = True Then
                        sqlCmd.Parameters.Clear()
                        sqlStr = " Insert Into " & sClinicalUser & "DRDOSAGE( "
                        sqlStr = sqlStr & "DO_CODE,DS_CODE, "
                        sqlStr = sqlStr & "CONSULT_TYPE,DP_CODE,SP_CODE,DR_RANK,DDC_MHCODE,US_CODE,DDD_EDTDATE "
                        sqlStr = sqlStr & ")Values("
                        sqlStr = sqlStr & "? ,"
                        AddOleDbParameter(sqlCmd, .DoCode)
                        sqlStr = sqlStr & "?,"
                        AddOleDbParameter(sqlCmd, .dscode)
                        sqlStr = sqlStr & "?,"
                        AddOleDbParameter(sqlCmd, .ConsultType)
                        sqlStr = sqlStr & "?,"
                        AddOleDbParameter(sqlCmd, .DP_code)
                        sqlStr = sqlStr & "?,"
                        AddOleDbParameter(sqlCmd, .SP_code)
                        sqlStr = sqlStr & "?,"
                        AddOleDbParameter(sqlCmd, .DrRank)
                        sqlStr = sqlStr & "?,"
                        ' Hospital and user codes come from the session, not the DTO, so this
                        ' needs a live HttpContext.
                        AddOleDbParameter(sqlCmd, HttpContext.Current.Session("hocode"))
                        sqlStr = sqlStr & "?,sysdate"
                        AddOleDbParameter(sqlCmd, HttpContext.Current.Session("UserCode"))
                        sqlStr = sqlStr & ") "
                        sqlCmd.CommandText = sqlStr
                        sqlCmd.ExecuteNonQuery()
                    End If

                End With
            Next
            ' Commit happens only after the whole list, so a failure on any item leaves none of
            ' the changes applied.
            transaction.Commit()
            SqlConn.Close()
            Return True

        Catch ex As Exception
            ' Rollback undoes the deletes and inserts already run in this transaction.
            If transaction IsNot Nothing Then
                If transaction IsNot Nothing Then transaction.Rollback()
            End If
            _appSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Unlike the read methods, this one rethrows after logging, wrapping the original
            ' exception.
            Throw New Exception("Failed to Save SaveFavouriteMedicine.", ex)
        Finally
            sqlCmd.Dispose()
            SqlConn.Dispose()
        End Try
    End Function


    ''' <summary>
    ''' Returns a one-column table with FMN_TIME as "hh:mi AM": the earliest time later than now,
    ''' else the earliest overall. Unlike GetFrequencies, it adds no date. Example: times 06:00 and
    ''' 14:00 at 15:00 make the first query yield NULL, so the second gives 06:00 AM.
    ''' </summary>
    Public Function GetFrequencyFirstDosetime(ByVal sFmCode As String) As DataTable

        Dim _appSettings As New AppSettings
        Dim SqlConn As New OleDb.OleDbConnection
        Dim SqlCmd As OleDb.OleDbCommand = New OleDb.OleDbCommand
        Dim dt As New DataTable
        Dim strSql As String = ""
        Dim sMedWhere As String = ""
        Dim OraConn As New OracleClient.OracleConnection
        Dim OraCmd As New OracleClient.OracleCommand

        Try
            SqlConn.ConnectionString = _appSettings.GetConnectionString()
            SqlConn.Open()
            SqlCmd.Connection = SqlConn

            strSql = "  SELECT TO_CHAR (min(FMN_TIME), 'hh:mi AM') FMN_TIME FROM freqdetl WHERE TO_NUMBER (TO_CHAR (FMN_TIME, 'HH24MI')) >TO_NUMBER (TO_CHAR (sysdate, 'HH24MI')) "
            strSql = strSql & " and freqdetl.fm_code(+)=?"
            AddOleDbParameter(SqlCmd, sFmCode)
            SqlCmd.CommandText = strSql
            Using SqlReader = SqlCmd.ExecuteReader()
                dt.Load(SqlReader)
            End Using
            ' MIN without GROUP BY returns one row even when no time matches, holding DBNull; that
            ' DBNull is what triggers the fallback query.
            If dt.Rows.Count < 1 Or IsDBNull(dt.Rows(0).Item("FMN_TIME")) = True Then
                ' The table and parameters are cleared so the fallback query's single "?" binds to
                ' the only parameter.
                dt.Clear()
                SqlCmd.Parameters.Clear()
                strSql = " SELECT TO_CHAR (MIN(FMN_TIME), 'hh:mi AM') FMN_TIME FROM freqdetl WHERE freqdetl.fm_code(+) =? "
                AddOleDbParameter(SqlCmd, sFmCode)
                SqlCmd.CommandText = strSql
                Using SqlReader = SqlCmd.ExecuteReader()
                    dt.Load(SqlReader)
                End Using
            End If
            SqlConn.Close()
            Return dt
        Catch ex As Exception
            _appSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            SqlCmd.Dispose()
            SqlConn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' True when meddesc has at least one row with this code and ITC_STATUS 'Y', where a null
    ''' status counts as 'N'. Errors also return False, so a failure looks the same as "not found".
    ''' </summary>
    Public Function CheckValidMedicine(medCode As String) As Boolean

        Dim _appSettings As New AppSettings
        Dim SqlConn As New OleDb.OleDbConnection
        Dim SqlCmd As OleDb.OleDbCommand = New OleDb.OleDbCommand
        Dim strMed As String = ""
        Dim cnt As Double
        Dim strSql As String = ""
        Try
            SqlConn.ConnectionString = _appSettings.GetConnectionString()
            SqlConn.Open()
            SqlCmd.Connection = SqlConn
            strSql = "select count(it_code) cnt from meddesc where it_code=? and nvl(ITC_STATUS,'N')='Y'"
            AddOleDbParameter(SqlCmd, medCode)

            SqlCmd.CommandText = strSql
            ' The COUNT result is converted implicitly to Double for the comparison below.
            cnt = SqlCmd.ExecuteScalar
            SqlConn.Close()

            If cnt > 0 Then
                Return True
            Else

                Return False
            End If

        Catch ex As Exception
            _appSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            SqlCmd.Dispose()
            SqlConn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Adds the value to the command for the chosen provider and returns its placeholder: ":pN" for
    ''' Oracle, with N the current count (so the first is :p0), or "?" for OleDb. Nothing is sent as
    ''' DBNull.
    ''' </summary>
    Private Shared Function AddParameter(ByVal useOracle As Boolean, ByVal oraCommand As OracleClient.OracleCommand, ByVal oleCommand As OleDb.OleDbCommand, ByVal value As Object) As String
        If useOracle Then
            If value Is Nothing Then value = DBNull.Value
            Dim paramName As String = "p" & oraCommand.Parameters.Count
            oraCommand.Parameters.AddWithValue(paramName, value)
            Return ":" & paramName
        End If
        AddOleDbParameter(oleCommand, value)
        Return "?"
    End Function

    ''' <summary>
    ''' The p-name is only a label; OleDb binds "?" markers by the order parameters were added.
    ''' </summary>
    Private Shared Sub AddOleDbParameter(ByVal oleCommand As OleDb.OleDbCommand, ByVal value As Object)
        If value Is Nothing Then value = DBNull.Value
        oleCommand.Parameters.AddWithValue("p" & oleCommand.Parameters.Count, value)
    End Sub

End Class
