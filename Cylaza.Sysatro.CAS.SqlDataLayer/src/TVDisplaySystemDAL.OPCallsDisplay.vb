' Reads and updates the tables behind the hospital TV displays: called OP tokens, room and device
' mappings, counters, outlets, bill dispensing and scheduled videos. Each method works alone, with
' no shared state. It opens its own OleDb connection from the AppSettings connection string,
' builds SQL with positional ? placeholders, and either loads a DataTable or runs one update.
' OleDb binds ? parameters by position, so every method adds its parameters in the same order as
' the placeholders appear in the final SQL text. UpdateArrival sets TTC_ARRIVED to 'Y', and both
' call-list queries keep only rows where that flag is still 'N', so an arrived token drops off
' every screen. On any exception a method logs it and returns Nothing or False instead of
' throwing.
Imports Cylaza.Sysatro.CAS.CoreBase
Imports Cylaza.Sysatro.CAS.CoreUtility
Imports Cylaza.Sysatro.CAS.Core
Imports System.Data.OleDb
Partial Public Class TVDisplaySystemDAL

    ''' <summary>
    ''' Marks a token as arrived, which drops it from the call lists. Returns True when the update
    ''' ran, even if no token matched. Any failure is logged and returns False.
    ''' </summary>
    Public Function UpdateArrival(ByVal TokenSlno As String) As Boolean
        Dim objAppSettings As New AppSettings
        Dim cmd As New OleDbCommand()
        Dim Hoconn As New OleDbConnection
        Dim strSQL As String = ""
        Dim trans As OleDbTransaction
        Try


            Hoconn.ConnectionString = objAppSettings.GetConnectionString()
            Hoconn.Open()

            cmd.Connection = Hoconn

            ' The single UPDATE runs inside a transaction that is committed only after
            ' ExecuteNonQuery returns. If the statement throws, control jumps to the Catch, Commit
            ' is never reached, and the change is never committed.
            trans = Hoconn.BeginTransaction()
            cmd.Transaction = trans

            strSQL = "  UPDATE tvautotokens SET TTC_ARRIVED='Y' WHERE TTN_SLNO=?"
            ' A Nothing token number is bound as an empty string instead of being left unset. The
            ' statement still runs, and the method returns True even though no row can match.
            cmd.Parameters.AddWithValue("?", If(TokenSlno, ""))

            cmd.CommandText = strSQL
            cmd.ExecuteNonQuery()

            trans.Commit()
            Hoconn.Close()

            Return True
        Catch ex As Exception
            ' The log text combines the declaring class and method name, found by reflection, with
            ' the current request's RawUrl. It reads HttpContext.Current, so it expects to run
            ' inside a web request.
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            cmd.Dispose()
            Hoconn.Dispose()
        End Try
    End Function




    ''' <summary>
    ''' Returns the room-to-display mapping rows (room, mapping, hospital, outlet, counter and OP
    ''' type) for one hospital code, optionally narrowed to one room. On error it returns Nothing
    ''' rather than an empty table, so callers must check for Nothing before reading rows.
    ''' </summary>
    Public Function GetTVDispRoomsDetailsForOPCall(ByVal HoCode As String, Optional ByVal _Room As String = "") As DataTable
        Dim dt As New DataTable
        Dim objAppSettings As New AppSettings
        Dim cmd As New OleDbCommand()
        Dim Hoconn As New OleDbConnection
        Dim strSQL As String = ""

        Try
            Hoconn.ConnectionString = objAppSettings.GetConnectionString()
            Hoconn.Open()

            cmd.Connection = Hoconn
            strSQL = ""

            strSQL = " SELECT TRN_SLNO,TMN_SLNO,MH_CODE,OU_CODE,CN_CODE,TDC_OPTYPE "
            strSQL += "  FROM TVDISPROOMMAPPING "
            strSQL += " WHERE MH_CODE=?"
            ' The hospital code is always the first placeholder. The optional room parameter is
            ' added after it, matching the order of the two ? marks in the SQL text.
            cmd.Parameters.AddWithValue("?", If(HoCode, ""))
            ' As with the screen filter in the call lists, no room gives every room of the hospital.
            If _Room <> "" Then
                strSQL += " AND TRN_SLNO=?"
                cmd.Parameters.AddWithValue("?", _Room)
            End If
            cmd.CommandText = strSQL

            Using rdr As OleDbDataReader = cmd.ExecuteReader()
                dt.Load(rdr)
            End Using

            Return dt
        Catch sqlExp As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & sqlExp.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, sqlExp, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            Hoconn.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Lists today's called, not-yet-arrived tokens for the displays of one hospital. It differs
    ''' from GetOPCallsDisplay in two ways: it filters tokens by the OP type of the room mapping,
    ''' and it has no GROUP BY, so repeated rows from the joins are kept.
    ''' </summary>
    Public Function _GetOPCallsDisplay(ByVal HoCode As String, Optional ByVal dispSlno As String = "") As DataTable
        Dim dt As New DataTable
        Dim objAppSettings As New AppSettings
        Dim cmd As New OleDbCommand()
        Dim Hoconn As New OleDbConnection
        Dim strSQL As String = ""

        Try
            Hoconn.ConnectionString = objAppSettings.GetConnectionString()
            Hoconn.Open()

            cmd.Connection = Hoconn
            strSQL = ""
            strSQL += "SELECT TVPATCALLROOMS.TRC_DISPLAYNAME, "
            ' TTN_TOKEN is rebuilt as type, ' - ', then number. For example, type A with token 12
            ' shows as "A - 12". The bare number is returned separately as TokenNumber.
            strSQL += "  (TVAUTOTOKENS.TTC_TYPE || ' - ' || TVAUTOTOKENS.TTN_TOKEN) TTN_TOKEN,TVAUTOTOKENS.TTN_TOKEN  TokenNumber,"
            ' ROOMNAME comes from a correlated subquery on the token's own room. A null call count
            ' comes back as 0, and a device with no speech setting comes back as 'N'.
            strSQL += "  (SELECT TRC_DESC FROM TVPATCALLROOMS WHERE TRN_SLNO=TVAUTOTOKENS.TTN_TRNSLNO) ROOMNAME,nvl(TVAUTOTOKENS.TTC_NOOFCALLS,0) NoOfcalls,nvl(TVDISPLAYDEVICE.TDC_TOKENSPEECH,'N') TDC_TOKENSPEECH, TVAUTOTOKENS.TTC_TYPE,TVAUTOTOKENS.TTD_CALLTIME "
            ' The five tables are comma-joined, with the join conditions at the end of the WHERE
            ' clause. The chain runs from token to room, then to room mapping, and from room to
            ' device mapping to device. A room with several mapping rows, or shown on several
            ' devices when no device is given, returns the same token once per combination.
            strSQL += " FROM TVAUTOTOKENS, "
            strSQL += "  TVPATCALLROOMS, "
            strSQL += "  TVDISPROOMMAPPING, "
            strSQL += "  TVDisplayDeviceRoomMapping, "
            strSQL += "  TVDISPLAYDEVICE "
            strSQL += "  WHERE TTC_CALLED                       ='Y' "
            strSQL += "  AND TVDISPLAYDEVICE.mh_code            =? "
            cmd.Parameters.AddWithValue("?", If(HoCode, ""))
            ' An empty display number leaves out the device condition, so tokens from every device
            ' of the hospital are returned.
            If dispSlno <> "" Then
                strSQL += "  AND TVDISPLAYDEVICE.TDN_SLNO           =? "
                cmd.Parameters.AddWithValue("?", dispSlno)
            End If

            ' TRUNC on both sides compares dates only, so any token dated today qualifies whatever
            ' its time. NVL makes a null arrival flag count as not arrived, so a token stays
            ' listed until UpdateArrival sets it to 'Y'.
            strSQL += "   AND TRUNC(TVAUTOTOKENS.TTD_DATE)=TRUNC(sysdate) AND NVL(TVAUTOTOKENS.TTC_ARRIVED,'N')='N' "
            ' A room mapping typed 'AL' accepts tokens of every type. Any other mapping type
            ' accepts only tokens whose TTC_TYPE equals it exactly.
            strSQL += " AND (TVDISPROOMMAPPING.TDC_OPTYPE='AL' OR (TVAUTOTOKENS.TTC_TYPE = TVDISPROOMMAPPING.TDC_OPTYPE)) "
            strSQL += "  AND TVDISPROOMMAPPING.TRN_SLNO         =TVPATCALLROOMS.TRN_SLNO "
            strSQL += "  AND TVAUTOTOKENS.TTN_TRNSLNO            = TVPATCALLROOMS.TRN_SLNO "
            strSQL += "  AND TVPATCALLROOMS.TRN_SLNO            =TVDisplayDeviceRoomMapping.TRN_SLNO "
            strSQL += "  AND TVDisplayDeviceRoomMapping.TDN_SLNO=TVDISPLAYDEVICE.TDN_SLNO"

            cmd.CommandText = strSQL

            Using rdr As OleDbDataReader = cmd.ExecuteReader()
                dt.Load(rdr)
            End Using

            Return dt
        Catch sqlExp As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & sqlExp.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, sqlExp, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            Hoconn.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Returns the same columns and filters as _GetOPCallsDisplay, minus the OP-type check, so
    ''' every token type in a mapped room is shown. The GROUP BY collapses the repeated rows that
    ''' the joins produce.
    ''' </summary>
    Public Function GetOPCallsDisplay(ByVal HoCode As String, Optional ByVal dispSlno As String = "") As DataTable
        Dim dt As New DataTable
        Dim objAppSettings As New AppSettings
        Dim cmd As New OleDbCommand()
        Dim Hoconn As New OleDbConnection
        Dim strSQL As String = ""

        Try
            Hoconn.ConnectionString = objAppSettings.GetConnectionString()
            Hoconn.Open()

            cmd.Connection = Hoconn
            strSQL = ""
            strSQL += "SELECT TVPATCALLROOMS.TRC_DISPLAYNAME, "
            strSQL += "  (TVAUTOTOKENS.TTC_TYPE || ' - ' || TVAUTOTOKENS.TTN_TOKEN) TTN_TOKEN,TVAUTOTOKENS.TTN_TOKEN  TokenNumber,"
            strSQL += "  (SELECT TRC_DESC FROM TVPATCALLROOMS WHERE TRN_SLNO=TVAUTOTOKENS.TTN_TRNSLNO) ROOMNAME,nvl(TVAUTOTOKENS.TTC_NOOFCALLS,0) NoOfcalls,"
            strSQL += " nvl(TVDISPLAYDEVICE.TDC_TOKENSPEECH,'N') TDC_TOKENSPEECH,TVAUTOTOKENS.TTC_TYPE,TVAUTOTOKENS.TTD_CALLTIME "

            strSQL += "FROM TVAUTOTOKENS, "
            strSQL += "  TVPATCALLROOMS, "
            strSQL += "  TVDISPROOMMAPPING, "
            strSQL += "  TVDisplayDeviceRoomMapping, "
            strSQL += "  TVDISPLAYDEVICE "
            strSQL += "  WHERE TTC_CALLED                       ='Y' "
            strSQL += "  AND TVDISPLAYDEVICE.mh_code            =? "
            cmd.Parameters.AddWithValue("?", If(HoCode, ""))
            If dispSlno <> "" Then
                strSQL += "  AND TVDISPLAYDEVICE.TDN_SLNO           =? "
                cmd.Parameters.AddWithValue("?", dispSlno)
            End If

            strSQL += "   AND TRUNC(TVAUTOTOKENS.TTD_DATE)=TRUNC(sysdate) AND NVL(TVAUTOTOKENS.TTC_ARRIVED,'N')='N' "
            strSQL += "  AND TVDISPROOMMAPPING.TRN_SLNO         =TVPATCALLROOMS.TRN_SLNO "
            strSQL += "  AND TVAUTOTOKENS.TTN_TRNSLNO            = TVPATCALLROOMS.TRN_SLNO "
            strSQL += "  AND TVPATCALLROOMS.TRN_SLNO            =TVDisplayDeviceRoomMapping.TRN_SLNO "
            strSQL += "  AND TVDisplayDeviceRoomMapping.TDN_SLNO=TVDISPLAYDEVICE.TDN_SLNO"
            ' Every selected column is either grouped or built only from grouped columns.
            ' TTN_TRNSLNO is grouped so that the ROOMNAME subquery stays valid. Because
            ' TDC_TOKENSPEECH is also grouped, one token shown on two devices with different
            ' speech settings still gives two rows. The query has no ORDER BY, so row order is not
            ' set by the SQL.
            strSQL += "  Group By TVPATCALLROOMS.TRC_DISPLAYNAME,  TVAUTOTOKENS.TTC_TYPE,  "
            strSQL += "  TVAUTOTOKENS.TTN_TOKEN,   TVAUTOTOKENS.TTD_CALLTIME,  TVAUTOTOKENS.TTN_TRNSLNO,"
            strSQL += "  TVDISPLAYDEVICE.TDC_TOKENSPEECH,  TVAUTOTOKENS.TTC_NOOFCALLS"
            cmd.CommandText = strSQL

            Using rdr As OleDbDataReader = cmd.ExecuteReader()
                dt.Load(rdr)
            End Using

            Return dt
        Catch sqlExp As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & sqlExp.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, sqlExp, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            Hoconn.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Returns code and description of the OP counters whose status is 'Y' for the given hospital
    ''' code, matched on OPC_MHCODE. It returns Nothing on error.
    ''' </summary>
    Public Function GetOPcounters(ByVal HoCode As String) As DataTable
        Dim dt As New DataTable
        Dim objAppSettings As New AppSettings
        Dim cmd As New OleDbCommand()
        Dim Hoconn As New OleDbConnection
        Dim strSQL As String = ""

        Try
            Hoconn.ConnectionString = objAppSettings.GetConnectionString()
            Hoconn.Open()

            cmd.Connection = Hoconn
            strSQL = ""

            strSQL = " select CN_CODE, CNC_DESC from opcounter where cnc_status='Y' AND OPC_MHCODE=? "
            cmd.Parameters.AddWithValue("?", If(HoCode, ""))

            cmd.CommandText = strSQL

            Using rdr As OleDbDataReader = cmd.ExecuteReader()
                dt.Load(rdr)
            End Using

            Return dt
        Catch sqlExp As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & sqlExp.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, sqlExp, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            Hoconn.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Marks a pharmacy bill as dispensed by setting the flag, the database server's current time
    ''' (sysdate) and the dispensing user, all inside a transaction committed after the update. It
    ''' returns True once the update has run.
    ''' </summary>
    Public Function TV_SaveDataBill(ByVal bmslno As String, ByVal ptno As String, Optional ByVal usercode As String = "", Optional ByVal mhcode As String = "") As Boolean
        Dim objAppSettings As New AppSettings
        Dim cmd As New OleDbCommand()
        Dim conn As New OleDbConnection
        Dim Potrans As OleDbTransaction
        Dim chgTable As New DataTable
        Dim PatchgTable As New DataTable
        Dim strSQL As String = ""
        Dim PobillNo As String = ""
        Try
            conn.ConnectionString = objAppSettings.GetConnectionString()
            conn.Open()
            cmd.Connection = conn

            Potrans = conn.BeginTransaction()
            cmd.Transaction = Potrans

            strSQL = " UPDATE PBILLMAST "

            strSQL += "   SET BMC_DISPENSED = 'Y', "
            strSQL += " BMD_DISPENSETIME =sysdate, "
            strSQL += "  BMC_DISPENSEUSER = ?"
            ' The user code is the first placeholder and the bill number the second, so the two
            ' AddWithValue calls must keep this order. Trim is called on both values, so passing
            ' Nothing for either raises an exception, which is logged and returns False.
            cmd.Parameters.AddWithValue("?", usercode.Trim)
            strSQL += "   WHERE BMC_SLNO in (?)"
            ' The trimmed bmslno string is bound as one parameter value inside IN (?).
            cmd.Parameters.AddWithValue("?", bmslno.Trim)

            cmd.CommandText = strSQL
            cmd.ExecuteNonQuery()

            Potrans.Commit()

            conn.Close()
            Return True

        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            cmd.Dispose()
            conn.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Returns the active outlets that appear in at least one TV room mapping. An outlet with a
    ''' null status counts as inactive because NVL turns it into 'N'.
    ''' </summary>
    Public Function GetOutletforDispensing(Optional ByVal SearchVal As String = "") As DataTable
        Dim dt As New DataTable
        Dim objAppSettings As New AppSettings
        Dim cmd As New OleDbCommand()
        Dim Hoconn As New OleDbConnection
        Dim strSQL As String = ""

        Try
            Hoconn.ConnectionString = objAppSettings.GetConnectionString()
            Hoconn.Open()

            cmd.Connection = Hoconn
            strSQL = ""

            strSQL = " SELECT OUTLET.OU_CODE,  OUTLET.OUC_DESC"

            strSQL += "  FROM OUTLET "
            strSQL += " WHERE NVL(OUTLET.OUC_STATUS,'N')='Y' "
            strSQL += "   AND OUTLET.OU_CODE IN(select DISTINCT ou_code from TVDispRoomMapping) "
            strSQL += "  ORDER BY OUC_DESC ASC "
            ' ROWNUM is numbered as rows are produced, so the sorted query is wrapped first. The
            ' limit of 50 then takes the first 50 outlets in description order, not 50 arbitrary
            ' ones sorted afterwards.
            strSQL = "SELECT * FROM (" & strSQL & ") WHERE ROWNUM <= 50"

            cmd.CommandText = strSQL

            Using rdr As OleDbDataReader = cmd.ExecuteReader()
                dt.Load(rdr)
            End Using

            Return dt
        Catch sqlExp As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & sqlExp.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, sqlExp, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            Hoconn.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Collects the active video schedules (type 'VD', status 'Y') for the displays with a UNION
    ''' ALL of four branches. Each branch uses outer (+) joins from schedule to settings to device,
    ''' so a schedule with no settings row still appears with null device columns.
    ''' </summary>
    Public Function LoadTVMessagesVideo(Optional ByVal msg As String = "", Optional ByVal tdnslno As String = "") As DataTable
        Dim objAppSettings As New AppSettings
        Dim cmd As New OleDbCommand()
        Dim hoconn As New OleDbConnection
        Dim dt As New DataTable
        Dim strSQL1 As String = ""
        Dim strSQL As String = ""
        Try
            hoconn.ConnectionString = objAppSettings.GetConnectionString()
            hoconn.Open()
            cmd.Connection = hoconn
            ' The first branch covers file-type 'F' schedules tagged 'SD' and returns
            ' TSC_FILENAME. A UNION takes its column names from this first branch, so the outer
            ' query sees the file column as TSC_FILENAME in every branch.
            strSQL1 = "SELECT TSC_DISPLAYIN, " & _
 "  TSC_DISPLAYTYPE, " & _
 "  TSC_FILENAME, " & _
 "  TSC_FILETYPE, " & _
 "  TSC_SCHTYPE, TSC_STATUS, " & _
 "  TSC_TEXTMESSAGE, " & _
 "  TSD_EDDATE, " & _
 "  TSD_ENDTIME, " & _
 "  TSD_STARTTIME, " & _
 "  TSN_SLNO, " & _
 "  US_CODE, " & _
 "  MH_CODE, TDN_SLNO, " & _
 "  TDC_SCROLLNEWS , " & _
 "  TDC_VIDEODISPLAY, " & _
 "  TDC_VIDEOPOS, " & _
 "  ttype " & _
 "FROM " & _
 "  (SELECT TVDISPLAYSCHEDULE.TSC_DISPLAYIN, " & _
 "    TVDISPLAYSCHEDULE.TSC_DISPLAYTYPE, " & _
 "    TVDISPLAYSCHEDULE.TSC_FILENAME, " & _
 "    TVDISPLAYSCHEDULE.TSC_FILETYPE, " & _
 "    TVDISPLAYSCHEDULE.TSC_SCHTYPE, " & _
 "    TVDISPLAYSCHEDULE.TSC_STATUS, " & _
 "    TVDISPLAYSCHEDULE.TSC_TEXTMESSAGE, " & _
 "    TVDISPLAYSCHEDULE.TSD_EDDATE, " & _
 "    TVDISPLAYSCHEDULE.TSD_ENDTIME, " & _
 "    TVDISPLAYSCHEDULE.TSD_STARTTIME, " & _
 "    TVDISPLAYSCHEDULE.TSN_SLNO, " & _
 "    TVDISPLAYSCHEDULE.US_CODE, " & _
 "    TVDISPLAYSETTINGS.MH_CODE, " & _
 "    TVDISPLAYSETTINGS.TDN_SLNO, " & _
 "    TVDISPLAYDEVICE.TDC_SCROLLNEWS , " & _
 "    TVDISPLAYDEVICE.TDC_VIDEODISPLAY, " & _
 "    TVDISPLAYDEVICE.TDC_VIDEOPOS, " & _
 "    'SD' ttype " & _
 "  FROM TVDISPLAYSCHEDULE, " & _
 "    TVDISPLAYSETTINGS, " & _
 "    TVDISPLAYDEVICE " & _
 "  WHERE TVDISPLAYSCHEDULE.TSN_SLNO      =TVDISPLAYSETTINGS.TSN_SLNO(+) " & _
 "  AND TVDISPLAYSETTINGS.TDN_SLNO        =TVDISPLAYDEVICE.TDN_SLNO(+) " & _
 "  AND TVDISPLAYSCHEDULE.TSC_DISPLAYTYPE ='VD' " & _
 "  AND TVDISPLAYSCHEDULE.TSC_STATUS      ='Y' " & _
 "  AND TVDISPLAYSCHEDULE.TSC_FILETYPE    ='F' "
            ' When a device number is given, only the two 'SD' branches are filtered by it. Rows
            ' without a settings row are dropped there, because their TDN_SLNO is null.
            If tdnslno <> "" Then
                strSQL1 = strSQL1 + "  AND TVDISPLAYSETTINGS.TDN_SLNO       IN(?) "
                cmd.Parameters.AddWithValue("?", tdnslno)
            End If
            ' The second branch covers link-type 'L' schedules and returns TSC_FILELINK in the
            ' file-name column. The outer NOT IN filter on TSC_FILENAME therefore also tests
            ' links.
            strSQL1 = strSQL1 + "  UNION ALL " + _
 "  SELECT TVDISPLAYSCHEDULE.TSC_DISPLAYIN, " & _
 "    TVDISPLAYSCHEDULE.TSC_DISPLAYTYPE, " & _
 "    TVDISPLAYSCHEDULE.TSC_FILELINK FILENAME, " & _
 "    TVDISPLAYSCHEDULE.TSC_FILETYPE, " & _
 "    TVDISPLAYSCHEDULE.TSC_SCHTYPE, " & _
 "    TVDISPLAYSCHEDULE.TSC_STATUS, " & _
 "    TVDISPLAYSCHEDULE.TSC_TEXTMESSAGE, " & _
 "    TVDISPLAYSCHEDULE.TSD_EDDATE, " & _
 "    TVDISPLAYSCHEDULE.TSD_ENDTIME, " & _
 "    TVDISPLAYSCHEDULE.TSD_STARTTIME, " & _
 "    TVDISPLAYSCHEDULE.TSN_SLNO, " & _
 "    TVDISPLAYSCHEDULE.US_CODE, " & _
 "    TVDISPLAYSETTINGS.MH_CODE, " & _
 "    TVDISPLAYSETTINGS.TDN_SLNO, " & _
 "    TVDISPLAYDEVICE.TDC_SCROLLNEWS , " & _
 "    TVDISPLAYDEVICE.TDC_VIDEODISPLAY, " & _
 "    TVDISPLAYDEVICE.TDC_VIDEOPOS, " & _
 "    'SD' ttype " & _
 "  FROM TVDISPLAYSCHEDULE, " & _
 "    TVDISPLAYSETTINGS, " & _
 "    TVDISPLAYDEVICE " & _
 "  WHERE TVDISPLAYSCHEDULE.TSN_SLNO      =TVDISPLAYSETTINGS.TSN_SLNO(+) " & _
 "  AND TVDISPLAYSETTINGS.TDN_SLNO        =TVDISPLAYDEVICE.TDN_SLNO(+) " & _
 "  AND TVDISPLAYSCHEDULE.TSC_DISPLAYTYPE ='VD' " & _
 "  AND TVDISPLAYSCHEDULE.TSC_FILETYPE    ='L' " & _
 "  AND TVDISPLAYSCHEDULE.TSC_STATUS      ='Y' "
            If tdnslno <> "" Then
                strSQL1 = strSQL1 + "  AND TVDISPLAYSETTINGS.TDN_SLNO       IN(?) "
                ' This second device parameter is added after the first and before any message
                ' parameters. That matches the order of the placeholders in the text: branch one,
                ' branch two, then the outer WHERE.
                cmd.Parameters.AddWithValue("?", tdnslno)


            End If
            ' The two 'AC' branches keep only schedules whose TSC_DISPLAYIN is 'AC' and are not
            ' filtered by device. An 'AC' schedule linked to the requested device can appear
            ' twice, once tagged 'SD' and once 'AC', and it repeats once per settings row it has.
            strSQL1 = strSQL1 + "  UNION ALL " + _
"  SELECT TVDISPLAYSCHEDULE.TSC_DISPLAYIN, " & _
 "    TVDISPLAYSCHEDULE.TSC_DISPLAYTYPE, " & _
 "    TVDISPLAYSCHEDULE.TSC_FILENAME, " & _
 "    TVDISPLAYSCHEDULE.TSC_FILETYPE, " & _
 "    TVDISPLAYSCHEDULE.TSC_SCHTYPE, " & _
 "    TVDISPLAYSCHEDULE.TSC_STATUS, " & _
 "    TVDISPLAYSCHEDULE.TSC_TEXTMESSAGE, " & _
 "    TVDISPLAYSCHEDULE.TSD_EDDATE, " & _
 "    TVDISPLAYSCHEDULE.TSD_ENDTIME, " & _
 "    TVDISPLAYSCHEDULE.TSD_STARTTIME, " & _
 "    TVDISPLAYSCHEDULE.TSN_SLNO, " & _
 "    TVDISPLAYSCHEDULE.US_CODE, " & _
 "    TVDISPLAYSETTINGS.MH_CODE, " & _
 "    TVDISPLAYSETTINGS.TDN_SLNO, " & _
 "    TVDISPLAYDEVICE.TDC_SCROLLNEWS , " & _
 "    TVDISPLAYDEVICE.TDC_VIDEODISPLAY, " & _
 "    TVDISPLAYDEVICE.TDC_VIDEOPOS, " & _
 "    'AC' ttype " & _
 "  FROM TVDISPLAYSCHEDULE, " & _
 "    TVDISPLAYSETTINGS, " & _
 "    TVDISPLAYDEVICE " & _
 "  WHERE TVDISPLAYSCHEDULE.TSN_SLNO      =TVDISPLAYSETTINGS.TSN_SLNO(+) " & _
 "  AND TVDISPLAYSETTINGS.TDN_SLNO        =TVDISPLAYDEVICE.TDN_SLNO(+) " & _
 "  AND TVDISPLAYSCHEDULE.TSC_DISPLAYTYPE ='VD' " & _
 "  AND TVDISPLAYSCHEDULE.TSC_STATUS      ='Y' " & _
 "  AND TVDISPLAYSCHEDULE.TSC_FILETYPE    ='F' " & _
 "  AND TVDISPLAYSCHEDULE.TSC_DISPLAYIN   ='AC' " & _
 "  UNION ALL " & _
 "  SELECT TVDISPLAYSCHEDULE.TSC_DISPLAYIN, " & _
 "    TVDISPLAYSCHEDULE.TSC_DISPLAYTYPE, " & _
 "    TVDISPLAYSCHEDULE.TSC_FILELINK FILENAME, " & _
 "    TVDISPLAYSCHEDULE.TSC_FILETYPE, " & _
 "    TVDISPLAYSCHEDULE.TSC_SCHTYPE, " & _
 "    TVDISPLAYSCHEDULE.TSC_STATUS, " & _
 "    TVDISPLAYSCHEDULE.TSC_TEXTMESSAGE, " & _
 "    TVDISPLAYSCHEDULE.TSD_EDDATE, " & _
 "    TVDISPLAYSCHEDULE.TSD_ENDTIME, " & _
 "    TVDISPLAYSCHEDULE.TSD_STARTTIME, " & _
 "    TVDISPLAYSCHEDULE.TSN_SLNO, " & _
 "    TVDISPLAYSCHEDULE.US_CODE, " & _
 "    TVDISPLAYSETTINGS.MH_CODE, " & _
 "    TVDISPLAYSETTINGS.TDN_SLNO, " & _
 "    TVDISPLAYDEVICE.TDC_SCROLLNEWS , " & _
 "    TVDISPLAYDEVICE.TDC_VIDEODISPLAY, " & _
 "    TVDISPLAYDEVICE.TDC_VIDEOPOS, " & _
 "    'AC' ttype " & _
 "  FROM TVDISPLAYSCHEDULE, " & _
 "    TVDISPLAYSETTINGS, " & _
 "    TVDISPLAYDEVICE " & _
 "  WHERE TVDISPLAYSCHEDULE.TSN_SLNO      =TVDISPLAYSETTINGS.TSN_SLNO(+) " & _
 "  AND TVDISPLAYSETTINGS.TDN_SLNO        =TVDISPLAYDEVICE.TDN_SLNO(+) " & _
 "  AND TVDISPLAYSCHEDULE.TSC_DISPLAYTYPE ='VD' " & _
 "  AND TVDISPLAYSCHEDULE.TSC_FILETYPE    ='L' " & _
 "  AND TVDISPLAYSCHEDULE.TSC_STATUS      ='Y' " & _
 "  AND TVDISPLAYSCHEDULE.TSC_DISPLAYIN   ='AC' " & _
 "  )"
            ' msg is a comma-separated list of file names to leave out, with one placeholder and
            ' one parameter per item. For example, "a,b" becomes NOT IN(?,?) with the values a and
            ' b. Items are not trimmed, so "a, b" excludes " b" with its leading space.
            If msg <> "" Then
                Dim msgPlaceholders As String = ""
                For Each msgItem As String In msg.Split(","c)
                    If msgPlaceholders <> "" Then
                        msgPlaceholders += ","
                    End If
                    msgPlaceholders += "?"
                    cmd.Parameters.AddWithValue("?", msgItem)
                Next
                ' The filter is appended after the closing parenthesis of the union, so it applies
                ' to the combined rows of all four branches.
                strSQL1 = strSQL1 + "  where TSC_FILENAME NOT IN(" & msgPlaceholders & ")"
            End If

            cmd.CommandText = strSQL1


            Using reader As OleDbDataReader = cmd.ExecuteReader()
                dt.Load(reader)
            End Using
            ' Close runs only on success; the Finally block disposes the command and connection in
            ' every case.
            hoconn.Close()

            Return dt

        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            hoconn.Dispose()
        End Try
    End Function
End Class
