' Runs the database work behind the portal API: checking a user token, looking up patients linked
' to a portal user, deleting a portal user, editing app-wide settings, reading emergency contacts
' and the booking type, checking a patient record, and registering a new portal user. Every method
' opens its own OleDb connection from AppSettings.GetConnectionString, binds positional "?"
' parameters, and disposes the command and connection in Finally, so calls share no state. The
' three write methods run all their statements in one transaction and roll it back on any
' exception. Exceptions are caught, logged through AppSettings.SaveTextToFile, and reported to the
' caller as Nothing or False.
Imports System.Reflection
Imports Cylaza.Sysatro.CAS.Common.Utils
Imports Cylaza.Sysatro.CAS.Core
Imports System.Data.OleDb
Imports Cylaza.Sysatro.CAS.Common.DtoLayer

Partial Public Class PortalUserDAL

#Region "Public Function VerifyUserId(   ) As DataTable"
    ''' <summary>
    ''' Returns the apptoken rows that match both the portal user code and the token. A mismatch
    ''' gives an empty table, not Nothing, so callers test Rows.Count, while Nothing means the query
    ''' failed. Both arguments are Object and are trimmed through late binding, so each must be a
    ''' string at run time; anything else throws inside Try and the method returns Nothing.
    ''' </summary>
    Public Function VerifyUserId(ByVal nUserId As Object, ByVal sUserToken As Object) As DataTable
        Dim objAppSettings As New AppSettings
        Dim dtResult As DataTable
        Dim objcon As New OleDb.OleDbConnection
        Dim objcmd As New OleDb.OleDbCommand
        dtResult = New DataTable
        Dim sSql As String = ""
        Dim loRes As DataTable
        Try
            With objcmd
                objcon.ConnectionString = objAppSettings.GetConnectionString
                objcon.Open()
                .Connection = objcon

                sSql = " Select apc_token,pac_portaluscode from apptoken where pac_portaluscode =? and apc_token =?"
                .CommandText = sSql
                ' OleDb ignores parameter names and binds by position, so these calls must stay in
                ' placeholder order: user code first, then token.
                .Parameters.AddWithValue("?", nUserId.Trim())
                .Parameters.AddWithValue("?", sUserToken.Trim())
                Using objReader As OleDb.OleDbDataReader = .ExecuteReader()
                    dtResult.Load(objReader)
                End Using
                objcon.Close()
                loRes = dtResult
            End With
        Catch ex As Exception
            ' The log message reads HttpContext.Current.Request, so this method is expected to run
            ' inside a web request; every method below logs in the same layout.
            objAppSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & _
                                 MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & _
                                 System.Web.HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            loRes = Nothing
        Finally
            objcmd.Dispose()
            objcon.Dispose()
        End Try
        Return loRes
    End Function
#End Region

