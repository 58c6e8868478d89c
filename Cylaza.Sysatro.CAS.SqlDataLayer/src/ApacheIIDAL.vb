' Reads and writes a patient's APACHE II score rows through OLE DB, and fetches the lab results
' and vital signs that feed those scores. Each public method builds its own connection from a new
' AppSettings, runs positional-parameter SQL, and disposes the command and connection in Finally,
' so no connection state is shared between calls. Every bound value first passes through DbValue.
' Writes run inside a transaction that is committed on success and rolled back on error. Any
' failure is logged and handed back to the caller as Nothing or False rather than thrown.
Imports System.Data.OleDb
Imports Cylaza.Sysatro.CAS.Core

''' <summary>
''' Holds no fields, so one instance can serve any number of calls; each method creates its own
''' settings object, command and connection.
''' </summary>
Public Class ApacheIIDAL
    ''' <summary>
    ''' Maps Nothing to DBNull.Value so the provider sends SQL NULL. Any other value is converted
    ''' with CStr, so numbers are bound as text; for example, an ApaKey of 42 is sent as "42".
    ''' </summary>
    Private Shared Function DbValue(ByVal value As Object) As Object
        If value Is Nothing Then Return DBNull.Value
        Return CStr(value)
    End Function

    ''' <summary>
    ''' Returns every APACHE_II row for the DTO's PtNo, with columns renamed to the aliases below.
    ''' Only PtNo is read from the DTO. The result is an empty table when the patient has no rows,
    ''' and Nothing when any step fails.
    ''' </summary>
    Public Function GetPatientApacheScore(ByVal _ApacheDto As ApacheIIDto) As DataTable
        Dim _AppSetting As New AppSettings
        Dim newcmd As New OleDbCommand
        Dim newcon As New OleDbConnection
        Dim Sqlstr As String = ""
        Dim DtData As New DataTable
        Try
            ' The schema prefix comes from settings and is pasted into the SQL text, because
            ' identifiers cannot be bound as parameters.
            Dim StrUser As String = _AppSetting.GetClinicalUser
            newcon.ConnectionString = _AppSetting.GetConnectionString
            newcon.Open()
            ' These aliases become the DataTable column names that callers see, so renaming one
            ' changes the name every consumer must index by.
            Sqlstr = " SELECT APACHE_II.APA_KEY  as                           ApaKey,"
            Sqlstr = Sqlstr & "       APACHE_II.PT_NO as                        PtNo,"
            Sqlstr = Sqlstr & "       APACHE_II.VSC_SLNO as                     VscSlno,"
            Sqlstr = Sqlstr & "       APACHE_II.DO_CODE as                      DoCode ,"
            Sqlstr = Sqlstr & "       APACHE_II.APA_DATE as                     ApaDate,"
            Sqlstr = Sqlstr & "       APACHE_II.TEMPERATURE as                  Temprature,"
            Sqlstr = Sqlstr & "       APACHE_II.MEAN as                         Mean ,"
            Sqlstr = Sqlstr & "       APACHE_II.HEART_RATE as                   HeartRate,"
            Sqlstr = Sqlstr & "       APACHE_II.RESPIRATORY_RATE as             RespitoryRate,"
            Sqlstr = Sqlstr & "       APACHE_II.FIO2 as                         Fio2,"
            Sqlstr = Sqlstr & "       APACHE_II.FIO2_PAO2 as                    Fio2PaO2,"
            Sqlstr = Sqlstr & "       APACHE_II.ABGS as                         Abgs,"
            Sqlstr = Sqlstr & "       APACHE_II.ARTERIAL_PH as                  ArtrtialPh,"
            Sqlstr = Sqlstr & "       APACHE_II.SERUM_SODIUM as                 SerumSodium,"
            Sqlstr = Sqlstr & "       APACHE_II.SERUM_POTTASIUM as              SerumPottasium,"
            Sqlstr = Sqlstr & "       APACHE_II.SERUM_CREAT_WITH as             SerumCreatWith,"
            Sqlstr = Sqlstr & "       APACHE_II.SERUM_CREAT_WITHOUT as          SerumCreateWithout,"
            Sqlstr = Sqlstr & "       APACHE_II.HAEMATOCRIT as                  Haematocrit,"
            Sqlstr = Sqlstr & "       APACHE_II.WBC as                          Wbc,"
            Sqlstr = Sqlstr & "       APACHE_II.GLASGOW as                      Glasgow,"
            Sqlstr = Sqlstr & "       APACHE_II.AGE as                          Age,"
            Sqlstr = Sqlstr & "       APACHE_II.CHRONIC_ORGAN as                ChronicOrgan,"
            Sqlstr = Sqlstr & "       APACHE_II.APACHE_SCORE as                 ApacheScore,"
            Sqlstr = Sqlstr & "       APACHE_II.DEATH_RATE as                   DeathRate,"
            Sqlstr = Sqlstr & "       APACHE_II.RM_SLNO as                      RmSlno,"
            Sqlstr = Sqlstr & "       APACHE_II.BD_CODE as                      BdCode,"
            Sqlstr = Sqlstr & "       APACHE_II.APC_MHCODE as                   MhCode"
            Sqlstr = Sqlstr & "  FROM " & StrUser & " APACHE_II "
            ' OLE DB binds ? markers by position, not by name, so the single parameter added below
            ' fills this marker. The "?" passed to AddWithValue is only a label.
            Sqlstr = Sqlstr & "  WHERE APACHE_II.PT_NO=? "
            newcmd.Connection = newcon
            newcmd.CommandText = Sqlstr
            newcmd.Parameters.AddWithValue("?", DbValue(_ApacheDto.PtNo))
            ' Load copies all rows into the table before the Using block closes the reader, so the
            ' table stays usable after Finally disposes the connection.
            Using MyReader As OleDb.OleDbDataReader = newcmd.ExecuteReader()
                DtData.Load(MyReader)
            End Using
            Return DtData
        Catch ex As Exception
            ' Logs the class and method names, the exception message and the current web request's
            ' raw URL, then swallows the exception.
            _AppSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Nothing, not an empty table, is the failure signal, so callers must tell the two
            ' cases apart.
            Return Nothing
        Finally
            ' Runs on every path, including after the Return inside Try, so the connection is
            ' released whether the query succeeds or fails.
            newcmd.Dispose()
            newcon.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Adds one APACHE_II row with a newly computed key and the server's current time as APA_DATE.
    ''' It writes the new key back into the DTO's ApaKey, then returns True after commit or False
    ''' after rollback.
    ''' </summary>
    Public Function InsertPatientApacheScore(ByVal _ApacheDto As ApacheIIDto) As Boolean
        Dim newcmd As New OleDbCommand
        Dim newcon As New OleDbConnection
        Dim _AppSetting As New AppSettings
        Dim transaction As OleDb.OleDbTransaction
        Try
            Dim StrUser As String = _AppSetting.GetClinicalUser
            newcon.ConnectionString = _AppSetting.GetConnectionString
            newcon.Open()
            newcmd.Connection = newcon
            ' The lock, the key lookup and the insert all run on this one command inside this
            ' transaction, so the lock lasts until Commit or Rollback.
            transaction = newcon.BeginTransaction()
            newcmd.Transaction = transaction
            ' The table lock is held until commit or rollback, so concurrent inserts take turns
            ' and each one reads the maximum key only after the previous insert is stored.
            newcmd.CommandText = "LOCK TABLE " & StrUser & "APACHE_II IN EXCLUSIVE MODE"
            newcmd.ExecuteNonQuery()

            ' NVL covers an empty table: MAX gives NULL, NULL+1 stays NULL, and the query returns
            ' '1'. When the highest stored key is 41, it returns 42.
            Dim Sqlstr As String = "SELECT NVL(MAX(APA_KEY)+1,'1') FROM " & StrUser & "APACHE_II"
            newcmd.CommandText = Sqlstr
            ' ExecuteScalar returns an Object, which is stored on the DTO so the caller can read
            ' the new key afterwards. The key is set even if the insert below fails and is rolled
            ' back.
            _ApacheDto.ApaKey = newcmd.ExecuteScalar
            ' The column order here must match both the VALUES markers and the order of the
            ' AddWithValue calls below, because binding is positional.
            Sqlstr = " INSERT INTO " & StrUser & "APACHE_II (APA_KEY, "
            Sqlstr = Sqlstr & "                       PT_NO, "
            Sqlstr = Sqlstr & "                       VSC_SLNO, "
            Sqlstr = Sqlstr & "                       DO_CODE, "
            Sqlstr = Sqlstr & "                       APA_DATE, "
            Sqlstr = Sqlstr & "                       TEMPERATURE, "
            Sqlstr = Sqlstr & "                       MEAN, "
            Sqlstr = Sqlstr & "                       HEART_RATE, "
            Sqlstr = Sqlstr & "                       RESPIRATORY_RATE, "
            Sqlstr = Sqlstr & "                       FIO2, "
            Sqlstr = Sqlstr & "                       FIO2_PAO2, "
            Sqlstr = Sqlstr & "                       ABGS, "
            Sqlstr = Sqlstr & "                       ARTERIAL_PH, "
            Sqlstr = Sqlstr & "                       SERUM_SODIUM, "
            Sqlstr = Sqlstr & "                       SERUM_POTTASIUM, "
            Sqlstr = Sqlstr & "                       SERUM_CREAT_WITH, "
            Sqlstr = Sqlstr & "                       SERUM_CREAT_WITHOUT, "
            Sqlstr = Sqlstr & "                       HAEMATOCRIT, "
            Sqlstr = Sqlstr & "                       WBC, "
            Sqlstr = Sqlstr & "                       GLASGOW, "
            Sqlstr = Sqlstr & "                       AGE, "
            Sqlstr = Sqlstr & "                       CHRONIC_ORGAN, "
            Sqlstr = Sqlstr & "                       APACHE_SCORE, "
            Sqlstr = Sqlstr & "                       DEATH_RATE, "
            Sqlstr = Sqlstr & "                       RM_SLNO, "
            Sqlstr = Sqlstr & "                       BD_CODE, "
            Sqlstr = Sqlstr & "                       APC_MHCODE) "
            Sqlstr = Sqlstr & "     VALUES (?, "
            Sqlstr = Sqlstr & "             ?, "
            Sqlstr = Sqlstr & "             ?, "
            Sqlstr = Sqlstr & "             ?, "
            ' APA_DATE takes the database server's clock through sysdate rather than a bound
            ' value, so no parameter is added for this slot.
            Sqlstr = Sqlstr & "             sysdate,"
            Sqlstr = Sqlstr & "             ?, "
            Sqlstr = Sqlstr & "             ?, "
            Sqlstr = Sqlstr & "             ?, "
            Sqlstr = Sqlstr & "             ?, "
            Sqlstr = Sqlstr & "             ?, "
            Sqlstr = Sqlstr & "             ?, "
            Sqlstr = Sqlstr & "             ?, "
            Sqlstr = Sqlstr & "             ?, "
            Sqlstr = Sqlstr & "             ?, "
            Sqlstr = Sqlstr & "             ?, "
            Sqlstr = Sqlstr & "             ?, "
            Sqlstr = Sqlstr & "             ?, "
            Sqlstr = Sqlstr & "             ?, "
            Sqlstr = Sqlstr & "             ?, "
            Sqlstr = Sqlstr & "             ?, "
            Sqlstr = Sqlstr & "             ?, "
            Sqlstr = Sqlstr & "             ?, "
            Sqlstr = Sqlstr & "             ?, "
            Sqlstr = Sqlstr & "             ?, "
            Sqlstr = Sqlstr & "             ?, "
            Sqlstr = Sqlstr & "             ?, "
            Sqlstr = Sqlstr & "             ?) "
            newcmd.CommandText = Sqlstr
            ' Parameters follow the column list without APA_DATE. Inserting, removing or
            ' reordering one call shifts every later value into the wrong column.
            newcmd.Parameters.AddWithValue("?", DbValue(_ApacheDto.ApaKey))
            newcmd.Parameters.AddWithValue("?", DbValue(_ApacheDto.PtNo))
            newcmd.Parameters.AddWithValue("?", DbValue(_ApacheDto.VscSlno))
            newcmd.Parameters.AddWithValue("?", DbValue(_ApacheDto.DoCode))
            newcmd.Parameters.AddWithValue("?", DbValue(_ApacheDto.Temprature))
            newcmd.Parameters.AddWithValue("?", DbValue(_ApacheDto.Mean))
            newcmd.Parameters.AddWithValue("?", DbValue(_ApacheDto.HeartRate))
            newcmd.Parameters.AddWithValue("?", DbValue(_ApacheDto.RespitoryRate))
            newcmd.Parameters.AddWithValue("?", DbValue(_ApacheDto.Fio2))
            newcmd.Parameters.AddWithValue("?", DbValue(_ApacheDto.Fio2PaO2))
            newcmd.Parameters.AddWithValue("?", DbValue(_ApacheDto.Abgs))
            newcmd.Parameters.AddWithValue("?", DbValue(_ApacheDto.ArtrtialPh))
            newcmd.Parameters.AddWithValue("?", DbValue(_ApacheDto.SerumSodium))
            newcmd.Parameters.AddWithValue("?", DbValue(_ApacheDto.SerumPottasium))
            newcmd.Parameters.AddWithValue("?", DbValue(_ApacheDto.SerumCreatWith))
            newcmd.Parameters.AddWithValue("?", DbValue(_ApacheDto.SerumCreateWithout))
            newcmd.Parameters.AddWithValue("?", DbValue(_ApacheDto.Haematocrit))
            newcmd.Parameters.AddWithValue("?", DbValue(_ApacheDto.Wbc))
            newcmd.Parameters.AddWithValue("?", DbValue(_ApacheDto.Glasgow))
            newcmd.Parameters.AddWithValue("?", DbValue(_ApacheDto.Age))
            newcmd.Parameters.AddWithValue("?", DbValue(_ApacheDto.ChronicOrgan))
            newcmd.Parameters.AddWithValue("?", DbValue(_ApacheDto.ApacheScore))
            newcmd.Parameters.AddWithValue("?", DbValue(_ApacheDto.DeathRate))
            newcmd.Parameters.AddWithValue("?", DbValue(_ApacheDto.RmSlno))
            newcmd.Parameters.AddWithValue("?", DbValue(_ApacheDto.BdCode))
            ' MultiHospitalCode fills APC_MHCODE, the last column, which the read method returns
            ' under the alias MhCode.
            newcmd.Parameters.AddWithValue("?", DbValue(_ApacheDto.MultiHospitalCode))
            newcmd.ExecuteNonQuery()
            ' Committing makes the row visible and releases the table lock, letting the next
            ' waiting insert compute its key.
            transaction.Commit()

            Return True
        Catch ex As Exception
            _AppSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' The transaction is still Nothing if the failure came before BeginTransaction, for
            ' example when Open throws, so the check skips Rollback in that case. Rolling back
            ' also releases the table lock.
            If transaction IsNot Nothing Then transaction.Rollback()
            Return False
        Finally
            newcmd.Dispose()
            newcon.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Overwrites the measurement and score columns of the row matched by both PtNo and ApaKey.
    ''' VSC_SLNO, DO_CODE, APA_DATE, RM_SLNO, BD_CODE and APC_MHCODE are left as stored.
    ''' </summary>
    Public Function UpdatePatientApacheScore(ByVal _ApacheDto As ApacheIIDto) As Boolean
        Dim newcmd As New OleDbCommand
        Dim newcon As New OleDbConnection
        Dim _AppSetting As New AppSettings
        Dim transaction As OleDb.OleDbTransaction
        Try
            Dim StrUser As String = _AppSetting.GetClinicalUser
            newcon.ConnectionString = _AppSetting.GetConnectionString
            newcon.Open()
            newcmd.Connection = newcon
            ' Runs the single UPDATE in a transaction so the catch block can roll it back if the
            ' statement or the commit throws.
            transaction = newcon.BeginTransaction()
            newcmd.Transaction = transaction

            Dim Sqlstr = " UPDATE " & StrUser & "APACHE_II "
            Sqlstr = Sqlstr & "   SET TEMPERATURE = ?, "
            Sqlstr = Sqlstr & "       MEAN = ?, "
            Sqlstr = Sqlstr & "       HEART_RATE = ?, "
            Sqlstr = Sqlstr & "       RESPIRATORY_RATE = ?, "
            Sqlstr = Sqlstr & "       FIO2 = ?, "
            Sqlstr = Sqlstr & "       FIO2_PAO2 = ?, "
            Sqlstr = Sqlstr & "       ABGS = ?, "
            Sqlstr = Sqlstr & "       ARTERIAL_PH = ?, "
            Sqlstr = Sqlstr & "       SERUM_SODIUM = ?, "
            Sqlstr = Sqlstr & "       SERUM_POTTASIUM = ?, "
            Sqlstr = Sqlstr & "       SERUM_CREAT_WITH = ?, "
            Sqlstr = Sqlstr & "       SERUM_CREAT_WITHOUT = ?, "
            Sqlstr = Sqlstr & "       HAEMATOCRIT = ?, "
            Sqlstr = Sqlstr & "       WBC = ?, "
            Sqlstr = Sqlstr & "       GLASGOW = ?, "
            Sqlstr = Sqlstr & "       AGE = ?, "
            Sqlstr = Sqlstr & "       CHRONIC_ORGAN = ?, "
            Sqlstr = Sqlstr & "       APACHE_SCORE = ?, "
            Sqlstr = Sqlstr & "       DEATH_RATE = ?"
            ' Because the WHERE clause needs both PT_NO and APA_KEY, a key that belongs to a
            ' different patient matches no row.
            Sqlstr = Sqlstr & "       WHERE PT_NO=?"
            Sqlstr = Sqlstr & "       AND APA_KEY=?"
            newcmd.CommandText = Sqlstr
            ' Values are added in SET-list order, followed by the two WHERE keys, matching the
            ' marker order in the statement above.
            newcmd.Parameters.AddWithValue("?", DbValue(_ApacheDto.Temprature))
            newcmd.Parameters.AddWithValue("?", DbValue(_ApacheDto.Mean))
            newcmd.Parameters.AddWithValue("?", DbValue(_ApacheDto.HeartRate))
            newcmd.Parameters.AddWithValue("?", DbValue(_ApacheDto.RespitoryRate))
            newcmd.Parameters.AddWithValue("?", DbValue(_ApacheDto.Fio2))
            newcmd.Parameters.AddWithValue("?", DbValue(_ApacheDto.Fio2PaO2))
            newcmd.Parameters.AddWithValue("?", DbValue(_ApacheDto.Abgs))
            newcmd.Parameters.AddWithValue("?", DbValue(_ApacheDto.ArtrtialPh))
            newcmd.Parameters.AddWithValue("?", DbValue(_ApacheDto.SerumSodium))
            newcmd.Parameters.AddWithValue("?", DbValue(_ApacheDto.SerumPottasium))
            newcmd.Parameters.AddWithValue("?", DbValue(_ApacheDto.SerumCreatWith))
            newcmd.Parameters.AddWithValue("?", DbValue(_ApacheDto.SerumCreateWithout))
            newcmd.Parameters.AddWithValue("?", DbValue(_ApacheDto.Haematocrit))
            newcmd.Parameters.AddWithValue("?", DbValue(_ApacheDto.Wbc))
            newcmd.Parameters.AddWithValue("?", DbValue(_ApacheDto.Glasgow))
            newcmd.Parameters.AddWithValue("?", DbValue(_ApacheDto.Age))
            newcmd.Parameters.AddWithValue("?", DbValue(_ApacheDto.ChronicOrgan))
            newcmd.Parameters.AddWithValue("?", DbValue(_ApacheDto.ApacheScore))
            newcmd.Parameters.AddWithValue("?", DbValue(_ApacheDto.DeathRate))
            ' PtNo and ApaKey come last because their markers follow the SET list; swapping these
            ' two calls would compare each column against the other's value.
            newcmd.Parameters.AddWithValue("?", DbValue(_ApacheDto.PtNo))
            newcmd.Parameters.AddWithValue("?", DbValue(_ApacheDto.ApaKey))
            ' The affected-row count is not checked, so the method returns True even when no row
            ' matched.
            newcmd.ExecuteNonQuery()
            transaction.Commit()
            Return True
        Catch ex As Exception
            _AppSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            If transaction IsNot Nothing Then transaction.Rollback()
            Return False
        Finally
            newcmd.Dispose()
            newcon.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns a patient's lab result rows, newest collection time (BMD_COLL) first and ties
    ''' ordered by PD_CODE. The result is an empty table when there are none and Nothing on failure.
    ''' </summary>
    Public Function GetDtTestResult(ByVal _PtNo As String) As DataTable
        Dim _AppSetting As New AppSettings
        Dim newcmd As New OleDbCommand
        Dim newcon As New OleDbConnection
        Dim Sqlstr As String = ""
        Dim DtData As New DataTable
        Try
            Dim StrUser As String = _AppSetting.GetClinicalUser
            newcon.ConnectionString = _AppSetting.GetConnectionString
            newcon.Open()
            Sqlstr = " SELECT TESTRESULT.BMC_SLNO as ResultSlno, "
            Sqlstr = Sqlstr & "       TESTRESULT.PT_NO as PtNo, "
            Sqlstr = Sqlstr & "       TESTRESULT.PD_CODE as PdCode, "
            Sqlstr = Sqlstr & "       TESTRESULT.TSC_UNITS as UnitOfMes, "
            Sqlstr = Sqlstr & "       TESTRESULT.TSC_RESULT as ResultA, "
            Sqlstr = Sqlstr & "       TESTRESULT.TSN_RESULT as ResultB,"
            Sqlstr = Sqlstr & "        TESTRESULT.TSC_CHECKED as TSC_CHECKED,"
            Sqlstr = Sqlstr & "        TESTRESULT.TSC_pdcodesub as pdcodesub"
            ' TESTRESULT is named without the schema prefix that the APACHE_II statements use, so
            ' it resolves under the connection's own default schema.
            Sqlstr = Sqlstr & "  FROM TESTRESULT "
            Sqlstr = Sqlstr & " WHERE TESTRESULT.PT_NO=? "
            Sqlstr = Sqlstr & " ORDER BY TESTRESULT.BMD_COLL desc,PD_CODE"
            newcmd.Connection = newcon
            newcmd.CommandText = Sqlstr
            ' The patient number is passed in directly rather than through a DTO, and is bound to
            ' the single PT_NO marker.
            newcmd.Parameters.AddWithValue("?", DbValue(_PtNo))
            Using MyReader As OleDb.OleDbDataReader = newcmd.ExecuteReader()
                DtData.Load(MyReader)
            End Using
            Return DtData
        Catch ex As Exception
            _AppSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            newcmd.Dispose()
            newcon.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the active vital sign rows for an inpatient number, newest VTD_DATE first, so row 0
    ''' holds the latest reading. The result is an empty table when there are none and Nothing on
    ''' failure.
    ''' </summary>
    Public Function GetDtVitals(ByVal _IPNo As String) As DataTable
        Dim _AppSetting As New AppSettings
        Dim newcmd As New OleDbCommand
        Dim newcon As New OleDbConnection
        Dim Sqlstr As String = ""
        Dim DtData As New DataTable
        Try
            Dim StrUser As String = _AppSetting.GetClinicalUser
            newcon.ConnectionString = _AppSetting.GetConnectionString
            newcon.Open()
            ' IP_NO and VTD_DATE keep their column names while the other columns are aliased, so
            ' callers must index by these exact spellings.
            Sqlstr = " SELECT PATVITALSIGNS.IP_NO, "
            Sqlstr = Sqlstr & "       PATVITALSIGNS.VTD_DATE, "
            Sqlstr = Sqlstr & "       PATVITALSIGNS.VTN_SBP as SystBP, "
            Sqlstr = Sqlstr & "       PATVITALSIGNS.VTN_DBP as DiastBP, "
            Sqlstr = Sqlstr & "       PATVITALSIGNS.VTN_PULSE as HeartPulse, "
            Sqlstr = Sqlstr & "       PATVITALSIGNS.VTN_RESPIRATION as Respr, "
            Sqlstr = Sqlstr & "       PATVITALSIGNS.VTN_TEMPRATURE as tempertre, "
            Sqlstr = Sqlstr & "       PATVITALSIGNS.VTN_SPO2 as SPO2, "
            Sqlstr = Sqlstr & "       PATVITALSIGNS.VTN_PaO2 as PA02, "
            Sqlstr = Sqlstr & "       PATVITALSIGNS.VTN_FiO2 as FI02, "
            Sqlstr = Sqlstr & "       PATVITALSIGNS.VTN_GSCscore as GSC "
            Sqlstr = Sqlstr & "  FROM PATVITALSIGNS "
            Sqlstr = Sqlstr & "  WHERE PATVITALSIGNS.IP_NO=? "
            ' NVL treats a NULL cancel flag as 'N', so rows never flagged count as active. Only
            ' rows whose flag holds some other value are left out.
            Sqlstr = Sqlstr & "  AND nvl(PATVITALSIGNS.VTC_CANCEL,'N')='N'"
            Sqlstr = Sqlstr & "  ORDER BY PATVITALSIGNS.VTD_DATE DESC "
            newcmd.Connection = newcon
            newcmd.CommandText = Sqlstr
            ' The inpatient number fills the one IP_NO marker; the cancel filter and the ordering
            ' are literal SQL, so no further parameters are needed.
            newcmd.Parameters.AddWithValue("?", DbValue(_IPNo))
            Using MyReader As OleDb.OleDbDataReader = newcmd.ExecuteReader()
                DtData.Load(MyReader)
            End Using
            Return DtData
        Catch ex As Exception
            _AppSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            ' As in the other readers, disposal happens after the table is filled, so the returned
            ' DataTable does not depend on the open connection.
            newcmd.Dispose()
            newcon.Dispose()
        End Try
    End Function

End Class
