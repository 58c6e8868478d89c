' Saves account-code mappings from lists of FAAccountMapDto into several mark tables, and reads
' and writes the Tally settings, narration and interface-date tables, all through an OleDb
' connection whose string comes from AppSettings. Each save method opens its own connection and
' transaction, runs an update-then-insert pair for every list item, commits once after the loop,
' and returns True, or logs through SaveTextToFile and returns False. The read methods fill a
' DataTable or return a string, and return Nothing when an exception is caught. Two shared helpers
' at the end shape parameter values: the save methods first rewrite empty account codes to the
' text "null", and SqlAccountValue then turns that marker into DBNull so the column is stored as
' NULL.
Imports System.Data.OleDb
Imports System.Web
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.SqlDataLayer.Helpers


Partial Public Class FAInterfaceDAL


#Region "DataSyncingBL.svc"
    ''' <summary>
    ''' Upserts one USERACCMARK row per list item, keyed by US_CODE from MainCode and MH_CODE from
    ''' HospitalCode, with NACC_CODE taken from AccountCode1. An empty list runs no statements,
    ''' commits an empty transaction and returns True.
    ''' </summary>
    Public Function SaveUserMapping(ByVal _FaAccMapList As List(Of FAAccountMapDto)) As Boolean
        Dim oAppsettings As New AppSettings

        ' Left unassigned until the connection has opened, so it stays Nothing if Open throws.
        Dim oTransact As OleDbTransaction
        Dim oConnection As New OleDbConnection
        Dim oCommand As New OleDbCommand
        Dim _dt As New DataTable
        Dim _str As String = ""
        Try
            oConnection.ConnectionString = oAppsettings.GetConnectionString
            oConnection.Open()
            oCommand.Connection = oConnection
            ' One transaction covers every item in the list; if any statement throws, control
            ' jumps past Commit, so none of the list's changes are committed by this call.
            oTransact = oConnection.BeginTransaction()
            oCommand.Transaction = oTransact
            For Each _Account As FAAccountMapDto In _FaAccMapList
                With _Account

                    ' An empty code becomes the "null" marker, which SqlAccountValue later
                    ' converts to DBNull: "" becomes "null", then DBNull, so NACC_CODE is written
                    ' as NULL.
                    If .AccountCode1 = "" Then
                        .AccountCode1 = "null"
                    End If

                    If .AccountCode2 = "" Then
                        .AccountCode2 = "null"
                    End If
                    If .AccountCode3 = "" Then
                        .AccountCode3 = "null"
                    End If
                    If .AccountCode4 = "" Then
                        .AccountCode4 = "null"
                    End If
                    ' The update runs first, and its affected-row count decides whether an insert
                    ' is needed.
                    _str = " UPDATE USERACCMARK SET NACC_CODE=? WHERE US_CODE=? AND MH_CODE=? "
                    oCommand.CommandText = _str
                    ' The command object is reused for every statement, so old parameters must be
                    ' cleared; OleDb binds each ? by position, so the AddWithValue calls must
                    ' follow the placeholder order exactly.
                    oCommand.Parameters.Clear()
                    oCommand.Parameters.AddWithValue("?", SqlAccountValue(.AccountCode1))
                    oCommand.Parameters.AddWithValue("?", SqlTextValue(.MainCode))
                    oCommand.Parameters.AddWithValue("?", SqlTextValue(.HospitalCode))
                    Dim _ret1 As Integer = oCommand.ExecuteNonQuery()
                    ' Zero rows updated means no row exists for this user and hospital pair yet.
                    ' For example, the first save of a pair inserts it and a later save of the
                    ' same pair only updates it; if the update matched one or more rows, no insert
                    ' happens.
                    If _ret1 = 0 Then

                        _str = " INSERT INTO USERACCMARK(US_CODE, MH_CODE, NACC_CODE) "
                        _str &= "VALUES (?,?,?) "
                        oCommand.CommandText = _str
                        oCommand.Parameters.Clear()
                        oCommand.Parameters.AddWithValue("?", SqlTextValue(.MainCode))
                        oCommand.Parameters.AddWithValue("?", SqlTextValue(.HospitalCode))
                        oCommand.Parameters.AddWithValue("?", SqlAccountValue(.AccountCode1))
                        Dim _ret2 As Integer = oCommand.ExecuteNonQuery()
                    End If

                End With

            Next
            ' Reached only after every item's statements have succeeded.
            oTransact.Commit()
            oConnection.Close()
            Return True
        Catch ex As Exception
            oAppsettings.SaveTextToFile("FAInterfaceDAL SaveCustomerMapping:" & ex.Message, Nothing, "", "")
            Return False
        Finally
            ' Runs on both the success and the failure path, so the connection is released even
            ' when False is returned.
            oCommand.Dispose()
            oConnection.Dispose()
        End Try
    End Function


    ''' <summary>
    ''' Upserts OPSURGERYMARK rows keyed by three columns: PC_CODE from MainCode, DP_CODE from
    ''' SubCode and MH_CODE from HospitalCode, with NACC_CODE from AccountCode1. Transaction, return
    ''' value and logging follow the same pattern as SaveUserMapping.
    ''' </summary>
    Public Function SaveOPSurgeryMapping(ByVal _FaAccMapList As List(Of FAAccountMapDto)) As Boolean
        Dim oAppsettings As New AppSettings

        Dim oTransact As OleDbTransaction
        Dim oConnection As New OleDbConnection
        Dim oCommand As New OleDbCommand
        Dim _dt As New DataTable
        Dim _str As String = ""
        Try
            oConnection.ConnectionString = oAppsettings.GetConnectionString
            oConnection.Open()
            oCommand.Connection = oConnection
            oTransact = oConnection.BeginTransaction()
            oCommand.Transaction = oTransact
            For Each _Account As FAAccountMapDto In _FaAccMapList
                With _Account

                    If .AccountCode1 = "" Then
                        .AccountCode1 = "null"
                    End If

                    If .AccountCode2 = "" Then
                        .AccountCode2 = "null"
                    End If
                    If .AccountCode3 = "" Then
                        .AccountCode3 = "null"
                    End If
                    If .AccountCode4 = "" Then
                        .AccountCode4 = "null"
                    End If
                    ' The update binds the account code first and then the three key values, while
                    ' the insert below lists the keys first and the account last; each parameter
                    ' block follows its own statement's placeholder order.
                    _str = " UPDATE OPSURGERYMARK SET NACC_CODE=? WHERE PC_CODE=? AND DP_CODE=?  AND MH_CODE=? "
                    oCommand.CommandText = _str
                    oCommand.Parameters.Clear()
                    oCommand.Parameters.AddWithValue("?", SqlAccountValue(.AccountCode1))
                    oCommand.Parameters.AddWithValue("?", SqlTextValue(.MainCode))
                    oCommand.Parameters.AddWithValue("?", SqlTextValue(.SubCode))
                    oCommand.Parameters.AddWithValue("?", SqlTextValue(.HospitalCode))
                    Dim _ret1 As Integer = oCommand.ExecuteNonQuery()
                    ' Inserts only when no row matched all three key columns.
                    If _ret1 = 0 Then

                        _str = " INSERT INTO OPSURGERYMARK(PC_CODE, DP_CODE, MH_CODE, NACC_CODE) "
                        _str &= "VALUES (?, ?, ?, ?) "
                        oCommand.CommandText = _str
                        oCommand.Parameters.Clear()
                        oCommand.Parameters.AddWithValue("?", SqlTextValue(.MainCode))
                        oCommand.Parameters.AddWithValue("?", SqlTextValue(.SubCode))
                        oCommand.Parameters.AddWithValue("?", SqlTextValue(.HospitalCode))
                        oCommand.Parameters.AddWithValue("?", SqlAccountValue(.AccountCode1))
                        Dim _ret2 As Integer = oCommand.ExecuteNonQuery()
                    End If

                End With

            Next
            ' Commits all updates and inserts for the whole list at once.
            oTransact.Commit()
            oConnection.Close()
            Return True
        Catch ex As Exception
            oAppsettings.SaveTextToFile("FAInterfaceDAL SaveCustomerMapping:" & ex.Message, Nothing, "", "")
            Return False
        Finally
            oCommand.Dispose()
            oConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Upserts PRODESCRIPTIONMARK rows, writing two account columns, NACC_CODE from AccountCode1
    ''' and DIS_NACC_CODE from AccountCode2, plus PDC_STATUS from status. Rows are keyed by PD_CODE,
    ''' DP_CODE, MH_CODE and module code. On failure it rolls the transaction back explicitly and
    ''' also logs the text of the statement last built.
    ''' </summary>
    Public Function SaveOPMapping(ByVal _FaAccMapList As List(Of FAAccountMapDto)) As Boolean


        Dim oAppsettings As New AppSettings

        Dim oTransact As OleDbTransaction
        Dim oConnection As New OleDbConnection
        Dim oCommand As New OleDbCommand
        Dim _dt As New DataTable
        Dim _str As String = ""
        Try
            oConnection.ConnectionString = oAppsettings.GetConnectionString
            oConnection.Open()
            oCommand.Connection = oConnection
            oTransact = oConnection.BeginTransaction()
            oCommand.Transaction = oTransact
            For Each _Account As FAAccountMapDto In _FaAccMapList
                With _Account

                    ' Both account codes this method writes pass through the "null" marker, so a
                    ' blank one ends up stored as NULL by SqlAccountValue.
                    If .AccountCode1 = "" OrElse .AccountCode1 = 0 Then
                        .AccountCode1 = "null"
                    End If

                    If .AccountCode2 = "" OrElse .AccountCode2 = 0 Then
                        .AccountCode2 = "null"
                    End If
                    If .AccountCode3 = "" Then
                        .AccountCode3 = "null"
                    End If
                    If .AccountCode4 = "" Then
                        .AccountCode4 = "null"
                    End If
                    _str = "UPDATE PRODESCRIPTIONMARK "
                    _str &= "SET NACC_CODE  =? ,"
                    _str &= "  DIS_NACC_CODE  =?, "
                    _str &= " pdc_status    =? "
                    _str &= " WHERE PD_CODE  =? "
                    _str &= " AND DP_CODE    =? "
                    _str &= " AND MH_CODE    =? "
                    ' NVL is an Oracle function that substitutes 'OPP' when the bound module code
                    ' is NULL. Oracle treats an empty string as NULL, so a mocode of Nothing,
                    ' which SqlTextValue turns into "", matches rows whose MODULES_CODE is 'OPP'.
                    _str &= " AND MODULES_CODE    =NVL(?,'OPP') "
                    oCommand.CommandText = _str
                    oCommand.Parameters.Clear()
                    oCommand.Parameters.AddWithValue("?", SqlAccountValue(.AccountCode1))
                    oCommand.Parameters.AddWithValue("?", SqlAccountValue(.AccountCode2))
                    ' Status and key values go through SqlTextValue, so a missing value is bound
                    ' as an empty string rather than as DBNull.
                    oCommand.Parameters.AddWithValue("?", SqlTextValue(.status))
                    oCommand.Parameters.AddWithValue("?", SqlTextValue(.MainCode))
                    oCommand.Parameters.AddWithValue("?", SqlTextValue(.SubCode))
                    oCommand.Parameters.AddWithValue("?", SqlTextValue(.HospitalCode))
                    oCommand.Parameters.AddWithValue("?", SqlTextValue(.mocode))
                    Dim _ret1 As Integer = oCommand.ExecuteNonQuery()
                    ' New rows get their module code from .mocode, the same value the update
                    ' matches on, or 'OPP' when none is given.
                    If _ret1 = 0 Then
                        ' OU_CODE is written only here, from oucode, when the row is created; the
                        ' update above leaves an existing row's OU_CODE unchanged.
                        _str = "INSERT "
                        _str &= "INTO PRODESCRIPTIONMARK "
                        _str &= "  ( "
                        _str &= "    PD_CODE, "
                        _str &= "    DP_CODE, "
                        _str &= "    MH_CODE, "
                        _str &= "    OU_CODE, "
                        _str &= "    PDC_STATUS, "
                        _str &= "    NACC_CODE, "
                        _str &= "    DIS_NACC_CODE, "
                        _str &= "    MODULES_CODE "
                        _str &= "  ) "
                        _str &= "  VALUES "
                        _str &= "  ( "
                        _str &= "    ?, "
                        _str &= "    ?, "
                        _str &= "    ?, "
                        _str &= "    ?, "
                        _str &= "    ?, "
                        _str &= "    ?, "
                        _str &= "    ?, "
                        ' Uses the same NVL default as the update, so a row inserted without a
                        ' module code can be found again by the next update for the same item.
                        _str &= "    NVL(?,'OPP') "
                        _str &= "  )"
                        oCommand.CommandText = _str
                        oCommand.Parameters.Clear()
                        oCommand.Parameters.AddWithValue("?", SqlTextValue(.MainCode))
                        oCommand.Parameters.AddWithValue("?", SqlTextValue(.SubCode))
                        oCommand.Parameters.AddWithValue("?", SqlTextValue(.HospitalCode))
                        oCommand.Parameters.AddWithValue("?", SqlTextValue(.oucode))
                        oCommand.Parameters.AddWithValue("?", SqlTextValue(.status))
                        oCommand.Parameters.AddWithValue("?", SqlAccountValue(.AccountCode1))
                        oCommand.Parameters.AddWithValue("?", SqlAccountValue(.AccountCode2))
                        oCommand.Parameters.AddWithValue("?", SqlTextValue(.mocode))
                        Dim _ret2 As Integer = oCommand.ExecuteNonQuery()

                    End If

                End With

            Next
            oTransact.Commit()
            oConnection.Close()
            Return True
        Catch ex As Exception
            ' The guard covers failures before BeginTransaction, such as Open throwing, when
            ' oTransact is still Nothing.
            If oTransact IsNot Nothing Then oTransact.Rollback()
            oAppsettings.SaveTextToFile("FAInterfaceDAL SaveOPMarking:" & ex.Message, Nothing, "", "")
            ' _str holds the statement text last assigned in the loop, which helps locate the item
            ' that failed.
            oAppsettings.SaveTextToFile(_str, Nothing, "", "")
            Return False
        Finally
            oCommand.Dispose()
            oConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Upserts DISCATEGORYMARK rows keyed by DC_CODE from MainCode and MH_CODE from HospitalCode,
    ''' with NACC_CODE from AccountCode1, all in one transaction.
    ''' </summary>
    Public Function SaveDiscountCategoryMapping(ByVal _FaAccMapList As List(Of FAAccountMapDto)) As Boolean


        Dim oAppsettings As New AppSettings

        Dim oTransact As OleDbTransaction
        Dim oConnection As New OleDbConnection
        Dim oCommand As New OleDbCommand
        Dim _dt As New DataTable
        Dim _str As String = ""
        Try
            oConnection.ConnectionString = oAppsettings.GetConnectionString
            oConnection.Open()
            oCommand.Connection = oConnection
            oTransact = oConnection.BeginTransaction()
            oCommand.Transaction = oTransact
            For Each _Account As FAAccountMapDto In _FaAccMapList
                With _Account

                    If .AccountCode1 = "" Then
                        .AccountCode1 = "null"
                    End If

                    If .AccountCode2 = "" Then
                        .AccountCode2 = "null"
                    End If
                    If .AccountCode3 = "" Then
                        .AccountCode3 = "null"
                    End If
                    If .AccountCode4 = "" Then
                        .AccountCode4 = "null"
                    End If
                    _str = "update DISCATEGORYMARK "
                    _str &= "set NACC_CODE  =? "
                    _str &= "where DC_CODE  =? "
                    _str &= "and MH_CODE    =? "
                    oCommand.CommandText = _str
                    oCommand.Parameters.Clear()
                    oCommand.Parameters.AddWithValue("?", SqlAccountValue(.AccountCode1))
                    oCommand.Parameters.AddWithValue("?", SqlTextValue(.MainCode))
                    oCommand.Parameters.AddWithValue("?", SqlTextValue(.HospitalCode))
                    Dim _ret1 As Integer = oCommand.ExecuteNonQuery()
                    ' Zero affected rows means this category and hospital pair has no row yet, so
                    ' one is inserted.
                    If _ret1 = 0 Then
                        _str = "insert "
                        _str &= "into DISCATEGORYMARK "
                        _str &= "  ( "
                        _str &= "    DC_CODE, "
                        _str &= "    MH_CODE, "
                        _str &= "    NACC_CODE "
                        _str &= "  ) "
                        _str &= "  values "
                        _str &= "  ( "
                        _str &= "    ?, "
                        _str &= "    ?, "
                        _str &= "    ? "
                        _str &= "  )"
                        oCommand.CommandText = _str
                        oCommand.Parameters.Clear()
                        oCommand.Parameters.AddWithValue("?", SqlTextValue(.MainCode))
                        oCommand.Parameters.AddWithValue("?", SqlTextValue(.HospitalCode))
                        oCommand.Parameters.AddWithValue("?", SqlAccountValue(.AccountCode1))
                        Dim _ret2 As Integer = oCommand.ExecuteNonQuery()

                    End If

                End With

            Next
            ' Commits the whole list only after the loop has finished without an exception.
            oTransact.Commit()
            oConnection.Close()
            Return True
        Catch ex As Exception
            oAppsettings.SaveTextToFile("FAInterfaceDAL SaveDiscountCategoryMarking:" & ex.Message, Nothing, "", "")
            Return False
        Finally
            oCommand.Dispose()
            oConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Upserts PETTYCASHMARK rows keyed by PTC_CODE from MainCode and MH_CODE from HospitalCode,
    ''' with NACC_CODE from AccountCode1. It follows the same update-then-insert and single-commit
    ''' pattern as the other mapping saves.
    ''' </summary>
    Public Function SavePettyCashHeadMapping(ByVal _FaAccMapList As List(Of FAAccountMapDto)) As Boolean
        Dim oAppsettings As New AppSettings

        Dim oTransact As OleDbTransaction
        Dim oConnection As New OleDbConnection
        Dim oCommand As New OleDbCommand
        Dim _dt As New DataTable
        Dim _str As String = ""
        Try
            oConnection.ConnectionString = oAppsettings.GetConnectionString
            oConnection.Open()
            oCommand.Connection = oConnection
            oTransact = oConnection.BeginTransaction()
            oCommand.Transaction = oTransact
            For Each _Account As FAAccountMapDto In _FaAccMapList
                With _Account

                    If .AccountCode1 = "" Then
                        .AccountCode1 = "null"
                    End If

                    If .AccountCode2 = "" Then
                        .AccountCode2 = "null"
                    End If
                    If .AccountCode3 = "" Then
                        .AccountCode3 = "null"
                    End If
                    If .AccountCode4 = "" Then
                        .AccountCode4 = "null"
                    End If
                    _str = "update PETTYCASHMARK "
                    _str &= "set NACC_CODE  =? "
                    _str &= "where PTC_CODE  =? "
                    _str &= "and MH_CODE    =? "
                    oCommand.CommandText = _str
                    oCommand.Parameters.Clear()
                    oCommand.Parameters.AddWithValue("?", SqlAccountValue(.AccountCode1))
                    oCommand.Parameters.AddWithValue("?", SqlTextValue(.MainCode))
                    oCommand.Parameters.AddWithValue("?", SqlTextValue(.HospitalCode))
                    Dim _ret1 As Integer = oCommand.ExecuteNonQuery()
                    ' Inserts only for a petty cash head and hospital pair that the update did not
                    ' find.
                    If _ret1 = 0 Then
                        _str = "insert "
                        _str &= "into PETTYCASHMARK "
                        _str &= "  ( "
                        _str &= "    PTC_CODE, "
                        _str &= "    MH_CODE, "
                        _str &= "    NACC_CODE "
                        _str &= "  ) "
                        _str &= "  values "
                        _str &= "  ( "
                        _str &= "    ?, "
                        _str &= "    ?, "
                        _str &= "    ? "
                        _str &= "  )"
                        oCommand.CommandText = _str
                        oCommand.Parameters.Clear()
                        oCommand.Parameters.AddWithValue("?", SqlTextValue(.MainCode))
                        oCommand.Parameters.AddWithValue("?", SqlTextValue(.HospitalCode))
                        oCommand.Parameters.AddWithValue("?", SqlAccountValue(.AccountCode1))
                        Dim _ret2 As Integer = oCommand.ExecuteNonQuery()

                    End If

                End With

            Next
            oTransact.Commit()
            oConnection.Close()
            Return True
        Catch ex As Exception
            oAppsettings.SaveTextToFile("FAInterfaceDAL SavePettyCashHeadMapping:" & ex.Message, Nothing, "", "")
            Return False
        Finally
            oCommand.Dispose()
            oConnection.Dispose()
        End Try

    End Function
    ''' <summary>
    ''' Returns every Tally general setting that points at an existing account, together with that
    ''' account's description.
    ''' </summary>
    Public Function GetTallySettings() As DataTable
        Dim oAppSettings As New AppSettings
        Dim oCommand As New OleDbCommand
        Dim oConnection As New OleDbConnection
        Dim _str As String = ""

        Dim _dt As New DataTable
        Try
            oConnection.ConnectionString = oAppSettings.GetConnectionString
            oConnection.Open()
            oCommand.Connection = oConnection
            ' The comma join with a WHERE equality acts as an inner join, so a setting whose
            ' TSN_ACCOUNTCODE is NULL is absent from the result. For example, after
            ' SaveTallyGenSettings clears TALLY_CASH, no TALLY_CASH row comes back.
            _str = "  Select NACC_CODE,CACC_DESC ,TSN_ACCOUNTCODE,TSC_PARAMID FROM ACC_ACCOUNTS ,TALLYGENSETTINGS WHERE TSN_ACCOUNTCODE =NACC_CODE "
            oCommand.CommandText = _str
            ' Load reads all rows into the table, and the Using block closes the reader before the
            ' connection is closed.
            Using oReader1 As OleDbDataReader = oCommand.ExecuteReader()
                _dt.Load(oReader1)
            End Using
            oConnection.Close()
            Return _dt
        Catch ex As Exception
            oAppSettings.SaveTextToFile("FAInterfaceDAL ; Method Name : " & System.Reflection.MethodBase.GetCurrentMethod().Name() & ", Exception Name: " & ex.Message & " Exception Source : " & ex.Source, Nothing, "", "")
            ' Returning Nothing, rather than an empty table, lets callers tell a failure apart
            ' from having no matching settings.
            Return Nothing
        Finally
            oCommand.Dispose()
            oConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns the narration text and replace keys stored for one narration type id.
    ''' </summary>
    Public Function GetTallyNarrations(ByVal typeid As String) As DataTable
        Dim oAppSettings As New AppSettings
        Dim oCommand As New OleDbCommand
        Dim oConnection As New OleDbConnection
        Dim _str As String = ""

        Dim _dt As New DataTable
        Try
            oConnection.ConnectionString = oAppSettings.GetConnectionString
            oConnection.Open()
            oCommand.Connection = oConnection
            _str = "  Select TNC_TYPEID,TNC_NARRATION,TNC_REPLACEKEYS FROM TALLYNARRATIONS WHERE TNC_TYPEID =? "
            oCommand.CommandText = _str
            ' The id is uppercased, as SaveTallyNarration also does, so "cash" and "CASH" look up
            ' the same rows. A typeid of Nothing makes ToUpper throw, which is caught and yields
            ' Nothing.
            oCommand.Parameters.AddWithValue("?", typeid.ToUpper)
            Using oReader1 As OleDbDataReader = oCommand.ExecuteReader()
                _dt.Load(oReader1)
            End Using
            oConnection.Close()
            Return _dt
        Catch ex As Exception
            oAppSettings.SaveTextToFile("FAInterfaceDAL ; Method Name : " & System.Reflection.MethodBase.GetCurrentMethod().Name() & ", Exception Name: " & ex.Message & " Exception Source : " & ex.Source, Nothing, "", "")
            Return Nothing
        Finally
            oCommand.Dispose()
            oConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Writes five fixed Tally settings from one DTO, each to the TALLYGENSETTINGS row whose
    ''' TSC_PARAMID matches. A non-empty value is stored as the account code and an empty one clears
    ''' the column to NULL. All five updates share one transaction.
    ''' </summary>
    Public Function SaveTallyGenSettings(ByVal _FaAccMapList As FAGeneralJournalMappingDto) As Boolean
        Dim oAppsettings As New AppSettings

        Dim oTransact As OleDbTransaction
        Dim oConnection As New OleDbConnection
        Dim oCommand As New OleDbCommand
        Dim _dt As New DataTable
        Dim _str As String = ""
        Try
            oConnection.ConnectionString = oAppsettings.GetConnectionString
            oConnection.Open()
            oCommand.Connection = oConnection
            oTransact = oConnection.BeginTransaction()
            oCommand.Transaction = oTransact
            With _FaAccMapList

                ' VB string comparison treats Nothing as equal to "", so a property that is
                ' Nothing also takes the NULL branch. Only UPDATE is used: if no row exists for a
                ' parameter id, nothing is written for it and no error is raised.
                If .TALLY_CASH <> "" Then

                    _str = "UPDATE TALLYGENSETTINGS SET TSN_ACCOUNTCODE =? WHERE TSC_PARAMID ='TALLY_CASH'"
                    oCommand.CommandText = _str
                    oCommand.Parameters.Clear()
                    oCommand.Parameters.AddWithValue("?", SqlTextValue(.TALLY_CASH))
                    Dim _retquery As Integer = oCommand.ExecuteNonQuery()
                Else

                    _str = "UPDATE TALLYGENSETTINGS SET TSN_ACCOUNTCODE = NULL WHERE TSC_PARAMID ='TALLY_CASH'"
                    oCommand.CommandText = _str
                    oCommand.Parameters.Clear()
                    Dim _retquery As Integer = oCommand.ExecuteNonQuery()

                End If


                ' Same set-or-clear rule for the advance account row.
                If .TALLY_ADVANCE <> "" Then

                    _str = "UPDATE TALLYGENSETTINGS SET TSN_ACCOUNTCODE =? WHERE TSC_PARAMID ='TALLY_ADVANCE'"
                    oCommand.CommandText = _str
                    oCommand.Parameters.Clear()
                    oCommand.Parameters.AddWithValue("?", SqlTextValue(.TALLY_ADVANCE))
                    Dim _retquery As Integer = oCommand.ExecuteNonQuery()
                Else

                    _str = "UPDATE TALLYGENSETTINGS SET TSN_ACCOUNTCODE = NULL  WHERE TSC_PARAMID ='TALLY_ADVANCE'"
                    oCommand.CommandText = _str
                    oCommand.Parameters.Clear()
                    Dim _retquery As Integer = oCommand.ExecuteNonQuery()

                End If

                ' Same set-or-clear rule for the caution deposit account row.
                If .TALLY_CAUTIONDEPOSIT <> "" Then

                    _str = "UPDATE TALLYGENSETTINGS SET TSN_ACCOUNTCODE =? WHERE TSC_PARAMID ='TALLY_CAUTIONDEPOSIT'"
                    oCommand.CommandText = _str
                    oCommand.Parameters.Clear()
                    oCommand.Parameters.AddWithValue("?", SqlTextValue(.TALLY_CAUTIONDEPOSIT))
                    Dim _retquery As Integer = oCommand.ExecuteNonQuery()
                Else

                    _str = "UPDATE TALLYGENSETTINGS SET TSN_ACCOUNTCODE = NULL  WHERE TSC_PARAMID ='TALLY_CAUTIONDEPOSIT'"
                    oCommand.CommandText = _str
                    oCommand.Parameters.Clear()
                    Dim _retquery As Integer = oCommand.ExecuteNonQuery()

                End If

                ' Same set-or-clear rule for the discount account row.
                If .TALLY_DISCOUNT <> "" Then

                    _str = "UPDATE TALLYGENSETTINGS SET TSN_ACCOUNTCODE =? WHERE TSC_PARAMID ='TALLY_DISCOUNT'"
                    oCommand.CommandText = _str
                    oCommand.Parameters.Clear()
                    oCommand.Parameters.AddWithValue("?", SqlTextValue(.TALLY_DISCOUNT))
                    Dim _retquery As Integer = oCommand.ExecuteNonQuery()
                Else

                    _str = "UPDATE TALLYGENSETTINGS SET TSN_ACCOUNTCODE = NULL WHERE TSC_PARAMID ='TALLY_DISCOUNT'"
                    oCommand.CommandText = _str
                    oCommand.Parameters.Clear()
                    Dim _retquery As Integer = oCommand.ExecuteNonQuery()
                End If
                ' Same set-or-clear rule for the write-off account row.
                If .TALLY_WRITEOFF <> "" Then

                    _str = "UPDATE TALLYGENSETTINGS SET TSN_ACCOUNTCODE =? WHERE TSC_PARAMID ='TALLY_WRITEOFF'"
                    oCommand.CommandText = _str
                    oCommand.Parameters.Clear()
                    oCommand.Parameters.AddWithValue("?", SqlTextValue(.TALLY_WRITEOFF))
                    Dim _retquery As Integer = oCommand.ExecuteNonQuery()
                Else

                    _str = "UPDATE TALLYGENSETTINGS SET TSN_ACCOUNTCODE = NULL WHERE TSC_PARAMID ='TALLY_WRITEOFF'"
                    oCommand.CommandText = _str
                    oCommand.Parameters.Clear()

                    Dim _retquery As Integer = oCommand.ExecuteNonQuery()
                End If

            End With


            ' Commits all five updates together, so a failure in a later one leaves the earlier
            ' ones uncommitted.
            oTransact.Commit()
            oConnection.Close()
            Return True
        Catch ex As Exception
            oAppsettings.SaveTextToFile("FAInterfaceDAL SaveTallyGenSettings:" & ex.Message, Nothing, "", "")
            Return False
        Finally
            oCommand.Dispose()
            oConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Replaces the narration text for one type id. TNC_REPLACEKEYS is left untouched and no row is
    ''' inserted, so True is returned whenever no exception occurs, even if no row matched.
    ''' </summary>
    Public Function SaveTallyNarration(ByVal _FaAccMapList As FANarration) As Boolean
        Dim oAppsettings As New AppSettings

        Dim oTransact As OleDbTransaction
        Dim oConnection As New OleDbConnection
        Dim oCommand As New OleDbCommand
        Dim _dt As New DataTable
        Dim _str As String = ""
        Try
            oConnection.ConnectionString = oAppsettings.GetConnectionString
            oConnection.Open()
            oCommand.Connection = oConnection
            oTransact = oConnection.BeginTransaction()
            oCommand.Transaction = oTransact

            _str = "UPDATE TALLYNARRATIONS SET TNC_NARRATION =? WHERE TNC_TYPEID =?"
            oCommand.CommandText = _str
            oCommand.Parameters.AddWithValue("?", SqlTextValue(_FaAccMapList.TNC_NARRATION))
            ' Uppercased to match the lookup in GetTallyNarrations.
            oCommand.Parameters.AddWithValue("?", _FaAccMapList.TNC_TYPEID.ToUpper)
            Dim _retquery As Integer = oCommand.ExecuteNonQuery()



            oTransact.Commit()
            oConnection.Close()
            Return True
        Catch ex As Exception
            oAppsettings.SaveTextToFile("FAInterfaceDAL SaveTallyNarration:" & ex.Message, Nothing, "", "")
            Return False
        Finally
            oCommand.Dispose()
            oConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns the latest AID_DATE recorded in ACCINTERFACEMAST for one hospital and interface
    ''' flag, as text, or Nothing when an exception is caught.
    ''' </summary>
    Public Function GetTallyInterfacedate(ByVal HospitalCode As String, ByVal Tallytype As String) As String
        Dim oCommand As New OleDbCommand
        Dim oConnection As New OleDbConnection
        Dim oAppSettings As New AppSettings
        Dim _str As String = ""
        Try
            oConnection.ConnectionString = oAppSettings.GetConnectionString
            oConnection.Open()
            oCommand.Connection = oConnection

            ' MAX is taken on AID_DATE and TO_CHAR then formats it, so the value comes back as a
            ' string. For example, a date of 5 March 2023 becomes "05/03/2023".
            _str = "select TO_CHAR(Max(AID_DATE),'dd/MM/yyyy') from ACCINTERFACEMAST where  AIC_MHCODE  =?  and  AIC_POCFLAG = ?"
            oCommand.CommandText = _str
            ' Both arguments are trimmed, so " H01 " matches a stored "H01"; an argument of
            ' Nothing makes Trim throw and ends in the catch block.
            oCommand.Parameters.AddWithValue("?", HospitalCode.Trim)
            oCommand.Parameters.AddWithValue("?", Tallytype.Trim)
            ' MAX always produces a single aggregate row, so ExecuteScalar returns that one
            ' formatted value.
            Dim obj1 As String = CStr(oCommand.ExecuteScalar)
            ' Assigning to the function name sets the return value used when the Try block ends
            ' normally.
            GetTallyInterfacedate = obj1
        Catch ex As Exception
            oAppSettings.SaveTextToFile("Method : " & _
                                        System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & _
                                        System.Reflection.MethodBase.GetCurrentMethod().Name() & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & _
                                        System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oCommand.Dispose()
            oConnection.Dispose()
        End Try
    End Function
#End Region
#Region "additionalmethods"

    ''' <summary>
    ''' Converts Nothing to an empty string and returns every other value unchanged, so a key or
    ''' text parameter is never bound as Nothing. For example, Nothing gives "" and "H01" stays
    ''' "H01".
    ''' </summary>
    Private Shared Function SqlTextValue(ByVal value As Object) As Object
        If value Is Nothing Then
            Return ""
        End If
        Return value
    End Function

    ''' <summary>
    ''' Returns DBNull for Nothing or for text equal to "null" ignoring case and surrounding spaces.
    ''' For example, " Null " is trimmed and uppercased to "NULL" and gives DBNull, while "4010" is
    ''' returned as is. OrElse stops CStr and Trim from running on Nothing.
    ''' </summary>
    Private Shared Function SqlAccountValue(ByVal value As Object) As Object
        If value Is Nothing OrElse CStr(value).Trim().ToUpper() = "NULL" Then
            Return DBNull.Value
        End If
        Return value
    End Function

#End Region

End Class
