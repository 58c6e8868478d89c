' Saves and deletes pass a lambda to OPBillDAL.SaveInTransaction, run their main statement, and
' then call TVLog on the same command. A new row's serial is the current table maximum plus one,
' and it is written back to the DTO before the insert. The reads build their SQL piece by piece,
' adding each optional filter's parameter immediately after its placeholder so that OleDb's
' positional binding stays aligned. The two room reads share ReadTVRooms and differ only in
' whether they filter by room type and active status. A patient call first closes the room's
' current call and then inserts the new one, all in one transaction.
Imports System.Web
Imports System.Data.OleDb
Imports Cylaza.Sysatro.CAS.Core

''' <summary>
''' TV display: the calling rooms (TVPATCALLROOMS), their mapping to doctors, equipment, outlets
''' and counters (TVDISPROOMMAPPING) and the patient call (TVPATCALLING). Every method opens its
''' own connection; saves and deletes run in one transaction with their APPLOG row and return
''' False after rollback and logging, reads return Nothing on failure.
''' </summary>
Partial Public Class TVDisplaySystemDAL

#Region "Calling Rooms"
    '-----------------------------------------------------
    ' Purpose: Save a calling room (insert when TrnSlNo is 0)
    '-----------------------------------------------------
    Public Function SaveTVConsultingRooms(ByVal _TVRooms As TVConsultingRooms) As Boolean
        ' oleDbCmd already carries the connection and transaction that SaveInTransaction provides.
        Return OPBillDAL.SaveInTransaction("TVDisplaySystemDAL", "SaveTVConsultingRooms", Sub(oleDbCmd As OleDbCommand)
            Dim strSQL As String = ""
            With _TVRooms
                ' Only a positive TrnSlNo updates; zero or a negative value inserts.
                If .TrnSlNo > 0 Then
                    strSQL = "UPDATE TVPATCALLROOMS SET MH_CODE=?,TRC_DESC=?,TRC_DISPLAYNAME=?,TRC_STATUS=?,US_CODE=?,TRD_EDDATE=SYSDATE,TRC_TYPE=? WHERE TRN_SLNO=?"
                Else
                    ' The maximum is taken over all hospitals' rooms, so if it is 12 the new room
                    ' gets 13.
                    oleDbCmd.CommandText = "select NVL(MAX(TRN_SLNO),0)+1 from TVPATCALLROOMS"
                    .TrnSlNo = oleDbCmd.ExecuteScalar()
                    strSQL = "INSERT INTO TVPATCALLROOMS (MH_CODE,TRC_DESC,TRC_DISPLAYNAME,TRC_STATUS,US_CODE,TRD_EDDATE,TRC_TYPE,TRN_SLNO) VALUES (?,?,?,?,?,SYSDATE,?,?)"
                End If
                ' OleDb ignores the parameter names and binds by position, so both statements put
                ' TRN_SLNO last to match this one list.
                oleDbCmd.CommandText = strSQL
                oleDbCmd.Parameters.AddWithValue("MH_CODE", If(.MhCode, ""))
                oleDbCmd.Parameters.AddWithValue("TRC_DESC", If(.TrcDesc, ""))
                oleDbCmd.Parameters.AddWithValue("TRC_DISPLAYNAME", If(.TrcDisplayName, ""))
                ' An unset status is saved as 'Y', the value ReadTVRooms keeps when ActiveOnly is
                ' set.
                oleDbCmd.Parameters.AddWithValue("TRC_STATUS", If(.TrcStatus = Nothing, "Y", CStr(.TrcStatus)))
                oleDbCmd.Parameters.AddWithValue("US_CODE", If(.UserCode, ""))
                oleDbCmd.Parameters.AddWithValue("TRC_TYPE", If(.TrcType, ""))
                oleDbCmd.Parameters.AddWithValue("TRN_SLNO", .TrnSlNo)
                oleDbCmd.ExecuteNonQuery()
                ' TVLog clears and reuses this command, so it has to run after the save has
                ' executed.
                TVLog(oleDbCmd, .TrnSlNo.ToString(), "TV ROOM", "M", .UserCode)
            End With
        End Sub)
    End Function

    '-----------------------------------------------------
    ' Purpose: Count the other rooms of the hospital with the same description
    '-----------------------------------------------------
    Public Function DuplicateTVConsultingRooms(ByVal _TVRooms As TVConsultingRooms, ByVal MhCode As String) As Integer
        Dim objSettings As New AppSettings
        Dim oleDbCn As New OleDbConnection
        Dim oleDbCmd As New OleDbCommand
        Try
            oleDbCn.ConnectionString = objSettings.GetConnectionString()
            oleDbCn.Open()
            oleDbCmd.Connection = oleDbCn
            ' TRN_SLNO<>? keeps a room from counting itself when it is edited, while a new room
            ' with serial 0 is compared against all rooms. The comparison ignores case and
            ' surrounding spaces, so " Room A" matches "ROOM A".
            oleDbCmd.CommandText = "SELECT COUNT(*) FROM TVPATCALLROOMS WHERE UPPER(TRIM(TRC_DESC))=UPPER(TRIM(?)) AND MH_CODE=? AND TRN_SLNO<>?"
            oleDbCmd.Parameters.AddWithValue("TRC_DESC", If(_TVRooms.TrcDesc, ""))
            oleDbCmd.Parameters.AddWithValue("MH_CODE", If(MhCode, ""))
            oleDbCmd.Parameters.AddWithValue("TRN_SLNO", _TVRooms.TrnSlNo)
            Return CInt(oleDbCmd.ExecuteScalar())
        Catch ex As Exception
            objSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl() & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Nothing converts to 0 for an Integer, so a failed count returns the same value as a
            ' description with no duplicates.
            Return Nothing
        Finally
            oleDbCmd.Dispose()
            oleDbCn.Dispose()
        End Try
    End Function

    '-------------------------------------------------------------------
    ' Purpose: List the calling rooms of a hospital; TrnSlNo picks one, SearchVal matches the
    ' description, SelRoomCode (comma separated) leaves rooms out
    '-------------------------------------------------------------------
    Public Function GetTVConsultingRooms(ByVal MhCode As String, Optional ByVal TrnSlNo As String = "", Optional ByVal SearchVal As String = "", Optional ByVal SelRoomCode As String = "") As DataTable
        ' No status or type filter is applied, so inactive rooms are included.
        Return ReadTVRooms(MhCode, TrnSlNo, SearchVal, SelRoomCode, "", False)
    End Function

    '-------------------------------------------------------------------
    ' Purpose: Active calling rooms for the pickers; mode, when given, is the room type
    '-------------------------------------------------------------------
    Public Function GetTVConsultingRoomsforSearch(ByVal MhCode As String, Optional ByVal SearchVal As String = "", Optional ByVal SelRoomCode As String = "", Optional ByVal mode As String = "") As DataTable
        ' Always active rooms only, and never a lookup of a single room.
        Return ReadTVRooms(MhCode, "", SearchVal, SelRoomCode, mode, True)
    End Function

    ''' <summary>
    ''' Each optional filter appends its placeholder and then adds its value, so the parameter order
    ''' always matches the order of the "?" marks in the text.
    ''' </summary>
    Private Function ReadTVRooms(ByVal MhCode As String, ByVal TrnSlNo As String, ByVal SearchVal As String, ByVal SelRoomCode As String, ByVal RoomType As String, ByVal ActiveOnly As Boolean) As DataTable
        Dim objSettings As New AppSettings
        Dim oleDbCn As New OleDbConnection
        Dim oleDbCmd As New OleDbCommand
        Dim dt As New DataTable
        Dim strSQL As String = ""
        Try
            oleDbCn.ConnectionString = objSettings.GetConnectionString()
            oleDbCn.Open()
            oleDbCmd.Connection = oleDbCn
            strSQL = "SELECT TVPATCALLROOMS.TRN_SLNO,TVPATCALLROOMS.TRC_DESC,TVPATCALLROOMS.TRC_DISPLAYNAME,TVPATCALLROOMS.TRC_STATUS,"
            strSQL = strSQL & " TVPATCALLROOMS.TRC_TYPE,TVPATCALLROOMS.US_CODE,TVPATCALLROOMS.TRD_EDDATE,TVPATCALLROOMS.MH_CODE,multihospital.MHC_DESC"
            ' The inner join to multihospital leaves out any room whose MH_CODE has no matching
            ' hospital row.
            strSQL = strSQL & " FROM TVPATCALLROOMS,multihospital WHERE TVPATCALLROOMS.MH_CODE=multihospital.MH_CODE AND TVPATCALLROOMS.MH_CODE=?"
            oleDbCmd.Parameters.AddWithValue("MH_CODE", If(MhCode, ""))
            If Not String.IsNullOrEmpty(TrnSlNo) Then
                strSQL = strSQL & " AND TVPATCALLROOMS.TRN_SLNO=?"
                oleDbCmd.Parameters.AddWithValue("TRN_SLNO", TrnSlNo)
            End If
            If Not String.IsNullOrEmpty(SearchVal) Then
                ' The wildcards are concatenated in SQL, so the search text stays a parameter;
                ' "cab" matches "Cabin 2".
                strSQL = strSQL & " AND UPPER(TVPATCALLROOMS.TRC_DESC) LIKE '%' || UPPER(?) || '%'"
                oleDbCmd.Parameters.AddWithValue("TRC_DESC", SearchVal)
            End If
            If Not String.IsNullOrEmpty(SelRoomCode) Then
                ' AddRoomCodeListParameters receives the command at this point in the sequence,
                ' and the text it returns goes inside NOT IN (...).
                strSQL = strSQL & " AND TVPATCALLROOMS.TRN_SLNO NOT IN (" & AddRoomCodeListParameters(oleDbCmd, SelRoomCode) & ")"
            End If
            If Not String.IsNullOrEmpty(RoomType) Then
                strSQL = strSQL & " AND TVPATCALLROOMS.TRC_TYPE=?"
                oleDbCmd.Parameters.AddWithValue("TRC_TYPE", RoomType)
            End If
            If ActiveOnly Then
                ' This filter is a literal and adds no parameter, so it does not shift the
                ' positions of the other values.
                strSQL = strSQL & " AND TVPATCALLROOMS.TRC_STATUS='Y'"
            End If
            strSQL = strSQL & " ORDER BY TVPATCALLROOMS.TRC_DISPLAYNAME"
            oleDbCmd.CommandText = strSQL
            Using rdr As OleDbDataReader = oleDbCmd.ExecuteReader
                dt.Load(rdr)
            End Using
            Return dt
        Catch ex As Exception
            objSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl() & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Callers must check for Nothing, because a failure returns no table rather than an
            ' empty one.
            Return Nothing
        Finally
            oleDbCmd.Dispose()
            oleDbCn.Dispose()
        End Try
    End Function

    '-----------------------------------------------------
    ' Purpose: Delete a calling room of a hospital
    '-----------------------------------------------------
    Public Function DeleteTVConsultingRooms(ByVal TrnSlNo As String, ByVal MhCode As String, Optional ByVal sUsCode As String = "") As Boolean
        Return OPBillDAL.SaveInTransaction("TVDisplaySystemDAL", "DeleteTVConsultingRooms", Sub(oleDbCmd As OleDbCommand)
            ' The MH_CODE condition means a serial that belongs to another hospital is not
            ' deleted.
            oleDbCmd.CommandText = "DELETE FROM TVPATCALLROOMS WHERE TRN_SLNO=? and MH_CODE=?"
            oleDbCmd.Parameters.AddWithValue("TRN_SLNO", If(TrnSlNo, ""))
            oleDbCmd.Parameters.AddWithValue("MH_CODE", If(MhCode, ""))
            oleDbCmd.ExecuteNonQuery()
            ' The log row is written with action "D" whether or not the delete matched a row.
            TVLog(oleDbCmd, TrnSlNo, "TV ROOM", "D", sUsCode)
        End Sub)
    End Function
