' Reads and saves CRM subgroups and SLA policies through OleDb, using Oracle SQL functions such as
' NVL, TO_DATE, INITCAP and LOCK TABLE. Each save method opens its own connection and transaction.
' A zero code means a new record: its code is taken as MAX+1 while the table is locked. The child
' rows (issue mappings, escalation agents or policy detail lines) are written in the same
' transaction, so all rows commit or roll back together. The read methods reuse the shared _sqlCon
' and _OleDbCommand fields, setting the connection string and opening again on every call and
' disposing both in Finally. Every method logs failures through SaveTextToFile: save methods then
' return False, and read methods rethrow.
Imports System.Web
Imports Cylaza.Sysatro.CAS.Core
Imports System.Globalization
Imports System.Data.OleDb

Partial Public Class CrmDAL

#Region "Variables for Data manipulation"
#End Region

#Region "SaveCRMSubGroups"

    ''' <summary>
    ''' A SG_CODE of 0 inserts a new subgroup; any other value updates the row with that code.
    ''' Returns True only after Commit succeeds, and False after Rollback when any statement throws.
    ''' On update, issue mappings and escalation rows are deleted and re-inserted, so the lists
    ''' passed in become the complete set. The generated code is never assigned back to
    ''' _crmGroups.SG_CODE.
    ''' </summary>
    Public Function SaveCRMSubGroups(_crmGroups As CrmSubGroups) As Boolean
        Dim objAppsettings As New AppSettings
        Dim objCommand As Data.OleDb.OleDbCommand
        Dim objTransaction As OleDbTransaction
        Dim objConnection As OleDb.OleDbConnection = New OleDb.OleDbConnection
        objCommand = New OleDb.OleDbCommand
        Dim row As Integer
        Dim strSQL As String = ""
        Dim success As Boolean
        Dim intSGCode As Integer
        ' Opening the connection and beginning the transaction happen before the Try, so a failure
        ' here reaches the caller as an exception instead of a False result.
        objConnection.ConnectionString = objAppsettings.GetConnectionString
        objConnection.Open()
        objCommand.Connection = objConnection
        ' Every statement below runs on this one command, so binding the transaction once here
        ' puts all of them in the same unit of work.
        objTransaction = objConnection.BeginTransaction
        objCommand.Transaction = objTransaction
        row = 0

        Try

            If _crmGroups.SG_CODE = 0 Then
                ' The exclusive lock lasts until Commit or Rollback, so two concurrent inserts
                ' cannot read the same MAX and generate the same code.
                objCommand.CommandText = "LOCK TABLE FBSUBGROUP IN EXCLUSIVE MODE"
                objCommand.ExecuteNonQuery()
                strSQL = "select NVL(MAX(SG_CODE),0) from FBSUBGROUP"
                objCommand.CommandText = strSQL
                ' NVL turns the NULL MAX of an empty table into 0, so the first subgroup gets 1.
                ' If the largest existing code is 41, the new code is 42. ExecuteScalar returns
                ' Object, and the +1 is resolved late-bound before CType converts the result.
                intSGCode = CType(objCommand.ExecuteScalar + 1, Int32)

                strSQL = "INSERT INTO FBSUBGROUP(SG_CODE , "
                strSQL = strSQL & "    GR_CODE  , "
                strSQL = strSQL & "    SGC_DESC  , "
                strSQL = strSQL & "    SGC_STATUS , "
                strSQL = strSQL & "    US_CODE , "
                strSQL = strSQL & "    SGD_EDDATE, "
                strSQL = strSQL & "    SGC_DESCINFO, "
                strSQL = strSQL & "    SGC_AUTOTICKETASSIGNMENT, "
                strSQL = strSQL & "    SGN_REASSIGNAFTERMIN, "
                strSQL = strSQL & "    SGN_REASSIGNEDAGENT,SLA_CODE ) "
                strSQL = strSQL & "  VALUES ( "
                strSQL = strSQL & " " & intSGCode & ", "
                ' OleDb binds ? placeholders by position, not by name. Here the order is GR_CODE,
                ' SGC_DESC, SGC_STATUS, SGC_AUTOTICKETASSIGNMENT, and the Parameters.Add calls
                ' below must follow that same order.
                strSQL = strSQL & " ?, "
                strSQL = strSQL & " ?, "
                strSQL = strSQL & " ?, "
                strSQL = strSQL & " '" & Replace(_crmGroups.UserCode, "'", "''") & "' ,"
                ' The date is formatted with the invariant culture and parsed with a matching
                ' TO_DATE mask, so the server's date settings do not change how it is read. Any
                ' time of day is dropped.
                strSQL = strSQL & " TO_DATE ('" & _crmGroups.SGD_EDDATE.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & "', 'dd/MM/yyyy'), "
                strSQL = strSQL & " '" & Replace(_crmGroups.SGC_DESCINFO, "'", "''") & "' ,"
                strSQL = strSQL & " ?  ,"
                strSQL = strSQL & " " & _crmGroups.SGN_REASSIGNAFTERMIN & " ,"
                strSQL = strSQL & " '" & Replace(_crmGroups.SGN_REASSIGNEDAGENT, "'", "''") & "', "
                strSQL = strSQL & " " & _crmGroups.SLA_CODE & ") "
                objCommand.CommandText = strSQL
                ' The command object is reused, so any earlier parameters are cleared before the
                ' four for this statement are added.
                objCommand.Parameters.Clear()
                With objCommand
                    .Parameters.Add(CreateTextParameter(_crmGroups.GR_CODE))
                    ' The description is bound as its raw value, not through CreateTextParameter,
                    ' so it skips the Convert.ToString step the other three parameters go through.
                    Dim newParam As Data.OleDb.OleDbParameter = New Data.OleDb.OleDbParameter("", Data.OleDb.OleDbType.VarWChar)
                    newParam.Value = _crmGroups.SGC_DESC
                    .Parameters.Add(newParam)
                    .Parameters.Add(CreateTextParameter(_crmGroups.SGC_STATUS))
                    .Parameters.Add(CreateTextParameter(_crmGroups.SGC_AUTOTICKETASSIGNMENT))
                    .ExecuteNonQuery()
                End With
                strSQL = ""
                ' Reading Count on a Nothing collection throws. That would roll back the subgroup
                ' insert and make the method return False.
                If _crmGroups.CRMissues.Count > 0 Then
                    For Each item In _crmGroups.CRMissues
                        strSQL = "INSERT INTO CRMISSUEMAPPING(SG_CODE , "

                        strSQL = strSQL & "    PFOP_SLNO  ) "
                        strSQL = strSQL & "  VALUES ( "
                        ' Each mapping row is keyed by the newly generated code, not by
                        ' _crmGroups.SG_CODE, which is still 0 on this path.
                        strSQL = strSQL & " " & intSGCode & ", "
                        strSQL = strSQL & " '" & Replace(item.crmissue, "'", "''") & "') "
                        objCommand.CommandText = strSQL
                        objCommand.ExecuteNonQuery()
                    Next
                End If
                If _crmGroups.CRMAgents.Count > 0 Then
                    For Each item In _crmGroups.CRMAgents
                        ' Each agent becomes one escalation row that carries both the subgroup's
                        ' SLA_CODE and its new SG_CODE, together with the agent's CSC_TYPE.
                        strSQL = "INSERT INTO CRMSLAESCALATION(SLA_CODE,SG_CODE , "

                        strSQL = strSQL & "    US_CODE,CSC_TYPE  ) "
                        strSQL = strSQL & "  VALUES ( "
                        strSQL = strSQL & " " & _crmGroups.SLA_CODE & ", "
                        strSQL = strSQL & " " & intSGCode & ", "
                        strSQL = strSQL & " '" & Replace(item.crmAgents, "'", "''") & "', "
                        strSQL = strSQL & " '" & Replace(item.CSC_TYPE, "'", "''") & "') "
                        objCommand.CommandText = strSQL
                        objCommand.ExecuteNonQuery()
                    Next
                End If
            Else
                ' The placeholder order in the update differs from the insert: SGC_DESC, GR_CODE,
                ' SGC_STATUS, SGC_AUTOTICKETASSIGNMENT. The parameters added below follow this
                ' order.
                strSQL = "UPDATE FBSUBGROUP SET SGC_DESC= ?,GR_CODE= ?,SGC_STATUS= ?,"
                strSQL = strSQL & " US_CODE= '" & Replace(_crmGroups.UserCode, "'", "''") & "',SGD_EDDATE= TO_DATE ('" & _crmGroups.SGD_EDDATE.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & "', 'dd/MM/yyyy')," & _
                                 " SGC_DESCINFO= '" & Replace(_crmGroups.SGC_DESCINFO, "'", "''") & "',SGC_AUTOTICKETASSIGNMENT= ?,SGN_REASSIGNAFTERMIN= " & _crmGroups.SGN_REASSIGNAFTERMIN & ", " & _
                                 " SGN_REASSIGNEDAGENT= '" & Replace(_crmGroups.SGN_REASSIGNEDAGENT, "'", "''") & "',SLA_CODE= " & _crmGroups.SLA_CODE & ""
                ' If no row has this SG_CODE, the update changes zero rows without an error, and
                ' the child rows below are still deleted and re-inserted.
                strSQL = strSQL & " WHERE SG_CODE=" & _crmGroups.SG_CODE & " "
                objCommand.CommandText = strSQL
                objCommand.Parameters.Clear()
                With objCommand
                    Dim newParam As Data.OleDb.OleDbParameter = New Data.OleDb.OleDbParameter("", Data.OleDb.OleDbType.VarWChar)
                    newParam.Value = _crmGroups.SGC_DESC
                    .Parameters.Add(newParam)
                    .Parameters.Add(CreateTextParameter(_crmGroups.GR_CODE))
                    .Parameters.Add(CreateTextParameter(_crmGroups.SGC_STATUS))
                    .Parameters.Add(CreateTextParameter(_crmGroups.SGC_AUTOTICKETASSIGNMENT))
                    .ExecuteNonQuery()
                End With
                strSQL = ""
                ' All mappings are deleted whatever the list holds. An empty CRMissues therefore
                ' leaves the subgroup with no issue mappings.
                strSQL = "DELETE FROM CRMISSUEMAPPING WHERE CRMISSUEMAPPING.SG_CODE=" & _crmGroups.SG_CODE & " "
                objCommand.CommandText = strSQL
                objCommand.ExecuteNonQuery()
                If _crmGroups.CRMissues.Count > 0 Then
                    For Each item In _crmGroups.CRMissues
                        strSQL = "INSERT INTO CRMISSUEMAPPING(SG_CODE , "

                        strSQL = strSQL & "    PFOP_SLNO  ) "
                        strSQL = strSQL & "  VALUES ( "
                        strSQL = strSQL & " " & _crmGroups.SG_CODE & ", "
                        strSQL = strSQL & " '" & Replace(item.crmissue, "'", "''") & "') "
                        objCommand.CommandText = strSQL
                        objCommand.ExecuteNonQuery()
                    Next
                End If
                ' Escalation rows are replaced the same way. Even with an empty CRMAgents list,
                ' the existing rows for this subgroup are removed.
                strSQL = "DELETE FROM CRMSLAESCALATION WHERE CRMSLAESCALATION.SG_CODE=" & _crmGroups.SG_CODE & "  "
                objCommand.CommandText = strSQL
                objCommand.ExecuteNonQuery()
                If _crmGroups.CRMAgents.Count > 0 Then
                    For Each item In _crmGroups.CRMAgents
                        strSQL = "INSERT INTO CRMSLAESCALATION(SLA_CODE,SG_CODE , "

                        strSQL = strSQL & "    US_CODE,CSC_TYPE  ) "
                        strSQL = strSQL & "  VALUES ( "
                        strSQL = strSQL & " " & _crmGroups.SLA_CODE & ", "
                        strSQL = strSQL & " " & _crmGroups.SG_CODE & ", "
                        strSQL = strSQL & " '" & Replace(item.crmAgents, "'", "''") & "', "
                        strSQL = strSQL & " '" & Replace(item.CSC_TYPE, "'", "''") & "') "
                        objCommand.CommandText = strSQL
                        objCommand.ExecuteNonQuery()
                    Next
                End If


            End If

            ' Committing ends the transaction, which also releases the exclusive lock taken on the
            ' insert path.
            objTransaction.Commit()
            objConnection.Close()
            success = True

        Catch ex As Exception
            ' Rollback undoes every statement of this call, including the subgroup row itself. The
            ' log line reads HttpContext.Current.Request.RawUrl, so it relies on the call running
            ' within an HTTP request.
            objTransaction.Rollback()
            objAppsettings.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")

            success = False
        Finally
            ' The command and connection are disposed on both the success and failure paths.
            objCommand.Dispose()
            objConnection.Dispose()
        End Try

        Return success
    End Function

    ''' <summary>
    ''' Builds an unnamed VarWChar parameter, since OleDb matches parameters by position.
    ''' Convert.ToString turns Nothing into an empty string and a number such as 7 into "7".
    ''' </summary>
    Private Shared Function CreateTextParameter(ByVal value As Object) As OleDbParameter
        Dim param As New OleDbParameter("", OleDbType.VarWChar)
        param.Value = Convert.ToString(value)
        Return param
    End Function

#End Region


#Region "GetGroupDetails"
    ''' <summary>
    ''' An SGCODE of 0 returns every subgroup; any other value returns only the matching row, or an
    ''' empty table. INITCAP changes the case of the description columns in the result, so the
    ''' returned text can differ from what is stored. SG_CODE itself is not among the selected
    ''' columns.
    ''' </summary>
    Public Function GetGroupDetails(Optional ByVal SGCODE As Integer = 0) As DataTable
        Dim strSQL As String = ""
        Dim dtsResult As DataTable

        dtsResult = New DataTable
        Try
            ' The shared connection and command are disposed in Finally, so each call sets the
            ' connection string and opens the connection again before use.
            _sqlCon.ConnectionString = _appSetting.GetConnectionString
            _sqlCon.Open()

            _OleDbCommand.Connection = _sqlCon
            strSQL = "SELECT FBSUBGROUP.GR_CODE, initcap(FBSUBGROUP.SGC_DESC) SGC_DESC, FBSUBGROUP.SGC_STATUS,"
            strSQL = strSQL & " initcap(FBSUBGROUP.SGC_DESCINFO) SGC_DESCINFO, FBSUBGROUP.SGC_AUTOTICKETASSIGNMENT, FBSUBGROUP.SGN_REASSIGNAFTERMIN,FBSUBGROUP.SGN_REASSIGNEDAGENT,FBSUBGROUP.SLA_CODE FROM FBSUBGROUP "

            If SGCODE <> 0 Then
                strSQL = strSQL & "WHERE  "
                strSQL = strSQL & "  FBSUBGROUP.SG_CODE=" & SGCODE & ""
            End If


            _OleDbCommand.CommandText = strSQL
            Using OleDbDataReader = _OleDbCommand.ExecuteReader
                ' Load reads every row into the table before the reader is closed by the Using
                ' block.
                dtsResult.Load(OleDbDataReader)
            End Using
            Return dtsResult

        Catch ex As Exception
            _appSetting.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Callers receive a plain Exception that carries only the message text. The full
            ' original exception is written to the log just above.
            Throw New Exception(ex.Message)
        Finally
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()

        End Try

    End Function
#End Region

#Region "GetSLAPolicies"
    ''' <summary>
    ''' Returns every policy whose SLC_STATUS is 'Y', as SLA_CODE plus the name in INITCAP case
    ''' under the alias SLAPOLICY.
    ''' </summary>
    Public Function GetSLAPolicies(Optional ByVal SGCODE As Integer = 0) As DataTable
        Dim strSQL As String = ""
        Dim dtsResult As DataTable

        dtsResult = New DataTable
        Try
            _sqlCon.ConnectionString = _appSetting.GetConnectionString
            _sqlCon.Open()

            _OleDbCommand.Connection = _sqlCon
            strSQL = "SELECT CRMSLAPOLICYMAST.SLA_CODE,"
            strSQL = strSQL & " initcap(CRMSLAPOLICYMAST.SLC_POLICYNAME) SLAPOLICY FROM CRMSLAPOLICYMAST "
            strSQL = strSQL & " WHERE  "
            strSQL = strSQL & "  CRMSLAPOLICYMAST.SLC_STATUS ='Y'"

            _OleDbCommand.CommandText = strSQL
            Using OleDbDataReader = _OleDbCommand.ExecuteReader
                dtsResult.Load(OleDbDataReader)
            End Using
            Return dtsResult

        Catch ex As Exception
            _appSetting.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Throw New Exception(ex.Message)
        Finally
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()

        End Try

    End Function
#End Region

#Region "CheckingGroupDuplication"
    ''' <summary>
    ''' A non-empty result means a subgroup with this name already exists under the department. The
    ''' input name is trimmed and upper-cased, and the stored SGC_DESC is upper-cased but not
    ''' trimmed. For example, " Billing " matches a stored "BILLING" but not "Billing ". The
    ''' department code must match exactly. SG_CODE is returned, so a caller editing a record can
    ''' tell its own row apart from a true duplicate.
    ''' </summary>
    Public Function CheckingGroupDuplication(ByVal group As String, ByVal dept As String) As DataTable
        Dim strSQL As String = ""

        Dim ObjDataTbl As New DataTable
        Try
            _sqlCon.ConnectionString = _appSetting.GetConnectionString
            _sqlCon.Open()

            _OleDbCommand.Connection = _sqlCon
            strSQL = "SELECT SG_CODE FROM FBSUBGROUP WHERE UPPER(SGC_DESC)='" & Replace(group.Trim.ToUpper, "'", "''") & "' AND  GR_CODE='" & Replace(dept, "'", "''") & "'"


            _OleDbCommand.CommandText = strSQL
            Using OleDbDataReader = _OleDbCommand.ExecuteReader
                ObjDataTbl.Load(OleDbDataReader)
            End Using
            Return ObjDataTbl

        Catch ex As Exception
            _appSetting.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Throw New Exception(ex.Message)
        Finally
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()

        End Try

    End Function
