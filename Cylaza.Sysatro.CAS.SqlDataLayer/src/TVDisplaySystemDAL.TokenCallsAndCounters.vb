' Serves a TV call display by reading display-room mappings, issuing daily queue tokens for each
' hospital, listing a hospital's active counter rooms, keeping each user's default counter room,
' and recording when a token is called or skipped. Most methods open a local OLE DB connection
' from AppSettings, while the four mapping readers reuse the class's shared connection and command
' fields; every method disposes them in Finally. Values are bound through positional ?
' placeholders, so the order of AddWithValue calls must match the order of the ? marks in the SQL
' text. Tokens flow through tvautotokens: InsertToken adds a row stamped with today's date,
' GetTokenDetails lists today's rows not yet arrived, SaveCallToken marks one as called at a room,
' and UpdateSkip flags one as skipped. Errors raised inside each Try are logged and turned into a
' Nothing, False or 0 result.
Imports System.Data.OleDb

Partial Public Class TVDisplaySystemDAL

    ''' <summary>
    ''' Function to get TV rooms in display section
    ''' </summary>
    ''' <param name="HoCode">Hospital Code</param>
    ''' <returns>Datatable</returns>
    Public Function GetTVDispRoomsDetails(ByVal HoCode As String, Optional ByVal CNCode As String = "", Optional ByVal OUCode As String = "") As DataTable

        ' Returns the TVDISPROOMMAPPING rows for one hospital code, optionally narrowed to one
        ' outlet and counter, as a new DataTable, or Nothing if the query fails.
        Dim dtTable As New DataTable()
        Dim _AppSettings As New AppSettings
        Dim comm As New System.Data.OleDb.OleDbCommand
        Dim dcon As New OleDb.OleDbConnection
        Dim _SQLstring As String = ""

        Try
            dcon.ConnectionString = _AppSettings.GetConnectionString()
            dcon.Open()
            comm.Connection = dcon

            _SQLstring = ""
            _SQLstring = " SELECT TRN_SLNO,TMN_SLNO,MH_CODE,OU_CODE,CN_CODE "
            _SQLstring = _SQLstring & "  FROM TVDISPROOMMAPPING "
            _SQLstring = _SQLstring & " WHERE MH_CODE=?"
            ' OLE DB binds ? placeholders by position, not by name, so each AddWithValue must
            ' follow the same order as its ? in the SQL. A Nothing hospital code is sent as an
            ' empty string.
            comm.Parameters.AddWithValue("?", If(HoCode, ""))
            ' The outlet and counter filters are applied only as a pair: with CNCode "C1" and
            ' OUCode "" neither is added and every mapping row of the hospital is returned. The
            ' OU_CODE value is added before CN_CODE to match the text.
            If CNCode <> "" And OUCode <> "" Then
                _SQLstring = _SQLstring & "  AND  OU_CODE=?"
                comm.Parameters.AddWithValue("?", OUCode)
                _SQLstring = _SQLstring & "  AND  CN_CODE=?"
                comm.Parameters.AddWithValue("?", CNCode)
            End If

            comm.CommandText = _SQLstring

            ' Load reads every row from the reader into the table before the Using block closes
            ' the reader.
            Using dReader As OleDb.OleDbDataReader = comm.ExecuteReader
                dtTable.Load(dReader)
            End Using

            Return dtTable

        Catch ex As Exception
            ' The log entry joins the class and method name, the exception message and the raw URL
            ' read from HttpContext.Current's request.
            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name _
                                        & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl _
                                        & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Callers must test for Nothing, which signals a failed query, as distinct from an
            ' empty table, which means no matching rows.
            Return Nothing
        Finally
            comm.Dispose()
            dcon.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Adds one token row for a hospital, numbered one past that hospital's highest serial. The
    ''' connection and transaction are opened before Try, so a failure there reaches the caller as
    ''' an exception instead of a False result.
    ''' </summary>
    Public Function InsertToken(ByVal tknType As String, ByVal tknNo As Integer, ByVal mh_code As String) As Boolean
        Dim _AppSetting As New AppSettings
        Dim ocon As New OleDb.OleDbConnection
        Dim ocmd As New OleDb.OleDbCommand
        Dim otran As OleDb.OleDbTransaction
        Dim SqlStr As String = ""
        ocon.ConnectionString = _AppSetting.GetConnectionString
        ocon.Open()
        ocmd.Connection = ocon
        otran = ocon.BeginTransaction()
        ocmd.Transaction = otran
        Dim intMaxSLNO As Integer = 0
        Try
            ' The exclusive table lock lasts until the transaction ends, so two concurrent calls
            ' cannot both read the same MAX and insert the same serial for one hospital.
            ocmd.CommandText = "LOCK TABLE tvautotokens IN EXCLUSIVE MODE"
            ocmd.ExecuteNonQuery()
            ' NVL turns the MAX of an empty set into 0, so a hospital's first token gets serial 1,
            ' and if its highest serial is 41 the new one is 42. The maximum is taken per
            ' hospital, not across the whole table.
            SqlStr = SqlStr & "  SELECT NVL(MAX(tvautotokens.TTN_SLNO),0)+1   FROM tvautotokens WHERE MH_CODE=? "
            ocmd.CommandText = SqlStr
            ocmd.Parameters.AddWithValue("?", If(mh_code, ""))
            ' ExecuteScalar returns an Object, which is converted implicitly to Integer here.
            intMaxSLNO = ocmd.ExecuteScalar()
            SqlStr = ""
            ' TTD_DATE is stored as TRUNC(sysdate), the date with no time part, which is the value
            ' GetTokenDetails compares against to list today's tokens.
            SqlStr = SqlStr & "  INSERT INTO tvautotokens (TTN_SLNO,TTC_TYPE,TTN_TOKEN,TTD_DATE,MH_CODE) VALUES('" & intMaxSLNO & "',?," & tknNo & ",TRUNC(sysdate),? ) "
            ocmd.CommandText = SqlStr
            ' Clear drops the hospital value bound for the SELECT; left in place, it would bind to
            ' the first ? of the INSERT and shift the type and hospital values.
            ocmd.Parameters.Clear()
            ocmd.Parameters.AddWithValue("?", If(tknType, ""))
            ocmd.Parameters.AddWithValue("?", If(mh_code, ""))
            ocmd.ExecuteNonQuery()
            ' Commit both keeps the row and releases the table lock. If any step before it throws,
            ' Finally disposes the connection and nothing is committed.
            otran.Commit()
            ocon.Close()
            Return True
        Catch ex As Exception
            _AppSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name _
                                        & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl _
                                        & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            ocmd.Dispose()
            ocon.Dispose()
        End Try

    End Function


    ''' <summary>
    ''' Lists a hospital's tokens for today that are not yet marked arrived. They are limited to one
    ''' token type, or to every type except PB when TokenType is "AL" in any case and with
    ''' surrounding spaces.
    ''' </summary>
    Public Function GetTokenDetails(ByVal TokenType As Object, ByVal mh_code As String) As DataTable
        Dim _AppSetting As New AppSettings
        Dim ocon As New OleDb.OleDbConnection
        Dim ocmd As New OleDb.OleDbCommand
        Dim dtTable As New DataTable()
        Dim SqlStr As String = ""
        Try

            ocon.ConnectionString = _AppSetting.GetConnectionString
            ocon.Open()
            ocmd.Connection = ocon


            ' The DECODE builds a sort key from the trimmed type: NR becomes 1, BR 2, RV 3 and any
            ' other type 4. Tokens NR 5, RV 2 and NR 3 therefore come back as NR 3, NR 5, RV 2.
            SqlStr = SqlStr & "SELECT TTN_SLNO, decode(trim(TTC_TYPE),'NR',1,'BR',2,'RV',3,4) sortorder, "
            SqlStr = SqlStr & "  TTC_TYPE, "
            SqlStr = SqlStr & "  TTN_TOKEN, "
            SqlStr = SqlStr & "  TTD_DATE, "
            SqlStr = SqlStr & "  TTC_CALLED, "
            SqlStr = SqlStr & "  TTC_NOOFCALLS, "
            SqlStr = SqlStr & "  TTC_SKIPPED, "
            SqlStr = SqlStr & "  PT_NO "
            SqlStr = SqlStr & " FROM tvautotokens "
            ' A NULL TTC_ARRIVED counts as not arrived through NVL, and only rows whose stored
            ' date equals today's truncated date are returned.
            SqlStr = SqlStr & " WHERE TTD_DATE = TRUNC(SYSDATE) AND NVL(TTC_ARRIVED,'N')='N' AND MH_CODE=? "
            ocmd.Parameters.AddWithValue("?", If(mh_code, ""))
            ' Only the "AL" test trims and upper-cases TokenType. In the other branch the bound
            ' value is CStr(TokenType) as passed, so it must equal the stored type exactly.
            If UCase(Trim(TokenType)) <> "AL" Then
                ' This clause follows MH_CODE=? in the text, matching the order in which the two
                ' values are added.
                SqlStr = SqlStr & " AND Ttc_Type=? "
                ocmd.Parameters.AddWithValue("?", If(CStr(TokenType), ""))
            Else
                SqlStr = SqlStr & " AND Ttc_Type<>'PB' "
            End If
            ' The GROUP BY lists every selected column except the derived sort key, so identical
            ' rows collapse into one.
            SqlStr = SqlStr & " GROUP BY TTN_SLNO, "
            SqlStr = SqlStr & "  TTC_TYPE, "
            SqlStr = SqlStr & "  TTN_TOKEN, "
            SqlStr = SqlStr & "  TTD_DATE, "
            SqlStr = SqlStr & "  TTC_CALLED, "
            SqlStr = SqlStr & "  TTC_NOOFCALLS, "
            SqlStr = SqlStr & "  TTC_SKIPPED, "
            SqlStr = SqlStr & "  PT_NO "
            SqlStr = SqlStr & "ORDER BY sortorder ASC, Ttn_Token ASC"

            ocmd.CommandText = SqlStr
            Using dReader As OleDb.OleDbDataReader = ocmd.ExecuteReader
                dtTable.Load(dReader)
            End Using
            Return dtTable

        Catch ex As Exception
            _AppSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name _
                                        & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl _
                                        & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            ocmd.Dispose()
            ocon.Dispose()
        End Try
    End Function


    ''' <summary>
    ''' Returns a hospital's active OPR call rooms ordered by TRN_SLNO. When a user code is given
    ''' and that user has a default room, the list is cut to that single room.
    ''' </summary>
    Public Function GetCounterRooms(ByVal mh_code As String, Optional ByVal _User As String = "") As DataTable
        Dim _AppSetting As New AppSettings
        Dim dtTable As New DataTable()
        Dim ocon As New OleDb.OleDbConnection
        Dim ocmd As New OleDb.OleDbCommand
        Dim SqlStr As String = ""
        Dim _defCountCode As Long = 0
        Try
            ocon.ConnectionString = _AppSetting.GetConnectionString
            ocon.Open()
            ocmd.Connection = ocon
            ' An empty user code skips the lookup and leaves the default at 0. An unknown user
            ' makes ExecuteScalar return Nothing, which converts to 0, and NVL turns a NULL
            ' default into 0, so both of these also lead to the full list.
            If Len(_User) > 0 Then
                SqlStr = "select nvl(USN_TRNSLNO,0) USN_TRNSLNO from users where us_code=?"
                ocmd.CommandText = SqlStr
                ocmd.Parameters.AddWithValue("?", _User)
                _defCountCode = ocmd.ExecuteScalar
                SqlStr = ""
            End If

            ' With a default of 7 the query returns room 7 only, and only if it is active, of type
            ' OPR and in this hospital. Otherwise the table is empty; it does not fall back to all
            ' rooms.
            If _defCountCode > 0 Then
                SqlStr = "SELECT TRN_SLNO, TRC_DISPLAYNAME FROM TVPATCALLROOMS " & _
                          "WHERE TVPATCALLROOMS.TRC_TYPE='OPR' AND TRC_STATUS='Y' and TRN_SLNO=" & _defCountCode & " AND  MH_CODE=? ORDER BY TRN_SLNO"
            Else
                SqlStr = "SELECT TRN_SLNO, TRC_DISPLAYNAME FROM TVPATCALLROOMS " & _
                           "WHERE TVPATCALLROOMS.TRC_TYPE='OPR' AND TRC_STATUS='Y'    AND  MH_CODE=? ORDER BY TRN_SLNO"
            End If

            ocmd.CommandText = SqlStr
            ' The command still holds the user value from the lookup. Clearing it makes the
            ' hospital code bind to the only ? in the room query.
            ocmd.Parameters.Clear()
            ocmd.Parameters.AddWithValue("?", If(mh_code, ""))
            Using dReader As OleDb.OleDbDataReader = ocmd.ExecuteReader
                dtTable.Load(dReader)
            End Using
            Return dtTable
        Catch ex As Exception
            _AppSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name _
                                        & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl _
                                        & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            ocmd.Dispose()
            ocon.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Reads the default counter room number stored for a user. It returns 0 when the user code is
    ''' empty, the user is not found, the stored value is NULL or the query fails, so a 0 result
    ''' gives the caller no room.
    ''' </summary>
    Public Function GetDefaultCounterRoom(Optional ByVal _User As String = "") As Long
        Dim _AppSetting As New AppSettings
        Dim dtTable As New DataTable()
        Dim ocon As New OleDb.OleDbConnection
        Dim ocmd As New OleDb.OleDbCommand
        Dim SqlStr As String = ""
        Dim _defCountCode As Long = 0
        Try

            ocon.ConnectionString = _AppSetting.GetConnectionString
            ocon.Open()
            ocmd.Connection = ocon
            If Len(_User) > 0 Then
                SqlStr = "select nvl(USN_TRNSLNO,0) USN_TRNSLNO from users where us_code=?"
                ocmd.CommandText = SqlStr
                ocmd.Parameters.AddWithValue("?", _User)
                _defCountCode = ocmd.ExecuteScalar
                SqlStr = ""
            End If

            Return _defCountCode

        Catch ex As Exception
            _AppSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name _
                                        & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl _
                                        & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return 0
        Finally
            ocmd.Dispose()
            ocon.Dispose()
        End Try

    End Function


    ''' <summary>
    ''' Sets or clears a user's default counter room and reports whether any users row changed.
    ''' _Type "R" clears the value to NULL; any other type sets it to _Room, but only when the
    ''' trimmed room reads as a positive number.
    ''' </summary>
    Public Function SetOrResetDefaultCounter(Optional ByVal _User As String = "", Optional ByVal _Type As String = "", Optional ByVal _Room As String = "") As Boolean
        Dim _AppSetting As New AppSettings
        Dim ocon As New OleDb.OleDbConnection
        Dim dtTable As New DataTable()
        Dim ocmd As New OleDb.OleDbCommand
        Dim SqlStr As String = ""
        Dim _NoOfInsert As Long = 0

        Try
            ocon.ConnectionString = _AppSetting.GetConnectionString
            ocon.Open()
            ocmd.Connection = ocon
            If _Type = "R" Then
                SqlStr = "update users set USN_TRNSLNO = NULL where us_code=?"
                ocmd.CommandText = SqlStr
                ocmd.Parameters.AddWithValue("?", If(_User, ""))
                _NoOfInsert = ocmd.ExecuteNonQuery
            Else
                ' Val reads a leading number: "12" gives 12 and the update runs, while "abc" or ""
                ' give 0, so no update is made and the method returns False.
                If Val(Trim(_Room)) > 0 Then
                    SqlStr = "update users set USN_TRNSLNO = ? where us_code=?"
                    ocmd.CommandText = SqlStr
                    ocmd.Parameters.AddWithValue("?", _Room)
                    ocmd.Parameters.AddWithValue("?", If(_User, ""))
                    _NoOfInsert = ocmd.ExecuteNonQuery
                End If
            End If

            ' ExecuteNonQuery returns the number of rows changed, so an unknown user code also
            ' gives False even though no error occurred.
            If (_NoOfInsert > 0) Then
                Return True
            Else
                Return False
            End If


        Catch ex As Exception
            _AppSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name _
                                        & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl _
                                        & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            ocmd.Dispose()
            ocon.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Lists OP token display mappings for a hospital: each mapped call room with its display name,
    ''' counter description, type label and hospital description. The list can be narrowed to one
    ''' TMN_SLNO and one counter code, and the query runs on the class's shared connection and
    ''' command fields, which Finally disposes.
    ''' </summary>
    Public Function GetOpTokenRoomMapping(ByVal MhCode As String, Optional ByVal TmnSlNo As String = "", Optional ByVal CNCODE As String = "") As DataTable

        Dim strSQL As String = ""
        Dim dtTable As New DataTable()
        Try
            _sqlCon.ConnectionString = _appSetting.GetConnectionString()
            _sqlCon.Open()
            _OleDbCommand.Connection = _sqlCon
            ' The command is shared by the class's mapping readers, so old parameters are cleared
            ' before this query binds its own.
            _OleDbCommand.Parameters.Clear()

            strSQL = "SELECT TVDISPROOMMAPPING.TDC_OPTYPE, TVDISPROOMMAPPING.CN_CODE, "
            ' The counter description comes from a scalar subquery, so a counter code with no
            ' opcounter row still returns the mapping row, with a NULL CNC_DESC.
            strSQL = strSQL & "  (select CNC_DESC from opcounter where CN_CODE = TVDISPROOMMAPPING.CN_CODE) CNC_DESC, "
            strSQL = strSQL & "  TVDISPROOMMAPPING.TRN_SLNO, "
            strSQL = strSQL & "  TVDISPROOMMAPPING.TMN_SLNO, "
            strSQL = strSQL & "  TVDISPROOMMAPPING.MH_CODE, "
            strSQL = strSQL & "  TVPATCALLROOMS.TRC_DISPLAYNAME,TDC_OPTYPE, "
            ' DECODE turns the stored OP type code into a label: NR into New Registration, RV into
            ' Revisit, BR into Booked And Revisit and AL into All Visit. Any other code gives
            ' NULL.
            strSQL = strSQL & "  DECODE (NVL (TVDISPROOMMAPPING.TDC_OPTYPE, ''), 'NR', 'New Registration', 'RV', 'Revisit', 'BR', 'Booked And Revisit', 'AL', 'All Visit') Type, "
            strSQL = strSQL & "  multihospital.mhc_desc "
            strSQL = strSQL & "FROM TVDispRoomMapping, "
            strSQL = strSQL & "  TVPATCallRooms, "
            strSQL = strSQL & "  multihospital "
            strSQL = strSQL & "WHERE TVDISPROOMMAPPING.TRN_SLNO=TVPATCALLROOMS.TRN_SLNO "
            strSQL = strSQL & "AND TVDISPROOMMAPPING.TDC_OPTYPE IS NOT NULL "
            strSQL = strSQL & "AND TVDispRoomMapping.MH_CODE      =multihospital.mh_code "
            strSQL = strSQL & " AND TVDispRoomMapping.MH_CODE =?"
            _OleDbCommand.Parameters.AddWithValue("?", If(MhCode, ""))

            ' Nothing and an empty string both skip a filter. Each optional clause is appended
            ' right after its value is added, so the ? order still matches when only one of the
            ' two filters is given.
            If Not (IsNothing(TmnSlNo)) And TmnSlNo <> "" Then
                strSQL = strSQL & " and TMN_SLNO=?"
                _OleDbCommand.Parameters.AddWithValue("?", TmnSlNo)
            End If
            If Not (IsNothing(CNCODE)) And CNCODE <> "" Then
                strSQL = strSQL & " and CN_CODE=?"
                _OleDbCommand.Parameters.AddWithValue("?", CNCODE)
            End If
            _OleDbCommand.CommandText = strSQL
            Using dReader As OleDbDataReader = _OleDbCommand.ExecuteReader
                dtTable.Load(dReader)
            End Using

            Return dtTable

        Catch ex As Exception
            _appSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name _
                                        & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl _
                                        & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Lists lab outlet display mappings for a hospital, joined to the call room name, the outlet
    ''' description and a hospital description, optionally narrowed to one TMN_SLNO. It uses the
    ''' class's shared connection and command fields in the same way as GetOpTokenRoomMapping.
    ''' </summary>
    Public Function GetLabRoomMapping(ByVal MhCode As String, Optional ByVal TmnSlNo As String = "") As DataTable

        Dim strSQL As String = ""
        Dim dtTable As New DataTable()
        Try
            _sqlCon.ConnectionString = _appSetting.GetConnectionString()
            _sqlCon.Open()
            _OleDbCommand.Connection = _sqlCon
            _OleDbCommand.Parameters.Clear()

            strSQL = "SELECT TVDISPROOMMAPPING.TDC_LABOUTLET,Outlet.ouc_desc laboutlet, "
            strSQL = strSQL & "  TVDISPROOMMAPPING.TRN_SLNO, "
            strSQL = strSQL & "  TVDISPROOMMAPPING.TMN_SLNO, "
            strSQL = strSQL & "  TVDISPROOMMAPPING.MH_CODE, "
            strSQL = strSQL & "  TVPATCALLROOMS.TRC_DISPLAYNAME, "
            strSQL = strSQL & "  multihospital.mhc_desc "
            strSQL = strSQL & "FROM TVDispRoomMapping, "
            strSQL = strSQL & "  TVPATCallRooms, "
            strSQL = strSQL & "  multihospital,Outlet "
            strSQL = strSQL & "WHERE TVDISPROOMMAPPING.TRN_SLNO=TVPATCALLROOMS.TRN_SLNO "
            strSQL = strSQL & "AND TVDISPROOMMAPPING.TDC_LABOUTLET IS NOT NULL "
            ' The hospital description is joined through the call room's MH_CODE, while the filter
            ' below is on the mapping's MH_CODE.
            strSQL = strSQL & "AND TVPATCallRooms.MH_CODE      =multihospital.mh_code "
            ' This is an inner join, so a mapping whose lab outlet code has no Outlet row is left
            ' out of the result.
            strSQL = strSQL & "AND TVDISPROOMMAPPING.TDC_LABOUTLET      =Outlet.ou_code "
            strSQL = strSQL & " AND TVDISPROOMMAPPING.MH_CODE =?"
            _OleDbCommand.Parameters.AddWithValue("?", If(MhCode, ""))

            If Not (IsNothing(TmnSlNo)) And TmnSlNo <> "" Then
                strSQL = strSQL & " and TMN_SLNO=?"
                _OleDbCommand.Parameters.AddWithValue("?", TmnSlNo)
            End If

            _OleDbCommand.CommandText = strSQL
            Using dReader As OleDbDataReader = _OleDbCommand.ExecuteReader
                dtTable.Load(dReader)
            End Using

            Return dtTable

        Catch ex As Exception
            _appSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name _
                                        & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl _
                                        & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Returns the lab outlet set on the hospital row together with its Outlet description. The
    ''' table is empty when the hospital has no lab outlet or the code has no matching Outlet row.
    ''' </summary>
    Public Function GetLabOutlet(ByVal MhCode As String) As DataTable

        Dim strSQL As String = ""
        Dim dtTable As New DataTable()
        Try
            _sqlCon.ConnectionString = _appSetting.GetConnectionString()
            _sqlCon.Open()
            _OleDbCommand.Connection = _sqlCon
            _OleDbCommand.Parameters.Clear()

            strSQL = "SELECT multihospital.LABOUTLET,Outlet.ouc_desc laboutlet "
            strSQL = strSQL & "FROM "
            strSQL = strSQL & "  multihospital,Outlet "
            strSQL = strSQL & "WHERE "
            strSQL = strSQL & " multihospital.LABOUTLET      =Outlet.ou_code "
            strSQL = strSQL & " and multihospital.MH_CODE=?"
            _OleDbCommand.Parameters.AddWithValue("?", If(MhCode, ""))

            _OleDbCommand.CommandText = strSQL
            Using dReader As OleDbDataReader = _OleDbCommand.ExecuteReader
                dtTable.Load(dReader)
            End Using

            Return dtTable

        Catch ex As Exception
            _appSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name _
                                        & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl _
                                        & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Returns the lab outlet code of each mapping row of the hospital that has one. An empty table
    ''' means no display room of that hospital is mapped to a lab outlet, and Nothing means the
    ''' query failed.
    ''' </summary>
    Public Function CheckMapping(ByVal MhCode As String) As DataTable

        Dim strSQL As String = ""
        Dim dtTable As New DataTable()
        Try
            _sqlCon.ConnectionString = _appSetting.GetConnectionString()
            _sqlCon.Open()
            _OleDbCommand.Connection = _sqlCon
            _OleDbCommand.Parameters.Clear()

            strSQL = "SELECT TVDISPROOMMAPPING.TDC_LABOUTLET "
            strSQL = strSQL & "FROM "
            strSQL = strSQL & "  TVDISPROOMMAPPING "
            strSQL = strSQL & "WHERE "
            strSQL = strSQL & " TVDISPROOMMAPPING.TDC_LABOUTLET IS NOT NULL "
            strSQL = strSQL & " and TVDISPROOMMAPPING.MH_CODE=?"
            _OleDbCommand.Parameters.AddWithValue("?", If(MhCode, ""))

            _OleDbCommand.CommandText = strSQL
            Using dReader As OleDbDataReader = _OleDbCommand.ExecuteReader
                dtTable.Load(dReader)
            End Using

            Return dtTable

        Catch ex As Exception
            _appSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name _
                                        & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl _
                                        & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Marks one token as called at a room in a single transaction. Any token currently shown as
    ''' called for that room is reset first; then the given token gets the call count, a cleared
    ''' skip flag, the called flag and the room number.
    ''' </summary>
    Public Function SaveCallToken(ByVal TokenSlno As String, ByVal TokenCall As Integer, Optional ByVal tokenType As String = "", Optional ByVal _Room As String = "") As Boolean
        Dim _AppSettings As New AppSettings
        Dim sqlcon As New OleDb.OleDbConnection
        Dim ocmd As New OleDb.OleDbCommand
        Dim otran As OleDb.OleDbTransaction
        Dim str As String = ""

        Try
            sqlcon.ConnectionString = _AppSettings.GetConnectionString
            sqlcon.Open()
            ocmd.Connection = sqlcon
            otran = sqlcon.BeginTransaction()
            ocmd.Transaction = otran
            ' This reset must run before the second update, because run afterwards it would match
            ' and clear the token just marked. In this order the room is left with at most one
            ' token flagged as called.
            str = "UPDATE tvautotokens SET TTC_CALLED='N' WHERE TTC_CALLED='Y' and TTN_TRNSLNO=?"
            ocmd.CommandText = str
            ocmd.Parameters.AddWithValue("?", Trim(_Room))
            ocmd.ExecuteNonQuery()
            str = ""
            ' TTC_NOOFCALLS is set to the count the caller passes and is not incremented here, so
            ' a TokenCall of 2 stores '2'. Calling a token again also clears a skip flag set
            ' earlier by UpdateSkip.
            str = "  UPDATE tvautotokens SET TTC_NOOFCALLS='" & TokenCall & "',TTC_SKIPPED='N', TTC_CALLED='Y', TTN_TRNSLNO =? WHERE TTN_SLNO=?"
            ocmd.CommandText = str
            ' Clear removes the room value bound for the reset, so the room and the serial bind in
            ' order to the two ? marks of this update.
            ocmd.Parameters.Clear()
            ocmd.Parameters.AddWithValue("?", Trim(_Room))
            ocmd.Parameters.AddWithValue("?", If(TokenSlno, ""))
            ocmd.ExecuteNonQuery()
            ' Both updates commit together; if either fails the method logs the error, returns
            ' False and nothing is committed.
            otran.Commit()
            sqlcon.Close()
            Return True
        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name _
                                        & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl _
                                        & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            ocmd.Dispose()
            sqlcon.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Flags a token as skipped and stores the reason in a single statement with no transaction. It
    ''' returns True whenever the update runs without an error, including when no row has that
    ''' serial number.
    ''' </summary>
    Public Function UpdateSkip(ByVal TokenSlno As String, ByVal SkipReason As String) As Boolean
        Dim _AppSettings As New AppSettings
        Dim dtab As New DataTable
        Dim ocmd As New OleDb.OleDbCommand
        Dim ocon As New OleDb.OleDbConnection
        Dim str As String = ""
        Try
            ocon.ConnectionString = _AppSettings.GetConnectionString
            ocon.Open()
            ocmd.Connection = ocon
            str = str & "UPDATE tvautotokens SET TTC_SKIPPED='Y',TTC_SKIPREMARKS=? WHERE TTN_SLNO=?"
            ocmd.CommandText = str
            ocmd.Parameters.AddWithValue("?", If(SkipReason, ""))
            ocmd.Parameters.AddWithValue("?", If(TokenSlno, ""))
            ocmd.ExecuteNonQuery()
            Return True
        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name _
                                        & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl _
                                        & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            ocmd.Dispose()
            ocon.Dispose()
        End Try
    End Function

End Class
