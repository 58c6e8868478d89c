' Reads and writes theatre-booking data for assigned resources (doctors, nurses, equipment) and
' pre-operative checklist answers, using OLE DB with Oracle-style SQL (NVL, SYSDATE, to_date, (+)
' outer joins). Each method opens its own connection from AppSettings.GetConnectionString, binds
' values to '?' placeholders by position, and disposes the command and connection in Finally. The
' two save methods run a whole list of DTOs in one transaction: either every row change commits,
' or any exception rolls all of them back and the method returns False. The read methods return a
' DataTable or a scalar, or Nothing after logging the error. Error logging reads the current HTTP
' request, so these methods expect to run inside a web request.
Imports System.Data
Imports System.Data.SqlClient
Imports System.Data.OleDb
Imports System.IO
Imports System.Web
Imports Cylaza.Sysatro.CAS.Core

Partial Public Class TheaterDAL

    ''' <summary>
    ''' Each DTO takes one of three paths by its flags: not Saved means replace (delete, then
    ''' insert); Saved and not Removed means update the order; Saved and Removed means delete. The
    ''' function has no declared return type, so callers receive an Object holding True after commit
    ''' or False after rollback.
    ''' </summary>
    Public Function SaveResourcesAssignments(ByVal ResourseAssignList As Generic.List(Of ResourcesAssignmentDto))
        Dim AppConfig As New AppSettings
        Dim cmd As New OleDb.OleDbCommand
        Dim con As New OleDb.OleDbConnection
        Dim trans As OleDb.OleDbTransaction
        Dim rowaffected As Integer
        Dim strSql As String = ""
        Dim AddedDetail As Boolean = False

        ' The connection is opened and the transaction begun before the Try. A failure here
        ' therefore reaches the caller as an exception rather than a False result, and trans is
        ' always set when Catch runs.
        con.ConnectionString = AppConfig.GetConnectionString
        con.Open()
        cmd.Connection = con
        trans = con.BeginTransaction
        cmd.Transaction = trans

        Try

            For Each ResourcAssignDTO In ResourseAssignList
                Dim RsDTO As ResourcesAssignmentDto = ResourcAssignDTO
                With RsDTO
                    If Not .Saved Then
                        strSql = ""

                        ' Delete the existing resource rows for the selected theatre booking.
                        cmd.Parameters.Clear()
                        ' SR and AN rows are keyed by doctor code; every other type is keyed by
                        ' nurse serial number. This delete does not filter on TBC_TYPE. For
                        ' example, doctor D1 stored as SR and now saved as AN loses the SR row
                        ' before the AN row is inserted.
                        If .ResourceType = "SR" Or .ResourceType = "AN" Then
                            strSql = "     DELETE FROM THEATBOOKRESOURCESDETL "
                            strSql = strSql & "      WHERE TB_SLNO = ? AND DO_CODE = ? "
                            AddSqlTextParameter(cmd, .TheatBookSlNo)
                            AddSqlTextParameter(cmd, .DocCode)
                        Else
                            strSql = "     DELETE FROM THEATBOOKRESOURCESDETL "
                            strSql = strSql & "      WHERE TB_SLNO = ? AND NR_SLNO = ? "
                            AddSqlTextParameter(cmd, .TheatBookSlNo)
                            AddSqlTextParameter(cmd, .NurseSlNo)
                        End If

                        cmd.CommandText = strSql
                        cmd.ExecuteNonQuery()


                        '  Now insert record for selected hospital.
                        strSql = "Insert into THEATBOOKRESOURCESDETL(TB_SLNO,"
                        strSql = strSql & "  TBC_TYPE , "
                        strSql = strSql & "  DO_CODE , "
                        strSql = strSql & "  NR_SLNO , "
                        strSql = strSql & "  EQ_CODE , "
                        strSql = strSql & " TBN_ORDER , "
                        strSql = strSql & " US_CODE , "
                        strSql = strSql & " TBN_CREATEDDATE, MH_CODE,TBC_RESOURCETYPE )"
                        strSql = strSql & " VALUES(? , "
                        strSql = strSql & " ? , "
                        strSql = strSql & "  ? , "
                        strSql = strSql & "    ?  ,  "
                        strSql = strSql & "  ? , "
                        strSql = strSql & " " & .PriorityOrder & " , "
                        strSql = strSql & " ? , "
                        strSql = strSql & "   SYSDATE , "
                        strSql = strSql & "  ?,? )"
                        cmd.CommandText = strSql
                        cmd.Parameters.Clear()
                        ' TBN_ORDER is written into the SQL text from PriorityOrder, so it is not
                        ' bound. The eight parameters below fill the eight remaining placeholders
                        ' in column order: booking, type, doctor, nurse, equipment, user, HoCode
                        ' into MH_CODE, and ResourcePriority into TBC_RESOURCETYPE.
                        AddSqlTextParameter(cmd, .TheatBookSlNo)
                        AddSqlTextParameter(cmd, .ResourceType)
                        AddSqlTextParameter(cmd, .DocCode)
                        AddSqlTextParameter(cmd, .NurseSlNo)
                        AddSqlTextParameter(cmd, .EquipmentCode)
                        AddSqlTextParameter(cmd, .UserCode)
                        AddSqlTextParameter(cmd, .HoCode)
                        AddSqlTextParameter(cmd, .ResourcePriority)
                        cmd.ExecuteNonQuery()

                        ' A message goes out only for an emergency booking, only when the
                        ' alert-parameter table has a row, and only when that row's flag for the
                        ' resource type is "Y" (SMSSURGEON, SMSANAES or SMSNURSE). Equipment and
                        ' other types never trigger one. This runs inside the loop, so an
                        ' exception here rolls back every assignment change in the list.
                        If GetEmergencyStatusByTbSlno(.TheatBookSlNo) = "Y" Then
                            Dim drParamForSmsAlert As DataTable = GetParamForSmsAlert()
                            If Not IsNothing(drParamForSmsAlert) AndAlso drParamForSmsAlert.Rows.Count > 0 Then
                                ' The booking number is passed wrapped in single quotes. The
                                ' booking details are fetched before the resource type is checked,
                                ' so this query runs even when no message is sent.
                                Dim dtBook As DataTable = GetBookingDetailsWithTbslno("'" & .TheatBookSlNo & "'", .HoCode, "", "", "")
                                ' The plain And/Or operators do not short-circuit, so both flag
                                ' columns of row 0 are read for SR and AN items whichever branch
                                ' is chosen.
                                If (.ResourceType = "SR" And drParamForSmsAlert.Rows(0)("SMSSURGEON") = "Y") Or (.ResourceType = "AN" And drParamForSmsAlert.Rows(0)("SMSANAES") = "Y") Then
                                    Dim dtDoctor As DataTable = GetDoctorByID(.DocCode)
                                    If (dtDoctor.Rows.Count > 0 And dtBook.Rows.Count > 0) Then
                                        ' A doctor with no stored mobile number is skipped
                                        ' silently. The assignment itself has already been written
                                        ' above.
                                        If Not IsDBNull(dtDoctor.Rows(0)("DOC_MOBILE")) Then
                                            AddedDetail = CheckAndSendSMSOnResourceAssignment(dtDoctor.Rows(0)("DOC_MOBILE"), dtDoctor.Rows(0)("DOC_NAME"), dtBook.Rows(0)("TBD_DATE"), .DocCode, dtBook.Rows(0)("SugeryName"))
                                        End If
                                    End If
                                ElseIf (.ResourceType = "SN" Or .ResourceType = "CN") And drParamForSmsAlert.Rows(0)("SMSNURSE") = "Y" Then
                                    ' Nurse lookups reuse the name dtDoctor but read the nurse
                                    ' columns NRC_MOBILE and nr_name. The message carries the
                                    ' nurse serial number where the doctor path passes the doctor
                                    ' code.
                                    Dim dtDoctor As DataTable = GetNursesByID(.NurseSlNo)
                                    If dtDoctor.Rows.Count > 0 And dtBook.Rows.Count > 0 Then
                                        If Not IsDBNull(dtDoctor.Rows(0)("NRC_MOBILE")) Then
                                            AddedDetail = CheckAndSendSMSOnResourceAssignment(dtDoctor.Rows(0)("NRC_MOBILE"), dtDoctor.Rows(0)("nr_name"), dtBook.Rows(0)("TBD_DATE"), .NurseSlNo, dtBook.Rows(0)("SugeryName"))
                                        End If
                                    End If
                                End If
                            End If
                        End If


                    ElseIf Not .Removed Then

                        ' An already-saved, kept assignment only has its order refreshed. SR and
                        ' AN rows also take TBC_RESOURCETYPE from ResourcePriority, which is bound
                        ' first because its placeholder comes before the WHERE clause. The key
                        ' here includes TBC_TYPE, unlike the delete on the insert path.
                        strSql = ""
                        cmd.Parameters.Clear()
                        If .ResourceType = "SR" Or .ResourceType = "AN" Then
                            strSql = "update THEATBOOKRESOURCESDETL set "
                            strSql = strSql & "TBN_ORDER = " & .PriorityOrder & ", TBC_RESOURCETYPE= ? "
                            strSql = strSql & "      WHERE TB_SLNO = ? AND TBC_TYPE = ? AND DO_CODE = ? "
                            AddSqlTextParameter(cmd, .ResourcePriority)
                            AddSqlTextParameter(cmd, .TheatBookSlNo)
                            AddSqlTextParameter(cmd, .ResourceType)
                            AddSqlTextParameter(cmd, .DocCode)
                        Else
                            strSql = "update THEATBOOKRESOURCESDETL set "
                            strSql = strSql & "TBN_ORDER = " & .PriorityOrder & "  "
                            strSql = strSql & "      WHERE TB_SLNO = ? AND TBC_TYPE = ? AND NR_SLNO = ? "
                            AddSqlTextParameter(cmd, .TheatBookSlNo)
                            AddSqlTextParameter(cmd, .ResourceType)
                            AddSqlTextParameter(cmd, .NurseSlNo)
                        End If

                        cmd.CommandText = strSql
                        cmd.ExecuteNonQuery()
                    Else
                        ' Removal deletes by booking, type and doctor or nurse key. The command
                        ' text is only executed at the end of this branch, after the cancellation
                        ' message. If the notification throws, the row stays and the whole
                        ' transaction rolls back.
                        strSql = ""
                        cmd.Parameters.Clear()
                        If .ResourceType = "SR" Or .ResourceType = "AN" Then
                            strSql = "     DELETE FROM THEATBOOKRESOURCESDETL "
                            strSql = strSql & "      WHERE TB_SLNO = ? AND TBC_TYPE = ? AND DO_CODE = ? "
                            AddSqlTextParameter(cmd, .TheatBookSlNo)
                            AddSqlTextParameter(cmd, .ResourceType)
                            AddSqlTextParameter(cmd, .DocCode)
                        Else
                            strSql = "     DELETE FROM THEATBOOKRESOURCESDETL "
                            strSql = strSql & "      WHERE TB_SLNO = ? AND TBC_TYPE = ? AND NR_SLNO = ? "
                            AddSqlTextParameter(cmd, .TheatBookSlNo)
                            AddSqlTextParameter(cmd, .ResourceType)
                            AddSqlTextParameter(cmd, .NurseSlNo)
                        End If

                        If GetEmergencyStatusByTbSlno(.TheatBookSlNo) = "Y" Then
                            Dim drParamForSmsAlert As DataTable = GetParamForSmsAlert()
                            If Not IsNothing(drParamForSmsAlert) AndAlso drParamForSmsAlert.Rows.Count > 0 Then
                                Dim dtBook As DataTable = GetBookingDetailsWithTbslno("'" & .TheatBookSlNo & "'", .HoCode, "", "", "")
                                If (.ResourceType = "SR" And drParamForSmsAlert.Rows(0)("SMSSURGEON") = "Y") Or (.ResourceType = "AN" And drParamForSmsAlert.Rows(0)("SMSANAES") = "Y") Then
                                    Dim dtDoctor As DataTable = GetDoctorByID(.DocCode)
                                    If (dtDoctor.Rows.Count > 0 And dtBook.Rows.Count > 0) Then
                                        If Not IsDBNull(dtDoctor.Rows(0)("DOC_MOBILE")) Then
                                            AddedDetail = CheckAndSendSMSOnResourceCancel(dtDoctor.Rows(0)("DOC_MOBILE"), dtDoctor.Rows(0)("DOC_NAME"), dtBook.Rows(0)("TBD_DATE"), .DocCode, dtBook.Rows(0)("SugeryName"))
                                        End If
                                    End If
                                ElseIf (.ResourceType = "SN" Or .ResourceType = "CN") And drParamForSmsAlert.Rows(0)("SMSNURSE") = "Y" Then
                                    Dim dtDoctor As DataTable = GetNursesByID(.NurseSlNo)
                                    If dtDoctor.Rows.Count > 0 And dtBook.Rows.Count > 0 Then
                                        If Not IsDBNull(dtDoctor.Rows(0)("NRC_MOBILE")) Then
                                            AddedDetail = CheckAndSendSMSOnResourceCancel(dtDoctor.Rows(0)("NRC_MOBILE"), dtDoctor.Rows(0)("nr_name"), dtBook.Rows(0)("TBD_DATE"), .NurseSlNo, dtBook.Rows(0)("SugeryName"))
                                        End If
                                    End If
                                End If
                            End If
                        End If


                        ' The command still holds the DELETE parameters bound above, because the
                        ' notification lookups build their own commands rather than using cmd.
                        cmd.CommandText = strSql
                        rowaffected = cmd.ExecuteNonQuery()
                    End If
                End With
            Next
            ' Commit happens only after every DTO has been processed. A single failing item leaves
            ' none of the list's changes in the table.
            trans.Commit()
            con.Close()
            Return True
        Catch ex As Exception
            ' Rollback undoes all deletes, inserts and updates done so far for this list. Any
            ' messages already sent are not recalled.
            trans.Rollback()

            AppConfig.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            cmd.Dispose()
            con.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Returns TBC_APPROVED for one doctor on one booking under one resource type, within the
    ''' hospital held in the session. NVL turns a null flag into 'N'. If no row matches,
    ''' ExecuteScalar yields Nothing, and Nothing is also returned after an error, so callers see
    ''' "N", the stored flag, or Nothing.
    ''' </summary>
    Public Function GetDoctorApprovedStatus(ByVal tbSlno As String, ByVal doCode As String, ByVal resType As String) As String

        Dim dt As New DataTable
        Dim AppConfig As New AppSettings
        Dim cmd As New OleDb.OleDbCommand
        Dim con As New OleDb.OleDbConnection
        Dim strSql As String = ""

        Try
            con.ConnectionString = AppConfig.GetConnectionString
            con.Open()
            cmd.Connection = con

            strSql = "SELECT NVL(TBC_APPROVED,'N') TBC_APPROVED "
            strSql = strSql & "FROM THEATBOOKRESOURCESDETL "
            strSql = strSql & "WHERE THEATBOOKRESOURCESDETL.TB_SLNO = ? "
            strSql = strSql & "AND THEATBOOKRESOURCESDETL.do_code   =? "
            strSql = strSql & "AND THEATBOOKRESOURCESDETL.TBC_TYPE   = ? "
            strSql = strSql & "AND THEATBOOKRESOURCESDETL.MH_CODE   = ? "

            cmd.CommandText = strSql
            AddSqlTextParameter(cmd, tbSlno)
            AddSqlTextParameter(cmd, doCode)
            AddSqlTextParameter(cmd, resType)
            ' The hospital code comes from Session("HoCode") rather than from an argument, so this
            ' needs a live session. Its placeholder is last to match MH_CODE's position in the
            ' SQL.
            AddSqlTextParameter(cmd, HttpContext.Current.Session("HoCode"))
            Return cmd.ExecuteScalar()

        Catch ex As Exception
            AppConfig.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            con.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Upserts each checklist answer. It counts existing rows on booking, question serial,
    ''' checklist id and hospital, then updates them if the count is above zero or inserts a new row
    ''' otherwise. The whole list shares one transaction and returns True only after commit.
    ''' </summary>
    Public Function SavePreOperativeCheckList(ByVal listPreOPCheckList As Generic.List(Of PreOperativeCheckListDTO)) As Boolean


        Dim AppConfig As New AppSettings
        Dim cmd As New OleDb.OleDbCommand
        Dim con As New OleDb.OleDbConnection
        Dim trans As OleDb.OleDbTransaction
        Dim param As OleDbParameter
        Dim strSql As String = ""
        con.ConnectionString = AppConfig.GetConnectionString
        con.Open()
        cmd.Connection = con
        trans = con.BeginTransaction
        cmd.Transaction = trans
        Try

            For Each _dtoPreOPCheckList In listPreOPCheckList
                Dim dtoPreOPCheckList As PreOperativeCheckListDTO = _dtoPreOPCheckList
                With dtoPreOPCheckList
                    cmd.Parameters.Clear()
                    strSql = "                      SELECT COUNT (*)"
                    strSql = strSql & "    FROM THEATBOOKCHECKLISTDETL"
                    strSql = strSql & "   WHERE     TB_SLNO = ?"
                    strSql = strSql & "         AND CCN_SLNO = ?"
                    strSql = strSql & "         AND CCC_CHECKLISTID = ?"
                    strSql = strSql & "         AND MH_CODE = ?"

                    cmd.CommandText = strSql
                    ' Keys are trimmed identically in this lookup and in the later write, so
                    ' padded input still matches the stored row.
                    AddSqlTextParameter(cmd, .TaterBookSlno.Trim)
                    AddSqlTextParameter(cmd, .QuestSlno.Trim)
                    AddSqlTextParameter(cmd, .CheckListtype.Trim)
                    AddSqlTextParameter(cmd, .MultiHospitalCode.Trim)
                    Dim result As Object = cmd.ExecuteScalar()

                    cmd.Parameters.Clear()
                    ' COUNT(*) always returns one row, so result is a number here. Any count above
                    ' zero, including duplicates, takes the update path, and the update then
                    ' changes every matching row.
                    If result > 0 Then
                        strSql = "  update THEATBOOKCHECKLISTDETL set TBC_ANSWER=?,"
                        strSql = strSql & "   TBC_YESANS=?,"
                        strSql = strSql & "   TBC_NOANS=?,TBD_EDDATE=sysdate"
                        strSql = strSql & "   where TB_SLNO=? and CCN_SLNO=?"
                        strSql = strSql & "   and CCC_CHECKLISTID = ?  AND MH_CODE = ? "

                        ' Answer is bound untrimmed, while YesAnswer and NoAnswer are trimmed and
                        ' bound as explicit VarChar parameters. After them come the four WHERE
                        ' keys, in the same order as the count query.
                        AddSqlTextParameter(cmd, .Answer)

                        ' The parameter name "?" is ignored for OLE DB positional binding. Only
                        ' the order in which parameters are added matters.
                        param = New OleDbParameter("?", OleDbType.VarChar)
                        param.Value = .YesAnswer.Trim
                        cmd.Parameters.Add(param)

                        param = New OleDbParameter("?", OleDbType.VarChar)
                        param.Value = .NoAnswer.Trim
                        cmd.Parameters.Add(param)

                        AddSqlTextParameter(cmd, .TaterBookSlno.Trim)
                        AddSqlTextParameter(cmd, .QuestSlno.Trim)
                        AddSqlTextParameter(cmd, .CheckListtype.Trim)
                        AddSqlTextParameter(cmd, .MultiHospitalCode.Trim())

                    Else
                        ' Insert path: TBD_DATE comes from the DTO's BookDate and TBD_EDDATE from
                        ' the database clock, so the two dates can differ.
                        strSql = " INSERT INTO THEATBOOKCHECKLISTDETL (TB_SLNO,"
                        strSql = strSql & "                         CCN_SLNO,"
                        strSql = strSql & "                         CCC_CHECKLISTID,"
                        strSql = strSql & "                         TBD_DATE,"
                        strSql = strSql & "                         TBC_ANSWER,"
                        strSql = strSql & "                         TBC_YESANS,"
                        strSql = strSql & "                         TBC_NOANS,"
                        strSql = strSql & "                         US_CODE,"
                        strSql = strSql & "                         TBD_EDDATE,"
                        strSql = strSql & "                         MH_CODE)"
                        strSql = strSql & "      VALUES (?,"
                        strSql = strSql & "                 ?,"
                        strSql = strSql & "                 ?,"
                        ' The format string uses a 12-hour clock with an AM/PM designator,
                        ' matching the Oracle mask; for example, 14:07:09 is written as 02:07:09
                        ' PM. InvariantCulture keeps the '/' separator and the AM/PM text fixed
                        ' whatever the server culture is.
                        strSql = strSql & "                 to_date('" & .BookDate.ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) & "','dd/mm/yyyy HH:MI:SS AM'),"
                        strSql = strSql & "                 ?,"
                        strSql = strSql & "              ?,"
                        strSql = strSql & "             ?,"
                        strSql = strSql & "                 ?,"
                        strSql = strSql & "               sysdate,"
                        strSql = strSql & "                 ?)"

                        ' Eight parameters fill the eight placeholders around the date literal and
                        ' sysdate: three keys, three answers, user code and hospital code.
                        AddSqlTextParameter(cmd, .TaterBookSlno.Trim)
                        AddSqlTextParameter(cmd, .QuestSlno.Trim)
                        AddSqlTextParameter(cmd, .CheckListtype.Trim)
                        AddSqlTextParameter(cmd, .Answer)

                        param = New OleDbParameter("?", OleDbType.VarChar)
                        param.Value = .YesAnswer.Trim
                        cmd.Parameters.Add(param)

                        param = New OleDbParameter("?", OleDbType.VarChar)
                        param.Value = .NoAnswer.Trim
                        cmd.Parameters.Add(param)

                        AddSqlTextParameter(cmd, .UserCode.Trim)
                        AddSqlTextParameter(cmd, .MultiHospitalCode.Trim)

                    End If

                    ' The same command serves the count query and the write. Parameters are
                    ' cleared between them, so only this statement's values are bound.
                    cmd.CommandText = strSql
                    cmd.ExecuteNonQuery()

                End With

            Next
            ' Commit happens after the last item. An exception on any item leaves none of the
            ' answers saved.
            trans.Commit()
            con.Close()
            Return True
        Catch ex As Exception
            trans.Rollback()

            AppConfig.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")

            Return False
        Finally
            cmd.Dispose()
            con.Dispose()
        End Try

    End Function
    ''' <summary>
    ''' Returns the distinct checklist groups that contain at least one active question (CCC_STATUS
    ''' 'Y') for the given checklist id and module code, linked through the group mapping table.
    ''' Descriptions are shown in initcap and sorted by description. Returns Nothing after logging
    ''' an error.
    ''' </summary>
    Public Function GetCheckListGroup(ByVal ModuleCode As String, ByVal CheckListType As String, Optional ByVal _Filter As String = "") As DataTable

        Dim dt As New DataTable

        Dim AppConfig As New AppSettings

        Dim cmd As New OleDb.OleDbCommand
        Dim con As New OleDb.OleDbConnection

        Dim strSql As String = ""
        Try
            con.ConnectionString = AppConfig.GetConnectionString
            con.Open()
            cmd.Connection = con

            strSql = strSql & "               SELECT DISTINCT CHKLISTGROUPMAPPING.CG_CODE, initcap(CHKLISTGROUP.CGC_DESC) CGC_DESC"
            strSql = strSql & "    FROM CHKLISTGROUP, CHKLISTGROUPMAPPING, COMMONCHECKLIST"
            strSql = strSql & "   WHERE     CHKLISTGROUP.CG_CODE = CHKLISTGROUPMAPPING.CG_CODE"
            strSql = strSql & "         AND COMMONCHECKLIST.CCN_SLNO = CHKLISTGROUPMAPPING.CCN_SLNO"
            strSql = strSql & "         AND COMMONCHECKLIST.CCC_CHECKLISTID = ?"
            strSql = strSql & " and COMMONCHECKLIST.CCC_MODULECODE=?"
            strSql = strSql & "         AND COMMONCHECKLIST.CCC_STATUS = 'Y'"

            ' _Filter is appended raw after the last condition and before ORDER BY, so it must
            ' begin with its own AND. It must not add '?' placeholders, because only the two
            ' values below are bound.
            If _Filter.Trim.Length > 0 Then
                strSql = strSql & _Filter.Trim
            End If

            strSql = strSql & "     ORDER BY CGC_DESC"
            cmd.CommandText = strSql
            ' The checklist type is bound before the module code because CCC_CHECKLISTID appears
            ' before CCC_MODULECODE in the SQL.
            AddSqlTextParameter(cmd, CheckListType.Trim)
            AddSqlTextParameter(cmd, ModuleCode.Trim)

            ' The reader is closed by Using before Finally disposes the connection, and dt already
            ' holds every row by then.
            Using dr As OleDbDataReader = cmd.ExecuteReader
                dt.Load(dr)
            End Using

            Return dt
        Catch ex As Exception
            AppConfig.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            con.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Lists every active question for the module and left-outer-joins any answers saved for the
    ''' booking and checklist type. For example, a module with ten active questions and three
    ''' answered returns ten rows, seven of them with null TBC_ columns. Rows are ordered by
    ''' CCN_ORDERNO.
    ''' </summary>
    Public Function GetCheckList(ByVal ModuleCode As String, ByVal BookSlno As String, ByVal CheckListType As String, Optional ByVal _Filter As String = "") As DataTable

        Dim dt As New DataTable

        Dim AppConfig As New AppSettings

        Dim cmd As New OleDb.OleDbCommand
        Dim con As New OleDb.OleDbConnection

        Dim strSql As String = ""
        Try
            con.ConnectionString = AppConfig.GetConnectionString
            con.Open()
            cmd.Connection = con

            strSql = "                SELECT COMMONCHECKLIST.CCN_SLNO,"
            strSql = strSql & "           CCC_DESC,"
            strSql = strSql & "           CCC_GENDERTYPE,"
            strSql = strSql & "           CCC_ANSWER,"
            strSql = strSql & "           CCC_YESQUEST,"
            strSql = strSql & "           CCC_NOQUEST,"
            strSql = strSql & "           CCN_ORDERNO,"
            strSql = strSql & "           THEATBOOKCHECKLISTDETL.TBC_ANSWER,"
            strSql = strSql & "           THEATBOOKCHECKLISTDETL.TBC_YESANS,"
            strSql = strSql & "           THEATBOOKCHECKLISTDETL.TBC_NOANS"
            strSql = strSql & "              FROM COMMONCHECKLIST,THEATBOOKCHECKLISTDETL"
            strSql = strSql & "     WHERE CCC_STATUS = 'Y' AND CCC_MODULECODE = ?"
            strSql = strSql & "     and COMMONCHECKLIST.CCN_SLNO=THEATBOOKCHECKLISTDETL.CCN_SLNO(+)"
            ' Marking TB_SLNO and CCC_CHECKLISTID with (+) puts these conditions into the outer
            ' join. They choose which answers attach to each question rather than dropping
            ' unanswered questions. The join does not compare MH_CODE.
            strSql = strSql & "and THEATBOOKCHECKLISTDETL.TB_SLNO(+)=?"
            strSql = strSql & " and THEATBOOKCHECKLISTDETL.CCC_CHECKLISTID(+)=?"
            ' A filter appended here on THEATBOOKCHECKLISTDETL columns without (+) turns the outer
            ' join into an inner one and drops unanswered questions.
            If _Filter.Trim.Length > 0 Then
                strSql = strSql & _Filter.Trim
            End If
            strSql = strSql & "     ORDER BY CCN_ORDERNO"
            cmd.CommandText = strSql
            ' Binding follows the placeholder order in the SQL: module code, then booking number,
            ' then checklist type.
            AddSqlTextParameter(cmd, ModuleCode.Trim)
            AddSqlTextParameter(cmd, BookSlno.Trim)
            AddSqlTextParameter(cmd, CheckListType.Trim)

            Using dr As OleDbDataReader = cmd.ExecuteReader
                dt.Load(dr)
            End Using

            Return dt
        Catch ex As Exception
            AppConfig.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Nothing is returned after an error, so callers must check for it before reading
            ' rows.
            Return Nothing
        Finally
            cmd.Dispose()
            con.Dispose()
        End Try

    End Function

End Class
