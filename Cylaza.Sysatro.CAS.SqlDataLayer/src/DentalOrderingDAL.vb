' Data access for a dental charting model kept in three tables: active types in PRODENTALTYPE
' (each with an image file name), teeth in PRODENTALMAST linked to a type through PDC_CODE, and
' items in PRODENTALDETL linked to a tooth through PD_CODE. A further method removes a patient
' dental order line together with its pending procedure or insurance request rows. Every method
' opens its own connection from AppSettings, except that RemoveDentalOrder can join a caller's
' Oracle connection and transaction. Save methods insert when the DTO key is empty or zero and
' write the generated key back into the DTO. Writes return True only after commit; reads return a
' DataTable, or Nothing after a logged exception.
Imports System.Data
Imports Cylaza.Sysatro.CAS.Core
Imports System.Data.OleDb
Imports System.Data.OracleClient
Partial Public Class DentalOrderingDAL
    ''' <summary>
    ''' Set from AppSettings.GetClinicalUser by GetToothName, GetItemDetailsById and
    ''' GetToothMastCordinates on each call; no other shown method reads or writes it.
    ''' </summary>
    Dim sClinicalUser As String = ""

    ''' <summary>
    ''' Saves one tooth row in PRODENTALMAST. An empty PDCode creates the tooth and assigns its
    ''' code; otherwise the existing row with that PDCode is updated. Returns True once the single
    ''' statement has run and the transaction has committed.
    ''' </summary>
    Public Function InsertDentalOrders(ByVal _DentalOdrDto As DentalOrderingDto) As Boolean
        'intialization of variables and objects
        Dim oleDbCmd As New OleDbCommand
        Dim oleConn As New OleDbConnection
        Dim _oleDbTrans As OleDbTransaction
        Dim CamsSettingsLogs As New AppSettings
        Dim SettingsDAL As New SettingsDAL
        Dim strSql As String = ""
        Dim strGen As String = ""
        Dim strFirLetter As String = ""
        Dim sFirLet As String
        Dim oDs As New DataTable
        Dim sPdCode As String = ""
        ' Description must hold at least one character, because its first character is read here,
        ' outside the Try. An empty or Nothing Description therefore throws to the caller instead
        ' of being logged and returning False.
        sFirLet = _DentalOdrDto.Description(0)
        strFirLetter = sFirLet.ToUpper
        Try
            oleConn.ConnectionString = CamsSettingsLogs.GetConnectionString()
            oleConn.Open()
            oleDbCmd.Connection = oleConn
            ' The lock, the code lookup and the insert or update all run in this one transaction,
            ' so they commit or roll back together.
            _oleDbTrans = oleConn.BeginTransaction
            oleDbCmd.Transaction = _oleDbTrans

            ' VB string equality treats Nothing as "", so a PDCode of Nothing also takes the
            ' insert path.
            If _DentalOdrDto.PDCode = "" Then
                ' The exclusive lock lasts until Commit or Rollback. While it is held, two
                ' concurrent saves cannot both read the same maximum and produce the same new
                ' code.
                oleDbCmd.CommandText = " LOCK TABLE PRODENTALMAST IN EXCLUSIVE MODE"
                oleDbCmd.ExecuteNonQuery()
                ' A new code is the description's first letter plus a three-digit counter, taken
                ' from the highest existing code with that letter. Example: if the highest code
                ' starting with M is M012, SUBSTR gives '012', adding 1 gives 13, and LPAD gives
                ' '013', so the new code is M013.
                strSql = " SELECT LPAD(TO_CHAR(TO_NUMBER(SUBSTR(max(PD_CODE),2,3))+1),3,'0') CODE"
                strSql += " FROM PRODENTALMAST  "
                strSql += " WHERE SUBSTR(PD_CODE,1,1)=?"
                oleDbCmd.CommandText = strSql
                oleDbCmd.Parameters.Clear()
                oleDbCmd.Parameters.AddWithValue("?", strFirLetter)
                ' When no code starts with the letter, MAX returns NULL and so does the whole
                ' expression. ExecuteScalar then yields DBNull, whose ToString is "", so the
                ' counter starts at 001.
                sPdCode = oleDbCmd.ExecuteScalar.ToString
                If sPdCode <> "" Then
                    _DentalOdrDto.PDCode = strFirLetter & sPdCode
                Else
                    _DentalOdrDto.PDCode = strFirLetter & "001"
                End If

                ' PDC_CODE receives RadType, which ties this tooth to a row of PRODENTALTYPE.
                ' GetToothName later filters on this column.
                strSql = " INSERT INTO PRODENTALMAST(PD_CODE,PDC_DESC,PDC_ALIAS,PDC_STATUS,US_CODE,PDD_DATE,PDC_COORDINATE,PDC_CODE) "
                strSql += " VALUES(?,?,?,?,?,SYSDATE,?,?)"
                ' OleDb binds "?" placeholders by position, so these AddWithValue calls must keep
                ' the order of the column list. Any Nothing value is sent as "".
                oleDbCmd.Parameters.Clear()
                oleDbCmd.Parameters.AddWithValue("?", If(_DentalOdrDto.PDCode, ""))
                oleDbCmd.Parameters.AddWithValue("?", If(_DentalOdrDto.Description, ""))
                oleDbCmd.Parameters.AddWithValue("?", If(_DentalOdrDto.Shortname, ""))
                oleDbCmd.Parameters.AddWithValue("?", If(_DentalOdrDto.Status, ""))
                oleDbCmd.Parameters.AddWithValue("?", If(_DentalOdrDto.User, ""))
                oleDbCmd.Parameters.AddWithValue("?", If(_DentalOdrDto.Coords, ""))
                oleDbCmd.Parameters.AddWithValue("?", If(_DentalOdrDto.RadType, ""))
            Else
                ' The update keys on PD_CODE and leaves PDC_CODE unchanged, so an existing tooth
                ' keeps its type even if RadType differs.
                strSql = "  UPDATE PRODENTALMAST SET PDC_DESC=?, PDC_ALIAS=?, PDC_STATUS=?, US_CODE=?, PDD_DATE=SYSDATE, PDC_COORDINATE=? "
                strSql += " WHERE PD_CODE=? "
                oleDbCmd.Parameters.Clear()
                oleDbCmd.Parameters.AddWithValue("?", If(_DentalOdrDto.Description, ""))
                oleDbCmd.Parameters.AddWithValue("?", If(_DentalOdrDto.Shortname, ""))
                oleDbCmd.Parameters.AddWithValue("?", If(_DentalOdrDto.Status, ""))
                oleDbCmd.Parameters.AddWithValue("?", If(_DentalOdrDto.User, ""))
                oleDbCmd.Parameters.AddWithValue("?", If(_DentalOdrDto.Coords, ""))
                oleDbCmd.Parameters.AddWithValue("?", If(_DentalOdrDto.PDCode, ""))
            End If

            ' CommandText is assigned once here for either branch. Until this line, the insert
            ' branch still holds the SELECT text.
            oleDbCmd.CommandText = strSql
            oleDbCmd.ExecuteNonQuery()
            _oleDbTrans.Commit()
            InsertDentalOrders = True
        Catch ex As Exception
            ' The log entry records the class and method names through reflection, the exception
            ' message and the raw URL of the current HTTP request.
            CamsSettingsLogs.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message() & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' The transaction is Nothing when the failure came before BeginTransaction, for
            ' example while opening the connection. In that case there is nothing to roll back.
            If _oleDbTrans IsNot Nothing Then _oleDbTrans.Rollback()
            InsertDentalOrders = False
        Finally
            oleDbCmd.Dispose()
            oleConn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Deletes one PRODENTALDETL item by its serial. An unknown serial deletes nothing and still
    ''' returns True, because the affected-row count is not checked.
    ''' </summary>
    Public Function RemoveDentalItems(ByVal SLNO As Long) As Boolean
        'intialization of variables and objects
        Dim oleDbCmd As New OleDbCommand
        Dim oleConn As New OleDbConnection
        Dim _oleDbTrans As OleDbTransaction
        Dim CamsSettingsLogs As New AppSettings
        Dim SettingsDAL As New SettingsDAL
        Try
            oleConn.ConnectionString = CamsSettingsLogs.GetConnectionString()
            oleConn.Open()
            oleDbCmd.Connection = oleConn
            _oleDbTrans = oleConn.BeginTransaction
            oleDbCmd.Transaction = _oleDbTrans

            Dim query As String = "  DELETE FROM PRODENTALDETL "
            query += " WHERE PD_SLNO=? "
            oleDbCmd.CommandText = query
            ' The serial is bound as text through a positional parameter.
            oleDbCmd.Parameters.AddWithValue("?", CStr(SLNO))
            oleDbCmd.ExecuteNonQuery()
            _oleDbTrans.Commit()
            RemoveDentalItems = True
        Catch ex As Exception
            CamsSettingsLogs.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message() & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            If _oleDbTrans IsNot Nothing Then _oleDbTrans.Rollback()
            RemoveDentalItems = False
        Finally
            oleDbCmd.Dispose()
            oleConn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Removes a patient dental order line and its linked pending request rows. INCSLNO selects the
    ''' insurance tables; otherwise PRSLNO selects the procedure tables. When the caller passes a
    ''' connection and transaction, all work joins them and the caller decides commit or rollback.
    ''' </summary>
    Public Function RemoveDentalOrder(POSLNO As String, PRSLNO As String, Optional INCSLNO As String = "", Optional Qty As Long = 1, Optional PdCode As String = "", Optional ByVal _OleConn As OracleClient.OracleConnection = Nothing, Optional ByVal _oleDbTrans As OracleClient.OracleTransaction = Nothing) As Boolean
        'intialization of variables and objects
        Dim oleDbCmd As New OracleClient.OracleCommand
        Dim CamsSettingsLogs As New AppSettings
        Dim SettingsDAL As New SettingsDAL
        Dim oDs As New DataTable
        ' bCommit is True only when this method began the transaction. Commit, rollback,
        ' connection close and dispose all depend on this flag.
        Dim bCommit As Boolean = False
        Try
            ' A connection created here uses the function connection string, which is separate
            ' from the OleDb string the other methods use.
            If IsNothing(_OleConn) Then
                _OleConn = New OracleClient.OracleConnection
                _OleConn.ConnectionString = CamsSettingsLogs.GetConnectionStringForFunc()
                _OleConn.Open()
            End If
            oleDbCmd.Connection = _OleConn
            ' If a caller supplies a connection but no transaction, bCommit becomes True. The
            ' caller's connection is then closed and disposed at the end of this method.
            If IsNothing(_oleDbTrans) Then
                _oleDbTrans = _OleConn.BeginTransaction
                bCommit = True
            End If
            oleDbCmd.Transaction = _oleDbTrans

            Dim query As String

            ' OracleClient binds named ":NAME" parameters, so each name must match its
            ' placeholder. Parameters are cleared before each statement because the command object
            ' is reused.
            If INCSLNO <> "" Then
                'Insurance procedure
                query = "DELETE FROM insprocreqdetl "
                ' Only insurance detail rows still marked 'N' for this procedure code are removed.
                ' Rows with any other mark stay in place.
                query += " WHERE inc_slno= :INCSLNO AND PD_CODE=:PDCODE AND INS_MARK='N'"
                oleDbCmd.CommandText = query
                oleDbCmd.Parameters.Clear()
                oleDbCmd.Parameters.AddWithValue("INCSLNO", INCSLNO)
                oleDbCmd.Parameters.AddWithValue("PDCODE", If(PdCode, ""))
                oleDbCmd.ExecuteNonQuery()
                ' This re-count covers every remaining detail row of the request, whatever its
                ' mark.
                query = " select inc_slno from insprocreqdetl   "
                query += " WHERE inc_slno= :INCSLNO  "
                oleDbCmd.CommandText = query
                oleDbCmd.Parameters.Clear()
                oleDbCmd.Parameters.AddWithValue("INCSLNO", INCSLNO)
                Using oDr As OracleClient.OracleDataReader = oleDbCmd.ExecuteReader()
                    oDs.Load(oDr)
                End Using
                ' The request header goes only when no detail rows are left. Example: a request
                ' with one 'N' row and one 'Y' row loses the 'N' row, the count is 1, and the
                ' header stays.
                If oDs.Rows.Count = 0 Then
                    query = "DELETE FROM insprocreqmst "
                    query += " WHERE inc_slno= :INCSLNO "
                    oleDbCmd.CommandText = query
                    oleDbCmd.Parameters.Clear()
                    oleDbCmd.Parameters.AddWithValue("INCSLNO", INCSLNO)
                    oleDbCmd.ExecuteNonQuery()
                End If
            Else
                oDs.Reset()
                ' PROCEDURE
                query = "DELETE FROM PATPROCDREQDET "
                ' Same pattern for procedure requests: pending 'N' rows for PRSLNO are deleted
                ' first, then the PATPROCDREQMST header if nothing remains.
                query += " WHERE PR_SLNO= :PRSLNO AND PAC_MARK='N' "
                oleDbCmd.CommandText = query
                oleDbCmd.Parameters.Clear()
                oleDbCmd.Parameters.AddWithValue("PRSLNO", If(PRSLNO, ""))
                oleDbCmd.ExecuteNonQuery()
                query = " select PR_SLNO from PATPROCDREQDET   "
                query += " WHERE PR_SLNO= :PRSLNO  "
                oleDbCmd.CommandText = query
                oleDbCmd.Parameters.Clear()
                oleDbCmd.Parameters.AddWithValue("PRSLNO", If(PRSLNO, ""))
                Using oDr As OracleClient.OracleDataReader = oleDbCmd.ExecuteReader()
                    oDs.Load(oDr)
                End Using
                ' Any surviving detail row, such as one not marked 'N', keeps the procedure
                ' header.
                If oDs.Rows.Count = 0 Then
                    query = "DELETE FROM PATPROCDREQMST "
                    query += " WHERE PR_SLNO= :PRSLNO "
                    oleDbCmd.CommandText = query
                    oleDbCmd.Parameters.Clear()
                    oleDbCmd.Parameters.AddWithValue("PRSLNO", If(PRSLNO, ""))
                    oleDbCmd.ExecuteNonQuery()
                End If
            End If


            ' The order line is deleted in both branches, after the request rows have been
            ' handled.
            query = "  DELETE FROM patdentalorderdetl "
            query += " WHERE PO_SLNO=:POSLNO "
            oleDbCmd.CommandText = query
            oleDbCmd.Parameters.Clear()
            oleDbCmd.Parameters.AddWithValue("POSLNO", If(POSLNO, ""))
            oleDbCmd.ExecuteNonQuery()
            ' Only a transaction owned by this method is committed and its connection closed. A
            ' caller's transaction is left open for the caller.
            If (bCommit) Then
                _oleDbTrans.Commit()
                _OleConn.Close()
            End If

            RemoveDentalOrder = True
        Catch ex As Exception
            CamsSettingsLogs.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message() & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Rollback is also limited to an owned transaction, so a caller's transaction is not
            ' rolled back here. The method returns False either way.
            If (bCommit) Then _oleDbTrans.Rollback()
            RemoveDentalOrder = False
        Finally
            oleDbCmd.Dispose()
            ' Only a connection this method is responsible for is disposed.
            If (bCommit) Then
                _OleConn.Dispose()
            End If
        End Try
    End Function


    ''' <summary>
    ''' Saves one item row in PRODENTALDETL. A ToothSlno of 0 inserts a new item with the next
    ''' serial; any other value updates the item with that serial. Returns True after commit.
    ''' </summary>
    Public Function InsertDentalItems(ByVal _DentalOdrDto As DentalOrderingDto) As Boolean
        'intialization of variables and objects
        Dim oleDbCmd As New OleDbCommand
        Dim oleConn As New OleDbConnection
        Dim _oleDbTrans As OleDbTransaction
        Dim CamsSettingsLogs As New AppSettings
        Dim SettingsDAL As New SettingsDAL
        Dim strSql As String = ""
        Dim strGen As String = ""
        Dim oDs As New DataTable
        Dim sSlNo As String = ""
        Try
            oleConn.ConnectionString = CamsSettingsLogs.GetConnectionString()
            oleConn.Open()
            oleDbCmd.Connection = oleConn
            _oleDbTrans = oleConn.BeginTransaction
            oleDbCmd.Transaction = _oleDbTrans

            If _DentalOdrDto.ToothSlno = 0 Then
                ' The next serial is the highest serial in the whole table plus one, starting
                ' at 1 for an empty table. For example, a highest serial of 41 gives 42.
                ' The table is locked until commit so that concurrent saves take serials in turn.
                oleDbCmd.CommandText = " LOCK TABLE PRODENTALDETL IN EXCLUSIVE MODE"
                oleDbCmd.ExecuteNonQuery()
                strSql = " SELECT nvl(max(PD_SLNO),0)+1 SLNO"
                strSql += " FROM PRODENTALDETL  "
                oleDbCmd.CommandText = strSql
                sSlNo = oleDbCmd.ExecuteScalar.ToString
                ' Val of the scalar's text can't be empty here, because nvl always turns an empty
                ' table into 0+1. The new serial is written back into the DTO so the caller can
                ' see it.
                _DentalOdrDto.ToothSlno = CLng(Val(sSlNo))
                ' PD_CODE links the item to its tooth in PRODENTALMAST. The parameter order below
                ' must match this column list.
                strSql = " INSERT INTO PRODENTALDETL(PD_SLNO,PD_CODE,PDC_DESC,PDC_ALIAS,PDC_STATUS,US_CODE,PDD_DATE,PDC_COORDINATE) "
                strSql += " VALUES(?,?,?,?,?,?,SYSDATE,?)"
                oleDbCmd.Parameters.Clear()
                oleDbCmd.Parameters.AddWithValue("?", CStr(_DentalOdrDto.ToothSlno))
                oleDbCmd.Parameters.AddWithValue("?", If(_DentalOdrDto.PDCode, ""))
                oleDbCmd.Parameters.AddWithValue("?", If(_DentalOdrDto.ItemDesc, ""))
                oleDbCmd.Parameters.AddWithValue("?", If(_DentalOdrDto.ItemAlias, ""))
                oleDbCmd.Parameters.AddWithValue("?", If(_DentalOdrDto.ItemStatus, ""))
                oleDbCmd.Parameters.AddWithValue("?", If(_DentalOdrDto.User, ""))
                oleDbCmd.Parameters.AddWithValue("?", If(_DentalOdrDto.ItemCoords, ""))
            Else
                ' The update keys on PD_SLNO and leaves PD_CODE as it is, so an item never moves
                ' to another tooth through this path.
                strSql = "  UPDATE PRODENTALDETL SET PDC_DESC=?, PDC_ALIAS=?, PDC_STATUS=?, US_CODE=?, PDD_DATE=SYSDATE, PDC_COORDINATE=? "
                strSql += " WHERE PD_SLNO=? "
                oleDbCmd.Parameters.Clear()
                oleDbCmd.Parameters.AddWithValue("?", If(_DentalOdrDto.ItemDesc, ""))
                oleDbCmd.Parameters.AddWithValue("?", If(_DentalOdrDto.ItemAlias, ""))
                oleDbCmd.Parameters.AddWithValue("?", If(_DentalOdrDto.ItemStatus, ""))
                oleDbCmd.Parameters.AddWithValue("?", If(_DentalOdrDto.User, ""))
                oleDbCmd.Parameters.AddWithValue("?", If(_DentalOdrDto.ItemCoords, ""))
                oleDbCmd.Parameters.AddWithValue("?", CStr(_DentalOdrDto.ToothSlno))

            End If

            ' CommandText is set here for both branches. In the insert branch it still held the
            ' SELECT until now.
            oleDbCmd.CommandText = strSql
            oleDbCmd.ExecuteNonQuery()
            _oleDbTrans.Commit()
            InsertDentalItems = True
        Catch ex As Exception
            CamsSettingsLogs.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message() & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            If _oleDbTrans IsNot Nothing Then _oleDbTrans.Rollback()
            InsertDentalItems = False
        Finally
            oleDbCmd.Dispose()
            oleConn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Stores FileName as the image name of the PRODENTALTYPE row whose code equals RadType. A code
    ''' that matches no row still commits and returns True.
    ''' </summary>
    Public Function UploadDentalImage(ByVal _DentalOdrDto As DentalOrderingDto) As Boolean
        'intialization of variables and objects
        Dim CamsSettingsLogs As New AppSettings
        Dim oleConn As New OleDb.OleDbConnection
        Dim oleDbCmd As New OleDb.OleDbCommand
        Dim _oleDbTrans As OleDb.OleDbTransaction
        Dim oDs As New DataTable
        Dim strSql As String = ""
        Try
            oleConn.ConnectionString = CamsSettingsLogs.GetConnectionString()
            oleConn.Open()
            oleDbCmd.Connection = oleConn
            _oleDbTrans = oleConn.BeginTransaction()
            oleDbCmd.Transaction = _oleDbTrans

            ' The parameters follow the placeholder order: image name first, then type code.
            strSql = " update prodentaltype set PDC_IMAGENAME=? where pdc_code=?"
            oleDbCmd.CommandText = strSql
            oleDbCmd.Parameters.AddWithValue("?", If(_DentalOdrDto.FileName, ""))
            oleDbCmd.Parameters.AddWithValue("?", If(_DentalOdrDto.RadType, ""))
            oleDbCmd.ExecuteNonQuery()
            _oleDbTrans.Commit()
            UploadDentalImage = True
        Catch ex As Exception
            CamsSettingsLogs.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message() & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            If _oleDbTrans IsNot Nothing Then _oleDbTrans.Rollback()
            UploadDentalImage = False
        Finally
            oleDbCmd.Dispose()
            oleConn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the code, image name and description of the type with this code. The table has no
    ''' rows when the code is unknown or the type is not active ('Y').
    ''' </summary>
    Public Function GetDentalFileName(ByVal PdCode As String) As DataTable
        'intialization of variables and objects
        Dim CamsSettingsLogs As New AppSettings
        Dim oleConn As New OleDb.OleDbConnection
        Dim oleDbCmd As New OleDb.OleDbCommand
        Dim oDs As New DataTable
        Dim strSql As String = ""
        Dim sDocGrp As String = ""
        Try
            oleConn.ConnectionString = CamsSettingsLogs.GetConnectionString()
            oleConn.Open()
            oleDbCmd.Connection = oleConn

            strSql = " select PDC_CODE,PDC_IMAGENAME,PDC_DESC from prodentaltype   "
            strSql += " WHERE PDC_CODE =? and PDC_STATUS= 'Y'  "

            oleDbCmd.CommandText = strSql
            oleDbCmd.Parameters.AddWithValue("?", If(PdCode, ""))
            Using oDr As OleDb.OleDbDataReader = oleDbCmd.ExecuteReader()
                oDs.Load(oDr)
            End Using
            oleConn.Close()
            GetDentalFileName = oDs

        Catch ex As Exception
            CamsSettingsLogs.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message() & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Callers must tell apart Nothing (an error, already logged) from an empty table (no
            ' match).
            GetDentalFileName = Nothing
        Finally
            oleDbCmd.Dispose()
            oleConn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Lists the code and description of every active type. No ORDER BY is given, so the row order
    ''' is not defined.
    ''' </summary>
    Public Function GetDentalTypes() As DataTable
        'intialization of variables and objects
        Dim CamsSettingsLogs As New AppSettings
        Dim oleConn As New OleDb.OleDbConnection
        Dim oleDbCmd As New OleDb.OleDbCommand
        Dim oDs As New DataTable
        Dim strSql As String = ""
        Dim sDocGrp As String = ""
        Try
            oleConn.ConnectionString = CamsSettingsLogs.GetConnectionString()
            oleConn.Open()
            oleDbCmd.Connection = oleConn
            strSql = " SELECT PDC_CODE,PDC_DESC FROM PRODENTALTYPE   "
            strSql += " WHERE PDC_STATUS='Y'  "

            oleDbCmd.CommandText = strSql
            Using oDr As OleDb.OleDbDataReader = oleDbCmd.ExecuteReader()
                oDs.Load(oDr)
            End Using
            oleConn.Close()

            GetDentalTypes = oDs

        Catch ex As Exception
            CamsSettingsLogs.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message() & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            GetDentalTypes = Nothing
        Finally
            oleDbCmd.Dispose()
            oleConn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Lists teeth belonging to a type code, sorted by PDN_ORDER and then alias. With all = "N",
    ''' the default, only active teeth whose description contains sWord are returned. Any other
    ''' value returns every tooth of the type whatever its status.
    ''' </summary>
    Public Function GetToothName(ByVal pdcCode As String, Optional ByVal sWord As String = "", Optional ByVal all As String = "N") As DataTable
        'intialization of variables and objects
        Dim CamsSettingsLogs As New AppSettings
        Dim oleConn As New OleDb.OleDbConnection
        Dim oleDbCmd As New OleDb.OleDbCommand
        Dim oDs As New DataTable
        Dim strSql As String = ""
        Dim sDocGrp As String = ""
        Try
            oleConn.ConnectionString = CamsSettingsLogs.GetConnectionString()
            oleConn.Open()
            ' The clinical user is refreshed from AppSettings on every call, before the query
            ' runs.
            sClinicalUser = CamsSettingsLogs.GetClinicalUser
            oleDbCmd.Connection = oleConn

            strSql = " SELECT PDC_DESC,PD_CODE,PDC_ALIAS,PDC_STATUS FROM PRODENTALMAST "
            ' The parameters are added in the same order as the two "?" placeholders appended in
            ' this branch.
            If all = "N" Then
                strSql += " WHERE PDC_STATUS='Y' "
                strSql += " AND PDC_CODE=?"
                strSql += " AND UPPER(PDC_DESC) like '%' || ? || '%' "
                oleDbCmd.Parameters.AddWithValue("?", If(pdcCode, ""))
                ' The match ignores case because both sides are uppercased. An empty sWord leaves
                ' the pattern '%%', which matches every non-null description. sWord must not be
                ' Nothing, because it is trimmed here.
                oleDbCmd.Parameters.AddWithValue("?", sWord.Trim.ToUpper)
            Else
                ' This branch has one placeholder, so only one parameter is bound.
                strSql += " Where PDC_CODE=?"
                oleDbCmd.Parameters.AddWithValue("?", If(pdcCode, ""))
            End If

            ' The ORDER BY is appended after either WHERE clause, so both modes return rows in the
            ' same order.
            strSql += " ORDER BY PRODENTALMAST.PDN_ORDER ASC,PRODENTALMAST.PDC_ALIAS ASC "

            oleDbCmd.CommandText = strSql
            Using oDr As OleDb.OleDbDataReader = oleDbCmd.ExecuteReader()
                oDs.Load(oDr)
            End Using
            oleConn.Close()
            GetToothName = oDs


        Catch ex As Exception
            CamsSettingsLogs.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message() & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            GetToothName = Nothing
        Finally
            oleDbCmd.Dispose()
            oleConn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns every item of one tooth, active or not. The columns are renamed ITEM, ITEMALIAS,
    ''' STATUS and COORDS for the caller. No ORDER BY is given.
    ''' </summary>
    Public Function GetItemDetailsById(ByVal ToothID As String) As DataTable
        'intialization of variables and objects
        Dim CamsSettingsLogs As New AppSettings
        Dim oleConn As New OleDb.OleDbConnection
        Dim oleDbCmd As New OleDb.OleDbCommand
        Dim oDs As New DataTable
        Dim strSql As String = ""
        Dim sDocGrp As String = ""
        Try
            oleConn.ConnectionString = CamsSettingsLogs.GetConnectionString()
            oleConn.Open()
            sClinicalUser = CamsSettingsLogs.GetClinicalUser
            oleDbCmd.Connection = oleConn

            ' PD_SLNO is returned so callers can pass it back to InsertDentalItems or
            ' RemoveDentalItems.
            strSql = " SELECT PD_SLNO,PD_CODE,PDC_DESC ITEM,PDC_ALIAS ITEMALIAS,PDC_STATUS STATUS,PDC_COORDINATE COORDS  "
            strSql += " FROM PRODENTALDETL"
            strSql += " WHERE PD_CODE=? "
            oleDbCmd.CommandText = strSql
            oleDbCmd.Parameters.AddWithValue("?", If(ToothID, ""))
            Using oDr As OleDb.OleDbDataReader = oleDbCmd.ExecuteReader()
                oDs.Load(oDr)
            End Using
            oleConn.Close()
            GetItemDetailsById = oDs

        Catch ex As Exception
            CamsSettingsLogs.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message() & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            GetItemDetailsById = Nothing
        Finally
            oleDbCmd.Dispose()
            oleConn.Dispose()
        End Try
    End Function


    ''' <summary>
    ''' Returns the description, alias and coordinates of one tooth, only while its status is 'Y'.
    ''' An inactive or unknown code gives an empty table.
    ''' </summary>
    Public Function GetToothMastCordinates(ByVal ToothID As String) As DataTable
        'intialization of variables and objects
        Dim CamsSettingsLogs As New AppSettings
        Dim oleConn As New OleDb.OleDbConnection
        Dim oleDbCmd As New OleDb.OleDbCommand
        Dim oDs As New DataTable
        Dim strSql As String = ""
        Dim sDocGrp As String = ""
        Try
            oleConn.ConnectionString = CamsSettingsLogs.GetConnectionString()
            oleConn.Open()
            sClinicalUser = CamsSettingsLogs.GetClinicalUser
            oleDbCmd.Connection = oleConn

            ' The coordinates column is renamed COORDSMST, so it can't be confused with the
            ' item-level COORDS from GetItemDetailsById.
            strSql = " select pdc_desc,pdc_alias,pdc_coordinate COORDSMST  "
            strSql += " from  PRODENTALMAST "
            strSql += " WHERE PD_CODE=? and PDC_STATUS='Y' "
            oleDbCmd.CommandText = strSql
            oleDbCmd.Parameters.AddWithValue("?", If(ToothID, ""))
            Using oDr As OleDb.OleDbDataReader = oleDbCmd.ExecuteReader()
                oDs.Load(oDr)
            End Using
            oleConn.Close()
            GetToothMastCordinates = oDs

        Catch ex As Exception
            CamsSettingsLogs.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message() & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            GetToothMastCordinates = Nothing
        Finally
            oleDbCmd.Dispose()
            oleConn.Dispose()
        End Try
    End Function


End Class
