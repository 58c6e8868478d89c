' Reads and writes portal settings, portal user records and doctor session settings in an Oracle
' database over OleDb, as part of the partial PortalUserDAL class. Each public method opens its
' own connection from AppSettings.GetConnectionString, runs its SQL, and disposes the command and
' connection in Finally, so no connection or state is shared between calls. Read methods load the
' reader into a DataTable and return Nothing after logging any exception. Write methods run inside
' a transaction: they commit and return True, or roll back and return False. Updates bind values
' by position through "?" placeholders, so the order of AddWithValue calls must match the
' placeholder order in the SQL text.
Imports System.Data.OleDb
Imports System.Web
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.SysaTro.CAS.Core.CoreFunction

Partial Public Class PortalUserDAL


    ''' <summary>
    ''' Returns the portal settings row for one multi-hospital code, joined to its product
    ''' description, default portal user and hospital record. It returns an empty table when no row
    ''' matches and Nothing when an exception was logged, so callers must check for both.
    ''' </summary>
    Public Function GetPortalGeneralSettings(ByVal MH_CODE As String) As DataTable
        Dim objAppSettings As New AppSettings
        Dim objOledbConnection As New OleDbConnection
        Dim objOledbCommand As New OleDbCommand
        Dim objDataTable As New DataTable
        Dim strSQL As String = ""
        Try
            objOledbConnection.ConnectionString = objAppSettings.GetConnectionString()
            objOledbConnection.Open()
            objOledbCommand.Connection = objOledbConnection

            ' NVL gives each optional flag a default, mostly 'N', so a NULL column reads as
            ' disabled rather than as DBNull. Callers can compare the text directly, for example
            ' PSC_PAYMENT = "Y".
            strSQL = " SELECT PSC_DEFPORTALUSCODE, "
            strSQL += "       PSN_APPGRACEDAY, "
            strSQL += "       PSC_PAYGATEWAY, "
            strSQL += "       portalsettings.PD_CODE, "
            strSQL += "       NVL (PSC_PAYMENT, 'N') PSC_PAYMENT, "
            strSQL += "       NVL (PSN_APPAMOUNT, 0) PSN_APPAMOUNT, "
            strSQL += "       portalsettings.MH_CODE, "
            strSQL += "       VW_PRODESCRIPTION.PDC_DESC, "
            strSQL += "       USERS.USC_NAME, "
            strSQL += "       NVL (PSC_ALLOWREGISTRATION, 'N') PSC_ALLOWREGISTRATION, "
            ' Numeric settings fall back to fixed defaults when NULL: 7 future appointment days,
            ' 10 mobile digits, 2 grace hours and 0 for the appointment amount, slot display and
            ' OTP timeout.
            strSQL += "       NVL (MHN_MAXFUTUREAPPOINTDAYS, 7) MHN_MAXFUTUREAPPOINTDAYS, "
            strSQL += "       NVL (PSC_ENABLELABRESULT, 'N') PSC_ENABLELABRESULT, "
            strSQL += "       NVL (PSC_ENABLEBBDONAR, 'N') PSC_ENABLEBBDONAR, "
            strSQL += "       NVL (PSC_ENABLETREATMENTVIEW, 'N') PSC_ENABLETREATMENTVIEW, "
            strSQL += "       PSC_DEFPORTALOUCODE, "
            strSQL += "       PSC_DEFPORTALDOCODE, "
            strSQL += "       NVL (PSC_ENABLEPACKAGEBOOKING, 'N') PSC_ENABLEPACKAGEBOOKING, "
            strSQL += "       PSC_DEFPORTLBCODE, "
            strSQL += "       NVL (PSC_ENABLERADRESULT, 'N') PSC_ENABLERADRESULT, "
            strSQL += "       NVL (PSC_ENABLEPFILEATTACHMENTS, 'N') PSC_ENABLEPFILEATTACHMENTS, "
            strSQL += "       NVL (PSC_ENABLETABULARVIEW, 'N') PSC_ENABLETABULARVIEW, "
            strSQL += "       NVL (PSC_ENABLEMOBILEVALIDATION, 'N') PSC_ENABLEMOBILEVALIDATION, "
            strSQL += "       NVL (PSN_VALIDMOBILEDIGITS, 10) PSN_VALIDMOBILEDIGITS, "
            strSQL += "       NVL (PSC_DEFCOUNTRYCODE, '091') PSC_DEFCOUNTRYCODE,NVL(PSC_ENABLEDRAVAILABILITY,'N') PSC_ENABLEDRAVAILABILITY, "
            strSQL += "       NVL (PSC_RESULTAFTERDRVIEW, 'N') PSC_RESULTAFTERDRVIEW, NVL (PSC_OTPGENERATIONREQ, 'N') PSC_OTPGENERATIONREQ, "
            strSQL += "       PSC_ADVCODE, NVL (PSC_INSURANCE, 'N') PSC_INSURANCE, "
            strSQL += "       PSC_CONCODE, "
            strSQL += "       PSC_REGCODE, "

            strSQL += "       PSN_ADVFEE, "
            strSQL += "       PSN_CONFEE, "
            strSQL += "       PSN_REGFEE, "
            strSQL += "       PSC_PAYGATEWAYNAME, "
            strSQL += "       PG_SLNO,nvl(psn_nextavailgracehr,2) psn_nextavailgracehr, "

            ' Each of these CASE columns is a Y/N flag showing whether its fee code is set. For
            ' example, a NULL PSC_ADVCODE yields ADVEXST = 'N', and any non-NULL code yields 'Y'.
            strSQL += "       CASE WHEN (PSC_ADVCODE) IS NULL THEN 'N' ELSE 'Y' END ADVEXST, "
            strSQL += "       CASE WHEN (PSC_CONCODE) IS NULL THEN 'N' ELSE 'Y' END CONSEXST,NVL(psc_hidebillno ,'N') psc_hidebillno, "
            strSQL += "       CASE WHEN (PSC_REGCODE) IS NULL THEN 'N' ELSE 'Y' END REGEXST,NVL(PSC_MULTIDBCLINIC,'N') PSC_MULTIDBCLINIC,nvl(psn_appslotnumberdisplay,0) psn_appslotnumberdisplay,  "
            strSQL += "       PSC_OPCNTRCODE,NVL(PSC_DISTRIBUTED,'N') PSC_DISTRIBUTED,nvl(MHC_LOCATIONS,'') MHC_LOCATIONS,nvl(psn_otptimeout,0) psn_otptimeout,NVL(PSC_DEFAULTHOSPITAL,'N') PSC_DEFAULTHOSPITAL "
            strSQL += "  FROM PORTALSETTINGS, "
            strSQL += "       VW_PRODESCRIPTION, "
            strSQL += "       USERS, "
            strSQL += "       MULTIHOSPITAL "
            ' The (+) marks make the product description and user joins outer joins. A settings
            ' row is still returned when PD_CODE or PSC_DEFPORTALUSCODE has no match, with
            ' PDC_DESC or USC_NAME as NULL.
            strSQL += " WHERE     PORTALSETTINGS.PD_CODE = VW_PRODESCRIPTION.PD_CODE(+) "
            strSQL += "       AND PORTALSETTINGS.PSC_DEFPORTALUSCODE = USERS.US_CODE(+) "
            ' MULTIHOSPITAL is an inner join, so settings with no matching hospital row return no
            ' rows at all.
            strSQL += "       AND MULTIHOSPITAL.MH_CODE = PORTALSETTINGS.MH_CODE "

            ' Single quotes in the code are doubled so that the value stays inside the SQL string
            ' literal.
            strSQL += "       AND PORTALSETTINGS.MH_CODE = '" & Replace(MH_CODE, "'", "''") & "' "
            objOledbCommand.CommandText = strSQL

            Using objDataReader As OleDbDataReader = objOledbCommand.ExecuteReader()
                objDataTable.Load(objDataReader)
            End Using
            ' Close runs only on success. Finally disposes the command and connection on every
            ' path, including after an exception.
            objOledbConnection.Close()

            Return objDataTable

        Catch ex As Exception
            ' The log entry records the declaring type, method name, exception message and the raw
            ' URL of the current HTTP request.
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            objOledbCommand.Dispose()
            objOledbConnection.Dispose()
        End Try
    End Function


    ''' <summary>
    ''' Loads the profile columns of one portal user by serial number. The value is trimmed before
    ''' quotes are doubled, and a Nothing PunCode throws inside Try, so the method returns Nothing.
    ''' </summary>
    Public Function UserDetails(ByVal PunCode As String) As DataTable
        Dim objAppSettings As New AppSettings
        Dim objOledbConnection As New OleDbConnection
        Dim objOledbCommand As New OleDbCommand
        Dim objDataTable As New DataTable
        Dim strSQL As String = ""
        Try
            objOledbConnection.ConnectionString = objAppSettings.GetConnectionString()
            objOledbConnection.Open()
            objOledbCommand.Connection = objOledbConnection

            strSQL = " SELECT PUC_NAME, "
            strSQL += "       PUC_DISPLAYNAME, "
            strSQL += "       PUC_MOBILE, "
            strSQL += "       PUC_EMAIL, "
            ' PUD_REGDATE comes back twice: once as the raw date, and once as REGDATE formatted as
            ' day, abbreviated month and four-digit year for display.
            strSQL += "       PUD_REGDATE,to_char(PUD_REGDATE,'dd MON yyyy') REGDATE, "
            strSQL += "       PUC_REGMODE, "
            ' DECODE maps registration mode 'W' to PORTAL and 'U' to HOSPITAL. Any other mode
            ' gives NULL in PUC_REGMODESTR.
            strSQL += "       DECODE (PUC_REGMODE,  'W', 'PORTAL',  'U', 'HOSPITAL') PUC_REGMODESTR, "
            strSQL += "       PUC_PTNO, "
            strSQL += "       PUC_DOCODE, "
            strSQL += "       PUC_FAMILYNAME, "
            ' A NULL balance is reported as 0.
            strSQL += "       NVL (PUN_BALANCE, 0) PUN_BALANCE,PUC_MOBILENOVERIFIED,PUC_CIVILCARDNO "
            strSQL += "  FROM PORTALUSER "
            strSQL += " WHERE PUN_SLNO = '" & PunCode.Trim().Replace("'", "''") & "' "

            objOledbCommand.CommandText = strSQL

            Using objDataReader As OleDbDataReader = objOledbCommand.ExecuteReader()
                objDataTable.Load(objDataReader)
            End Using
            objOledbConnection.Close()

            Return objDataTable

        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            objOledbCommand.Dispose()
            objOledbConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Updates a portal user's contact fields in one transaction and returns a boxed Boolean. True
    ''' means no exception occurred. ExecuteNonQuery's row count is ignored, so a key that matches
    ''' no row still returns True.
    ''' </summary>
    Public Function Updatecontact(ByVal PortalUserDto As PortalUserDto)
        Dim objAppSettings As New AppSettings
        Dim objOledbConnection As New OleDbConnection
        Dim objOledbCommand As New OleDbCommand
        Dim objOledbTransaction As OleDbTransaction
        Dim strSQL As String = ""
        Dim objClassDbFunctions As New ClassDbFunctions
        Try
            objOledbConnection.ConnectionString = objAppSettings.GetConnectionString()
            objOledbConnection.Open()
            objOledbCommand.Connection = objOledbConnection
            ' The command must be enlisted in the transaction before it runs, because OleDb
            ' rejects commands on a connection with a pending transaction that is not set on the
            ' command.
            objOledbTransaction = objOledbConnection.BeginTransaction()
            objOledbCommand.Transaction = objOledbTransaction

            With PortalUserDto


                strSQL = " UPDATE PORTALUSER "
                strSQL += "   SET PUC_DISPLAYNAME = ?, "
                strSQL += "       PUC_MOBILE = ?, "
                strSQL += "       PUC_EMAIL = ?, "
                strSQL += "       PUC_DOCODE = ?, "
                strSQL += "       PUC_FAMILYNAME = ?, "
                strSQL += "       PUC_MOBILENOVERIFIED = ?, "
                strSQL += "       PUC_CIVILCARDNO = ? "
                strSQL += " WHERE PUN_SLNO = ? "
                ' Text fields pass through ParameterText, so a Nothing property is stored as an
                ' empty string rather than failing the call.
                objOledbCommand.Parameters.AddWithValue("?", ParameterText(.DisplayName))
                objOledbCommand.Parameters.AddWithValue("?", ParameterText(.Mobile))
                objOledbCommand.Parameters.AddWithValue("?", ParameterText(.EMail))
                objOledbCommand.Parameters.AddWithValue("?", ParameterText(.Doctor))
                objOledbCommand.Parameters.AddWithValue("?", ParameterText(.FamilyName))
                objOledbCommand.Parameters.AddWithValue("?", ParameterText(.mobileverification))
                objOledbCommand.Parameters.AddWithValue("?", ParameterText(.civilcardno))
                ' PunCode is bound as-is and fills the eighth placeholder, PUN_SLNO. The optional
                ' patient number must be added after it to keep the positional order.
                objOledbCommand.Parameters.AddWithValue("?", .PunCode)
                ' For an existing patient, the update also requires PUC_PTNO to match. Single
                ' quotes are stripped from the number, so "A'1" becomes "A1". A Nothing PatientNo
                ' throws here, which rolls back and returns False.
                If PortalUserDto.IsNewPatient = False Then
                    strSQL += "  AND PUC_PTNO = ? "
                    objOledbCommand.Parameters.AddWithValue("?", .PatientNo.Replace("'", ""))
                End If
            End With

            objOledbCommand.CommandText = strSQL

            objOledbCommand.ExecuteNonQuery()
            objOledbTransaction.Commit()

            objOledbConnection.Close()
            Return True

        Catch ex As Exception
            ' The transaction variable has no initial value, so this check covers failures in Open
            ' or BeginTransaction, before any transaction exists.
            If objOledbTransaction IsNot Nothing Then objOledbTransaction.Rollback()
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            objOledbCommand.Dispose()
            objOledbConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Stores an encrypted password for one portal user and returns True on commit or False after
    ''' rollback. As in Updatecontact, True does not show that a row was changed.
    ''' </summary>
    Public Function UpdatePassword(ByVal PortalUserDto As PortalUserDto)
        Dim objAppSettings As New AppSettings
        Dim objOledbConnection As New OleDbConnection
        Dim objOledbCommand As New OleDbCommand
        Dim objOledbTransaction As OleDbTransaction
        Dim strSQL As String = ""
        Dim objClassDbFunctions As ClassDbFunctions = New ClassDbFunctions
        Try
            objOledbConnection.ConnectionString = objAppSettings.GetConnectionString()
            objOledbConnection.Open()
            objOledbCommand.Connection = objOledbConnection
            objOledbTransaction = objOledbConnection.BeginTransaction()
            objOledbCommand.Transaction = objOledbTransaction
            Dim CryptPassword As String = ""
            With PortalUserDto


                ' The password is upper-cased before encryption, so "abc" and "ABC" produce the
                ' same stored value. Any later comparison must upper-case its input the same way.
                CryptPassword = objClassDbFunctions.GetEncriptData(.Password.ToUpper(), "ENCRYPTION_KEY_PLACEHOLDER")
                strSQL = " UPDATE PORTALUSER "
                strSQL += "   SET PUC_PASSWORD = ? "
                strSQL += " WHERE PUN_SLNO = ? "
                objOledbCommand.Parameters.AddWithValue("?", ParameterText(CryptPassword))
                objOledbCommand.Parameters.AddWithValue("?", .PunCode)
                ' VB string equality treats Nothing as equal to "", so the patient filter is added
                ' only when a non-empty patient number is given. Quotes are stripped from it as in
                ' Updatecontact.
                If Not .PatientNo = "" Then
                    strSQL += "  AND PUC_PTNO = ?"
                    objOledbCommand.Parameters.AddWithValue("?", .PatientNo.Replace("'", ""))
                End If
            End With

            objOledbCommand.CommandText = strSQL

            objOledbCommand.ExecuteNonQuery()
            objOledbTransaction.Commit()

            objOledbConnection.Close()
            Return True

        Catch ex As Exception
            If objOledbTransaction IsNot Nothing Then objOledbTransaction.Rollback()
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            objOledbCommand.Dispose()
            objOledbConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns the default doctor code and family name stored for one portal user. PunCode is
    ''' converted with CStr, so numeric or string keys both work, and quotes are doubled before it
    ''' goes into the literal.
    ''' </summary>
    Public Function GetDefaultSettingsForUser(ByVal PunCode As Object, ByVal PatNo As String) As DataTable
        Dim objAppSettings As New AppSettings
        Dim objOledbConnection As New OleDbConnection
        Dim objOledbCommand As New OleDbCommand
        Dim objDataTable As New DataTable
        Dim strSQL As String = ""
        Try
            objOledbConnection.ConnectionString = objAppSettings.GetConnectionString()
            objOledbConnection.Open()
            objOledbCommand.Connection = objOledbConnection

            strSQL = " SELECT PUC_DOCODE,PUC_FAMILYNAME  FROM PORTALUSER "
            strSQL += "       WHERE  "
            strSQL += "       PUN_SLNO = '" & Replace(CStr(PunCode), "'", "''") & "'   "

            objOledbCommand.CommandText = strSQL

            Using objDataReader As OleDbDataReader = objOledbCommand.ExecuteReader()
                objDataTable.Load(objDataReader)
            End Using
            objOledbConnection.Close()

            Return objDataTable

        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            objOledbCommand.Dispose()
            objOledbConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns every row and column of the HOSPITAL table, unfiltered. The column set follows the
    ''' table definition.
    ''' </summary>
    Public Function GetHospitalTableSettings() As DataTable
        Dim objAppSettings As New AppSettings
        Dim objOledbConnection As New OleDbConnection
        Dim objOledbCommand As New OleDbCommand
        Dim objDataTable As New DataTable
        Dim strSQL As String = ""
        Try
            objOledbConnection.ConnectionString = objAppSettings.GetConnectionString()
            objOledbConnection.Open()
            objOledbCommand.Connection = objOledbConnection

            strSQL = " SELECT * FROM HOSPITAL "


            objOledbCommand.CommandText = strSQL

            Using objDataReader As OleDbDataReader = objOledbCommand.ExecuteReader()
                objDataTable.Load(objDataReader)
            End Using
            objOledbConnection.Close()

            Return objDataTable

        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            objOledbCommand.Dispose()
            objOledbConnection.Dispose()
        End Try
    End Function


    ''' <summary>
    ''' Lists the active consultation sessions of one doctor at one hospital, with start and end
    ''' times and the web-booking token settings, ordered by start time.
    ''' </summary>
    Public Function GetDoctorSessions(ByVal DoCode As String, Optional ByVal HoCode As String = "") As DataTable
        Dim objAppSettings As New AppSettings
        Dim objOledbConnection As New OleDbConnection
        Dim objOledbCommand As New OleDbCommand
        Dim objDataTable As New DataTable
        Dim strSQL As String = ""
        Try
            objOledbConnection.ConnectionString = objAppSettings.GetConnectionString()
            objOledbConnection.Open()
            objOledbCommand.Connection = objOledbConnection

            strSQL = "  SELECT CSESSION.CS_CODE, "
            ' Doctor-specific times DOD_CON_STARTDT and DOD_CON_ENDDT take precedence over the
            ' session's default CSN_STIME and CSN_ETIME. Both are rendered in 12-hour 'hh:mi:ss
            ' AM' form.
            strSQL += "         CSC_DESC,TO_CHAR(nvl(DOD_CON_STARTDT,CSN_STIME),'hh:mi:ss AM') CSN_STIME,TO_CHAR(nvl(DOD_CON_ENDDT,CSN_ETIME),'hh:mi:ss AM') CSN_ETIME, "
            strSQL += "         DOCSESSION.SSC_MHCODE,TO_CHAR(DOD_CON_STARTDT,'hh:mi:ss AM') DOD_CON_STARTDT,TO_CHAR(DOD_CON_ENDDT,'hh:mi:ss AM') DOD_CON_ENDDT, "
            strSQL += "         NVL(DOCSESSION.SSN_ADVSTEP,0) SSN_ADVSTEP, "
            strSQL += "         NVL(DOCSESSION.SSN_INETTOKEN,0) SSN_INETTOKEN, "
            strSQL += "         NVL(DOCSESSION.SSN_INETSTART,0) SSN_INETSTART, "
            ' DOC_NONCON is selected from both sources: the session-level value keeps its name,
            ' and the doctor master value is aliased MASTNONCON. Callers read the two separately.
            strSQL += "         NVL(SSN_ADVBOOK,0)  TOTAL,DOCSESSION.DOC_NONCON DOC_NONCON,VW_DOCTOR.DOC_NONCON MASTNONCON,NVL(DOCSESSION.SSN_DURATION,0) SSN_DURATION, "
            ' SessionTime keeps the unformatted time so ORDER BY sorts chronologically. Sorting
            ' the formatted text would put "01:00:00 PM" before "09:00:00 AM".
            strSQL += "         NVL(DOC_TELECONSULT ,'N') DOC_TELECONSULT,nvl(DOD_CON_STARTDT,CSN_STIME) SessionTime "
            strSQL += "    FROM CSESSION, DOCSESSION ,VW_DOCTOR"
            strSQL += "   WHERE     DOCSESSION.CS_CODE = CSESSION.CS_CODE "
            ' Only sessions whose CSESSION status is 'Y' are returned.
            strSQL += "         AND CSC_STATUS = 'Y' "
            strSQL += "         AND VW_DOCTOR.DO_CODE = DOCSESSION.DO_CODE "
            ' The doctor code and hospital code are each applied to both DOCSESSION and VW_DOCTOR,
            ' so a row appears only when the session and the doctor master agree on both.
            strSQL += "         AND DOCSESSION.DO_CODE = '" & Replace(DoCode, "'", "''") & "' "
            strSQL += "         AND VW_DOCTOR.DO_CODE = '" & Replace(DoCode, "'", "''") & "' "
            strSQL += "         AND VW_DOCTOR.MH_CODE = '" & Replace(HoCode, "'", "''") & "' "
            strSQL += "         AND DOCSESSION.SSC_MHCODE = '" & Replace(HoCode, "'", "''") & "' "
            strSQL += "ORDER BY SessionTime ASC "

            objOledbCommand.CommandText = strSQL

            Using objDataReader As OleDbDataReader = objOledbCommand.ExecuteReader()
                objDataTable.Load(objDataReader)
            End Using
            objOledbConnection.Close()

            Return objDataTable

        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            objOledbCommand.Dispose()
            objOledbConnection.Dispose()
        End Try
    End Function


    ''' <summary>
    ''' Saves web-booking settings for a list of doctor sessions in a single transaction. Either
    ''' every update in the list is committed, or a failure on any item rolls back all the earlier
    ''' ones. An empty list commits nothing and returns True.
    ''' </summary>
    Public Function SaveDoctorSettings(ByVal PortalUserDtolist As List(Of PortalUserDoctorSettingDTO))
        Dim objAppSettings As New AppSettings
        Dim objOledbConnection As New OleDbConnection
        Dim objOledbCommand As New OleDbCommand
        Dim objOledbTransaction As OleDbTransaction
        Dim strSQL As String = ""
        Dim objClassDbFunctions As New ClassDbFunctions
        Try
            objOledbConnection.ConnectionString = objAppSettings.GetConnectionString()
            objOledbConnection.Open()
            objOledbCommand.Connection = objOledbConnection
            objOledbTransaction = objOledbConnection.BeginTransaction()
            objOledbCommand.Transaction = objOledbTransaction
            Dim CryptPassword As String = ""
            ' One command object is reused for all statements, so its positional parameters must
            ' be cleared before each statement is built. Otherwise the stale values would shift
            ' into the wrong placeholders.
            For Each PortalUser As PortalUserDoctorSettingDTO In PortalUserDtolist
                objOledbCommand.Parameters.Clear()
                With PortalUser
                    strSQL = " UPDATE DOCSESSION  "
                    strSQL += "   SET SSN_INETTOKEN = ?,SSN_INETSTART=?,SSN_ADVSTEP=?,DOC_NONCON=? "
                    strSQL += " WHERE SSC_MHCODE = ? AND CS_CODE = ? AND DO_CODE=? "
                    ' The token, start and step values are bound with their own types rather than
                    ' through ParameterText. NonConsDays is trimmed, and a Nothing value there
                    ' throws and rolls back the whole batch.
                    objOledbCommand.Parameters.AddWithValue("?", .NetToken)
                    objOledbCommand.Parameters.AddWithValue("?", .StartingToken)
                    objOledbCommand.Parameters.AddWithValue("?", .Steps)
                    objOledbCommand.Parameters.AddWithValue("?", .NonConsDays.Trim())
                    objOledbCommand.Parameters.AddWithValue("?", ParameterText(.MultiHospitalCode))
                    objOledbCommand.Parameters.AddWithValue("?", ParameterText(.SessionCode))
                    objOledbCommand.Parameters.AddWithValue("?", ParameterText(.DoctorCode))
                End With
                objOledbCommand.CommandText = strSQL
                objOledbCommand.ExecuteNonQuery()
                objOledbCommand.Parameters.Clear()
                ' The second statement sets the web-appointment flag on the doctor's hospital
                ' record. When a list holds several sessions of the same doctor and hospital, it
                ' runs once per item, and the last item's flag is the one that remains.
                With PortalUser
                    strSQL = " UPDATE DOCTOR_MULTI  "
                    strSQL += "   SET DOC_ENABLEWEBAPP = ? "
                    strSQL += " WHERE MH_CODE = ? AND DO_CODE=? "
                    objOledbCommand.Parameters.AddWithValue("?", ParameterText(.EnableWebAppointment))
                    objOledbCommand.Parameters.AddWithValue("?", ParameterText(.MultiHospitalCode))
                    objOledbCommand.Parameters.AddWithValue("?", ParameterText(.DoctorCode))
                End With
                objOledbCommand.CommandText = strSQL
                objOledbCommand.ExecuteNonQuery()
            Next
            objOledbTransaction.Commit()

            objOledbConnection.Close()
            Return True

        Catch ex As Exception
            If objOledbTransaction IsNot Nothing Then objOledbTransaction.Rollback()
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            objOledbCommand.Dispose()
            objOledbConnection.Dispose()
        End Try
    End Function


    ''' <summary>
    ''' Updates one doctor's web appointment count, web-booking flag and teleconsult flag for one
    ''' hospital in its own transaction. It returns True on commit and False after rollback.
    ''' </summary>
    Public Function UpdateMultiHospitalDoctor(ByVal PortalUserDto As PortalUserDoctorSettingDTO)
        Dim objAppSettings As New AppSettings
        Dim objOledbConnection As New OleDbConnection
        Dim objOledbCommand As New OleDbCommand
        Dim objOledbTransaction As OleDbTransaction
        Dim strSQL As String = ""
        Dim objClassDbFunctions As ClassDbFunctions = New ClassDbFunctions
        Try
            objOledbConnection.ConnectionString = objAppSettings.GetConnectionString()
            objOledbConnection.Open()
            objOledbCommand.Connection = objOledbConnection
            objOledbTransaction = objOledbConnection.BeginTransaction()
            objOledbCommand.Transaction = objOledbTransaction
            Dim CryptPassword As String = ""
            With PortalUserDto
                strSQL = " UPDATE DOCTOR_MULTI "
                strSQL += "   SET DON_WEBTIMEAPPCOUNT = ?,DOC_ENABLEWEBAPP=?,DOC_TELECONSULT  =? "
                strSQL += " WHERE DO_CODE = ? AND MH_CODE=? "
                ' The parameter order is count, web flag, teleconsult flag, doctor code, then
                ' hospital code, matching the SET and WHERE placeholders left to right. Note that
                ' WHERE here lists DO_CODE before MH_CODE.
                objOledbCommand.Parameters.AddWithValue("?", .AppointmentCount)
                objOledbCommand.Parameters.AddWithValue("?", ParameterText(.EnableWebAppointment))
                objOledbCommand.Parameters.AddWithValue("?", ParameterText(.EnableTeleconsult))
                objOledbCommand.Parameters.AddWithValue("?", ParameterText(.DoctorCode))
                objOledbCommand.Parameters.AddWithValue("?", ParameterText(.MultiHospitalCode))
            End With
            objOledbCommand.CommandText = strSQL
            objOledbCommand.ExecuteNonQuery()
            objOledbTransaction.Commit()

            objOledbConnection.Close()
            Return True

        Catch ex As Exception
            If objOledbTransaction IsNot Nothing Then objOledbTransaction.Rollback()
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            objOledbCommand.Dispose()
            objOledbConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Turns a value into text for parameter binding. Nothing becomes "", and anything else goes
    ''' through CStr, so 5 becomes "5" and True becomes "True".
    ''' </summary>
    Private Shared Function ParameterText(ByVal value As Object) As String
        If value Is Nothing Then
            Return ""
        End If
        Return CStr(value)
    End Function


End Class
