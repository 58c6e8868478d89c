' Queues an appointment-booking SMS and reads doctor session settings, doctor leave, and a
' patient's latest visit date and that day's billed services. CheckAndSendSMSOnBooking looks up
' the hospital name, a token-check flag, doctor details and an enabled message template. It fills
' the template's placeholders and inserts one row into smscommon holding the text and a JSON copy
' of the values; it sends nothing itself. Each method opens its own connection, builds SQL by
' splicing in values with single quotes doubled, and logs any exception through a call that reads
' HttpContext.Current.Request, so these methods expect to run inside a web request.
Imports System.Reflection
Imports System.Web
Imports System.Security
Imports System.Security.Cryptography
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.DataLayer



Partial Public Class AppointmentDAL

    ''' <summary>
    ''' Returns True once the smscommon row is inserted. Returns False when the mobile number is
    ''' blank, when the fallback template count is zero, or when any step throws. A Nothing mobile
    ''' makes the Trim check throw outside the Try, so that exception reaches the caller.
    ''' </summary>
    Public Function CheckAndSendSMSOnBooking(ByVal gMobile As String, ByVal gPatientName As String, ByVal gAppDate As String, ByVal gToken As Integer, ByVal gSlotTime As String, _
                                             ByVal gDoctorCode As String, ByVal gHospitalCode As String, Optional ByVal gSessionCode As String = "", Optional ByVal gApproxTime As String = "") As Boolean


        Dim TempSMSContent As String, Url As String, RequestFrom As String
        Dim DocName As String = "", Salutation As String = "", Dept As String = "", Spec As String = ""
        Dim dtOPParam As DataTable, dtDoc As DataTable
        Dim clsAppSettings As AppSettings
        Dim cmd As OleDb.OleDbCommand
        Dim Conn As OleDb.OleDbConnection
        Dim Hospitalname As String = "", CentralHospital As String = "N"
        clsAppSettings = New AppSettings
        Conn = New OleDb.OleDbConnection
        cmd = New OleDb.OleDbCommand
        If gMobile.Trim.Length = 0 Then Return False

        ' The configured short name wins. Only when it is blank is the name read from the database
        ' below.
        Hospitalname = clsAppSettings.GetHospitalShortName()

        dtOPParam = New DataTable
        dtDoc = New DataTable
        Salutation = ""
        TempSMSContent = "" : RequestFrom = ""
        Dim Json As String = ""
        Try
            Conn.ConnectionString = clsAppSettings.GetConnectionString()
            Conn.Open()
            cmd.Connection = Conn
            Dim strSQL As String = ""

            strSQL = "SELECT NVL(HOC_CENTRALHOSPITAL,'N') HOC_CENTRALHOSPITAL FROM  HOSPITAL "
            cmd.CommandText = strSQL
            ' The central-hospital flag decides two things: where a missing hospital name comes
            ' from, and whether the template queries are filtered by hospital code.
            CentralHospital = cmd.ExecuteScalar()
            If Hospitalname.Trim().Length = 0 Then
                If CentralHospital = "Y" Then
                    strSQL = "SELECT INITCAP(MHC_DESC) FROM MULTIHOSPITAL WHERE MH_CODE='" & Replace(gHospitalCode, "'", "''") & "'"
                Else
                    strSQL = "Select INITCAP(HOC_NAME) HOC_NAME from Hospital"
                End If
                cmd.CommandText = strSQL
                ' ExecuteScalar gives Nothing for no row and DBNull for a NULL name. Either one
                ' makes this step throw, so the method logs and returns False.
                Hospitalname = cmd.ExecuteScalar()
                Hospitalname = Hospitalname.Trim()
            End If


            strSQL = "select OPC_TOKEN_CHK from vw_opparam WHERE MH_CODE='" & Replace(gHospitalCode, "'", "''") & "'"
            cmd.CommandText = strSQL
            ' Convert.ToString turns Nothing or DBNull into "". The flag is only used to pick the
            ' default template further down.
            RequestFrom = Convert.ToString(cmd.ExecuteScalar())

            strSQL = "Select INITCAP(DOC_NAME) DOC_NAME,NVL(SALUTATION.SAC_ALIAS,'Dr') SAC_ALIAS,dpc_desc,spc_desc from doctor,SALUTATION,Speciality,Department where"
            ' Salutation is an outer join defaulting to 'Dr'. Speciality and department are inner
            ' joins, so a doctor lacking either gets no row, and the name fields stay "".
            strSQL = strSQL & " doctor.sp_code=speciality.sp_code and speciality.dp_code=department.dp_code and DOCTOR.SA_CODE = SALUTATION.SA_CODE(+) AND  Do_Code='" & Replace(gDoctorCode, "'", "''") & "'"
            cmd.CommandText = strSQL
            Using dr As OleDb.OleDbDataReader = cmd.ExecuteReader
                dtDoc.Load(dr)
            End Using
            If dtDoc.Rows.Count > 0 Then
                ' These two values are assigned without ToString, so a NULL DOC_NAME throws and
                ' the method returns False. SAC_ALIAS cannot be NULL because of the NVL.
                DocName = dtDoc.Rows(0)("DOC_NAME")
                Salutation = dtDoc.Rows(0)("SAC_ALIAS")
                Dept = dtDoc.Rows(0)("dpc_desc").ToString()
                Spec = dtDoc.Rows(0)("spc_desc").ToString()
            End If
            ' With a session code, the template comes from enabled service parameters linked to
            ' that doctor's session. Without one, it comes from the module-level 'APPOINTMENT
            ' BOOKING' entry. When several templates match, max(sp_remarks) takes the greatest
            ' text.
            If gSessionCode.Length > 0 Then
                strSQL = "    select count(Moc_code) NCount, max(sp_remarks) SMSTemplate"
                strSQL += "   from serviceparam,DOCSESSION "
                strSQL += "   where serviceparam.Moc_code = DOCSESSION.DOC_MOCCODE AND  nvl(sp_execute,'N') ='Y' "
                If CentralHospital = "Y" Then
                    strSQL &= "   and DOCSESSION.SSC_MHCODE='" & Replace(gHospitalCode, "'", "''") & "'"
                    strSQL &= "   and serviceparam.MH_CODE='" & Replace(gHospitalCode, "'", "''") & "' "
                End If

                strSQL &= "   AND DOCSESSION.CS_CODE='" & Replace(gSessionCode, "'", "''") & "'"
                strSQL &= "   AND DOCSESSION.DO_CODE='" & Replace(gDoctorCode, "'", "''") & "'"
            Else
                strSQL = " select count(MO_CODE) NCount, max(sp_remarks) SMSTemplate "
                strSQL += "from serviceparam,modules "
                strSQL += "where serviceparam.Moc_code = modules.MO_CODE and nvl(sp_execute,'N') ='Y' "
                If CentralHospital = "Y" Then
                    strSQL &= " and serviceparam.MH_CODE='" & Replace(gHospitalCode, "'", "''") & "' "
                End If
                strSQL += "and MOC_OPTION='MSS' and MOC_DESC='APPOINTMENT BOOKING'"
            End If

            cmd.CommandText = strSQL
            Using dr As OleDb.OleDbDataReader = cmd.ExecuteReader
                ' COUNT and MAX with no GROUP BY always return exactly one row, so NCount, not the
                ' row count, decides whether a template exists.
                dtOPParam.Load(dr)
            End Using

            If dtOPParam.Rows.Count > 0 Then
                ' A positive count with a NULL template still gives "" here, which later selects a
                ' default template.
                If dtOPParam.Rows(0)("NCount") > 0 Then
                    TempSMSContent = dtOPParam.Rows(0)("SMSTemplate").ToString().Trim()
                Else
                    ' Load would add to the existing rows. Clearing first makes Rows(0) refer to
                    ' the fallback query's result.
                    dtOPParam.Clear()
                    ' This falls back to the module-level template. With no session code it
                    ' repeats the first query, so a zero count there ends in False and no default
                    ' template is used.
                    strSQL = " select count(MO_CODE) NCount, max(sp_remarks) SMSTemplate "
                    strSQL += "from serviceparam,modules "
                    strSQL += "where serviceparam.Moc_code = modules.MO_CODE and nvl(sp_execute,'N') ='Y' "
                    If CentralHospital = "Y" Then
                        strSQL &= " and serviceparam.MH_CODE='" & Replace(gHospitalCode, "'", "''") & "' "
                    End If

                    strSQL += "and MOC_OPTION='MSS' and MOC_DESC='APPOINTMENT BOOKING'"

                    cmd.CommandText = strSQL
                    Using dr As OleDb.OleDbDataReader = cmd.ExecuteReader
                        dtOPParam.Load(dr)
                    End Using

                    If dtOPParam.Rows.Count > 0 Then
                        If dtOPParam.Rows(0)("NCount") > 0 Then
                            TempSMSContent = dtOPParam.Rows(0)("SMSTemplate").ToString().Trim
                        Else
                            TempSMSContent = ""
                            Return False
                        End If
                    End If
                End If
            End If
            RequestFrom = RequestFrom.Trim()
            ' The defaults are only used when a template row was found but its text is blank. A
            ' "T" flag gives the slot-time wording and any other value gives the
            ' date-plus-approximate-time wording. Neither default contains <TOKEN> or <PATIENT>.
            If TempSMSContent.Trim.Length = 0 Then
                If RequestFrom = "T" Then
                    TempSMSContent = "Doctor Appointment</n>Your appointment with Dr. <DOCTOR>, <HOSPITAL> at <TIME>, <DATE> is confirmed successfully."
                Else
                    TempSMSContent = "Doctor Appointment</n>Your appointment with Dr. <DOCTOR>, <HOSPITAL> on <DATE> <APPROXTIME> is confirmed successfully."
                End If

            End If

            ' Replace compares case-sensitively here, so each placeholder is replaced in its
            ' all-upper and all-lower forms only. A mixed-case tag such as <Doctor> stays in the
            ' text.
            TempSMSContent = Replace(TempSMSContent, "<PATIENT>", gPatientName)
            TempSMSContent = Replace(TempSMSContent, "<patient>", gPatientName)
            TempSMSContent = Replace(TempSMSContent, "<DATE>", gAppDate)
            TempSMSContent = Replace(TempSMSContent, "<date>", gAppDate)
            ' Str puts a leading space before a non-negative number: Str(12) is " 12", which Trim
            ' turns into "12".
            TempSMSContent = Replace(TempSMSContent, "<TOKEN>", Trim(Str(gToken)))
            TempSMSContent = Replace(TempSMSContent, "<token>", Trim(Str(gToken)))
            TempSMSContent = Replace(TempSMSContent, "<TIME>", gSlotTime)
            TempSMSContent = Replace(TempSMSContent, "<time>", gSlotTime)
            TempSMSContent = Replace(TempSMSContent, "<APPROXTIME>", gApproxTime)
            TempSMSContent = Replace(TempSMSContent, "<approxtime>", gApproxTime)
            TempSMSContent = Replace(TempSMSContent, "<DRSALUTATION>", Salutation)
            TempSMSContent = Replace(TempSMSContent, "<drsalutation>", Salutation)
            TempSMSContent = Replace(TempSMSContent, "<DOCTOR>", DocName)
            TempSMSContent = Replace(TempSMSContent, "<doctor>", DocName)
            TempSMSContent = Replace(TempSMSContent, "<HOSPITAL>", Hospitalname)
            TempSMSContent = Replace(TempSMSContent, "<hospital>", Hospitalname)
            TempSMSContent = Replace(TempSMSContent, "<DEPARTMENT>", Dept)
            TempSMSContent = Replace(TempSMSContent, "<department>", Dept)
            TempSMSContent = Replace(TempSMSContent, "<SPECIALITY>", Spec)
            TempSMSContent = Replace(TempSMSContent, "<speciality>", Spec)

            ' Line-break markers are turned into LF after placeholders are filled, so "Doctor
            ' Appointment</n>Your..." becomes two lines.
            TempSMSContent = Replace(TempSMSContent, "</N>", vbLf)
            TempSMSContent = Replace(TempSMSContent, "</n>", vbLf)


            ' The JSON is built by hand and every value is a string. JsonEscape is applied to each
            ' text value. The token is not passed through it, since Str of an Integer gives only
            ' digits and a sign.
            Json = ""
            Json = "{"
            Json = Json & """PatientName"" : """ & JsonEscape(gPatientName) & ""","
            Json = Json & """AppDate"" : """ & JsonEscape(gAppDate) & ""","
            Json = Json & """Token"" : """ & Trim(Str(gToken)) & ""","
            Json = Json & """Time"" : """ & JsonEscape(gSlotTime) & ""","
            Json = Json & """Approxtime"" : """ & JsonEscape(gApproxTime) & ""","
            Json = Json & """Drsalutation"" : """ & JsonEscape(Salutation) & ""","
            Json = Json & """Doctor"" : """ & JsonEscape(DocName) & ""","
            Json = Json & """Hospital"" : """ & JsonEscape(Hospitalname) & ""","
            Json = Json & """Department"" : """ & JsonEscape(Dept) & ""","
            Json = Json & """Speciality"" : """ & JsonEscape(Spec) & """"
            Json &= "}"

            ' The row is queued with SMSFLAG 'N' and module code 'WPADB'. Each spliced value has
            ' its single quotes doubled so it stays inside its literal.
            strSQL = " Insert into smscommon (MOBILENO, MESSAGE, SMSFLAG, CREDATE, MODULECODE, REMARKS,MH_CODE,SMC_JSONDATA ) "
            strSQL &= " Values ('" & Replace(gMobile, "'", "''") & "', '" & Replace(TempSMSContent, "'", "''") & "','N',SYSDATE,'WPADB','APPOINTMENT BOOKING','" & Replace(gHospitalCode, "'", "''") & "','" & Replace(Json, "'", "''") & "') "
            cmd.CommandText = strSQL
            cmd.ExecuteNonQuery()

            Return True
        Catch ex As Exception
            clsAppSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            cmd.Dispose()
            Conn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Lists session settings for each doctor in a comma-separated code list, sorted by doctor name
    ''' and session start time. A blank hospital or session code drops that filter. A Nothing
    ''' hospital code makes Trim throw, and the method then returns Nothing.
    ''' </summary>
    Public Function GetDocTokenSettings(ByVal sDoctorCode As String, ByVal sHospitalCode As String, Optional ByVal cSessionCode As String = "") As DataTable
        Dim msClas As AppSettings = New AppSettings()
        Dim cn As OleDb.OleDbConnection = New OleDb.OleDbConnection()
        Dim cmd As OleDb.OleDbCommand = New OleDb.OleDbCommand()
        Dim objGroupRights As List(Of UserGroupDto) = New List(Of UserGroupDto)
        Dim dt As DataTable = New DataTable
        Dim strQry As String = ""
        Try
            cn.ConnectionString = msClas.GetConnectionString
            cn.Open()

            ' Quotes are doubled before the commas are expanded, so "D1,D2" becomes "'D1','D2'".
            ' Spaces are kept, so "D1, D2" yields "' D2'", which matches no doctor.
            sDoctorCode = "'" & sDoctorCode.Replace("'", "''").Replace(",", "','") & "'"
            cmd.Connection = cn
            strQry = " Select A.DOC_NAME,A.DO_CODE,B.cs_code,initcap(C.CSC_DESC) CSC_DESC,B.DOD_CON_STARTDT, B.DOD_CON_ENDDT, B.SSN_NEWREG,  "
            strQry &= "B.SSN_OLDREG, B.SSN_ADVBOOK,  B.SSN_ADVSTART,C.CSN_STIME,C.CSN_ETIME, B.DOC_NONCON,B.SSN_DURATION  "
            strQry &= "from Doctor A, DOCSESSION B, Csession C where A.DO_CODE=B.DO_CODE and B.CS_CODE=C.CS_CODE "
            strQry &= "  AND A.DO_CODE in (" & sDoctorCode & ") "
            If sHospitalCode.Trim.Length > 0 Then
                strQry &= "  AND B.SSC_MHCODE='" & Replace(sHospitalCode, "'", "''") & "' "
            End If

            If cSessionCode.Trim.Length > 0 Then
                strQry &= "  AND B.CS_CODE='" & Replace(cSessionCode, "'", "''") & "' "
            End If
            strQry &= "order by A.DOC_NAME,C.CSN_STIME"

            cmd.CommandText = strQry
            Using rdr As OleDb.OleDbDataReader = cmd.ExecuteReader
                dt.Load(rdr)
            End Using
            cn.Close()


            Return dt
        Catch ex As Exception
            msClas.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            cn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns leave rows for the listed doctors between the two dates inclusive, ordered by doctor
    ''' name, date and session start time. A blank hospital code drops the hospital filter.
    ''' </summary>
    Public Function GetDoctorLeave(ByVal sHospitalCode As String, ByVal sDoctorCode As String, ByVal dFromDate As Date, ByVal dTodate As Date) As DataTable
        Dim msClas As AppSettings = New AppSettings()
        Dim cn As OleDb.OleDbConnection = New OleDb.OleDbConnection()
        Dim cmd As OleDb.OleDbCommand = New OleDb.OleDbCommand()
        Dim objGroupRights As List(Of UserGroupDto) = New List(Of UserGroupDto)
        Dim dt As DataTable = New DataTable
        Dim strQry As String = ""
        Try
            cn.ConnectionString = msClas.GetConnectionString
            cn.Open()

            sDoctorCode = "'" & sDoctorCode.Replace("'", "''").Replace(",", "','") & "'"
            cmd.Connection = cn
            strQry = " Select A.DO_CODE,B.DOC_NAME,A.DO_DATE,A.CS_CODE,C.CSC_DESC,C.CSN_STIME, C.CSN_ETIME from  "
            strQry &= "docleave A, Doctor B, Csession C where A.DO_CODE=B.DO_CODE and A.CS_CODE=C.CS_CODE "
            strQry &= " and A.DO_CODE in(" & sDoctorCode & ") "
            ' Only the date parts of the arguments are used. The range runs from 00:00:00 on the
            ' first day to 23:59:59 on the last, so leave rows stored with a time of day are still
            ' matched.
            strQry &= " and A.DO_DATE between to_date('" & dFromDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00','dd/MM/yyyy hh24:mi:ss')"
            strQry &= " and to_date('" & dTodate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
            If sHospitalCode.Trim.Length > 0 Then
                strQry &= " and A.DOC_MHCODE='" & Replace(sHospitalCode, "'", "''") & "' "
            End If
            strQry &= "order by B.DOC_NAME,A.DO_DATE,C.CSN_STIME "

            cmd.CommandText = strQry
            Using rdr As OleDb.OleDbDataReader = cmd.ExecuteReader
                dt.Load(rdr)
            End Using
            cn.Close()


            Return dt
        Catch ex As Exception
            msClas.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            cn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns only the patient's latest visit date at the hospital, truncated to midnight.
    ''' </summary>
    Public Function GetLastVistNumberAndDate(ByVal PtNo As String, ByVal MhCode As String) As DataTable
        Dim msClas As AppSettings = New AppSettings()
        Dim cn As OleDb.OleDbConnection = New OleDb.OleDbConnection()
        Dim cmd As OleDb.OleDbCommand = New OleDb.OleDbCommand()
        Dim objGroupRights As List(Of UserGroupDto) = New List(Of UserGroupDto)
        Dim dt As DataTable = New DataTable
        Dim strQry As String = ""
        Try
            cn.ConnectionString = msClas.GetConnectionString
            cn.Open()

            cmd.Connection = cn
            ' MAX with no GROUP BY always yields one row. A patient with no visits gives VSD_DATE
            ' as DBNull, so callers must test the value and not the row count.
            strQry = " SELECT MAX (TRUNC (VSD_DATE)) VSD_DATE "
            strQry &= "  FROM VISITKEY "
            strQry &= " WHERE PT_NO = '" & Replace(PtNo, "'", "''") & "' AND VSC_MHCODE = '" & Replace(MhCode, "'", "''") & "' "

            cmd.CommandText = strQry
            Using rdr As OleDb.OleDbDataReader = cmd.ExecuteReader
                dt.Load(rdr)
            End Using
            cn.Close()


            Return dt
        Catch ex As Exception
            msClas.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            cn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Lists billed items from the patient's bills dated on the calendar day of VsdDate, at the
    ''' hospital held in session "HoCode". Each row is marked 'Y'/'Billed'.
    ''' </summary>
    Public Function GetServicesForLastVisit(ByVal VsdDate As DateTime, ByVal Ptno As String) As DataTable
        Dim msClas As AppSettings = New AppSettings()
        Dim cn As OleDb.OleDbConnection = New OleDb.OleDbConnection()
        Dim cmd As OleDb.OleDbCommand = New OleDb.OleDbCommand()
        Dim objGroupRights As List(Of UserGroupDto) = New List(Of UserGroupDto)
        Dim dt As DataTable = New DataTable
        Dim strQry As String = ""
        Try
            cn.ConnectionString = msClas.GetConnectionString
            cn.Open()

            cmd.Connection = cn
            strQry = " SELECT BILLDETL.PD_CODE, "
            strQry &= "       PRODESCRIPTION.PDC_DESC Description, "
            strQry &= "       BILLDETL.PDN_QTY Qty, "
            strQry &= "       BILLDETL.PDN_RATE Rate, "
            ' NVL makes missing values count as zero: quantity 2 at rate 150 gives 300, and a NULL
            ' rate gives 0.
            strQry &= "       (Nvl(BILLDETL.PDN_QTY,0) * Nvl(BILLDETL.PDN_RATE,0)) Amount, "
            strQry &= "       'Y' Billed, "
            strQry &= "       'Billed' BilledStat,To_Char(Billmast.Bmd_Date,'dd/MM/yyyy') ReqDate, "
            strQry &= "  (Select Initcap(Ouc_Desc) From Outlet Where Ou_Code = Billmast.Ou_Code) Outlet "
            strQry &= "  FROM BILLMAST, BILLDETL, PRODESCRIPTION "
            strQry &= " WHERE     BILLMAST.BMC_SLNO = BILLDETL.BMC_SLNO "
            strQry &= "       AND PRODESCRIPTION.PD_CODE = BILLDETL.PD_CODE "
            strQry &= "       AND BILLMAST.BMD_DATE between  to_date('" & VsdDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00','dd/MM/yyyy hh24:mi:ss')"
            strQry &= "       and to_date('" & VsdDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59','dd/MM/yyyy hh24:mi:ss')"
            ' A missing "HoCode" session value becomes "" through CStr. Oracle compares that as
            ' NULL, so no bill matches and the table comes back empty instead of raising an error.
            strQry &= "       AND BILLMAST.PT_NO = '" & Replace(Ptno, "'", "''") & "' and BILLMAST.MH_CODE='" & Replace(CStr(HttpContext.Current.Session("HoCode")), "'", "''") & "'"
            cmd.CommandText = strQry
            Using rdr As OleDb.OleDbDataReader = cmd.ExecuteReader
                dt.Load(rdr)
            End Using
            cn.Close()


            Return dt
        Catch ex As Exception
            msClas.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            cn.Dispose()
        End Try
    End Function

End Class
