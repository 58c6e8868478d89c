' Saves housekeeping data to an Oracle database through OleDb: location, floor and building
' masters, per-user location and bed rights, duty plans with their detail rows, leave and
' completion marks on those rows, and cleaning requests. Each method that runs SQL opens its own
' connection from AppSettings.GetConnectionString and binds values to ? placeholders in the order
' they are added. On any exception it logs the method name, message and request URL through
' SaveTextToFile and returns a failure value instead of throwing. Writes of more than one
' statement run in a single transaction that is rolled back on error. New location and duty plan
' numbers come from MAX+1, read under an exclusive table lock that is held until commit.
Imports System.Data.OleDb
Imports System.Globalization
Imports System.Web
Imports Cylaza.Sysatro.CAS.Core

Partial Public Class HouseKeepingDAL

#Region "Masters"

    ''' <summary>
    ''' Mode "E" updates the location HL_CODE = LocCode; any other mode adds a new location with the
    ''' next HL_CODE. Returns a message ending in "-S" or "-E", as TransferDuty does.
    ''' </summary>
    Public Function SaveEditLocation(ByVal _LocDto As HK_LocationMasterDto, Optional ByVal Mode As Char = "") As String
        Dim objAppSettings As New AppSettings
        Dim _OleDbCommand As OleDbCommand = New OleDbCommand
        Dim _OleConn As OleDbConnection = New OleDbConnection
        Dim Trans As OleDbTransaction = Nothing
        Dim strSQL As String = ""
        Try
            _OleConn.ConnectionString = objAppSettings.GetConnectionString()
            _OleConn.Open()
            _OleDbCommand.Connection = _OleConn
            Trans = _OleConn.BeginTransaction()
            _OleDbCommand.Transaction = Trans
            With _LocDto
                ' The mode is compared as a string, so any mode other than "E", including the
                ' default, takes the add branch.
                If CStr(Mode) = "E" Then
                    strSQL = "UPDATE HK_LOCATIONS SET HLC_LOCATION=?, HLC_SHORTNAME=?, HLC_STATUS=?, CL_STATUS=?, BUILD_CODE=?, FLOOR_CODE=? WHERE HL_CODE=?"
                Else
                    ' The exclusive lock lasts until Trans commits or rolls back, so concurrent
                    ' adds run one at a time. A second caller blocks here and then reads a MAX
                    ' that already counts the first caller's row; without the lock, both could
                    ' read the same MAX and insert the same HL_CODE.
                    _OleDbCommand.CommandText = " LOCK TABLE HK_LOCATIONS IN EXCLUSIVE MODE"
                    _OleDbCommand.ExecuteNonQuery()
                    ' NVL turns the NULL MAX of an empty table into 0, so the first location gets
                    ' 1; with existing codes 1, 2 and 7 the next one is 8.
                    strSQL = "SELECT NVL(MAX(HL_CODE),0)+1 FROM HK_LOCATIONS"
                    _OleDbCommand.CommandText = strSQL
                    ' The new code is written back into the DTO, so the caller holds it after a
                    ' successful add; if a later step fails and rolls back, the DTO keeps a number
                    ' that no row has.
                    .LocCode = CInt(_OleDbCommand.ExecuteScalar())
                    strSQL = "INSERT INTO HK_LOCATIONS (HLC_LOCATION, HLC_SHORTNAME, HLC_STATUS, CL_STATUS, BUILD_CODE, FLOOR_CODE, HL_CODE) VALUES (?, ?, ?, ?, ?, ?, ?)"
                End If
                ' Both statements list HL_CODE last and the other six columns in the same order,
                ' so one parameter list serves either. OleDb matches ? by position, not by the
                ' names given, so the Add order must follow the column order.
                _OleDbCommand.CommandText = strSQL
                _OleDbCommand.Parameters.Clear()
                ' A Nothing string is sent as "", which Oracle stores as NULL.
                _OleDbCommand.Parameters.AddWithValue("HLC_LOCATION", If(.LocDesc, ""))
                _OleDbCommand.Parameters.AddWithValue("HLC_SHORTNAME", If(.LocShortName, ""))
                _OleDbCommand.Parameters.AddWithValue("HLC_STATUS", CStr(.LocStatus))
                _OleDbCommand.Parameters.AddWithValue("CL_STATUS", CStr(.Cl_status))
                _OleDbCommand.Parameters.AddWithValue("BUILD_CODE", If(.BuildingCode, ""))
                _OleDbCommand.Parameters.AddWithValue("FLOOR_CODE", If(.FloorCode, ""))
                _OleDbCommand.Parameters.AddWithValue("HL_CODE", .LocCode)
                _OleDbCommand.ExecuteNonQuery()
            End With
            ' Committing also releases the table lock taken in add mode.
            Trans.Commit()
            _OleConn.Close()
            If CStr(Mode) = "E" Then
                Return "Location Updated Successfully-S"
            End If
            Return "Location Saved Successfully-S"
        Catch ex As Exception
            ' The rollback undoes a partial insert and frees the lock; the caller only sees the
            ' "-E" text, and the details are in the log.
            If Trans IsNot Nothing Then Trans.Rollback()
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return "Failed To Save Location-E"
        Finally
            _OleDbCommand.Dispose()
            _OleConn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' status "E" renames floor sFlorCode; any other status adds a floor with the next FLOOR_CODE.
    ''' </summary>
    Public Function saveEditFloor(ByVal florDto As FlorrMasterDto, ByVal status As String) As Boolean
        ' The floor code is handled as text; a new floor gets the numeric maximum of FLOOR_CODE
        ' plus one.
        Return SaveCodeName("FLOORMSTR", "FLOOR_CODE", "FLOOR_DESC", florDto.sFlorCode, florDto.sFloorName, status)
    End Function

    ''' <summary>
    ''' status "E" renames building sBuildCode; any other status adds a building with the next
    ''' BUILD_CODE.
    ''' </summary>
    Public Function saveEditBuilding(ByVal BuildDto As BuildingMasterDto, ByVal status As String) As Boolean
        ' This shares SaveCodeName with saveEditFloor; only the table and column names differ.
        Return SaveCodeName("BUILDINGMSTR", "BUILD_CODE", "BUILD_NAME", BuildDto.sBuildCode, BuildDto.sBuildName, status)
    End Function

    ' status "E" renames row sCode of a code/name master table; any other status adds sName under
    ' the next numeric code.
    Private Function SaveCodeName(ByVal sTable As String, ByVal sCodeCol As String, ByVal sNameCol As String, ByVal sCode As String, ByVal sName As String, ByVal status As String) As Boolean
        Dim objAppSettings As New AppSettings
        Dim _OleDbCommand As OleDbCommand = New OleDbCommand
        Dim _OleConn As OleDbConnection = New OleDbConnection
        Try
            _OleConn.ConnectionString = objAppSettings.GetConnectionString()
            _OleConn.Open()
            _OleDbCommand.Connection = _OleConn
            If status = "E" Then
                ' Table and column names are spliced into the SQL text as given, and only the
                ' values are bound; both callers pass fixed names.
                _OleDbCommand.CommandText = "UPDATE " & sTable & " SET " & sNameCol & "=? WHERE " & sCodeCol & "=?"
                _OleDbCommand.Parameters.AddWithValue(sNameCol, If(sName, ""))
                ' The name is added before the code because its ? comes first, in SET, and the
                ' code's ? comes second, in WHERE.
                _OleDbCommand.Parameters.AddWithValue(sCodeCol, If(sCode, ""))
            Else
                ' The new code is produced inside one INSERT...SELECT, with no lock or
                ' transaction. TO_NUMBER makes the maximum numeric: codes "1", "2" and "10" give
                ' 11, where a text MAX would pick "2" and give 3. An empty table gives
                ' NVL(NULL,0)+1 = 1. A non-numeric code makes TO_NUMBER raise, which ends in Catch
                ' and returns False.
                _OleDbCommand.CommandText = "INSERT INTO " & sTable & " (" & sCodeCol & ", " & sNameCol & ") SELECT NVL(MAX(TO_NUMBER(" & sCodeCol & ")),0)+1, ? FROM " & sTable
                _OleDbCommand.Parameters.AddWithValue(sNameCol, If(sName, ""))
            End If
            ' CBool of the rows affected: an update of an unknown code touches 0 rows and returns
            ' False, and a successful insert touches one row and returns True.
            Return CBool(_OleDbCommand.ExecuteNonQuery())
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            ' Finally runs after the Return as well, so the connection is closed and disposed on
            ' every path.
            _OleConn.Close()
            _OleDbCommand.Dispose()
            _OleConn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Active housekeeping locations, for the user rights screen.
    ''' </summary>
    Public Function Getlocation() As DataTable
        Dim objAppSettings As New AppSettings
        Dim _OleDbCommand As OleDbCommand = New OleDbCommand
        Dim _OleConn As OleDbConnection = New OleDbConnection
        Dim dt As New DataTable
        Try
            _OleConn.ConnectionString = objAppSettings.GetConnectionString()
            _OleConn.Open()
            _OleDbCommand.Connection = _OleConn
            ' Only rows with status 'Y' are returned, sorted by name. No matches gives an empty
            ' table, while a failure returns Nothing, so callers must check for Nothing.
            _OleDbCommand.CommandText = "SELECT HL_CODE, HLC_LOCATION FROM HK_LOCATIONS WHERE HLC_STATUS = 'Y' ORDER BY HLC_LOCATION ASC"
            Using oledrTemp As OleDbDataReader = _OleDbCommand.ExecuteReader()
                dt.Load(oledrTemp)
            End Using
            Return dt
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _OleConn.Close()
            _OleDbCommand.Dispose()
            _OleConn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Active beds with their nursing station, for the user rights screen.
    ''' </summary>
    Public Function GetBeds() As DataTable
        Dim objAppSettings As New AppSettings
        Dim _OleDbCommand As OleDbCommand = New OleDbCommand
        Dim _OleConn As OleDbConnection = New OleDbConnection
        Dim dt As New DataTable
        Try
            _OleConn.ConnectionString = objAppSettings.GetConnectionString()
            _OleConn.Open()
            _OleDbCommand.Connection = _OleConn
            ' The join in WHERE is an inner join, so a bed whose NS_CODE has no NURSTATION row is
            ' left out. Rows are grouped by station description and then ordered by bed number
            ' within each station.
            _OleDbCommand.CommandText = "SELECT BED.BD_CODE, BED.BDC_NO, BED.NS_CODE, NURSTATION.NSC_DESC FROM BED, NURSTATION WHERE BED.NS_CODE = NURSTATION.NS_CODE AND BED.BDC_STATUS = 'Y' ORDER BY NURSTATION.NSC_DESC, BED.BDC_NO"
            Using oledrTemp As OleDbDataReader = _OleDbCommand.ExecuteReader()
                dt.Load(oledrTemp)
            End Using
            Return dt
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _OleConn.Close()
            _OleDbCommand.Dispose()
            _OleConn.Dispose()
        End Try
    End Function

#End Region

#Region "User rights"

    ''' <summary>
    ''' Replaces the user's HK_USERGROUPRIGHTS rows with one row per location and one per bed, the
    ''' rows the rights-restricted reads of this class join on.
    ''' </summary>
    Public Function SaveUserSettings(ByVal UserSettings As HouseKeepingDto) As Boolean
        Dim objAppSettings As New AppSettings
        Dim _OleDbCommand As OleDbCommand = New OleDbCommand
        Dim _OleConn As OleDbConnection = New OleDbConnection
        Dim Trans As OleDbTransaction = Nothing
        Try
            _OleConn.ConnectionString = objAppSettings.GetConnectionString()
            _OleConn.Open()
            _OleDbCommand.Connection = _OleConn
            Trans = _OleConn.BeginTransaction()
            _OleDbCommand.Transaction = Trans
            With UserSettings
                ' All of the user's rows are deleted first, inside the transaction, so the lists
                ' replace the old rights instead of adding to them; if any insert below fails, the
                ' rollback restores the old rows.
                _OleDbCommand.CommandText = "DELETE FROM HK_USERGROUPRIGHTS WHERE US_CODE=?"
                ' A Nothing usercode becomes "", which Oracle treats as NULL; US_CODE=NULL matches
                ' no row, so nothing is deleted.
                _OleDbCommand.Parameters.AddWithValue("US_CODE", If(.usercode, ""))
                _OleDbCommand.ExecuteNonQuery()
                ' A Nothing or empty list inserts nothing, so after the delete the user has no
                ' rights of that kind.
                If .location IsNot Nothing Then
                    For Each loc As LocationDto In .location
                        ' Location rows fill only HL_CODE and bed rows fill only BD_CODE, leaving
                        ' the other column null; readers tell the kind of right by which column is
                        ' set. Duplicates in a list are not filtered out, so a repeated entry
                        ' gives a repeated row.
                        _OleDbCommand.CommandText = "INSERT INTO HK_USERGROUPRIGHTS (US_CODE, HL_CODE) VALUES (?, ?)"
                        ' The command is reused, so it must be cleared; otherwise the delete's
                        ' US_CODE parameter would stay first and shift every value by one
                        ' placeholder.
                        _OleDbCommand.Parameters.Clear()
                        _OleDbCommand.Parameters.AddWithValue("US_CODE", If(.usercode, ""))
                        _OleDbCommand.Parameters.AddWithValue("HL_CODE", loc.hlcode)
                        _OleDbCommand.ExecuteNonQuery()
                    Next
                End If
                If .beds IsNot Nothing Then
                    For Each bd As BedsDto In .beds
                        _OleDbCommand.CommandText = "INSERT INTO HK_USERGROUPRIGHTS (US_CODE, BD_CODE) VALUES (?, ?)"
                        _OleDbCommand.Parameters.Clear()
                        _OleDbCommand.Parameters.AddWithValue("US_CODE", If(.usercode, ""))
                        _OleDbCommand.Parameters.AddWithValue("BD_CODE", If(bd.bdcode, ""))
                        _OleDbCommand.ExecuteNonQuery()
                    Next
                End If
            End With
            ' The delete and all inserts become visible together.
            Trans.Commit()
            _OleConn.Close()
            Return True
        Catch ex As Exception
            If Trans IsNot Nothing Then Trans.Rollback()
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            _OleDbCommand.Dispose()
            _OleConn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' The locations and beds granted to one user, as SaveUserSettings writes them.
    ''' </summary>
    Public Function GetUserGroupSettings(ByVal UserGrp As String) As DataTable
        Dim objAppSettings As New AppSettings
        Dim _OleDbCommand As OleDbCommand = New OleDbCommand
        Dim _OleConn As OleDbConnection = New OleDbConnection
        Dim dt As New DataTable
        Try
            _OleConn.ConnectionString = objAppSettings.GetConnectionString()
            _OleConn.Open()
            _OleDbCommand.Connection = _OleConn
            ' Each row returned has either HL_CODE or BD_CODE set, as SaveUserSettings writes
            ' them; a failure returns Nothing rather than an empty table.
            _OleDbCommand.CommandText = "SELECT US_CODE, HL_CODE, BD_CODE FROM HK_USERGROUPRIGHTS WHERE US_CODE=?"
            _OleDbCommand.Parameters.AddWithValue("US_CODE", If(UserGrp, ""))
            Using oledrTemp As OleDbDataReader = _OleDbCommand.ExecuteReader()
                dt.Load(oledrTemp)
            End Using
            Return dt
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _OleConn.Close()
            _OleDbCommand.Dispose()
            _OleConn.Dispose()
        End Try
    End Function

