' Reads and writes the dosage frequency master and the per-admission medicine schedules over OLE
' DB against Oracle. Most reads go through GetTable, which opens a connection per call and binds
' its values by position; DeleteSchedule goes through Execute, which runs its statements under one
' transaction. SaveSchedule and SaveDrugSchedule run their own transactions and take new serial
' numbers as MAX+1 inside them. When the DTO leaves the user or hospital code unset, they use the
' session's UserCode and HoCode instead. Dosage lists, prescriptions and schedule deletion are
' handed to DrugDAL and IPPrescriptionDAL.
Imports System.Data.OleDb
Imports System.Web
Imports Cylaza.Sysatro.CAS.Core

''' <summary>
''' Drug schedules: the dosage frequency master (FREQMAST with its dose times in FREQDETL, the rows
''' DrugDAL's dosage reads use) and the scheduling of an admission's medicines (PATDRUGSCHMAST,
''' PatDrugSchDetl and the doses in PATDRUGIVEN, as DrugDAL schedules and deletes them). Failures
''' are logged; reads return Nothing, saves 0 or False.
''' </summary>
Public Class DrugSchedulesDAL
    ''' <summary>
    ''' The frequency schedules whose description contains _Filter, with their number of dose times.
    ''' </summary>
    Public Function GetScheduleList(ByVal _Filter As String) As DataTable
        ' The filter is upper-cased and wrapped in % on both sides, giving a contains match
        ' against the upper-cased description. TIMES counts each schedule's FREQDETL rows, and a
        ' null status reads as 'Y'.
        Return GetTable("SELECT FM_CODE, FMC_DESC, NVL(FMC_STATUS,'Y') FMC_STATUS, (SELECT COUNT(*) FROM FREQDETL WHERE FREQDETL.FM_CODE = FREQMAST.FM_CODE) TIMES " &
                        "FROM FREQMAST WHERE UPPER(FMC_DESC) LIKE '%' || ? || '%' ORDER BY FMC_DESC", If(_Filter, "").ToUpper())
    End Function

    ''' <summary>
    ''' The active dosages whose alias contains _Filter, as DrugDAL.GetDosageFrequencyList gives them.
    ''' </summary>
    Public Function GetDosageList(ByVal _Filter As String) As DataTable
        Return New DrugDAL().GetDosageFrequencyList(If(_Filter, ""))
    End Function

    ''' <summary>
    ''' Saves a frequency schedule in one transaction: a new FREQMAST row under the next FM_CODE when
    ''' ScheduleCode is 0, else its description and status; its dose times replace the FREQDETL
    ''' rows. Returns the FM_CODE (set back on the DTO), 0 after rollback and logging.
    ''' </summary>
    Public Function SaveSchedule(ByVal _DrugSchedulesDto As DrugSchedulesDto) As Double
        Dim oAppSetting As New AppSettings
        Dim sqlConn As New OleDbConnection
        Dim sqlCommand As New OleDbCommand
        Dim dbTrans As OleDbTransaction = Nothing
        Try
            sqlConn.ConnectionString = oAppSetting.GetConnectionString
            sqlConn.Open()
            sqlCommand.Connection = sqlConn
            ' The master row and its dose times are written under one transaction, so a failure
            ' part way through changes neither.
            dbTrans = sqlConn.BeginTransaction()
            sqlCommand.Transaction = dbTrans
            With _DrugSchedulesDto
                ' Any code at or below 0 is treated as a new schedule, not only 0.
                If .ScheduleCode <= 0 Then
                    ' The next code is the numeric maximum plus one, read inside the transaction.
                    ' With codes '9' and '10', a text maximum would be '9' and give 10 again,
                    ' while TO_NUMBER gives 11; on an empty table NVL makes the first code 1.
                    sqlCommand.CommandText = "SELECT NVL(MAX(TO_NUMBER(FM_CODE)),0)+1 FROM FREQMAST"
                    .ScheduleCode = CDbl(sqlCommand.ExecuteScalar())
                    ' The INSERT lists its columns in the same order as the UPDATE's placeholders
                    ' (description, status, user, code), so the one set of parameters added below
                    ' serves both.
                    sqlCommand.CommandText = "INSERT INTO FREQMAST (FMC_DESC, FMC_STATUS, US_CODE, FMD_EDDATE, FM_CODE) VALUES (?, ?, ?, SYSDATE, ?)"
                Else
                    sqlCommand.CommandText = "UPDATE FREQMAST SET FMC_DESC = ?, FMC_STATUS = ?, US_CODE = ?, FMD_EDDATE = SYSDATE WHERE FM_CODE = ?"
                End If
                sqlCommand.Parameters.AddWithValue("?", If(.ScheduleDesc, ""))
                sqlCommand.Parameters.AddWithValue("?", If(.Status, "Y"))
                ' The user code comes from the DTO, else from the session's UserCode, else it is
                ' an empty string.
                sqlCommand.Parameters.AddWithValue("?", If(.UserCode, If(HttpContext.Current.Session("UserCode"), "")))
                sqlCommand.Parameters.AddWithValue("?", .ScheduleCode)
                sqlCommand.ExecuteNonQuery()
                ' The parameters are cleared before the command is reused; positional parameters
                ' left over would be bound to the next statement's placeholders.
                sqlCommand.Parameters.Clear()
                ' Dose times are replaced wholesale: all old rows are deleted, then one row is
                ' inserted per entry in ScheduleTimes. An empty list leaves the schedule with no
                ' times, and a Nothing list makes For Each throw, which rolls back the whole save.
                sqlCommand.CommandText = "DELETE FROM FREQDETL WHERE FM_CODE = ?"
                sqlCommand.Parameters.AddWithValue("?", .ScheduleCode)
                sqlCommand.ExecuteNonQuery()
                For Each oTime As IPFreqDetl In .ScheduleTimes
                    sqlCommand.Parameters.Clear()
                    sqlCommand.CommandText = "INSERT INTO FREQDETL (FM_CODE, FMN_TIME, FMC_DESC) VALUES (?, ?, ?)"
                    sqlCommand.Parameters.AddWithValue("?", .ScheduleCode)
                    sqlCommand.Parameters.AddWithValue("?", oTime.FMNTime)
                    sqlCommand.Parameters.AddWithValue("?", If(oTime.FMCDesc, ""))
                    sqlCommand.ExecuteNonQuery()
                Next
                dbTrans.Commit()
                Return .ScheduleCode
            End With
        Catch ex As Exception
            ' dbTrans stays Nothing when opening the connection or starting the transaction fails,
            ' so in that case there is nothing to roll back.
            If dbTrans IsNot Nothing Then dbTrans.Rollback()
            oAppSetting.SaveTextToFile("Method : " + Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return 0
        Finally
            sqlCommand.Dispose()
            sqlConn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' One frequency schedule (FM_CODE _Filter) with its dose times, one row per time in order.
    ''' </summary>
    Public Function LoadSchedule(ByVal _Filter As String) As DataTable
        ' The (+) outer join keeps a schedule with no times as a single row with null time
        ' columns. Rows are sorted on the 24-hour HH24MI text, because sorting the displayed
        ' 'hh:mi AM' text would put 01:00 PM before 11:00 AM.
        Return GetTable("SELECT FREQMAST.FM_CODE, FREQMAST.FMC_DESC SCHEDULEDESC, NVL(FREQMAST.FMC_STATUS,'Y') FMC_STATUS, FREQDETL.FMC_DESC, " &
                        "TO_CHAR(FREQDETL.FMN_TIME,'hh:mi AM') FMN_TIME FROM FREQMAST, FREQDETL WHERE FREQMAST.FM_CODE = FREQDETL.FM_CODE(+) AND FREQMAST.FM_CODE = ? " &
                        "ORDER BY TO_CHAR(FREQDETL.FMN_TIME,'HH24MI')", If(_Filter, ""))
    End Function

    ''' <summary>
    ''' Removes frequency schedule _Filter (FM_CODE) and its dose times in one transaction.
    ''' </summary>
    Public Function DeleteSchedule(ByVal _Filter As String) As Boolean
        ' Detail rows are deleted before the master row, and both statements are bound to the same
        ' key; Execute rolls both back if either one fails.
        Return Execute(New String() {"DELETE FROM FREQDETL WHERE FM_CODE = ?", "DELETE FROM FREQMAST WHERE FM_CODE = ?"}, If(_Filter, ""))
    End Function

    ''' <summary>
    ''' The doctor's patients still admitted (only IpNo when given), with bed and ward and the number
    ''' of their medicines still scheduled.
    ''' </summary>
    Public Function GetSchedulingList(ByVal doCode As String, ByVal IpNo As String) As DataTable
        ' BED and NURSTATION are outer-joined so an admission without a bed still appears.
        ' IPD_DISC IS NULL keeps only patients not yet discharged, and SCHEDULED counts the
        ' schedules whose PDC_COMPLETED is unset.
        Dim sSql As String = "SELECT IPADMISS.IP_NO, IPADMISS.PT_NO, INITCAP(IPADMISS.PTC_PTNAME) PTC_PTNAME, IPADMISS.IPD_DATE, BED.BDC_NO, NURSTATION.NSC_DESC, " &
                             "(SELECT COUNT(*) FROM PATDRUGSCHMAST WHERE PATDRUGSCHMAST.IP_NO = IPADMISS.IP_NO AND PATDRUGSCHMAST.PDC_COMPLETED IS NULL) SCHEDULED " &
                             "FROM IPADMISS, BED, NURSTATION WHERE IPADMISS.BD_CODE = BED.BD_CODE(+) AND BED.NS_CODE = NURSTATION.NS_CODE(+) " &
                             "AND IPADMISS.IPD_DISC IS NULL AND IPADMISS.DO_CODE = ? "
        ' Parameters are positional: the doctor code binds the first placeholder, and in the
        ' second form IpNo binds the appended one.
        If String.IsNullOrEmpty(IpNo) Then Return GetTable(sSql & "ORDER BY IPADMISS.IPD_DATE DESC", If(doCode, ""))
        Return GetTable(sSql & "AND IPADMISS.IP_NO = ? ORDER BY IPADMISS.IPD_DATE DESC", If(doCode, ""), IpNo)
    End Function

    ''' <summary>
    ''' The admission's active prescribed medicines, as IPPrescriptionDAL.LoadPrescription loads them.
    ''' </summary>
    Public Function GetPrescribedMedicines(ByVal _DrugSchedulesDto As STA_ScheduleDto) As DataTable
        Return New IPPrescriptionDAL().LoadPrescription(_DrugSchedulesDto.OpnKey, If(_DrugSchedulesDto.IpNo, ""), ActiveMedOnly:="Y")
    End Function

    ''' <summary>
    ''' Schedules one medicine of admission ipNo in one transaction: a PATDRUGSCHMAST row under the
    ''' admission's next PDC_SLNO (set back on the DTO), a PatDrugSchDetl row per dose time of its
    ''' frequency (FREQDETL; the start time alone when it has none) and a PATDRUGIVEN dose for each of
    ''' those times from _StartDate at _StartTime for _NoOfDays days. _NurSlno, the scheduling nurse,
    ''' is stored on the schedule. False after rollback and logging.
    ''' </summary>
    Public Function SaveDrugSchedule(ByVal _DrugSchedulesDto As STA_ScheduleDto, ByVal ipNo As String, ByVal _StartDate As Date, ByVal _NoOfDays As Double, ByVal _StartTime As String, ByVal _NurSlno As String) As Boolean
        Dim oAppSetting As New AppSettings
        Dim sqlConn As New OleDbConnection
        Dim sqlCommand As New OleDbCommand
        Dim dbTrans As OleDbTransaction = Nothing
        Try
            Dim tStart As DateTime
            ' The start instant is the start date plus the time text, parsed in the invariant
            ' culture, for example "08:30" or "8:30 PM". If the text does not parse, _StartDate is
            ' used with its own time part.
            If Not DateTime.TryParse(_StartDate.ToString("yyyy-MM-dd", System.Globalization.CultureInfo.InvariantCulture) & " " & _StartTime, System.Globalization.CultureInfo.InvariantCulture, System.Globalization.DateTimeStyles.None, tStart) Then tStart = _StartDate
            ' tEnd is exclusive and can fall in the middle of a day: 1.5 days from 10:00 ends 36
            ' hours later, at 22:00.
            Dim tEnd As DateTime = tStart.AddDays(_NoOfDays)
            sqlConn.ConnectionString = oAppSetting.GetConnectionString
            sqlConn.Open()
            sqlCommand.Connection = sqlConn
            dbTrans = sqlConn.BeginTransaction()
            sqlCommand.Transaction = dbTrans
            With _DrugSchedulesDto
                If Not String.IsNullOrEmpty(ipNo) Then .IpNo = ipNo
                Dim lstTimes As New List(Of TimeSpan)
                ' Only the time of day of each frequency time is kept, and null times are skipped.
                sqlCommand.CommandText = "SELECT FMN_TIME FROM FREQDETL WHERE FM_CODE = ?"
                sqlCommand.Parameters.AddWithValue("?", If(.FreqCode, ""))
                Using dr As OleDbDataReader = sqlCommand.ExecuteReader()
                    While dr.Read()
                        If Not dr.IsDBNull(0) Then lstTimes.Add(CDate(dr.GetValue(0)).TimeOfDay)
                    End While
                End Using
                ' A frequency with no dose times, or an unknown code, gives one daily dose at the
                ' start time.
                If lstTimes.Count = 0 Then lstTimes.Add(tStart.TimeOfDay)
                lstTimes.Sort()
                Dim lstDoses As New List(Of DateTime)
                ' Days run from 0 through Ceiling(_NoOfDays) inclusive, so a window that starts
                ' late in a day and spills into the next is fully covered; the test below keeps
                ' only doses in [tStart, tEnd). For example, with start 10:00, times 08:00 and
                ' 20:00 and 2 days: day 0 keeps 20:00, day 1 keeps both, and day 2 keeps 08:00
                ' (before the 10:00 end) but drops 20:00, giving 4 doses.
                For d As Integer = 0 To CInt(Math.Ceiling(_NoOfDays))
                    For Each tTime As TimeSpan In lstTimes
                        Dim tDose As DateTime = tStart.Date.AddDays(d).Add(tTime)
                        If tDose >= tStart AndAlso tDose < tEnd Then lstDoses.Add(tDose)
                    Next
                Next
                ' With 0 days, tEnd equals tStart and the half-open window is empty, so a single
                ' dose at the start is recorded instead.
                If lstDoses.Count = 0 Then lstDoses.Add(tStart)

                sqlCommand.Parameters.Clear()
                ' The schedule serial is the admission's numeric maximum plus one, taken inside
                ' the transaction. It is stored on the DTO right away, so the DTO keeps it even if
                ' a later insert rolls back.
                sqlCommand.CommandText = "SELECT NVL(MAX(TO_NUMBER(PDC_SLNO)),0)+1 FROM PATDRUGSCHMAST WHERE IP_NO = ?"
                sqlCommand.Parameters.AddWithValue("?", .IpNo)
                .PdcSlno = CStr(sqlCommand.ExecuteScalar())
                Dim mhCode As Object = If(.MultiHospitalCode, HttpContext.Current.Session("HoCode"))
                Dim userCode As Object = If(.UserCode, HttpContext.Current.Session("UserCode"))

                sqlCommand.Parameters.Clear()
                sqlCommand.CommandText = "INSERT INTO PATDRUGSCHMAST (IP_NO, PDC_SLNO, PDD_DATE, IT_CODE, FM_CODE, PDN_DOSAGE, PDN_QTY, PDN_DAYS, OTHER_DESC, DO_CODE, PDC_MHCODE, " &
                                         "PDC_PERIODTYPE, US_CODE, MR_CODE, DS_CODE, EMN_CODE, PDN_OPNKEY, PDC_NURSLNO) VALUES (?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?)"
                ' Values are listed in the INSERT's column order. An external medicine (ExtMedCode
                ' not 0) stores an empty IT_CODE and puts its code in EMN_CODE; otherwise EMN_CODE
                ' is null. PDN_QTY is the dose times the dose count (2 per dose over 4 doses gives
                ' 8), and PDN_DAYS is the day count rounded up (1.5 becomes 2).
                For Each oValue As Object In New Object() {.IpNo, .PdcSlno, tStart, If(.ExtMedCode = 0, .ItemCode, ""), .FreqCode, .Dose, .Dose * lstDoses.Count,
                                                           Math.Ceiling(_NoOfDays), .DosageDesc, .DoCode, mhCode, .PeriodType, userCode, .RouteCode, .DsCode,
                                                           If(.ExtMedCode = 0, CObj(DBNull.Value), .ExtMedCode), .OpnKey, If(_NurSlno, "")}
                    ' If() replaces only Nothing, so the DBNull.Value set for EMN_CODE passes
                    ' through as a database null.
                    sqlCommand.Parameters.AddWithValue("?", If(oValue, ""))
                Next
                sqlCommand.ExecuteNonQuery()

                ' One detail row is written per frequency time, each stored as the start date plus
                ' that time, with IMN_SLNO fixed at 1.
                For Each tTime As TimeSpan In lstTimes
                    sqlCommand.Parameters.Clear()
                    sqlCommand.CommandText = "INSERT INTO PatDrugSchDetl (IP_NO, PDC_SLNO, FM_CODE, FMN_TIME, PDN_DOSAGE, IMN_SLNO) VALUES (?, ?, ?, ?, ?, 1)"
                    sqlCommand.Parameters.AddWithValue("?", .IpNo)
                    sqlCommand.Parameters.AddWithValue("?", .PdcSlno)
                    sqlCommand.Parameters.AddWithValue("?", If(.FreqCode, ""))
                    sqlCommand.Parameters.AddWithValue("?", tStart.Date.Add(tTime))
                    sqlCommand.Parameters.AddWithValue("?", .Dose)
                    sqlCommand.ExecuteNonQuery()
                Next

                ' One PATDRUGIVEN row is written per generated dose. The once-only, SOS and
                ' schedule-from flags are fixed at 'N', and PTC_EXTERNALMED is 'Y' only for an
                ' external medicine. PTC_GIVEN is left unset, and GetSchedules reads a null value
                ' as 'N'.
                For Each tDose As DateTime In lstDoses
                    sqlCommand.Parameters.Clear()
                    sqlCommand.CommandText = "INSERT INTO PatDruGiven (IP_NO, PDC_SLNO, PTD_DATE, PDN_DOSAGE, IT_CODE, DO_CODE, PTC_EXTERNALMED, PTC_ONCEONLY, PDC_SOS, PDC_DOSAGE, MR_CODE, " &
                                             "PGC_MHCODE, EMN_CODE, PTC_SCHEDULEFROM) VALUES (?, ?, ?, ?, ?, ?, ?, 'N', 'N', ?, ?, ?, ?, 'N')"
                    sqlCommand.Parameters.AddWithValue("?", .IpNo)
                    sqlCommand.Parameters.AddWithValue("?", .PdcSlno)
                    sqlCommand.Parameters.AddWithValue("?", tDose)
                    sqlCommand.Parameters.AddWithValue("?", .Dose)
                    sqlCommand.Parameters.AddWithValue("?", If(.ExtMedCode = 0, If(.ItemCode, ""), ""))
                    sqlCommand.Parameters.AddWithValue("?", If(.DoCode, ""))
                    sqlCommand.Parameters.AddWithValue("?", If(.ExtMedCode = 0, "N", "Y"))
                    sqlCommand.Parameters.AddWithValue("?", If(.DosageDesc, ""))
                    sqlCommand.Parameters.AddWithValue("?", If(.RouteCode, ""))
                    sqlCommand.Parameters.AddWithValue("?", If(mhCode, ""))
                    sqlCommand.Parameters.AddWithValue("?", If(.ExtMedCode = 0, CObj(DBNull.Value), .ExtMedCode))
                    sqlCommand.ExecuteNonQuery()
                Next
            End With
            dbTrans.Commit()
            Return True
        Catch ex As Exception
            ' Rolls back the master, detail and dose rows together.
            If dbTrans IsNot Nothing Then dbTrans.Rollback()
            oAppSetting.SaveTextToFile("Method : " + Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            sqlCommand.Dispose()
            sqlConn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Removes a medicine's schedule (IpNo, PdcSlno) as DrugDAL.DeleteDrugPrescription does: only
    ''' when none of its doses has been given.
    ''' </summary>
    Public Function DelDrugSchedule(ByVal _DrugSchedulesDto As STA_ScheduleDto) As Boolean
        With _DrugSchedulesDto
            ' An external medicine is identified by its ExtMedCode as text, with the last flag
            ' 'Y'; any other medicine is identified by ItemCode, with 'N'.
            If .ExtMedCode <> 0 Then Return New DrugDAL().DeleteDrugPrescription(.IpNo, CStr(.ExtMedCode), .PdcSlno, "", "Y")
            Return New DrugDAL().DeleteDrugPrescription(.IpNo, .ItemCode, .PdcSlno, "", "N")
        End With
    End Function

    ''' <summary>
    ''' The scheduled doses of the admission (only schedule PdcSlno when given), with the medicine and
    ''' whether and by whom each was given, in time order.
    ''' </summary>
    Public Function GetSchedules(ByVal _DrugSchedulesDto As STA_ScheduleDto) As DataTable
        ' Both medicine tables are outer-joined, so each dose shows the item description, or the
        ' external medicine's description when there is none. An unset PTC_GIVEN reads as 'N'.
        Dim sSql As String = "SELECT PATDRUGIVEN.PDC_SLNO, PATDRUGIVEN.PTD_DATE, PATDRUGIVEN.PDN_DOSAGE, PATDRUGIVEN.PDC_DOSAGE, PATDRUGIVEN.IT_CODE, PATDRUGIVEN.EMN_CODE, " &
                             "NVL(MEDDESC.ITC_DESC, EXTMEDICINE.EMC_MED_DESC) ITC_DESC, NVL(PATDRUGIVEN.PTC_GIVEN,'N') PTC_GIVEN, PATDRUGIVEN.PTC_GIVENBY " &
                             "FROM PATDRUGIVEN, MEDDESC, EXTMEDICINE WHERE PATDRUGIVEN.IT_CODE = MEDDESC.IT_CODE(+) AND PATDRUGIVEN.EMN_CODE = EXTMEDICINE.EMN_CODE(+) " &
                             "AND PATDRUGIVEN.IP_NO = ? "
        With _DrugSchedulesDto
            ' Without PdcSlno every schedule of the admission is listed; with it, the second
            ' positional parameter restricts the list to that schedule.
            If String.IsNullOrEmpty(.PdcSlno) Then Return GetTable(sSql & "ORDER BY PATDRUGIVEN.PTD_DATE", If(.IpNo, ""))
            Return GetTable(sSql & "AND PATDRUGIVEN.PDC_SLNO = ? ORDER BY PATDRUGIVEN.PTD_DATE", If(.IpNo, ""), .PdcSlno)
        End With
    End Function

    ''' <summary>
    ''' Shared read helper: it opens a connection per call, binds the values in order to the ?
    ''' placeholders of sSql and loads every row into a DataTable. On failure it logs and returns
    ''' Nothing, which callers pass on unchanged, so Nothing marks an error while an empty table
    ''' means no rows.
    ''' </summary>
    Private Function GetTable(ByVal sSql As String, ByVal ParamArray values() As Object) As DataTable
        Dim oAppSettings As New AppSettings
        Dim sqlConn As New OleDbConnection
        Dim sqlCMD As New OleDbCommand
        Dim oDataTable As New DataTable
        Try
            sqlConn.ConnectionString = oAppSettings.GetConnectionString()
            sqlConn.Open()
            sqlCMD.Connection = sqlConn
            sqlCMD.CommandText = sSql
            For Each oValue As Object In values
                sqlCMD.Parameters.AddWithValue("?", oValue)
            Next
            Using oreader As OleDbDataReader = sqlCMD.ExecuteReader()
                oDataTable.Load(oreader)
            End Using
            Return oDataTable
        Catch ex As Exception
            oAppSettings.SaveTextToFile("Method : " + Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            sqlCMD.Dispose()
            sqlConn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Runs each statement in order with sKey as its only parameter, all under a single
    ''' transaction. It returns True after commit, or False after rollback and logging if any
    ''' statement fails.
    ''' </summary>
    Private Function Execute(ByVal sStatements() As String, ByVal sKey As String) As Boolean
        Dim oAppSetting As New AppSettings
        Dim sqlConn As New OleDbConnection
        Dim sqlCommand As New OleDbCommand
        Dim dbTrans As OleDbTransaction = Nothing
        Try
            sqlConn.ConnectionString = oAppSetting.GetConnectionString
            sqlConn.Open()
            sqlCommand.Connection = sqlConn
            dbTrans = sqlConn.BeginTransaction()
            sqlCommand.Transaction = dbTrans
            For Each sSql As String In sStatements
                ' Cleared each time so that every statement gets exactly the one key parameter.
                sqlCommand.Parameters.Clear()
                sqlCommand.CommandText = sSql
                sqlCommand.Parameters.AddWithValue("?", sKey)
                sqlCommand.ExecuteNonQuery()
            Next
            dbTrans.Commit()
            Return True
        Catch ex As Exception
            If dbTrans IsNot Nothing Then dbTrans.Rollback()
            oAppSetting.SaveTextToFile("Method : " + Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            sqlCommand.Dispose()
            sqlConn.Dispose()
        End Try
    End Function
End Class