#End Region

#Region "Display Room Mapping"
    '-----------------------------------------------------
    ' Purpose: Save a room mapping (insert when TmnSlNo is 0), as SavePharmacyMapping does for
    ' counters; a lab room's outlet goes to TDC_LABOUTLET, which GetLabRoomMapping reads; sType
    ' names the mapping in APPLOG as DeleteDisplayRoomMapping does
    '-----------------------------------------------------
    Public Function SaveDisplayRoomMapping(ByVal _TVDispRooms As TVDisplayRoomsMappingDto, Optional ByVal sType As String = "") As Boolean
        Return OPBillDAL.SaveInTransaction("TVDisplaySystemDAL", "SaveDisplayRoomMapping", Sub(oleDbCmd As OleDbCommand)
            Dim strSQL As String = ""
            With _TVDispRooms
                ' The same rule as for rooms applies: only a positive TmnSlNo updates.
                If .TmnSlNo > 0 Then
                    strSQL = "UPDATE TVDispRoomMapping SET MH_CODE=?,TRN_SLNO=?,EQ_CODE=?,DO_CODE=?,OU_CODE=?,TDC_LABOUTLET=?,CN_CODE=?,TDC_OPTYPE=?,US_CODE=?,RMD_EDDATE=SYSDATE WHERE TMN_SLNO=?"
                Else
                    oleDbCmd.CommandText = "select NVL(MAX(TMN_SLNO),0)+1 from TVDispRoomMapping"
                    ' The serial is the maximum over all mappings plus one, and it is written back
                    ' to the DTO for the caller and for the log.
                    .TmnSlNo = oleDbCmd.ExecuteScalar()
                    strSQL = "INSERT INTO TVDispRoomMapping (MH_CODE,TRN_SLNO,EQ_CODE,DO_CODE,OU_CODE,TDC_LABOUTLET,CN_CODE,TDC_OPTYPE,US_CODE,RMD_EDDATE,TMN_SLNO) VALUES (?,?,?,?,?,?,?,?,?,SYSDATE,?)"
                End If
                oleDbCmd.CommandText = strSQL
                oleDbCmd.Parameters.AddWithValue("MH_CODE", If(.MhCode, ""))
                oleDbCmd.Parameters.AddWithValue("TRN_SLNO", .TrnSlNo)
                oleDbCmd.Parameters.AddWithValue("EQ_CODE", If(.EqCode, ""))
                oleDbCmd.Parameters.AddWithValue("DO_CODE", If(.DoCode, ""))
                oleDbCmd.Parameters.AddWithValue("OU_CODE", If(.OuCode, ""))
                oleDbCmd.Parameters.AddWithValue("TDC_LABOUTLET", If(.LBOutlet, ""))
                oleDbCmd.Parameters.AddWithValue("CN_CODE", If(.CnCode, ""))
                oleDbCmd.Parameters.AddWithValue("TDC_OPTYPE", If(.OPTYPE, ""))
                oleDbCmd.Parameters.AddWithValue("US_CODE", If(.UserCode, ""))
                ' TMN_SLNO is last in both statements, so this one ordered list fits either path.
                oleDbCmd.Parameters.AddWithValue("TMN_SLNO", .TmnSlNo)
                oleDbCmd.ExecuteNonQuery()
                ' TVMapType turns sType into the APPLOG type text; an empty or unknown sType is
                ' logged as "TV MAPPING".
                TVLog(oleDbCmd, .TmnSlNo.ToString(), TVMapType(sType), "M", .UserCode)
            End With
        End Sub)
    End Function

    '-------------------------------------------------------------------
    ' Purpose: List the room mappings of a hospital with room, doctor, equipment and outlet names
    '-------------------------------------------------------------------
    Public Function GetDisplayRoomMapping(ByVal MhCode As String, Optional ByVal TmnSlNo As String = "", Optional ByVal SelRoomCode As String = "") As DataTable
        Dim objSettings As New AppSettings
        Dim oleDbCn As New OleDbConnection
        Dim oleDbCmd As New OleDbCommand
        Dim dt As New DataTable
        Dim strSQL As String = ""
        Try
            oleDbCn.ConnectionString = objSettings.GetConnectionString()
            oleDbCn.Open()
            oleDbCmd.Connection = oleDbCn
            strSQL = "SELECT TVDISPROOMMAPPING.TMN_SLNO,TVDISPROOMMAPPING.TRN_SLNO,TVPATCALLROOMS.TRC_DISPLAYNAME,TVDISPROOMMAPPING.MH_CODE,multihospital.MHC_DESC,"
            strSQL = strSQL & " TVDISPROOMMAPPING.EQ_CODE,EQUIPMENTS.EQ_NAME,TVDISPROOMMAPPING.DO_CODE,DOCTOR.DOC_NAME,TVDISPROOMMAPPING.OU_CODE,OUTLET.OUC_DESC,TVDISPROOMMAPPING.TDC_LABOUTLET,"
            strSQL = strSQL & " TVDISPROOMMAPPING.CN_CODE,TVDISPROOMMAPPING.TDC_OPTYPE,TVDISPROOMMAPPING.US_CODE,TVDISPROOMMAPPING.RMD_EDDATE"
            ' The room and hospital joins are inner joins, so a mapping whose room or hospital row
            ' is gone drops out of the list.
            strSQL = strSQL & " FROM TVDispRoomMapping,TVPATCallRooms,multihospital,EQUIPMENTS,DOCTOR,OUTLET"
            strSQL = strSQL & " WHERE TVDISPROOMMAPPING.TRN_SLNO=TVPATCALLROOMS.TRN_SLNO AND TVDISPROOMMAPPING.MH_CODE=multihospital.MH_CODE"
            ' The (+) outer joins keep a mapping that has no equipment, doctor or outlet,
            ' returning NULL for those names.
            strSQL = strSQL & " AND TVDISPROOMMAPPING.EQ_CODE=EQUIPMENTS.EQ_CODE(+) AND TVDISPROOMMAPPING.DO_CODE=DOCTOR.DO_CODE(+) AND TVDISPROOMMAPPING.OU_CODE=OUTLET.OU_CODE(+)"
            strSQL = strSQL & " AND TVDISPROOMMAPPING.MH_CODE=?"
            oleDbCmd.Parameters.AddWithValue("MH_CODE", If(MhCode, ""))
            If Not String.IsNullOrEmpty(TmnSlNo) Then
                strSQL = strSQL & " AND TVDISPROOMMAPPING.TMN_SLNO=?"
                oleDbCmd.Parameters.AddWithValue("TMN_SLNO", TmnSlNo)
            End If
            If Not String.IsNullOrEmpty(SelRoomCode) Then
                ' The same room-exclusion helper as ReadTVRooms is used here, and it is applied to
                ' the mapped room serial.
                strSQL = strSQL & " AND TVDISPROOMMAPPING.TRN_SLNO NOT IN (" & AddRoomCodeListParameters(oleDbCmd, SelRoomCode) & ")"
            End If
            strSQL = strSQL & " ORDER BY TVPATCALLROOMS.TRC_DISPLAYNAME"
            oleDbCmd.CommandText = strSQL
            Using rdr As OleDbDataReader = oleDbCmd.ExecuteReader
                dt.Load(rdr)
            End Using
            Return dt
        Catch ex As Exception
            objSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl() & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oleDbCmd.Dispose()
            oleDbCn.Dispose()
        End Try
    End Function
