' Reads and writes portal accounts in an Oracle database through OleDb. Sign-up either refills an
' inactive portaluser row found by mobile or inserts a new portaluser row with its first
' portalpatients member. Other methods add and delete apptoken rows, reset passwords by mobile or
' e-mail, and read profile and patient-record data. Each method opens its own connection from
' AppSettings, runs any writes in an OleDb transaction committed before its read-back query, and
' disposes the command and connection in Finally. Passwords are upper-cased before GetEncriptData
' on every path here, so stored and checked values come from the same transformation.
Imports System.Data.OleDb
Partial Public Class PortalUserDAL
    Public Function UserSignUpSave(ByVal mobNo As String, ByVal email As String, ByVal name As String, ByVal dateOfBirth As String, ByVal gender As String, _
                                ByVal userName As String, ByVal password As String, ByVal address1 As String, ByVal address2 As String, ByVal address3 As String, _
                                ByVal address4 As String, ByVal pinCode As String, ByVal saCode As String, Optional ByVal mrdno As String = "null") As DataTable
        Dim appsettings As New AppSettings
        Dim dtLocMaxID As New DataTable
        Dim dtpunSeq As New DataTable
        Dim dtpunNoSeq As New DataTable
        Dim dtptSeq As New DataTable
        Dim dtOprCode As New DataTable
        Dim dtOprName As New DataTable
        Dim dtLogin As New DataTable
        Dim dtCheck As New DataTable
        Dim dtCheckPW As New DataTable
        Dim dtMaxSno As New DataTable
        Dim dtCtMaxSno As New DataTable
        Dim dtSpecialityList As New DataTable
        Dim objDbFunctions As New ClassDbFunctions
        Dim OleDbTran As OleDbTransaction
        Dim CompleteResult As DataTable
        Dim SqlStr As String
        Dim oConn As New OleDbConnection
        Dim oCmd As New OleDbCommand
        Dim sloopIDS As String
        Dim sGen As String = ""
        Dim sPunNo As String = ""
        Try
            oConn.ConnectionString = appsettings.GetConnectionString
            oConn.Open()
            oCmd.Connection = oConn
            ' The lock taken in this transaction lasts until the Commit or Rollback. While it is
            ' held, a second concurrent sign-up cannot read the same max+1 serial and insert a
            ' duplicate pun_slno.
            OleDbTran = oConn.BeginTransaction()
            oCmd.Transaction = OleDbTran
            oCmd.CommandText = "LOCK TABLE PORTALUSER IN EXCLUSIVE MODE"
            oCmd.ExecuteNonQuery()
            ' An aggregate always returns one row, so Rows(0) below exists. An empty table gives
            ' 0+1 = 1, and a highest serial of 41 gives 42.
            SqlStr = " select nvl(max(pun_slno),0)+1 pun_slno from portaluser"
            oCmd.CommandText = SqlStr
            Using oReader As OleDbDataReader = oCmd.ExecuteReader
                dtMaxSno.Load(oReader)
                oReader.Close()
            End Using
            sloopIDS = dtMaxSno.Rows(0).Item("pun_slno")

            ' The gender text is compared without regard to case, so "female" gives F. Any other
            ' value, including "", maps to O. A Nothing gender makes ToUpper throw, which rolls
            ' back and returns Nothing.
            If gender.ToUpper() = "MALE" Then
                sGen = "M"
            ElseIf gender.ToUpper() = "FEMALE" Then
                sGen = "F"
            ElseIf gender.ToUpper() = "TRANSGENDER" Then
                sGen = "T"
            Else
                sGen = "O"
            End If

            ' In VB a Nothing mobile compares equal to "", so no row is written in that case. The
            ' commit and the read-back by name and password still run.
            If mobNo <> "" Then
                SqlStr = "SELECT pu.pun_slno,PU.PUC_MOBILE from portaluser PU"

                If mobNo.Trim.Length <> 0 Then
                    ' Only inactive accounts (pun_active '0') with this mobile are looked for.
                    ' Finding one means the sign-up refills that account instead of creating a new
                    ' serial.
                    SqlStr += " where PU.PUC_MOBILE = '" & mobNo.Trim().Replace("'", "''") & "' and pun_active='0'"
                End If
                oCmd.CommandText = SqlStr
                Using oReader As OleDbDataReader = oCmd.ExecuteReader
                    dtptSeq.Load(oReader)
                End Using
                ' When several inactive rows share the mobile, only the first returned row's
                ' serial is used.
                If dtptSeq.Rows.Count > 0 Then
                    Dim ptslno As String = ""
                    ptslno = dtptSeq.Rows(0).Item("pun_slno")
                    ' The user name is upper-cased and trimmed, the same as in the read-back query
                    ' at the end. The account stays inactive ('0').
                    SqlStr = "update portaluser set puc_name='" & userName.ToUpper.Trim.Replace("'", "''") & "',puc_password='" & objDbFunctions.GetEncriptData(password.ToUpper(), "Sysatro") & "',puc_displayname='" & Replace(name, "'", "''") & "',puc_email='" & Replace(email, "'", "''") & "',pun_active='0' where pun_slno='" & ptslno.Trim.Replace("'", "''") & "' and PUC_MOBILE = '" & mobNo.Trim.Replace("'", "''") & "'"
                    oCmd.CommandText = SqlStr
                    oCmd.ExecuteNonQuery()

                    ' This update changes every member row of that serial with the same mobile.
                    ' Date of birth and mrdno are not written on this path.
                    SqlStr = "update portalpatients set ptc_name='" & name.Trim.Replace("'", "''") & "',ptc_add1='" & Replace(address1, "'", "''") & "',ptc_loadd2='" & Replace(address2, "'", "''") & "',ptc_loadd3='" & Replace(address3, "'", "''") & "',ptc_loadd4='" & Replace(address4, "'", "''") & "',ptc_sex='" & sGen & "',sa_code='" & Replace(saCode, "'", "''") & "',ptc_lopin='" & Replace(pinCode, "'", "''") & "' where pun_slno='" & ptslno.Trim.Replace("'", "''") & "' and  PTC_MOBILE = '" & mobNo.Trim.Replace("'", "''") & "'"
                    oCmd.CommandText = SqlStr
                    oCmd.ExecuteNonQuery()
                Else

                    ' The new account takes the serial read under the lock. puc_ptno is added only
                    ' when mrdno differs from its literal default text "null".
                    SqlStr = "insert into portaluser (pun_slno,puc_name,puc_password,puc_displayname,puc_mobile,puc_email,pun_active"
                    If mrdno <> "null" Then
                        SqlStr = SqlStr & ", puc_ptno"
                    End If
                    SqlStr = SqlStr & ")"

                    ' The value list must follow the column list above. The optional mrdno value
                    ' is therefore appended last, matching puc_ptno's position.
                    SqlStr &= "values (" & sloopIDS & ",'" & userName.ToUpper.Trim.Replace("'", "''") & "', '" & objDbFunctions.GetEncriptData(password.ToUpper(), "Sysatro")
                    SqlStr &= "','" & Replace(name, "'", "''") & "','" & Replace(mobNo, "'", "''") & "','" & Replace(email, "'", "''") & "','0'"
                    If mrdno <> "null" Then
                        SqlStr = SqlStr & ",'" & Replace(mrdno, "'", "''") & "' "
                    End If


                    SqlStr = SqlStr & ")"
                    oCmd.CommandText = SqlStr
                    ' An INSERT returns no rows, so Load leaves the table empty. Clear keeps it
                    ' ready for the second insert below.
                    Using oReader As OleDbDataReader = oCmd.ExecuteReader
                        dtpunSeq.Load(oReader)
                        oReader.Close()
                    End Using
                    dtpunSeq.Clear()

                    ' The member row shares the new pun_slno and gets ppn_memberslno '1'. pt_no is
                    ' placed second in both the column and value lists, so the two stay aligned.
                    SqlStr = "insert into portalpatients(pun_slno"
                    If mrdno <> "null" Then
                        SqlStr = SqlStr & ", pt_no"
                    End If
                    SqlStr = SqlStr & ",ppn_memberslno,ptd_dob,PTC_MOBILE,PTC_EMAIL,PTC_NAME,PTC_SEX,PTC_ADD1,PTC_LOADD2,PTC_LOADD3,PTC_LOADD4,PTC_LOPIN,sa_code)"
                    SqlStr = SqlStr & "values (" & sloopIDS & ""
                    If mrdno <> "null" Then
                        SqlStr = SqlStr & ",'" & Replace(mrdno, "'", "''") & "'"
                    End If
                    SqlStr = SqlStr & ", '1'"
                    ' CDate parses the text using the current culture. The format string passed to
                    ' GetDateString matches the dd/mm/yyyy mask of to_date. Text that CDate cannot
                    ' parse throws, and everything is rolled back.
                    If dateOfBirth <> "" Then
                        SqlStr = SqlStr & ",to_date('" & New ClassDbFunctions().GetDateString(CDate(dateOfBirth), "dd/MM/yyyy") & "','dd/mm/yyyy'),"
                    Else
                        SqlStr = SqlStr & ",NULL,"
                    End If

                    SqlStr &= " '" & mobNo.Trim.Replace("'", "''") & "','" & Replace(email, "'", "''") & "','" & Replace(name, "'", "''") & "','" & sGen & "','" & Replace(address1, "'", "''") & "','" & Replace(address2, "'", "''") & "','" & Replace(address3, "'", "''") & "','" & Replace(address4, "'", "''") & "','" & Replace(pinCode, "'", "''") & "','" & Replace(saCode, "'", "''") & "'"

                    SqlStr = SqlStr & ")"
                    oCmd.CommandText = SqlStr
                    Using oReader As OleDbDataReader = oCmd.ExecuteReader
                        dtpunSeq.Load(oReader)
                        oReader.Close()
                    End Using
                End If
            End If
            ' Committing releases the table lock. The query below then sees the refilled or
            ' inserted account.
            OleDbTran.Commit()
            ' The account is found again by upper-cased name and the same encrypted password. If
            ' several accounts share both, every one of them is returned.
            SqlStr = "select pun_slno,puc_name,puc_displayname,puc_mobile from portaluser where  puc_name='" & userName.Trim().ToUpper.Trim().Replace("'", "''") & "' and puc_password='" & objDbFunctions.GetEncriptData(password.ToUpper(), "Sysatro") & "'"
            oCmd.CommandText = SqlStr
            Using oReader As OleDbDataReader = oCmd.ExecuteReader
                dtLogin.Load(oReader)
            End Using
            ' When no row is found, CompleteResult was never assigned, so the function returns
            ' Nothing.
            If dtLogin.Rows.Count > 0 Then
                CompleteResult = dtLogin
            Else
                oConn.Close()
            End If
            Return CompleteResult
        Catch ex As Exception
            ' The rollback has its own Try so that a failing rollback cannot stop the error from
            ' being logged. OleDbTran is Nothing when Open or BeginTransaction failed.
            If OleDbTran IsNot Nothing Then
                Try
                    OleDbTran.Rollback()
                Catch
                End Try
            End If
            appsettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message() + " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl.ToString() + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            ' Disposing the connection closes it on every path, including the early returns.
            oCmd.Dispose()
            oConn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns the apc_token and apc_otp row as an Object holding a DataTable, or Nothing when the
    ''' read-back finds nothing or an error occurs.
    ''' </summary>
    Public Function InsertAppToken(ByVal sConvertedFile As String, ByVal appslno As String) As Object

        Dim appsettings As New AppSettings
        Dim dtLocMaxID As New DataTable
        Dim dtCheck As New DataTable

        Dim OleDbTran As OleDbTransaction
        Dim CompleteResult As Object
        Dim objDbFunctions As New ClassDbFunctions
        Dim SqlStr As String
        Dim oConn As New OleDbConnection
        Dim oCmd As New OleDbCommand
        Dim sMaxID As String
        SqlStr = ""
        sMaxID = ""
        Try
            oConn.ConnectionString = appsettings.GetConnectionString
            oConn.Open()
            oCmd.Connection = oConn
            OleDbTran = oConn.BeginTransaction()
            oCmd.Transaction = OleDbTran

            ' The start time comes from the database clock (SYSDATE), not from the web server.
            SqlStr = "INSERT INTO apptoken (apc_token,pac_portaluscode,apd_starttime)"
            SqlStr &= " VALUES('" & Replace(sConvertedFile, "'", "''") & "','" & Replace(appslno, "'", "''") & "',SYSDATE)"

            oCmd.CommandText = SqlStr
            Using oReader As OleDbDataReader = oCmd.ExecuteReader
                dtLocMaxID.Load(oReader)
                oReader.Close()
            End Using
            OleDbTran.Commit()

            ' The row is read back by both user code and token, after the commit. apc_otp is not
            ' written by the insert, so the value returned is whatever the stored row holds.
            SqlStr = "select apc_token,apc_otp from apptoken where pac_portaluscode='" & appslno.Trim.Replace("'", "''") & "' and apc_token='" & Replace(sConvertedFile, "'", "''") & "' "
            oCmd.CommandText = SqlStr
            Using oReader As OleDbDataReader = oCmd.ExecuteReader
                dtCheck.Load(oReader)
                oReader.Close()
            End Using
            ' Only a found row is assigned, so no match leaves CompleteResult as Nothing.
            If dtCheck.Rows.Count > 0 Then
                CompleteResult = dtCheck
            Else
                oConn.Close()
            End If
            Return CompleteResult

        Catch ex As Exception
            If OleDbTran IsNot Nothing Then
                Try
                    OleDbTran.Rollback()
                Catch
                End Try
            End If
            appsettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message() + " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl.ToString() + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oCmd.Dispose()
            oConn.Dispose()
        End Try
    End Function


    Public Function UpdatePasswordAgainstMobile(ByVal sMobNo As String, ByVal sNewPassword As String, ByVal sEmailId As String) As Boolean


        Dim appsettings As New AppSettings
        Dim dtLoginDetails As New DataTable
        Dim dtCheck As New DataTable
        Dim objDbFunctions As New ClassDbFunctions
        Dim OleDbTran As OleDbTransaction
        Dim SqlStr As String
        Dim oConn As New OleDbConnection
        Dim oCmd As New OleDbCommand
        Dim sPunSlno As String
        SqlStr = ""
        sPunSlno = ""
        Try
            oConn.ConnectionString = appsettings.GetConnectionString
            oConn.Open()
            oCmd.Connection = oConn
            OleDbTran = oConn.BeginTransaction()
            oCmd.Transaction = OleDbTran
            ' The mobile number wins when both are given. An update by mobile or e-mail changes
            ' every portaluser row sharing that value, and it returns True even when no row
            ' matched.
            If Not (sMobNo Is Nothing) Then
                SqlStr = "update portaluser set puc_password='" & objDbFunctions.GetEncriptData(sNewPassword.ToUpper, "Sysatro") & "' where puc_mobile='" & sMobNo.Trim.Replace("'", "''") & "'"
            ElseIf Not (sEmailId Is Nothing) Then
                SqlStr = "update portaluser set puc_password='" & objDbFunctions.GetEncriptData(sNewPassword.ToUpper, "Sysatro") & "' where puc_email='" & sEmailId.Trim.Replace("'", "''") & "'"
            End If
            ' If both arguments are Nothing, SqlStr is still "". Execution then throws, and the
            ' Catch returns Nothing, which the Boolean result turns into False.
            oCmd.CommandText = SqlStr
            Using oReader As OleDbDataReader = oCmd.ExecuteReader
                dtLoginDetails.Load(oReader)
                oReader.Close()
            End Using
            OleDbTran.Commit()

            Return True

        Catch ex As Exception
            If OleDbTran IsNot Nothing Then OleDbTran.Rollback()
            appsettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message() + " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl.ToString() + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oCmd.Dispose()
            oConn.Dispose()
        End Try
    End Function

    Public Function GetUserProfile(ByVal UserId As String) As DataTable
        Dim appsettings As New AppSettings
        Dim dtCheck As New DataTable
        Dim oConn As New OleDbConnection
        Dim oCmd As New OleDbCommand
        Dim SqlStr As String
        Try
            oConn.ConnectionString = appsettings.GetConnectionString
            oConn.Open()
            oCmd.Connection = oConn

            ' One row is returned per portalpatients member of the user. An empty table means the
            ' user has no member rows.
            SqlStr = " SELECT pu.pun_slno,   "
            ' Oracle's decode matches null against null. When the member's own PTC_NAME is null,
            ' this field and the ones marked the same way come from the linked patient record;
            ' otherwise they come from the member row. For example, a member with no name but with
            ' pt_no set shows the patient's name, sex, mobile and address.
            SqlStr &= "  decode(p.PTC_NAME,null, pat.PTC_PTNAME,p.PTC_NAME) ptc_ptname,  "
            SqlStr &= "  p.PPC_IMAGEPATH,   "
            SqlStr &= "  p.pt_no,   "
            SqlStr &= "  decode(p.PTC_NAME,null, pat.ptc_sex,p.ptc_sex) ptc_sex,  "
            SqlStr &= " decode(p.PTC_NAME,null, pat.ptc_email,p.ptc_email) ptc_email,  "
            SqlStr &= "  decode(p.PTC_NAME,null, pat.ptc_mobile,p.ptc_mobile) ptc_mobile,  "
            SqlStr &= "  p.PPN_MEMBERSLNO,   "
            SqlStr &= "  decode(p.PTC_NAME,null, to_char(pat.ptd_dob,'YYYY-MM-DD'),to_char(p.ptd_dob,'YYYY-MM-DD')) ptd_dob,  "
            SqlStr &= "  p.PPC_IMAGEPATH ptphoto,   "
            SqlStr &= "    decode(p.PTC_NAME,null,  pat.PTC_LOADD1, p.PTC_ADD1) ptc_pradd1,  "
            SqlStr &= "    decode(p.PTC_NAME,null,  pat.PTC_LOADD2, p.PTC_LOADD2) ptc_pradd2,  "
            SqlStr &= "    decode(p.PTC_NAME,null,  pat.PTC_LOADD3, p.PTC_LOADD3) ptc_pradd3,  "
            SqlStr &= "    decode(p.PTC_NAME,null,  pat.PTC_LOADD4, p.PTC_LOADD4) ptc_pradd4,  "
            SqlStr &= "    decode(p.PTC_NAME,null,  pat.PTC_LOPIN, p.ptc_lopin) ptc_lopin,  "
            SqlStr &= "  pu.puc_name,   "
            SqlStr &= "  decode(p.PTC_NAME,null,  patsal.sa_code, s.sa_code) sa_code,  "
            SqlStr &= "  decode(p.PTC_NAME,null,  patsal.sac_desc, s.sac_desc) sac_desc,  "
            SqlStr &= "  decode(p.PTC_NAME,null,  patsal.sac_alias, s.sac_alias) sac_alias  "
            ' The scheme fields always come from the patient record, whichever source was used for
            ' the name.
            SqlStr &= "  ,pat.sc_code sc_code "
            SqlStr &= "  ,sh.SCC_DESC  sc_name"
            SqlStr &= "  ,sh.scc_allow_scheme allow_schema  "
            SqlStr &= "FROM portalpatients p,   "
            SqlStr &= "  salutation s,   "
            SqlStr &= "  portaluser pu,  "
            SqlStr &= "  patient  pat,  "
            SqlStr &= "  salutation patsal  "
            SqlStr &= "  ,schememast sh  "
            SqlStr &= "WHERE pu.pun_slno=p.pun_slno   "
            ' The (+) outer joins keep members that have no salutation, no linked patient or no
            ' scheme. The columns from the missing side are then null.
            SqlStr &= "AND p.sa_code=s.sa_code(+)  "
            SqlStr &= "and p.pt_no=pat.pt_no(+)  "
            SqlStr &= "and pat.sa_code=patsal.sa_code(+)  "
            SqlStr &= " AND sh.sc_code(+) = pat.sc_code  "
            SqlStr = SqlStr & " AND Pu.pun_slno = '" & UserId.Trim.Replace("'", "''") & "'"

            ' Members are sorted by the same chosen name shown in ptc_ptname.
            SqlStr &= "  order by  decode(p.PTC_NAME,null, pat.PTC_PTNAME,p.PTC_NAME) asc "

            oCmd.CommandText = SqlStr
            Using oReader As OleDbDataReader = oCmd.ExecuteReader
                dtCheck.Load(oReader)
            End Using
            oConn.Close()
            Return dtCheck
        Catch ex As Exception
            appsettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message() + " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl.ToString() + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oCmd.Dispose()
            oConn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' This will used to Get MRD details if MRD already taken at registration time
    ''' </summary>
    Public Function GetMRDdetailsforAPI(ByVal dateOfBirth As String, ByVal mobNo As String, Optional ByVal MRDNo As String = "") As DataTable
        Dim appsettings As New AppSettings
        Dim dtGetMRDdetails As New DataTable
        Dim dtGetMRDdetails1 As New DataTable
        Dim oConn As New OleDbConnection
        Dim oCmd As New OleDbCommand
        Dim sSqlStr As String
        Try
            oConn.ConnectionString = appsettings.GetConnectionString
            oConn.Open()
            oCmd.Connection = oConn

            ' Up to three lookups run in order: medical-record number with date of birth, then
            ' number with mobile, then mobile with date of birth. The first one that finds rows is
            ' returned, and GoTo skips the rest.
            If MRDNo <> "" Then
                If MRDNo <> "" And dateOfBirth <> "" Then
                    sSqlStr = "SELECT P.PT_NO,to_char(P.ptd_dob,'YYYY-MM-DD') ptd_dob,p.ptc_mobile,p.ptc_ptname,p.ptc_sex,p.sa_code,s.sac_desc,s.sac_alias from patient P,salutation s where "
                    sSqlStr &= "   p.sa_code = s.sa_code "
                    ' A number made only of spaces passes the outer test but adds no filter here.
                    If MRDNo.Trim.Length <> 0 Then
                        sSqlStr &= " and P.PT_NO = '" & MRDNo.Trim().Replace("'", "''") & "'"
                    End If
                    If dateOfBirth.Trim.Length <> 0 Then
                        ' The date text is handed to to_date unparsed, so it must already read
                        ' like 07/03/1985. Any other form fails in Oracle and returns Nothing.
                        sSqlStr = sSqlStr & " AND P.ptd_dob = TO_DATE ('" & Replace(dateOfBirth, "'", "''") & "','dd/mm/yyyy') "
                    End If
                    ' Several matching patients come back sorted by ptd_eddate, latest first.
                    sSqlStr &= " order by ptd_eddate desc"


                    oCmd.CommandText = sSqlStr
                    Using oReader As OleDbDataReader = oCmd.ExecuteReader
                        dtGetMRDdetails1.Load(oReader)
                    End Using
                    ' Each lookup loads into the same table, but a later one runs only when the
                    ' earlier loads added no rows.
                    If dtGetMRDdetails1.Rows.Count > 0 Then
                        GetMRDdetailsforAPI = dtGetMRDdetails1

                        GoTo EndHere1
                    End If


                End If
                If MRDNo <> "" And mobNo <> "" Then
                    sSqlStr = "SELECT P.PT_NO,to_char(P.ptd_dob,'YYYY-MM-DD') ptd_dob,p.ptc_mobile,p.ptc_ptname,p.ptc_sex,p.sa_code,s.sac_desc,s.sac_alias from patient P,salutation s where "
                    sSqlStr &= "  p.sa_code = s.sa_code "
                    If MRDNo.Trim.Length <> 0 Then
                        sSqlStr &= " and P.PT_NO = '" & MRDNo.Trim().Replace("'", "''") & "'"
                    End If
                    If mobNo.Trim.Length <> 0 Then
                        sSqlStr &= " AND P.ptc_mobile = '" & mobNo.Trim().Replace("'", "''") & "'"
                    End If
                    sSqlStr &= "  order by ptd_eddate desc"


                    oCmd.CommandText = sSqlStr
                    Using oReader As OleDbDataReader = oCmd.ExecuteReader
                        dtGetMRDdetails1.Load(oReader)
                    End Using
                    If dtGetMRDdetails1.Rows.Count > 0 Then
                        GetMRDdetailsforAPI = dtGetMRDdetails1

                        GoTo EndHere1
                    End If


                End If
            End If
            ' A Nothing mobile or date throws here, and the error path returns Nothing. When all
            ' three lookups find nothing, the result was never assigned and is Nothing.
            If mobNo.Trim.Length <> 0 And dateOfBirth.Trim.Length <> 0 Then
                sSqlStr = "SELECT P.PT_NO,to_char(P.ptd_dob,'YYYY-MM-DD') ptd_dob,p.ptc_mobile,p.ptc_ptname,p.ptc_sex,p.sa_code,s.sac_desc,s.sac_alias from patient P,salutation s  "
                sSqlStr &= "where p.sa_code = s.sa_code "
                If dateOfBirth.Trim.Length <> 0 Then
                    sSqlStr = sSqlStr & " AND P.ptd_dob = TO_DATE ('" & Replace(dateOfBirth, "'", "''") & "','dd/mm/yyyy') "
                End If
                If mobNo.Trim.Length <> 0 Then
                    sSqlStr &= " AND P.ptc_mobile = '" & mobNo.Trim().Replace("'", "''") & "'"
                End If
                sSqlStr &= " order by ptd_eddate desc"
                oCmd.CommandText = sSqlStr
                Using oReader As OleDbDataReader = oCmd.ExecuteReader
                    dtGetMRDdetails1.Load(oReader)
                End Using
                ' Only a non-empty result is assigned. An empty match leaves the function value as
                ' Nothing, not an empty table.
                If dtGetMRDdetails1.Rows.Count > 0 Then
                    GetMRDdetailsforAPI = dtGetMRDdetails1
                End If
            Else
                GetMRDdetailsforAPI = Nothing
            End If
EndHere1:
        Catch ex As Exception
            appsettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message() + " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl.ToString() + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oCmd.Dispose()
            oConn.Dispose()
        End Try

    End Function

    Public Function LogOut(ByVal UserId As String, ByVal uUserToken As String) As Boolean
        Dim appsettings As New AppSettings
        Dim dtLogin As New DataTable
        Dim OleDbTran As OleDbTransaction
        Dim oConn As New OleDbConnection
        Dim oCmd As New OleDbCommand
        Dim SqlStr As String = ""
        Try
            oConn.ConnectionString = appsettings.GetConnectionString
            oConn.Open()
            oCmd.Connection = oConn
            OleDbTran = oConn.BeginTransaction()
            oCmd.Transaction = OleDbTran

            ' Only the one token row matching both user code and token is removed, so the user's
            ' other tokens stay.
            SqlStr = "DELETE FROM apptoken"
            SqlStr &= " WHERE  pac_portaluscode = '" & UserId.Trim.Replace("'", "''") & "' and apc_token='" & uUserToken.Trim.Replace("'", "''") & "'"
            oCmd.CommandText = SqlStr
            Using oReader As OleDbDataReader = oCmd.ExecuteReader()
                dtLogin.Load(oReader)
            End Using
            OleDbTran.Commit()
            oConn.Close()
            ' True is returned whether or not a row was deleted. False means the delete or commit
            ' failed.
            Return True
        Catch ex As Exception
            If OleDbTran IsNot Nothing Then OleDbTran.Rollback()
            appsettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message() + " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl.ToString() + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            oCmd.Dispose()
            oConn.Dispose()
        End Try
    End Function
End Class
