' Reads floor, building, location, shift, bed and employee lookup data for housekeeping from an
' Oracle database through OLE DB, and changes the building and floor of a nursing station. Each
' method opens its own connection from AppSettings.GetConnectionString, builds SQL text, runs it
' and closes the connection in Finally, so no connection outlives a call. Six methods reuse the
' shared members _OleDbCommand, _OleConn, _dt and sSql, reassigning them on every call;
' GetHkShift, GetHkroomsBasedOnFloor and GetEmployee use locals. Filter arguments go into the SQL
' as text, while session and key values are bound to positional ? parameters.
Imports System.Data.OleDb
Imports Cylaza.Sysatro.CAS.Core
Partial Public Class HouseKeepingDAL
#Region "Floor"
    ''' <summary>
    ''' Returns FLOOR_CODE and FLOOR_DESC for every floor, sorted by description. A non-empty
    ''' _FltrCondition is placed right after WHERE, so it must be a bare condition such as
    ''' "FLOORMSTR.FLOOR_CODE = 'F1'"; an empty string returns all floors.
    ''' </summary>
    Public Function GetFloor(Optional ByVal _FltrCondition As String = "") As DataTable
        Dim ObjAppSettings As New AppSettings
        _OleDbCommand = New OleDbCommand
        _OleConn = New OleDbConnection
        _dt = New DataTable
        Try
            _OleConn.ConnectionString = ObjAppSettings.GetConnectionString
            _OleConn.Open()
            _OleDbCommand.Connection = _OleConn
            sSql = "SELECT FLOORMSTR.FLOOR_CODE,FLOORMSTR.FLOOR_DESC from FLOORMSTR "
            If _FltrCondition.Length > 0 Then
                sSql = sSql & " WHERE "
                sSql = sSql & _FltrCondition
            End If
            sSql = sSql & " Order by FLOORMSTR.FLOOR_DESC Asc"
            _OleDbCommand.CommandText = sSql
            Using Dr As OleDbDataReader = _OleDbCommand.ExecuteReader
                _dt.Load(Dr)
            End Using
            Return _dt
        Catch ex As Exception
            ' The log line reads HttpContext.Current.Request, so this method, like the others
            ' here, expects to run inside a web request.
            ObjAppSettings.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + "", ex, "", "")
            ' A failed query gives the caller Nothing rather than an empty table, so callers must
            ' check for Nothing before reading rows.
            Return Nothing
        Finally
            _OleConn.Close()
            _OleDbCommand.Dispose()
            _OleConn.Dispose()
        End Try

    End Function
#End Region

#Region "Room Mapping"
    ''' <summary>
    ''' Updates an existing NURSTATION row rather than inserting one: it sets BUILD_CODE and
    ''' FLOOR_CODE on the row whose NS_CODE matches hkDTO.cNsCode, and reports whether any row
    ''' changed.
    ''' </summary>
    Public Function insertNsMapping(ByVal hkDTO As HouseKeepingDto) As Boolean
        Dim Otrans As OleDbTransaction = Nothing
        Dim _ObjAppSettings As New AppSettings
        _OleDbCommand = New OleDbCommand
        _OleConn = New OleDbConnection
        Dim pNoRow As Integer = 0
        Dim pResult As Boolean
        Dim sSql As String = ""
        Try
            _OleConn.ConnectionString = _ObjAppSettings.GetConnectionString
            _OleConn.Open()
            _OleDbCommand.Connection = _OleConn
            ' The UPDATE runs inside a transaction so that a failure is rolled back in the Catch
            ' block.
            Otrans = _OleConn.BeginTransaction
            _OleDbCommand.Transaction = Otrans
            With hkDTO
                sSql = " UPDATE NURSTATION SET "
                sSql = sSql + "NURSTATION.BUILD_CODE=?,"
                sSql = sSql + "NURSTATION.FLOOR_CODE=?"
                sSql = sSql + " WHERE NURSTATION.NS_CODE=?"
                ' OLE DB binds ? markers by position, so these three calls must stay in the order
                ' BUILD_CODE, FLOOR_CODE, NS_CODE. A Nothing property is sent as DBNull: a null
                ' building or floor writes NULL, and a null station code matches no row.
                _OleDbCommand.Parameters.AddWithValue("?", If(CObj(.cBuilCode), DBNull.Value))
                _OleDbCommand.Parameters.AddWithValue("?", If(CObj(.cFloorCode), DBNull.Value))
                _OleDbCommand.Parameters.AddWithValue("?", If(CObj(.cNsCode), DBNull.Value))
            End With
            _OleDbCommand.CommandText = sSql
            ' CBool turns the affected-row count into the result: 0 rows gives False, 1 or more
            ' gives True.
            pResult = CBool(_OleDbCommand.ExecuteNonQuery)
            Otrans.Commit()
            _OleConn.Close()
            Return pResult
        Catch ex As Exception
            ' Otrans is still Nothing when the failure happens before BeginTransaction, for
            ' example when Open fails, so the rollback is skipped then.
            If Otrans IsNot Nothing Then Otrans.Rollback()
            _ObjAppSettings.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + "", ex, "", "")
            Return False
        Finally
            _OleDbCommand.Dispose()
            _OleConn.Dispose()
        End Try
    End Function

