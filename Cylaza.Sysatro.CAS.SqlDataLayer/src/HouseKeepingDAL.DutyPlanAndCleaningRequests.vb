' Reads and changes housekeeping duty plans and cleaning requests through OLE DB, using
' Oracle-style SQL (NVL, DECODE, (+) outer joins). Each method opens its own connection from
' AppSettings.GetConnectionString, builds the SQL text, runs it, and disposes the command and
' connection in Finally. The methods reuse the class-level _OleDbCommand, _OleConn, _dt and sSql
' members and replace them on every call, so two calls on one instance must not overlap. On
' failure each method logs through SaveTextToFile; the two list readers then return Nothing,
' GetDutyPlan and CancelDutyPlan throw a wrapped exception, and the bed update returns False.
Imports Cylaza.Sysatro.CAS.Core
Imports System.Data.SqlClient
Imports System.IO
Imports System.Text
Imports System.Web
Imports System.Reflection
Imports System.Data.OleDb

Partial Public Class HouseKeepingDAL
#Region "Variables"
#End Region

#Region "Planning"

    ''' <summary>
    ''' Returns one row per distinct combination of employee code, plan serial and employee name,
    ''' inner-joining plan masters to their details and to EMPMASTER. _Filter is appended as-is
    ''' after the join conditions, so it must begin with a connector such as " AND ..." or with an
    ''' ORDER BY clause. A blank filter returns every combination. On any error the exception is
    ''' logged and Nothing is returned instead of a table, so callers must check for Nothing.
    ''' </summary>
    Public Function GetEmployePlanDetail(Optional ByVal _Filter As String = "") As DataTable
        Dim objAppSettings As AppSettings = New AppSettings
        _OleDbCommand = New OleDbCommand
        _OleConn = New OleDbConnection
        _dt = New DataTable

        Try

            _OleConn.ConnectionString = objAppSettings.GetConnectionString
            _OleConn.Open()

            _OleDbCommand.Connection = _OleConn


            sSql = "   SELECT distinct HK_DUTYPLANDETL.EM_CODE, "
            sSql = sSql & "   HK_DUTYPLANDETL.DP_SLNO,EMPMASTER.EMC_NAME"
            sSql = sSql & "       FROM HK_DUTYPLANMAST,HK_DUTYPLANDETL,EMPMASTER "
            sSql = sSql & "    where  HK_DUTYPLANMAST.DP_SLNO=HK_DUTYPLANDETL.DP_SLNO and EMPMASTER.EM_CODE=HK_DUTYPLANDETL.EM_CODE "

            If _Filter.Trim.Length > 0 Then
                sSql = sSql & _Filter
            End If

            _OleDbCommand.CommandText = sSql
            Using oraReader As OleDbDataReader = _OleDbCommand.ExecuteReader
                _dt.Load(oraReader)
            End Using

            Return _dt


        Catch ex As Exception
            ' The log message reads HttpContext.Current.Request, so these methods expect to run
            ' inside a web request.
            objAppSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            ' Finally runs on both success and failure, so it is also reached when Open threw.
            ' Closing a connection that never opened does nothing.
            _OleConn.Close()
            _OleDbCommand.Dispose()
            _OleConn.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Builds one duty-plan DTO from its HK_DUTYPLANMAST row and the HK_DUTYPLANDETL rows with the
    ''' same serial. For each master row read, a second command on the same open connection loads
    ''' the details into DetailList, and the list is then attached to the DTO. If no master row
    ''' exists, the DTO is returned with default field values and no detail list assigned.
    ''' </summary>
    Public Function GetDutyPlan(ByVal DPSerialNo As Long) As HK_DutyPlanDto
        Dim objAppSettings As AppSettings = New AppSettings
        _OleDbCommand = New OleDbCommand
        ' A separate command is needed because the master reader on _OleDbCommand is still open
        ' while the details are queried.
        Dim _OleDbCommandChild As OleDbCommand = New OleDbCommand
        _OleConn = New OleDbConnection
        Dim objDutyPlanDto As New HK_DutyPlanDto

        Dim DetailList As List(Of HK_DutyPlanDetailDto) = New List(Of HK_DutyPlanDetailDto)
        Dim sSql As String = ""

        Try
            _OleConn.ConnectionString = objAppSettings.GetConnectionString
            _OleConn.Open()
            _OleDbCommand.Connection = _OleConn
            _OleDbCommandChild.Connection = _OleConn

            With objDutyPlanDto

                sSql = " SELECT  "
                sSql = sSql & " DP_SLNO, DPD_FDATE, DPD_TDATE,  "
                sSql = sSql & "   DPC_REMARKS, DPD_EDDATE, US_CODE,  "
                sSql = sSql & "   DPC_CANCEL,SH_TYPE "
                sSql = sSql & " FROM HK_DUTYPLANMAST "
                ' DPSerialNo is a Long, so the concatenation can only place digits into the WHERE
                ' clause.
                sSql = sSql & " Where DP_SLNO = " & DPSerialNo
                _OleDbCommand.CommandText = sSql
                Using olddr As OleDbDataReader = _OleDbCommand.ExecuteReader

                    While olddr.Read

                        .SerialNo = DPSerialNo
                        ' Columns 1, 2, 4 and 5 are read with typed getters, so a NULL in
                        ' DPD_FDATE, DPD_TDATE, DPD_EDDATE or US_CODE throws and surfaces as the
                        ' wrapped exception from the catch.
                        .FromDate = olddr.GetDateTime(1)
                        .ToDate = olddr.GetDateTime(2)
                        .Remarks = olddr.GetValue(3).ToString
                        .EditDate = olddr.GetDateTime(4)
                        .userCode = olddr.GetString(5)
                        ' Only an exact "Y" marks the plan cancelled. A NULL reads as "" through
                        ' DBNull.ToString, so it gives False like any other value.
                        .Cancel = IIf(olddr.GetValue(6).ToString = "Y", True, False)
                        ' CChar keeps only the first character of the SH_TYPE text; for example
                        ' "AB" would give "A".
                        .SheduleType = CChar(olddr.GetValue(7).ToString())

                        sSql = " SELECT  "
                        sSql = sSql & "DP_SLNO, DPD_SDATE, EM_CODE,  "
                        sSql = sSql & "   HL_CODE, BD_CODE, NS_CODE,  "
                        sSql = sSql & "   SH_CODE, DPC_CANCEL, DP_RNO,BUILD_CODE,FLOOR_CODE,WKOFF"
                        sSql = sSql & " FROM HK_DUTYPLANDETL "
                        sSql = sSql & " Where DP_SLNO = " & DPSerialNo
                        _OleDbCommandChild.CommandText = sSql

                        Dim objDPDetail As HK_DutyPlanDetailDto
                        Using olddr2 As OleDbDataReader = _OleDbCommandChild.ExecuteReader
                            While olddr2.Read
                                objDPDetail = New HK_DutyPlanDetailDto
                                objDPDetail.SerialNo = DPSerialNo
                                ' Each nullable column maps NULL to a default: Nothing for the
                                ' date, "" for the text codes, and 0 for the location code and row
                                ' serial. IIf evaluates both arms, which does no harm here because
                                ' GetValue on a NULL returns DBNull rather than throwing.
                                objDPDetail.ScheduleDate = IIf(olddr2.IsDBNull(1), Nothing, olddr2.GetValue(1))
                                objDPDetail.EmployeeCode = IIf(olddr2.IsDBNull(2), "", olddr2.GetValue(2))
                                objDPDetail.HospLocationCode = IIf(olddr2.IsDBNull(3), 0, olddr2.GetValue(3))
                                objDPDetail.BedCode = IIf(olddr2.IsDBNull(4), "", olddr2.GetValue(4).ToString)
                                objDPDetail.NSCode = IIf(olddr2.IsDBNull(5), "", olddr2.GetValue(5).ToString)
                                objDPDetail.ShiftCode = IIf(olddr2.IsDBNull(6), "", olddr2.GetValue(6).ToString)
                                ' The detail cancel flag is trimmed before comparing, so "Y "
                                ' counts as cancelled, while the master flag above is compared
                                ' untrimmed.
                                objDPDetail.Cancel = IIf(olddr2.GetValue(7).ToString.Trim = "Y", True, False)
                                objDPDetail.RowSerial = IIf(olddr2.IsDBNull(8), 0, olddr2.GetValue(8).ToString)
                                objDPDetail.sBldCode = IIf(olddr2.IsDBNull(9), "", olddr2.GetValue(9).ToString)
                                objDPDetail.sFlCode = IIf(olddr2.IsDBNull(10), "", olddr2.GetValue(10).ToString)
                                objDPDetail.sWeakelyOff = IIf(olddr2.IsDBNull(11), "", olddr2.GetValue(11).ToString)


                                DetailList.Add(objDPDetail)
                            End While
                        End Using
                        ' The list is attached only after every detail row has been read.
                        .DPDetailsList = DetailList
                    End While

                End Using


            End With

            _OleConn.Close()
            Return objDutyPlanDto


        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Rethrowing means callers never receive a partly filled DTO after a failure.
            Throw New Exception("Failed to GetDutyPlan.", ex)
        Finally
            _OleDbCommand.Dispose()
            _OleDbCommandChild.Dispose()
            _OleConn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Deletes a plan's detail rows and then its master row in one transaction, so both deletes
    ''' either commit together or are rolled back together. Returns True even when no rows matched
    ''' the serial. Failures are logged and rethrown wrapped.
    ''' </summary>
    Public Function CancelDutyPlan(ByVal nDPSerial As Long) As Boolean
        Dim objAppSettings As AppSettings = New AppSettings
        _OleDbCommand = New OleDbCommand
        _OleConn = New OleDbConnection
        Dim sSql As String = ""
        Dim logintransation As OleDbTransaction = Nothing

        Try

            _OleConn.ConnectionString = objAppSettings.GetConnectionString
            _OleConn.Open()
            _OleDbCommand.Connection = _OleConn

            ' The command has to be enlisted in the transaction, because OLE DB refuses to run a
            ' command on a connection with a pending local transaction unless it is.
            logintransation = _OleConn.BeginTransaction
            _OleDbCommand.Transaction = logintransation

            ' Details are removed before the master row, so the master is never gone while detail
            ' rows with its serial remain.
            sSql = " DELETE FROM HK_DUTYPLANDETL WHERE DP_SLNO= " & nDPSerial
            _OleDbCommand.CommandText = sSql
            _OleDbCommand.ExecuteNonQuery()

            sSql = "DELETE FROM HK_DUTYPLANMAST WHERE DP_SLNO= " & nDPSerial
            _OleDbCommand.CommandText = sSql
            _OleDbCommand.ExecuteNonQuery()

            logintransation.Commit()
            _OleConn.Close()
            Return True

        Catch ex As Exception
            ' logintransation is still Nothing when the failure happened before BeginTransaction
            ' (for example in Open), and then there is nothing to roll back.
            If logintransation IsNot Nothing Then
                If logintransation IsNot Nothing Then logintransation.Rollback()
            End If
            objAppSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Throw New Exception("Failed to Cancel Duty Plan.", ex)
        Finally
            _OleDbCommand.Dispose()
            _OleConn.Dispose()
        End Try

    End Function


