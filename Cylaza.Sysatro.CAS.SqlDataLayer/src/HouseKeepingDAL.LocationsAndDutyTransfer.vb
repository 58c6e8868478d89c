' Reads housekeeping locations, duty-plan rows, employee names and the latest bed cleaning status
' through OLE DB, returning each result as a DataTable, and moves a planned duty from one employee
' to another inside a transaction. The read methods share one pattern: take the connection string
' from AppSettings, open a connection, build SQL text in sSql, load a data reader into a
' DataTable, and on any exception log through SaveTextToFile and return Nothing. Most methods
' reuse the class-level _OleDbCommand, _OleConn, _dt and sSql fields and replace them on every
' call, so calls on one instance must not overlap. Most filter arguments are raw SQL text appended
' to a fixed WHERE clause rather than bound values. TransferDuty reports its outcome as a message
' ending in -S for success or -E for failure.
Imports System.Data
Imports System.Data.OleDb
Imports System.Web
Imports System.Web.HttpContext
Imports Cylaza.Sysatro.CAS
Imports System.Reflection
Imports System.Globalization

Partial Public Class HouseKeepingDAL


#Region "Field Section"

#End Region


    ''' <summary>
    ''' Lists housekeeping locations with building and floor names, sorted by location name. A
    ''' per-outlet HKPARAMETER flag decides the query: when it is Y, only locations granted to the
    ''' session user through HK_USERGROUPRIGHTS are returned; otherwise every location is returned.
    ''' _FltrCondition is a substring match on the location name, and _condition is raw SQL appended
    ''' after the join conditions.
    ''' </summary>
    Public Function RetriveHKLocation(Optional ByVal _FltrCondition As String = "", Optional ByVal _condition As String = "") As DataTable

        Dim Appset As New AppSettings
        _OleDbCommand = New OleDb.OleDbCommand
        _OleConn = New OleDb.OleDbConnection
        _dt = New DataTable

        Try
            _OleConn.ConnectionString = Appset.GetConnectionString
            _OleConn.Open()

            _OleDbCommand.Connection = _OleConn


            sSql = " SELECT NVL (HKPARAMETER.HKC_ENABLEUSERGROUPWISERIGHTS, 'N') "
            sSql = sSql + "          HKC_ENABLEUSERGROUPWISERIGHTS "
            sSql = sSql + "  FROM HKPARAMETER "
            sSql = sSql + " WHERE HKPARAMETER.HKC_DEFAULTOUTLET = ? AND HKPARAMETER.MH_CODE = ? "

            _OleDbCommand.CommandText = sSql
            ' Appending "" turns a missing session value into an empty string, so AddWithValue
            ' always receives a string.
            _OleDbCommand.Parameters.AddWithValue("?", CStr(HttpContext.Current.Session("OutletCode")) & "")
            _OleDbCommand.Parameters.AddWithValue("?", CStr(HttpContext.Current.Session("HoCode")) & "")
            ' NVL maps a null flag to N, and ExecuteScalar returns the first column of the first
            ' row, or Nothing when no HKPARAMETER row matches the outlet and head-office code.
            Dim find As Object = _OleDbCommand.ExecuteScalar()
            ' The command object is reused for the next statement, and OLE DB binds ? markers by
            ' position, so leftover parameters would shift into the wrong placeholders.
            _OleDbCommand.Parameters.Clear()


            ' When no parameter row exists, find is Nothing, which VB compares as unequal to Y, so
            ' the unrestricted query in the Else branch runs.
            If find = "Y" Then


                Dim chk_hk_by_hospital_based_user As Object
                Dim chk_hos As String = "SELECT HOC_CENTRALHOSPITAL FROM HOSPITAL "

                _OleDbCommand.CommandText = chk_hos
                chk_hk_by_hospital_based_user = _OleDbCommand.ExecuteScalar()

                sSql = " SELECT distinct L.HL_CODE, "
                sSql = sSql + "       L.HLC_LOCATION, "
                sSql = sSql + "      L. HLC_SHORTNAME, "
                sSql = sSql + "      L. HLC_STATUS, "
                sSql = sSql + "       L.CL_STATUS, "
                sSql = sSql + "       L.BUILD_CODE, "
                sSql = sSql + "      L.FLOOR_CODE, "
                sSql = sSql + "       B.BUILD_NAME, "
                sSql = sSql + "       F.FLOOR_DESC, "
                ' DECODE shows Y as Active and N as Inactive; any other status value falls to the
                ' final default.
                sSql = sSql + "       DECODE (L.HLC_STATUS,  'Y', 'Active',  'N', 'Inactive',  '') AS STATUS "
                sSql = sSql + "  FROM HK_LOCATIONS L,BUILDINGMSTR B,FLOORMSTR F,HK_USERGROUPRIGHTS "
                ' The (+) marks an Oracle outer join, so a location with no matching building
                ' still appears with a null BUILD_NAME. The floor join is inner, so a location
                ' whose floor code has no FLOORMSTR row is dropped.
                sSql = sSql + "  WHERE L. BUILD_CODE=B.BUILD_CODE(+)   "
                sSql = sSql + "  AND L.FLOOR_CODE =F.FLOOR_CODE "
                ' A location can have several rights rows, for example one per user, and DISTINCT
                ' collapses the repeated location rows this join produces.
                sSql = sSql + "    AND HK_USERGROUPRIGHTS.HL_CODE =L.HL_CODE     "

                If _FltrCondition.Trim.Length > 0 Then
                    ' The search text is bound as a parameter and wrapped in % wildcards, so a
                    ' filter of "ward" matches any location name containing that text. This marker
                    ' comes before the user-code marker, matching the order in which values are
                    ' added.
                    sSql = sSql & " AND " & "L.HLC_LOCATION LIKE '%' || ? || '%'"
                    _OleDbCommand.Parameters.AddWithValue("?", _FltrCondition)

                End If

                ' _condition is appended with no separator, so it must supply its own leading
                ' space and AND. It must not contain ? markers, because no value is bound for them
                ' and the positions of later values would shift.
                If _condition.Trim.Length > 0 Then
                    sSql = sSql & "" & ""
                    sSql = sSql & "" & _condition
                End If


                ' The user restriction is added after the caller's text, so its parameter is
                ' always the last one bound.
                sSql = sSql + "  AND HK_USERGROUPRIGHTS.US_CODE = ? "
                _OleDbCommand.Parameters.AddWithValue("?", CStr(HttpContext.Current.Session("UserCode")) & "")



                sSql = sSql + " ORDER BY L.HLC_LOCATION ASC "


            Else

                sSql = " SELECT distinct L.HL_CODE, "
                sSql = sSql + "       L.HLC_LOCATION, "
                sSql = sSql + "      L. HLC_SHORTNAME, "
                sSql = sSql + "      L. HLC_STATUS, "
                sSql = sSql + "       L.CL_STATUS, "
                sSql = sSql + "       L.BUILD_CODE, "
                sSql = sSql + "      L.FLOOR_CODE, "
                sSql = sSql + "       B.BUILD_NAME, "
                sSql = sSql + "       F.FLOOR_DESC, "
                sSql = sSql + "       DECODE (L.HLC_STATUS,  'Y', 'Active',  'N', 'Inactive',  '') AS STATUS "

                sSql = sSql + "  FROM HK_LOCATIONS L,BUILDINGMSTR B,FLOORMSTR F  "
                sSql = sSql + "  WHERE L. BUILD_CODE=B.BUILD_CODE(+) AND  "
                sSql = sSql + "  L.FLOOR_CODE =F.FLOOR_CODE "
                If _FltrCondition.Trim.Length > 0 Then
                    sSql = sSql & " AND " & "L.HLC_LOCATION LIKE '%' || ? || '%'"
                    _OleDbCommand.Parameters.AddWithValue("?", _FltrCondition)

                End If

                If _condition.Trim.Length > 0 Then
                    ' Unlike the restricted branch, this one inserts a space before _condition,
                    ' but the text must still begin with AND.
                    sSql = sSql & " " & _condition
                End If


                sSql = sSql + " ORDER BY L.HLC_LOCATION ASC "
            End If


            ' Both branches set only sSql and their parameters, so the final text is assigned here
            ' and runs with whatever parameters each branch added.
            _OleDbCommand.CommandText = sSql
            Using _SQLReader As OleDb.OleDbDataReader = _OleDbCommand.ExecuteReader
                _dt.Load(_SQLReader)
            End Using
            Return _dt

        Catch ex As Exception

            ' Any failure, including a failed connection, is logged with the method name and the
            ' request URL. Nothing is returned, so callers must tell Nothing apart from an empty
            ' table.
            Appset.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing

        Finally
            ' Finally runs after the Return in both paths, so the connection is closed and
            ' disposed whether the query succeeded or failed.
            _OleConn.Close()
            _OleDbCommand.Dispose()
            _OleConn.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Returns the distinct names of employees that appear on any duty-plan detail row tied to a
    ''' plan header. _Filter is raw SQL appended after the join conditions with no separator, so it
    ''' must start with a space and AND.
    ''' </summary>
    Public Function GetEmployeBasedLocPlanDetail(ByVal _Filter As String) As DataTable

        Dim Appset As New AppSettings
        _OleDbCommand = New OleDb.OleDbCommand
        _OleConn = New OleDb.OleDbConnection
        _dt = New DataTable

        Try
            _OleConn.ConnectionString = Appset.GetConnectionString
            _OleConn.Open()

            _OleDbCommand.Connection = _OleConn


            sSql = "   SELECT distinct"
            sSql = sSql + "   EMPMASTER.EMC_NAME"

            sSql = sSql + "       FROM HK_DUTYPLANMAST,HK_DUTYPLANDETL,EMPMASTER "
            sSql = sSql + "    where  HK_DUTYPLANMAST.DP_SLNO=HK_DUTYPLANDETL.DP_SLNO and EMPMASTER.EM_CODE=HK_DUTYPLANDETL.EM_CODE "

            If _Filter.Trim.Length > 0 Then
                ' The text goes in untrimmed and with no parameters, so any literal values inside
                ' it must already be quoted by the caller.
                sSql = sSql + _Filter
            End If


            _OleDbCommand.CommandText = sSql
            Using _SQLReader As OleDb.OleDbDataReader = _OleDbCommand.ExecuteReader
                _dt.Load(_SQLReader)
            End Using

            Return _dt


        Catch ex As Exception

            Appset.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing

        Finally
            _OleConn.Close()
            _OleDbCommand.Dispose()
            _OleConn.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Returns employee and shift names for duty-plan detail rows matching _Filter, which must
    ''' begin with a space and AND. There is no DISTINCT, so an employee with three matching rows
    ''' appears three times.
    ''' </summary>
    Public Function RetriveEmployeExistsDate(Optional ByVal _Filter As String = "") As DataTable

        Dim Appset As New AppSettings
        _OleDbCommand = New OleDb.OleDbCommand
        _OleConn = New OleDb.OleDbConnection
        _dt = New DataTable

        Try
            _OleConn.ConnectionString = Appset.GetConnectionString
            _OleConn.Open()

            _OleDbCommand.Connection = _OleConn

            sSql = " select EMPMASTER.EMC_NAME,SHIFTMAST.SHC_NAME from HK_DUTYPLANDETL,EMPMASTER,shiftmast "
            sSql = sSql + " WHERE EMPMASTER.EM_CODE=HK_DUTYPLANDETL.EM_CODE and SHIFTMAST.SH_CODE=HK_DUTYPLANDETL.SH_CODE "

            If _Filter.Trim.Length > 0 Then
                sSql = sSql + _Filter

            End If
            _OleDbCommand.CommandText = sSql
            Using _SQLReader As OleDb.OleDbDataReader = _OleDbCommand.ExecuteReader
                _dt.Load(_SQLReader)
            End Using
            Return _dt
        Catch ex As Exception

            Appset.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing

        Finally
            _OleConn.Close()
            _OleDbCommand.Dispose()
            _OleConn.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Returns the latest cleaning status, request date and request status for one bed code, or an
    ''' empty table when the bed has no cleaning record. Unlike the other methods, it uses local
    ''' connection and command objects, and only _dt is shared with the class.
    ''' </summary>
    Public Function GetBedClStatus(Optional ByVal _Filter As String = "") As DataTable
        Dim Appset As New AppSettings
        Dim _OlecomHK As New OleDb.OleDbConnection
        Dim _OlecmdHK As New OleDb.OleDbCommand
        Dim _OletranHK As OleDb.OleDbTransaction
        Dim _sql As String = ""
        Dim strReqno As String = ""
        Try
            _dt = New DataTable

            _OlecomHK.ConnectionString = Appset.GetConnectionString
            _OlecomHK.Open()

            _OlecmdHK.Connection = _OlecomHK
            _OletranHK = _OlecomHK.BeginTransaction
            _OlecmdHK.Transaction = _OletranHK
            'to GEt Req Status Monitoring
            _sql = "SELECT  statusinfo,ReqDate,REQ_STATUS FROM (SELECT ROW_NUMBER () OVER (ORDER BY CL_DATE DESC) rnk, "
            ' ROW_NUMBER numbers the bed's status rows from newest CL_DATE down, and the outer
            ' filter keeps rank 1. For rows dated day 1, day 3 and day 2, only the day 3 row is
            ' returned. If two rows share the newest date, either one may be returned.
            _sql = _sql + " cl_status statusinfo, cl_date, REQ_DATE ReqDate,REQ_STATUS FROM HK_CLEANINGSTATUS,HK_CLEANING WHERE  HK_CLEANING.REQ_NO=HK_CLEANINGSTATUS.REQ_NO and  HK_CLEANINGSTATUS.BD_CODE = ? "
            _sql = _sql + " ORDER BY CL_DATE DESC) Ttable  WHERE Ttable.rnk = '1'  "

            _OlecmdHK.CommandText = _sql
            ' A Nothing argument is bound as an empty string rather than a null.
            _OlecmdHK.Parameters.AddWithValue("?", If(_Filter, ""))
            Using _SQLReader As OleDb.OleDbDataReader = _OlecmdHK.ExecuteReader
                _dt.Load(_SQLReader)
            End Using

            ' The connection is closed here on success; Finally only disposes the command and
            ' connection.
            _OlecomHK.Close()
            Return _dt
        Catch ex As Exception
            Appset.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _OlecmdHK.Dispose()
            _OlecomHK.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Reads employee codes and names from the payroll database, using a different connection
    ''' string from the other methods. Here _Filter is an employee code bound as a parameter, not
    ''' SQL text, and it is trimmed first. An empty filter returns every employee, sorted by name.
    ''' </summary>
    Public Function RetriveEmployePayroll(Optional ByVal _Filter As String = "") As DataTable

        Dim Appset As New AppSettings
        _OleDbCommand = New OleDb.OleDbCommand
        _OleConn = New OleDb.OleDbConnection
        _dt = New DataTable

        Try
            _OleConn.ConnectionString = Appset.GetPayrollConnectionString
            _OleConn.Open()

            _OleDbCommand.Connection = _OleConn

            sSql = " SELECT EM_CODE,EMC_NAME FROM employmast "

            If _Filter.Trim.Length > 0 Then
                sSql = sSql + " WHERE EM_CODE=? "
                _OleDbCommand.Parameters.AddWithValue("?", _Filter.Trim)
            End If

            sSql = sSql + " ORDER BY  EMC_NAME ASC "

            _OleDbCommand.CommandText = sSql
            Using _SQLReader As OleDb.OleDbDataReader = _OleDbCommand.ExecuteReader
                _dt.Load(_SQLReader)
            End Using
            Return _dt
        Catch ex As Exception

            Appset.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing

        Finally
            _OleConn.Close()
            _OleDbCommand.Dispose()
            _OleConn.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Returns distinct duty-plan detail rows with employee and shift names, readable duty-type
    ''' labels, leave type and completion flags, sorted by employee, start date and shift. Unlike
    ''' the other filters, _FILTER forms the start of the WHERE clause, so it must not begin with
    ''' AND.
    ''' </summary>
    Public Function GetDateEmpDistinctDtailTbl(Optional ByVal _FILTER As String = "", Optional ByVal WithLeave As Char = "Y"c) As DataTable
        Dim Appset As New AppSettings
        _OleDbCommand = New System.Data.OleDb.OleDbCommand
        _OleConn = New System.Data.OleDb.OleDbConnection
        _dt = New DataTable
        Try


            _OleConn.ConnectionString = Appset.GetConnectionString
            _OleConn.Open()
            _OleDbCommand.Connection = _OleConn


            sSql = "       SELECT DISTINCT A.DPD_SDATE DPD_SDATE,  A.EM_CODE, A.DP_SLNO,Initcap(B.EMC_NAME)EMC_NAME,A.SH_CODE,Initcap(C.SHC_NAME)SHC_NAME, "

            ' DECODE turns the four duty-type codes into labels; any other code gives a null
            ' DutyType.
            sSql = sSql & "               Initcap(DECODE(A.DPDC_DUTYTYPE,'NO','Normal Duty','EX','Exchange Duty','TR','Transferred Duty','TX','Extra Duty')) AS DutyType ,"
            sSql = sSql & "             Initcap(A.DPDC_DUTYTYPEREMARK) AS Remarks,Initcap(A.HDC_LEAVETYPE) AS LeaveType,NVL(HDC_ONLEAVE,'N') HDC_ONLEAVE,nvl(HDC_COMPLETED,'N') HDC_COMPLETED "
            sSql = sSql & "    FROM HK_DUTYPLANDETL A,empmaster b,shiftmast c "
            sSql = sSql & "   WHERE "
            If _FILTER.Trim.Length > 0 Then
                sSql = sSql & _FILTER.Trim
            Else
                ' With no filter, 1=1 keeps the WHERE clause valid before the join text, which
                ' begins with "and". For example, the filter A.DP_SLNO=5 produces WHERE
                ' A.DP_SLNO=5 and A.EM_CODE=B.EM_CODE.
                sSql = sSql & " 1=1 "
            End If
            sSql = sSql & " and A.EM_CODE=B.EM_CODE and A.SH_CODE=C.SH_CODE "
            ' Passing N drops full-day leave rows. A null leave type counts as N and is kept, so
            ' half-day leave and no-leave rows remain.
            If CStr(WithLeave) = "N" Then
                sSql = sSql & "  and nvl(A.HDC_LEAVETYPE,'N') <> 'FULL_DAY'"
            End If
            sSql = sSql & "ORDER BY A.EM_CODE ASC, DPD_SDATE ASC,SH_CODE asc "

            _OleDbCommand.CommandText = sSql
            Using _SQLReader As OleDb.OleDbDataReader = _OleDbCommand.ExecuteReader
                _dt.Load(_SQLReader)
            End Using

            Return _dt


        Catch ex As Exception
            Appset.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing

        Finally
            _OleConn.Close()
            _OleDbCommand.Dispose()
            _OleConn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Lists duty-plan detail rows with employee, location, bed, nurse station, shift, floor,
    ''' weekly-off day and duty type, sorted by start date. _FILTER is raw SQL appended after the
    ''' joins, so it must start with a space and AND.
    ''' </summary>
    Public Function GetDetailList(Optional ByVal _FILTER As String = "") As DataTable
        Dim Appset As New AppSettings
        _OleDbCommand = New System.Data.OleDb.OleDbCommand
        _OleConn = New System.Data.OleDb.OleDbConnection
        _dt = New DataTable
        Try

            _OleConn.ConnectionString = Appset.GetConnectionString
            _OleConn.Open()

            _OleDbCommand.Connection = _OleConn

            ' The parentheses do not limit DISTINCT to one column; Oracle applies it to the whole
            ' selected row.
            sSql = "   SELECT DISTINCT (A.DPD_SDATE), "
            sSql = sSql + "                  B.EMC_NAME, "
            sSql = sSql + "                  C.HLC_LOCATION, "
            sSql = sSql + "                  E.NSC_DESC, "
            sSql = sSql + "                  D.BDC_NO, "
            sSql = sSql + "                 F.SHC_NAME , "
            ' DECODE expands three-letter weekday codes into full names; any other value gives
            ' null.
            sSql = sSql + "               DECODE(A.WKOFF,'MON','MONDAY','SUN','SUNDAY','TUE','TUESDAY','WED','WEDNESDAY','THU','THURSDAY','FRI','FRIDAY','SAT','SATURDAY') AS WKOFF ,"
            sSql = sSql + "               DECODE(A.DPDC_DUTYTYPE,'NO','Normal','EX','Exchange Duty','TR','Transferred Duty') AS DutyType ,"
            sSql = sSql + "              A.DPDC_DUTYTYPEREMARK AS Remarks,initcap(M.DPC_REMARKS)DPC_REMARKS,initcap(FR.floor_desc)floor_desc ,A.DP_RNO "
            sSql = sSql + "    FROM HK_DUTYPLANDETL A,HK_DUTYPLANMAST M,FLOORMSTR FR, "
            sSql = sSql + "         EMPMASTER B, "
            sSql = sSql + "         HK_LOCATIONS C, "
            sSql = sSql + "         BED D, "
            sSql = sSql + "         NURSTATION E, "
            sSql = sSql + "        SHIFTMAST F "
            ' Every lookup join is an outer join, so a detail row with a missing employee,
            ' location, bed, floor or shift still appears with nulls. Only the join to the plan
            ' header is inner.
            sSql = sSql + "   WHERE     B.EM_CODE(+) = A.EM_CODE "
            sSql = sSql + "   and M.dp_slno=A.dp_slno   and FR.FLOOR_CODE(+)=A.FLOOR_CODE   "
            sSql = sSql + "         AND C.HL_CODE(+) = A.HL_CODE "
            ' The nurse station is reached through the bed, not the detail row, so rows without a
            ' bed also have no station.
            sSql = sSql + "         AND E.NS_CODE(+) = D.NS_CODE "
            sSql = sSql + "         AND D.BD_CODE(+) = A.BD_CODE "
            sSql = sSql + "         AND F.SH_CODE(+) = A.SH_CODE "

            If _FILTER.Trim.Length > 0 Then
                sSql = sSql & _FILTER.Trim
            End If
            sSql = sSql + " ORDER BY A.DPD_SDATE ASC "

            _OleDbCommand.CommandText = sSql
            Using _SQLReader As OleDb.OleDbDataReader = _OleDbCommand.ExecuteReader
                _dt.Load(_SQLReader)
            End Using

            Return _dt


        Catch ex As Exception

            Appset.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing

        Finally
            _OleConn.Close()
            _OleDbCommand.Dispose()
            _OleConn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Moves one employee's planned shift on one date and plan to another employee, recording the
    ''' duty type and remarks. The shift name is first resolved to a code. For types other than TX,
    ''' the move is refused if the target employee already has that shift on that date. For TX, only
    ''' a move to the same employee is refused. The update and its commit or rollback run on one
    ''' transaction. The result is a message ending in -S or -E, or Nothing after an exception.
    ''' </summary>
    Public Function TransferDuty(Optional ByVal FROMEMP As String = "", Optional ByVal TRANSFERDATE As Date = Nothing, Optional ByVal TRNSFERSHIFT As String = "", Optional ByVal TOEMP As String = "", Optional ByVal DPSLNO As String = "", Optional ByVal DuType As String = "NO", Optional ByVal remarks As String = "") As String
        Dim _OletranHK As OleDb.OleDbTransaction = Nothing
        Dim Appset As New AppSettings
        _OleDbCommand = New System.Data.OleDb.OleDbCommand
        _OleConn = New System.Data.OleDb.OleDbConnection
        _dt = New DataTable
        Dim SH_CODE As String = ""
        Dim bResult As String = ""
        Dim oledbresult1 As String
        Try

            SH_CODE = GETShiftCode(TRNSFERSHIFT)
            ' GETShiftCode returning an empty code ends the method before any connection is
            ' opened.
            If Not SH_CODE.Trim.Length > 0 Then
                Return "SHIFT CODE NOT FOUND !-E"
            End If

            _OleConn.ConnectionString = Appset.GetConnectionString
            _OleConn.Open()

            _OleDbCommand.Connection = _OleConn
            _OletranHK = _OleConn.BeginTransaction
            _OleDbCommand.Transaction = _OletranHK


            sSql = "SELECT DP_SLNO FROM HK_DUTYPLANDETL WHERE EM_CODE=? AND SH_CODE=?  AND DPD_SDATE=to_date(?,'dd/MM/yyyy') "
            _OleDbCommand.CommandText = sSql
            _OleDbCommand.Parameters.AddWithValue("?", If(TOEMP, ""))
            _OleDbCommand.Parameters.AddWithValue("?", SH_CODE)
            ' The date is formatted with the invariant culture so it always matches the dd/MM/yyyy
            ' mask in to_date, whatever the server culture. Day and month are padded to two
            ' digits.
            _OleDbCommand.Parameters.AddWithValue("?", TRANSFERDATE.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture))
            ' ExecuteScalar gives Nothing when the target employee has no row for that shift and
            ' date. That is the only case in which a non-TX transfer goes on.
            bResult = _OleDbCommand.ExecuteScalar
            _OleDbCommand.Parameters.Clear()
            If DuType.Trim <> "TX" Then

                If Not IsNothing(bResult) Then

                    Dim dtSrcdestination As New DataTable
                    Dim strdestinationname As String
                    ' The employee code is inserted into filter text, so QuoteLiteral doubles any
                    ' apostrophes before concatenation. The first row's EMPNAME supplies the name
                    ' used in the message.
                    dtSrcdestination = GetEmployee("HK", " and EMPMASTER.EM_CODE='" & QuoteLiteral(TOEMP) & "'", "")
                    strdestinationname = dtSrcdestination.Rows(0).Item("EMPNAME")
                    dtSrcdestination.Dispose()

                    Dim dtdestinationtime As New DataTable
                    Dim destinationoldtime As String
                    dtdestinationtime = GetHkShift("  SH_CODE='" & QuoteLiteral(SH_CODE.Trim) & "'")
                    destinationoldtime = dtdestinationtime.Rows(0).Item("SHC_NAME")
                    dtdestinationtime.Dispose()
                    ' No write has been issued yet, so returning here leaves the data unchanged;
                    ' Finally closes the connection.
                    Return "Failed to transfer ! " + strdestinationname + " has already another duty in " + destinationoldtime + " on " + TRANSFERDATE.ToString("dd/MMM/yyyy", CultureInfo.InvariantCulture) + "  !-E"
                Else

                    sSql = ""
                    sSql = "SELECT DP_SLNO FROM HK_DUTYPLANDETL WHERE EM_CODE=? AND SH_CODE=? AND DP_SLNO=? AND DPD_SDATE=to_date(?,'dd/MM/yyyy') "
                    _OleDbCommand.CommandText = sSql
                    _OleDbCommand.Parameters.AddWithValue("?", If(TOEMP, ""))
                    _OleDbCommand.Parameters.AddWithValue("?", SH_CODE)
                    _OleDbCommand.Parameters.AddWithValue("?", If(DPSLNO, ""))
                    _OleDbCommand.Parameters.AddWithValue("?", TRANSFERDATE.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture))
                    Dim existing As Object = _OleDbCommand.ExecuteScalar
                    _OleDbCommand.Parameters.Clear()

                    If IsNothing(existing) Then
                        oledbresult1 = ""
                    Else

                        Dim dtSrcdestination1 As New DataTable
                        Dim strdestinationname1 As String
                        dtSrcdestination1 = GetEmployee("HK", " and EMPMASTER.EM_CODE='" & QuoteLiteral(TOEMP) & "'", "")
                        strdestinationname1 = dtSrcdestination1.Rows(0).Item("EMPNAME")
                        dtSrcdestination1.Dispose()

                        Dim dtdestinationtime1 As New DataTable
                        Dim destinationoldtime1 As String
                        dtdestinationtime1 = GetHkShift("  SH_CODE='" & QuoteLiteral(SH_CODE.Trim) & "'")
                        destinationoldtime1 = dtdestinationtime1.Rows(0).Item("SHC_NAME")
                        dtdestinationtime1.Dispose()
                        Return "Failed to transfer ! " + strdestinationname1 + " has already another duty in " + destinationoldtime1 + " on " + TRANSFERDATE.ToString("dd/MMM/yyyy", CultureInfo.InvariantCulture) + "  !-E"

                    End If
                End If

            Else
                ' Extra-duty transfers skip the clash check above, so this equality check on
                ' trimmed codes is their only guard.
                If TOEMP.Trim = FROMEMP.Trim Then
                    Return "Failed ! Cannot Possible To transfer  Same Employee Duty   !-E"

                End If

            End If

            sSql = ""
            ' The values must be added in the order the ? markers appear: new employee, duty type
            ' and remarks for SET, then the old employee, shift, plan number and date for WHERE.
            sSql = " UPDATE HK_DUTYPLANDETL SET EM_CODE=?"


            sSql = sSql + ",DPDC_DUTYTYPE=?"
            sSql = sSql + ",DPDC_DUTYTYPEREMARK=? WHERE  EM_CODE = ?"
            sSql = sSql + "    AND SH_CODE = ?"
            sSql = sSql + " AND DP_SLNO=? AND DPD_SDATE = TO_DATE (?, 'dd/MM/yyyy')"

            _OleDbCommand.CommandText = sSql
            _OleDbCommand.Parameters.AddWithValue("?", If(TOEMP, ""))
            _OleDbCommand.Parameters.AddWithValue("?", DuType)
            _OleDbCommand.Parameters.AddWithValue("?", If(remarks, ""))
            _OleDbCommand.Parameters.AddWithValue("?", If(FROMEMP, ""))
            _OleDbCommand.Parameters.AddWithValue("?", SH_CODE)
            _OleDbCommand.Parameters.AddWithValue("?", If(DPSLNO, ""))
            _OleDbCommand.Parameters.AddWithValue("?", TRANSFERDATE.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture))
            ' ExecuteNonQuery returns the number of updated rows, and converting it to Boolean
            ' makes 0 False and any other count True. So one updated row commits, while no
            ' matching source row rolls back with a failure message.
            Dim blnresult As Boolean = (_OleDbCommand.ExecuteNonQuery)

            If blnresult Then
                _OletranHK.Commit()
                _OleConn.Close()
                Return "Duty Transferred Successfully-S"

            Else
                _OletranHK.Rollback()
                _OleConn.Close()
                Return "Failed To transfer Duty-E"

            End If
        Catch ex As Exception
            ' The transaction exists only if the connection opened and BeginTransaction succeeded,
            ' so the rollback is guarded. The caller then receives Nothing instead of a status
            ' message.
            If _OletranHK IsNot Nothing Then _OletranHK.Rollback()
            _OleConn.Close()
            Appset.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing

        Finally
            _OleConn.Close()
            _OleDbCommand.Dispose()
            _OleConn.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Doubles every single quote so a value can sit inside a quoted SQL literal: a'b becomes a''b.
    ''' Nothing becomes an empty string, so callers can always concatenate the result.
    ''' </summary>
    Private Shared Function QuoteLiteral(ByVal value As String) As String
        If value Is Nothing Then Return ""
        Return value.Replace("'", "''")
    End Function

End Class
