' Read-only lookups for portal user accounts, their linked patient records, default hospitals,
' recently booked doctors and OTP-related settings. Each public method works alone and shares no
' state with the others. It builds its own OleDb connection from the AppSettings connection string
' and runs one parameterised query, or two in the account-existence check. It loads the reader
' into a new DataTable and closes the connection in both the success path and the Finally block.
' On any exception it logs through AppSettings.SaveTextToFile and returns Nothing. Some methods
' also return Nothing when no rows match while others return an empty table, so callers must
' handle both outcomes.
Imports System.Data.OleDb
Imports Cylaza.Sysatro.CAS.CoreComponent
Imports System.Web

Partial Public Class PortalUserDAL
    ''' <summary>
    ''' Looks up the serial number of the portal user whose login name matches. The result is an
    ''' empty table when no user matches, and Nothing only when the query fails.
    ''' </summary>
    Public Function SelectToken(ByVal username As String) As DataTable
        Dim objAppSettings As New AppSettings
        Dim obConnection As New OleDbConnection
        Dim obCommand As New OleDbCommand(), dr As OleDbDataReader
        Dim dtb As New DataTable()
        Dim strSQL As String = ""
        Try
            obConnection.ConnectionString = objAppSettings.GetConnectionString
            obConnection.Open()
            obCommand.Connection = obConnection
            strSQL &= "SELECT PUN_SLNO FROM PORTALUSER  WHERE PUC_NAME = ?"
            ' The input is upper-cased and trimmed but the column is compared as stored, so only
            ' names saved in upper case can match. For example, " john " becomes "JOHN" and will
            ' not match a stored "John". OleDb binds "?" markers by position, so the parameter
            ' name is informational only.
            obCommand.Parameters.AddWithValue("@PUC_NAME", username.ToUpper.Trim)

            obCommand.CommandText = strSQL
            dr = obCommand.ExecuteReader
            ' The Using block disposes the reader once the table is filled, which frees the
            ' connection for the Close that follows.
            Using dr
                dtb.Load(dr)
            End Using
            obConnection.Close()
            Return dtb
        Catch ex As Exception
            ' The log text combines the declaring type, the method name, the exception message and
            ' the raw URL of the current web request, and the exception itself is passed along.
            ' The method then returns Nothing, which callers must tell apart from an empty table.
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            ' Close on an already-closed OleDbConnection is allowed, so this second close after
            ' the success path is harmless and still releases the connection when an exception
            ' skipped the earlier Close.
            obConnection.Close()
        End Try
    End Function

    ''' <summary>
    ''' Returns up to ten distinct doctor and hospital combinations taken from the most recent
    ''' booking blocks. It filters by patient number when one is given and by portal user serial
    ''' otherwise, and the result is sorted by doctor name.
    ''' </summary>
    Public Function RecentDoctorListAPI(ByVal nUserId As String, ByVal sPatientId As String) As DataTable
        Dim objAppSettings As New AppSettings
        Dim obConnection As New OleDbConnection
        Dim obCommand As New OleDbCommand(), dr As OleDbDataReader
        Dim dtb As New DataTable()
        Dim strSQL As String = ""
        Try
            obConnection.ConnectionString = objAppSettings.GetConnectionString
            obConnection.Open()
            obCommand.Connection = obConnection

            ' The outer SELECT DISTINCT removes repeated doctor and hospital rows that come from
            ' several bookings. Because Oracle applies ROWNUM before DISTINCT, fewer than ten rows
            ' can come back.
            strSQL &= "SELECT distinct do_code, doc_name,SAC_DESC, DOC_ALIAS ,doc_qual,DOC_PROFILE,DOC_IMAGEPATH,dp_code,SPC_DESC,mh_code, hospitalname,hospitaladdress,imagepath,don_avgreview,don_reviewtotcount"
            strSQL &= " FROM "
            strSQL &= "  ( SELECT advbookblck.PTD_DATE , advbookblck.do_code, "
            strSQL &= "    doc_name, "
            strSQL &= "    doctor.DOC_ALIAS, "
            strSQL &= "    doctor.doc_qual, "
            strSQL &= "    doctor.DOC_PROFILE, "
            strSQL &= "    doctor.DOC_IMAGEPATH, "
            strSQL &= "    speciality.dp_code, "
            strSQL &= "    speciality.SPC_DESC, "
            strSQL &= "    doctor_multi.mh_code,mh.mhc_desc hospitalname,mh.mhc_add1 hospitaladdress,mh.MHC_IMAGEPATH imagepath,don_avgreview,don_reviewtotcount, "
            strSQL &= "    Initcap(SALUTATION.SAC_DESC)SAC_DESC  ,doctor.sa_code   "
            strSQL &= "  FROM advbookblck, "
            strSQL &= "    doctor, "
            strSQL &= "    doctor_multi, "
            strSQL &= "    speciality,multihospital mh,SALUTATION "
            strSQL &= "  WHERE advbookblck.do_code = doctor.do_code "
            strSQL &= "  AND doctor.do_code        = doctor_multi.do_code "
            strSQL &= "  And doctor.sa_code        = salutation.sa_code "
            strSQL &= "  AND doctor.sp_code        = speciality.sp_code "
            ' The booking block must match both the doctor's hospital link and the hospital
            ' itself. A doctor therefore appears only for hospitals where that doctor has a
            ' doctor_multi record.
            strSQL &= "  AND advbookblck.mh_code   = doctor_multi.mh_code AND doctor_multi.mh_code   = mh.mh_code "

            ' In Visual Basic, a Nothing string compares equal to "". A Nothing or empty patient
            ' id therefore falls through to the user-serial filter. In that case nUserId must not
            ' be Nothing, or Trim throws and the method returns Nothing.
            If sPatientId <> "" Then
                strSQL &= "  AND ADVBOOKBLCK.PT_NO  = ?"
                obCommand.Parameters.AddWithValue("@PT_NO", sPatientId.Trim)
            Else
                strSQL &= "  AND ADVBOOKBLCK.PUN_SLNO  = ?"
                obCommand.Parameters.AddWithValue("@PUN_SLNO", nUserId.Trim)
            End If


            ' Only doctors with doc_status 'Y' and enabled for the web app at that hospital are
            ' kept. Bookings with disabled doctors still consume none of the ten slots, because
            ' they are filtered out before ROWNUM is applied.
            strSQL &= " AND  doctor.doc_status   = 'Y' "
            strSQL &= " AND  doctor_multi.doc_enablewebapp ='Y' "
            ' The inner ORDER BY runs before the outer ROWNUM filter, so the ten newest booking
            ' rows are the ones kept. For example, if the ten newest bookings involve only three
            ' doctors at one hospital each, the result has three rows.
            strSQL &= "  ORDER BY  advbookblck.PTD_DATE DESC "
            strSQL &= "  ) "
            strSQL &= "WHERE rownum <= 10 "

            ' The final sort is alphabetical by doctor name and does not follow booking recency.
            strSQL &= "ORDER BY doc_name asc"

            obCommand.CommandText = strSQL
            dr = obCommand.ExecuteReader
            Using dr
                dtb.Load(dr)
            End Using
            obConnection.Close()
            Return dtb
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            obConnection.Close()
        End Try
    End Function

    ''' <summary>
    ''' Reads the default hospital code stored on the portal user record. It gives an empty table
    ''' for an unknown serial and a row with a null code when no default is set.
    ''' </summary>
    Public Function SelectDefaultHospital(ByVal nUserId As String) As DataTable
        Dim objAppSettings As New AppSettings
        Dim obConnection As New OleDbConnection
        Dim obCommand As New OleDbCommand(), dr As OleDbDataReader
        Dim dtb As New DataTable()
        Dim strSQL As String = ""
        Try
            obConnection.ConnectionString = objAppSettings.GetConnectionString
            obConnection.Open()
            obCommand.Connection = obConnection
            strSQL &= "SELECT puc_default_mhcode FROM portaluser WHERE pun_slno = ?"
            ' The serial is passed as a trimmed string, and the database converts it when
            ' comparing it to pun_slno.
            obCommand.Parameters.AddWithValue("@pun_slno", nUserId.Trim)
            obCommand.CommandText = strSQL
            dr = obCommand.ExecuteReader
            Using dr
                dtb.Load(dr)
            End Using
            obConnection.Close()
            Return dtb
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            obConnection.Close()
        End Try
    End Function

    ''' <summary>
    ''' Returns the code, description, alias, first address line and image path of the user's
    ''' default hospital. The join yields no row when the user has no default or the stored code has
    ''' no multihospital entry.
    ''' </summary>
    Public Function DefaultHospitalData(ByVal nUserId As String) As DataTable
        Dim objAppSettings As New AppSettings
        Dim obConnection As New OleDbConnection
        Dim obCommand As New OleDbCommand(), dr As OleDbDataReader
        Dim dtb As New DataTable()
        Dim strSQL As String = ""
        Try
            obConnection.ConnectionString = objAppSettings.GetConnectionString
            obConnection.Open()
            obCommand.Connection = obConnection

            strSQL &= " SELECT mh.mh_code, "
            strSQL &= " mh.mhc_desc,"
            strSQL &= " mh.mhc_alias,"
            strSQL &= " mh.mhc_add1,mh.MHC_IMAGEPATH "
            strSQL &= " FROM multihospital mh,"
            strSQL &= " portaluser pu"
            ' This inner join is what makes a missing or dangling puc_default_mhcode produce an
            ' empty table instead of a row of nulls.
            strSQL &= " WHERE mh.mh_code = pu.puc_default_mhcode"

            strSQL &= " AND pu.PUN_SLNO  = ?"
            obCommand.Parameters.AddWithValue("@PUN_SLNO", nUserId.Trim)

            obCommand.CommandText = strSQL
            dr = obCommand.ExecuteReader
            Using dr
                dtb.Load(dr)
            End Using
            obConnection.Close()
            Return dtb
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            obConnection.Close()
        End Try
    End Function

    ''' <summary>
    ''' Reads the message URL and OTP text format columns from mobappsettings without any filter, so
    ''' every settings row is returned.
    ''' </summary>
    Public Function GetOtpSendUrl() As DataTable
        Dim objAppSettings As New AppSettings
        Dim obConnection As New OleDbConnection
        Dim obCommand As New OleDbCommand(), dr As OleDbDataReader
        Dim objClsDbFunctions As New ClassDbFunctions
        Dim strSQL As String = ""
        Dim dtb As New DataTable()
        Try
            obConnection.ConnectionString = objAppSettings.GetConnectionString
            obConnection.Open()
            obCommand.Connection = obConnection
            ' No parameters are bound because the query has no placeholders.
            strSQL = "select msc_msgurl,MSC_OTPTEXTFORMAT from mobappsettings"
            obCommand.CommandText = strSQL
            dr = obCommand.ExecuteReader
            Using dr
                dtb.Load(dr)
                dr.Close()
            End Using
            obConnection.Close()
            Return dtb
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            obConnection.Close()
        End Try
    End Function

    ''' <summary>
    ''' Finds a portal user by mobile number or, failing that, by email. It returns Nothing when no
    ''' row matches or an error occurs, and never returns an empty table.
    ''' </summary>
    Public Function GetUser(ByVal sMobNo As String, ByVal sEmail As String) As DataTable
        Dim objAppSettings As New AppSettings
        Dim obConnection As New OleDbConnection
        Dim obCommand As New OleDbCommand(), dr As OleDbDataReader
        Dim dtb As New DataTable()
        Dim strSql As String = ""
        Try
            obConnection.ConnectionString = objAppSettings.GetConnectionString
            obConnection.Open()
            obCommand.Connection = obConnection
            ' Mobile takes priority: when both arguments are given, only the mobile is searched
            ' and the email is ignored. Email is compared exactly as trimmed, without any change
            ' of case.
            If sMobNo IsNot Nothing Then
                strSql = "select pu.pun_slno,pu.puc_mobile from portaluser pu where pu.puc_mobile= ?"
                obCommand.Parameters.AddWithValue("@puc_mobile", sMobNo.Trim)
            ElseIf sEmail IsNot Nothing Then
                strSql = "select pu.pun_slno,pu.puc_email from portaluser pu where   pu.puc_email=?"
                obCommand.Parameters.AddWithValue("@puc_email", sEmail.Trim)
            End If



            ' When both arguments are Nothing, the command text stays empty. ExecuteReader then
            ' throws, and the catch logs the error and returns Nothing.
            obCommand.CommandText = strSql
            dr = obCommand.ExecuteReader
            Using dr
                dtb.Load(dr)
            End Using
            obConnection.Close()
            ' Zero rows is reported as Nothing, the same value used for failures, so callers
            ' cannot tell "not found" from "error".
            If dtb.Rows.Count > 0 Then
                Return dtb
            Else
                Return Nothing
            End If


        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            obConnection.Close()
        End Try
    End Function
    ''' <summary>
    ''' Finds an active portal user (pun_active = '1') by email. It returns Nothing both when no row
    ''' matches and on error.
    ''' </summary>
    Public Function GetUserEmail(ByVal sEmail As String) As DataTable
        Dim objAppSettings As New AppSettings
        Dim obConnection As New OleDbConnection
        Dim obCommand As New OleDbCommand(), dr As OleDbDataReader
        Dim dtb As New DataTable()
        Dim strSql As String = ""
        Try
            obConnection.ConnectionString = objAppSettings.GetConnectionString
            obConnection.Open()
            obCommand.Connection = obConnection
            strSql = "select pu.pun_slno,pu.puc_email from portaluser pu where  pu.puc_email=? and pu.pun_active='1'"
            obCommand.Parameters.AddWithValue("@puc_email", sEmail.Trim.ToLower)


            obCommand.CommandText = strSql
            dr = obCommand.ExecuteReader
            Using dr
                dtb.Load(dr)
            End Using
            obConnection.Close()
            If dtb.Rows.Count > 0 Then
                Return dtb
            Else
                Return Nothing
            End If


        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            obConnection.Close()
        End Try
    End Function
    ''' <summary>
    ''' Confirms that a user serial and a mobile number belong together and that a portal patient
    ''' record with the same serial and mobile exists. It returns Nothing when no such pairing
    ''' exists.
    ''' </summary>
    Public Function GetUserWithMobAndUserId(ByVal sMobNo As String, ByVal sUserid As String) As DataTable
        Dim objAppSettings As New AppSettings
        Dim obConnection As New OleDbConnection
        Dim obCommand As New OleDbCommand(), dr As OleDbDataReader
        Dim dtb As New DataTable()
        Dim strSql As String = ""
        Try

            obConnection.ConnectionString = objAppSettings.GetConnectionString
            obConnection.Open()
            obCommand.Connection = obConnection


            ' The join produces one row for each matching portalpatients record. If several
            ' patient records under the same user share that mobile, the user appears several
            ' times. The two values bind by position: mobile first, then user serial.
            strSql = "select pu.pun_slno,pu.puc_mobile from portaluser pu,portalpatients pp where  pu.puc_mobile=pp.ptc_mobile and pu.pun_slno=pp.pun_slno and pu.puc_mobile=? and pu.pun_slno=?"
            obCommand.Parameters.AddWithValue("@puc_mobile", sMobNo.Trim)
            obCommand.Parameters.AddWithValue("@pun_slno", sUserid.Trim)


            obCommand.CommandText = strSql
            dr = obCommand.ExecuteReader
            Using dr
                dtb.Load(dr)
            End Using
            obConnection.Close()
            If dtb.Rows.Count > 0 Then
                Return dtb
            Else
                Return Nothing
            End If


        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            obConnection.Close()
        End Try
    End Function
    ''' <summary>
    ''' Loads the user and patient profile along with the stored OTP and its generation time. The
    ''' combination of non-Nothing arguments selects how users and patients are matched, and the
    ''' method returns Nothing when nothing matches.
    ''' </summary>
    Public Function GetUserAndOtp(ByVal sMobNo As String, ByVal sUserid As String, ByVal sEmailId As String) As DataTable
        Dim objAppSettings As New AppSettings
        Dim obConnection As New OleDbConnection
        Dim obCommand As New OleDbCommand(), dr As OleDbDataReader
        Dim dtb As New DataTable()
        Dim strSql As String = ""
        Try

            obConnection.ConnectionString = objAppSettings.GetConnectionString
            obConnection.Open()
            obCommand.Connection = obConnection

            strSql = "SELECT  "
            strSql &= " pu.pun_slno,pu.pun_active, "
            strSql &= " ps.PTC_NAME ptc_ptname, "
            strSql &= " pu.puc_name, "
            strSql &= " ps.sa_code sa_code, "
            strSql &= " s.sac_desc, "
            strSql &= " s.sac_alias, "
            strSql &= " ps.pt_no , "
            strSql &= " ps.ptc_sex, "
            strSql &= " ps.ptc_email, "
            strSql &= " ps.ptc_mobile, "
            strSql &= " ps.PPC_IMAGEPATH ptphoto, "
            ' The date of birth is formatted in SQL as an ISO-style YYYY-MM-DD string, so callers
            ' receive text rather than a date value.
            strSql &= " to_char(ps.ptd_dob,'YYYY-MM-DD') ptd_dob, "
            strSql &= " ps.PTC_ADD1 ptc_loadd1, "
            strSql &= " ps.PTC_LOADD2 ptc_loadd2, "
            strSql &= " ps.PTC_LOADD3 ptc_loadd3, "
            strSql &= " ps.PTC_LOADD4 ptc_loadd4, "
            strSql &= " ps.ptc_lopin,ps.ppc_otp,ps.ppd_otpgentime "
            strSql &= " FROM "
            strSql &= " portaluser pu,portalpatients ps, "
            strSql &= " salutation s where  "
            strSql &= "  ps.sa_code=s.sa_code"

            ' Branches are tried in order using Visual Basic's non-short-circuit And, which only
            ' tests for Nothing here. Mobile only uses the first branch, and mobile with user id
            ' uses the second. An email with a user id uses the third, even if a mobile is also
            ' given. Any other mix, such as mobile plus email without a user id, falls to 1=0.
            If sMobNo IsNot Nothing And sUserid Is Nothing And sEmailId Is Nothing Then
                ' This branch matches user and patient only on the mobile number, not on pun_slno.
                ' Every patient record carrying that mobile is returned with each user holding it.
                strSql &= " and pu.puc_mobile=ps.ptc_mobile AND PU.puc_mobile = ?"
                obCommand.Parameters.AddWithValue("@puc_mobile", sMobNo.Trim)

            ElseIf sMobNo IsNot Nothing And sUserid IsNot Nothing And sEmailId Is Nothing Then
                strSql &= " AND pu.pun_slno = ps.pun_slno and pu.puc_mobile=ps.ptc_mobile and PU.puc_mobile = ? and pu.pun_slno=?"
                obCommand.Parameters.AddWithValue("@puc_mobile", sMobNo.Trim)
                obCommand.Parameters.AddWithValue("@pun_slno", sUserid.Trim)
            ElseIf sEmailId IsNot Nothing And sUserid IsNot Nothing Then

                ' Email and user serial must both agree between portaluser and portalpatients, and
                ' the email is compared exactly as trimmed.
                strSql &= " and pu.puc_email=ps.ptc_email AND pu.pun_slno = ps.pun_slno and PU.puc_email = ? and pu.pun_slno=?"
                obCommand.Parameters.AddWithValue("@puc_email", sEmailId.Trim)
                obCommand.Parameters.AddWithValue("@pun_slno", sUserid.Trim)
            Else
                ' 1=0 forces an empty result without raising an error, so unsupported argument
                ' combinations return Nothing through the zero-row check below.
                strSql &= " and 1=0"
            End If


            obCommand.CommandText = strSql
            dr = obCommand.ExecuteReader
            Using dr
                dtb.Load(dr)
            End Using
            obConnection.Close()
            If dtb.Rows.Count > 0 Then
                Return dtb
            Else
                Return Nothing
            End If


        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            obConnection.Close()
        End Try
    End Function
    ''' <summary>
    ''' Reads the OTP timeout setting from portalsettings. It returns every row, or Nothing when the
    ''' table is empty or the query fails.
    ''' </summary>
    Public Function GetOtpTimeOut() As DataTable
        Dim objAppSettings As New AppSettings
        Dim obConnection As New OleDbConnection
        Dim obCommand As New OleDbCommand(), dr As OleDbDataReader
        Dim dtb As New DataTable()
        Dim strSql As String = ""
        Try

            obConnection.ConnectionString = objAppSettings.GetConnectionString
            obConnection.Open()
            obCommand.Connection = obConnection

            strSql = "select psn_otptimeout from portalsettings "

            obCommand.CommandText = strSql

            dr = obCommand.ExecuteReader
            Using dr
                dtb.Load(dr)
            End Using
            obConnection.Close()
            If dtb.Rows.Count > 0 Then
                Return dtb
            Else
                Return Nothing
            End If

        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            obConnection.Close()
        End Try
    End Function
    ''' <summary>
    ''' Fetches the stored OTP for one member under a portal user. Unlike most lookups here, it
    ''' returns an empty table rather than Nothing when no member matches.
    ''' </summary>
    Public Function getuserotp(ByVal sUserid As String, ByVal sMemeberId As String) As DataTable
        Dim objAppSettings As New AppSettings
        Dim obConnection As New OleDbConnection
        Dim obCommand As New OleDbCommand(), dr As OleDbDataReader
        Dim dtb As New DataTable()
        Dim strSql As String = ""
        Try

            obConnection.ConnectionString = objAppSettings.GetConnectionString
            obConnection.Open()
            obCommand.Connection = obConnection


            strSql = "SELECT  "
            strSql &= " ps.ppc_otp "
            strSql &= "FROM "
            strSql &= " portalpatients ps "
            strSql &= "  where  "

            strSql &= "  Ps.pun_slno = ? and ps.PPN_MEMBERSLNO=?"
            obCommand.Parameters.AddWithValue("@pun_slno", sUserid.Trim)
            ' The binding order must follow the placeholders: user serial first, then member
            ' serial.
            obCommand.Parameters.AddWithValue("@PPN_MEMBERSLNO", sMemeberId.Trim)


            obCommand.CommandText = strSql
            dr = obCommand.ExecuteReader
            Using dr
                dtb.Load(dr)
            End Using
            obConnection.Close()
            Return dtb

        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            obConnection.Close()
        End Try
    End Function
    ''' <summary>
    ''' Checks whether an active account already uses the given user name or, if not, the given
    ''' email. It returns the matching rows, or Nothing when neither is in use.
    ''' </summary>
    Public Function CheckAnotherUserExistwithActiveAccount(ByVal semail As String, ByVal sUserName As String) As DataTable
        Dim objAppSettings As New AppSettings
        Dim obConnection As New OleDbConnection
        Dim obCommand As New OleDbCommand(), dr As OleDbDataReader
        Dim dtb As New DataTable()
        Dim strSql As String = ""
        Try

            obConnection.ConnectionString = objAppSettings.GetConnectionString
            obConnection.Open()
            obCommand.Connection = obConnection

            strSql = "SELECT  "
            strSql &= " pu.puc_name "
            strSql &= "FROM "
            strSql &= " portaluser pu "
            strSql &= "  where  "
            ' Both sides are upper-cased here, so this name comparison ignores case, unlike
            ' SelectToken.
            strSql &= "  upper(Pu.puc_name) = ? and pun_active='1'"
            obCommand.Parameters.AddWithValue("@puc_name", sUserName.ToUpper.Trim)

            obCommand.CommandText = strSql
            dr = obCommand.ExecuteReader
            Using dr
                dtb.Load(dr)
            End Using

            ' A name match returns straight away, so the email query runs only when the name is
            ' free.
            If dtb.Rows.Count > 0 Then
                obConnection.Close()
                Return dtb
            Else

                strSql = "SELECT  "
                strSql &= " pu.puc_email "
                strSql &= "FROM "
                strSql &= " portaluser pu "
                strSql &= "  where  "
                strSql &= "  upper(Pu.puc_email) = ? and pun_active='1'"
                ' Parameters must be cleared because binding is positional. Otherwise the old
                ' user-name value would still fill the new "?" and the email would be ignored.
                obCommand.Parameters.Clear()
                obCommand.Parameters.AddWithValue("@puc_email", semail.Trim.ToUpper)

                obCommand.CommandText = strSql
                dr = obCommand.ExecuteReader
                Using dr
                    ' Rows load into the same table, which has no rows at this point, so any rows
                    ' returned by now come from the email query. The email is also compared
                    ' without regard to case.
                    dtb.Load(dr)
                End Using
                obConnection.Close()

                ' A free name and a free email both lead here with zero rows, and the method
                ' returns Nothing, which signals that no active account conflicts.
                If dtb.Rows.Count > 0 Then
                    Return dtb
                Else
                    Return Nothing
                End If


            End If


        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            obConnection.Close()
        End Try
    End Function

End Class