#End Region
    ''' <summary>
    ''' Returns location mapping rows with their location, building and floor names. A non-blank
    ''' LocCode limits the result to one HL_CODE and is bound as a parameter. No sort order is
    ''' applied.
    ''' </summary>
    Public Function GetLocationMapping(Optional ByVal LocCode As String = "") As DataTable
        Dim _ObjAppSettings As New AppSettings
        _OleDbCommand = New OleDbCommand
        _OleConn = New OleDbConnection
        _dt = New DataTable
        Try
            _OleConn.ConnectionString = _ObjAppSettings.GetConnectionString
            _OleConn.Open()
            _OleDbCommand.Connection = _OleConn
            sSql = " SELECT HK_LOCATIONS.HLC_LOCATION, "
            sSql += "       LOCATION_MAPPING_CL.LMC_CODE,"
            sSql += "       BUILDINGMSTR.BUILD_NAME, "
            sSql += "       FLOORMSTR.FLOOR_DESC, "
            sSql += "       LOCATION_MAPPING_CL.BUILD_CODE, "
            sSql += "       LOCATION_MAPPING_CL.FLOOR_CODE, "
            sSql += "       LOCATION_MAPPING_CL.HL_CODE ,"
            sSql += "  LOCATION_MAPPING_CL.CL_STATUS"
            sSql += "  FROM LOCATION_MAPPING_CL, "
            sSql += "       HK_LOCATIONS, "
            sSql += "       BUILDINGMSTR, "
            sSql += "       FLOORMSTR "
            ' The (+) makes HK_LOCATIONS an Oracle outer join, so a mapping whose HL_CODE has no
            ' location still appears with HLC_LOCATION null. The building and floor joins below
            ' are inner joins and drop mappings whose codes match no master row.
            sSql += " WHERE     LOCATION_MAPPING_CL.HL_CODE = HK_LOCATIONS.HL_CODE(+) "
            sSql += "       AND LOCATION_MAPPING_CL.BUILD_CODE = BUILDINGMSTR.BUILD_CODE "
            sSql += "       AND LOCATION_MAPPING_CL.FLOOR_CODE = FLOORMSTR.FLOOR_CODE "
            If LocCode.Trim.Length > 0 Then
                sSql += " AND "
                sSql = sSql + "LOCATION_MAPPING_CL.HL_CODE= ?"
                _OleDbCommand.Parameters.AddWithValue("?", LocCode)
            End If
            _OleDbCommand.CommandText = sSql

            Using Dr As OleDbDataReader = _OleDbCommand.ExecuteReader
                _dt.Load(Dr)
            End Using
            Return _dt
        Catch ex As Exception
            _ObjAppSettings.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + "", ex, "", "")
            Return Nothing
        Finally
            _OleConn.Close()
            _OleDbCommand.Dispose()
            _OleConn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns each distinct floor and building pair used in HK_LOCATIONS, with the floor
    ''' description. FltrCondition is appended straight after the join condition, so it must carry
    ''' its own connector, e.g. " AND L.BUILD_CODE = 'B1'", and may use the aliases L and F.
    ''' </summary>
    Public Function GetFloorBsdBld(Optional ByVal FltrCondition As String = "") As DataTable
        Dim _ObjAppSettings As New AppSettings
        _OleDbCommand = New OleDbCommand
        _OleConn = New OleDbConnection
        _dt = New DataTable
        Try
            _OleConn.ConnectionString = _ObjAppSettings.GetConnectionString
            _OleConn.Open()
            _OleDbCommand.Connection = _OleConn
            sSql = " SELECT distinct L.FLOOR_CODE, F.FLOOR_DESC,L.BUILD_CODE "
            sSql += "  FROM HK_LOCATIONS L, FLOORMSTR F "
            sSql += " WHERE L.FLOOR_CODE = F.FLOOR_CODE "
            If FltrCondition.Trim.Length > 0 Then
                sSql += FltrCondition
            End If
            _OleDbCommand.CommandText = sSql
            Using Dr As OleDbDataReader = _OleDbCommand.ExecuteReader
                _dt.Load(Dr)
            End Using
            Return _dt
        Catch ex As Exception
            _ObjAppSettings.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + "", ex, "", "")
            Return Nothing
        Finally
            _OleConn.Close()
            _OleDbCommand.Dispose()
            _OleConn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns every distinct building and floor pair that appears in HK_LOCATIONS or NURSTATION,
    ''' with building name and floor description, sorted by building code and then floor code.
    ''' </summary>
    Public Function RetriveBuildingFloor(Optional ByVal _condition As String = "") As DataTable
        Dim _ObjAppSettings As New AppSettings
        _OleDbCommand = New OleDbCommand
        _OleConn = New OleDbConnection
        _dt = New DataTable
        Try
            _OleConn.ConnectionString = _ObjAppSettings.GetConnectionString
            _OleConn.Open()
            _OleDbCommand.Connection = _OleConn
            sSql = " SELECT BUILD_CODE, "
            sSql += "       FLOOR_CODE, "
            sSql += "       BUILD_NAME, "
            sSql += "       FLOOR_DESC "
            ' UNION also removes duplicates across the two halves, so a pair used by both a
            ' location and a station comes back once. BUILDINGMSTR is outer-joined, so an unknown
            ' building keeps a null BUILD_NAME, while FLOORMSTR is inner-joined and drops unknown
            ' floors.
            sSql += "  FROM (SELECT DISTINCT L.BUILD_CODE, "
            sSql += "                        L.FLOOR_CODE, "
            sSql += "                        B.BUILD_NAME, "
            sSql += "                        F.FLOOR_DESC "
            sSql += "          FROM HK_LOCATIONS L, BUILDINGMSTR B, FLOORMSTR F "
            sSql += "         WHERE L.BUILD_CODE = B.BUILD_CODE(+) AND L.FLOOR_CODE = F.FLOOR_CODE "
            sSql += "        UNION "
            sSql += "        SELECT DISTINCT N.BUILD_CODE, "
            sSql += "                        N.FLOOR_CODE, "
            sSql += "                        B.BUILD_NAME, "
            sSql += "                        F.FLOOR_DESC "
            sSql += "          FROM NURSTATION N, BUILDINGMSTR B, FLOORMSTR F "
            sSql += "         WHERE N.BUILD_CODE = B.BUILD_CODE(+) AND N.FLOOR_CODE = F.FLOOR_CODE "
            sSql += "        ORDER BY BUILD_CODE ASC, FLOOR_CODE ASC)  "
            ' _condition is expected to start with a four-character connector. The trimmed text
            ' loses its first four characters and follows WHERE on the outer query, e.g. "  AND
            ' FLOOR_CODE = 'F2'" becomes "FLOOR_CODE = 'F2'". It must use the unqualified column
            ' names of the derived table. A trimmed condition shorter than four characters makes
            ' Substring throw, which ends in the Catch with a Nothing result.
            If _condition.Trim.Length > 0 Then
                Dim len = _condition.Trim.Length
                Dim _filter As String = _condition.Trim.Substring(4, len - 4)
                sSql += " WHERE "
                sSql += _filter
            End If
            ' This outer clause decides the final row order of the result.
            sSql += " ORDER BY BUILD_CODE ASC,FLOOR_CODE ASC "
            _OleDbCommand.CommandText = sSql
            Using Dr As OleDbDataReader = _OleDbCommand.ExecuteReader
                _dt.Load(Dr)
            End Using
            Return _dt
        Catch ex As Exception
            _ObjAppSettings.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + "", ex, "", "")
            Return Nothing
        Finally
            _OleConn.Close()
            _OleDbCommand.Dispose()
            _OleConn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns SH_CODE and SHC_NAME of the shifts whose MH_CODE equals the session's "HoCode",
    ''' sorted by name. The connection, command and table are locals, so this method leaves the
    ''' shared members untouched.
    ''' </summary>
    Public Function GetHkShift(Optional ByVal _filter As String = "") As DataTable
        Dim _ObjAppSettings As New AppSettings
        Dim _OleConn = New OleDbConnection
        Dim _OleDbCmd = New OleDbCommand
        Dim userGroupdto = New List(Of UserGroupDto)
        Dim _dt = New DataTable
        Dim Sql As String = ""
        Try
            _OleConn.ConnectionString = _ObjAppSettings.GetConnectionString
            _OleConn.Open()
            _OleDbCmd.Connection = _OleConn
            Sql = " SELECT SHIFTMAST.SH_CODE,SHIFTMAST.SHC_NAME FROM  SHIFTMAST  "
            Sql += "  where MH_CODE=?"
            ' A missing "HoCode" session value is sent as DBNull. MH_CODE = NULL is never true in
            ' SQL, so the result is then empty.
            _OleDbCmd.Parameters.AddWithValue("?", If(System.Web.HttpContext.Current.Session("HoCode"), DBNull.Value))
            ' _filter follows " AND ", so it must be a bare condition on SHIFTMAST.
            If _filter.Trim.Length > 0 Then
                Sql += " AND "
                Sql += _filter
            End If
            Sql += " ORDER BY SHIFTMAST.SHC_NAME ASC"
            _OleDbCmd.CommandText = Sql
            Using sdr As OleDbDataReader = _OleDbCmd.ExecuteReader
                _dt.Load(sdr)
            End Using
            _OleConn.Close()
            Return _dt
        Catch ex As Exception
            _ObjAppSettings.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + "", ex, "", "")
            Return Nothing
        Finally
            _OleDbCmd.Dispose()
            _OleConn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns beds with their station, building and floor codes. When the HKPARAMETER flag for the
    ''' session's outlet and "HoCode" is "Y", the list is limited to active beds on active stations
    ''' that the session user holds in HK_USERGROUPRIGHTS. Otherwise every bed is listed.
    ''' </summary>
    Public Function GetHkroomsBasedOnFloor(Optional ByVal _fltr As String = "") As DataTable
        Dim _ObjAppSettings As New AppSettings
        Dim _OleConn = New OleDbConnection
        Dim _OleDbCmd = New OleDbCommand
        Dim userGroupdto = New List(Of UserGroupDto)
        Dim _dt = New DataTable
        Dim Sql As String = ""
        Try
            _OleConn.ConnectionString = _ObjAppSettings.GetConnectionString
            _OleConn.Open()
            _OleDbCmd.Connection = _OleConn
            ' NVL reports a null flag as 'N'. If no HKPARAMETER row matches, ExecuteScalar returns
            ' Nothing, which does not equal "Y", so the unrestricted query runs.
            Sql = " SELECT NVL (HKPARAMETER.HKC_ENABLEUSERGROUPWISERIGHTS, 'N') "
            Sql += "          HKC_ENABLEUSERGROUPWISERIGHTS "
            Sql += "  FROM HKPARAMETER "
            Sql += " WHERE HKPARAMETER.HKC_DEFAULTOUTLET = ? AND HKPARAMETER.MH_CODE = ? "
            _OleDbCmd.Parameters.AddWithValue("?", If(System.Web.HttpContext.Current.Session("OutletCode"), DBNull.Value))
            _OleDbCmd.Parameters.AddWithValue("?", If(System.Web.HttpContext.Current.Session("HoCode"), DBNull.Value))
            _OleDbCmd.CommandText = Sql
            Dim ObjVal As Object = _OleDbCmd.ExecuteScalar
            ' Removing the two parameters lets the later queries on this same command start from
            ' an empty list, so their ? markers bind from the first position.
            _OleDbCmd.Parameters.Clear()
            If ObjVal = "Y" Then
                Dim ObjValHKCentral As Object
                ' Reads HOC_CENTRALHOSPITAL from the first HOSPITAL row. Convert.ToString turns a
                ' null or missing value into an empty string.
                Dim UserGrSql As String = "SELECT HOC_CENTRALHOSPITAL FROM HOSPITAL "
                _OleDbCmd.CommandText = UserGrSql
                ObjValHKCentral = Convert.ToString(_OleDbCmd.ExecuteScalar)

                Sql = " SELECT BED.BDC_NO ,BED.BD_CODE,NURSTATION.NS_CODE,NURSTATION.BUILD_CODE,NURSTATION.FLOOR_CODE"
                Sql += "  FROM NURSTATION, "
                Sql += "       BED, "
                Sql += "       ROOMTYPE, "
                Sql += "       FLOORMSTR, "
                Sql += "       BUILDINGMSTR,HK_USERGROUPRIGHTS "
                ' In both branches FLOORMSTR and BUILDINGMSTR are outer-joined, so a station with
                ' no matching floor or building is kept. ROOMTYPE is inner-joined, so a bed whose
                ' RT_CODE matches no room type is dropped.
                Sql += " WHERE     (BED.NS_CODE = NURSTATION.NS_CODE) "
                Sql += "       AND (BED.RT_CODE = ROOMTYPE.RT_CODE) "
                Sql += "       AND (FLOORMSTR.FLOOR_CODE(+) = NURSTATION.FLOOR_CODE) "
                Sql += "       AND (BUILDINGMSTR.BUILD_CODE(+) = NURSTATION.BUILD_CODE) "
                Sql += " and HK_USERGROUPRIGHTS.BD_CODE = BED.BD_CODE and BED.BDC_STATUS='Y'  AND NURSTATION.NSC_STATUS = 'Y'  "
                ' Both outcomes of the central-hospital check add the same US_CODE restriction
                ' bound to the session's "UserCode", so the user filter applies whenever rights
                ' are enabled.
                If ObjValHKCentral <> "Y" Then
                    Sql = Sql + "                    AND HK_USERGROUPRIGHTS.US_CODE = ? "
                    _OleDbCmd.Parameters.AddWithValue("?", If(System.Web.HttpContext.Current.Session("UserCode"), DBNull.Value))
                Else
                    Sql = Sql + "                    AND HK_USERGROUPRIGHTS.US_CODE = ? "
                    _OleDbCmd.Parameters.AddWithValue("?", If(System.Web.HttpContext.Current.Session("UserCode"), DBNull.Value))
                End If
                ' _fltr follows " AND " in both branches, so it is a bare condition over the
                ' joined tables, e.g. "NURSTATION.FLOOR_CODE = 'F1'".
                If _fltr.Trim.Length > 0 Then
                    Sql = Sql + " AND " + _fltr
                End If
            Else
                Sql = " SELECT BED.BDC_NO ,BED.BD_CODE,NURSTATION.NS_CODE,NURSTATION.BUILD_CODE,NURSTATION.FLOOR_CODE"
                Sql += "  FROM NURSTATION, "
                Sql += "       BED, "
                Sql += "       ROOMTYPE, "
                Sql += "       FLOORMSTR, "
                Sql += "       BUILDINGMSTR "
                Sql += " WHERE     (BED.NS_CODE = NURSTATION.NS_CODE) "
                Sql += "       AND (BED.RT_CODE = ROOMTYPE.RT_CODE) "
                Sql += "       AND (FLOORMSTR.FLOOR_CODE(+) = NURSTATION.FLOOR_CODE) "
                Sql += "       AND (BUILDINGMSTR.BUILD_CODE(+) = NURSTATION.BUILD_CODE) "
                If _fltr.Trim.Length > 0 Then
                    Sql = Sql + " AND " + _fltr
                End If
            End If

            _OleDbCmd.CommandText = Sql
            Using sdr As OleDbDataReader = _OleDbCmd.ExecuteReader
                _dt.Load(sdr)
            End Using

            _OleConn.Close()

            Return _dt
        Catch ex As Exception
            _ObjAppSettings.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + "", ex, "", "")
            Return Nothing
        Finally
            _OleDbCmd.Dispose()
            _OleConn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns distinct EMPCODE and EMPNAME pairs for employees of the session's "HoCode" in the
    ''' department whose DPC_MODULECODE equals the trimmed ModuleCode, sorted by name.
    ''' </summary>
    Public Function GetEmployee(ByVal ModuleCode As String, Optional ByVal _HKFltrCondition As String = "", Optional ByVal ComnFilter As String = "") As DataTable
        Dim _ObjAppSettings As New AppSettings
        Dim _OleConn = New OleDbConnection
        Dim _OleDbCmd = New OleDbCommand
        Dim userGroupdto = New List(Of UserGroupDto)
        Dim _dt = New DataTable
        Dim Sql As String = ""
        Try
            _OleConn.ConnectionString = _ObjAppSettings.GetConnectionString
            _OleConn.Open()
            _OleDbCmd.Connection = _OleConn
            Sql = "  SELECT distinct(EMPMASTER.EM_CODE) EMPCODE, "
            Sql += "         EMPMASTER.EMC_NAME EMPNAME "
            Sql += "    FROM EMPMASTER"
            ' Adding HK_DUTYPLANDETL brings in the table with no join condition, so
            ' _HKFltrCondition must supply its link to EMPMASTER. DISTINCT then folds repeated
            ' employee rows into one.
            If _HKFltrCondition.Trim.Length > 0 Then
                Sql += ",HK_DUTYPLANDETL"
            End If
            ' The subquery sits behind =, so it must yield at most one DP_CODE. Several
            ' departments with this module code make Oracle raise an error and the method returns
            ' Nothing. No matching department gives no rows.
            Sql += "   WHERE EMPMASTER.DP_CODE = (SELECT DP_CODE FROM department WHERE DPC_MODULECODE=?) and EMPMASTER.MH_CODE=?"
            _OleDbCmd.Parameters.AddWithValue("?", ModuleCode.Trim)
            _OleDbCmd.Parameters.AddWithValue("?", If(System.Web.HttpContext.Current.Session("HoCode"), DBNull.Value))
            ' Both filters are appended trimmed, directly after the MH_CODE comparison and before
            ' ORDER BY, so each must begin with its own connector such as "AND".
            If _HKFltrCondition.Trim.Length > 0 Then
                Sql += _HKFltrCondition.Trim
            End If
            If ComnFilter.Trim.Length > 0 Then
                Sql += ComnFilter.Trim
            End If
            Sql += " ORDER BY EMPMASTER.EMC_NAME ASC"
            _OleDbCmd.CommandText = Sql
            Using sdr As OleDbDataReader = _OleDbCmd.ExecuteReader
                _dt.Load(sdr)
            End Using
            _OleConn.Close()

            Return _dt
        Catch ex As Exception
            _ObjAppSettings.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + "", ex, "", "")
            Return Nothing
        Finally
            _OleDbCmd.Dispose()
            _OleConn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the trimmed HKC_CODE of the first HOSPITAL row, or "0" when that value is blank.
    ''' </summary>
    Public Function GetHkCodeFromHospital() As String
        Dim DefaultOutlet As String = ""
        Dim _ObjAppSettings As New AppSettings
        _OleDbCommand = New OleDbCommand
        _OleConn = New OleDbConnection
        _dt = New DataTable
        Try
            _OleConn.ConnectionString = _ObjAppSettings.GetConnectionString
            _OleConn.Open()
            _OleDbCommand.Connection = _OleConn
            sSql = " SELECT HOSPITAL.HKC_CODE FROM HOSPITAL"
            _OleDbCommand.CommandText = sSql
            ' With no HOSPITAL row, ExecuteScalar returns Nothing and CStr gives "", so the method
            ' returns "0". A NULL HKC_CODE arrives as DBNull, which CStr cannot convert, so that
            ' case ends in the Catch and returns Nothing.
            DefaultOutlet = CStr(_OleDbCommand.ExecuteScalar).Trim
            If (DefaultOutlet.Trim.Length > 0) Then
                Return DefaultOutlet.Trim
            Else
                Return "0"
            End If

        Catch ex As Exception
            _ObjAppSettings.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + "", ex, "", "")
            Return Nothing
        Finally
            _OleConn.Close()
            _OleDbCommand.Dispose()
            _OleConn.Dispose()
        End Try

    End Function

End Class
