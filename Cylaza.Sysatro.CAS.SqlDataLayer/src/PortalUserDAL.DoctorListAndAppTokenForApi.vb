' Reads doctor data and checks API tokens and salutation codes, and also changes a portal user's
' default hospital. Every public method works alone: it opens its own OleDb connection from
' AppSettings.GetConnectionString, builds SQL text by joining strings with single quotes doubled
' in each inserted value, runs it, and closes the connection in Finally. Results come back as a
' DataTable, a Boolean or a string. On any exception the method logs it through
' AppSettings.SaveTextToFile, with the method name and the current request's raw URL, and then
' returns Nothing, False or "". The list queries pass their sort argument through ToSortDirection,
' so only ASC or DESC can reach the ORDER BY text.
Imports Cylaza.Sysatro.CAS.Core.User
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Core.Shared
Imports Cylaza.Sysatro.CAS.Core.Appointment
Imports System.IO
Imports Cylaza.Sysatro.CAS.Core.Account
Imports Cylaza.Sysatro.CAS.SqlDataLayer.SSO_Functions
Imports System.Web
Imports System.Reflection
Partial Public Class PortalUserDAL

    ''' <summary>
    ''' Returns the profile rows for one doctor at one hospital. It joins department, multihospital,
    ''' doctor_multi, doctor and speciality, and keeps only doctors that are active and enabled for
    ''' the web app. An unknown code pair gives an empty table, not Nothing. Nothing is returned
    ''' only when an exception was caught.
    ''' </summary>
    Public Function GetDoctorProfileForAPI(ByVal hospitalCode As String, ByVal doctorCode As String) As DataTable
        Dim AppSettings As New AppSettings
        Dim connDoctor As New OleDb.OleDbConnection()
        Dim cmd As New OleDb.OleDbCommand()
        Dim dt As New DataTable
        Dim strSQL As String = ""

        Try

            connDoctor.ConnectionString = AppSettings.GetConnectionString()
            connDoctor.Open()
            cmd.Connection = connDoctor

            strSQL = strSQL & "SELECT distinct d.dp_code, "
            strSQL = strSQL & "  d.dpc_desc, "
            strSQL = strSQL & "  doc.don_avgreview,doc.DOC_LANGUAGES,doc.don_reviewtotcount,do.do_code,spe.spc_desc, "
            strSQL = strSQL & " doc.doc_name,doc.doc_alias,doc.doc_qual,doc.doc_imagepath,doc.doc_profile,mh.mhc_desc hospitalname,mh.MH_CODE hospitalcode,mh.mhc_add1 hospitaladdress,mh.MHC_IMAGEPATH ,mh.mhc_latitude,mh.mhc_longitude,mh.mhc_radius  "
            strSQL = strSQL & " FROM department d, "
            strSQL = strSQL & "  multihospital mh, "
            strSQL = strSQL & "  doctor_multi do, "
            strSQL = strSQL & "  doctor doc , "
            strSQL = strSQL & "  speciality spe "
            strSQL = strSQL & "WHERE doc.sp_code = spe.sp_code "
            strSQL = strSQL & "AND spe.dp_code   = d.dp_code "
            strSQL = strSQL & "AND do.do_code   = doc.do_code "
            strSQL = strSQL & "AND mh.mh_code    = do.mh_code "
            strSQL = strSQL & "AND doc.doc_status   = 'Y' "
            strSQL = strSQL & "AND  do.doc_enablewebapp ='Y' "
            ' Both codes are trimmed and have any single quote doubled, so that the value stays
            ' inside its quoted literal. For example, O'K becomes O''K.
            strSQL = strSQL & " and mh.mh_code = '" & hospitalCode.Trim.Replace("'", "''") & "' and  do.do_code = '" & doctorCode.Trim.Replace("'", "''") & "'"


            strSQL = strSQL & " order by d.dpc_desc"

            cmd.CommandText = strSQL

            ' The Using block disposes the reader before the connection is closed on the next
            ' line. Finally closes it again, which OleDbConnection allows.
            Using dr As OleDb.OleDbDataReader = cmd.ExecuteReader()
                dt.Load(dr)
            End Using
            connDoctor.Close()

            Return dt

        Catch ex As Exception
            ' The log text reads HttpContext.Current.Request, so the catch expects to run inside a
            ' web request.
            AppSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            connDoctor.Close()
        End Try
    End Function

    ''' <summary>
    ''' Builds one of four queries for the doctor list. The choice depends on whether both codes are
    ''' blank and on Deptgroup. Deptgroup "N" reports each doctor's own speciality. Any other value
    ''' instead reports the mapped NMCDEPARTMENTS entry, aliased to the same sp_code and spc_desc
    ''' columns so callers see one shape. Rows always come back ordered by NVL(DO_RANK,99) and then
    ''' by name.
    ''' </summary>
    Public Function GetDoctorListForAPI(ByVal hospitalCode As String, ByVal departmentCode As String, ByVal sort As String, Optional ByVal doctorName As String = "", Optional ByVal Deptgroup As String = "N") As DataTable

        Dim AppSettings As New AppSettings
        Dim connDoctor As New OleDb.OleDbConnection()
        Dim cmd As New OleDb.OleDbCommand()
        Dim dt As New DataTable
        Dim strSQL As String = ""


        Try

            connDoctor.ConnectionString = AppSettings.GetConnectionString()
            connDoctor.Open()
            cmd.Connection = connDoctor
            ' Nothing or "" both fall back to "N", so a missing value picks the speciality-based
            ' queries.
            If String.IsNullOrEmpty(Deptgroup) Then

                Deptgroup = "N"

            End If

            ' Compares the trimmed lengths with "0", which VB converts for the comparison. This
            ' branch is taken only when both codes are blank or whitespace, and then no hospital
            ' or department filter is added. A Nothing code makes Trim throw, and the catch then
            ' returns Nothing.
            If hospitalCode.Trim.Length = "0" And departmentCode.Trim.Length = "0" Then
                If Deptgroup = "N" Then
                    strSQL = strSQL & "  SELECT distinct do.do_code, "
                    strSQL = strSQL & "  do.doc_name, "
                    strSQL = strSQL & "  do.doc_alias, "
                    ' NVL turns a missing DO_RANK into 99, so unranked doctors sort after ranked
                    ' ones. For example, ranks 1, NULL and 3 sort as 1, 3, 99.
                    strSQL = strSQL & "  do.doc_qual,do.don_avgreview,do.don_reviewtotcount,do.doc_imagepath,mh.mhc_desc hospitalname,mh.MH_CODE hospitalcode,do.sp_code,sp.spc_desc,nvl(do.DO_RANK,99) DO_RANK, "
                    strSQL = strSQL & "  Initcap(sa.SAC_DESC)SAC_DESC  ,do.sa_code "
                    strSQL = strSQL & "  FROM doctor do,"
                    strSQL = strSQL & "  speciality sp, "
                    strSQL = strSQL & "  department d, "
                    strSQL = strSQL & "  doctor_multi dm, "
                    strSQL = strSQL & "  multihospital mh,salutation sa "
                    strSQL = strSQL & " WHERE do.sp_code = sp.sp_code "
                    strSQL = strSQL & "  And  do.sa_code = sa.sa_code "
                    strSQL = strSQL & " AND sp.dp_code   = d.dp_code "
                    strSQL = strSQL & " AND do.do_code   = dm.do_code "
                    strSQL = strSQL & " AND dm.mh_code   = mh.mh_code  "
                    strSQL = strSQL & " AND  do.doc_status   = 'Y' "
                    strSQL = strSQL & " AND  dm.doc_status   = 'Y' "
                    strSQL = strSQL & " AND  dm.doc_enablewebapp ='Y' "

                    ' The name filter is a contains match: both sides are upper-cased and the
                    ' value is wrapped in % wildcards. For example, "ali" becomes LIKE '%ALI%'.
                    If Not String.IsNullOrEmpty(doctorName) Then


                        strSQL = strSQL & " and  upper(do.doc_name) like '%" & doctorName.ToUpper().Replace("'", "''") & "%'"


                    End If
                    ' The sort direction is appended after do.doc_name, so it applies only to the
                    ' name. DO_RANK always stays ascending. For example, "desc" yields "order by
                    ' DO_RANK,do.doc_name DESC".
                    strSQL = strSQL & " order by DO_RANK,do.doc_name "
                    ' sort must not be Nothing here, because Trim would throw and the method would
                    ' return Nothing.
                    If sort.Trim.Length <> "0" Then

                        strSQL = strSQL & ToSortDirection(sort)

                    End If

                Else
                    strSQL = strSQL & "  SELECT distinct do.do_code,   "
                    strSQL = strSQL & "  do.doc_name, "
                    strSQL = strSQL & "  do.doc_alias, "
                    strSQL = strSQL & "  do.doc_qual,do.don_avgreview,do.don_reviewtotcount,do.doc_imagepath,mh.mhc_desc hospitalname,mh.MH_CODE hospitalcode, "
                    ' The NMCDEPARTMENTS code and name are returned under the sp_code and spc_desc
                    ' aliases, so this table has the same columns as the Deptgroup "N" one.
                    strSQL = strSQL & "  NMCDEPARTMENTS.NM_DPCODE sp_code,NMCDEPARTMENTS.NMC_DEPTNAME spc_desc,nvl(do.DO_RANK,99) DO_RANK, "
                    strSQL = strSQL & "  Initcap(sa.SAC_DESC)SAC_DESC  ,do.sa_code "
                    strSQL = strSQL & "  FROM doctor do,"
                    strSQL = strSQL & "  speciality sp, "
                    strSQL = strSQL & "  department d, "
                    strSQL = strSQL & "  doctor_multi dm, "
                    strSQL = strSQL & "  multihospital mh,salutation sa, NMCDEPARTMENTS "
                    strSQL = strSQL & " WHERE do.sp_code = sp.sp_code "
                    strSQL = strSQL & "  And  do.sa_code = sa.sa_code "
                    strSQL = strSQL & " AND sp.dp_code   = d.dp_code "
                    strSQL = strSQL & " AND do.do_code   = dm.do_code "
                    strSQL = strSQL & " AND dm.mh_code   = mh.mh_code  "
                    strSQL = strSQL & " AND  do.doc_status   = 'Y' "
                    strSQL = strSQL & " AND  dm.doc_status   = 'Y' "
                    strSQL = strSQL & " AND  dm.doc_enablewebapp ='Y' "
                    ' Only departments enabled for appointments and linked through d.MAPID take
                    ' part. A doctor whose department has no such mapping drops out of this list.
                    strSQL = strSQL & " And Nmcdepartments.NMC_ENABLEAPPOINTMENT = 'Y' And NMCDEPARTMENTS.NM_DPCODE = d.MAPID "
                    If Not String.IsNullOrEmpty(doctorName) Then


                        strSQL = strSQL & " and  upper(do.doc_name) like '%" & doctorName.ToUpper().Replace("'", "''") & "%'"


                    End If

                    strSQL = strSQL & " order by DO_RANK,do.doc_name "
                    If sort.Trim.Length <> "0" Then

                        strSQL = strSQL & ToSortDirection(sort)

                    End If

                End If


            Else

                If Deptgroup = "N" Then
                    strSQL = strSQL & "SELECT distinct do.do_code, "
                    strSQL = strSQL & "  do.doc_name, "
                    strSQL = strSQL & "  do.doc_alias, "
                    strSQL = strSQL & "  do.doc_qual,mh.mhc_desc hospitalname,mh.MH_CODE hospitalcode,mh.mhc_add1 hospitaladdress,do.don_avgreview,do.don_reviewtotcount,"
                    strSQL = strSQL & "  do.doc_imagepath,do.sp_code,sp.spc_desc,nvl(do.DO_RANK,99) DO_RANK, "
                    strSQL = strSQL & " Initcap(sa.SAC_DESC)SAC_DESC  ,do.sa_code "
                    strSQL = strSQL & " FROM doctor do, "
                    strSQL = strSQL & "  speciality sp, "
                    strSQL = strSQL & "  department d, "
                    strSQL = strSQL & "  doctor_multi dm, "
                    strSQL = strSQL & "  multihospital mh,salutation sa "
                    strSQL = strSQL & " WHERE do.sp_code = sp.sp_code "
                    strSQL = strSQL & "  And  do.sa_code = sa.sa_code "
                    strSQL = strSQL & " AND sp.dp_code   = d.dp_code "
                    strSQL = strSQL & " AND do.do_code   = dm.do_code "
                    strSQL = strSQL & " AND dm.mh_code   = mh.mh_code  "
                    strSQL = strSQL & " AND  do.doc_status   = 'Y' "
                    strSQL = strSQL & " AND  dm.doc_status   = 'Y' "
                    strSQL = strSQL & " AND  dm.doc_enablewebapp ='Y' "

                    ' The test uses the untrimmed value, while the trimmed value is what gets
                    ' written. Either code alone is enough to filter here.
                    If hospitalCode <> "" Then

                        strSQL = strSQL & " and  mh.mh_code = '" & hospitalCode.Trim.Replace("'", "''") & "'"

                    End If

                    ' In the Deptgroup "N" path the department code is matched against
                    ' department.dp_code.
                    If departmentCode <> "" Then
                        strSQL = strSQL & " and d.dp_code = '" & departmentCode.Trim.Replace("'", "''") & "'"

                    End If

                    If Not String.IsNullOrEmpty(doctorName) Then
                        strSQL = strSQL & " and  upper(do.doc_name) like '%" & doctorName.ToUpper().Replace("'", "''") & "%'"
                    End If

                    strSQL = strSQL & " order by DO_RANK,do.doc_name "


                    ' This check uses sort <> "" rather than the trimmed length. A whitespace-only
                    ' sort therefore reaches ToSortDirection, which returns "" for it.
                    If sort <> "" Then

                        strSQL = strSQL & ToSortDirection(sort)

                    End If

                Else
                    strSQL = strSQL & "SELECT distinct do.do_code, "
                    strSQL = strSQL & "  do.doc_name, "
                    strSQL = strSQL & "  do.doc_alias, "
                    strSQL = strSQL & "  do.doc_qual,mh.mhc_desc hospitalname,mh.MH_CODE hospitalcode,mh.mhc_add1 hospitaladdress,do.don_avgreview,do.don_reviewtotcount,"
                    strSQL = strSQL & "  do.doc_imagepath,NMCDEPARTMENTS.NM_DPCODE sp_code,NMCDEPARTMENTS.NMC_DEPTNAME spc_desc,nvl(do.DO_RANK,99) DO_RANK, "
                    strSQL = strSQL & " Initcap(sa.SAC_DESC)SAC_DESC  ,do.sa_code "
                    strSQL = strSQL & " FROM doctor do, "
                    strSQL = strSQL & "  speciality sp, "
                    strSQL = strSQL & "  department d, "
                    strSQL = strSQL & "  doctor_multi dm, "
                    strSQL = strSQL & "  multihospital mh,salutation sa,NMCDEPARTMENTS "
                    strSQL = strSQL & " WHERE do.sp_code = sp.sp_code "
                    strSQL = strSQL & "  And  do.sa_code = sa.sa_code "
                    strSQL = strSQL & " AND sp.dp_code   = d.dp_code "
                    strSQL = strSQL & " AND do.do_code   = dm.do_code "
                    strSQL = strSQL & " AND dm.mh_code   = mh.mh_code  "
                    strSQL = strSQL & " AND  do.doc_status   = 'Y' "
                    strSQL = strSQL & " AND  dm.doc_status   = 'Y' "
                    strSQL = strSQL & " AND  dm.doc_enablewebapp ='Y' "
                    ' As in the blank-codes variant, rows are limited to NMCDEPARTMENTS entries
                    ' that are enabled for appointments and mapped by d.MAPID.
                    strSQL = strSQL & " And Nmcdepartments.NMC_ENABLEAPPOINTMENT = 'Y' And NMCDEPARTMENTS.NM_DPCODE = d.MAPID "
                    If hospitalCode <> "" Then

                        strSQL = strSQL & " and  mh.mh_code = '" & hospitalCode.Trim.Replace("'", "''") & "'"

                    End If

                    If departmentCode <> "" Then
                        ' In this path departmentCode is an NMCDEPARTMENTS code, not a
                        ' department.dp_code.
                        strSQL = strSQL & " and NMCDEPARTMENTS.NM_DPCODE = '" & departmentCode.Trim.Replace("'", "''") & "'"

                    End If
                    If Not String.IsNullOrEmpty(doctorName) Then
                        strSQL = strSQL & " and  upper(do.doc_name) like '%" & doctorName.ToUpper().Replace("'", "''") & "%'"
                    End If

                    strSQL = strSQL & " order by DO_RANK,do.doc_name "


                    If sort <> "" Then

                        strSQL = strSQL & ToSortDirection(sort)

                    End If
                End If


            End If

            cmd.CommandText = strSQL

            Using dr As OleDb.OleDbDataReader = cmd.ExecuteReader()
                dt.Load(dr)
            End Using
            connDoctor.Close()

            Return dt

        Catch ex As Exception
            ' Returns Nothing on failure. A query that finds nothing still returns an empty table.
            AppSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            connDoctor.Close()
        End Try

    End Function
    ''' <summary>
    ''' A simpler search over doctors. It returns Nothing both on error and when no row matches, so
    ''' callers cannot tell the two apart.
    ''' </summary>
    Public Function GetDoctorListSearchForAPI(ByVal hospitalCode As String, ByVal departmentCode As String, ByVal sort As String, ByVal query As String) As DataTable
        Dim AppSettings As New AppSettings
        Dim connDoctor As New OleDb.OleDbConnection()
        Dim cmd As New OleDb.OleDbCommand()
        Dim dt As New DataTable
        Dim strSQL As String = ""


        Try

            connDoctor.ConnectionString = AppSettings.GetConnectionString()
            connDoctor.Open()
            cmd.Connection = connDoctor

            ' Exact comparison with "", untrimmed. When both codes are empty, the query skips the
            ' speciality, department and hospital joins and returns no hospital columns.
            If hospitalCode = "" And departmentCode = "" Then

                strSQL = strSQL & "SELECT distinct do.do_code, "
                strSQL = strSQL & "  do.doc_name, "
                strSQL = strSQL & "  do.doc_alias, "
                strSQL = strSQL & "  do.doc_qual,do.don_avgreview,do.don_reviewtotcount,do.doc_imagepath"
                strSQL = strSQL & " FROM doctor do, "
                strSQL = strSQL & "  doctor_multi dm "
                strSQL = strSQL & " where do.do_code   = dm.do_code  and  do.doc_status   = 'Y' "
                strSQL = strSQL & " AND  dm.doc_enablewebapp ='Y' "
                If query <> "" Then

                    ' The query text is neither trimmed nor upper-cased, so the match follows the
                    ' column's case as stored. For example, "ali" does not match "ALI".
                    strSQL = strSQL & "  and  do.doc_name like '%" & query.Replace("'", "''") & "%'"

                End If

                If sort <> "" Then
                    ' Without a sort value there is no ORDER BY at all, so row order is left to
                    ' the database.
                    strSQL = strSQL & " order by do.doc_name " & ToSortDirection(sort) & ""
                End If

            Else
                strSQL = strSQL & "SELECT distinct do.do_code, "
                strSQL = strSQL & "  do.doc_name, "
                strSQL = strSQL & "  do.doc_alias, "
                strSQL = strSQL & "  do.doc_qual,mh.mhc_desc hospitalname,mh.MH_CODE hospitalcode,mh.mhc_add1 hospitaladdress,do.don_avgreview,do.don_reviewtotcount,do.doc_imagepath"
                strSQL = strSQL & " FROM doctor do, "
                strSQL = strSQL & "  speciality sp, "
                strSQL = strSQL & "  department d, "
                strSQL = strSQL & "  doctor_multi dm, "
                strSQL = strSQL & "  multihospital mh "
                strSQL = strSQL & "WHERE do.sp_code = sp.sp_code "
                strSQL = strSQL & "AND sp.dp_code   = d.dp_code "
                strSQL = strSQL & "AND do.do_code   = dm.do_code "
                strSQL = strSQL & "AND dm.mh_code   = mh.mh_code  "
                strSQL = strSQL & " AND  do.doc_status   = 'Y' "
                strSQL = strSQL & " AND  dm.doc_enablewebapp ='Y' "
                If hospitalCode <> "" Then

                    strSQL = strSQL & " and  mh.mh_code = '" & hospitalCode.Trim.Replace("'", "''") & "'"

                End If

                If departmentCode <> "" Then
                    strSQL = strSQL & " and d.dp_code = '" & departmentCode.Trim.Replace("'", "''") & "'"

                End If

                If query <> "" Then

                    strSQL = strSQL & "  and  do.doc_name like '%" & query.Replace("'", "''") & "%'"

                End If

                If sort <> "" Then
                    strSQL = strSQL & " order by do.doc_name " & ToSortDirection(sort) & ""

                End If

            End If

            cmd.CommandText = strSQL

            Using dr As OleDb.OleDbDataReader = cmd.ExecuteReader()
                dt.Load(dr)
            End Using
            connDoctor.Close()

            ' Zero rows are reported as Nothing, unlike GetDoctorListForAPI.
            If dt.Rows.Count > 0 Then
                Return dt
            Else
                Return Nothing
            End If

        Catch ex As Exception
            AppSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            connDoctor.Close()
        End Try
    End Function

    ''' <summary>
    ''' Sets portaluser.PUC_DEFAULT_MHCODE for the row whose pun_slno equals userid, inside a
    ''' transaction. It returns True once the update commits, even if no row matched, because the
    ''' affected-row count is not read.
    ''' </summary>
    Public Function SetDefaultHospitalForAPI(ByVal hospitalCode As String, ByVal userid As String) As Boolean
        Dim AppSettings As New AppSettings
        Dim connDoctor As New OleDb.OleDbConnection()
        Dim cmd As New OleDb.OleDbCommand()
        Dim dt As New DataTable
        Dim objTran As System.Data.OleDb.OleDbTransaction
        Dim strSQL As String = ""


        Try

            connDoctor.ConnectionString = AppSettings.GetConnectionString()
            connDoctor.Open()
            cmd.Connection = connDoctor
            ' objTran stays Nothing if Open or BeginTransaction throws. The catch checks for that
            ' before it rolls back.
            objTran = connDoctor.BeginTransaction
            cmd.Transaction = objTran
            ' The hospital code is written untrimmed, with quotes doubled by the Replace function.
            ' userid is trimmed before its quotes are doubled.
            strSQL = strSQL & "UPDATE portaluser pu" _
                        & " set pu.PUC_DEFAULT_MHCODE = '" & Replace(hospitalCode, "'", "''") & "' " _
                        & "WHERE pu.pun_slno ='" & userid.Trim.Replace("'", "''") & "'"

            cmd.CommandText = strSQL

            cmd.ExecuteNonQuery() 'This will save the value to db 
            objTran.Commit()
            connDoctor.Close()


            Return True


        Catch ex As Exception
            ' Undoes the update if it or the commit fails, and then reports False.
            If objTran IsNot Nothing Then objTran.Rollback()
            AppSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            connDoctor.Close()
        End Try
    End Function

    ''' <summary>
    ''' Returns True when the token exists in the table chosen by the mode. "AppToken" checks
    ''' mobappsettings.msc_apptoken and "UserToken" checks apptoken.apc_token. The mode match is
    ''' exact and case-sensitive.
    ''' </summary>
    Public Function VerifyAppToken(sToken As String, sVerificationMode As String) As Boolean

        Dim AppSettings As New AppSettings
        Dim connDoctor As New OleDb.OleDbConnection()
        Dim cmd As New OleDb.OleDbCommand()
        Dim dt As New DataTable
        Dim strSQL As String = ""
        Dim strResult As String

        Try

            connDoctor.ConnectionString = AppSettings.GetConnectionString()
            connDoctor.Open()
            cmd.Connection = connDoctor

            ' Any other mode leaves strSQL empty, so ExecuteReader fails on the empty command text
            ' and the catch returns False.
            If sVerificationMode = "AppToken" Then
                strSQL = strSQL & "select msc_apptoken from mobappsettings where msc_apptoken = '" & sToken.Trim.Replace("'", "''") & "'"
            ElseIf sVerificationMode = "UserToken" Then
                strSQL = strSQL & "select apc_token from apptoken where apc_token = '" & sToken.Trim.Replace("'", "''") & "'"
            End If
            cmd.CommandText = strSQL

            Using dr As OleDb.OleDbDataReader = cmd.ExecuteReader()
                dt.Load(dr)
            End Using
            connDoctor.Close()
            If dt.Rows.Count > 0 Then
                ' The result passes through CStr and back through CBool, "True" to True, so the
                ' returned value is just whether any row matched.
                strResult = CStr(True)
            Else
                strResult = CStr(False)
            End If

            Return CBool(strResult)

        Catch ex As Exception
            AppSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            connDoctor.Close()
        End Try
    End Function
    ''' <summary>
    ''' Returns every msc_apptoken row from mobappsettings. An empty table is reported as Nothing,
    ''' the same as an error.
    ''' </summary>
    Public Function GetAppToken() As DataTable

        Dim AppSettings As New AppSettings
        Dim connDoctor As New OleDb.OleDbConnection()
        Dim cmd As New OleDb.OleDbCommand()
        Dim dt As New DataTable
        Dim strSQL As String = ""

        Try

            connDoctor.ConnectionString = AppSettings.GetConnectionString()
            connDoctor.Open()
            cmd.Connection = connDoctor

            strSQL = "select msc_apptoken from mobappsettings"

            cmd.CommandText = strSQL

            Using dr As OleDb.OleDbDataReader = cmd.ExecuteReader()
                dt.Load(dr)
            End Using
            connDoctor.Close()

            If dt.Rows.Count > 0 Then
                Return dt
            Else
                Return Nothing
            End If

        Catch ex As Exception
            AppSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            connDoctor.Close()
        End Try
    End Function
    ''' <summary>
    ''' Returns True when a salutation row has sa_code equal to the trimmed, upper-cased input. For
    ''' example, " mr " is looked up as 'MR'.
    ''' </summary>
    Public Function VerifySaCode(sSaCode As String) As Boolean

        Dim AppSettings As New AppSettings
        Dim connDoctor As New OleDb.OleDbConnection()
        Dim cmd As New OleDb.OleDbCommand()
        Dim dt As New DataTable
        Dim strSQL As String = ""
        Dim strResult As String

        Try

            connDoctor.ConnectionString = AppSettings.GetConnectionString()
            connDoctor.Open()
            cmd.Connection = connDoctor


            strSQL = strSQL & "select * from salutation where sa_Code = '" & sSaCode.Trim().ToUpper().Trim.Replace("'", "''") & "'"
            cmd.CommandText = strSQL

            Using dr As OleDb.OleDbDataReader = cmd.ExecuteReader()
                dt.Load(dr)
            End Using
            connDoctor.Close()
            If dt.Rows.Count > 0 Then
                strResult = CStr(True)
            Else
                strResult = CStr(False)
            End If

            Return CBool(strResult)

        Catch ex As Exception
            AppSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            connDoctor.Close()
        End Try
    End Function
    ''' <summary>
    ''' Reads PAC_DEFSACODE from portalsettings for the trimmed, upper-cased hospital code.
    ''' </summary>
    Public Function GetDefaultSaCode(HoCode As String) As String

        Dim AppSettings As New AppSettings
        Dim connDoctor As New OleDb.OleDbConnection()
        Dim cmd As New OleDb.OleDbCommand()
        Dim dt As New DataTable
        Dim strSQL As String = ""
        Dim strResult As String


        Try

            connDoctor.ConnectionString = AppSettings.GetConnectionString()
            connDoctor.Open()
            cmd.Connection = connDoctor

            strSQL = strSQL & "select PAC_DEFSACODE from portalsettings where mh_code = '" & HoCode.Trim().ToUpper().Trim.Replace("'", "''") & "'"
            cmd.CommandText = strSQL
            ' ExecuteScalar gives the first column of the first row, or Nothing when there is no
            ' row. Appending "" turns Nothing into an empty string, so no match and an error both
            ' return "".
            strResult = cmd.ExecuteScalar() & ""
            Return strResult
        Catch ex As Exception
            AppSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return ""
        Finally
            connDoctor.Close()
        End Try
    End Function

    ''' <summary>
    ''' Lets only ASC or DESC into ORDER BY text, with a leading space so the result can be appended
    ''' directly. For example, " desc " gives " DESC", while Nothing, "" or "name" give "".
    ''' </summary>
    Private Function ToSortDirection(ByVal sort As String) As String
        If sort Is Nothing Then Return ""
        ' ToUpperInvariant keeps the match independent of the current culture's casing rules.
        Dim direction As String = sort.Trim().ToUpperInvariant()
        If direction = "ASC" OrElse direction = "DESC" Then
            Return " " & direction
        End If
        Return ""
    End Function
End Class
