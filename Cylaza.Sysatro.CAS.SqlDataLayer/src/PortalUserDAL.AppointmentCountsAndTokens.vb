' Reads and updates appointment-booking data in an Oracle database through OleDb, mostly by
' counting or taking the maximum over ADVBOOKBLCK rows for a given doctor, session, user, hospital
' and day. Each method gets a connection string from AppSettings, opens its own connection and
' builds SQL text with any single quote in a value doubled. It then runs its statements and closes
' the connection, so calls share no state and can come in any order. Each method catches its
' errors, logs them through Apps.SaveTextToFile and returns a fallback value (False, 0 or
' Nothing), and its Finally block disposes the command and the connection on both paths. The two
' writing methods, UpdateDoctor and UpdatePortalFund, wrap their work in a transaction that is
' committed on success and rolled back in the Catch block.
Imports Cylaza.Sysatro.CAS.Core
Imports System.Data.OleDb

Partial Public Class PortalUserDAL

    ''' <summary>
    ''' Sets the two web flags on the DOCTOR_MULTI row chosen by doctor code and multi-hospital
    ''' code, then returns True after commit or False after rollback. The number of affected rows is
    ''' ignored, so a code pair that matches no row still yields True. The function declares no
    ''' return type, so callers receive the Boolean as Object.
    ''' </summary>
    Public Function UpdateDoctor(ByVal PortalUserDto As PortalUserDoctorSettingDTO)
        Dim Apps As New AppSettings()
        Dim ConString As String
        Dim cnOLE As New OleDbConnection()
        Dim cmOLE As New OleDbCommand()
        Dim trns As OleDbTransaction
        Dim strQuery As String = ""
        Dim Clsfun As New ClassDbFunctions()

        Try
            ConString = Apps.GetConnectionString()
            cnOLE.ConnectionString = ConString
            cnOLE.Open()
            cmOLE.Connection = cnOLE

            ' The transaction starts only after Open succeeds. If Open throws, trns is still
            ' Nothing and the Catch block skips the rollback.
            trns = cnOLE.BeginTransaction()
            cmOLE.Transaction = trns

            Dim strErr As String = ""
            With PortalUserDto
                strQuery = " UPDATE DOCTOR_MULTI "
                ' Each value is embedded as a quoted literal with its single quotes doubled, so a
                ' value such as O'Neil becomes 'O''Neil' in the SQL text.
                strQuery = strQuery & "   SET DOC_ENABLEWEBAPP='" & Replace(.EnableWebAppointment, "'", "''") & "',DOC_TELECONSULT='" & Replace(.EnableTeleconsult, "'", "''") & "' "
                strQuery = strQuery & " WHERE DO_CODE = '" & Replace(.DoctorCode, "'", "''") & "' AND MH_CODE='" & Replace(.MultiHospitalCode, "'", "''") & "' "
            End With
            cmOLE.CommandText = strQuery
            cmOLE.ExecuteNonQuery()
            trns.Commit()
            ' Close runs only on the success path. When an exception skips it, the Dispose calls
            ' in Finally still release the connection.
            cnOLE.Close()
            Return True
        Catch ex As Exception
            If trns IsNot Nothing Then trns.Rollback()
            ' The log entry names the class and method and reads the current request URL from
            ' HttpContext, so these methods expect to be called while an HTTP request is being
            ' served.
            Apps.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            cmOLE.Dispose()
            cnOLE.Dispose()
        End Try
    End Function


    ''' <summary>
    ''' Returns the DON_WEBTIMEAPPCOUNT stored for a doctor. When CentralHospital is "Y" it reads
    ''' DOCTOR_MULTI filtered by MhCode as well. Otherwise it reads DOCTOR and does not use MhCode.
    ''' NVL turns a null column into 0. When no row matches, ExecuteScalar yields Nothing and CInt
    ''' turns that into 0, and errors also return 0, so a result of 0 covers all three cases.
    ''' </summary>
    Public Function GetAppointmentCount(ByVal CentralHospital As String, ByVal DoCode As String, ByVal MhCode As String) As Integer
        Dim Apps As New AppSettings()
        Dim ConString As String
        Dim cnOLE As New OleDbConnection()
        Dim cmOLE As New OleDbCommand()
        Dim dt As New DataTable()
        Dim strQuery As String = ""
        Dim res As Integer

        Try
            ConString = Apps.GetConnectionString()
            cnOLE.ConnectionString = ConString
            cnOLE.Open()
            cmOLE.Connection = cnOLE

            strQuery = " SELECT NVL(DON_WEBTIMEAPPCOUNT,0) DON_WEBTIMEAPPCOUNT "
            strQuery = strQuery & " FROM "
            If CentralHospital = "Y" Then
                strQuery = strQuery & " DOCTOR_MULTI "
            Else
                strQuery = strQuery & "    DOCTOR "
            End If
            strQuery = strQuery & "   WHERE    "
            ' DoCode and MhCode are trimmed before quoting, so stray spaces in the arguments do
            ' not affect the match; the counting methods below quote their arguments untrimmed.
            strQuery = strQuery & "  DO_CODE = '" & DoCode.Trim.Replace("'", "''") & "' "

            If CentralHospital = "Y" Then
                strQuery = strQuery & " AND MH_CODE='" & MhCode.Trim.Replace("'", "''") & "'"
            End If
            cmOLE.CommandText = strQuery
            Dim i = cmOLE.ExecuteScalar()
            cnOLE.Close()
            res = CInt(i)
            Return res
        Catch ex As Exception
            Apps.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return 0
        Finally
            cmOLE.Dispose()
            cnOLE.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Counts the non-cancelled ADVBOOKBLCK rows booked by one user with one doctor on the calendar
    ''' day of AppointmentDate, across every session and hospital. An error returns 0.
    ''' </summary>
    Public Function GetAppointmentCountForUser(ByVal UserCode As String, ByVal AppointmentDate As Date, ByVal DoCode As String) As Integer
        Dim Apps As New AppSettings()
        Dim ConString As String
        Dim cnOLE As New OleDbConnection()
        Dim cmOLE As New OleDbCommand()
        Dim dt As New DataTable()
        Dim strQuery As String = ""
        Dim res As Integer

        Try
            ConString = Apps.GetConnectionString()
            cnOLE.ConnectionString = ConString
            cnOLE.Open()
            cmOLE.Connection = cnOLE

            strQuery = " SELECT COUNT (BK_SLNO) "
            strQuery = strQuery & "  FROM ADVBOOKBLCK "
            strQuery = strQuery & " WHERE US_CODE = '" & Replace(UserCode, "'", "''") & "' AND DO_CODE='" & Replace(DoCode, "'", "''") & "' "
            ' The day filter runs from midnight to 23:59:59 of the same date, so any time part of
            ' AppointmentDate is dropped and a booking at any time that day matches. The .NET
            ' format passed to GetDateString and the Oracle mask given to TO_DATE must describe
            ' the same layout for the text to parse.
            strQuery = strQuery & " AND PTD_DATE between TO_DATE('" & New ClassDbFunctions().GetDateString(AppointmentDate, "dd/MM/yyyy") & "','dd/MM/yyyy') "
            strQuery = strQuery & " AND TO_DATE('" & New ClassDbFunctions().GetDateString(AppointmentDate, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
            ' NVL treats a null ADC_CANCEL as 'N', so only rows marked with some other value are
            ' left out of the count.
            strQuery = strQuery & " AND NVL(ADC_CANCEL,'N') = 'N' "
            cmOLE.CommandText = strQuery
            Dim i = cmOLE.ExecuteScalar()
            cnOLE.Close()
            ' COUNT with no GROUP BY always returns exactly one row, so the scalar here holds a
            ' number even for a day with no bookings.
            res = CInt(i)
            Return res
        Catch ex As Exception
            Apps.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return 0
        Finally
            cmOLE.Dispose()
            cnOLE.Dispose()
        End Try
    End Function


    ''' <summary>
    ''' Counts non-cancelled bookings in one session for one doctor on one day, across all users.
    ''' There is no MH_CODE filter, so matching rows from every hospital are included.
    ''' </summary>
    Public Function GetAppointmentCountForToken(ByVal SessionCode As String, ByVal AppointmentDate As Date, ByVal DoCode As String) As Integer
        Dim Apps As New AppSettings()
        Dim ConString As String
        Dim cnOLE As New OleDbConnection()
        Dim cmOLE As New OleDbCommand()
        Dim dt As New DataTable()
        Dim strQuery As String = ""
        Dim res As Integer

        Try
            ConString = Apps.GetConnectionString()
            cnOLE.ConnectionString = ConString
            cnOLE.Open()
            cmOLE.Connection = cnOLE

            strQuery = " SELECT COUNT (BK_SLNO) "
            strQuery = strQuery & "  FROM ADVBOOKBLCK "
            strQuery = strQuery & " WHERE     CS_CODE = '" & Replace(SessionCode, "'", "''") & "' "
            strQuery = strQuery & "       AND PTD_DATE between TO_DATE('" & New ClassDbFunctions().GetDateString(AppointmentDate, "dd/MM/yyyy") & "','dd/MM/yyyy') "
            strQuery = strQuery & "       AND TO_DATE('" & New ClassDbFunctions().GetDateString(AppointmentDate, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
            strQuery = strQuery & "       AND DO_CODE = '" & Replace(DoCode, "'", "''") & "' AND NVL(ADC_CANCEL,'N') = 'N' "
            cmOLE.CommandText = strQuery
            Dim i = cmOLE.ExecuteScalar()
            cnOLE.Close()
            res = CInt(i)
            Return res
        Catch ex As Exception
            Apps.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return 0
        Finally
            cmOLE.Dispose()
            cnOLE.Dispose()
        End Try
    End Function


    ''' <summary>
    ''' Narrows the count to a single user within one session and doctor on one day. It counts the
    ''' rows that would satisfy both GetAppointmentCountForUser and GetAppointmentCountForToken.
    ''' </summary>
    Public Function GetAppointmentCountForUserInToken(ByVal UserCode As String, ByVal AppointmentDate As Date, ByVal SessionCode As String, ByVal DoCode As String) As Integer
        Dim Apps As New AppSettings()
        Dim ConString As String
        Dim cnOLE As New OleDbConnection()
        Dim cmOLE As New OleDbCommand()
        Dim dt As New DataTable()
        Dim strQuery As String = ""
        Dim res As Integer

        Try
            ConString = Apps.GetConnectionString()
            cnOLE.ConnectionString = ConString
            cnOLE.Open()
            cmOLE.Connection = cnOLE

            strQuery = " SELECT COUNT (BK_SLNO) "
            strQuery = strQuery & "  FROM ADVBOOKBLCK "
            strQuery = strQuery & " WHERE US_CODE = '" & Replace(UserCode, "'", "''") & "' AND CS_CODE='" & Replace(SessionCode, "'", "''") & "' AND DO_CODE='" & Replace(DoCode, "'", "''") & "' "
            strQuery = strQuery & " AND PTD_DATE between TO_DATE('" & New ClassDbFunctions().GetDateString(AppointmentDate, "dd/MM/yyyy") & "','dd/MM/yyyy') "
            strQuery = strQuery & " AND TO_DATE('" & New ClassDbFunctions().GetDateString(AppointmentDate, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
            strQuery = strQuery & " AND NVL(ADC_CANCEL,'N') = 'N' "
            cmOLE.CommandText = strQuery
            Dim i = cmOLE.ExecuteScalar()
            cnOLE.Close()
            res = CInt(i)
            Return res
        Catch ex As Exception
            Apps.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return 0
        Finally
            cmOLE.Dispose()
            cnOLE.Dispose()
        End Try
    End Function


    ''' <summary>
    ''' Counts non-cancelled bookings for one doctor, session and hospital on one day whose ADV_FROM
    ''' is 'PP', 'MM' or the AdvFrom argument. With the default "PP", the list holds only two
    ''' distinct values. Passing "XX" widens it to three sources. Passing an empty string adds '',
    ''' which Oracle treats as NULL and which therefore matches no row.
    ''' </summary>
    Public Function GetPortalAppointmentCount_Token(ByVal AppointmentDate As Date, ByVal SessionCode As String, ByVal HospitalCode As String, ByVal DoCode As String, Optional ByVal AdvFrom As String = "PP") As Integer
        Dim Apps As New AppSettings()
        Dim ConString As String
        Dim cnOLE As New OleDbConnection()
        Dim cmOLE As New OleDbCommand()
        Dim dt As New DataTable()
        Dim strQuery As String = ""
        Dim res As Integer

        Try
            ConString = Apps.GetConnectionString()
            cnOLE.ConnectionString = ConString
            cnOLE.Open()
            cmOLE.Connection = cnOLE

            strQuery = " SELECT COUNT (BK_SLNO) "
            strQuery = strQuery & "  FROM ADVBOOKBLCK "
            strQuery = strQuery & " WHERE ADV_FROM IN ('PP','MM','" & Replace(AdvFrom, "'", "''") & "') AND MH_CODE='" & Replace(HospitalCode, "'", "''") & "' AND CS_CODE='" & Replace(SessionCode, "'", "''") & "' AND DO_CODE='" & Replace(DoCode, "'", "''") & "' "
            strQuery = strQuery & " AND PTD_DATE between TO_DATE('" & New ClassDbFunctions().GetDateString(AppointmentDate, "dd/MM/yyyy") & "','dd/MM/yyyy') "
            strQuery = strQuery & " AND TO_DATE('" & New ClassDbFunctions().GetDateString(AppointmentDate, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss')"
            strQuery = strQuery & " AND NVL(ADC_CANCEL,'N') = 'N' "


            cmOLE.CommandText = strQuery
            Dim i = cmOLE.ExecuteScalar()
            cnOLE.Close()
            res = CInt(i)
            Return res
        Catch ex As Exception
            Apps.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return 0
        Finally
            cmOLE.Dispose()
            cnOLE.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the highest DON_TOKEN already recorded for the doctor, session, hospital and day. It
    ''' writes nothing and does not add one to the value it reads. Unlike the counting methods, it
    ''' applies no ADC_CANCEL filter, so cancelled rows take part in the maximum. An error returns
    ''' 0, the same value as a day with no tokens.
    ''' </summary>
    Public Function GenerateToken(ByVal dAppDate As DateTime, ByVal DoCode As String, ByVal SessionCode As String, ByVal MhCode As String, ByVal UserCode As String) As Integer
        Dim Apps As New AppSettings()
        Dim ConString As String
        Dim cnOLE As New OleDbConnection()
        Dim cmOLE As New OleDbCommand()
        Dim dt As New DataTable()
        Dim strQuery As String = ""
        Dim intTok As Integer
        Try
            ConString = Apps.GetConnectionString()
            cnOLE.ConnectionString = ConString
            cnOLE.Open()
            cmOLE.Connection = cnOLE
            ' MAX over no rows is null, so NVL gives 0 for an empty day; a day holding tokens 1, 2
            ' and 5 gives 5.
            strQuery = " SELECT NVL (MAX (DON_TOKEN), 0) TOKEN "
            strQuery = strQuery & "  FROM ADVBOOKBLCK "
            strQuery = strQuery & " WHERE     DO_CODE = '" & Replace(DoCode, "'", "''") & "' "
            strQuery = strQuery & "       AND CS_CODE = '" & Replace(SessionCode, "'", "''") & "' "
            strQuery = strQuery & "       AND PTD_DATE between TO_DATE ('" & New ClassDbFunctions().GetDateString(dAppDate, "dd/MM/yyyy") & "', 'dd/MM/yyyy') "
            strQuery = strQuery & "       AND TO_DATE('" & New ClassDbFunctions().GetDateString(dAppDate, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss')"
            strQuery = strQuery & "       AND MH_CODE = '" & Replace(MhCode, "'", "''") & "' "
            cmOLE.CommandText = strQuery
            Dim i = cmOLE.ExecuteScalar()
            cnOLE.Close()
            intTok = CInt(i)
            Return intTok
        Catch ex As Exception
            Apps.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return 0
        Finally
            cmOLE.Dispose()
            cnOLE.Dispose()
        End Try
    End Function


    ''' <summary>
    ''' Returns PORTALSETTINGS rows with the default portal user's USC_NAME, either for one hospital
    ''' when HospitalCode is non-empty or for all hospitals otherwise. NVL gives defaults to many
    ''' optional columns: 'N' for most flags, 0 for psn_appslotnumberdisplay, 2 for
    ''' psn_nextavailgracehr, 10 for PSN_VALIDMOBILEDIGITS and 'R' for PSC_APPFEETYPE. Those columns
    ''' can therefore be read without null checks. On error the method returns Nothing rather than
    ''' an empty table.
    ''' </summary>
    Public Function GetPortalSettings(Optional ByVal HospitalCode As String = "") As DataTable
        Dim Apps As New AppSettings()
        Dim ConString As String
        Dim cnOLE As New OleDbConnection()
        Dim cmOLE As New OleDbCommand()
        Dim dt As New DataTable()
        Dim strQuery As String = ""
        Try

            ConString = Apps.GetConnectionString()
            cnOLE.ConnectionString = ConString
            cnOLE.Open()
            cmOLE.Connection = cnOLE
            strQuery = " SELECT PSC_PAYMENT, "
            strQuery = strQuery + "       PD_CODE, "
            strQuery = strQuery + "       PSC_PAYGATEWAY, "
            strQuery = strQuery + "       MH_CODE,nvl(psn_appslotnumberdisplay,0) psn_appslotnumberdisplay,nvl(psn_nextavailgracehr,2) psn_nextavailgracehr, "
            strQuery = strQuery + "       PSC_DEFPORTALUSCODE,NVL(PSC_MULTIDBCLINIC,'N') PSC_MULTIDBCLINIC,NVL(psc_hidebillno ,'N') psc_hidebillno,PSC_DHCCDEFAULTUSCODE,USERS.USC_NAME, "
            strQuery = strQuery + "       PSN_APPAMOUNT,NVL(PSC_INSURANCE,'N') PSC_INSURANCE,NVL(PSC_ENABLEDRAVAILABILITY,'N') PSC_ENABLEDRAVAILABILITY, "
            strQuery = strQuery + "       PSN_APPGRACEDAY,NVL(PSC_ALLOWREGISTRATION,'N') PSC_ALLOWREGISTRATION,PSC_ENABLELABRESULT,NVL(PSC_ENABLEBBDONAR,'N') PSC_ENABLEBBDONAR,"
            strQuery = strQuery + "       NVL(PSC_ENABLETREATMENTVIEW,'N') PSC_ENABLETREATMENTVIEW,PSC_DEFPORTALOUCODE,PSC_DEFPORTALDOCODE,"
            strQuery = strQuery + "       NVL(PSC_ENABLEPACKAGEBOOKING,'N') PSC_ENABLEPACKAGEBOOKING,NVL(PSC_ENABLERADRESULT,'N') PSC_ENABLERADRESULT,"
            strQuery = strQuery + "       NVL(PSC_ENABLEPFILEATTACHMENTS,'N') PSC_ENABLEPFILEATTACHMENTS,NVL(PSC_ENABLETABULARVIEW,'N') PSC_ENABLETABULARVIEW,"
            strQuery = strQuery + "       NVL(PSC_ENABLEMOBILEVALIDATION,'N') PSC_ENABLEMOBILEVALIDATION,NVL(PSN_VALIDMOBILEDIGITS,10) PSN_VALIDMOBILEDIGITS,"
            strQuery = strQuery + "       NVL(PSC_DEFCOUNTRYCODE,'091') PSC_DEFCOUNTRYCODE,NVL(PSC_RESULTAFTERDRVIEW,'N') PSC_RESULTAFTERDRVIEW,PG_SLNO,PSN_ADVFEE,"
            strQuery = strQuery + "       PSN_CONFEE,PSC_PAYGATEWAYNAME,PSC_OPCNTRCODE,PSC_ADVCODE,PSC_CONCODE,NVL(PSC_DISTRIBUTED,'N') PSC_DISTRIBUTED,PSC_REGCODE,"
            strQuery = strQuery + "       PSN_REGFEE,NVL(PSC_OTPGENERATIONREQ,'N') PSC_OTPGENERATIONREQ,NVL(PSC_DEFAULTHOSPITAL,'N') PSC_DEFAULTHOSPITAL,PSC_IPCNTRCODE,nvl(PSC_APPFEETYPE,'R') PSC_APPFEETYPE,PSC_DEFBKCCODE  "
            ' The Oracle (+) marker makes USERS the optional side of an outer join. A settings row
            ' whose PSC_DEFPORTALUSCODE matches no user is still returned, with USC_NAME null.
            strQuery = strQuery + "  FROM PORTALSETTINGS,USERS "
            ' Only an empty string selects every hospital; a Nothing argument fails on Length,
            ' ends in the Catch block and returns Nothing.
            If HospitalCode.Length > 0 Then
                strQuery += " WHERE MH_CODE='" & HospitalCode.Trim.Replace("'", "''") & "' AND PORTALSETTINGS.PSC_DEFPORTALUSCODE = USERS.US_CODE(+) "
            Else
                strQuery += " WHERE PORTALSETTINGS.PSC_DEFPORTALUSCODE = USERS.US_CODE(+) "
            End If

            cmOLE.CommandText = strQuery
            ' The Using block closes the reader before the connection is closed. DataTable.Load
            ' copies every row, so the returned table stays usable after the connection is
            ' disposed.
            Using cmOLEDR As OleDbDataReader = cmOLE.ExecuteReader()
                dt.Load(cmOLEDR)
            End Using
            cnOLE.Close()
            Return dt
        Catch ex As Exception
            Apps.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmOLE.Dispose()
            cnOLE.Dispose()
        End Try
    End Function


    ''' <summary>
    ''' Inserts one PORTALFUND row in its own transaction, numbering it with the next serial. It
    ''' returns True after commit or False after rollback and, like UpdateDoctor, declares no return
    ''' type.
    ''' </summary>
    Public Function UpdatePortalFund(ByVal PortalFund As PortalFund)
        Dim Apps As New AppSettings()
        Dim ConString As String
        Dim cnOLE As New OleDbConnection()
        Dim cmOLE As New OleDbCommand()
        Dim trns As OleDbTransaction
        Dim strQuery As String = ""
        Dim Clsfun As New ClassDbFunctions()
        Dim Sql As String = ""

        Try
            ConString = Apps.GetConnectionString()
            cnOLE.ConnectionString = ConString
            cnOLE.Open()
            cmOLE.Connection = cnOLE

            trns = cnOLE.BeginTransaction()
            cmOLE.Transaction = trns
            Dim I As Integer
            Dim slNo As Object

            ' The exclusive lock is taken before MAX(PFN_SLNO) is read and lasts until Commit or
            ' Rollback ends the transaction. No other session can insert between the read and the
            ' insert, so two concurrent calls cannot take the same serial.
            Sql = "LOCK TABLE PORTALFUND IN EXCLUSIVE MODE"
            cmOLE.CommandText = Sql
            cmOLE.ExecuteNonQuery()
            ' If the highest existing serial is 41, the new row gets 42; on an empty table NVL
            ' gives 0 and the first serial is 1.
            Sql = "SELECT NVL(MAX(PFN_SLNO),0) + 1 FROM  PORTALFUND "
            cmOLE.CommandText = Sql
            slNo = cmOLE.ExecuteScalar()

            With PortalFund
                strQuery = "INSERT INTO PORTALFUND(PFN_SLNO,PFD_DATE,PUN_SLNO,PT_NO,PUN_FUND,BK_SLNO,LH_CODE,PFC_TRANSMODE) "
                ' OleDb binds ? placeholders by position, not by name. The AddWithValue calls must
                ' stay in placeholder order: serial, portal number, patient number, fund, booking
                ' serial, hospital code. PFD_DATE takes the database server's SYSDATE and
                ' PFC_TRANSMODE is always 'W'.
                strQuery = strQuery & " VALUES ( ?,SYSDATE,?,?,?,?,?,'W') "
                cmOLE.Parameters.AddWithValue("PFN_SLNO", slNo)
                cmOLE.Parameters.AddWithValue("PUN_SLNO", .PortalNo)
                ' A null PtNo or MultiHospitalCode is sent as an empty string, which Oracle stores
                ' as NULL.
                cmOLE.Parameters.AddWithValue("PT_NO", If(.PtNo, ""))
                cmOLE.Parameters.AddWithValue("PUN_FUND", .NetBalance)
                cmOLE.Parameters.AddWithValue("BK_SLNO", .Bkslno)
                cmOLE.Parameters.AddWithValue("LH_CODE", If(.MultiHospitalCode, ""))
            End With
            cmOLE.CommandText = strQuery
            I = cmOLE.ExecuteNonQuery
            trns.Commit()
            cnOLE.Close()
            Return True
        Catch ex As Exception
            If trns IsNot Nothing Then trns.Rollback()
            Apps.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            cmOLE.Dispose()
            cnOLE.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns one row per distinct PUC_DISPLAYNAME among active portal users (PUN_ACTIVE = 1) with
    ''' the given PUC_PTNO, with the number of users under that name in UserCount. For example,
    ''' active users named A, A and B give the rows (A, 2) and (B, 1). No match gives an empty
    ''' table, and an error gives Nothing.
    ''' </summary>
    Public Function GetPortalUserCount(ByVal Ptno As String) As DataTable
        Dim Apps As New AppSettings()
        Dim ConString As String
        Dim cnOLE As New OleDbConnection()
        Dim cmOLE As New OleDbCommand()
        Dim dt As New DataTable()
        Dim strQuery As String = ""
        Try
            ConString = Apps.GetConnectionString()
            cnOLE.ConnectionString = ConString
            cnOLE.Open()
            cmOLE.Connection = cnOLE
            strQuery = " SELECT PUC_DISPLAYNAME, "
            strQuery = strQuery + "       COUNT(*) AS UserCount "
            strQuery = strQuery + "  FROM PORTALUSER WHERE PUC_PTNO='" & Replace(Ptno, "'", "''") & "' AND PUN_ACTIVE=1 GROUP BY PUC_DISPLAYNAME "

            cmOLE.CommandText = strQuery
            Using cmOLEDR As OleDbDataReader = cmOLE.ExecuteReader()
                dt.Load(cmOLEDR)
            End Using
            cnOLE.Close()
            Return dt
        Catch ex As Exception
            Apps.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmOLE.Dispose()
            cnOLE.Dispose()
        End Try
    End Function

End Class
