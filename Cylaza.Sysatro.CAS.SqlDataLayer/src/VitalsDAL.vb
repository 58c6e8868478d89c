' Reads and maintains vital-sign data on an Oracle database: patient readings from nurse
' assessments, outpatient consults and inpatient vital-sign rows, the normal and panic ranges in
' VITAL_NORMVALUE, and department vital layouts in DEPTVITALS. Most readers first call
' getAgeGroupandGenderbyPatientNo to map the patient's age in days and sex to an AG_CODE and
' gender. They then cross-join the readings with the matching VITAL_NORMVALUE row, or with the row
' having no AG_CODE and gender 'B'. Each method opens and disposes its own connection and binds
' most inputs through AddParam. Failures are logged; readers return Nothing or False, and the
' range writers roll back and rethrow.
Imports System.Data.OleDb
Imports Cylaza.Sysatro.CAS.Core
Imports System.Web
Imports System.Web.HttpContext
Imports System.IO
Imports System.Reflection
Imports System.Text.RegularExpressions

Public Class VitalsDAL

    ''' <summary>
    ''' Schema prefix for the clinical tables. Most methods reassign it from
    ''' AppSettings.GetClinicalUser before use and concatenate it directly in front of names such as
    ''' nurse_assessment or CLINICALPARAM, so it must already carry whatever separator the table
    ''' name needs. Because it is an instance field, every call made on the same VitalsDAL object
    ''' shares its value.
    ''' </summary>
    Dim sClinicalUser As String = ""

    ''' <summary>
    ''' Adds one parameter to any IDbCommand, so it serves both the OleDb commands and the
    ''' OracleClient command in GetNursesReport. OleDb binds each bare ? by position. Parameters
    ''' must therefore be added in the exact order their ? marks appear in the final SQL text, and
    ''' leftovers from an earlier statement on the same command must be cleared first.
    ''' </summary>
    Private Shared Sub AddParam(ByVal command As IDbCommand, ByVal name As String, ByVal value As Object)
        Dim parameter As IDbDataParameter = command.CreateParameter()
        parameter.ParameterName = name
        ' ADO.NET treats a parameter whose Value is Nothing as having no value at all, so Nothing
        ' is mapped to DBNull.Value and the database receives SQL NULL.
        If value Is Nothing Then
            parameter.Value = DBNull.Value
        Else
            parameter.Value = value
        End If
        command.Parameters.Add(parameter)
    End Sub

    ''' <summary>
    ''' Returns up to nRows of the patient's nurse-assessment readings, each row widened with the
    ''' normal and panic limits from one VITAL_NORMVALUE row. Todate, when set, caps the entry day.
    ''' Its default midnight literal is the zero-tick DateTime, so leaving it out adds no date
    ''' filter. A Nothing result means the query or the age-group lookup failed and was logged.
    ''' </summary>
    Public Function Retrieve(ByVal PatientNo As String, Optional ByVal nRows As Integer = 10, Optional ByVal Todate As Date = #12:00:00 AM#) As DataTable
        Dim appSettings As New AppSettings
        Dim dbConnection As New OleDb.OleDbConnection
        Dim dbCommand As New OleDb.OleDbCommand
        Dim dbDataReader As OleDb.OleDbDataReader
        Dim dataTable As New DataTable
        Dim _OldMethod As Boolean
        Dim DrAgegrouWisedata As DataTable
        Dim sql = ""
        DrAgegrouWisedata = New DataTable
        Try
            sClinicalUser = appSettings.GetClinicalUser()
            _OldMethod = appSettings.GetVitalsOldMethod()
            ' The age-group lookup runs on its own connection before this one opens. An empty
            ' table sends the query to the default range row below. A Nothing result makes the
            ' Rows.Count test throw, which lands in this method's Catch and becomes a Nothing
            ' return.
            DrAgegrouWisedata = getAgeGroupandGenderbyPatientNo(PatientNo, "OP")

            dbConnection.ConnectionString = appSettings.GetConnectionString
            dbConnection.Open()
            dbCommand.Connection = dbConnection


            ' The outer SELECT keeps every column of the readings subquery A and appends limit
            ' columns from B. This method asks for a smaller set than RetrieveByVisitDate: panic
            ' bounds only for temperature, pulse, respiration, blood pressure and SpO2, and norm
            ' bounds for APGAR and abdominal girth.
            sql = " Select A.*, "
            sql += " B.TEMP_PANIC_MIN,  "
            sql += " B.TEMP_PANIC_MAX, "
            sql += "  B.TEMP_NORM_MIN, "
            sql += " B.TEMP_NORM_MAX, "
            sql += "  B.PULSE_PANIC_MIN , B.PULSE_PANIC_MAX , B.PULSE_NORM_MIN , B.PULSE_NORM_MAX , "
            sql += "  B.RESP_PANIC_MIN , B.RESP_PANIC_MAX , B.RESP_NORM_MIN , B.RESP_NORM_MAX , "
            sql += "  B.DBP_PANIC_MIN , B.DBP_PANIC_MAX ,B.DBP_NORM_MIN , B.DBP_NORM_MAX , "
            sql += "  B.SBP_PANIC_MIN , B.SBP_PANIC_MAX , B.SBP_NORM_MIN , B.SBP_NORM_MAX , "
            sql += "  B.WEIGHT_MIN, B.WEIGHT_MAX, "
            sql += "  B.HEIGHT_MIN, B.HEIGHT_MAX, "
            sql += "  B.HR_MIN, B.HR_MAX, "
            sql += "  B.HEADC_MIN, B.HEADC_MAX, "
            sql += "  B.VNN_APGAR_NORM_MIN ,B.VNN_APGAR_NORM_MAX, "
            sql += "  B.VNN_ABDOMGIRTH_NORM_MIN ,B.VNN_ABDOMGIRTH_NORM_MAX, "
            sql += "  B.BIRTHWEIGHT_MIN, B.BIRTHWEIGHT_MAX, "
            sql += "  B.WAISTC_MIN, B.WAISTC_MAX, "
            sql += "  B.HIPC_MIN, B.HIPC_MAX, "
            sql += "  B.MIDARM_MIN, B.MIDARM_MAX, "
            sql += "  B.HEADNECKC_MIN, B.HEADNECKC_MAX, "
            sql += "  B.SPO2_PANIC_MIN, B.SPO2_PANIC_MAX, B.SPO2_NORM_MIN, B.SPO2_NORM_MAX, "
            sql += "  B.CRT_MIN, B.CRT_MAX, "
            sql += "  B.BLOODGLUCOSE_MIN, B.BLOODGLUCOSE_MAX, "
            sql += "  B.PAINSCORE_MIN, B.PAINSCORE_MAX "
            sql += "  from (  "
            ' The temperature unit falls back to 'F' when CLINICALPARAM holds none, and a missing
            ' temperature reads as 0. In this method only temperature is wrapped in nvl. Pulse,
            ' respiration, pressures and the other readings come back as NULL when not recorded,
            ' and callers must allow for that.
            sql += " Select NA_CODE,NA_SLNO,NVL(h.UNIT_TEMP,'F') UNIT_TEMP,"
            sql += " nvl(OPN_TEMPRATURE,0) Temperature,"
            sql += " OPN_PULSE Pulse,OPN_RESPIRATION Respiration,  OPN_SBP SBP,OPN_DBP DBP,OPN_WEIGHT Weight,  "
            sql += "OPN_HEIGHT Height, BMI,HR,HC HEADC,OPN_BIRTHWEIGHT BirthWeight,WC WaistC,HIP_CIRC HIPC,MIDARM_CIRC MIDARMC,HEADNECK_CIRC HEADNECKC,  "
            sql += " SPO2,CRT,BLOOD_GLUCOSE BGLEVEL,PAINSCORE_VITAL PAINSCORE, VSD_DATE,VSC_SLNO,PT_NO,N.US_CODE,  ENT_DATE, U.USC_NAME UserName  "


            ' Rows without an ENT_DATE are excluded; ENT_DATE also drives the newest-first
            ' ordering and the optional date cap. Unlike RetrieveByVisitDate, no hospital-code
            ' condition is applied. PatientNo is the first ? in the text and is added first.
            sql += " from " + sClinicalUser + "nurse_assessment N, users U," + sClinicalUser + "CLINICALPARAM h where N.US_CODE=U.US_CODE and PT_NO=? and ENT_DATE is not null "
            AddParam(dbCommand, "?", PatientNo)
            ' IsNothing on a Date value is always False, so the Ticks test alone decides. The
            ' optional default #12:00:00 AM# is the zero-tick DateTime, so omitting Todate adds no
            ' date condition.
            If Not IsNothing(Todate) AndAlso Todate.Ticks > 0 Then
                ' The date is written with the invariant culture as dd/MM/yyyy and parsed back by
                ' to_date with the same mask, so the server locale cannot swap day and month.
                ' trunc drops the time of day from ENT_DATE, so entries made at any hour on Todate
                ' itself still qualify.
                sql += " and trunc(ENT_DATE)<=to_date('" & Todate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy')"
            End If
            sql += " order by ENT_DATE desc "

            '-------GET the NursesAsses previous Row Data----------------- 
            sql += "  ) A,  VITAL_NORMVALUE B where rownum<=" & nRows
            ' A has no join condition with B, so every reading is paired with every
            ' VITAL_NORMVALUE row that passes these filters. If no row matches, the result is
            ' empty even when the patient has readings. If several rows match, each reading is
            ' repeated once per matching row.
            If DrAgegrouWisedata.Rows.Count > 0 Then
                sql = sql & " AND B.AG_CODE=?  "
                AddParam(dbCommand, "?", DrAgegrouWisedata.Rows(0).Item("AG_CODE"))
                sql = sql & " AND B.VNC_gender=?"
                AddParam(dbCommand, "?", DrAgegrouWisedata.Rows(0).Item("gender"))
            Else
                ' Fallback when the patient's age and sex found no range row: the row with a NULL
                ' AG_CODE and gender 'B'. CreateVitalRange seeds this same row, and
                ' UpdateVitalsRange writes it for a blank age group with gender 'B'.
                sql += " AND B.AG_CODE is null  "
                sql += " AND B.VNC_gender='B'"
            End If

            dbCommand.CommandText = sql
            ' DataTable.Load drains the reader, and the Using block closes it before the
            ' connection is closed. The Finally block disposes command and connection on every
            ' path, including the early Return inside Catch.
            dbDataReader = dbCommand.ExecuteReader
            Using dbDataReader
                dataTable.Load(dbDataReader)
            End Using
            dbConnection.Close()
            Return dataTable
        Catch ex As Exception
            ' Failures are written to the application's text log with the class name, method name,
            ' message and the current request's RawUrl. The exception is then swallowed: callers
            ' get Nothing and must test for it before reading Rows.
            appSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            dbCommand.Dispose()
            dbConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Same shape as Retrieve, with four differences. Rows are restricted to the session's hospital
    ''' and to rows with no OPN_KEY, and optionally to one visit. The range columns are wider, and
    ''' every reading defaults to 0. Todate caps VSD_DATE rather than the truncated ENT_DATE, and
    ''' the result is still capped at nRows rows ordered by ENT_DATE.
    ''' </summary>
    Public Function RetrieveByVisitDate(ByVal PatientNo As String, Optional ByVal nRows As Integer = 10, Optional ByVal Todate As Date = #12:00:00 AM#, Optional ByVal VisitNo As String = "", Optional ByVal MultiVitals As String = "") As DataTable
        Dim appSettings As New AppSettings
        Dim dbConnection As New OleDb.OleDbConnection
        Dim dbCommand As New OleDb.OleDbCommand
        Dim dbDataReader As OleDb.OleDbDataReader
        Dim dataTable As New DataTable
        Dim _OldMethod As Boolean
        Dim DrAgegrouWisedata As DataTable
        Dim sql = ""
        _OldMethod = True

        DrAgegrouWisedata = New DataTable
        Try
            sClinicalUser = appSettings.GetClinicalUser()
            _OldMethod = appSettings.GetVitalsOldMethod()
            DrAgegrouWisedata = getAgeGroupandGenderbyPatientNo(PatientNo, "OP")
            dbConnection.ConnectionString = appSettings.GetConnectionString
            dbConnection.Open()
            dbCommand.Connection = dbConnection

            sql = " Select A.*, "
            sql += " B.TEMP_PANIC_MIN,  "
            sql += " B.TEMP_PANIC_MAX, "
            sql += "  B.TEMP_NORM_MIN, "
            sql += " B.TEMP_NORM_MAX, "
            sql += "  B.PULSE_PANIC_MIN , B.PULSE_PANIC_MAX , B.PULSE_NORM_MIN , B.PULSE_NORM_MAX , "
            sql += "  B.RESP_PANIC_MIN , B.RESP_PANIC_MAX , B.RESP_NORM_MIN , B.RESP_NORM_MAX , "
            sql += "  B.DBP_PANIC_MIN , B.DBP_PANIC_MAX ,B.DBP_NORM_MIN , B.DBP_NORM_MAX , "
            sql += "  B.SBP_PANIC_MIN , B.SBP_PANIC_MAX , B.SBP_NORM_MIN , B.SBP_NORM_MAX , "
            ' From weight onward each measure carries both a MIN/MAX pair and a
            ' PANIC_MIN/PANIC_MAX pair, plus the EWS bounds. APGAR and abdominal girth appear only
            ' with their panic bounds in this query.
            sql += "  B.WEIGHT_MIN, B.WEIGHT_MAX, B.WEIGHT_PANIC_MIN, B.WEIGHT_PANIC_MAX, "
            sql += "  B.HEIGHT_MIN, B.HEIGHT_MAX, B.HEIGHT_PANIC_MIN, B.HEIGHT_PANIC_MAX,"
            sql += "  B.HR_MIN, B.HR_MAX,B.HR_PANIC_MIN,B.HR_PANIC_MAX, "
            sql += "  B.HEADC_MIN, B.HEADC_MAX,B.HEADC_PANIC_MIN, B.HEADC_PANIC_MAX,"
            sql += "  B.BIRTHWEIGHT_MIN, B.BIRTHWEIGHT_MAX,B.BIRTHWEIGHT_PANIC_MIN,B.BIRTHWEIGHT_PANIC_MAX,  "
            sql += "  B.WAISTC_MIN, B.WAISTC_MAX,B.WAISTC_PANIC_MIN,B.WAISTC_PANIC_MAX, "
            sql += "  B.VNN_EWSNORM_MIN, B.VNN_EWSNORM_MAX,B.VNN_EWSPANIC_MIN,B.VNN_EWSPANIC_MAX, "
            sql += "  B.HIPC_MIN, B.HIPC_MAX,B.HIPC_PANIC_MIN,B.HIPC_PANIC_MAX, "
            sql += "  B.MIDARM_MIN, B.MIDARM_MAX,B.MIDARM_PANIC_MIN, B.MIDARM_PANIC_MAX,"
            sql += "  B.HEADNECKC_MIN, B.HEADNECKC_MAX,B.HEADNECKC_PANIC_MIN,B.HEADNECKC_PANIC_MAX, "
            sql += "  B.SPO2_PANIC_MIN, B.SPO2_PANIC_MAX, B.SPO2_NORM_MIN, B.SPO2_NORM_MAX, "
            sql += "  B.CRT_MIN, B.CRT_MAX,B.CRT_PANIC_MIN, B.CRT_PANIC_MAX, "
            sql += "  B.BLOODGLUCOSE_MIN, B.BLOODGLUCOSE_MAX,B.BLOODGLUCOSE_PANIC_MIN, B.BLOODGLUCOSE_PANIC_MAX, "
            sql += "  B.VNN_APGAR_PANIC_MIN,"
            sql += "  B.VNN_APGAR_PANIC_MAX,"
            sql += "  B.VNN_ABDOMGIRTH_PANIC_MIN,"
            sql += "  B.VNN_ABDOMGIRTH_PANIC_MAX,"
            sql += "  B.PAINSCORE_MIN, B.PAINSCORE_MAX,B.PAINSCORE_PANIC_MIN, B.PAINSCORE_PANIC_MAX "


            sql += "  from (  "
            sql += " Select NA_CODE,NA_SLNO,NVL(h.UNIT_TEMP,'F') UNIT_TEMP,"
            sql += " nvl(OPN_TEMPRATURE,0) Temperature,"
            ' Every reading is wrapped in nvl(...,0), so callers cannot tell an unrecorded value
            ' from a recorded zero. BSA and EWS columns are included here; Retrieve does not
            ' return them.
            sql += " nvl(OPN_PULSE,0) Pulse,nvl(OPN_RESPIRATION,0) Respiration,  nvl(OPN_SBP,0) SBP,nvl(OPN_DBP,0) DBP,nvl(OPN_WEIGHT,0) Weight,  "
            sql += "nvl(OPN_HEIGHT,0) Height,nvl(BMI,0) BMI,nvl(NAN_BSA,0) BSA,nvl(HR,0) HR,nvl(HC,0) HEADC,nvl(OPN_BIRTHWEIGHT,0) BirthWeight,nvl(WC,0) WaistC, nvl(NAC_EWS,0)  EWS,nvl(HIP_CIRC,0) HIPC,nvl(MIDARM_CIRC,0) MIDARMC,nvl(HEADNECK_CIRC,0) HEADNECKC,  "
            sql += " nvl(SPO2,0) SPO2,nvl(CRT,0) CRT,nvl(BLOOD_GLUCOSE,0) BGLEVEL,nvl(PAINSCORE_VITAL,0) PAINSCORE, VSD_DATE,VSC_SLNO,PT_NO,N.US_CODE,ENT_DATE, U.USC_NAME UserName   "

            ' The join h.MH_CODE = n.nac_mhcode takes the temperature unit from the CLINICALPARAM
            ' row of the assessment's hospital. nac_mhcode = ? keeps only assessments of the
            ' hospital held in Session("hoCode"). The two parameters follow the order of their ?
            ' marks: PatientNo, then the hospital code.
            sql = sql + " from " + sClinicalUser + "nurse_assessment N, users U," + sClinicalUser + "CLINICALPARAM h where N.US_CODE=U.US_CODE and PT_NO=? and ENT_DATE is not null and h.MH_CODE=n.nac_mhcode AND n.nac_mhcode=?"
            AddParam(dbCommand, "?", PatientNo)
            AddParam(dbCommand, "?", HttpContext.Current.Session("hoCode"))
            'Added condition for Multiple vitals
            sql += " AND OPN_KEY IS NULL "
            ' Same zero-tick rule as in Retrieve. The bound is VSD_DATE <= midnight of Todate with
            ' no trunc. So only VSD_DATE values at or before the midnight that starts Todate
            ' qualify.
            If Not IsNothing(Todate) AndAlso Todate.Ticks > 0 Then
                sql = sql + " and VSD_DATE<=to_date('" & Todate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy')"
            End If
            ' MultiVitals 'Y' narrows the readings to the visit serial passed in VisitNo. Its ?
            ' follows the hospital code in the text, so it is added third. Any other value,
            ' including the default empty string, ignores VisitNo.
            If MultiVitals = "Y" Then
                sql = sql & " and VSC_SLNO = ? "
                AddParam(dbCommand, "?", VisitNo)
            End If
            sql += " order by ENT_DATE desc "
            '-------GET the NursesAsses previous Row Data-----------------

            sql = sql + "  ) A,  VITAL_NORMVALUE B where rownum<=" & nRows
            ' The range-row parameters are added last because their ? marks come after every
            ' placeholder of the subquery. Moving these blocks earlier would bind age group and
            ' gender to the wrong positions.
            If DrAgegrouWisedata.Rows.Count > 0 Then
                sql = sql & " AND B.AG_CODE=?  "
                AddParam(dbCommand, "?", DrAgegrouWisedata.Rows(0).Item("AG_CODE"))
                sql = sql & " AND B.VNC_gender=?"
                AddParam(dbCommand, "?", DrAgegrouWisedata.Rows(0).Item("gender"))
            Else
                sql += " AND B.AG_CODE is null  "
                sql += " AND B.VNC_gender='B'"
            End If

            dbCommand.CommandText = sql
            dbDataReader = dbCommand.ExecuteReader
            Using dbDataReader
                dataTable.Load(dbDataReader)
            End Using
            dbConnection.Close()
            Return dataTable

        Catch ex As Exception
            appSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            dbCommand.Dispose()
            dbConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns the vital names configured for one doctor code in DRVITALSIGNS, ordered by
    ''' DVN_ORDER, as a single-column table. Only DoCode is bound; no age group, hospital or patient
    ''' data is involved.
    ''' </summary>
    Public Function SelecteVitalsforRightPanel(DoCode As String) As DataTable
        Dim appSettings As New AppSettings
        Dim dbConnection As New OleDb.OleDbConnection
        Dim dbCommand As New OleDb.OleDbCommand
        Dim dbDataReader As OleDb.OleDbDataReader
        Dim dataTable As New DataTable
        Dim _OldMethod As Boolean
        Dim sql = ""
        _OldMethod = True

        Try
            sClinicalUser = appSettings.GetClinicalUser()
            _OldMethod = appSettings.GetVitalsOldMethod()
            dbConnection.ConnectionString = appSettings.GetConnectionString
            dbConnection.Open()
            dbCommand.Connection = dbConnection


            sql += " Select DVC_VITALNAME"
            sql += " from DRVITALSIGNS"
            sql += " where DO_CODE=? order by DVN_ORDER ASC"
            AddParam(dbCommand, "?", DoCode)

            dbCommand.CommandText = sql
            dbDataReader = dbCommand.ExecuteReader
            Using dbDataReader
                dataTable.Load(dbDataReader)
            End Using
            dbConnection.Close()
            Return dataTable
        Catch ex As Exception
            appSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            dbCommand.Dispose()
            dbConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns every reading of the patient whose VSD_DATE equals Todate, newest entry first, each
    ''' paired with the patient's range row. Only hospitals that have a CLINICALPARAM row
    ''' contribute. With the default zero-tick Todate no date condition is added, and all of the
    ''' patient's readings are returned.
    ''' </summary>
    Public Function RetrieveByVisitDateinRightPanel(ByVal PatientNo As String, Optional ByVal nRows As Integer = 10, Optional ByVal Todate As Date = #12:00:00 AM#) As DataTable
        Dim appSettings As New AppSettings
        Dim dbConnection As New OleDb.OleDbConnection
        Dim dbCommand As New OleDb.OleDbCommand
        Dim dbDataReader As OleDb.OleDbDataReader
        Dim dataTable As New DataTable
        Dim _OldMethod As Boolean
        Dim DrAgegrouWisedata As DataTable
        Dim sql = ""
        _OldMethod = True

        DrAgegrouWisedata = New DataTable
        Try
            sClinicalUser = appSettings.GetClinicalUser()
            _OldMethod = appSettings.GetVitalsOldMethod()
            DrAgegrouWisedata = getAgeGroupandGenderbyPatientNo(PatientNo, "OP")
            dbConnection.ConnectionString = appSettings.GetConnectionString
            dbConnection.Open()
            dbCommand.Connection = dbConnection


            sql = " Select A.*, "
            sql += " B.TEMP_PANIC_MIN,  "
            sql += " B.TEMP_PANIC_MAX, "
            sql += "  B.TEMP_NORM_MIN, "
            sql += " B.TEMP_NORM_MAX, "
            sql += "  B.PULSE_PANIC_MIN , B.PULSE_PANIC_MAX , B.PULSE_NORM_MIN , B.PULSE_NORM_MAX , "
            sql += "  B.RESP_PANIC_MIN , B.RESP_PANIC_MAX , B.RESP_NORM_MIN , B.RESP_NORM_MAX , "
            sql += "  B.DBP_PANIC_MIN , B.DBP_PANIC_MAX ,B.DBP_NORM_MIN , B.DBP_NORM_MAX , "
            sql += "  B.SBP_PANIC_MIN , B.SBP_PANIC_MAX , B.SBP_NORM_MIN , B.SBP_NORM_MAX , "
            sql += "  B.WEIGHT_MIN, B.WEIGHT_MAX, B.WEIGHT_PANIC_MIN, B.WEIGHT_PANIC_MAX, "
            sql += "  B.HEIGHT_MIN, B.HEIGHT_MAX, B.HEIGHT_PANIC_MIN, B.HEIGHT_PANIC_MAX,"
            sql += "  B.HR_MIN, B.HR_MAX,B.HR_PANIC_MIN,B.HR_PANIC_MAX, "
            sql += "  B.HEADC_MIN, B.HEADC_MAX,B.HEADC_PANIC_MIN, B.HEADC_PANIC_MAX,"
            sql += "  B.BIRTHWEIGHT_MIN, B.BIRTHWEIGHT_MAX,B.BIRTHWEIGHT_PANIC_MIN,B.BIRTHWEIGHT_PANIC_MAX,  "
            sql += "  B.WAISTC_MIN, B.WAISTC_MAX,B.WAISTC_PANIC_MIN,B.WAISTC_PANIC_MAX, "
            sql += "  B.VNN_EWSNORM_MIN, B.VNN_EWSNORM_MAX,B.VNN_EWSPANIC_MIN,B.VNN_EWSPANIC_MAX, "
            sql += "  B.HIPC_MIN, B.HIPC_MAX,B.HIPC_PANIC_MIN,B.HIPC_PANIC_MAX, "
            sql += "  B.MIDARM_MIN, B.MIDARM_MAX,B.MIDARM_PANIC_MIN, B.MIDARM_PANIC_MAX,"
            sql += "  B.HEADNECKC_MIN, B.HEADNECKC_MAX,B.HEADNECKC_PANIC_MIN,B.HEADNECKC_PANIC_MAX, "
            sql += "  B.SPO2_PANIC_MIN, B.SPO2_PANIC_MAX, B.SPO2_NORM_MIN, B.SPO2_NORM_MAX, "
            sql += "  B.CRT_MIN, B.CRT_MAX,B.CRT_PANIC_MIN, B.CRT_PANIC_MAX, "
            sql += "  B.BLOODGLUCOSE_MIN, B.BLOODGLUCOSE_MAX,B.BLOODGLUCOSE_PANIC_MIN, B.BLOODGLUCOSE_PANIC_MAX, "
            sql += "  B.PAINSCORE_MIN, B.PAINSCORE_MAX,B.PAINSCORE_PANIC_MIN, B.PAINSCORE_PANIC_MAX "


            sql += "  from (  "
            sql += " Select NA_CODE,NA_SLNO,NVL(h.UNIT_TEMP,'F') UNIT_TEMP,"
            sql += " nvl(OPN_TEMPRATURE,0) Temperature,"
            sql += " nvl(OPN_PULSE,0) Pulse,nvl(OPN_RESPIRATION,0) Respiration,  nvl(OPN_SBP,0) SBP,nvl(OPN_DBP,0) DBP,nvl(OPN_WEIGHT,0) Weight,  "
            sql += "nvl(OPN_HEIGHT,0) Height,nvl(BMI,0) BMI,nvl(NAN_BSA,0) BSA,nvl(HR,0) HR,nvl(HC,0) HEADC,nvl(OPN_BIRTHWEIGHT,0) BirthWeight,nvl(WC,0) WaistC, nvl(NAC_EWS,0)  EWS,nvl(HIP_CIRC,0) HIPC,nvl(MIDARM_CIRC,0) MIDARMC,nvl(HEADNECK_CIRC,0) HEADNECKC,  "
            sql += " nvl(SPO2,0) SPO2,nvl(CRT,0) CRT,nvl(BLOOD_GLUCOSE,0) BGLEVEL,nvl(PAINSCORE_VITAL,0) PAINSCORE,VSD_DATE,VSC_SLNO,PT_NO,N.US_CODE,ENT_DATE, U.USC_NAME UserName   "

            sql += " from " + sClinicalUser + "nurse_assessment N, users U," + sClinicalUser + "CLINICALPARAM h where N.US_CODE=U.US_CODE and PT_NO=? and ENT_DATE is not null and h.MH_CODE=n.nac_mhcode "
            AddParam(dbCommand, "?", PatientNo)

            If Not IsNothing(Todate) AndAlso Todate.Ticks > 0 Then
                ' This is an equality test, not a range. to_date yields midnight, so only VSD_DATE
                ' values stored exactly at midnight of that day match; a value with a time part on
                ' the same day does not.
                sql += " and VSD_DATE=to_date('" & Todate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy')"
            End If
            sql += " order by ENT_DATE desc "

            '-------GET the NursesAsses previous Row Data-----------------

            sql += "  ) A,  VITAL_NORMVALUE B WHERE "
            ' The WHERE keyword is already written, so each branch here begins its first condition
            ' without AND. Adding a condition in front of them means adding AND to the branch
            ' strings.
            If DrAgegrouWisedata.Rows.Count > 0 Then
                sql = sql & " B.AG_CODE=?  "
                AddParam(dbCommand, "?", DrAgegrouWisedata.Rows(0).Item("AG_CODE"))
                sql = sql & " AND B.VNC_gender=?"
                AddParam(dbCommand, "?", DrAgegrouWisedata.Rows(0).Item("gender"))
            Else
                sql += " B.AG_CODE is null  "
                sql += " AND B.VNC_gender='B'"
            End If

            dbCommand.CommandText = sql
            dbDataReader = dbCommand.ExecuteReader
            Using dbDataReader
                dataTable.Load(dbDataReader)
            End Using
            dbConnection.Close()
            Return dataTable
        Catch ex As Exception
            appSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            dbCommand.Dispose()
            dbConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns VITAL_NORMVALUE rows alone, with no readings. It chooses the ranges by one of three
    ''' routes: explicit AgeGrpWise and GenderWise when CallFrom is non-empty; otherwise the age
    ''' group and gender found for ptNo; otherwise the default row. ag_code and VNC_gender are
    ''' returned as well, with a NULL gender reported as 'B'.
    ''' </summary>
    Public Function GetVitalsRange(ByVal ptNo As String, Optional ByVal AgeGrpWise As String = "", Optional ByVal GenderWise As String = "", Optional ByVal CallFrom As String = "", Optional ByVal OPIP As String = "") As DataTable
        Dim appSettings As New AppSettings
        Dim dbConnection As New OleDb.OleDbConnection
        Dim dbCommand As New OleDb.OleDbCommand
        Dim dbDataReader As OleDb.OleDbDataReader
        Dim dataTable As New DataTable
        Dim _OldMethod As Boolean = True
        Dim DrAgegrouWisedata As DataTable
        DrAgegrouWisedata = New DataTable
        Dim sql = ""
        Try
            sClinicalUser = appSettings.GetClinicalUser()
            _OldMethod = appSettings.GetVitalsOldMethod()
            ' An empty ptNo skips the lookup and leaves DrAgegrouWisedata empty. OPIP selects the
            ' lookup route. With the default empty string the lookup matches neither 'OP' nor 'IP'
            ' and returns an empty table, so the default row is used.
            If ptNo <> "" Then
                DrAgegrouWisedata = getAgeGroupandGenderbyPatientNo(ptNo, OPIP)
            End If

            dbConnection.ConnectionString = appSettings.GetConnectionString
            dbConnection.Open()
            dbCommand.Connection = dbConnection


            sql = " Select "
            sql += " B.TEMP_PANIC_MIN TEMP_PANIC_MIN ,  "
            sql += " B.TEMP_PANIC_MAX TEMP_PANIC_MAX, "
            sql += " B.TEMP_NORM_MIN TEMP_NORM_MIN, "
            sql += " B.TEMP_NORM_MAX TEMP_NORM_MAX, "
            sql += "  B.PULSE_PANIC_MIN , B.PULSE_PANIC_MAX , B.PULSE_NORM_MIN , B.PULSE_NORM_MAX , "
            sql += "  B.RESP_PANIC_MIN , B.RESP_PANIC_MAX , B.RESP_NORM_MIN , B.RESP_NORM_MAX , "
            sql += "  B.DBP_PANIC_MIN , B.DBP_PANIC_MAX ,B.DBP_NORM_MIN , B.DBP_NORM_MAX , "
            sql += "  B.SBP_PANIC_MIN , B.SBP_PANIC_MAX , B.SBP_NORM_MIN , B.SBP_NORM_MAX , "
            sql += "  B.WEIGHT_MIN, B.WEIGHT_MAX, "
            sql += "  B.HEIGHT_MIN, B.HEIGHT_MAX, "
            sql += "  B.HR_MIN, B.HR_MAX, "
            sql += "  B.HEADC_MIN, B.HEADC_MAX, "
            sql += "  B.VNN_APGAR_NORM_MIN ,B.VNN_APGAR_NORM_MAX, "
            sql += "  B.VNN_ABDOMGIRTH_NORM_MIN,B.VNN_ABDOMGIRTH_NORM_MAX,"
            sql += "  B.BIRTHWEIGHT_MIN, B.BIRTHWEIGHT_MAX, "
            sql += "  B.WAISTC_MIN, B.WAISTC_MAX, "
            sql += "  B.VNN_EWSNORM_MIN, B.VNN_EWSNORM_MAX, "
            sql += "  B.VNN_EWSNORM_MIN, B.VNN_EWSNORM_MAX, "
            sql += "  B.HIPC_MIN, B.HIPC_MAX, "
            sql += "  B.MIDARM_MIN, B.MIDARM_MAX, "
            sql += "  B.HEADNECKC_MIN, B.HEADNECKC_MAX, "
            sql += "  B.SPO2_PANIC_MIN, B.SPO2_PANIC_MAX, B.SPO2_NORM_MIN, B.SPO2_NORM_MAX, "
            sql += "  B.CRT_MIN, B.CRT_MAX, "
            sql += "  B.BLOODGLUCOSE_MIN, B.BLOODGLUCOSE_MAX, "
            sql += "  B.PAINSCORE_MIN, B.PAINSCORE_MAX, "

            sql += "  B.WEIGHT_PANIC_MIN, B.WEIGHT_PANIC_MAX, "
            sql += "  B.HEIGHT_PANIC_MIN, B.HEIGHT_PANIC_MAX, "
            sql += "  B.HR_PANIC_MIN, B.HR_PANIC_MAX, "
            sql += "  B.HEADC_PANIC_MIN, B.HEADC_PANIC_MAX, "
            sql += "  B.VNN_APGAR_PANIC_MIN ,B.VNN_APGAR_PANIC_MAX, "
            sql += "  B.VNN_ABDOMGIRTH_PANIC_MIN,B.VNN_ABDOMGIRTH_PANIC_MAX ,"
            sql += "  B.BIRTHWEIGHT_PANIC_MIN, B.BIRTHWEIGHT_PANIC_MAX, "
            sql += "  B.WAISTC_PANIC_MIN, B.WAISTC_PANIC_MAX, "
            sql += "  B.VNN_EWSPANIC_MIN, B.VNN_EWSPANIC_MAX, "
            sql += "  B.VNN_EWSPANIC_MIN, B.VNN_EWSPANIC_MAX, "
            sql += "  B.HIPC_PANIC_MIN, B.HIPC_PANIC_MAX, "
            sql += "  B.MIDARM_PANIC_MIN, B.MIDARM_PANIC_MAX, "
            sql += "  B.HEADNECKC_PANIC_MIN, B.HEADNECKC_PANIC_MAX, "
            sql += "  B.CRT_PANIC_MIN, B.CRT_PANIC_MAX, "
            sql += "  B.BLOODGLUCOSE_PANIC_MIN, B.BLOODGLUCOSE_PANIC_MAX, "
            sql += "  B.PAINSCORE_PANIC_MIN, B.PAINSCORE_PANIC_MAX, "
            sql += "  NVL(ag_code,'') ag_code,"
            sql += "  NVL(VNC_gender,'B') VNC_gender"

            ' CLINICALPARAM is joined to B without a condition, so MH_CODE = ? acts as a gate. If
            ' the session hospital has no CLINICALPARAM row, nothing is returned; if it has
            ' several, each range row repeats. The hospital code is the first placeholder and is
            ' added first.
            sql = sql & "  from  VITAL_NORMVALUE B," & sClinicalUser & " CLINICALPARAM  "
            'Added condition for getting parameters for the users hospitalcode starts--------------->
            sql = sql & "  WHERE MH_CODE=? "
            AddParam(dbCommand, "?", HttpContext.Current.Session("hoCode"))
            'Added condition for getting parameters for the users hospitalcode Ends----------------->
            If CallFrom <> "" Then
                ' With CallFrom set, the patient lookup result is ignored even when ptNo was
                ' given. An empty AgeGrpWise selects rows with a NULL ag_code, and an empty
                ' GenderWise selects gender 'B', together giving the default row. Example:
                ' AgeGrpWise empty and GenderWise 'M' add "ag_code is null AND VNC_gender = ?"
                ' bound to 'M'.
                If AgeGrpWise <> "" Then
                    sql = sql & " AND ag_code = ?"
                    AddParam(dbCommand, "?", AgeGrpWise)
                Else
                    sql += " AND ag_code is null"
                End If
                If GenderWise <> "" Then
                    sql = sql & " AND VNC_gender = ?"
                    AddParam(dbCommand, "?", GenderWise)
                Else
                    sql += " AND VNC_gender ='B'"
                End If
            ElseIf DrAgegrouWisedata.Rows.Count > 0 Then
                ' Patient route: the first row of the lookup supplies AG_CODE and gender, bound
                ' after the hospital code. Further lookup rows, such as a 'B' row next to a
                ' sex-specific one, are not used.
                sql = sql & " AND B.AG_CODE=?  "
                AddParam(dbCommand, "?", DrAgegrouWisedata.Rows(0).Item("AG_CODE"))
                sql = sql & " AND B.VNC_gender=?"
                AddParam(dbCommand, "?", DrAgegrouWisedata.Rows(0).Item("gender"))
            Else
                sql += " AND B.AG_CODE is null  "
                sql += " AND B.VNC_gender='B'"

            End If


            dbCommand.CommandText = sql
            dbDataReader = dbCommand.ExecuteReader
            Using dbDataReader
                dataTable.Load(dbDataReader)
            End Using
            dbConnection.Close()
            Return dataTable
        Catch ex As Exception
            appSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            dbCommand.Dispose()
            dbConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Saves one set of normal and panic limits for an AgrGroupCode and Gender pair inside a
    ''' transaction. It first deletes rows the new one supersedes, then counts rows with the exact
    ''' pair, and inserts when none exist or updates them otherwise. Returns True on commit; on any
    ''' failure it rolls back and throws a wrapping exception instead of returning False.
    ''' </summary>
    Public Function UpdateVitalsRange(ByVal _VitalSettingsDto As VitalSettingsDto) As Boolean
        Dim appSettings As New AppSettings
        Dim dbConnection As New OleDb.OleDbConnection
        Dim dbCommand As New OleDb.OleDbCommand
        Dim dbTransaction As OleDbTransaction
        Dim _DrInschm As New DataTable
        Dim settingsData As New SettingsDAL
        Dim objHo As New HospitalSettingsDto
        Dim _OldMethod As Boolean = True
        Dim sql = ""
        Dim _ExistingCount As Integer
        Try
            objHo = settingsData.GetHospitalSettings("")
            _OldMethod = appSettings.GetVitalsOldMethod()


            dbConnection.ConnectionString = appSettings.GetConnectionString
            dbCommand.Connection = dbConnection
            dbConnection.Open()
            ' Every statement below runs on the same command and transaction, so the delete, the
            ' count and the insert or update commit or roll back together.
            dbTransaction = dbConnection.BeginTransaction()
            dbCommand.Transaction = dbTransaction

            ' The delete clears rows that conflict with the gender being saved for this age group.
            ' The exact pair itself is kept and handled by the count that follows.
            sql = " delete from Vital_Normvalue "
            sql += "WHERE "

            If _VitalSettingsDto.AgrGroupCode <> "" Then
                sql = sql & " ag_code = ?"
                AddParam(dbCommand, "?", _VitalSettingsDto.AgrGroupCode)
            Else
                sql += " ag_code is null "
            End If

            ' With an empty AgrGroupCode, saving 'M' or 'F' keeps the row that has no
            ' AG_CODE and gender 'B'. That is the default row the read methods fall back to
            ' when no age group fits.
            If _VitalSettingsDto.Gender <> "" Then
                ' Saving 'B' for an age group removes that group's 'M' and 'F' rows, so afterwards
                ' one shared row serves both sexes. Example: AgrGroupCode 'X' with Gender 'B'
                ' deletes the rows where ag_code is 'X' and VNC_gender is 'M' or 'F'.
                If _VitalSettingsDto.Gender = "B" Then
                    sql += " AND (VNC_gender='M' or VNC_gender='F')"
                ElseIf _VitalSettingsDto.AgrGroupCode = "" AndAlso (_VitalSettingsDto.Gender = "M" Or _VitalSettingsDto.Gender = "F") Then
                    sql += " AND VNC_gender='M' AND VNC_gender='F'"
                ElseIf _VitalSettingsDto.Gender = "M" Or _VitalSettingsDto.Gender = "F" Then
                    ' With an age group given, saving 'M' or 'F' removes that group's 'B' row and
                    ' leaves sex-specific rows. An empty Gender adds no gender condition at all,
                    ' so the delete then covers every row of the age group.
                    sql += " AND VNC_gender='B'"
                End If
            End If
            dbCommand.CommandText = sql
            dbCommand.ExecuteNonQuery()

            ' Clears the delete's parameters. Otherwise the leftover age-group value would occupy
            ' the first ? of the count query and shift every later binding.
            dbCommand.Parameters.Clear()
            ' Counts rows holding exactly this age group and gender. With an empty Gender no
            ' gender condition is added, so the count covers the whole age group.
            sql = " Select count(*) from Vital_Normvalue "
            sql += "WHERE "

            If _VitalSettingsDto.AgrGroupCode <> "" Then
                sql = sql & " ag_code = ?"
                AddParam(dbCommand, "?", _VitalSettingsDto.AgrGroupCode)
            Else
                sql += " ag_code is null "
            End If

            If _VitalSettingsDto.Gender <> "" Then
                sql = sql & " AND VNC_gender=?"
                AddParam(dbCommand, "?", _VitalSettingsDto.Gender)
            End If
            dbCommand.CommandText = sql
            ' ExecuteScalar returns count(*) as an object, which is converted implicitly to
            ' Integer here. Zero means the pair does not exist yet and sends control to the
            ' insert.
            _ExistingCount = dbCommand.ExecuteScalar()
            dbCommand.Parameters.Clear()
            ' Insert branch, in column order: norm columns, user code and edit date, more norm
            ' columns, age group and gender, then all panic columns. The values list below follows
            ' the column list position by position. Any column added or moved must be matched in
            ' both lists.
            If _ExistingCount = 0 Then
                sql = "INSERT INTO Vital_Normvalue "
                sql += "(TEMP_NORM_MIN,TEMP_NORM_MAX,PULSE_NORM_MIN,PULSE_NORM_MAX,"
                sql += "RESP_NORM_MIN,RESP_NORM_MAX,SBP_NORM_MIN,SBP_NORM_MAX,DBP_NORM_MIN,DBP_NORM_MAX,"
                sql += "WEIGHT_MIN,WEIGHT_MAX,HEIGHT_MIN,HEIGHT_MAX,US_CODE,EDIT_DATE,SPO2_NORM_MIN,"
                sql += "SPO2_NORM_MAX,hr_min,hr_max,HeadC_Min,HeadC_Max,BirthWeight_min,BirthWeight_Max,WaistC_Min,"
                sql += " WaistC_Max,HIPC_Min,HipC_Max,MidArm_Min,MidArm_Max,HeadNeckC_Min,HeadNeckC_Max,"
                sql += "CRT_Min,CRT_Max,BloodGlucose_Min,BloodGlucose_Max,PAINSCORE_MIN,PAINSCORE_MAX,"
                sql += " VNN_APGAR_NORM_MIN,VNN_APGAR_NORM_MAX,VNN_ABDOMGIRTH_NORM_MIN,"
                sql += " VNN_ABDOMGIRTH_NORM_MAX,VNN_EWSNORM_MIN,VNN_EWSNORM_MAX,ag_code,VNC_gender,"

                sql += " TEMP_PANIC_MIN,TEMP_PANIC_MAX,PULSE_PANIC_MIN,PULSE_PANIC_MAX,RESP_PANIC_MIN,RESP_PANIC_MAX,"
                sql += "SBP_PANIC_MIN,SBP_PANIC_MAX,DBP_PANIC_MIN,DBP_PANIC_MAX,WEIGHT_PANIC_MIN,WEIGHT_PANIC_MAX,"
                sql += "HEIGHT_PANIC_MIN,HEIGHT_PANIC_MAX,SPO2_PANIC_MIN,SPO2_PANIC_MAX,HR_PANIC_MIN,HR_PANIC_MAX,"
                sql += "HEADC_PANIC_MIN,HEADC_PANIC_MAX,VNN_APGAR_PANIC_MIN,VNN_APGAR_PANIC_MAX,VNN_ABDOMGIRTH_PANIC_MIN,VNN_ABDOMGIRTH_PANIC_MAX,"
                sql += "BIRTHWEIGHT_PANIC_MIN,BIRTHWEIGHT_PANIC_MAX,WAISTC_PANIC_MIN,WAISTC_PANIC_MAX,VNN_EWSPANIC_MIN,VNN_EWSPANIC_MAX,"
                sql += "HIPC_PANIC_MIN,HIPC_PANIC_MAX,MIDARM_PANIC_MIN,MIDARM_PANIC_MAX,HEADNECKC_PANIC_MIN,HEADNECKC_PANIC_MAX,"
                sql += "CRT_PANIC_MIN,CRT_PANIC_MAX,BLOODGLUCOSE_PANIC_MIN,BLOODGLUCOSE_PANIC_MAX,PAINSCORE_PANIC_MIN,PAINSCORE_PANIC_MAX"
                sql += ") values ("
                ' Numeric limits are written into the statement text as literals taken from the
                ' DTO. Only UserCode, AgrGroupCode and Gender use placeholders, and they are added
                ' in the order their ? marks appear among the literals.
                sql += "" & _VitalSettingsDto.TempNormalValMin & ","
                sql += "" & _VitalSettingsDto.TempNormalValMax & ","
                sql += "" & _VitalSettingsDto.PulseNormalValMin & ","
                sql += "" & _VitalSettingsDto.PulseNormalValMax & ","
                sql += "" & _VitalSettingsDto.RespirationNormalValMin & ","
                sql += "" & _VitalSettingsDto.RespirationNormalValMax & ","
                sql += "" & _VitalSettingsDto.SBPNormalValMin & ","
                sql += "" & _VitalSettingsDto.SBPNormalValMax & ","
                sql += "" & _VitalSettingsDto.DBPNormalValMin & ","
                sql += "" & _VitalSettingsDto.DBPNormalValMax & ","
                sql += "" & _VitalSettingsDto.WeightMinValue & ","
                sql += "" & _VitalSettingsDto.WeightMaxValue & ","
                sql += "" & _VitalSettingsDto.HeightMinValue & ","
                sql += "" & _VitalSettingsDto.HeightMaxValue & ","
                ' UserCode is the first placeholder in the insert because the parameters were
                ' cleared after the count. EDIT_DATE takes the server's sysdate.
                sql += "?,"
                AddParam(dbCommand, "?", _VitalSettingsDto.UserCode)
                sql += "sysdate,"
                sql += "" & _VitalSettingsDto.Spo2NorValMin & ","
                sql += "" & _VitalSettingsDto.Spo2NorValMax & ","
                sql += "" & _VitalSettingsDto.HrMinVal & ","
                sql += "" & _VitalSettingsDto.HrMaxVal & ","
                sql += "" & _VitalSettingsDto.HeadCircumMinVal & ","
                sql += "" & _VitalSettingsDto.HeadCircumMaxVal & ","
                sql += "" & _VitalSettingsDto.BirthWeightMinVal & ","
                sql += "" & _VitalSettingsDto.BirthWeightMaxVal & ","
                sql += "" & _VitalSettingsDto.WaistCircumMin & ","
                sql += "" & _VitalSettingsDto.WaistCircumMax & ","
                sql += "" & _VitalSettingsDto.HipCircumMin & ","
                sql += "" & _VitalSettingsDto.HipCircumMax & ","
                sql += "" & _VitalSettingsDto.MidArmCircumMin & ","
                sql += "" & _VitalSettingsDto.MidArmCircumMax & ","
                sql += "" & _VitalSettingsDto.HeadNeckCircmMin & ","
                sql += "" & _VitalSettingsDto.HeadNeckCircmMax & ","
                sql += "" & _VitalSettingsDto.CrtMinValue & ","
                sql += "" & _VitalSettingsDto.CrtMaxValue & ","
                sql += "" & _VitalSettingsDto.BloodGloucoseMinVal & ","
                sql += "" & _VitalSettingsDto.BloodGloucoseMaxVal & ","
                sql += "" & _VitalSettingsDto.PainScoreMinVal & ","
                sql += "" & _VitalSettingsDto.PainScoreMaxVal & ","
                sql += "" & _VitalSettingsDto.ApgarScoreMinVal & ","
                sql += "" & _VitalSettingsDto.ApgarScoreMaxVal & ","
                sql += "" & _VitalSettingsDto.AbdominalGirthMinVal & ","
                sql += "" & _VitalSettingsDto.AbdominalGirthMaxVal & ","
                sql += "" & _VitalSettingsDto.EwsMin & ","
                sql += "" & _VitalSettingsDto.EwsMax & ","

                ' Age group and gender go through parameters. Oracle stores an empty string as
                ' NULL, so a blank AgrGroupCode produces a row with a NULL ag_code, which is the
                ' form every "ag_code is null" condition in this class looks for.
                sql += "?,"
                AddParam(dbCommand, "?", _VitalSettingsDto.AgrGroupCode)
                sql += "?,"
                AddParam(dbCommand, "?", _VitalSettingsDto.Gender)

                sql += "" & _VitalSettingsDto.TempPanicMin & ","
                sql += "" & _VitalSettingsDto.TempPanicMax & ","
                sql += "" & _VitalSettingsDto.PulsePanicMin & ","
                sql += "" & _VitalSettingsDto.PulsePanicMax & ","
                sql += "" & _VitalSettingsDto.RespirationPanicMin & ","
                sql += "" & _VitalSettingsDto.RespirationPanicMax & ","
                sql += "" & _VitalSettingsDto.SBPPanicMin & ","
                sql += "" & _VitalSettingsDto.SBPPanicMax & ","
                sql += "" & _VitalSettingsDto.DBPPanicMin & ","
                sql += "" & _VitalSettingsDto.DBPPanicMax & ","
                sql += "" & _VitalSettingsDto.WeightPanicMin & ","
                sql += "" & _VitalSettingsDto.WeightPanicMax & ","
                sql += "" & _VitalSettingsDto.HeightPanicMin & ","
                sql += "" & _VitalSettingsDto.HeightPanicMax & ","
                sql += "" & _VitalSettingsDto.Spo2PanicMin & ","
                sql += "" & _VitalSettingsDto.Spo2PanicMax & ","
                sql += "" & _VitalSettingsDto.HrPanicMin & ","
                sql += "" & _VitalSettingsDto.HrPanicMax & ","
                sql += "" & _VitalSettingsDto.HeadCircumPanicMin & ","
                sql += "" & _VitalSettingsDto.HeadCircumPanicMax & ","
                sql += "" & _VitalSettingsDto.ApgarScorePanicMin & ","
                sql += "" & _VitalSettingsDto.ApgarScorePanicMax & ","
                sql += "" & _VitalSettingsDto.AbdominalGirthPanicMin & ","
                sql += "" & _VitalSettingsDto.AbdominalGirthPanicMax & ","
                sql += "" & _VitalSettingsDto.BirthWeightPanicMin & ","
                sql += "" & _VitalSettingsDto.BirthWeightPanicMax & ","
                sql += "" & _VitalSettingsDto.WaistCircumPanicMin & ","
                sql += "" & _VitalSettingsDto.WaistCircumPanicMax & ","
                sql += "" & _VitalSettingsDto.EwsPanicMin & ","
                sql += "" & _VitalSettingsDto.EwsPanicMax & ","
                sql += "" & _VitalSettingsDto.HipCircumPanicMin & ","
                sql += "" & _VitalSettingsDto.HipCircumPanicMax & ","
                sql += "" & _VitalSettingsDto.MidArmCircumPanicMin & ","
                sql += "" & _VitalSettingsDto.MidArmCircumPanicMax & ","
                sql += "" & _VitalSettingsDto.HeadNeckCircmPanicMin & ","
                sql += "" & _VitalSettingsDto.HeadNeckCircmPanicMax & ","
                sql += "" & _VitalSettingsDto.CrtPanicMin & ","
                sql += "" & _VitalSettingsDto.CrtPanicMax & ","
                sql += "" & _VitalSettingsDto.BloodGloucosePanicMin & ","
                sql += "" & _VitalSettingsDto.BloodGloucosePanicMax & ","
                sql += "" & _VitalSettingsDto.PainScorePanicMin & ","
                sql += "" & _VitalSettingsDto.PainScorePanicMax & ""

                sql += ")"
                dbCommand.CommandText = sql
                dbCommand.ExecuteNonQuery()
            Else
                ' Update branch: rewrites every limit of the rows matching the exact age group and
                ' gender, and stamps the user and sysdate. It also writes ag_code and VNC_gender
                ' back with the same values used in the WHERE clause. If several rows share the
                ' pair, all are updated alike.
                sql = "Update Vital_Normvalue set "
                sql += "TEMP_NORM_MIN=" & _VitalSettingsDto.TempNormalValMin & ","
                sql += "TEMP_NORM_MAX=" & _VitalSettingsDto.TempNormalValMax & ","
                sql += "PULSE_NORM_MIN=" & _VitalSettingsDto.PulseNormalValMin & ","
                sql += "PULSE_NORM_MAX=" & _VitalSettingsDto.PulseNormalValMax & ","
                sql += "RESP_NORM_MIN=" & _VitalSettingsDto.RespirationNormalValMin & ","
                sql += "RESP_NORM_MAX=" & _VitalSettingsDto.RespirationNormalValMax & ","
                sql += "SBP_NORM_MIN=" & _VitalSettingsDto.SBPNormalValMin & ","
                sql += "SBP_NORM_MAX=" & _VitalSettingsDto.SBPNormalValMax & ","
                sql += "DBP_NORM_MIN=" & _VitalSettingsDto.DBPNormalValMin & ","
                sql += "DBP_NORM_MAX=" & _VitalSettingsDto.DBPNormalValMax & ","
                sql += "WEIGHT_MIN=" & _VitalSettingsDto.WeightMinValue & ","
                sql += "WEIGHT_MAX=" & _VitalSettingsDto.WeightMaxValue & ","
                sql += "HEIGHT_MIN=" & _VitalSettingsDto.HeightMinValue & ","
                sql += "HEIGHT_MAX=" & _VitalSettingsDto.HeightMaxValue & ","
                sql += "US_CODE=?,"
                AddParam(dbCommand, "?", _VitalSettingsDto.UserCode)
                sql += "EDIT_DATE=sysdate,"
                sql += "SPO2_NORM_MIN=" & _VitalSettingsDto.Spo2NorValMin & ","
                sql += "SPO2_NORM_MAX=" & _VitalSettingsDto.Spo2NorValMax & ","
                sql += "HR_MIN=" & _VitalSettingsDto.HrMinVal & ","
                sql += "HR_MAX=" & _VitalSettingsDto.HrMaxVal & ","
                sql += "HEADC_MIN=" & _VitalSettingsDto.HeadCircumMinVal & ","
                sql += "HEADC_MAX=" & _VitalSettingsDto.HeadCircumMaxVal & ","
                sql += "VNN_APGAR_NORM_MIN =" & _VitalSettingsDto.ApgarScoreMinVal & ","
                sql += "VNN_APGAR_NORM_MAX =" & _VitalSettingsDto.ApgarScoreMaxVal & ","
                sql += "VNN_ABDOMGIRTH_NORM_MIN  =" & _VitalSettingsDto.AbdominalGirthMinVal & ","
                sql += "VNN_ABDOMGIRTH_NORM_MAX  =" & _VitalSettingsDto.AbdominalGirthMaxVal & ","
                sql += "BIRTHWEIGHT_MIN=" & _VitalSettingsDto.BirthWeightMinVal & ","
                sql += "BIRTHWEIGHT_MAX=" & _VitalSettingsDto.BirthWeightMaxVal & ","
                sql += "WAISTC_MIN=" & _VitalSettingsDto.WaistCircumMin & ","
                sql += "WAISTC_MAX=" & _VitalSettingsDto.WaistCircumMax & ","
                sql += "VNN_EWSNORM_MIN=" & _VitalSettingsDto.EwsMin & ","
                sql += "VNN_EWSNORM_MAX=" & _VitalSettingsDto.EwsMax & ","
                sql += "HIPC_MIN=" & _VitalSettingsDto.HipCircumMin & ","
                sql += "HIPC_MAX=" & _VitalSettingsDto.HipCircumMax & ","
                sql += "MIDARM_MIN=" & _VitalSettingsDto.MidArmCircumMin & ","
                sql += "MIDARM_MAX=" & _VitalSettingsDto.MidArmCircumMax & ","
                sql += "HEADNECKC_MIN=" & _VitalSettingsDto.HeadNeckCircmMin & ","
                sql += "HEADNECKC_MAX=" & _VitalSettingsDto.HeadNeckCircmMax & ","
                sql += "CRT_MIN=" & _VitalSettingsDto.CrtMinValue & ","
                sql += "CRT_MAX=" & _VitalSettingsDto.CrtMaxValue & ","
                sql += "BLOODGLUCOSE_MIN=" & _VitalSettingsDto.BloodGloucoseMinVal & ","
                sql += "BLOODGLUCOSE_MAX=" & _VitalSettingsDto.BloodGloucoseMaxVal & ","
                sql += "PAINSCORE_MIN=" & _VitalSettingsDto.PainScoreMinVal & ","
                sql += "PAINSCORE_MAX=" & _VitalSettingsDto.PainScoreMaxVal & ","
                sql += "TEMP_PANIC_MIN=" & _VitalSettingsDto.TempPanicMin & ","
                sql += "TEMP_PANIC_MAX=" & _VitalSettingsDto.TempPanicMax & ","
                sql += "PULSE_PANIC_MIN=" & _VitalSettingsDto.PulsePanicMin & ","
                sql += "PULSE_PANIC_MAX=" & _VitalSettingsDto.PulsePanicMax & ","
                sql += "RESP_PANIC_MIN=" & _VitalSettingsDto.RespirationPanicMin & ","
                sql += "RESP_PANIC_MAX=" & _VitalSettingsDto.RespirationPanicMax & ","
                sql += "SBP_PANIC_MIN=" & _VitalSettingsDto.SBPPanicMin & ","
                sql += "SBP_PANIC_MAX=" & _VitalSettingsDto.SBPPanicMax & ","
                sql += "DBP_PANIC_MIN=" & _VitalSettingsDto.DBPPanicMin & ","
                sql += "DBP_PANIC_MAX=" & _VitalSettingsDto.DBPPanicMax & ","
                sql += "WEIGHT_PANIC_MIN=" & _VitalSettingsDto.WeightPanicMin & ","
                sql += "WEIGHT_PANIC_MAX=" & _VitalSettingsDto.WeightPanicMax & ","
                sql += "HEIGHT_PANIC_MIN=" & _VitalSettingsDto.HeightPanicMin & ","
                sql += "HEIGHT_PANIC_MAX=" & _VitalSettingsDto.HeightPanicMax & ","
                sql += "SPO2_PANIC_MIN=" & _VitalSettingsDto.Spo2PanicMin & ","
                sql += "SPO2_PANIC_MAX=" & _VitalSettingsDto.Spo2PanicMax & ","
                sql += "HR_PANIC_MIN=" & _VitalSettingsDto.HrPanicMin & ","
                sql += "HR_PANIC_MAX=" & _VitalSettingsDto.HrPanicMax & ","
                sql += "HEADC_PANIC_MIN=" & _VitalSettingsDto.HeadCircumPanicMin & ","
                sql += "HEADC_PANIC_MAX=" & _VitalSettingsDto.HeadCircumPanicMax & ","
                sql += "VNN_APGAR_PANIC_MIN =" & _VitalSettingsDto.ApgarScorePanicMin & ","
                sql += "VNN_APGAR_PANIC_MAX =" & _VitalSettingsDto.ApgarScorePanicMax & ","
                sql += "VNN_ABDOMGIRTH_PANIC_MIN  =" & _VitalSettingsDto.AbdominalGirthPanicMin & ","
                sql += "VNN_ABDOMGIRTH_PANIC_MAX  =" & _VitalSettingsDto.AbdominalGirthPanicMax & ","
                sql += "BIRTHWEIGHT_PANIC_MIN=" & _VitalSettingsDto.BirthWeightPanicMin & ","
                sql += "BIRTHWEIGHT_PANIC_MAX=" & _VitalSettingsDto.BirthWeightPanicMax & ","
                sql += "WAISTC_PANIC_MIN=" & _VitalSettingsDto.WaistCircumPanicMin & ","
                sql += "WAISTC_PANIC_MAX=" & _VitalSettingsDto.WaistCircumPanicMax & ","
                sql += "VNN_EWSPANIC_MIN=" & _VitalSettingsDto.EwsPanicMin & ","
                sql += "VNN_EWSPANIC_MAX=" & _VitalSettingsDto.EwsPanicMax & ","
                sql += "HIPC_PANIC_MIN=" & _VitalSettingsDto.HipCircumPanicMin & ","
                sql += "HIPC_PANIC_MAX=" & _VitalSettingsDto.HipCircumPanicMax & ","
                sql += "MIDARM_PANIC_MIN=" & _VitalSettingsDto.MidArmCircumPanicMin & ","
                sql += "MIDARM_PANIC_MAX=" & _VitalSettingsDto.MidArmCircumPanicMax & ","
                sql += "HEADNECKC_PANIC_MIN=" & _VitalSettingsDto.HeadNeckCircmPanicMin & ","
                sql += "HEADNECKC_PANIC_MAX=" & _VitalSettingsDto.HeadNeckCircmPanicMax & ","
                sql += "CRT_PANIC_MIN=" & _VitalSettingsDto.CrtPanicMin & ","
                sql += "CRT_PANIC_MAX=" & _VitalSettingsDto.CrtPanicMax & ","
                sql += "BLOODGLUCOSE_PANIC_MIN=" & _VitalSettingsDto.BloodGloucosePanicMin & ","
                sql += "BLOODGLUCOSE_PANIC_MAX=" & _VitalSettingsDto.BloodGloucosePanicMax & ","
                sql += "PAINSCORE_PANIC_MIN=" & _VitalSettingsDto.PainScorePanicMin & ","
                sql += "PAINSCORE_PANIC_MAX=" & _VitalSettingsDto.PainScorePanicMax & ","
                sql += "ag_code=?,"
                AddParam(dbCommand, "?", _VitalSettingsDto.AgrGroupCode)
                sql += "VNC_gender=? "
                AddParam(dbCommand, "?", _VitalSettingsDto.Gender)
                ' Placeholder order for the update is UserCode, AgrGroupCode and Gender in the SET
                ' list. Then come AgrGroupCode, only when non-empty, and Gender in the WHERE
                ' clause. The AddParam calls above and below follow that order.
                sql += "WHERE "

                If _VitalSettingsDto.AgrGroupCode <> "" Then
                    sql = sql & " ag_code = ?"
                    AddParam(dbCommand, "?", _VitalSettingsDto.AgrGroupCode)
                Else
                    sql += " ag_code is null "
                End If
                sql = sql & " AND VNC_gender=?"
                AddParam(dbCommand, "?", _VitalSettingsDto.Gender)

                dbCommand.CommandText = sql
                dbCommand.ExecuteNonQuery()
            End If

            dbTransaction.Commit()
            dbConnection.Close()
            Return True
        Catch ex As Exception
            ' dbTransaction is still Nothing when the failure happens before BeginTransaction, for
            ' example while opening the connection. In that case the rollback is skipped.
            If dbTransaction IsNot Nothing Then dbTransaction.Rollback()

            appSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Unlike the readers, this method does not hide failures: the exception is logged and
            ' then rethrown wrapped, with the original kept as InnerException.
            Throw New Exception("Failed to Update Vitals Range.", ex)
        Finally
            dbCommand.Dispose()
            dbConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Inserts one default range row with gender 'B' and a fixed set of normal limits, in its own
    ''' transaction. No age group is supplied. Nothing here checks for an existing row, so each call
    ''' adds another. Returns True on commit; on failure it rolls back and rethrows a wrapped
    ''' exception.
    ''' </summary>
    Public Function CreateVitalRange() As Boolean
        Dim dbTransaction As OleDbTransaction
        Dim appSettings As New AppSettings
        Dim dbConnection As New OleDb.OleDbConnection
        Dim dbCommand As New OleDb.OleDbCommand
        Dim sql = ""
        Try
            dbConnection.ConnectionString = appSettings.GetConnectionString
            dbCommand.Connection = dbConnection

            dbConnection.Open()
            dbTransaction = dbConnection.BeginTransaction()
            dbCommand.Transaction = dbTransaction

            ' The column list has 38 entries and the VALUES list supplies 38 in the same order,
            ' with SYSDATE in the fifteenth place for EDIT_DATE and 'B' last for VNC_gender.
            ' AG_CODE, US_CODE and the panic columns are not listed, so they take the table's
            ' column defaults.
            sql = "INSERT INTO Vital_Normvalue (TEMP_NORM_MIN,TEMP_NORM_MAX,PULSE_NORM_MIN,PULSE_NORM_MAX,"
            sql += "RESP_NORM_MIN,RESP_NORM_MAX,SBP_NORM_MIN,SBP_NORM_MAX,DBP_NORM_MIN,DBP_NORM_MAX,"
            sql += "WEIGHT_MIN,WEIGHT_MAX,HEIGHT_MIN,HEIGHT_MAX,EDIT_DATE,SPO2_NORM_MIN,"
            sql += "SPO2_NORM_MAX,hr_min,hr_max,HeadC_Min,HeadC_Max,BirthWeight_min,BirthWeight_Max,WaistC_Min,"
            sql += " WaistC_Max,HIPC_Min,HipC_Max,MidArm_Min,MidArm_Max,HeadNeckC_Min,HeadNeckC_Max,"
            sql += "CRT_Min,CRT_Max,BloodGlucose_Min,BloodGlucose_Max,PAINSCORE_MIN,PAINSCORE_MAX,VNC_gender)"
            sql += " VALUES (40,100,25,50,26,100,50,150,10,100,1,150,1,200,"
            sql += "SYSDATE,26,36,50,60,10,60,"
            sql += " 2.5,4.5,25,45,30,50,10,20,10,25,10,30,2,10,0,10,'B') "
            dbCommand.CommandText = sql
            dbCommand.ExecuteNonQuery()
            dbTransaction.Commit()
            dbConnection.Close()
            Return True

        Catch ex As Exception
            If dbTransaction IsNot Nothing Then dbTransaction.Rollback()
            appSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Throw New Exception("Failed to Create VitalRange.", ex)
        Finally
            dbCommand.Dispose()
            dbConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Lists the distinct visits that have nurse entries for a patient, newest VSD_DATE first. Each
    ''' visit comes with its hospital description, doctor name, specialty and salutation, plus the
    ''' doctor and hospital codes. VisitSlno, when given, narrows the list to one visit serial.
    ''' </summary>
    Public Function GetNursesVisitDate(ByVal Ptno As String, Optional ByVal VisitSlno As String = "", Optional ByVal DoCode As String = "") As DataTable
        Dim appSettings As New AppSettings
        Dim dbConnection As New OleDb.OleDbConnection
        Dim dbCommand As New OleDb.OleDbCommand
        Dim dbDataReader As OleDb.OleDbDataReader
        Dim dataTable As New DataTable
        Dim sql = ""

        Try
            sClinicalUser = appSettings.GetClinicalUser()
            dbConnection.ConnectionString = appSettings.GetConnectionString
            dbConnection.Open()
            dbCommand.Connection = dbConnection

            ' VSD_DATE is returned twice: raw as visitDate, which the ORDER BY uses, and as a
            ' dd/mm/yyyy string in vDate. initcap title-cases the names. DISTINCT collapses the
            ' several assessment rows of one visit into a single line.
            sql = " SELECT Distinct VSD_DATE visitDate,to_char(vsd_date,'dd/mm/yyyy') vDate,VSC_SLNO As Slno,initcap(MHC_DESC) MHC_DESC ,  "
            sql += " initcap(D.DOC_NAME) DOC_NAME,initcap(C.SPC_DESC) Speciality,nvl(E.SAC_ALIAS,'Dr') as SalutAlieas,NURSE_ASSESSMENT.DO_CODE DO_CODE,MULTIHOSPITAL.mh_code Mhcode "
            sql = sql & " FROM " & sClinicalUser & "NURSE_ASSESSMENT,MULTIHOSPITAL,DOCTOR D,Speciality C,salutation E "
            sql += "           WHERE   "
            ' The (+) on SA_CODE makes salutation an outer join, so a doctor without one still
            ' appears and SalutAlieas falls back to 'Dr'. The doctor and specialty joins are inner
            ' joins, so a visit whose doctor has no specialty row is dropped.
            sql += "NURSE_ASSESSMENT.nac_mhcode=MULTIHOSPITAL.mh_code and D.SP_CODE=C.SP_CODE and D.SA_CODE=E.SA_CODE(+)and "
            ' VisitSlno's placeholder comes before pt_no in the text, so it must be added before
            ' Ptno. The trailing AND in this fragment joins it to the pt_no condition.
            If VisitSlno <> "" Then
                sql = sql & "vsc_slno = ? AND"
                AddParam(dbCommand, "?", VisitSlno)
            End If
            sql = sql & "  pt_no = ? "
            AddParam(dbCommand, "?", Ptno)
            sql += "  AND NURSE_ASSESSMENT.DO_CODE = D.DO_CODE "
            sql += "   ORDER BY visitDate DESC "
            '-------GET the NursesAsses previous Row Data-----------------

            dbCommand.CommandText = sql
            dbDataReader = dbCommand.ExecuteReader
            Using dbDataReader
                dataTable.Load(dbDataReader)
            End Using
            dbConnection.Close()
            Return dataTable
        Catch ex As Exception
            appSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            dbCommand.Dispose()
            dbConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the patient's nurse entries for one calendar day, oldest first, each extended with
    ''' the patient's normal and panic limits. Each entry includes lookup descriptions for glucose
    ''' meter, injection device, needle and infiltrate, and the entering user's name. DoCode and
    ''' Mhcode, when given, narrow the entries to one doctor and one hospital.
    ''' </summary>
    Public Function GetNursesEntry(ByVal Ptno As String, ByVal NursesEntryDate As DateTime, Optional ByVal DoCode As String = "", Optional ByVal Mhcode As String = "") As DataTable
        Dim appSettings As New AppSettings
        Dim dbConnection As New OleDb.OleDbConnection
        Dim dbCommand As New OleDb.OleDbCommand
        Dim dbDataReader As OleDb.OleDbDataReader
        Dim dataTable As New DataTable
        Dim _OldMethod As Boolean
        Dim DrAgegrouWisedata As DataTable
        Dim sql = ""
        _OldMethod = True

        DrAgegrouWisedata = New DataTable
        Try
            sClinicalUser = appSettings.GetClinicalUser()
            _OldMethod = appSettings.GetVitalsOldMethod()

            DrAgegrouWisedata = getAgeGroupandGenderbyPatientNo(Ptno, "OP")


            dbConnection.ConnectionString = appSettings.GetConnectionString
            dbConnection.Open()
            dbCommand.Connection = dbConnection

            sql = "select G.* ,"

            sql += " B.TEMP_PANIC_MIN TEMP_PANIC_MIN ,  "
            sql += " B.TEMP_PANIC_MAX TEMP_PANIC_MAX, "
            sql += " B.TEMP_NORM_MIN TEMP_NORM_MIN, "
            sql += " B.TEMP_NORM_MAX TEMP_NORM_MAX, "
            sql += "B.PULSE_PANIC_MIN,"
            sql += "        B.PULSE_PANIC_MAX,"
            sql += "       B.PULSE_NORM_MIN,"
            sql += "       B.PULSE_NORM_MAX,"
            sql += "      B.RESP_PANIC_MIN,"
            sql += "     B.RESP_PANIC_MAX,"
            sql += "    B.RESP_NORM_MIN,"
            sql += "     B.RESP_NORM_MAX,"
            sql += "    B.DBP_PANIC_MIN,"
            sql += "     B.DBP_PANIC_MAX,"
            sql += "     B.DBP_NORM_MIN,"
            sql += "   B.DBP_NORM_MAX,"
            sql += "  B.SBP_PANIC_MIN,"
            sql += "   B.SBP_PANIC_MAX,"
            sql += "  B.SBP_NORM_MIN,"
            sql += " B.SBP_NORM_MAX,"
            sql += "B.WEIGHT_MIN,"
            sql += "B.WEIGHT_MAX,"
            sql += "B.WEIGHT_PANIC_MIN,"
            sql += "B.WEIGHT_PANIC_MAX,"
            sql += "B.HEIGHT_MIN,"
            sql += " B.HEIGHT_MAX,"
            sql += " B.HEIGHT_PANIC_MIN,"
            sql += " B.HEIGHT_PANIC_MAX,"
            sql += "  B.HR_MIN,"
            sql += "  B.HR_MAX,"
            sql += " B.HR_PANIC_MIN,"
            sql += " B.HR_PANIC_MAX,"
            sql += " B.HEADC_MIN,"
            sql += " B.HEADC_MAX,"
            sql += " B.HEADC_PANIC_MIN,"
            sql += " B.HEADC_PANIC_MAX,"
            sql += " B.BIRTHWEIGHT_MIN,"
            sql += " B.BIRTHWEIGHT_MAX,"
            sql += " B.BIRTHWEIGHT_PANIC_MIN,"
            sql += " B.BIRTHWEIGHT_PANIC_MAX,"
            sql += " B.WAISTC_MIN,"
            sql += "  B.WAISTC_MAX,"
            sql += "  B.WAISTC_PANIC_MIN,"
            sql += " B.WAISTC_PANIC_MAX,"
            sql += " B.VNN_EWSNORM_MIN,"
            sql += "B.VNN_EWSNORM_MAX,"
            sql += "  B.VNN_EWSPANIC_MIN,"
            sql += " B.VNN_EWSPANIC_MAX,"
            sql += " B.HIPC_MIN,"
            sql += " B.HIPC_MAX,"
            sql += " B.HIPC_PANIC_MIN,"
            sql += " B.HIPC_PANIC_MAX,"
            sql += " B.MIDARM_MIN,"
            sql += " B.MIDARM_MAX,"
            sql += " B.MIDARM_PANIC_MIN,"
            sql += " B.MIDARM_PANIC_MAX,"
            sql += " B.HEADNECKC_MIN,"
            sql += "  B.HEADNECKC_MAX,"
            sql += " B.HEADNECKC_PANIC_MIN,"
            sql += " B.HEADNECKC_PANIC_MAX,"
            sql += "  B.SPO2_PANIC_MIN,"
            sql += " B.SPO2_PANIC_MAX,"
            sql += " B.SPO2_NORM_MIN,"
            sql += " B.SPO2_NORM_MAX,"
            sql += " B.CRT_MIN,"
            sql += " B.CRT_MAX,"
            sql += "  B.CRT_PANIC_MIN,"
            sql += "  B.CRT_PANIC_MAX,"
            sql += " B.BLOODGLUCOSE_MIN,"
            sql += " B.BLOODGLUCOSE_MAX,"
            sql += "  B.BLOODGLUCOSE_PANIC_MIN,"
            sql += " B.BLOODGLUCOSE_PANIC_MAX,"
            sql += "  B.PAINSCORE_MIN,"
            sql += "  B.PAINSCORE_MAX,"
            sql += "  B.PAINSCORE_PANIC_MIN,"
            sql += "  B.PAINSCORE_PANIC_MAX"

            sql = sql & " FROM "
            sql = sql & " ( select "

            ' A.* brings every NURSE_ASSESSMENT column alongside the nvl-defaulted reading aliases
            ' and the hospital's temperature unit, which defaults to 'F'.
            sql = sql & "   NVL(h.UNIT_TEMP,'F') UNIT_TEMP,"
            sql = sql & " nvl(OPN_TEMPRATURE,0) Temperature, "
            sql = sql & " A.*, "
            sql = sql & " nvl(OPN_PULSE,0) Pulse,nvl(OPN_RESPIRATION,0) Respiration,  nvl(OPN_SBP,0) SBP,nvl(OPN_DBP,0) DBP,nvl(OPN_WEIGHT,0) Weight,   "
            sql = sql & " nvl(OPN_HEIGHT,0) Height,nvl(NAN_BSA,0) BSA,nvl(HC,0) HEADC,nvl(OPN_BIRTHWEIGHT,0) BirthWeight,nvl(WC,0) WaistC, nvl(NAC_EWS,0)  EWS,nvl(HIP_CIRC,0) HIPC,nvl(MIDARM_CIRC,0) MIDARMC,nvl(HEADNECK_CIRC,0) HEADNECKC, "
            sql = sql & " nvl(BLOOD_GLUCOSE,0) BGLEVEL,nvl(PAINSCORE_VITAL,0) PAINSCORE,  "

            ' The four lookup tables and USERS are outer-joined further down with (+). An entry
            ' lacking a meter, device, needle, infiltrate or user code is kept, with NULL in the
            ' matching description column.
            sql = sql & " B.BG_DESC,C.INJ_DESC,D.NEE_DESC,E.IN_DESC, F.USC_NAME from " & sClinicalUser & "nurse_assessment A,  " & sClinicalUser & "BGMETER B,"
            sql = sql & " " & sClinicalUser & "INJDEVICE C,"
            sql = sql & " " & sClinicalUser & "NEEDLE D, "
            sql = sql & " " & sClinicalUser & "INFILTRATE E, users F," & sClinicalUser & "CLINICALPARAM H "
            ' The DOCTOR table is added to the FROM list only when DoCode is given. Its condition
            ' binds DoCode right after Ptno, matching the order of the two ? marks.
            If DoCode <> "" Then
                sql = sql & ",DOCTOR G"
            End If

            sql = sql & " where A.pt_no=? and "
            AddParam(dbCommand, "?", Ptno)
            If DoCode <> "" Then
                sql = sql & " A.DO_CODE=G.DO_CODE(+) AND G.DO_CODE=? AND "
                AddParam(dbCommand, "?", DoCode)
            End If

            ' This filter uses MM/dd/yyyy on both sides, unlike the dd/MM/yyyy used elsewhere in
            ' this class; what matters is that the .NET format and the to_date mask agree. trunc
            ' strips the time, so every entry stamped on that day matches.
            sql = sql & "  trunc( vsd_date)=to_date('" & NursesEntryDate.ToString("MM/dd/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','MM/dd/yyyy')"
            ''Query changed for vitals pat details
            sql = sql & "  AND A.BG_CODE = B.BG_CODE(+)"
            sql = sql & "   AND A.INJ_CODE = C.INJ_CODE(+)"
            sql = sql & "      AND A.NEE_CODE = D.NEE_CODE(+)"
            sql = sql & "   AND A.IN_CODE = E.IN_CODE(+)"
            If Mhcode <> "" Then
                sql = sql & " AND A.NAC_MHCODE = ? "
                AddParam(dbCommand, "?", Mhcode)
            End If
            ' Each entry is joined to its own hospital's CLINICALPARAM row for the temperature
            ' unit. Mhcode, when set, is bound after DoCode so the placeholders stay in text
            ' order.
            sql = sql & "     AND A.NAC_MHCODE =H.mh_code"
            ' The subquery orders entries by ent_date ascending. The outer query adds only the
            ' range columns and has no ROWNUM, so all of the day's entries are returned.
            sql = sql & " AND A.US_CODE = F.US_CODE(+) order by ent_date asc) G,  "
            sql = sql & "  VITAL_NORMVALUE B WHERE"


            '-------GET the NursesAsses previous Row Data-----------------
            If DrAgegrouWisedata.Rows.Count > 0 Then
                ' Same range-row choice as the other readers. Its two parameters are the last
                ' placeholders and are added after Ptno, DoCode and Mhcode.
                sql = sql & " B.AG_CODE=?  "
                AddParam(dbCommand, "?", DrAgegrouWisedata.Rows(0).Item("AG_CODE"))
                sql = sql & " AND B.VNC_gender=?"
                AddParam(dbCommand, "?", DrAgegrouWisedata.Rows(0).Item("gender"))
            Else
                sql = sql & " B.AG_CODE is null  "
                sql = sql & " AND B.VNC_gender='B'"
            End If

            dbCommand.CommandText = sql
            dbDataReader = dbCommand.ExecuteReader
            Using dbDataReader
                dataTable.Load(dbDataReader)
            End Using
            dbConnection.Close()
            Return dataTable
        Catch ex As Exception
            appSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            dbCommand.Dispose()
            dbConnection.Dispose()
        End Try
    End Function

    '-------GET the NursesAsses Pain table based on NaCode,NaslNo-----------------
    Public Function GetNursesPainAssessment(ByVal NaCode As String, ByVal NaSlno As String) As DataTable
        ' Returns every NURSE_ASSES_PAIN row for one assessment, identified by the NA_CODE and
        ' NA_SLNO pair, bound in that order.
        Dim appSettings As New AppSettings
        Dim dbConnection As New OleDb.OleDbConnection
        Dim dbCommand As New OleDb.OleDbCommand
        Dim dbDataReader As OleDb.OleDbDataReader
        Dim dataTable As New DataTable
        Dim sql = ""

        Try
            sClinicalUser = appSettings.GetClinicalUser()
            dbConnection.ConnectionString = appSettings.GetConnectionString
            dbConnection.Open()
            dbCommand.Connection = dbConnection
            sql = "Select * from " & sClinicalUser & "NURSE_ASSES_PAIN "
            sql = sql & " where(NA_CODE =? And NA_slno = ?)"
            AddParam(dbCommand, "?", NaCode)
            AddParam(dbCommand, "?", NaSlno)
            dbCommand.CommandText = sql

            dbDataReader = dbCommand.ExecuteReader
            Using dbDataReader
                dataTable.Load(dbDataReader)
            End Using

            dbConnection.Close()
            Return dataTable
        Catch ex As Exception
            appSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            dbCommand.Dispose()
            dbConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the nursing report lines of one assessment, oldest NRD_DATE first, with the name of
    ''' the user who wrote each line. Unlike the other methods, it uses the OracleClient provider
    ''' and the connection string from GetConnectionStringForFunc rather than OleDb.
    ''' </summary>
    Public Function GetNursesReport(ByVal NaCode As String, ByVal NaSlno As String) As DataTable
        Dim appSettings As New AppSettings
        Dim dbConnection As New OracleClient.OracleConnection
        Dim dbCommand As New OracleClient.OracleCommand
        Dim dbDataReader As OracleClient.OracleDataReader
        Dim dataTable As New DataTable
        Dim sql = ""

        Try
            sClinicalUser = appSettings.GetClinicalUser()
            dbConnection.ConnectionString = appSettings.GetConnectionStringForFunc
            dbConnection.Open()
            dbCommand.Connection = dbConnection
            sql = "Select NRD_DATE,NRC_DESC,NRC_ER,OPN_KEY,USC_NAME  from " & sClinicalUser & "NURSINGREPORT,USERS "
            ' Placeholders here are named (:naCode, :naSlno) as the Oracle provider expects, not
            ' the positional ? of the OleDb methods. AddParam sets the names without the colon.
            sql = sql & " where(NA_CODE =:naCode And NA_slno = :naSlno) and USERS.US_CODE = " & sClinicalUser & "NURSINGREPORT.US_CODE "
            AddParam(dbCommand, "naCode", NaCode)
            AddParam(dbCommand, "naSlno", NaSlno)
            sql = sql & "Order By Nrd_Date Asc "
            dbCommand.CommandText = sql

            dbDataReader = dbCommand.ExecuteReader
            Using dbDataReader
                dataTable.Load(dbDataReader)
            End Using

            dbConnection.Close()
            Return dataTable
        Catch ex As Exception
            appSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            dbCommand.Dispose()
            dbConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the functional-assessment scores of one assessment, ordered by category code. Each
    ''' row carries the category description and a running serial number.
    ''' </summary>
    Public Function GetNursesFunctionalAssessment(ByVal NaCode As String, ByVal NaSlno As String) As DataTable
        Dim appSettings As New AppSettings
        Dim dbConnection As New OleDb.OleDbConnection
        Dim dbCommand As New OleDb.OleDbCommand
        Dim dbDataReader As OleDb.OleDbDataReader
        Dim dataTable As New DataTable
        Dim sql = ""

        Try
            sClinicalUser = appSettings.GetClinicalUser()
            dbConnection.ConnectionString = appSettings.GetConnectionString
            dbConnection.Open()
            dbCommand.Connection = dbConnection

            ' ROW_NUMBER ordered by NC_CODE numbers the rows 1, 2, 3 in the same order as the
            ' final ORDER BY, giving a display serial independent of NA_SLNO.
            sql = " Select ROW_NUMBER() OVER( ORDER BY A.NC_CODE)  SLNO ,A.NA_slno,A. NA_CODE,A.NC_CODE,B.NC_DESC,A.NF_SCORE,A.NF_DESC from  "
            sql = sql & sClinicalUser & "NURSE_ASSES_FUNCTIONAL A," & sClinicalUser & "nurse_asses_Category B   "
            ' The (+) outer join keeps scores whose category code has no row in
            ' nurse_asses_Category; for those, NC_DESC is NULL.
            sql = sql & "where A. NA_CODE  = ? and A.NA_slno  = ? AND A.NC_CODE=B.NC_CODE(+) "
            AddParam(dbCommand, "?", NaCode)
            AddParam(dbCommand, "?", NaSlno)
            ''End of Selection Query
            sql = sql & " ORDER BY  A.NC_CODE "
            '-------GET the Nurses Functional Assessment FORM-----------------
            dbCommand.CommandText = sql
            dbDataReader = dbCommand.ExecuteReader
            Using dbDataReader
                dataTable.Load(dbDataReader)
            End Using

            dbConnection.Close()
            Return dataTable
        Catch ex As Exception
            appSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            dbCommand.Dispose()
            dbConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the description of one assessment category. ExecuteScalar yields the first column of
    ''' the first row, so an unknown code gives Nothing. The connection is not closed explicitly;
    ''' the Dispose in Finally releases it.
    ''' </summary>
    Public Function GetNursesCategoryDesc(ByVal NcCode As String) As String
        Dim appSettings As New AppSettings
        Dim dbConnection As New OleDb.OleDbConnection
        Dim dbCommand As New OleDb.OleDbCommand
        Dim sql = ""
        Dim CatDesc As String

        Try
            sClinicalUser = appSettings.GetClinicalUser()
            dbConnection.ConnectionString = appSettings.GetConnectionString
            dbConnection.Open()
            dbCommand.Connection = dbConnection
            sql = "Select NC_Desc From " & sClinicalUser & "nurse_asses_Category Where nc_code=?"
            AddParam(dbCommand, "?", NcCode)
            dbCommand.CommandText = sql
            CatDesc = dbCommand.ExecuteScalar
            Return CatDesc
        Catch ex As Exception
            appSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            dbCommand.Dispose()
            dbConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Same lookup pattern as GetNursesCategoryDesc, against NURSE_ASSES_CHARACTER keyed by
    ''' nch_code. An unknown code gives Nothing.
    ''' </summary>
    Public Function GetNursesCharacterAssessment(ByVal NchCode As String) As String
        Dim appSettings As New AppSettings
        Dim dbConnection As New OleDb.OleDbConnection
        Dim dbCommand As New OleDb.OleDbCommand
        Dim sql = ""
        Dim CharDesc As String

        Try
            sClinicalUser = appSettings.GetClinicalUser()
            dbConnection.ConnectionString = appSettings.GetConnectionString
            dbConnection.Open()
            dbCommand.Connection = dbConnection
            sql = "Select NCH_Desc From " & sClinicalUser & "NURSE_ASSES_CHARACTER Where nch_code=?"
            AddParam(dbCommand, "?", NchCode)
            dbCommand.CommandText = sql
            CharDesc = dbCommand.ExecuteScalar
            Return CharDesc
        Catch ex As Exception
            appSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            dbCommand.Dispose()
            dbConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the vitals recorded on one outpatient consult, identified by patient number and
    ''' opn_key, joined with the patient's normal and panic limits. Readings are aliased to the same
    ''' column names the nurse-assessment readers produce, and EWS is the constant 0.
    ''' </summary>
    Public Function VitalFromDoctorsDesk(ByVal PatientNo As String, Optional ByVal nRows As Integer = 10, Optional ByVal opn_key As Long = 0) As DataTable
        Dim appSettings As New AppSettings
        Dim dbConnection As New OleDb.OleDbConnection
        Dim dbCommand As New OleDb.OleDbCommand
        Dim dataTable As New DataTable
        Dim sql = ""
        Dim _OldMethod As Boolean
        _OldMethod = True

        Dim dbDataReader As OleDb.OleDbDataReader
        Dim DrAgegrouWisedata As DataTable
        DrAgegrouWisedata = New DataTable
        Try
            sClinicalUser = appSettings.GetClinicalUser()
            DrAgegrouWisedata = getAgeGroupandGenderbyPatientNo(PatientNo, "OP")
            dbConnection.ConnectionString = appSettings.GetConnectionString
            dbConnection.Open()
            dbCommand.Connection = dbConnection

            sql = "      SELECT A.*,"

            sql += " B.TEMP_PANIC_MIN TEMP_PANIC_MIN ,  "
            sql += " B.TEMP_PANIC_MAX TEMP_PANIC_MAX, "
            sql += " B.TEMP_NORM_MIN TEMP_NORM_MIN, "
            sql += " B.TEMP_NORM_MAX TEMP_NORM_MAX, "
            sql += "B.PULSE_PANIC_MIN,"
            sql += "        B.PULSE_PANIC_MAX,"
            sql += "       B.PULSE_NORM_MIN,"
            sql += "       B.PULSE_NORM_MAX,"
            sql += "      B.RESP_PANIC_MIN,"
            sql += "     B.RESP_PANIC_MAX,"
            sql += "    B.RESP_NORM_MIN,"
            sql += "     B.RESP_NORM_MAX,"
            sql += "    B.DBP_PANIC_MIN,"
            sql += "     B.DBP_PANIC_MAX,"
            sql += "     B.DBP_NORM_MIN,"
            sql += "   B.DBP_NORM_MAX,"
            sql += "  B.SBP_PANIC_MIN,"
            sql += "   B.SBP_PANIC_MAX,"
            sql += "  B.SBP_NORM_MIN,"
            sql += " B.SBP_NORM_MAX,"
            sql += "B.WEIGHT_MIN,"
            sql += "B.WEIGHT_MAX,"
            sql += "B.WEIGHT_PANIC_MIN,"
            sql += "B.WEIGHT_PANIC_MAX,"
            sql += "B.HEIGHT_MIN,"
            sql += " B.HEIGHT_MAX,"
            sql += " B.HEIGHT_PANIC_MIN,"
            sql += " B.HEIGHT_PANIC_MAX,"
            sql += "  B.HR_MIN,"
            sql += "  B.HR_MAX,"
            sql += " B.HR_PANIC_MIN,"
            sql += " B.HR_PANIC_MAX,"
            sql += " B.HEADC_MIN,"
            sql += " B.HEADC_MAX,"
            sql += " B.HEADC_PANIC_MIN,"
            sql += " B.HEADC_PANIC_MAX,"
            sql += " B.BIRTHWEIGHT_MIN,"
            sql += " B.BIRTHWEIGHT_MAX,"
            sql += " B.BIRTHWEIGHT_PANIC_MIN,"
            sql += " B.BIRTHWEIGHT_PANIC_MAX,"
            sql += " B.WAISTC_MIN,"
            sql += "  B.WAISTC_MAX,"
            sql += "  B.WAISTC_PANIC_MIN,"
            sql += " B.WAISTC_PANIC_MAX,"
            sql += " B.VNN_EWSNORM_MIN,"
            sql += "B.VNN_EWSNORM_MAX,"
            sql += "  B.VNN_EWSPANIC_MIN,"
            sql += " B.VNN_EWSPANIC_MAX,"
            sql += " B.HIPC_MIN,"
            sql += " B.HIPC_MAX,"
            sql += " B.HIPC_PANIC_MIN,"
            sql += " B.HIPC_PANIC_MAX,"
            sql += " B.MIDARM_MIN,"
            sql += " B.MIDARM_MAX,"
            sql += " B.MIDARM_PANIC_MIN,"
            sql += " B.MIDARM_PANIC_MAX,"
            sql += " B.HEADNECKC_MIN,"
            sql += "  B.HEADNECKC_MAX,"
            sql += " B.HEADNECKC_PANIC_MIN,"
            sql += " B.HEADNECKC_PANIC_MAX,"
            sql += "  B.SPO2_PANIC_MIN,"
            sql += " B.SPO2_PANIC_MAX,"
            sql += " B.SPO2_NORM_MIN,"
            sql += " B.SPO2_NORM_MAX,"
            sql += " B.CRT_MIN,"
            sql += " B.CRT_MAX,"
            sql += "  B.CRT_PANIC_MIN,"
            sql += "  B.CRT_PANIC_MAX,"
            sql += " B.BLOODGLUCOSE_MIN,"
            sql += " B.BLOODGLUCOSE_MAX,"
            sql += "  B.BLOODGLUCOSE_PANIC_MIN,"
            sql += " B.BLOODGLUCOSE_PANIC_MAX,"
            sql += "  B.PAINSCORE_MIN,"
            sql += "  B.PAINSCORE_MAX,"
            sql += "  B.PAINSCORE_PANIC_MIN,"
            sql += "  B.PAINSCORE_PANIC_MAX"
            sql += "  FROM"
            sql += " ("
            sql = sql & " Select "

            sql = sql & "   NVL(h.UNIT_TEMP,'F') UNIT_TEMP,"
            sql = sql & "  VSD_DATE,nvl(OPN_TEMPRATURE,0) Temperature ,nvl(WC,0) WaistC,nvl(HC,0) HEADC,nvl(OPN_PULSE,0) Pulse,nvl(OPN_RESPIRATION,0) Respiration,"
            sql = sql & " nvl(OPN_WEIGHT,0) Weight,nvl(OPN_HEIGHT,0) Height,nvl(OPN_SBP,0) SBP,nvl(OPN_DBP,0) DBP,nvl(BMI,0) BMI,nvl(MIDARM_CIRC,0) MIDARMC,nvl(OPN_SPO2,0) SPO2,nvl(HIP_CIRC,0) HIPC,nvl(HR,0) HR,"
            ' opn_key is a Long and goes into the text through CStr, so only a number reaches SQL.
            ' With the default 0, the query looks for a consult keyed 0. SpO2 comes from OPN_SPO2
            ' here rather than SPO2.
            sql = sql & " nvl(OPN_BIRTHWEIGHT,0) BirthWeight,nvl(HEADNECK_CIRC,0) HEADNECKC,nvl(CRT,0) CRT,nvl(painscore_vital,0) PAINSCORE,nvl(BLOOD_GLUCOSE,0) BGLEVEL,0 EWS from " & sClinicalUser & "Oppatientconsult," & sClinicalUser & "CLINICALPARAM h where pt_no=? and opn_key=" & CStr(opn_key) & " "
            AddParam(dbCommand, "?", PatientNo)
            'Added the condition for getting HoCode based on PTNO-----------------
            sql = sql & " AND h.MH_CODE     = OPC_MHCODE"
            sql = sql & " AND OPC_MHCODE    = ?"
            ' Session("HoCode").ToString() throws when the session holds no hospital code; the
            ' Catch then logs it and the method returns Nothing. This is the second placeholder,
            ' after PatientNo.
            AddParam(dbCommand, "?", HttpContext.Current.Session("HoCode").ToString())

            sql = sql & " ) A,"
            sql = sql & "  VITAL_NORMVALUE B WHERE"
            If DrAgegrouWisedata.Rows.Count > 0 Then
                sql = sql & " B.AG_CODE=?  "
                AddParam(dbCommand, "?", DrAgegrouWisedata.Rows(0).Item("AG_CODE"))
                sql = sql & " AND B.VNC_gender=?"
                AddParam(dbCommand, "?", DrAgegrouWisedata.Rows(0).Item("gender"))
            Else
                sql += " B.AG_CODE is null  "
                sql += " AND B.VNC_gender='B'"
            End If
            dbCommand.CommandText = sql
            dbDataReader = dbCommand.ExecuteReader
            Using dbDataReader
                dataTable.Load(dbDataReader)
            End Using
            dbConnection.Close()
            Return dataTable
        Catch ex As Exception
            appSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            dbCommand.Dispose()
            dbConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Reads the NURSEPARAM flag NPC_HIDESECLINEVITALS for one outlet and returns True only when it
    ''' is 'Y'. A NULL flag reads as 'N'. A missing outlet row makes ExecuteScalar return Nothing,
    ''' which compares unequal to 'Y'. False therefore covers 'N', no row and a logged failure
    ''' alike.
    ''' </summary>
    Public Function GetNSParamValue(ByVal OutLetCode As String) As Boolean
        Dim appSettings As New AppSettings
        Dim dbConnection As New OleDb.OleDbConnection
        Dim dbCommand As New OleDb.OleDbCommand
        Dim sql = ""
        Dim _Result As String = ""
        Try
            sClinicalUser = appSettings.GetClinicalUser()
            dbConnection.ConnectionString = appSettings.GetConnectionString
            dbConnection.Open()
            dbCommand.Connection = dbConnection

            sql = "SELECT NVL(NPC_HIDESECLINEVITALS,'N') FROM NURSEPARAM WHERE OU_CODE=?"
            AddParam(dbCommand, "?", OutLetCode)
            dbCommand.CommandText = sql
            _Result = dbCommand.ExecuteScalar
            If _Result = "Y" Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            appSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            dbCommand.Dispose()
            dbConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Finds the VITAL_NORMVALUE gender and AG_CODE rows that fit a patient; callers use the first
    ''' row. For 'OP' the argument is a patient number; for 'IP' it is an inpatient number resolved
    ''' to its patient first. The patient's age is reduced to days and matched against pat_agegroup
    ''' limits. Any other OPIP value returns an empty table.
    ''' </summary>
    Public Function getAgeGroupandGenderbyPatientNo(ByVal PtNoIPNo As String, Optional ByVal OPIP As String = "") As DataTable
        Dim appSettings As New AppSettings
        Dim dbConnection As New OleDb.OleDbConnection
        Dim dbCommand As New OleDb.OleDbCommand
        Dim dbDataReader As OleDb.OleDbDataReader
        Dim rsptno As New DataTable
        Dim rsAgeNGender As New DataTable
        Dim RegDate As DateTime
        Dim dayage As Integer
        Dim Monthage As Integer
        Dim yearage As Integer
        Dim pageage As Integer
        Dim cpatientdAL As New PatientDAL
        Dim _Gender = ""
        Dim _Ptno As String = ""
        Dim sql = ""
        Try
            sClinicalUser = appSettings.GetClinicalUser()
            dbConnection.ConnectionString = appSettings.GetConnectionString
            dbConnection.Open()
            dbCommand.Connection = dbConnection

            ' GetPatientById supplies the row whose PTD_DOB, PTN_DAYAGE, PTN_MONTHAGE, PTN_YEARAGE
            ' and PTC_SEX columns are read below.
            If OPIP = "OP" Then
                rsptno = cpatientdAL.GetPatientById(PtNoIPNo, OPIP, "", "", "")
            ElseIf OPIP = "IP" Then
                sql = "SELECT PT_NO "
                sql = sql & "FROM PATIENT "
                sql = sql & "WHERE PT_NO IN "
                sql = sql & "  (SELECT PT_NO FROM IPADMISS WHERE IP_NO=? "
                AddParam(dbCommand, "?", PtNoIPNo)
                sql = sql & "  ) "
                dbCommand.CommandText = sql
                _Ptno = dbCommand.ExecuteScalar
                rsptno = cpatientdAL.GetPatientById(_Ptno, OPIP, PtNoIPNo, "", "")
            End If

            ' An unknown patient leaves rsptno empty, and the method returns an empty table.
            ' Callers treat that as the signal to use the default range row.
            If rsptno.Rows.Count > 0 Then
                Monthage = 0
                yearage = 0
                pageage = 0
                dayage = 0

                ' With a date of birth, age in days is the time elapsed until now. Assigning the
                ' Double TotalDays to an Integer rounds to the nearest whole day, so 400.6 days
                ' becomes 401.
                If Not IsDBNull(rsptno.Rows(0)("PTD_DOB")) Then
                    RegDate = rsptno.Rows(0)("PTD_DOB")
                    dayage = (DateTime.Now - RegDate).TotalDays
                Else
                    If Not IsDBNull(rsptno.Rows(0)("PTN_DAYAGE")) Then
                        dayage = CInt(rsptno.Rows(0)("PTN_DAYAGE"))
                    End If
                    If Not IsDBNull(rsptno.Rows(0)("PTN_MONTHAGE")) Then
                        Monthage = CInt(rsptno.Rows(0)("PTN_MONTHAGE"))
                    End If
                    If Not IsDBNull(rsptno.Rows(0)("PTN_YEARAGE")) Then
                        yearage = CInt(rsptno.Rows(0)("PTN_YEARAGE"))
                    End If
                    ' Without a date of birth, the stored age parts are combined using 30-day
                    ' months and 365-day years. Example: 2 years, 3 months and 10 days give 10 +
                    ' 90 + 730 = 830 days. Parts stored as NULL count as 0.
                    dayage = dayage + (Monthage * 30) + (yearage * 365)
                End If

                ' PTC_SEX is used as stored. A NULL sex leaves _Gender empty; Oracle binds that as
                ' NULL, so only 'B' rows can match below.
                If Not IsDBNull(rsptno.Rows(0)("PTC_SEX")) Then
                    _Gender = rsptno.Rows(0)("PTC_SEX")
                End If

                ' The IP path left its IP_NO parameter on the command. Clearing it makes the
                ' gender value the only placeholder of the next query.
                dbCommand.Parameters.Clear()
                sql = " SELECT vnc_gender As gender, AG_CODE"
                sql = sql & "   FROM vital_normvalue"
                sql = sql & " WHERE AG_CODE IN"
                sql = sql & " (SELECT AG_CODE"
                sql = sql & "  FROM pat_agegroup"
                ' dayage is inserted as a literal and must fall within an age group's inclusive
                ' AGN_LLIMIT to AGN_ULIMIT bounds. Example: 830 days matches a group with limits
                ' 731 and 1095. If two groups' bounds overlap, rows of both are returned.
                sql = sql & " WHERE AGN_LLIMIT <=" & dayage
                sql = sql & "  AND AGN_ULIMIT   >=" & dayage
                sql = sql & "  )"
                ' A range row qualifies when it is for the patient's sex or for both sexes ('B'),
                ' so one patient can match two rows of the same age group.
                sql = sql & " AND (vnc_gender=? OR vnc_gender  ='B')"
                AddParam(dbCommand, "?", _Gender)
                dbCommand.CommandText = sql
                dbDataReader = dbCommand.ExecuteReader
                Using dbDataReader
                    rsAgeNGender.Load(dbDataReader)
                End Using
            End If
            dbConnection.Close()
            Return rsAgeNGender
        Catch ex As Exception
            appSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            dbCommand.Dispose()
            dbConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns all of the patient's nurse-assessment readings, newest entry first, each paired with
    ''' the patient's normal and panic limits. Readings come from every hospital that has a
    ''' CLINICALPARAM row. Unlike Retrieve, there is no ROWNUM cap and no date filter, and every
    ''' reading is defaulted to 0.
    ''' </summary>
    Public Function RetrieveVitalsPanicAlert(ByVal PatientNo As String) As DataTable
        Dim appSettings As New AppSettings
        Dim dbConnection As New OleDb.OleDbConnection
        Dim dbCommand As New OleDb.OleDbCommand
        Dim dbDataReader As OleDb.OleDbDataReader
        Dim rsAgeNGender As New DataTable
        Dim RegDate As DateTime
        Dim dayage As Integer
        Dim Monthage As Integer
        Dim yearage As Integer
        Dim pageage As Integer
        Dim sql = ""
        Dim _OldMethod As Boolean
        _OldMethod = True

        Dim DrAgegrouWisedata As DataTable
        DrAgegrouWisedata = New DataTable
        Try
            sClinicalUser = appSettings.GetClinicalUser()
            _OldMethod = appSettings.GetVitalsOldMethod()
            DrAgegrouWisedata = getAgeGroupandGenderbyPatientNo(PatientNo, "OP")
            dbConnection.ConnectionString = appSettings.GetConnectionString
            dbConnection.Open()
            dbCommand.Connection = dbConnection


            sql = " Select A.*, "
            sql += " B.TEMP_PANIC_MIN TEMP_PANIC_MIN ,  "
            sql += " B.TEMP_PANIC_MAX TEMP_PANIC_MAX, "
            sql += " B.TEMP_NORM_MIN TEMP_NORM_MIN, "
            sql += " B.TEMP_NORM_MAX TEMP_NORM_MAX, "
            sql += " B.TEMP_PANIC_MIN TEMP_PANIC_MIN ,  "
            sql += " B.TEMP_PANIC_MAX TEMP_PANIC_MAX, "
            sql += " B.TEMP_NORM_MIN TEMP_NORM_MIN, "
            sql += " B.TEMP_NORM_MAX TEMP_NORM_MAX, "
            sql += "  B.PULSE_PANIC_MIN , B.PULSE_PANIC_MAX , B.PULSE_NORM_MIN , B.PULSE_NORM_MAX , "
            sql += "  B.RESP_PANIC_MIN , B.RESP_PANIC_MAX , B.RESP_NORM_MIN , B.RESP_NORM_MAX , "
            sql += "  B.DBP_PANIC_MIN , B.DBP_PANIC_MAX ,B.DBP_NORM_MIN , B.DBP_NORM_MAX , "
            sql += "  B.SBP_PANIC_MIN , B.SBP_PANIC_MAX , B.SBP_NORM_MIN , B.SBP_NORM_MAX , "
            sql += "  B.WEIGHT_MIN, B.WEIGHT_MAX, B.WEIGHT_PANIC_MIN, B.WEIGHT_PANIC_MAX, "
            sql += "  B.HEIGHT_MIN, B.HEIGHT_MAX, B.HEIGHT_PANIC_MIN, B.HEIGHT_PANIC_MAX,"
            sql += "  B.HR_MIN, B.HR_MAX,B.HR_PANIC_MIN,B.HR_PANIC_MAX, "
            sql += "  B.HEADC_MIN, B.HEADC_MAX,B.HEADC_PANIC_MIN, B.HEADC_PANIC_MAX,"
            sql += "  B.BIRTHWEIGHT_MIN, B.BIRTHWEIGHT_MAX,B.BIRTHWEIGHT_PANIC_MIN,B.BIRTHWEIGHT_PANIC_MAX,  "
            sql += "  B.WAISTC_MIN, B.WAISTC_MAX,B.WAISTC_PANIC_MIN,B.WAISTC_PANIC_MAX, "
            sql += "  B.VNN_EWSNORM_MIN, B.VNN_EWSNORM_MAX,B.VNN_EWSPANIC_MIN,B.VNN_EWSPANIC_MAX, "
            sql += "  B.HIPC_MIN, B.HIPC_MAX,B.HIPC_PANIC_MIN,B.HIPC_PANIC_MAX, "
            sql += "  B.MIDARM_MIN, B.MIDARM_MAX,B.MIDARM_PANIC_MIN, B.MIDARM_PANIC_MAX,"
            sql += "  B.HEADNECKC_MIN, B.HEADNECKC_MAX,B.HEADNECKC_PANIC_MIN,B.HEADNECKC_PANIC_MAX, "
            sql += "  B.SPO2_PANIC_MIN, B.SPO2_PANIC_MAX, B.SPO2_NORM_MIN, B.SPO2_NORM_MAX, "
            sql += "  B.CRT_MIN, B.CRT_MAX,B.CRT_PANIC_MIN, B.CRT_PANIC_MAX, "
            sql += "  B.BLOODGLUCOSE_MIN, B.BLOODGLUCOSE_MAX,B.BLOODGLUCOSE_PANIC_MIN, B.BLOODGLUCOSE_PANIC_MAX, "
            sql += "  B.PAINSCORE_MIN, B.PAINSCORE_MAX,B.PAINSCORE_PANIC_MIN, B.PAINSCORE_PANIC_MAX "
            sql += "  from (  "
            sql += " Select NA_CODE,NA_SLNO,NVL(h.UNIT_TEMP,'F') UNIT_TEMP,"
            sql += " nvl(OPN_TEMPRATURE,0) Temperature,"
            sql += " nvl(OPN_PULSE,0) Pulse,nvl(OPN_RESPIRATION,0) Respiration,  nvl(OPN_SBP,0) SBP,nvl(OPN_DBP,0) DBP,nvl(OPN_WEIGHT,0) Weight,  "
            sql += "nvl(OPN_HEIGHT,0) Height,nvl(BMI,0) BMI,nvl(HR,0) HR,nvl(HC,0) HEADC,nvl(OPN_BIRTHWEIGHT,0) BirthWeight,nvl(WC,0) WaistC, nvl(NAC_EWS,0)  EWS,nvl(HIP_CIRC,0) HIPC,nvl(MIDARM_CIRC,0) MIDARMC,nvl(HEADNECK_CIRC,0) HEADNECKC,  "
            sql += " nvl(SPO2,0) SPO2,nvl(CRT,0) CRT,nvl(BLOOD_GLUCOSE,0) BGLEVEL,nvl(PAINSCORE_VITAL,0) PAINSCORE, VSD_DATE,VSC_SLNO,PT_NO,N.US_CODE,ENT_DATE, U.USC_NAME UserName   "
            sql += " from " & sClinicalUser & "nurse_assessment N, users U," & sClinicalUser & "CLINICALPARAM h where N.US_CODE=U.US_CODE and PT_NO=? and ENT_DATE is not null and h.MH_CODE=n.nac_mhcode "
            AddParam(dbCommand, "?", PatientNo)
            sql += " order by ENT_DATE desc "
            '-------GET the NursesAsses previous Row Data-----------------

            sql += "  ) A,  VITAL_NORMVALUE B WHERE"
            If DrAgegrouWisedata.Rows.Count > 0 Then
                sql = sql & " B.AG_CODE=?  "
                AddParam(dbCommand, "?", DrAgegrouWisedata.Rows(0).Item("AG_CODE"))
                sql = sql & " AND B.VNC_gender=?"
                AddParam(dbCommand, "?", DrAgegrouWisedata.Rows(0).Item("gender"))
            Else
                sql += " B.AG_CODE is null  "
                sql += " AND B.VNC_gender='B'"
            End If
            dbCommand.CommandText = sql
            dbDataReader = dbCommand.ExecuteReader
            Using dbDataReader
                rsAgeNGender.Load(dbDataReader)
            End Using
            dbConnection.Close()
            Return rsAgeNGender
        Catch ex As Exception
            appSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            dbCommand.Dispose()
            dbConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Inpatient counterpart of RetrieveVitalsPanicAlert. It reads patvitalsigns rows for one IP
    ''' number instead of nurse assessments, and it chooses the range row through the 'IP' route of
    ''' the age-group lookup.
    ''' </summary>
    Public Function RetrieveVitalsPanicAlertIP(ByVal IPno As String) As DataTable
        Dim appSettings As New AppSettings
        Dim dbConnection As New OleDb.OleDbConnection
        Dim dbCommand As New OleDb.OleDbCommand
        Dim dataTable As New DataTable
        Dim sql = ""
        Dim _OldMethod As Boolean
        _OldMethod = True

        Dim dbDataReader As OleDb.OleDbDataReader
        Dim DrAgegrouWisedata As DataTable
        DrAgegrouWisedata = New DataTable
        Try

            sClinicalUser = appSettings.GetClinicalUser()
            _OldMethod = appSettings.GetVitalsOldMethod()
            ' The 'IP' route resolves the inpatient number to its patient before age and sex are
            ' worked out.
            DrAgegrouWisedata = getAgeGroupandGenderbyPatientNo(IPno, "IP")
            dbConnection.ConnectionString = appSettings.GetConnectionString
            dbConnection.Open()
            dbCommand.Connection = dbConnection


            sql = "  Select A.*,  "
            ' The temperature limit columns are written without the B. prefix. They still resolve
            ' to B because subquery A exposes no columns of those names.
            sql += "  TEMP_PANIC_MIN ,  "
            sql += "  TEMP_PANIC_MAX, "
            sql += "  TEMP_NORM_MIN, "
            sql += "  TEMP_NORM_MAX, "
            sql += "  B.PULSE_PANIC_MIN , B.PULSE_PANIC_MAX , B.PULSE_NORM_MIN , B.PULSE_NORM_MAX ,  "
            sql += "  B.RESP_PANIC_MIN , B.RESP_PANIC_MAX , B.RESP_NORM_MIN , B.RESP_NORM_MAX ,  "
            sql += "  B.DBP_PANIC_MIN , B.DBP_PANIC_MAX ,B.DBP_NORM_MIN , B.DBP_NORM_MAX ,  "
            sql += "  B.SBP_PANIC_MIN , B.SBP_PANIC_MAX , B.SBP_NORM_MIN , B.SBP_NORM_MAX ,  "
            sql += "  B.WEIGHT_MIN, B.WEIGHT_MAX, B.WEIGHT_PANIC_MIN, B.WEIGHT_PANIC_MAX,  "
            sql += "  B.HEIGHT_MIN, B.HEIGHT_MAX, B.HEIGHT_PANIC_MIN, B.HEIGHT_PANIC_MAX, "
            sql += "  B.HR_MIN, B.HR_MAX,B.HR_PANIC_MIN,B.HR_PANIC_MAX,  "
            sql += "  B.HEADC_MIN, B.HEADC_MAX,B.HEADC_PANIC_MIN, B.HEADC_PANIC_MAX, "
            sql += "  B.BIRTHWEIGHT_MIN, B.BIRTHWEIGHT_MAX,B.BIRTHWEIGHT_PANIC_MIN,B.BIRTHWEIGHT_PANIC_MAX,   "
            sql += "  B.WAISTC_MIN, B.WAISTC_MAX,B.WAISTC_PANIC_MIN,B.WAISTC_PANIC_MAX,  "
            sql += "  B.VNN_EWSNORM_MIN, B.VNN_EWSNORM_MAX,B.VNN_EWSPANIC_MIN,B.VNN_EWSPANIC_MAX, "
            sql += "  B.HIPC_MIN, B.HIPC_MAX,B.HIPC_PANIC_MIN,B.HIPC_PANIC_MAX,  "
            sql += "  B.MIDARM_MIN, B.MIDARM_MAX,B.MIDARM_PANIC_MIN, B.MIDARM_PANIC_MAX, "
            sql += "  B.HEADNECKC_MIN, B.HEADNECKC_MAX,B.HEADNECKC_PANIC_MIN,B.HEADNECKC_PANIC_MAX,  "
            sql += "  B.SPO2_PANIC_MIN, B.SPO2_PANIC_MAX, B.SPO2_NORM_MIN, B.SPO2_NORM_MAX,  "
            sql += "  B.CRT_MIN, B.CRT_MAX,B.CRT_PANIC_MIN, B.CRT_PANIC_MAX,  "
            sql += "  B.BLOODGLUCOSE_MIN, B.BLOODGLUCOSE_MAX,B.BLOODGLUCOSE_PANIC_MIN, B.BLOODGLUCOSE_PANIC_MAX,  "
            sql += "  B.PAINSCORE_MIN, B.PAINSCORE_MAX,B.PAINSCORE_PANIC_MIN, B.PAINSCORE_PANIC_MAX  "
            sql += "  from (   "
            sql += " Select VT_SLNO,NVL(h.UNIT_TEMP,'F') UNIT_TEMP, "
            sql += " nvl(VTN_TEMPRATURE,0) Temperature,"
            ' Farenheat treats the stored temperature as Celsius and computes value × 9 / 5 + 32,
            ' rounded to two places. Example: 37 gives 98.6 and 38.5 gives 101.3. A missing
            ' temperature becomes 0 and therefore 32.
            sql += " round(((NVL (VTN_TEMPRATURE, 0)* 9 / 5)+32),2) Farenheat, "
            sql += " nvl(VTN_PULSE,0) Pulse,nvl(VTN_RESPIRATION,0) Respiration,  nvl(VTN_SBP,0) SBP,nvl(VTN_DBP,0) DBP,nvl(VTN_WEIGHT,0) Weight,   "
            ' VTD_DATE is aliased VSD_DATE, so this result carries the same date column name as
            ' the outpatient readers. APGAR and abdominal girth readings are included in this
            ' inpatient query.
            sql += "nvl(VTN_HEIGHT,0) Height,nvl(VTN_BMI,0) BMI,nvl(VTN_HC,0) HEADC,nvl(VTN_APGAR,0) Apgar,nvl(VTN_ABDOMGIRTH,0) ABDOMGIRTH,N.VTD_DATE VSD_DATE,N.US_CODE,U.USC_NAME UserName    "
            ' The ORDER BY inside the subquery puts the newest VTD_DATE first, and nothing caps
            ' the row count.
            sql = sql & " from patvitalsigns N, users U," & sClinicalUser & "CLINICALPARAM h where N.US_CODE=U.US_CODE and N.IP_NO=? and h.MH_CODE=n.VTC_MHCODE order by N.VTD_DATE desc  "
            AddParam(dbCommand, "?", IPno)


            sql = sql & "  ) A,  VITAL_NORMVALUE B WHERE "
            If DrAgegrouWisedata.Rows.Count > 0 Then
                sql = sql & " B.AG_CODE=?  "
                AddParam(dbCommand, "?", DrAgegrouWisedata.Rows(0).Item("AG_CODE"))
                sql = sql & " AND B.VNC_gender=?"
                AddParam(dbCommand, "?", DrAgegrouWisedata.Rows(0).Item("gender"))
            Else
                sql += " B.AG_CODE is null  "
                sql += " AND B.VNC_gender='B'"
            End If
            dbCommand.CommandText = sql

            dbDataReader = dbCommand.ExecuteReader
            Using dbDataReader
                dataTable.Load(dbDataReader)
            End Using
            dbConnection.Close()
            Return dataTable
        Catch ex As Exception
            appSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            dbCommand.Dispose()
            dbConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns a one-column table with the BMI of the patient's latest nurse assessment for a
    ''' doctor. It works in two steps: it finds the highest NA_SLNO, then reads that row's BMI.
    ''' followup 'Y' searches all of the doctor's visits; any other value limits both steps to
    ''' VisitNo.
    ''' </summary>
    Public Function GetBMIDetails(ByVal PtNo As String, ByVal VisitNo As String, ByVal DoCode As String, Optional ByVal followup As String = "") As DataTable
        Dim appSettings As New AppSettings
        Dim dbConnection As New OleDb.OleDbConnection
        Dim dbCommand As New OleDb.OleDbCommand
        Dim dbDataReader As OleDb.OleDbDataReader
        Dim dataTable As New DataTable
        Dim sql = ""
        Dim NaSlno As String
        Dim slno As String = ""
        NaSlno = ""
        Try
            sClinicalUser = appSettings.GetClinicalUser()
            dbConnection.ConnectionString = appSettings.GetConnectionString
            dbConnection.Open()
            dbCommand.Connection = dbConnection
            If followup = "Y" Then
                slno = "SELECT MAX(NA_SLNO) FROM " & sClinicalUser & "NURSE_ASSESSMENT WHERE PT_NO=? AND DO_CODE=?"
                AddParam(dbCommand, "?", PtNo)
                AddParam(dbCommand, "?", DoCode)
            Else
                slno = "SELECT MAX(NA_SLNO) FROM " & sClinicalUser & "NURSE_ASSESSMENT WHERE PT_NO=? AND DO_CODE=? AND VSC_SLNO=?"
                AddParam(dbCommand, "?", PtNo)
                AddParam(dbCommand, "?", DoCode)
                AddParam(dbCommand, "?", VisitNo)
            End If

            dbCommand.CommandText = slno
            ' MAX over no rows returns a single NULL, which ExecuteScalar hands back as DBNull.
            ' Its ToString is an empty string, so NaSlno becomes empty and the BMI query that
            ' follows returns no rows.
            NaSlno = dbCommand.ExecuteScalar.ToString()

            ' Removes the first query's parameters so that PtNo, DoCode and NaSlno bind to the
            ' three ? of the BMI query in that order. VisitNo follows when its condition is
            ' appended. NVL(BMI,'0') reports a missing BMI as '0'.
            dbCommand.Parameters.Clear()
            ' The BMI query filters on VisitNo only in the visit-specific form. With followup
            ' "Y", the latest NA_SLNO found above may belong to any of the doctor's visits.
            sql = "SELECT NVL(BMI,'0') AS BMI FROM " & sClinicalUser & "NURSE_ASSESSMENT WHERE PT_NO=? AND DO_CODE=? AND NA_SLNO=?"
            AddParam(dbCommand, "?", PtNo)
            AddParam(dbCommand, "?", DoCode)
            AddParam(dbCommand, "?", NaSlno)
            If followup <> "Y" Then
                sql = sql & " AND VSC_SLNO=?"
                AddParam(dbCommand, "?", VisitNo)
            End If
            dbCommand.CommandText = sql
            dbDataReader = dbCommand.ExecuteReader
            Using dbDataReader
                dataTable.Load(dbDataReader)
            End Using
            dbConnection.Close()
            Return dataTable
        Catch ex As Exception
            appSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            dbCommand.Dispose()
            dbConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns all columns of the VITAL_NORMVALUE rows stored for an exact gender and age group. An
    ''' empty GenderWise matches rows whose gender is NULL or 'B', and an empty AgeGrpWise matches a
    ''' NULL ag_code. Calling it with no arguments therefore returns the default range row.
    ''' </summary>
    Public Function CheckVitalsRangedata(Optional ByVal AgeGrpWise As String = "", Optional ByVal GenderWise As String = "") As DataTable
        Dim appSettings As New AppSettings
        Dim dbConnection As New OleDb.OleDbConnection
        Dim dbCommand As New OleDb.OleDbCommand
        Dim dbDataReader As OleDb.OleDbDataReader
        Dim dataTable As New DataTable
        Dim _OldMethod As Boolean = True
        Dim sql = ""
        Try
            sClinicalUser = appSettings.GetClinicalUser()
            _OldMethod = appSettings.GetVitalsOldMethod()
            dbConnection.ConnectionString = appSettings.GetConnectionString
            dbConnection.Open()
            dbCommand.Connection = dbConnection

            sql = " Select * from  VITAL_NORMVALUE "
            sql += " WHERE "
            ' Gender is written first here, so its placeholder is added before the age group's.
            ' Swapping the two blocks would require swapping the AddParam calls.
            If GenderWise <> "" Then
                sql = sql & " VNC_gender=?"
                AddParam(dbCommand, "?", GenderWise)
            Else
                sql += " (VNC_gender is null or VNC_gender='B')"
            End If
            If AgeGrpWise <> "" Then
                sql = sql & " AND ag_code = ?"
                AddParam(dbCommand, "?", AgeGrpWise)
            Else
                sql += " AND ag_code is null"
            End If
            dbCommand.CommandText = sql

            dbDataReader = dbCommand.ExecuteReader
            Using dbDataReader
                dataTable.Load(dbDataReader)
            End Using
            dbConnection.Close()
            Return dataTable
        Catch ex As Exception
            appSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            dbCommand.Dispose()
            dbConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Builds one UNION ALL query over the columns named in SColumnList. For each column it returns
    ''' up to nRows of the patient's most recent non-zero values in NURSE_ASSESSMENT at the session
    ''' hospital. Each row carries VITALNAME, the assessment keys, the value as a number, entry
    ''' date, user name and code, and a temperature unit defaulting to 'C'.
    ''' </summary>
    Public Function RetrieveTopNRowsOfVitals(ByVal PatientNo As String, ByVal SColumnList As String, Optional ByVal nRows As Integer = 5, Optional ByVal FromDate As Date = #12:00:00 AM#, Optional ByVal Todate As Date = #12:00:00 AM#, Optional ByVal VisitNo As String = "", Optional ByVal MultiVitals As String = "", Optional ByVal DoCode As String = "") As DataTable
        Dim appSettings As New AppSettings
        Dim dbConnection As New OleDb.OleDbConnection
        Dim dbCommand As New OleDb.OleDbCommand
        Dim dbDataReader As OleDb.OleDbDataReader
        Dim dataTable As New DataTable
        Dim sql = ""
        Dim colNames As String = ""
        Dim _OldMethod As Boolean = True
        Dim TempColNames() As String
        Dim item As String
        Try
            sClinicalUser = appSettings.GetClinicalUser()
            _OldMethod = appSettings.GetVitalsOldMethod()
            dbConnection.ConnectionString = appSettings.GetConnectionString
            dbConnection.Open()
            dbCommand.Connection = dbConnection
            ' The list is split on commas, and each piece becomes one SELECT block. Example:
            ' 'OPN_PULSE,SPO2' with nRows 5 yields two blocks and at most 10 rows, tagged
            ' 'OPN_PULSE' and 'SPO2'.
            TempColNames = SColumnList.ToString.Split(",")

            For Each item In TempColNames
                ' Column names are inserted into the SQL text, so each must consist only of
                ' letters, digits and underscores. An empty list fails this check too, because
                ' Split returns one empty string. The ArgumentException is caught below and
                ' logged, and the method returns Nothing.
                If Not Regex.IsMatch(item.Trim(), "^[A-Za-z0-9_]+$") Then
                    Throw New ArgumentException("Invalid vital column name.")
                End If

                ' Every block after the first is preceded by UNION ALL, so rows from different
                ' columns are appended without duplicates being removed.
                If item <> TempColNames(0).ToString Then
                    sql += "UNION ALL   "
                End If
                sql += "SELECT * FROM (  "
                sql = sql & "SELECT '" & item & "' VITALNAME,"
                sql += " N.NA_CODE,N.NA_SLNO, "
                ' Temperature is read through nvl(...,0). Every other column goes through
                ' TO_NUMBER, so a stored value that is not numeric makes the whole query fail.
                If item = "OPN_TEMPRATURE" Then
                    sql += " nvl(N.OPN_TEMPRATURE,0) VITALVALUE,"
                Else
                    sql = sql & "TO_NUMBER(N." & item & ") VITALVALUE, "
                End If

                sql += "N.ENT_DATE,U.USC_NAME,N.US_CODE EnteredUser,nvl(N.NAC_TEMPUNIT,'C') TempUnit "
                sql = sql & "FROM " & sClinicalUser & " NURSE_ASSESSMENT N, USERS U ," & sClinicalUser & " CLINICALPARAM C  "
                sql = sql & "WHERE N.PT_NO =?  "
                ' The placeholders repeat in every block, so the parameters are appended again on
                ' each pass in the same order: PatientNo, hospital code, then VisitNo and DoCode
                ' when used. With two columns, the command ends up with two full sets in sequence.
                AddParam(dbCommand, "?", PatientNo)
                sql += "AND N.ENT_DATE IS NOT NULL  "
                sql = sql & "AND N.NAC_MHCODE=?  "
                AddParam(dbCommand, "?", HttpContext.Current.Session("hoCode"))
                sql += "AND C.MH_CODE=N.NAC_MHCODE "
                ' When Todate is set, FromDate and Todate bound VSD_DATE from both sides as
                ' dd/MM/yyyy dates at midnight. With the default zero-tick Todate, neither bound
                ' is added.
                If Not IsNothing(Todate) AndAlso Todate.Ticks > 0 Then
                    sql = sql & " AND VSD_DATE>=to_date('" & FromDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy') "
                End If
                If Not IsNothing(Todate) AndAlso Todate.Ticks > 0 Then
                    sql = sql & " AND VSD_DATE<=to_date('" & Todate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy') "
                End If
                ' NVL(...,0)>0 drops NULL and zero readings, so a column with nothing recorded
                ' contributes no rows rather than rows of 0.
                sql = sql & "AND NVL(N." & item & ",0)>0  "
                sql += "AND U.US_CODE=N.US_CODE  "
                If MultiVitals = "Y" Then
                    sql = sql & " AND VSC_SLNO = ? "
                    AddParam(dbCommand, "?", VisitNo)
                End If

                If DoCode <> "" Then
                    sql = sql & " AND N.DO_CODE = ? "
                    AddParam(dbCommand, "?", DoCode)
                End If
                sql += "ORDER BY N.ENT_DATE DESC   "
                ' Oracle top-N form: each block is sorted newest ENT_DATE first inside a subquery,
                ' and ROWNUM is applied outside it. Each column therefore keeps its own latest
                ' nRows values.
                sql = sql & ")WHERE ROWNUM<=" & nRows & "  "

            Next
            dbCommand.CommandText = sql
            dbDataReader = dbCommand.ExecuteReader
            Using dbDataReader
                dataTable.Load(dbDataReader)
            End Using
            dbConnection.Close()
            Return dataTable
        Catch ex As Exception
            appSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            dbCommand.Dispose()
            dbConnection.Dispose()
        End Try
    End Function
    ''Added for First Tab binding 
    Public Function FetchVitalsAsPerNaSlno(ByVal NaCode As String, ByVal NaSlno As String) As DataTable
        ' Returns the raw readings of one nurse assessment, identified by NA_CODE and NA_SLNO and
        ' limited to the session hospital. Columns keep their stored names rather than the aliases
        ' the other readers use.
        Dim appSettings As New AppSettings
        Dim dbConnection As New OleDb.OleDbConnection
        Dim dbCommand As New OleDb.OleDbCommand
        Dim dbDataReader As OleDb.OleDbDataReader
        Dim dataTable As New DataTable
        Dim sql = ""
        Dim _OldMethod As Boolean = True
        Try
            sClinicalUser = appSettings.GetClinicalUser()
            _OldMethod = appSettings.GetVitalsOldMethod()
            dbConnection.ConnectionString = appSettings.GetConnectionString
            dbConnection.Open()
            dbCommand.Connection = dbConnection

            sql += "SELECT "
            sql += " nvl(OPN_TEMPRATURE,0) OPN_TEMPRATURE,"
            sql += " OPN_PULSE,OPN_RESPIRATION,OPN_SBP,OPN_DBP,OPN_WEIGHT,OPN_HEIGHT,BMI,NAN_BSA,HR,HC "
            ' Only temperature is nvl-defaulted; other readings stay NULL when unrecorded. The
            ' temperature unit is read from the assessment row itself and defaults to 'C'. The
            ' panel readers instead take UNIT_TEMP from CLINICALPARAM and default to 'F'.
            sql += ",OPN_BIRTHWEIGHT,WC,HIP_CIRC,MIDARM_CIRC,HEADNECK_CIRC,SPO2,CRT,BLOOD_GLUCOSE,PAINSCORE_VITAL,NAC_EWS,NVL(NAC_TEMPUNIT,'C') tempUnit "

            sql = sql & "FROM " & sClinicalUser & " NURSE_ASSESSMENT," & sClinicalUser & " CLINICALPARAM C  "
            sql += "WHERE "
            ' Three placeholders, bound as NaCode, NaSlno, then the session hospital code. The
            ' CLINICALPARAM join only requires that the hospital has a parameter row.
            sql = sql & "NA_CODE=? AND NA_SLNO=? AND NAC_MHCODE=? AND C.MH_CODE=NAC_MHCODE "
            AddParam(dbCommand, "?", NaCode)
            AddParam(dbCommand, "?", NaSlno)
            AddParam(dbCommand, "?", HttpContext.Current.Session("hoCode"))

            dbCommand.CommandText = sql

            dbDataReader = dbCommand.ExecuteReader
            Using dbDataReader
                dataTable.Load(dbDataReader)
            End Using
            dbConnection.Close()
            Return dataTable
        Catch ex As Exception
            appSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            dbCommand.Dispose()
            dbConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the vital layout of one department, ordered by DVN_ORDER: each vital's type, display
    ''' order and OP and IP activity flags.
    ''' </summary>
    Public Function GetDeptVitalsMappingData(ByVal DpCode As String, Optional ByVal _OpOnly As Boolean = False, Optional ByVal _IpOnly As Boolean = False) As DataTable
        Dim appSettings As New AppSettings
        Dim dbConnection As New OleDb.OleDbConnection
        Dim dbCommand As New OleDb.OleDbCommand
        Dim dbDataReader As OleDb.OleDbDataReader
        Dim dataTable As New DataTable
        Dim sql = ""
        Try
            dbConnection.ConnectionString = appSettings.GetConnectionString
            dbConnection.Open()
            dbCommand.Connection = dbConnection
            sql = "SELECT DP_CODE,DVC_TYPE,DVN_ORDER,DVC_OPACTIVE,DVC_IPACTIVE FROM DEPTVITALS WHERE " & _
                  "DP_CODE=? "
            AddParam(dbCommand, "?", DpCode)
            ' The two filters are exclusive: if both _OpOnly and _IpOnly are True, only the OP
            ' flag is checked. With both False, every mapped vital is returned regardless of its
            ' flags.
            If _OpOnly = True Then
                sql = sql & " AND DVC_OPACTIVE='Y' "
            ElseIf _IpOnly = True Then
                sql = sql & " AND DVC_IPACTIVE='Y' "
            End If
            sql = sql & " ORDER BY DVN_ORDER ASC "
            dbCommand.CommandText = sql
            dbDataReader = dbCommand.ExecuteReader
            Using dbDataReader
                dataTable.Load(dbDataReader)
            End Using
            dbConnection.Close()
            Return dataTable
        Catch ex As Exception
            appSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            dbCommand.Dispose()
            dbConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Replaces a department's vital layout inside one transaction: it deletes all of its
    ''' DEPTVITALS rows, then inserts one row per DTO. Returns True on commit. On failure it rolls
    ''' back and logs, then reaches the end without a Return, so the Boolean default False is
    ''' returned.
    ''' </summary>
    Public Function SaveDeptVitalsmapping(ByVal _VitalItemsDtoList As List(Of VitalsDto), ByVal DpCode As String) As Boolean

        Dim dbTransaction As OleDb.OleDbTransaction
        Dim appSettings As New AppSettings
        Dim DB As New ClassDbFunctions
        Dim dbConnection As New OleDb.OleDbConnection
        Dim dbCommand As New OleDb.OleDbCommand
        Dim sql = ""
        Try
            dbConnection.ConnectionString = appSettings.GetConnectionString
            dbConnection.Open()
            dbCommand.Connection = dbConnection
            dbTransaction = dbConnection.BeginTransaction()
            dbCommand.Transaction = dbTransaction

            ' Because the delete comes first, the list passed in becomes the complete layout. An
            ' empty list leaves the department with no mapped vitals.
            sql = "DELETE FROM DEPTVITALS WHERE DP_CODE=?"
            AddParam(dbCommand, "?", DpCode)
            dbCommand.CommandText = sql
            dbCommand.ExecuteNonQuery()

            ''Inserting Vital Items Needed For Department

            Dim dto As VitalsDto
            For Each dto In _VitalItemsDtoList
                Dim _dto As VitalsDto = dto
                sql = "  INSERT INTO DEPTVITALS " & _
                        "(DP_CODE,DVC_TYPE,DVN_ORDER,DVC_OPACTIVE,DVC_IPACTIVE) " & _
                        "VALUES" & _
                            "(?,?,?,?,?)   "
                ' Clearing at the top of each pass removes the delete's DpCode parameter on the
                ' first pass and the previous row's five on later passes. Exactly five values then
                ' bind to the five ? marks.
                dbCommand.Parameters.Clear()
                AddParam(dbCommand, "?", DpCode)
                AddParam(dbCommand, "?", _dto.DvcType)
                AddParam(dbCommand, "?", _dto.DvnOrder)
                AddParam(dbCommand, "?", _dto.DvcOpActive)
                AddParam(dbCommand, "?", _dto.DvcIpActive)
                dbCommand.CommandText = sql
                dbCommand.ExecuteNonQuery()
                _dto = Nothing
            Next

            ' Commit runs only after every insert has succeeded. If a row fails, the rollback
            ' leaves the earlier layout untouched.
            dbTransaction.Commit()
            dbConnection.Close()
            Return True
        Catch ex As Exception
            If dbTransaction IsNot Nothing Then dbTransaction.Rollback()
            appSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
        Finally
            dbCommand.Dispose()
            dbConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns every nurse-assessment reading of the patient at the session hospital, all defaulted
    ''' to 0. Readings can be bounded by FromDate and Todate on VSD_DATE. No ordering or row cap is
    ''' applied.
    ''' </summary>
    Public Function RetrieveDataForChartView(ByVal PatientNo As String, Optional ByVal FromDate As Date = #12:00:00 AM#, Optional ByVal Todate As Date = #12:00:00 AM#) As DataTable
        Dim appSettings As New AppSettings
        Dim dbConnection As New OleDb.OleDbConnection
        Dim dbCommand As New OleDb.OleDbCommand
        Dim dbDataReader As OleDb.OleDbDataReader
        Dim dataTable As New DataTable
        Dim _OldMethod As Boolean = True
        Dim sql = ""

        Try
            'Get data from NURSE_ASSESSMENT table
            sClinicalUser = appSettings.GetClinicalUser()
            _OldMethod = appSettings.GetVitalsOldMethod()
            dbConnection.ConnectionString = appSettings.GetConnectionString
            dbConnection.Open()
            dbCommand.Connection = dbConnection
            sql = "SELECT "
            sql += " nvl(OPN_TEMPRATURE,0) Temperature,"
            sql += " nvl(OPN_PULSE,0) Pulse,nvl(OPN_RESPIRATION,0) Respiration,  nvl(OPN_SBP,0) SBP,nvl(OPN_DBP,0) DBP,nvl(OPN_WEIGHT,0) Weight,  "
            ' EWS is passed through TO_NUMBER so the column comes back numeric like the other
            ' readings.
            sql += "nvl(OPN_HEIGHT,0) Height,nvl(BMI,0) BMI,nvl(NAN_BSA,0) BSA,nvl(HR,0) HR,nvl(HC,0) HEADC,nvl(OPN_BIRTHWEIGHT,0) BirthWeight,nvl(WC,0) WaistC, TO_NUMBER(nvl(NAC_EWS,0)) EWS,nvl(HIP_CIRC,0) HIPC,nvl(MIDARM_CIRC,0) MIDARMC,nvl(HEADNECK_CIRC,0) HEADNECKC,  "
            sql += " nvl(SPO2,0) SPO2,nvl(CRT,0) CRT,nvl(BLOOD_GLUCOSE,0) BGLEVEL,nvl(PAINSCORE_VITAL,0) PAINSCORE, VSD_DATE,VSC_SLNO,PT_NO,N.US_CODE,ENT_DATE, U.USC_NAME UserName   "

            ' Placeholders are PatientNo, then the session hospital code. The date bounds that
            ' follow are literals and add no parameters.
            sql = sql & " from " & sClinicalUser & "nurse_assessment N, users U," & sClinicalUser & "CLINICALPARAM h where N.US_CODE=U.US_CODE and PT_NO=? and ENT_DATE is not null and h.MH_CODE=n.nac_mhcode AND n.nac_mhcode=?"
            AddParam(dbCommand, "?", PatientNo)
            AddParam(dbCommand, "?", HttpContext.Current.Session("hoCode"))
            ' When Todate is set, FromDate gives the lower bound and Todate the upper. With the
            ' default zero-tick Todate, neither bound is added.
            If Not IsNothing(FromDate) AndAlso Todate.Ticks > 0 Then
                sql = sql & " and VSD_DATE>=to_date('" & FromDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy')"
            End If

            If Not IsNothing(Todate) AndAlso Todate.Ticks > 0 Then
                sql = sql & " and VSD_DATE<=to_date('" & Todate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy')"
            End If
            dbCommand.CommandText = sql

            dbDataReader = dbCommand.ExecuteReader
            Using dbDataReader
                dataTable.Load(dbDataReader)
            End Using
            dbConnection.Close()
            Return dataTable
        Catch ex As Exception
            appSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            dbCommand.Dispose()
            dbConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the Oracle data dictionary's type, length, scale and precision for one column of
    ''' NURSE_ASSESSMENT in the clinical schema. When no such column exists, the table is empty.
    ''' </summary>
    Public Function getColumnDataDetails(ByVal ColumnName As String) As DataTable
        Dim appSettings As New AppSettings
        Dim dbConnection As New OleDb.OleDbConnection
        Dim dbCommand As New OleDb.OleDbCommand
        Dim dbDataReader As OleDb.OleDbDataReader
        Dim dataTable As New DataTable
        Dim sql = ""
        Try
            sClinicalUser = appSettings.GetClinicalUser()
            dbConnection.ConnectionString = appSettings.GetConnectionString
            dbConnection.Open()
            dbCommand.Connection = dbConnection
            sql = "select data_type, data_length,DATA_SCALE,DATA_PRECISION from DBA_TAB_COLUMNS where owner = ? and table_name = 'NURSE_ASSESSMENT'" _
             & " and column_name = ?"
            ' The owner is derived from the schema prefix by upper-casing it and removing dots, so
            ' a prefix like 'clin.' becomes 'CLIN'. ColumnName is compared as given. The
            ' dictionary stores unquoted names in upper case, so an unquoted column must be passed
            ' upper-cased to match.
            AddParam(dbCommand, "?", sClinicalUser.ToUpper().Replace(".", ""))
            AddParam(dbCommand, "?", ColumnName)
            dbCommand.CommandText = sql
            dbDataReader = dbCommand.ExecuteReader
            Using dbDataReader
                dataTable.Load(dbDataReader)
            End Using
            dbConnection.Close()
            Return dataTable
        Catch ex As Exception
            appSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            dbCommand.Dispose()
            dbConnection.Dispose()
        End Try
    End Function
End Class
