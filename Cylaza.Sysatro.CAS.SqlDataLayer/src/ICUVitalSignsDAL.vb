' Reads and writes ICU nursing-chart records in an Oracle database through OLE DB, with one Save
' and one query method for each chart section. Each Save method takes DTOs, updates the row named
' by the DTO's serial when one is given, and otherwise inserts a row with a new serial. Each query
' method returns a DataTable for a patient and a day or time window. Every public method opens and
' disposes its own connection, so calls share no state. Saves run in one transaction and return
' True after commit, or roll back, log and return False; queries return Nothing on failure. Four
' Save methods write separate column groups of the same ICU_CHART rows, keyed by ICN_NO, and
' GetICUChecklist reads all of them back.
Imports System.Data.OleDb
Imports Cylaza.Sysatro.CAS.Core
Imports System.Reflection
Imports System.Web

''' <summary>
''' Has no fields. Each method builds its own AppSettings, connection and command, so an instance
''' can be created per call and calls interact only through database locks.
''' </summary>
Public Class ICUVitalSignsDAL
    ''' <summary>
    ''' Saves a batch of vital-sign readings in one transaction. A DTO with VTSLNO becomes an UPDATE
    ''' of that row; otherwise the GEN_VITAL_SLNO database function supplies its serial and a row is
    ''' inserted. DataFrom, which defaults to N, is stored in VTC_VITALFROM on insert and narrows
    ''' the UPDATE's WHERE. An update sent with a different DataFrom from the one the row was
    ''' inserted with therefore changes nothing. An empty list commits an empty transaction and
    ''' returns True.
    ''' </summary>
    Public Function SaveNSVitalSigns(ByVal vitalDtoList As List(Of ICUVitalSignsDto), Optional DataFrom As String = "N") As Boolean
        ' Supplies the connection string and, in Catch, the log writer.
        Dim appsettingsTemp As New AppSettings
        Dim strQry As String = ""
        Dim strSql As String = ""
        Dim strWhere As String = ""
        Dim VSlNo As String = ""
        Dim i As Integer = 0
        Dim theSqlConnection As New OleDbConnection
        Dim theSqlCommand As New OleDbCommand
        ' Stays Nothing until BeginTransaction succeeds, and the Catch block tests exactly that
        ' before it rolls back. A failure in Open therefore skips the rollback.
        Dim theSqlTransaction As OleDbTransaction

        Try
            theSqlConnection.ConnectionString = appsettingsTemp.GetConnectionString()
            theSqlConnection.Open()
            theSqlCommand.Connection = theSqlConnection

            'open the transaction
            theSqlTransaction = theSqlConnection.BeginTransaction()
            ' A command run on a connection that has a local transaction open must carry that
            ' transaction, or ADO.NET refuses to execute it. Every statement below reuses this one
            ' command, so setting the transaction once covers the whole loop.
            theSqlCommand.Transaction = theSqlTransaction

            ' Rows are written in list order. A failure on any row abandons the rest, and the
            ' rollback undoes the rows already written.
            For Each vitalDto As ICUVitalSignsDto In vitalDtoList
                With vitalDto
                    ' BindValue numbers placeholders from the current parameter count, so the
                    ' collection is emptied for each row. Without this, the second row's command
                    ' would still carry the first row's values ahead of its own, and OLE DB would
                    ' bind the wrong values by position.
                    theSqlCommand.Parameters.Clear()
                    ' A non-empty VTSLNO marks a reading that already exists.
                    If .VTSLNO <> "" Then
                        strQry = "UPDATE PATVITALSIGNS "
                        ' Each BindValue call appends a parameter and returns ?. VB evaluates the
                        ' concatenation left to right, so parameters follow the textual order of
                        ' the columns: temperature is p0, SBP p1, and so on. Moving a BindValue
                        ' call out of this expression would misalign every value after it.
                        strQry += " SET VTN_TEMPRATURE=" & BindValue(theSqlCommand, .Temperatue) & ",VTN_SBP=" & BindValue(theSqlCommand, .SBP) & ",VTN_DBP=" & BindValue(theSqlCommand, .DBP) & ",VTN_PULSE=" & BindValue(theSqlCommand, .Pulse) & ",VTN_RESPIRATION=" & BindValue(theSqlCommand, .Respiration) & ",VTN_SPO2=" & BindValue(theSqlCommand, .SPO2) & ", "
                        ' The ETCO2 value goes to VTN_AO2SN and HCO3 goes to VTN_BO2. The insert
                        ' below uses the same pairing, so both paths store each field in the same
                        ' column.
                        strQry += " VTN_AO2SN=" & BindValue(theSqlCommand, .ETCO2) & ",VTN_PCO2=" & BindValue(theSqlCommand, .PCO2) & ",VTN_BO2=" & BindValue(theSqlCommand, .HCO3) & ",VTN_CVP=" & BindValue(theSqlCommand, .CVP) & ",VTN_PH=" & BindValue(theSqlCommand, .pH) & ",VTN_FHS=" & BindValue(theSqlCommand, .FHS) & ", "
                        ' Inside the With block, .DataFrom is the DTO's member, not the method
                        ' parameter of the same name. The parameter is the value used for
                        ' VTC_VITALFROM.
                        strQry += " VTC_DATAFROM='" & SqlText(.DataFrom) & "',"
                        ' VT_SLNO is set to its own value, so the key does not change.
                        strQry += " US_CODE='" & SqlText(.UserCode) & "',VT_SLNO='" & SqlText(.VTSLNO) & "',"
                        strQry += " VTN_WEIGHT=" & BindValue(theSqlCommand, .Weight) & ",VTN_HEIGHT=" & BindValue(theSqlCommand, .Height) & ", VTC_BOWELWASH='" & SqlText(.BowelWash) & "', "
                        ' haveDate chooses between the caller's timestamp and the database clock.
                        If (.haveDate) Then
                            ' The update writes the time on a 24-hour clock, with HH in .NET and
                            ' hh24 in Oracle, so 14:07:09 travels as 14:07:09 with no AM/PM
                            ' marker. InvariantCulture keeps the slash and colon separators fixed
                            ' whatever the thread's culture is.
                            strQry += " VTD_DATE=to_date('" & .VitalDate.ToString("dd/MM/yyyy  HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yy  hh24:mi:ss')  "
                        Else
                            ' sysdate is the database server's clock at execution time, not the
                            ' web server's clock.
                            strQry += " VTD_DATE=sysdate"
                        End If
                        ' VT_SLNO and VTC_VITALFROM together select the row. If none matches,
                        ' ExecuteNonQuery reports zero rows and the method still returns True.
                        strQry += " WHERE VT_SLNO='" & SqlText(.VTSLNO) & "'"
                        strQry += " AND VTC_VITALFROM='" & SqlText(DataFrom) & "'"
                    Else
                        ' The database function GEN_VITAL_SLNO builds the serial from the web
                        ' server's current year and the hospital code. No BindValue has run for
                        ' this row yet, so the scalar query goes out with an empty parameter
                        ' collection.
                        strQry = "SELECT GEN_VITAL_SLNO(" & System.DateTime.Now.Year & ",'" & SqlText(.MultiHospitalCode) & "') FROM DUAL"
                        theSqlCommand.CommandText = strQry
                        ' ToString turns whatever the function returns into text, which is
                        ' embedded below as the quoted VT_SLNO.
                        VSlNo = theSqlCommand.ExecuteScalar().ToString()

                        ' Values are matched to this column list by position, so adding a column
                        ' means adding its value at the same place in VALUES.
                        strQry = "INSERT INTO PATVITALSIGNS ( "
                        strQry += "VTD_DATE,VTN_SBP,VTN_DBP,VTN_PULSE,VTN_RESPIRATION,VTN_TEMPRATURE,VTN_SPO2,VTN_AO2SN,"
                        strQry += "VTN_PCO2,VTN_BO2,VTN_CVP,VTN_PH,VTN_FHS,VTC_CANCEL,US_CODE,VT_SLNO,DO_CODE,IP_NO,VTC_DATAFROM,VTC_MHCODE,"
                        strQry += " VTN_WEIGHT,VTN_HEIGHT,VTC_VITALFROM,VTC_BOWELWASH)"
                        strQry += "VALUES ("

                        If (.haveDate) Then
                            ' The insert writes the time on a 12-hour clock. 14:07:09 becomes
                            ' 02:07:09 PM, and the AM token in Oracle's mask also accepts PM, so
                            ' the database reads it back as 14:07:09.
                            strQry += "to_date('" & .VitalDate.ToString("dd/MM/yyyy  hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy  hh:mi:ss AM') ,"
                        Else
                            ' The database clock is used when the caller gives no date.
                            strQry += "sysdate,"
                        End If

                        ' These are the first BindValue calls on this row's cleared collection, so
                        ' SBP is p0. Their order differs from the UPDATE's, which does not matter
                        ' because each statement gets its own fresh set of parameters.
                        strQry += " " & BindValue(theSqlCommand, .SBP) & "," & BindValue(theSqlCommand, .DBP) & "," & BindValue(theSqlCommand, .Pulse) & "," & BindValue(theSqlCommand, .Respiration) & "," & BindValue(theSqlCommand, .Temperatue) & ", "
                        ' The literal 'N' fills VTC_CANCEL for every new reading.
                        strQry += " " & BindValue(theSqlCommand, .SPO2) & "," & BindValue(theSqlCommand, .ETCO2) & "," & BindValue(theSqlCommand, .PCO2) & "," & BindValue(theSqlCommand, .HCO3) & "," & BindValue(theSqlCommand, .CVP) & "," & BindValue(theSqlCommand, .pH) & "," & BindValue(theSqlCommand, .FHS) & ",'N', "

                        ' VSlNo comes from the database function rather than from the caller, and
                        ' is embedded as a quoted literal without SqlText.
                        strQry += " '" & SqlText(.UserCode) & "','" & VSlNo & "','" & SqlText(.DoCode) & "','" & SqlText(.IpNo) & "','" & SqlText(.DataFrom) & "','" & SqlText(.MultiHospitalCode) & "',"
                        ' The method's DataFrom parameter is stored in VTC_VITALFROM, the column
                        ' the UPDATE branch later filters on.
                        strQry += " " & BindValue(theSqlCommand, .Weight) & "," & BindValue(theSqlCommand, .Height) & ",'" & SqlText(DataFrom) & "','" & SqlText(.BowelWash) & "')"
                    End If

                    ''if action
                End With
                ' Both branches leave a complete statement in strQry. The parameters bound while
                ' it was built are still on the command and are sent with it.
                theSqlCommand.CommandText = strQry
                ' The affected-row count stored in i is never checked, so an update that matches
                ' no row does not count as a failure.
                i = theSqlCommand.ExecuteNonQuery()
            Next

            'commit the transaction
            theSqlTransaction.Commit()
            'close the connection
            theSqlConnection.Close()
            ' Reached only after every row has been written and the transaction committed.
            Return True
        Catch ex As Exception
            'if there was an error rollback the transaction
            If theSqlTransaction IsNot Nothing Then theSqlTransaction.Rollback()
            ' The log line names the class and method through reflection and includes the
            ' exception message and the current web request's raw URL. The exception object is
            ' passed to the writer as well.
            appsettingsTemp.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl() & " - " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name, ex)

            ' False is the only failure signal the caller receives; the exception is not rethrown.
            Return False
        Finally
            ' Disposing the connection also closes it, which covers the failure path where the
            ' Close above was skipped.
            theSqlCommand.Dispose()
            theSqlConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the vital-sign rows of one admission whose VTD_DATE falls in the window. BETWEEN
    ''' includes both ends. There is no ORDER BY, so row order is whatever the database returns.
    ''' </summary>
    Public Function GetVitalSigns(ByVal IP_No As String, ByVal FromDate As DateTime, ByVal ToDate As DateTime) As DataTable
        Dim appsettingsTemp As New AppSettings
        Dim theSqlConnection As New OleDbConnection
        Dim theSqlCommand As New OleDbCommand
        ' Filled by Load and returned. On failure the method returns Nothing instead, so an empty
        ' table means the query ran and found no rows.
        Dim theDatatable As New DataTable
        Dim sSQL As String = ""

        Try
            theSqlConnection.ConnectionString = appsettingsTemp.GetConnectionString()
            theSqlConnection.Open()
            theSqlCommand.Connection = theSqlConnection

            ' Only the chart columns are selected. Values that SaveNSVitalSigns also stores, such
            ' as PCO2, pH, FHS, weight, height and bowel wash, are not returned here.
            sSQL = " SELECT VT_SLNO, "
            sSQL += "       VTN_SBP, "
            sSQL += "       VTN_DBP, "
            sSQL += "       VTN_PULSE, "
            sSQL += "       VTN_RESPIRATION, "
            sSQL += "       VTN_TEMPRATURE, "
            sSQL += "       VTN_SPO2, "
            sSQL += "       VTN_CVP, "
            sSQL += "       VTD_DATE "
            sSQL += "  FROM PATVITALSIGNS "
            sSQL += " WHERE VTD_DATE  "
            ' Both bounds are formatted on a 12-hour clock with an AM/PM marker and parsed back
            ' with the matching mask, so a bound of 23:59:59 travels as 11:59:59 PM.
            sSQL += " BETWEEN to_date('" & FromDate.ToString("dd/MM/yyyy  hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy  hh:mi:ss AM')  "
            sSQL += " AND to_date('" & ToDate.ToString("dd/MM/yyyy  hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy  hh:mi:ss AM') "
            ' SqlText turns Nothing into an empty literal, which Oracle treats as NULL. The
            ' equality then matches no row.
            sSQL += " AND IP_NO='" & SqlText(IP_No) & "'"

            theSqlCommand.CommandText = sSQL
            ' Load reads every row and takes column names and types from the reader. Using closes
            ' the reader before the connection is closed.
            Using theSqlReader As OleDbDataReader = theSqlCommand.ExecuteReader
                theDatatable.Load(theSqlReader)
            End Using
            theSqlConnection.Close()
            Return theDatatable

        Catch ex As Exception
            appsettingsTemp.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl() & " - " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name, ex)

            ' The caller gets Nothing, not an empty table, when the query fails.
            Return Nothing
        Finally
            theSqlCommand.Dispose()
            theSqlConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Saves one ventilator and blood-gas entry in a transaction. A DTO with ICN_SLNO updates that
    ''' row's mode, settings and readings. Otherwise a new row is numbered one above the table's
    ''' highest ICN_SLNO and inserted with patient, doctor, user, date and time. The update leaves
    ''' ICD_DATE, ICD_TIME and the identifying columns unchanged.
    ''' </summary>
    Public Function SaveICUVentilator(ByVal _ventilatorDto As ICUVentilatorAbbsdto) As Boolean
        Dim appsettingsTemp As New AppSettings
        Dim strQry As String = ""
        Dim strSql As String = ""
        Dim strWhere As String = ""
        Dim VSlNo As String = ""
        Dim i As Integer = 0
        Dim theSqlConnection As New OleDbConnection
        Dim theSqlCommand As New OleDbCommand
        Dim theSqlTransaction As OleDbTransaction

        Try
            theSqlConnection.ConnectionString = appsettingsTemp.GetConnectionString()
            theSqlConnection.Open()
            theSqlCommand.Connection = theSqlConnection

            'open the transaction
            theSqlTransaction = theSqlConnection.BeginTransaction()
            theSqlCommand.Transaction = theSqlTransaction

            With _ventilatorDto
                ' Clearing first keeps the insert path's LOCK and MAX queries free of parameters,
                ' and starts BindValue numbering at p0 for whichever statement is built.
                theSqlCommand.Parameters.Clear()
                If .ICN_SLNO <> "" Then
                    strQry = "UPDATE ICU_VENTILATORABGS "
                    ' ICC_MODE is text and goes in as an escaped literal. The eleven numeric
                    ' settings and readings are bound in the order they appear, from p0 for the
                    ' rate to p10 for SAO2.
                    strQry += " SET ICC_MODE='" & SqlText(.ICC_MODE) & "',ICN_RATE=" & BindValue(theSqlCommand, .ICN_RATE) & ",ICN_TIDALVOL=" & BindValue(theSqlCommand, .ICN_TIDALVOL) & ",ICN_BEEPFIRST=" & BindValue(theSqlCommand, .ICN_BEEPFIRST) & ",ICN_BEEPSECOND=" & BindValue(theSqlCommand, .ICN_BEEPSECOND) & ", "
                    strQry += " ICN_FIO2=" & BindValue(theSqlCommand, .ICN_FIO2) & ",ICN_PH=" & BindValue(theSqlCommand, .ICN_PH) & ",ICN_PCO2=" & BindValue(theSqlCommand, .ICN_PCO2) & ",ICN_PO2=" & BindValue(theSqlCommand, .ICN_PO2) & ",ICN_HCO3=" & BindValue(theSqlCommand, .ICN_HCO3) & ",ICN_BE=" & BindValue(theSqlCommand, .ICN_BE) & ", "
                    strQry += " ICN_SAO2=" & BindValue(theSqlCommand, .ICN_SAO2) & ""
                    ' Only the row with this serial changes.
                    strQry += " WHERE ICN_SLNO='" & SqlText(.ICN_SLNO) & "'"
                Else
                    ' The table lock is held until commit or rollback, so concurrent inserts
                    ' take their MAX one after another.
                    strQry = "LOCK TABLE ICU_VENTILATORABGS IN EXCLUSIVE MODE"
                    theSqlCommand.CommandText = strQry
                    theSqlCommand.ExecuteNonQuery()

                    ' NVL turns the MAX of an empty table into 0, so the first entry ever saved
                    ' gets serial 1.
                    strQry = "SELECT NVL(MAX(ICN_SLNO),0) ICN_SLNO FROM ICU_VENTILATORABGS"

                    theSqlCommand.CommandText = strQry
                    ' ExecuteScalar returns an Object, and VB's late-bound addition adds 1 to the
                    ' database number before the result is stored as text. A highest serial of 41
                    ' gives "42".
                    VSlNo = theSqlCommand.ExecuteScalar() + 1

                    strQry = " INSERT INTO ICU_VENTILATORABGS(ICN_SLNO,IP_NO,PT_NO, "
                    strQry += "DO_CODE,US_CODE,ICD_DATE,ICD_TIME, "
                    strQry += "ICC_MODE,ICN_RATE,ICN_TIDALVOL,ICN_BEEPFIRST, "
                    strQry += "ICN_BEEPSECOND,ICN_FIO2,ICN_PH,ICN_PCO2, ICN_PO2, "
                    strQry += "ICN_HCO3,ICN_BE,ICN_SAO2)  "

                    strQry += "VALUES( "

                    ' The serial is written unquoted as a number, while the patient, admission,
                    ' doctor and user codes are escaped text literals.
                    strQry += " " & VSlNo & ",'" & SqlText(.IP_NO) & "','" & SqlText(.PT_NO) & "','"
                    strQry += SqlText(.DO_CODE) & "','" & SqlText(.US_CODE) & "', "

                    ' The date-only mask stores ICD_DATE as the calendar day at midnight. ICD_TIME
                    ' below carries the full timestamp, and that is the column GetICUVentilator
                    ' filters on.
                    strQry += " to_date('" & .ICD_DATE.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy'),"
                    strQry += "to_date('" & .ICD_TIME.ToString("dd/MM/yyyy  hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy  hh:mi:ss AM') ,"

                    ' The bound values follow the same column order as in the update, so for this
                    ' statement they again run from p0 to p10.
                    strQry += " '" & SqlText(.ICC_MODE) & "'," & BindValue(theSqlCommand, .ICN_RATE) & "," & BindValue(theSqlCommand, .ICN_TIDALVOL) & "," & BindValue(theSqlCommand, .ICN_BEEPFIRST) & "," & BindValue(theSqlCommand, .ICN_BEEPSECOND) & "," & "" & BindValue(theSqlCommand, .ICN_FIO2) & "," & " "

                    strQry += " " & BindValue(theSqlCommand, .ICN_PH) & "," & BindValue(theSqlCommand, .ICN_PCO2) & "," & BindValue(theSqlCommand, .ICN_PO2) & "," & BindValue(theSqlCommand, .ICN_HCO3) & "," & BindValue(theSqlCommand, .ICN_BE) & "," & BindValue(theSqlCommand, .ICN_SAO2) & ")"
                End If ''if action

            End With
            ' Runs the statement the branch built. On the insert path this happens inside the
            ' transaction that still holds the table lock.
            theSqlCommand.CommandText = strQry
            i = theSqlCommand.ExecuteNonQuery()

            'commit the transaction
            theSqlTransaction.Commit()
            'close the connection
            theSqlConnection.Close()
            Return True
        Catch ex As Exception
            'if there was an error rollback the transaction
            If theSqlTransaction IsNot Nothing Then theSqlTransaction.Rollback()
            appsettingsTemp.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl() & " - " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name, ex)

            ' After the rollback nothing of this entry is stored, and the caller learns of the
            ' failure only through False.
            Return False
        Finally
            theSqlCommand.Dispose()
            theSqlConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns every ventilator and blood-gas column for one admission where ICD_TIME falls in the
    ''' inclusive window. Row order is not specified.
    ''' </summary>
    Public Function GetICUVentilator(ByVal IP_No As String, ByVal FromDate As DateTime, ByVal ToDate As DateTime) As DataTable
        Dim appsettingsTemp As New AppSettings
        Dim theSqlConnection As New OleDbConnection
        Dim theSqlCommand As New OleDbCommand
        Dim theDatatable As New DataTable
        Dim sSQL As String = ""

        Try
            theSqlConnection.ConnectionString = appsettingsTemp.GetConnectionString()
            theSqlConnection.Open()
            theSqlCommand.Connection = theSqlConnection

            sSQL = " SELECT ICN_SLNO, "
            sSQL += "       IP_NO, "
            sSQL += "       PT_NO, "
            sSQL += "       DO_CODE, "
            sSQL += "       US_CODE, "
            sSQL += "       ICD_DATE, "
            sSQL += "       ICD_TIME, "
            sSQL += "       ICC_MODE, "
            sSQL += "       ICN_RATE, "
            sSQL += "       ICN_TIDALVOL, "
            sSQL += "       ICN_BEEPFIRST, "
            sSQL += "       ICN_BEEPSECOND, "
            sSQL += "       ICN_FIO2, "
            sSQL += "       ICN_PH, "
            sSQL += "       ICN_PCO2, "
            sSQL += "       ICN_PO2, "
            sSQL += "       ICN_HCO3, "
            sSQL += "       ICN_BE, "
            sSQL += "       ICN_SAO2 "
            sSQL += "  FROM ICU_VENTILATORABGS "
            ' Only the admission is used to select rows. PT_NO is returned but plays no part in
            ' the filter.
            sSQL += " WHERE IP_NO = '" & SqlText(IP_No) & "' AND "
            ' ICD_TIME holds the full timestamp written by SaveICUVentilator, so the window
            ' applies down to the second.
            sSQL += " ICD_TIME BETWEEN to_date('" & FromDate.ToString("dd/MM/yyyy  hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy  hh:mi:ss AM') "
            sSQL += " AND to_date('" & ToDate.ToString("dd/MM/yyyy  hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy  hh:mi:ss AM') "

            theSqlCommand.CommandText = sSQL
            Using theSqlReader As OleDbDataReader = theSqlCommand.ExecuteReader
                theDatatable.Load(theSqlReader)
            End Using
            theSqlConnection.Close()
            Return theDatatable

        Catch ex As Exception
            appsettingsTemp.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl() & " - " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name, ex)

            Return Nothing
        Finally
            theSqlCommand.Dispose()
            theSqlConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns lab results for a patient, selected by PT_NO rather than by admission, whose
    ''' BMD_COLL falls in the window. Each row carries its ICU_LABANALYSIS description. The inner
    ''' join drops any result whose sub-code has no ICU_LABANALYSIS row, so only tests listed in
    ''' that table come back.
    ''' </summary>
    Public Function GetLabResults(ByVal PTNO As String, ByVal FromDate As DateTime, ByVal ToDate As DateTime) As DataTable
        Dim appsettingsTemp As New AppSettings
        Dim theSqlConnection As New OleDbConnection
        Dim theSqlCommand As New OleDbCommand
        Dim theDatatable As New DataTable
        Dim sSQL As String = ""

        Try
            theSqlConnection.ConnectionString = appsettingsTemp.GetConnectionString()
            theSqlConnection.Open()
            theSqlCommand.Connection = theSqlConnection

            sSQL = " SELECT   BMC_SLNO, "
            sSQL += "        TESTRESULT.PD_CODE, "
            sSQL += "       BMD_COLL, "
            sSQL += "       TSN_RESULT,ICU_LABANALYSIS.INC_DESC  "
            sSQL += "  FROM TESTRESULT,ICU_LABANALYSIS "
            ' The result's TSC_PDCODESUB is matched to PD_CODE in the analysis table. BMC_SLNO,
            ' BMD_COLL, TSN_RESULT and PT_NO have no table prefix, so each must exist in only one
            ' of the two tables for Oracle to accept the query.
            sSQL += "   WHERE TESTRESULT.TSC_PDCODESUB=ICU_LABANALYSIS.PD_CODE AND PT_NO = '" & SqlText(PTNO) & "' AND "
            sSQL += " BMD_COLL BETWEEN to_date('" & FromDate.ToString("dd/MM/yyyy  hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy  hh:mi:ss AM') "
            sSQL += " AND to_date('" & ToDate.ToString("dd/MM/yyyy  hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy  hh:mi:ss AM') "
            theSqlCommand.CommandText = sSQL
            Using theSqlReader As OleDbDataReader = theSqlCommand.ExecuteReader
                theDatatable.Load(theSqlReader)
            End Using
            theSqlConnection.Close()
            Return theDatatable

        Catch ex As Exception
            appsettingsTemp.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl() & " - " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name, ex)

            Return Nothing
        Finally
            theSqlCommand.Dispose()
            theSqlConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns blood-sugar chart entries for an admission within a window, sorted by date and
    ''' recorded time. Each meal-timing code is returned both as a readable label and as the raw
    ''' code.
    ''' </summary>
    Public Function GetDiabeticInformation(ByVal IP_NO As String, ByVal FromDate As DateTime, ByVal ToDate As DateTime) As DataTable
        Dim appsettingsTemp As New AppSettings
        Dim theSqlConnection As New OleDbConnection
        Dim theSqlCommand As New OleDbCommand
        Dim theDatatable As New DataTable
        Dim sSQL As String = ""

        Try
            theSqlConnection.ConnectionString = appsettingsTemp.GetConnectionString()
            theSqlConnection.Open()
            theSqlCommand.Connection = theSqlConnection


            ' The first += appends to an empty sSQL, which is the same as assigning it.
            sSQL += "  SELECT PAN_SLNO, "
            sSQL += "         BSC_Date, "
            ' DECODE maps the six codes to labels, for example AB to AFTER BREAKFAST. It has no
            ' default, so any other code yields NULL in TIME_TYPE.
            sSQL += "         DECODE (TIME_TYPE, "
            sSQL += "                 'BB', 'BEFORE BREAKFAST', "
            sSQL += "                 'AB', 'AFTER BREAKFAST', "
            sSQL += "                 'BL', 'BEFORE LUNCH', "
            sSQL += "                 'AL', 'AFTER LUNCH', "
            sSQL += "                 'BD', 'BEFORE DINNER', "
            sSQL += "                 'AD', 'AFTER DINNER') "
            sSQL += "            TIME_TYPE, "
            ' The raw code is selected a second time as TIME_TYPECODE, so callers keep it
            ' alongside its label.
            sSQL += "         TIME_TYPE TIME_TYPECODE, "
            sSQL += "         RES_TIME, "
            sSQL += "         BLOOD_SUGAR, "
            sSQL += "         URINE_KETO, "
            sSQL += "         INSU_TYPE, "
            sSQL += "         INSU_DOSE, "
            sSQL += "         US_CODE "
            sSQL += "    FROM Blood_Su_Chart "
            sSQL += "   WHERE IP_NO = '" & SqlText(IP_NO) & "' "
            ' The filter rebuilds a timestamp from the day in BSC_DATE and the text in RES_TIME,
            ' so RES_TIME is expected in 12-hour form such as 08:30 PM. A BSC_DATE day with
            ' RES_TIME 08:30 PM gives that day at 20:30.
            sSQL += "         AND  to_date(to_char(BSC_DATE,'dd/mm/yyyy')||' '|| RES_TIME,'dd/MM/yyyy  hh:mi AM') BETWEEN  "
            ' The bounds leave out seconds to match the minute-level mask. A ToDate of 20:30:45
            ' becomes 08:30 PM, and an entry at 20:30 still falls inside the window.
            sSQL += " to_date('" & FromDate.ToString("dd/MM/yyyy  hh:mm tt", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy  hh:mi AM') "
            sSQL += " AND to_date('" & ToDate.ToString("dd/MM/yyyy  hh:mm tt", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy  hh:mi AM') "
            ' Within each day, RES_TIME is sorted as text.
            sSQL += "ORDER BY BSC_Date,RES_TIME "
            theSqlCommand.CommandText = sSQL
            Using theSqlReader As OleDbDataReader = theSqlCommand.ExecuteReader
                theDatatable.Load(theSqlReader)
            End Using
            theSqlConnection.Close()
            Return theDatatable

        Catch ex As Exception
            appsettingsTemp.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl() & " - " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name, ex)

            Return Nothing
        Finally
            theSqlCommand.Dispose()
            theSqlConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Saves one neurological assessment in a transaction: consciousness, the Glasgow scale parts,
    ''' pupils, limb strength and reflexes. The row named by Nuero_SLNO is updated; otherwise a new
    ''' row is numbered one above the highest INN_SLNO while the table is exclusively locked.
    ''' </summary>
    Public Function SaveICUNueorological(ByVal _NuerologicaldtoDto As ICUNuerologicaldto) As Boolean
        Dim appsettingsTemp As New AppSettings
        Dim strQry As String = ""
        Dim VSlNo As String = ""
        Dim i As Integer = 0
        Dim theSqlConnection As New OleDbConnection
        Dim theSqlCommand As New OleDbCommand
        Dim theSqlTransaction As OleDbTransaction

        Try
            theSqlConnection.ConnectionString = appsettingsTemp.GetConnectionString()
            theSqlConnection.Open()
            theSqlCommand.Connection = theSqlConnection

            'open the transaction
            theSqlTransaction = theSqlConnection.BeginTransaction()
            theSqlCommand.Transaction = theSqlTransaction
            With _NuerologicaldtoDto
                ' Clearing before the branch keeps the LOCK and MAX queries free of parameters and
                ' starts binding at p0.
                theSqlCommand.Parameters.Clear()
                If .Nuero_SLNO <> "" Then
                    strQry = "UPDATE ICU_NEUROLOGICAL "
                    ' Only the motor response and the four limb values are bound, as p0 to p4 in
                    ' that order. The eye, verbal, pupil and reflex fields are stored as escaped
                    ' text.
                    strQry += " SET INC_CONSCIOUSNESS='" & SqlText(.consciousness) & "',INC_GLASGOWOPENEYSE='" & SqlText(.openeyse) & "',INC_GLASGOWVERBALRESP='" & SqlText(.VerbalResp) & "',INN_GLASGOWMOTORRESP=" & BindValue(theSqlCommand, .MotorResp) & ",INC_PUPILSIZERIGHT='" & SqlText(.pupilsizeright) & "', "
                    strQry += " INC_PUPILSIZELEFT='" & SqlText(.pupilsizeleft) & "',INC_PUPILREACTION='" & SqlText(.pupilreaction) & "',INN_EXTREMITYLU=" & BindValue(theSqlCommand, .extremityLU) & ",INN_EXTREMITYRU=" & BindValue(theSqlCommand, .extremityRU) & ",INN_EXTREMITYLL=" & BindValue(theSqlCommand, .extremityLL) & ",INN_EXTREMITYRL=" & BindValue(theSqlCommand, .extremityRL) & ", "
                    strQry += " INC_REFLEXES='" & SqlText(.reflexes) & "'"
                    ' The update leaves IND_DATE, IND_TIME and the patient columns as they were.
                    strQry += " WHERE INN_SLNO='" & SqlText(.Nuero_SLNO) & "'"

                Else
                    ' The lock is taken before MAX is read, so no other session can insert between
                    ' the read and this transaction's insert.
                    strQry = "LOCK TABLE ICU_NEUROLOGICAL IN EXCLUSIVE MODE"
                    theSqlCommand.CommandText = strQry
                    theSqlCommand.ExecuteNonQuery()
                    strQry = "SELECT NVL(MAX(INN_SLNO),0) INN_SLNO FROM ICU_NEUROLOGICAL"
                    theSqlCommand.CommandText = strQry
                    ' An empty table gives NVL 0, so the first assessment gets serial 1.
                    VSlNo = theSqlCommand.ExecuteScalar() + 1

                    strQry = " INSERT INTO ICU_NEUROLOGICAL(INN_SLNO,IP_NO,PT_NO, "
                    strQry += "DO_CODE,US_CODE,IND_DATE,IND_TIME, "
                    strQry += "INC_CONSCIOUSNESS,INC_GLASGOWOPENEYSE,INC_GLASGOWVERBALRESP,INN_GLASGOWMOTORRESP, "
                    strQry += "INC_PUPILSIZERIGHT,INC_PUPILSIZELEFT,INC_PUPILREACTION,INN_EXTREMITYLU, INN_EXTREMITYRU, "
                    strQry += "INN_EXTREMITYLL,INN_EXTREMITYRL,INC_REFLEXES)  "
                    strQry += "VALUES( "
                    strQry += " " & VSlNo & ",'" & SqlText(.IP_NO) & "','" & SqlText(.PT_NO) & "','"
                    strQry += SqlText(.DO_CODE) & "','" & SqlText(.US_CODE) & "', "
                    ' The DTO's ICD_DATE and ICD_TIME fill IND_DATE and IND_TIME. The query method
                    ' filters on IND_TIME.
                    strQry += " to_date('" & .ICD_DATE.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy'),"
                    strQry += "to_date('" & .ICD_TIME.ToString("dd/MM/yyyy  hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy  hh:mi:ss AM') ,"
                    ' MotorResp and the four extremity values are bound in the same order as in
                    ' the update, so they are p0 to p4 here too.
                    strQry += " '" & SqlText(.consciousness) & "','" & SqlText(.openeyse) & "','" & SqlText(.VerbalResp) & "'," & BindValue(theSqlCommand, .MotorResp) & ",'" & SqlText(.pupilsizeright) & "','" & SqlText(.pupilsizeleft) & "', "
                    strQry += " '" & SqlText(.pupilreaction) & "'," & BindValue(theSqlCommand, .extremityLU) & "," & BindValue(theSqlCommand, .extremityRU) & "," & BindValue(theSqlCommand, .extremityLL) & "," & BindValue(theSqlCommand, .extremityRL) & ",'" & SqlText(.reflexes) & "')"
                End If ''if action
            End With
            theSqlCommand.CommandText = strQry
            i = theSqlCommand.ExecuteNonQuery()

            'commit the transaction
            theSqlTransaction.Commit()
            'close the connection
            theSqlConnection.Close()
            Return True
        Catch ex As Exception
            'if there was an error rollback the transaction
            If theSqlTransaction IsNot Nothing Then theSqlTransaction.Rollback()
            appsettingsTemp.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl() & " - " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name, ex)

            Return False
        Finally
            theSqlCommand.Dispose()
            theSqlConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns neurological rows for one admission and patient whose IND_TIME falls in the window.
    ''' Both IP_NO and PT_NO must match.
    ''' </summary>
    Public Function GetICUNueorological(ByVal IP_No As String, ByVal PT_NO As String, ByVal FromDate As DateTime, ByVal ToDate As DateTime) As DataTable
        Dim appsettingsTemp As New AppSettings
        Dim theSqlConnection As New OleDbConnection
        Dim theSqlCommand As New OleDbCommand
        Dim theDatatable As New DataTable
        Dim sSQL As String = ""

        Try
            theSqlConnection.ConnectionString = appsettingsTemp.GetConnectionString()
            theSqlConnection.Open()
            theSqlCommand.Connection = theSqlConnection

            sSQL = " SELECT ICU_NEUROLOGICAL.INN_SLNO, "
            sSQL += "       IP_NO, "
            sSQL += "       PT_NO, "
            sSQL += "       DO_CODE, "
            sSQL += "       IND_DATE, "
            sSQL += "       IND_TIME, "
            sSQL += "       INC_CONSCIOUSNESS, "
            sSQL += "       INC_GLASGOWOPENEYSE, "
            sSQL += "       INC_GLASGOWVERBALRESP, "
            sSQL += "       INN_GLASGOWMOTORRESP, "
            sSQL += "       INC_PUPILSIZERIGHT, "
            sSQL += "       INC_PUPILSIZELEFT, "
            sSQL += "       INC_PUPILREACTION, "
            sSQL += "       INN_EXTREMITYLU, "
            sSQL += "       INN_EXTREMITYRU, "
            sSQL += "       INN_EXTREMITYLL, "
            sSQL += "       INN_EXTREMITYRL, "
            sSQL += "       INC_REFLEXES "
            sSQL += "  FROM ICU_NEUROLOGICAL "
            ' Both identifiers are escaped. An empty or Nothing value becomes Oracle NULL, and the
            ' result is an empty table.
            sSQL += " WHERE IP_NO = '" & SqlText(IP_No) & "' AND  PT_NO = '" & SqlText(PT_NO) & "' AND  "
            sSQL += " IND_TIME BETWEEN to_date('" & FromDate.ToString("dd/MM/yyyy  hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy  hh:mi:ss AM') "
            sSQL += " AND to_date('" & ToDate.ToString("dd/MM/yyyy  hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy  hh:mi:ss AM') "

            theSqlCommand.CommandText = sSQL
            Using theSqlReader As OleDbDataReader = theSqlCommand.ExecuteReader
                theDatatable.Load(theSqlReader)
            End Using

            theSqlConnection.Close()
            Return theDatatable

        Catch ex As Exception
            appsettingsTemp.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl() & " - " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name, ex)

            Return Nothing
        Finally
            theSqlCommand.Dispose()
            theSqlConnection.Dispose()
        End Try
    End Function

#Region "Cardio Vascular"


    ''' <summary>
    ''' Saves one cardiovascular, respiratory and abdominal assessment in ICU_CARDIOVASCULAR. It
    ''' updates the row named by Cardio_SLNO or inserts one numbered above the highest ICN_SLNO.
    ''' Every field, temperature included, is written as escaped text, so no parameters are bound
    ''' and the collection is not cleared here.
    ''' </summary>
    Public Function SaveCardioVascular(ByVal _CardiovuscularDto As ICUCardioVasculardto) As Boolean
        Dim appsettingsTemp As New AppSettings
        Dim strQry As String = ""
        Dim VSlNo As String = ""
        Dim i As Integer = 0
        Dim theSqlConnection As New OleDbConnection
        Dim theSqlCommand As New OleDbCommand
        Dim theSqlTransaction As OleDbTransaction

        Try
            theSqlConnection.ConnectionString = appsettingsTemp.GetConnectionString()
            theSqlConnection.Open()
            theSqlCommand.Connection = theSqlConnection

            'open the transaction
            theSqlTransaction = theSqlConnection.BeginTransaction()
            theSqlCommand.Transaction = theSqlTransaction
            With _CardiovuscularDto
                If .Cardio_SLNO <> "" Then
                    strQry = "UPDATE ICU_CARDIOVASCULAR "
                    ' ICC_TEMPERATURE receives the DTO's Temperature as a quoted string, unlike
                    ' the bound numeric temperature in the vital-signs table.
                    strQry += " SET ICC_COLOR='" & SqlText(.Color) & "',ICC_TEMPERATURE='" & SqlText(.Temperature) & "',ICC_HEARSOUND='" & SqlText(.HSound) & "',ICC_EDEMA='" & SqlText(.Edema) & "',ICC_RHYTHM='" & SqlText(.Rhythm) & "', "
                    strQry += " ICC_RESPIRATIONS='" & SqlText(.RESPIRATIONS) & "',ICC_RESPBREATHSOUND='" & SqlText(.RESPBREATHSOUND) & "',ICC_RESPSPUTUM='" & SqlText(.RESPSPUTUM) & "',ICC_RESPCOUGH='" & SqlText(.RESPCOUGH) & "',ICC_GIABDOMEN ='" & SqlText(.GIABDOMEN) & "',ICC_GIBOWELSOUNDS ='" & SqlText(.GIBOWELSOUNDS) & "' "
                    ' This ICN_SLNO belongs to ICU_CARDIOVASCULAR. The ventilator table has a
                    ' column of the same name with its own numbering.
                    strQry += " WHERE ICN_SLNO='" & SqlText(.Cardio_SLNO) & "'"

                Else
                    strQry = "LOCK TABLE ICU_CARDIOVASCULAR IN EXCLUSIVE MODE"
                    theSqlCommand.CommandText = strQry
                    theSqlCommand.ExecuteNonQuery()
                    ' Each table keeps its own serial sequence. If rows here run up to 7, the new
                    ' entry gets 8 whatever the ventilator table holds.
                    strQry = "SELECT NVL(MAX(ICN_SLNO),0) ICN_SLNO FROM ICU_CARDIOVASCULAR"
                    theSqlCommand.CommandText = strQry
                    VSlNo = theSqlCommand.ExecuteScalar() + 1

                    strQry = " INSERT INTO ICU_CARDIOVASCULAR(ICN_SLNO,IP_NO,PT_NO, "
                    strQry += "DO_CODE,US_CODE,ICD_DATE,ICD_TIME, "
                    strQry += "ICC_COLOR,ICC_TEMPERATURE,ICC_HEARSOUND,ICC_EDEMA, "
                    strQry += "ICC_RHYTHM,ICC_RESPIRATIONS,ICC_RESPBREATHSOUND,ICC_RESPSPUTUM,ICC_RESPCOUGH,ICC_GIABDOMEN,ICC_GIBOWELSOUNDS)  "
                    strQry += "VALUES( "
                    strQry += " " & VSlNo & ",'" & SqlText(.IP_NO) & "','" & SqlText(.PT_NO) & "','"
                    strQry += SqlText(.DO_CODE) & "','" & SqlText(.US_CODE) & "', "
                    ' ICD_DATE stores only the day. ICD_TIME below keeps the full time, and it is
                    ' what GetCardioVascular filters and sorts on.
                    strQry += " to_date('" & .ICD_DATE.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy'),"
                    strQry += "to_date('" & .ICD_TIME.ToString("dd/MM/yyyy  hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy  hh:mi:ss AM') ,"
                    strQry += " '" & SqlText(.Color) & "','" & SqlText(.Temperature) & "','" & SqlText(.HSound) & "','" & SqlText(.Edema) & "','" & SqlText(.Rhythm) & "',"
                    strQry += " '" & SqlText(.RESPIRATIONS) & "','" & SqlText(.RESPBREATHSOUND) & "','" & SqlText(.RESPSPUTUM) & "','" & SqlText(.RESPCOUGH) & "','" & SqlText(.GIABDOMEN) & "','" & SqlText(.GIBOWELSOUNDS) & "')"
                End If ''if action
            End With
            theSqlCommand.CommandText = strQry
            i = theSqlCommand.ExecuteNonQuery()

            'commit the transaction
            theSqlTransaction.Commit()
            'close the connection
            theSqlConnection.Close()
            Return True
        Catch ex As Exception
            'if there was an error rollback the transaction
            If theSqlTransaction IsNot Nothing Then theSqlTransaction.Rollback()
            appsettingsTemp.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl() & " - " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name, ex)

            Return False
        Finally
            theSqlCommand.Dispose()
            theSqlConnection.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Returns cardiovascular rows for one admission and patient within the window. ICD_DATE is not
    ''' selected, since ICD_TIME already carries the day.
    ''' </summary>
    Public Function GetCardioVascular(ByVal IP_No As String, ByVal PT_NO As String, ByVal FromDate As DateTime, ByVal ToDate As DateTime) As DataTable
        Dim appsettingsTemp As New AppSettings
        Dim theSqlConnection As New OleDbConnection
        Dim theSqlCommand As New OleDbCommand
        Dim theDatatable As New DataTable
        Dim sSQL As String = ""

        Try
            theSqlConnection.ConnectionString = appsettingsTemp.GetConnectionString()
            theSqlConnection.Open()
            theSqlCommand.Connection = theSqlConnection

            sSQL = " SELECT ICN_SLNO, "
            sSQL += "       IP_NO, "
            sSQL += "       PT_NO, "
            sSQL += "       DO_CODE, "
            sSQL += "       US_CODE, "
            sSQL += "       ICD_TIME, "
            sSQL += "       ICC_COLOR, "
            sSQL += "       ICC_TEMPERATURE, "
            sSQL += "       ICC_HEARSOUND, "
            sSQL += "       ICC_EDEMA, "
            sSQL += "       ICC_RHYTHM, "
            sSQL += "       ICC_RESPIRATIONS, "
            sSQL += "       ICC_RESPBREATHSOUND, "
            sSQL += "       ICC_RESPSPUTUM , "
            sSQL += "       ICC_RESPCOUGH, "
            sSQL += "       ICC_GIABDOMEN, "
            sSQL += "       ICC_GIBOWELSOUNDS "
            sSQL += "  FROM ICU_CARDIOVASCULAR "
            sSQL += " WHERE IP_NO = '" & SqlText(IP_No) & "' AND  PT_NO = '" & SqlText(PT_NO) & "' AND  "
            sSQL += " ICD_TIME BETWEEN to_date('" & FromDate.ToString("dd/MM/yyyy  hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy  hh:mi:ss AM') "
            ' The ORDER BY returns entries in the order they were recorded.
            sSQL += " AND to_date('" & ToDate.ToString("dd/MM/yyyy  hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy  hh:mi:ss AM') ORDER BY ICD_TIME "

            theSqlCommand.CommandText = sSQL
            Using theSqlReader As OleDbDataReader = theSqlCommand.ExecuteReader
                theDatatable.Load(theSqlReader)
            End Using

            theSqlConnection.Close()
            Return theDatatable

        Catch ex As Exception
            appsettingsTemp.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl() & " - " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name, ex)

            Return Nothing
        Finally
            theSqlCommand.Dispose()
            theSqlConnection.Dispose()
        End Try
    End Function
#End Region

    ''' <summary>
    ''' Saves one drains entry in ICU_DRAINS: nasogastric tube and drainage, urine, chest tubes and
    ''' two general drains. Unlike the other single-entry savers here, its update also rewrites
    ''' IDD_DATE and IDD_TIME from the DTO, so editing an entry moves it to the DTO's time.
    ''' </summary>
    Public Function SaveDrain(ByVal _IcuDrainDto As ICUDraindto) As Boolean
        Dim appsettingsTemp As New AppSettings
        Dim strQry As String = ""
        Dim VSlNo As String = ""
        Dim i As Integer = 0
        Dim theSqlConnection As New OleDbConnection
        Dim theSqlCommand As New OleDbCommand
        Dim theSqlTransaction As OleDbTransaction

        Try
            theSqlConnection.ConnectionString = appsettingsTemp.GetConnectionString()
            theSqlConnection.Open()
            theSqlCommand.Connection = theSqlConnection

            'open the transaction
            theSqlTransaction = theSqlConnection.BeginTransaction()
            theSqlCommand.Transaction = theSqlTransaction
            With _IcuDrainDto
                If .Drain_SLNO <> "" Then
                    strQry = "UPDATE ICU_DRAINS  "
                    ' Because the update rewrites IDD_TIME, GetDrain places an edited entry at its
                    ' new time, both in the window and in the sort.
                    strQry += " SET IDC_GINASOGASTRIC ='" & SqlText(.GINASOGASTRIC) & "',IDC_GINASOGASDRAINAGE ='" & SqlText(.GINASOGASDRAINAGE) & "',IDC_RENALURINE ='" & SqlText(.RENALURINE) & "',IDC_CHESTTUBES ='" & SqlText(.CHESTTUBES) & "',IDC_DRAIN1 ='" & SqlText(.DRAIN1) & "',IDC_DRAIN2 ='" & SqlText(.DRAIN2) & "',IDD_DATE=to_date('" & .ICD_DATE.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy'),IDD_TIME=to_date('" & .ICD_TIME.ToString("dd/MM/yyyy  hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy  hh:mi:ss AM')"
                    strQry += " WHERE IDN_SLNO='" & SqlText(.Drain_SLNO) & "'"
                Else
                    strQry = "LOCK TABLE ICU_DRAINS IN EXCLUSIVE MODE"
                    theSqlCommand.CommandText = strQry
                    theSqlCommand.ExecuteNonQuery()
                    ' NVL gives 0 for an empty table, so serials start at 1 and then climb one
                    ' above the current highest.
                    strQry = "SELECT NVL(MAX(IDN_SLNO),0) IDN_SLNO FROM ICU_DRAINS"
                    theSqlCommand.CommandText = strQry
                    VSlNo = theSqlCommand.ExecuteScalar() + 1

                    strQry = " INSERT INTO ICU_DRAINS(IDN_SLNO,IP_NO,PT_NO, "
                    strQry += "DO_CODE,US_CODE,IDD_DATE,IDD_TIME, "
                    strQry += "IDC_GINASOGASTRIC,IDC_GINASOGASDRAINAGE ,IDC_RENALURINE ,IDC_CHESTTUBES , "
                    strQry += "IDC_DRAIN1,IDC_DRAIN2)  "
                    strQry += "VALUES( "
                    strQry += " " & VSlNo & ",'" & SqlText(.IP_NO) & "','" & SqlText(.PT_NO) & "','"
                    strQry += SqlText(.DO_CODE) & "','" & SqlText(.US_CODE) & "', "
                    ' The DTO's ICD_DATE and ICD_TIME fill IDD_DATE and IDD_TIME, the day at
                    ' midnight and the full timestamp.
                    strQry += " to_date('" & .ICD_DATE.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy'),"
                    strQry += "to_date('" & .ICD_TIME.ToString("dd/MM/yyyy  hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy  hh:mi:ss AM') ,"
                    strQry += " '" & SqlText(.GINASOGASTRIC) & "','" & SqlText(.GINASOGASDRAINAGE) & "','" & SqlText(.RENALURINE) & "','" & SqlText(.CHESTTUBES) & "',"
                    strQry += " '" & SqlText(.DRAIN1) & "','" & SqlText(.DRAIN2) & "')"
                End If ''if action
            End With
            theSqlCommand.CommandText = strQry
            i = theSqlCommand.ExecuteNonQuery()

            'commit the transaction
            theSqlTransaction.Commit()
            'close the connection
            theSqlConnection.Close()
            Return True
        Catch ex As Exception
            'if there was an error rollback the transaction
            If theSqlTransaction IsNot Nothing Then theSqlTransaction.Rollback()
            appsettingsTemp.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl() & " - " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name, ex)

            Return False
        Finally
            theSqlCommand.Dispose()
            theSqlConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns drain rows for one admission and patient whose IDD_TIME falls in the window, sorted
    ''' by IDD_TIME.
    ''' </summary>
    Public Function GetDrain(ByVal IP_No As String, ByVal PT_NO As String, ByVal FromDate As DateTime, ByVal ToDate As DateTime) As DataTable
        Dim appsettingsTemp As New AppSettings
        Dim theSqlConnection As New OleDbConnection
        Dim theSqlCommand As New OleDbCommand
        Dim theDatatable As New DataTable
        Dim sSQL As String = ""

        Try
            theSqlConnection.ConnectionString = appsettingsTemp.GetConnectionString()
            theSqlConnection.Open()
            theSqlCommand.Connection = theSqlConnection

            sSQL = " SELECT IDN_SLNO, "
            sSQL += "       IP_NO, "
            sSQL += "       PT_NO, "
            sSQL += "       DO_CODE, "
            sSQL += "       US_CODE, "
            sSQL += "       IDD_TIME, "
            sSQL += "       IDC_GINASOGASTRIC, "
            sSQL += "       IDC_GINASOGASDRAINAGE, "
            sSQL += "       IDC_RENALURINE, "
            sSQL += "       IDC_CHESTTUBES, "
            sSQL += "       IDC_DRAIN1,IDC_DRAIN2 "
            sSQL += "  FROM ICU_DRAINS "
            sSQL += " WHERE IP_NO = '" & SqlText(IP_No) & "' AND  PT_NO = '" & SqlText(PT_NO) & "' AND  "
            sSQL += " IDD_TIME BETWEEN to_date('" & FromDate.ToString("dd/MM/yyyy  hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy  hh:mi:ss AM') "
            sSQL += " AND to_date('" & ToDate.ToString("dd/MM/yyyy  hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy  hh:mi:ss AM') ORDER BY IDD_TIME "

            theSqlCommand.CommandText = sSQL
            Using theSqlReader As OleDbDataReader = theSqlCommand.ExecuteReader
                theDatatable.Load(theSqlReader)
            End Using

            theSqlConnection.Close()
            Return theDatatable

        Catch ex As Exception
            appsettingsTemp.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl() & " - " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name, ex)

            Return Nothing
        Finally
            theSqlCommand.Dispose()
            theSqlConnection.Dispose()
        End Try
    End Function


    ''' <summary>
    ''' Saves one airway-care entry in ICU_suction: suction, cough and breathing, positioning, mouth
    ''' care and doctor's visit status. A set Suction_SLNO updates that row; otherwise the entry is
    ''' inserted with the next ISN_SLNO.
    ''' </summary>
    Public Function SaveICUSuction(ByVal _Suctondto As ICUSuctondto) As Boolean
        Dim appsettingsTemp As New AppSettings
        Dim strQry As String = ""
        Dim VSlNo As String = ""
        Dim i As Integer = 0
        Dim theSqlConnection As New OleDbConnection
        Dim theSqlCommand As New OleDbCommand
        Dim theSqlTransaction As OleDbTransaction

        Try
            theSqlConnection.ConnectionString = appsettingsTemp.GetConnectionString()
            theSqlConnection.Open()
            theSqlCommand.Connection = theSqlConnection

            'open the transaction
            theSqlTransaction = theSqlConnection.BeginTransaction()
            theSqlCommand.Transaction = theSqlTransaction
            With _Suctondto
                If .Suction_SLNO <> "" Then
                    strQry = "UPDATE ICU_suction "
                    ' CoughBreath is stored in ISC_COUGH and MDVisit in ISC_VISITSTATUS. The
                    ' insert uses the same pairing.
                    strQry += " SET ISC_SUCTION='" & SqlText(.Suction) & "',ISC_COUGH='" & SqlText(.CoughBreath) & "',ISC_POSITIONING='" & SqlText(.Positioning) & "', "
                    strQry += " ISC_MOUTHCARE='" & SqlText(.MouthCare) & "',ISC_VISITSTATUS='" & SqlText(.MDVisit) & "' "
                    strQry += " WHERE ISN_SLNO='" & SqlText(.Suction_SLNO) & "'"
                Else
                    ' The table name is written partly in lower case. Oracle folds unquoted names
                    ' to upper case, so this is the same table as ICU_SUCTION.
                    strQry = "LOCK TABLE ICU_suction IN EXCLUSIVE MODE"
                    theSqlCommand.CommandText = strQry
                    theSqlCommand.ExecuteNonQuery()
                    strQry = "SELECT NVL(MAX(ISN_SLNO),0) ISN_SLNO FROM ICU_suction"
                    theSqlCommand.CommandText = strQry
                    VSlNo = theSqlCommand.ExecuteScalar() + 1

                    strQry = " INSERT INTO ICU_suction(ISN_SLNO,IP_NO,PT_NO, "
                    strQry += "DO_CODE,US_CODE,ISD_DATE,ISD_TIME, "
                    strQry += "ISC_SUCTION,ISC_COUGH,ISC_POSITIONING,ISC_MOUTHCARE, "
                    strQry += "ISC_VISITSTATUS)  "
                    strQry += "VALUES( "
                    strQry += " " & VSlNo & ",'" & SqlText(.IP_NO) & "','" & SqlText(.PT_NO) & "','"
                    strQry += SqlText(.DO_CODE) & "','" & SqlText(.US_CODE) & "', "
                    strQry += " to_date('" & .ICD_DATE.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy'),"
                    strQry += "to_date('" & .ICD_TIME.ToString("dd/MM/yyyy  hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy  hh:mi:ss AM') ,"
                    strQry += " '" & SqlText(.Suction) & "','" & SqlText(.CoughBreath) & "','" & SqlText(.Positioning) & "','" & SqlText(.MouthCare) & "',"
                    strQry += " '" & SqlText(.MDVisit) & "')"
                End If ''if action
            End With
            theSqlCommand.CommandText = strQry
            i = theSqlCommand.ExecuteNonQuery()

            'commit the transaction
            theSqlTransaction.Commit()
            'close the connection
            theSqlConnection.Close()
            Return True
        Catch ex As Exception
            'if there was an error rollback the transaction
            If theSqlTransaction IsNot Nothing Then theSqlTransaction.Rollback()
            appsettingsTemp.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl() & " - " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name, ex)

            Return False
        Finally
            theSqlCommand.Dispose()
            theSqlConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns airway-care rows for one admission and patient whose ISD_TIME falls in the window,
    ''' in no fixed order.
    ''' </summary>
    Public Function GetICUSuction(ByVal IP_No As String, ByVal PT_NO As String, ByVal FromDate As DateTime, ByVal ToDate As DateTime) As DataTable
        Dim appsettingsTemp As New AppSettings
        Dim theSqlConnection As New OleDbConnection
        Dim theSqlCommand As New OleDbCommand
        Dim theDatatable As New DataTable
        Dim sSQL As String = ""

        Try
            theSqlConnection.ConnectionString = appsettingsTemp.GetConnectionString()
            theSqlConnection.Open()
            theSqlCommand.Connection = theSqlConnection

            sSQL = " SELECT ISN_SLNO, "
            sSQL += "       IP_NO, "
            sSQL += "       PT_NO, "
            sSQL += "       DO_CODE, "
            sSQL += "       US_CODE, "
            sSQL += "       ISD_TIME, "
            sSQL += "       ISC_SUCTION, "
            sSQL += "       ISC_COUGH, "
            sSQL += "       ISC_POSITIONING, "
            sSQL += "       ISC_MOUTHCARE, "
            sSQL += "       ISC_VISITSTATUS "
            sSQL += "  FROM ICU_suction "
            sSQL += " WHERE IP_NO = '" & SqlText(IP_No) & "' AND  PT_NO = '" & SqlText(PT_NO) & "' AND  "
            sSQL += " ISD_TIME BETWEEN to_date('" & FromDate.ToString("dd/MM/yyyy  hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy  hh:mi:ss AM') "
            sSQL += " AND to_date('" & ToDate.ToString("dd/MM/yyyy  hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy  hh:mi:ss AM') "

            theSqlCommand.CommandText = sSQL
            Using theSqlReader As OleDbDataReader = theSqlCommand.ExecuteReader
                theDatatable.Load(theSqlReader)
            End Using

            theSqlConnection.Close()
            Return theDatatable

        Catch ex As Exception
            appsettingsTemp.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl() & " - " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name, ex)

            Return Nothing
        Finally
            theSqlCommand.Dispose()
            theSqlConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Saves a day's invasive-lines and incisions text in ICU_INVASIVELINES. These two fields are
    ''' escaped with Replace directly rather than SqlText, so neither may be Nothing. A Nothing
    ''' value raises an exception, which is caught, rolled back, logged and reported as False.
    ''' </summary>
    Public Function SaveICUInvasiveLine(ByVal _InvasiveDto As ICUInvasivelinesdto) As Boolean
        Dim appsettingsTemp As New AppSettings
        Dim strQry As String = ""
        Dim VSlNo As String = ""
        Dim i As Integer = 0
        Dim theSqlConnection As New OleDbConnection
        Dim theSqlCommand As New OleDbCommand
        Dim theSqlTransaction As OleDbTransaction

        Try
            theSqlConnection.ConnectionString = appsettingsTemp.GetConnectionString()
            theSqlConnection.Open()
            theSqlCommand.Connection = theSqlConnection

            'open the transaction
            theSqlTransaction = theSqlConnection.BeginTransaction()
            theSqlCommand.Transaction = theSqlTransaction
            With _InvasiveDto
                If .Invasive_SLNO <> "" Then
                    strQry = "UPDATE ICU_INVASIVELINES "
                    ' For non-null text, doubling quotes by hand gives the same result as SqlText.
                    ' A site typed as left 'A' line is stored exactly as typed.
                    strQry += " SET IIC_INVASIVE='" & .Invasivelines.Replace("'", "''") & "',IIC_INCISIONS='" & .Incision.Replace("'", "''") & "' "
                    strQry += " WHERE IIN_SLNO='" & SqlText(.Invasive_SLNO) & "'"
                Else
                    strQry = "LOCK TABLE ICU_INVASIVELINES IN EXCLUSIVE MODE"
                    theSqlCommand.CommandText = strQry
                    theSqlCommand.ExecuteNonQuery()
                    strQry = "SELECT NVL(MAX(IIN_SLNO),0) IIN_SLNO FROM ICU_INVASIVELINES"
                    theSqlCommand.CommandText = strQry
                    VSlNo = theSqlCommand.ExecuteScalar() + 1

                    strQry = " INSERT INTO ICU_INVASIVELINES(IIN_SLNO,IP_NO,PT_NO, "
                    strQry += "DO_CODE,US_CODE,IID_DATE, "
                    strQry += "IIC_INVASIVE,IIC_INCISIONS)  "
                    strQry += "VALUES( "
                    strQry += " " & VSlNo & ",'" & SqlText(.IP_NO) & "','" & SqlText(.PT_NO) & "','"
                    strQry += SqlText(.DO_CODE) & "','" & SqlText(.US_CODE) & "', "
                    ' Only the day is stored, at midnight, with no separate time column. That is
                    ' what lets ICUInvasiveLine find the row by exact date equality.
                    strQry += " to_date('" & .ICD_DATE.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy'),"
                    strQry += " '" & .Invasivelines.Replace("'", "''") & "','" & .Incision.Replace("'", "''") & "')"
                End If ''if action
            End With
            theSqlCommand.CommandText = strQry
            i = theSqlCommand.ExecuteNonQuery()

            'commit the transaction
            theSqlTransaction.Commit()
            'close the connection
            theSqlConnection.Close()
            Return True
        Catch ex As Exception
            'if there was an error rollback the transaction
            If theSqlTransaction IsNot Nothing Then theSqlTransaction.Rollback()
            appsettingsTemp.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl() & " - " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name, ex)

            Return False
        Finally
            theSqlCommand.Dispose()
            theSqlConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the invasive-line rows for one admission and patient on a single day. The equality
    ''' on IID_DATE matches rows stored at midnight of that day, which is how SaveICUInvasiveLine
    ''' writes them.
    ''' </summary>
    Public Function ICUInvasiveLine(ByVal IP_No As String, ByVal PT_NO As String, ByVal FromDate As DateTime) As DataTable
        Dim appsettingsTemp As New AppSettings
        Dim theSqlConnection As New OleDbConnection
        Dim theSqlCommand As New OleDbCommand
        Dim theDatatable As New DataTable
        Dim sSQL As String = ""

        Try
            theSqlConnection.ConnectionString = appsettingsTemp.GetConnectionString()
            theSqlConnection.Open()
            theSqlCommand.Connection = theSqlConnection

            sSQL = " SELECT IIN_SLNO, "
            sSQL += "       IP_NO, "
            sSQL += "       PT_NO, "
            sSQL += "       DO_CODE, "
            sSQL += "       US_CODE, "
            sSQL += "       IID_DATE, "
            sSQL += "       IIC_INVASIVE, "
            sSQL += "       IIC_INCISIONS "
            sSQL += "  FROM ICU_INVASIVELINES "
            sSQL += " WHERE IP_NO = '" & SqlText(IP_No) & "' AND  PT_NO = '" & SqlText(PT_NO) & "' AND  "
            ' FromDate is formatted as the day alone, so a value at 15:20 still compares against
            ' that day's midnight.
            sSQL += " IID_DATE = to_date('" & FromDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy') "
            theSqlCommand.CommandText = sSQL
            Using theSqlReader As OleDbDataReader = theSqlCommand.ExecuteReader
                theDatatable.Load(theSqlReader)
            End Using

            theSqlConnection.Close()
            Return theDatatable

        Catch ex As Exception
            appsettingsTemp.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl() & " - " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name, ex)

            Return Nothing
        Finally
            theSqlCommand.Dispose()
            theSqlConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Saves one peripheral-pulse entry, radial, posterior and dorsalis on each side, in
    ''' ICU_CARDIOVASCULARPULSES. Cardio_SLNO selects an update over an insert, and an insert takes
    ''' the next IPN_SLNO.
    ''' </summary>
    Public Function SaveICUCardio(ByVal _InvasiveDto As ICUCardioto) As Boolean
        Dim appsettingsTemp As New AppSettings
        Dim strQry As String = ""
        Dim VSlNo As String = ""
        Dim i As Integer = 0
        Dim theSqlConnection As New OleDbConnection
        Dim theSqlCommand As New OleDbCommand
        Dim theSqlTransaction As OleDbTransaction

        Try
            theSqlConnection.ConnectionString = appsettingsTemp.GetConnectionString()
            theSqlConnection.Open()
            theSqlCommand.Connection = theSqlConnection

            'open the transaction
            theSqlTransaction = theSqlConnection.BeginTransaction()
            theSqlCommand.Transaction = theSqlTransaction
            With _InvasiveDto
                If .Cardio_SLNO <> "" Then
                    strQry = "UPDATE ICU_CARDIOVASCULARPULSES  "
                    ' All six pulse fields are stored as escaped text. IPD_DATE and IPD_TIME keep
                    ' the values they were inserted with.
                    strQry += " SET IPC_RADIALLEFT ='" & SqlText(.Radialleft) & "',IPC_RADIALRIGHT  ='" & SqlText(.Radialright) & "',IPC_POSTERIALLEFT ='" & SqlText(.Posterialleft) & "',IPC_POSTERIALRIGHT ='" & SqlText(.Posterialright) & "',IPC_DORSALISLEFT ='" & SqlText(.Dorsalisleft) & "',IPC_DORSALISRIGHT ='" & SqlText(.Dorsalisright) & "' "
                    strQry += " WHERE IPN_SLNO='" & SqlText(.Cardio_SLNO) & "'"
                Else
                    strQry = "LOCK TABLE ICU_CARDIOVASCULARPULSES IN EXCLUSIVE MODE"
                    theSqlCommand.CommandText = strQry
                    theSqlCommand.ExecuteNonQuery()
                    strQry = "SELECT NVL(MAX(IPN_SLNO),0) IPN_SLNO FROM ICU_CARDIOVASCULARPULSES"
                    theSqlCommand.CommandText = strQry
                    VSlNo = theSqlCommand.ExecuteScalar() + 1

                    strQry = " INSERT INTO ICU_CARDIOVASCULARPULSES(IPN_SLNO,IP_NO,PT_NO, "
                    strQry += "DO_CODE,US_CODE,IPD_DATE,IPD_TIME, "
                    strQry += "IPC_RADIALLEFT,IPC_RADIALRIGHT ,IPC_POSTERIALLEFT ,IPC_POSTERIALRIGHT , "
                    strQry += "IPC_DORSALISLEFT,IPC_DORSALISRIGHT)  "
                    strQry += "VALUES( "
                    strQry += " " & VSlNo & ",'" & SqlText(.IP_NO) & "','" & SqlText(.PT_NO) & "','"
                    strQry += SqlText(.DO_CODE) & "','" & SqlText(.US_CODE) & "', "
                    ' The DTO's ICD_DATE and ICD_TIME fill IPD_DATE and IPD_TIME. GetICUCardio
                    ' filters on IPD_TIME.
                    strQry += " to_date('" & .ICD_DATE.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy'),"
                    strQry += "to_date('" & .ICD_TIME.ToString("dd/MM/yyyy  hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy  hh:mi:ss AM') ,"
                    strQry += " '" & SqlText(.Radialleft) & "','" & SqlText(.Radialright) & "','" & SqlText(.Posterialleft) & "','" & SqlText(.Posterialright) & "',"
                    strQry += " '" & SqlText(.Dorsalisleft) & "','" & SqlText(.Dorsalisright) & "')"
                End If ''if action
            End With
            theSqlCommand.CommandText = strQry
            i = theSqlCommand.ExecuteNonQuery()

            'commit the transaction
            theSqlTransaction.Commit()
            'close the connection
            theSqlConnection.Close()
            Return True
        Catch ex As Exception
            'if there was an error rollback the transaction
            If theSqlTransaction IsNot Nothing Then theSqlTransaction.Rollback()
            appsettingsTemp.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl() & " - " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name, ex)

            Return False
        Finally
            theSqlCommand.Dispose()
            theSqlConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns pulse rows for one admission and patient whose IPD_TIME falls in the window, with no
    ''' ORDER BY.
    ''' </summary>
    Public Function GetICUCardio(ByVal IP_No As String, ByVal PT_NO As String, ByVal FromDate As DateTime, ByVal ToDate As DateTime) As DataTable
        Dim appsettingsTemp As New AppSettings
        Dim theSqlConnection As New OleDbConnection
        Dim theSqlCommand As New OleDbCommand
        Dim theDatatable As New DataTable
        Dim sSQL As String = ""

        Try
            theSqlConnection.ConnectionString = appsettingsTemp.GetConnectionString()
            theSqlConnection.Open()
            theSqlCommand.Connection = theSqlConnection
            sSQL = " SELECT IPN_SLNO, "
            sSQL += "       IP_NO, "
            sSQL += "       PT_NO, "
            sSQL += "       DO_CODE, "
            sSQL += "       US_CODE, "
            sSQL += "       IPD_TIME, "
            sSQL += "       IPC_RADIALLEFT, "
            sSQL += "       IPC_RADIALRIGHT, "
            sSQL += "       IPC_POSTERIALLEFT, "
            sSQL += "       IPC_POSTERIALRIGHT, "
            sSQL += "       IPC_DORSALISLEFT, "
            sSQL += "       IPC_DORSALISRIGHT "
            sSQL += "  FROM ICU_CARDIOVASCULARPULSES "
            sSQL += " WHERE IP_NO = '" & SqlText(IP_No) & "' AND  PT_NO = '" & SqlText(PT_NO) & "' AND  "
            sSQL += " IPD_TIME BETWEEN to_date('" & FromDate.ToString("dd/MM/yyyy  hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy  hh:mi:ss AM') "
            sSQL += " AND to_date('" & ToDate.ToString("dd/MM/yyyy  hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy  hh:mi:ss AM') "

            theSqlCommand.CommandText = sSQL
            Using theSqlReader As OleDbDataReader = theSqlCommand.ExecuteReader
                theDatatable.Load(theSqlReader)
            End Using

            theSqlConnection.Close()
            Return theDatatable

        Catch ex As Exception
            appsettingsTemp.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl() & " - " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name, ex)

            Return Nothing
        Finally
            theSqlCommand.Dispose()
            theSqlConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Saves the daily care and equipment checklist in ICU_CHART. With ICN_NO set, only the
    ''' checklist columns of that row change, and the columns written by SaveICUSoftDiet, SaveICUETT
    ''' and SaveICUConditionSave stay as they were. Without it, a new ICU_CHART row is inserted that
    ''' holds only the checklist.
    ''' </summary>
    Public Function SaveICUChecklist(ByVal _ChecklistDto As ICUChecklistDto) As Boolean
        Dim appsettingsTemp As New AppSettings
        Dim strQry As String = ""
        Dim VSlNo As String = ""
        Dim i As Integer = 0
        Dim theSqlConnection As New OleDbConnection
        Dim theSqlCommand As New OleDbCommand
        Dim theSqlTransaction As OleDbTransaction

        Try
            theSqlConnection.ConnectionString = appsettingsTemp.GetConnectionString()
            theSqlConnection.Open()
            theSqlCommand.Connection = theSqlConnection

            'open the transaction
            theSqlTransaction = theSqlConnection.BeginTransaction()
            theSqlCommand.Transaction = theSqlTransaction
            With _ChecklistDto
                If .ICN_NO <> "" Then
                    strQry = "UPDATE ICU_CHART "
                    strQry += " SET ICC_BATH='" & SqlText(.Bath) & "',ICC_FOLEYCARE='" & SqlText(.Foleycare) & "',ICC_BACKRUB='" & SqlText(.Backrub) & "', "
                    strQry += " ICC_IVTUBING='" & SqlText(.IVTubingChange) & "',ICC_IVSITE='" & SqlText(.SiteCare) & "', "
                    ' Trachcare is stored in ICC_ET and Labwork in ICC_XRAY. The insert keeps this
                    ' mapping, and GetICUChecklist returns the values under these column names.
                    strQry += " ICC_ET='" & SqlText(.Trachcare) & "',ICC_XRAY='" & SqlText(.Labwork) & "',ICC_ARTERIALLINE='" & SqlText(.ArterialLine) & "', "
                    ' Tansducer and Equipment fill ICC_TRANSDUCER and ICC_EQYIPUSED, matching the
                    ' columns as they are spelled.
                    strQry += " ICC_TRANSDUCER='" & SqlText(.Tansducer) & "',ICC_EQYIPUSED='" & SqlText(.Equipment) & "', "
                    strQry += " ICC_IVPUMP='" & SqlText(.IVpump) & "',ICC_PRESSUREMON='" & SqlText(.Pressuremonitor) & "',ICC_NONINVASIVE='" & SqlText(.NonInvasive) & "', "
                    strQry += " ICC_BPCUFF='" & SqlText(.BloodPressure) & "',ICC_TEMPMON='" & SqlText(.Temperature) & "', "
                    strQry += " ICC_CARDIAC='" & SqlText(.CardiacOutput) & "',ICC_IABP='" & SqlText(.Iabp) & "',ICC_GLUCOMETER='" & SqlText(.Glucometer) & "' "
                    strQry += " WHERE ICN_NO='" & SqlText(.ICN_NO) & "'"
                Else
                    ' The other three chart savers use the same lock and ICN_NO sequence. While
                    ' one of them holds the lock, the others wait for its commit or rollback
                    ' before reading MAX.
                    strQry = "LOCK TABLE ICU_CHART IN EXCLUSIVE MODE"
                    theSqlCommand.CommandText = strQry
                    theSqlCommand.ExecuteNonQuery()
                    strQry = "SELECT NVL(MAX(ICN_NO),0) ICN_NO FROM ICU_CHART"
                    theSqlCommand.CommandText = strQry
                    VSlNo = theSqlCommand.ExecuteScalar() + 1

                    strQry = " INSERT INTO ICU_CHART(ICN_NO,IP_NO,PT_NO, "
                    ' ICD_DATE holds only the day, and GetICUChecklist looks rows up by that exact
                    ' day.
                    strQry += "DO_CODE,US_CODE,ICD_DATE,"
                    strQry += "ICC_BATH,ICC_FOLEYCARE,ICC_BACKRUB,ICC_IVTUBING, "
                    strQry += "ICC_IVSITE,ICC_ET,ICC_XRAY,ICC_ARTERIALLINE, "
                    strQry += "ICC_TRANSDUCER,ICC_EQYIPUSED,ICC_IVPUMP,ICC_PRESSUREMON, "
                    strQry += "ICC_NONINVASIVE,ICC_BPCUFF,ICC_TEMPMON,ICC_CARDIAC, "
                    strQry += "ICC_IABP,ICC_GLUCOMETER)  "
                    strQry += "VALUES( "
                    strQry += " " & VSlNo & ",'" & SqlText(.IP_NO) & "','" & SqlText(.PT_NO) & "','"
                    strQry += SqlText(.DO_CODE) & "','" & SqlText(.US_CODE) & "', "
                    strQry += " to_date('" & .ICD_DATE.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy'),"
                    strQry += " '" & SqlText(.Bath) & "','" & SqlText(.Foleycare) & "','" & SqlText(.Backrub) & "','" & SqlText(.IVTubingChange) & "','" & SqlText(.SiteCare) & "',"
                    strQry += " '" & SqlText(.Trachcare) & "','" & SqlText(.Labwork) & "','" & SqlText(.ArterialLine) & "','" & SqlText(.Tansducer) & "','" & SqlText(.Equipment) & "','" & SqlText(.IVpump) & "',"
                    strQry += " '" & SqlText(.Pressuremonitor) & "','" & SqlText(.NonInvasive) & "','" & SqlText(.BloodPressure) & "','" & SqlText(.Temperature) & "','" & SqlText(.CardiacOutput) & "',"
                    strQry += " '" & SqlText(.Iabp) & "','" & SqlText(.Glucometer) & "')"
                End If ''if action
            End With
            theSqlCommand.CommandText = strQry
            i = theSqlCommand.ExecuteNonQuery()

            'commit the transaction
            theSqlTransaction.Commit()
            'close the connection
            theSqlConnection.Close()
            Return True
        Catch ex As Exception
            'if there was an error rollback the transaction
            If theSqlTransaction IsNot Nothing Then theSqlTransaction.Rollback()
            appsettingsTemp.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl() & " - " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name, ex)

            Return False
        Finally
            theSqlCommand.Dispose()
            theSqlConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the ICU_CHART rows for one admission and patient on one day, with all four column
    ''' groups. These are the checklist, the orders and diet, the lines with their day counts, and
    ''' the clinical condition with its shift notes. If several savers inserted on the same day
    ''' without passing ICN_NO, the day yields several rows, each filled only for its own group.
    ''' </summary>
    Public Function GetICUChecklist(ByVal IP_No As String, ByVal PT_NO As String, ByVal FromDate As DateTime) As DataTable
        Dim appsettingsTemp As New AppSettings
        Dim theSqlConnection As New OleDbConnection
        Dim theSqlCommand As New OleDbCommand
        Dim theDatatable As New DataTable
        Dim sSQL As String = ""

        Try
            theSqlConnection.ConnectionString = appsettingsTemp.GetConnectionString()
            theSqlConnection.Open()
            theSqlCommand.Connection = theSqlConnection

            sSQL = " SELECT ICN_NO, "
            sSQL += "       IP_NO, "
            sSQL += "       PT_NO, "
            sSQL += "       DO_CODE, "
            sSQL += "       US_CODE, "
            sSQL += "       ICD_DATE, "
            sSQL += " ICC_BATH,"
            sSQL += " ICC_FOLEYCARE,"
            sSQL += " ICC_BACKRUB,"
            sSQL += " ICC_IVTUBING,"
            sSQL += "  ICC_IVSITE,"
            sSQL += " ICC_ET,"
            sSQL += " ICC_XRAY,"
            sSQL += " ICC_ARTERIALLINE,"
            sSQL += " ICC_TRANSDUCER,"
            sSQL += "  ICC_EQYIPUSED,"
            sSQL += "  ICC_IVPUMP,"
            sSQL += " ICC_PRESSUREMON,"
            sSQL += " ICC_NONINVASIVE,"
            sSQL += " ICC_BPCUFF,"
            sSQL += " ICC_TEMPMON,"
            sSQL += " ICC_CARDIAC,"
            sSQL += "  ICC_IABP,"
            sSQL += " ICC_GLUCOMETER, "
            sSQL += " ICC_SpecialOrder,"
            sSQL += "  ICC_STATorders,"
            sSQL += " ICC_DIET, "
            sSQL += "  ICN_ETT,"
            sSQL += "  ICC_ETTDAY,"
            sSQL += "  ICC_CVPLINE,"
            sSQL += "   ICC_CVPLINEDAY,"
            sSQL += "  ICC_FOLEYSCATH,"
            sSQL += "  ICC_FOLEYSDAY,"
            sSQL += "   ICC_PACINGCATH,"
            sSQL += "  ICC_PACINGCATHDAY,"
            sSQL += "   ICC_ARTLINE,"
            sSQL += "   ICC_ARTLINEDAY,"
            sSQL += "   ICC_CLINICCONDITION,"
            sSQL += "  ICC_SIGNIFMORNING,"
            sSQL += "   ICC_SIGNIFAFTERNOON,"
            sSQL += "   ICC_SIGNIFNIGHT"
            sSQL += "  FROM ICU_CHART "
            sSQL += " WHERE IP_NO = '" & SqlText(IP_No) & "' AND  PT_NO = '" & SqlText(PT_NO) & "' AND  "
            ' The day in FromDate is matched exactly against the midnight value the chart savers
            ' store.
            sSQL += " ICD_DATE = to_date('" & FromDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy') "

            theSqlCommand.CommandText = sSQL
            Using theSqlReader As OleDbDataReader = theSqlCommand.ExecuteReader
                theDatatable.Load(theSqlReader)
            End Using

            theSqlConnection.Close()
            Return theDatatable

        Catch ex As Exception
            appsettingsTemp.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl() & " - " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name, ex)

            Return Nothing
        Finally
            theSqlCommand.Dispose()
            theSqlConnection.Dispose()
        End Try
    End Function


    ''' <summary>
    ''' Saves a list of medication entries, each an item number and a quantity, in one transaction.
    ''' Each entry either updates its IMN_SLNO row or is inserted with the next serial.
    ''' </summary>
    Public Function SaveICUMedications(ByVal _Medicationlist As List(Of ICUMedicationDto)) As Boolean
        Dim appsettingsTemp As New AppSettings
        Dim strQry As String = ""
        Dim VSlNo As String = ""
        Dim i As Integer = 0
        Dim theSqlConnection As New OleDbConnection
        Dim theSqlCommand As New OleDbCommand
        Dim theSqlTransaction As OleDbTransaction

        Try
            theSqlConnection.ConnectionString = appsettingsTemp.GetConnectionString()
            theSqlConnection.Open()
            theSqlCommand.Connection = theSqlConnection

            'open the transaction
            theSqlTransaction = theSqlConnection.BeginTransaction()
            theSqlCommand.Transaction = theSqlTransaction
            For Each _medication As ICUMedicationDto In _Medicationlist
                With _medication
                    If .Medication_SLNO <> "" Then
                        strQry = "UPDATE ICU_MEDICATIONS "
                        ' IT_NO and the quantity both go in as quoted text.
                        strQry += " SET IT_NO='" & SqlText(.ItemNo) & "',IMN_QTY='" & SqlText(.ItemQty) & "' "
                        strQry += " WHERE IMN_SLNO='" & SqlText(.Medication_SLNO) & "'"
                    Else
                        ' The lock is requested again for each new item. A transaction that
                        ' already holds the exclusive lock gets it again without waiting, and it
                        ' stays held until commit.
                        strQry = "LOCK TABLE ICU_MEDICATIONS IN EXCLUSIVE MODE"
                        theSqlCommand.CommandText = strQry
                        theSqlCommand.ExecuteNonQuery()
                        ' Within the transaction, MAX sees rows inserted by earlier iterations.
                        ' Three new items after a highest serial of 10 get 11, 12 and 13.
                        strQry = "SELECT NVL(MAX(IMN_SLNO),0) IMN_SLNO FROM ICU_MEDICATIONS"
                        theSqlCommand.CommandText = strQry
                        VSlNo = theSqlCommand.ExecuteScalar() + 1

                        strQry = " INSERT INTO ICU_MEDICATIONS(IMN_SLNO,IP_NO,PT_NO, "
                        ' In this table the timestamp column is named IDD_TIME, and
                        ' GetICUMedications filters on it.
                        strQry += "DO_CODE,US_CODE,IMD_DATE,IDD_TIME,"
                        strQry += "IT_NO,IMN_QTY)  "
                        strQry += "VALUES( "
                        strQry += " " & VSlNo & ",'" & SqlText(.IP_NO) & "','" & SqlText(.PT_NO) & "','"
                        strQry += SqlText(.DO_CODE) & "','" & SqlText(.US_CODE) & "', "
                        strQry += " to_date('" & .ICD_DATE.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy'),"
                        strQry += "to_date('" & .ICD_TIME.ToString("dd/MM/yyyy  hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy  hh:mi:ss AM') ,"
                        strQry += " '" & SqlText(.ItemNo) & "','" & SqlText(.ItemQty) & "')"
                    End If ''if action
                End With
                theSqlCommand.CommandText = strQry
                i = theSqlCommand.ExecuteNonQuery()
            Next

            'commit the transaction
            theSqlTransaction.Commit()
            'close the connection
            theSqlConnection.Close()
            Return True
        Catch ex As Exception
            'if there was an error rollback the transaction
            If theSqlTransaction IsNot Nothing Then theSqlTransaction.Rollback()
            appsettingsTemp.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl() & " - " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name, ex)

            Return False
        Finally
            theSqlCommand.Dispose()
            theSqlConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns medication entries for one admission and patient whose IDD_TIME falls in the window.
    ''' Each entry is joined to INOUTITEM for the item name.
    ''' </summary>
    Public Function GetICUMedications(ByVal IP_No As String, ByVal PT_NO As String, ByVal FromDate As DateTime, ByVal ToDate As DateTime) As DataTable
        Dim appsettingsTemp As New AppSettings
        Dim theSqlConnection As New OleDbConnection
        Dim theSqlCommand As New OleDbCommand
        Dim theDatatable As New DataTable
        Dim sSQL As String = ""

        Try
            theSqlConnection.ConnectionString = appsettingsTemp.GetConnectionString()
            theSqlConnection.Open()
            theSqlCommand.Connection = theSqlConnection

            sSQL = " SELECT IMN_SLNO, "
            ' DENSE_RANK numbers the distinct item numbers across the whole result. Entries with
            ' IT_NO 5, 5 and 9 get 1, 1 and 2, so all entries of one item share a number.
            sSQL += "       DENSE_RANK () OVER (ORDER BY ICU_MEDICATIONS.IT_NO) SLNO, "
            sSQL += "       ICU_MEDICATIONS.IT_NO, "
            sSQL += "       ITEM, "
            sSQL += "       IMN_QTY, "
            sSQL += "       IDD_TIME "
            sSQL += " FROM ICU_MEDICATIONS, INOUTITEM "
            sSQL += " WHERE IP_NO = '" & SqlText(IP_No) & "' AND  PT_NO = '" & SqlText(PT_NO) & "' AND  "
            ' The inner join drops any entry whose IT_NO has no INOUTITEM row.
            sSQL += " ICU_MEDICATIONS.IT_NO = INOUTITEM.IT_NO  AND"
            sSQL += " IDD_TIME BETWEEN to_date('" & FromDate.ToString("dd/MM/yyyy  hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy  hh:mi:ss AM') "
            sSQL += " AND to_date('" & ToDate.ToString("dd/MM/yyyy  hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy  hh:mi:ss AM') "
            theSqlCommand.CommandText = sSQL
            Using theSqlReader As OleDbDataReader = theSqlCommand.ExecuteReader
                theDatatable.Load(theSqlReader)
            End Using

            theSqlConnection.Close()
            Return theDatatable

        Catch ex As Exception
            appsettingsTemp.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl() & " - " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name, ex)

            Return Nothing
        Finally
            theSqlCommand.Dispose()
            theSqlConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Saves a day's intake and output for an admission in one transaction. It first finds or
    ''' creates the INOUTSUM summary row for the admission and ICD_DATE and adds the DTO's sums to
    ''' it. It then writes each list entry to INTAKEOUTTAKE under that summary's SLNO. Entries that
    ''' carry InSlNO are updated, and the rest are inserted with consecutive INSLNO numbers.
    ''' </summary>
    Public Function SaveICUIntakeOutput(ByVal _Intakelist As List(Of ICUIntakeOutputDto), ByVal _intake As ICUInOutSumDto) As Boolean
        Dim appsettingsTemp As New AppSettings
        Dim strQry As String = ""
        Dim VSlNo As String = ""
        Dim OutOthCode As String
        Dim i As Integer = 0
        Dim theSqlConnection As New OleDbConnection
        Dim theSqlCommand As New OleDbCommand
        Dim theSqlTransaction As OleDbTransaction

        Try
            theSqlConnection.ConnectionString = appsettingsTemp.GetConnectionString()
            theSqlConnection.Open()
            theSqlCommand.Connection = theSqlConnection

            'open the transaction
            theSqlTransaction = theSqlConnection.BeginTransaction()
            theSqlCommand.Transaction = theSqlTransaction
            'insert the summary entry
            strQry = "SELECT SLNO FROM INOUTSUM WHERE IPNO='" & SqlText(_intake.IP_NO) & "'" & " AND INDATE=to_date('" & _intake.ICD_DATE.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy')"
            theSqlCommand.CommandText = strQry
            ' ExecuteScalar returns Nothing when no summary exists. VB string comparison treats
            ' Nothing as equal to an empty string, so the test below takes the create path.
            _intake.SlNO = theSqlCommand.ExecuteScalar
            If _intake.SlNO = "" Then
                ' The database function inottake_req_slno generates the summary serial from the
                ' web server's current year.
                strQry = "SELECT inottake_req_slno('" & System.DateTime.Now.Year & "') FROM DUAL"

                theSqlCommand.CommandText = strQry
                _intake.SlNO = theSqlCommand.ExecuteScalar()


                ' Values match columns by position. ORA_SUM, PAR_SUM, DRAIN_SUM, WEIGHT,
                ' INTAKE_SUM, OUTPUT_SUM and BALANCE are written as NULL.
                strQry = "INSERT INTO INOUTSUM "
                strQry += "( SLNO, INDATE, ORA_SUM, PAR_SUM, OTH_SUM, "
                strQry += " NGT_SUM, DRAIN_SUM, URI_SUM, OTHOP_SUM, WEIGHT,"
                strQry += "INTAKE_SUM, OUTPUT_SUM, BALANCE, IPNO ) "
                strQry += "VALUES ( '" & SqlText(_intake.SlNO) & "',"
                strQry += " to_date('" & _intake.ICD_DATE.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy'),"
                strQry += "NULL,"
                strQry += "NULL,"
                ' A sum of zero or less is stored as NULL rather than 0. A positive sum goes in as
                ' a quoted literal.
                If _intake.INOthSum > 0 Then
                    strQry += " '" & SqlText(_intake.INOthSum) & "',"
                Else
                    strQry += "NULL,"
                End If
                If _intake.NasogastricSum > 0 Then
                    strQry += " '" & SqlText(_intake.NasogastricSum) & "',"
                Else
                    strQry += "NULL,"
                End If
                strQry += "NULL,"
                If _intake.UrineSum > 0 Then
                    strQry += " '" & SqlText(_intake.UrineSum) & "',"
                Else
                    strQry += "NULL,"
                End If

                If _intake.OutOthSum > 0 Then
                    strQry += " '" & SqlText(_intake.OutOthSum) & "',"
                Else
                    strQry += "NULL,"
                End If
                strQry += "NULL,"
                strQry += "NULL,"
                strQry += "NULL,"
                strQry += "NULL,"
                strQry += " '" & SqlText(_intake.IP_NO) & "')"
                theSqlCommand.CommandText = strQry
                theSqlCommand.ExecuteNonQuery()
            Else
                strQry = " UPDATE INOUTSUM SET "
                ' An existing summary accumulates, and NVL treats a NULL column as 0. An OTH_SUM
                ' of NULL plus 150 becomes 150, and a later save of 200 makes it 350. Zero sums
                ' add nothing, so this path needs no separate NULL branch.
                strQry += " OTH_SUM=NVL(OTH_SUM,0) +'" & SqlText(_intake.INOthSum) & "',"
                strQry += " NGT_SUM=NVL(NGT_SUM,0) +'" & SqlText(_intake.NasogastricSum) & "',URI_SUM=NVL(URI_SUM,0)+'" & SqlText(_intake.UrineSum) & "', OTHOP_SUM=NVL(OTHOP_SUM,0) +'" & SqlText(_intake.OutOthSum) & "'"
                strQry += " WHERE IPNO='" & SqlText(_intake.IP_NO) & "' AND INDATE=to_date('" & _intake.ICD_DATE.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy') "
                theSqlCommand.CommandText = strQry
                theSqlCommand.ExecuteNonQuery()
            End If
            'intake
            OutOthCode = ""
            ' The lock on INTAKEOUTTAKE is held from here until commit, covering the MAX read and
            ' every insert in the loop.
            strQry = "LOCK TABLE INTAKEOUTTAKE IN EXCLUSIVE MODE"
            theSqlCommand.CommandText = strQry
            theSqlCommand.ExecuteNonQuery()
            ' INSLNO numbering is local to one summary SLNO. A summary with no entries yet starts
            ' from 0.
            strQry = "SELECT NVL(MAX(INSLNO),0) FROM INTAKEOUTTAKE WHERE SLNO='" & SqlText(_intake.SlNO) & "'"
            theSqlCommand.CommandText = strQry
            Dim SlNo As Integer
            ' The local SlNo counts entry numbers. _intake.SlNO, reached through the object, is
            ' the summary serial.
            SlNo = theSqlCommand.ExecuteScalar()
            For Each _intakeout As ICUIntakeOutputDto In _Intakelist
                ' The counter advances for every list entry, updates included, so numbers can be
                ' skipped. With a highest INSLNO of 3 and a list holding one update and then two
                ' new entries, the new rows get 5 and 6.
                SlNo = SlNo + 1
                With _intakeout

                    ' A non-empty InSlNO names an existing entry under this summary.
                    If .InSlNO <> "" Then
                        ' An update rewrites the other-intake value and the urine, nasogastric and
                        ' other-output values as quoted text. Item codes and times stay unchanged.
                        strQry = " UPDATE INTAKEOUTTAKE SET  "
                        strQry += "VALUE_OTH= '" & SqlText(.InOthValue) & "', "
                        strQry += "OUT_URINE='" & SqlText(.Urine) & "', "
                        strQry += "OUT_NGT='" & SqlText(.Nasogastric) & "', "
                        strQry += "OUT_OTHVALUE='" & SqlText(.OutOthValue) & "' "
                        strQry += " WHERE  "
                        strQry += " SLNO='" & SqlText(_intake.SlNO) & "'  "
                        ' Both SLNO and INSLNO are required, because INSLNO restarts for each
                        ' summary.
                        strQry += " AND INSLNO= '" & SqlText(.InSlNO) & "' "
                    Else
                        strQry = "INSERT INTO INTAKEOUTTAKE "
                        strQry += "(INTIME, ITEM_OR, VALUE_ORA, ITEM_PAR, VALUE_PAR, "
                        strQry += "ITEM_OTH, VALUE_OTH, OUT_URINE, OUT_DRAIN1, OUT_DRAIN2, "
                        strQry += "OUT_DRAIN3, OUT_DRAIN4, OUT_NGT, OUT_OTHITEM, OUT_OTHVALUE, "
                        strQry += "SLNO, INSLNO, INDATE, IPNO, IN_CANCEL, "
                        strQry += " US_CODE, IN_ENTRYDT,ION_NGT,ITN_SLNO, IOC_REMARKS ) "
                        ' INTIME holds the entry's time on a 12-hour clock. This mask has single
                        ' spaces and a lower-case am token, which Oracle reads the same way as AM
                        ' or PM.
                        strQry += " VALUES ( to_date('" & .ICD_TIME.ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy hh:mi:ss am'),"
                        strQry += "NULL,NULL,"
                        strQry += "NULL,NULL,"
                        ' An other-intake item is written only when it has a code, and its value
                        ' goes with it. Trim is called on INOthCode, so the DTO must supply a
                        ' non-null string.
                        If .INOthCode.Trim.Length > 0 Then
                            strQry += "  '" & SqlText(.INOthCode) & "',"
                            strQry += "  '" & SqlText(.InOthValue) & "',"
                        Else
                            strQry += "NULL,NULL,"
                        End If

                        ' A urine volume of zero or less is stored as NULL, and the nasogastric
                        ' output below follows the same rule.
                        If .Urine > 0 Then
                            strQry += "  '" & SqlText(.Urine) & "',"
                        Else
                            strQry += "NULL,"
                        End If
                        ' These four NULLs fill OUT_DRAIN1 to OUT_DRAIN4, which this method does
                        ' not set.
                        strQry += "NULL,"
                        strQry += "NULL,"
                        strQry += "NULL,"
                        strQry += "NULL,"
                        If .Nasogastric > 0 Then
                            strQry += "  '" & SqlText(.Nasogastric) & "',"
                        Else
                            strQry += "NULL,"
                        End If
                        ' The other-output code and value are written together, only when the code
                        ' is non-blank, and Trim requires OutOthCode to be non-null.
                        If .OutOthCode.Trim.Length > 0 Then
                            strQry += "  '" & SqlText(.OutOthCode) & "',"
                            strQry += "  '" & SqlText(.OutOthValue) & "',"
                        Else
                            strQry += "NULL,NULL,"
                        End If
                        ' Links the entry to the summary found or created above.
                        strQry += "  '" & SqlText(_intake.SlNO) & "',"
                        ' The local counter becomes INSLNO as a quoted literal.
                        strQry += "  '" & SlNo & "',"
                        strQry += " to_date('" & .ICD_DATE.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy'),"
                        strQry += "  '" & SqlText(.IP_NO) & "',"
                        ' Oracle stores an empty string literal as NULL, so IN_CANCEL, ITN_SLNO
                        ' and IOC_REMARKS end up NULL, like ION_NGT.
                        strQry += "  '',"
                        strQry += "  '" & SqlText(.US_CODE) & "',"
                        ' IN_ENTRYDT receives the entry's day, not the moment of saving.
                        strQry += " " & " to_date('" & .ICD_DATE.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy'), "
                        strQry += "NULL,"
                        strQry += "  '',"
                        strQry += "  ''"
                        strQry += ")"
                    End If
                End With
                theSqlCommand.CommandText = strQry
                theSqlCommand.ExecuteNonQuery()
            Next
            'commit the transaction
            theSqlTransaction.Commit()
            ' Returns without calling Close; the Dispose in Finally closes the connection.
            Return True
        Catch ex As Exception
            'if there was an error rollback the transaction
            If theSqlTransaction IsNot Nothing Then theSqlTransaction.Rollback()
            appsettingsTemp.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl() & " - " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name, ex)
            Return False
        Finally
            theSqlCommand.Dispose()
            theSqlConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns intake and output entries for an admission whose INTIME falls in the window, across
    ''' every summary in that range. SLNO and INSLNO are included, and together they identify an
    ''' entry for an update through SaveICUIntakeOutput.
    ''' </summary>
    Public Function GetICUIntake(ByVal IP_No As String, ByVal FromDate As DateTime, ByVal ToDate As DateTime) As DataTable
        Dim appsettingsTemp As New AppSettings
        Dim theSqlConnection As New OleDbConnection
        Dim theSqlCommand As New OleDbCommand
        Dim theDatatable As New DataTable
        Dim sSQL As String = ""

        Try
            theSqlConnection.ConnectionString = appsettingsTemp.GetConnectionString()
            theSqlConnection.Open()
            theSqlCommand.Connection = theSqlConnection

            sSQL = " SELECT SLNO, "
            sSQL += "       INTIME, "
            sSQL += "      ITEM_OTH, "
            sSQL += "     VALUE_OTH, "
            sSQL += "      OUT_NGT, "
            sSQL += "      OUT_URINE, "
            sSQL += "      OUT_OTHITEM, "
            sSQL += "      OUT_OTHVALUE, "
            sSQL += "      INSLNO "
            sSQL += "      FROM INTAKEOUTTAKE "
            sSQL += " WHERE IPNO = '" & SqlText(IP_No) & "' AND  "
            sSQL += " INTIME BETWEEN to_date('" & FromDate.ToString("dd/MM/yyyy  hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy  hh:mi:ss AM') "
            sSQL += " AND to_date('" & ToDate.ToString("dd/MM/yyyy  hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy  hh:mi:ss AM') "
            theSqlCommand.CommandText = sSQL
            Using theSqlReader As OleDbDataReader = theSqlCommand.ExecuteReader
                theDatatable.Load(theSqlReader)
            End Using

            theSqlConnection.Close()
            Return theDatatable

        Catch ex As Exception
            appsettingsTemp.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl() & " - " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name, ex)

            Return Nothing
        Finally
            theSqlCommand.Dispose()
            theSqlConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Looks up INOUTITEM item numbers for up to four item names passed in paramData under the keys
    ''' Inother1, Inother2, Outother1 and Outother2. A missing key raises KeyNotFoundException, and
    ''' a Nothing value fails on Trim; either is caught and the method returns Nothing.
    ''' </summary>
    Public Function ICUOtherItemCode(ByVal paramData As Dictionary(Of String, String)) As DataTable
        Dim appsettingsTemp As New AppSettings
        Dim theSqlConnection As New OleDbConnection
        Dim theSqlCommand As New OleDbCommand
        Dim theDatatable As New DataTable
        Dim sSQL As String = ""

        Try
            theSqlConnection.ConnectionString = appsettingsTemp.GetConnectionString()
            theSqlConnection.Open()
            theSqlCommand.Connection = theSqlConnection

            sSQL = "  SELECT IT_NO, ITEM "
            sSQL += "    FROM INOUTITEM "
            ' Both sides are trimmed and upper-cased, so a name sent as " urine bag " matches an
            ' item stored as "Urine Bag".
            sSQL += "   WHERE TRIM (UPPER (INOUTITEM.ITEM)) IN "

            ' Repeated names collapse, because IN matches each row once. An empty name becomes
            ' NULL in Oracle and matches nothing.
            sSQL += "            ('" & SqlText(paramData("Inother1").Trim().ToUpper()) & "','" & SqlText(paramData("Inother2").Trim().ToUpper()) & "','" & SqlText(paramData("Outother1").Trim().ToUpper()) & "','" & SqlText(paramData("Outother2").Trim().ToUpper()) & "') "
            ' Rows are sorted by name, so callers must match them to their keys by ITEM rather
            ' than by position.
            sSQL += "ORDER BY item "


            theSqlCommand.CommandText = sSQL
            Using theSqlReader As OleDbDataReader = theSqlCommand.ExecuteReader
                theDatatable.Load(theSqlReader)
            End Using

            theSqlConnection.Close()
            Return theDatatable

        Catch ex As Exception
            appsettingsTemp.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl() & " - " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name, ex)

            Return Nothing
        Finally
            theSqlCommand.Dispose()
            theSqlConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Saves special-procedure, STAT-order and diet text to the ICU_CHART row named by ChartSLNO,
    ''' or to a new chart row when ChartSLNO is empty. All three fields are escaped with Replace
    ''' directly, so Nothing in any of them makes the save fail and return False.
    ''' </summary>
    Public Function SaveICUSoftDiet(ByVal _SoftDiettDto As ICUSoftDietdto) As Boolean
        Dim appsettingsTemp As New AppSettings
        Dim strQry As String = ""
        Dim VSlNo As String = ""
        Dim i As Integer = 0
        Dim theSqlConnection As New OleDbConnection
        Dim theSqlCommand As New OleDbCommand
        Dim theSqlTransaction As OleDbTransaction

        Try
            theSqlConnection.ConnectionString = appsettingsTemp.GetConnectionString()
            theSqlConnection.Open()
            theSqlCommand.Connection = theSqlConnection

            'open the transaction
            theSqlTransaction = theSqlConnection.BeginTransaction()
            theSqlCommand.Transaction = theSqlTransaction
            With _SoftDiettDto
                If .ChartSLNO <> "" Then
                    strQry = "UPDATE ICU_CHART "
                    ' SpProcedure goes to ICC_SpecialOrder, StatOrders to ICC_STATorders and
                    ' SoftDiet to ICC_DIET. The mixed-case names are unquoted, so Oracle reads
                    ' them as the upper-case columns GetICUChecklist selects.
                    strQry += " SET ICC_SpecialOrder='" & .SpProcedure.Replace("'", "''") & "',ICC_STATorders='" & .StatOrders.Replace("'", "''") & "',ICC_DIET='" & .SoftDiet.Replace("'", "''") & "' "
                    strQry += " WHERE ICN_NO='" & SqlText(.ChartSLNO) & "'"
                Else
                    ' Uses the same ICU_CHART lock and ICN_NO sequence as the other chart savers.
                    ' A row inserted here holds only these three columns.
                    strQry = "LOCK TABLE ICU_CHART IN EXCLUSIVE MODE"
                    theSqlCommand.CommandText = strQry
                    theSqlCommand.ExecuteNonQuery()
                    strQry = "SELECT NVL(MAX(ICN_NO),0) ICN_NO FROM ICU_CHART"
                    theSqlCommand.CommandText = strQry
                    VSlNo = theSqlCommand.ExecuteScalar() + 1

                    strQry = " INSERT INTO ICU_CHART(ICN_NO,IP_NO,PT_NO, "
                    strQry += "DO_CODE,US_CODE,ICD_DATE,"
                    strQry += "ICC_SpecialOrder,ICC_STATorders,ICC_DIET)  "
                    strQry += "VALUES( "
                    strQry += " " & VSlNo & ",'" & SqlText(.IP_NO) & "','" & SqlText(.PT_NO) & "','"
                    strQry += SqlText(.DO_CODE) & "','" & SqlText(.US_CODE) & "', "
                    strQry += " to_date('" & .ICD_DATE.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy'),"
                    strQry += " '" & .SpProcedure.Replace("'", "''") & "','" & .StatOrders.Replace("'", "''") & "','" & .SoftDiet.Replace("'", "''") & "' )"
                End If ''if action
            End With
            theSqlCommand.CommandText = strQry
            i = theSqlCommand.ExecuteNonQuery()

            'commit the transaction
            theSqlTransaction.Commit()
            'close the connection
            theSqlConnection.Close()
            Return True
        Catch ex As Exception
            'if there was an error rollback the transaction
            If theSqlTransaction IsNot Nothing Then theSqlTransaction.Rollback()
            appsettingsTemp.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl() & " - " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name, ex)

            Return False
        Finally
            theSqlCommand.Dispose()
            theSqlConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Saves tube and line details to ICU_CHART: the ET tube size, and the central venous, Foley,
    ''' pacing and arterial lines, each with a site or type and a day count. EttSize is the only
    ''' bound value, so it is p0 in both branches. The other nine fields are escaped with Replace
    ''' and must not be Nothing.
    ''' </summary>
    Public Function SaveICUETT(ByVal _ETTDto As ICUETTdto) As Boolean
        Dim appsettingsTemp As New AppSettings
        Dim strQry As String = ""
        Dim VSlNo As String = ""
        Dim i As Integer = 0
        Dim theSqlConnection As New OleDbConnection
        Dim theSqlCommand As New OleDbCommand
        Dim theSqlTransaction As OleDbTransaction

        Try
            theSqlConnection.ConnectionString = appsettingsTemp.GetConnectionString()
            theSqlConnection.Open()
            theSqlCommand.Connection = theSqlConnection

            'open the transaction
            theSqlTransaction = theSqlConnection.BeginTransaction()
            theSqlCommand.Transaction = theSqlTransaction
            With _ETTDto
                ' The collection is cleared before the insert path's LOCK and MAX queries, which
                ' must run without parameters.
                theSqlCommand.Parameters.Clear()
                If .ChartSLNO <> "" Then
                    strQry = "UPDATE ICU_CHART "
                    strQry += " SET ICN_ETT=" & BindValue(theSqlCommand, .EttSize) & ",ICC_ETTDAY='" & .ETTDay.Replace("'", "''") & "',ICC_CVPLINE='" & .CVPLineSite.Replace("'", "''") & "', "
                    strQry += "  ICC_CVPLINEDAY ='" & .CVPLineDay.Replace("'", "''") & "',ICC_FOLEYSCATH='" & .FoleysCath.Replace("'", "''") & "',ICC_FOLEYSDAY='" & .FoleysCathDay.Replace("'", "''") & "', "
                    strQry += "  ICC_PACINGCATH='" & .PacingCath.Replace("'", "''") & "',ICC_PACINGCATHDAY='" & .PacingCathDay.Replace("'", "''") & "', "
                    strQry += "  ICC_ARTLINE='" & .ArtLineSite.Replace("'", "''") & "',ICC_ARTLINEDAY ='" & .ArtLineDay.Replace("'", "''") & "' "
                    strQry += " WHERE ICN_NO='" & SqlText(.ChartSLNO) & "'"
                Else
                    strQry = "LOCK TABLE ICU_CHART IN EXCLUSIVE MODE"
                    theSqlCommand.CommandText = strQry
                    theSqlCommand.ExecuteNonQuery()
                    strQry = "SELECT NVL(MAX(ICN_NO),0) ICN_NO FROM ICU_CHART"
                    theSqlCommand.CommandText = strQry
                    ' An empty ICU_CHART gives serial 1; otherwise the new row takes one above the
                    ' highest ICN_NO.
                    VSlNo = theSqlCommand.ExecuteScalar() + 1

                    strQry = " INSERT INTO ICU_CHART(ICN_NO,IP_NO,PT_NO, "
                    strQry += "DO_CODE,US_CODE,ICD_DATE,"
                    strQry += "ICN_ETT,ICC_ETTDAY,ICC_CVPLINE,ICC_CVPLINEDAY,  "
                    strQry += "ICC_FOLEYSCATH,ICC_FOLEYSDAY,ICC_PACINGCATH,ICC_PACINGCATHDAY,  "
                    strQry += "ICC_ARTLINE,ICC_ARTLINEDAY)  "
                    strQry += "VALUES( "
                    strQry += " " & VSlNo & ",'" & SqlText(.IP_NO) & "','" & SqlText(.PT_NO) & "','"
                    strQry += SqlText(.DO_CODE) & "','" & SqlText(.US_CODE) & "', "
                    strQry += " to_date('" & .ICD_DATE.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy'),"
                    ' EttSize is bound only after the LOCK and MAX queries have run, so those
                    ' commands went out with an empty collection and this insert carries the
                    ' single parameter.
                    strQry += " " & BindValue(theSqlCommand, .EttSize) & ",'" & .ETTDay.Replace("'", "''") & "','" & .CVPLineSite.Replace("'", "''") & "',"
                    strQry += " '" & .CVPLineDay.Replace("'", "''") & "','" & .FoleysCath.Replace("'", "''") & "','" & .FoleysCathDay.Replace("'", "''") & "', "
                    strQry += " '" & .PacingCath.Replace("'", "''") & "','" & .PacingCathDay.Replace("'", "''") & "',"
                    strQry += " '" & .ArtLineSite.Replace("'", "''") & "','" & .ArtLineDay.Replace("'", "''") & "' )"
                End If ''if action
            End With
            theSqlCommand.CommandText = strQry
            i = theSqlCommand.ExecuteNonQuery()

            'commit the transaction
            theSqlTransaction.Commit()
            'close the connection
            theSqlConnection.Close()
            Return True
        Catch ex As Exception
            'if there was an error rollback the transaction
            If theSqlTransaction IsNot Nothing Then theSqlTransaction.Rollback()
            appsettingsTemp.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl() & " - " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name, ex)

            Return False
        Finally
            theSqlCommand.Dispose()
            theSqlConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns pain assessments for a patient and admission, one row per assessment detail and
    ''' linked medication. Each row has the procedure name, the pain scores before and after
    ''' intervention, complications and the medication description.
    ''' </summary>
    Public Function GetPainAssessment(ByVal PTNO As String, ByVal IPNo As String, ByVal FromDate As DateTime, ByVal ToDate As DateTime) As DataTable
        Dim appsettingsTemp As New AppSettings
        Dim theSqlConnection As New OleDbConnection
        Dim theSqlCommand As New OleDbCommand
        Dim theDatatable As New DataTable
        Dim sSQL As String = ""

        Try
            theSqlConnection.ConnectionString = appsettingsTemp.GetConnectionString()
            theSqlConnection.Open()
            theSqlCommand.Connection = theSqlConnection

            sSQL = " SELECT IPPainAssessmentmst.PAD_PROCNAME, "
            sSQL += "         IPPainAssessmentdet.pan_cnt, "
            sSQL += "         IPPainAssessmentdet.pad_takendate, "
            ' Time12 repeats the taken time as 12-hour text, so 14:05 becomes 02:05 PM, while
            ' pad_takendate keeps the full date value.
            sSQL += "         TO_CHAR (IPPainAssessmentdet.pad_takendate, 'hh:mi AM') Time12, "
            sSQL += "         IPPainAssessmentdet.pan_PainScore, "
            ' The intervention time is returned as text in DD/MM/YYYY hh:mi am form, not as a
            ' date, under its source column name.
            sSQL += "         TO_CHAR (IPPainAssessmentdet.pad_takentimeIntervention, "
            sSQL += "                  'DD/MM/YYYY hh:mi am') "
            sSQL += "            pad_takentimeIntervention, "
            sSQL += "         IPPainAssessmentdet.pan_PainScoreIntervention, "
            sSQL += "         IPPainAssessmentdet.pac_complication,ITC_DESC "
            sSQL += "    FROM IPPainAssessmentmst, IPPainAssessmentdet,IPPainAssessmentMed,Meddesc "
            ' The joins link the master to the detail by PAN_SLNO, the detail to its medication by
            ' PAN_SLNO and PAN_CNT, and the medication to Meddesc by IT_CODE. These are inner
            ' joins, so a detail with two medications appears twice and a detail with none is left
            ' out.
            sSQL += "   WHERE     IPPainAssessmentmst.pan_slno = IPPainAssessmentdet.pan_slno AND IPPAINASSESSMENTMED.PAN_SLNO=IPPAINASSESSMENTDET.PAN_SLNO "
            sSQL += "         AND IPPAINASSESSMENTDET.PAN_CNT=IPPAINASSESSMENTMED.PAN_CNT AND MEDDESC.IT_CODE=IPPAINASSESSMENTMED.IT_CODE "
            sSQL += "         AND IPPAINASSESSMENTMST.IP_NO = '" & SqlText(IPNo) & "' "
            sSQL += "         AND IPPAINASSESSMENTMST.PT_NO = '" & SqlText(PTNO) & "' AND "
            ' The window applies to the detail's PAD_TAKENDATE, not to any date on the master row.
            sSQL += " PAD_TAKENDATE BETWEEN to_date('" & FromDate.ToString("dd/MM/yyyy  hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy  hh:mi:ss AM') "
            sSQL += " AND to_date('" & ToDate.ToString("dd/MM/yyyy  hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy  hh:mi:ss AM') "
            ' Sorted by assessment serial and then detail count, so each assessment's details come
            ' together and in order.
            sSQL += "ORDER BY IPPainAssessmentmst.pan_slno, IPPainAssessmentdet.pan_cnt "
            theSqlCommand.CommandText = sSQL
            Using theSqlReader As OleDbDataReader = theSqlCommand.ExecuteReader
                theDatatable.Load(theSqlReader)
            End Using

            theSqlConnection.Close()
            Return theDatatable

        Catch ex As Exception
            appsettingsTemp.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl() & " - " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name, ex)

            Return Nothing
        Finally
            theSqlCommand.Dispose()
            theSqlConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Saves the clinical condition and the morning, afternoon and night notes to ICU_CHART. It
    ''' updates the row named by ChartSLNO or inserts a new chart row. The four texts are escaped
    ''' with Replace and must not be Nothing.
    ''' </summary>
    Public Function SaveICUConditionSave(ByVal _ClinicalConditionDto As ICUClinicalConditiondto) As Boolean
        Dim appsettingsTemp As New AppSettings
        Dim strQry As String = ""
        Dim VSlNo As String = ""
        Dim i As Integer = 0
        Dim theSqlConnection As New OleDbConnection
        Dim theSqlCommand As New OleDbCommand
        Dim theSqlTransaction As OleDbTransaction

        Try
            theSqlConnection.ConnectionString = appsettingsTemp.GetConnectionString()
            theSqlConnection.Open()
            theSqlCommand.Connection = theSqlConnection

            'open the transaction
            theSqlTransaction = theSqlConnection.BeginTransaction()
            theSqlCommand.Transaction = theSqlTransaction
            With _ClinicalConditionDto
                If .ChartSLNO <> "" Then
                    strQry = "UPDATE ICU_CHART "
                    ' Only the condition and shift-note columns change; the checklist, orders and
                    ' lines in the same row stay as they were.
                    strQry += " SET ICC_CLINICCONDITION='" & .Condition.Replace("'", "''") & "',ICC_SIGNIFMORNING='" & .Morning.Replace("'", "''") & "',ICC_SIGNIFAFTERNOON='" & .Afternoon.Replace("'", "''") & "' ,ICC_SIGNIFNIGHT='" & .Night.Replace("'", "''") & "' "
                    strQry += " WHERE ICN_NO='" & SqlText(.ChartSLNO) & "'"
                Else
                    strQry = "LOCK TABLE ICU_CHART IN EXCLUSIVE MODE"
                    theSqlCommand.CommandText = strQry
                    theSqlCommand.ExecuteNonQuery()
                    strQry = "SELECT NVL(MAX(ICN_NO),0) ICN_NO FROM ICU_CHART"
                    theSqlCommand.CommandText = strQry
                    ' Shares the ICN_NO sequence with the other chart savers, so a highest ICN_NO
                    ' of 12 gives 13 whichever saver inserts next.
                    VSlNo = theSqlCommand.ExecuteScalar() + 1

                    strQry = " INSERT INTO ICU_CHART(ICN_NO,IP_NO,PT_NO, "
                    strQry += "DO_CODE,US_CODE,ICD_DATE,"
                    strQry += "ICC_CLINICCONDITION,ICC_SIGNIFMORNING,ICC_SIGNIFAFTERNOON,ICC_SIGNIFNIGHT)  "
                    strQry += "VALUES( "
                    strQry += " " & VSlNo & ",'" & SqlText(.IP_NO) & "','" & SqlText(.PT_NO) & "','"
                    strQry += SqlText(.DO_CODE) & "','" & SqlText(.US_CODE) & "', "
                    strQry += " to_date('" & .ICD_DATE.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy'),"
                    strQry += " '" & .Condition.Replace("'", "''") & "','" & .Morning.Replace("'", "''") & "','" & .Afternoon.Replace("'", "''") & "','" & .Night.Replace("'", "''") & "' )"
                End If ''if action
            End With
            theSqlCommand.CommandText = strQry
            i = theSqlCommand.ExecuteNonQuery()

            'commit the transaction
            theSqlTransaction.Commit()
            'close the connection
            theSqlConnection.Close()
            Return True
        Catch ex As Exception
            'if there was an error rollback the transaction
            If theSqlTransaction IsNot Nothing Then theSqlTransaction.Rollback()
            appsettingsTemp.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl() & " - " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name, ex)

            Return False
        Finally
            theSqlCommand.Dispose()
            theSqlConnection.Dispose()
        End Try
    End Function

    'doubles single quotes so a value can sit inside an SQL string literal
    Private Shared Function SqlText(ByVal value As String) As String
        ' Nothing becomes an empty string, so callers can concatenate the result without a null
        ' check. In Oracle the resulting '' literal is NULL.
        If value Is Nothing Then Return ""
        ' O'Neil becomes O''Neil inside the literal and is stored as O'Neil.
        Return value.Replace("'", "''")
    End Function

    'adds value as a positional parameter of the command and returns its placeholder
    Private Shared Function BindValue(ByVal command As OleDbCommand, ByVal value As Object) As String
        ' OLE DB binds ? placeholders by position and ignores parameter names, so the names p0, p1
        ' and so on only keep entries distinct. Calls must happen in the same order as the
        ' placeholders appear in the finished statement, and the collection must be cleared
        ' between statements.
        command.Parameters.AddWithValue("p" & command.Parameters.Count, value)
        ' The placeholder is returned so the caller can concatenate it straight into the SQL text.
        Return "?"
    End Function
End Class