#Region "Public Function GettPatientIdByRequest(   ) As DataTable"
    ''' <summary>
    ''' Finds the patient registered under a portal user by member serial number and user serial
    ''' number, joining portalpatients to portaluser on PUN_SLNO. Unlike VerifyUserId, zero rows
    ''' gives Nothing, so Nothing covers both "not found" and "query failed".
    ''' </summary>
    Public Function GettPatientIdByRequest(ByVal sMemberId As Object, ByVal nUserId As Object) As DataTable
        Dim objAppSettings As New AppSettings
        Dim dtResult As DataTable
        Dim objcon As New OleDb.OleDbConnection
        Dim objcmd As New OleDb.OleDbCommand
        dtResult = New DataTable
        Dim loRes As DataTable
        Dim sSql As String = ""
        Try
            With objcmd
                objcon.ConnectionString = objAppSettings.GetConnectionString
                objcon.Open()
                .Connection = objcon

                ' NVL prefers the patient's own mobile and email and falls back to the portal
                ' user's. For example, a patient with no mobile, linked to a user whose mobile is
                ' set, returns the user's number as ptc_mobile.
                sSql = " select pt_no,ptc_name,nvl(a.ptc_mobile,b.puc_mobile) ptc_mobile ,nvl(a.ptc_email,b.puc_email) ptc_email from portalpatients A,portaluser B where A.PUN_SLNO=B.PUN_SLNO and A.ppn_memberslno =? and a.pun_slno =?"
                .CommandText = sSql
                ' The member id binds to ppn_memberslno and the user id to pun_slno, in
                ' placeholder order.
                .Parameters.AddWithValue("?", sMemberId.Trim())
                .Parameters.AddWithValue("?", nUserId.Trim())
                Using objReader As OleDb.OleDbDataReader = .ExecuteReader()
                    dtResult.Load(objReader)
                End Using
                objcon.Close()
                If dtResult.Rows.Count > 0 Then
                    loRes = dtResult
                Else
                    loRes = Nothing
                End If
            End With
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & _
                                 MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & _
                                 System.Web.HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            loRes = Nothing
        Finally
            objcmd.Dispose()
            objcon.Dispose()
        End Try
        Return loRes
    End Function
#End Region

#Region "Public Function GettPatientNameByRequest(   ) As DataTable"
    ''' <summary>
    ''' Reads the name of one patient by patient number and returns Nothing when no patient matches
    ''' or when the query fails.
    ''' </summary>
    Public Function GettPatientNameByRequest(ByVal sPatientId As Object) As DataTable
        Dim objAppSettings As New AppSettings
        Dim dtResult As DataTable
        Dim objcon As New OleDb.OleDbConnection
        Dim objcmd As New OleDb.OleDbCommand
        dtResult = New DataTable
        Dim loRes As DataTable
        Dim sSql As String = ""
        Try
            With objcmd
                objcon.ConnectionString = objAppSettings.GetConnectionString
                objcon.Open()
                .Connection = objcon

                sSql = " select ptc_ptname from patient where pt_no =?"
                .CommandText = sSql
                ' Concatenating with "" turns a Nothing argument into an empty string and a number
                ' into its text, so no Trim call on the Object is needed here.
                .Parameters.AddWithValue("?", CStr("" & sPatientId))
                Using objReader As OleDb.OleDbDataReader = .ExecuteReader()
                    dtResult.Load(objReader)
                End Using
                objcon.Close()
                If dtResult.Rows.Count > 0 Then
                    loRes = dtResult
                Else
                    loRes = Nothing
                End If
            End With
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & _
                                 MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & _
                                 System.Web.HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            loRes = Nothing
        Finally
            objcmd.Dispose()
            objcon.Dispose()
        End Try
        Return loRes
    End Function
#End Region

#Region "Public Function DeleteUserForAPI(   ) As Boolean"
    ''' <summary>
    ''' Removes a portal user and the rows tied to it. Despite its name, the argument is matched
    ''' against pun_slno in all three tables. Returns True once the transaction commits, even if no
    ''' rows matched.
    ''' </summary>
    Public Function DeleteUserForAPI(ByVal sPatientId As String) As Boolean
        Dim objTrxn As OleDb.OleDbTransaction = Nothing
        Dim objAppSettings As New AppSettings
        Dim dtResult As DataTable
        Dim objcon As New OleDb.OleDbConnection
        Dim objcmd As New OleDb.OleDbCommand
        dtResult = New DataTable
        Dim bRes As Boolean
        Dim sSql As String = ""
        Try
            With objcmd
                objcon.ConnectionString = objAppSettings.GetConnectionString
                objcon.Open()
                .Connection = objcon

                ' All three deletes share this transaction, so a failure in any of them undoes the
                ' earlier ones and leaves the user intact.
                objTrxn = objcon.BeginTransaction()

                .Transaction = objTrxn

                ' Device registrations and linked patients are deleted first and the portaluser
                ' row last, so rows carrying the user's pun_slno are gone before the user row
                ' itself.
                sSql = "delete  from mobiledeviceregister where pun_slno = ? "
                .CommandText = sSql
                ' The same command object is reused, so clearing is needed; otherwise leftover
                ' parameters would be bound to the next statement's placeholders.
                .Parameters.Clear()
                .Parameters.AddWithValue("?", sPatientId.Trim())
                .ExecuteNonQuery()

                sSql = "delete  from portalpatients pp where pp.pun_slno = ? "
                .CommandText = sSql
                .Parameters.Clear()
                .Parameters.AddWithValue("?", sPatientId.Trim())
                .ExecuteNonQuery()

                sSql = "delete  from portaluser pu where pu.pun_slno = ? "
                .CommandText = sSql
                .Parameters.Clear()
                .Parameters.AddWithValue("?", sPatientId.Trim())
                .ExecuteNonQuery()

                objTrxn.Commit()
                objcon.Close()
                bRes = True
            End With
        Catch ex As Exception
            ' objTrxn is still Nothing if the failure came before BeginTransaction, for example
            ' while opening the connection, so rollback runs only once a transaction exists.
            If objTrxn IsNot Nothing Then objTrxn.Rollback()

            objAppSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & _
                                 MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & _
                                 System.Web.HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            bRes = False
        Finally
            objcmd.Dispose()
            objcon.Dispose()
        End Try
        Return bRes
    End Function
