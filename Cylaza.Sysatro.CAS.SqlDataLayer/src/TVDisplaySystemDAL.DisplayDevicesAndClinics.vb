' Reads and changes the tables behind the TV display screens: the message schedule per hospital,
' active hospitals, display devices, doctor-to-room mappings, and device-to-user-group mappings.
' Every query uses OleDb positional "?" placeholders, so the order of AddWithValue calls must
' match the order of the placeholders in the SQL text; the parameter names play no part. Some
' methods use the class-level _sqlCon, _OleDbCommand and _appSetting, and reset the connection
' string on each call. The others build their own connection and command. On any exception, reads
' log the error and return Nothing, and writes roll back and return False.
Imports System
Imports System.Data
Imports System.Data.OleDb
Imports System.Data.SqlTypes
Imports System.DateTime
Imports Microsoft.VisualBasic
Imports System.Web
Imports Cylaza.Sysatro.CAS.Core
Partial Public Class TVDisplaySystemDAL

    ''' <summary>
    ''' Returns every scheduled display row for one hospital code, with display type, schedule type,
    ''' status, message text, start and end times and edit date. Rows are not filtered by status or
    ''' time, so the caller decides which entries are current.
    ''' </summary>
    Public Function GetTVMessages(ByVal mhCode As String) As DataTable
        Dim sSql As String = ""
        Dim dtQueueList As New DataTable()
        Try
            ' The shared connection is disposed in Finally on every call, so its connection string
            ' is set again here before each Open.
            _sqlCon.ConnectionString = _appSetting.GetConnectionString()
            _sqlCon.Open()
            _OleDbCommand.Connection = _sqlCon
            ' The command object is shared with other methods in the class, so parameters left
            ' from an earlier call are cleared before this call adds its own.
            _OleDbCommand.Parameters.Clear()


            sSql = "SELECT TVDISPLAYSchedule.TSN_SLNO , "
            sSql += "  TVDISPLAYSchedule.TSC_DISPLAYIN ,NVL (TVDISPLAYSchedule.TSC_DISPLAYTYPE, '') Type, "
            ' DECODE turns the two-letter type code into a readable label, for example 'VD'
            ' becomes 'Video'. Any code outside TT, VD, PT and IG gives a null DisplayType while
            ' the raw code stays in the Type column.
            sSql += "  DECODE (NVL (TVDISPLAYSchedule.TSC_DISPLAYTYPE, ''), 'TT', 'Text', 'VD', 'Video', 'PT', 'Power Point', 'IG', 'Image') DisplayType, "

            sSql += "  TVDISPLAYSchedule.TSC_FILETYPE, "
            sSql += "  TVDISPLAYSchedule.TSC_SCHTYPE , "
            sSql += "  TVDISPLAYSchedule.TSC_STATUS, "
            ' INITCAP capitalises the first letter of each word, so a stored 'PLEASE WAIT' is
            ' returned as 'Please Wait'.
            sSql += "  initcap(TVDISPLAYSchedule.TSC_TEXTMESSAGE) Message , "
            sSql += "  nvl(TSD_STARTTIME,null) starttime, "
            sSql += "  nvl(TSD_ENDTIME,null) endtime, "
            sSql += "  TVDISPLAYSchedule.TSD_EDDATE "
            sSql = sSql & " FROM TVDISPLAYSchedule WHERE TSC_MHCODE=? "
            ' This value binds to the single "?" in the WHERE clause. A Nothing hospital code is
            ' sent as an empty string rather than as a DBNull.
            _OleDbCommand.Parameters.AddWithValue("?", If(mhCode, ""))
            _OleDbCommand.CommandText = sSql
            Using objDataReader As OleDbDataReader = _OleDbCommand.ExecuteReader()
                dtQueueList.Load(objDataReader)
            End Using

            Return dtQueueList

        Catch Ex As Exception
            ' The log entry records the class, the method, the exception message and the raw URL
            ' of the current web request. Returning Nothing lets callers tell a failure apart from
            ' an empty result table.
            _appSetting.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod.Name & " , Exception: " & Ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name, Ex, "", "")
            Return Nothing
        Finally
            _OleDbCommand.Parameters.Clear()
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Removes one message by its serial number from both the schedule and settings tables and
    ''' writes an audit row, all inside one transaction. MhCode is not used by the statements.
    ''' </summary>
    Public Function DeleteTVMessages(ByVal TsnSlNo As String, ByVal MhCode As String, Optional ByVal sUserCode As String = "") As Boolean
        Dim _AppSettings As New AppSettings()
        Dim _sqlCmd As New OleDbCommand()
        Dim _sqlTransaction As OleDbTransaction
        Dim _sqlCon As New OleDbConnection()
        Dim sSql As String = ""
        ' Opening the connection and starting the transaction happen before the Try block. An
        ' exception there reaches the caller directly instead of producing a False return.
        _sqlCon.ConnectionString = _AppSettings.GetConnectionString()
        _sqlCon.Open()
        _sqlCmd.Connection = _sqlCon
        _sqlTransaction = _sqlCon.BeginTransaction()
        _sqlCmd.Transaction = _sqlTransaction
        Try
            ' The schedule row is deleted first and the settings rows second. Both run under the
            ' same transaction as the log insert, so neither delete stays in effect unless all
            ' three statements succeed.
            sSql = "DELETE FROM TVDISPLAYSchedule WHERE TVDISPLAYSchedule.TSN_SLNO=?"
            _sqlCmd.CommandText = sSql
            _sqlCmd.Parameters.Clear()
            _sqlCmd.Parameters.AddWithValue("?", If(TsnSlNo, ""))
            _sqlCmd.ExecuteNonQuery()

            sSql = "DELETE FROM TVDISPLAYSETTINGS WHERE TVDISPLAYSETTINGS.TSN_SLNO=? "
            _sqlCmd.CommandText = sSql
            _sqlCmd.Parameters.Clear()
            _sqlCmd.Parameters.AddWithValue("?", If(TsnSlNo, ""))
            _sqlCmd.ExecuteNonQuery()

            ' The audit row stores module 'TV', type 'TV MESSAGES' and action 'D'. The deleted
            ' serial number goes into APC_DOCNO and the user code into US_CODE, with both dates
            ' set from the database clock.
            sSql = " INSERT INTO APPLOG ( "
            sSql += "   APC_MODULE,APD_DATE,"
            sSql += "   APC_DOCNO,APD_DOCDATE,APC_TYPE,"
            sSql += "   APC_ACTION,"
            sSql += "   US_CODE"

            sSql += "   )  "
            sSql += "VALUES ("

            sSql += " 'TV', "
            sSql += " SYSDATE , "
            sSql = sSql & " ?, "
            sSql += " SYSDATE , "
            sSql += " 'TV MESSAGES', "
            sSql += " 'D', "
            sSql = sSql & " ?"

            sSql += " ) "
            _sqlCmd.CommandText = sSql
            _sqlCmd.Parameters.Clear()
            ' The two parameters follow the order of the placeholders in the VALUES list: serial
            ' number first, user code second.
            _sqlCmd.Parameters.AddWithValue("?", If(TsnSlNo, ""))
            _sqlCmd.Parameters.AddWithValue("?", If(sUserCode, ""))
            _sqlCmd.ExecuteNonQuery()


            ' The commit happens only after all three statements have run without error. Until
            ' then the deletes and the log row are not visible to other sessions.
            _sqlTransaction.Commit()


            _sqlCon.Close()


            Return True

        Catch Ex As Exception
            ' Any failure in the deletes or the insert undoes the whole transaction, so the
            ' schedule, settings and APPLOG tables stay as they were.
            _sqlTransaction.Rollback()
            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod.Name & " , Exception: " & Ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name, Ex, "", "")
            Return False
        Finally
            _sqlCmd.Dispose()

            _sqlCon.Dispose()
        End Try

    End Function
    ''' <summary>
    ''' Lists the code, description and alias of each hospital whose MHC_STATUS is 'Y'. It takes no
    ''' input parameters.
    ''' </summary>
    Public Function GetMultiClinic() As DataTable
        Dim sSql As String = ""
        Dim dtQueueList As New DataTable()
        Try
            _sqlCon.ConnectionString = _appSetting.GetConnectionString()
            _sqlCon.Open()
            _OleDbCommand.Connection = _sqlCon


            sSql = "SELECT MH_CODE ,MHC_DESC,MHC_ALIAS "

            sSql += " FROM MULTIHOSPITAL"
            sSql += " where MHC_STATUS='Y' "

            _OleDbCommand.CommandText = sSql
            Using objDataReader As OleDbDataReader = _OleDbCommand.ExecuteReader()
                dtQueueList.Load(objDataReader)
            End Using

            Return dtQueueList

        Catch Ex As Exception
            _appSetting.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod.Name & " , Exception: " & Ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name, Ex, "", "")
            Return Nothing
        Finally
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try

    End Function
    ''' <summary>
    ''' Lists only active hospitals that have at least one row in TVDISPLAYDEVICE.
    ''' </summary>
    Public Function GetClinic() As DataTable
        Dim sSql As String = ""
        Dim dtQueueList As New DataTable()
        Try
            _sqlCon.ConnectionString = _appSetting.GetConnectionString()
            _sqlCon.Open()
            _OleDbCommand.Connection = _sqlCon


            ' DISTINCT is needed because the join yields one row per device. For example, a
            ' hospital with three devices would otherwise appear three times.
            sSql = "SELECT DISTINCT TVDISPLAYDEVICE.MH_CODE,MULTIHOSPITAL.MHC_DESC,MULTIHOSPITAL.MHC_ALIAS  "

            sSql += " FROM MULTIHOSPITAL,TVDISPLAYDEVICE "
            sSql += " where MHC_STATUS='Y' AND TVDISPLAYDEVICE.MH_CODE=MULTIHOSPITAL.MH_CODE  "


            _OleDbCommand.CommandText = sSql
            Using objDataReader As OleDbDataReader = _OleDbCommand.ExecuteReader()
                dtQueueList.Load(objDataReader)
            End Using

            Return dtQueueList

        Catch Ex As Exception
            _appSetting.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod.Name & " , Exception: " & Ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name, Ex, "", "")
            Return Nothing
        Finally
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try

    End Function
    ''' <summary>
    ''' Returns the short code and serial number of each active device ('Y' status) in the given
    ''' hospital, for use in device selection.
    ''' </summary>
    Public Function GetDisplayDevice(ByVal MhCode As String) As DataTable
        Dim sSql As String = ""
        Dim dtQueueList As New DataTable()
        Try
            _sqlCon.ConnectionString = _appSetting.GetConnectionString()
            _sqlCon.Open()
            _OleDbCommand.Connection = _sqlCon
            _OleDbCommand.Parameters.Clear()

            sSql = "SELECT DISTINCT TVDISPLAYDEVICE.TDC_SHORTCODE,TVDISPLAYDEVICE.TDN_SLNO "

            sSql += " FROM TVDISPLAYDEVICE "
            sSql = sSql & " where TDC_STATUS='Y' AND TVDISPLAYDEVICE.MH_CODE=?  "
            _OleDbCommand.Parameters.AddWithValue("?", If(MhCode, ""))

            _OleDbCommand.CommandText = sSql
            Using objDataReader As OleDbDataReader = _OleDbCommand.ExecuteReader()
                dtQueueList.Load(objDataReader)
            End Using

            Return dtQueueList

        Catch Ex As Exception
            _appSetting.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod.Name & " , Exception: " & Ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name, Ex, "", "")
            Return Nothing
        Finally
            _OleDbCommand.Parameters.Clear()
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try

    End Function



    ''' <summary>
    ''' Finds up to 20 doctors, ordered by name, who do not yet have a row in TVDISPROOMMAPPING. The
    ''' query shape depends on the HOSPITAL table's central flag. HoCode is bound only in the
    ''' central case, and SelDocCode is not read.
    ''' </summary>
    Public Function GetDoctorsListByType(ByVal HoCode As String, Optional ByVal SelDocCode As String = "", Optional ByVal SearchVal As String = "") As DataTable
        Dim dtList As New DataTable()
        Dim _AppSettings As New AppSettings()
        Dim sSql As String = ""
        Dim _sqlCmd As New OleDbCommand()
        Dim _sqlCon As New OleDbConnection()
        Try
            _sqlCon.ConnectionString = _AppSettings.GetConnectionString()
            _sqlCon.Open()
            _sqlCmd.Connection = _sqlCon
            sSql = "SELECT HOC_CENTRALHOSPITAL FROM HOSPITAL"
            _sqlCmd.CommandText = sSql
            ' ExecuteScalar reads the flag from the first row returned. Convert.ToString turns a
            ' null or DBNull result into a string, so any value other than "Y" selects the
            ' non-central query.
            Dim isCentral = Convert.ToString(_sqlCmd.ExecuteScalar)
            If isCentral = "Y" Then
                ' In the central case, doctors are tied to a hospital through DOCTOR_MULTI, and
                ' their status comes from that table. The outer join to SALUTATION substitutes
                ' 'Dr.' when a doctor has no salutation.
                sSql = "SELECT DOCTOR.DO_CODE,INITCAP(NVL(SALUTATION.SAC_ALIAS,'Dr.')) ||' ' || INITCAP(DOCTOR.DOC_NAME) DOC_NAME,INITCAP(SPECIALITY.SPC_DESC) SPECIALITY,DOCTOR.DOC_MOBILE "
                sSql = sSql & "  FROM  DOCTOR,SPECIALITY,DOCTOR_MULTI ,SALUTATION,TVDISPROOMMAPPING "
                sSql = sSql & "  WHERE DOCTOR.SP_CODE=SPECIALITY.SP_CODE "
                sSql = sSql & "          AND DOCTOR.DO_CODE=DOCTOR_MULTI.DO_CODE "
                sSql = sSql & "AND DOCTOR.SA_CODE = SALUTATION.SA_CODE(+) "
                sSql = sSql & "          AND DOCTOR_MULTI.MH_CODE=? "
                ' This parameter is added before the search value because its placeholder comes
                ' earlier in the SQL text.
                _sqlCmd.Parameters.AddWithValue("?", If(HoCode, ""))
                ' NVL treats a missing speciality type as 'N', so specialities of type 'A', 'N' or
                ' no type are all left out.
                sSql = sSql & "  AND NVL(SPECIALITY.SPC_TYPE,'N') NOT IN('A','N') "
                sSql = sSql & "          AND  DOCTOR_MULTI.DOC_STATUS='Y' "
                sSql = sSql & "    AND  tvdisproommapping.DO_CODE(+)=DOCTOR.DO_CODE"
                ' The NOT IN subquery removes every doctor already mapped to a room, so the list
                ' offers only doctors who are still unassigned.
                sSql = sSql & "    AND DOCTOR.DO_CODE NOT IN(SELECT TVDISPROOMMAPPING.DO_CODE FROM TVDISPROOMMAPPING WHERE TVDISPROOMMAPPING.DO_CODE is not null)"
                ' The search text is matched as a substring anywhere in the doctor's name; for
                ' example, "ram" matches "Sriram".
                sSql = sSql & "          AND (DOC_NAME LIKE '%' || ? || '%')"
                _sqlCmd.Parameters.AddWithValue("?", If(SearchVal, ""))
                sSql = sSql & "  ORDER BY  DOC_NAME ASC "
            Else
                ' In the non-central case, status is taken from the DOCTOR table with no hospital
                ' filter. SPC_TYPE is returned in place of the speciality description and mobile
                ' number.
                sSql = "SELECT  DOCTOR.DO_CODE, INITCAP(NVL(SALUTATION.SAC_ALIAS,'Dr.')) ||' ' || INITCAP(DOCTOR.DOC_NAME) DOC_NAME,SPC_TYPE  "
                sSql = sSql & "  FROM  DOCTOR,SPECIALITY,TVDISPROOMMAPPING,SALUTATION  "
                sSql = sSql & "   WHERE DOCTOR.SP_CODE=SPECIALITY.SP_CODE "
                sSql = sSql & "   AND DOCTOR.SA_CODE = SALUTATION.SA_CODE(+) "
                sSql = sSql & "  AND NVL(SPECIALITY.SPC_TYPE,'N') NOT IN('A','N') "
                sSql = sSql & "  AND  DOC_STATUS='Y' "
                sSql = sSql & "    AND  tvdisproommapping.DO_CODE(+)=DOCTOR.DO_CODE"
                sSql = sSql & "    AND DOCTOR.DO_CODE NOT IN(SELECT TVDISPROOMMAPPING.DO_CODE FROM TVDISPROOMMAPPING WHERE TVDISPROOMMAPPING.DO_CODE is not null)"
                sSql = sSql & " AND (DOC_NAME LIKE '%' || ? || '%')"
                _sqlCmd.Parameters.AddWithValue("?", If(SearchVal, ""))
                sSql = sSql & "  ORDER BY  DOC_NAME ASC "
            End If
            ' The limit is applied around the ordered query, so the 20 rows kept are the first 20
            ' by name, not an arbitrary 20.
            sSql = "SELECT * FROM (" & sSql & ") WHERE ROWNUM <= 20"
            _sqlCmd.CommandText = sSql
            Using dr As OleDbDataReader = _sqlCmd.ExecuteReader
                dtList.Load(dr)
            End Using
            Return dtList
        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _sqlCmd.Dispose()
            _sqlCon.Dispose()
        End Try

    End Function


    ''' <summary>
    ''' Returns the room mappings of one hospital, with the room display name, the doctor's full
    ''' name and salutation, and the hospital description. A TMN_SLNO filter and a list of rooms to
    ''' exclude are optional.
    ''' </summary>
    Public Function GetDisplayDoctorMapping(ByVal MhCode As String, Optional ByVal TmnSlNo As String = "", Optional ByVal SelRoomCode As String = "") As DataTable
        Dim sSql As String = ""
        Dim dtQueueList As New DataTable()
        Try
            _sqlCon.ConnectionString = _appSetting.GetConnectionString()
            _sqlCon.Open()
            _OleDbCommand.Connection = _sqlCon
            _OleDbCommand.Parameters.Clear()


            sSql = "SELECT TVDISPROOMMAPPING.DO_CODE, "
            sSql += "  TVDISPROOMMAPPING.TRN_SLNO, "
            sSql += "  TVDISPROOMMAPPING.TMN_SLNO, "
            sSql += "  TVDISPROOMMAPPING.MH_CODE, "
            sSql += "  TVPATCALLROOMS.TRC_DISPLAYNAME, "
            sSql += "  INITCAP(NVL(SALUTATION.SAC_ALIAS,'Dr.')) "
            sSql += "  ||' ' "
            sSql += "  || INITCAP(DOCTOR.DOC_NAME) DOC_NAME , "
            sSql += "  multihospital.mhc_desc "
            sSql += "FROM TVDispRoomMapping, "
            sSql += "  TVPATCallRooms, "
            sSql += "  multihospital, "
            sSql += "  DOCTOR, "
            sSql += "  SALUTATION "
            sSql += "WHERE TVDISPROOMMAPPING.TRN_SLNO=TVPATCALLROOMS.TRN_SLNO "
            sSql += "AND TVDISPROOMMAPPING.do_CODE   =DOCTOR.DO_CODE "
            sSql += "AND TVPATCallRooms.MH_CODE      =multihospital.mh_code "
            sSql += "AND DOCTOR.SA_CODE              = SALUTATION.SA_CODE(+)"
            sSql = sSql & " AND TVDISPROOMMAPPING.MH_CODE=?"
            _OleDbCommand.Parameters.AddWithValue("?", If(MhCode, ""))
            ' When TmnSlNo is supplied, its placeholder and value are appended after MhCode,
            ' keeping the positional order.
            If Not IsNothing(TmnSlNo) And TmnSlNo <> "" Then
                sSql = sSql & " and TMN_SLNO=?"
                _OleDbCommand.Parameters.AddWithValue("?", TmnSlNo)
            End If
            ' SelRoomCode is a comma-separated list of room serial numbers to leave out. Each
            ' entry gets its own placeholder and parameter.
            If Not IsNothing(SelRoomCode) And SelRoomCode <> "" Then
                Dim roomPlaceholders As String = ""
                For Each roomCode As String In SelRoomCode.Split(","c)
                    If roomPlaceholders <> "" Then
                        roomPlaceholders &= ","
                    End If
                    roomPlaceholders &= "?"
                    ' Each entry is trimmed of spaces and single quotes. For example, "'5', 7"
                    ' yields the parameters "5" and "7" and the clause NOT IN (?,?).
                    _OleDbCommand.Parameters.AddWithValue("?", roomCode.Trim().Trim("'"c))
                Next
                sSql = sSql & "  AND TVDispRoomMapping.TRN_SLNO NOT IN (" & roomPlaceholders & ") "
            End If
            _OleDbCommand.CommandText = sSql
            Using objDataReader As OleDbDataReader = _OleDbCommand.ExecuteReader()
                dtQueueList.Load(objDataReader)
            End Using

            Return dtQueueList

        Catch Ex As Exception
            _appSetting.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod.Name & " , Exception: " & Ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name, Ex, "", "")
            Return Nothing
        Finally
            _OleDbCommand.Parameters.Clear()
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Looks up a display device by its IP address and returns its hospital code, serial number and
    ''' device type. If no device has that address, the table is empty.
    ''' </summary>
    Public Function GetDISPDetails(Optional ByVal IPAddress As String = "") As DataTable
        Dim _AppSettings As New AppSettings()
        Dim _sqlCmd As New OleDbCommand()
        Dim _sqlCon As New OleDbConnection()
        Dim sSql As String = ""
        Dim _strTable As String = ""
        Dim _strColumns As String = ""
        Dim _dtDevices As New DataTable
        Try
            _sqlCon.ConnectionString = _AppSettings.GetConnectionString()
            _sqlCon.Open()
            _sqlCmd.Connection = _sqlCon
            sSql = sSql & "SELECT TVDISPLAYDEVICE.MH_CODE,TVDISPLAYDEVICE.TDN_SLNO,TVDISPLAYDEVICE.TDC_TYPE FROM TVDISPLAYDEVICE"
            sSql = sSql & "    WHERE TVDISPLAYDEVICE.TDC_IPADDRESS= ?"
            _sqlCmd.Parameters.AddWithValue("?", If(IPAddress, ""))
            _sqlCmd.CommandText = sSql
            Using _dr As OleDbDataReader = _sqlCmd.ExecuteReader
                _dtDevices.Load(_dr)
            End Using
            _sqlCon.Close()
            Return _dtDevices
        Catch Ex As Exception
            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod.Name & " , Exception: " & Ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name, Ex, "", "")
            Return Nothing
        Finally
            _sqlCmd.Dispose()
            _sqlCon.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Replaces the set of devices mapped to one user group within one hospital. Existing mappings
    ''' for the group are deleted, then one row is inserted per entry in MultiDevices, all in one
    ''' transaction.
    ''' </summary>
    Public Function SaveDeviceUserGroupMapping(ByVal _TVDto As TVDeviceUserGroupMappingDto, ByVal mh_code As String) As Boolean
        Dim _AppSettings As New AppSettings()
        Dim _sqlCmd As New OleDbCommand()
        Dim _sqlTransaction As OleDbTransaction
        Dim _sqlCon As New OleDbConnection()
        Dim sSql As String = ""

        ' The connection and transaction are created before the Try block, so a failure to open
        ' them throws rather than returning False.
        _sqlCon.ConnectionString = _AppSettings.GetConnectionString()
        _sqlCon.Open()
        _sqlCmd.Connection = _sqlCon
        _sqlTransaction = _sqlCon.BeginTransaction()
        _sqlCmd.Transaction = _sqlTransaction
        Try

            ' The delete is limited to devices of the given hospital and to the group's UG_KEY.
            ' Mappings for the same group in other hospitals are kept.
            sSql = "DELETE FROM TVDISPLAYUSERGROUPMAPPING  WHERE TVDISPLAYUSERGROUPMAPPING.TDN_SLNO IN (SELECT TVDISPLAYDEVICE.TDN_SLNO FROM TVDISPLAYDEVICE "
            sSql = sSql & " WHERE TVDISPLAYDEVICE.MH_CODE= ?) AND UG_KEY=?"
            _sqlCmd.CommandText = sSql
            _sqlCmd.Parameters.Clear()
            _sqlCmd.Parameters.AddWithValue("?", If(mh_code, ""))
            _sqlCmd.Parameters.AddWithValue("?", _TVDto.UgKey)
            _sqlCmd.ExecuteNonQuery()
            ' If MultiDevices is empty, only the delete takes effect, which clears the group's
            ' mappings for this hospital. For example, a group mapped to devices 3 and 8 and saved
            ' with [8, 9] ends up with rows for 8 and 9 only.
            If (_TVDto.MultiDevices.Count > 0) Then

                For Each _tvgDto As TvDeviceUserGroupDetailsDto In _TVDto.MultiDevices

                    sSql = "INSERT INTO TVDISPLAYUSERGROUPMAPPING(UG_KEY , "
                    sSql = sSql & "    TDN_SLNO , "
                    sSql = sSql & "    TDD_EDDATE , "
                    sSql = sSql & "    TDC_STATUS) "
                    sSql = sSql & "  VALUES ( "
                    sSql = sSql & " ?, "
                    sSql = sSql & " ?, "
                    sSql = sSql & " sysdate, "
                    sSql = sSql & " ?) "
                    _sqlCmd.CommandText = sSql
                    _sqlCmd.Parameters.Clear()
                    ' Every inserted row shares the group key and the status from the outer
                    ' object. Only the device serial number changes per row, and TDD_EDDATE is
                    ' taken from the database clock.
                    _sqlCmd.Parameters.AddWithValue("?", _TVDto.UgKey)
                    _sqlCmd.Parameters.AddWithValue("?", _tvgDto.TdnSlno)
                    _sqlCmd.Parameters.AddWithValue("?", If(CStr(_TVDto.TdcStatus), ""))
                    _sqlCmd.ExecuteNonQuery()

                Next

            End If


            _sqlTransaction.Commit()
            _sqlCon.Close()

            Return True
        Catch ex As Exception
            ' A failure in the delete or in any insert rolls back the whole save, so the group
            ' keeps its earlier mappings.
            _sqlTransaction.Rollback()
            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return False
        Finally
            _sqlCmd.Dispose()
            _sqlCon.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns the serial number, description and short code of each active device ('Y' status) in
    ''' one hospital. GetDisplayDevice filters the same way but returns fewer columns.
    ''' </summary>
    Public Function LoadDisplayDevicesByMhCode(ByVal mhcode As String) As DataTable
        Dim _AppSettings As New AppSettings()
        Dim _sqlCmd As New OleDbCommand()
        Dim _sqlCon As New OleDbConnection()
        Dim sSql As String = ""
        Dim _strTable As String = ""
        Dim _strColumns As String = ""
        Dim _dtl As New DataTable()
        Try
            _sqlCon.ConnectionString = _AppSettings.GetConnectionString()
            _sqlCon.Open()
            _sqlCmd.Connection = _sqlCon
            sSql = "SELECT TVDISPLAYDEVICE.TDN_SLNO, "
            sSql = sSql & "  TVDISPLAYDEVICE.TDC_DESC, "
            sSql = sSql & "  TVDISPLAYDEVICE.TDC_SHORTCODE "
            sSql = sSql & "  FROM TVDISPLAYDEVICE "
            sSql = sSql & "WHERE TDC_STATUS='Y' "
            sSql = sSql & "AND MH_CODE     =? "
            _sqlCmd.Parameters.AddWithValue("?", If(mhcode, ""))
            _sqlCmd.CommandText = sSql
            Using _dr As OleDbDataReader = _sqlCmd.ExecuteReader
                _dtl.Load(_dr)
            End Using
            _sqlCon.Close()
            Return _dtl
        Catch Ex As Exception
            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod.Name & " , Exception: " & Ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name, Ex, "", "")
            Return Nothing
        Finally
            _sqlCmd.Dispose()
            _sqlCon.Dispose()
        End Try
    End Function

End Class