#End Region

#Region "Patient Call"
    '-----------------------------------------------------
    ' Purpose: Call a patient to a room on the TV: the room's active call is closed and a new
    ' active call (today, with token and, for a pharmacy bill, PCC_TYPE 'PB' and the bill number)
    ' is added to TVPATCALLING, which LoadTokensinTV reads. False when the patient is unknown.
    '-----------------------------------------------------
    Public Function TV_SavePatient(ByVal ptno As String, ByVal RoomId As String, Optional ByVal TokenNo As String = "", Optional ByVal bmcslno As String = "") As Boolean
        Dim objSettings As New AppSettings
        Dim oleDbTran As OleDbTransaction = Nothing
        Dim oleDbCn As New OleDbConnection
        Dim oleDbCmd As New OleDbCommand
        Dim dtPatient As New DataTable
        Dim strSQL As String = ""
        Try
            oleDbCn.ConnectionString = objSettings.GetConnectionString()
            oleDbCn.Open()
            oleDbCmd.Connection = oleDbCn
            oleDbTran = oleDbCn.BeginTransaction()
            oleDbCmd.Transaction = oleDbTran

            ' DECODE maps the sex codes to words, and any other code, including NULL, becomes
            ' 'Other'; the salutation join is outer, so patients without a salutation are still
            ' found.
            strSQL = "SELECT PT_NO,DECODE(PTC_SEX,'M','Male','F','Female','T','Transgender','O','Other','Other') PTC_SEX,PTN_YEARAGE,salutation.SAC_ALIAS,PTC_PTNAME,PTC_PATIENTIMAGENAME"
            strSQL = strSQL & " FROM patient,salutation WHERE patient.PT_NO = ? AND patient.SA_CODE = salutation.SA_CODE(+)"
            oleDbCmd.CommandText = strSQL
            oleDbCmd.Parameters.AddWithValue("PT_NO", If(ptno, ""))
            Using rdr As OleDbDataReader = oleDbCmd.ExecuteReader
                dtPatient.Load(rdr)
            End Using
            ' An unknown patient rolls back before anything is written, so neither the room's
            ' current call nor any log changes.
            If dtPatient.Rows.Count = 0 Then
                oleDbTran.Rollback()
                Return False
            End If

            oleDbCmd.Parameters.Clear()
            ' The room's earlier active calls are set to 'N' before the insert, so the new call
            ' becomes the room's only 'Y' row from this transaction.
            oleDbCmd.CommandText = "UPDATE TVPATCALLING SET PCC_STATUS = 'N' WHERE TRN_SLNO = ? AND PCC_STATUS = 'Y'"
            oleDbCmd.Parameters.AddWithValue("TRN_SLNO", If(RoomId, ""))
            oleDbCmd.ExecuteNonQuery()

            oleDbCmd.Parameters.Clear()
            ' The call serial is global across rooms, for example 57 when the current maximum is
            ' 56.
            oleDbCmd.CommandText = "select NVL(MAX(PCN_SLNO),0)+1 from TVPATCALLING"
            Dim pcnSlno As Object = oleDbCmd.ExecuteScalar()

            With dtPatient.Rows(0)
                strSQL = "INSERT INTO TVPATCALLING (PCN_SLNO,PCC_TYPE,TRN_SLNO,PT_NO,PCC_PATIENTNAME,PCC_PATIENTPHOTO,PCC_PGENDERAGE,PCC_STATUS,VSN_TOKEN,PCC_BILLNO,PCD_CALLTIME)"
                strSQL = strSQL & " VALUES (?,?,?,?,?,?,?,'Y',?,?,SYSDATE)"
                oleDbCmd.CommandText = strSQL
                oleDbCmd.Parameters.AddWithValue("PCN_SLNO", pcnSlno)
                ' A bill number marks the call as a pharmacy bill ('PB'); without one the type is
                ' 'OP'.
                oleDbCmd.Parameters.AddWithValue("PCC_TYPE", If(String.IsNullOrEmpty(bmcslno), "OP", "PB"))
                oleDbCmd.Parameters.AddWithValue("TRN_SLNO", If(RoomId, ""))
                oleDbCmd.Parameters.AddWithValue("PT_NO", If(ptno, ""))
                ' The salutation alias is put in front of the name when present, so "Mrs" and "A
                ' B" give "Mrs A B"; & "" turns a DBNull name into "".
                oleDbCmd.Parameters.AddWithValue("PCC_PATIENTNAME", CStr(IIf(IsDBNull(.Item("SAC_ALIAS")), .Item("PTC_PTNAME"), .Item("SAC_ALIAS") & " " & .Item("PTC_PTNAME")) & ""))
                oleDbCmd.Parameters.AddWithValue("PCC_PATIENTPHOTO", CStr(.Item("PTC_PATIENTIMAGENAME") & ""))
                ' The result reads like "Female 34 Y".
                oleDbCmd.Parameters.AddWithValue("PCC_PGENDERAGE", CStr(.Item("PTC_SEX") & " " & .Item("PTN_YEARAGE") & " Y"))
                ' An empty token is stored as NULL, not as an empty string.
                oleDbCmd.Parameters.AddWithValue("VSN_TOKEN", If(String.IsNullOrEmpty(TokenNo), CObj(DBNull.Value), TokenNo))
                oleDbCmd.Parameters.AddWithValue("PCC_BILLNO", If(String.IsNullOrEmpty(bmcslno), CObj(DBNull.Value), bmcslno))
            End With
            oleDbCmd.ExecuteNonQuery()
            oleDbTran.Commit()
            oleDbCn.Close()
            Return True
        Catch ex As Exception
            ' oleDbTran is Nothing only if the failure came before the transaction began.
            If oleDbTran IsNot Nothing Then oleDbTran.Rollback()
            objSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl() & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            oleDbCmd.Dispose()
            oleDbCn.Dispose()
        End Try
    End Function
