' Reads and writes inpatient vital-sign readings in the PATVITALSIGNS table (and machine readings
' in PATVITALSIGNS_MACHINE) on an Oracle database reached through OLE DB. Every public method
' opens its own connection from AppSettings.GetConnectionString, builds SQL by appending text in
' which each "?" is matched, in the same order, by a parameter from AddTextParameter or
' AddValueParameter, and loads the result into a DataTable. Several read methods join each reading
' with a VITAL_NORMVALUE row chosen by the patient's age group and gender from VitalsDAL, so
' callers get the normal and panic ranges alongside the values. On any exception a method logs
' through AppSettings.SaveTextToFile and returns Nothing, or False for the save. Methods that read
' Session("HoCode") or log the request URL need a current HttpContext.
Imports System.Data.OleDb
Imports Cylaza.Sysatro.CAS.Core
Imports System.IO
Imports System.Web
Imports System.Data.OracleClient

Public Class IPVitalSignsDAL
    ''' <summary>
    ''' Schema prefix put in front of CLINICALPARAM in the read queries. Each method that uses it
    ''' reloads it from GetClinicalUser first, so it holds whatever the last such call on this
    ''' instance read.
    ''' </summary>
    Private sClinicalUser As String = ""

    ''' <summary>
    ''' OLE DB ignores parameter names and binds strictly by position, so "?" is used for every name
    ''' and the order of calls must match the order of "?" in the SQL text. Convert.ToString turns
    ''' Nothing into an empty string, so text columns never receive DBNull from this helper.
    ''' </summary>
    Private Shared Sub AddTextParameter(ByVal oCmd As OleDbCommand, ByVal oValue As Object)
        oCmd.Parameters.AddWithValue("?", Convert.ToString(oValue))
    End Sub

    ''' <summary>
    ''' Sends Nothing as DBNull so the column is stored as NULL. Any other value goes through
    ''' unchanged and the provider infers the OLE DB type from it. An empty Nullable boxes to
    ''' Nothing and therefore also becomes NULL.
    ''' </summary>
    Private Shared Sub AddValueParameter(ByVal oCmd As OleDbCommand, ByVal oValue As Object)
        If oValue Is Nothing Then
            oCmd.Parameters.AddWithValue("?", DBNull.Value)
        Else
            oCmd.Parameters.AddWithValue("?", oValue)
        End If
    End Sub

    ''' <summary>
    ''' Saves one reading in a single transaction: a non-empty Vt_slno updates that reading, and an
    ''' empty one generates a new serial number and inserts. DataFrom is the VTC_VITALFROM source
    ''' code, which is distinct from the DTO's DataFrom that goes into VTC_DATAFROM. Returns True
    ''' after commit, or False after rollback and logging.
    ''' </summary>
    Public Function SaveNSVitalSigns(ByVal vitalDto As VitalsDto, Optional ByVal Vt_slno As String = "", Optional ByVal DataFrom As String = "N") As Boolean
        Dim oClinicalSetupDAL As New AppSettings
        Dim sSq As String = ""
        Dim sVitalSlno As String = ""
        Dim nResult As Integer = 0
        Dim conDitinToSave As OleDbConnection = New OleDbConnection()
        Dim oCmd As OleDbCommand = New OleDbCommand()
        Dim trsWard As OleDbTransaction
        Dim sWCreatedDateTime As String = ""
        Dim sWModDateTime As String = ""

        Try
            ' The connection is opened before BeginTransaction, and the command is enlisted in the
            ' transaction. OleDb refuses to run a command on a connection with a pending
            ' transaction unless the command is assigned to it.
            conDitinToSave.ConnectionString = oClinicalSetupDAL.GetConnectionString()
            conDitinToSave.Open()
            oCmd.Connection = conDitinToSave
            trsWard = conDitinToSave.BeginTransaction()
            oCmd.Transaction = trsWard

            With vitalDto


                ' Update branch. The WHERE clause needs both the serial number and the source
                ' code, so a Vt_slno saved under a different VTC_VITALFROM matches no row. That
                ' still counts as success, because the row count is not checked.
                If Vt_slno <> "" Then

                    sSq = "UPDATE PATVITALSIGNS "
                    ' Each SQL fragment is followed at once by its parameters in placeholder
                    ' order; inserting a column in the text without adding its parameter at the
                    ' same point shifts every later value into the wrong column.
                    sSq = sSq & " SET VTN_TEMPRATURE=?,VTN_SBP=?,VTN_DBP=?,VTN_PULSE=?,VTN_RESPIRATION=?,VTN_SPO2=?, "
                    AddValueParameter(oCmd, .Temperatue)
                    AddValueParameter(oCmd, .SBP)
                    AddValueParameter(oCmd, .DBP)
                    AddValueParameter(oCmd, .Pulse)
                    AddValueParameter(oCmd, .Respiration)
                    AddValueParameter(oCmd, .SPO2)
                    sSq = sSq & " VTN_AO2SN=?,VTN_PCO2=?,VTN_BO2=?,VTN_CVP=?,VTN_PH=?,VTN_FHS=?, "
                    ' ETCO2 is stored in VTN_AO2SN and HCO3 in VTN_BO2; the read methods alias
                    ' those columns back to ETCO2 and HCO3.
                    AddValueParameter(oCmd, .ETCO2)
                    AddValueParameter(oCmd, .PCO2)
                    AddValueParameter(oCmd, .HCO3)
                    AddValueParameter(oCmd, .CVP)
                    AddValueParameter(oCmd, .pH)
                    AddValueParameter(oCmd, .FHS)
                    sSq = sSq & " VTC_DATAFROM=?,"
                    AddTextParameter(oCmd, .DataFrom)
                    sSq = sSq & " US_CODE=?,"
                    AddTextParameter(oCmd, .UserCode)
                    sSq = sSq & " VTN_WEIGHT=?,VTN_HEIGHT=?,VTN_BMI=?, VTC_BOWELWASH=?, "
                    AddValueParameter(oCmd, .Weight)
                    AddValueParameter(oCmd, .Height)
                    AddValueParameter(oCmd, .BMI)
                    AddTextParameter(oCmd, .BowelWash)
                    sSq = sSq & "VTN_HC=?,VTN_APGAR=?,VTN_ABDOMGIRTH= ?,VTC_ZEROVALUE=?,"
                    AddValueParameter(oCmd, .HeadCircumference)
                    AddValueParameter(oCmd, .ApgarScore)
                    AddValueParameter(oCmd, .AbdominalGirth)
                    ' VTC_ZEROVALUE is read by RetrieveTopNRowsOfNSVitals, where 'Y' lets a zero
                    ' or empty temperature, pulse, respiration or blood pressure still count as a
                    ' recorded reading.
                    AddTextParameter(oCmd, .sZeroValue)
                    sSq = sSq & " VTN_PaO2=?,VTN_FiO2 =?,VTN_GSCscore=?,"
                    AddValueParameter(oCmd, .PaO2)
                    AddValueParameter(oCmd, .FiO2)
                    AddValueParameter(oCmd, .GSCscore)
                    ' With haveDate the caller's timestamp is embedded as a literal rather than a
                    ' parameter, using the invariant culture so the digits and separators match
                    ' the to_date mask whatever the server culture is; without it the database
                    ' clock is used.
                    If (.haveDate = True) Then
                        sSq = sSq & " VTD_DATE=to_date('" & .VitalDate.ToString("dd/MM/yyyy  HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yy  hh24:mi:ss')  "
                    Else
                        sSq = sSq & " VTD_DATE=sysdate"
                    End If
                    ' The WHERE parameters come after all SET parameters because their "?" appear
                    ' last in the text.
                    sSq = sSq & " WHERE VT_SLNO=?"
                    AddTextParameter(oCmd, Vt_slno)
                    sSq = sSq & " AND VTC_VITALFROM=?"
                    AddTextParameter(oCmd, DataFrom)

                Else

                    ' Insert branch. GEN_VITAL_SLNO is called with the year and hospital code to
                    ' produce the new VT_SLNO. The year comes from VitalDate when one is supplied,
                    ' otherwise from the server's current year, so a back-dated reading is
                    ' numbered within its own year.
                    If (.haveDate = True) Then

                        sSq = "SELECT GEN_VITAL_SLNO(" & .VitalDate.ToString("yyyy", System.Globalization.CultureInfo.InvariantCulture) & ",?) FROM DUAL"
                    Else
                        sSq = "SELECT GEN_VITAL_SLNO(" & DateTime.Now.Year & ",?) FROM DUAL"
                    End If
                    ' The year is embedded as digits while the hospital code is the only bound
                    ' parameter of this query.
                    AddTextParameter(oCmd, .MultiHospitalCode)

                    oCmd.CommandText = sSq
                    ' The serial query runs on the same command and transaction as the insert, so
                    ' a failure in either rolls both back. A NULL result makes ToString throw,
                    ' which ends in the rollback path and a False return.
                    sVitalSlno = oCmd.ExecuteScalar().ToString()
                    ' Clearing is required because the command object is reused; otherwise the
                    ' hospital-code parameter would stay first and shift every insert value by one
                    ' position.
                    oCmd.Parameters.Clear()

                    sSq = "INSERT INTO PATVITALSIGNS ( "
                    sSq = sSq & "VTD_DATE,VTN_SBP,VTN_DBP,VTN_PULSE,VTN_RESPIRATION,VTN_TEMPRATURE,VTN_SPO2,VTN_AO2SN,"
                    sSq = sSq & "VTN_PCO2,VTN_BO2,VTN_CVP,VTN_PH,VTN_FHS,VTC_CANCEL,US_CODE,VT_SLNO,DO_CODE,IP_NO,VTC_DATAFROM,VTC_MHCODE,"
                    sSq = sSq & " VTN_WEIGHT,VTN_HEIGHT,VTN_BMI,VTC_VITALFROM,VTC_BOWELWASH,VTN_HC,VTN_APGAR,VTN_ABDOMGIRTH,VTC_ZEROVALUE,"
                    sSq = sSq & "VTN_PaO2,VTN_FiO2,VTN_GSCscore)"
                    sSq = sSq & "VALUES ("
                    ' The insert literal keeps the time only to the minute, whereas the update
                    ' literal also carries seconds.
                    If (.haveDate = True) Then
                        sSq = sSq & "to_date('" & .VitalDate.ToString("dd/MM/yyyy  HH:mm", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy  hh24:mi') ,"

                    Else
                        sSq = sSq & "sysdate,"
                    End If
                    ' Values list order follows the column list above: SBP, DBP, Pulse,
                    ' Respiration, Temperature, even though the update sets temperature first.
                    sSq = sSq & " ?,?,?,?,?, "
                    AddValueParameter(oCmd, .SBP)
                    AddValueParameter(oCmd, .DBP)
                    AddValueParameter(oCmd, .Pulse)
                    AddValueParameter(oCmd, .Respiration)
                    AddValueParameter(oCmd, .Temperatue)
                    ' The literal 'N' fills VTC_CANCEL, so every new reading starts as not
                    ' cancelled.
                    sSq = sSq & " ?,?,?,?,?,?,?,'N', "
                    AddValueParameter(oCmd, .SPO2)
                    AddValueParameter(oCmd, .ETCO2)
                    AddValueParameter(oCmd, .PCO2)
                    AddValueParameter(oCmd, .HCO3)
                    AddValueParameter(oCmd, .CVP)
                    AddValueParameter(oCmd, .pH)
                    AddValueParameter(oCmd, .FHS)
                    ' These six placeholders map to US_CODE, VT_SLNO, DO_CODE, IP_NO, VTC_DATAFROM
                    ' and VTC_MHCODE; VT_SLNO receives the serial just generated.
                    sSq = sSq & " ?,?,?,?,?,?,"
                    AddTextParameter(oCmd, .UserCode)
                    AddTextParameter(oCmd, sVitalSlno)
                    AddTextParameter(oCmd, .DoCode)
                    AddTextParameter(oCmd, .IpNo)
                    AddTextParameter(oCmd, .DataFrom)
                    AddTextParameter(oCmd, .MultiHospitalCode)
                    sSq = sSq & " ?,?,?,?,?,"
                    AddValueParameter(oCmd, .Weight)
                    AddValueParameter(oCmd, .Height)
                    AddValueParameter(oCmd, .BMI)
                    ' VTC_VITALFROM is taken from the method's DataFrom argument (default "N"),
                    ' which is the value the update branch and the read methods filter on.
                    AddTextParameter(oCmd, DataFrom)
                    AddTextParameter(oCmd, .BowelWash)
                    sSq = sSq & " ?,? ,?,?, "
                    AddValueParameter(oCmd, .HeadCircumference)
                    AddValueParameter(oCmd, .ApgarScore)
                    AddValueParameter(oCmd, .AbdominalGirth)
                    AddTextParameter(oCmd, .sZeroValue)
                    sSq = sSq & " ?,?,? )"
                    AddValueParameter(oCmd, .PaO2)
                    AddValueParameter(oCmd, .FiO2)
                    AddValueParameter(oCmd, .GSCscore)

                End If
            End With


            ' Both branches end here: one non-query statement, then commit. The connection is
            ' closed before returning, and the Finally block disposes it again on every path.
            oCmd.CommandText = sSq
            nResult = oCmd.ExecuteNonQuery()
            trsWard.Commit()
            conDitinToSave.Close()
            Return True
        Catch ex As Exception
            ' trsWard is still Nothing if opening the connection or starting the transaction
            ' failed, hence the check before rolling back.
            If trsWard IsNot Nothing Then trsWard.Rollback()

            ' The log line names the class and method through reflection and includes the current
            ' request URL.
            oClinicalSetupDAL.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " _
                                             & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            ' Runs on success and failure alike, releasing the command and connection even when an
            ' exception was caught.
            oCmd.Dispose()
            conDitinToSave.Dispose()
        End Try
    End Function

#Region "Vitals Methods"
    ''' <summary>
    ''' Returns up to nRows readings for an admission, newest first, each joined with its normal and
    ''' panic ranges. It uses the user table for the recorder's name and CLINICALPARAM for the
    ''' hospital's temperature unit. DataFrom narrows to one source when non-empty.
    ''' </summary>
    Public Function GetDataForNursingStationVitals(ByVal IP_No As String, Optional ByVal nRows As Integer = 10, Optional ByVal DataFrom As String = "N") As DataTable
        Dim oClinicalSetupDAL As New AppSettings
        Dim conVitalDetails As OleDbConnection = New OleDbConnection()
        Dim oCmd As OleDbCommand = New OleDbCommand()
        Dim oDTVitalDetails As New DataTable
        Dim sSq As String = ""
        Dim oNormValueDal As New VitalsDAL
        Dim dtAgeGroupandSex As New DataTable
        Dim IsVitalOld As Boolean = True

        Try
            conVitalDetails.ConnectionString = oClinicalSetupDAL.GetConnectionString()
            ' The configuration flag chooses whether the temperature thresholds are converted to
            ' the hospital's unit in SQL (False) or returned as stored (True).
            IsVitalOld = CBool(oClinicalSetupDAL.GetVitalsOldMethod())
            ' Looked up before the main query; its first row supplies AG_CODE and gender for
            ' choosing the norm row.
            dtAgeGroupandSex = oNormValueDal.getAgeGroupandGenderbyPatientNo(IP_No, "IP")
            conVitalDetails.Open()
            oCmd.Connection = conVitalDetails
            ' Must be loaded before the SQL is built because it is concatenated into the
            ' CLINICALPARAM table name.
            sClinicalUser = oClinicalSetupDAL.GetClinicalUser()


            sSq = " Select A.*, "

            ' Thresholds in VITAL_NORMVALUE are treated as Fahrenheit. When UNIT_TEMP is not 'F'
            ' they are converted with (x-32)/1.8 and rounded to two places; for example, 98.6
            ' becomes 66.6/1.8 = 37.
            If IsVitalOld = False Then

                sSq = sSq & "  DECODE(UNIT_TEMP,'F',B.TEMP_PANIC_MIN,ROUND((B.TEMP_PANIC_MIN-32)/1.8,2)) TEMP_PANIC_MIN ,  "
                sSq = sSq & "  DECODE(UNIT_TEMP,'F',B.TEMP_PANIC_MAX,ROUND((B.TEMP_PANIC_MAX-32)/1.8,2)) TEMP_PANIC_MAX, "
                sSq = sSq & "  DECODE(UNIT_TEMP,'F', B.TEMP_NORM_MIN,ROUND((B.TEMP_NORM_MIN-32)/1.8,2)) TEMP_NORM_MIN, "
                sSq = sSq & "  DECODE(UNIT_TEMP,'F', B.TEMP_NORM_MAX, ROUND((B.TEMP_NORM_MAX-32)/1.8,2)) TEMP_NORM_MAX, "
            Else

                sSq = sSq & " B.TEMP_PANIC_MIN,  "
                sSq = sSq & " B.TEMP_PANIC_MAX, "
                sSq = sSq & "  B.TEMP_NORM_MIN, "
                sSq = sSq & " B.TEMP_NORM_MAX, "

            End If

            sSq = sSq & "  B.PULSE_PANIC_MIN , B.PULSE_PANIC_MAX , B.PULSE_NORM_MIN , B.PULSE_NORM_MAX , "
            sSq = sSq & "  B.RESP_PANIC_MIN , B.RESP_PANIC_MAX , B.RESP_NORM_MIN , B.RESP_NORM_MAX , "
            sSq = sSq & "  B.DBP_PANIC_MIN , B.DBP_PANIC_MAX ,B.DBP_NORM_MIN , B.DBP_NORM_MAX , "
            sSq = sSq & "  B.SBP_PANIC_MIN , B.SBP_PANIC_MAX , B.SBP_NORM_MIN , B.SBP_NORM_MAX , "
            sSq = sSq & "  B.WEIGHT_MIN, B.WEIGHT_MAX, "
            sSq = sSq & "  B.HEIGHT_MIN, B.HEIGHT_MAX, "
            sSq = sSq & "  B.HR_MIN, B.HR_MAX, "
            sSq = sSq & "  B.HEADC_MIN, B.HEADC_MAX, "
            sSq = sSq & "B.VNN_APGAR_NORM_MIN , B.VNN_APGAR_NORM_MAX , "
            sSq = sSq & "B.VNN_ABDOMGIRTH_NORM_MIN  , B.VNN_ABDOMGIRTH_NORM_MAX ,"
            sSq = sSq & "  B.BIRTHWEIGHT_MIN, B.BIRTHWEIGHT_MAX, "
            sSq = sSq & "  B.WAISTC_MIN, B.WAISTC_MAX, "
            sSq = sSq & "  B.HIPC_MIN, B.HIPC_MAX, "
            sSq = sSq & "  B.MIDARM_MIN, B.MIDARM_MAX, "
            sSq = sSq & "  B.HEADNECKC_MIN, B.HEADNECKC_MAX, "

            sSq = sSq & "  B.SPO2_PANIC_MIN, B.SPO2_PANIC_MAX, B.SPO2_NORM_MIN, B.SPO2_NORM_MAX, "
            sSq = sSq & "  B.CRT_MIN, B.CRT_MAX, "
            sSq = sSq & "  B.BLOODGLUCOSE_MIN, B.BLOODGLUCOSE_MAX, "
            sSq = sSq & "  B.PAINSCORE_MIN, B.PAINSCORE_MAX, "
            sSq = sSq & "  B.WEIGHT_PANIC_MAX, B.WEIGHT_PANIC_MIN,"
            sSq = sSq & "  B.HEIGHT_PANIC_MAX, B.HEIGHT_PANIC_MIN,"
            sSq = sSq & "  B.HR_PANIC_MAX, B.HR_PANIC_MIN,"
            sSq = sSq & "  B.HEADC_PANIC_MAX, B.HEADC_PANIC_MIN,"
            sSq = sSq & "  B.VNN_APGAR_PANIC_MIN ,B.VNN_APGAR_PANIC_MAX , "
            sSq = sSq & "  B.VNN_ABDOMGIRTH_PANIC_MIN,B.VNN_ABDOMGIRTH_PANIC_MAX , "
            sSq = sSq & "  B.BIRTHWEIGHT_PANIC_MAX, B.BIRTHWEIGHT_PANIC_MIN,"
            sSq = sSq & "  B.WAISTC_PANIC_MAX, B.WAISTC_PANIC_MIN,"
            sSq = sSq & "  B.HIPC_PANIC_MAX, B.HIPC_PANIC_MIN,"
            sSq = sSq & "  B.MIDARM_PANIC_MAX, B.MIDARM_PANIC_MIN,"
            sSq = sSq & "  B.HEADNECKC_PANIC_MAX, B.HEADNECKC_PANIC_MIN,"
            sSq = sSq & "  B.CRT_PANIC_MAX, B.CRT_PANIC_MIN,"
            sSq = sSq & "  B.BLOODGLUCOSE_PANIC_MAX, B.BLOODGLUCOSE_PANIC_MIN,"
            sSq = sSq & "  B.PAINSCORE_PANIC_MAX, B.PAINSCORE_PANIC_MIN "
            sSq = sSq & "  from (  "
            sSq = sSq & " select NVL(h.UNIT_TEMP,'F') UNIT_TEMP,"
            sSq = sSq & "  VT_SLNO,VTD_DATE,U.USC_NAME UserName,V.US_CODE, "
            ' FarenHeat converts the stored temperature with x*9/5+32; for example, 37 gives 98.6.
            ' NVL maps an empty reading to 0 (FarenHeat 32), so callers cannot tell a missing
            ' value from a recorded zero.
            sSq = sSq & " nvl(VTN_TEMPRATURE,0) Temperature,round(((NVL (VTN_TEMPRATURE, 0)* 9 / 5)+32),2) as FarenHeat,"
            sSq = sSq & " nvl(VTN_PULSE,0) Pulse,nvl(VTN_RESPIRATION,0) Respiration,  nvl(VTN_SBP,0) SBP,nvl(VTN_DBP,0) DBP,nvl(VTN_SPO2,0) SPO2,  "
            sSq = sSq & "nvl(VTN_PCO2,0) PCO2,nvl(VTN_AO2SN,0) ETCO2,nvl(VTN_BO2,0) HCO3,nvl(VTN_CVP,0) CVP,nvl(VTN_PH,0) PH,nvl(VTN_FHS,0) FHS , "
            sSq = sSq & " nvl(VTN_RBS,0) RBS,nvl(VTN_HEIGHT,0) HEIGHT,nvl(VTN_WEIGHT,0) WEIGHT,nvl(VTN_BMI,0) BMI,nvl(VTN_HC,0) HC,nvl(VTN_APGAR,0) Apgar_Score,nvl(VTN_ABDOMGIRTH,0) AbdomGirth ,nvl(VTC_BOWELWASH,'N') BowelWash,"
            sSq = sSq & " nvl( VTN_PaO2,0) PaO2,nvl(VTN_FiO2,0)FiO2,nvl(VTN_GSCscore,0)GSCscore "
            ' Inner query A holds the patient's readings. Its parameters (IP number, optional
            ' source, hospital code) are added before the outer norm parameters because their "?"
            ' come first in the text.
            sSq = sSq & " from PATVITALSIGNS V,users U," & sClinicalUser & "CLINICALPARAM h WHERE V.US_CODE=U.US_CODE AND IP_NO=? and VTD_DATE is not null "
            AddTextParameter(oCmd, IP_No)
            ' An empty DataFrom drops the source filter and returns readings from all sources.
            If DataFrom <> "" Then
                sSq = sSq & " and V.VTC_VITALFROM=?"
                AddTextParameter(oCmd, DataFrom)
            End If
            ' Ties each reading to the CLINICALPARAM row of its hospital and restricts to the
            ' hospital held in Session("HoCode"). A missing session key makes ToString throw,
            ' which leads to the Nothing return.
            sSq = sSq & " AND h.MH_CODE     = vtc_mhcode"
            sSq = sSq & " AND vtc_mhcode    = ?"
            AddTextParameter(oCmd, HttpContext.Current.Session("HoCode").ToString())
            sSq = sSq & " order by VTD_DATE desc "
            sSq = sSq & "  ) A, "
            ' nRows is an Integer, so only digits are concatenated. ROWNUM is applied after A is
            ' joined to B; with one matching norm row this keeps the newest nRows readings.
            sSq = sSq & " VITAL_NORMVALUE B where rownum<=" & nRows & ""

            ' When the patient's age group and gender are known, the norm row for them is used. B
            ' is joined with no key, so every reading repeats for each norm row that matches.
            If dtAgeGroupandSex.Rows.Count > 0 Then
                sSq = sSq & " AND B.AG_CODE=?  "
                AddTextParameter(oCmd, dtAgeGroupandSex.Rows(0)("AG_CODE"))
                sSq = sSq & " AND B.VNC_gender=?"
                AddTextParameter(oCmd, dtAgeGroupandSex.Rows(0)("gender"))

            Else

                ' Fallback when no age group is found: the norm row with no age group and gender
                ' 'B'.
                sSq = sSq & " AND B.AG_CODE is null  "
                sSq = sSq & " AND B.VNC_gender='B'"
            End If

            oCmd.CommandText = sSq
            ' The reader is disposed before the connection is closed; the DataTable keeps the
            ' loaded rows after both are gone.
            Using drVitals = oCmd.ExecuteReader()
                oDTVitalDetails.Load(drVitals)
            End Using
            conVitalDetails.Close()
            Return oDTVitalDetails
        Catch ex As Exception


            oClinicalSetupDAL.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " _
                                             & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oCmd.Dispose()
            conVitalDetails.Dispose()
        End Try
    End Function


    ''' <summary>
    ''' Returns a patient's readings with norm ranges like GetDataForNursingStationVitals but with
    ''' no row limit and no user join. It can be narrowed to a single day, one source and, through
    ''' sType, to readings with a non-zero temperature, pulse or respiration.
    ''' </summary>
    Public Function GetVitalsforIP(ByVal VS_IPNo As String, Optional ByVal IpDate As DateTime = Nothing, Optional ByVal DataFrom As String = "N", Optional ByVal sType As String = "") As DataTable
        Dim oClinicalSetupDAL As New AppSettings
        Dim conVitalDetails As OleDbConnection = New OleDbConnection()
        Dim oCmd As OleDbCommand = New OleDbCommand()
        Dim oDTVitalDetails As New DataTable
        Dim sSq As String = ""
        Dim oNormValueDal As New VitalsDAL
        Dim dtAgeGroupandSex As New DataTable
        Dim IsVitalOld As Boolean = True

        Try
            conVitalDetails.ConnectionString = oClinicalSetupDAL.GetConnectionString()
            IsVitalOld = CBool(oClinicalSetupDAL.GetVitalsOldMethod())
            dtAgeGroupandSex = oNormValueDal.getAgeGroupandGenderbyPatientNo(VS_IPNo, "IP")
            conVitalDetails.Open()
            oCmd.Connection = conVitalDetails
            ' An omitted IpDate already equals DateTime.MinValue, the value the day filter below
            ' treats as "no date".
            If IsNothing(IpDate) Then
                IpDate = DateTime.MinValue
            End If


            sClinicalUser = oClinicalSetupDAL.GetClinicalUser()
            sSq = "      SELECT A.*,"
            If IsVitalOld = False Then

                sSq = sSq & " DECODE(UNIT_TEMP,'F',B.TEMP_PANIC_MIN,ROUND((B.TEMP_PANIC_MIN-32)/1.8,2)) TEMP_PANIC_MIN ,  "
                sSq = sSq & " DECODE(UNIT_TEMP,'F',B.TEMP_PANIC_MAX,ROUND((B.TEMP_PANIC_MAX-32)/1.8,2)) TEMP_PANIC_MAX, "
                sSq = sSq & "  DECODE(UNIT_TEMP,'F', B.TEMP_NORM_MIN,ROUND((B.TEMP_NORM_MIN-32)/1.8,2)) TEMP_NORM_MIN, "
                sSq = sSq & "  DECODE(UNIT_TEMP,'F', B.TEMP_NORM_MAX, ROUND((B.TEMP_NORM_MAX-32)/1.8,2)) TEMP_NORM_MAX, "
            Else

                sSq = sSq & " B.TEMP_PANIC_MIN TEMP_PANIC_MIN ,  "
                sSq = sSq & " B.TEMP_PANIC_MAX TEMP_PANIC_MAX, "
                sSq = sSq & " B.TEMP_NORM_MIN TEMP_NORM_MIN, "
                sSq = sSq & " B.TEMP_NORM_MAX TEMP_NORM_MAX, "

            End If
            sSq = sSq & "B.PULSE_PANIC_MIN,"
            sSq = sSq & "        B.PULSE_PANIC_MAX,"
            sSq = sSq & "       B.PULSE_NORM_MIN,"
            sSq = sSq & "       B.PULSE_NORM_MAX,"
            sSq = sSq & "      B.RESP_PANIC_MIN,"
            sSq = sSq & "     B.RESP_PANIC_MAX,"
            sSq = sSq & "    B.RESP_NORM_MIN,"
            sSq = sSq & "     B.RESP_NORM_MAX,"
            sSq = sSq & "    B.DBP_PANIC_MIN,"
            sSq = sSq & "     B.DBP_PANIC_MAX,"
            sSq = sSq & "     B.DBP_NORM_MIN,"
            sSq = sSq & "   B.DBP_NORM_MAX,"
            sSq = sSq & "  B.SBP_PANIC_MIN,"
            sSq = sSq & "   B.SBP_PANIC_MAX,"
            sSq = sSq & "  B.SBP_NORM_MIN,"
            sSq = sSq & " B.SBP_NORM_MAX,"
            sSq = sSq & "B.WEIGHT_MIN,"
            sSq = sSq & "B.WEIGHT_MAX,"
            sSq = sSq & "B.WEIGHT_PANIC_MIN,"
            sSq = sSq & "B.WEIGHT_PANIC_MAX,"
            sSq = sSq & "B.HEIGHT_MIN,"
            sSq = sSq & " B.HEIGHT_MAX,"
            sSq = sSq & " B.HEIGHT_PANIC_MIN,"
            sSq = sSq & " B.HEIGHT_PANIC_MAX,"
            sSq = sSq & "  B.HR_MIN,"
            sSq = sSq & "  B.HR_MAX,"
            sSq = sSq & " B.HR_PANIC_MIN,"
            sSq = sSq & " B.HR_PANIC_MAX,"
            sSq = sSq & " B.HEADC_MIN,"
            sSq = sSq & " B.HEADC_MAX,"
            sSq = sSq & " B.HEADC_PANIC_MIN,"
            sSq = sSq & " B.HEADC_PANIC_MAX,"
            sSq = sSq & " B.BIRTHWEIGHT_MIN,"
            sSq = sSq & " B.BIRTHWEIGHT_MAX,"
            sSq = sSq & " B.BIRTHWEIGHT_PANIC_MIN,"
            sSq = sSq & " B.BIRTHWEIGHT_PANIC_MAX,"
            sSq = sSq & " B.WAISTC_MIN,"
            sSq = sSq & "  B.WAISTC_MAX,"
            sSq = sSq & "  B.WAISTC_PANIC_MIN,"
            sSq = sSq & " B.WAISTC_PANIC_MAX,"
            ' EWS normal and panic bounds are returned only by this method, not by the
            ' nursing-station query.
            sSq = sSq & " B.VNN_EWSNORM_MIN,"
            sSq = sSq & "B.VNN_EWSNORM_MAX,"
            sSq = sSq & "  B.VNN_EWSPANIC_MIN,"
            sSq = sSq & " B.VNN_EWSPANIC_MAX,"
            sSq = sSq & " B.HIPC_MIN,"
            sSq = sSq & " B.HIPC_MAX,"
            sSq = sSq & " B.HIPC_PANIC_MIN,"
            sSq = sSq & " B.HIPC_PANIC_MAX,"
            sSq = sSq & " B.MIDARM_MIN,"
            sSq = sSq & " B.MIDARM_MAX,"
            sSq = sSq & " B.MIDARM_PANIC_MIN,"
            sSq = sSq & " B.MIDARM_PANIC_MAX,"
            sSq = sSq & " B.HEADNECKC_MIN,"
            sSq = sSq & "  B.HEADNECKC_MAX,"
            sSq = sSq & " B.HEADNECKC_PANIC_MIN,"
            sSq = sSq & " B.HEADNECKC_PANIC_MAX,"
            sSq = sSq & "  B.SPO2_PANIC_MIN,"
            sSq = sSq & " B.SPO2_PANIC_MAX,"
            sSq = sSq & " B.SPO2_NORM_MIN,"
            sSq = sSq & " B.SPO2_NORM_MAX,"
            sSq = sSq & " B.CRT_MIN,"
            sSq = sSq & " B.CRT_MAX,"
            sSq = sSq & "  B.CRT_PANIC_MIN,"
            sSq = sSq & "  B.CRT_PANIC_MAX,"
            sSq = sSq & " B.BLOODGLUCOSE_MIN,"
            sSq = sSq & " B.BLOODGLUCOSE_MAX,"
            sSq = sSq & "  B.BLOODGLUCOSE_PANIC_MIN,"
            sSq = sSq & " B.BLOODGLUCOSE_PANIC_MAX,"
            sSq = sSq & "  B.VNN_APGAR_PANIC_MIN,"
            sSq = sSq & "  B.VNN_APGAR_PANIC_MAX,"
            sSq = sSq & "  B.VNN_ABDOMGIRTH_PANIC_MIN,"
            sSq = sSq & "  B.VNN_ABDOMGIRTH_PANIC_MAX,"
            sSq = sSq & "  B.PAINSCORE_MIN,"
            sSq = sSq & "  B.PAINSCORE_MAX,"
            sSq = sSq & "  B.PAINSCORE_PANIC_MIN,"
            sSq = sSq & "  B.PAINSCORE_PANIC_MAX"
            sSq = sSq & " FROM"
            sSq = sSq & " ("

            sSq = sSq & " select NVL(h.UNIT_TEMP,'F') UNIT_TEMP,"
            sSq = sSq & " nvl(VTN_TEMPRATURE,0) Temperature,round(((NVL (VTN_TEMPRATURE, 0)* 9 / 5)+32),2) as FarenHeat,nvl(VTN_PULSE,0) Pulse,nvl(VTN_RESPIRATION,0) Respiration,"
            sSq = sSq & " nvl(VTN_SBP,0) SBP,nvl(VTN_DBP,0) DBP,nvl(VTN_SPO2,0) SPO2,"
            sSq = sSq & " nvl(VTN_PCO2,0) PCO2,nvl(VTN_AO2SN,0) ETCO2,nvl(VTN_BO2,0) HCO3,nvl(VTN_CVP,0) CVP,"
            sSq = sSq & " nvl(VTN_PH,0) PH ,nvl(VTN_FHS,0) FHS ,VTD_DATE ,nvl(VTN_RBS,0) RBS,nvl(VTC_BOWELWASH,'N') BowelWash,nvl(VTN_WEIGHT,0) VTN_WEIGHT,nvl(VTN_HEIGHT,0) VTN_HEIGHT,nvl(VTC_VITALFROM,'N') vitalfrom,"
            sSq = sSq & " nvl(VTN_HC,0) VTN_HC,nvl(VTN_APGAR,0) VTN_APGAR,nvl(VTN_ABDOMGIRTH,0) VTN_ABDOMGIRTH , "

            ' VitalSlno is a running number over the result by descending date, so 1 is the newest
            ' reading returned, not the stored VT_SLNO. ENTRYDATE gives the day as dd/MM/yyyy
            ' text.
            sSq = sSq & " to_char(VTD_DATE,'dd/MM/yyyy') ENTRYDATE,row_number() over (order by VTD_DATE DESC  ) VitalSlno "
            sSq = sSq & " from PATVITALSIGNS," & sClinicalUser & "CLINICALPARAM h "
            sSq = sSq & " where ip_no=? "
            AddTextParameter(oCmd, VS_IPNo)

            ' The day filter spans 00:00:00 to 23:59:59 of IpDate; its time of day is ignored
            ' because only the date part is formatted.
            If IpDate <> DateTime.MinValue Then

                sSq = sSq & " and VTD_DATE between TO_DATE ('" & IpDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00',  'dd/MM/yyyy hh24:mi:ss')"
                sSq = sSq & " and TO_DATE ('" & IpDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59',  'dd/MM/yyyy hh24:mi:ss')"
            End If


            If DataFrom <> "" Then
                sSq = sSq & " and VTC_VITALFROM=?"
                AddTextParameter(oCmd, DataFrom)
            End If

            sSq = sSq & " AND h.MH_CODE     = vtc_mhcode"
            sSq = sSq & " AND vtc_mhcode    = ?"
            AddTextParameter(oCmd, HttpContext.Current.Session("HoCode").ToString())


            ' "T", "P" and "R" keep only rows whose temperature, pulse or respiration is non-zero
            ' after NVL; any other sType, including the default "", adds no filter.
            If sType = "T" Then

                sSq = sSq & " and nvl(PATVITALSIGNS.VTN_TEMPRATURE,0)<>0 "

            ElseIf sType = "P" Then

                sSq = sSq & " and nvl(PATVITALSIGNS.VTN_PULSE,0)<>0 "

            ElseIf sType = "R" Then
                sSq = sSq & " and nvl(PATVITALSIGNS.VTN_RESPIRATION,0)<>0 "
            End If

            sSq = sSq & " order by VTD_DATE desc "
            sSq = sSq & " ) A,"

            ' The WHERE keyword is emitted here, so exactly one of the two branches below must
            ' start the condition without a leading AND.
            sSq = sSq & "  VITAL_NORMVALUE B WHERE "

            If dtAgeGroupandSex.Rows.Count > 0 Then
                sSq = sSq & " B.AG_CODE=?  "
                AddTextParameter(oCmd, dtAgeGroupandSex.Rows(0)("AG_CODE"))
                sSq = sSq & " AND B.VNC_gender=?"
                AddTextParameter(oCmd, dtAgeGroupandSex.Rows(0)("gender"))
            Else
                sSq = sSq & " B.AG_CODE is null  "
                sSq = sSq & " AND B.VNC_gender='B'"
            End If
            oCmd.CommandText = sSq
            Using drVitals = oCmd.ExecuteReader()
                oDTVitalDetails.Load(drVitals)
            End Using
            conVitalDetails.Close()
            Return oDTVitalDetails
        Catch ex As Exception


            oClinicalSetupDAL.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " _
                                             & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oCmd.Dispose()
            conVitalDetails.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Reads readings captured from an anaesthetic machine for a patient, newest first, optionally
    ''' between two timestamps and optionally only those at the latest timestamp. No norm ranges or
    ''' hospital filter are applied.
    ''' </summary>
    Public Function GetVitalSignsAnaestheticMachine(ByVal IpNo As String, ByVal FrmDate As Date, ByVal ToDate As Date, Optional ByVal RealTime As Boolean = False) As DataTable
        Dim oClinicalSetupDAL As New AppSettings
        Dim conVitalDetails As OleDbConnection = New OleDbConnection()
        Dim oCmd As OleDbCommand = New OleDbCommand()
        Dim oDTVitalDetails As New DataTable
        Dim sSq As String = ""

        Try

            conVitalDetails.ConnectionString = oClinicalSetupDAL.GetConnectionString()
            conVitalDetails.Open()
            oCmd.Connection = conVitalDetails

            sSq = "  SELECT NVL (VTN_TEMPRATURE, 0) Temperature, "
            sSq = sSq & "         ROUND ( ( (NVL (VTN_TEMPRATURE, 0) * 9 / 5) + 32), 2) AS FarenHeat, "
            sSq = sSq & "         NVL (VTN_PULSE, 0) Pulse, "
            sSq = sSq & "         NVL (VTN_RESPIRATION, 0) Respiration, "
            sSq = sSq & "         NVL (VTN_SBP, 0) SBP, "
            sSq = sSq & "         NVL (VTN_DBP, 0) DBP, "
            sSq = sSq & "         NVL (VTN_SPO2, 0) SPO2, "
            sSq = sSq & "         NVL (VTN_PCO2, 0) PCO2, "
            sSq = sSq & "         NVL (VTN_AO2SN, 0) ETCO2, "
            sSq = sSq & "         NVL (VTN_BO2, 0) HCO3, "
            sSq = sSq & "         NVL (VTN_CVP, 0) CVP, "
            sSq = sSq & "         NVL (VTN_PH, 0) PH, "
            sSq = sSq & "         NVL (VTN_FHS, 0) FHS, "
            ' The read time is returned as text in a 12-hour format with an am/pm marker, not as a
            ' date value.
            sSq = sSq & "         to_char(VTD_DATE,'dd/MM/yyyy hh:mi:ss am') as VitalsReadDate, "
            sSq = sSq & "         NVL (VTN_RBS, 0) RBS, "
            sSq = sSq & "         NVL (VTN_WEIGHT, 0), "
            sSq = sSq & "         NVL (VTN_HEIGHT, 0), "
            sSq = sSq & "         NVL (VTN_BIS, 0) as Bis "
            sSq = sSq & "    FROM PATVITALSIGNS_MACHINE "
            sSq = sSq & "   WHERE ip_no = ? "
            AddTextParameter(oCmd, IpNo)
            ' The range applies only when both dates differ from the default Date; if either is
            ' left unset, all dates are returned. Both ends are inclusive and carry seconds.
            If Not FrmDate = Nothing And Not ToDate = Nothing Then

                sSq = sSq & " AND VTD_DATE between to_date('" & FrmDate.ToString("dd/MM/yyyy HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy hh24:mi:ss') "
                sSq = sSq & " AND  to_date('" & ToDate.ToString("dd/MM/yyyy HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy hh24:mi:ss') "

            End If


            ' The latest timestamp is taken over all of the patient's machine rows, not just the
            ' range. If it lies outside FrmDate..ToDate, the result is empty. Multiple rows
            ' sharing that timestamp are all returned.
            If RealTime = True Then
                sSq = sSq & "and VTD_DATE=(select max(VTD_DATE) from PATVITALSIGNS_MACHINE  WHERE ip_no = ?  )"
                ' A second copy of the IP number is bound because the subquery has its own "?",
                ' which follows the first in the text.
                AddTextParameter(oCmd, IpNo)
            End If

            sSq = sSq & "ORDER BY VTD_DATE DESC "

            oCmd.CommandText = sSq
            Using drVitals = oCmd.ExecuteReader()
                oDTVitalDetails.Load(drVitals)
            End Using
            conVitalDetails.Close()

            Return oDTVitalDetails

        Catch ex As Exception

            oClinicalSetupDAL.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " _
                                             & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oCmd.Dispose()
            conVitalDetails.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns every reading's weight and height for the patient, not only the last, ordered newest
    ''' first so row 0 is the latest. A latest row with no value yields 0 even if an earlier row had
    ''' one.
    ''' </summary>
    Public Function GetLastHeightAndWeightOfPatientFromVitals(ByVal IpNo As String) As DataTable
        Dim oClinicalSetupDAL As New AppSettings
        Dim conVitalDetails As OleDbConnection = New OleDbConnection()
        Dim oCmd As OleDbCommand = New OleDbCommand()
        Dim oDTVitalDetails As New DataTable
        Dim sSq As String = ""

        Try

            conVitalDetails.ConnectionString = oClinicalSetupDAL.GetConnectionString()
            conVitalDetails.Open()
            oCmd.Connection = conVitalDetails

            sSq = "  SELECT"
            sSq = sSq & "         VTD_DATE,"
            sSq = sSq & "         NVL (VTN_WEIGHT, 0) as PtWeight, "
            sSq = sSq & "         NVL (VTN_HEIGHT, 0) as PtHeight, "
            sSq = sSq & "         NVL (VTC_VITALFROM, 'N') vitalfrom "
            sSq = sSq & "    FROM PATVITALSIGNS "
            sSq = sSq & "   WHERE ip_no = ? "
            AddTextParameter(oCmd, IpNo)
            sSq = sSq & "ORDER BY VTD_DATE DESC "

            oCmd.CommandText = sSq
            Using drVitals = oCmd.ExecuteReader()
                oDTVitalDetails.Load(drVitals)
            End Using
            conVitalDetails.Close()

            Return oDTVitalDetails

        Catch ex As Exception

            oClinicalSetupDAL.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " _
                                             & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oCmd.Dispose()
            conVitalDetails.Dispose()
        End Try
    End Function

#Region "Admission History"
    ''' <summary>
    ''' Returns the patient's first nursing reading, meaning the one with the lowest VT_SLNO among
    ''' rows whose source is 'N', with the recorder's name.
    ''' </summary>
    Public Function GetVitalsForAdmHistory(ByVal IP_No As String, Optional ByVal nRows As Integer = 10, Optional ByVal DataFrom As String = "N") As DataTable
        Dim oClinicalSetupDAL As New AppSettings
        Dim conVitalDetails As OleDbConnection = New OleDbConnection()
        Dim oCmd As OleDbCommand = New OleDbCommand()
        Dim oDTVitalDetails As New DataTable
        Dim sSq As String = ""

        Try
            conVitalDetails.ConnectionString = oClinicalSetupDAL.GetConnectionString()
            conVitalDetails.Open()
            oCmd.Connection = conVitalDetails


            sSq = " Select VT_SLNO,VTD_DATE,U.USC_NAME UserName,V.US_CODE, "
            sSq = sSq & " nvl(VTN_TEMPRATURE,0) Temperature,round(((NVL (VTN_TEMPRATURE, 0)* 9 / 5)+32),2) as FarenHeat,"
            sSq = sSq & " nvl(VTN_PULSE,0) Pulse,nvl(VTN_RESPIRATION,0) Respiration,  nvl(VTN_SBP,0) SBP,nvl(VTN_DBP,0) DBP,nvl(VTN_SPO2,0) SPO2,  "
            sSq = sSq & "nvl(VTN_PCO2,0) PCO2,nvl(VTN_AO2SN,0) ETCO2,nvl(VTN_BO2,0) HCO3,nvl(VTN_CVP,0) CVP,nvl(VTN_PH,0) PH,nvl(VTN_FHS,0) FHS , "
            sSq = sSq & " nvl(VTN_RBS,0) RBS,nvl(VTC_BOWELWASH,'N') BowelWash,nvl(VTN_HEIGHT,0) HEIGHT,nvl(VTN_WEIGHT,0) WEIGHT "
            ' The IP number is bound twice because it appears once in the outer filter and once in
            ' the MIN subquery.
            sSq = sSq & " from PATVITALSIGNS V,users U WHERE V.US_CODE=U.US_CODE AND IP_NO=? and VTD_DATE is not null and VT_SLNO in (select min(VT_SLNO) from patvitalsigns  where  IP_NO=? AND VTC_VITALFROM = 'N' ) "
            AddTextParameter(oCmd, IP_No)
            AddTextParameter(oCmd, IP_No)

            ' The chosen row always has source 'N', so a DataFrom other than "N" or "" leaves
            ' nothing to return.
            If DataFrom <> "" Then
                sSq = sSq & " and V.VTC_VITALFROM=?"
                AddTextParameter(oCmd, DataFrom)
            End If


            sSq = sSq & " order by VTD_DATE "

            oCmd.CommandText = sSq
            Using drVitals = oCmd.ExecuteReader()
                oDTVitalDetails.Load(drVitals)
            End Using
            conVitalDetails.Close()
            Return oDTVitalDetails
        Catch ex As Exception


            oClinicalSetupDAL.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " _
                                             & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oCmd.Dispose()
            conVitalDetails.Dispose()
        End Try

    End Function


    ''' <summary>
    ''' Builds the latest nRows values of each vital column named in the comma-separated
    ''' SColumnList, stacked with UNION ALL into rows of VITALNAME, VT_SLNO, VITALVALUE, VTD_DATE
    ''' and USC_NAME. Names that fail validation make it log and return Nothing.
    ''' </summary>
    Public Function RetrieveTopNRowsOfNSVitals(ByVal IP_No As String, ByVal SColumnList As String, Optional ByVal nRows As Integer = 10, Optional ByVal DataFrom As String = "N") As DataTable
        Dim oClinicalSetupDAL As New AppSettings
        Dim conVitalDetails As OleDbConnection = New OleDbConnection()
        Dim oCmd As OleDbCommand = New OleDbCommand()
        Dim oDTVitalDetails As New DataTable
        Dim sSq As String = ""
        Try
            conVitalDetails.ConnectionString = oClinicalSetupDAL.GetConnectionString()
            conVitalDetails.Open()
            oCmd.Connection = conVitalDetails
            ' Names are split on commas and trimmed, so "VTN_PULSE, VTN_SBP" yields two names. An
            ' empty list gives one empty name, which the regex then rejects.
            Dim aColumnList As String() = Array.ConvertAll(SColumnList.ToString().Split(","c), Function(s) s.Trim())

            For Each str As String In aColumnList
                ' Column names are spliced into the SQL as identifiers and cannot be bound as
                ' parameters, so only letters, digits and underscores are accepted. The
                ' ArgumentException is caught below, logged, and the method returns Nothing.
                If Not System.Text.RegularExpressions.Regex.IsMatch(str, "^\s*[A-Za-z0-9_]+\s*$") Then
                    Throw New ArgumentException("Invalid vital column name.")
                End If
                ' UNION ALL is placed before every subquery except the one whose name equals the
                ' first entry.
                If str <> aColumnList(0).ToString() Then
                    sSq = sSq & "UNION ALL   "
                End If

                sSq = sSq & "SELECT * FROM (  "
                ' The column name doubles as a quoted VITALNAME literal. TO_CHAR gives every
                ' branch a text VITALVALUE, so numeric columns and the bowel-wash flag can share
                ' one union.
                sSq = sSq & "SELECT '" & str & "' VITALNAME,P.VT_SLNO, "
                sSq = sSq & "TO_CHAR( " & str & ") VITALVALUE, "
                sSq = sSq & "P.VTD_DATE,U.USC_NAME "
                sSq = sSq & "FROM PATVITALSIGNS P, USERS U "
                sSq = sSq & "WHERE P.IP_NO =?  "
                ' Each branch adds its own IP-number parameter, then its optional source
                ' parameter, in the order their "?" appear in the branch, so parameters repeat
                ' once per column.
                AddTextParameter(oCmd, IP_No)
                sSq = sSq & "AND P.VTD_DATE IS NOT NULL  "
                ' Bowel wash counts only when set to something other than 'N'. For temperature,
                ' pulse, respiration and the two blood pressures, a row marked VTC_ZEROVALUE='Y'
                ' is kept even with a zero or empty value; for example, pulse 0 with 'Y' decodes
                ' to 1 and passes, while pulse 0 with 'N' decodes to 0 and is dropped. Other
                ' columns need a value above 0.
                If str = "VTC_BOWELWASH" Then
                    sSq = sSq & "AND NVL(P." & str & ",'N')<>'N'  "
                ElseIf str = "VTN_TEMPRATURE" Or str = "VTN_PULSE" Or str = "VTN_RESPIRATION" Or str = "VTN_DBP" Or str = "VTN_SBP" Then
                    sSq = sSq & " AND decode(nvl(VTC_ZEROVALUE,'N'),'Y',1,NVL(P." & str & ",0))>0"
                Else
                    sSq = sSq & "AND NVL(P." & str & ",0)>0"
                End If
                If DataFrom <> "" Then
                    sSq = sSq & " AND P.VTC_VITALFROM=? "
                    AddTextParameter(oCmd, DataFrom)
                End If
                sSq = sSq & "AND U.US_CODE=P.US_CODE  "
                sSq = sSq & "ORDER BY P.VTD_DATE DESC   "
                ' ROWNUM is applied outside the ordered inline view, so each vital keeps its own
                ' newest nRows rows rather than nRows in total.
                sSq = sSq & ")WHERE ROWNUM<=" & nRows & "  "
            Next

            oCmd.CommandText = sSq
            Using drVitals = oCmd.ExecuteReader()
                oDTVitalDetails.Load(drVitals)
            End Using
            conVitalDetails.Close()
            Return oDTVitalDetails
        Catch ex As Exception


            oClinicalSetupDAL.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " _
                                             & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oCmd.Dispose()
            conVitalDetails.Dispose()
        End Try
    End Function
#End Region
#End Region
    ''' <summary>
    ''' Returns the raw columns of one reading identified by serial number, IP number and hospital
    ''' code, without NVL, so empty values stay DBNull; this suits loading a reading back for
    ''' editing before SaveNSVitalSigns updates it.
    ''' </summary>
    Public Function FetchVitalsAsPerVtSlno(ByVal _VtSlno As String, ByVal _IpNo As String, ByVal _MhCode As String) As DataTable
        Dim oClinicalSetupDAL As New AppSettings
        Dim conVitalDetails As OleDbConnection = New OleDbConnection()
        Dim oCmd As OleDbCommand = New OleDbCommand()
        Dim oDtVitals As New DataTable
        Dim sSq As String = ""
        Try
            conVitalDetails.ConnectionString = oClinicalSetupDAL.GetConnectionString()
            conVitalDetails.Open()
            oCmd.Connection = conVitalDetails
            sSq = sSq & "SELECT VTN_TEMPRATURE,VTN_PULSE,VTN_RESPIRATION,VTN_SBP,VTN_DBP,VTN_WEIGHT,VTN_HEIGHT,VTN_SPO2,VTN_PCO2,VTN_AO2SN,VTN_BO2,VTN_CVP,VTN_PH, "
            sSq = sSq & "VTN_FHS,VTN_BMI,VTN_HC,VTN_APGAR,VTN_ABDOMGIRTH,VTC_BOWELWASH,VTN_PAO2,VTN_FIO2,VTN_GSCSCORE "
            sSq = sSq & "FROM  PATVITALSIGNS "
            sSq = sSq & "WHERE "
            sSq = sSq & "VT_SLNO=? AND IP_NO=? AND VTC_MHCODE=? "
            AddTextParameter(oCmd, _VtSlno)
            AddTextParameter(oCmd, _IpNo)
            AddTextParameter(oCmd, _MhCode)
            oCmd.CommandText = sSq
            Using oOleDBVitals = oCmd.ExecuteReader()
                oDtVitals.Load(oOleDBVitals)
            End Using
            conVitalDetails.Close()
            Return oDtVitals
        Catch ex As Exception
            oClinicalSetupDAL.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " _
                                             & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oCmd.Dispose()
            conVitalDetails.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the patient's readings with NVL-defaulted columns for charting, optionally limited
    ''' to a day range and a source. There is no ORDER BY, so row order is left to the database.
    ''' </summary>
    Public Function RetrieveDataForChartViewIP(ByVal _IpNo As String, ByVal _MhCode As String, Optional ByVal DataFrom As String = "", Optional ByVal FromDate As DateTime = Nothing, Optional ByVal Todate As DateTime = Nothing) As DataTable
        Dim oClinicalSetupDAL As New AppSettings
        Dim conVitalDetails As OleDbConnection = New OleDbConnection()
        Dim oCmd As OleDbCommand = New OleDbCommand()
        Dim oDtVitals As New DataTable
        Dim sSq As String = ""
        Try
            conVitalDetails.ConnectionString = oClinicalSetupDAL.GetConnectionString()
            conVitalDetails.Open()
            oCmd.Connection = conVitalDetails

            sSq = "Select VTD_DATE, NVL(VTN_TEMPRATURE,0) Temperature, NVL(VTN_PULSE,0) Pulse, NVL(VTN_RESPIRATION,0) Respiration,NVL(VTN_SBP,0) SBP,NVL(VTN_DBP,0) DBP,  "
            sSq = sSq & "NVL(VTN_SPO2,0) SPO2,NVL(VTN_PCO2,0) PCO2,NVL(VTN_AO2SN,0) ETCO2,NVL(VTN_BO2,0) HCO3,NVL(VTN_CVP,0) CVP,NVL(VTN_PH,0) PH,NVL(VTN_FHS,0) FHS , "
            sSq = sSq & " NVL(VTN_RBS,0) RBS,NVL(VTN_HEIGHT,0) HEIGHT,NVL(VTN_WEIGHT,0) WEIGHT,NVL(VTN_BMI,0) BMI,NVL(VTN_HC,0) HC,NVL(VTN_APGAR,0) Apgar_Score,NVL(VTN_ABDOMGIRTH,0) AbdomGirth ,NVL(VTC_BOWELWASH,'N') BowelWash   "
            sSq = sSq & "FROM PATVITALSIGNS  "
            sSq = sSq & "WHERE IP_NO=? AND VTD_DATE IS NOT NULL "
            AddTextParameter(oCmd, _IpNo)
            ' A default DateTime has zero ticks, so a bound that was not supplied adds no
            ' condition. A supplied bound compares whole days through TRUNC, and both ends are
            ' inclusive.
            If (IsNothing(FromDate) = False) Then
                If (FromDate.Ticks > 0) Then

                    sSq = sSq & " AND TRUNC(VTD_DATE)>=to_date('" & FromDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy')"

                End If
            End If

            If (IsNothing(Todate) = False) Then
                If (Todate.Ticks > 0) Then

                    sSq = sSq & " AND trunc(VTD_DATE)<=to_date('" & Todate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy')"

                End If
            End If

            ' The default "" returns readings from every source, unlike the other read methods
            ' whose default is "N".
            If DataFrom <> "" Then
                sSq = sSq & " AND VTC_VITALFROM=?"
                AddTextParameter(oCmd, DataFrom)
            End If

            oCmd.CommandText = sSq
            Using oOleDBVitals = oCmd.ExecuteReader()
                oDtVitals.Load(oOleDBVitals)
            End Using
            conVitalDetails.Close()
            Return oDtVitals
        Catch ex As Exception
            oClinicalSetupDAL.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " _
                                            & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oCmd.Dispose()
            conVitalDetails.Dispose()
        End Try
    End Function

End Class
