' Reads appointment and patient data from an Oracle database over OleDb for the AppointmentDAL
' class: a doctor's consultation type, whether a patient's registration is due for renewal,
' patient details by booking or patient number, a patient's upcoming bookings, a doctor's
' standby-app flag, a booking's amenities, and a doctor's leave sessions on one date. Each method
' opens its own connection from AppSettings.GetConnectionString, puts values into positional "?"
' parameters, and reads a scalar or loads a reader into a DataTable. Command and connection are
' disposed in Finally. On any exception the method logs it through SaveTextToFile and returns
' Nothing, so callers must treat Nothing as failure.
Imports System.Data.OleDb

Imports System.Web.HttpContext
Imports System.Web
Imports Cylaza.Sysatro.CAS.Core

Partial Public Class AppointmentDAL


    ''' <summary>
    ''' Returns the doctor's DOC_CONTYPE as an Object, since no return type is declared. NVL turns a
    ''' null column into 'N'. When no VW_DOCTOR row matches, ExecuteScalar returns Nothing, which
    ''' the caller cannot tell apart from the Nothing returned after an exception.
    ''' </summary>
    Public Function GetDoctorConType(ByVal DoCode As String)
        Dim ObjAppsettings As New AppSettings
        Dim strQuery As String
        Dim dt As New DataTable
        Dim DT1 As New DataTable
        Dim CDbFun As ClassDbFunctions
        Dim Command As OleDbCommand
        Dim Connection As New OleDbConnection
        Command = New OleDbCommand
        dt = New DataTable
        DT1 = New DataTable
        Dim dtsched As Boolean
        Dim dtStart As Date = New Date
        Dim dtEnding As Date = New Date
        Dim dtDateString As Date = New Date
        Dim Retvalue As Object
        strQuery = ""
        CDbFun = New ClassDbFunctions
        dtStart = New Date
        dtEnding = New Date
        dtDateString = New Date
        dtsched = False
        Try

            Connection.ConnectionString = ObjAppsettings.GetConnectionString()
            Connection.Open()
            Command.Connection = Connection
            strQuery = " SELECT NVL(DOC_CONTYPE,'N') DOC_CONTYPE  " & _
                        "FROM VW_DOCTOR WHERE DO_CODE=? "


            Command.CommandText = strQuery
            ' OleDb binds "?" markers by position, not by name. If(DoCode, "") keeps Nothing from
            ' reaching AddWithValue.
            Command.Parameters.AddWithValue("?", If(DoCode, ""))
            Retvalue = Command.ExecuteScalar
            Connection.Close()
            Return Retvalue
        Catch ex As Exception

            ' The log text holds the declaring type, the method name, the exception message and
            ' Current.Request.RawUrl. Building it reads the current HttpContext, so this catch
            ' path depends on an active web request.
            ObjAppsettings.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return Nothing

        Finally
            Command.Dispose()
            Connection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Decides renewal in two round trips on one command. It first reads the hospital's renewal
    ''' period and type from VW_OPPARAM, then passes them with the patient's renewal date and the
    ''' appointment date to the database function CHK_RENW. The method returns True only when that
    ''' function yields 1. Any other value gives False, and any exception gives Nothing.
    ''' </summary>
    Public Function CheckRenewal(ByVal dto As PatientDto, ByVal AppFee As AppFeeCalcDTO)
        Dim ObjAppsettings As New AppSettings
        Dim strQuery As String
        Dim dt As New DataTable
        Dim DT1 As New DataTable
        Dim CDbFun As ClassDbFunctions
        Dim Command As OleDbCommand
        Dim Connection As New OleDbConnection
        Command = New OleDbCommand
        dt = New DataTable
        DT1 = New DataTable
        Dim dtsched As Boolean
        Dim dtStart As Date = New Date
        Dim dtEnding As Date = New Date
        Dim dtDateString As Date = New Date
        dtStart = New Date
        dtEnding = New Date
        dtDateString = New Date
        strQuery = ""
        CDbFun = New ClassDbFunctions
        dtStart = New Date
        dtEnding = New Date
        dtDateString = New Date
        dtsched = False
        Try
            Connection.ConnectionString = ObjAppsettings.GetConnectionString()
            Connection.Open()
            Command.Connection = Connection
            ' The renewal date keeps its time part here, while the appointment date below is
            ' formatted as date only. Both strings are sent as text and parsed again by TO_DATE in
            ' the second query.
            Dim sRenewDate As String = CDbFun.GetDateString(dto.PtdRenewDate, "dd/MM/yyyy HH:mm:ss")
            Dim sCurDate As String = CDbFun.GetDateString(Date.Now.Date, "dd/MM/yyyy") & "00:00:00"
            Dim sAppDate As String = CDbFun.GetDateString(AppFee.RequiredDate, "dd/MM/yyyy")
            'dates for Comparing 
            CDbFun.ConvertToDate(sRenewDate, dtStart, "dd/MM/yyyy HH:mm:ss")
            CDbFun.ConvertToDate(sCurDate, dtEnding, "dd/MM/yyyy HH:mm:ss")
            CDbFun.ConvertToDate(sAppDate, dtDateString, "dd/MM/yyy")
            strQuery = "SELECT NVL(OPN_RENPRD,0) OPN_RENPRD,NVL(OPC_RENTYPE,'D') OPC_RENTYPE  " & _
                        "FROM VW_OPPARAM where MH_CODE=?"
            Command.CommandText = strQuery
            ' The hospital code comes from the ASP.NET session key "HoCode", so this needs a live
            ' session. With no such key, Convert.ToString yields an empty string.
            Command.Parameters.AddWithValue("?", Convert.ToString(Current.Session("HoCode")))
            ' The parameter rows land in DT1. If the hospital has no VW_OPPARAM row, DT1.Rows(0)
            ' below throws and the method returns Nothing instead of a Boolean. NVL supplies
            ' period 0 and type 'D' only when a row exists but its columns are null.
            Using dr1 As OleDbDataReader = Command.ExecuteReader()
                DT1.Load(dr1)
            End Using
            strQuery = "SELECT CHK_RENW(TO_DATE(?,'dd/MM/yyyy hh24:mi:ss'),TO_DATE(?,'dd/MM/yyyy hh24:mi:ss')," & _
                         "?,? ) FROM DUAL "
            Command.CommandText = strQuery
            ' The command is reused, so the hospital-code parameter from the first query must be
            ' cleared. Without this the second query would get five positional values, and every
            ' "?" would take the wrong one.
            Command.Parameters.Clear()
            Command.Parameters.AddWithValue("?", If(sRenewDate, ""))
            Command.Parameters.AddWithValue("?", If(sAppDate, ""))
            ' The four values go in the order of the CHK_RENW arguments: renewal date, appointment
            ' date, renewal period, renewal type.
            Command.Parameters.AddWithValue("?", DT1.Rows(0).Item("OPN_RENPRD"))
            Command.Parameters.AddWithValue("?", Convert.ToString(DT1.Rows(0).Item("OPC_RENTYPE")))
            Dim Retvalue As Object = Command.ExecuteScalar()
            ' Example: if CHK_RENW returns 1 the result is True; if it returns 0, the Else branch
            ' gives False.
            If Val(Retvalue) = 1 Then
                dtsched = True
            Else
                dtsched = False
            End If
            Return dtsched
        Catch ex As Exception

            ObjAppsettings.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            Command.Dispose()
            Connection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Finds the patient behind one booking serial at one hospital through VISITDETL, VISITMAST and
    ''' PATIENT. It returns a DataTable with one row per matching visit-detail row, and the table is
    ''' empty when nothing matches.
    ''' </summary>
    Public Function GetPatientInfoFromVisit(ByVal BkSlno As String, ByVal MhCode As String) As DataTable
        Dim ObjAppsettings As New AppSettings
        Dim strQuery As String
        Dim dt As New DataTable
        Dim DT1 As New DataTable
        Dim CDbFun As ClassDbFunctions
        Dim Command As OleDbCommand
        Dim Connection As New OleDbConnection
        Command = New OleDbCommand
        dt = New DataTable
        DT1 = New DataTable
        Dim dtsched As Boolean
        Dim dtStart As Date = New Date
        Dim dtEnding As Date = New Date
        Dim dtDateString As Date = New Date
        Dim DtPatients As DataTable
        strQuery = ""
        CDbFun = New ClassDbFunctions
        dtStart = New Date
        dtEnding = New Date
        dtDateString = New Date
        dtsched = False
        Try

            Connection.ConnectionString = ObjAppsettings.GetConnectionString()
            Connection.Open()
            Command.Connection = Connection


            strQuery = " SELECT PATIENT.PT_NO, "
            strQuery += "       PATIENT.PTC_SEX,  "
            strQuery += "       PATIENT.PTD_DOB,  "
            ' AGE concatenates only the non-zero parts, each with its own unit letter and trailing
            ' space. Example: year 5, month 0, day 3 gives '5Y ' || '' || '3D ', which is '5Y 3D
            ' '. A patient with all three ages null or 0 gets an empty AGE.
            strQuery += "       DECODE(NVL(PTN_YEARAGE, 0), 0, '',  "
            strQuery += "                                   PTN_YEARAGE  "
            strQuery += "                                   || 'Y ')  "
            strQuery += "       || DECODE(NVL(PTN_MONTHAGE, 0), 0, '',  "
            strQuery += "                                       PTN_MONTHAGE  "
            strQuery += "                                       || 'M ')  "
            strQuery += "       || DECODE(NVL(PTN_DAYAGE, 0), 0, '',  "
            strQuery += "                                     PTN_DAYAGE  "
            strQuery += "                                     || 'D ') AGE,  "
            strQuery += "       PATIENT.PTD_DATE  "
            strQuery += "FROM   VISITMAST  "
            strQuery += "       JOIN VISITDETL  "
            ' The visit master and detail rows are matched on both the serial number and the
            ' patient number. A detail row only pairs with the master row of the same patient.
            strQuery += "         ON VISITMAST.VSC_SLNO = VISITDETL.VSC_SLNO  "
            strQuery += "            AND VISITMAST.PT_NO = VISITDETL.PT_NO  "
            strQuery += "       JOIN PATIENT  "
            strQuery += "         ON VISITMAST.PT_NO = PATIENT.PT_NO  "
            strQuery += "WHERE  VISITDETL.BK_SLNO = ?  "
            strQuery += "       AND VISITDETL.MH_CODE = ? "
            Command.CommandText = strQuery
            Command.Parameters.AddWithValue("?", If(BkSlno, ""))
            Command.Parameters.AddWithValue("?", If(MhCode, ""))
            Using dr1 As OleDbDataReader = Command.ExecuteReader()
                dt.Load(dr1)
            End Using
            Connection.Close()
            DtPatients = dt
            Return DtPatients
        Catch ex As Exception

            ObjAppsettings.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            Command.Dispose()
            Connection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Lists a patient's bookings that are not cancelled and are due today or later, with doctor
    ''' name, token and time.
    ''' </summary>
    Public Function GetFutureAppointment(ByVal PTNO As String) As DataTable
        Dim ObjAppsettings As New AppSettings
        Dim strQuery As String = ""
        Dim Command As New OleDbCommand
        Dim Connection As New OleDbConnection
        Dim DtPatients As New DataTable
        Try
            Connection.ConnectionString = ObjAppsettings.GetConnectionString()
            Connection.Open()
            Command.Connection = Connection
            strQuery += " SELECT ADVBOOKBLCK.PTD_DATE, "
            strQuery += "  doctor.DOC_NAME, "
            strQuery += "  ADVBOOKBLCK.DON_TOKEN TOKEN, "
            ' The hh12:mi AM mask gives a 12-hour clock string such as '09:30 AM' or '02:15 PM'.
            ' The result is returned under the alias AppointmentTime.
            strQuery += "  TO_CHAR(ADVBOOKBLCK.ptd_datetime,'hh12:mi AM') AppointmentTime "
            strQuery += " FROM ADVBOOKBLCK, "
            strQuery += "  doctor "
            ' This is an inner join written in WHERE form. A booking whose do_code has no DOCTOR
            ' row is dropped from the list.
            strQuery += " WHERE doctor.do_code               =ADVBOOKBLCK.do_code "
            ' NVL treats a null cancel flag as 'N', so bookings never marked either way count as
            ' active.
            strQuery += " AND NVL(Advbookblck.Adc_Cancel,'N')='N' "
            ' SYSDATE includes the current time, so TRUNC drops it. A PTD_DATE stored at midnight
            ' today therefore still qualifies, and today's bookings stay in.
            strQuery += " AND Advbookblck.Ptd_Date          >= TRUNC(SYSDATE) "
            strQuery += " AND Advbookblck.Pt_No              =? "
            Command.CommandText = strQuery
            ' PTNO is trimmed before binding. A Nothing PTNO makes Trim throw, and the method then
            ' returns Nothing.
            Command.Parameters.AddWithValue("?", PTNO.Trim())
            Using DrPatients As OleDbDataReader = Command.ExecuteReader()
                DtPatients.Load(DrPatients)
            End Using
            Return DtPatients
        Catch ex As Exception
            ObjAppsettings.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            Connection.Dispose()
            Command.Dispose()
        End Try
    End Function
    'Get patient details of the paticular patient for the api purpose
    Public Function GetPatientDetls(Optional ByVal PTNO As String = "") As DataTable
        Dim ObjAppsettings As New AppSettings
        Dim strQuery As String = ""
        Dim Command As New OleDbCommand
        Dim Connection As New OleDbConnection
        Dim DtPatients As New DataTable

        Try
            Connection.ConnectionString = ObjAppsettings.GetConnectionString()
            Connection.Open()
            Command.Connection = Connection

            strQuery = "SELECT sac_alias, "
            strQuery += "  ptd_date, "
            strQuery += "  ptc_ptname, "
            strQuery += "  ptc_desc, "
            ' DECODE maps 'M' to 'Male' and every other value, including null, to 'Female'.
            strQuery += "  DECODE(ptc_sex,'M','Male','Female') ptc_sex, "
            strQuery += "  ptd_dob, "
            strQuery += "  ptc_mobile, "
            strQuery += "  ptn_dayage, "
            strQuery += "  ptn_monthage, "
            strQuery += "  ptn_yearage, "
            strQuery += "  ptc_loadd1, "
            strQuery += "  ptc_loadd2, "
            strQuery += "  ptc_loadd3, "
            strQuery += "  ptc_loadd4, "
            strQuery += "  ptc_lopin, "
            strQuery += "  ptc_lophone, "
            strQuery += "  ptc_pradd1, "
            strQuery += "  ptc_pradd2, "
            strQuery += "  ptc_pradd3, "
            strQuery += "  ptc_pradd4, "
            strQuery += "  ptc_prpin, "
            strQuery += "  ptc_prphone, "
            strQuery += "  ptc_relation, "
            strQuery += "  rec_desc, "
            strQuery += "  rgc_desc, "
            strQuery += "  ptc_nationality, "
            strQuery += "  rlc_desc, "
            strQuery += "  ptc_mlc "
            strQuery += "FROM salutation, "
            strQuery += "  pattype, "
            strQuery += "  patient, "
            strQuery += "  relation, "
            strQuery += "  region, "
            strQuery += "  religion, "
            strQuery += "  mstatus "
            ' The (+) markers make salutation, relation, region, religion and marital status outer
            ' joins, so patients lacking those codes still appear with null descriptions. pattype
            ' has no (+), so a patient whose pt_code has no pattype row is left out.
            strQuery += "WHERE patient.sa_code = salutation.sa_code(+) "
            strQuery += "AND patient.pt_code   = pattype.pt_code "
            strQuery += "AND patient.re_code   = relation.re_code(+) "
            strQuery += "AND patient.rg_code   = region.rg_code(+) "
            strQuery += "AND patient.rl_code   = religion.rl_code(+) "
            strQuery += "AND patient.ms_code   = MSTATUS.MS_CODE(+) "

            ' With the default empty PTNO, no patient filter is added and the query returns every
            ' patient. An explicit Nothing makes Trim throw, so the result is Nothing.
            If (PTNO.Trim.Length > 0) Then
                strQuery += "AND patient.pt_no     = ? "
                ' The parameter is added only together with its "?" marker, which keeps the marker
                ' count and the parameter count equal in both branches.
                Command.Parameters.AddWithValue("?", PTNO.Trim())
            End If

            Command.CommandText = strQuery

            Using DrPatients As OleDbDataReader = Command.ExecuteReader()
                DtPatients.Load(DrPatients)
            End Using

            Return DtPatients
        Catch ex As Exception
            ObjAppsettings.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            Connection.Dispose()
            Command.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Reads the DOC_SHOWSTANDBYAPP flag for one doctor at one hospital. NVL gives 'Y' when the
    ''' column is null. If no DOCTOR_MULTI row matches, the table is empty rather than holding a
    ''' default row.
    ''' </summary>
    Public Function GetDrStandByappParam(ByVal DoctorCode As String, ByVal MhCode As String) As DataTable
        Dim ObjAppsettings As New AppSettings
        Dim Command As New OleDbCommand
        Dim Connection As New OleDbConnection
        Dim RoleLists As New List(Of UserGroupDto)
        Dim dt As New DataTable
        Dim dtFinal As DataTable
        Dim strQuery As String = ""
        Try


            Connection.ConnectionString = ObjAppsettings.GetConnectionString()
            Connection.Open()
            Command.Connection = Connection
            strQuery = "SELECT nvl(DOC_SHOWSTANDBYAPP,'Y') DOC_SHOWSTANDBYAPP FROM DOCTOR_MULTI WHERE MH_CODE=? AND DO_CODE=?"
            Command.CommandText = strQuery
            ' Parameters are added hospital first, then doctor, matching the MH_CODE and DO_CODE
            ' markers. Both values are trimmed, so either argument being Nothing ends in the catch
            ' block.
            Command.Parameters.AddWithValue("?", MhCode.Trim)
            Command.Parameters.AddWithValue("?", DoctorCode.Trim)
            Using dr1 As OleDbDataReader = Command.ExecuteReader()
                dt.Load(dr1)
            End Using
            Connection.Close()

            dtFinal = dt
            Return dtFinal
        Catch ex As Exception
            ObjAppsettings.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            Command.Dispose()
            Connection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Lists the active amenities attached to one booking at one hospital, joining
    ''' appointmentaminities to aminities on am_code. Amenities whose amc_active is not 'Y', null
    ''' included through NVL, are excluded.
    ''' </summary>
    Public Function GetAminities(ByVal sBkcSlno As String, ByVal sMhCode As String) As DataTable
        Dim ObjappSettings As New AppSettings
        Dim Command As New OleDbCommand
        Dim Connection As New OleDbConnection
        Dim strQuery As String = ""
        Dim dt As New DataTable
        Dim Dtmenu As DataTable
        Try

            strQuery += " SELECT aminities.am_code, "
            strQuery += "   aminities.amc_aminity "
            strQuery += " FROM aminities "
            strQuery += " JOIN appointmentaminities "
            strQuery += " ON appointmentaminities.am_code      = aminities.am_code "
            strQuery += " WHERE NVL(aminities.amc_active, 'N') = 'Y' "
            ' The booking serial is placed into the SQL as a number through Val, not bound as a
            ' parameter. Val reads leading digits, so "105" gives 105, "105abc" also gives 105,
            ' and a non-numeric string gives 0.
            strQuery += " AND appointmentaminities.bk_slno     = " & Val(sBkcSlno) & " "
            strQuery += " AND appointmentaminities.mh_code     = ?"

            Connection.ConnectionString = ObjAppsettings.GetConnectionString()
            Connection.Open()
            ' Text and parameters are set before the connection is attached. Order does not matter
            ' here, as long as all three are in place before ExecuteReader.
            Command.CommandText = strQuery
            Command.Parameters.AddWithValue("?", If(sMhCode, ""))
            Command.Connection = Connection
            Using DrAminities As OleDbDataReader = Command.ExecuteReader()
                dt.Load(DrAminities)
            End Using
            Connection.Close()
            Dtmenu = dt

            Return Dtmenu

        Catch ex As Exception
            ObjappSettings.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            Command.Dispose()
            Connection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns the clinic sessions for which one or more doctors are on leave on the single date
    ''' dDate at one hospital. DoctorCode is a comma-separated list. The query shape depends on the
    ''' hospital's appointment mode, read from SettingsDAL. A failure in either query or in the
    ''' settings lookup returns Nothing.
    ''' </summary>
    Public Function GetDoctorsLeaveFortheDayForApi(ByVal DoctorCode As String, ByVal dDate As Date, ByVal MhCode As String) As DataTable
        Dim ObjAppsettings As New AppSettings
        Dim Command As New OleDbCommand
        Dim Connection As New OleDbConnection
        Dim RoleLists As New List(Of UserGroupDto)
        Dim dt As New DataTable
        Dim dtFinal As DataTable
        Dim strQuery As String = ""
        Try

            Connection.ConnectionString = ObjAppsettings.GetConnectionString()
            Connection.Open()
            Command.Connection = Connection

            ' Split does not trim, so in "D1, D2" the second code is bound as " D2" with its
            ' leading space. An empty DoctorCode gives one empty code and one marker.
            Dim DoctorCodes As String() = DoctorCode.Split(","c)
            ' One "?" is made per code to build the IN list. Example: "D1,D2,D3" gives "?,?,?".
            ' The codes are then bound in the same order further down.
            Dim DoctorCodeMarks As String = String.Join(",", Array.ConvertAll(DoctorCodes, Function(c As String) "?"))
            Dim settingsDto = (New SettingsDAL()).GetHospitalSettingsForApi()
            ' In mode two the leave rows are returned without reference to DOCSESSION, and
            ' SSN_ADVBOOK is the constant 0. In every other mode SSN_ADVBOOK comes from the
            ' doctor's DOCSESSION row.
            If (settingsDto.AppointmentMode = HospitalSettingsDto.AppointmentModes.ModeTwo) Then
                strQuery = " SELECT TEMP.* "
                strQuery += "  FROM (SELECT DO_CODE,0 SSN_ADVBOOK, "
                strQuery += "               CSESSION.CS_CODE, "
                strQuery += "               DO_DATE, "
                strQuery += "               TO_CHAR (DO_DATE, 'dd/MM/yyyy') DateString, "
                strQuery += "               CSESSION.CSN_STIME, "
                strQuery += "               CSESSION.CSN_ETIME, "
                ' Session times are turned into HHMM numbers so they can be compared as plain
                ' numbers. Example: 09:30 gives 930 and 14:05 gives 1405.
                strQuery += "               TO_NUMBER (TO_CHAR (CSESSION.CSN_STIME, 'HH24MI')) ST_TIME, "
                strQuery += "               TO_NUMBER (TO_CHAR (CSESSION.CSN_ETIME, 'HH24MI')) EN_TIME, "
                strQuery += "               INITCAP (CSESSION.CSC_DESC) SESSIONNAME, "
                strQuery += "               DOCLEAVE.DOC_REMARKS "
                strQuery += "          FROM DOCLEAVE, CSESSION "
                strQuery += "         WHERE     DOCLEAVE.CS_CODE = CSESSION.CS_CODE "
                strQuery += "               AND  DO_CODE IN(" & DoctorCodeMarks & ") "
                ' Both bounds use the same formatted date, so the two conditions together keep
                ' only leave whose truncated DO_DATE equals dDate. Any time part of dDate is
                ' dropped by the dd/MM/yyyy format. The date is written into the SQL text as a
                ' literal, not bound.
                strQuery += "               AND TRUNC (DOCLEAVE.DO_DATE) >= TO_DATE('" & New ClassDbFunctions().GetDateString(dDate, "dd/MM/yyyy") & "','dd/MM/yyyy') "
                strQuery += "               AND TRUNC (DOCLEAVE.DO_DATE) <= TO_DATE('" & New ClassDbFunctions().GetDateString(dDate, "dd/MM/yyyy") & "','dd/MM/yyyy') "
                strQuery += "               AND DOCLEAVE.DOC_MHCODE=?) TEMP "
                ' Parameter order must follow marker order: first every doctor code for the IN
                ' list, then the hospital code for DOC_MHCODE.
                For Each sCode As String In DoctorCodes
                    Command.Parameters.AddWithValue("?", sCode)
                Next
                Command.Parameters.AddWithValue("?", If(MhCode, ""))
            Else
                ' The join to DOCSESSION on both session and doctor, limited to the same hospital,
                ' keeps only leave sessions the doctor is scheduled for there. Leave in an
                ' unscheduled session is dropped in this mode.
                strQuery = " SELECT TEMP.*, DOCSESSION.SSN_ADVBOOK "
                strQuery += "  FROM (SELECT DO_CODE, "
                strQuery += "               CSESSION.CS_CODE, "
                strQuery += "               DO_DATE, "
                strQuery += "               TO_CHAR (DO_DATE, 'dd/MM/yyyy') DateString, "
                strQuery += "               CSESSION.CSN_STIME, "
                strQuery += "               CSESSION.CSN_ETIME, "
                strQuery += "               TO_NUMBER (TO_CHAR (CSESSION.CSN_STIME, 'HH24MI')) ST_TIME, "
                strQuery += "               TO_NUMBER (TO_CHAR (CSESSION.CSN_ETIME, 'HH24MI')) EN_TIME, "
                strQuery += "               INITCAP (CSESSION.CSC_DESC) SESSIONNAME, "
                strQuery += "               DOCLEAVE.DOC_REMARKS "
                strQuery += "          FROM DOCLEAVE, CSESSION "
                strQuery += "         WHERE     DOCLEAVE.CS_CODE = CSESSION.CS_CODE "
                strQuery += "               AND  DO_CODE IN(" & DoctorCodeMarks & ") "
                strQuery += "               AND TRUNC (DOCLEAVE.DO_DATE) >= TO_DATE('" & New ClassDbFunctions().GetDateString(dDate, "dd/MM/yyyy") & "','dd/MM/yyyy') "
                strQuery += "               AND TRUNC (DOCLEAVE.DO_DATE) <= TO_DATE('" & New ClassDbFunctions().GetDateString(dDate, "dd/MM/yyyy") & "','dd/MM/yyyy') "
                strQuery += "               AND DOCLEAVE.DOC_MHCODE=?) TEMP, "
                strQuery += "       DOCSESSION "
                strQuery += " WHERE     TEMP.CS_CODE = DOCSESSION.CS_CODE "
                strQuery += "       AND TEMP.DO_CODE = DOCSESSION.DO_CODE "
                strQuery += "       AND DOCSESSION.SSC_MHCODE = ? "
                ' This branch has one extra marker. The doctor codes come first, then the hospital
                ' code for DOC_MHCODE inside the subquery, then the same hospital code again for
                ' SSC_MHCODE in the outer WHERE.
                For Each sCode As String In DoctorCodes
                    Command.Parameters.AddWithValue("?", sCode)
                Next
                Command.Parameters.AddWithValue("?", If(MhCode, ""))
                Command.Parameters.AddWithValue("?", If(MhCode, ""))
            End If

            Command.CommandText = strQuery
            Using dr1 As OleDbDataReader = Command.ExecuteReader()
                dt.Load(dr1)
            End Using
            Connection.Close()

            dtFinal = dt
            Return dtFinal
        Catch ex As Exception
            ObjAppsettings.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            Command.Dispose()
            Connection.Dispose()
        End Try
    End Function

End Class
