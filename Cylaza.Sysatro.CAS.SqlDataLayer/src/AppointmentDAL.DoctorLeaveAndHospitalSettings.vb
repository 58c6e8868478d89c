' Reads leave, availability, pending-request and hospital configuration data for the appointment
' screens, using Oracle SQL functions over an OLE DB connection. Every method follows the same
' steps: take the connection string from AppSettings, build the SQL text by concatenation with
' embedded single quotes doubled, run it, and return a DataTable, a scalar string or a string
' array. The methods share no state, and each creates and disposes its own connection and command
' in Finally. On any exception the method logs through AppSettings.SaveTextToFile, including
' HttpContext.Current.Request.RawUrl, and the caller gets Nothing, so callers must check for
' Nothing.
Imports Cylaza.Sysatro.CAS.Core
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports System.Web
Imports System.Linq
Imports System.Collections.Generic
Imports System.Web.UI.WebControls


Partial Public Class AppointmentDAL


    ''' <summary>
    ''' Returns the leave rows for one or more doctors on the calendar date dDate at hospital
    ''' MhCode, joined to CSESSION for session names and times. DoctorCode may be a comma-separated
    ''' list. The hospital's AppointmentMode chooses between two query shapes, and both produce the
    ''' same column names, so callers can read either result the same way.
    ''' </summary>
    Public Function GetDoctorsLeaveFortheDay(DoctorCode As String, dDate As Date, MhCode As String) As DataTable
        '---------------------------------------------------
        'Purpose: to get the doctors leave details to show in the avail tokens page
        'Created on : 16 oct 2018
        '-----------------------------------------------
        Dim appSetting As New AppSettings
        Dim conn As OleDbConnection = New OleDbConnection
        Dim cmd As OleDbCommand = New OleDbCommand
        Dim result As DataTable
        Dim UserGroups As New List(Of UserGroupDto)
        Dim dt As New DataTable
        Dim strSql As String = ""
        Try
            conn.ConnectionString = appSetting.GetConnectionString()
            conn.Open()
            cmd.Connection = conn
            ' The order of these two replacements matters. Quotes are doubled first, then each
            ' comma becomes a closing quote, comma and opening quote, so the quotes added by the
            ' second step are not doubled. For example, D01,O'N becomes D01','O''N, and inside
            ' IN('...') this reads as IN('D01','O''N').
            DoctorCode = DoctorCode.Replace("'", "''").Replace(",", "','")
            ' Hospital settings are loaded with an empty argument. Only AppointmentMode is used
            ' here, to decide whether the leave rows must also match a DOCSESSION row.
            Dim sParam As HospitalSettingsDto = (New SettingsDAL).GetHospitalSettings("")
            ' In NoRestriction mode DOCSESSION is not joined, so a leave row is returned even when
            ' the doctor has no session record at this hospital. SSN_ADVBOOK is the constant 0 so
            ' the column still exists, as it does in the other branch.
            If sParam.AppointmentMode = HospitalSettingsDto.AppointmentModes.NoRestriction Then
                strSql = " SELECT TEMP.* "
                strSql += "  FROM (SELECT DO_CODE,0 SSN_ADVBOOK, "
                strSql += "               CSESSION.CS_CODE, "
                strSql += "               DO_DATE, "
                strSql += "               TO_CHAR (DO_DATE, 'dd/MM/yyyy') DateString, "
                ' csn_stime and csn_etime keep only the clock time of the session and attach
                ' today's date from sysdate, not the leave date. For example, a 09:30 session
                ' start becomes today at 09:30:00, which lets the values be compared with the
                ' current time.
                strSql += "               to_date(to_char(sysdate,'dd/MM/yyyy') || ' ' || to_char(CSESSION.CSN_STIME,'hh24:mi:ss'),'dd/MM/yyyy hh24:mi:ss') csn_stime, "
                strSql += "               to_date(to_char(sysdate,'dd/MM/yyyy') || ' ' || to_char(CSESSION.CSN_ETIME,'hh24:mi:ss'),'dd/MM/yyyy hh24:mi:ss')  csn_etime, "
                ' ST_TIME and EN_TIME give the session times as HHMI integers for numeric
                ' comparison. For example, 09:30 gives 930 and 14:05 gives 1405.
                strSql += "               TO_NUMBER (TO_CHAR (CSESSION.CSN_STIME, 'HH24MI')) ST_TIME, "
                strSql += "               TO_NUMBER (TO_CHAR (CSESSION.CSN_ETIME, 'HH24MI')) EN_TIME, "
                strSql += "               INITCAP (CSESSION.CSC_DESC) SESSIONNAME, "
                strSql += "               DOCLEAVE.DOC_REMARKS "
                strSql += "          FROM DOCLEAVE, CSESSION "
                strSql += "         WHERE     DOCLEAVE.CS_CODE = CSESSION.CS_CODE "
                strSql += "               AND  DO_CODE IN('" + DoctorCode + "') "
                ' The range from 00:00:00 to 23:59:59 covers the whole day of dDate, whatever time
                ' parts dDate or DO_DATE carry. GetDateString is called with dd/MM/yyyy so the
                ' text matches the TO_DATE mask.
                strSql += "               AND DOCLEAVE.DO_DATE between TO_DATE('" + (New ClassDbFunctions).GetDateString(dDate, "dd/MM/yyyy") + " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                strSql += "               AND TO_DATE('" + (New ClassDbFunctions).GetDateString(dDate, "dd/MM/yyyy") + " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
                ' The hospital filter sits inside the derived table TEMP, so only this hospital's
                ' leave entries reach the outer SELECT.
                strSql += "               AND DOCLEAVE.DOC_MHCODE='" + Replace(MhCode, "'", "''") + "') TEMP "
            Else
                ' In the restricted modes, SSN_ADVBOOK comes from the doctor's session row, and
                ' the outer join conditions drop any leave row whose doctor and session code have
                ' no DOCSESSION entry at this hospital.
                strSql = " SELECT TEMP.*, DOCSESSION.SSN_ADVBOOK "
                strSql += "  FROM (SELECT DO_CODE, "
                strSql += "               CSESSION.CS_CODE, "
                strSql += "               DO_DATE, "
                strSql += "               TO_CHAR (DO_DATE, 'dd/MM/yyyy') DateString, "
                strSql += "               to_date(to_char(sysdate,'dd/MM/yyyy') || ' ' || to_char(CSESSION.CSN_STIME,'hh24:mi:ss'),'dd/MM/yyyy hh24:mi:ss') csn_stime, "
                strSql += "               to_date(to_char(sysdate,'dd/MM/yyyy') || ' ' || to_char(CSESSION.CSN_ETIME,'hh24:mi:ss'),'dd/MM/yyyy hh24:mi:ss')  csn_etime, "
                strSql += "               TO_NUMBER (TO_CHAR (CSESSION.CSN_STIME, 'HH24MI')) ST_TIME, "
                strSql += "               TO_NUMBER (TO_CHAR (CSESSION.CSN_ETIME, 'HH24MI')) EN_TIME, "
                strSql += "               INITCAP (CSESSION.CSC_DESC) SESSIONNAME, "
                strSql += "               DOCLEAVE.DOC_REMARKS "
                strSql += "          FROM DOCLEAVE, CSESSION "
                strSql += "         WHERE     DOCLEAVE.CS_CODE = CSESSION.CS_CODE "
                strSql += "               AND  DO_CODE IN('" + DoctorCode + "') "
                strSql += "               AND DOCLEAVE.DO_DATE between TO_DATE('" + (New ClassDbFunctions).GetDateString(dDate, "dd/MM/yyyy") + " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                strSql += "               AND TO_DATE('" + (New ClassDbFunctions).GetDateString(dDate, "dd/MM/yyyy") + " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
                strSql += "               AND DOCLEAVE.DOC_MHCODE='" + Replace(MhCode, "'", "''") + "') TEMP, "
                strSql += "       DOCSESSION "
                ' DOCSESSION is matched on both the session code and the doctor code, and the
                ' session row must belong to the same hospital as the leave row, so a doctor's
                ' sessions at other hospitals are ignored.
                strSql += " WHERE     TEMP.CS_CODE = DOCSESSION.CS_CODE "
                strSql += "       AND TEMP.DO_CODE = DOCSESSION.DO_CODE "
                strSql += "       AND DOCSESSION.SSC_MHCODE = '" + Replace(MhCode, "'", "''") + "' "
            End If

            cmd.CommandText = strSql
            ' DataTable.Load creates its columns from the reader using the SQL aliases, such as
            ' DateString, ST_TIME and SESSIONNAME, so callers depend on these exact alias names.
            Using reader As OleDbDataReader = cmd.ExecuteReader
                dt.Load(reader)
            End Using
            conn.Close()
            Return dt
        Catch ex As Exception
            ' The log text is built from HttpContext.Current.Request, so this path expects to run
            ' inside an HTTP request.
            appSetting.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " &
                                      Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message &
                                      " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            conn.Dispose()
        End Try
    End Function


    ''' <summary>
    ''' Returns the default appointment counter code configured for hospital MhCode in
    ''' MULTIHOSPITAL.
    ''' </summary>
    Public Function GetDefaultCounter(MhCode As String) As String
        '-----------------------------------------------------
        'Purpose : to get default counter
        'Created on : 15 jan 2019
        '------------------------------------------------------
        Dim appSetting As New AppSettings
        Dim conn As OleDbConnection = New OleDbConnection
        Dim cmd As OleDbCommand = New OleDbCommand
        Dim result As String
        Dim UserGroups As New List(Of UserGroupDto)
        Dim dt As New DataTable
        Dim strSql As String = ""
        Try
            conn.ConnectionString = appSetting.GetConnectionString()
            conn.Open()
            cmd.Connection = conn

            strSql = " SELECT MHC_CASAPPCOUNTER FROM MULTIHOSPITAL  "
            strSql += "       WHERE MH_CODE = '" & Replace(MhCode, "'", "''") & "' "

            cmd.CommandText = strSql
            ' ExecuteScalar returns the first column of the first row. Concatenating with an empty
            ' string turns a missing row or a null column into an empty string, so an empty result
            ' means no counter is set, while Nothing means the query failed.
            result = cmd.ExecuteScalar() & ""
            conn.Close()
            Return result
        Catch ex As Exception
            appSetting.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " &
                                      Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message &
                                      " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            conn.Dispose()
        End Try
    End Function


    ''' <summary>
    ''' Returns DO_CODE, DOC_NONCON and MH_CODE from VW_DOCTOR for the listed doctors at one
    ''' hospital. Only active doctors are included, and an inactive or unknown code simply has no
    ''' row.
    ''' </summary>
    Public Function GetNonConsultingDays(sDoCode As String, sHospital As String) As DataTable
        '-------------------------------------------------------
        'Purpose: to retrieve doctoor's availablity
        'Arguments : doctor code, hospital id
        'Created On: 25 jul 2022
        '--------------------------------------------------------
        Dim appSetting As New AppSettings
        Dim conn As OleDbConnection = New OleDbConnection
        Dim cmd As OleDbCommand = New OleDbCommand
        Dim result As DataTable
        Dim UserGroups As New List(Of UserGroupDto)
        Dim dt As New DataTable
        Dim strSql As String = ""
        Try
            conn.ConnectionString = appSetting.GetConnectionString()
            conn.Open()
            ' Unlike the leave query, this builds the complete quoted list, outer quotes included,
            ' so the SQL text is just IN (...). For example, D01,D02 becomes 'D01','D02'.
            sDoCode = "'" & sDoCode.Replace("'", "''").Replace(",", "','") & "'"

            cmd.Connection = conn
            strSql = " SELECT DO_CODE, DOC_NONCON, MH_CODE "
            strSql += "  FROM VW_DOCTOR "
            ' NVL maps a null DOC_STATUS to 'N', so doctors without a status flag are excluded,
            ' the same as inactive ones.
            strSql += " WHERE DO_CODE IN (" & sDoCode & ") AND MH_CODE = '" & Replace(sHospital, "'", "''") & "' AND NVL (DOC_STATUS, 'N') = 'Y' "
            cmd.CommandText = strSql
            Using reader As OleDbDataReader = cmd.ExecuteReader
                dt.Load(reader)
            End Using
            conn.Close()
            Return dt
        Catch ex As Exception
            appSetting.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " &
                                      Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message &
                                      " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            conn.Dispose()
        End Try
    End Function


    ''' <summary>
    ''' Returns open visit requests of type 'B', dated today or later, that are directed to hospital
    ''' MhCode, with patient, doctor and department details. The newest visit date comes first.
    ''' </summary>
    Public Function GetPendingProcedures(dDate As Date, Optional MhCode As String = "") As DataTable
        '----------------------------------------------------------
        'Purpose: to get the pending procedures
        'Created on: 20 nov 2018
        '----------------------------------------------------------
        Dim appSetting As New AppSettings
        Dim conn As OleDbConnection = New OleDbConnection
        Dim cmd As OleDbCommand = New OleDbCommand
        Dim result As DataTable
        Dim dt As New DataTable
        Dim strSql As String = ""
        Dim strWhereCond As String = ""
        Try
            conn.ConnectionString = appSetting.GetConnectionString()
            conn.Open()
            cmd.Connection = conn

            ' PTNAME joins the salutation alias and the patient name, then applies INITCAP. For
            ' example, alias MR and name JOHN DOE give Mr . John Doe. GENDER is Female only for
            ' 'F', and any other value, null included, gives Male.
            strSql = "select V.VRQ_SLNO SlNo,V.VRD_VISITDATE VRD_DATE,V.DO_CODE,P.SA_CODE,V.PT_NO PTNO,INITCAP  (S.SAC_ALIAS ||' . '|| P.PTC_PTNAME) PTNAME,DECODE (p.PTC_SEX, 'F', 'Female', 'Male') GENDER, "
            strSql += "p.PTN_YEARAGE,INITCAP (p.PTC_LOADD1) PTC_LOADD1, INITCAP (p.PTC_LOADD2) PTC_LOADD2, p.PTC_MOBILE, p.PTC_EMAIL, "
            ' DOC_NAME takes the doctor's salutation from a correlated subquery. ReqType treats a
            ' null request type as 'R' (Routine), and codes other than R, U and E give null.
            strSql += "INITCAP ((select sac_alias from salutation where salutation.sa_code  = d.sa_code) || ' ' || D.DOC_NAME ) DOC_NAME,decode(nvl(V.VRC_REQTYPE,'R'),'R','Routine','U','Urgent','E','Emergency') as ReqType, "
            strSql += "INITCAP (T.DPC_DESC) as DEPT, "
            strSql += "INITCAP (V.VRC_REMARKS) as REMARKS "
            strSql += "FROM VISITREQMAST v, "
            strSql += "patient p, "
            strSql += "DOCTOR D, "
            strSql += "DEPARTMENT T, "
            strSql += "SALUTATION S, "
            strSql += "SPECIALITY C "
            ' All the joins are inner joins, so a request is left out if its patient lacks a
            ' salutation or its doctor's speciality lacks a department.
            strSql += "WHERE  v.PT_NO=p.PT_NO "
            strSql += "AND v.DO_CODE = d.DO_CODE "
            strSql += "AND v.VSC_TYPE = 'B' "
            strSql += "AND  P.SA_CODE = S.SA_CODE "
            strSql += "AND D.SP_CODE = C.SP_CODE "
            strSql += "AND C.DP_CODE = T.DP_CODE "
            ' Null cancel and close flags count as 'N', so a request stays pending until one of
            ' the flags is set to another value.
            strSql += "AND NVL(V.VRC_CANCEL,'N')='N' "
            strSql += "AND NVL(V.VRC_CLOSE,'N')='N' "
            ' TRUNC(SYSDATE) is midnight today, so visits earlier today are still included.
            strSql += "AND V.VRD_VISITDATE >= TRUNC(SYSDATE) "
            ' The hospital code is trimmed before quoting, so surrounding spaces in MhCode do not
            ' stop it matching.
            strSql += " AND VRC_REQTOMHCODE = '" & MhCode.ToString.Trim.Replace("'", "''") & "' "
            strSql += "ORDER BY VRD_DATE DESC "
            cmd.CommandText = strSql

            Using reader As OleDbDataReader = cmd.ExecuteReader
                dt.Load(reader)
            End Using

            conn.Close()
            Return dt
        Catch ex As Exception
            appSetting.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " &
                                      Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message &
                                      " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            conn.Dispose()
        End Try
    End Function


    ''' <summary>
    ''' Returns outpatient parameter rows from VW_OPPARAM. With an empty mhcode it returns every
    ''' hospital's row; otherwise it returns only the matching hospital.
    ''' </summary>
    Public Function GetMultihospital(Optional mhcode As String = "") As DataTable
        '-------------------------------------------------------
        'Purpose : to get multihospital
        'Created on : 18 apr 2019
        '---------------------------------------------------------
        Dim appSetting As New AppSettings
        Dim conn As OleDbConnection = New OleDbConnection
        Dim cmd As OleDbCommand = New OleDbCommand
        Dim result As DataTable
        Dim UserGroups As New List(Of UserGroupDto)
        Dim dt As New DataTable
        Dim strSql As String = ""
        Try
            conn.ConnectionString = appSetting.GetConnectionString()
            conn.Open()
            cmd.Connection = conn

            strSql = "SELECT MH_CODE, OPN_RENPRD, OPN_RENFEE, OPN_LAOPNO, OPN_VSNO, OPC_OUCODE, OPC_FIRST, OPN_BILLNO, OPN_VSNEW, OPN_REGFEE, OPN_ADVFEE, OPN_SPLFEE, OPN_ADVBOOK, OPN_MLC, OPN_PETTYNO, OPN_APPNO, OPN_ARNO, OPN_ADVREFNO, OPN_CREDIT_REC, OPC_BILLOUTLET, OPC_BILLCOUNTER, OPC_STAFFCRCOCODE, OPN_CUCODE, OPC_OBPROCCODE, OPC_ORGCODE, OPC_REFUNDWITHREQ, OPC_PTNOCHARLAST, OPC_ISSFILETYPE2, OPC_APPOINTMENTSMS, OPC_DOCSTOPALERTINTERVAL, OPC_CONCODE, OPC_RECPRINT_VISIT, OPC_SEP_CASHCOLLECTION, OPC_ENABLECANMASTERREM FROM VW_OPPARAM  "
            ' Only a zero-length string skips the filter. mhcode is not trimmed, so a value made
            ' of spaces still adds a WHERE clause.
            If mhcode.Length > 0 Then
                strSql += "  where MH_CODE='" & mhcode.Replace("'", "''") & "'"
            End If

            cmd.CommandText = strSql

            Using reader As OleDbDataReader = cmd.ExecuteReader
                dt.Load(reader)
            End Using
            Return dt
        Catch ex As Exception
            appSetting.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " &
                                      Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message &
                                      " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            conn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns every column of the active cancellation reasons whose RSC_TYPE equals RS_TYPE.
    ''' Because of select *, the result columns follow the CANCELREASON table definition.
    ''' </summary>
    Public Function GetcancellationReason(Optional sDoCode As String = "", Optional sHospital As String = "", Optional RS_TYPE As String = "") As DataTable
        '--------------------------------------------------------
        'Purpose : Get Cancellation Reason
        'Created on  : April 21, 2023
        '--------------------------------------------------------

        Dim appSetting As New AppSettings
        Dim conn As OleDbConnection = New OleDbConnection
        Dim cmd As OleDbCommand = New OleDbCommand
        Dim result As DataTable
        Dim UserGroups As New List(Of UserGroupDto)
        Dim dt As New DataTable
        Dim strSql As String = ""
        Try
            conn.ConnectionString = appSetting.GetConnectionString()
            conn.Open()
            cmd.Connection = conn
            strSql = "select * from CANCELREASON where RSC_STATUS='Y' AND RSC_TYPE='" & Replace(RS_TYPE, "'", "''") & "'"

            cmd.CommandText = strSql
            Using reader As OleDbDataReader = cmd.ExecuteReader
                dt.Load(reader)
            End Using
            Return dt
        Catch ex As Exception
            appSetting.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " &
                                      Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message &
                                      " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
        Finally
            cmd.Dispose()
            conn.Dispose()
        End Try
    End Function


    ''' <summary>
    ''' Returns active introduction sources with the description in INITCAP form. When sWord is not
    ''' blank, the list is narrowed to descriptions that contain sWord, ignoring case.
    ''' </summary>
    Public Function GetSourceOfInformation(ByVal sWord As String) As DataTable
        '----------------------------------------------------------------------------
        'Created date       : 04 aug 2020
        '----------------------------------------------------------------------------
        Dim appSetting As New AppSettings
        Dim conn As OleDbConnection = New OleDbConnection
        Dim cmd As OleDbCommand = New OleDbCommand
        Dim result As DataTable
        Dim UserGroups As New List(Of UserGroupDto)
        Dim dt As New DataTable
        Dim strSql As String = ""
        Try
            conn.ConnectionString = appSetting.GetConnectionString()
            conn.Open()
            cmd.Connection = conn

            strSql = " SELECT initcap(INTRODUCTIONSOURCE.IS_DESC) IS_DESC, INTRODUCTIONSOURCE.IS_CODE "
            strSql += "  FROM INTRODUCTIONSOURCE "
            strSql += " WHERE INTRODUCTIONSOURCE.ACTIVE = 'Y' "
            If sWord.Trim.Length > 0 Then
                ' Both sides are upper-cased and sWord is trimmed, so the search ignores case and
                ' the word's position in the description. For example, an input of  cam  becomes
                ' LIKE '%CAM%'.
                strSql += "       AND UPPER (INTRODUCTIONSOURCE.IS_DESC) LIKE '%" & sWord.Trim.ToUpper.Replace("'", "''") & "%' "
            End If
            cmd.CommandText = strSql
            Using reader As OleDbDataReader = cmd.ExecuteReader
                dt.Load(reader)
            End Using
            conn.Close()
            Return dt
        Catch ex As Exception
            appSetting.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " &
                                      Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message &
                                      " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            conn.Dispose()
        End Try
    End Function


    ''' <summary>
    ''' Returns the hospitals that UserCode is linked to through USERCLINICS, optionally narrowed to
    ''' one hospital code, with each feature flag defaulting to 'N' when null. A user with no
    ''' USERCLINICS rows gets an empty table, not Nothing.
    ''' </summary>
    Public Function getMultihospitalParam(UserCode As String, Optional MhCode As String = "") As DataTable
        '-------------------------------------------------------
        'Purpose : to get multihospital
        'Created on : 25 apr 2019
        'SC-225 : added columns in query
        '---------------------------------------------------------
        Dim appSetting As New AppSettings
        Dim cn As OleDbConnection = New OleDbConnection
        Dim cmd As OleDbCommand = New OleDbCommand
        Dim result As DataTable
        Dim dt As New DataTable
        Dim sQuery As String = ""
        Try
            cn.ConnectionString = appSetting.GetConnectionString()
            cn.Open()
            cmd.Connection = cn
            sQuery += "SELECT MULTIHOSPITAL.MH_CODE, "
            sQuery += "  MULTIHOSPITAL.MHC_DESC, "
            sQuery += "  NVL(MULTIHOSPITAL.MHC_LASTLABRESULTVERISMS,'N') MHC_LASTLABRESULTVERISMS, "
            sQuery += "  NVL(MULTIHOSPITAL.MHC_SHOWAMINITIES,'N') MHC_SHOWAMINITIES,NVL(MHC_FEEFROMCAS,'N') MHC_FEEFROMCAS,Nvl(MHC_ENABLETELECONSULT,'N') MHC_ENABLETELECONSULT, "
            sQuery += "  nvl(MHC_USERCASHSHIFT,'N') MHC_USERCASHSHIFT FROM MULTIHOSPITAL, "
            sQuery += "  USERCLINICS "
            sQuery += "WHERE USERCLINICS.MH_CODE=MULTIHOSPITAL.MH_CODE "
            'SC-225 
            sQuery += "AND USERCLINICS.US_CODE  ='" & Replace(UserCode, "'", "''") & "' "
            ' MhCode is trimmed both for the emptiness test and in the filter value, so a code
            ' padded with spaces still matches and a blank code returns all of the user's
            ' hospitals.
            If MhCode.Trim.Length > 0 Then
                sQuery += "  and  MULTIHOSPITAL.MH_CODE='" & MhCode.Trim.Replace("'", "''") & "'"
            End If

            cmd.CommandText = sQuery
            Using reader As OleDbDataReader = cmd.ExecuteReader
                dt.Load(reader)
            End Using
            cn.Close()
            result = dt
            Return result
        Catch ex As Exception
            appSetting.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " &
                                      Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message &
                                      " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            cn.Dispose()
        End Try
    End Function


    ''' <summary>
    ''' Returns the description and code of each active counter belonging to hospital mhcode. A null
    ''' CNC_STATUS counts as inactive.
    ''' </summary>
    Public Function getMultihospitalCounterFromMHCode(mhcode As String) As DataTable
        '-------------------------------------------------------
        'Purpose: getMultihospitalCounterFromMHCode
        'Created on : 26 apr 2019
        '---------------------------------------------------------
        Dim appSetting As New AppSettings
        Dim cn As OleDbConnection = New OleDbConnection
        Dim cmd As OleDbCommand = New OleDbCommand
        Dim result As DataTable
        Dim dt As New DataTable
        Dim sQuery As String = ""
        Try
            cn.ConnectionString = appSetting.GetConnectionString()
            cn.Open()
            cmd.Connection = cn
            sQuery = " select OPCOUNTER.CNC_DESC,OPCOUNTER.CN_CODE from OPCOUNTER where OPCOUNTER.OPC_MHCODE='" & Replace(mhcode, "'", "''") & "' AND  NVL(CNC_STATUS,'N') ='Y' "
            cmd.CommandText = sQuery
            Using reader As OleDbDataReader = cmd.ExecuteReader
                dt.Load(reader)
            End Using
            cn.Close()
            result = dt
            Return result
        Catch ex As Exception
            appSetting.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " &
                                      Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message &
                                      " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            cn.Dispose()
        End Try
    End Function


    ''' <summary>
    ''' Returns the token check flag, slot time format and standby display flag as a string array.
    ''' The hospital code comes from Session("HoCode"), so this must run in a request whose session
    ''' holds that key; otherwise the exception path returns Nothing.
    ''' </summary>
    Public Function getHospitalTimeFormatType() As String()
        '------------------------------------------------------------
        'purposee   : Get the Opparam Table Values
        'created on : 06/May/2019
        '------------------------------------------------------------
        Dim appSetting As New AppSettings
        Dim cn As OleDbConnection = New OleDbConnection
        Dim cmd As OleDbCommand = New OleDbCommand
        Dim result As DataTable
        Dim dt As New DataTable
        Dim sQuery As String = ""

        ' ssValues(3) declares four elements, indexes 0 to 3. Only indexes 0 to 2 are filled, so
        ' index 3 stays Nothing.
        Dim ssValues(3) As String
        Try
            cn.ConnectionString = appSetting.GetConnectionString()
            cn.Open()
            cmd.Connection = cn
            ' NVL gives OPC_SHOWSTANDBYAPP the value 'Y' when it is null, so standby appointments
            ' are shown unless the flag is set.
            sQuery = "SELECT OPC_TOKEN_CHK,HOC_CASAPPSLOTTIMEFORMAT, NVL(OPC_SHOWSTANDBYAPP,'Y') OPC_SHOWSTANDBYAPP FROM VW_OPPARAM,HOSPITAL WHERE " _
                                        + "MH_CODE='" + HttpContext.Current.Session("HoCode").ToString.Replace("'", "''") + "'"
            cmd.CommandText = sQuery
            Using reader As OleDbDataReader = cmd.ExecuteReader
                ' Each row read overwrites the same three elements, so when several rows come back
                ' the last one read wins. When no rows come back, every element stays Nothing,
                ' although the method still returns the array.
                While reader.Read
                    ssValues(0) = reader("OPC_TOKEN_CHK").ToString
                    ssValues(1) = reader("HOC_CASAPPSLOTTIMEFORMAT").ToString
                    ssValues(2) = reader("opc_showstandbyapp").ToString
                End While
            End Using
            Return ssValues
        Catch ex As Exception
            appSetting.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " &
                                      Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message &
                                      " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            cn.Dispose()
        End Try
    End Function
End Class
