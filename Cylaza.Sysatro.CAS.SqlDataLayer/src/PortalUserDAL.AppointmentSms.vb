' Queues appointment-cancellation and appointment-booking SMS messages as rows in the smscommon
' table, and reads a visit's arrival status and a hospital's portal registration setting. Each SMS
' method follows the same path: it looks up the hospital name, the OPC_TOKEN_CHK flag, and the
' doctor's name and salutation. It then picks a configured template from serviceparam or a
' built-in default, fills the placeholders, and inserts the message with SMSFLAG 'N' plus a JSON
' copy of the values. The methods share no state, and each opens and disposes its own OleDb
' connection and command. Exceptions are logged through AppSettings.SaveTextToFile, which reads
' the current HTTP request, and the method then returns a fallback value.
Imports System.Data.OleDb
Imports System.Web
Imports System.Globalization
Imports System.Reflection

Imports Cylaza.Sysatro.CAS.Core

Partial Public Class PortalUserDAL

    ''' <summary>
    ''' Returns True only after the insert runs. It returns False when the mobile is blank, when no
    ''' active 'APPOINTMENT CANCEL' MSS service parameter exists, or when any step throws. gMobile
    ''' must not be Nothing, because the trim check below runs before the Try and is not caught.
    ''' </summary>
    Public Function CheckAndSendSMSOnCancel(ByVal gMobile As String, ByVal gPatientName As String, ByVal gAppDate As String, ByVal gToken As Integer, ByVal gSlotTime As String, ByVal gDoctorCode As String) As Boolean
        Dim _AppSettings As AppSettings
        Dim strQry As String
        Dim oDoctorSMSData, oSalutation As DataTable
        Dim oDBCmd As OleDbCommand
        Dim oDBConn As OleDbConnection
        Dim oRet As Boolean
        Dim gHospiatlName, gSalutation, gDoctorName, gTokenYes As String
        gTokenYes = ""
        gDoctorName = ""
        _AppSettings = New AppSettings
        oDBConn = New OleDbConnection
        oDBCmd = New OleDbCommand
        ' A blank mobile returns before any connection is opened, so no message row is written and
        ' nothing needs disposing.
        If gMobile.Trim.Length = 0 Then
            Return False
        End If
        ' A configured short name takes priority, and the Hospital table is queried only when that
        ' setting comes back blank.
        gHospiatlName = _AppSettings.GetHospitalShortName()
        oDoctorSMSData = New DataTable
        oSalutation = New DataTable
        gSalutation = ""
        Dim gSMSTempalte As String
        Try
            oDBConn.ConnectionString = _AppSettings.GetConnectionString()
            oDBConn.Open()
            oDBCmd.Connection = oDBConn
            ' The fallback is a scalar query, so it takes INITCAP(HOC_NAME) from the first row the
            ' Hospital table returns.
            If gHospiatlName.Trim.Length = 0 Then
                strQry = "Select INITCAP(HOC_NAME) HOC_NAME from Hospital"
                oDBCmd.CommandText = strQry
                gHospiatlName = oDBCmd.ExecuteScalar()
                gHospiatlName = gHospiatlName.Trim()
            End If
            ' OPC_TOKEN_CHK only decides which default template is used; "T" selects wording that
            ' includes the slot time. The hospital code comes from the session's "HoCode" value,
            ' whereas the booking method takes it as a parameter.
            strQry = "select OPC_TOKEN_CHK from VW_OPPARAM where MH_CODE=?"
            oDBCmd.CommandText = strQry
            oDBCmd.Parameters.Clear()
            oDBCmd.Parameters.AddWithValue("?", Convert.ToString(HttpContext.Current.Session("HoCode")))
            gTokenYes = oDBCmd.ExecuteScalar()
            ' The (+) outer join keeps the doctor row when no salutation matches, and NVL then
            ' supplies 'Dr'. If the doctor code matches nothing, the doctor name and salutation
            ' stay empty strings.
            strQry = "Select INITCAP(DOC_NAME) DOC_NAME,NVL(SALUTATION.SAC_ALIAS,'Dr') SAC_ALIAS from doctor,SALUTATION where DOCTOR.SA_CODE = SALUTATION.SA_CODE(+) AND  Do_Code=?"
            oDBCmd.CommandText = strQry
            oDBCmd.Parameters.Clear()
            oDBCmd.Parameters.AddWithValue("?", If(gDoctorCode, ""))
            Using drSalutation As OleDbDataReader = oDBCmd.ExecuteReader
                oSalutation.Load(drSalutation)
            End Using
            If oSalutation.Rows.Count > 0 Then
                gDoctorName = oSalutation.Rows(0)("DOC_NAME")
                gSalutation = oSalutation.Rows(0)("SAC_ALIAS")
            End If

            ' COUNT and MAX with no GROUP BY always yield exactly one row. So "nothing configured"
            ' shows up as NCount 0 rather than as an empty table, and MAX(sp_remarks) is the
            ' template text.
            strQry = " Select count(MO_CODE) NCount, max(sp_remarks) SMSTemplate "
            strQry += "from serviceparam, modules "
            strQry += "where serviceparam.Moc_code = modules.MO_CODE and nvl(sp_execute,'N') ='Y' "
            strQry += "and  upper(modules.moc_desc)='APPOINTMENT CANCEL' and nvl(sp_execute,'N') ='Y' and MOC_OPTION='MSS'"

            oDBCmd.CommandText = strQry
            oDBCmd.Parameters.Clear()

            Using drDoctorSMS As OleDbDataReader = oDBCmd.ExecuteReader
                oDoctorSMSData.Load(drDoctorSMS)
            End Using
            If oDoctorSMSData.Rows.Count > 0 Then
                ' An NCount of 0 means cancellation SMS is switched off, so the method returns
                ' False without inserting anything. A positive count with empty remarks instead
                ' falls through to the default template.
                If oDoctorSMSData.Rows(0)("NCount") > 0 Then
                    gSMSTempalte = oDoctorSMSData.Rows(0)("SMSTemplate").ToString.Trim
                Else
                    gSMSTempalte = ""
                    Return False
                End If
            End If
            gTokenYes = gTokenYes.Trim
            ' For example, an empty template with OPC_TOKEN_CHK 'T' uses the "at <TIME>, <DATE>"
            ' wording; any other flag value uses "on <DATE>" only.
            If gSMSTempalte.Trim.Length = 0 Then
                If gTokenYes = "T" Then
                    gSMSTempalte = "Appointment Cancellation</n>Your appointment with Dr. <DOCTOR>, <HOSPITAL> at <TIME>, <DATE> is Cancelled. "
                Else
                    gSMSTempalte = "Appointment Cancellation</n>Your appointment with Dr. <DOCTOR>, <HOSPITAL> on <DATE> is Cancelled. "
                End If
            End If
            ' VB Replace compares binary by default, so each placeholder is matched only in
            ' all-upper or all-lower case. A mixed-case marker such as <Doctor> is left in the
            ' message unchanged.
            gSMSTempalte = Replace(gSMSTempalte, "<PATIENT>", gPatientName)
            gSMSTempalte = Replace(gSMSTempalte, "<patient>", gPatientName)

            gSMSTempalte = Replace(gSMSTempalte, "<DATE>", gAppDate)
            gSMSTempalte = Replace(gSMSTempalte, "<date>", gAppDate)
            ' Str puts a leading space before a non-negative number and Trim removes it, so a
            ' token of 12 becomes " 12" and then "12".
            gSMSTempalte = Replace(gSMSTempalte, "<TOKEN>", Trim(Str(gToken)))
            gSMSTempalte = Replace(gSMSTempalte, "<token>", Trim(Str(gToken)))

            gSMSTempalte = Replace(gSMSTempalte, "<TIME>", gSlotTime)
            gSMSTempalte = Replace(gSMSTempalte, "<time>", gSlotTime)
            gSMSTempalte = Replace(gSMSTempalte, "<DRSALUTATION>", gSalutation)
            gSMSTempalte = Replace(gSMSTempalte, "<drsalutation>", gSalutation)
            gSMSTempalte = Replace(gSMSTempalte, "<DOCTOR>", gDoctorName)
            gSMSTempalte = Replace(gSMSTempalte, "<doctor>", gDoctorName)
            gSMSTempalte = Replace(gSMSTempalte, "<HOSPITAL>", gHospiatlName)
            gSMSTempalte = Replace(gSMSTempalte, "<hospital>", gHospiatlName)

            ' The line-break markers are converted last. A substituted value that itself contains
            ' </n> is therefore also turned into a line feed (Chr(10)).
            gSMSTempalte = Replace(gSMSTempalte, "</N>", Chr(10))
            gSMSTempalte = Replace(gSMSTempalte, "</n>", Chr(10))


            Dim gJSONMsg As String = ""

            ' This JSON copy of the placeholder values is stored with the message in SMC_JSONDATA.
            ' It is built by concatenation, each text value passed through JsonEscape.
            gJSONMsg = "{"
            ' Token is written without JsonEscape because it comes from an Integer and contains
            ' only digits or a minus sign.
            gJSONMsg = gJSONMsg + """PatientName"" : """ & AppointmentDAL.JsonEscape(gPatientName) & ""","
            gJSONMsg = gJSONMsg + """AppDate"" : """ & AppointmentDAL.JsonEscape(gAppDate) & ""","
            gJSONMsg = gJSONMsg + """Token"" : """ & Trim(Str(gToken)) & ""","
            gJSONMsg = gJSONMsg + """Time"" : """ & AppointmentDAL.JsonEscape(gSlotTime) & ""","
            ' Approxtime is filled from gSlotTime, so it carries the same value as Time.
            gJSONMsg = gJSONMsg + """Approxtime"" : """ & AppointmentDAL.JsonEscape(gSlotTime) & ""","

            gJSONMsg = gJSONMsg + """Drsalutation"" : """ & AppointmentDAL.JsonEscape(gSalutation) & ""","
            gJSONMsg = gJSONMsg + """Doctor"" : """ & AppointmentDAL.JsonEscape(gDoctorName) & ""","
            ' The last pair has no trailing comma, so the closing brace appended next produces a
            ' well-formed object.
            gJSONMsg = gJSONMsg + """Hospital"" : """ & AppointmentDAL.JsonEscape(gHospiatlName) & """"
            gJSONMsg &= "}"

            ' The message is queued with SMSFLAG 'N', CREDATE SYSDATE and module code 'WPADC'. The
            ' mobile is stored trimmed, and this insert writes no MH_CODE.
            strQry = " Insert into smscommon (MOBILENO, MESSAGE, SMSFLAG, CREDATE, MODULECODE, REMARKS,SMC_JSONDATA ) "
            strQry += " Values (?, ?,'N',SYSDATE,'WPADC','APPOINTMENT CANCEL',?) "
            oDBCmd.CommandText = strQry
            oDBCmd.Parameters.Clear()
            oDBCmd.Parameters.AddWithValue("?", gMobile.Trim)
            oDBCmd.Parameters.AddWithValue("?", gSMSTempalte)
            oDBCmd.Parameters.AddWithValue("?", gJSONMsg)
            oDBCmd.ExecuteNonQuery()
            oRet = True
        Catch ex As Exception

            ' The log text includes Request.RawUrl, so the Catch path relies on
            ' HttpContext.Current being available.
            _AppSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            oRet = False

        Finally
            ' Finally runs on every exit inside the Try, including the early Return False when
            ' NCount is 0, so the opened connection is always released.
            oDBCmd.Dispose()
            oDBConn.Dispose()
        End Try
        Return oRet
    End Function

    ''' <summary>
    ''' Follows the cancellation flow but is hospital-aware. It honours the central-hospital flag,
    ''' can use a session-specific template, adds &lt;APPROXTIME&gt;, &lt;DEPARTMENT&gt; and
    ''' &lt;SPECIALITY&gt;, and stores MH_CODE with the message. It returns True after the insert
    ''' and False on a blank mobile, when no template is configured, or on an exception.
    ''' </summary>
    Public Function CheckAndSendSMSOnBooking(ByVal gMobile As String, ByVal gPatientName As String, ByVal gAppDate As String, ByVal gToken As Integer, ByVal gSlotTime As String, ByVal gDoctorCode As String, ByVal gHospitalCode As String, Optional ByVal gSessionCode As String = "", Optional ByVal gApproxTime As String = "") As Boolean
        Dim _AppSettings As AppSettings
        Dim strQry As String
        Dim oDoctorSMSData, oSalutation As DataTable
        Dim oDBCmd As OleDbCommand
        Dim oDBConn As OleDbConnection
        Dim oRet As Boolean
        Dim gHospiatlName, gSalutation, gDoctorName, gTokenYes As String
        gTokenYes = ""
        gDoctorName = ""
        _AppSettings = New AppSettings
        oDBConn = New OleDbConnection
        oDBCmd = New OleDbCommand
        If gMobile.Trim.Length = 0 Then
            Return False
        End If
        gHospiatlName = _AppSettings.GetHospitalShortName()
        oDoctorSMSData = New DataTable
        oSalutation = New DataTable
        gSalutation = ""
        Dim gDepartmentName As String = ""
        Dim gSpecialityName As String = ""
        Dim gSMSTempalte As String
        Try
            oDBConn.ConnectionString = _AppSettings.GetConnectionString()
            oDBConn.Open()
            oDBCmd.Connection = oDBConn
            Dim strCentral As String = ""
            ' HOC_CENTRALHOSPITAL 'Y' switches to multi-hospital mode. The hospital name then
            ' comes from MULTIHOSPITAL by gHospitalCode, and the serviceparam lookups are filtered
            ' by MH_CODE.
            strQry = "SELECT NVL(HOC_CENTRALHOSPITAL,'N') HOC_CENTRALHOSPITAL FROM  HOSPITAL "
            oDBCmd.CommandText = strQry
            strCentral = oDBCmd.ExecuteScalar
            If gHospiatlName.Trim.Length = 0 Then
                ' Parameters are cleared before branching because the central query binds one
                ' value while the Hospital query binds none.
                oDBCmd.Parameters.Clear()
                If strCentral = "Y" Then
                    strQry = "SELECT INITCAP(MHC_DESC) FROM MULTIHOSPITAL WHERE MH_CODE=?"
                    oDBCmd.Parameters.AddWithValue("?", If(gHospitalCode, ""))
                Else
                    strQry = "Select INITCAP(HOC_NAME) HOC_NAME from Hospital"
                End If

                oDBCmd.CommandText = strQry
                gHospiatlName = oDBCmd.ExecuteScalar()
                gHospiatlName = gHospiatlName.Trim()
            End If
            strQry = "select OPC_TOKEN_CHK from vw_opparam WHERE MH_CODE=?"
            oDBCmd.CommandText = strQry
            oDBCmd.Parameters.Clear()
            oDBCmd.Parameters.AddWithValue("?", If(gHospitalCode, ""))
            gTokenYes = oDBCmd.ExecuteScalar()
            ' Speciality and Department are inner joins and only Salutation is outer-joined. A
            ' doctor without a linked speciality or department therefore returns no row, and all
            ' four values stay empty.
            strQry = "Select INITCAP(DOC_NAME) DOC_NAME,NVL(SALUTATION.SAC_ALIAS,'Dr') SAC_ALIAS,dpc_desc,spc_desc from doctor,SALUTATION,Speciality,Department where"
            strQry &= " doctor.sp_code=speciality.sp_code and speciality.dp_code=department.dp_code and DOCTOR.SA_CODE = SALUTATION.SA_CODE(+) AND  Do_Code=?"
            oDBCmd.CommandText = strQry
            oDBCmd.Parameters.Clear()
            oDBCmd.Parameters.AddWithValue("?", If(gDoctorCode, ""))
            Using drSalutation As OleDbDataReader = oDBCmd.ExecuteReader
                oSalutation.Load(drSalutation)
            End Using
            If oSalutation.Rows.Count > 0 Then
                gDoctorName = oSalutation.Rows(0)("DOC_NAME")
                gSalutation = oSalutation.Rows(0)("SAC_ALIAS")
                gDepartmentName = oSalutation.Rows(0)("dpc_desc").ToString()
                gSpecialityName = oSalutation.Rows(0)("spc_desc").ToString()
            End If

            ' OleDb binds "?" markers by position, so values are added in the order the markers
            ' appear in the query text. In central mode, the two MH_CODE values come before the
            ' session and doctor codes.
            oDBCmd.Parameters.Clear()
            ' gSessionCode must not be Nothing here. A non-empty code looks up the serviceparam
            ' linked to that doctor's session through DOCSESSION.DOC_MOCCODE.
            If gSessionCode.Length > 0 Then
                strQry = "    select count(Moc_code) NCount, max(sp_remarks) SMSTemplate"
                strQry &= "   from serviceparam,DOCSESSION "
                strQry &= "   where serviceparam.Moc_code = DOCSESSION.DOC_MOCCODE AND  nvl(sp_execute,'N') ='Y' "
                If strCentral = "Y" Then
                    strQry &= "   and DOCSESSION.SSC_MHCODE=?"
                    strQry &= "   and serviceparam.MH_CODE=? "
                    oDBCmd.Parameters.AddWithValue("?", If(gHospitalCode, ""))
                    oDBCmd.Parameters.AddWithValue("?", If(gHospitalCode, ""))
                End If
                strQry &= "   AND DOCSESSION.CS_CODE=?"
                strQry &= "   AND DOCSESSION.DO_CODE=?"
                oDBCmd.Parameters.AddWithValue("?", gSessionCode)
                oDBCmd.Parameters.AddWithValue("?", If(gDoctorCode, ""))
            Else
                ' Without a session code, the general 'APPOINTMENT BOOKING' MSS template is used.
                ' Here MOC_DESC is compared as stored, while the cancellation query compares
                ' upper(moc_desc).
                strQry = " select count(MO_CODE) NCount, max(sp_remarks) SMSTemplate "
                strQry += "from serviceparam,modules "
                strQry += "where serviceparam.Moc_code = modules.MO_CODE and nvl(sp_execute,'N') ='Y' "
                If strCentral = "Y" Then
                    strQry += " and serviceparam.MH_CODE=? "
                    oDBCmd.Parameters.AddWithValue("?", If(gHospitalCode, ""))
                End If
                strQry += "and MOC_OPTION='MSS' and MOC_DESC='APPOINTMENT BOOKING'"

            End If

            oDBCmd.CommandText = strQry

            Using drDoctorSMS As OleDbDataReader = oDBCmd.ExecuteReader
                oDoctorSMSData.Load(drDoctorSMS)
            End Using
            If oDoctorSMSData.Rows.Count > 0 Then
                ' A session-level count of 0 is not final: the general booking template query runs
                ' next. Only when that query also counts 0 does the method return False. For
                ' example, a session with no active parameter still gets the hospital-wide booking
                ' template.
                If oDoctorSMSData.Rows(0)("NCount") > 0 Then
                    gSMSTempalte = oDoctorSMSData.Rows(0)("SMSTemplate").ToString.Trim
                Else
                    ' Clear empties the table so that, after the reload, Rows(0) holds the
                    ' fallback query's result rather than the session query's row.
                    oDoctorSMSData.Clear()
                    oDBCmd.Parameters.Clear()
                    strQry = " select count(MO_CODE) NCount, max(sp_remarks) SMSTemplate "
                    strQry += "from serviceparam,modules "
                    strQry += "where serviceparam.Moc_code = modules.MO_CODE and nvl(sp_execute,'N') ='Y' "
                    If strCentral = "Y" Then
                        strQry += " and serviceparam.MH_CODE=? "
                        oDBCmd.Parameters.AddWithValue("?", If(gHospitalCode, ""))
                    End If
                    strQry += "and MOC_OPTION='MSS' and MOC_DESC='APPOINTMENT BOOKING'"
                    oDBCmd.CommandText = strQry
                    Using drDoctorSMS As OleDbDataReader = oDBCmd.ExecuteReader
                        oDoctorSMSData.Load(drDoctorSMS)
                    End Using
                    If oDoctorSMSData.Rows.Count > 0 Then
                        If oDoctorSMSData.Rows(0)("NCount") > 0 Then
                            gSMSTempalte = oDoctorSMSData.Rows(0)("SMSTemplate").ToString.Trim
                        Else
                            gSMSTempalte = ""
                            Return False
                        End If
                    End If
                End If
            End If
            gTokenYes = gTokenYes.Trim
            ' The non-token default includes <APPROXTIME>, which becomes an empty string when the
            ' optional gApproxTime is not passed.
            If gSMSTempalte.Trim.Length = 0 Then
                If gTokenYes = "T" Then
                    gSMSTempalte = "Doctor Appointment</n>Your appointment with Dr. <DOCTOR>, <HOSPITAL> at <TIME>, <DATE> is confirmed successfully."
                Else
                    gSMSTempalte = "Doctor Appointment</n>Your appointment with Dr. <DOCTOR>, <HOSPITAL> on <DATE> <APPROXTIME> is confirmed successfully."
                End If
            End If
            gSMSTempalte = Replace(gSMSTempalte, "<PATIENT>", gPatientName)
            gSMSTempalte = Replace(gSMSTempalte, "<patient>", gPatientName)

            gSMSTempalte = Replace(gSMSTempalte, "<DATE>", gAppDate)
            gSMSTempalte = Replace(gSMSTempalte, "<date>", gAppDate)
            gSMSTempalte = Replace(gSMSTempalte, "<TOKEN>", Trim(Str(gToken)))
            gSMSTempalte = Replace(gSMSTempalte, "<token>", Trim(Str(gToken)))

            gSMSTempalte = Replace(gSMSTempalte, "<TIME>", gSlotTime)
            gSMSTempalte = Replace(gSMSTempalte, "<time>", gSlotTime)
            gSMSTempalte = Replace(gSMSTempalte, "<APPROXTIME>", gApproxTime)
            gSMSTempalte = Replace(gSMSTempalte, "<approxtime>", gApproxTime)

            gSMSTempalte = Replace(gSMSTempalte, "<DRSALUTATION>", gSalutation)
            gSMSTempalte = Replace(gSMSTempalte, "<drsalutation>", gSalutation)
            gSMSTempalte = Replace(gSMSTempalte, "<DOCTOR>", gDoctorName)
            gSMSTempalte = Replace(gSMSTempalte, "<doctor>", gDoctorName)
            gSMSTempalte = Replace(gSMSTempalte, "<HOSPITAL>", gHospiatlName)
            gSMSTempalte = Replace(gSMSTempalte, "<hospital>", gHospiatlName)

            ' Department and speciality placeholders are substituted only in booking messages,
            ' from the joined doctor row.
            gSMSTempalte = Replace(gSMSTempalte, "<DEPARTMENT>", gDepartmentName)
            gSMSTempalte = Replace(gSMSTempalte, "<department>", gDepartmentName)
            gSMSTempalte = Replace(gSMSTempalte, "<SPECIALITY>", gSpecialityName)
            gSMSTempalte = Replace(gSMSTempalte, "<speciality>", gSpecialityName)

            gSMSTempalte = Replace(gSMSTempalte, "</N>", Chr(10))
            gSMSTempalte = Replace(gSMSTempalte, "</n>", Chr(10))

            Dim gJSONMsg As String = ""

            ' The JSON has the same keys as in cancellation; department, speciality and
            ' gApproxTime are not included.
            gJSONMsg = "{"
            gJSONMsg = gJSONMsg + """PatientName"" : """ & AppointmentDAL.JsonEscape(gPatientName) & ""","
            gJSONMsg = gJSONMsg + """AppDate"" : """ & AppointmentDAL.JsonEscape(gAppDate) & ""","
            gJSONMsg = gJSONMsg + """Token"" : """ & Trim(Str(gToken)) & ""","
            gJSONMsg = gJSONMsg + """Time"" : """ & AppointmentDAL.JsonEscape(gSlotTime) & ""","
            gJSONMsg = gJSONMsg + """Approxtime"" : """ & AppointmentDAL.JsonEscape(gSlotTime) & ""","

            gJSONMsg = gJSONMsg + """Drsalutation"" : """ & AppointmentDAL.JsonEscape(gSalutation) & ""","
            gJSONMsg = gJSONMsg + """Doctor"" : """ & AppointmentDAL.JsonEscape(gDoctorName) & ""","
            gJSONMsg = gJSONMsg + """Hospital"" : """ & AppointmentDAL.JsonEscape(gHospiatlName) & """"
            gJSONMsg &= "}"


            ' The message is queued with module code 'WPADB' and MH_CODE from gHospitalCode.
            ' Unlike the cancellation insert, the mobile is stored as passed, without trimming.
            strQry = " Insert into smscommon (MOBILENO, MESSAGE, SMSFLAG, CREDATE, MODULECODE, REMARKS,MH_CODE,SMC_JSONDATA ) "
            strQry += " Values (?, ?,'N',SYSDATE,'WPADB','APPOINTMENT BOOKING',?,?) "
            oDBCmd.CommandText = strQry
            oDBCmd.Parameters.Clear()
            oDBCmd.Parameters.AddWithValue("?", gMobile)
            oDBCmd.Parameters.AddWithValue("?", gSMSTempalte)
            oDBCmd.Parameters.AddWithValue("?", If(gHospitalCode, ""))
            oDBCmd.Parameters.AddWithValue("?", gJSONMsg)
            oDBCmd.ExecuteNonQuery()
            oRet = True
        Catch ex As Exception

            _AppSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            oRet = False

        Finally
            oDBCmd.Dispose()
            oDBConn.Dispose()
        End Try
        Return oRet
    End Function

    ''' <summary>
    ''' Returns VSC_STATUS, with NVL turning a null into 'V', for the first non-cancelled visit that
    ''' matches the doctor, token, session and appointment day. When no row matches, Read returns
    ''' False and GetString throws. The Catch then logs the error and returns "NV", as it does for
    ''' any other failure.
    ''' </summary>
    Public Function CheckArrivedStatus(ByVal apDto As PortalNewPatientDTO) As String

        Dim _AppSettings As New AppSettings

        Dim strRetVal As String

        Dim conn As New OleDbConnection
        Dim cmd As New OleDbCommand
        Dim strQry As String = ""

        Try
            conn.ConnectionString = _AppSettings.GetConnectionString
            conn.Open()
            cmd.Connection = conn
            strQry = " SELECT VSC_SLNO, PT_NO,  NVL(VSC_STATUS,'V') VSC_STATUS FROM VISITDETL  "
            ' ApBk_AppStandBy "Y" matches only standby visits; any other value matches only
            ' regular ones. Cancelled visits are excluded in both cases.
            If apDto.ApBk_AppStandBy = "Y" Then
                strQry &= " Where NVL(VSC_CANCEL,'N')='N' And NVL(PTC_STANDBY,'N')='Y' And DO_CODE= ? "
            Else
                strQry &= " Where NVL(VSC_CANCEL,'N')='N' And NVL(PTC_STANDBY,'N')='N' And DO_CODE= ? "
            End If
            strQry &= " AND VSN_TOKEN = ? "
            ' The same day string is bound twice, giving a range from 00:00:00 to 23:59:59 of that
            ' day, so time-stamped visits on the date still match.
            strQry &= " AND CS_CODE= ? And VSD_DATE between To_DATE(?, 'dd/MM/yyyy') and To_DATE(? || ' 23:59:59', 'dd/MM/yyyy hh24:mi:ss')"

            ' Values must follow the marker order: doctor code, token, session code, then the day
            ' string twice for the range bounds.
            cmd.Parameters.AddWithValue("?", If(apDto.ApBk_DoctorCode, ""))
            cmd.Parameters.AddWithValue("?", CStr(apDto.ApBk_AppToken))
            cmd.Parameters.AddWithValue("?", If(apDto.ApBk_SessionCode, ""))
            ' InvariantCulture keeps the "/" separators fixed regardless of server culture, so the
            ' string matches the 'dd/MM/yyyy' mask in To_DATE.
            cmd.Parameters.AddWithValue("?", apDto.ApBk_AppDate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture))
            cmd.Parameters.AddWithValue("?", apDto.ApBk_AppDate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture))

            cmd.CommandText = strQry

            Using dataReader = cmd.ExecuteReader()
                dataReader.Read()

                ' Only the first matching row is read; index 2 is the VSC_STATUS column.
                strRetVal = dataReader.GetString(2)
            End Using

        Catch ex As Exception

            _AppSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            strRetVal = "NV"

        Finally
            cmd.Dispose()
            conn.Dispose()
        End Try

        Return strRetVal

    End Function

    ''' <summary>
    ''' Returns PSC_ALLOWREGISTRATION for the given hospital code, with NVL giving 'N' when the
    ''' column is null. When no settings row exists, ExecuteScalar yields Nothing. strRetVal is not
    ''' assigned in the Catch, so after an exception the result is also Nothing.
    ''' </summary>
    Public Function GetNewUserAuthParameter(ByVal MhCode As String) As String

        Dim _AppSettings As New AppSettings
        Dim strRetVal As String

        Dim conn As New OleDbConnection
        Dim cmd As New OleDbCommand
        Dim strQry As String = ""

        Try
            conn.ConnectionString = _AppSettings.GetConnectionString
            conn.Open()
            cmd.Connection = conn
            strQry = " SELECT NVL(PSC_ALLOWREGISTRATION,'N') PSC_ALLOWREGISTRATION FROM PORTALSETTINGS WHERE MH_CODE=?  "

            cmd.CommandText = strQry
            cmd.Parameters.AddWithValue("?", If(MhCode, ""))

            ' ExecuteScalar takes the first column of the first row; the Object is converted to
            ' String by the late-bound assignment that follows.
            Dim dr = cmd.ExecuteScalar
            strRetVal = dr

        Catch ex As Exception

            _AppSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")

        Finally
            cmd.Dispose()
            conn.Dispose()
        End Try

        Return strRetVal

    End Function

End Class
