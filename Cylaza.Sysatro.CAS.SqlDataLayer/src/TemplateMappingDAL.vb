' Reads and writes the DRTEMPLATES rows that map a DO_CODE to single templates or template groups,
' against an Oracle database reached over OLE DB (nvl, sysdate, LISTAGG and LOCK TABLE are Oracle
' SQL). Each public method opens its own connection from AppSettings and builds SQL with
' positional "?" placeholders. It adds parameters in the same order the placeholders appear, and
' disposes the command and connection in Finally. On any exception, a method logs through
' SaveTextToFile and returns False or Nothing instead of throwing, so callers must check the
' result. Save is the only writer: in one transaction it clears earlier mappings, then inserts the
' selected rows numbered from the table's highest DTN_SLNO. Save and every error path read
' HttpContext.Current, so these methods expect to run inside a web request with a session.
Imports System.Data.SqlTypes
Imports System.IO
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports System.Web
Imports Cylaza.Sysatro.CAS.Core
Public Class TemplateMappingDAL

    ''' <summary>
    ''' OLE DB binds parameters by position, so the "?" name is ignored and the order of
    ''' AddParameter calls must match the order of the placeholders in the SQL. A Nothing value is
    ''' sent as an empty string rather than as Nothing.
    ''' </summary>
    Private Shared Sub AddParameter(command As OleDbCommand, value As Object)
        command.Parameters.AddWithValue("?", If(value Is Nothing, CObj(""), value))
    End Sub

    ''' <summary>
    ''' Returns True after commit and False after rollback. As side effects it sets DTN_SLNO on each
    ''' row it inserts and leaves _mapdto.SLNO at the last number assigned, or at the starting max
    ''' when nothing is inserted.
    ''' </summary>
    Public Function Save(_templateMap As List(Of TemplateListDto), _mapdto As TemplateMapingDto, callfrom As String) As Boolean
        Dim oAppSettings As New AppSettings
        Dim objOleDbConnection As New OleDbConnection()
        Dim objOleDbCommand As New OleDbCommand()
        ' This is left unassigned until BeginTransaction. If Open or BeginTransaction throws, it
        ' is still Nothing and the Catch skips Rollback.
        Dim objOleDbTransaction As OleDbTransaction
        Dim StrSQL As String = ""
        Dim slno As Integer
        Try
            objOleDbConnection.ConnectionString = oAppSettings.GetConnectionString()
            objOleDbConnection.Open()
            objOleDbCommand.Connection = objOleDbConnection
            objOleDbTransaction = objOleDbConnection.BeginTransaction()
            objOleDbCommand.Transaction = objOleDbTransaction
            ' The table is locked for the rest of this transaction, so only one save at a time
            ' reads the highest DTN_SLNO and numbers its rows from it.
            objOleDbCommand.CommandText = "LOCK TABLE DRTEMPLATES IN EXCLUSIVE MODE"
            objOleDbCommand.ExecuteNonQuery()
            ' With callfrom "COPY" the existing rows are kept. The duplicate check below then adds
            ' only the rows that are missing.
            If callfrom <> "COPY" Then
                StrSQL = "Delete from DRTEMPLATES where DO_CODE=? AND TTN_CODE= ?"
                ' Mode "G" deletes this DO_CODE's group rows for the type (TMN_SLNO null). Any
                ' other mode deletes its single-template rows (TGN_SLNO null).
                If _mapdto.mode = "G" Then
                    StrSQL = StrSQL + " AND TMN_SLNO is null "
                Else
                    StrSQL = StrSQL + " AND TGN_SLNO is null "
                End If
                objOleDbCommand.CommandText = StrSQL
                objOleDbCommand.Parameters.Clear()
                AddParameter(objOleDbCommand, _mapdto.Do_Code)
                AddParameter(objOleDbCommand, _mapdto.TTN_CODE)
                objOleDbCommand.ExecuteNonQuery()
            End If

            ' This reads the current highest DTN_SLNO inside the transaction, or 0 when the table
            ' is empty. Each inserted row takes the next number. If the max is 41 and three new
            ' rows are inserted, they get 42, 43 and 44.
            objOleDbCommand.Parameters.Clear()
            objOleDbCommand.CommandText = "Select nvl(max(DTN_SLNO),0) from DRTEMPLATES"
            slno = CInt(objOleDbCommand.ExecuteScalar())
            ' _mapdto.SLNO serves as the running counter for the loop. Each insert advances it by
            ' one.
            _mapdto.SLNO = slno
            For Each row In _templateMap
                ' Only rows marked SelectedFav "Y" are checked and inserted. All other rows are
                ' skipped.
                If row.SelectedFav = "Y" Then
                    Dim respcount As Integer
                    objOleDbCommand.Parameters.Clear()
                    ' Counts existing rows with the same DO_CODE, group, template, type and
                    ' session HoCode. An empty TGN_CODE or TMN_SLNO is matched with IS NULL and
                    ' binds no parameter, so the parameter list grows in step with the
                    ' placeholders actually appended.
                    StrSQL = "select count(*) from DRTEMPLATES where DO_CODE=? and "
                    AddParameter(objOleDbCommand, _mapdto.Do_Code)
                    If row.TGN_CODE <> "" Then
                        StrSQL = StrSQL + " TGN_SLNO=? "
                        AddParameter(objOleDbCommand, CStr(row.TGN_CODE))
                    Else
                        StrSQL = StrSQL + " TGN_SLNO is null "
                    End If
                    If row.TMN_SLNO <> "" Then
                        StrSQL = StrSQL + "and TMN_SLNO=?"
                        AddParameter(objOleDbCommand, CStr(row.TMN_SLNO))
                    Else
                        StrSQL = StrSQL + "and TMN_SLNO is null"
                    End If

                    StrSQL = StrSQL + " and TTN_CODE=? and MH_CODE=?"
                    AddParameter(objOleDbCommand, _mapdto.TTN_CODE)
                    AddParameter(objOleDbCommand, HttpContext.Current.Session("HoCode"))
                    objOleDbCommand.CommandText = StrSQL
                    ' ExecuteScalar returns an Object, which is converted implicitly to Integer
                    ' here.
                    respcount = objOleDbCommand.ExecuteScalar()
                    ' A row is inserted only when no identical mapping exists, so saving the same
                    ' selection twice adds nothing. For example, with max 41 and two selected rows
                    ' where the first already exists, only the second is inserted, and it takes
                    ' DTN_SLNO 42.
                    If respcount = 0 Then
                        row.DTN_SLNO = _mapdto.SLNO + 1
                        _mapdto.SLNO = row.DTN_SLNO
                        StrSQL = " INSERT INTO DRTEMPLATES "
                        StrSQL = StrSQL + "( DTN_SLNO,DO_CODE,TGN_SLNO,TMN_SLNO,TTN_CODE,MH_CODE,DTD_EDTDATE,US_CODE)"
                        StrSQL = StrSQL + " VALUES(?,?,?,?,?"
                        StrSQL = StrSQL + ",?,sysdate,?) "
                        objOleDbCommand.CommandText = StrSQL
                        ' The count query's parameters are cleared first. The seven values are
                        ' then added in the order of the column list, with DTN_SLNO passed as a
                        ' string and DTD_EDTDATE filled by sysdate in the SQL.
                        objOleDbCommand.Parameters.Clear()
                        AddParameter(objOleDbCommand, CStr(row.DTN_SLNO))
                        AddParameter(objOleDbCommand, _mapdto.Do_Code)
                        AddParameter(objOleDbCommand, row.TGN_CODE)
                        AddParameter(objOleDbCommand, row.TMN_SLNO)
                        AddParameter(objOleDbCommand, _mapdto.TTN_CODE)
                        AddParameter(objOleDbCommand, HttpContext.Current.Session("HoCode"))
                        AddParameter(objOleDbCommand, _mapdto.US_Code)
                        objOleDbCommand.ExecuteNonQuery()

                    End If

                End If
            Next
            ' Committing ends the transaction and releases the table lock taken at the start. The
            ' Finally block still disposes the closed connection.
            objOleDbTransaction.Commit()
            objOleDbConnection.Close()
            Return True
        Catch ex As Exception
            ' Rollback undoes both the delete and any inserts, so a failure part way through
            ' leaves the table as it was before the call.
            If objOleDbTransaction IsNot Nothing Then objOleDbTransaction.Rollback()
            oAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False

        Finally

            objOleDbCommand.Dispose()
            objOleDbConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns the TEMPLATETYPE rows for module _from. Type "G" keeps only types with TTC_GROUPREQD
    ''' 'Y', and a non-empty sFilter adds a substring match on TTC_DESC. Returns Nothing on error.
    ''' </summary>
    Public Function Get_templatetypes(_from As String, type As String, Optional sFilter As String = "") As DataTable
        Dim objOleDbCommand As New OleDbCommand()
        Dim ObjOleDbConnection As New OleDbConnection()
        Dim oAppSettings As New AppSettings
        Dim objDataReader As OleDbDataReader
        Dim StrSQL As String = ""
        Dim _templateMap As New DataTable
        Try

            ObjOleDbConnection.ConnectionString = oAppSettings.GetConnectionString()
            ObjOleDbConnection.Open()
            objOleDbCommand.Connection = ObjOleDbConnection

            StrSQL = " select * from TEMPLATETYPE where TTC_MODULE=? "
            AddParameter(objOleDbCommand, _from)
            If type = "G" Then
                StrSQL = StrSQL + "and TTC_GROUPREQD ='Y'"
            End If
            If sFilter <> "" Then
                StrSQL = StrSQL + "and TTC_DESC like ?"
                ' The filter is wrapped in wildcards, so "lab" matches any description containing
                ' "lab".
                AddParameter(objOleDbCommand, "%" + sFilter + "%")
            End If
            objOleDbCommand.CommandText = StrSQL
            Using drr = objOleDbCommand.ExecuteReader
                _templateMap.Load(drr)
            End Using
            Return _templateMap
        Catch ex As Exception
            oAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            objOleDbCommand.Dispose()
            ObjOleDbConnection.Dispose()
        End Try

    End Function
    ''' <summary>
    ''' Lists the candidates for mapping under the type whose TTC_UNIQUEID equals temptype. Type "S"
    ''' lists single templates and type "G" lists groups. Returns Nothing on error.
    ''' </summary>
    Public Function Get_templatetforMapping(temptype As String, type As String, docode As String) As DataTable
        Dim objOleDbCommand As New OleDbCommand()
        Dim ObjOleDbConnection As New OleDbConnection()
        Dim oAppSettings As New AppSettings
        Dim objDataReader As OleDbDataReader
        Dim StrSQL As String = ""
        Dim _templateMap As New DataTable
        Try

            ObjOleDbConnection.ConnectionString = oAppSettings.GetConnectionString()
            ObjOleDbConnection.Open()
            objOleDbCommand.Connection = ObjOleDbConnection
            ' Only active templates are listed: nvl treats a null TMC_STATUS as 'N'. SLNO is a row
            ' number ordered by description. MARK counts the DRTEMPLATES rows for docode that hold
            ' this template, so a nonzero MARK means it is already mapped.
            If type = "S" Then
                StrSQL = "Select * from (Select ROW_NUMBER() OVER (ORDER BY TMC_DESC) SLNO , TMN_SLNO TEMPLATENO,TTN_CODE TYPECODE,"
                StrSQL = StrSQL + " TMC_DESC  DESCRIPTION,TTC_DESC TYPEDESRIPTION,(select count(*) from DRTEMPLATES where DO_CODE=? and TMN_SLNO=TEMPLATEMAST.TMN_SLNO) MARK"
                StrSQL = StrSQL + "  from TEMPLATEMAST,TEMPLATETYPE where "
                StrSQL = StrSQL + " TEMPLATEMAST.TMC_TYPE=TEMPLATETYPE.TTC_UNIQUEID and nvl(TEMPLATEMAST.TMC_STATUS,'N')='Y'  "
                StrSQL = StrSQL + " and  TTC_UNIQUEID=? order by DESCRIPTION,TYPEDESRIPTION)"
                ' docode is bound first because the MARK subquery's placeholder comes before the
                ' TTC_UNIQUEID placeholder in the SQL.
                AddParameter(objOleDbCommand, docode)
                AddParameter(objOleDbCommand, temptype)
            ElseIf type = "G" Then
                StrSQL = "Select TGN_SLNO TEMPLATENO,TEMPLATETYPE.TTN_CODE TYPECODE,TGC_DESC  DESCRIPTION,TTC_DESC TYPEDESRIPTION,(select count(*) from DRTEMPLATES "
                StrSQL = StrSQL + " where DO_CODE=? and TGN_SLNO=TEMPLATEGROUPMAST.TGN_SLNO) MARK "
                StrSQL = StrSQL + " from  TEMPLATEGROUPMAST,TEMPLATETYPE where TEMPLATEGROUPMAST.TTN_CODE=TEMPLATETYPE.TTN_CODE  "
                StrSQL = StrSQL + " and  TTC_UNIQUEID=? order by DESCRIPTION,TYPEDESRIPTION"
                AddParameter(objOleDbCommand, docode)
                AddParameter(objOleDbCommand, temptype)
            End If
            objOleDbCommand.CommandText = StrSQL
            Using drr = objOleDbCommand.ExecuteReader
                _templateMap.Load(drr)
            End Using
            Return _templateMap
        Catch ex As Exception
            oAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            objOleDbCommand.Dispose()
            ObjOleDbConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns the current highest DTN_SLNO as a string, or "0" when the table is empty, and
    ''' Nothing on error. Save does not use this value: it reads the max again under its own table
    ''' lock.
    ''' </summary>
    Public Function GetSLNO() As String
        Dim objOleDbCommand As New OleDbCommand()
        Dim objOleDbConnection As New OleDbConnection()
        Dim objReader As OleDbDataReader
        Dim oPIoptionDataDto As New PIoptionDataDto()
        Dim query As String
        Dim intResult As Integer = 0
        Dim oAppSettings As New AppSettings
        Dim strSuccessCode As String
        Dim GetSql As String = ""
        Dim strUser As String = ""
        Try
            strUser = oAppSettings.GetClinicalUser()
            objOleDbConnection.ConnectionString = oAppSettings.GetConnectionString()
            objOleDbConnection.Open()
            objOleDbCommand.Connection = objOleDbConnection
            GetSql = "Select nvl(max(DTN_SLNO),0) from DRTEMPLATES"

            objOleDbCommand.CommandText = GetSql
            ' The scalar is converted implicitly to Integer, then to String on the next line.
            intResult = objOleDbCommand.ExecuteScalar()
            strSuccessCode = intResult
            Return strSuccessCode
        Catch ex As Exception
            oAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            objOleDbCommand.Dispose()
            objOleDbConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns every column of every DRTEMPLATES row for docode, or Nothing on error.
    ''' </summary>
    Public Function GetDocMapforCopy(docode As String) As DataTable
        Dim objOleDbCommand As New OleDbCommand()
        Dim ObjOleDbConnection As New OleDbConnection()
        Dim oAppSettings As New AppSettings
        Dim objDataReader As OleDbDataReader
        Dim StrSQL As String = ""
        Dim _templateMap As New DataTable
        Try

            ObjOleDbConnection.ConnectionString = oAppSettings.GetConnectionString()
            ObjOleDbConnection.Open()
            objOleDbCommand.Connection = ObjOleDbConnection

            StrSQL = " select * from DRTEMPLATES where DO_CODE=?"
            AddParameter(objOleDbCommand, docode)
            objOleDbCommand.CommandText = StrSQL
            Using drr = objOleDbCommand.ExecuteReader
                _templateMap.Load(drr)
            End Using
            Return _templateMap
        Catch ex As Exception
            oAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            objOleDbCommand.Dispose()
            ObjOleDbConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns one docode's mappings of one type as a single table. Single templates come first
    ''' with TTYPE 'S', an empty GROUPID and FULLDESC equal to their own description. Groups follow
    ''' with TTYPE 'G', GROUPID holding the group number as text, and FULLDESC holding the names of
    ''' their member templates.
    ''' </summary>
    Public Function LoadTemplate(type As String, docode As String) As DataTable
        Dim oAppSettings As New AppSettings
        Dim objOleDbCommand As New OleDbCommand()
        Dim ObjOleDbConnection As New OleDbConnection()
        Dim objDataReader As OleDbDataReader
        Dim StrSQL As String = ""
        Dim _enlistmentDataList As New DataTable
        Try
            Dim strDBVersion As String
            Dim strUser As String = ""
            strDBVersion = oAppSettings.GetOracleVersion()

            strUser = oAppSettings.GetClinicalUser()
            ObjOleDbConnection.ConnectionString = oAppSettings.GetConnectionString()
            ObjOleDbConnection.Open()
            objOleDbCommand.Connection = ObjOleDbConnection

            ' The same type value is compared to TEMPLATEMAST.TMC_TYPE in this branch and to
            ' TEMPLATETYPE.TTC_UNIQUEID in the group branch. Both pairs of parameters are bound
            ' type first, then docode, matching the placeholder order.
            StrSQL = "         select TMC_DESC DESCRIPTION,TMC_STATUS,'' GROUPID,'S' TTYPE,TMC_DESC FULLDESC  from TEMPLATEMAST,DRTEMPLATES where"
            StrSQL = StrSQL & "   TEMPLATEMAST.TMN_SLNO=DRTEMPLATES.TMN_SLNO and TEMPLATEMAST.TMC_TYPE=? and TMC_STATUS='Y' and DO_CODE=?"
            AddParameter(objOleDbCommand, type)
            AddParameter(objOleDbCommand, docode)

            ' UNION ALL keeps duplicate rows, and no ORDER BY is applied, so the row order is
            ' whatever the database returns.
            StrSQL = StrSQL + "         union all"

            StrSQL = StrSQL + "             select A.TGC_DESC DESCRIPTION,'' TMC_STATUS,to_char(A.TGN_SLNO)  GROUPID,'G' TTYPE,"

            ' For Oracle version "10" the member names are joined with wm_concat and the result is
            ' cut to its first 3000 characters. Otherwise LISTAGG joins them with ", " in
            ' description order.
            If strDBVersion = "10" Then
                StrSQL = StrSQL + "             (select DBMS_LOB.SUBSTR(wm_concat (TEMPLATEMAST.TMC_DESC),3000,1) TMC_DESC from TEMPLATEMAST,TEMPLATEGROUPMAST ,TEMPLATEGROUPDETL where "
                StrSQL = StrSQL + "             TEMPLATEGROUPDETL.TMN_SLNO=TEMPLATEMAST.TMN_SLNO and TEMPLATEGROUPMAST.TGN_SLNO=TEMPLATEGROUPDETL.TGN_SLNO and TEMPLATEGROUPDETL.TGN_SLNO=A.TGN_SLNO) FULLDESC"
            Else
                StrSQL = StrSQL + "             (select  LISTAGG(TEMPLATEMAST.TMC_DESC, ', ')  WITHIN GROUP (ORDER BY TEMPLATEMAST.TMC_DESC) TMC_DESC from TEMPLATEMAST,TEMPLATEGROUPMAST ,TEMPLATEGROUPDETL where "
                StrSQL = StrSQL + "             TEMPLATEGROUPDETL.TMN_SLNO=TEMPLATEMAST.TMN_SLNO and TEMPLATEGROUPMAST.TGN_SLNO=TEMPLATEGROUPDETL.TGN_SLNO and TEMPLATEGROUPDETL.TGN_SLNO=A.TGN_SLNO) FULLDESC"
            End If


            StrSQL = StrSQL + "             from TEMPLATEGROUPMAST A,DRTEMPLATES,TEMPLATETYPE"
            StrSQL = StrSQL + "            where A.TGN_SLNO=DRTEMPLATES.TGN_SLNO and DRTEMPLATES.TTN_CODE=TEMPLATETYPE.TTN_CODE and "
            StrSQL = StrSQL + "             TEMPLATETYPE.TTC_UNIQUEID=? and DO_CODE=?"
            AddParameter(objOleDbCommand, type)
            AddParameter(objOleDbCommand, docode)

            objOleDbCommand.CommandText = StrSQL
            ' The reader is closed by Using before the Finally block disposes the connection.
            Using objReader As OleDbDataReader = objOleDbCommand.ExecuteReader()
                _enlistmentDataList.Load(objReader)

            End Using

            Return _enlistmentDataList


        Catch ex As Exception
            ' On failure this logs the method name, the message and the request URL, then returns
            ' Nothing rather than an empty table.
            oAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            objOleDbCommand.Dispose()
            ObjOleDbConnection.Dispose()
        End Try
    End Function

End Class
