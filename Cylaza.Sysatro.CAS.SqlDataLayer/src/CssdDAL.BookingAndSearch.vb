' Reads and writes sterilization runs and equipment bookings in an Oracle database over OLE DB,
' covering header and item lookups, a filtered sterilization grid, next-number generation,
' recording a finished cycle, and saving bookings. Every method opens its own connection from
' AppSettings.GetConnectionString and disposes the command and connection in Finally. SQL text is
' built by concatenation, and positional "?" parameters are added in the same order their
' placeholders are appended. On any exception, readers pass the message, method name and request
' URL to SaveTextToFile and return Nothing, while the two writers roll back their transaction and
' return False. Bookings tie the methods together: SaveCSSDbooking inserts them,
' checkWhetherBooked and GetPersonName find them by machine and exact start time, and
' UpdateBatchNoExpiry sets their CSC_ITEMADDED to 'C', which removes the run from the
' "ProcessStart" grid that lists only 'Y'.
Imports System
Imports System.Collections.Generic
Imports System.Data
Imports System.Data.OleDb
Imports System.Web
Imports System.IO
Imports System.Globalization
Imports System.Text.RegularExpressions
Imports Cylaza.Sysatro.CAS.Core
Partial Public Class CssdDAL
    ''' <summary>
    ''' Returns a table holding STN_SLNO when a sterilization master row has that serial, so the
    ''' caller can test for existence by row count. Only senderName "ProcessStart" builds a query.
    ''' With the default "" or any other value the command text stays empty, ExecuteReader raises an
    ''' error, and the Catch logs it and returns Nothing.
    ''' </summary>
    Public Function HeaderSearchResultDATA(ByVal serialno As Integer, Optional ByVal senderName As String = "") As DataTable
        Dim objAppSettings As New AppSettings
        Dim cmdToExecute_invmast As OleDbCommand = New OleDbCommand()
        Dim SqlConn As OleDbConnection = New OleDbConnection()
        Dim ResultDt As New DataTable
        Dim strSql As String = ""
        Try
            SqlConn.ConnectionString = objAppSettings.GetConnectionString()
            SqlConn.Open()
            cmdToExecute_invmast.Connection = SqlConn

            Select Case senderName
                Case "ProcessStart"
                    strSql = "Select STN_SLNO from CSSDSTERILIZATIONMAST where STN_SLNO=" & serialno

            End Select


            cmdToExecute_invmast.CommandText = strSql


            Dim dReader As OleDbDataReader = cmdToExecute_invmast.ExecuteReader()
            ' Load consumes the whole reader. Disposing it in this inner Finally releases it even
            ' when Load throws, and before the outer Finally disposes the connection.
            Try
                ResultDt.Load(dReader)
            Finally
                ' Always call Close when done reading.
                If (dReader IsNot Nothing) Then
                    dReader.Dispose()

                End If
            End Try

            Return ResultDt
        Catch ex As Exception
            ' The log text joins the class name, method name, exception message and the request's
            ' raw URL. The caller receives Nothing instead of the exception, so it must test the
            ' result before use.
            objAppSettings.SaveTextToFile("Method : " & _
            System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & _
            System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & _
            ex.Message & " Exception Path : " & _
            HttpContext.Current.Request.RawUrl & " - " & _
            System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmdToExecute_invmast.Dispose()
            SqlConn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Computes the next sterilization serial as the highest STN_SLNO plus one, or 1 when the table
    ''' is empty through NVL. The number is left-padded by prepending eight zeros, and the last
    ''' NoOfDigits characters are kept through a negative substr start. For example, with a maximum
    ''' of 41 and NoOfDigits 5, '0000000042' becomes '00042'. With NoOfDigits 0 the start is 0,
    ''' which Oracle reads as 1, so the whole padded string is returned.
    ''' </summary>
    Function NextDocNo(ByVal NoOfDigits As Integer) As String
        Dim objAppSettings As New AppSettings
        Dim cmdToExecute_invmast As OleDbCommand = New OleDbCommand()
        Dim SqlConn As OleDbConnection = New OleDbConnection()
        Dim ResultDt As New DataTable
        Dim strSql As String = ""
        Try
            Dim autocode As String = ""

            SqlConn.ConnectionString = objAppSettings.GetConnectionString()
            SqlConn.Open()
            cmdToExecute_invmast.Connection = SqlConn

            strSql = "Select substr( '00000000'||NVL(Max(STN_SLNO)+1,1),0-" & NoOfDigits & ") NextDocNo from CSSDSTERILIZATIONMAST"

            cmdToExecute_invmast.CommandText = strSql
            ' ExecuteScalar returns an Object, which is converted implicitly to String here.
            autocode = cmdToExecute_invmast.ExecuteScalar
            Return autocode

        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & _
                    System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & _
                    System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & _
                    ex.Message & " Exception Path : " & _
                    HttpContext.Current.Request.RawUrl & " - " & _
                    System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmdToExecute_invmast.Dispose()
            SqlConn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns the rows for the sterilization grid. SenderName selects the base query and its GROUP
    ''' BY/ORDER BY tail. Each filter argument that is set appends an " AND " clause, and the tail
    ''' is added last so every filter lands in WHERE before GROUP BY. Both base queries end inside a
    ''' WHERE, which is why the " AND " prefix always joins correctly.
    ''' </summary>
    Public Function SearchGridInfo(ByVal Serial As Integer, ByVal Machine As String, ByVal ScheduleDate As DateTime, ByVal TimeSlot As String, ByVal Duration As Integer, ByVal ProcessdedBy As String, ByVal SenderName As String, Optional viewTypeInfo As String = "") As DataTable
        Dim objAppSettings As New AppSettings
        Dim cmdToExecute_invmast As OleDbCommand = New OleDbCommand()
        Dim SqlConn As OleDbConnection = New OleDbConnection()
        Dim ResultDt As New DataTable
        Dim strSql As String = ""
        Dim grouprule As String = ""
        Try
            SqlConn.ConnectionString = objAppSettings.GetConnectionString()
            SqlConn.Open()
            cmdToExecute_invmast.Connection = SqlConn

            ' Any other SenderName leaves strSql and grouprule empty, so the text begins with "
            ' AND ", the database rejects it, and the Catch returns Nothing.
            Select Case SenderName
                Case "ProcessStart"
                    ' Duration is minutes, because a date difference is in days: 0.0625 days × 24
                    ' × 60 = 90. The outer join to D keeps a run with no items, giving ItemTypes 0
                    ' and TotalItems null. CSC_ITEMADDED='Y' has no (+), so only runs whose
                    ' booking row carries 'Y' are listed.
                    strSql = "select M.STN_SLNO ""Serail"",E.EQ_NAME ""Machine"",to_char(M.STD_STARTTIME, 'dd/MM/yyyy') ""ScheduledDate"",to_char(M.STD_STARTTIME, 'FMHH12FM:MIPM') ""TimeSlot"",round(((M.STD_ENDTIME-M.STD_STARTTIME)* 24 * 60),0) ""Duration"",EMPM.EMC_NAME ""ProcessedBy"", count(D.IT_CODE) ""ItemTypes"", sum(D.STN_QTY) ""TotalItems"" from CSSDSTERILIZATIONMAST M, CSSDSTERILIZATIONDETL  D, EQUIPMENTS  E, EMPMASTER EMPM,CSSDBOOKING where EMPM.EM_CODE(+)=M.STC_PROCESSEDBY and  E.EQ_CODE(+) = M.EQ_CODE and M.STN_SLNO=D.STN_SLNO(+)  AND M.CSN_SLNO=CSSDBOOKING.CSN_SLNO(+) AND CSSDBOOKING.CSC_ITEMADDED='Y' "

                    grouprule = "group by M.STN_SLNO,E.EQ_NAME,M.STD_STARTTIME,M.STD_ENDTIME,EMPM.EMC_NAME Order by  M.STN_SLNO desc"
                Case "ProcessEnd"
                    ' Adds batch, expiry and the booking serial, and has no booking join, so every
                    ' run is listed unless viewTypeInfo "no" narrows it.
                    strSql = "select M.STN_SLNO ""Serail"",E.EQ_NAME ""Machine"",to_char(M.STD_STARTTIME, 'dd/MM/yyyy') ""ScheduledDate"",to_char(M.STD_STARTTIME, 'FMHH12FM:MIPM') ""TimeSlot"",round(((M.STD_ENDTIME-M.STD_STARTTIME)* 24 * 60),0) ""Duration"",EMPM.EMC_NAME ""ProcessedBy"", count(D.IT_CODE) ""ItemTypes"", sum(D.STN_QTY) ""TotalItems"",M.STC_BATCHNO ""BatchNo"", to_char(M.STD_EXPIRYDATE,'dd/MM/yyyy') ""Expiry"",  M.CSN_SLNO ""Appointmentno"" from CSSDSTERILIZATIONMAST M, CSSDSTERILIZATIONDETL  D, EQUIPMENTS  E, EMPMASTER EMPM where EMPM.EM_CODE(+)=M.STC_PROCESSEDBY and  E.EQ_CODE(+) = M.EQ_CODE and M.STN_SLNO=D.STN_SLNO(+)  "

                    grouprule = "group by M.STN_SLNO,E.EQ_NAME,M.STD_STARTTIME,M.STD_ENDTIME,EMPM.EMC_NAME,M.STC_BATCHNO,M.STD_EXPIRYDATE,M.CSN_SLNO Order by  M.STN_SLNO desc"


            End Select


            ' A Serial of zero or less means no serial filter; Duration below follows the same
            ' rule.
            If Serial > 0 Then
                strSql = strSql & " AND "
                strSql = strSql & "M.STN_SLNO = " & Serial
            End If
            ' OLE DB binds "?" by position, so parameters are added here, then for TimeSlot, then
            ' for ProcessdedBy, exactly as their clauses are appended. Upper(initcap(x)) equals
            ' Upper(x), so with the uppercased argument this is a case-insensitive substring
            ' match.
            If Machine <> "" Then
                strSql = strSql & " AND "
                strSql = strSql & "Upper(initcap(E.EQ_NAME)) like '%' || ? || '%'"
                cmdToExecute_invmast.Parameters.AddWithValue("?", Machine.ToUpper())
            End If

            ' The default DateTime means no date filter. The date is turned into text by VB's
            ' conversion under the current culture, which omits a midnight time. It fits the
            ' 'MM/DD/YYYY' mask only when that culture writes the month first. trunc drops the
            ' start time, so any start on that day matches.
            If ScheduleDate <> Nothing Then
                strSql = strSql & " AND "
                strSql = strSql & "trunc(M.STD_STARTTIME) = to_date('" & ScheduleDate & "','MM/DD/YYYY')"
            End If
            ' TimeSlot must have the grid's own form: 'FMHH12FM:MIPM' has no leading hour zero,
            ' two-digit minutes and no space, so 2:05 in the afternoon is '2:05PM'.
            If TimeSlot <> "" Then
                strSql = strSql & " AND "
                strSql = strSql & "to_char(M.STD_STARTTIME, 'FMHH12FM:MIPM') = ?"
                cmdToExecute_invmast.Parameters.AddWithValue("?", TimeSlot)
            End If
            ' Compared in the same rounded whole minutes as the Duration column.
            If Duration > 0 Then
                strSql = strSql & " AND "
                strSql = strSql & "round(((M.STD_ENDTIME-M.STD_STARTTIME)* 24 * 60),0) = " & Duration
            End If
            If ProcessdedBy <> "" Then
                strSql = strSql & " AND "
                strSql = strSql & "Upper(initcap(EMPM.EMC_NAME)) like '%' || ? || '%'"
                cmdToExecute_invmast.Parameters.AddWithValue("?", ProcessdedBy.ToUpper())
            End If

            ' Only "no" adds a clause, keeping runs with neither batch nor expiry recorded. "yes",
            ' "all" and any other value leave the query unchanged.
            If viewTypeInfo <> "" Then

                Select Case viewTypeInfo
                    Case "yes"

                    Case "no"
                        strSql = strSql & " AND "
                        strSql = strSql & "M.STC_BATCHNO  IS  NULL and M.STD_EXPIRYDATE IS NULL"

                    Case "all"

                End Select
            End If



            strSql = strSql & " " & grouprule
            cmdToExecute_invmast.CommandText = strSql

            Dim dReader As OleDbDataReader = cmdToExecute_invmast.ExecuteReader()
            Try
                ResultDt.Load(dReader)
            Finally
                ' Always call Close when done reading.
                If (dReader IsNot Nothing) Then
                    dReader.Dispose()
                End If
            End Try

            Return ResultDt
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & _
            System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & _
            System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & _
            ex.Message & " Exception Path : " & _
            HttpContext.Current.Request.RawUrl & " - " & _
            System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmdToExecute_invmast.Dispose()
            SqlConn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns one of two result sets for a single run. "CSSDprocessStartHDR" gives its header with
    ''' machine and operator codes, batch, expiry, actual start and end, and cycle readings.
    ''' "CSSDprocessStartDTL" gives its item lines. Any other senderName leaves the command empty
    ''' and ends in the Catch with Nothing.
    ''' </summary>
    Public Function HeaderSearchResult(ByVal Serial As Integer, ByVal senderName As String) As DataTable
        Dim objAppSettings As New AppSettings
        Dim cmdToExecute_invmast As OleDbCommand = New OleDbCommand()
        Dim SqlConn As OleDbConnection = New OleDbConnection()
        Dim ResultDt As New DataTable
        Dim strSql As String = ""
        Try
            SqlConn.ConnectionString = objAppSettings.GetConnectionString()
            SqlConn.Open()
            cmdToExecute_invmast.Connection = SqlConn

            Select Case senderName
                Case "CSSDprocessStartHDR"
                    ' These joins have no (+), so a run lacking an equipment row or processed-by
                    ' employee returns no row, unlike the grid. ScheduledDate is returned as a
                    ' date value, not text.
                    strSql = "select M.STN_SLNO ""Serial"",E.EQ_NAME ""Machine"",E.EQ_Code ""Mcode"",M.STD_STARTTIME ""ScheduledDate"",to_char(M.STD_STARTTIME, 'FMHH12FM:MIPM') ""TimeSlot"",round(((M.STD_ENDTIME-M.STD_STARTTIME)* 24 * 60),0) ""Duration"",EMPM.EMC_NAME ""ProcessedBy"",EMPM.EM_CODE ""PBYcode"",M.STC_BATCHNO,TO_CHAR(M.STD_EXPIRYDATE,'DD/MM/YYYY')STD_EXPIRYDATE,TO_CHAR(M.STD_REALSTARTTIME,'DD/MM/YYYY hh:mi PM')STD_REALSTARTTIME,TO_CHAR(M.STD_REALENDTIME,'DD/MM/YYYY hh:mi PM')STD_REALENDTIME,"
                    strSql = strSql & " STN_PREVACCUM,STN_STERILTEMP,STC_STERILPRESSURE,STN_EXUAST,STN_LASTVACCUM,STN_STERILTIME,M.CSN_HUMIDITY from CSSDSTERILIZATIONMAST M, EQUIPMENTS  E, EMPMASTER EMPM where EMPM.EM_CODE=M.STC_PROCESSEDBY and  E.EQ_CODE = M.EQ_CODE and M.STN_SLNO=" & Serial & ""
                Case "CSSDprocessStartDTL"
                    ' ROW_NUMBER follows the same order as the final ORDER BY, so SLno counts 1..n
                    ' down the list. Each scalar subquery must find at most one PRODUCTIONMAST row
                    ' per item and batch, otherwise Oracle raises an error. When none is found,
                    ' EXPDATE and BQTY are null.
                    strSql = "select ROW_NUMBER()  OVER (ORDER BY M.ITC_DESC ASC) ""SLno"", D.IT_Code ""ItemCode"",M.ITC_DESC ""ItemName"", D.PMC_BATCHNO ""Batch"", STN_QTY ""Qty"", (SELECT PRODUCTIONMAST.PMD_EXPDATE FROM PRODUCTIONMAST WHERE PRODUCTIONMAST.IT_CODE=D.IT_CODE AND PRODUCTIONMAST.PMC_BATCHNO= D.PMC_BATCHNO) ""EXPDATE"", (SELECT PRODUCTIONMAST.PMN_QTY FROM PRODUCTIONMAST WHERE PRODUCTIONMAST.IT_CODE=D.IT_CODE AND PRODUCTIONMAST.PMC_BATCHNO= D.PMC_BATCHNO) ""BQTY"" from CSSDSTERILIZATIONDETL D, MEDDESC M where M.IT_CODE=D.IT_CODE and D.STN_SLNO=" & Serial & " order by M.ITC_DESC"
            End Select
            cmdToExecute_invmast.CommandText = strSql

            Dim dReader As OleDbDataReader = cmdToExecute_invmast.ExecuteReader()
            Try
                ResultDt.Load(dReader)
            Finally
                ' Always call Close when done reading.
                If (dReader IsNot Nothing) Then
                    dReader.Dispose()
                End If
            End Try
            Return ResultDt
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & _
                    System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & _
                    System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & _
                    ex.Message & " Exception Path : " & _
                    HttpContext.Current.Request.RawUrl & " - " & _
                    System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmdToExecute_invmast.Dispose()
            SqlConn.Dispose()
        End Try
    End Function


    ''' <summary>
    ''' Records a finished cycle in one transaction: it updates the run's master row, sets the
    ''' linked booking's CSC_ITEMADDED to 'C', and marks each sterilized kit's production batch with
    ''' PMC_CSSDSTATUS 'Y'. A DocNo of zero or less skips every statement but still commits and
    ''' returns True.
    ''' </summary>
    Public Function UpdateBatchNoExpiry(ByVal DocNo As Integer, ByVal BatchNo As String, ByVal expiryDate As DateTime, appointmentNo As Long, ByVal endtime As DateTime, ByVal Pressure As String, PreVaccum As Double, LastVaccum As Double, Exuast As Double, Temp As Double, Time As Double, ByVal humidity As Double, Optional ByVal SterilizedKits As List(Of CSSDSterilizedKits) = Nothing) As Boolean
        Dim objAppSettings As New AppSettings
        Dim trans As OleDbTransaction
        Dim SQLString As String
        Dim SqlConn As OleDbConnection = New OleDbConnection()
        Dim SqlCmd As OleDbCommand = New OleDbCommand()
        SQLString = ""
        ' The connection and transaction start outside Try, so a failure here goes to the caller
        ' unlogged, and Rollback in the Catch always has a transaction to act on.
        SqlConn.ConnectionString = objAppSettings.GetConnectionString()
        SqlConn.Open()
        SqlCmd.Connection = SqlConn
        trans = SqlConn.BeginTransaction()
        SqlCmd.Transaction = trans
        Try
            If DocNo > 0 Then

                ' The expiry is written as invariant-culture text on a 12-hour clock and read back
                ' by the matching Oracle mask, so 15:30:00 becomes '03:30:00 PM'. This is the
                ' first placeholder.
                SQLString = "update CSSDSTERILIZATIONMAST set STC_BATCHNO=?, " & " STD_EXPIRYDATE=to_date('" & expiryDate.ToString("dd/MM/yyyy hh:mm:ss tt", CultureInfo.InvariantCulture) & "','dd/MM/yyyy hh:mi:ss PM'),"
                SqlCmd.Parameters.AddWithValue("?", BatchNo.ToUpper())


                ' Pressure is the second and last placeholder. The numeric readings are
                ' concatenated, so they take no parameter positions.
                SQLString = SQLString & " STC_STERILPRESSURE=?, " & " "
                SqlCmd.Parameters.AddWithValue("?", If(Pressure, ""))
                SQLString = SQLString & " STN_PREVACCUM=" & PreVaccum & ", " & " "
                SQLString = SQLString & " STN_LASTVACCUM=" & LastVaccum & ", " & " "
                SQLString = SQLString & " STN_EXUAST=" & Exuast & ", " & " "
                SQLString = SQLString & " STN_STERILTEMP=" & Temp & ", " & " "
                SQLString = SQLString & " STN_STERILTIME =" & Time & ", " & " "

                SQLString = SQLString & " CSN_HUMIDITY =" & humidity & " " & " "
                ' The default DateTime writes NULL, clearing any recorded real end time. Otherwise
                ' the end time is stored to the minute.
                If endtime <> Nothing Then
                    SQLString = SQLString & ", STD_REALENDTIME=to_date('" & endtime.ToString("dd/MM/yyyy hh:mm tt", CultureInfo.InvariantCulture) & "','dd/MM/yyyy hh:mi PM') "
                Else
                    SQLString = SQLString & ", STD_REALENDTIME=NULL   "
                End If
                SQLString = SQLString & " where STN_SLNO = " & DocNo

                SqlCmd.CommandText = SQLString
                SqlCmd.ExecuteNonQuery()
                ' Cleared so the booking update, which has no placeholders, carries none of the
                ' two earlier values.
                SqlCmd.Parameters.Clear()

                SQLString = ""
                ' Once the booking holds 'C', this run no longer appears in SearchGridInfo's
                ' "ProcessStart" view. The number is quoted and compared against CSN_SLNO as text.
                SQLString = "update cssdbooking set CSC_ITEMADDED='C' where CSN_SLNO='" & appointmentNo & "'"
                SqlCmd.CommandText = SQLString
                SqlCmd.ExecuteNonQuery()

                If SterilizedKits IsNot Nothing Then
                    ' The command is reused for each kit: its parameters are cleared, and two are
                    ' added in placeholder order, item then batch, with a null becoming "".
                    For Each CssdSterilizedKit As CSSDSterilizedKits In SterilizedKits
                        SQLString = "update productionmast set PMC_CSSDSTATUS='Y' where IT_CODE=? and PMC_BATCHNO=?"
                        SqlCmd.Parameters.Clear()
                        SqlCmd.Parameters.AddWithValue("?", If(CssdSterilizedKit.Item, ""))
                        SqlCmd.Parameters.AddWithValue("?", If(CssdSterilizedKit.Batch, ""))
                        SqlCmd.CommandText = SQLString
                        SqlCmd.ExecuteNonQuery()
                    Next
                End If

            End If
            ' Any failing statement above skips this and rolls back everything, including the
            ' master update.
            trans.Commit()

            SqlConn.Close()
            Return True
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & _
                                        System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & _
                                        System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & _
                                        ex.Message & " Exception Path : " & _
                                        HttpContext.Current.Request.RawUrl & " - " & _
                                        System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            trans.Rollback()
            Return False
        Finally
            SqlCmd.Dispose()
            SqlConn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' A Mode of "" inserts a new booking with the next serial. Any other Mode updates the end
    ''' time, remarks and booked-by of booking Slno, leaving its equipment and start time unchanged.
    ''' </summary>
    Public Function SaveCSSDbooking(ByVal _CSSDbookingSaveDto As CSSDbookingSaveDto, Optional ByVal Mode As String = "") As Boolean
        Dim objAppSettings As New AppSettings
        Dim trans As OleDbTransaction
        Dim SqlConn As OleDbConnection = New OleDbConnection()
        Dim SqlCmd As OleDbCommand = New OleDbCommand()
        Dim SQLString, NextDocno As String
        SQLString = ""
        NextDocno = ""
        SqlConn.ConnectionString = objAppSettings.GetConnectionString()
        SqlConn.Open()
        SqlCmd.Connection = SqlConn
        trans = SqlConn.BeginTransaction()
        SqlCmd.Transaction = trans
        Try
            If Mode = "" Then

                ' The exclusive lock lasts until commit or rollback, so a concurrent call waits
                ' here and cannot read the same maximum. NVL gives 1 on an empty table.
                SqlCmd.CommandText = "LOCK TABLE cssdbooking IN EXCLUSIVE MODE"
                SqlCmd.ExecuteNonQuery()
                SQLString = "Select NVL(Max(CSN_SLNO)+1,1) NextDocNo from cssdbooking"

                SqlCmd.CommandText = SQLString
                NextDocno = SqlCmd.ExecuteScalar
                SQLString = ""

                SQLString = "insert into cssdbooking(CSN_SLNO, EQ_CODE, CSD_STARTTIME, CSD_ENDTIME, CSC_REMARKS, CSC_BOOKEDBY, US_CODE) values("
                ' Val turns the scalar's text into a number for the quoted serial. Parameters then
                ' follow placeholder order: equipment, remarks, booked-by, user. The concatenated
                ' dates take no positions.
                SQLString = SQLString & "'" & Val(NextDocno) & "', "
                SQLString = SQLString & "?, "
                SqlCmd.Parameters.AddWithValue("?", If(_CSSDbookingSaveDto.Equipment, ""))
                ' Seconds are stored so that checkWhetherBooked and GetPersonName, which match
                ' start times to the second, can find this booking.
                SQLString = SQLString & "to_date('" & _CSSDbookingSaveDto.startTime.ToString("dd/MM/yyyy hh:mm:ss tt", CultureInfo.InvariantCulture) & "','dd/MM/yyyy hh:mi:ss PM'), "
                SQLString = SQLString & "to_date('" & _CSSDbookingSaveDto.endTime.ToString("dd/MM/yyyy hh:mm:ss tt", CultureInfo.InvariantCulture) & "','dd/MM/yyyy hh:mi:ss PM'), "
                SQLString = SQLString & "?, "
                SqlCmd.Parameters.AddWithValue("?", If(_CSSDbookingSaveDto.Remarks, ""))
                SQLString = SQLString & "?, "
                SqlCmd.Parameters.AddWithValue("?", If(_CSSDbookingSaveDto.BookedBy, ""))
                SQLString = SQLString & "?)"
                SqlCmd.Parameters.AddWithValue("?", If(_CSSDbookingSaveDto.user, ""))
                SqlCmd.CommandText = SQLString
                SqlCmd.ExecuteNonQuery()
                SQLString = ""
            Else
                SQLString = "UPDATE CSSDBOOKING SET "

                SQLString = SQLString & " CSD_ENDTIME=to_date('" & _CSSDbookingSaveDto.endTime.ToString("dd/MM/yyyy hh:mm:ss tt", CultureInfo.InvariantCulture) & "','dd/MM/yyyy hh:mi:ss PM'), "
                SQLString = SQLString & " CSC_REMARKS=?, "
                SqlCmd.Parameters.AddWithValue("?", If(_CSSDbookingSaveDto.Remarks, ""))
                SQLString = SQLString & " CSC_BOOKEDBY=? "
                SqlCmd.Parameters.AddWithValue("?", If(_CSSDbookingSaveDto.BookedBy, ""))
                SQLString = SQLString & " WHERE "
                ' The serial is concatenated, so the only parameters are remarks then booked-by,
                ' in that order.
                SQLString = SQLString & " CSN_SLNO=" & _CSSDbookingSaveDto.Slno & " "
                SqlCmd.CommandText = SQLString
                SqlCmd.ExecuteNonQuery()

            End If
            trans.Commit()

            SqlConn.Close()
            Return True
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & _
                                        System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & _
                                        System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & _
                                        ex.Message & " Exception Path : " & _
                                        HttpContext.Current.Request.RawUrl & " - " & _
                                        System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            trans.Rollback()
            Return False
        Finally
            SqlCmd.Dispose()
            SqlConn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns True when at least one booking matches. On an exception it returns Nothing, which VB
    ''' turns into False for a Boolean, so an error reads as "not booked".
    ''' </summary>
    Public Function checkWhetherBooked(ByVal MachineCode As String, ByVal startDTtime As DateTime) As Boolean
        Dim objAppSettings As New AppSettings
        Dim SqlConn As OleDbConnection = New OleDbConnection()
        Dim SqlCmd As OleDbCommand = New OleDbCommand()
        Dim SQLString As String
        Dim ResultDt As New DataTable
        SQLString = ""
        Dim returnval As Boolean = False
        Dim rowsCnt As Integer = 0
        Try

            SqlConn.ConnectionString = objAppSettings.GetConnectionString()
            SqlConn.Open()
            SqlCmd.Connection = SqlConn


            ' Only a booking on this machine with exactly this start time, to the second,
            ' counts. An overlapping booking that starts at a different time is not found. FM
            ' drops the leading zero of the hour, and the second FM keeps MI and SS at two
            ' digits. This matches .NET "h:mm:ss", so 2:05:07 in the afternoon is '2:05:07 PM'
            ' on both sides. The invariant culture writes '/' as the date separator and AM/PM
            ' as designators.
            SQLString = "select count(*) from cssdbooking B where B.eq_code=? and to_char(B.CSD_STARTTIME, 'dd/MM/yyyy FMHH12FM:MI:ss PM')='" & startDTtime.ToString("dd/MM/yyyy h:mm:ss tt", CultureInfo.InvariantCulture) & "'"
            SqlCmd.Parameters.AddWithValue("?", If(MachineCode, ""))


            SqlCmd.CommandText = SQLString

            ' The count arrives as an Object and is converted implicitly to Integer.
            rowsCnt = SqlCmd.ExecuteScalar()

            If rowsCnt > 0 Then
                returnval = True
            End If

            SqlConn.Close()
            Return returnval
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & _
                                        System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & _
                                        System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & _
                                        ex.Message & " Exception Path : " & _
                                        HttpContext.Current.Request.RawUrl & " - " & _
                                        System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")

            Return Nothing
        Finally
            SqlCmd.Dispose()
            SqlConn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the booked-by name of the booking found by checkWhetherBooked's exact machine and
    ''' start-time match, in initcap form ('JANE DOE' becomes 'Jane Doe'). If several rows match,
    ''' ExecuteScalar takes the first. On an exception it returns Nothing.
    ''' </summary>
    Public Function GetPersonName(ByVal MachineCode As String, ByVal startDTtime As DateTime) As String
        Dim objAppSettings As New AppSettings
        Dim SqlConn As OleDbConnection = New OleDbConnection()
        Dim SqlCmd As OleDbCommand = New OleDbCommand()
        Dim SQLString As String
        Dim ResultDt As New DataTable
        SQLString = ""
        Dim returnval As String = ""
        Dim rowsCnt As Integer = 0
        Try

            SqlConn.ConnectionString = objAppSettings.GetConnectionString()
            SqlConn.Open()
            SqlCmd.Connection = SqlConn


            SQLString = "select initcap(CSC_BOOKEDBY) Result from cssdbooking B where B.eq_code=? and to_char(B.CSD_STARTTIME, 'dd/MM/yyyy FMHH12FM:MI:ss PM')='" & startDTtime.ToString("dd/MM/yyyy h:mm:ss tt", CultureInfo.InvariantCulture) & "'"
            SqlCmd.Parameters.AddWithValue("?", If(MachineCode, ""))


            SqlCmd.CommandText = SQLString

            ' A missing row (Nothing) and a null booked-by (DBNull) both read as "".
            returnval = Convert.ToString(SqlCmd.ExecuteScalar())
            SqlConn.Close()
            Return returnval
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & _
                                        System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & _
                                        System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & _
                                        ex.Message & " Exception Path : " & _
                                        HttpContext.Current.Request.RawUrl & " - " & _
                                        System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")

            Return Nothing
        Finally
            SqlCmd.Dispose()
            SqlConn.Dispose()
        End Try
    End Function

End Class
