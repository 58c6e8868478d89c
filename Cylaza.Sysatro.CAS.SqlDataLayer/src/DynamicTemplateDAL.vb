' Reads and edits dynamic template trees stored in EMRCOMMONTEMPLATE. Each row is a node that
' points to its parent through ECN_PARENTSLNO, belongs to one template through ECN_TYPE, and is
' ordered among its siblings by ECN_ORDER. CreateNewTemplate makes the root row of a new type;
' AddControl, RemoveControl, MoveControlUp and MoveControlDown then edit the nodes under it, and
' GenerateTreeForTemplateType reads a whole type back in depth-first order. A second path stages a
' list of nodes in TEMP_EMRCOMMONTEMPLATE under a random key, reads that batch back as a tree, and
' deletes it by the same key. Every method opens its own connection from AppSettings, wraps its
' writes in a transaction, logs and swallows exceptions, and reports failure as Nothing or False.
Imports Cylaza.Sysatro.CAS.Core
Imports System.Data.OleDb


''' <summary>
''' Holds no connection between calls. Its only per-instance state is sClinicalUser, and the random
''' generator is shared by every instance.
''' </summary>
Public Class DynamicTemplateDAL
    ''' <summary>
    ''' Set from AppSettings.GetClinicalUser by AddControl, RemoveControl, CreateNewTemplate,
    ''' SaveTemplateData and DeleteTempData. Because it is instance state, an instance reused across
    ''' calls keeps the value from its latest write call.
    ''' </summary>
    Dim sClinicalUser As String
    ''' <summary>
    ''' Shared by all instances, so every staging key comes from one sequence. SaveTemplateData
    ''' locks it before drawing a number because System.Random is not safe for concurrent use.
    ''' </summary>
    Private Shared ReadOnly sharedRandom As New System.Random()

    ''' <summary>
    ''' Returns all nodes of one template type as a flat table in tree order: each node comes right
    ''' after its parent, siblings follow ECN_ORDER, and LEVEL is 1 for root rows, 2 for their
    ''' children, and so on. Returns an empty table when the type has no rows and Nothing when the
    ''' query fails.
    ''' </summary>
    Public Function GenerateTreeForTemplateType(ByVal _pgType) As DataTable
        Dim objAppSettings As New AppSettings
        Dim oledbconnection As New OleDbConnection
        Dim oledbcommand_Renamed As New OleDbCommand
        Dim dt As New DataTable
        Dim sqlstring As String = ""
        Dim ClinicalUser As String
        Try
            ClinicalUser = objAppSettings.GetClinicalUser()
            oledbconnection.ConnectionString = objAppSettings.GetConnectionString()
            oledbconnection.Open()
            oledbcommand_Renamed.Connection = oledbconnection
            sqlstring = " SELECT ROWNUM,"
            sqlstring &= " ECN_SLNO,"
            sqlstring &= " ECC_DESC,"
            sqlstring &= " ECN_TYPE,"
            sqlstring &= " ECN_ACTIVE,"
            sqlstring &= " ECD_DATE,"
            sqlstring &= " ECC_USERCODE,"
            sqlstring &= " ECN_ORDER,"
            sqlstring &= " ECC_TEMPLATEDESC,"
            sqlstring &= " ECN_PARENTSLNO,  "
            sqlstring &= " ECC_CONTROLTYPE, "
            sqlstring &= " ECC_CONTROLDATA,"
            sqlstring &= " LEVEL "
            sqlstring &= " FROM  EMRCOMMONTEMPLATE"
            ' The type is the only value bound through a placeholder. The tree starts from rows
            ' whose parent is null, and a row's children are the rows whose ECN_PARENTSLNO equals
            ' its ECN_SLNO.
            sqlstring &= " WHERE ECN_TYPE = ?"
            sqlstring &= " START WITH EMRCOMMONTEMPLATE.ECN_PARENTSLNO IS NULL "
            sqlstring &= " CONNECT BY PRIOR ECN_SLNO = "
            sqlstring &= " ECN_PARENTSLNO "
            sqlstring &= " ORDER SIBLINGS BY ECN_ORDER"
            oledbcommand_Renamed.CommandText = sqlstring
            ' OleDb binds ? placeholders by position and ignores parameter names, so the order of
            ' the Add calls must match the order of the ? marks in the text. The same rule applies
            ' to every command in this class.
            oledbcommand_Renamed.Parameters.AddWithValue("", _pgType)
            Using dataReader As OleDbDataReader = oledbcommand_Renamed.ExecuteReader()
                dt.Load(dataReader)
            End Using
            oledbconnection.Close()
            Return dt
        Catch ex As Exception
            ' The log text includes the raw URL of the current web request, so this catch path
            ' depends on HttpContext.Current being available.
            objAppSettings.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , " & "Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Callers can tell a failure (Nothing) apart from a type with no nodes (an empty
            ' table).
            Return Nothing
        Finally
            oledbcommand_Renamed.Dispose()
            oledbconnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Reports whether any row already uses this template description, ignoring case. Returns False
    ''' both when no row matches and when the query fails, so the two cases look the same to a
    ''' caller.
    ''' </summary>
    Public Function CheckIfTemplateNameExist(ByVal tName As String) As Boolean
        Dim objAppSettings As New AppSettings
        Dim oledbconnection As New OleDbConnection
        Dim oledbcommand_Renamed As New OleDbCommand
        Dim dt As New DataTable
        Dim sqlstring As String = ""
        Dim ClinicalUser As String
        Try
            ClinicalUser = objAppSettings.GetClinicalUser()
            oledbconnection.ConnectionString = objAppSettings.GetConnectionString()
            oledbconnection.Open()
            oledbcommand_Renamed.Connection = oledbconnection
            ' Both sides are uppercased so the match ignores case, and single quotes are doubled
            ' to keep the literal intact. For example, "Dr's Note" becomes 'DR''S NOTE' in the
            ' SQL.
            sqlstring = "select * from EMRCOMMONTEMPLATE where upper(ECC_TEMPLATEDESC)='" & tName.ToUpper.Replace("'", "''") & "'"
            oledbcommand_Renamed.CommandText = sqlstring
            Using dataReader As OleDbDataReader = oledbcommand_Renamed.ExecuteReader()
                dt.Load(dataReader)
            End Using
            oledbconnection.Close()
            ' More than one matching row also yields True. Only the presence of a match matters.
            If dt.Rows.Count > 0 Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , " & "Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            oledbcommand_Renamed.Dispose()
            oledbconnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Lists the distinct pairs of template type and template description, sorted by description.
    ''' Rows repeat these values for every node of a template, which is why DISTINCT is needed.
    ''' </summary>
    Public Function GetTemplateList(Optional ByVal _Type As String = "") As DataTable
        Dim objAppSettings As New AppSettings
        Dim oledbconnection As New OleDbConnection
        Dim oledbcommand_Renamed As New OleDbCommand
        Dim dt As New DataTable
        Dim sqlstring As String = ""
        Dim ClinicalUser As String
        Try
            ClinicalUser = objAppSettings.GetClinicalUser()
            oledbconnection.ConnectionString = objAppSettings.GetConnectionString()
            oledbconnection.Open()
            oledbcommand_Renamed.Connection = oledbconnection
            sqlstring = " SELECT distinct "
            sqlstring &= "       EMRCOMMONTEMPLATE.ECN_TYPE as EcnType, "
            sqlstring &= "       EMRCOMMONTEMPLATE.ECC_TEMPLATEDESC as EccTempDesc"
            sqlstring &= "  FROM EMRCOMMONTEMPLATE "
            ' A type that is empty or only whitespace adds no filter, so both "" and "   " return
            ' every template. A non-empty value is trimmed before it is bound.
            If (Not String.IsNullOrEmpty(_Type.Trim)) Then
                sqlstring &= "   WHERE    EMRCOMMONTEMPLATE.ECN_TYPE = ?"
                oledbcommand_Renamed.Parameters.AddWithValue("", _Type.Trim)
            End If
            ' ORDER BY is appended after the optional WHERE so it always ends the statement.
            sqlstring &= " ORDER BY EMRCOMMONTEMPLATE.ECC_TEMPLATEDESC"

            oledbcommand_Renamed.CommandText = sqlstring
            Using dataReader As OleDbDataReader = oledbcommand_Renamed.ExecuteReader()
                dt.Load(dataReader)
            End Using
            oledbconnection.Close()
            Return dt
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , " & "Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oledbcommand_Renamed.Dispose()
            oledbconnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Loads one node's stored fields into the DTO that was passed in and returns that same
    ''' instance. The caller must set EcnSlno and EcnType beforehand.
    ''' </summary>
    Public Function GetControlProperty(ByVal _dyntempDto As DynamicTemplateDto) As DynamicTemplateDto
        Dim objAppSettings As New AppSettings
        Dim oledbconnection As New OleDbConnection
        Dim oledbcommand_Renamed As New OleDbCommand
        Dim dt As New DataTable
        Dim sqlstring As String = ""
        Dim ClinicalUser As String
        Try
            ClinicalUser = objAppSettings.GetClinicalUser()
            oledbconnection.ConnectionString = objAppSettings.GetConnectionString()
            oledbconnection.Open()
            oledbcommand_Renamed.Connection = oledbconnection
            sqlstring = " SELECT EMRCOMMONTEMPLATE.ECN_SLNO as EcnSlno, "
            sqlstring &= "       EMRCOMMONTEMPLATE.ECC_DESC as EccDesc, "
            sqlstring &= "       EMRCOMMONTEMPLATE.ECN_TYPE EcnType, "
            sqlstring &= "       EMRCOMMONTEMPLATE.ECN_ACTIVE as EcnActive, "
            ' The date comes back as text: day/month/year, then a 12-hour time with an AM/PM
            ' marker. In this format model, MM is the month and mi is the minutes.
            sqlstring &= "       to_char(EMRCOMMONTEMPLATE.ECD_DATE,'dd/MM/yyyy hh:mi:ss AM') as EcdDate, "
            sqlstring &= "       EMRCOMMONTEMPLATE.ECC_USERCODE UserCode, "
            sqlstring &= "       EMRCOMMONTEMPLATE.ECN_ORDER as EcnOrder, "
            sqlstring &= "       EMRCOMMONTEMPLATE.ECC_TEMPLATEDESC EccTempDesc, "
            sqlstring &= "       EMRCOMMONTEMPLATE.ECN_PARENTSLNO as EcnParentNo, "
            sqlstring &= "       EMRCOMMONTEMPLATE.ECC_CONTROLTYPE as EccControlType, "
            sqlstring &= "       EMRCOMMONTEMPLATE.ECC_CONTROLDATA as EccControlData"
            sqlstring &= "  FROM EMRCOMMONTEMPLATE "
            ' Both EcnSlno and EcnType must be nonzero. If either is 0, the method returns Nothing
            ' before running any query, and the Finally block still disposes the opened
            ' connection.
            If (_dyntempDto.EcnSlno <> 0) Then
                sqlstring &= "  WHERE EMRCOMMONTEMPLATE.ECN_SLNO=" & _dyntempDto.EcnSlno
            Else
                Return Nothing
            End If
            If (_dyntempDto.EcnType <> 0) Then
                sqlstring &= "  AND EMRCOMMONTEMPLATE.ECN_TYPE=" & _dyntempDto.EcnType
            Else
                Return Nothing
            End If

            oledbcommand_Renamed.CommandText = sqlstring
            Using dataReader As OleDbDataReader = oledbcommand_Renamed.ExecuteReader()
                dt.Load(dataReader)
            End Using
            ' Only the first returned row is copied into the DTO.
            If (dt.Rows.Count > 0) Then
                _dyntempDto.EccDesc = dt.Rows(0)("EccDesc")
                _dyntempDto.EcnActive = Val(dt.Rows(0)("EcnActive"))
                _dyntempDto.EccUserCode = dt.Rows(0)("UserCode")
                _dyntempDto.EcnOrder = Val(dt.Rows(0)("EcnOrder"))
                _dyntempDto.EccTemplateDesc = dt.Rows(0)("EccTempDesc")
                ' A null parent becomes 0. This is the same convention AddControl uses, where a
                ' parent of 0 means a root node.
                If Not IsDBNull(dt.Rows(0)("EcnParentNo")) Then
                    _dyntempDto.EcnParentSlno = Val(dt.Rows(0)("EcnParentNo"))
                Else
                    _dyntempDto.EcnParentSlno = 0
                End If
                _dyntempDto.EccControlType = dt.Rows(0)("EccControlType")
                ' Null control data is turned into an empty string so callers never get DBNull in
                ' this field.
                If Not IsDBNull(dt.Rows(0)("EccControlData")) Then
                    _dyntempDto.EccControlData = dt.Rows(0)("EccControlData")
                Else
                    _dyntempDto.EccControlData = ""
                End If
                Return _dyntempDto
            End If
            ' An id and type pair that matches no row gives Nothing, the same result as the early
            ' exits above.
            Return Nothing
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , " & "Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oledbcommand_Renamed.Dispose()
            oledbconnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Inserts a new node when EcnSlno is 0; otherwise it updates the node with that id. Either way
    ''' the work runs in one transaction. Returns True after commit, and False after logging and
    ''' rolling back on any error.
    ''' </summary>
    Public Function AddControl(ByVal _dyntempDto As DynamicTemplateDto) As Boolean
        Dim objAppSettings As New AppSettings
        Dim oledbconnection As New OleDbConnection
        Dim oledbcommand_Renamed As New OleDbCommand
        Dim dt As New DataTable
        Dim oledbtransaction As OleDbTransaction = Nothing
        Dim sqlstring As String = ""
        Dim tempsqlstring As String = ""
        Try
            oledbconnection.ConnectionString = objAppSettings.GetConnectionString()
            oledbconnection.Open()
            oledbcommand_Renamed.Connection = oledbconnection
            sClinicalUser = objAppSettings.GetClinicalUser()
            oledbtransaction = oledbconnection.BeginTransaction
            oledbcommand_Renamed.Transaction = oledbtransaction
            If _dyntempDto.EcnSlno = 0 Then

                ' New id is the highest ECN_SLNO + 1, or 1 on an empty table. With ids 1..7 the
                ' new row gets 8. The table lock holds until commit, so callers read the max in turn.
                oledbcommand_Renamed.CommandText = "LOCK TABLE EMRCOMMONTEMPLATE IN EXCLUSIVE MODE"
                oledbcommand_Renamed.ExecuteNonQuery()
                sqlstring = "SELECT nvl(max(ECN_SLNO)+1,'1') FROM EMRCOMMONTEMPLATE"
                oledbcommand_Renamed.CommandText = sqlstring
                ' The new id is written back into the DTO and used as the first value of the
                ' INSERT below.
                _dyntempDto.EcnSlno = Val(oledbcommand_Renamed.ExecuteScalar)

                ' Counts the siblings: rows of the same type with the same parent. For a root node
                ' (parent 0) this means rows whose parent is null.
                sqlstring = "SELECT count(*) as NewEdnSlno from EMRCOMMONTEMPLATE"
                sqlstring &= " WHERE ECN_TYPE=" & _dyntempDto.EcnType
                If _dyntempDto.EcnParentSlno = 0 Then
                    sqlstring &= " AND ECN_PARENTSLNO is null"
                Else
                    sqlstring &= " AND ECN_PARENTSLNO=" & _dyntempDto.EcnParentSlno
                End If

                oledbcommand_Renamed.CommandText = sqlstring
                Dim count As Integer = oledbcommand_Renamed.ExecuteScalar
                ' The first child of a parent gets order 1. Otherwise EcnOrder is cleared so the
                ' next block assigns one past the highest sibling order. For example, siblings at
                ' orders 1, 2 and 5 give the new node order 6.
                If count = 0 Then
                    _dyntempDto.EcnOrder = "1"
                Else
                    _dyntempDto.EcnOrder = ""
                End If
                If String.IsNullOrEmpty(_dyntempDto.EcnOrder) Then
                    ' nvl falls back to 1 when every sibling has a null order.
                    sqlstring = "SELECT nvl(MAX(ECN_ORDER)+1,'1') as NewEcnSlno from EMRCOMMONTEMPLATE "
                    sqlstring &= " WHERE  ECN_TYPE=" & _dyntempDto.EcnType
                    If _dyntempDto.EcnParentSlno = 0 Then
                        sqlstring &= " AND ECN_PARENTSLNO is null"
                    Else
                        sqlstring &= " AND ECN_PARENTSLNO=" & _dyntempDto.EcnParentSlno
                    End If
                    oledbcommand_Renamed.CommandText = sqlstring
                    _dyntempDto.EcnOrder = oledbcommand_Renamed.ExecuteScalar
                End If


                sqlstring = " INSERT INTO EMRCOMMONTEMPLATE (ECN_SLNO, "
                sqlstring &= "                               ECC_DESC, "
                sqlstring &= "                               ECN_TYPE, "
                sqlstring &= "                               ECN_ACTIVE, "
                sqlstring &= "                               ECD_DATE, "
                sqlstring &= "                               ECC_USERCODE, "
                sqlstring &= "                               ECN_ORDER, "
                sqlstring &= "                               ECC_TEMPLATEDESC, "


                ' The parent column and its value are added only for a nonzero parent, and under
                ' the same test. A root node therefore stores a null parent and is picked up by
                ' START WITH in the tree queries, while the column list and the value list stay
                ' the same length.
                If _dyntempDto.EcnParentSlno <> 0 Then
                    sqlstring &= "                               ECN_PARENTSLNO, "
                End If
                sqlstring &= "                               ECC_CONTROLTYPE, "
                sqlstring &= "                               ECC_CONTROLDATA) "
                ' The command object is reused, so earlier parameters are cleared before this
                ' statement's own parameters are added.
                oledbcommand_Renamed.Parameters.Clear()
                ' Numeric fields are inlined as text, and string fields go through placeholders in
                ' this order: description, user code, order, template description, control type,
                ' control data. Nothing in any string field is sent as an empty string.
                sqlstring &= "     VALUES (" & _dyntempDto.EcnSlno & ", "
                sqlstring &= "             ?, "
                oledbcommand_Renamed.Parameters.AddWithValue("", If(_dyntempDto.EccDesc, ""))
                sqlstring &= "             " & _dyntempDto.EcnType & ", "
                sqlstring &= "             " & _dyntempDto.EcnActive & ", "
                ' The date is taken from the database clock at insert time, not from the client.
                sqlstring &= "             sysdate,"
                sqlstring &= "             ?, "
                oledbcommand_Renamed.Parameters.AddWithValue("", If(_dyntempDto.EccUserCode, ""))
                sqlstring &= "             ?, "
                oledbcommand_Renamed.Parameters.AddWithValue("", If(_dyntempDto.EcnOrder, ""))
                sqlstring &= "             ?, "
                oledbcommand_Renamed.Parameters.AddWithValue("", If(_dyntempDto.EccTemplateDesc, ""))
                If _dyntempDto.EcnParentSlno <> 0 Then
                    sqlstring &= "             " & _dyntempDto.EcnParentSlno & ", "
                End If
                sqlstring &= "             ?, "
                oledbcommand_Renamed.Parameters.AddWithValue("", If(_dyntempDto.EccControlType, ""))
                sqlstring &= "             ?) "
                oledbcommand_Renamed.CommandText = sqlstring
                ' The control data is bound as LongVarChar, the OleDb type for long character
                ' data, and fills the last placeholder.
                Dim param As New OleDbParameter("", System.Data.OleDb.OleDbType.LongVarChar)
                param.Value = If(_dyntempDto.EccControlData, "")
                oledbcommand_Renamed.Parameters.Add(param)
                oledbcommand_Renamed.ExecuteNonQuery()
            Else
                ' The update path changes only control type, description and control data. Type,
                ' order, parent and template description are left unchanged.
                sqlstring = " UPDATE EMRCOMMONTEMPLATE "
                oledbcommand_Renamed.Parameters.Clear()
                ' Placeholder order here is control type, then description, then control data as
                ' the last LongVarChar parameter.
                sqlstring &= "   SET ECC_CONTROLTYPE = ?,"
                oledbcommand_Renamed.Parameters.AddWithValue("", If(_dyntempDto.EccControlType, ""))
                sqlstring &= "   ECC_DESC = ?,"
                oledbcommand_Renamed.Parameters.AddWithValue("", If(_dyntempDto.EccDesc, ""))
                sqlstring &= "   ECC_CONTROLDATA = ?"
                sqlstring &= " WHERE ECN_SLNO=" & _dyntempDto.EcnSlno
                oledbcommand_Renamed.CommandText = sqlstring
                Dim param As New OleDbParameter("", System.Data.OleDb.OleDbType.LongVarChar)
                param.Value = If(_dyntempDto.EccControlData, "")
                oledbcommand_Renamed.Parameters.Add(param)
                oledbcommand_Renamed.ExecuteNonQuery()
                ' The comparison is exact and case-sensitive. When a node becomes "HTML", rows
                ' whose parent is this node are deleted in the same transaction; for node 15, that
                ' means rows with ECN_PARENTSLNO = 15. Rows below those children are not touched
                ' by this statement.
                If _dyntempDto.EccControlType = "HTML" Then
                    sqlstring = " DELETE FROM EMRCOMMONTEMPLATE "
                    sqlstring &= " WHERE ECN_PARENTSLNO=" & _dyntempDto.EcnSlno
                    oledbcommand_Renamed.Parameters.Clear()
                    oledbcommand_Renamed.CommandText = sqlstring
                    oledbcommand_Renamed.ExecuteNonQuery()
                End If
            End If
            ' The table lock taken on the insert path is held until this commit.
            oledbtransaction.Commit()
            oledbconnection.Close()
            Return True
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , " & "Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' The transaction is Nothing if the failure happened before BeginTransaction, for
            ' example while opening the connection. In that case there is nothing to roll back.
            If oledbtransaction IsNot Nothing Then oledbtransaction.Rollback()
            Return False
        Finally
            oledbcommand_Renamed.Dispose()
            oledbconnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Deletes one node and its direct children together. Returns True after commit and False after
    ''' rollback.
    ''' </summary>
    Public Function RemoveControl(ByVal _dyntempDto As DynamicTemplateDto) As Boolean
        Dim objAppSettings As New AppSettings
        Dim oledbconnection As New OleDbConnection
        Dim oledbcommand_Renamed As New OleDbCommand
        Dim dt As New DataTable
        Dim oledbtransaction As OleDbTransaction = Nothing
        Dim sqlstring As String = ""
        Dim tempsqlstring As String = ""
        Try
            oledbconnection.ConnectionString = objAppSettings.GetConnectionString()
            oledbconnection.Open()
            oledbcommand_Renamed.Connection = oledbconnection
            sClinicalUser = objAppSettings.GetClinicalUser()
            oledbtransaction = oledbconnection.BeginTransaction
            oledbcommand_Renamed.Transaction = oledbtransaction

            ' The node is deleted first and then the rows that name it as parent. Both deletes are
            ' inside the same transaction, so either both take effect or neither does.
            sqlstring = "DELETE FROM EMRCOMMONTEMPLATE WHERE ECN_SLNO=" & _dyntempDto.EcnSlno
            oledbcommand_Renamed.CommandText = sqlstring
            oledbcommand_Renamed.ExecuteNonQuery()
            sqlstring = "DELETE FROM EMRCOMMONTEMPLATE WHERE ECN_PARENTSLNO=" & _dyntempDto.EcnSlno
            oledbcommand_Renamed.CommandText = sqlstring
            oledbcommand_Renamed.ExecuteNonQuery()
            oledbtransaction.Commit()
            oledbconnection.Close()
            Return True
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , " & "Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            If oledbtransaction IsNot Nothing Then oledbtransaction.Rollback()
            Return False
        Finally
            oledbcommand_Renamed.Dispose()
            oledbconnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Starts a new template by inserting its root row with a fresh id and a fresh type number.
    ''' Returns the DTO carrying both values, or Nothing on failure.
    ''' </summary>
    Public Function CreateNewTemplate(ByVal _dyntempDto As DynamicTemplateDto) As DynamicTemplateDto
        Dim objAppSettings As New AppSettings
        Dim oledbconnection As New OleDbConnection
        Dim oledbcommand_Renamed As New OleDbCommand
        Dim dt As New DataTable
        Dim oledbtransaction As OleDbTransaction = Nothing
        Dim sqlstring As String = ""
        Dim tempsqlstring As String = ""
        Try
            oledbconnection.ConnectionString = objAppSettings.GetConnectionString()
            oledbconnection.Open()
            oledbcommand_Renamed.Connection = oledbconnection
            sClinicalUser = objAppSettings.GetClinicalUser()
            oledbtransaction = oledbconnection.BeginTransaction
            oledbcommand_Renamed.Transaction = oledbtransaction
            ' Uses the same id scheme as AddControl's insert path. Here the exclusive lock also
            ' covers the type number read next, so a new template gets both an unused id and an
            ' unused type.
            oledbcommand_Renamed.CommandText = "LOCK TABLE EMRCOMMONTEMPLATE IN EXCLUSIVE MODE"
            oledbcommand_Renamed.ExecuteNonQuery()
            sqlstring = "SELECT nvl(max(ECN_SLNO)+1,'1') FROM EMRCOMMONTEMPLATE"
            oledbcommand_Renamed.CommandText = sqlstring
            _dyntempDto.EcnSlno = Val(oledbcommand_Renamed.ExecuteScalar)
            ' The new type is one past the highest existing type, or 1 on an empty table. For
            ' example, with a highest id of 120 and a highest type of 9, the root row gets id 121,
            ' type 10 and the description "PageStartFor_10".
            sqlstring = "SELECT nvl(max(ECN_TYPE)+1,'1') FROM EMRCOMMONTEMPLATE"
            oledbcommand_Renamed.CommandText = sqlstring
            _dyntempDto.EcnType = Val(oledbcommand_Renamed.ExecuteScalar)

            _dyntempDto.EccDesc = "PageStartFor_" & _dyntempDto.EcnType
            sqlstring = " INSERT INTO EMRCOMMONTEMPLATE (ECN_SLNO, "
            sqlstring &= "                               ECC_DESC, "
            sqlstring &= "                               ECN_TYPE, "
            sqlstring &= "                               ECN_ACTIVE, "
            sqlstring &= "                               ECD_DATE, "
            sqlstring &= "                               ECC_USERCODE, "
            ' Parent, order and the control columns are left out, so the root row has a null
            ' parent and becomes the START WITH row for this type.
            sqlstring &= "                               ECC_TEMPLATEDESC) "
            sqlstring &= "     VALUES (" & _dyntempDto.EcnSlno & ", "
            sqlstring &= "             '" & _dyntempDto.EccDesc & "', "
            sqlstring &= "             " & _dyntempDto.EcnType & ", "
            sqlstring &= "             1, "
            sqlstring &= "             sysdate,"
            ' The user code is the only bound parameter. The other values are built into the SQL
            ' text.
            sqlstring &= "             ?, "
            oledbcommand_Renamed.Parameters.AddWithValue("", If(_dyntempDto.EccUserCode, ""))
            ' EccTemplateDesc must not be Nothing. If it is, Replace throws, the method rolls back
            ' and returns Nothing.
            sqlstring &= "             '" & _dyntempDto.EccTemplateDesc.Replace("'", "''") & "') "

            oledbcommand_Renamed.CommandText = sqlstring
            oledbcommand_Renamed.ExecuteNonQuery()
            oledbtransaction.Commit()
            oledbconnection.Close()
            ' Callers use the returned EcnType when adding controls to this template.
            Return _dyntempDto
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , " & "Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            If oledbtransaction IsNot Nothing Then oledbtransaction.Rollback()
            Return Nothing
        Finally
            oledbcommand_Renamed.Dispose()
            oledbconnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Swaps a node with the sibling just above it, meaning the sibling whose order is one less
    ''' under the same type and parent. Returns False when the node is already first, when its row
    ''' is missing, or on error.
    ''' </summary>
    Public Function MoveControlUp(ByVal _dynTempDto As DynamicTemplateDto) As Boolean
        Dim objAppSettings As New AppSettings
        Dim oledbconnection As New OleDbConnection
        Dim oledbcommand_Renamed As New OleDbCommand
        Dim dt As New DataTable
        Dim oledbtransaction As OleDbTransaction = Nothing
        ' The outer Try only disposes the command and connection. The inner Try handles logging
        ' and rollback, so resources are released even when the inner catch returns.
        Try
            Dim sqlstring As String
            Dim ClinicalUser As String
            Try

                ClinicalUser = objAppSettings.GetClinicalUser()
                oledbconnection.ConnectionString = objAppSettings.GetConnectionString()
                oledbconnection.Open()
                oledbcommand_Renamed.Connection = oledbconnection
                oledbtransaction = oledbconnection.BeginTransaction
                oledbcommand_Renamed.Transaction = oledbtransaction
                sqlstring = "SELECT"
                sqlstring &= "       ECN_TYPE, "
                sqlstring &= "       ECN_ORDER, "
                sqlstring &= "       ECN_PARENTSLNO"
                sqlstring &= "  FROM EMRCOMMONTEMPLATE"
                sqlstring &= "  WHERE ECN_SLNO=" & _dynTempDto.EcnSlno
                oledbcommand_Renamed.CommandText = sqlstring
                ' An id with no row leaves dt empty, so dt.Rows(0) throws and the catch returns
                ' False.
                Using dataReader As OleDbDataReader = oledbcommand_Renamed.ExecuteReader()
                    dt.Load(dataReader)
                End Using
                ' A null parent is turned into 0 so the sibling filters below use IS NULL.
                If Not IsDBNull(dt.Rows(0)("ECN_PARENTSLNO")) Then
                    _dynTempDto.EcnParentSlno = Val(dt.Rows(0)("ECN_PARENTSLNO"))
                Else
                    _dynTempDto.EcnParentSlno = 0
                End If
                _dynTempDto.EcnType = Val(dt.Rows(0)("ECN_TYPE"))
                _dynTempDto.EcnOrder = dt.Rows(0)("ECN_ORDER")
                ' Order 1 is the top position, so there is nothing to swap. No write has been made
                ' yet when this returns.
                If _dynTempDto.EcnOrder = 1 Then
                    Return False
                End If
                ' The neighbor is moved first, and it is matched by order. If this node were moved
                ' first, it would share the neighbor's order and both rows would match this
                ' update.
                sqlstring = " update EMRCOMMONTEMPLATE set ECN_ORDER=" & _dynTempDto.EcnOrder & " WHERE ECN_TYPE=" & _dynTempDto.EcnType & " AND ECN_ORDER= " & Val(_dynTempDto.EcnOrder) - 1

                If _dynTempDto.EcnParentSlno = 0 Then
                    sqlstring &= " AND ECN_PARENTSLNO is null"
                Else
                    sqlstring &= " AND ECN_PARENTSLNO=" & _dynTempDto.EcnParentSlno
                End If

                oledbcommand_Renamed.CommandText = sqlstring
                oledbcommand_Renamed.ExecuteNonQuery()

                ' This node is then matched by id. For example, node 40 at order 3: the sibling at
                ' order 2 becomes 3, then node 40 becomes 2.
                sqlstring = " update EMRCOMMONTEMPLATE set ECN_ORDER=" & _dynTempDto.EcnOrder - 1 & " WHERE ECN_TYPE=" & _dynTempDto.EcnType & " AND ECN_SLNO= " & _dynTempDto.EcnSlno

                If _dynTempDto.EcnParentSlno = 0 Then
                    sqlstring &= " AND ECN_PARENTSLNO is null"
                Else
                    sqlstring &= " AND ECN_PARENTSLNO=" & _dynTempDto.EcnParentSlno
                End If

                oledbcommand_Renamed.CommandText = sqlstring
                oledbcommand_Renamed.ExecuteNonQuery()

                ' No explicit Close is needed here because Dispose in the outer Finally closes the
                ' connection.
                oledbtransaction.Commit()
                Return True
            Catch ex As Exception
                objAppSettings.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , " & "Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
                If oledbtransaction IsNot Nothing Then oledbtransaction.Rollback()
                Return False
            End Try
        Finally
            oledbcommand_Renamed.Dispose()
            oledbconnection.Dispose()
        End Try

    End Function
    ''' <summary>
    ''' Swaps a node with the sibling just below it, meaning the sibling whose order is one greater
    ''' under the same type and parent. Returns False at the last position, when the row is missing,
    ''' or on error.
    ''' </summary>
    Public Function MoveControlDown(ByVal _dynTempDto As DynamicTemplateDto) As Boolean
        Dim objAppSettings As New AppSettings
        Dim oledbconnection As New OleDbConnection
        Dim oledbcommand_Renamed As New OleDbCommand
        Dim dt As New DataTable
        Dim oledbtransaction As OleDbTransaction = Nothing
        Try
            Dim sqlstring As String
            Dim ClinicalUser As String
            Try

                ClinicalUser = objAppSettings.GetClinicalUser()
                oledbconnection.ConnectionString = objAppSettings.GetConnectionString()
                oledbconnection.Open()
                oledbcommand_Renamed.Connection = oledbconnection
                oledbtransaction = oledbconnection.BeginTransaction
                oledbcommand_Renamed.Transaction = oledbtransaction
                sqlstring = "SELECT"
                sqlstring &= "       ECN_TYPE, "
                sqlstring &= "       ECN_ORDER, "
                sqlstring &= "       ECN_PARENTSLNO"
                sqlstring &= "  FROM EMRCOMMONTEMPLATE"
                sqlstring &= "  WHERE ECN_SLNO=" & _dynTempDto.EcnSlno
                oledbcommand_Renamed.CommandText = sqlstring
                Using dataReader As OleDbDataReader = oledbcommand_Renamed.ExecuteReader()
                    dt.Load(dataReader)
                End Using
                If Not IsDBNull(dt.Rows(0)("ECN_PARENTSLNO")) Then
                    _dynTempDto.EcnParentSlno = CInt(dt.Rows(0)("ECN_PARENTSLNO"))
                End If
                _dynTempDto.EcnType = CInt(dt.Rows(0)("ECN_TYPE"))
                _dynTempDto.EcnOrder = dt.Rows(0)("ECN_ORDER")

                ' Finds the highest order among the node's siblings, including the node itself.
                ' nvl gives 0 when every sibling order is null.
                sqlstring = "select nvl(max(ECN_ORDER),0) as Cnt from EMRCOMMONTEMPLATE WHERE ECN_TYPE=" & _dynTempDto.EcnType
                If _dynTempDto.EcnParentSlno = 0 Then
                    sqlstring &= " AND ECN_PARENTSLNO is null"
                Else
                    sqlstring &= " AND ECN_PARENTSLNO=" & _dynTempDto.EcnParentSlno
                End If

                Dim dt_Renamed As New DataTable
                oledbcommand_Renamed.CommandText = sqlstring
                Using dataReader As OleDbDataReader = oledbcommand_Renamed.ExecuteReader()
                    dt_Renamed.Load(dataReader)
                End Using
                ' The highest sibling order comes back as a number and is held as text for the Val
                ' comparison below.
                Dim maxcount As String = oledbcommand_Renamed.ExecuteScalar
                ' The last position is detected by comparing the order with the highest sibling
                ' order, so gaps in the orders do not matter. With siblings at 1, 2 and 4, a
                ' control at order 4 returns False.
                If Val(_dynTempDto.EcnOrder.Trim) = Val(maxcount.Trim) Then
                    Return False
                End If

                ' The neighbor is moved first, matched by order, and this node is then matched by
                ' id. This keeps the two rows from colliding. For example, a node at order 2 with
                ' a highest sibling order of 4: the sibling at 3 becomes 2, then the node becomes
                ' 3.
                sqlstring = " update EMRCOMMONTEMPLATE set ECN_ORDER=" & _dynTempDto.EcnOrder & " WHERE ECN_TYPE=" & _dynTempDto.EcnType & " AND ECN_ORDER= " & Val(_dynTempDto.EcnOrder) + 1

                If _dynTempDto.EcnParentSlno = 0 Then
                    sqlstring &= " AND ECN_PARENTSLNO is null"
                Else
                    sqlstring &= " AND ECN_PARENTSLNO=" & _dynTempDto.EcnParentSlno
                End If

                oledbcommand_Renamed.CommandText = sqlstring
                oledbcommand_Renamed.ExecuteNonQuery()

                sqlstring = " update EMRCOMMONTEMPLATE set ECN_ORDER=" & _dynTempDto.EcnOrder + 1 & " WHERE ECN_TYPE=" & _dynTempDto.EcnType & " AND ECN_SLNO= " & _dynTempDto.EcnSlno

                If _dynTempDto.EcnParentSlno = 0 Then
                    sqlstring &= " AND ECN_PARENTSLNO is null"
                Else
                    sqlstring &= " AND ECN_PARENTSLNO=" & _dynTempDto.EcnParentSlno
                End If

                oledbcommand_Renamed.CommandText = sqlstring
                oledbcommand_Renamed.ExecuteNonQuery()

                ' Both updates become visible together. Dispose in the outer Finally releases the
                ' connection.
                oledbtransaction.Commit()
                Return True
            Catch ex As Exception
                objAppSettings.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , " & "Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
                If oledbtransaction IsNot Nothing Then oledbtransaction.Rollback()
                Return False
            End Try
        Finally
            oledbcommand_Renamed.Dispose()
            oledbconnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Stages a whole list of nodes in TEMP_EMRCOMMONTEMPLATE under one new random key and returns
    ''' the list with RandomTempId set. That key is what GenerateTreeFromDynTemplateSavedDataTable
    ''' and DeleteTempData expect. Returns Nothing on failure, after rolling back every row of the
    ''' batch.
    ''' </summary>
    Public Function SaveTemplateData(ByVal _dyntempDtoList As DynamicTemplateList) As DynamicTemplateList
        Dim objAppSettings As New AppSettings
        Dim oledbconnection As New OleDbConnection
        Dim oledbcommand_Renamed As New OleDbCommand
        Dim dt As New DataTable
        Dim oledbtransaction As OleDbTransaction = Nothing
        Dim sqlstring As String = ""
        Dim tempsqlstring As String = ""
        Try
            oledbconnection.ConnectionString = objAppSettings.GetConnectionString()
            oledbconnection.Open()
            oledbcommand_Renamed.Connection = oledbconnection
            sClinicalUser = objAppSettings.GetClinicalUser()
            oledbtransaction = oledbconnection.BeginTransaction
            oledbcommand_Renamed.Transaction = oledbtransaction

            Dim randno As System.Random = sharedRandom
            SyncLock randno
                ' Next with bounds 100000 and 999999 gives a six-digit number from 100000 to
                ' 999998, because the upper bound is excluded.
                _dyntempDtoList.RandomTempId = CStr(randno.Next(100000, 999999))
            End SyncLock
            ' Each DTO becomes one row sharing the same key. An empty list still commits and
            ' returns a fresh key that has no rows.
            For Each _dyntempDto As DynamicTemplateDto In _dyntempDtoList.DynTempDtoList
                sqlstring = " INSERT INTO TEMP_EMRCOMMONTEMPLATE ("
                sqlstring &= " ECN_KEY, "
                sqlstring &= " ECN_SLNO, "
                sqlstring &= " ECN_TYPE, "
                ' A parent of 0 leaves the column out, so the staged row has a null parent and
                ' reads back as a tree root.
                If _dyntempDto.EcnParentSlno <> 0 Then
                    sqlstring &= " ECN_PARENTSLNO,"
                End If
                ' An empty order leaves the column out as well. In that case the statement has one
                ' placeholder fewer, and the parameters added below shift to match.
                If Not String.IsNullOrEmpty(_dyntempDto.EcnOrder) Then
                    sqlstring &= " ECN_ORDER, "
                End If
                sqlstring &= " ECC_TEMPLATEDESC,"
                sqlstring &= " ECC_DESC,"
                sqlstring &= " ECC_CONTROLTYPE,"
                sqlstring &= " ECC_CONTROLDATA) "
                ' Parameters are cleared on each pass because the command object is shared across
                ' iterations.
                oledbcommand_Renamed.Parameters.Clear()
                ' The key, id, type and parent are inlined. Order, template description,
                ' description, control type and control data are bound in that sequence.
                sqlstring &= "     VALUES (" & _dyntempDtoList.RandomTempId & ", "
                sqlstring &= "             " & _dyntempDto.EcnSlno & ", "
                sqlstring &= "             " & _dyntempDto.EcnType & ", "
                If _dyntempDto.EcnParentSlno <> 0 Then
                    sqlstring &= "             " & _dyntempDto.EcnParentSlno & ", "
                End If
                If Not String.IsNullOrEmpty(_dyntempDto.EcnOrder) Then
                    sqlstring &= "             ?, "
                    oledbcommand_Renamed.Parameters.AddWithValue("", _dyntempDto.EcnOrder)
                End If
                sqlstring &= "             ?, "
                oledbcommand_Renamed.Parameters.AddWithValue("", If(_dyntempDto.EccTemplateDesc, ""))
                sqlstring &= "             ?, "
                oledbcommand_Renamed.Parameters.AddWithValue("", If(_dyntempDto.EccDesc, ""))
                sqlstring &= "             ?, "
                oledbcommand_Renamed.Parameters.AddWithValue("", If(_dyntempDto.EccControlType, ""))
                sqlstring &= "             ?) "
                oledbcommand_Renamed.CommandText = sqlstring
                ' The control data is the last parameter, bound as long character data like the
                ' control data in AddControl.
                Dim param As New OleDbParameter("", System.Data.OleDb.OleDbType.LongVarChar)
                param.Value = If(_dyntempDto.EccControlData, "")
                oledbcommand_Renamed.Parameters.Add(param)
                oledbcommand_Renamed.CommandText = sqlstring
                oledbcommand_Renamed.ExecuteNonQuery()
            Next

            ' All rows of the batch are committed together.
            oledbtransaction.Commit()
            oledbconnection.Close()
            Return _dyntempDtoList
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , " & "Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            If oledbtransaction IsNot Nothing Then oledbtransaction.Rollback()
            Return Nothing
        Finally
            oledbcommand_Renamed.Dispose()
            oledbconnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Reads one staged batch back in tree order, with a row number and LEVEL for each node. Pass
    ''' the RandomTempId returned by SaveTemplateData.
    ''' </summary>
    Public Function GenerateTreeFromDynTemplateSavedDataTable(ByVal _EcnKey) As DataTable
        Dim objAppSettings As New AppSettings
        Dim oledbconnection As New OleDbConnection
        Dim oledbcommand_Renamed As New OleDbCommand
        Dim dt As New DataTable
        Dim sqlstring As String = ""
        Dim ClinicalUser As String
        Try
            ClinicalUser = objAppSettings.GetClinicalUser()
            oledbconnection.ConnectionString = objAppSettings.GetConnectionString()
            oledbconnection.Open()
            oledbcommand_Renamed.Connection = oledbconnection
            sqlstring = " SELECT  RwNum,ECN_SLNO, "
            sqlstring &= "                          ECC_DESC, "
            sqlstring &= "                          ECN_TYPE, "
            sqlstring &= "                          ECN_ORDER, "
            sqlstring &= "                          ECC_TEMPLATEDESC, "
            sqlstring &= "                          ECN_PARENTSLNO, "
            sqlstring &= "                          ECC_CONTROLTYPE, "
            sqlstring &= "                          ECC_CONTROLDATA, LEVEL "
            ' The key filter runs in the inner query, before the hierarchy is built. CONNECT BY
            ' therefore links only rows of the same batch, and the roots are that batch's rows
            ' with a null parent. RwNum numbers the rows in the order the inner query reads them.
            sqlstring &= "             FROM (SELECT ROWNUM as RwNum, "
            sqlstring &= "                          ECN_SLNO, "
            sqlstring &= "                          ECC_DESC, "
            sqlstring &= "                          ECN_TYPE, "
            sqlstring &= "                          ECN_ORDER, "
            sqlstring &= "                          ECC_TEMPLATEDESC, "
            sqlstring &= "                          ECN_PARENTSLNO, "
            sqlstring &= "                          ECC_CONTROLTYPE, "
            sqlstring &= "                          ECC_CONTROLDATA "
            sqlstring &= "                     FROM TEMP_EMRCOMMONTEMPLATE "
            sqlstring &= "                    WHERE ECN_KEY = ?) a "
            sqlstring &= "       START WITH a.ECN_PARENTSLNO IS NULL "
            sqlstring &= "       CONNECT BY PRIOR ECN_SLNO = ECN_PARENTSLNO "
            sqlstring &= "ORDER SIBLINGS BY ECN_ORDER "
            oledbcommand_Renamed.CommandText = sqlstring
            oledbcommand_Renamed.Parameters.AddWithValue("", _EcnKey)
            Using dataReader As OleDbDataReader = oledbcommand_Renamed.ExecuteReader()
                dt.Load(dataReader)
            End Using
            oledbconnection.Close()
            Return dt
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , " & "Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oledbcommand_Renamed.Dispose()
            oledbconnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Deletes every staged row for one key. Returns True even when no row matched, and False when
    ''' the key is Nothing or the delete fails.
    ''' </summary>
    Public Function DeleteTempData(ByVal EcnKey As String) As Boolean
        Dim objAppSettings As New AppSettings
        Dim oledbconnection As New OleDbConnection
        Dim oledbcommand_Renamed As New OleDbCommand
        Dim dt As New DataTable
        Dim oledbtransaction As OleDbTransaction = Nothing
        Dim sqlstring As String = ""
        Dim tempsqlstring As String = ""
        Try
            oledbconnection.ConnectionString = objAppSettings.GetConnectionString()
            oledbconnection.Open()
            oledbcommand_Renamed.Connection = oledbconnection
            sClinicalUser = objAppSettings.GetClinicalUser()
            oledbtransaction = oledbconnection.BeginTransaction
            oledbcommand_Renamed.Transaction = oledbtransaction
            sqlstring = "DELETE FROM TEMP_EMRCOMMONTEMPLATE WHERE ECN_KEY=?"
            oledbcommand_Renamed.CommandText = sqlstring
            ' The key is trimmed, so " 123456 " removes the rows stored under 123456.
            oledbcommand_Renamed.Parameters.AddWithValue("", EcnKey.Trim)
            oledbcommand_Renamed.ExecuteNonQuery()
            oledbtransaction.Commit()
            oledbconnection.Close()
            Return True
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , " & "Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            If oledbtransaction IsNot Nothing Then oledbtransaction.Rollback()
            Return False
        Finally
            oledbcommand_Renamed.Dispose()
            oledbconnection.Dispose()
        End Try
    End Function
End Class
