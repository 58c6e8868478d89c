' Runs the portal's lookups by patient, policy, doctor, speciality and portal user over OleDb, and
' records "forgot patient ID" text messages. Each function builds its own connection from
' AppSettings, runs one or two commands, and disposes the command and connection in Finally, so no
' connection or command is shared between calls. Errors are logged through
' AppSettings.SaveTextToFile and returned as Nothing, or as False for SendSMSForgotpatientID, so
' callers must test the result rather than catch exceptions. SearchPatient calls
' SendSMSForgotpatientID whenever it finds matches, so a successful search also inserts a row into
' smscommon.
Imports System.Data.OleDb
Imports System.Web
Imports Cylaza.Sysatro.CAS.CoreObjects

Partial Public Class PortalUserDAL
    ''' <summary>
    ''' Returns PIC_SLNO for the PORTALPATIENTS row whose PUN_SLNO equals Val(punslno). Val reads
    ''' only the leading number, so "42abc" queries 42 and "abc" queries 0 instead of failing. When
    ''' no row matches, ExecuteScalar returns Nothing, the same value the catch returns.
    ''' </summary>
    Public Function Getpicslno(ByVal punslno As String) As String
        Dim objAppSettings As New AppSettings
        Dim objcon As New OleDbConnection
        Dim objcmd As New OleDbCommand
        Dim objTran As OleDbTransaction
        Dim ssql As String = ""
        Dim objClsDBFunctions As New ClassDbFunctions
        Dim scnt As String
        Dim scnt1 As String = ""
        Try
            objcon.ConnectionString = objAppSettings.GetConnectionString
            objcon.Open()
            objcmd.Connection = objcon
            objTran = objcon.BeginTransaction
            ' OleDb requires a command on a connection with a pending local transaction to be
            ' enlisted in it, otherwise ExecuteScalar throws.
            objcmd.Transaction = objTran
            ssql = "SELECT NVL(PIC_SLNO,'') PIC_SLNO FROM PORTALPATIENTS WHERE PUN_SLNO=" & Val(punslno) & " "
            objcmd.CommandText = ssql
            ' A DBNull result cannot be converted to String, so it goes to the catch and comes
            ' back as Nothing.
            scnt = objcmd.ExecuteScalar
            scnt1 = scnt

            Return scnt1
        Catch ex As Exception
            ' objTran is still Nothing when Open or BeginTransaction failed, so the rollback runs
            ' only if a transaction was started.
            If objTran IsNot Nothing Then objTran.Rollback()
            ' The log text reads HttpContext.Current.Request, so this handler needs a live web
            ' request; outside one it throws from inside the catch.
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name _
            + " : " & System.Reflection.MethodBase.GetCurrentMethod().Name() + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            objcmd.Dispose()
            objcon.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns sp_remarks of an enabled (null sp_execute counts as 'N') SERVICEPARAM row whose
    ''' module has option 'PPM', description msg and the session's hospital code. When several rows
    ''' match, ExecuteScalar takes the first one.
    ''' </summary>
    Public Function GetInsurancemessage(ByVal msg As String) As String
        Dim objAppSettings As New AppSettings
        Dim objcon As New OleDbConnection
        Dim objcmd As New OleDbCommand
        Dim objTran As OleDbTransaction
        Dim ssql As String = ""
        Dim objClsDBFunctions As New ClassDbFunctions
        Dim scnt As String
        Dim scnt1 As String = ""
        Try
            objcon.ConnectionString = objAppSettings.GetConnectionString
            objcon.Open()
            objcmd.Connection = objcon
            objTran = objcon.BeginTransaction
            objcmd.Transaction = objTran
            ssql = " select sp_remarks from SERVICEPARAM,modules "
            ssql = ssql & "     where modules.MO_CODE = SERVICEPARAM.moc_code and nvl(sp_execute,'N') ='Y' "
            ssql = ssql & "     and MOC_OPTION='PPM' and MOC_DESC=? "
            ssql = ssql & "     and SERVICEPARAM.MH_CODE=? "
            ' OleDb binds the ? markers by position, so msg must be added before the hospital
            ' code; the "@" names play no part. If(msg, "") turns Nothing into an empty string.
            objcmd.Parameters.AddWithValue("@msg", If(msg, ""))
            ' Concatenating with "" turns a missing HoCode session entry into an empty string,
            ' which then matches no MH_CODE.
            objcmd.Parameters.AddWithValue("@HoCode", "" & HttpContext.Current.Session("HoCode"))
            objcmd.CommandText = ssql
            scnt = objcmd.ExecuteScalar
            scnt1 = scnt

            Return scnt1
        Catch ex As Exception
            If objTran IsNot Nothing Then objTran.Rollback()
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name _
            + " : " & System.Reflection.MethodBase.GetCurrentMethod().Name() + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            objcmd.Dispose()
            objcon.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns PPC_OP and PPC_IP for a policy code, trimmed and upper-cased before binding. The
    ''' connection opens before Try, so a failed Open reaches the caller unlogged.
    ''' </summary>
    Public Function GetPolicyType(ByVal ppcode As String) As DataTable
        Dim objAppSettings As New AppSettings
        Dim objcmd As New OleDbCommand
        Dim objcon As New OleDbConnection
        Dim objTran As OleDbTransaction
        Dim ssql As String = ""
        Dim dtBranch As New DataTable
        objcon.ConnectionString = objAppSettings.GetConnectionString
        objcon.Open()
        objcmd.Connection = objcon
        Try
            ssql = " SELECT PPC_OP,PPC_IP "
            ssql = ssql & "  FROM PORTALPOLICYMAST  "
            ssql = ssql & " WHERE PP_CODE = ?  "
            objcmd.Parameters.AddWithValue("@ppcode", ppcode.Trim().ToUpper)

            objcmd.CommandText = ssql
            ' DataTable.Load reads the reader to the end, and Using closes the reader before the
            ' connection closes.
            Using reader As OleDbDataReader = objcmd.ExecuteReader
                dtBranch.Load(reader)
            End Using
            objcon.Close()
            Return dtBranch
        Catch ex As Exception
            If objTran IsNot Nothing Then objTran.Rollback()
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name _
        + " : " & System.Reflection.MethodBase.GetCurrentMethod().Name() + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Assigning the function name and then Exit Function returns Nothing; Finally still
            ' disposes the command and connection.
            GetPolicyType = Nothing
            Exit Function
        Finally
            objcmd.Dispose()
            objcon.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Finds patients by mobile number and date of birth. If any match, it sends their IDs by SMS
    ''' to that number and returns the matches either way.
    ''' </summary>
    Public Function SearchPatient(ByVal MobileNo As String, ByVal DateofBirth As Date) As DataTable
        Dim objAppSettings As New AppSettings
        Dim objcmd As New OleDbCommand
        Dim objcon As New OleDbConnection
        Dim objTran As OleDbTransaction
        Dim ssql As String = ""
        Dim dtPatient As New DataTable
        objcon.ConnectionString = objAppSettings.GetConnectionString
        objcon.Open()
        objcmd.Connection = objcon
        Try
            ssql = " SELECT PT_NO,initcap(PTC_PTNAME) PTC_PTNAME,nvl(PTC_EMAIL,'') PTC_EMAIL "
            ssql = ssql & "  FROM PATIENT  "
            ssql = ssql & " WHERE PTC_MOBILE = ?  "
            ' This is the only ? in the statement, so exactly one parameter is bound; the date
            ' goes in as literal text below.
            objcmd.Parameters.AddWithValue("@MobileNo", MobileNo.Trim)

            ' The two bounds cover the whole day: a birth date of 5 March 1990 matches PTD_DOB
            ' from 05/03/1990 00:00:00 through 05/03/1990 23:59:59, so stored times of day do not
            ' prevent a match. GetDateString's output must fit the dd/MM/yyyy mask that TO_DATE is
            ' given.
            ssql = ssql & " AND PTD_DOB >=  TO_DATE('" & (New ClassDbFunctions).GetDateString(DateofBirth, "dd/MM/yyyy") & "','dd/MM/yyyy') "
            ssql = ssql & " AND PTD_DOB <=  TO_DATE('" & (New ClassDbFunctions).GetDateString(DateofBirth, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "

            objcmd.CommandText = ssql
            Using reader As OleDbDataReader = objcmd.ExecuteReader
                dtPatient.Load(reader)
            End Using
            objcon.Close()
            If dtPatient.Rows.Count > 0 Then
                Dim sInsurancemsg As String = ""
                ' Builds a comma-separated list of "ID (Name)" entries in row order, for example
                ' two rows give "101 (Name1),205 (Name2)".
                For i As Integer = 0 To dtPatient.Rows.Count - 1

                    If i = 0 Then
                        ' Trim is late-bound on the cell value, so a null PTC_PTNAME throws and
                        ' the whole search returns Nothing even though rows were found.
                        sInsurancemsg = dtPatient.Rows(i).Item("PT_NO").ToString() + " (" + dtPatient.Rows(i).Item("PTC_PTNAME").trim().ToString() + ")"
                    Else
                        sInsurancemsg = sInsurancemsg + "," + dtPatient.Rows(i).Item("PT_NO").ToString() + " (" + dtPatient.Rows(i).Item("PTC_PTNAME").trim().ToString() + ")"
                    End If

                Next
                ' The greeting uses the first row's name, and the Boolean result is ignored, so an
                ' SMS failure does not change what SearchPatient returns. The connection is
                ' already closed here because SendSMSForgotpatientID opens its own.
                Dim bol As Boolean = SendSMSForgotpatientID(MobileNo, dtPatient.Rows(0).Item("PTC_PTNAME").ToString(), sInsurancemsg.ToString())
            End If
            Return dtPatient
        Catch ex As Exception
            If objTran IsNot Nothing Then objTran.Rollback()
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name _
        + " : " & System.Reflection.MethodBase.GetCurrentMethod().Name() + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            SearchPatient = Nothing
            Exit Function
        Finally
            objcmd.Dispose()
            objcon.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Writes the message as a row in smscommon with SMSFLAG 'N' and module 'PP' rather than
    ''' sending it. It returns False when the mobile is blank, when no enabled template row exists,
    ''' or on any error.
    ''' </summary>
    Public Function SendSMSForgotpatientID(ByVal gMobile As String, ByVal gPatientName As String, ByVal gptno As String) As Boolean
        Dim objAppSettings As New AppSettings
        Dim sSQL As String = ""

        Dim objcon As New OleDbConnection
        Dim objcmd As New OleDbCommand
        Dim sType As String = ""

        ' This check runs before Try, so a Nothing mobile number throws to the caller instead of
        ' returning False.
        If gMobile.Trim.Length = 0 Then
            Return False
        End If

        Dim sHospShortName As String = objAppSettings.GetHospitalShortName()
        Dim dt As New DataTable
        Dim dt_adt As New DataTable
        Dim smsstr As String = ""
        Try
            objcon.ConnectionString = objAppSettings.GetConnectionString
            objcon.Open()
            objcmd.Connection = objcon

            If sHospShortName.Trim.Length = 0 Then
                sSQL = "Select INITCAP(HOC_NAME) HOC_NAME from Hospital"
                objcmd.CommandText = sSQL
                sHospShortName = objcmd.ExecuteScalar()
                sHospShortName = sHospShortName.Trim()
            End If

            ' Aggregates without GROUP BY give exactly one row: NCount is the number of enabled
            ' 'FORGOT PATIENT ID' parameters and SMSTemplate is the greatest of their remarks.
            sSQL = " select count(MO_CODE) NCount, max(sp_remarks) SMSTemplate "
            sSQL = sSQL & "from serviceparam,modules "
            sSQL = sSQL & "where serviceparam.Moc_code = modules.MO_CODE and nvl(sp_execute,'N') ='Y' "
            sSQL = sSQL & "and MOC_OPTION='PPM' and MOC_DESC='FORGOT PATIENT ID'"

            objcmd.CommandText = sSQL
            Using reader As OleDbDataReader = objcmd.ExecuteReader
                dt.Load(reader)
            End Using

            If dt.Rows.Count > 0 Then
                ' A count of zero means the message is switched off, so nothing is inserted and
                ' False is returned.
                If dt.Rows(0).Item("NCount") > 0 Then
                    smsstr = dt.Rows(0).Item("SMSTemplate").ToString().Trim
                Else
                    smsstr = ""
                    Return False
                End If
            End If
            sType = sType.Trim

            ' An enabled but blank template falls back to this built-in text.
            If smsstr.Trim.Length = 0 Then
                smsstr = "Hi <NAME> </n> Your Patient ID : <PATIENTID> ."
            End If

            ' Replace is case-sensitive by default, so only the all-upper and all-lower
            ' placeholder spellings are substituted. With the default template, the name "A" and
            ' the ID list "7 (A)" give "Hi A " + line feed + " Your Patient ID : 7 (A) .".
            smsstr = Replace(smsstr, "<NAME>", gPatientName)
            smsstr = Replace(smsstr, "<name>", gPatientName)
            smsstr = Replace(smsstr, "<PATIENTID>", gptno)
            smsstr = Replace(smsstr, "<patientid>", gptno)
            smsstr = Replace(smsstr, "</N>", vbLf)
            smsstr = Replace(smsstr, "</n>", vbLf)

            sSQL = " Insert into smscommon (MOBILENO, MESSAGE, SMSFLAG, CREDATE, MODULECODE, REMARKS ) "
            sSQL = sSQL & " Values (?, ?,'N',SYSDATE,'PP','FORGOT PATIENT ID') "
            ' The earlier commands here added no parameters, so these two bind in order to the two
            ' ? markers: mobile first, then message.
            objcmd.Parameters.AddWithValue("@MOBILENO", gMobile)
            objcmd.Parameters.AddWithValue("@MESSAGE", smsstr)

            objcmd.CommandText = sSQL
            objcmd.ExecuteNonQuery()
            Return True

        Catch ex As Exception
            ' This logging does not touch HttpContext, so a failure here is recorded even outside
            ' a web request.
            objAppSettings.SaveTextToFile("Failed to SendSMSForgotpatientID : " & ex.Message, Nothing, "", "")
            Return False
        Finally
            objcmd.Dispose()
            objcon.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Returns the highest VSN_TOKEN today for the doctor, CS code and MH code among status 'C' or
    ''' 'O' visits that are not cancelled. NVL makes it "0" rather than Nothing when there are none,
    ''' and a numeric 17 comes back as "17".
    ''' </summary>
    Public Function GetLastConsultedToken(ByVal DoCode As String, ByVal CSCode As String, ByVal MHCode As String) As String
        Dim objAppSettings As New AppSettings
        Dim objcon As New OleDbConnection
        Dim objcmd As New OleDbCommand
        Dim objTran As OleDbTransaction
        Dim ssql As String = ""
        Dim cntTokenNumber As String = ""
        Try
            objcon.ConnectionString = objAppSettings.GetConnectionString
            objcon.Open()
            objcmd.Connection = objcon
            objTran = objcon.BeginTransaction
            objcmd.Transaction = objTran

            ssql = "select  NVL(Max(VSN_TOKEN),0) as TokenNo  from visitdetl where DO_CODE = ? and CS_Code = ? and VSC_STATUS IN ( 'C','O')"
            ' Equality with TRUNC(SYSDATE) matches only VSD_DATE values at today's midnight; a
            ' stored time of day leaves that visit out.
            ssql = ssql & " and MH_CODe =  ? and VSD_DATE =  TRUNC(SYSDATE) AND  NVL(VSC_CANCEL,'N')='N'"
            objcmd.Parameters.AddWithValue("@DoCode", If(DoCode, ""))
            objcmd.Parameters.AddWithValue("@CSCode", If(CSCode, ""))
            objcmd.Parameters.AddWithValue("@MHCode", If(MHCode, ""))

            objcmd.CommandText = ssql
            cntTokenNumber = objcmd.ExecuteScalar
            Return cntTokenNumber

        Catch ex As Exception
            If objTran IsNot Nothing Then objTran.Rollback()
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name _
            + " : " & System.Reflection.MethodBase.GetCurrentMethod().Name() + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            objcmd.Dispose()
            objcon.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns the patient's name in initial capitals for a trimmed PT_NO, or Nothing when no
    ''' patient matches or on error.
    ''' </summary>
    Public Function Getpatientname(ByVal ptno As String) As String
        Dim objAppSettings As New AppSettings
        Dim objcon As New OleDbConnection
        Dim objcmd As New OleDbCommand
        Dim objTran As OleDbTransaction
        Dim ssql As String = ""
        Dim objClsDBFunctions As New ClassDbFunctions
        Dim scnt As String
        Dim scnt1 As String = ""
        Try
            objcon.ConnectionString = objAppSettings.GetConnectionString
            objcon.Open()
            objcmd.Connection = objcon
            objTran = objcon.BeginTransaction
            objcmd.Transaction = objTran
            ssql = "SELECT initcap(PTC_PTNAME) PTNAME FROM PATIENT WHERE PT_NO=?"
            objcmd.Parameters.AddWithValue("@ptno", ptno.Trim())
            objcmd.CommandText = ssql
            scnt = objcmd.ExecuteScalar
            scnt1 = scnt

            Return scnt1
        Catch ex As Exception
            If objTran IsNot Nothing Then objTran.Rollback()
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name _
            + " : " & System.Reflection.MethodBase.GetCurrentMethod().Name() + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            objcmd.Dispose()
            objcon.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Lists active specialities from portalmultidoctor. SpName and SpCode both carry PMC_SPNAME.
    ''' </summary>
    Public Function getspeciality(Optional ByVal filter As String = "") As DataTable
        Dim objAppSettings As New AppSettings
        Dim objcmd As New OleDbCommand
        Dim objcon As New OleDbConnection
        Dim objTran As OleDbTransaction
        Dim ssql As String = ""
        Dim dtBranch As New DataTable
        objcon.ConnectionString = objAppSettings.GetConnectionString
        objcon.Open()
        objcmd.Connection = objcon
        Try
            ' DISTINCT applies to the whole selected row, not only to PMC_SPNAME, so one name with
            ' two sp_code values gives two rows.
            ssql = " SELECT DISTINCT(PMC_SPNAME) SpName,PMC_SPNAME SpCode,sp_code  FROM portalmultidoctor WHERE pmc_status ='Y' "

            If filter.Trim.Length > 0 Then
                ' The filter is appended as-is after pmc_status ='Y', so it must begin with a
                ' connective such as " AND ".
                ssql = ssql & filter
            End If

            objcmd.CommandText = ssql
            Using reader As OleDbDataReader = objcmd.ExecuteReader
                dtBranch.Load(reader)
            End Using
            objcon.Close()
            Return dtBranch
        Catch ex As Exception
            If objTran IsNot Nothing Then objTran.Rollback()
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name _
        + " : " & System.Reflection.MethodBase.GetCurrentMethod().Name() + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            getspeciality = Nothing
            Exit Function
        Finally
            objcmd.Dispose()
            objcon.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Lists active doctors with their hospital description, ordered by doctor name. The connection
    ''' comes from GetDefaultConnectionString("") rather than GetConnectionString.
    ''' </summary>
    Public Function GetDrDetails(Optional ByVal filter As String = "") As DataTable
        Dim objAppSettings As New AppSettings
        Dim objcmd As New OleDbCommand
        Dim objcon As New OleDbConnection
        Dim objTran As OleDbTransaction
        Dim ssql As String = ""
        Dim dtBranch As New DataTable
        objcon.ConnectionString = objAppSettings.GetDefaultConnectionString("")
        objcon.Open()
        objcmd.Connection = objcon
        Try
            ' The (+) outer join keeps doctors that have no MULTIHOSPITAL row; their MHC_DESC is
            ' null.
            ssql = "SELECT portalmultidoctor.*,initcap(MULTIHOSPITAL.MHC_DESC) MHC_DESC FROM portalmultidoctor,MULTIHOSPITAL WHERE pmc_status ='Y' AND portalmultidoctor.MH_CODE            =MULTIHOSPITAL.MH_CODE(+) "
            If filter.Trim.Length > 0 Then
                ' The filter goes in before ORDER BY, so it may hold only further conditions,
                ' starting with a connective such as " AND ".
                ssql = ssql & filter
            End If
            ssql = ssql & " ORDER BY PMC_DOCNAME "
            objcmd.CommandText = ssql
            Using reader As OleDbDataReader = objcmd.ExecuteReader
                dtBranch.Load(reader)
            End Using
            objcon.Close()
            Return dtBranch
        Catch ex As Exception
            If objTran IsNot Nothing Then objTran.Rollback()
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name _
        + " : " & System.Reflection.MethodBase.GetCurrentMethod().Name() + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            GetDrDetails = Nothing
            Exit Function
        Finally
            objcmd.Dispose()
            objcon.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the portaluser rows for the trimmed, upper-cased name, or Nothing when the name is
    ''' free. Errors also return Nothing, so a failed query looks like an available name.
    ''' </summary>
    Public Function CheckUserNameAvailability(ByVal username As String) As DataTable
        Dim objAppSettings As New AppSettings
        Dim sSQL As String = ""
        Dim dtGetMailContent As New DataTable
        Dim dtsmsgetway As New DataTable

        Dim objcon As New OleDbConnection
        Dim objcmd As New OleDbCommand
        Try
            objcon.ConnectionString = objAppSettings.GetConnectionString
            objcon.Open()
            objcmd.Connection = objcon
            sSQL = "select * from portaluser where  puc_name=?"
            ' Only stored names in upper case can equal the upper-cased input.
            objcmd.Parameters.AddWithValue("@username", username.Trim.ToUpper)
            objcmd.CommandText = sSQL
            Using reader As OleDbDataReader = objcmd.ExecuteReader
                dtGetMailContent.Load(reader)
            End Using
            objcon.Close()

            If dtGetMailContent.Rows.Count > 0 Then
                Return dtGetMailContent
            Else
                Return Nothing
            End If
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name _
                  + " : " & System.Reflection.MethodBase.GetCurrentMethod().Name() + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            CheckUserNameAvailability = Nothing
            Exit Function
        Finally
            objcmd.Dispose()
            objcon.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Two-step login check whose single CNT value tells the caller the outcome: 0 means no such
    ''' user, "1" means a wrong password, and "2" means success, with PUC_PTNO filled in.
    ''' </summary>
    Public Function userlogin(ByVal userName As String, ByVal password As String) As DataTable

        Dim objAppSettings As New AppSettings
        Dim sSQL As String = ""
        Dim dtGetMailContent As New DataTable

        Dim objcon As New OleDbConnection
        Dim objcmd As New OleDbCommand
        Dim dsnum As New DataTable
        Dim objClsDBFunctions As New ClassDbFunctions

        Try
            objcon.ConnectionString = objAppSettings.GetConnectionString
            objcon.Open()
            objcmd.Connection = objcon
            sSQL = "select count(*) CNT from PORTALUSER where puc_name=?"
            objcmd.Parameters.AddWithValue("@userName", userName.Trim.ToUpper)

            objcmd.CommandText = sSQL
            Using dr As OleDbDataReader = objcmd.ExecuteReader
                dsnum.Load(dr)
            End Using

            ' Late binding compares the Object count with the integer; a zero count returns the
            ' count table itself as the "unknown user" answer.
            If dsnum.Rows(0).Item("CNT") = 0 Then
                objcon.Close()
                Return dsnum
            ElseIf dsnum.Rows(0).Item("CNT") > 0 Then
                ' GROUP BY PUC_PTNO yields one row per distinct patient number, so a name and
                ' password shared by several patient numbers returns several "2" rows.
                sSQL = "select '2' CNT,PUC_PTNO from PORTALUSER where  puc_name=? and puc_password=? GROUP BY PUC_PTNO"
                ' Without clearing, the first query's name parameter would stay first and three
                ' values would be bound to two markers.
                objcmd.Parameters.Clear()
                objcmd.Parameters.AddWithValue("@userName", userName.Trim.ToUpper)
                ' The password is upper-cased before GetEncriptData, so login ignores password
                ' case, and stored puc_password values must have been produced the same way to
                ' match.
                objcmd.Parameters.AddWithValue("@password", objClsDBFunctions.GetEncriptData(password.ToUpper, "ENCRYPTION_KEY_PLACEHOLDER"))
                objcmd.CommandText = sSQL
                Using dr As OleDbDataReader = objcmd.ExecuteReader
                    dtGetMailContent.Load(dr)
                End Using
                If dtGetMailContent.Rows.Count < 1 Then
                    dtGetMailContent.Clear()
                    ' Rows.Add fills the first column, CNT, with "1" and leaves PUC_PTNO null,
                    ' marking an existing user with a wrong password.
                    dtGetMailContent.Rows.Add("1")
                    dtGetMailContent.AcceptChanges()
                End If
                objcon.Close()
                Return dtGetMailContent
            Else
                objcon.Close()
                Return dsnum
            End If

        Catch ex As Exception
            ' The log records the method name, the exception message and the request URL, not the
            ' submitted user name or password.
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name _
                  + " : " & System.Reflection.MethodBase.GetCurrentMethod().Name() + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            userlogin = Nothing
            Exit Function
        Finally
            objcmd.Dispose()
            objcon.Dispose()
        End Try

    End Function

End Class
