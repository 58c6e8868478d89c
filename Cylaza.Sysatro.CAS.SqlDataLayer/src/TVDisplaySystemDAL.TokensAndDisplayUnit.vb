' Reads and maintains the configuration of waiting-room TV display devices and the patient tokens
' they show, against an Oracle database through OleDb. The four public methods share no state.
' Each one opens its own connection from the AppSettings connection string, builds SQL text step
' by step, and binds values to positional "?" markers. OleDb matches those markers by position, so
' each AddWithValue call must follow the same order as its marker in the text. The three loaders
' return a DataTable, or Nothing after logging an error, and SaveTVDisplayUnit returns True or
' False after an insert, edit or delete with an audit row.
Imports System.Globalization
Imports System.Data.SqlClient
Imports System.Web
Imports System.Data.OleDb
Imports Cylaza.Sysatro.CAS.Core
Imports System.Reflection
Partial Public Class TVDisplaySystemDAL


    ''' <summary>
    ''' Returns today's active patient calls together with the display device and call room that
    ''' should show each one. Every argument is an optional filter that is left out of the SQL when
    ''' it is empty. Callers must check for Nothing, which means the query failed, apart from an
    ''' empty table, which means nothing matched.
    ''' </summary>
    Public Function LoadTokensinTV(Optional ByVal mhcode As String = "", Optional ByVal dispSlno As String = "", Optional ByVal slnos As String = "", Optional ByVal DoCode As String = "", Optional ByVal sTokenNo As String = "") As DataTable
        ' Supplies the connection string and the SaveTextToFile error log used in the Catch block.
        Dim MasterDB As New AppSettings

        Dim sqlConnection1 As New OleDbConnection
        Dim cmd1 As New OleDbCommand
        Dim dt As New DataTable
        Dim sSql As String
        Dim ssql2 As String = ""
        Dim sWhere2 As String = ""
        Dim sWhere As String

        sWhere = ""

        Try
            sqlConnection1.ConnectionString = MasterDB.GetConnectionString()
            sqlConnection1.Open()
            cmd1.Connection = sqlConnection1

            sSql = ""
            ' The NVL wrappers turn unset device display flags into 'N', so consumers can test
            ' each flag against 'Y' without handling nulls.
            sSql = sSql & "SELECT TVDISPLAYDEVICE.TDN_SLNO, "
            sSql = sSql & "  TVDISPLAYDEVICE.TDC_DESC, "
            sSql = sSql & "  TVDISPLAYDEVICE.TDC_SHORTCODE,TVPATCALLROOMS.TRC_DISPLAYNAME, "
            sSql = sSql & "  TVDISPLAYDEVICE.TDC_IPTV, "
            sSql = sSql & "  TVDISPLAYDEVICE.TDC_IPADDRESS, "
            sSql = sSql & "  TVDISPLAYDEVICE.TDN_NOTOKENS, "
            sSql = sSql & "  NVL(TVDISPLAYDEVICE.TDC_PID,'N') TDC_PID, "
            sSql = sSql & "  NVL(TVDISPLAYDEVICE.TDC_PNAME,'N') TDC_PNAME, "
            sSql = sSql & "  NVL(TVDISPLAYDEVICE.TDC_PPHOTO,'N') TDC_PPHOTO, "
            sSql = sSql & "  NVL(TVDISPLAYDEVICE.TDC_PGENDERAGE,'N') TDC_PGENDERAGE, "
            sSql = sSql & "  NVL(TVDISPLAYDEVICE.TDC_PCALLROOM,'N') TDC_PCALLROOM, "
            sSql = sSql & "  NVL(TVDISPLAYDEVICE.TDC_SCROLLNEWS,'N') TDC_SCROLLNEWS,"
            sSql = sSql & "  NVL(TVDISPLAYDEVICE.TDC_TOKENVIEW,'N') TDC_TOKENVIEW, "
            sSql = sSql & "  NVL(TVDISPLAYDEVICE.TDC_DOCTORVIEW,'N') TDC_DOCTORVIEW, "
            sSql = sSql & "  TVDISPLAYDEVICE.TDC_STATUS, "
            sSql = sSql & "  TVDISPLAYDEVICE.US_CODE, "
            sSql = sSql & "  TVDISPLAYDEVICE.TDD_EDDATE, "
            sSql = sSql & "  TVPATCALLING.PCN_SLNO, "
            sSql = sSql & "  TVPATCALLING.PCC_TYPE, "
            sSql = sSql & "  TVPATCALLING.EQ_CODE, "
            sSql = sSql & "  TVPATCALLING.DO_CODE, "
            sSql = sSql & "  TVPATCALLING.TRN_SLNO, "
            sSql = sSql & "  TVPATCALLING.PT_NO, "
            sSql = sSql & "  TVPATCALLING.PCC_PATIENTNAME, "
            sSql = sSql & "  PATIENT.PTC_PATIENTIMAGENAME, "
            sSql = sSql & "  TVPATCALLING.PCC_PGENDERAGE, "
            sSql = sSql & "  TVPATCALLING.PCC_STATUS, "
            sSql = sSql & "  TVPATCALLING.VSN_TOKEN, "
            sSql = sSql & "  NVL(TVDISPLAYDEVICE.TDC_OPNEXTTOKENVIEW,'N') TDC_OPNEXTTOKENVIEW , "
            sSql = sSql & "  TVPATCALLING.CS_CODE, "
            sSql = sSql & "  nvl(TVDISPLAYDEVICE.TDC_TOKENSPEECH,'N') TDC_TOKENSPEECH ,DOCTOR.DOC_NAME,"
            sSql = sSql & "  NVL(TVDISPLAYDEVICE.Tdc_Billno,'N') Tdc_Billno, "
            sSql = sSql & "  TVPATCALLING.Pcc_Billno,"

            ' COUNTERNAME and OutletName are filled only for calls of type 'PB'. The DECODE has no
            ' default branch, so every other call type gets null in both columns. CallTime is
            ' returned as text in dd/MM/yyyy form.
            sSql = sSql & "  DECODE(TVPATCALLING.PCC_TYPE,'PB',(SELECT PCC_DESC FROM PHCOUNTER "
            sSql = sSql & "  WHERE PC_CNTRCODE = TVDISPROOMMAPPING.CN_CODE)) COUNTERNAME,to_char(TVPATCALLING.PCD_CALLTIME,'dd/MM/yyyy') CallTime,   "
            sSql = sSql & "  DECODE(TVPATCALLING.PCC_TYPE,'PB',(SELECT OUC_DESC FROM OUTLET "
            sSql = sSql & "  WHERE OU_CODE = TVDISPROOMMAPPING.OU_CODE)) OutletName "
            sSql = sSql & "  FROM TVDISPLAYDEVICE, "
            sSql = sSql & "  TVPATCALLING, "
            sSql = sSql & "  TVDisplayDeviceRoomMapping,TVPATCALLROOMS,PATIENT,DOCTOR,TVDISPROOMMAPPING "
            ' Only rows where both the device and the call carry status 'Y' are returned.
            sSql = sSql & "  WHERE TVDISPLAYDEVICE.TDC_STATUS       ='Y' "
            sSql = sSql & "  AND TVPATCALLING.PCC_STATUS            ='Y' "
            sSql = sSql & "  AND TVDISPLAYDEVICE.MH_CODE            = ? "
            ' If() turns a Nothing hospital code into an empty string, so the marker is always
            ' bound. This is the first parameter, and its position must stay first.
            cmd1.Parameters.AddWithValue("?", If(mhcode, ""))
            ' This plain join needs a room-mapping row for the call room, so calls in rooms
            ' without such a row are dropped.
            sSql = sSql & "  AND TVDISPROOMMAPPING.TRN_SLNO = TVPATCALLROOMS.TRN_SLNO  "

            If dispSlno <> "" Then
                ' When given, this second parameter limits the result to one device.
                sSql = sSql & "  AND TVDISPLAYDEVICE.TDN_SLNO           = ? "
                cmd1.Parameters.AddWithValue("?", dispSlno)
            End If
            ' TRUNC on both sides compares dates only, so only calls made since midnight of the
            ' database server's day qualify.
            sSql = sSql & " AND TRUNC(TVPATCALLING.PCD_CALLTIME)   = TRUNC(sysdate) "

            If slnos <> "" Then
                ' The comma list is split as-is and each piece gets its own marker and parameter,
                ' with no trimming. For example, "3,7" yields "NOT IN(?,?)" bound to "3" and "7",
                ' so calls already on screen can be excluded.
                Dim slnoList As String() = slnos.Split(","c)
                sSql = sSql & "  AND TVPATCALLING.PCN_SLNO NOT IN(" & String.Join(",", Enumerable.Repeat("?", slnoList.Length)) & ")"
                For Each slnoItem As String In slnoList
                    cmd1.Parameters.AddWithValue("?", slnoItem)
                Next
            End If

            If sTokenNo <> "" Then
                ' The token filter comes after the serial-list parameters, and its parameter is
                ' added in the same position.
                sSql = sSql & "  AND TVPATCALLING.VSN_TOKEN = ? "
                cmd1.Parameters.AddWithValue("?", sTokenNo)
            End If

            ' The (+) marks are Oracle outer joins, so calls without a mapped device, call room,
            ' patient record or doctor still produce rows with nulls in those columns.
            sSql = sSql & " AND TVPATCALLING.TRN_SLNO              =TVDisplayDeviceRoomMapping.TRN_SLNO(+) "
            sSql = sSql & "   AND TVPATCALLING.TRN_SLNO=TVPATCALLROOMS.TRN_SLNO(+)"
            sSql = sSql & "AND TVDisplayDeviceRoomMapping.TDN_SLNO=TVDISPLAYDEVICE.TDN_SLNO(+)"
            sSql = sSql & "   AND PATIENT.PT_NO(+)=TVPATCALLING.PT_NO"
            sSql = sSql & " AND TVPATCALLING.DO_CODE=DOCTOR.DO_CODE(+) "

            If DoCode <> "" Then
                ' The doctor filter is added after all the fixed joins, so its parameter is always
                ' the last one bound.
                sSql = sSql & " AND Tvpatcalling.Do_Code= ? "
                cmd1.Parameters.AddWithValue("?", DoCode)
            End If

            ' Rows come back ordered alphabetically by room display name.
            sSql = sSql & " order by TVPATCALLROOMS.TRC_DISPLAYNAME ASC"

            cmd1.CommandText = sSql

            ' DataTable.Load consumes the reader completely, so the connection can be closed right
            ' after.
            Using reader As OleDbDataReader = cmd1.ExecuteReader()
                dt.Load(reader)
            End Using

            sqlConnection1.Close()

            Return dt


        Catch ex As Exception
            ' The exception is written to the text log with the method name and the current
            ' request URL, instead of being rethrown.
            MasterDB.SaveTextToFile("Method : " & MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            ' Finally runs on both the success and failure paths, so the command and connection
            ' are released either way.
            cmd1.Dispose()
            sqlConnection1.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Returns at most two upcoming visits for a doctor today. These are the waiting visits whose
    ''' token is higher than the token most recently called for that doctor. The patient name,
    ''' image, age and sex come from the patient record.
    ''' </summary>
    Public Function LoadNextTokensinTV(Optional ByVal mhcode As String = "", Optional ByVal docode As String = "", Optional ByVal docsession As String = "", Optional ByVal sPtno As String = "") As DataTable
        Dim MasterDB As New AppSettings

        Dim sqlConnection1 As New OleDbConnection
        Dim cmd1 As New OleDbCommand
        Dim dt As New DataTable
        Dim sSql As String
        Dim ssql2 As String = ""
        Dim sWhere2 As String = ""
        Dim sWhere As String

        sWhere = ""

        Try
            sqlConnection1.ConnectionString = MasterDB.GetConnectionString()
            sqlConnection1.Open()
            cmd1.Connection = sqlConnection1

            sSql = ""

            ' The ordering is done in the inline view so that the outer ROWNUM limit picks the
            ' lowest tokens rather than arbitrary rows.
            sSql = sSql & "select * from (SELECT"
            sSql = sSql & "  visitdetl.DO_CODE, "
            sSql = sSql & "  visitdetl.PT_NO, "
            ' INITCAP returns the patient name with each word's first letter in capitals, under
            ' the same column name LoadTokensinTV uses.
            sSql = sSql & "  INITCAP (patient.ptc_ptname) as PCC_PATIENTNAME, "
            sSql = sSql & "  PATIENT.PTC_PATIENTIMAGENAME, "
            sSql = sSql & "  PATIENT.PTN_YEARAGE, "
            sSql = sSql & "  PATIENT.PTC_SEX, "
            sSql = sSql & "  visitdetl.VSN_TOKEN "
            sSql = sSql & "  FROM visitdetl, PATIENT"
            sSql = sSql & "  Where visitdetl.pt_no (+)= patient.PT_NO "
            sSql = sSql & "  And visitdetl.DO_Code = ? "
            ' Parameter order for this query is: doctor, hospital, optional session, then doctor
            ' again for the subquery, optional session again, and optional patient number.
            cmd1.Parameters.AddWithValue("?", If(docode, ""))
            sSql = sSql & "  And visitdetl.MH_CODE = ? "
            cmd1.Parameters.AddWithValue("?", If(mhcode, ""))
            ' A null cancel or status flag counts as 'N', so only visits with both flags null or
            ' 'N' are listed as waiting.
            sSql = sSql & "  AND NVL (visitdetl.vsc_cancel, 'N') = 'N' AND  NVL (visitdetl.VSC_STATUS, 'N') = 'N'"

            If docsession <> "" Then
                ' The session filter is applied twice, once to the visits and once to the
                ' called-token subquery, so both sides refer to the same consultation session.
                sSql = sSql & "  AND visitdetl.CS_CODE           = ? "
                cmd1.Parameters.AddWithValue("?", docsession)
            End If
            ' Only visits dated today by the database clock are candidates.
            sSql = sSql & " AND TRUNC(visitdetl.VSD_DATE)   = TRUNC(sysdate) "
            ' This is a single-value subquery. If it finds no called token, the comparison is null
            ' and no visits are returned. If it finds more than one row, Oracle raises an error,
            ' which ends in the Catch block with Nothing returned.
            sSql = sSql & " and visitdetl.VSN_TOKEN > (Select VSN_TOKEN from  TVPATCALLING where "
            sSql = sSql & " TVPATCALLING.DO_Code = ? and "
            cmd1.Parameters.AddWithValue("?", If(docode, ""))
            sSql = sSql & " TRUNC(TVPATCALLING.PCD_CALLTIME)   = TRUNC(sysdate) and "
            sSql = sSql & " TVPATCALLING.PCC_TYPE   = 'DC' and "
            If docsession <> "" Then
                sSql = sSql & " TVPATCALLING.CS_Code = ? and "
                cmd1.Parameters.AddWithValue("?", docsession)
            End If
            If sPtno <> "" Then
                ' This condition sits inside the subquery but refers to the outer visit row. For a
                ' visit belonging to the excluded patient, the subquery returns no row and the
                ' visit is filtered out.
                sSql = sSql & " visitdetl.PT_NO <> ? and "
                cmd1.Parameters.AddWithValue("?", sPtno)
            End If
            sSql = sSql & " TVPATCALLING.PCC_STATUS = 'Y') order by visitdetl.vsn_token) "
            ' ROWNUM < 3 keeps two rows at most. For example, if token 12 was last called and
            ' tokens 13, 15 and 18 are waiting, the result is 13 and 15.
            sSql = sSql & " where rownum <3 "

            cmd1.CommandText = sSql

            Using reader As OleDbDataReader = cmd1.ExecuteReader()
                dt.Load(reader)
            End Using

            sqlConnection1.Close()

            Return dt


        Catch ex As Exception
            MasterDB.SaveTextToFile("Method : " & MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd1.Dispose()
            sqlConnection1.Dispose()
        End Try

    End Function


    ''' <summary>
    ''' Returns the configuration rows of display devices for one hospital. Passing a positive slno
    ''' narrows the result to that single device, and 0 returns all of the hospital's devices.
    ''' </summary>
    Public Function LoadDisplayUnit(ByVal mhcode As String, Optional ByVal slno As Integer = 0) As DataTable
        Dim MasterDB As New AppSettings

        Dim sqlConnection1 As New OleDbConnection
        Dim cmd1 As New OleDbCommand
        Dim dt As New DataTable
        Dim sSql As String
        Dim ssql2 As String = ""
        Dim sWhere2 As String = ""
        Dim sWhere As String

        sWhere = ""

        Try
            sqlConnection1.ConnectionString = MasterDB.GetConnectionString()
            sqlConnection1.Open()
            cmd1.Connection = sqlConnection1

            sSql = ""
            sSql = sSql & "SELECT TVDISPLAYDEVICE.TDN_SLNO, "
            sSql = sSql & "  TVDISPLAYDEVICE.TDC_DESC, "
            sSql = sSql & "  TVDISPLAYDEVICE.TDC_SHORTCODE, "
            sSql = sSql & "  TVDISPLAYDEVICE.TDC_IPTV, "
            sSql = sSql & "  TVDISPLAYDEVICE.TDC_IPADDRESS, "
            sSql = sSql & "  TVDISPLAYDEVICE.TDN_NOTOKENS, "
            sSql = sSql & "  NVL(TVDISPLAYDEVICE.TDC_PID,'N') TDC_PID, "
            sSql = sSql & "  NVL(TVDISPLAYDEVICE.TDC_PNAME,'N') TDC_PNAME, "
            sSql = sSql & "  NVL(TVDISPLAYDEVICE.TDC_PPHOTO,'N') TDC_PPHOTO, "
            sSql = sSql & "  NVL(TVDISPLAYDEVICE.TDC_PGENDERAGE,'N') TDC_PGENDERAGE, "
            sSql = sSql & "  NVL(TVDISPLAYDEVICE.TDC_PCALLROOM,'N') TDC_PCALLROOM, "
            sSql = sSql & "  NVL(TVDISPLAYDEVICE.TDC_SCROLLNEWS,'N') TDC_SCROLLNEWS, "
            sSql = sSql & "  NVL(TVDISPLAYDEVICE.tdc_showheader,'N') tdc_showheader, "
            sSql = sSql & "  NVL(TVDISPLAYDEVICE.TDC_TOKENVIEW,'N') TDC_TOKENVIEW,TDC_TYPE, "
            ' The device type code is turned into a readable label in the Type column. A code not
            ' listed in the DECODE gives a null label.
            sSql = sSql & "   DECODE(TDC_TYPE,'DRC','DR CONSULTING','RDR','RADIOLOGY ROOM','PDR','PHARMACY DISPENSING','LRD','LAB RESULT DELIVERY','OPR','OP RECEIPTION','PBR','PHARMACY BILLING')Type,"
            sSql = sSql & "  TVDISPLAYDEVICE.TDC_STATUS, "
            sSql = sSql & "  TVDISPLAYDEVICE.US_CODE, "
            sSql = sSql & "  TVDISPLAYDEVICE.TDD_EDDATE,TVDISPLAYDEVICE.MH_CODE,MULTIHOSPITAL.MHC_ALIAS,MULTIHOSPITAL.MHC_DESC, "
            ' These columns hold the video panel placement, size percentages, font scaling and
            ' scroll durations that SaveTVDisplayUnit writes.
            sSql = sSql & "  NVL(TVDISPLAYDEVICE.tdc_videodisplay,'N') tdc_videodisplay,Tdc_videopos,tdn_videowidthperc,TDN_VIDEOHEIGHTPERC,TDN_FONTSIZEPROPORTION,"
            sSql = sSql & "  TDN_DOCTORSCROLLDURATION,TDN_MSGSCROLLDURATION,nvl(TVDISPLAYDEVICE.TDC_TOKENSPEECH,'N') TDC_TOKENSPEECH,TVDISPLAYDEVICE.TDC_DISPLAYTITLE, TVDISPLAYDEVICE.TDC_DOCTORVIEW "
            sSql = sSql & "   FROM TVDISPLAYDEVICE,MULTIHOSPITAL"
            ' A device whose hospital code has no MULTIHOSPITAL row is left out because of this
            ' plain join.
            sSql = sSql & "    WHERE MULTIHOSPITAL.MH_CODE =TVDISPLAYDEVICE.MH_CODE AND TVDISPLAYDEVICE.MH_CODE= ?  "
            cmd1.Parameters.AddWithValue("?", If(mhcode, ""))


            ' The filter is added only when slno is above zero. Its value is an integer placed
            ' directly into the text rather than bound as a parameter.
            If Trim(slno > 0) Then
                sSql = sSql & " AND TDN_SLNO=" & slno & ""
            End If

            cmd1.CommandText = sSql

            Using reader As OleDbDataReader = cmd1.ExecuteReader()
                dt.Load(reader)
            End Using

            sqlConnection1.Close()

            Return dt


        Catch ex As Exception
            MasterDB.SaveTextToFile("Method : " & MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd1.Dispose()
            sqlConnection1.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Writes one device record and an APPLOG audit row inside a single transaction. Mode "E" with
    ''' a positive serial updates the record, mode "D" with a positive serial deletes it, and every
    ''' other combination inserts a new record. It returns True after commit, or False after
    ''' rollback and logging.
    ''' </summary>
    Public Function SaveTVDisplayUnit(ByVal _TVDisplayUnit As TVDisplayUnitDto, Optional ByVal mode As String = "") As Boolean
        Dim MasterDB As New AppSettings

        Dim sqlConnection1 As New OleDbConnection
        Dim cmd1 As New OleDbCommand
        Dim sSql As String
        Dim ssql2 As String = ""
        Dim sWhere2 As String = ""
        Dim sWhere As String
        Dim oTrans As OleDbTransaction
        Dim iTmp As Integer
        Dim iMax As Integer

        sWhere = ""

        ' The connection and transaction are opened before the Try block, so a failure to connect
        ' reaches the caller as an exception instead of a False result.
        sqlConnection1.ConnectionString = MasterDB.GetConnectionString()
        sqlConnection1.Open()
        cmd1.Connection = sqlConnection1
        ' The command is bound to the transaction, so the device change and its audit row either
        ' commit together or roll back together.
        oTrans = sqlConnection1.BeginTransaction
        cmd1.Transaction = oTrans
        iTmp = 0

        Try
            With _TVDisplayUnit

                ' Both conditions are needed for an edit. Mode "E" with a serial of 0 falls
                ' through to the insert branch.
                If Trim(.TDN_SLNO > 0) And mode = "E" Then
                    cmd1.Parameters.Clear()
                    ' The update rewrites every editable column but not TDD_EDDATE, so the entry
                    ' date set at insert is kept.
                    sSql = " UPDATE TVDISPLAYDEVICE "
                    sSql = sSql & "   SET TDC_DESC = ?, "
                    cmd1.Parameters.AddWithValue("?", If(.TDC_DESC, ""))
                    sSql = sSql & "       TDC_SHORTCODE = ?, "
                    cmd1.Parameters.AddWithValue("?", If(.TDC_SHORTCODE, ""))
                    sSql = sSql & "       TDC_IPTV = ?, "
                    ' ParamValue and If(x, "") both turn Nothing into an empty string, so every
                    ' marker in the statement receives a bound value.
                    cmd1.Parameters.AddWithValue("?", ParamValue(.TDC_IPTV))
                    sSql = sSql & "       TDC_IPADDRESS = ?, "
                    cmd1.Parameters.AddWithValue("?", If(.TDC_IPADDRESS, ""))
                    sSql = sSql & "       TDN_NOTOKENS = ?, "
                    cmd1.Parameters.AddWithValue("?", ParamValue(.TDN_NOTOKENS))
                    sSql = sSql & "       TDC_PID = ?, "
                    cmd1.Parameters.AddWithValue("?", ParamValue(.TDC_PID))
                    sSql = sSql & "       TDC_PNAME = ?, "
                    cmd1.Parameters.AddWithValue("?", ParamValue(.TDC_PNAME))
                    sSql = sSql & "       TDC_PPHOTO = ?, "
                    cmd1.Parameters.AddWithValue("?", ParamValue(.TDC_PPHOTO))
                    sSql = sSql & "       TDC_PGENDERAGE = ?, "
                    cmd1.Parameters.AddWithValue("?", ParamValue(.TDC_PGENDERAGE))
                    sSql = sSql & "       TDC_PCALLROOM = ?, "
                    cmd1.Parameters.AddWithValue("?", ParamValue(.TDC_PCALLROOM))
                    sSql = sSql & "       TDC_SCROLLNEWS = ?, "
                    cmd1.Parameters.AddWithValue("?", ParamValue(.TDC_SCROLLNEWS))
                    sSql = sSql & "       TDC_TOKENVIEW= ?, "
                    cmd1.Parameters.AddWithValue("?", ParamValue(.TDC_TOKENVIEW))
                    sSql = sSql & "       TDC_STATUS = ? ,"
                    cmd1.Parameters.AddWithValue("?", ParamValue(.TDC_STATUS))
                    sSql = sSql & "       US_CODE = ?, "
                    cmd1.Parameters.AddWithValue("?", If(.US_CODE, ""))
                    sSql = sSql & "    TDC_TYPE= ?,"
                    cmd1.Parameters.AddWithValue("?", If(.TDC_TYPE, ""))
                    sSql = sSql & "    MH_CODE = ?, "
                    cmd1.Parameters.AddWithValue("?", If(.MHCode, ""))
                    sSql = sSql & "    tdc_videodisplay = ?, "
                    cmd1.Parameters.AddWithValue("?", ParamValue(.tdc_videodisplay))
                    sSql = sSql & "    Tdc_videopos = ?, "
                    cmd1.Parameters.AddWithValue("?", If(.Tdc_videopos, ""))
                    sSql = sSql & "    tdn_videowidthperc = ?,"
                    cmd1.Parameters.AddWithValue("?", If(.tdn_videowidthperc, ""))
                    sSql = sSql & "    TDN_VIDEOHEIGHTPERC = ?,"
                    cmd1.Parameters.AddWithValue("?", If(.TDN_VIDEOHEIGHTPERC, ""))
                    sSql = sSql & "    TDN_FONTSIZEPROPORTION = ?,"
                    cmd1.Parameters.AddWithValue("?", If(.TDN_FONTSIZEPROPORTION, ""))
                    sSql = sSql & "    tdc_showheader = ?,"
                    cmd1.Parameters.AddWithValue("?", If(.tdc_showheader, ""))
                    sSql = sSql & "    TDN_MSGSCROLLDURATION = ?,"
                    cmd1.Parameters.AddWithValue("?", ParamValue(.TDN_MSGSCROLLDURATION))
                    sSql = sSql & "    TDN_DOCTORSCROLLDURATION = ?,"
                    cmd1.Parameters.AddWithValue("?", ParamValue(.TDN_DOCTORSCROLLDURATION))
                    sSql = sSql & "    TDC_TOKENSPEECH = ?,"
                    cmd1.Parameters.AddWithValue("?", If(.TDC_TOKENSPEECH, ""))
                    sSql = sSql & "    TDC_DISPLAYTITLE= ?, "
                    cmd1.Parameters.AddWithValue("?", If(.TDC_DISPLAYTITLE, ""))
                    sSql = sSql & "    TDC_DOCTORVIEW=?,"
                    cmd1.Parameters.AddWithValue("?", ParamValue(.TDC_DOCTORVIEW))
                    sSql = sSql & "    TDC_BILLNO = ? "
                    cmd1.Parameters.AddWithValue("?", ParamValue(.TDC_BILLNO))
                    sSql = sSql & " WHERE TDN_SLNO = ? "
                    ' The serial is bound last because its marker is the last one in the statement
                    ' text.
                    cmd1.Parameters.AddWithValue("?", ParamValue(.TDN_SLNO))

                    cmd1.CommandText = sSql
                    ' The affected-row count is not checked. An edit whose serial matches no row
                    ' still writes the audit row and returns True.
                    cmd1.ExecuteNonQuery()

                    ' The parameters are cleared before the command is reused, so the audit insert
                    ' starts again at its own first marker.
                    cmd1.Parameters.Clear()
                    sSql = " INSERT INTO APPLOG ( "
                    sSql = sSql & "   APC_MODULE,APD_DATE,"
                    sSql = sSql & "   APC_DOCNO,APD_DOCDATE,APC_TYPE,"
                    sSql = sSql & "   APC_ACTION,"
                    sSql = sSql & "   US_CODE"
                    sSql = sSql & "   )  "
                    sSql = sSql & "VALUES ("
                    sSql = sSql & " 'TV', "
                    sSql = sSql & " SYSDATE, "
                    sSql = sSql & " ?, "
                    ' The device serial is stored as text in the audit document number column.
                    cmd1.Parameters.AddWithValue("?", Convert.ToString(.TDN_SLNO))
                    sSql = sSql & " SYSDATE , "
                    sSql = sSql & " 'TV DISP SYSTEM', "
                    ' 'M' marks the audit row as a modification. The delete branch writes 'D'.
                    sSql = sSql & " 'M', "
                    sSql = sSql & " ?"
                    cmd1.Parameters.AddWithValue("?", If(.US_CODE, ""))
                    sSql = sSql & " ) "

                    cmd1.CommandText = sSql
                    cmd1.ExecuteNonQuery()

                ElseIf Trim(.TDN_SLNO > 0) And mode = "D" Then

                    ' The delete requires both the serial and the hospital code to match, so a
                    ' serial that belongs to another hospital removes nothing.
                    cmd1.Parameters.Clear()
                    sSql = " DELETE TVDISPLAYDEVICE "
                    sSql = sSql & " WHERE TDN_SLNO = ? "
                    cmd1.Parameters.AddWithValue("?", ParamValue(.TDN_SLNO))
                    sSql = sSql & "   AND  MH_CODE = ? "
                    cmd1.Parameters.AddWithValue("?", If(.MHCode, ""))

                    cmd1.CommandText = sSql
                    cmd1.ExecuteNonQuery()

                    cmd1.Parameters.Clear()
                    sSql = " INSERT INTO APPLOG ( "
                    sSql = sSql & "   APC_MODULE,APD_DATE,"
                    sSql = sSql & "   APC_DOCNO,APD_DOCDATE,APC_TYPE,"
                    sSql = sSql & "   APC_ACTION,"
                    sSql = sSql & "   US_CODE"
                    sSql = sSql & "   )  "
                    sSql = sSql & "VALUES ("
                    sSql = sSql & " 'TV', "
                    sSql = sSql & " SYSDATE, "
                    sSql = sSql & " ?, "
                    cmd1.Parameters.AddWithValue("?", Convert.ToString(.TDN_SLNO))
                    sSql = sSql & " SYSDATE , "
                    sSql = sSql & " 'TV DISP SYSTEM', "
                    sSql = sSql & " 'D', "
                    sSql = sSql & " ?"
                    cmd1.Parameters.AddWithValue("?", If(.US_CODE, ""))
                    sSql = sSql & " ) "

                    cmd1.CommandText = sSql
                    cmd1.ExecuteNonQuery()

                Else
                    ' The new serial is worked out under the lock taken below, which the preceding
                    ' comment explains.
                    cmd1.Parameters.Clear()
                    ' The table lock is held until commit or rollback, so inserts run one at a
                    ' time and each one reads the maximum after the previous insert.
                    sSql = "LOCK TABLE TVDISPLAYDEVICE IN EXCLUSIVE MODE"
                    cmd1.CommandText = sSql
                    cmd1.ExecuteNonQuery()

                    sSql = "select NVL(MAX(TDN_SLNO),0) from TVDISPLAYDEVICE"

                    cmd1.CommandText = sSql
                    ' The serial is one more than the current maximum. For example, a maximum of
                    ' 41 gives 42, and an empty table gives NVL 0 and so 1.
                    iMax = cmd1.ExecuteScalar() + 1

                    sSql = "INSERT INTO TVDISPLAYDEVICE(TDN_SLNO , "
                    sSql = sSql & "    MH_CODE , "
                    sSql = sSql & "    TDC_DESC , "
                    sSql = sSql & "    TDC_SHORTCODE, "
                    sSql = sSql & "    TDC_IPTV, "
                    sSql = sSql & "    TDC_IPADDRESS , "
                    sSql = sSql & "    TDN_NOTOKENS, "
                    sSql = sSql & "    TDC_PID , "
                    sSql = sSql & "    TDC_PNAME , "
                    sSql = sSql & "    TDC_PPHOTO, "
                    sSql = sSql & "    TDC_PGENDERAGE   , "
                    sSql = sSql & "    TDC_PCALLROOM , "
                    sSql = sSql & "    TDC_SCROLLNEWS, TDC_TOKENVIEW,"
                    sSql = sSql & "    TDC_STATUS   , "
                    sSql = sSql & "    US_CODE ,TDC_TYPE,TDC_VIDEODISPLAY,TDC_VIDEOPOS,TDN_VIDEOWIDTHPERC,TDN_VIDEOHEIGHTPERC,TDN_FONTSIZEPROPORTION,tdc_showheader, "
                    sSql = sSql & "    TDD_EDDATE,TDN_DOCTORSCROLLDURATION,TDN_MSGSCROLLDURATION,TDC_TOKENSPEECH,TDC_DISPLAYTITLE,TDC_DOCTORVIEW,TDC_BILLNO)"
                    sSql = sSql & "  VALUES ( "
                    ' The new serial is written into the text as a number, so it has no parameter
                    ' of its own. The first bound parameter is therefore the hospital code.
                    sSql = sSql & " " & iMax & ", "
                    sSql = sSql & " ?, "
                    cmd1.Parameters.AddWithValue("?", If(.MHCode, ""))
                    sSql = sSql & " ?, "
                    cmd1.Parameters.AddWithValue("?", If(.TDC_DESC, ""))
                    sSql = sSql & " ?, "
                    cmd1.Parameters.AddWithValue("?", If(.TDC_SHORTCODE, ""))
                    sSql = sSql & " ? ,"
                    cmd1.Parameters.AddWithValue("?", ParamValue(.TDC_IPTV))
                    sSql = sSql & " ? ,"
                    cmd1.Parameters.AddWithValue("?", If(.TDC_IPADDRESS, ""))
                    sSql = sSql & " ? ,"
                    cmd1.Parameters.AddWithValue("?", ParamValue(.TDN_NOTOKENS))
                    sSql = sSql & " ? ,"
                    cmd1.Parameters.AddWithValue("?", ParamValue(.TDC_PID))
                    sSql = sSql & " ? ,"
                    cmd1.Parameters.AddWithValue("?", ParamValue(.TDC_PNAME))
                    sSql = sSql & " ? ,"
                    cmd1.Parameters.AddWithValue("?", ParamValue(.TDC_PPHOTO))
                    sSql = sSql & " ? ,"
                    cmd1.Parameters.AddWithValue("?", ParamValue(.TDC_PGENDERAGE))
                    sSql = sSql & " ? ,"
                    cmd1.Parameters.AddWithValue("?", ParamValue(.TDC_PCALLROOM))
                    sSql = sSql & " ? ,"
                    cmd1.Parameters.AddWithValue("?", ParamValue(.TDC_SCROLLNEWS))

                    sSql = sSql & " ? ,"
                    cmd1.Parameters.AddWithValue("?", ParamValue(.TDC_TOKENVIEW))
                    sSql = sSql & " ? ,"
                    cmd1.Parameters.AddWithValue("?", ParamValue(.TDC_STATUS))
                    sSql = sSql & " ? ,"
                    cmd1.Parameters.AddWithValue("?", If(.US_CODE, ""))
                    sSql = sSql & " ? ,"
                    cmd1.Parameters.AddWithValue("?", If(.TDC_TYPE, ""))
                    sSql = sSql & " ? ,"
                    cmd1.Parameters.AddWithValue("?", ParamValue(.tdc_videodisplay))
                    sSql = sSql & " ? ,"
                    cmd1.Parameters.AddWithValue("?", If(.Tdc_videopos, ""))
                    sSql = sSql & " ? ,"
                    cmd1.Parameters.AddWithValue("?", If(.tdn_videowidthperc, ""))
                    sSql = sSql & " ? ,"
                    cmd1.Parameters.AddWithValue("?", If(.TDN_VIDEOHEIGHTPERC, ""))
                    sSql = sSql & " ? ,"
                    cmd1.Parameters.AddWithValue("?", If(.TDN_FONTSIZEPROPORTION, ""))
                    sSql = sSql & " ? ,"
                    cmd1.Parameters.AddWithValue("?", If(.tdc_showheader, ""))
                    ' The entry date is formatted with the invariant culture and read back with
                    ' the same dd/MM/yyyy mask. Only the day is stored, and the server's date
                    ' settings don't affect it.
                    sSql = sSql & " TO_DATE ('" & .EDD_Date.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & "', 'dd/MM/yyyy'), "
                    sSql = sSql & " ? ,"
                    cmd1.Parameters.AddWithValue("?", ParamValue(.TDN_DOCTORSCROLLDURATION))
                    ' These five markers take the message scroll duration, speech flag, display
                    ' title, doctor view flag and bill number flag, in that order.
                    sSql = sSql & " ?,?,?,?,?)"
                    cmd1.Parameters.AddWithValue("?", ParamValue(.TDN_MSGSCROLLDURATION))
                    cmd1.Parameters.AddWithValue("?", If(.TDC_TOKENSPEECH, ""))
                    cmd1.Parameters.AddWithValue("?", If(.TDC_DISPLAYTITLE, ""))
                    cmd1.Parameters.AddWithValue("?", ParamValue(.TDC_DOCTORVIEW))
                    cmd1.Parameters.AddWithValue("?", ParamValue(.TDC_BILLNO))
                    cmd1.CommandText = sSql
                    cmd1.ExecuteNonQuery()

                End If


            End With

            ' Commit ends the transaction and releases the table lock taken on insert.
            oTrans.Commit()
            sqlConnection1.Close()
            Return True

        Catch ex As Exception
            ' Rollback undoes both the device change and the audit row before the error is logged.
            oTrans.Rollback()
            MasterDB.SaveTextToFile("Method : " & MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            cmd1.Dispose()
            sqlConnection1.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Replaces Nothing with an empty string and passes any other value through unchanged. An empty
    ''' Nullable boxes to Nothing, so it also becomes an empty string.
    ''' </summary>
    Private Shared Function ParamValue(ByVal value As Object) As Object
        If value Is Nothing Then Return ""
        Return value
    End Function

End Class
