' Housekeeping data access for cleaning requests and for the dropdown lists that go with them, all
' opened from the AppSettings connection string. A cleaning-request SMS is built from a stored
' template, filled with either location or bed details, and queued as rows in smscommon for each
' configured mobile number. A separate lookup reports whether an open request already exists. Each
' method replaces the shared _OleDbCommand, _OleConn and _dt fields on entry and disposes them in
' Finally. On an exception each method logs through SaveTextToFile with the current request URL
' and returns False or Nothing instead of throwing.
Imports System
Imports System.Data
Imports System.Data.OleDb
Imports System.Linq
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Core.View
Imports System.Web

Partial Public Class HouseKeepingDAL

#Region "HKCleaningRequest"

#Region "SaveUpdateCleaningRequest"
    ''' <summary>
    ''' Builds the SMS text in three stages on one open connection: the template lookup, a detail
    ''' lookup for a location or a bed, and the priority substitution. Only the final inserts run in
    ''' a transaction. Returns True also when there is no HKPARAMETER row or no mobile list, and
    ''' then nothing is queued. Returns False after logging on any failure. That includes a location
    ''' or bed code with no matching row, because Rows(0) is read without a count check.
    ''' </summary>
    Private Function SendCleaningRequestViaSMS(ByVal _cleaningReqDTO As CleaningRequestDto) As Boolean
        ' Stays Nothing until the inserts begin, which is how the Catch knows whether there is
        ' anything to roll back.
        Dim DBtrans As OleDbTransaction = Nothing
        Dim Config As New AppSettings()
        _OleDbCommand = New OleDbCommand()
        _OleConn = New OleDbConnection()
        Dim Msg As String
        Dim sSql As String = ""
        Msg = ""
        _dt = New DataTable()

        Try
            _OleConn.ConnectionString = Config.GetConnectionString()
            _OleConn.Open()
            _OleDbCommand.Connection = _OleConn
            With _cleaningReqDTO
                ''GET MESSAGE DESCRIPTION
                sSql = "                  SELECT modules.MOC_DESC,"
                sSql &= "         MOC_CODE,"
                sSql &= "         SP_EXECUTE,"
                sSql &= "         SP_EXECUTETIME,"
                sSql &= "         SP_FORM,"
                sSql &= "         SP_REMARKS,"
                sSql &= "         mh_code,"
                sSql &= "         sp_nodaysbefore"
                sSql &= "    FROM SERVICEPARAM, modules"
                sSql &= "   WHERE modules.MO_CODE = SERVICEPARAM.moc_code"
                sSql &= "         AND SERVICEPARAM.moc_code ="
                sSql &= "                (SELECT MO_CODE"
                sSql &= "                   FROM modules"
                sSql &= "                  WHERE MOC_OPTION = 'MSS'"
                sSql &= "                        AND MOC_DESC = 'CLEANING REQUEST SMS')"
                sSql &= "         AND mh_code = ?"
                _OleDbCommand.CommandText = sSql
                _OleDbCommand.Parameters.Clear()
                ' Only the first SERVICEPARAM row for this MH_CODE is used as the template. With
                ' no row, Msg stays empty and the fixed wording further down is used instead.
                _OleDbCommand.Parameters.AddWithValue("MH_CODE", .MH_CODE.Trim())
                Using dr As OleDbDataReader = _OleDbCommand.ExecuteReader()
                    _dt.Load(dr)
                End Using
                If _dt.Rows.Count > 0 Then
                    Msg = IIf(IsDBNull(_dt.Rows(0).Item("SP_REMARKS")), "", _dt.Rows(0).Item("SP_REMARKS")) 'get from serviceparam
                    ' Angle brackets in the stored template become # and !, so the placeholders
                    ' searched for below, such as #DESC!# and #BLDG!#, are written in that
                    ' converted form. Other template text passes through unchanged apart from this
                    ' swap.
                    Msg = Msg.Replace("<", "#")
                    Msg = Msg.Replace(">", "!")
                End If
                ' A fresh table is needed because Load on the old one would merge the detail
                ' columns into the template result.
                _dt = New DataTable()

                ' A non-blank location code wins. The bed branch runs only when sCleanedLocation
                ' is blank, and it then uses sbedcode whatever its value.
                If .sCleanedLocation.Trim.Length > 0 Then
                    'set msg for location
                    _dt.Clear()
                    sSql = " SELECT initcap(H.HLC_LOCATION) HLC_LOCATION,initcap(B.BUILD_NAME) BUILD_NAME,initcap(F.FLOOR_DESC) FLOOR_DESC"
                    sSql &= "   FROM hk_locations H, buildingmstr B, floormstr F"
                    ' The (+) outer joins keep the location row even when it has no building or
                    ' floor. Those columns then come back as DBNull and are replaced by empty
                    ' strings below.
                    sSql &= "  WHERE H.BUILD_CODE = B.BUILD_CODE(+) AND H.FLOOR_CODE = F.FLOOR_CODE(+) and HL_CODE=?   "
                    _OleDbCommand.CommandText = sSql
                    _OleDbCommand.Parameters.Clear()
                    _OleDbCommand.Parameters.AddWithValue("HL_CODE", .sCleanedLocation.Trim)
                    Using dr As OleDbDataReader = _OleDbCommand.ExecuteReader()
                        _dt.Load(dr)
                    End Using
                    ' Example: the template "Clean #BED/LOC!# #DESC!#, #BLDG!#" for location Lobby
                    ' in building Main gives "Clean Location Lobby, Main".
                    If Msg.Trim.Length > 0 Then
                        Msg = Msg.Replace("#BED/LOC!#", "Location")
                        Msg = Msg.Replace("#DESC!#", IIf(IsDBNull(_dt.Rows(0).Item("HLC_LOCATION")), "", _dt.Rows(0).Item("HLC_LOCATION")))
                        Msg = Msg.Replace("#BLDG!#", IIf(IsDBNull(_dt.Rows(0).Item("BUILD_NAME")), "", _dt.Rows(0).Item("BUILD_NAME")))
                        Msg = Msg.Replace("#FLOR!#", IIf(IsDBNull(_dt.Rows(0).Item("FLOOR_DESC")), "", _dt.Rows(0).Item("FLOOR_DESC")))
                    Else
                        ' Without a template the message is fixed text listing location, building
                        ' and floor. It has no priority token, so the priority step below leaves
                        ' it unchanged.
                        Msg = "Cleaning Request for Location : " & IIf(IsDBNull(_dt.Rows(0).Item("HLC_LOCATION")), "", _dt.Rows(0).Item("HLC_LOCATION")) & ",Bldg: " & IIf(IsDBNull(_dt.Rows(0).Item("BUILD_NAME")), "", _dt.Rows(0).Item("BUILD_NAME")) & ", Floor: " & IIf(IsDBNull(_dt.Rows(0).Item("FLOOR_DESC")), "", _dt.Rows(0).Item("FLOOR_DESC")) & "  "
                    End If
                Else
                    sSql = "                     SELECT initcap(B.BDC_NO) BDC_NO,"
                    sSql &= "        initcap(N.NSC_DESC) NSC_DESC,"
                    sSql &= "        initcap(BL.BUILD_NAME) BUILD_NAME,"
                    sSql &= "        initcap(F.FLOOR_DESC) FLOOR_DESC"
                    sSql &= "   FROM bed B,"
                    sSql &= "        NURSTATION N,"
                    sSql &= "        buildingmstr BL,"
                    sSql &= "        floormstr F"
                    ' Unlike building and floor, the nursing-station join is inner. A bed whose
                    ' NS_CODE has no NURSTATION row returns no rows, and the send fails at
                    ' Rows(0).
                    sSql &= "  WHERE     B.NS_CODE = N.NS_CODE"
                    sSql &= "        AND N.BUILD_CODE = BL.BUILD_CODE(+)"
                    sSql &= "        AND N.FLOOR_CODE = F.FLOOR_CODE(+)"
                    sSql &= "       and B.BD_CODE=? "
                    _OleDbCommand.CommandText = sSql
                    _OleDbCommand.Parameters.Clear()
                    _OleDbCommand.Parameters.AddWithValue("BD_CODE", .sbedcode.Trim)
                    Using dr As OleDbDataReader = _OleDbCommand.ExecuteReader()
                        _dt.Load(dr)
                    End Using
                    If Msg.Trim.Length > 0 Then
                        Msg = Msg.Replace("#BED/LOC!#", " Bed")
                        ' For a bed, the #DESC!# slot takes both the bed number and the nursing
                        ' station, e.g. "B12, NS: Ward A".
                        Msg = Msg.Replace("#DESC!#", IIf(IsDBNull(_dt.Rows(0).Item("BDC_NO")), "", _dt.Rows(0).Item("BDC_NO")) & ", NS: " & IIf(IsDBNull(_dt.Rows(0).Item("NSC_DESC")), "", _dt.Rows(0).Item("NSC_DESC")))
                        Msg = Msg.Replace("#BLDG!#", IIf(IsDBNull(_dt.Rows(0).Item("BUILD_NAME")), "", _dt.Rows(0).Item("BUILD_NAME")))
                        Msg = Msg.Replace("#FLOR!#", IIf(IsDBNull(_dt.Rows(0).Item("FLOOR_DESC")), "", _dt.Rows(0).Item("FLOOR_DESC")))
                    Else
                        Msg = "Cleaning Request for Bed: " & IIf(IsDBNull(_dt.Rows(0).Item("BDC_NO")), "", _dt.Rows(0).Item("BDC_NO")) & ", NS: " & IIf(IsDBNull(_dt.Rows(0).Item("NSC_DESC")), "", _dt.Rows(0).Item("NSC_DESC")) & ", Bldg: " & IIf(IsDBNull(_dt.Rows(0).Item("BUILD_NAME")), "", _dt.Rows(0).Item("BUILD_NAME")) & ", Floor: " & IIf(IsDBNull(_dt.Rows(0).Item("FLOOR_DESC")), "", _dt.Rows(0).Item("FLOOR_DESC")) & "  "
                    End If

                End If
                ' Priority "F" maps to High, and every other value, including an empty one, maps
                ' to Low. Only a template containing #HighPriority!# is affected.
                If .cPriority = "F" Then
                    Msg = Msg.Replace("#HighPriority!#", " High")
                Else
                    Msg = Msg.Replace("#HighPriority!#", " Low")
                End If

            End With
            _dt.Clear()
            _dt = New DataTable()

            ''GET SMS MOBILE NO
            sSql = ""
            ' HKC_SMSTOMOBILES holds a comma-separated list; SaveParameter stores it from
            ' ServiceMobileNums.
            sSql = " select HKC_SMSTOMOBILES from HKPARAMETER WHERE MH_CODE=? "
            _OleDbCommand.CommandText = ""
            _OleDbCommand.CommandText = sSql
            _OleDbCommand.Parameters.Clear()
            _OleDbCommand.Parameters.AddWithValue("MH_CODE", _cleaningReqDTO.MH_CODE.Trim)
            Using drReq As OleDbDataReader = _OleDbCommand.ExecuteReader()
                _dt.Load(drReq)
            End Using
            If _dt.Rows.Count > 0 Then

                If Not IsDBNull(_dt.Rows(0).Item("HKC_SMSTOMOBILES")) Then
                    ' The transaction opens only once a non-null list exists, so an absent list
                    ' leaves nothing to commit or roll back.
                    DBtrans = _OleConn.BeginTransaction()
                    _OleDbCommand.Transaction = DBtrans
                    ' Example: "111, 222" splits into "111" and " 222", and each is trimmed before
                    ' insert, giving two smscommon rows with the same message. Empty entries from
                    ' doubled or trailing commas are not skipped.
                    Dim mobilenos() As String = _dt.Rows(0).Item("HKC_SMSTOMOBILES").ToString.Split(",")
                    For Each mobileno As String In mobilenos
                        sSql = " Insert into smscommon (MOBILENO, MESSAGE, SMSFLAG, CREDATE, MODULECODE, REMARKS ) "
                        ' Rows are queued with SMSFLAG 'N' and module code WEBHK. SYSDATE stamps
                        ' them with the database server's clock, not the web server's.
                        sSql &= " Values (?, ?,'N',SYSDATE,'WEBHK','HOUSE KEEPING CLEANING REQUEST') "
                        _OleDbCommand.CommandText = sSql
                        _OleDbCommand.Parameters.Clear()
                        _OleDbCommand.Parameters.AddWithValue("MOBILENO", mobileno.Trim)
                        _OleDbCommand.Parameters.AddWithValue("MESSAGE", Msg.Trim)
                        _OleDbCommand.ExecuteNonQuery()
                    Next
                    ' Committing after the loop makes the queue all-or-nothing: a failed insert
                    ' also rolls back the rows already added for earlier numbers.
                    DBtrans.Commit()
                End If
            End If

            _OleConn.Close()
            Return True
        Catch ex As Exception
            If DBtrans IsNot Nothing Then
                If DBtrans IsNot Nothing Then DBtrans.Rollback()
            End If
            ' The log entry reads HttpContext.Current for the raw URL, so this path expects to run
            ' inside a web request.
            Config.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            _OleDbCommand.Dispose()
            _OleConn.Dispose()
        End Try
    End Function
#End Region

    ''' <summary>
    ''' Returns the REQ_STATUS of an open request (status P or H) for the given location, or for the
    ''' bed when no location is set. An empty string means none was found; Nothing means the query
    ''' failed. With both codes blank, the WHERE keeps only the status test, so any open request
    ''' matches.
    ''' </summary>
    Public Function SearchPreviousRequest(ByVal CleaningRequestDto As CleaningRequestDto) As String
        Dim tStatus As String

        Dim Config As New AppSettings()
        _OleDbCommand = New OleDbCommand()
        _OleConn = New OleDbConnection()
        _dt = New DataTable()
        Try

            _OleConn.ConnectionString = Config.GetConnectionString()
            _OleConn.Open()
            _OleDbCommand.Connection = _OleConn
            With CleaningRequestDto
                sSql = " SELECT REQ_STATUS "
                sSql &= "  FROM HK_CLEANING "
                sSql &= " WHERE  "
                ' The trailing "and" on each code condition joins it to the status test appended
                ' afterwards, so the WHERE stays valid with or without a code.
                If .sCleanedLocation.Trim.Length > 0 Then
                    sSql &= "   HK_CLEANING.HL_CODE=? and "
                    _OleDbCommand.Parameters.AddWithValue("HL_CODE", .sCleanedLocation)
                ElseIf .sbedcode.Trim.Length > 0 Then
                    sSql &= "   HK_CLEANING.BD_CODE=? and "
                    _OleDbCommand.Parameters.AddWithValue("BD_CODE", .sbedcode)
                End If
                sSql &= "   HK_CLEANING.REQ_STATUS in ('P','H') "
                _OleDbCommand.CommandText = sSql
            End With
            tStatus = ""
            ' ExecuteScalar gives Nothing when no row matches, and that is turned into "" below.
            ' With several matches, only the first row's status is returned.
            tStatus = _OleDbCommand.ExecuteScalar()
            If IsNothing(tStatus) Then
                tStatus = ""
            End If
            Return tStatus
        Catch ex As Exception
            Config.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _OleConn.Close()
            _OleDbCommand.Dispose()
            _OleConn.Dispose()
        End Try
    End Function
#End Region

#Region "Dropdown Items"
    ''' <summary>
    ''' Returns every NURSTATION row and column, sorted by NSC_DESC, for a dropdown.
    ''' </summary>
    Public Function GetNursingStation(Optional ByVal _filter As String = "") As DataTable
        Dim Config As New AppSettings()
        _OleDbCommand = New OleDbCommand()
        _OleConn = New OleDbConnection()
        _dt = New DataTable()
        Try


            _OleConn.ConnectionString = Config.GetConnectionString()
            _OleConn.Open()
            _OleDbCommand.Connection = _OleConn
            sSql = "  SELECT * FROM NURSTATION"
            sSql &= " ORDER BY NSC_DESC ASC "

            _OleDbCommand.CommandText = sSql

            Using dr As OleDbDataReader = _OleDbCommand.ExecuteReader
                _dt.Load(dr)
            End Using
            Return _dt
        Catch ex As Exception
            Config.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _OleConn.Close()
            _OleDbCommand.Dispose()
            _OleConn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Reads whether user-group rights are enabled for the outlet and MH code held in session. NVL
    ''' turns a null setting into 'N', while a missing HKPARAMETER row makes ExecuteScalar return
    ''' Nothing.
    ''' </summary>
    Private Function GetHkUserRightParameter() As String
        Dim Config As New AppSettings()
        _OleDbCommand = New OleDbCommand()
        _OleConn = New OleDbConnection()
        _dt = New DataTable()
        Try

            _OleConn.ConnectionString = Config.GetConnectionString()
            _OleConn.Open()
            _OleDbCommand.Connection = _OleConn
            sSql = " SELECT NVL (HKPARAMETER.HKC_ENABLEUSERGROUPWISERIGHTS, 'N') "
            sSql &= "          HKC_ENABLEUSERGROUPWISERIGHTS "
            sSql &= "  FROM HKPARAMETER "
            sSql &= " WHERE HKPARAMETER.HKC_DEFAULTOUTLET = ? AND HKPARAMETER.MH_CODE = ? "

            _OleDbCommand.CommandText = sSql
            _OleDbCommand.Parameters.AddWithValue("HKC_DEFAULTOUTLET", Convert.ToString(HttpContext.Current.Session("OutletCode")))
            _OleDbCommand.Parameters.AddWithValue("MH_CODE", Convert.ToString(HttpContext.Current.Session("HoCode")))
            Return _OleDbCommand.ExecuteScalar()

        Catch ex As Exception
            Config.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _OleConn.Close()
            _OleDbCommand.Dispose()
            _OleConn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Lists nursing-station descriptions and codes for a dropdown. When user-group rights are on,
    ''' only active stations with at least one bed granted to the session user in HK_USERGROUPRIGHTS
    ''' are returned. Otherwise every station owning at least one bed is returned. _filter is
    ''' appended verbatim after the conditions and before ORDER BY, so it must start with a
    ''' connector such as " AND ".
    ''' </summary>
    Public Function GetNursingStationOnBed(Optional ByVal _filter As String = "") As DataTable
        Dim Config As New AppSettings()
        _OleDbCommand = New OleDbCommand()
        _OleConn = New OleDbConnection()
        _dt = New DataTable()
        Try


            _OleConn.ConnectionString = Config.GetConnectionString()
            _OleConn.Open()
            _OleDbCommand.Connection = _OleConn

            ' Same flag query as GetHkUserRightParameter, run inline on this method's own
            ' connection.
            sSql = " SELECT NVL (HKPARAMETER.HKC_ENABLEUSERGROUPWISERIGHTS, 'N') "
            sSql &= "          HKC_ENABLEUSERGROUPWISERIGHTS "
            sSql &= "  FROM HKPARAMETER "
            sSql &= " WHERE HKPARAMETER.HKC_DEFAULTOUTLET = ? AND HKPARAMETER.MH_CODE = ? "

            _OleDbCommand.CommandText = sSql
            _OleDbCommand.Parameters.AddWithValue("HKC_DEFAULTOUTLET", Convert.ToString(HttpContext.Current.Session("OutletCode")))
            _OleDbCommand.Parameters.AddWithValue("MH_CODE", Convert.ToString(HttpContext.Current.Session("HoCode")))
            Dim UserRightParam As Object = _OleDbCommand.ExecuteScalar()
            ' Clearing is required before the next command, because the hospital query has no
            ' placeholders and must not be sent the two parameters just used.
            _OleDbCommand.Parameters.Clear()

            ' When no HKPARAMETER row exists the scalar is Nothing, which VB compares as "". The
            ' test is then False and the unrestricted list is used.
            If UserRightParam = "Y" Then
                Dim CentralHospParam As Object
                Dim oSql As String = "SELECT HOC_CENTRALHOSPITAL FROM HOSPITAL "

                _OleDbCommand.CommandText = oSql
                CentralHospParam = Convert.ToString(_OleDbCommand.ExecuteScalar())

                sSql = "SELECT N.NSC_DESC,N.NS_CODE FROM NURSTATION N where "
                If CentralHospParam <> "Y" Then
                    sSql &= " N.NS_CODE IN "
                    sSql &= "            (SELECT DISTINCT NS_CODE "
                    sSql &= "               FROM BED, HK_USERGROUPRIGHTS "
                    sSql &= "              WHERE HK_USERGROUPRIGHTS.BD_CODE = BED.BD_CODE "
                    sSql &= "                    AND HK_USERGROUPRIGHTS.US_CODE = ?) "
                    sSql &= "         AND N.NSC_STATUS = 'Y' "
                Else
                    sSql &= "  N.NS_CODE IN "
                    sSql &= "            (SELECT DISTINCT NS_CODE "
                    sSql &= "               FROM BED, HK_USERGROUPRIGHTS "
                    sSql &= "              WHERE HK_USERGROUPRIGHTS.BD_CODE = BED.BD_CODE "
                    sSql &= "                    AND HK_USERGROUPRIGHTS.US_CODE = ?) "
                    sSql &= "         AND N.NSC_STATUS = 'Y' "
                End If
                ' Added once for the single placeholder in the subquery. The filter text appended
                ' next must not add further placeholders, or the parameter count will not match.
                _OleDbCommand.Parameters.AddWithValue("US_CODE", Convert.ToString(HttpContext.Current.Session("UserCode")))
                If _filter.Trim().Length > 0 Then
                    sSql &= _filter
                End If
                sSql &= " ORDER BY NSC_DESC ASC "
            Else
                ' This branch has no status test, so inactive stations that own beds are listed
                ' too.
                sSql = "SELECT N.NSC_DESC,N.NS_CODE FROM NURSTATION N where N.NS_CODE IN(SELECT DISTINCT NS_CODE FROM BED)"
                If _filter.Trim().Length > 0 Then
                    sSql &= _filter
                End If
                sSql &= " ORDER BY NSC_DESC ASC "
            End If


            _OleDbCommand.CommandText = sSql

            Using dr As OleDbDataReader = _OleDbCommand.ExecuteReader
                _dt.Load(dr)
            End Using
            Return _dt
        Catch ex As Exception
            Config.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _OleConn.Close()
            _OleDbCommand.Dispose()
            _OleConn.Dispose()
        End Try
    End Function


    ''' <summary>
    ''' _FltrCondition follows WHERE directly, so it must be a bare condition without a leading AND.
    ''' An empty filter returns every building, sorted by name.
    ''' </summary>
    Public Function GetBuilding(Optional ByVal _FltrCondition As String = "") As DataTable
        Dim Config As New AppSettings()
        _OleDbCommand = New OleDbCommand()
        _OleConn = New OleDbConnection()
        _dt = New DataTable()
        Try


            _OleConn.ConnectionString = Config.GetConnectionString()
            _OleConn.Open()
            _OleDbCommand.Connection = _OleConn
            sSql = "SELECT BUILDINGMSTR.BUILD_CODE,BUILDINGMSTR.BUILD_NAME FROM BUILDINGMSTR "
            If _FltrCondition.Length > 0 Then
                sSql &= " WHERE "
                sSql &= _FltrCondition
            End If
            sSql &= " Order by BUILD_NAME Asc"
            _OleDbCommand.CommandText = sSql

            Using dr As OleDbDataReader = _OleDbCommand.ExecuteReader
                _dt.Load(dr)
            End Using
            Return _dt
        Catch ex As Exception
            Config.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _OleConn.Close()
            _OleDbCommand.Dispose()
            _OleConn.Dispose()
        End Try
    End Function

#End Region


End Class
