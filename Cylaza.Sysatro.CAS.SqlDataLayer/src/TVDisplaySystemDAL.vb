' Reads and writes the links between TV display screens, patient call rooms and radiology
' equipment, and writes an audit row for each delete. Query methods build Oracle SQL with
' positional OleDb ? markers, adding each parameter in the same order as its marker, load the rows
' into a DataTable, and return Nothing after logging any error. Some query methods share the
' class-level connection and command, set them up at the start and dispose them in Finally. The
' other methods open their own connection. Delete methods run the delete and the APPLOG insert in
' one transaction, so both commit or both roll back.
#Region " Imports "

Imports Cylaza.Sysatro.CAS.SqlDataLayer.SqlHelper
Imports Cylaza.Sysatro.CAS.CoreComponent
Imports System.Web
Imports System.Data.OracleClient
#End Region

Partial Public Class TVDisplaySystemDAL
    ''' <summary>
    ''' Settings object that supplies the connection string and the error log writer for the methods
    ''' that use the shared connection and command.
    ''' </summary>
    Private _appSetting As New AppSettings
    ''' <summary>
    ''' Shared connection used by GetDisplayRoomForEqAndDoc, GetDisplayRoom,
    ''' GetRoomDuplicateChecking and GetManageDisplay. Each of them sets its connection string,
    ''' opens it and disposes it in Finally.
    ''' </summary>
    Private _sqlCon As New System.Data.OleDb.OleDbConnection
    ''' <summary>
    ''' Shared command used with the connection above. Its parameter list is cleared at the start of
    ''' each method that uses it, so markers bind only the values added by that call.
    ''' </summary>
    Private _OleDbCommand As New System.Data.OleDb.OleDbCommand

#Region "Display Room Assignment"

    '-------------------------------------------------------------------
    ' Purpose: Get All display to Populate  
    '-------------------------------------------------------------------

    Public Function GetDisplayRoomForEqAndDoc(ByVal MhCode As String, _
                                     Optional ByVal TmnSlNo As String = "", Optional ByVal SelRoomCode As String = "", Optional ByVal Type As String = "", Optional ByVal oucode As String = "") As DataTable
        ' The SQL text and the parameter list grow together. Each optional filter adds its text
        ' and its parameter side by side, so the n-th ? always binds to the n-th value added.
        Dim strSQL As String = ""
        Dim dt As New DataTable
        Try
            _sqlCon.ConnectionString = _appSetting.GetConnectionString
            _sqlCon.Open()
            _OleDbCommand.Connection = _sqlCon
            ' OleDb binds ? markers by position, not by name. Clearing the list drops any values
            ' from an earlier use of this shared command, which would otherwise shift every
            ' binding.
            _OleDbCommand.Parameters.Clear()
            strSQL = "SELECT DISTINCT(TVDISPROOMMAPPING.TRN_SLNO), "
            strSQL = strSQL & "  TVPATCALLROOMS.TRC_DISPLAYNAME "
            strSQL = strSQL & "FROM TVDispRoomMapping, "
            strSQL = strSQL & "  TVPATCallRooms, "
            strSQL = strSQL & "  multihospital "
            strSQL = strSQL & "WHERE TVDISPROOMMAPPING.TRN_SLNO =TVPATCALLROOMS.TRN_SLNO "
            ' The tables are joined through conditions in the WHERE clause. multihospital supplies
            ' no columns here; it only keeps rooms whose MH_CODE exists in that table.
            strSQL = strSQL & "AND TVPATCallRooms.MH_CODE       =multihospital.mh_code "

            ' In VB, Nothing compares equal to "", so a Nothing or empty TmnSlNo skips this
            ' filter. The unqualified TMN_SLNO column is resolved by the database from the joined
            ' tables.
            If Not IsNothing(TmnSlNo) And TmnSlNo <> "" Then
                strSQL = strSQL & " and TMN_SLNO=?"
                _OleDbCommand.Parameters.AddWithValue("TMN_SLNO", TmnSlNo)
            End If
            If Not IsNothing(SelRoomCode) And SelRoomCode <> "" Then
                ' Each room code becomes its own marker. For example, SelRoomCode "'12', 15" adds
                ' the values 12 and 15 after any TMN_SLNO value and appends NOT IN (?,?).
                strSQL = strSQL & "  AND TVDispRoomMapping.TRN_SLNO NOT IN (" & AddRoomCodeListParameters(_OleDbCommand, SelRoomCode) & ") "
            End If
            If Not IsNothing(Type) And Type <> "" Then
                strSQL = strSQL & "  AND  TVPATCallRooms.TRC_TYPE=?"
                _OleDbCommand.Parameters.AddWithValue("TRC_TYPE", Type)
            End If
            ' No IsNothing test here, but a Nothing oucode still compares equal to "" in VB, so
            ' the organisation filter is skipped for both Nothing and empty.
            If oucode <> "" Then
                strSQL = strSQL & "  AND  TVDISPROOMMAPPING.OU_CODE=?"
                _OleDbCommand.Parameters.AddWithValue("OU_CODE", oucode)
            End If
            ' The hospital filter is always last, so its parameter is added last. A Nothing MhCode
            ' is sent as an empty string.
            strSQL = strSQL & "AND TVDISPROOMMAPPING.MH_CODE =? Order by TVPATCALLROOMS.TRC_DISPLAYNAME "
            _OleDbCommand.Parameters.AddWithValue("MH_CODE", If(MhCode, ""))

            _OleDbCommand.CommandText = strSQL
            ' DataTable.Load reads every row. The Using block closes the reader before Finally
            ' disposes the command and connection.
            Using rdr As System.Data.OleDb.OleDbDataReader = _OleDbCommand.ExecuteReader
                dt.Load(rdr)
            End Using
            Return dt
        Catch ex As Exception
            ' The log text includes the request URL from HttpContext.Current, so this handler
            ' expects to run inside an ASP.NET request.
            _appSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl() & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Callers get Nothing on failure and an empty table when no rows match, so they must
            ' check for Nothing before using the result.
            Return Nothing
        Finally
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try
    End Function

    '-------------------------------------------------------------------
    ' Purpose: Get All display to Populate
    '-------------------------------------------------------------------
    Public Function GetDisplayRoom(ByVal MhCode As String, _
                                     Optional ByVal TmnSlNo As String = "", Optional ByVal SelRoomCode As String = "") As DataTable
        ' Unlike GetDisplayRoomForEqAndDoc, this query inner-joins EQUIPMENTS on EQ_CODE. Only
        ' mappings tied to an existing equipment row are returned, and there are no type or
        ' organisation filters.
        Dim strSQL As String = ""
        Dim dt As New DataTable
        Try
            _sqlCon.ConnectionString = _appSetting.GetConnectionString
            _sqlCon.Open()
            _OleDbCommand.Connection = _sqlCon
            _OleDbCommand.Parameters.Clear()
            strSQL = "SELECT  "
            strSQL = strSQL & " DISTINCT(TVDISPROOMMAPPING.TRN_SLNO), "
            strSQL = strSQL & "  TVPATCALLROOMS.TRC_DISPLAYNAME "
            strSQL = strSQL & "  FROM TVDispRoomMapping, "
            strSQL = strSQL & "  TVPATCallRooms, "
            strSQL = strSQL & "  EQUIPMENTS,multihospital "
            strSQL = strSQL & " WHERE TVDISPROOMMAPPING.TRN_SLNO=TVPATCALLROOMS.TRN_SLNO "
            strSQL = strSQL & " AND TVDISPROOMMAPPING.EQ_CODE   =EQUIPMENTS.EQ_CODE "
            ' TMN_SLNO and the NOT IN list follow the same marker-then-parameter order as the
            ' method above. MH_CODE is again the last marker.
            strSQL = strSQL & " and TVPATCallRooms.MH_CODE=multihospital.mh_code"

            If Not IsNothing(TmnSlNo) And TmnSlNo <> "" Then
                strSQL = strSQL & " and TMN_SLNO=?"
                _OleDbCommand.Parameters.AddWithValue("TMN_SLNO", TmnSlNo)
            End If
            If Not IsNothing(SelRoomCode) And SelRoomCode <> "" Then
                strSQL = strSQL & "  AND TVDispRoomMapping.TRN_SLNO NOT IN (" & AddRoomCodeListParameters(_OleDbCommand, SelRoomCode) & ") "
            End If
            strSQL = strSQL & " and TVDISPROOMMAPPING.MH_CODE=?"
            _OleDbCommand.Parameters.AddWithValue("MH_CODE", If(MhCode, ""))

            _OleDbCommand.CommandText = strSQL
            Using rdr As System.Data.OleDb.OleDbDataReader = _OleDbCommand.ExecuteReader
                dt.Load(rdr)
            End Using
            Return dt
        Catch ex As Exception
            _appSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl() & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try
    End Function
    '-----------------------------------------------------
    ' Purpose: Add one parameter per comma separated room code
    '-----------------------------------------------------
    Private Function AddRoomCodeListParameters(ByVal cmd As System.Data.OleDb.OleDbCommand, ByVal codes As String) As String
        ' Turns a comma-separated list of room codes into one ? per item and adds the matching
        ' parameters to cmd. The caller embeds the returned text inside NOT IN ( ).
        Dim placeholders As New System.Collections.Generic.List(Of String)
        ' Split always yields at least one item. An empty string gives one empty value and one
        ' marker, which is why both callers test for "" first. A Nothing argument would throw at
        ' Split.
        For Each item As String In codes.Split(","c)
            Dim value As String = item.Trim()
            ' Strips one pair of surrounding single quotes and turns doubled quotes back into
            ' single ones. For example, 'O''B' becomes O'B, while 15 stays 15. Every value is
            ' bound as a string.
            If value.Length >= 2 AndAlso value.StartsWith("'") AndAlso value.EndsWith("'") Then
                value = value.Substring(1, value.Length - 2).Replace("''", "'")
            End If
            ' The names TRN_SLNO_0, TRN_SLNO_1 and so on only keep the entries distinct. Binding
            ' follows the order of addition, which matches the order of the markers.
            cmd.Parameters.AddWithValue("TRN_SLNO_" & placeholders.Count.ToString(), value)
            placeholders.Add("?")
        Next
        ' For three codes this returns ?,? and a third ?, joined by commas.
        Return String.Join(",", placeholders.ToArray())
    End Function

    '-----------------------------------------------------
    ' Purpose: Delete the record
    '-----------------------------------------------------

    Public Function DeleteDisplayRoomMapping(ByVal TmnSlNo As String, ByVal MhCode As String, Optional ByVal sUsCode As String = "", Optional ByVal sType As String = "") As Boolean
        ' The connection is opened and the transaction begun before the Try block. A failure there
        ' reaches the caller as an exception, not as a False result.
        Dim objSettings As New AppSettings
        Dim oleDbTran As System.Data.OleDb.OleDbTransaction
        Dim oleDbCn As New System.Data.OleDb.OleDbConnection
        Dim oleDbCmd As New System.Data.OleDb.OleDbCommand
        Dim strSQL As String = ""
        oleDbCn.ConnectionString = objSettings.GetConnectionString()
        oleDbCn.Open()
        oleDbCmd.Connection = oleDbCn
        oleDbTran = oleDbCn.BeginTransaction()
        oleDbCmd.Transaction = oleDbTran
        Try
            ' Removes every room mapping of the TMN_SLNO within the given hospital, not a single
            ' room.
            strSQL = "DELETE FROM TVDispRoomMapping WHERE TMN_SLNO=? and MH_CODE=?"
            oleDbCmd.Parameters.AddWithValue("TMN_SLNO", If(TmnSlNo, ""))
            oleDbCmd.Parameters.AddWithValue("MH_CODE", If(MhCode, ""))
            oleDbCmd.CommandText = strSQL
            oleDbCmd.ExecuteNonQuery()
            ' The same command is reused for the audit insert. Clearing removes the two delete
            ' parameters so that the insert's two markers bind to APC_DOCNO and US_CODE in that
            ' order.
            oleDbCmd.Parameters.Clear()
            ' Audit row: module 'TV', both dates set to database SYSDATE, document number TmnSlNo,
            ' a type chosen from sType, action 'D' and the user code.
            strSQL = " INSERT INTO APPLOG ( "
            strSQL = strSQL & "   APC_MODULE,APD_DATE,"
            strSQL = strSQL & "   APC_DOCNO,APD_DOCDATE,APC_TYPE,"
            strSQL = strSQL & "   APC_ACTION,"
            strSQL = strSQL & "   US_CODE"
            strSQL = strSQL & "   )  "
            strSQL = strSQL & "VALUES ("
            strSQL = strSQL & " 'TV', "
            strSQL = strSQL & " SYSDATE, "
            strSQL = strSQL & " ?, "
            oleDbCmd.Parameters.AddWithValue("APC_DOCNO", If(TmnSlNo, ""))
            strSQL = strSQL & " SYSDATE , "
            ' Any non-Nothing sType enters the Select. An empty or unrecognised value falls to
            ' Case Else, and Nothing takes the Else branch, so both end as 'TV MAPPING'. The match
            ' is case-sensitive: "RAD" gives 'TV RAD EQUIP MAP', but "rad" gives 'TV MAPPING'.
            If sType <> "" Or Not IsNothing(sType) Then
                Select Case sType
                    Case "OP"
                        strSQL = strSQL & " 'TV OP RECP MAP', "
                    Case "RAD"
                        strSQL = strSQL & " 'TV RAD EQUIP MAP', "
                    Case "DOC"
                        strSQL = strSQL & " 'TV DOCTOR ROOM MAPPING', "
                    Case "LAB"
                        strSQL = strSQL & " 'TV LAB ROOM MAPPING', "
                    Case Else
                        strSQL = strSQL & " 'TV MAPPING', "
                End Select
            Else
                strSQL = strSQL & " 'TV MAPPING', "
            End If
            strSQL = strSQL & " 'D', "
            strSQL = strSQL & " ?"
            oleDbCmd.Parameters.AddWithValue("US_CODE", If(sUsCode, ""))
            strSQL = strSQL & " ) "
            oleDbCmd.CommandText = strSQL
            oleDbCmd.ExecuteNonQuery()
            ' Commit happens only after both statements succeed. Any exception before this point
            ' reaches Rollback, so a delete is never kept without its log row.
            oleDbTran.Commit()
            oleDbCn.Close()
            Return True
        Catch ex As Exception
            oleDbTran.Rollback()
            objSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl() & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            oleDbCmd.Dispose()
            oleDbCn.Dispose()
        End Try
    End Function

    '-------------------------------------------------------------------
    ' Purpose: Get Radiology Equipments to Populate
    '-------------------------------------------------------------------

    Public Function GetRadEquipments(ByVal HoCode As String, Optional ByVal SearchVal As String = "", Optional ByVal SelEquipmentCode As String = "") As DataTable
        ' Lists radiology equipment (CATEGORY 'R') of one hospital that is not yet mapped to any
        ' display room, optionally filtered by name. This method uses its own connection and
        ' command, not the shared fields.
        Dim dt As New DataTable
        Dim objSettings As New AppSettings
        Dim oleDbCmd As New System.Data.OleDb.OleDbCommand
        Dim oleDbCon As New System.Data.OleDb.OleDbConnection
        Dim strSQL As String = ""
        Try
            oleDbCon.ConnectionString = objSettings.GetConnectionString()
            oleDbCon.Open()
            oleDbCmd.Connection = oleDbCon
            strSQL = ""
            strSQL = " SELECT EQUIPMENTS.EQ_CODE, EQUIPMENTS.EQ_NAME, EQUIPMENT_TYPES.EQ_TYPE "
            strSQL = strSQL & "  FROM EQUIPMENTS, EQUIPMENT_TYPES,TVDISPROOMMAPPING "
            strSQL = strSQL & " WHERE EQUIPMENT_TYPES.EQ_TYPE_CODE = EQUIPMENTS.EQ_TYPE_CODE "
            strSQL = strSQL & "  AND EQUIPMENT_TYPES.CATEGORY = 'R' "
            strSQL = strSQL & "  AND EQUIPMENTS.EQC_MHCODE = ? "
            oleDbCmd.Parameters.AddWithValue("EQC_MHCODE", If(HoCode, ""))
            strSQL = strSQL & "    AND tvdisproommapping.EQ_CODE(+)=EQUIPMENTS.EQ_CODE"
            ' The search text is placed between wildcards by Oracle concatenation. Only the column
            ' is upper-cased, so a lower-case search value matches nothing. In Oracle, an empty
            ' value leaves '%%', which matches every non-null name.
            strSQL = strSQL & "  AND UPPER (EQ_NAME) LIKE '%' || ? || '%' "
            oleDbCmd.Parameters.AddWithValue("EQ_NAME", If(SearchVal, ""))
            ' IS NOT NULL is required because NOT IN returns no rows at all when its subquery
            ' yields a NULL. Mappings without equipment would otherwise hide every equipment.
            strSQL = strSQL & "   AND EQUIPMENTS.EQ_CODE NOT IN(SELECT TVDISPROOMMAPPING.EQ_CODE FROM TVDISPROOMMAPPING WHERE TVDISPROOMMAPPING.EQ_CODE is not null)"
            strSQL = strSQL & "  ORDER BY EQ_NAME ASC "
            oleDbCmd.CommandText = strSQL
            Using rdr As System.Data.OleDb.OleDbDataReader = oleDbCmd.ExecuteReader
                dt.Load(rdr)
            End Using
            Return dt
        Catch ex As Exception
            objSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl() & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oleDbCmd.Dispose()
            oleDbCon.Dispose()
        End Try
    End Function

    '-----------------------------------------------------
    ' Purpose: Save Room Mapping
    '-----------------------------------------------------

    Public Function SaveRoomMapping(ByVal RoomSlNo As Integer, ByVal DisplaySlNo As Integer) As Boolean
        ' Inserts one display-to-room link. Returns True after commit, or False after rollback and
        ' logging when the insert fails, for example on a database constraint. The connection is
        ' opened before Try, so a failure there throws to the caller.
        Dim objSettings As New AppSettings
        Dim oleDbTran As System.Data.OleDb.OleDbTransaction
        Dim oleDbCn As New System.Data.OleDb.OleDbConnection
        Dim oleDbCmd As New System.Data.OleDb.OleDbCommand
        Dim iSlno As Integer
        Dim strSQL As String = ""
        oleDbCn.ConnectionString = objSettings.GetConnectionString()
        oleDbCn.Open()
        oleDbCmd.Connection = oleDbCn
        oleDbTran = oleDbCn.BeginTransaction()
        oleDbCmd.Transaction = oleDbTran
        iSlno = 0

        Try
            strSQL = "INSERT INTO TVDisplayDeviceRoomMapping(TDN_SLNO , "
            strSQL &= "    TRN_SLNO ) "
            strSQL &= "  VALUES ( "
            ' The numbers are written straight into the SQL instead of using markers. Being
            ' Integers, they appear as plain digits: DisplaySlNo 3 and RoomSlNo 7 give VALUES ( 3,
            ' 7 ).
            strSQL &= " " & DisplaySlNo & ", "
            strSQL &= " " & RoomSlNo & " ) "

            oleDbCmd.CommandText = strSQL
            oleDbCmd.ExecuteNonQuery()
            strSQL = ""
            oleDbTran.Commit()
            oleDbCn.Close()
            Return True
        Catch ex As Exception
            oleDbTran.Rollback()
            objSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl() & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            oleDbCmd.Dispose()
            oleDbCn.Dispose()
        End Try
    End Function
    '-------------------------------------------------------------------
    ' Purpose: Duplicate Checking for the Room Mapping
    '-------------------------------------------------------------------

    Public Function GetRoomDuplicateChecking(ByVal MhCode As String, Optional ByVal DisplaySlNo As String = "") As DataTable
        ' Returns the rooms already linked to display DisplaySlNo, with room name and hospital. A
        ' non-empty table tells the caller the display already has mappings. The query matches
        ' GetManageDisplay.
        Dim strSQL As String = ""
        Dim dt As New DataTable
        Try
            _sqlCon.ConnectionString = _appSetting.GetConnectionString
            _sqlCon.Open()
            _OleDbCommand.Connection = _sqlCon
            _OleDbCommand.Parameters.Clear()
            strSQL = "SELECT TVDisplayDeviceRoomMapping.TDN_SLNO,TVDisplayDeviceRoomMapping.TRN_SLNO, "
            strSQL = strSQL & "  TVPATCALLROOMS.TRC_DISPLAYNAME,multihospital.MHC_DESC, multihospital.MH_CODE"
            strSQL = strSQL & "  FROM TVDisplayDeviceRoomMapping, "
            strSQL = strSQL & "  TVPATCallRooms,multihospital "
            strSQL = strSQL & "  WHERE TVDISPLAYDEVICEROOMMAPPING.TRN_SLNO=TVPATCallRooms.TRN_SLNO "
            strSQL = strSQL & "  AND multihospital.MH_CODE                =TVPATCallRooms.MH_CODE "
            strSQL = strSQL & "  AND TVDISPLAYDEVICEROOMMAPPING.TDN_SLNO  =? "
            ' The display number is the only marker. A Nothing DisplaySlNo is sent as an empty
            ' string.
            _OleDbCommand.Parameters.AddWithValue("TDN_SLNO", If(DisplaySlNo, ""))

            _OleDbCommand.CommandText = strSQL
            Using rdr As System.Data.OleDb.OleDbDataReader = _OleDbCommand.ExecuteReader
                dt.Load(rdr)
            End Using
            Return dt
        Catch ex As Exception
            _appSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl() & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try
    End Function

#End Region

#Region "Manage Display System"

    '-------------------------------------------------------------------
    ' Purpose: Get the Room Mappings of a Display to Populate
    '-------------------------------------------------------------------
    Public Function GetManageDisplay(ByVal MhCode As String, _
                                  Optional ByVal DisplaySlNo As String = "") As DataTable
        ' Lists each room linked to the display DisplaySlNo, with the room's display name and its
        ' hospital code and description taken through TVPATCallRooms.MH_CODE.
        Dim strSQL As String = ""
        Dim dt As New DataTable
        Try
            _sqlCon.ConnectionString = _appSetting.GetConnectionString
            _sqlCon.Open()
            _OleDbCommand.Connection = _sqlCon
            _OleDbCommand.Parameters.Clear()
            strSQL = "SELECT TVDisplayDeviceRoomMapping.TDN_SLNO,TVDisplayDeviceRoomMapping.TRN_SLNO, "
            strSQL = strSQL & "  TVPATCALLROOMS.TRC_DISPLAYNAME,multihospital.MHC_DESC, multihospital.MH_CODE"
            strSQL = strSQL & "  FROM TVDisplayDeviceRoomMapping, "
            strSQL = strSQL & "  TVPATCallRooms,multihospital "
            strSQL = strSQL & "  WHERE TVDISPLAYDEVICEROOMMAPPING.TRN_SLNO=TVPATCallRooms.TRN_SLNO "
            strSQL = strSQL & "  AND multihospital.MH_CODE                =TVPATCallRooms.MH_CODE "
            strSQL = strSQL & "  AND TVDISPLAYDEVICEROOMMAPPING.TDN_SLNO  =? "
            ' The single parameter binds TDN_SLNO. Rows come back in database order because the
            ' query has no ORDER BY.
            _OleDbCommand.Parameters.AddWithValue("TDN_SLNO", If(DisplaySlNo, ""))

            _OleDbCommand.CommandText = strSQL
            Using rdr As System.Data.OleDb.OleDbDataReader = _OleDbCommand.ExecuteReader
                dt.Load(rdr)
            End Using
            Return dt
        Catch ex As Exception
            _appSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl() & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try
    End Function

    '-----------------------------------------------------
    ' Purpose: Delete the record
    '-----------------------------------------------------

    Public Function DeleteManageDispaly(ByVal TrnSlNo As String, ByVal TdnSlno As String, Optional ByVal sUsCode As String = "") As Boolean
        ' Deletes the one link between room TrnSlNo and display TdnSlno, then logs it with the
        ' display number as document and type 'TV DISP SYSTEM', all in one transaction.
        Dim objSettings As New AppSettings
        Dim oleDbTran As System.Data.OleDb.OleDbTransaction
        Dim oleDbCn As New System.Data.OleDb.OleDbConnection
        Dim oleDbCmd As New System.Data.OleDb.OleDbCommand
        Dim strSQL As String = ""
        oleDbCn.ConnectionString = objSettings.GetConnectionString()
        oleDbCn.Open()
        oleDbCmd.Connection = oleDbCn
        oleDbTran = oleDbCn.BeginTransaction()
        oleDbCmd.Transaction = oleDbTran
        Try
            strSQL = "DELETE FROM TVDisplayDeviceRoomMapping WHERE TRN_SLNO=? AND TDN_SLNO=?"
            oleDbCmd.Parameters.AddWithValue("TRN_SLNO", If(TrnSlNo, ""))
            oleDbCmd.Parameters.AddWithValue("TDN_SLNO", If(TdnSlno, ""))
            oleDbCmd.CommandText = strSQL
            oleDbCmd.ExecuteNonQuery()
            ' Cleared so the audit insert's markers bind TdnSlno first and then sUsCode.
            oleDbCmd.Parameters.Clear()
            strSQL = " INSERT INTO APPLOG ( "
            strSQL = strSQL & "   APC_MODULE,APD_DATE,"
            strSQL = strSQL & "   APC_DOCNO,APD_DOCDATE,APC_TYPE,"
            strSQL = strSQL & "   APC_ACTION,"
            strSQL = strSQL & "   US_CODE"
            strSQL = strSQL & "   )  "
            strSQL = strSQL & "VALUES ("
            strSQL = strSQL & " 'TV', "
            strSQL = strSQL & " SYSDATE, "
            strSQL = strSQL & " ?, "
            oleDbCmd.Parameters.AddWithValue("APC_DOCNO", If(TdnSlno, ""))
            strSQL = strSQL & " SYSDATE , "
            strSQL = strSQL & " 'TV DISP SYSTEM', "
            strSQL = strSQL & " 'D', "
            strSQL = strSQL & " ?"
            oleDbCmd.Parameters.AddWithValue("US_CODE", If(sUsCode, ""))
            strSQL = strSQL & " ) "
            oleDbCmd.CommandText = strSQL
            oleDbCmd.ExecuteNonQuery()
            oleDbTran.Commit()
            oleDbCn.Close()
            Return True
        Catch ex As Exception
            oleDbTran.Rollback()
            objSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl() & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            oleDbCmd.Dispose()
            oleDbCn.Dispose()
        End Try
    End Function

    '-------------------------------------------------------------------
    ' Purpose: Load DisplayDevice in the Manage Display System
    '-------------------------------------------------------------------

    Public Function LoadDisplayDevice(Optional ByVal mhcode As String = "") As DataTable
        ' Lists the active display devices of a hospital that the logged-in user's group may see.
        ' The user comes from Session("UserCode"). A HOSPITAL setting decides whether group
        ' membership is checked through userclinics or through USERS.GRP_KEY.
        Dim objSettings As New AppSettings
        Dim oleDbCmd As New System.Data.OleDb.OleDbCommand
        Dim oleDbCon As New System.Data.OleDb.OleDbConnection
        Dim dt As New DataTable
        Dim strQuery As String = ""
        Dim strCentralHospital As String = ""
        Dim CentralHospital As String = ""
        Try
            oleDbCon.ConnectionString = objSettings.GetConnectionString
            oleDbCon.Open()
            oleDbCmd.Connection = oleDbCon

            '-- Get Central Hospital
            strQuery = "SELECT HOC_CENTRALHOSPITAL FROM HOSPITAL"
            oleDbCmd.CommandText = strQuery
            ' ExecuteScalar gives the first column of the first HOSPITAL row. Convert.ToString
            ' turns Nothing or DBNull into "", so any value other than "Y" selects the
            ' USERS.GRP_KEY path.
            Dim CentralHospitalVisibility As Object = Convert.ToString(oleDbCmd.ExecuteScalar)

            strQuery = "SELECT TVDISPLAYDEVICE.TDN_SLNO,TDC_TYPE, "
            strQuery = strQuery & "  TVDISPLAYDEVICE.TDC_DESC, "
            ' DECODE maps each device type code to a label in column Type. A code not listed
            ' yields NULL there, while TDC_TYPE still carries the raw code.
            strQuery = strQuery & "   DECODE(TDC_TYPE,'DRC','DR CONSULTING','RDR','RADIOLOGY ROOM','PDR','PHARMACY DISPENSING','LRD','LAB RESULT DELIVERY','OPR','OP RECEIPTION','PBR','PHARMACY BILLING')Type,"
            strQuery = strQuery & "  TVDISPLAYDEVICE.TDC_SHORTCODE,TVDISPLAYDEVICE.MH_CODE "
            strQuery = strQuery & "FROM TVDISPLAYDEVICE, "
            strQuery = strQuery & "  TVDISPLAYUSERGROUPMAPPING, "
            strQuery = strQuery & "  USER_GROUP, "
            strQuery = strQuery & "  USERS "
            ' The FROM list and the WHERE clause are both switched by the same test, so
            ' userclinics is added only when its join conditions are added too.
            If CentralHospitalVisibility = "Y" Then
                strQuery = strQuery & " ,userclinics  "
            End If
            strQuery = strQuery & "WHERE TVDISPLAYDEVICE.TDC_STATUS        ='Y' "
            strQuery = strQuery & "AND TVDISPLAYUSERGROUPMAPPING.TDN_SLNO  =TVDISPLAYDEVICE.TDN_SLNO "
            strQuery = strQuery & "AND TVDISPLAYUSERGROUPMAPPING.TDC_STATUS='Y' "
            strQuery = strQuery & "AND TVDISPLAYUSERGROUPMAPPING.UG_KEY    =USER_GROUP.GRP_KEY "
            If CentralHospitalVisibility = "Y" Then
                strQuery = strQuery & " And userclinics.grp_key = USER_GROUP.grp_key"
                strQuery = strQuery & " and userclinics.US_CODE= users.US_CODE "
                ' In the clinic path, the first marker is the session's hoCode, bound before
                ' US_CODE and the mhcode argument. A missing session key is sent as an empty
                ' string.
                strQuery = strQuery & " and userclinics.MH_CODE=? "
                oleDbCmd.Parameters.AddWithValue("MH_CODE", If(HttpContext.Current.Session("hoCode"), ""))
            Else
                ' Without central-hospital visibility, the user's own group decides access,
                ' through USERS.GRP_KEY.
                strQuery = strQuery & "AND USER_GROUP.GRP_KEY                  =USERS.GRP_KEY "
            End If
            strQuery = strQuery & "AND USERS.US_CODE                       =? "
            oleDbCmd.Parameters.AddWithValue("US_CODE", If(HttpContext.Current.Session("UserCode"), ""))
            ' Two parameters are named MH_CODE in the clinic path. This is harmless because OleDb
            ' binds by position: session hoCode first, user code second, mhcode third.
            strQuery = strQuery & "AND tvdisplaydevice.MH_CODE                             =? "
            oleDbCmd.Parameters.AddWithValue("MH_CODE", If(mhcode, ""))

            oleDbCmd.CommandText = strQuery
            Using rdr As System.Data.OleDb.OleDbDataReader = oleDbCmd.ExecuteReader
                dt.Load(rdr)
            End Using
            ' The connection is closed before returning, and Finally disposes it again along with
            ' the command.
            oleDbCon.Close()

            Return dt
        Catch ex As Exception
            objSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl() & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oleDbCmd.Dispose()
            oleDbCon.Dispose()
        End Try
    End Function

#End Region

End Class