#End Region

#Region "Duty plan"

    ''' <summary>
    ''' Mode "N" adds a plan with the next DP_SLNO; any other mode rewrites plan SerialNo. The
    ''' master and its detail rows, as GetDutyPlan reads them, are written in one transaction.
    ''' </summary>
    Public Function SaveDutyPlan(ByVal _DPDto As HK_DutyPlanDto, Optional ByVal Mode As String = "N") As Boolean
        Dim objAppSettings As New AppSettings
        Dim _OleDbCommand As OleDbCommand = New OleDbCommand
        Dim _OleConn As OleDbConnection = New OleDbConnection
        Dim Trans As OleDbTransaction = Nothing
        Dim strSQL As String = ""
        Dim nRow As Integer = 0
        Try
            _OleConn.ConnectionString = objAppSettings.GetConnectionString()
            _OleConn.Open()
            _OleDbCommand.Connection = _OleConn
            Trans = _OleConn.BeginTransaction()
            _OleDbCommand.Transaction = Trans
            With _DPDto
                ' Only exactly "N" adds a plan; any other string, such as "E" or "", rewrites the
                ' plan whose SerialNo the DTO carries.
                If Mode = "N" Then
                    ' The lock works as in SaveEditLocation: it is held until commit, so two adds
                    ' cannot read the same MAX and share one DP_SLNO.
                    _OleDbCommand.CommandText = " LOCK TABLE HK_DUTYPLANMAST IN EXCLUSIVE MODE"
                    _OleDbCommand.ExecuteNonQuery()
                    _OleDbCommand.CommandText = "SELECT NVL(MAX(DP_SLNO),0)+1 FROM HK_DUTYPLANMAST"
                    ' The number is written into the DTO, so the detail rows below and the caller
                    ' use it.
                    .SerialNo = CLng(_OleDbCommand.ExecuteScalar())
                    strSQL = "INSERT INTO HK_DUTYPLANMAST (DPD_FDATE, DPD_TDATE, DPC_REMARKS, US_CODE, DPC_CANCEL, SH_TYPE, DPD_EDDATE, DP_SLNO) "
                    strSQL += "VALUES (TO_DATE(?,'dd/MM/yyyy'), TO_DATE(?,'dd/MM/yyyy'), ?, ?, ?, ?, SYSDATE, ?)"
                Else
                    ' The UPDATE puts DP_SLNO last, in the same place as the INSERT's column list,
                    ' so the seven parameters below fit both statements.
                    strSQL = "UPDATE HK_DUTYPLANMAST SET DPD_FDATE=TO_DATE(?,'dd/MM/yyyy'), DPD_TDATE=TO_DATE(?,'dd/MM/yyyy'), DPC_REMARKS=?, US_CODE=?, DPC_CANCEL=?, SH_TYPE=?, DPD_EDDATE=SYSDATE WHERE DP_SLNO=?"
                End If
                _OleDbCommand.CommandText = strSQL
                _OleDbCommand.Parameters.Clear()
                ' Dates are sent as text and parsed by TO_DATE with the same day/month/year mask;
                ' InvariantCulture keeps the output the same whatever the server culture is. For
                ' example, the fifth of March goes out as "05/03/" followed by the year, and any
                ' time of day is dropped.
                _OleDbCommand.Parameters.AddWithValue("DPD_FDATE", .FromDate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture))
                _OleDbCommand.Parameters.AddWithValue("DPD_TDATE", .ToDate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture))
                _OleDbCommand.Parameters.AddWithValue("DPC_REMARKS", If(.Remarks, ""))
                ' The If operator reads the session's "UserCode" only when the DTO's userCode is
                ' Nothing.
                _OleDbCommand.Parameters.AddWithValue("US_CODE", If(.userCode, Convert.ToString(HttpContext.Current.Session("UserCode"))))
                ' The Boolean Cancel flag is stored as 'Y' or 'N'; DPD_EDDATE in both statements
                ' takes database time from SYSDATE.
                _OleDbCommand.Parameters.AddWithValue("DPC_CANCEL", If(.Cancel, "Y", "N"))
                _OleDbCommand.Parameters.AddWithValue("SH_TYPE", CStr(.SheduleType))
                _OleDbCommand.Parameters.AddWithValue("DP_SLNO", .SerialNo)
                _OleDbCommand.ExecuteNonQuery()

                ' Edit mode removes all existing detail rows before the list is inserted again;
                ' without this the rows would double. If DPDetailsList is Nothing, an edit leaves
                ' the plan with no details.
                If Mode <> "N" Then
                    _OleDbCommand.CommandText = "DELETE FROM HK_DUTYPLANDETL WHERE DP_SLNO=?"
                    _OleDbCommand.Parameters.Clear()
                    _OleDbCommand.Parameters.AddWithValue("DP_SLNO", .SerialNo)
                    _OleDbCommand.ExecuteNonQuery()
                End If

                If .DPDetailsList IsNot Nothing Then
                    ' The text is built once and reused for each row; every row written here gets
                    ' DPDC_DUTYTYPE 'NO'.
                    strSQL = "INSERT INTO HK_DUTYPLANDETL (DP_SLNO, DPD_SDATE, EM_CODE, HL_CODE, BD_CODE, NS_CODE, SH_CODE, DPC_CANCEL, DP_RNO, BUILD_CODE, FLOOR_CODE, WKOFF, DPDC_DUTYTYPE) "
                    strSQL += "VALUES (?, TO_DATE(?,'dd/MM/yyyy'), ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, 'NO')"
                    For Each _det As HK_DutyPlanDetailDto In .DPDetailsList
                        ' DP_RNO is the row's 1-based position in the list, so rows are renumbered
                        ' on every save: three details get 1, 2 and 3, whatever numbers they had
                        ' before.
                        nRow += 1
                        _OleDbCommand.CommandText = strSQL
                        _OleDbCommand.Parameters.Clear()
                        _OleDbCommand.Parameters.AddWithValue("DP_SLNO", .SerialNo)
                        _OleDbCommand.Parameters.AddWithValue("DPD_SDATE", _det.ScheduleDate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture))
                        _OleDbCommand.Parameters.AddWithValue("EM_CODE", If(_det.EmployeeCode, ""))
                        ' A HospLocationCode of 0 means no location and is stored as NULL; CObj
                        ' gives both branches the type Object, so the If can mix DBNull and a
                        ' number.
                        _OleDbCommand.Parameters.AddWithValue("HL_CODE", If(_det.HospLocationCode = 0, CObj(DBNull.Value), _det.HospLocationCode))
                        _OleDbCommand.Parameters.AddWithValue("BD_CODE", If(_det.BedCode, ""))
                        _OleDbCommand.Parameters.AddWithValue("NS_CODE", If(_det.NSCode, ""))
                        _OleDbCommand.Parameters.AddWithValue("SH_CODE", If(_det.ShiftCode, ""))
                        _OleDbCommand.Parameters.AddWithValue("DPC_CANCEL", If(_det.Cancel, "Y", "N"))
                        _OleDbCommand.Parameters.AddWithValue("DP_RNO", nRow)
                        _OleDbCommand.Parameters.AddWithValue("BUILD_CODE", If(_det.sBldCode, ""))
                        _OleDbCommand.Parameters.AddWithValue("FLOOR_CODE", If(_det.sFlCode, ""))
                        _OleDbCommand.Parameters.AddWithValue("WKOFF", If(_det.sWeakelyOff, ""))
                        _OleDbCommand.ExecuteNonQuery()
                    Next
                End If
            End With
            ' The master and all detail rows commit together, and any failure rolls all of them
            ' back; in add mode the DTO's SerialNo then still holds the unused number.
            Trans.Commit()
            _OleConn.Close()
            Return True
        Catch ex As Exception
            If Trans IsNot Nothing Then Trans.Rollback()
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            _OleDbCommand.Dispose()
            _OleConn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Sets HDC_COMPLETED from sCompleted on each listed duty, found by plan, employee, shift and
    ''' day as GetDateEmpDistinctDtailTbl lists them.
    ''' </summary>
    Public Function SaveDutyPlanComplete(ByVal _DPListDto As List(Of HK_DutyPlanDetailDto)) As Boolean
        Dim objAppSettings As New AppSettings
        Dim _OleDbCommand As OleDbCommand = New OleDbCommand
        Dim _OleConn As OleDbConnection = New OleDbConnection
        Dim Trans As OleDbTransaction = Nothing
        Try
            _OleConn.ConnectionString = objAppSettings.GetConnectionString()
            _OleConn.Open()
            _OleDbCommand.Connection = _OleConn
            Trans = _OleConn.BeginTransaction()
            _OleDbCommand.Transaction = Trans
            ' The command text is set once, and only the parameters change per item. The WHERE has
            ' no DP_RNO, so one item updates every detail row of that plan, employee, shift and
            ' day: an employee with three beds on one shift has all three rows marked.
            _OleDbCommand.CommandText = "UPDATE HK_DUTYPLANDETL SET HDC_COMPLETED=? WHERE DP_SLNO=? AND EM_CODE=? AND SH_CODE=? AND DPD_SDATE=TO_DATE(?,'dd/MM/yyyy')"
            ' A Nothing list makes For Each throw, which Catch turns into False; an empty list
            ' commits nothing and returns True. Items that match no row are not reported.
            For Each _det As HK_DutyPlanDetailDto In _DPListDto
                _OleDbCommand.Parameters.Clear()
                _OleDbCommand.Parameters.AddWithValue("HDC_COMPLETED", If(_det.sCompleted, ""))
                _OleDbCommand.Parameters.AddWithValue("DP_SLNO", _det.SerialNo)
                _OleDbCommand.Parameters.AddWithValue("EM_CODE", If(_det.EmployeeCode, ""))
                _OleDbCommand.Parameters.AddWithValue("SH_CODE", If(_det.ShiftCode, ""))
                _OleDbCommand.Parameters.AddWithValue("DPD_SDATE", _det.ScheduleDate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture))
                _OleDbCommand.ExecuteNonQuery()
            Next
            ' All marks commit together, so one failing item rolls back the marks of every item.
            Trans.Commit()
            _OleConn.Close()
            Return True
        Catch ex As Exception
            If Trans IsNot Nothing Then Trans.Rollback()
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            _OleDbCommand.Dispose()
            _OleConn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Marks one scheduled duty as leave: HDC_ONLEAVE 'Y', the leave type (e.g. FULL_DAY, which
    ''' GetDateEmpDistinctDtailTbl can leave out) and its remark, read back there as Remarks.
    ''' </summary>
    Public Function SaveLeaveMarkingForEmployee(ByVal DpSlno As String, ByVal ShCode As String, ByVal EmpCode As String, ByVal LeaveType As String, ByVal LeaveRemark As String, ByVal SheduleDate As Date) As Boolean
        Dim objAppSettings As New AppSettings
        Dim _OleDbCommand As OleDbCommand = New OleDbCommand
        Dim _OleConn As OleDbConnection = New OleDbConnection
        Try
            _OleConn.ConnectionString = objAppSettings.GetConnectionString()
            _OleConn.Open()
            _OleDbCommand.Connection = _OleConn
            ' This is a single statement with no transaction. HDC_ONLEAVE is always set to 'Y',
            ' and nothing in this method clears it. Like SaveDutyPlanComplete, it matches every
            ' detail row of that plan, shift, employee and day.
            _OleDbCommand.CommandText = "UPDATE HK_DUTYPLANDETL SET HDC_ONLEAVE='Y', HDC_LEAVETYPE=?, DPDC_DUTYTYPEREMARK=? WHERE DP_SLNO=? AND SH_CODE=? AND EM_CODE=? AND DPD_SDATE=TO_DATE(?,'dd/MM/yyyy')"
            _OleDbCommand.Parameters.AddWithValue("HDC_LEAVETYPE", If(LeaveType, ""))
            _OleDbCommand.Parameters.AddWithValue("DPDC_DUTYTYPEREMARK", If(LeaveRemark, ""))
            _OleDbCommand.Parameters.AddWithValue("DP_SLNO", If(DpSlno, ""))
            _OleDbCommand.Parameters.AddWithValue("SH_CODE", If(ShCode, ""))
            _OleDbCommand.Parameters.AddWithValue("EM_CODE", If(EmpCode, ""))
            ' The date uses the same invariant dd/MM/yyyy text and mask as SaveDutyPlan, so it
            ' matches the DPD_SDATE written there.
            _OleDbCommand.Parameters.AddWithValue("DPD_SDATE", SheduleDate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture))
            ' Returns True when at least one row was marked; keys that match nothing return False
            ' and log nothing.
            Return CBool(_OleDbCommand.ExecuteNonQuery())
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            _OleConn.Close()
            _OleDbCommand.Dispose()
            _OleConn.Dispose()
        End Try
    End Function