#End Region

    ''' <summary>The APPLOG type text of a mapping kind, as DeleteDisplayRoomMapping logs it.</summary>
    Private Shared Function TVMapType(ByVal sType As String) As String
        ' Any other value, including an empty string, is given the generic "TV MAPPING" text.
        Select Case sType
            Case "OP" : Return "TV OP RECP MAP"
            Case "RAD" : Return "TV RAD EQUIP MAP"
            Case "DOC" : Return "TV DOCTOR ROOM MAPPING"
            Case "LAB" : Return "TV LAB ROOM MAPPING"
            Case Else : Return "TV MAPPING"
        End Select
    End Function

    ''' <summary>Writes the APPLOG row of a TV save or delete on the caller's transaction.</summary>
    Private Shared Sub TVLog(ByVal oleDbCmd As OleDbCommand, ByVal docNo As String, ByVal logType As String, ByVal action As String, ByVal usCode As String)
        ' The caller's parameters are cleared so that the log's four values bind from the first
        ' placeholder; the caller's own statement must already have executed by this point.
        oleDbCmd.Parameters.Clear()
        oleDbCmd.CommandText = "INSERT INTO APPLOG (APC_MODULE,APD_DATE,APC_DOCNO,APD_DOCDATE,APC_TYPE,APC_ACTION,US_CODE) VALUES ('TV',SYSDATE,?,SYSDATE,?,?,?)"
        oleDbCmd.Parameters.AddWithValue("APC_DOCNO", If(docNo, ""))
        oleDbCmd.Parameters.AddWithValue("APC_TYPE", logType)
        oleDbCmd.Parameters.AddWithValue("APC_ACTION", action)
        oleDbCmd.Parameters.AddWithValue("US_CODE", If(usCode, ""))
        oleDbCmd.ExecuteNonQuery()
    End Sub

End Class