#End Region

#Region "GetSLAPolicyMast"
    ''' <summary>
    ''' Unlike GetGroupDetails, this method filters only when slno is greater than 0. Zero or a
    ''' negative value returns every policy, active or not, with the name and description in INITCAP
    ''' case.
    ''' </summary>
    Public Function GetSLAPolicyMast(Optional ByVal slno As Integer = 0) As DataTable
        Dim strSQL As String = ""
        Dim dtsResult As DataTable

        dtsResult = New DataTable
        Try
            _sqlCon.ConnectionString = _appSetting.GetConnectionString
            _sqlCon.Open()

            _OleDbCommand.Connection = _sqlCon
            strSQL = "SELECT CRMSLAPOLICYMAST.SLA_CODE,"
            strSQL = strSQL & " initcap(CRMSLAPOLICYMAST.SLC_POLICYNAME) SLC_POLICYNAME,initcap(CRMSLAPOLICYMAST.SLC_POLICYDESC) SLC_POLICYDESC,CRMSLAPOLICYMAST.SLC_STATUS FROM CRMSLAPOLICYMAST "
            If slno > 0 Then
                strSQL = strSQL & "   Where SLA_CODE=" & slno & ""
            End If

            _OleDbCommand.CommandText = strSQL
            Using OleDbDataReader = _OleDbCommand.ExecuteReader
                dtsResult.Load(OleDbDataReader)
            End Using
            Return dtsResult

        Catch ex As Exception
            _appSetting.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Throw New Exception(ex.Message)
        Finally
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()

        End Try

    End Function
#End Region

#Region "SaveSLAPolicy"
    ''' <summary>
    ''' Follows the same insert-or-update pattern as SaveCRMSubGroups, keyed on SLA_CODE, with one
    ''' difference: on update, detail lines are replaced only when ListDetailDTO is non-empty. An
    ''' empty list keeps the existing detail rows. The new code is not assigned back to the ByRef
    ''' argument.
    ''' </summary>
    Public Function SaveSLAPolicy(ByRef _crmSLAPolicy As crmSLAPolicy) As Boolean
        Dim objAppsettings As New AppSettings
        Dim objCommand As Data.OleDb.OleDbCommand
        Dim objTransaction As OleDbTransaction
        Dim objConnection As OleDb.OleDbConnection = New OleDb.OleDbConnection
        objCommand = New OleDb.OleDbCommand
        Dim strSQL As String = ""
        Dim success As Boolean

        Dim intSLACode As Integer = 0

        objConnection.ConnectionString = objAppsettings.GetConnectionString
        objConnection.Open()
        objCommand.Connection = objConnection
        objTransaction = objConnection.BeginTransaction
        objCommand.Transaction = objTransaction

        Try
            If _crmSLAPolicy.SLA_CODE = 0 Then
                ' The lock stops concurrent inserts from reading the same MAX(SLA_CODE) before
                ' either one commits.
                objCommand.CommandText = "LOCK TABLE CRMSLAPOLICYMAST IN EXCLUSIVE MODE"
                objCommand.ExecuteNonQuery()
                strSQL = "select NVL(MAX(SLA_CODE),0) from CRMSLAPOLICYMAST"
                objCommand.CommandText = strSQL
                ' As with subgroups, NVL makes the first policy code 1 when the table is empty.
                intSLACode = CType(objCommand.ExecuteScalar + 1, Int32)

                strSQL = "INSERT INTO CRMSLAPOLICYMAST(SLA_CODE , "
                strSQL = strSQL & "    SLC_POLICYNAME  , "
                strSQL = strSQL & "    SLC_POLICYDESC  , "
                strSQL = strSQL & "    SLC_STATUS , "
                strSQL = strSQL & "    SLD_EDDATE , "
                strSQL = strSQL & "    US_CODE ) "
                strSQL = strSQL & "  VALUES ( "
                strSQL = strSQL & " " & intSLACode & ", "
                strSQL = strSQL & " '" & Replace(_crmSLAPolicy.SLC_POLICYNAME, "'", "''") & "', "
                strSQL = strSQL & " '" & Replace(_crmSLAPolicy.SLC_POLICYDESC, "'", "''") & "', "
                strSQL = strSQL & " '" & Replace(_crmSLAPolicy.SLC_STATUS, "'", "''") & "', "
                strSQL = strSQL & " TO_DATE ('" & _crmSLAPolicy.SLD_EDDATE.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & "', 'dd/MM/yyyy'), "
                strSQL = strSQL & " '" & Replace(_crmSLAPolicy.US_CODE, "'", "''") & "' )"
                objCommand.CommandText = strSQL
                objCommand.ExecuteNonQuery()
                ' Each detail line is inserted under the newly generated policy code inside the
                ' same transaction, so a failing line also undoes the master row.
                If _crmSLAPolicy.ListDetailDTO.Count > 0 Then
                    For Each item In _crmSLAPolicy.ListDetailDTO
                        strSQL = "INSERT INTO CRMSLAPOLICYDETL(SLA_CODE   , "
                        strSQL = strSQL & "    CP_CODE,SPN_RESPWITH ,SPC_RESPTYPE, "
                        strSQL = strSQL & "    SPN_RESOLVEWITH ,SPC_RESOLVETYPE  ,SPC_ESCALATIONEMAIL, "
                        strSQL = strSQL & "    SPN_RESPWITHINMINS   ,SPN_RESOLVEWITHINMINS   ,BH_SLNO  , "
                        strSQL = strSQL & "    SPD_EDDATE ,US_CODE   ) "
                        strSQL = strSQL & "  VALUES ( "
                        strSQL = strSQL & " " & intSLACode & ", "

                        ' SPN_RESPWITH, SPN_RESOLVEWITH and BH_SLNO are concatenated without
                        ' quotes, so their text form must be a valid SQL number. The *WITHINMINS
                        ' fields are passed through Replace and inserted as quoted literals.
                        strSQL = strSQL & " '" & Replace(item.CP_CODE, "'", "''") & "'," & item.SPN_RESPWITH & ",'" & Replace(item.SPC_RESPTYPE, "'", "''") & "', "
                        strSQL = strSQL & " " & item.SPN_RESOLVEWITH & ",'" & Replace(item.SPC_RESOLVETYPE, "'", "''") & "','" & Replace(item.SPC_ESCALATIONEMAIL, "'", "''") & "', "
                        strSQL = strSQL & " '" & Replace(item.SPN_RESPWITHINMINS, "'", "''") & "','" & Replace(item.SPN_RESOLVEWITHINMINS, "'", "''") & "'," & item.BH_SLNO & ", "
                        strSQL = strSQL & " TO_DATE ('" & item.SPD_EDDATE.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & "', 'dd/MM/yyyy'), '" & Replace(item.US_CODE, "'", "''") & "') "
                        objCommand.CommandText = strSQL
                        objCommand.ExecuteNonQuery()

                    Next
                End If

            Else
                strSQL = " UPDATE CRMSLAPOLICYMAST "
                strSQL = strSQL & "   SET SLC_POLICYNAME = '" & Replace(_crmSLAPolicy.SLC_POLICYNAME, "'", "''") & "', "
                strSQL = strSQL & "       SLC_POLICYDESC = '" & Replace(_crmSLAPolicy.SLC_POLICYDESC, "'", "''") & "', "
                strSQL = strSQL & "       SLC_STATUS = '" & Replace(_crmSLAPolicy.SLC_STATUS, "'", "''") & "', "
                strSQL = strSQL & "       SLD_EDDATE = TO_DATE ('" & _crmSLAPolicy.SLD_EDDATE.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & "', 'dd/MM/yyyy'), "
                strSQL = strSQL & "       US_CODE = '" & Replace(_crmSLAPolicy.US_CODE, "'", "''") & "' "
                ' If no policy has this code, the update changes nothing, and any detail lines in
                ' the list are still inserted under it.
                strSQL = strSQL & " WHERE SLA_CODE = " & _crmSLAPolicy.SLA_CODE & " "
                objCommand.CommandText = strSQL
                objCommand.ExecuteNonQuery()

                If _crmSLAPolicy.ListDetailDTO.Count > 0 Then
                    ' The delete sits inside the Count check, so detail rows are removed only when
                    ' a replacement list has been supplied.
                    strSQL = "DELETE FROM CRMSLAPOLICYDETL WHERE CRMSLAPOLICYDETL.SLA_CODE=" & _crmSLAPolicy.SLA_CODE & "  "
                    objCommand.CommandText = strSQL
                    objCommand.ExecuteNonQuery()

                    For Each item In _crmSLAPolicy.ListDetailDTO
                        strSQL = "INSERT INTO CRMSLAPOLICYDETL(SLA_CODE   , "
                        strSQL = strSQL & "    CP_CODE,SPN_RESPWITH ,SPC_RESPTYPE, "
                        strSQL = strSQL & "    SPN_RESOLVEWITH ,SPC_RESOLVETYPE  ,SPC_ESCALATIONEMAIL, "
                        strSQL = strSQL & "    SPN_RESPWITHINMINS   ,SPN_RESOLVEWITHINMINS   ,BH_SLNO  , "
                        strSQL = strSQL & "    SPD_EDDATE ,US_CODE   ) "
                        strSQL = strSQL & "  VALUES ( "
                        strSQL = strSQL & " " & _crmSLAPolicy.SLA_CODE & ", "
                        strSQL = strSQL & " '" & Replace(item.CP_CODE, "'", "''") & "'," & item.SPN_RESPWITH & ",'" & Replace(item.SPC_RESPTYPE, "'", "''") & "', "
                        strSQL = strSQL & " " & item.SPN_RESOLVEWITH & ",'" & Replace(item.SPC_RESOLVETYPE, "'", "''") & "','" & Replace(item.SPC_ESCALATIONEMAIL, "'", "''") & "', "
                        strSQL = strSQL & " '" & Replace(item.SPN_RESPWITHINMINS, "'", "''") & "','" & Replace(item.SPN_RESOLVEWITHINMINS, "'", "''") & "'," & item.BH_SLNO & ", "
                        strSQL = strSQL & " TO_DATE ('" & item.SPD_EDDATE.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & "', 'dd/MM/yyyy'), '" & Replace(item.US_CODE, "'", "''") & "') "
                        objCommand.CommandText = strSQL
                        objCommand.ExecuteNonQuery()
                    Next
                End If

            End If
            ' Commit makes the master and detail changes visible together and releases the
            ' exclusive lock taken on the insert path.
            objTransaction.Commit()
            objConnection.Close()
            success = True

        Catch ex As Exception
            ' Rollback discards the master row and every detail line written so far, and the
            ' method returns False.
            objTransaction.Rollback()
            objAppsettings.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            success = False
        Finally
            objCommand.Dispose()
            objConnection.Dispose()
        End Try

        Return success
    End Function

#End Region

End Class