#End Region

#Region "Public Function EditAppSettings(   ) As Boolean"
    ''' <summary>
    ''' Writes app-wide settings into three tables in one transaction. Each argument goes to the
    ''' table that holds its setting, not in signature order. Returns False, after rolling back, if
    ''' any update fails.
    ''' </summary>
    Public Function EditAppSettings(ByVal sloginType As String, ByVal sAppointmentType As String, ByVal sOtpMandatory As String, ByVal markArrivalAvailable As String, ByVal appointmentCancelAvailable As String, ByVal onlinePaymentRequired As String, ByVal memberOTPMandatory As String, ByVal appointmentDateLimit As String, ByVal signupmrdmandatory As String) As Boolean
        Dim objTrxn As OleDb.OleDbTransaction = Nothing
        Dim objAppSettings As New AppSettings
        Dim dtResult As DataTable
        Dim objcon As New OleDb.OleDbConnection
        Dim objcmd As New OleDb.OleDbCommand
        dtResult = New DataTable
        Dim bRes As Boolean
        Dim sSql As String = ""
        Try
            With objcmd
                objcon.ConnectionString = objAppSettings.GetConnectionString
                objcon.Open()
                .Connection = objcon

                objTrxn = objcon.BeginTransaction()

                .Transaction = objTrxn

                ' There is no WHERE clause, so every mobappsettings row is overwritten. If(x, "")
                ' binds a Nothing argument as an empty string. Placeholder order: login type, mark
                ' arrival, cancel availability, member OTP, date limit, signup MRD flag.
                sSql = "update mobappsettings set msc_applogintype= ? , MSC_MARKARRIVAL=? , MSC_APPTCANCELAVAILABLE=? , MSC_MEMBEROTPREQ=? , MSN_DATELIMIT=?, MSC_SIGNUPMRDMANDATORY = ?"
                .CommandText = sSql
                .Parameters.Clear()
                .Parameters.AddWithValue("?", If(sloginType, ""))
                .Parameters.AddWithValue("?", If(markArrivalAvailable, ""))
                .Parameters.AddWithValue("?", If(appointmentCancelAvailable, ""))
                .Parameters.AddWithValue("?", If(memberOTPMandatory, ""))
                .Parameters.AddWithValue("?", If(appointmentDateLimit, ""))
                .Parameters.AddWithValue("?", If(signupmrdmandatory, ""))
                .ExecuteNonQuery()

                ' Also unfiltered: the OTP requirement and the payment flag go to every
                ' portalsettings row.
                sSql = "update portalsettings set psc_otpgenerationreq= ? , psc_payment=? "
                .CommandText = sSql
                .Parameters.Clear()
                .Parameters.AddWithValue("?", If(sOtpMandatory, ""))
                .Parameters.AddWithValue("?", If(onlinePaymentRequired, ""))
                .ExecuteNonQuery()

                ' opc_token_chk is the value GetBookingType returns and GetAppTypeForAPI decodes;
                ' for example, 'Y' reads back as "Token Based".
                sSql = "update opparam set opc_token_chk= ? "
                .CommandText = sSql
                .Parameters.Clear()
                .Parameters.AddWithValue("?", If(sAppointmentType, ""))
                .ExecuteNonQuery()

                objTrxn.Commit()
                objcon.Close()
                bRes = True
            End With
        Catch ex As Exception
            If objTrxn IsNot Nothing Then objTrxn.Rollback()

            objAppSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & _
                                 MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & _
                                 System.Web.HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            bRes = False
        Finally
            objcmd.Dispose()
            objcon.Dispose()
        End Try
        Return bRes
    End Function
#End Region

#Region "Public Function GetEmergencyContact(   ) As DataTable"
    ''' <summary>
    ''' Lists emergency contacts whose status is 'Y'. Returns an empty table when none qualify and
    ''' Nothing on error.
    ''' </summary>
    Public Function GetEmergencyContact() As DataTable
        Dim objAppSettings As New AppSettings
        Dim dtResult As DataTable
        Dim objcon As New OleDb.OleDbConnection
        Dim objcmd As New OleDb.OleDbCommand
        dtResult = New DataTable
        Dim loRes As DataTable
        Dim sSql As String = ""
        Try
            With objcmd
                objcon.ConnectionString = objAppSettings.GetConnectionString
                objcon.Open()
                .Connection = objcon

                ' NVL maps a NULL status to 'N', so contacts with no status set are left out
                ' rather than shown.
                sSql = " Select Ecc_desc,Ecc_phoneno,Ecc_imgpath From emergencycontact Where NVL(ecc_status,'N') = 'Y' "
                .CommandText = sSql
                Using objReader As OleDb.OleDbDataReader = .ExecuteReader()
                    dtResult.Load(objReader)
                End Using
                objcon.Close()
                loRes = dtResult
            End With
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & _
                                 MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & _
                                 System.Web.HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            loRes = Nothing
        Finally
            objcmd.Dispose()
            objcon.Dispose()
        End Try
        Return loRes
    End Function
#End Region

#Region "Public Function GetBookingType(   ) As DataTable"
    ''' <summary>
    ''' Returns the raw opc_token_chk column from every opparam row, which is the value
    ''' EditAppSettings writes from its appointment-type argument.
    ''' </summary>
    Public Function GetBookingType() As DataTable
        Dim objAppSettings As New AppSettings
        Dim dtResult As DataTable
        Dim objcon As New OleDb.OleDbConnection
        Dim objcmd As New OleDb.OleDbCommand
        dtResult = New DataTable
        Dim loRes As DataTable
        Dim sSql As String = ""
        Try
            With objcmd
                objcon.ConnectionString = objAppSettings.GetConnectionString
                objcon.Open()
                .Connection = objcon

                sSql = " select opc_token_chk from opparam  "
                .CommandText = sSql
                Using objReader As OleDb.OleDbDataReader = .ExecuteReader()
                    dtResult.Load(objReader)
                End Using
                objcon.Close()
                loRes = dtResult
            End With
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & _
                                 MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & _
                                 System.Web.HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            loRes = Nothing
        Finally
            objcmd.Dispose()
            objcon.Dispose()
        End Try
        Return loRes
    End Function
#End Region

#Region "Public Function GetAppTypeForAPI(   ) As DataTable"
    ''' <summary>
    ''' Reports the appointment type as readable text for the head-office code stored in the
    ''' session, reading the VW_OPPARAM view rather than the opparam table.
    ''' </summary>
    Public Function GetAppTypeForAPI() As DataTable
        Dim objAppSettings As New AppSettings
        Dim dtResult As DataTable
        Dim objcon As New OleDb.OleDbConnection
        Dim objcmd As New OleDb.OleDbCommand
        dtResult = New DataTable
        Dim loRes As DataTable
        Dim sSql As String = ""
        Try
            With objcmd
                objcon.ConnectionString = objAppSettings.GetConnectionString
                objcon.Open()
                .Connection = objcon

                ' DECODE maps 'Y' to "Token Based" and 'T' to "Time Based"; any other value, or
                ' NULL, gives a NULL AppType. sSql starts empty, so &= simply sets the first half
                ' of the statement.
                sSql &= "SELECT DECODE(OPC_TOKEN_CHK,'Y','Token Based','T','Time Based') AppType "
                sSql = sSql & "FROM VW_OPPARAM where MH_CODE=?"
                .CommandText = sSql
                ' The filter value comes from the session's "HoCode". When the session has none,
                ' the concatenation sends an empty string.
                .Parameters.AddWithValue("?", CStr("" & System.Web.HttpContext.Current.Session("HoCode")))
                Using objReader As OleDb.OleDbDataReader = .ExecuteReader()
                    dtResult.Load(objReader)
                End Using
                objcon.Close()
                loRes = dtResult
            End With
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & _
                                 MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & _
                                 System.Web.HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            loRes = Nothing
        Finally
            objcmd.Dispose()
            objcon.Dispose()
        End Try
        Return loRes
    End Function
#End Region

#Region "Public Function CheckPatientExists(   ) As Boolean"
    ''' <summary>
    ''' Returns True when at least one PATIENT row has this number. It returns False both when none
    ''' does and when the query fails, so callers cannot tell those apart. A Nothing MrdNumber makes
    ''' Trim throw, which also gives False.
    ''' </summary>
    Public Function CheckPatientExists(ByVal MrdNumber As String) As Boolean
        Dim objAppSettings As New AppSettings
        Dim dtResult As DataTable
        Dim objcon As New OleDb.OleDbConnection
        Dim objcmd As New OleDb.OleDbCommand
        dtResult = New DataTable
        Dim bRes As Boolean
        Dim sSql As String = ""
        Try
            With objcmd
                objcon.ConnectionString = objAppSettings.GetConnectionString
                objcon.Open()
                .Connection = objcon

                sSql = sSql & "SELECT COUNT(*) FROM PATIENT WHERE PT_NO=? "
                .CommandText = sSql
                .Parameters.AddWithValue("?", MrdNumber.Trim())
                Dim nResult As Object = .ExecuteScalar
                objcon.Close()
                ' ExecuteScalar returns the count as an Object, and late binding compares it
                ' numerically; for example, a count of 2 gives True.
                If nResult = 0 Then
                    bRes = False
                Else
                    bRes = True
                End If
            End With
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & _
                                 MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & _
                                 System.Web.HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            bRes = False
        Finally
            objcmd.Dispose()
            objcon.Dispose()
        End Try
        Return bRes
    End Function
