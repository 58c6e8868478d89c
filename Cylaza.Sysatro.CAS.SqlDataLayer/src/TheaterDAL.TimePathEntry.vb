' Records and reads the time path of an operating-theatre booking in the THEATBOOK table, using
' OLE DB with Oracle SQL (NVL, to_date, the (+) join marker). SaveTimePathEntry takes the step
' chosen by SaveType and writes its timestamp and the code of whoever recorded it. It writes to
' every booking row grouped under the given serial number, moving TBC_STATUS forward inside one
' transaction. LoadTimePath reads all steps back for one serial number and turns the recorder
' codes into display names. Both methods open their own connection from AppSettings. On failure
' they log through AppSettings.SaveTextToFile and return a failure value instead of throwing.
Imports Cylaza.Sysatro.CAS.Core
Imports System.IO
Imports System.Data.OleDb
Imports System.Globalization
Imports System.Web

Partial Public Class TheaterDAL

#Region "Time path Entry"

    ''' <summary>
    ''' This function is used to save Time path detail.
    ''' </summary>
    Public Function SaveTimePathEntry(ByVal TheatreArrivalList As TheatreArrivalDto)
        ' Returns True when the transaction commits, which includes a blank TB_SLNO or one
        ' matching no row. Returns False after any exception, which rolls back every row updated
        ' so far.
        Dim objAppSettings As New AppSettings
        Dim sqlQuery As String = ""
        Dim sTempStatus As String = ""
        Dim dt As New DataTable
        ' One command and connection serve every statement below, so all reads and updates run
        ' inside the single transaction begun on the connection.
        Using objCommand As New OleDbCommand, objConn As New OleDbConnection
            Dim objTrans As OleDbTransaction
            objConn.ConnectionString = objAppSettings.GetConnectionString
            objConn.Open()
            objCommand.Connection = objConn
            objTrans = objConn.BeginTransaction
            ' OleDb requires the command's Transaction to be set once a transaction is pending on
            ' its connection; without this the first ExecuteReader throws.
            objCommand.Transaction = objTrans
            Try
                With TheatreArrivalList
                    ' A Nothing TB_SLNO makes Trim throw inside the Try, ending in rollback and
                    ' False. A blank one skips all work and still commits.
                    If .TB_SLNO.Trim.Length > 0 Then
                        ' NVL matches rows whose TB_SLNOUQ equals the given value, and also rows
                        ' with no TB_SLNOUQ whose own TB_SLNO does. One call can therefore update
                        ' several bookings sharing a TB_SLNOUQ group, and each match's own TB_SLNO
                        ' drives the loop.
                        sqlQuery = "SELECT  TB_SLNO FROM THEATBOOK where nvl(TB_SLNOUQ,TB_SLNO) = ? "
                        objCommand.CommandText = sqlQuery
                        objCommand.Parameters.Clear()
                        objCommand.Parameters.AddWithValue("?", .TB_SLNO)
                        Using dr As OleDbDataReader = objCommand.ExecuteReader
                            dt.Load(dr)
                        End Using
                        If dt.Rows.Count > 0 Then
                            For i As Integer = 0 To dt.Rows.Count - 1
                                Dim TB_SLNO = dt.Rows(i)("TB_SLNO")
                                ' Status is read row by row, so each booking in the group picks
                                ' its branch on its own current status.
                                sqlQuery = "SELECT TBC_STATUS FROM THEATBOOK WHERE TB_SLNO=?"
                                objCommand.CommandText = sqlQuery
                                objCommand.Parameters.Clear()
                                objCommand.Parameters.AddWithValue("?", TB_SLNO)
                                sTempStatus = objCommand.ExecuteScalar
                                ' Clearing here leaves the collection empty for the update. Its
                                ' two positional ? markers get the recorder code first and TB_SLNO
                                ' last, because OleDb binds by order, not by name.
                                objCommand.Parameters.Clear()
                                ' Once a booking has reached SRS, SRC or POE, steps are recorded
                                ' without overwriting status, except for two forward moves.
                                ' SaveType 3 turns SRS into SRC, and SaveType 7 turns SRC into
                                ' POE. A re-entered arrival therefore does not drag a surgery in
                                ' progress back to ARD.
                                If sTempStatus = "SRC" Or sTempStatus = "SRS" Or sTempStatus = "POE" Then
                                    If .SaveType = 0 Then
                                        ' The timestamp is inlined as text while only the recorder
                                        ' is bound. The invariant .NET pattern with hh and tt
                                        ' gives a 12-hour clock with AM/PM, which the Oracle mask
                                        ' HH:MI:SS AM reads back: 14:07:09 is written as 02:07:09
                                        ' PM and stored as 14:07:09. The .NET pattern and the
                                        ' Oracle mask must change together.
                                        sqlQuery = " UPDATE THEATBOOK SET TBD_ARRIVEDON=to_date('" & .ArrivedOn.ToString("dd/MM/yyyy hh:mm:ss tt", CultureInfo.InvariantCulture) & "','dd/mm/yyyy HH:MI:SS AM'),"
                                        sqlQuery = sqlQuery & "TBC_ARRIVEDBY=? WHERE TB_SLNO=?"
                                        ' A Nothing ArrivedBy is bound as an empty string; the
                                        ' other steps treat their recorder the same way.
                                        objCommand.Parameters.AddWithValue("?", If(.ArrivedBy, ""))
                                    ElseIf .SaveType = 1 Then
                                        sqlQuery = " UPDATE THEATBOOK SET TBD_PREOPENTRY=to_date('" & .PreOpEntryOn.ToString("dd/MM/yyyy hh:mm:ss tt", CultureInfo.InvariantCulture) & "','dd/mm/yyyy HH:MI:SS AM'),"
                                        sqlQuery = sqlQuery & "TBC_PREOPBY=? WHERE TB_SLNO=?"
                                        objCommand.Parameters.AddWithValue("?", If(.PreOpEntryBy, ""))
                                    ElseIf .SaveType = 2 Then
                                        sqlQuery = " UPDATE THEATBOOK SET TBD_SURGSTARTEDON=to_date('" & .SurgStartedOn.ToString("dd/MM/yyyy hh:mm:ss tt", CultureInfo.InvariantCulture) & "','dd/mm/yyyy HH:MI:SS AM'),"
                                        sqlQuery = sqlQuery & "TBC_SURGSTARTEDBY=? WHERE TB_SLNO=?"
                                        objCommand.Parameters.AddWithValue("?", If(.SurgStartedBy, ""))
                                    ElseIf .SaveType = 3 Then
                                        ' SRS advances to SRC. A booking already at SRC or POE
                                        ' keeps its status and only gets the completion time.
                                        If sTempStatus = "SRS" Then
                                            sqlQuery = " UPDATE THEATBOOK SET TBD_SURGCOMPLETEDON=to_date('" & .SurgCompletedOn.ToString("dd/MM/yyyy hh:mm:ss tt", CultureInfo.InvariantCulture) & "','dd/mm/yyyy HH:MI:SS AM'),"
                                            sqlQuery = sqlQuery & "TBC_SURGCOMPLETEDBY=?,TBC_STATUS='SRC' WHERE TB_SLNO=?"
                                            objCommand.Parameters.AddWithValue("?", If(.SurgCompletedBy, ""))
                                        Else
                                            sqlQuery = " UPDATE THEATBOOK SET TBD_SURGCOMPLETEDON=to_date('" & .SurgCompletedOn.ToString("dd/MM/yyyy hh:mm:ss tt", CultureInfo.InvariantCulture) & "','dd/mm/yyyy HH:MI:SS AM'),"
                                            sqlQuery = sqlQuery & "TBC_SURGCOMPLETEDBY=? WHERE TB_SLNO=?"
                                            objCommand.Parameters.AddWithValue("?", If(.SurgCompletedBy, ""))
                                        End If

                                    ElseIf .SaveType = 4 Then
                                        sqlQuery = " UPDATE THEATBOOK SET TBD_ANAESTARTEDON=to_date('" & .AneasStartedOn.ToString("dd/MM/yyyy hh:mm:ss tt", CultureInfo.InvariantCulture) & "','dd/mm/yyyy HH:MI:SS AM'),"
                                        sqlQuery = sqlQuery & "TBC_ANAESTARTEDBY=? WHERE TB_SLNO=?"
                                        objCommand.Parameters.AddWithValue("?", If(.AneasStartedBy, ""))
                                    ElseIf .SaveType = 5 Then
                                        sqlQuery = " UPDATE THEATBOOK SET TBD_FULLYANAESON=to_date('" & .FullyAnaesOn.ToString("dd/MM/yyyy hh:mm:ss tt", CultureInfo.InvariantCulture) & "','dd/mm/yyyy HH:MI:SS AM'),"
                                        sqlQuery = sqlQuery & "TBC_FULLYANAESBY=? WHERE TB_SLNO=?"
                                        objCommand.Parameters.AddWithValue("?", If(.FullyAnaesBy, ""))
                                    ElseIf .SaveType = 6 Then
                                        sqlQuery = " UPDATE THEATBOOK SET TBD_ANAESAWAKEDON=to_date('" & .AnaesAwakedOn.ToString("dd/MM/yyyy hh:mm:ss tt", CultureInfo.InvariantCulture) & "','dd/mm/yyyy HH:MI:SS AM'),"
                                        sqlQuery = sqlQuery & "TBC_ANAESAWAKEDBY=? WHERE TB_SLNO=?"
                                        objCommand.Parameters.AddWithValue("?", If(.AnaesAwakedBy, ""))
                                    ElseIf .SaveType = 7 Then
                                        ' Only SRC advances to POE. A booking at SRS or POE keeps
                                        ' its status while the post-op time is still stored.
                                        If sTempStatus = "SRC" Then
                                            sqlQuery = " UPDATE THEATBOOK SET TBD_POSTOPENTRY=to_date('" & .PostOpEntry.ToString("dd/MM/yyyy hh:mm:ss tt", CultureInfo.InvariantCulture) & "','dd/mm/yyyy HH:MI:SS AM'),"
                                            sqlQuery = sqlQuery & "TBC_POSTOPUSBY=?,TBC_STATUS='POE' WHERE TB_SLNO=?"
                                            objCommand.Parameters.AddWithValue("?", If(.PostOpBy, ""))
                                        Else
                                            sqlQuery = " UPDATE THEATBOOK SET TBD_POSTOPENTRY=to_date('" & .PostOpEntry.ToString("dd/MM/yyyy hh:mm:ss tt", CultureInfo.InvariantCulture) & "','dd/mm/yyyy HH:MI:SS AM'),"
                                            sqlQuery = sqlQuery & "TBC_POSTOPUSBY=? WHERE TB_SLNO=?"
                                            objCommand.Parameters.AddWithValue("?", If(.PostOpBy, ""))
                                        End If
                                    ElseIf .SaveType = 8 Then
                                        sqlQuery = " UPDATE THEATBOOK SET TBD_EXITEDON=to_date('" & .ExitedOn.ToString("dd/MM/yyyy hh:mm:ss tt", CultureInfo.InvariantCulture) & "','dd/mm/yyyy HH:MI:SS AM'),"
                                        sqlQuery = sqlQuery & "TBC_EXITEDBY=? WHERE TB_SLNO=?"
                                        objCommand.Parameters.AddWithValue("?", If(.ExitedBy, ""))
                                    End If
                                Else
                                    ' For every other status value, each step also sets the status
                                    ' it marks: 0 ARD, 1 POR, 2 SRS, 3 SRC, 4 and 5 ANS, 7 POE.
                                    ' Steps 6 and 8 leave status unchanged.
                                    If .SaveType = 0 Then
                                        sqlQuery = " UPDATE THEATBOOK SET TBD_ARRIVEDON=to_date('" & .ArrivedOn.ToString("dd/MM/yyyy hh:mm:ss tt", CultureInfo.InvariantCulture) & "','dd/mm/yyyy HH:MI:SS AM'),"
                                        sqlQuery = sqlQuery & "TBC_ARRIVEDBY=?,TBC_STATUS='ARD' WHERE TB_SLNO=?"
                                        objCommand.Parameters.AddWithValue("?", If(.ArrivedBy, ""))

                                    ElseIf .SaveType = 1 Then
                                        sqlQuery = " UPDATE THEATBOOK SET TBD_PREOPENTRY=to_date('" & .PreOpEntryOn.ToString("dd/MM/yyyy hh:mm:ss tt", CultureInfo.InvariantCulture) & "','dd/mm/yyyy HH:MI:SS AM'),"
                                        sqlQuery = sqlQuery & "TBC_PREOPBY=?,TBC_STATUS='POR' WHERE TB_SLNO=?"
                                        objCommand.Parameters.AddWithValue("?", If(.PreOpEntryBy, ""))

                                    ElseIf .SaveType = 2 Then
                                        sqlQuery = " UPDATE THEATBOOK SET TBD_SURGSTARTEDON=to_date('" & .SurgStartedOn.ToString("dd/MM/yyyy hh:mm:ss tt", CultureInfo.InvariantCulture) & "','dd/mm/yyyy HH:MI:SS AM'),"
                                        sqlQuery = sqlQuery & "TBC_SURGSTARTEDBY=?,TBC_STATUS='SRS' WHERE TB_SLNO=?"
                                        objCommand.Parameters.AddWithValue("?", If(.SurgStartedBy, ""))

                                    ElseIf .SaveType = 3 Then
                                        sqlQuery = " UPDATE THEATBOOK SET TBD_SURGCOMPLETEDON=to_date('" & .SurgCompletedOn.ToString("dd/MM/yyyy hh:mm:ss tt", CultureInfo.InvariantCulture) & "','dd/mm/yyyy HH:MI:SS AM'),"
                                        sqlQuery = sqlQuery & "TBC_SURGCOMPLETEDBY=?,TBC_STATUS='SRC' WHERE TB_SLNO=?"
                                        objCommand.Parameters.AddWithValue("?", If(.SurgCompletedBy, ""))

                                    ElseIf .SaveType = 4 Then
                                        sqlQuery = " UPDATE THEATBOOK SET TBD_ANAESTARTEDON=to_date('" & .AneasStartedOn.ToString("dd/MM/yyyy hh:mm:ss tt", CultureInfo.InvariantCulture) & "','dd/mm/yyyy HH:MI:SS AM'),"
                                        sqlQuery = sqlQuery & "TBC_ANAESTARTEDBY=?,TBC_STATUS='ANS' WHERE TB_SLNO=?"
                                        objCommand.Parameters.AddWithValue("?", If(.AneasStartedBy, ""))

                                    ' Full anaesthesia reuses ANS, so status alone cannot tell
                                    ' steps 4 and 5 apart; their timestamps can.
                                    ElseIf .SaveType = 5 Then
                                        sqlQuery = " UPDATE THEATBOOK SET TBD_FULLYANAESON=to_date('" & .FullyAnaesOn.ToString("dd/MM/yyyy hh:mm:ss tt", CultureInfo.InvariantCulture) & "','dd/mm/yyyy HH:MI:SS AM'),"
                                        sqlQuery = sqlQuery & "TBC_FULLYANAESBY=?,TBC_STATUS='ANS' WHERE TB_SLNO=?"
                                        objCommand.Parameters.AddWithValue("?", If(.FullyAnaesBy, ""))

                                    ElseIf .SaveType = 6 Then
                                        sqlQuery = " UPDATE THEATBOOK SET TBD_ANAESAWAKEDON=to_date('" & .AnaesAwakedOn.ToString("dd/MM/yyyy hh:mm:ss tt", CultureInfo.InvariantCulture) & "','dd/mm/yyyy HH:MI:SS AM'),"
                                        sqlQuery = sqlQuery & "TBC_ANAESAWAKEDBY=? WHERE TB_SLNO=?"
                                        objCommand.Parameters.AddWithValue("?", If(.AnaesAwakedBy, ""))

                                    ElseIf .SaveType = 7 Then
                                        sqlQuery = " UPDATE THEATBOOK SET TBD_POSTOPENTRY=to_date('" & .PostOpEntry.ToString("dd/MM/yyyy hh:mm:ss tt", CultureInfo.InvariantCulture) & "','dd/mm/yyyy HH:MI:SS AM'),"
                                        sqlQuery = sqlQuery & "TBC_POSTOPUSBY=?,TBC_STATUS='POE' WHERE TB_SLNO=?"
                                        objCommand.Parameters.AddWithValue("?", If(.PostOpBy, ""))

                                    ElseIf .SaveType = 8 Then
                                        sqlQuery = " UPDATE THEATBOOK SET TBD_EXITEDON=to_date('" & .ExitedOn.ToString("dd/MM/yyyy hh:mm:ss tt", CultureInfo.InvariantCulture) & "','dd/mm/yyyy HH:MI:SS AM'),"
                                        sqlQuery = sqlQuery & "TBC_EXITEDBY=? WHERE TB_SLNO=?"
                                        objCommand.Parameters.AddWithValue("?", If(.ExitedBy, ""))

                                    End If
                                End If

                                ' Bound last to fill the WHERE marker that ends every update text
                                ' built above.
                                objCommand.Parameters.AddWithValue("?", TB_SLNO)
                                objCommand.CommandText = sqlQuery
                                ' Runs once per row found by the group lookup, each time targeting
                                ' rows with that loop pass's TB_SLNO.
                                objCommand.ExecuteNonQuery()
                            Next
                        End If

                    End If
                End With
                ' Commits only after every row in the group has been updated, so the group is
                ' saved all or nothing.
                objTrans.Commit()
                objConn.Close()
                Return True
            Catch ex As Exception
                ' Undoes updates already made to earlier rows in the group. The log text below
                ' reads HttpContext.Current.Request, so this path relies on running inside a web
                ' request.
                objTrans.Rollback()
                objAppSettings.SaveTextToFile("Method : " & Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name & " : " & Reflection.MethodInfo.GetCurrentMethod.Name & " , " & "Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name, ex, "", "")
                Return False
            End Try
        End Using
    End Function

#End Region

#Region "LoadTimePath"

    ''' <summary>
    ''' Function to load TimePath
    ''' </summary>
    Public Function LoadTimePath(ByVal TheatBookSlno As String) As DataTable
        ' Returns the step columns for one booking. The table is empty when no row has this exact
        ' TB_SLNO, and Nothing after any error, so callers must tell the two cases apart.
        Dim objAppSettings As New AppSettings
        Dim oDt As DataTable = New DataTable()
        Using objCommand As New OleDbCommand, objConn As New OleDbConnection
            Dim strSQl As String = ""
            Try
                objConn.ConnectionString = objAppSettings.GetConnectionString
                objConn.Open()
                objCommand.Connection = objConn
                ' Each step pairs its TBD_ timestamp with the TBC_ code of who recorded it.
                ' Arrival, pre-op, post-op and exit codes resolve to user names, and the three
                ' anaesthesia codes resolve to doctor names. Surgery start and completion come
                ' back as codes only.
                strSQl = "SELECT TBC_STATUS,TBD_ARRIVEDON, TBC_ARRIVEDBY, INITCAP (USERS1.USC_NAME) ARRIVEDBY, "
                strSQl += "TBD_PREOPENTRY,TBC_PREOPBY,  INITCAP (USERS2.USC_NAME) PREOPENTRYBY, "
                strSQl += "TBD_SURGSTARTEDON,TBC_SURGSTARTEDBY, "
                strSQl += "TBD_SURGCOMPLETEDON,TBC_SURGCOMPLETEDBY, "
                ' NVL supplies Dr. when the doctor has no salutation alias. If the doctor row
                ' itself is missing, Oracle's concatenation treats the null name as empty, so an
                ' unrecorded anaesthetist shows as Dr. followed by a space rather than null.
                strSQl += "TBD_ANAESTARTEDON,TBC_ANAESTARTEDBY,INITCAP(NVL(SALUTATION1.SAC_ALIAS,'Dr.')) ||' ' || INITCAP(DOCTOR1.DOC_NAME)  ANAESSTARTEDBY, "
                strSQl += "TBD_FULLYANAESON,TBC_FULLYANAESBY,INITCAP(NVL(SALUTATION2.SAC_ALIAS,'Dr.')) ||' ' || INITCAP(DOCTOR2.DOC_NAME)  FULLYANAESBY, "
                strSQl += "TBD_ANAESAWAKEDON,TBC_ANAESAWAKEDBY,INITCAP(NVL(SALUTATION3.SAC_ALIAS,'Dr.')) ||' ' || INITCAP(DOCTOR3.DOC_NAME)  AWKDANEAESBY, "
                strSQl += "TBD_POSTOPENTRY,TBC_POSTOPUSBY,  INITCAP (USERS3.USC_NAME) POSTOPENTRYBY, "
                strSQl += "TBD_EXITEDON,TBC_EXITEDBY,  INITCAP (USERS4.USC_NAME) EXITBY "
                ' USERS, DOCTOR and SALUTATION are each aliased several times so that every step
                ' joins its own copy and the names do not collide.
                strSQl += "  FROM THEATBOOK, USERS USERS1, USERS USERS2,USERS USERS3,USERS USERS4, "
                strSQl += "  DOCTOR DOCTOR1,SALUTATION SALUTATION1, "
                strSQl += "  DOCTOR DOCTOR2,SALUTATION SALUTATION2 , "
                strSQl += "   DOCTOR DOCTOR3,SALUTATION SALUTATION3  "
                ' The (+) marker makes the lookup side optional, so a booking with unrecorded
                ' steps or unknown codes still returns its row, with null names.
                strSQl += "   WHERE     THEATBOOK.TBC_ARRIVEDBY = USERS1.US_CODE(+) "
                strSQl += "       AND THEATBOOK.TBC_PREOPBY = USERS2.US_CODE(+) "
                strSQl += "       AND THEATBOOK.TBC_ANAESTARTEDBY=DOCTOR1.DO_CODE(+) "
                ' Salutation is joined through the doctor copy, so each anaesthesia step gets the
                ' salutation of its own doctor.
                strSQl += "       AND DOCTOR1.SA_CODE = SALUTATION1.SA_CODE(+) "
                strSQl += "        AND THEATBOOK.TBC_FULLYANAESBY=DOCTOR2.DO_CODE(+) "
                strSQl += "       AND DOCTOR2.SA_CODE = SALUTATION2.SA_CODE(+) "
                strSQl += "        AND THEATBOOK.TBC_ANAESAWAKEDBY  =DOCTOR3.DO_CODE(+) "
                strSQl += "       AND DOCTOR3.SA_CODE = SALUTATION3.SA_CODE(+) "
                strSQl += "        AND THEATBOOK.TBC_POSTOPUSBY = USERS3.US_CODE(+) "
                strSQl += "         AND THEATBOOK.TBC_EXITEDBY = USERS4.US_CODE(+) "

                ' Matches TB_SLNO exactly; the TB_SLNOUQ grouping used when saving is not applied
                ' here.
                strSQl += "       AND TB_SLNO = ? "
                objCommand.CommandText = strSQl
                ' A Nothing serial number is bound as an empty string.
                objCommand.Parameters.AddWithValue("?", If(TheatBookSlno, ""))
                Using dr As OleDbDataReader = objCommand.ExecuteReader
                    oDt.Load(dr)
                End Using
                Return oDt
            Catch ex As Exception
                ' Logs the same way as SaveTimePathEntry, then returns Nothing instead of a table.
                objAppSettings.SaveTextToFile("Method : " & Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name & " : " & Reflection.MethodInfo.GetCurrentMethod.Name & " , " & "Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name, ex, "", "")
                Return Nothing
            End Try
        End Using
    End Function
#End Region


End Class
