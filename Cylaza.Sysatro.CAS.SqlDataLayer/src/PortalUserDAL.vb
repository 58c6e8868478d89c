' Reads and writes portal user accounts, and checks patient details against hospital records, with
' each method opening its own OLE DB connection from AppSettings and disposing it in Finally.
' RegisterUser stores a new account as inactive, with an encrypted password and an activation id
' made by encrypting the new serial number, "|" and a timestamp. ActivateUser decrypts that id,
' takes the number before "|" and sets the account active, which is what ValidateUser requires
' before it compares passwords. Both pairs must use the same encryption key and the same
' upper-casing of the password. The catch blocks and RegisterUser read HttpContext.Current, so
' these methods expect to run inside an ASP.NET request.
Imports Cylaza.Sysatro.CAS.Core
Imports System.Data.OleDb
Imports System.Web
Imports System.Reflection.MethodBase

Partial Public Class PortalUserDAL

    ''' <summary>
    ''' With no return type declared, this returns the ExecuteScalar Object: the count of matching
    ''' rows whose status is 'Y', or Nothing after a logged error. The user name is matched
    ''' case-insensitively by upper-casing both sides. The API name must match exactly after the
    ''' input is trimmed.
    ''' </summary>
    Public Function CheckAPIStatus(ByVal UserName As String, ByVal APIName As String)
        Dim _CASDal As New AppSettings
        Dim dt As DataTable
        Dim con As New OleDbConnection
        Dim cmd As New OleDbCommand
        Dim sqlscalar As New Object
        Dim sql As String = ""
        dt = New DataTable
        Try

            con.ConnectionString = _CASDal.GetConnectionString
            con.Open()
            cmd.Connection = con
            sql = " SELECT COUNT(*) FROM APIUSERMAPPING WHERE UPPER(AUC_USERNAME)=? AND AUC_APIName=? and AUC_Status = 'Y'"
            cmd.CommandText = sql
            ' OLE DB binds ? placeholders by position, so the user name must be added before the
            ' API name.
            cmd.Parameters.AddWithValue("?", UserName.Trim.ToUpper)
            cmd.Parameters.AddWithValue("?", APIName.Trim)
            sqlscalar = cmd.ExecuteScalar
            Return sqlscalar
        Catch ex As Exception

            _CASDal.SaveTextToFile("Method : " & GetCurrentMethod().DeclaringType.Name & " : " & GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            con.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Throws with a readable message for empty input, an unknown or inactive login, or a wrong
    ''' password. A Nothing UserName or Password fails with NullReferenceException before those
    ''' checks run.
    ''' </summary>
    Public Function ValidateUser(ByVal UserName As String, ByVal Password As String) As PortalUserDto
        Dim _CASDal As New AppSettings
        Dim con As New OleDbConnection
        Dim cmd As New OleDbCommand
        Dim puser As New PortalUserDto
        Dim dalClass As New ClassDbFunctions
        Dim sql As String = ""
        Dim dr As OleDbDataReader
        Try
            If UserName.Trim.Length = 0 Then Throw New Exception("Enter User Name / Mobile Number")
            If Password.Trim.Length = 0 Then Throw New Exception("Enter Password")

            con.ConnectionString = _CASDal.GetConnectionString
            con.Open()
            cmd.Connection = con
            sql = "SELECT PUN_SLNO, PUC_NAME, PUC_PASSWORD, PUC_DISPLAYNAME, PUC_MOBILE, PUC_EMAIL, PUN_ACTIVE, PUD_REGDATE, PUC_REGMODE, PUC_CREATEDBY,"
            ' The login matches either the trimmed, upper-cased account name or the trimmed mobile
            ' number. Doubling quotes keeps O'NEIL inside the literal as O''NEIL. Accounts not yet
            ' activated (PUN_ACTIVE other than 1) return no rows, so they get the invalid-user
            ' message.
            sql += "  PUN_BALANCE,PUC_PTNO from PORTALUSER where (TRIM(upper(PUC_NAME))='" + UserName.Trim.ToUpper.Replace("'", "''") + "' or TRIM(PUC_MOBILE)='" + UserName.Trim.Replace("'", "''") + "') and PUN_ACTIVE=1"
            cmd.CommandText = sql

            dr = cmd.ExecuteReader()
            Using (dr)
                If dr.HasRows Then
                    ' If several active rows match, for example one account's name equals
                    ' another's mobile, each row overwrites puser and must pass the password
                    ' check. The object returned holds the last row.
                    While dr.Read()
                        puser.PunCode = dr.GetValue(0)
                        puser.UserName = dr.GetString(1).Trim
                        puser.Password = dr.GetString(2)
                        If Not IsDBNull(dr.GetValue(3)) Then puser.DisplayName = dr.GetValue(3).ToString.Trim Else puser.DisplayName = ""
                        If Not IsDBNull(dr.GetValue(4)) Then puser.Mobile = dr.GetValue(4).ToString.Trim Else puser.Mobile = ""
                        If Not IsDBNull(dr.GetValue(5)) Then puser.EMail = dr.GetValue(5).ToString.Trim Else puser.EMail = ""
                        If Not IsDBNull(dr.GetValue(10)) Then puser.Balance = dr.GetValue(10).ToString.Trim Else puser.Balance = 0
                        ' A null counts as 1, but the query already keeps only PUN_ACTIVE=1 rows,
                        ' so Active is True for every user returned here.
                        puser.Active = If(dr.IsDBNull(6), 1, dr.GetValue(6)) = 1
                        If Not IsDBNull(dr.GetValue(11)) Then puser.PatientNo = dr.GetValue(11) Else puser.PatientNo = ""
                        ' The input is upper-cased before encryption, as RegisterUser does when
                        ' storing it, so "abc" and "ABC" are the same password.
                        If puser.Password.Trim <> dalClass.GetEncriptData(Password.ToUpper, "Sysatro") Then Throw New Exception("Invalid Password")
                    End While
                Else
                    _CASDal.SaveTextToFile("Failed ValidateUser on PortalUser:Invalid User", Nothing, "", "")
                    Throw New Exception("Invalid User Name / Mobile Number")
                End If
            End Using

            con.Close()
            Return puser
        Catch ex As Exception
            _CASDal.SaveTextToFile("Method : " & GetCurrentMethod().DeclaringType.Name & " : " & GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Unlike the other methods here, validation failures are rethrown after logging so the
            ' caller can show the message.
            Throw
        Finally
            cmd.Dispose()
            con.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns the same dto with PunCode and ActivationId filled on success, the string "Email Id
    ''' already Exists." for a duplicate email, or Nothing after a logged error. Callers must check
    ''' which of the three they got.
    ''' </summary>
    Public Function RegisterUser(ByVal _portalUserDto As PortalUserDto)
        Dim _CASDal As New AppSettings
        Dim con As New OleDbConnection
        Dim cmd As New OleDbCommand
        Dim PunCode As Long
        Dim objCount As New Object
        Dim sql As String = ""
        Dim dalClass As New ClassDbFunctions
        Dim trans As OleDbTransaction
        Dim encriptText As String = ""

        Try
            con.ConnectionString = _CASDal.GetConnectionString
            con.Open()
            cmd.Connection = con
            trans = con.BeginTransaction()
            cmd.Transaction = trans
            ' The exclusive lock lasts until commit or rollback. Two registrations therefore
            ' cannot both pass the email check or read the same MAX serial.
            cmd.CommandText = "LOCK TABLE PORTALUSER IN EXCLUSIVE MODE"
            cmd.ExecuteNonQuery()
            sql = "SELECT COUNT(*) FROM PORTALUSER WHERE PUC_EMAIL=?"
            cmd.CommandText = sql
            ' A Nothing email is bound as an empty string.
            cmd.Parameters.AddWithValue("?", If(_portalUserDto.EMail, ""))
            objCount = cmd.ExecuteScalar()
            ' Cleared so that the MAX query runs with no parameters and the insert's two ? marks
            ' bind to the right values.
            cmd.Parameters.Clear()
            If objCount = 0 Then
                ' NVL makes the first serial 1 on an empty table. Otherwise, with a maximum of 41,
                ' the new serial is 42.
                sql = " SELECT NVL(MAX(PUN_SLNO),0)+1 PUN_SLNO FROM PORTALUSER "
                cmd.CommandText = sql
                PunCode = cmd.ExecuteScalar()
                ' The plain text is the serial, "|", then the time from GetDateString, for example
                ' 42|… ActivateUser relies on this layout to recover 42.
                encriptText = dalClass.GetEncriptData(PunCode & "|" & dalClass.GetDateString(System.DateTime.Now, "ddMMyyyyhhmmss"), "Sysatro")

                sql = " INSERT INTO PORTALUSER (PUN_SLNO, PUC_NAME, PUC_PASSWORD, PUC_DISPLAYNAME, PUC_MOBILE, PUC_EMAIL, "
                sql += " PUN_ACTIVE, PUD_REGDATE, PUC_REGMODE, PUC_CREATEDBY, PUN_BALANCE,PUC_ACTIVATIONID,PUC_PTNO,PUC_CIVILCARDNO) "

                sql += " VALUES(" & PunCode & ",'" & _portalUserDto.UserName.ToUpper.Replace("'", "''").Trim & "','" & dalClass.GetEncriptData(_portalUserDto.Password.ToUpper(), "Sysatro") & "',"
                sql += "'" & _portalUserDto.DisplayName.Replace("'", "''").Trim & "','" & _portalUserDto.Mobile.Replace("'", "''") & "','" & _portalUserDto.EMail.Replace("'", "''") & "', "
                ' The account starts inactive (0) with a balance of 0 and registration mode 'W'.
                ' Only ActivateUser later sets PUN_ACTIVE to 1.
                sql += " 0,SYSDATE,'W',NULL,0,'" & encriptText & "',?,?) "

                cmd.CommandText = sql
                ' These bind by position to the last two ? marks: patient number, then civil card
                ' number.
                cmd.Parameters.AddWithValue("?", If(_portalUserDto.PatientNo, ""))
                cmd.Parameters.AddWithValue("?", If(_portalUserDto.civilcardno, ""))
                cmd.ExecuteNonQuery()
                cmd.Parameters.Clear()
                ' For an existing patient, the patient number is also linked to the new account.
                ' The creator is the session's PortalUser value, or "" when it is absent.
                If Not _portalUserDto.IsNewPatient Then
                    sql = " INSERT INTO PORTALPATIENTS (PUN_SLNO, PT_NO, PPN_ACTIVE, PPN_ADDDATE, PPC_REGMODE, PPC_CREATEDBY,PPN_MEMBERSLNO) "
                    sql += "VALUES (" & PunCode & ",?,1,SYSDATE,'W',?,1) "
                    cmd.CommandText = sql
                    cmd.Parameters.AddWithValue("?", If(_portalUserDto.PatientNo, ""))
                    cmd.Parameters.AddWithValue("?", If(System.Web.HttpContext.Current.Session("PortalUser"), ""))
                    cmd.ExecuteNonQuery()
                End If
                ' Both inserts are committed together, so the account and its patient link are
                ' written as one unit.
                trans.Commit()
                con.Close()
                _portalUserDto.PunCode = PunCode
                _portalUserDto.ActivationId = encriptText
                Return _portalUserDto
            Else
                ' Nothing was written on this path. The commit ends the transaction and so
                ' releases the table lock.
                trans.Commit()
                con.Close()
                Return "Email Id already Exists."
            End If
        Catch ex As Exception
            ' trans is still Nothing if the failure came before BeginTransaction, for example
            ' while opening the connection.
            If trans IsNot Nothing Then trans.Rollback()
            _CASDal.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            con.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Sets PUN_ACTIVATIONSEND to 1 for one serial. A serial that matches no row still returns
    ''' True. Only an exception gives False.
    ''' </summary>
    Public Function MarkAsSendActivation(ByVal PunCode As Long) As Boolean
        Dim _CASDal As New AppSettings
        Dim con As New OleDbConnection
        Dim cmd As New OleDbCommand
        Dim trans As OleDbTransaction
        Dim sql As String = ""
        Try
            con.ConnectionString = _CASDal.GetConnectionString
            con.Open()
            cmd.Connection = con
            trans = con.BeginTransaction()
            cmd.Transaction = trans
            sql = "Update PORTALUSER set PUN_ACTIVATIONSEND=1 where PUN_SLNO=" & PunCode
            cmd.CommandText = sql
            cmd.ExecuteNonQuery()
            trans.Commit()
            con.Close()
            Return True
        Catch ex As Exception
            If trans IsNot Nothing Then trans.Rollback()
            _CASDal.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            cmd.Dispose()
            con.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns True even when the decoded serial matches no account. Any exception, including one
    ''' raised during decryption, is logged and gives False.
    ''' </summary>
    Public Function ActivateUser(ByVal ActivationId As String) As Boolean
        Dim _CASDal As New AppSettings
        Dim con As New OleDbConnection
        Dim cmd As New OleDbCommand
        Dim trans As OleDbTransaction
        Dim sql As String = ""
        Dim punCode As Long = 0
        Dim dalClass As New ClassDbFunctions
        Dim encriptText As String = ""
        Try
            con.ConnectionString = _CASDal.GetConnectionString
            con.Open()
            cmd.Connection = con
            trans = con.BeginTransaction()
            cmd.Transaction = trans
            encriptText = dalClass.GetDecriptData(ActivationId, "Sysatro")
            ' The test is > 0, not >= 0, so a "|" in the first position is rejected as invalid.
            If encriptText.IndexOf("|") > 0 Then
                ' Val reads the leading digits, so "42|…" gives 42. A part with no leading number
                ' gives 0.
                punCode = Val(encriptText.Split("|"c)(0))
                sql = "Update PORTALUSER set PUN_ACTIVE=1 where PUN_SLNO=" & punCode
                cmd.CommandText = sql
                cmd.ExecuteNonQuery()
            Else
                Throw New Exception("Invalid Activation Id")
            End If
            trans.Commit()
            con.Close()
            Return True
        Catch ex As Exception
            If trans IsNot Nothing Then trans.Rollback()
            _CASDal.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            cmd.Dispose()
            con.Dispose()

        End Try
    End Function

    ''' <summary>
    ''' Checks the mobile number when one is given, otherwise the date of birth when one is given.
    ''' With neither, the patient is returned unchecked. When both are given, only the mobile number
    ''' is checked.
    ''' </summary>
    Public Function ValidatePatient(ByVal PatientNo As String, Optional ByVal MobileNo As String = "", Optional ByVal DateofBirth As Date = Nothing) As DataTable
        Dim _CASDal As New AppSettings
        Try
            Dim patientDto As New PatientDto
            Dim dtPatientInfo As New DataTable
            Dim logmessage As String = ""
            Dim patDal As New PatientDAL
            Dim dalClass As New ClassDbFunctions
            dtPatientInfo = patDal.GetPatientById(PatientNo, "", "", "", "")
            ' Each failure removes the other field from this text. A mobile failure drops "or Date
            ' of Birth" and a date failure drops "Mobile Number or", so the message names only the
            ' field that failed.
            logmessage = "Unable to find the Patient in Hospital with the given details. Please check whether you have updated the Mobile Number or Date of Birth in Hospital."
            If dtPatientInfo.Rows.Count > 0 Then
                If MobileNo <> "" Then
                    If IsDBNull(dtPatientInfo.Rows(0)("PTC_MOBILE")) Then
                        logmessage = logmessage.Replace("or Date of Birth", " ")
                        Throw New Exception(logmessage)
                    End If
                    Dim oCriteria As New Criteria
                    Dim hospDal As New HospitalDAL
                    ' GetHospital is called with an empty Criteria and its first result is used.
                    ' If it returns no hospital, oHospital is Nothing and the next line throws.
                    Dim oHospital As HospitalDto = hospDal.GetHospital(oCriteria).ElementAtOrDefault(0)
                    Dim pUserDAL As New PortalUserDAL
                    Dim dtPortalSettings As DataTable
                    dtPortalSettings = pUserDAL.GetPortalSettings(oHospital.HospitalCode)
                    Dim dRows As DataRow()
                    dRows = dtPortalSettings.Select("[MH_CODE]='" & oHospital.HospitalCode & "'")
                    Dim validateMobile As String = ""
                    Dim MobileDigits As Integer = 0
                    Dim DefCountrycode As String = ""
                    ' Without a matching settings row, validateMobile stays "" and MobileDigits
                    ' stays 0. That sends the check to the strict branch, which then always fails.
                    If Not IsNothing(dRows) AndAlso dRows.Count > 0 Then
                        validateMobile = dRows(0)("PSC_ENABLEMOBILEVALIDATION")
                        MobileDigits = dRows(0)("PSN_VALIDMOBILEDIGITS")
                        DefCountrycode = dRows(0)("PSC_DEFCOUNTRYCODE")
                    End If

                    If validateMobile = "N" Then
                        ' Loose check: spaces are removed and the input may appear anywhere in the
                        ' stored number. Input "43210" passes against "98 765 43210". An input of
                        ' only spaces becomes "", and IndexOf("") is 0, so it passes.
                        If dtPatientInfo.Rows(0)("PTC_MOBILE").ToString().Replace(" ", "").IndexOf(MobileNo.Replace(" ", "")) < 0 Then
                            logmessage = logmessage.Replace("or Date of Birth", " ")
                            Throw New Exception(logmessage)
                        End If
                    Else
                        Dim DBMobile As String
                        Dim InputMobile As String
                        DBMobile = dtPatientInfo.Rows(0)("PTC_MOBILE").ToString().Trim
                        ' Strict check: only the last MobileDigits characters of the trimmed input
                        ' are compared. With 8 digits, "+96 12345678" gives "12345678", which must
                        ' occur in the stored mobile. Shorter input fails, and with 0 digits Right
                        ' returns "", which always fails.
                        InputMobile = Right(MobileNo.ToString().Trim, MobileDigits)
                        If InputMobile = "" OrElse InputMobile.Length < MobileDigits OrElse Not DBMobile.Contains(InputMobile) Then
                            logmessage = logmessage.Replace("or Date of Birth", " ")
                            Throw New Exception(logmessage)
                        End If
                    End If
                ElseIf DateofBirth <> Nothing Then
                    If IsDBNull(dtPatientInfo.Rows(0)("PTD_DOB")) Then
                        logmessage = logmessage.Replace("Mobile Number or", " ")
                        Throw New Exception(logmessage)
                    End If
                    ' Comparing dd/MM/yyyy strings ignores the time part, so only the calendar day
                    ' must match.
                    If dalClass.GetDateString(dtPatientInfo.Rows(0)("PTD_DOB"), "dd/MM/yyyy") <> dalClass.GetDateString(DateofBirth, "dd/MM/yyyy") Then
                        logmessage = logmessage.Replace("Mobile Number or", " ")
                        Throw New Exception(logmessage)
                    End If
                End If
                Return dtPatientInfo
            Else
                Throw New Exception(logmessage)
            End If

        Catch ex As Exception
            ' The log records the inputs, not the exception, and the exception is then passed to
            ' the caller.
            _CASDal.SaveTextToFile("PortalUser ValidatePatient, Validation Failed : PatientNo[" + PatientNo + "], Mobile[" + MobileNo + "],DateOfBirth[" & DateofBirth & "]", Nothing, "", "")
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Applies the same lookup, mobile rules and date-of-birth rules as ValidatePatient, with the
    ''' same messages and log text. It does not read the default country code setting.
    ''' </summary>
    Public Function ValidatePatientForApi(ByVal PatientNo As String, Optional ByVal MobileNo As String = "", Optional ByVal DateofBirth As Date = Nothing) As DataTable
        Dim _CASDal As New AppSettings
        Try
            Dim patientDto As New PatientDto
            Dim dtPatientInfo As New DataTable
            Dim logmessage As String = ""
            Dim patDal As New PatientDAL
            Dim dalClass As New ClassDbFunctions
            dtPatientInfo = patDal.GetPatientById(PatientNo, "", "", "", "")
            logmessage = "Unable to find the Patient in Hospital with the given details. Please check whether you have updated the Mobile Number or Date of Birth in Hospital."
            If dtPatientInfo.Rows.Count > 0 Then
                If MobileNo <> "" Then
                    If IsDBNull(dtPatientInfo.Rows(0)("PTC_MOBILE")) Then
                        logmessage = logmessage.Replace("or Date of Birth", " ")
                        Throw New Exception(logmessage)
                    End If
                    Dim oCriteria As New Criteria
                    Dim hospDal As New HospitalDAL
                    Dim oHospital As HospitalDto = hospDal.GetHospital(oCriteria).ElementAtOrDefault(0)
                    Dim pUserDAL As New PortalUserDAL
                    Dim dtPortalSettings As DataTable
                    dtPortalSettings = pUserDAL.GetPortalSettings(oHospital.HospitalCode)
                    Dim dRows As DataRow()
                    dRows = dtPortalSettings.Select("[MH_CODE]='" & oHospital.HospitalCode & "'")
                    Dim validateMobile As String = ""
                    Dim MobileDigits As Integer = 0
                    If Not IsNothing(dRows) AndAlso dRows.Count > 0 Then
                        validateMobile = dRows(0)("PSC_ENABLEMOBILEVALIDATION")
                        MobileDigits = dRows(0)("PSN_VALIDMOBILEDIGITS")
                    End If

                    If validateMobile = "N" Then
                        If dtPatientInfo.Rows(0)("PTC_MOBILE").ToString().Replace(" ", "").IndexOf(MobileNo.Replace(" ", "")) < 0 Then
                            logmessage = logmessage.Replace("or Date of Birth", " ")
                            Throw New Exception(logmessage)
                        End If
                    Else
                        Dim DBMobile As String
                        Dim InputMobile As String
                        DBMobile = dtPatientInfo.Rows(0)("PTC_MOBILE").ToString().Trim
                        InputMobile = Right(MobileNo.ToString().Trim, MobileDigits)
                        If InputMobile = "" OrElse InputMobile.Length < MobileDigits OrElse Not DBMobile.Contains(InputMobile) Then
                            logmessage = logmessage.Replace("or Date of Birth", " ")
                            Throw New Exception(logmessage)
                        End If
                    End If
                ElseIf DateofBirth <> Nothing Then
                    If IsDBNull(dtPatientInfo.Rows(0)("PTD_DOB")) Then
                        logmessage = logmessage.Replace("Mobile Number or", " ")
                        Throw New Exception(logmessage)
                    End If
                    If dalClass.GetDateString(dtPatientInfo.Rows(0)("PTD_DOB"), "dd/MM/yyyy") <> dalClass.GetDateString(DateofBirth, "dd/MM/yyyy") Then
                        logmessage = logmessage.Replace("Mobile Number or", " ")
                        Throw New Exception(logmessage)
                    End If
                End If
                Return dtPatientInfo
            Else
                Throw New Exception(logmessage)
            End If

        Catch ex As Exception
            _CASDal.SaveTextToFile("PortalUser ValidatePatient, Validation Failed : PatientNo[" + PatientNo + "], Mobile[" + MobileNo + "],DateOfBirth[" & DateofBirth & "]", Nothing, "", "")
            Throw ex
        End Try
    End Function
End Class
