' Reads and writes the mobile-app settings row in mobappsettings whose MSC_APPID is 'PatientApp',
' and lists the active feedback forms. Each public method opens its own OLE DB connection from
' AppSettings.GetConnectionString, runs fixed SQL, and disposes the command and connection in
' Finally, so calls share no state. On any exception a method logs through
' AppSettings.SaveTextToFile and returns Nothing or False instead of throwing. Saving tries an
' UPDATE first and falls back to an INSERT inside one transaction. Values bind by position through
' AddTextParameter, so parameter order must match placeholder order.
Imports Cylaza.Sysatro.CAS.Core

''' <summary>
''' Has no fields, so each call is independent and one instance can serve any number of calls.
''' </summary>
Public Class PatientAppDAL
    ''' <summary>
    ''' Returns the matching settings rows as a DataTable: an empty table when no 'PatientApp' row
    ''' exists yet, and Nothing when opening, querying or loading fails, so callers must check for
    ''' Nothing before reading rows.
    ''' </summary>
    Public Function GetPatientAppSettings() As DataTable
        Dim appConfig As AppSettings = New AppSettings()
        Dim con As OleDb.OleDbConnection = New OleDb.OleDbConnection()
        Dim cmd As OleDb.OleDbCommand = New OleDb.OleDbCommand()
        Dim dataTable As New DataTable()
        Dim strQuery As String = ""
        Try
            con.ConnectionString = appConfig.GetConnectionString()
            con.Open()
            cmd.Connection = con
            ' Most flag columns are wrapped in NVL with a default, so a NULL in the table reaches
            ' the caller as that default rather than as DBNull. For example, a NULL
            ' MSC_PACSENABLED is read as 'N', which lets callers compare against 'Y' without a
            ' null check.
            strQuery = " SELECT MSC_HOSTURL, "
            strQuery += "       MSC_APPTOKEN, "
            strQuery += "       MSC_MSGURL, "
            strQuery += "       MSN_DATELIMIT, "
            strQuery += "       NVL (MSC_APPTCANCELAVAILABLE, 'N') MSC_APPTCANCELAVAILABLE, "
            strQuery += "       NVL (MSC_MEMBEROTPREQ, 'N') MSC_MEMBEROTPREQ, "
            strQuery += "       NVL (MSC_MARKARRIVAL, 'N') MSC_MARKARRIVAL, "
            strQuery += "       MSC_PAYMENTGATEWAYURL, "
            strQuery += "       MSC_HOSTIPADDRESS, "
            strQuery += "       MSC_DESCRIPTION, "
            strQuery += "       MSC_WEBSITE, "
            strQuery += "       MSC_TCLINK, "
            strQuery += "       MSC_POLICYLINK, "
            strQuery += "       NVL (MSC_PASSPROTECTED, 'N') MSC_PASSPROTECTED, "
            strQuery += "       MSC_PASSWORDHINT, "
            strQuery += "       MSC_FTPFILESPUBLICURL, "
            strQuery += "       NVL (MSC_PACSENABLED, 'N') MSC_PACSENABLED, "
            ' A NULL country code is returned as the literal '091' instead of DBNull.
            strQuery += "       NVL (MSC_DEFAULTCOUNTRYCODE, '091') MSC_DEFAULTCOUNTRYCODE, "
            strQuery += "       NVL (MSC_SHOWBOOKINGID, 'N') MSC_SHOWBOOKINGID, "
            strQuery += "       NVL (MSC_SIGNUPMRDMANDATORY, 'N') MSC_SIGNUPMRDMANDATORY, "
            strQuery += "       MSC_CALLCENTEREMAIL, "
            strQuery += "       NVL (MSC_ENABLEEMAILAPPOINTMENT, 'N') MSC_ENABLEEMAILAPPOINTMENT, "
            strQuery += "       NVL (MSC_MRDMANDATORY, 'N') MSC_MRDMANDATORY, "
            strQuery += "       MSC_OTPTEXTFORMAT, "
            strQuery += "       NVL (MSC_IMMUNIZATIONENABLED, 'N') MSC_IMMUNIZATIONENABLED, "
            strQuery += "       NVL (MSC_ENABLEDOCTORRATING, 'N') MSC_ENABLEDOCTORRATING, "
            strQuery += "       NVL (MSC_ENABLEBILLSSCREEN, 'N') MSC_ENABLEBILLSSCREEN, "
            strQuery += "       MSC_APPOINTMENTHINT, "
            strQuery += "       MSC_LOGINSCREENLABEL1, "
            strQuery += "       MSC_LOGINSCREENLABEL2, "
            strQuery += "       NVL (MSC_TELECONSULTENABLED, 'N') MSC_TELECONSULTENABLED, "
            strQuery += "       NVL (MSC_APPOINMENTENABLED, 'N') MSC_APPOINMENTENABLED, "
            strQuery += "       NVL (MSC_CONSULTHISTORYENABLED, 'N') MSC_CONSULTHISTORYENABLED, "
            strQuery += "       NVL (MSC_PRESCRIPTIONENABLED, 'N') MSC_PRESCRIPTIONENABLED, "
            strQuery += "       NVL (MSC_INVESTIGATIONENABLED, 'N') MSC_INVESTIGATIONENABLED, "
            strQuery += "       NVL (MSC_SHOWTIMEWITHTOKEN, 'N') MSC_SHOWTIMEWITHTOKEN, "
            strQuery += "       NVL (MSC_TREATMENTSUMMARYENABLED, 'N') MSC_TREATMENTSUMMARYENABLED, "
            strQuery += "       NVL (MSC_FEEDBACKFORMENABLED, 'N') MSC_FEEDBACKFORMENABLED, "
            strQuery += "       NVL (MSC_DOCUMENTSENABLED, 'N') MSC_DOCUMENTSENABLED, "
            strQuery += "       MSC_TOKENTRACKING, "
            strQuery += "       MSC_LOGINSCREENLABEL3, "
            strQuery += "       MSC_EMERGENCYLABEL,MSC_SHOWBOOKINGID,MSN_FBSLNO, "
            ' This flag defaults to 'Y', unlike the other NVL columns, so a NULL here reads as
            ' enabled.
            strQuery += "       NVL (MSC_MULTIPLEAPPOINMENTENABLED, 'Y') MSC_MULTIPLEAPPOINMENTENABLED, "
            strQuery += "       NVL (MSC_ENABLEADMITONLY, 'N') MSC_ENABLEADMITONLY, "
            strQuery += "       NVL (MSC_HIDEAPPOINTMENT, 'N') MSC_HIDEAPPOINTMENT "
            strQuery += "   FROM mobappsettings "
            ' The fixed app id limits the query to the patient app's settings;
            ' SavePatientAppSettings uses the same filter, so both methods always address the same
            ' row.
            strQuery += "   WHERE     MSC_APPID='PatientApp'  "
            cmd.CommandText = strQuery

            ' Load reads the reader to the end, and Using closes the reader before con.Close runs
            ' on the same connection.
            Using dataReader As OleDb.OleDbDataReader = cmd.ExecuteReader()
                dataTable.Load(dataReader)
            End Using
            con.Close()
            Return dataTable
        Catch ex As Exception
            ' The log text reads System.Web.HttpContext.Current.Request, so this catch path
            ' expects to run inside an ASP.NET request; with no current context, that read raises
            ' its own exception out of the method.
            Call appConfig.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            ' Finally also runs after the Return inside Try, so the command and connection are
            ' released on both paths. Disposing the connection closes it when an exception skipped
            ' con.Close.
            cmd.Dispose()
            con.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns True only after the UPDATE, or the fallback INSERT, has been committed. It returns
    ''' False after rolling back and logging. patientAppDto must not be Nothing, because the With
    ''' block reads its members directly.
    ''' </summary>
    Public Function SavePatientAppSettings(ByVal patientAppDto As PatientAppSettingsDto) As Boolean
        Dim transaction As OleDb.OleDbTransaction = Nothing
        Dim appConfig As AppSettings = New AppSettings()
        Dim con As OleDb.OleDbConnection = New OleDb.OleDbConnection()
        Dim cmd As OleDb.OleDbCommand = New OleDb.OleDbCommand()
        Dim strQuery As String = ""
        Dim result As Long = 0
        Dim dbFunctions As New ClassDbFunctions()
        Dim status As String = ""
        Try
            con.ConnectionString = appConfig.GetConnectionString()
            con.Open()
            cmd.Connection = con

            ' One transaction covers both the UPDATE and any INSERT, so a failure in either leaves
            ' the table as it was before the call.
            transaction = con.BeginTransaction()
            cmd.Transaction = transaction

            Dim recCount As Integer = 0
            With patientAppDto
                ' OLE DB binds '?' placeholders by position, not by name. The 46 placeholders here
                ' are filled by the 46 AddTextParameter calls below in the same order. For
                ' example, MSC_IMMUNIZATIONENABLED is the 23rd placeholder, so .Immunization is
                ' the 23rd call. Adding a column means adding its call at the matching position.
                strQuery = " UPDATE mobappsettings SET MSC_APPTOKEN=?,MSC_MSGURL=?,"
                strQuery += " MSN_DATELIMIT=?,MSC_APPTCANCELAVAILABLE=?,"
                strQuery += " MSC_MEMBEROTPREQ=?,"
                strQuery += " MSC_MARKARRIVAL=?,MSC_PAYMENTGATEWAYURL=?,"
                strQuery += " MSC_HOSTIPADDRESS=?,MSC_DESCRIPTION=?,"
                strQuery += " MSC_WEBSITE=?,MSC_TCLINK =?,"
                strQuery += " MSC_POLICYLINK=?,MSC_PASSPROTECTED=?,"
                strQuery += " MSC_PASSWORDHINT =?,MSC_FTPFILESPUBLICURL=?,"
                strQuery += " MSC_PACSENABLED=?,MSC_DEFAULTCOUNTRYCODE=?,"
                strQuery += " MSC_SIGNUPMRDMANDATORY=?,MSC_CALLCENTEREMAIL=?,"
                strQuery += " MSC_ENABLEEMAILAPPOINTMENT=?,"
                strQuery += " MSC_MRDMANDATORY=?,"
                strQuery += " MSC_OTPTEXTFORMAT=?,MSC_IMMUNIZATIONENABLED=? ,"
                strQuery += " MSC_ENABLEDOCTORRATING=?,"
                strQuery += " MSC_ENABLEBILLSSCREEN=?,"
                strQuery += " MSC_APPOINTMENTHINT=?,"
                strQuery += " MSC_LOGINSCREENLABEL1=?,"
                strQuery += " MSC_LOGINSCREENLABEL2=?,"
                strQuery += " MSC_LOGINSCREENLABEL3=?,"
                strQuery += " MSC_TELECONSULTENABLED=?,"
                strQuery += " MSC_APPOINMENTENABLED=?,"
                strQuery += " MSC_CONSULTHISTORYENABLED=?,MSC_PRESCRIPTIONENABLED=?,"
                strQuery += " MSC_INVESTIGATIONENABLED=?,MSC_SHOWTIMEWITHTOKEN=?,"
                strQuery += " MSC_TREATMENTSUMMARYENABLED=?,MSC_FEEDBACKFORMENABLED=?,"
                strQuery += " MSC_DOCUMENTSENABLED=?,MSC_TOKENTRACKING=?,"
                strQuery += " MSC_EMERGENCYLABEL=?, "
                strQuery += " MSC_SHOWBOOKINGID=?, "
                strQuery += " MSN_FBSLNO =?, "
                strQuery += " MSC_HOSTURL =?, "
                strQuery += " MSC_MULTIPLEAPPOINMENTENABLED = ?,"
                strQuery += " MSC_ENABLEADMITONLY = ?,"
                strQuery += " MSC_HIDEAPPOINTMENT = ?"
                ' Every row with this app id is updated. A result of zero therefore means no row
                ' exists yet, which is the only case that leads to the INSERT.
                strQuery += " WHERE MSC_APPID='PatientApp' "

                ' Only Apptoken is trimmed in the update; the other strings are stored as given.
                ' The Trim call runs before AddTextParameter's Nothing check, so a Nothing
                ' Apptoken raises an exception here, which ends in rollback and a False result.
                AddTextParameter(cmd, .Apptoken.Trim)
                AddTextParameter(cmd, .MessageUrl)
                ' CStr turns DateLimit into text, so every value in this command is bound as a
                ' string, and the database must convert it for the column's type.
                AddTextParameter(cmd, CStr(.DateLimit))
                AddTextParameter(cmd, .AppCancel)
                AddTextParameter(cmd, .MemberOtpRequired)
                AddTextParameter(cmd, .ArrivalMarking)
                AddTextParameter(cmd, .PaymentgatewayUrl)
                AddTextParameter(cmd, .HospitalAddress)
                AddTextParameter(cmd, .AboutDescription)
                AddTextParameter(cmd, .Website)
                AddTextParameter(cmd, .TermsnConditions)
                AddTextParameter(cmd, .PolicyLink)
                AddTextParameter(cmd, .EnablePasswordProtection)
                AddTextParameter(cmd, .PasswordHint)
                AddTextParameter(cmd, .FtpfilespublicUrl)
                AddTextParameter(cmd, .PacsEnable)
                AddTextParameter(cmd, .DefCountryCode)
                AddTextParameter(cmd, .SignUpMandatory)
                AddTextParameter(cmd, .CallcenterEmail)
                AddTextParameter(cmd, .EnableEmailAppointment)
                AddTextParameter(cmd, .Mrdmandatory)
                AddTextParameter(cmd, .OtptextFormat)
                AddTextParameter(cmd, .Immunization)
                AddTextParameter(cmd, .DoctorRating)
                AddTextParameter(cmd, .BillScreenEnable)
                AddTextParameter(cmd, .AppoinmentHint)
                AddTextParameter(cmd, .LoginScreenLbl1)
                AddTextParameter(cmd, .LoginScreenLbl2)
                AddTextParameter(cmd, .LoginScreenLbl3)
                AddTextParameter(cmd, .EnableTeleConsultation)
                AddTextParameter(cmd, .EnableAppointments)
                AddTextParameter(cmd, .ConsultHistory)
                AddTextParameter(cmd, .Prescription)
                AddTextParameter(cmd, .Investigation)
                AddTextParameter(cmd, .Showtimewithtoken)
                AddTextParameter(cmd, .TreatmentSummary)
                AddTextParameter(cmd, .FeedbackForm)
                AddTextParameter(cmd, .Documents)
                AddTextParameter(cmd, .TokenTracking)
                AddTextParameter(cmd, .EmergencyLbl)
                AddTextParameter(cmd, .ShowBookingId)
                AddTextParameter(cmd, .FeedbackSlNo)
                AddTextParameter(cmd, .HostUrl)
                AddTextParameter(cmd, .MultipleAppointment)
                AddTextParameter(cmd, .Enableadmitpatient)
                AddTextParameter(cmd, .Enableappnt_patientapp)
            End With
            cmd.CommandText = strQuery
            ' ExecuteNonQuery returns the number of rows the UPDATE changed, and that count
            ' decides whether the INSERT runs.
            recCount = cmd.ExecuteNonQuery()

            ' The parameters must be cleared because binding is positional. Without Clear, the 46
            ' update values would stay first, and the command would carry 92 values for the
            ' INSERT's 46 placeholders.
            If recCount = 0 Then
                cmd.Parameters.Clear()
                With patientAppDto
                    ' This list has 49 columns but only 46 placeholders. MSC_APPID,
                    ' MSC_INVESTIGATIONRESULTTYPE and MSC_APPLOGINTYPE are written as
                    ' literals, and only when the row is first created. The update never
                    ' changes them.
                    strQuery = " INSERT INTO  mobappsettings(MSC_APPTOKEN,MSC_MSGURL,MSN_DATELIMIT,MSC_APPTCANCELAVAILABLE,"
                    strQuery += " MSC_MEMBEROTPREQ,MSC_MARKARRIVAL, MSC_PAYMENTGATEWAYURL,"
                    strQuery += " MSC_HOSTIPADDRESS, MSC_DESCRIPTION,"
                    strQuery += " MSC_WEBSITE, MSC_TCLINK,"
                    strQuery += " MSC_POLICYLINK,MSC_PASSPROTECTED,"
                    strQuery += " MSC_PASSWORDHINT, MSC_FTPFILESPUBLICURL, MSC_PACSENABLED,"
                    strQuery += " MSC_DEFAULTCOUNTRYCODE,MSC_SIGNUPMRDMANDATORY,MSC_CALLCENTEREMAIL,"
                    strQuery += " MSC_ENABLEEMAILAPPOINTMENT,MSC_MRDMANDATORY,MSC_OTPTEXTFORMAT, "
                    strQuery += " MSC_ENABLEDOCTORRATING,MSC_ENABLEBILLSSCREEN,MSC_APPOINTMENTHINT,"
                    strQuery += " MSC_LOGINSCREENLABEL1, MSC_LOGINSCREENLABEL2, MSC_LOGINSCREENLABEL3, "
                    strQuery += " MSC_TELECONSULTENABLED, MSC_APPOINMENTENABLED, MSC_CONSULTHISTORYENABLED, MSC_PRESCRIPTIONENABLED, "
                    strQuery += " MSC_INVESTIGATIONENABLED,MSC_SHOWTIMEWITHTOKEN,MSC_TREATMENTSUMMARYENABLED,"
                    strQuery += " MSC_FEEDBACKFORMENABLED, MSC_DOCUMENTSENABLED, MSC_TOKENTRACKING, "
                    strQuery += " MSC_EMERGENCYLABEL,MSC_APPID,MSC_INVESTIGATIONRESULTTYPE,MSC_APPLOGINTYPE,MSC_SHOWBOOKINGID,MSN_FBSLNO,MSC_HOSTURL,MSC_MULTIPLEAPPOINMENTENABLED,MSC_ENABLEADMITONLY"
                    strQuery += " ,MSC_HIDEAPPOINTMENT,MSC_IMMUNIZATIONENABLED)"
                    strQuery += " VALUES(?,?,?,? ,"
                    strQuery += "  ?,?,?,"
                    strQuery += "  ?,?,"
                    strQuery += "  ?,?,"
                    strQuery += "  ?,?,"
                    strQuery += "  ?,?,?,"
                    strQuery += "  ?,?,?,"
                    strQuery += "  ?,?,?,"
                    strQuery += "  ?,?,?,"
                    strQuery += "  ?,?,?,"
                    strQuery += "  ?,?,?,?,"
                    strQuery += "  ?,?,?,"
                    strQuery += "  ?,?,?,"
                    ' The three literals fill columns 40 to 42 of the column list, so the
                    ' placeholder after them binds MSC_SHOWBOOKINGID, which is the 40th parameter,
                    ' .ShowBookingId.
                    strQuery += "  ?,'PatientApp','separate','phoneAuth',?,?,?,?,?,"
                    strQuery += "  ?,?)"

                    ' The INSERT trims many more fields than the UPDATE does (MessageUrl, the
                    ' URLs, labels, hints, emails and others). Any of those trimmed members being
                    ' Nothing throws before binding, so a first-time save needs them set, while a
                    ' later save may leave them as Nothing and store NULL.
                    AddTextParameter(cmd, .Apptoken.Trim)
                    AddTextParameter(cmd, .MessageUrl.Trim)
                    AddTextParameter(cmd, CStr(.DateLimit))
                    AddTextParameter(cmd, .AppCancel)
                    AddTextParameter(cmd, .MemberOtpRequired)
                    AddTextParameter(cmd, .ArrivalMarking)
                    AddTextParameter(cmd, .PaymentgatewayUrl.Trim)
                    AddTextParameter(cmd, .HospitalAddress.Trim)
                    AddTextParameter(cmd, .AboutDescription.Trim)
                    AddTextParameter(cmd, .Website.Trim)
                    AddTextParameter(cmd, .TermsnConditions.Trim)
                    AddTextParameter(cmd, .PolicyLink.Trim)
                    AddTextParameter(cmd, .EnablePasswordProtection)
                    AddTextParameter(cmd, .PasswordHint.Trim)
                    AddTextParameter(cmd, .FtpfilespublicUrl.Trim)
                    AddTextParameter(cmd, .PacsEnable)
                    AddTextParameter(cmd, .DefCountryCode)
                    AddTextParameter(cmd, .SignUpMandatory)
                    AddTextParameter(cmd, .CallcenterEmail.Trim)
                    AddTextParameter(cmd, .EnableEmailAppointment)
                    AddTextParameter(cmd, .Mrdmandatory)
                    AddTextParameter(cmd, .OtptextFormat.Trim)
                    AddTextParameter(cmd, .DoctorRating)
                    AddTextParameter(cmd, .BillScreenEnable)
                    AddTextParameter(cmd, .AppoinmentHint.Trim)
                    AddTextParameter(cmd, .LoginScreenLbl1.Trim)
                    AddTextParameter(cmd, .LoginScreenLbl2.Trim)
                    AddTextParameter(cmd, .LoginScreenLbl3.Trim)
                    AddTextParameter(cmd, .EnableTeleConsultation)
                    AddTextParameter(cmd, .EnableAppointments)
                    AddTextParameter(cmd, .ConsultHistory)
                    AddTextParameter(cmd, .Prescription)
                    AddTextParameter(cmd, .Investigation)
                    AddTextParameter(cmd, .Showtimewithtoken)
                    AddTextParameter(cmd, .TreatmentSummary)
                    AddTextParameter(cmd, .FeedbackForm)
                    AddTextParameter(cmd, .Documents)
                    AddTextParameter(cmd, .TokenTracking.Trim)
                    AddTextParameter(cmd, .EmergencyLbl.Trim)
                    AddTextParameter(cmd, .ShowBookingId)
                    AddTextParameter(cmd, .FeedbackSlNo)
                    AddTextParameter(cmd, .HostUrl)
                    AddTextParameter(cmd, .MultipleAppointment)
                    AddTextParameter(cmd, .Enableadmitpatient)
                    AddTextParameter(cmd, .Enableappnt_patientapp)
                    ' Immunization is bound last because MSC_IMMUNIZATIONENABLED is the last
                    ' column in this INSERT list, whereas in the UPDATE it is 23rd. The two
                    ' parameter lists are therefore not interchangeable.
                    AddTextParameter(cmd, .Immunization)
                End With
                cmd.CommandText = strQuery
                cmd.ExecuteNonQuery()
            End If
            ' Commit happens only after the UPDATE and any INSERT have both succeeded; if the
            ' commit itself fails, the Catch below attempts a rollback.
            transaction.Commit()
            con.Close()
            Return True
        Catch ex As Exception
            ' transaction is still Nothing when the failure came before BeginTransaction, for
            ' example when the connection string or con.Open fails. In that case no rollback is
            ' attempted and the method only logs and returns False.
            If transaction IsNot Nothing Then
                If transaction IsNot Nothing Then transaction.Rollback()
            End If
            Call appConfig.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            cmd.Dispose()
            con.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns FB_SLNO and FBC_FORMNAME for every feedbackmaster row whose FBC_STATUS is 'Y'. The
    ''' result is an empty table when none are active and Nothing on any error.
    ''' </summary>
    Public Function GetFeedbackForms() As DataTable
        Dim dataTable As New DataTable()
        Dim appConfig As AppSettings = New AppSettings()
        Dim cmd As OleDb.OleDbCommand = New OleDb.OleDbCommand()
        Dim con As OleDb.OleDbConnection = New OleDb.OleDbConnection()
        Dim strQuery As String = ""
        Try
            con.ConnectionString = appConfig.GetConnectionString()
            con.Open()
            cmd.Connection = con
            Dim clinicUser As String = appConfig.GetClinicalUser()
            strQuery = " SELECT FB_SLNO,FBC_FORMNAME "
            strQuery += "  FROM feedbackmaster "
            strQuery += " WHERE  FBC_STATUS='Y' "
            cmd.CommandText = strQuery
            Using dataReader As OleDb.OleDbDataReader = cmd.ExecuteReader()
                dataTable.Load(dataReader)
            End Using
            ' There is no explicit con.Close on this path; the Dispose in Finally closes the
            ' connection after the table has been returned.
            Return dataTable
        Catch ex As Exception
            Call appConfig.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            con.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Appends one positional text parameter to cmd. The "?" name has no effect on OLE DB binding,
    ''' so only the order of calls matters. A Nothing value is sent as DBNull.Value, which writes
    ''' SQL NULL to the column.
    ''' </summary>
    Private Shared Sub AddTextParameter(ByVal cmd As OleDb.OleDbCommand, ByVal value As String)
        If value Is Nothing Then
            cmd.Parameters.AddWithValue("?", DBNull.Value)
        Else
            cmd.Parameters.AddWithValue("?", value)
        End If
    End Sub
End Class
