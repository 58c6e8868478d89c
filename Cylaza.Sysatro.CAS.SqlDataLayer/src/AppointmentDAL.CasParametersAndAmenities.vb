' Reads and writes per-hospital appointment-system settings and serves lookup lists (holidays,
' agents, amenities, cancellable bookings, unregistered bookings, doctors) over OleDb. Every
' method opens its own connection from AppSettings.GetConnectionString, runs its SQL and disposes
' command and connection in Finally, so no connection or state is shared between calls. Query
' results are loaded into a DataTable, or mapped row by row into CasParameters objects. On an
' exception each method logs through AppSettings.SaveTextToFile, with the method name and the
' current request URL, and then returns Nothing or False instead of rethrowing. saveCasPArameters
' is the only writer, and it wraps all of its updates in one transaction.
Imports System.Data.OleDb
Imports System.Web
Imports Cylaza.Sysatro.CAS.Core

Partial Public Class AppointmentDAL

    ''' <summary>
    ''' Returns one CasParameters for each hospital linked to the user through USERCLINICS, but only
    ''' hospitals that have an appointment counter set (MHC_CASAPPCOUNTER not null). The counter
    ''' name comes from a scalar subquery on OPCOUNTER, and the cancellation-remarks flag from one
    ''' on VW_OPPARAM. When no hospital matches, the result is an empty list rather than Nothing.
    ''' </summary>
    Public Function getCAsParameters(ByVal usercode As String) As List(Of CasParameters)

        Dim GenSettings As New AppSettings
        Dim cnSQL As New OleDbConnection
        Dim cmdSQL As New OleDbCommand
        Dim dtPatient As New DataTable
        Dim lPatDetail As CasParameters
        Dim soptions As New List(Of CasParameters)
        Dim strPatName As String = ""
        Try
            cnSQL.ConnectionString = GenSettings.GetConnectionString
            cnSQL.Open()
            cmdSQL.Connection = cnSQL

            ' The outer SELECT re-projects the inner query so that NVL can wrap the
            ' cancellationReqfrom subquery result. A hospital with no VW_OPPARAM row gets NULL
            ' from the subquery, which the outer NVL turns into 'N'.
            strPatName = "SELECT MH_CODE, "
            strPatName = strPatName & "  MHC_DESC, "
            strPatName = strPatName & "  MHC_SHOWAMINITIES, "
            strPatName = strPatName & "  MHC_LASTLABRESULTVERISMS, "
            strPatName = strPatName & "  MHC_CASAPPCOUNTER, "
            strPatName = strPatName & "  CNC_DESC, "
            strPatName = strPatName & "  NVL(cancellationReqfrom,'N') cancellationReqfrom ,CollectFees "
            strPatName = strPatName & "FROM "
            strPatName = strPatName & "  (SELECT MULTIHOSPITAL.MH_CODE, "
            strPatName = strPatName & "    MULTIHOSPITAL.MHC_DESC, "
            strPatName = strPatName & "    MULTIHOSPITAL.MHC_SHOWAMINITIES, "
            strPatName = strPatName & "    MULTIHOSPITAL.MHC_LASTLABRESULTVERISMS, "
            strPatName = strPatName & "    NVL(MULTIHOSPITAL.MHC_CASAPPCOUNTER,' ') MHC_CASAPPCOUNTER , "
            strPatName = strPatName & "    (SELECT OPCOUNTER.CNC_DESC "
            strPatName = strPatName & "    FROM OPCOUNTER "
            strPatName = strPatName & "    WHERE OPCOUNTER.CN_CODE=MULTIHOSPITAL.MHC_CASAPPCOUNTER "
            strPatName = strPatName & "    ) CNC_DESC , "
            strPatName = strPatName & "    (SELECT NVL(VW_OPPARAM.OPC_ENABLECANMASTERREM,'N') "
            strPatName = strPatName & "    FROM VW_OPPARAM "
            strPatName = strPatName & "    WHERE VW_OPPARAM.MH_CODE= MULTIHOSPITAL.MH_CODE "
            strPatName = strPatName & "    ) cancellationReqfrom,NVL(MHC_FEEFROMCAS,'N') CollectFees "
            strPatName = strPatName & "  FROM MULTIHOSPITAL,userclinics where userclinics.MH_CODE = MULTIHOSPITAL.MH_CODE"
            strPatName = strPatName & " and userclinics.US_CODE=? and  MULTIHOSPITAL.MHC_CASAPPCOUNTER is not null"
            strPatName = strPatName & "  )"

            cmdSQL.CommandText = strPatName
            ' OleDb binds "?" placeholders by position, not by name, so "US_CODE" is only a label.
            ' A Nothing user code is sent as an empty string instead of a null parameter value.
            cmdSQL.Parameters.AddWithValue("US_CODE", If(usercode, ""))
            Using myReader As OleDbDataReader = cmdSQL.ExecuteReader
                While myReader.Read
                    lPatDetail = New CasParameters

                    ' ToString on a DBNull value yields "", so nullable columns such as CNC_DESC
                    ' (no matching OPCOUNTER row) map to empty strings instead of raising.
                    lPatDetail.hocode = CStr(myReader.Item("MH_CODE").ToString)
                    lPatDetail.hospitalNAme = CStr(myReader.Item("MHC_DESC").ToString)
                    lPatDetail.showAminities = CStr(myReader.Item("MHC_SHOWAMINITIES").ToString)
                    lPatDetail.smsResults = CStr(myReader.Item("MHC_LASTLABRESULTVERISMS").ToString)
                    lPatDetail.counterCode = CStr(myReader.Item("MHC_CASAPPCOUNTER").ToString)
                    lPatDetail.counterName = CStr(myReader.Item("CNC_DESC").ToString)
                    ' The SQL's outer NVL already supplies 'N' for a missing value, so this column
                    ' arrives here as a non-null string.
                    lPatDetail.canccellationRemarks = If(IsDBNull(myReader.Item("cancellationReqfrom").ToString), "N", myReader.Item("cancellationReqfrom").ToString)
                    ' CStr without ToString works here only because the query wraps MHC_FEEFROMCAS
                    ' in NVL(...,'N'), which keeps this column non-null.
                    lPatDetail.CollectFees = CStr(myReader.Item("CollectFees"))
                    soptions.Add(lPatDetail)

                End While
            End Using

            Return soptions
        Catch ex As Exception
            GenSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' A failure and a user with no hospitals are told apart only by Nothing versus an
            ' empty list.
            Return Nothing
        Finally
            cmdSQL.Dispose()
            cnSQL.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Writes each CasParameters back across MULTIHOSPITAL, HOSPITAL, OPPARAM_MULTI and OPPARAM
    ''' inside one transaction. It returns True after the commit and False after a rollback. With
    ''' updateAppTypAndHrsOnly set, only the slot time format, the token-check flag and the standby
    ''' flag are written. There is no declared return type, so the Boolean comes back as Object.
    ''' </summary>
    Public Function saveCasPArameters(ByVal dat As List(Of CasParameters), Optional updateAppTypAndHrsOnly As Boolean = False)
        Dim oTrans As OleDbTransaction
        Dim GenSettings As New AppSettings
        Dim cnSQL As New OleDbConnection
        Dim cmdSQL As New OleDbCommand
        Dim clsFunctions As New ClassDbFunctions

        Dim strPatName As String = ""

        Try

            cnSQL.ConnectionString = GenSettings.GetConnectionString
            cmdSQL.Connection = cnSQL
            cnSQL.Open()
            ' The transaction is assigned to the command before any statement runs, because OleDb
            ' rejects commands on a connection that has a pending transaction unless the command
            ' carries that transaction.
            oTrans = cnSQL.BeginTransaction()
            cmdSQL.Transaction = oTrans

            If updateAppTypAndHrsOnly Then
                For Each ls In dat
                    strPatName = " update  HOSPITAL set HOC_CASAPPSLOTTIMEFORMAT =? where HO_CODE=?"
                    cmdSQL.CommandText = strPatName
                    ' The same command object is reused for every statement, so clearing is
                    ' required. Otherwise the positional "?" binding would pick up values left
                    ' over from the previous statement.
                    cmdSQL.Parameters.Clear()
                    cmdSQL.Parameters.AddWithValue("HOC_CASAPPSLOTTIMEFORMAT", If(ls.timeFormat, ""))
                    cmdSQL.Parameters.AddWithValue("HO_CODE", If(ls.hocode, ""))
                    cmdSQL.ExecuteNonQuery()

                    ' This update has no WHERE clause, so it sets OPC_TOKEN_CHK on every OPPARAM
                    ' row. With several items in dat, the last item's timeBasokenBase is what
                    ' remains. For example, items carrying 'T' then 'N' leave the table at 'N'.
                    strPatName = " update  OPPARAM set OPC_TOKEN_CHK =?"
                    cmdSQL.CommandText = strPatName
                    cmdSQL.Parameters.Clear()
                    cmdSQL.Parameters.AddWithValue("OPC_TOKEN_CHK", If(ls.timeBasokenBase, ""))
                    cmdSQL.ExecuteNonQuery()

                    strPatName = " update    OPPARAM_MULTI set opc_showstandbyapp=? where MH_CODE=?"
                    cmdSQL.CommandText = strPatName
                    cmdSQL.Parameters.Clear()
                    cmdSQL.Parameters.AddWithValue("opc_showstandbyapp", If(ls.Standby, ""))
                    cmdSQL.Parameters.AddWithValue("MH_CODE", If(ls.hocode, ""))
                    cmdSQL.ExecuteNonQuery()
                Next

                ' Jumps past the full-update loop straight to the commit, so the quick path
                ' touches only the three fields written above.
                GoTo etx
            End If
            For Each ls In dat
                strPatName = " update  MULTIHOSPITAL set MHC_SHOWAMINITIES=?, MHC_LASTLABRESULTVERISMS=?,MHC_FEEFROMCAS = ?"
                If ls.counterCode.ToString.Trim.Length > 0 Then strPatName = strPatName & " ,MHC_CASAPPCOUNTER=?"
                strPatName = strPatName & " where MH_CODE= ?"
                cmdSQL.CommandText = strPatName
                cmdSQL.Parameters.Clear()
                cmdSQL.Parameters.AddWithValue("MHC_SHOWAMINITIES", If(ls.showAminities, ""))
                cmdSQL.Parameters.AddWithValue("MHC_LASTLABRESULTVERISMS", If(ls.smsResults, ""))
                cmdSQL.Parameters.AddWithValue("MHC_FEEFROMCAS", If(CStr(ls.CollectFees), ""))
                If ls.counterCode.ToString.Trim.Length > 0 Then cmdSQL.Parameters.AddWithValue("MHC_CASAPPCOUNTER", ls.counterCode)
                cmdSQL.Parameters.AddWithValue("MH_CODE", If(ls.hocode, ""))
                cmdSQL.ExecuteNonQuery()

                strPatName = " update  HOSPITAL set HOC_CASAPPSLOTTIMEFORMAT =? where HO_CODE=?"
                cmdSQL.CommandText = strPatName
                cmdSQL.Parameters.Clear()
                cmdSQL.Parameters.AddWithValue("HOC_CASAPPSLOTTIMEFORMAT", If(ls.timeFormat, ""))
                cmdSQL.Parameters.AddWithValue("HO_CODE", If(ls.hocode, ""))
                cmdSQL.ExecuteNonQuery()

                ' Unlike the quick path, the full path also writes the cancellation-remarks flag
                ' alongside standby, in one statement for the hospital.
                strPatName = " update    OPPARAM_MULTI set OPC_ENABLECANMASTERREM=?,opc_showstandbyapp=? where MH_CODE=?"
                cmdSQL.CommandText = strPatName
                cmdSQL.Parameters.Clear()
                cmdSQL.Parameters.AddWithValue("OPC_ENABLECANMASTERREM", If(ls.canccellationRemarks, ""))
                cmdSQL.Parameters.AddWithValue("opc_showstandbyapp", If(ls.Standby, ""))
                cmdSQL.Parameters.AddWithValue("MH_CODE", If(ls.hocode, ""))
                cmdSQL.ExecuteNonQuery()

                strPatName = " update  OPPARAM set OPC_TOKEN_CHK =?"
                cmdSQL.CommandText = strPatName
                cmdSQL.Parameters.Clear()
                cmdSQL.Parameters.AddWithValue("OPC_TOKEN_CHK", If(ls.timeBasokenBase, ""))
                cmdSQL.ExecuteNonQuery()


            Next