#End Region

#Region "Cleaning REquest"

    ''' <summary>
    ''' Returns cleaning requests with their location or bed, department, requesting user, cleaner
    ''' and latest status. It first reads an HKPARAMETER flag for the session's OutletCode and
    ''' HoCode. When that flag is "Y", the query also joins HK_USERGROUPRIGHTS so that only requests
    ''' whose location or bed is granted to the session user are returned. _filter is inserted as-is
    ''' before ORDER BY, so it must begin with " AND ...". On error the exception is logged and
    ''' Nothing is returned.
    ''' </summary>
    Public Function RetriveCleaningRequest(Optional ByVal _filter As String = "") As DataTable
        Dim objAppSettings As AppSettings = New AppSettings
        _OleDbCommand = New OleDbCommand
        _OleConn = New OleDbConnection
        _dt = New DataTable

        Try
            Dim Hocode As Object
            _OleConn.ConnectionString = objAppSettings.GetConnectionString
            _OleConn.Open()
            _OleDbCommand.Connection = _OleConn


            ' NVL turns a NULL flag into 'N'. If no HKPARAMETER row matches, ExecuteScalar returns
            ' Nothing, which does not equal "Y", so the unrestricted query runs.
            sSql = " SELECT NVL (HKPARAMETER.HKC_ENABLEUSERGROUPWISERIGHTS, 'N') "
            sSql = sSql & "          HKC_ENABLEUSERGROUPWISERIGHTS "
            sSql = sSql & "  FROM HKPARAMETER "
            sSql = sSql & " WHERE HKPARAMETER.HKC_DEFAULTOUTLET = ? AND HKPARAMETER.MH_CODE = ? "
            _OleDbCommand.CommandText = sSql
            ' OLE DB binds ? placeholders by position, not by name, so parameters must be added in
            ' the order the ? marks appear. Prefixing "" turns a missing session value into an
            ' empty string.
            _OleDbCommand.Parameters.AddWithValue("OutletCode", "" & HttpContext.Current.Session("OutletCode"))
            _OleDbCommand.Parameters.AddWithValue("HoCode", "" & HttpContext.Current.Session("HoCode"))

            Hocode = _OleDbCommand.ExecuteScalar
            ' Clearing is required because the same command is reused below and would otherwise
            ' carry these two values into the next query's positional slots.
            _OleDbCommand.Parameters.Clear()

            If Hocode = "Y" Then
                Dim olddr As Object
                Dim sHoMaster As String = "SELECT HOC_CENTRALHOSPITAL FROM HOSPITAL "

                _OleDbCommand.CommandText = sHoMaster
                ' ExecuteScalar takes the first column of the first HOSPITAL row, and
                ' Convert.ToString turns a Nothing result into an empty string.
                olddr = Convert.ToString(_OleDbCommand.ExecuteScalar)

                ' A NULL HL_CODE marks a bed request, and its label joins the nurse station and
                ' bed number; for example "Ward 3" and "12" give "Ward 3 - 12". Otherwise the
                ' location name is used. Locno and CLPLACE apply the same test to give the bed or
                ' location code and 'BED' or 'LOC'.
                sSql = "SELECT DECODE(HK_CLEANING.HL_CODE,NULL,  NURSTATION.NSC_DESC||' - '|| BED.BDC_NO,   HK_LOCATIONS.HLC_LOCATION) AS LOCATIONTOCLEAN, "
                sSql = sSql & "    DECODE(HK_CLEANING.HL_CODE,NULL,HK_CLEANING.BD_CODE,HK_LOCATIONS.HL_CODE) AS Locno, "
                sSql = sSql & "   DECODE(HK_CLEANING.HL_CODE,NULL,'BED','LOC') AS CLPLACE,"
                sSql = sSql & "       HK_LOCATIONS.HLC_LOCATION, "
                sSql = sSql & "       HK_LOCATIONS.HL_CODE,"
                sSql = sSql & "       HK_CLEANING.REQ_DATE, "
                sSql = sSql & "       HK_CLEANING.REQ_NO, "
                sSql = sSql & "       HK_CLEANING.BD_CODE, "
                sSql = sSql & "       BED.BDC_NO, "
                ' Status codes other than P, C and H decode to NULL. A priority of 'F' shows as
                ' High, and every other value, including NULL, falls to the default Low.
                sSql = sSql & "      DECODE(HK_CLEANING.REQ_STATUS,'P','Pending','C','Cleaned','H','Hold') as Status, "
                sSql = sSql & "      DECODE(HK_CLEANING.PRIORITY,'F','High','L','Low','Low') as PRIORITY, "
                sSql = sSql & "       HK_CLEANING.REQ_REASON, "
                sSql = sSql & "       DEPARTMENT.DPC_DESC, "
                sSql = sSql & "       DEPARTMENT.DP_CODE, "
                sSql = sSql & "       HK_CLEANING.REQ_REMARKS, "
                sSql = sSql & "       HK_CLEANING.US_CODE, "
                sSql = sSql & "      initcap( USERS.USC_NAME) USC_NAME, "
                sSql = sSql & "       HK_CLEANING.CLEANED_BY_NAME, "
                sSql = sSql & "       HK_CLEANING.CLEANED_DATE, "
                sSql = sSql & "       HK_CLEANING.CLEANED_EMPID, "
                sSql = sSql & "       EMPLOYEES.FIRSTNAME, "

                ' CURRENTSTATUS and reqdatestatus come from the HK_CLEANINGSTATUS row with the
                ' highest STAT_NO for this request. A request with no status rows gets NULL in
                ' both columns.
                sSql = sSql & "  (SELECT HK_CLEANINGSTATUS.CL_STATUS      FROM HK_CLEANINGSTATUS "
                sSql = sSql & "          WHERE HK_CLEANINGSTATUS.STAT_NO = (SELECT MAX (STAT_NO) STAT_NO  FROM HK_CLEANINGSTATUS "
                sSql = sSql & "         WHERE HK_CLEANINGSTATUS.REQ_NO = HK_CLEANING.REQ_NO))  CURRENTSTATUS ,      "

                sSql = sSql & "  (SELECT HK_CLEANINGSTATUS.CL_DATE      FROM HK_CLEANINGSTATUS "
                sSql = sSql & "          WHERE HK_CLEANINGSTATUS.STAT_NO = (SELECT MAX (STAT_NO) STAT_NO  FROM HK_CLEANINGSTATUS "
                sSql = sSql & "         WHERE HK_CLEANINGSTATUS.REQ_NO = HK_CLEANING.REQ_NO))  reqdatestatus       "

                sSql = sSql & "  FROM HK_CLEANING, "
                sSql = sSql & "       HK_LOCATIONS, "
                sSql = sSql & "       BED, "
                sSql = sSql & "       DEPARTMENT, "
                sSql = sSql & "       USERS, "
                sSql = sSql & "       EMPLOYEES,NURSTATION,HK_USERGROUPRIGHTS "
                ' The (+) outer joins keep a request even when its location, bed, department,
                ' user, cleaner or nurse station has no matching row.
                sSql = sSql & " WHERE     (HK_CLEANING.HL_CODE = HK_LOCATIONS.HL_CODE(+)) "
                sSql = sSql & "       AND (HK_CLEANING.BD_CODE = BED.BD_CODE(+)) "
                sSql = sSql & "       AND (HK_CLEANING.DP_CODE = DEPARTMENT.DP_CODE(+)) "
                sSql = sSql & "       AND (HK_CLEANING.US_CODE = USERS.US_CODE(+)) "
                sSql = sSql & "       AND (HK_CLEANING.CLEANED_EMPID = EMPLOYEES.EMPID(+)) "
                sSql = sSql & "          AND (BED.NS_CODE = NURSTATION.NS_CODE(+)) "
                ' A rights row qualifies a request when it names either the request's location or
                ' its bed.
                sSql = sSql & "       AND (HK_USERGROUPRIGHTS.HL_CODE =HK_LOCATIONS.HL_CODE or HK_USERGROUPRIGHTS.BD_CODE =BED.BD_CODE)"
                ' Rows are limited to rights held by the session's UserCode, which becomes the
                ' only parameter of this query because the earlier ones were cleared.
                If olddr <> "Y" Then
                    sSql = sSql & "                    AND HK_USERGROUPRIGHTS.US_CODE = ? "
                    _OleDbCommand.Parameters.AddWithValue("UserCode", "" & HttpContext.Current.Session("UserCode"))
                Else
                    sSql = sSql & "                    AND HK_USERGROUPRIGHTS.US_CODE = ? "
                    _OleDbCommand.Parameters.AddWithValue("UserCode", "" & HttpContext.Current.Session("UserCode"))
                End If

                If _filter.Trim.Length > 0 Then
                    sSql = sSql & _filter
                End If

                ' PRIORITY resolves to the decoded text, so "High" sorts before "Low", and within
                ' each priority the newest REQ_DATE comes first.
                sSql = sSql & "  ORDER BY PRIORITY ASC,HK_CLEANING.REQ_DATE DESC"

            Else
                sSql = "SELECT DECODE(HK_CLEANING.HL_CODE,NULL,  NURSTATION.NSC_DESC||' - '|| BED.BDC_NO,   HK_LOCATIONS.HLC_LOCATION) AS LOCATIONTOCLEAN, "
                sSql = sSql & "    DECODE(HK_CLEANING.HL_CODE,NULL,HK_CLEANING.BD_CODE,HK_LOCATIONS.HL_CODE) AS Locno, "
                sSql = sSql & "   DECODE(HK_CLEANING.HL_CODE,NULL,'BED','LOC') AS CLPLACE,"
                sSql = sSql & "       HK_LOCATIONS.HLC_LOCATION, "
                sSql = sSql & "       HK_LOCATIONS.HL_CODE,"
                sSql = sSql & "       HK_CLEANING.REQ_DATE, "
                sSql = sSql & "       HK_CLEANING.REQ_NO, "
                sSql = sSql & "       HK_CLEANING.BD_CODE, "
                sSql = sSql & "       BED.BDC_NO, "
                sSql = sSql & "      DECODE(HK_CLEANING.REQ_STATUS,'P','Pending','C','Cleaned','H','Hold') as Status, "
                sSql = sSql & "      DECODE(HK_CLEANING.PRIORITY,'F','High','L','Low','Low') as PRIORITY, "
                sSql = sSql & "       HK_CLEANING.REQ_REASON, "
                sSql = sSql & "       DEPARTMENT.DPC_DESC, "
                sSql = sSql & "       DEPARTMENT.DP_CODE, "
                sSql = sSql & "       HK_CLEANING.REQ_REMARKS, "
                sSql = sSql & "       HK_CLEANING.US_CODE, "
                sSql = sSql & "      initcap( USERS.USC_NAME) USC_NAME, "
                sSql = sSql & "       HK_CLEANING.CLEANED_BY_NAME, "
                sSql = sSql & "       HK_CLEANING.CLEANED_DATE, "
                sSql = sSql & "       HK_CLEANING.CLEANED_EMPID, "
                sSql = sSql & "       EMPLOYEES.FIRSTNAME, "

                sSql = sSql & "  (SELECT HK_CLEANINGSTATUS.CL_STATUS      FROM HK_CLEANINGSTATUS "
                sSql = sSql & "          WHERE HK_CLEANINGSTATUS.STAT_NO = (SELECT MAX (STAT_NO) STAT_NO  FROM HK_CLEANINGSTATUS "
                sSql = sSql & "         WHERE HK_CLEANINGSTATUS.REQ_NO = HK_CLEANING.REQ_NO))  CURRENTSTATUS ,      "

                sSql = sSql & "  (SELECT HK_CLEANINGSTATUS.CL_DATE      FROM HK_CLEANINGSTATUS "
                sSql = sSql & "          WHERE HK_CLEANINGSTATUS.STAT_NO = (SELECT MAX (STAT_NO) STAT_NO  FROM HK_CLEANINGSTATUS "
                sSql = sSql & "         WHERE HK_CLEANINGSTATUS.REQ_NO = HK_CLEANING.REQ_NO))  reqdatestatus       "

                sSql = sSql & "  FROM HK_CLEANING, "
                sSql = sSql & "       HK_LOCATIONS, "
                sSql = sSql & "       BED, "
                sSql = sSql & "       DEPARTMENT, "
                sSql = sSql & "       USERS, "
                sSql = sSql & "       EMPLOYEES,NURSTATION "
                ' These are the same outer joins as in the rights branch, but without
                ' HK_USERGROUPRIGHTS, so no user restriction applies.
                sSql = sSql & " WHERE     (HK_CLEANING.HL_CODE = HK_LOCATIONS.HL_CODE(+)) "
                sSql = sSql & "       AND (HK_CLEANING.BD_CODE = BED.BD_CODE(+)) "
                sSql = sSql & "       AND (HK_CLEANING.DP_CODE = DEPARTMENT.DP_CODE(+)) "
                sSql = sSql & "       AND (HK_CLEANING.US_CODE = USERS.US_CODE(+)) "
                sSql = sSql & "       AND (HK_CLEANING.CLEANED_EMPID = EMPLOYEES.EMPID(+)) "
                sSql = sSql & "          AND (BED.NS_CODE = NURSTATION.NS_CODE(+)) "

                If _filter.Trim.Length > 0 Then
                    sSql = sSql & _filter
                End If
                sSql = sSql & "  ORDER BY PRIORITY ASC,HK_CLEANING.REQ_DATE DESC"


            End If
            _OleDbCommand.CommandText = sSql

            Using oraReader As OleDbDataReader = _OleDbCommand.ExecuteReader
                _dt.Load(oraReader)
            End Using

            Return _dt

        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _OleConn.Close()
            _OleDbCommand.Dispose()
            _OleConn.Dispose()

        End Try


    End Function


    ''' <summary>
    ''' Copies a cleaning request's status onto its bed's BDC_OCCUP column: C sets A, N or R set N,
    ''' F sets F, and E sets R. Any other status, or a blank bed code, leaves the marker "S"; then
    ''' no database work is done and True is returned. A failure, including a Nothing bed code
    ''' hitting Trim, is logged and reported as False rather than thrown.
    ''' </summary>
    Private Function CleaningStatsuToBed(ByVal _cleaningReqDTO As CleaningRequestDto) As Boolean
        Dim objAppSettings As AppSettings = New AppSettings
        ' "S" is the marker meaning no bed update is needed, and it is checked below before any
        ' connection is opened.
        Dim bdstatus As Char = "S"
        Dim logintransation As OleDbTransaction = Nothing
        _OleDbCommand = New OleDbCommand
        _OleConn = New OleDbConnection
        Dim sSql As String = ""
        Try
            If _cleaningReqDTO.sbedcode.Trim.Length > 0 Then
                Dim sSql1 As String = ""

                Select Case _cleaningReqDTO.cStatus
                    Case "C"
                        bdstatus = "A"
                        Exit Select
                    Case "N", "R"
                        bdstatus = "N"
                        Exit Select
                    Case "F"
                        bdstatus = "F"
                        Exit Select
                    Case "E"
                        bdstatus = "R"
                        Exit Select
                End Select

            End If


            If bdstatus <> "S" Then
                _OleConn.ConnectionString = objAppSettings.GetConnectionString
                _OleConn.Open()
                _OleDbCommand.Connection = _OleConn
                logintransation = _OleConn.BeginTransaction
                _OleDbCommand.Transaction = logintransation


                ' sSql starts empty, so &= yields only this statement, and the parameters follow
                ' the ? order: status first, then bed code. A bed whose BDC_OCCUP is 'O' is never
                ' changed. Zero matched rows is not an error.
                sSql &= " update bed set BDC_OCCUP=? where BD_CODE=? and BDC_OCCUP <> 'O' "
                _OleDbCommand.CommandText = sSql
                _OleDbCommand.Parameters.AddWithValue("BdStatus", CStr(bdstatus))
                _OleDbCommand.Parameters.AddWithValue("BedCode", _cleaningReqDTO.sbedcode.Trim)
                _OleDbCommand.ExecuteNonQuery()
                ' Commit happens before Close. If ExecuteNonQuery fails, the catch rolls back the
                ' open transaction instead.
                logintransation.Commit()
                _OleConn.Close()
            End If

            Return True
        Catch ex As Exception
            If logintransation IsNot Nothing Then
                If logintransation IsNot Nothing Then logintransation.Rollback()
            End If
            objAppSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            _OleDbCommand.Dispose()
            _OleConn.Dispose()
        End Try
    End Function

#End Region

End Class