#End Region

#Region "Public Function RegisterUserFromAPI(   ) As Object"
    ''' <summary>
    ''' Creates a portal user unless the email is already registered. The return type varies: the
    ''' filled PortalUserDto on success, the string "Email Id already Exists." for a duplicate, and
    ''' Nothing on error, so callers must check the type before use.
    ''' </summary>
    Public Function RegisterUserFromAPI(ByVal _portalUserDto As PortalUserDto) As Object
        Dim objAppSettings As New AppSettings
        Dim objcon As New OleDb.OleDbConnection
        Dim objcmd As New OleDb.OleDbCommand
        Dim nPunSlNo As Long, loRes As Object
        Dim objTrxn As OleDb.OleDbTransaction = Nothing, sSql As String = ""
        Dim objClassDbFunctions As New ClassDbFunctions, sNewActivationId As String = ""
        Try
            With objcmd
                objcon.ConnectionString = objAppSettings.GetConnectionString
                objcon.Open()
                .Connection = objcon

                objTrxn = objcon.BeginTransaction()

                .Transaction = objTrxn

                ' The exclusive lock lasts until commit or rollback, so two registrations cannot
                ' both pass the email check or both read the same MAX(PUN_SLNO).
                sSql = "LOCK TABLE PORTALUSER IN EXCLUSIVE MODE"
                .CommandText = sSql
                .ExecuteNonQuery()

                sSql = "SELECT COUNT(*) FROM PORTALUSER WHERE PUC_EMAIL=?"
                .CommandText = sSql
                .Parameters.Clear()
                ' A Nothing email is searched for as an empty string.
                .Parameters.AddWithValue("?", If(_portalUserDto.EMail, ""))
                Dim nResult As Object = .ExecuteScalar

                If nResult = 0 Then
                    ' The new key is one more than the current maximum, or 1 when the table is
                    ' empty. For example, if the highest PUN_SLNO is 41, the new user gets 42.
                    sSql = " SELECT NVL(MAX(PUN_SLNO),0)+1 PUN_SLNO FROM PORTALUSER "
                    .CommandText = sSql
                    .Parameters.Clear()
                    nPunSlNo = .ExecuteScalar

                    ' The activation id is the new serial number and a timestamp joined by "|",
                    ' such as 42 followed by the current time, encrypted with the same fixed key
                    ' used for the password below.
                    sNewActivationId = objClassDbFunctions.GetEncriptData(nPunSlNo & "|" & objClassDbFunctions.GetDateString(Date.Now, "ddMMyyyyhhmmss"), "Mediware")

                    sSql = " INSERT INTO PORTALUSER (PUN_SLNO, PUC_NAME, PUC_PASSWORD, PUC_DISPLAYNAME, PUC_MOBILE, PUC_EMAIL, "
                    sSql = sSql & " PUN_ACTIVE, PUD_REGDATE, PUC_REGMODE, PUC_CREATEDBY, PUN_BALANCE,PUC_ACTIVATIONID,PUC_PTNO) "
                    ' nPunSlNo is a Long read from the query above, so it is written into the SQL
                    ' text as a number while the other values stay positional parameters. The
                    ' literals mark the account active (1), stamp SYSDATE, set mode 'W', record no
                    ' creator and set a zero balance.
                    sSql = sSql & " VALUES(" & nPunSlNo & ",?,?,"
                    sSql = sSql & "?,?,?, "
                    sSql = sSql & " 1,SYSDATE,'W',NULL,0,?,?) "

                    .CommandText = sSql
                    .Parameters.Clear()
                    ' Placeholder order: name, encrypted password, display name, mobile, email,
                    ' activation id, patient number. The user name is stored upper-cased and
                    ' trimmed, and the password is upper-cased before encryption, so any later
                    ' comparison must upper-case the entered password the same way. A Nothing
                    ' UserName, Password or DisplayName throws here and the transaction rolls
                    ' back.
                    .Parameters.AddWithValue("?", _portalUserDto.UserName.ToUpper.Trim())
                    .Parameters.AddWithValue("?", objClassDbFunctions.GetEncriptData(_portalUserDto.Password.ToUpper, "Mediware"))
                    .Parameters.AddWithValue("?", _portalUserDto.DisplayName.Trim())
                    .Parameters.AddWithValue("?", _portalUserDto.Mobile)
                    .Parameters.AddWithValue("?", _portalUserDto.EMail)
                    .Parameters.AddWithValue("?", If(sNewActivationId, ""))
                    .Parameters.AddWithValue("?", If(_portalUserDto.PatientNo, ""))
                    .ExecuteNonQuery()

                    objTrxn.Commit()
                    objcon.Close()
                    ' The new id and activation id are written back into the caller's own DTO, and
                    ' that same object is returned.
                    _portalUserDto.PunCode = nPunSlNo
                    _portalUserDto.ActivationId = sNewActivationId
                    loRes = _portalUserDto
                Else
                    ' Committing on the duplicate path ends the transaction and so releases the
                    ' table lock, even though nothing was written.
                    objTrxn.Commit()
                    objcon.Close()
                    loRes = "Email Id already Exists."
                End If
            End With
        Catch ex As Exception
            ' Rolling back also releases the exclusive lock on PORTALUSER.
            If objTrxn IsNot Nothing Then objTrxn.Rollback()

            objAppSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & _
                                 MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & _
                                 System.Web.HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            loRes = Nothing
        Finally
            objcmd.Dispose()
            objcon.Dispose()
        End Try
        Return loRes
    End Function
#End Region

End Class
