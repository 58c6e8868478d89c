' Runs status checks and list queries on patient visits and admissions, and keeps a per-user
' patient access flag table. Each method builds its own AppSettings, opens a fresh OleDb
' connection, and binds the ? markers by position in the order the values are added. On any
' exception the method logs through SaveTextToFile and returns a sentinel instead of throwing:
' "Failed", Nothing, False or 0. GetFlagPatientInfoAccess, SetFlagPatientInfoAccess and
' RemoveFlagPatientInfoAccess read, insert and delete rows of the same CURRENT_USER table. Methods
' that touch clinical tables first load the shared sClinicalUser field from GetClinicalUser and
' prepend it to those table names.
#Region "Imports"

Imports System.Data.OleDb
Imports System.Web
Imports Cylaza.Sysatro.CAS.Core

#End Region

Partial Public Class PatientDAL


    ''' <summary>
    ''' Checks two cases in order. A matching visit on that date with VSC_EXTADMN 'A' returns
    ''' "ExistAdmn". Otherwise a matching 'R' visit owned by a different doctor returns "Exist".
    ''' When neither query finds a row, control reaches End Function and the String result is
    ''' Nothing.
    ''' </summary>
    Public Function PatientCheckReferred(ByVal DocCode As String, ByVal PtNo As String,
                                         ByVal VisitDate As String) As String

        Dim OasisConfig As AppSettings = New AppSettings()

        Dim oleDbSelectCmd As OleDbCommand = New OleDbCommand()
        Dim oleDbCon As OleDbConnection = New OleDbConnection()
        Dim oDs As DataTable = New DataTable()
        Dim strQuery As String = ""
        Try
            oleDbCon.ConnectionString = OasisConfig.GetConnectionString()

            oleDbCon.Open()
            oleDbSelectCmd.Connection = oleDbCon
            ' TO_DATE with only a date mask yields midnight, so a VSD_DATE holding a time of day
            ' does not match by equality. VisitDate must be day-first text, for example "05/03/"
            ' followed by a four-digit year.
            strQuery = "SELECT * FROM VISITDETL WHERE PT_NO=? AND VSD_DATE=TO_DATE(?, 'dd/mm/yyyy') " & _
                       " AND VSC_EXTADMN='A' "
            oleDbSelectCmd.CommandText = strQuery
            oleDbSelectCmd.Parameters.AddWithValue("@PtNo", If(PtNo, ""))
            oleDbSelectCmd.Parameters.AddWithValue("@VisitDate", If(VisitDate, ""))

            ' The Using closes the reader before the same command and connection run the second
            ' query. It also closes the reader when the Return inside it leaves early.
            Using dbreader As OleDbDataReader = oleDbSelectCmd.ExecuteReader
                If (dbreader.HasRows = True) Then
                    Return "ExistAdmn"
                End If
            End Using

            ' The 'A' check runs first, so a patient with both kinds of row on that date gets
            ' "ExistAdmn", not "Exist".
            strQuery = "SELECT * FROM VISITDETL WHERE PT_NO=? AND VSD_DATE=TO_DATE(?, 'dd/mm/yyyy')" & _
                       " AND VSC_EXTADMN='R' AND  visitdetl.DO_CODE <>?"
            oleDbSelectCmd.CommandText = strQuery
            ' Markers bind by position, so the old values must go. Without Clear, the two earlier
            ' values would sit first and the three new ones after them, giving five values for
            ' three markers.
            oleDbSelectCmd.Parameters.Clear()
            oleDbSelectCmd.Parameters.AddWithValue("@PtNo", If(PtNo, ""))
            oleDbSelectCmd.Parameters.AddWithValue("@VisitDate", If(VisitDate, ""))
            oleDbSelectCmd.Parameters.AddWithValue("@DocCode", If(DocCode, ""))
            Using dbreader As OleDbDataReader = oleDbSelectCmd.ExecuteReader
                If (dbreader.HasRows = True) Then
                    Return "Exist"
                End If
            End Using

        Catch ex As Exception
            ' The log text reads HttpContext.Current.Request, so outside an ASP.NET request this
            ' line throws from inside the Catch.
            OasisConfig.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' "Failed" lets callers tell a database error apart from the Nothing returned when no
            ' row matches.
            Return "Failed"
        Finally
            ' Finally runs after every Return above, including the early ones, so the command and
            ' connection are always disposed.
            oleDbSelectCmd.Dispose()
            oleDbCon.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Looks only for a 'D' row with this patient and visit serial number and returns "ExistAdmn"
    ''' when one exists. With no row the result is Nothing. An exception returns "Failed".
    ''' </summary>
    Public Function PatientCheckAdmition(ByVal DocCode As String, ByVal PtNo As String, ByVal Vsc_slno As String) As String

        Dim OasisConfig As AppSettings = New AppSettings()

        Dim oleDbSelectCmd As OleDbCommand = New OleDbCommand()
        Dim oleDbCon As OleDbConnection = New OleDbConnection()
        Dim oDs As DataTable = New DataTable()
        Dim strQuery As String = ""
        Try
            oleDbCon.ConnectionString = OasisConfig.GetConnectionString()

            oleDbCon.Open()
            oleDbSelectCmd.Connection = oleDbCon
            strQuery = "SELECT * FROM VISITDETL WHERE PT_NO=? AND vsc_slno=? " & _
                       " AND VSC_EXTADMN='D' "
            oleDbSelectCmd.CommandText = strQuery
            oleDbSelectCmd.Parameters.AddWithValue("@PtNo", If(PtNo, ""))
            oleDbSelectCmd.Parameters.AddWithValue("@VscSlno", If(Vsc_slno, ""))

            Using dbreader As OleDbDataReader = oleDbSelectCmd.ExecuteReader
                If (dbreader.HasRows = True) Then
                    Return "ExistAdmn"
                End If
            End Using

        Catch ex As Exception
            OasisConfig.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return "Failed"
        Finally
            oleDbSelectCmd.Dispose()
            oleDbCon.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Returns the CURRENT_USER rows for the patient with doctor and user names attached. These are
    ''' inner joins, so a row whose doctor or user code has no match is left out. No rows gives an
    ''' empty table, and an error gives Nothing.
    ''' </summary>
    Public Function GetFlagPatientInfoAccess(ByVal Ptno As String) As DataTable


        Dim OasisConfig As AppSettings = New AppSettings()
        Dim oleDbSelectCmd As OleDbCommand = New OleDbCommand()
        Dim oleDbCon As OleDbConnection = New OleDbConnection()
        Dim oDs As DataTable = New DataTable()
        Dim strQuery As String = ""
        Try
            ' The prefix names part of a table, and table names cannot be bound as ? parameters.
            ' Its value is therefore concatenated into the text and must already carry any
            ' separator the table name needs.
            sClinicalUser = OasisConfig.GetClinicalUser()
            oleDbCon.ConnectionString = OasisConfig.GetConnectionString()
            oleDbCon.Open()
            oleDbSelectCmd.Connection = oleDbCon
            strQuery = " SELECT cruser.DO_CODE, "
            strQuery += "       DOCTOR.DOC_NAME, "
            strQuery += "       cruser.US_CODE, "
            strQuery += "       USERS.USC_NAME, "
            strQuery += "       cruser.PT_NO, "
            strQuery += "       cruser.VSC_SLNO "
            strQuery += "  FROM " & sClinicalUser & "CURRENT_USER cruser, DOCTOR, USERS "
            strQuery += " WHERE cruser.DO_CODE = DOCTOR.DO_CODE AND cruser.US_CODE = USERS.US_CODE "
            strQuery += " AND cruser.PT_NO=?"

            oleDbSelectCmd.CommandText = strQuery
            oleDbSelectCmd.Parameters.AddWithValue("@Ptno", If(Ptno, ""))
            Using dbreader As OleDbDataReader = oleDbSelectCmd.ExecuteReader
                oDs.Load(dbreader)
            End Using

            ' Closing here and disposing in Finally are both harmless. Finally still releases the
            ' connection when Load throws.
            oleDbCon.Close()
            Return oDs
        Catch ex As Exception
            OasisConfig.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oleDbSelectCmd.Dispose()
            oleDbCon.Dispose()
        End Try

    End Function
    ''' <summary>
    ''' Inserts one access row with values bound in the order DO_CODE, US_CODE, PT_NO, VSC_SLNO,
    ''' matching the column list. No existing row is looked up first. A repeat call either stores a
    ''' second row or, if the table rejects it, is logged and returns False.
    ''' </summary>
    Public Function SetFlagPatientInfoAccess(ByVal DoCode As String, ByVal UserCode As String, ByVal Ptno As String,
                                             ByVal VscSlno As String) As Boolean

        Dim OasisConfig As AppSettings = New AppSettings()
        Dim oleDbInsertCmd As OleDbCommand = New OleDbCommand()
        Dim oleDbCon As OleDbConnection = New OleDbConnection()
        Dim strQuery As String = ""
        Dim intAffectedRows As Integer = 0
        Try
            oleDbCon.ConnectionString = OasisConfig.GetConnectionString()
            oleDbCon.Open()
            sClinicalUser = OasisConfig.GetClinicalUser()
            oleDbInsertCmd.Connection = oleDbCon
            strQuery = "insert into  " & sClinicalUser & "current_user "
            strQuery += " (DO_CODE,US_CODE,PT_NO,VSC_SLNO)"
            strQuery += " values(?,?,?,?)"
            oleDbInsertCmd.CommandText = strQuery
            oleDbInsertCmd.Parameters.AddWithValue("@DoCode", If(DoCode, ""))
            oleDbInsertCmd.Parameters.AddWithValue("@UserCode", If(UserCode, ""))
            oleDbInsertCmd.Parameters.AddWithValue("@Ptno", If(Ptno, ""))
            oleDbInsertCmd.Parameters.AddWithValue("@VscSlno", If(VscSlno, ""))
            ' The affected-row count is ignored, so True only means the statement ran without an
            ' exception.
            oleDbInsertCmd.ExecuteNonQuery()
            oleDbCon.Close()
            Return True
        Catch ex As Exception
            OasisConfig.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            oleDbInsertCmd.Dispose()
            oleDbCon.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Deletes the user's access rows for one patient, or every row of the user when Ptno is empty
    ''' or Nothing. Unlike the other methods, it picks the connection string per HoCode.
    ''' </summary>
    Public Function RemoveFlagPatientInfoAccess(ByVal UserCode As String, ByVal HoCode As String, Optional ByVal Ptno As String = "") As Boolean
        Dim strDeleteQuery As String = ""
        Dim OasisConfig As AppSettings = New AppSettings()
        Dim oleDbDeleteCmd As OleDbCommand = New OleDbCommand()
        Dim oleDbCon As OleDbConnection = New OleDbConnection()
        Dim intAffectedRows As Integer = 0
        Dim strconn As String = ""
        Try
            ' For a missing key AppSettings returns Nothing, and ToString on Nothing throws, which
            ' selects the fallback key. For example, HoCode "01" reads "ConnString-01" first. If
            ' the fallback key is missing too, the outer Catch logs and returns False.
            Try
                strconn = System.Configuration.ConfigurationManager.AppSettings("ConnString-" + HoCode).ToString()
            Catch ex As Exception
                strconn = System.Configuration.ConfigurationManager.AppSettings("ConnString").ToString()
            End Try
            oleDbCon.ConnectionString = strconn
            oleDbCon.Open()
            sClinicalUser = OasisConfig.GetClinicalUser()
            oleDbDeleteCmd.Connection = oleDbCon

            strDeleteQuery = "DELETE FROM " & sClinicalUser & "current_user "
            strDeleteQuery += " WHERE US_CODE=?"
            ' The user marker is always first, and the optional patient marker is appended after
            ' it, so text and parameter order stay aligned.
            oleDbDeleteCmd.Parameters.AddWithValue("@UserCode", If(UserCode, ""))
            If Not String.IsNullOrEmpty(Ptno) Then
                strDeleteQuery += " AND PT_NO=?"
                oleDbDeleteCmd.Parameters.AddWithValue("@Ptno", Ptno)
            End If

            ' CommandText is assigned only after the optional condition, so the full text is used.
            oleDbDeleteCmd.CommandText = strDeleteQuery
            oleDbDeleteCmd.ExecuteNonQuery()
            oleDbCon.Close()
            Return True
        Catch ex As Exception
            OasisConfig.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            oleDbDeleteCmd.Dispose()
            oleDbCon.Dispose()
        End Try

    End Function
    ''' <summary>
    ''' Returns the outpatient visit list for OPIP "OP" or the inpatient admission list for "IP",
    ''' both for the session's hospital, newest first. Any other OPIP leaves strQuery empty,
    ''' executing it throws, and the result is Nothing.
    ''' </summary>
    Public Function GetPatientIPOPList(ByVal _Criteria As String, ByVal DoCode As String, ByVal OPIP As String) As DataTable

        Dim patientlistdt As DataTable = New DataTable
        Dim oasisconfig As AppSettings = New AppSettings()
        Dim oledbselectcmd As OleDbCommand = New OleDbCommand()
        Dim oledbcon As OleDbConnection = New OleDbConnection()

        Dim stripelist As New List(Of PatientDto)

        Dim strQuery As String = ""

        Try
            oledbcon.ConnectionString = oasisconfig.GetConnectionString()
            oledbcon.Open()
            oledbselectcmd.Connection = oledbcon
            sClinicalUser = oasisconfig.GetClinicalUser()

            ' _Criteria is expected to end with a trailing "AND", and everything from its last
            ' occurrence on is cut. For example, "PT_NO='7' AND " becomes "PT_NO='7' ". The search
            ' is case-sensitive. Non-blank text without "AND" makes Substring get -1 and throw,
            ' and Nothing also throws here; both end in the Catch returning Nothing.
            If _Criteria.Trim.Length > 0 Then
                _Criteria = _Criteria.Substring(0, _Criteria.LastIndexOf("AND"))
            End If

            If OPIP = "OP" Then


                strQuery = "  SELECT visitdetl.vsc_slno as  VisitSlno, "
                strQuery += "         A.pt_no as PtNo, "
                strQuery += "         visitdetl.do_Code as DoCode, "
                ' Builds the doctor's display name as the salutation alias, a space, and the name,
                ' all in initial capitals.
                strQuery += "         initcap((select sac_alias from salutation where doctor.sa_code = salutation.sa_code) || ' ' || doctor.doc_name ) doc_name, "
                strQuery += "         INITCAP (A.ptc_ptname) PatientName, "
                strQuery += "         INITCAP (A.PTC_NATIONALITY) PtNationality, "
                strQuery += "         NVL(A.PTC_CIVILCARDNO,'') as PtNationalId, "
                strQuery += "         A.PTN_YEARAGE, "
                strQuery += "         decode(A.ptc_sex,'M','Male','F','Female','T','Transgender','O','Other','Other') as PtGender , "
                ' Skips zero or null age parts. For example, year 0, month 4 and day 12 give "4M
                ' 12D ", with a trailing space.
                strQuery += "        decode(nvl(A.PTN_YEARAGE,0),0,'',A.PTN_YEARAGE ||'Y ') || decode(nvl(A.PTN_MONTHAGE,0),0,'',A.PTN_MONTHAGE || 'M ') || decode(nvl(A.PTN_DAYAGE,0),0,'',A.PTN_DAYAGE ||'D ') as PtAge,"
                strQuery += "         to_char(A.PTD_DOB,'dd/MM/yyyy') as PtDOB, "
                strQuery += "         A.PTC_EMAIL as PtEmail, "
                strQuery += "         A.PTC_PATIENTIMAGENAME AS PtPhoto, "
                strQuery += "         visitdetl.vsn_token, "
                strQuery += "         visitdetl.vsc_ent, "
                strQuery += "         INITCAP (csession.csc_alias) csc_alias, "
                strQuery += "         NVL (visitdetl.vsc_status, 'P') vsc_status, "
                strQuery += "         INITCAP (salutation.sac_alias) sac_alias, "
                strQuery += "         TO_CHAR (visitmast.VSD_DATE, 'HH:MI:SS PM') AS visit, "
                strQuery += "         visitmast.VSC_SLNOUNIQ, "
                strQuery += "         INITCAP (PTC_LANGUAGE) PTC_LANGUAGE, "
                strQuery += "         PTC_CARETYPE, "
                strQuery += "         ptc_alert, "
                strQuery += "         visitdetl.vsc_first, "
                strQuery += "         to_char(visitmast.VSD_DATE,'dd/MM/yyyy hh:mi:ss am') as VisitDate, "
                strQuery += "         A.PTC_MOBILE as PtMobile, "
                strQuery += "         vsd_apptime, "
                strQuery += "         ptc_standby, "
                ' Constant empty columns keep these names in the result even though this query has
                ' nothing to fill them. The IP branch adds the same ones.
                strQuery += "         '' CV_SLNO, "
                strQuery += "         '' TR_SLNO, "
                strQuery += "         visitmast.INS_SLNO, "
                strQuery += "         A.PTC_PATIENTIMAGENAME PatientPhoto, "
                strQuery += "         NVL (A.PTN_YEARAGE, 0) YearAge, "
                strQuery += "         NVL (A.PTN_MONTHAGE, 0) MonthAge, "
                strQuery += "         NVL (A.PTN_DAYAGE, 0) DayAge, "
                ' visitkey is outer joined, so a visit without a key row reports EMERGENCY as 'N'
                ' and a null SchemeCode.
                strQuery += "         NVL (visitkey.EMERGENCY_REG, 'N') EMERGENCY, "
                strQuery += "         visitkey.SC_CODE SchemeCode, "
                strQuery += "         OPC.CONSULT_START_DATE ConsultStartTime, "
                ' 'Y' whenever the outer join found a VisitReqmast row for the visit, otherwise
                ' 'N'.
                strQuery += "         DECODE (VRQ_SLNO, NULL, 'N', 'Y') RefRequest, "
                ' Gives 'CN' when the patient's CN status is 'Y', else 'VL' when the VL status is
                ' 'Y', else 'N'. For example, CN 'N' and VL 'Y' give 'VL'. Each subquery must
                ' return at most one row, or the whole query fails and the method returns Nothing.
                strQuery += "         DECODE ( "
                strQuery += "            NVL ( "
                strQuery += "               (SELECT pdc_status "
                strQuery += "                  FROM pat_dis_status "
                strQuery += "                 WHERE pdc_distype = 'CN' "
                strQuery += "                       AND pat_dis_status.pt_no = A.PT_NO), "
                strQuery += "               'N'), "
                strQuery += "            'Y', 'CN', "
                strQuery += "            DECODE ( "
                strQuery += "               NVL ( "
                strQuery += "                  (SELECT pdc_status "
                strQuery += "                     FROM pat_dis_status "
                strQuery += "                    WHERE pdc_distype = 'VL' "
                strQuery += "                          AND pat_dis_status.pt_no = A.PT_NO), "
                strQuery += "                  'N'), "
                strQuery += "               'Y', 'VL', "
                strQuery += "               'N', 'N')) "
                strQuery += "            InfectStatus ,to_char(visitdetl.vsd_date,'dd/MM/yyyy') as vsd_date ,"
                strQuery += "         DECODE(A.PT_NO,'',Initcap(A.PTC_LOADD1),Initcap(A.PTC_LOADD1) || decode(A.PTC_LOADD2,null,'',', ') || Initcap(A.PTC_LOADD2) ||decode(A.PTC_LOADD3,null,'',', ')|| Initcap(A.PTC_LOADD3) ||decode(A.PTC_LOADD4,null,'',', ')|| Initcap(A.PTC_LOADD4)) AS ADDRESS,nvl(visitmast.VSC_MLC,'N') MLCPATIENT "
                strQuery += "    FROM visitdetl, "
                strQuery += "         patient A, "
                strQuery += "         csession, "
                strQuery += "         salutation, "
                strQuery += "         visitmast, "
                strQuery += "         visitkey, "
                strQuery += "         doctor, "
                strQuery += "         " & sClinicalUser & "oppatientconsult OPC, "
                strQuery += "         VisitReqmast "
                strQuery += "   WHERE     visitdetl.VSC_SLNO = visitmast.VSC_SLNO "
                ' The (+) side is optional, so visits without a consult, visit key or request row
                ' are still listed.
                strQuery += "         AND OPC.VSC_SLNO(+) = VISITDETL.VSC_SLNO "
                strQuery += "         AND visitmast.VSC_SLNOUNIQ = visitkey.VSC_SLNO(+) "
                strQuery += "         AND visitmast.VSC_SLNO = VisitReqmast.VSC_SLNO(+) "
                strQuery += "         AND visitdetl.pt_no = A.pt_no "
                strQuery += "         AND visitdetl.cs_code = csession.cs_code "
                ' Drops cancelled visits. A null cancel flag counts as not cancelled.
                strQuery += "         AND NVL (visitdetl.vsc_cancel, 'N') <> 'C' "
                strQuery += "         AND A.sa_code = salutation.sa_code "
                strQuery += "         AND doctor.do_code = visitdetl.do_Code "

                ' In VB, Nothing compares equal to "", so a Nothing DoCode also skips the doctor
                ' filter.
                If DoCode <> "" Then

                    strQuery += "       AND visitdetl.do_Code = ?  "
                    oledbselectcmd.Parameters.AddWithValue("@DoCode", DoCode)
                End If
                ' This marker always follows the optional doctor marker. _Criteria is appended as
                ' raw text and adds no parameters, so it must not contain ? markers. A missing
                ' session value binds as an empty string.
                strQuery += "       And visitdetl.MH_CODE=? "
                oledbselectcmd.Parameters.AddWithValue("@hoCode", If(CStr(HttpContext.Current.Session("hoCode")), ""))

                If _Criteria.Length > 0 Then
                    strQuery += " AND " & _Criteria
                End If

                strQuery += " ORDER BY visitmast.VSD_DATE DESC"

            ElseIf OPIP = "IP" Then
                strQuery = "   SELECT IPADMISS.ip_no as IpNo, "
                strQuery += "         A.pt_no as PtNo, "
                strQuery += "         IPADMISS.do_code Docode, "
                strQuery += "         to_char(IPADMISS.IPD_DATE,'dd/MM/yyyy hh:mi:ss am') as AdmitDate, "
                strQuery += "         INITCAP (A.ptc_ptname) PtFullName, "
                strQuery += "         NURSTATION.nsc_alias, "
                strQuery += "         IPADMISS.PTN_YEARAGE, "
                strQuery += "         IPADMISS.ptn_monthage, "
                strQuery += "         IPADMISS.ptn_dayage, "
                strQuery += "         decode(IPADMISS.PTC_SEX,'M','Male','F','Female','T','Transgender','O','Other','Other') as PtGender, "
                ' PtAge is built from PATIENT ages, while the separate age columns above come from
                ' IPADMISS, so the two can differ.
                strQuery += "        decode(nvl(A.PTN_YEARAGE,0),0,'',A.PTN_YEARAGE ||'Y ') || decode(nvl(A.PTN_MONTHAGE,0),0,'',A.PTN_MONTHAGE || 'M ') || decode(nvl(A.PTN_DAYAGE,0),0,'',A.PTN_DAYAGE ||'D ') as PtAge,"
                strQuery += "         A.PTC_MOBILE as PtMobile, "
                strQuery += "         A.PTC_EMAIL as PtEmail, "
                strQuery += "          to_char(A.PTD_DOB,'dd/MM/yyyy') as PtDOB, "
                strQuery += "         bed.BDC_NO, "
                strQuery += "         ADMNREASON.rsc_desc, "
                strQuery += "         INITCAP (salutation.sac_alias) sac_alias, "
                strQuery += "         ipadmiss.ipc_status, "
                strQuery += "         INITCAP (ipadmiss.PTC_LANGUAGE) PTC_LANGUAGE, "
                strQuery += "         ipadmiss.PTC_CARETYPE, "
                strQuery += "         NULL TRD_DATE, "
                strQuery += "         '' cvc_close, "
                strQuery += "         '' CV_SLNO, "
                strQuery += "         '' TR_SLNO, "
                strQuery += "         A.PTC_PATIENTIMAGENAME PatientPhoto, "
                strQuery += "         INITCAP (A.PTC_NATIONALITY) PtNationality, "
                strQuery += "         NVL(A.PTC_CIVILCARDNO,'') as PtNationalId, "
                strQuery += "         ipadmiss.ins_slno, "
                strQuery += "         ipadmiss.SC_CODE, "
                strQuery += "         initcap ((select sac_alias from salutation where salutation.sa_code = doctor.sa_code) || ' ' || Doc_name)Doc_Name, "

                strQuery += "         DECODE ( "
                strQuery += "            NVL ( "
                strQuery += "               (SELECT pdc_status "
                strQuery += "                  FROM pat_dis_status "
                strQuery += "                 WHERE pdc_distype = 'CN' "
                strQuery += "                       AND pat_dis_status.pt_no = IPADMISS.PT_NO), "
                strQuery += "               'N'), "
                strQuery += "            'Y', 'CN', "
                strQuery += "            DECODE ( "
                strQuery += "               NVL ( "
                strQuery += "                  (SELECT pdc_status "
                strQuery += "                     FROM pat_dis_status "
                strQuery += "                    WHERE pdc_distype = 'VL' "
                strQuery += "                          AND pat_dis_status.pt_no = IPADMISS.PT_NO), "
                strQuery += "                  'N'), "
                strQuery += "               'Y', 'VL', "
                strQuery += "               'N', 'N')) "
                ' Here vsd_date includes the time, while the OP branch returns only the date.
                ' Callers that parse it must accept both formats.
                strQuery += "            InfectStatus,to_char(IPADMISS.IPD_DATE,'dd/MM/yyyy hh:mi:ss am') as vsd_date, "
                strQuery += "         DECODE(A.PT_NO,'',Initcap(A.PTC_LOADD1),Initcap(A.PTC_LOADD1) || decode(A.PTC_LOADD2,null,'',', ') || Initcap(A.PTC_LOADD2) ||decode(A.PTC_LOADD3,null,'',', ')|| Initcap(A.PTC_LOADD3) ||decode(A.PTC_LOADD4,null,'',', ')|| Initcap(A.PTC_LOADD4)) AS ADDRESS,nvl(IPADMISS.IPC_MLC,'N') MLCPATIENT "
                strQuery += "    FROM IPADMISS, "
                strQuery += "         ADMNREASON, "
                strQuery += "         NURSTATION, "
                strQuery += "         bed, "
                strQuery += "         salutation, "
                strQuery += "         Patient A, "
                strQuery += "         Doctor "
                strQuery += "   WHERE     IPADMISS.PT_NO = A.PT_NO "
                strQuery += "         AND IPADMISS.do_code = Doctor.do_code "
                strQuery += "         AND ipadmiss.bd_code = bed.bd_code "
                strQuery += "         AND bed.ns_code = NURSTATION.ns_code "
                strQuery += "         AND ipadmiss.rs_code = ADMNREASON.rs_code "
                strQuery += "         AND ipadmiss.sa_code = salutation.sa_code "
                If DoCode <> "" Then
                    strQuery += "         AND IPADMISS.do_code = ? "
                    oledbselectcmd.Parameters.AddWithValue("@DoCode", DoCode)
                End If
                strQuery += "       And IPADMISS.IPC_MHCODE=? "
                oledbselectcmd.Parameters.AddWithValue("@hoCode", If(CStr(HttpContext.Current.Session("hoCode")), ""))

                If _Criteria.Length > 0 Then
                    strQuery += " AND " & _Criteria
                End If

                strQuery += " ORDER BY IPADMISS.IPD_DATE DESC "

            End If


            ' The text is set once after either branch. All its parameters were already added in
            ' marker order.
            oledbselectcmd.CommandText = strQuery
            Using dbreader As OleDbDataReader = oledbselectcmd.ExecuteReader
                patientlistdt.Load(dbreader)
            End Using

            oledbcon.Close()
            Return patientlistdt
        Catch ex As Exception

            oasisconfig.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing

        Finally
            oledbselectcmd.Dispose()
            oledbcon.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Resets the external-admission columns of one visit, but only when the visit belongs to
    ''' DocCode and its status is 'R'. Markers bind VisitNo and then DocCode. Zero matching rows
    ''' still returns True.
    ''' </summary>
    Public Function PatientExternalAdmitCancel(ByVal VisitNo As String, ByVal DocCode As String) As Boolean

        Dim OasisConfig As AppSettings = New AppSettings()

        Dim oleDbSelectCmd As OleDbCommand = New OleDbCommand()
        Dim oleDbCon As OleDbConnection = New OleDbConnection()
        Dim oDs As DataTable = New DataTable()
        Dim strQuery As String = ""
        Try
            oleDbCon.ConnectionString = OasisConfig.GetConnectionString()

            oleDbCon.Open()
            oleDbSelectCmd.Connection = oleDbCon
            ' Once the status is no longer 'R', the second check in PatientCheckReferred stops
            ' finding this visit.
            strQuery = "  UPDATE VISITDETL SET VSC_EXTADMN='',   "
            strQuery += " VSC_EXTREFDOCODE='' ,VSD_EXTADMREQDATE='' "
            strQuery += " WHERE "
            strQuery += " VSC_SLNO=? AND  visitdetl.DO_CODE=?  "
            strQuery += " AND visitdetl.VSC_EXTADMN='R'  "
            oleDbSelectCmd.CommandText = strQuery
            oleDbSelectCmd.Parameters.AddWithValue("@VisitNo", If(VisitNo, ""))
            oleDbSelectCmd.Parameters.AddWithValue("@DocCode", If(DocCode, ""))
            oleDbSelectCmd.ExecuteNonQuery()
            oleDbCon.Close()
            Return True
        Catch ex As Exception
            OasisConfig.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            oleDbSelectCmd.Dispose()
            oleDbCon.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Returns how many death register rows exist for the patient. An error also returns 0, so a
    ''' failure looks the same as having no record.
    ''' </summary>
    Public Function CheckDeathStatus(ByVal Ptno As String) As Integer


        Dim OasisConfig As AppSettings = New AppSettings()
        Dim oleDbSelectCmd As OleDbCommand = New OleDbCommand()
        Dim oleDbCon As OleDbConnection = New OleDbConnection()
        Dim oDs As DataTable = New DataTable()
        Dim strQuery As String = ""
        Try
            sClinicalUser = OasisConfig.GetClinicalUser()
            oleDbCon.ConnectionString = OasisConfig.GetConnectionString()
            oleDbCon.Open()
            oleDbSelectCmd.Connection = oleDbCon
            strQuery = " SELECT COUNT(*) FROM DEATHREGMAST WHERE PT_NO=? "

            oleDbSelectCmd.CommandText = strQuery
            oleDbSelectCmd.Parameters.AddWithValue("@Ptno", If(Ptno, ""))
            Dim count = oleDbSelectCmd.ExecuteScalar()

            oleDbCon.Close()
            ' COUNT(*) always yields exactly one row, so ExecuteScalar gives a number even when no
            ' rows match, and CInt converts it.
            Return CInt(count)
        Catch ex As Exception
            OasisConfig.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return 0
        Finally
            oleDbSelectCmd.Dispose()
            oleDbCon.Dispose()
        End Try

    End Function
End Class