#End Region

#Region "Cleaning request"

    ''' <summary>
    ''' Raises a pending (P) cleaning request for a bed or, when no bed is given, a location, with
    ''' a number from GEN_hkcleaning_SLNO as updateCompleteClRequest takes it. The number is put
    ''' back in cReqNo, and the SMS of SendCleaningRequestViaSMS goes out after the commit.
    ''' </summary>
    Public Function InsertNewRequest(ByVal CleaningRequestDto As CleaningRequestDto) As Boolean
        Dim objAppSettings As New AppSettings
        Dim _OleDbCommand As OleDbCommand = New OleDbCommand
        Dim _OleConn As OleDbConnection = New OleDbConnection
        Dim Trans As OleDbTransaction = Nothing
        Dim strSQL As String = ""
        Try
            _OleConn.ConnectionString = objAppSettings.GetConnectionString()
            _OleConn.Open()
            _OleDbCommand.Connection = _OleConn
            Trans = _OleConn.BeginTransaction()
            _OleDbCommand.Transaction = Trans
            With CleaningRequestDto
                ' The request number comes from the database function GEN_hkcleaning_SLNO, given
                ' the year of the server's local date and MH_CODE. It runs inside the transaction,
                ' before the insert.
                _OleDbCommand.CommandText = "Select GEN_hkcleaning_SLNO(?,?) from dual"
                _OleDbCommand.Parameters.AddWithValue("YEAR", Date.Today.Year)
                _OleDbCommand.Parameters.AddWithValue("MH_CODE", .MH_CODE & "")
                ' Appending "" turns the scalar into a string and a Nothing result into "". The
                ' DTO keeps this number even if the insert later fails.
                .cReqNo = _OleDbCommand.ExecuteScalar() & ""

                strSQL = "INSERT INTO HK_CLEANING (REQ_NO, REQ_DATE, "
                ' A non-blank bed code takes precedence: the request then fills BD_CODE and leaves
                ' HL_CODE null; otherwise HL_CODE gets sCleanedLocation. The column is chosen in
                ' the text, and the matching value is added second below, so the placeholder
                ' positions stay aligned.
                strSQL += If((.sbedcode & "").Trim.Length > 0, "BD_CODE", "HL_CODE")
                strSQL += ", REQ_STATUS, REQ_REASON, DP_CODE, US_CODE, MH_CODE, IP_NO, REQ_REMARKS, PRIORITY) "
                ' REQ_STATUS starts as 'P', the only status updateHoldRequest changes; REQ_DATE is
                ' database time.
                strSQL += "VALUES (?, SYSDATE, ?, 'P', ?, ?, ?, ?, ?, ?, ?)"
                _OleDbCommand.CommandText = strSQL
                _OleDbCommand.Parameters.Clear()
                _OleDbCommand.Parameters.AddWithValue("REQ_NO", .cReqNo)
                If (.sbedcode & "").Trim.Length > 0 Then
                    _OleDbCommand.Parameters.AddWithValue("BD_CODE", .sbedcode.Trim)
                Else
                    _OleDbCommand.Parameters.AddWithValue("HL_CODE", (.sCleanedLocation & "").Trim)
                End If
                _OleDbCommand.Parameters.AddWithValue("REQ_REASON", .sReason & "")
                _OleDbCommand.Parameters.AddWithValue("DP_CODE", .sReqDep & "")
                ' The requesting user comes from the session key "USERCODE", not from the DTO.
                _OleDbCommand.Parameters.AddWithValue("US_CODE", HttpContext.Current.Session("USERCODE") & "")
                _OleDbCommand.Parameters.AddWithValue("MH_CODE", .MH_CODE & "")
                _OleDbCommand.Parameters.AddWithValue("IP_NO", .ipno & "")
                _OleDbCommand.Parameters.AddWithValue("REQ_REMARKS", .sRemarks & "")
                _OleDbCommand.Parameters.AddWithValue("PRIORITY", CStr(.cPriority))
                _OleDbCommand.ExecuteNonQuery()
            End With
            Trans.Commit()
            _OleConn.Close()
        Catch ex As Exception
            If Trans IsNot Nothing Then Trans.Rollback()
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            _OleDbCommand.Dispose()
            _OleConn.Dispose()
        End Try
        ' This line runs only when the Try finished without error, because Catch returns first;
        ' the SMS therefore goes out only after the commit and after the connection is disposed.
        SendCleaningRequestViaSMS(CleaningRequestDto)
        Return True
    End Function

    ''' <summary>
    ''' Puts an open request on hold (H): request cReqNo when given, else the open request of the
    ''' bed or location. The remarks, when given, replace REQ_REMARKS.
    ''' </summary>
    Public Function updateHoldRequest(ByVal _cleaningReqDTO As CleaningRequestDto) As Boolean
        Dim objAppSettings As New AppSettings
        Dim _OleDbCommand As OleDbCommand = New OleDbCommand
        Dim _OleConn As OleDbConnection = New OleDbConnection
        Dim strSQL As String = ""
        Try
            _OleConn.ConnectionString = objAppSettings.GetConnectionString()
            _OleConn.Open()
            _OleDbCommand.Connection = _OleConn
            With _cleaningReqDTO
                ' The remarks are bound first because their ? comes first. Appending "" never
                ' sends Nothing, and Oracle treats "" as NULL, so NVL keeps the stored remarks
                ' when none are given: a blank sRemarks leaves REQ_REMARKS unchanged.
                strSQL = "UPDATE HK_CLEANING SET REQ_STATUS='H', REQ_REMARKS=NVL(?,REQ_REMARKS) WHERE "
                _OleDbCommand.Parameters.AddWithValue("REQ_REMARKS", .sRemarks & "")
                ' The key is chosen in order: request number, then a non-blank bed code, then the
                ' location, and only one is used. The bed and location branches can match more
                ' than one pending request, and all of them are put on hold.
                If (.cReqNo & "") <> "" Then
                    strSQL += "REQ_NO=?"
                    _OleDbCommand.Parameters.AddWithValue("REQ_NO", .cReqNo)
                ElseIf (.sbedcode & "").Trim.Length > 0 Then
                    strSQL += "BD_CODE=?"
                    _OleDbCommand.Parameters.AddWithValue("BD_CODE", .sbedcode.Trim)
                Else
                    strSQL += "HL_CODE=?"
                    _OleDbCommand.Parameters.AddWithValue("HL_CODE", (.sCleanedLocation & "").Trim)
                End If
                ' Only pending rows change, and held or other statuses are left alone, so a
                ' repeated call matches nothing and returns False.
                strSQL += " AND REQ_STATUS='P'"
            End With
            _OleDbCommand.CommandText = strSQL
            ' This is a single statement with no transaction; it returns True when at least one
            ' request was put on hold.
            Return CBool(_OleDbCommand.ExecuteNonQuery())
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            _OleConn.Close()
            _OleDbCommand.Dispose()
            _OleConn.Dispose()
        End Try
    End Function

#End Region

End Class