' Both paths meet here, and the commit happens only if every ExecuteNonQuery succeeded. An empty
' dat list commits an empty transaction and returns True.
etx:

            oTrans.Commit()
            cnSQL.Close()
            Return True


        Catch ex As Exception

            ' oTrans is still Nothing if the failure came before BeginTransaction (for example,
            ' when Open fails), so the check keeps the handler from throwing again.
            If oTrans IsNot Nothing Then oTrans.Rollback()

            GenSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally

            cmdSQL.Dispose()
            cnSQL.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns the holiday dates and descriptions for one hospital code (matched on HOC_MHCODE),
    ''' newest first. A hospital with no holidays yields an empty table; an error yields Nothing.
    ''' </summary>
    Public Function GetHospitalHolidays(ByVal Hospital As String) As DataTable
        Dim GenSettings As New AppSettings
        Dim cnSQL As New OleDbConnection
        Dim cmdSQL As New OleDbCommand
        Dim dtSQL As New DataTable
        Dim strSQL As String = ""

        Try
            cnSQL.ConnectionString = GenSettings.GetConnectionString
            cnSQL.Open()
            cmdSQL.Connection = cnSQL

            strSQL = "   SELECT HOD_DATE, HOC_DESC "
            strSQL += "    FROM HOSPHOLIDAY "
            strSQL += "   WHERE HOC_MHCODE = ? "
            strSQL += "ORDER BY HOD_DATE DESC "

            cmdSQL.CommandText = strSQL
            cmdSQL.Parameters.AddWithValue("HOC_MHCODE", If(Hospital, ""))
            Using dr As OleDbDataReader = cmdSQL.ExecuteReader
                dtSQL.Load(dr)
            End Using

            cnSQL.Close()
            GetHospitalHolidays = dtSQL
        Catch ex As Exception
            GenSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            GetHospitalHolidays = Nothing
        Finally
            cmdSQL.Dispose()
            cnSQL.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the name and code of every active agent, optionally narrowed to names that contain
    ''' sWord, ignoring case. For example, sWord " ram " becomes the parameter "%RAM%", which is
    ''' compared against upper-cased names. A blank sWord adds no filter. A Nothing sWord throws at
    ''' Trim, and the method returns Nothing.
    ''' </summary>
    Public Function GetAgentName(ByVal sWord As String) As DataTable
        Dim GenSettings As New AppSettings
        Dim cnSQL As New OleDbConnection
        Dim cmdSQL As New OleDbCommand
        Dim lst As New List(Of UserGroupDto)
        Dim dtSQL As New DataTable
        Dim strSQL As String = ""

        Try
            cnSQL.ConnectionString = GenSettings.GetConnectionString
            cnSQL.Open()
            cmdSQL.Connection = cnSQL

            strSQL = " select AGENTS.AGC_NAME,AGENTS.AG_CODE from AGENTS  where AGENTS.AGC_ACTIVE='Y'  "
            ' The placeholder and its parameter are added together, so the query has exactly one
            ' "?" when filtered and none otherwise.
            If (sWord.Trim.Length > 0) Then
                strSQL += "      and  upper(AGENTS.AGC_NAME) like ? "
                cmdSQL.Parameters.AddWithValue("AGC_NAME", "%" & sWord.Trim.ToUpper & "%")
            End If

            cmdSQL.CommandText = strSQL
            Using dr As OleDbDataReader = cmdSQL.ExecuteReader
                dtSQL.Load(dr)
            End Using

            cnSQL.Close()
            Return dtSQL
        Catch ex As Exception
            GenSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmdSQL.Dispose()
            cnSQL.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns the code and name of every active amenity. INITCAP rewrites names in title case, so
    ''' "WHEEL CHAIR" is returned as "Wheel Chair".
    ''' </summary>
    Public Function GetAminities() As DataTable
        Dim GenSettings As New AppSettings
        Dim cnSQL As New OleDbConnection
        Dim cmdSQL As New OleDbCommand
        Dim dtSQL As New DataTable
        Dim strSQL As String = ""

        Try
            cnSQL.ConnectionString = GenSettings.GetConnectionString
            cnSQL.Open()
            cmdSQL.Connection = cnSQL

            strSQL = " SELECT AM_CODE, INITCAP (AMC_AMINITY) AMC_AMINITY "
            strSQL += "  FROM AMINITIES "
            strSQL += " WHERE AMC_ACTIVE = 'Y' "

            cmdSQL.CommandText = strSQL
            Using dr As OleDbDataReader = cmdSQL.ExecuteReader
                dtSQL.Load(dr)
            End Using

            cnSQL.Close()
            GetAminities = dtSQL
        Catch ex As Exception
            GenSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            GetAminities = Nothing
        Finally
            cmdSQL.Dispose()
            cnSQL.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns the amenity codes recorded against one booking serial at one hospital, with both
    ''' keys trimmed before binding. Passing Nothing for either key throws inside the Try, and the
    ''' method returns Nothing.
    ''' </summary>
    Public Function GetSavedAminities(ByVal BkSlno As String, ByVal MhCode As String) As DataTable
        Dim GenSettings As New AppSettings
        Dim cnSQL As New OleDbConnection
        Dim cmdSQL As New OleDbCommand
        Dim dtSQL As New DataTable
        Dim strSQL As String = ""

        Try
            cnSQL.ConnectionString = GenSettings.GetConnectionString
            cnSQL.Open()
            cmdSQL.Connection = cnSQL

            strSQL = " SELECT AM_CODE FROM APPOINTMENTAMINITIES WHERE BK_SLNO=? AND MH_CODE=? "

            cmdSQL.CommandText = strSQL
            cmdSQL.Parameters.AddWithValue("BK_SLNO", BkSlno.Trim)
            cmdSQL.Parameters.AddWithValue("MH_CODE", MhCode.ToString.Trim)
            Using dr As OleDbDataReader = cmdSQL.ExecuteReader
                dtSQL.Load(dr)
            End Using

            cnSQL.Close()
            GetSavedAminities = dtSQL
        Catch ex As Exception
            GenSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            GetSavedAminities = Nothing
        Finally
            cmdSQL.Dispose()
            cnSQL.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns the not-cancelled bookings of one doctor at one hospital within a date range,
    ''' ordered by start time, each with a display value and a billed flag. The hospital settings
    ''' are read first, because the appointment mode decides whether the range compares full
    ''' timestamps or calendar days.
    ''' </summary>
    Public Function GetAppointmentsForCancelling(ByVal sMhcode As String, ByVal sDoCode As String, ByVal dFromDate As DateTime, ByVal dToDate As DateTime) As DataTable
        Dim GenSettings As New AppSettings
        Dim cnSQL As New OleDbConnection
        Dim cmdSQL As New OleDbCommand
        Dim dtSQL As New DataTable
        Dim strSQL As String = ""

        Try
            cnSQL.ConnectionString = GenSettings.GetConnectionString
            cnSQL.Open()
            cmdSQL.Connection = cnSQL
            Dim Settings As New HospitalSettingsDto
            Dim objsettings As New SettingsDAL
            ' The settings are fetched with an empty code, so the mode is read once rather than
            ' per hospital; only AppointmentMode is used from them.
            Settings = objsettings.GetHospitalSettings("")
            strSQL = " SELECT ADVBOOKBLCK.DO_CODE,BK_SLNO, "
            strSQL += "       SALUTATION.SAC_ALIAS, "
            strSQL += "       PTC_NAME, "
            strSQL += "       PT_NO, "
            strSQL += "       PTD_DATE, "
            strSQL += "       DON_TOKEN, "
            strSQL += "       PTD_DATETIME, "
            strSQL += "       PTD_TODATETIME, "
            strSQL += "       CASE "
            ' APPOINTMENTDATA shows the start time (14:30 becomes "02:30 PM") when the hospital's
            ' token check is 'T', and otherwise shows the token number as text. This "?" is the
            ' first placeholder in the statement, which is why the OPPARAM_MH_CODE parameter is
            ' added first.
            strSQL += "          WHEN (SELECT OPC_TOKEN_CHK FROM VW_OPPARAM where MH_CODE = ? ) = 'T' "
            strSQL += "          THEN "
            strSQL += "             TO_CHAR (PTD_DATETIME, 'HH12:MI AM') "
            strSQL += "          ELSE "
            strSQL += "             TO_CHAR (DON_TOKEN) "
            strSQL += "       END "
            strSQL += "          APPOINTMENTDATA, "
            strSQL += "       CASE "
            ' BILLSTAT is 'Y' only when PTC_MARK is 'Y' and at least one VISITDETL row exists for
            ' the booking. A mark without a visit, or a visit without a mark, gives 'N'.
            strSQL += "          WHEN NVL (PTC_MARK, 'N') = 'Y' "
            strSQL += "               AND (SELECT COUNT (*) "
            strSQL += "                      FROM VISITDETL "
            strSQL += "                     WHERE VISITDETL.BK_SLNO = ADVBOOKBLCK.BK_SLNO) > 0 "
            strSQL += "          THEN "
            strSQL += "             'Y' "
            strSQL += "          ELSE "
            strSQL += "             'N' "
            strSQL += "       END "
            strSQL += "          BILLSTAT, "
            strSQL += "       DOCTOR.DOC_NAME, "
            strSQL += "       DEPARTMENT.DPC_DESC,NVL(ADC_CONSULTFEE,'N') ADC_CONSULTFEE "
            strSQL += "  FROM ADVBOOKBLCK, "
            strSQL += "       salutation, "
            strSQL += "       DOCTOR, "
            strSQL += "       SPECIALITY, "
            strSQL += "       DEPARTMENT "
            strSQL += " WHERE     ADVBOOKBLCK.DO_CODE = DOCTOR.DO_CODE "
            ' The (+) marks are Oracle outer joins, so a doctor with no specialty or department is
            ' still listed, with DPC_DESC null.
            strSQL += "       AND DOCTOR.SP_CODE = SPECIALITY.SP_CODE(+) "
            strSQL += "       AND SPECIALITY.DP_CODE = DEPARTMENT.DP_CODE(+) "
            strSQL += "       AND SALUTATION.SA_CODE = ADVBOOKBLCK.SA_CODE "
            strSQL += "       AND NVL (ADC_CANCEL, 'N') = 'N' "
            strSQL += "       AND ADVBOOKBLCK.DO_CODE = ? "
            ' In time-wise mode, a booking qualifies only if it starts at or after dFromDate and
            ' ends at or before dToDate. In date-wise mode, PTD_DATE is compared inclusively
            ' against both days. The dates are embedded as text, with the GetDateString pattern
            ' chosen to line up with each TO_DATE mask.
            If Settings.AppointmentMode = HospitalSettingsDto.AppointmentModes.TimeWiseAppointment Then
                strSQL += "       AND PTD_DATETIME >= "
                strSQL += "              TO_DATE ('" & New ClassDbFunctions().GetDateString(dFromDate, "dd/MM/yyyy hh:mm tt") & "', 'dd/MM/yyyy HH12:MI AM') "
                strSQL += "       AND PTD_TODATETIME <= "
                strSQL += "              TO_DATE ('" & New ClassDbFunctions().GetDateString(dToDate, "dd/MM/yyyy hh:mm tt") & "', 'dd/MM/yyyy HH12:MI AM') "
            Else
                strSQL += "       AND PTD_DATE >= "
                strSQL += "              TO_DATE ('" & New ClassDbFunctions().GetDateString(dFromDate, "dd/MM/yyyy") & "', 'dd/MM/yyyy') "
                strSQL += "       AND PTD_DATE <= "
                strSQL += "              TO_DATE ('" & New ClassDbFunctions().GetDateString(dToDate, "dd/MM/yyyy") & "', 'dd/MM/yyyy') "
            End If
            strSQL += "       AND MH_CODE = ? "
            strSQL += "       ORDER BY PTD_DATETIME "

            cmdSQL.CommandText = strSQL
            ' The parameters follow placeholder order: the VW_OPPARAM subquery, then DO_CODE, then
            ' MH_CODE. sMhcode is therefore bound twice.
            cmdSQL.Parameters.AddWithValue("OPPARAM_MH_CODE", If(sMhcode, ""))
            cmdSQL.Parameters.AddWithValue("DO_CODE", If(sDoCode, ""))
            cmdSQL.Parameters.AddWithValue("MH_CODE", If(sMhcode, ""))
            Using dr As OleDbDataReader = cmdSQL.ExecuteReader
                dtSQL.Load(dr)
            End Using

            cnSQL.Close()
            Return dtSQL
        Catch ex As Exception
            GenSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmdSQL.Dispose()
            cnSQL.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns the bookings that have no patient number yet (PT_NO IS NULL), with session name,
    ''' salutation, address, mobile and email, filtered by the criteria. Mobile and email fall back
    ''' to a single space when empty. The function has no declared return type and returns an Object
    ''' holding the DataTable.
    ''' </summary>
    Public Function retrivePatientAppointment(ByVal _Criteria As Criteria, Optional ByVal DoctorCode As String = "")
        Dim _filter As String = GetFilterConditions(_Criteria)
        Dim GenSettings As New AppSettings
        Dim cnSQL As New OleDbConnection
        Dim cmdSQL As New OleDbCommand
        Dim dtPatient As New DataTable
        Dim strPatName As String = ""

        Try
            cnSQL.ConnectionString = GenSettings.GetConnectionString
            cnSQL.Open()
            cmdSQL.Connection = cnSQL

            strPatName = "select PTC_NAME ApBk_PtName,SALUTATION.SAC_ALIAS,PTC_ADD1,PT_NO ApBk_PtNo,CSESSION.CSC_DESC,nvl(ADVBOOKBLCK.PTC_MOBILE,' ') ApBk_PtMobile ,nvl(PTC_EMAIL,' ') ApBk_PtEmail from ADVBOOKBLCK,CSESSION,SALUTATION "
            ' _filter is spliced in between WHERE and the join conditions. It must therefore be
            ' empty or end with a connector such as AND for the SQL to parse. No parameters are
            ' bound, so any filter values travel inside that text.
            strPatName = strPatName & " where  " & _filter & "  CSESSION.CS_CODE=ADVBOOKBLCK.CS_CODE AND ADVBOOKBLCK.PT_NO IS NULL AND SALUTATION.SA_CODE=ADVBOOKBLCK.SA_CODE"
            cmdSQL.CommandText = strPatName
            Using myReader As OleDbDataReader = cmdSQL.ExecuteReader
                dtPatient.Load(myReader)
            End Using
            cnSQL.Close()
            Return dtPatient

        Catch ex As Exception
            GenSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")

        Finally
            cmdSQL.Dispose()
            cnSQL.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns the active (DOC_STATUS 'Y'), web-app-enabled doctors of one hospital, with their
    ''' specialty description. The list can be narrowed to one doctor code and/or one specialty. The
    ''' outer join keeps doctors who have no specialty.
    ''' </summary>
    Public Function GetDoctorListForAPI(ByVal HospitalCode As String, ByVal DoctorCode As String, ByVal SpecialtyCode As String) As DataTable
        Dim GenSettings As New AppSettings
        Dim cnSQL As New OleDbConnection
        Dim cmdSQL As New OleDbCommand
        Dim dtSQL As New DataTable
        Dim strSQL As String = ""

        Try
            cnSQL.ConnectionString = GenSettings.GetConnectionString
            cnSQL.Open()
            cmdSQL.Connection = cnSQL

            strSQL = "SELECT "
            strSQL += "  VW_DOCTOR.DO_CODE, "
            strSQL += "  DOCTOR.DOC_NAME, "
            strSQL += "  DOCTOR.DOC_ALIAS, "
            strSQL += "  DOCTOR.SP_CODE, "
            strSQL += "  SPECIALITY.SPC_DESC "
            strSQL += "FROM "
            strSQL += "  VW_DOCTOR, "
            strSQL += "  DOCTOR, "
            strSQL += "  SPECIALITY "
            strSQL += "WHERE "
            strSQL += "  VW_DOCTOR.DO_CODE  = DOCTOR.DO_CODE "
            strSQL += "AND DOCTOR.SP_CODE   =SPECIALITY.SP_CODE(+) "
            strSQL += "AND  NVL(DOCTOR.DOC_STATUS,'N')= 'Y' "
            strSQL += "AND MH_CODE          =? "
            ' Each parameter is added right after its placeholder, so positions line up whichever
            ' optional filters apply. For example, DoctorCode "" with SpecialtyCode "S1" gives two
            ' placeholders, bound MH_CODE then SP_CODE. A Nothing DoctorCode or SpecialtyCode
            ' throws at Trim, and the method returns Nothing.
            cmdSQL.Parameters.AddWithValue("MH_CODE", If(HospitalCode, ""))
            strSQL += " AND VW_DOCTOR.DOC_ENABLEWEBAPP='Y' "
            If DoctorCode.Trim.Length > 0 Then
                strSQL += "AND VW_DOCTOR.DO_CODE=? "
                cmdSQL.Parameters.AddWithValue("DO_CODE", DoctorCode)
            End If
            If SpecialtyCode.Trim.Length > 0 Then
                strSQL += "AND DOCTOR.SP_CODE   =?"
                cmdSQL.Parameters.AddWithValue("SP_CODE", SpecialtyCode)
            End If
            cmdSQL.CommandText = strSQL
            Using dr As OleDbDataReader = cmdSQL.ExecuteReader
                dtSQL.Load(dr)
            End Using
            cnSQL.Close()
            Return dtSQL
        Catch ex As Exception
            GenSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmdSQL.Dispose()
            cnSQL.Dispose()
        End Try
    End Function
End Class
