' Reads appointment booking rows through OLE DB using Oracle SQL syntax (nvl, decode, to_char, (+)
' outer joins) and queues cancellation text messages. GetAppointmentDetails and
' GetCancelledAppointment each open their own connection, build a SELECT whose "?" placeholders
' are bound strictly by position, load the whole result into a DataTable, and return it, or log
' the error and return Nothing. CheckAndSendSMSOnCancel reuses one connection and one command for
' a fixed sequence of lookups: hospital name, token mode, doctor details, then the message
' template. It then fills the template and inserts one row into smscommon, with a JSON copy of the
' values built through JsonEscape.
Imports System.Data
Imports System.Data.OleDb
Imports System.Web
Imports System.Reflection
Imports FentaVo.Sysatro.CAS.Core

Partial Public Class AppointmentDAL

    ''' <summary>
    ''' Returns every booking for the listed doctors at one hospital within the date range, joined
    ''' to its doctor, speciality, session, hospital, user, patient, salutation and visit rows,
    ''' ordered by date and then slot start. sDoctors is a comma-separated list of codes, and each
    ''' code gets its own parameter.
    ''' </summary>
    Public Function GetAppointmentDetails(ByVal Hospital As String, ByVal sDoctors As String, ByVal dFromDate As Date, ByVal dTodate As Date) As DataTable

        Dim gSelectQuery As String = ""

        Dim appconfig As New AppSettings
        Dim dt As New DataTable
        Dim cmd As New System.Data.OleDb.OleDbCommand
        Dim cn As New System.Data.OleDb.OleDbConnection
        Try
            cn.ConnectionString = appconfig.GetConnectionString()
            cn.Open()
            cmd.Connection = cn

            ' The codes are kept in doctorCodes so they can be bound later, and sDoctors is reused
            ' for the placeholder list. For example, "D1,D2,D3" gives three codes and "?,?,?". An
            ' empty string splits into one empty code and so gives one "?".
            Dim doctorCodes() As String = sDoctors.Split(","c)
            sDoctors = String.Join(",", Enumerable.Repeat("?", doctorCodes.Length))


            gSelectQuery = " SELECT "
            ' Callers read columns by these aliases, because DataTable.Load names each column
            ' after its alias.
            gSelectQuery = gSelectQuery & "A.BK_SLNO ApBk_SLNO,A.LH_CODE ApBk_LocalHospitalCode,A.DO_CODE ApBk_DoctorCode,A.PTD_DATE ApBk_AppDate,to_char(A.PTD_DATE,'dd/MM/yyyy') ApBk_CAppDate, "
            gSelectQuery = gSelectQuery & "A.DON_TOKEN ApBk_AppToken, A.CS_CODE ApBk_SessionCode, A.PT_NO ApBk_PtNo, A.PTD_DATETIME ApBk_AppFrom, A.PTD_TODATETIME ApBk_AppTo,  "
            ' Slot times become HHMM integers so they can be compared numerically: 09:30 gives 930
            ' and 14:05 gives 1405.
            gSelectQuery = gSelectQuery & " TO_NUMBER(TO_CHAR(A.PTD_DATETIME,'HH24MI')) ApBk_AppNFrom, TO_NUMBER(TO_CHAR(A.PTD_TODATETIME,'HH24MI')) ApBk_AppNTo, "
            ' Dots are stripped from the salutation alias and then ". " is added, so an alias
            ' "MR." and a name "JOHN DOE" come out as "Mr. John Doe".
            gSelectQuery = gSelectQuery & "A.MH_CODE ApBk_AppHospitalCode,A.SA_CODE ApBk_PtSalutationCode,INITCAP(replace(I.SAC_ALIAS,'.','') || '. ' || A.PTC_NAME) ApBk_PtName,nvl(A.PTC_ADD1,' ') ApBk_PtAddress,nvl(A.PTC_EMAIL,' ') ApBk_PtEmail,  "
            gSelectQuery = gSelectQuery & "nvl(A.PTC_MOBILE,'') ApBk_PtMobile,nvl(A.PTC_CONTACT,'') ApBk_PtPhone, nvl(A.PTC_REMARKS,'') ApBk_AppRemarks, "
            gSelectQuery = gSelectQuery & "nvl(A.ADD_DATE,A.DOD_EDDATE) ApBk_AppCreatedOn,A.US_CODE ApBk_AppUserCode,nvl(A.PTC_STANDBY,'N') ApBk_AppStandBy,nvl(A.PTC_CONFIRM,'N') ApBk_AppConfirm, nvl(A.ADC_CANCEL,'N') ApBk_AppCancel,  "
            gSelectQuery = gSelectQuery & " A.ADC_CANCELEDUSER ApBk_CancelledUser,to_char(A.ADC_CANCELEDDATE,'dd/MM/yyyy HH24:mi:ss') ApBk_CancelledDate, "
            gSelectQuery = gSelectQuery & "A.ADV_CANCELREMARK ApBk_AppCancelRemark,nvl(A.PTC_MARK,'N') ApBk_AppArrivalMark, A.ADV_FROM ApBk_AppFromModule, A.ADV_EDDATE EditDate , "
            ' Sex codes M, F, T and O map to words, and any other code, including NULL, falls
            ' through to 'Other'.
            gSelectQuery = gSelectQuery & "INITCAP ((select sac_alias from salutation where salutation.sa_code  = B.sa_code) || ' ' || B.DOC_NAME ) DOC_NAME,INITCAP(C.SPC_DESC) SPC_DESC, INITCAP(D.CSC_DESC) CSC_DESC,E.MHC_DESC AppHospital,F.MHC_DESC LocalHosiptal,INITCAP(nvl(G.USC_NAME,'')) EditedBy,decode(H.PTC_SEX,'M','Male','F','Female','T','Transgender','O','Other','Other') Sex, H.PTD_DOB Dob, "
            gSelectQuery = gSelectQuery & "INITCAP(NVL(H.PTC_NATIONALITY,' ')) Nationality, NVL(PTN_YEARAGE,0) YearAge, NVL(PTN_MONTHAGE,0) MonthAge, NVL(PTN_DAYAGE,0) DayAge,H.PTC_PATIENTIMAGENAME PatientPhoto,NVL(A.ADC_LOPHONE,H.ptc_lophone) ptc_lophone,"
            ' InfectStatus is 'CN' when the patient's CN status is 'Y'. Otherwise it is 'VL' when
            ' the VL status is 'Y', and 'N' when that status is 'N' or missing. Each scalar
            ' subquery must find at most one row per patient and type, or Oracle raises an error
            ' and the method returns Nothing.
            gSelectQuery = gSelectQuery & " decode(nvl((select pdc_status from pat_dis_status where  pdc_distype='CN' and pat_dis_status.pt_no= A.PT_NO),'N'),'Y', 'CN', "
            gSelectQuery = gSelectQuery & "decode(nvl((select pdc_status from pat_dis_status where  pdc_distype='VL' and pat_dis_status.pt_no= A.PT_NO),'N'),'Y','VL','N','N')) InfectStatus,"
            ' The alias is quoted so Oracle keeps its mixed case; unquoted aliases come back
            ' upper-cased.
            gSelectQuery = gSelectQuery & "     D.CSC_ALIAS ""Session"" ,nvl(visitdetl.VSC_RESULTREADY,'N') VSC_RESULTREADY,nvl(visitdetl.vsc_status,'P') vsc_status,nvl(H.ptc_pttype,'NO') pttype,"
            gSelectQuery = gSelectQuery & " nvl(visitdetl.VSC_FOLLOWUP,'N') VSC_FOLLOWUP, INITCAP(NVL(J.USC_NAME,'')) CancelledBy,APN_SERIALNO SERIALNO,nvl(visitdetl.VSC_RECONSULT,'N') VSC_RECONSULT,nvl(A.ADC_TELECONSULT,'N') ADC_TELECONSULT, "
            gSelectQuery = gSelectQuery & " visitdetl.VSD_TOAPPTIME AppointmentTime "
            ' Tables marked (+) in the WHERE clause are optional (G, H, I, F, J, visitdetl). B, C,
            ' D and E are inner joins, so a booking without a matching doctor, speciality, session
            ' or hospital row is dropped.
            gSelectQuery = gSelectQuery & "from advbookblck A, Doctor B, Speciality C, CSession D,MultiHospital E,MultiHospital F,Users G,Patient H,salutation I,visitdetl,Users J where  "
            gSelectQuery = gSelectQuery & "A.DO_CODE=B.DO_CODE and B.SP_CODE=C.SP_CODE and A.CS_CODE=D.CS_CODE AND "
            gSelectQuery = gSelectQuery & "A.MH_CODE=E.MH_CODE and A.CS_CODE=D.CS_CODE AND A.US_CODE=G.US_CODE(+) AND "
            gSelectQuery = gSelectQuery & "A.PT_NO=H.PT_NO(+) and A.SA_CODE=I.SA_CODE(+) AND "
            gSelectQuery = gSelectQuery & "A.LH_CODE= F.MH_CODE(+) "


            gSelectQuery = gSelectQuery + " AND A.ADC_CANCELEDUSER          =J.US_CODE(+) "

            ' Dates are embedded as text using the invariant culture, so "/" stays a slash
            ' regardless of server culture. The range runs from 00:00:00 on the from-date to
            ' 23:59:59 on the to-date, so equal dates cover one whole day.
            gSelectQuery = gSelectQuery + " and A.PTD_DATE between to_date('" & dFromDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00','dd/MM/yyyy hh24:mi:ss')"
            gSelectQuery = gSelectQuery + " and  to_date('" & dTodate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59','dd/MM/yyyy hh24:mi:ss')"
            ' Placeholder order is the doctor codes first and then MH_CODE. The binding loop below
            ' must add parameters in exactly this order, because OLE DB ignores parameter names.
            gSelectQuery = gSelectQuery + " and  A.DO_CODE in (" & sDoctors & ")"
            gSelectQuery = gSelectQuery + " and  A.MH_CODE =?"

            ' Visit details are matched on doctor, session, booking number and standby flag. nvl
            ' on both sides makes a missing flag equal to 'N'. More than one matching visit row
            ' would repeat the booking.
            gSelectQuery = gSelectQuery & " AND visitdetl.do_code(+)  = A.do_code "
            gSelectQuery = gSelectQuery & " AND visitdetl.cs_code(+)  = A.cs_code  "
            gSelectQuery = gSelectQuery & " and visitdetl.BK_SLNO(+)=A.BK_SLNO"
            gSelectQuery = gSelectQuery & " and nvl(visitdetl.PTC_STANDBY(+),'N')=nvl(A.PTC_STANDBY,'N')"
            gSelectQuery = gSelectQuery & " order by A.PTD_DATE, A.PTD_DATETIME"

            cmd.CommandText = gSelectQuery
            For Each doctorCode As String In doctorCodes
                cmd.Parameters.AddWithValue("?", doctorCode)
            Next
            ' A Nothing hospital is sent as an empty string, which Oracle treats as NULL, so no
            ' rows match it.
            cmd.Parameters.AddWithValue("?", If(Hospital, ""))

            ' Load reads every row before the Using block closes the reader.
            Using dr As OleDbDataReader = cmd.ExecuteReader()
                dt.Load(dr)
            End Using
            cn.Close()
            Return dt

        Catch ex As Exception
            ' The log entry includes the current request URL, so this path expects to run inside a
            ' web request. Callers must test for Nothing rather than for an empty table.
            appconfig.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod.DeclaringType.Name & " : " & MethodBase.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            ' Disposal runs on both success and failure; on success the connection has already
            ' been closed above.
            cmd.Dispose()
            cn.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Returns the booking with the given serial number in the hospital held in session key
    ''' "HoCode", together with the names of its editing, creating and cancelling users. Rows are
    ''' not filtered on the cancel flag; ApBk_AppCancel carries it.
    ''' </summary>
    Public Function GetCancelledAppointment(ByVal ApBkSlNo As String) As DataTable

        Dim gSelectQuery As String = ""

        Dim appconfig As New AppSettings
        Dim dt As New DataTable
        Dim cmd As New System.Data.OleDb.OleDbCommand
        Dim cn As New System.Data.OleDb.OleDbConnection
        Try
            cn.ConnectionString = appconfig.GetConnectionString()
            cn.Open()
            cmd.Connection = cn


            gSelectQuery = " SELECT "
            gSelectQuery = gSelectQuery & " A.BK_SLNO ApBk_SLNO,A.DO_CODE ApBk_DoctorCode,A.PTD_DATE ApBk_AppDate,to_char(A.PTD_DATE,'dd/MM/yyyy') ApBk_CAppDate, "
            gSelectQuery = gSelectQuery & " A.DON_TOKEN ApBk_AppToken, A.CS_CODE ApBk_SessionCode, A.PT_NO ApBk_PtNo, "
            gSelectQuery = gSelectQuery & " TO_NUMBER(TO_CHAR(A.PTD_DATETIME,'HH24MI')) ApBk_AppNFrom, TO_NUMBER(TO_CHAR(A.PTD_TODATETIME,'HH24MI')) ApBk_AppNTo, "
            gSelectQuery = gSelectQuery & " A.SA_CODE ApBk_PtSalutationCode,INITCAP(replace(I.SAC_ALIAS,'.','') || '. ' || A.PTC_NAME) ApBk_PtName,nvl(A.PTC_ADD1,' ') ApBk_PtAddress,nvl(A.PTC_EMAIL,' ') ApBk_PtEmail,  "
            gSelectQuery = gSelectQuery & " nvl(A.PTC_MOBILE,'') ApBk_PtMobile,nvl(A.PTC_CONTACT,'') ApBk_PtPhone, nvl(A.PTC_REMARKS,'') ApBk_AppRemarks, "
            ' Unlike GetAppointmentDetails, the creation time comes back here as formatted text
            ' rather than as a date value.
            gSelectQuery = gSelectQuery & " to_char(nvl(A.ADD_DATE,A.DOD_EDDATE),'dd/MM/yyyy HH24:mi:ss') ApBk_AppCreatedOn,A.US_CODE ApBk_AppUserCode,nvl(A.PTC_STANDBY,'N') ApBk_AppStandBy,nvl(A.PTC_CONFIRM,'N') ApBk_AppConfirm, nvl(A.ADC_CANCEL,'N') ApBk_AppCancel,  "
            gSelectQuery = gSelectQuery & " A.ADC_CANCELEDUSER ApBk_CancelledUser,to_char(A.ADC_CANCELEDDATE,'dd/MM/yyyy HH24:mi:ss') ApBk_CancelledDate, "
            gSelectQuery = gSelectQuery & " A.ADV_CANCELREMARK ApBk_AppCancelRemark,nvl(A.PTC_MARK,'N') ApBk_AppArrivalMark, A.ADV_FROM ApBk_AppFromModule, A.ADV_EDDATE EditDate , "
            gSelectQuery = gSelectQuery & " INITCAP(D.CSC_DESC) CSC_DESC, "
            ' Scalar subqueries leave a user name NULL when no Users row matches, instead of
            ' dropping the booking.
            gSelectQuery = gSelectQuery & " (select USC_NAME from Users where A.US_CODE=Users.US_CODE) EditedUser , "
            gSelectQuery = gSelectQuery & " (select USC_NAME from Users where A.ADC_CREATEDUSER=Users.US_CODE) CreatedUser , "
            gSelectQuery = gSelectQuery & " (select USC_NAME from Users where A.ADC_CANCELEDUSER=Users.US_CODE) CancelledUser "
            ' E and F supply no columns, but E is an inner join, so the booking's MH_CODE must
            ' exist in MultiHospital.
            gSelectQuery = gSelectQuery & "from advbookblck A, CSession D,salutation I,MultiHospital E,MultiHospital F where  "
            gSelectQuery = gSelectQuery & " A.CS_CODE=D.CS_CODE AND "
            gSelectQuery = gSelectQuery & " A.MH_CODE=E.MH_CODE and A.CS_CODE=D.CS_CODE AND "
            gSelectQuery = gSelectQuery & " A.SA_CODE=I.SA_CODE(+) AND "
            gSelectQuery = gSelectQuery & " A.LH_CODE= F.MH_CODE(+) "

            ' The serial number is bound first and the hospital code second, matching the two
            ' parameters added below.
            gSelectQuery = gSelectQuery + " and  A.BK_SLNO =? and A.MH_CODE=?"
            gSelectQuery = gSelectQuery & " order by A.PTD_DATE, A.PTD_DATETIME"

            cmd.CommandText = gSelectQuery
            cmd.Parameters.AddWithValue("?", If(ApBkSlNo, ""))
            ' The hospital comes from the ASP.NET session, not from an argument, and a missing
            ' value ends up as an empty string.
            cmd.Parameters.AddWithValue("?", If(CStr(System.Web.HttpContext.Current.Session("HoCode")), ""))

            Using dr As OleDbDataReader = cmd.ExecuteReader()
                dt.Load(dr)
            End Using
            cn.Close()
            Return dt

        Catch ex As Exception
            appconfig.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod.DeclaringType.Name & " : " & MethodBase.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            cn.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Queues a cancellation text by inserting a row with SMSFLAG 'N' into smscommon; nothing is
    ''' sent from here. Returns False for a blank mobile number, when no active cancel-message
    ''' module is configured, or on any error. Returns True once the insert has run.
    ''' </summary>
    Public Function CheckAndSendSMSOnCancel(ByVal gMobile As String, ByVal gPatientName As String, ByVal gAppDate As String, ByVal gToken As Integer, gSlotTime As String, ByVal gDoctorCode As String, gHospitalCode As String, Optional gApproxTime As String = "") As Boolean
        Dim gSMSTemplate, gSMSDrSalutation, gDoctor As String
        Dim gDepartment, gSpeciality As String
        Dim TokenChk As String
        TokenChk = ""
        gDoctor = ""

        Dim appconfig As New AppSettings

        Dim ConnAppointment As System.Data.OleDb.OleDbConnection = New System.Data.OleDb.OleDbConnection
        Dim CmdAppointment As System.Data.OleDb.OleDbCommand = New System.Data.OleDb.OleDbCommand

        ' A blank number returns before any connection is opened.
        If gMobile.Trim().Length = 0 Then
            Return False
        End If
        Dim gHospitalName As String = ""
        ' A configured short name wins, and the database is asked for a name only when that
        ' setting is blank.
        gHospitalName = appconfig.GetHospitalShortName()

        Dim dtModule As New DataTable
        Dim dtDoctorDetails As New DataTable
        Dim gQuery As String = ""
        gSMSDrSalutation = ""
        gDepartment = ""
        gSpeciality = ""
        Try
            ConnAppointment.ConnectionString = appconfig.GetConnectionString()
            ConnAppointment.Open()
            CmdAppointment.Connection = ConnAppointment

            Dim CentralHoDetails As String = ""

            ' ExecuteScalar takes the first column of the first row, so only one HOSPITAL row
            ' decides the flag. A value of 'Y' switches the name lookup and the template lookup to
            ' per-hospital queries.
            gQuery = "SELECT NVL(HOC_CENTRALHOSPITAL,'N') HOC_CENTRALHOSPITAL FROM  HOSPITAL "
            CmdAppointment.CommandText = gQuery
            CentralHoDetails = CmdAppointment.ExecuteScalar()

            If gHospitalName.Trim.Length = 0 Then
                ' In central mode the name comes from MULTIHOSPITAL for gHospitalCode; otherwise
                ' it comes from the single HOSPITAL row.
                If CentralHoDetails = "Y" Then
                    gQuery = "SELECT INITCAP(MHC_DESC) FROM MULTIHOSPITAL WHERE MH_CODE=?"
                    CmdAppointment.Parameters.AddWithValue("?", If(gHospitalCode, ""))
                Else
                    gQuery = "Select INITCAP(HOC_NAME) HOC_NAME from Hospital"
                End If
                CmdAppointment.CommandText = gQuery
                gHospitalName = CmdAppointment.ExecuteScalar()
                gHospitalName = gHospitalName.Trim
            End If

            gQuery = "select OPC_TOKEN_CHK from vw_opparam WHERE MH_CODE=?"
            CmdAppointment.CommandText = gQuery
            ' The command is reused, so the parameter possibly added in central mode must be
            ' cleared, or it would take this query's "?" position.
            CmdAppointment.Parameters.Clear()
            CmdAppointment.Parameters.AddWithValue("?", If(gHospitalCode, ""))
            ' A value of "T" later selects the fallback template that shows the slot time.
            TokenChk = CmdAppointment.ExecuteScalar()

            ' The salutation defaults to 'Dr' when the doctor has none. If no doctor row matches,
            ' the name, salutation, department and speciality stay empty strings.
            gQuery = "Select INITCAP(DOC_NAME) DOC_NAME,NVL(SALUTATION.SAC_ALIAS,'Dr') SAC_ALIAS,dpc_desc,spc_desc from doctor,SALUTATION,Speciality,Department where"
            gQuery = gQuery & " doctor.sp_code=speciality.sp_code and speciality.dp_code=department.dp_code and DOCTOR.SA_CODE = SALUTATION.SA_CODE(+) AND  Do_Code=?"
            CmdAppointment.CommandText = gQuery
            CmdAppointment.Parameters.Clear()
            CmdAppointment.Parameters.AddWithValue("?", If(gDoctorCode, ""))
            Using dr As OleDbDataReader = CmdAppointment.ExecuteReader()
                dtDoctorDetails.Load(dr)
            End Using
            If dtDoctorDetails.Rows.Count > 0 Then
                gDoctor = dtDoctorDetails.Rows(0)("DOC_NAME")
                gSMSDrSalutation = dtDoctorDetails.Rows(0)("SAC_ALIAS")
                gDepartment = dtDoctorDetails.Rows(0)("dpc_desc").ToString
                gSpeciality = dtDoctorDetails.Rows(0)("spc_desc").ToString
            End If

            ' An aggregate without GROUP BY always returns exactly one row. NCount then tells
            ' whether an active 'APPOINTMENT CANCEL' module with option 'MSS' exists, and max
            ' picks one remark if several match.
            gQuery = " Select count(MO_CODE) NCount, max(sp_remarks) SMSTemplate "
            gQuery = gQuery & "from serviceparam, modules "
            gQuery = gQuery & "where serviceparam.Moc_code = modules.MO_CODE and nvl(sp_execute,'N') ='Y' "

            CmdAppointment.Parameters.Clear()
            ' Clearing first and adding a parameter only in central mode keeps the number of bound
            ' values equal to the number of "?" placeholders, either zero or one.
            If CentralHoDetails = "Y" Then
                gQuery = gQuery & " and serviceparam.MH_CODE=? "
                CmdAppointment.Parameters.AddWithValue("?", If(gHospitalCode, ""))
            End If

            gQuery = gQuery & "and  upper(modules.moc_desc)='APPOINTMENT CANCEL' and nvl(sp_execute,'N') ='Y' and MOC_OPTION='MSS'"
            CmdAppointment.CommandText = gQuery
            Using dr As OleDbDataReader = CmdAppointment.ExecuteReader()
                dtModule.Load(dr)
            End Using
            If dtModule.Rows.Count > 0 Then
                If dtModule.Rows(0)("NCount") > 0 Then
                    gSMSTemplate = dtModule.Rows(0)("SMSTemplate").ToString.Trim
                Else
                    gSMSTemplate = ""
                    ' No configured module means no message is queued at all.
                    Return False
                End If
            End If

            TokenChk = TokenChk.Trim
            ' An empty stored remark falls back to a built-in text: token mode "T" shows <TIME>,
            ' and any other mode shows <DATE> <APPROXTIME>.
            If gSMSTemplate.Trim.Length = 0 Then
                If TokenChk = "T" Then
                    gSMSTemplate = "Appointment Cancellation</n>Your appointment with Dr. <DOCTOR>, <HOSPITAL> at <TIME>, <DATE> is Cancelled. "
                Else
                    gSMSTemplate = "Appointment Cancellation</n>Your appointment with Dr. <DOCTOR>, <HOSPITAL> on <DATE> <APPROXTIME> is Cancelled. "
                End If
            End If

            ' VB Replace here is case-sensitive, so only the all-upper and all-lower forms of each
            ' tag are filled. A tag such as <Patient> is left in the text.
            gSMSTemplate = Replace(gSMSTemplate, "<PATIENT>", gPatientName)
            gSMSTemplate = Replace(gSMSTemplate, "<patient>", gPatientName)
            gSMSTemplate = Replace(gSMSTemplate, "<DATE>", gAppDate)
            gSMSTemplate = Replace(gSMSTemplate, "<date>", gAppDate)
            ' Str(7) returns " 7" with a leading sign space, and Trim reduces it to "7".
            gSMSTemplate = Replace(gSMSTemplate, "<TOKEN>", Trim(Str(gToken)))
            gSMSTemplate = Replace(gSMSTemplate, "<token>", Trim(Str(gToken)))
            gSMSTemplate = Replace(gSMSTemplate, "<TIME>", gSlotTime)
            gSMSTemplate = Replace(gSMSTemplate, "<time>", gSlotTime)
            gSMSTemplate = Replace(gSMSTemplate, "<APPROXTIME>", gApproxTime)
            gSMSTemplate = Replace(gSMSTemplate, "<approxtime>", gApproxTime)
            gSMSTemplate = Replace(gSMSTemplate, "<DRSALUTATION>", gSMSDrSalutation)
            gSMSTemplate = Replace(gSMSTemplate, "<drsalutation>", gSMSDrSalutation)
            gSMSTemplate = Replace(gSMSTemplate, "<DOCTOR>", gDoctor)
            gSMSTemplate = Replace(gSMSTemplate, "<doctor>", gDoctor)
            gSMSTemplate = Replace(gSMSTemplate, "<HOSPITAL>", gHospitalName)
            gSMSTemplate = Replace(gSMSTemplate, "<hospital>", gHospitalName)
            gSMSTemplate = Replace(gSMSTemplate, "<DEPARTMENT>", gDepartment)
            gSMSTemplate = Replace(gSMSTemplate, "<department>", gDepartment)
            gSMSTemplate = Replace(gSMSTemplate, "<SPECIALITY>", gSpeciality)
            gSMSTemplate = Replace(gSMSTemplate, "<speciality>", gSpeciality)
            ' Both </N> and </n> become a line feed, which splits the heading from the body.
            gSMSTemplate = Replace(gSMSTemplate, "</N>", vbLf)
            gSMSTemplate = Replace(gSMSTemplate, "</n>", vbLf)


            ' The JSON is assembled by hand. Every string value goes through JsonEscape, while the
            ' token is digits only and is inserted unescaped.
            Dim gJsonData As String = ""
            gJsonData = "{"
            gJsonData = gJsonData & """PatientName"" : """ & JsonEscape(gPatientName) & ""","
            gJsonData = gJsonData & """AppDate"" : """ & JsonEscape(gAppDate) & ""","
            gJsonData = gJsonData & """Token"" : """ & Trim(Str(gToken)) & ""","
            gJsonData = gJsonData & """Time"" : """ & JsonEscape(gSlotTime) & ""","
            gJsonData = gJsonData & """Approxtime"" : """ & JsonEscape(gApproxTime) & ""","
            gJsonData = gJsonData & """Drsalutation"" : """ & JsonEscape(gSMSDrSalutation) & ""","
            gJsonData = gJsonData & """Doctor"" : """ & JsonEscape(gDoctor) & ""","
            gJsonData = gJsonData & """Hospital"" : """ & JsonEscape(gHospitalName) & ""","
            gJsonData = gJsonData & """Department"" : """ & JsonEscape(gDepartment) & ""","
            gJsonData = gJsonData & """Speciality"" : """ & JsonEscape(gSpeciality) & """"
            gJsonData = gJsonData & "}"

            ' The four "?" are bound in this order: mobile, message, hospital and JSON. The flag
            ' 'N', SYSDATE and the module code are fixed in the SQL.
            gQuery = " Insert into smscommon (MOBILENO, MESSAGE, SMSFLAG, CREDATE, MODULECODE, REMARKS,MH_CODE,SMC_JSONDATA ) "
            gQuery = gQuery & " Values (?, ?,'N',SYSDATE,'WPADC','APPOINTMENT CANCEL',?,?) "
            CmdAppointment.CommandText = gQuery
            CmdAppointment.Parameters.Clear()
            CmdAppointment.Parameters.AddWithValue("?", gMobile.Trim)
            CmdAppointment.Parameters.AddWithValue("?", gSMSTemplate)
            CmdAppointment.Parameters.AddWithValue("?", If(gHospitalCode, ""))
            CmdAppointment.Parameters.AddWithValue("?", gJsonData)
            CmdAppointment.ExecuteNonQuery()

            Return True

        Catch ex As Exception

            ' A failure in any lookup happens before the insert, so no row is queued for that
            ' call.
            appconfig.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod.DeclaringType.Name & " : " & MethodBase.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False

        Finally
            CmdAppointment.Dispose()
            ConnAppointment.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Escapes backslashes before quotes: a\b becomes a\\b and a"b becomes a\"b. Doing quotes first
    ''' would double the backslash just added before each quote. Nothing becomes an empty string,
    ''' and all other characters pass through unchanged.
    ''' </summary>
    Friend Shared Function JsonEscape(ByVal value As String) As String
        If value Is Nothing Then Return ""
        Return value.Replace("\", "\\").Replace("""", "\""")
    End Function

End Class
