' Holds the data access behind a user's doctor-marking screen and the lookup lists for OPD types,
' nationality, district, region, state and organisation. Each method opens its own OleDb
' connection from AppSettings.GetConnectionString and builds Oracle SQL (NVL, DECODE, ROWNUM, (+)
' outer joins, to_date). Values go in as positional "?" parameters, which bind in the order they
' are added, not by name. Only SaveUsersDoctorMarking writes, and it does all its statements in
' one transaction. Every method catches its own exceptions, logs them through SaveTextToFile using
' HttpContext.Current.Request, and returns False or Nothing instead of throwing, so the caller
' must check the result.
Imports Cylaza.Sysatro.CAS.Core
Imports System.Web
Partial Public Class SettingsDAL

#Region "Security"

    ''' <summary>
    ''' Replaces a user's doctor links for one hospital code, then sets or clears that user's
    ''' default doctor, all in one transaction. The steps run in order: delete the existing links,
    ''' delete each doctor being saved under any OPIP, insert one link per doctor, then handle the
    ''' default. Returns True only after commit. Returns False when sUserCode is empty, with nothing
    ''' written. Any exception rolls back, is logged, and returns False.
    ''' </summary>
    Public Function SaveUsersDoctorMarking(ByVal sUserCode As String, ByVal sDoctorCodes As String, ByVal sDefaultDo_Code As String, ByVal MhCode As String, Optional ByVal OPIP As String = "", Optional ByVal DoctorMarkDto As List(Of DoctorMarkingDto) = Nothing) As Boolean

        Dim obj As New AppSettings
        Dim tran As OleDb.OleDbTransaction
        Dim dt As New DataTable
        Dim cmd As New OleDb.OleDbCommand()
        Dim cn As New OleDb.OleDbConnection
        Dim sSql As String = ""
        Try
            sClinicalUser = obj.GetClinicalUser()
            cn.ConnectionString = obj.GetConnectionString()

            cn.Open()
            cmd.Connection = cn
            ' OleDb refuses to run a command on a connection with a pending transaction unless the
            ' command carries that transaction, so it is attached here before any statement runs.
            tran = cn.BeginTransaction()
            cmd.Transaction = tran

            ' A Nothing sUserCode throws here and goes to the Catch, so it also ends as False.
            If sUserCode.Length > 0 Then
                sSql = "DELETE FROM USERDRLINK where DEPT_NAME='GE' AND  US_TYPE='D' AND US_CODE=? and UD_MHCODE=? "
                ' cmd is reused for every statement in this method, so its parameters are cleared
                ' before each one. Leftover parameters would shift the positional binding of the
                ' next statement.
                cmd.Parameters.Clear()
                cmd.Parameters.AddWithValue("?", sUserCode)
                ' A Nothing MhCode is bound as an empty string, so the second "?" always gets a
                ' value.
                cmd.Parameters.AddWithValue("?", If(MhCode, ""))
                ' With OPIP given, only links under that OPIP are removed. For example, "OP"
                ' leaves a user's IP links in place, while a blank OPIP removes all the user's
                ' links for this hospital code.
                If OPIP.Trim <> "" Then
                    ' The clause is appended after the user and hospital markers, so this third
                    ' parameter lines up with the third "?".
                    sSql = sSql & "  AND UDC_OPIP=?"
                    cmd.Parameters.AddWithValue("?", OPIP)
                End If
                cmd.CommandText = sSql
                cmd.ExecuteNonQuery()
            Else
                Return False
            End If

            ' DoctorMarkDto drives both the delete and insert loops. When it is omitted, it is
            ' made from the codes in sDoctorCodes, each under the given OPIP. The first delete
            ' only covers the given OPIP. This one removes each listed doctor under any OPIP, so
            ' the insert below cannot leave a second row for that doctor.
            If DoctorMarkDto Is Nothing Then DoctorMarkDto = sDoctorCodes.Split(","c).Where(Function(s) s.Trim.Length > 0).Select(Function(s) New DoctorMarkingDto With {.DoCode = s.Trim, .usType = OPIP}).ToList()
            For Each dtoDoctor As DoctorMarkingDto In DoctorMarkDto
                Dim dtod As DoctorMarkingDto = dtoDoctor
                sSql = "DELETE FROM USERDRLINK where DEPT_NAME='GE' AND  US_TYPE='D' AND US_CODE=? and UD_MHCODE=? "
                sSql = sSql & " and DO_CODE=?"
                cmd.Parameters.Clear()
                cmd.Parameters.AddWithValue("?", sUserCode)
                cmd.Parameters.AddWithValue("?", If(MhCode, ""))
                cmd.Parameters.AddWithValue("?", Convert.ToString(dtod.DoCode))
                cmd.CommandText = sSql
                cmd.ExecuteNonQuery()
            Next

            Dim sDocCode() As String
            sDocCode = sDoctorCodes.Split(",")
            ' Each insert takes DO_CODE and UDC_OPIP from its DTO, so a caller-supplied list can
            ' give each doctor its own OPIP. For example, {D1/OP, D2/IP} writes two rows.
            ' DEPT_NAME 'GE' and US_TYPE 'D' are fixed to match the delete filters above, so the
            ' next save finds and replaces these rows.
            For Each dtoDoctor As DoctorMarkingDto In DoctorMarkDto
                Dim dtod As DoctorMarkingDto = dtoDoctor

                sSql = "  INSERT INTO USERDRLINK (US_CODE, DO_CODE, DEPT_NAME, US_TYPE,UD_MHCODE,UDC_OPIP)"
                sSql = sSql & " VALUES ( ?,?,'GE','D',?"
                sSql = sSql & ",? )"
                cmd.Parameters.Clear()
                cmd.Parameters.AddWithValue("?", sUserCode)
                ' Convert.ToString turns a Nothing DoCode or usType into an empty string instead
                ' of failing.
                cmd.Parameters.AddWithValue("?", Convert.ToString(dtod.DoCode))
                cmd.Parameters.AddWithValue("?", If(MhCode, ""))
                cmd.Parameters.AddWithValue("?", Convert.ToString(dtod.usType))
                cmd.CommandText = sSql
                cmd.ExecuteNonQuery()
            Next

            ' A Nothing sDefaultDo_Code throws here and rolls back the whole save, including the
            ' links already inserted.
            If sDefaultDo_Code.Trim.Length > 0 Then
                sSql = "Update users set DO_CODE= ? where US_CODE=? "
                cmd.Parameters.Clear()
                cmd.Parameters.AddWithValue("?", sDefaultDo_Code.Trim)
                cmd.Parameters.AddWithValue("?", sUserCode.Trim)
                cmd.CommandText = sSql
                cmd.ExecuteNonQuery()

                ' Deleting before inserting leaves exactly one DEFAULTUSER_CLINIC row for this
                ' user and hospital code once the save commits.
                sSql = "delete from  DEFAULTUSER_CLINIC where us_code=? and MH_CODE=?"
                cmd.Parameters.Clear()
                cmd.Parameters.AddWithValue("?", sUserCode.Trim)
                cmd.Parameters.AddWithValue("?", If(MhCode, ""))
                cmd.CommandText = sSql
                cmd.ExecuteNonQuery()

                sSql = "insert into DEFAULTUSER_CLINIC(US_CODE,MH_CODE,DO_CODE,DUC_EDTUSERCODE,DUC_EDTDATE)values ("
                ' The app server clock is formatted with the invariant culture and parsed by
                ' Oracle with the matching mask. HH and hh24 are both 24-hour, so 14:07:09 is
                ' stored as 14:07:09, not as a morning time.
                sSql = sSql & "?,?,?,?,to_date('" & Date.Now.ToString("dd/MM/yyyy HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy hh24:mi:ss'))"
                cmd.Parameters.Clear()
                cmd.Parameters.AddWithValue("?", sUserCode)
                cmd.Parameters.AddWithValue("?", If(MhCode, ""))
                cmd.Parameters.AddWithValue("?", sDefaultDo_Code)
                ' The editing user comes from the session key "UserCode", so this branch needs a
                ' live request with session state. A missing key binds an empty string.
                cmd.Parameters.AddWithValue("?", Convert.ToString(HttpContext.Current.Session("UserCode")))
                cmd.CommandText = sSql
                cmd.ExecuteNonQuery()

            Else
                ' A blank default clears users.DO_CODE but leaves any existing DEFAULTUSER_CLINIC
                ' row for this hospital code unchanged.
                sSql = "Update users set DO_CODE= '' where US_CODE=? "
                cmd.Parameters.Clear()
                cmd.Parameters.AddWithValue("?", sUserCode.Trim)
                cmd.CommandText = sSql
                cmd.ExecuteNonQuery()
            End If

            ' No delete or insert above is visible to other sessions until this commit. A failure
            ' at any earlier step reaches the Catch and rolls back.
            tran.Commit()
            cn.Close()
            Return True
        Catch ex As Exception
            ' tran is still Nothing when the failure happened before BeginTransaction, for example
            ' when cn.Open throws.
            If tran IsNot Nothing Then
                If tran IsNot Nothing Then tran.Rollback()
            End If
            obj.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , " & "Exception: " & ex.Message & " " & "Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            ' Runs on every path, including the early Return False for an empty user code.
            cmd.Dispose()
            cn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the active doctors linked to a user as DO_CODE, DOC_NAME, DEFADOCTOR ('Y' for the
    ''' user's default doctor), UserOpIp (the link's OPIP) and DocSalutAlias ('Dr.' when no
    ''' salutation joins). MHCode and OPIP narrow the links, and Callfrom chooses how OPIP matches.
    ''' Returns Nothing on error.
    ''' </summary>
    Public Function GetMarkedDoctors(ByVal sUserCode As String, Optional ByVal MHCode As String = "", Optional ByVal OPIP As String = "", Optional ByVal Callfrom As String = "") As DataTable
        Dim obj As New AppSettings
        Dim dt As New DataTable
        Dim cn As New OleDb.OleDbConnection
        Dim cmd As New OleDb.OleDbCommand()
        Dim sSql As String = ""
        Dim sHosapCode As Object

        Try
            cn.ConnectionString = obj.GetConnectionString
            cn.Open()
            cmd.Connection = cn


            sSql = "SELECT HOC_CENTRALHOSPITAL FROM HOSPITAL"
            cmd.CommandText = sSql
            ' ExecuteScalar reads only the first row's flag. No row or a NULL flag becomes an
            ' empty string, which skips the DOCTOR_MULTI join below.
            sHosapCode = Convert.ToString(cmd.ExecuteScalar())

            ' DECODE yields 'Y' only when the user's DO_CODE equals the linked doctor. For
            ' example, a user whose default is D1 and who is linked to D1 and D2 gets D1 'Y' and
            ' D2 'N'. A missing users row or a null default gives 'N' for every doctor.
            sSql = " select  B.DO_CODE, A.DOC_NAME,DECODE(NVL(C.DO_CODE,'N'),B.DO_CODE,'Y','N') DEFADOCTOR,B.UDC_OPIP UserOpIp,nvl(D.SAC_ALIAS,'Dr.') as DocSalutAlias "
            sSql = sSql & " from doctor A, USERDRLINK B, Users C,salutation D "
            ' DOCTOR_MULTI is added to FROM here, but its join condition is added in the matching
            ' block further down. Both must stay under the same flag check, or the query becomes a
            ' cross join.
            If sHosapCode = "Y" Then
                sSql = sSql & ",DOCTOR_MULTI "
            End If
            sSql = sSql & " where A.DO_CODE= B.DO_CODE and B.US_CODE= C.US_CODE(+) and US_TYPE='D' and nvl(A.doc_status,'N')='Y'  "
            sSql = sSql & " AND A.SA_CODE = D.SA_CODE(+) "
            sSql = sSql & "and B.US_CODE=?"
            ' Each optional clause below appends its text and adds its parameter together. This
            ' keeps the "?" markers and the parameter list in the same order.
            cmd.Parameters.AddWithValue("?", sUserCode.Trim)

            If MHCode <> "" Then
                sSql = sSql & "AND B.UD_MHCODE=? "
                cmd.Parameters.AddWithValue("?", MHCode)
            End If
            If OPIP <> "" Then
                ' With "SET", only links stored with exactly this OPIP match. Otherwise
                ' nvl(B.UDC_OPIP,?)=? also accepts links with a null OPIP, which is why the value
                ' is bound twice. For example, OPIP "OP" returns OP and null-OPIP links but not IP
                ' links.
                If Callfrom = "SET" Then
                    sSql = sSql & "AND B.UDC_OPIP =? "
                    cmd.Parameters.AddWithValue("?", OPIP)
                Else
                    sSql = sSql & "AND nvl(B.UDC_OPIP,?)=? "
                    cmd.Parameters.AddWithValue("?", OPIP)
                    cmd.Parameters.AddWithValue("?", OPIP)
                End If
            End If

            If sHosapCode = "Y" Then

                ' Here a null DOCTOR_MULTI status counts as active, while a null A.doc_status
                ' above counts as inactive. Without MHCode, the subquery takes HOSPITAL's HO_CODE.
                ' Oracle rejects that subquery if HOSPITAL holds more than one row, which ends in
                ' the Catch and returns Nothing.
                If MHCode.Trim.Length > 0 Then
                    sSql = sSql & " AND A.DO_CODE = DOCTOR_MULTI.DO_CODE AND DOCTOR_MULTI.MH_CODE=? AND NVL(DOCTOR_MULTI.DOC_STATUS,'Y')='Y'"
                    cmd.Parameters.AddWithValue("?", MHCode.Trim)
                Else
                    sSql = sSql & " AND A.DO_CODE = DOCTOR_MULTI.DO_CODE AND DOCTOR_MULTI.MH_CODE=(SELECT HO_CODE FROM HOSPITAL) AND NVL(DOCTOR_MULTI.DOC_STATUS,'Y')='Y'"
                End If

            End If

            cmd.CommandText = sSql
            Using dr = cmd.ExecuteReader()
                dt.Load(dr)
            End Using
            cn.Close()
            Return dt
        Catch ex As Exception
            obj.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , " & "Exception: " & ex.Message & " " & "Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            cn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns code and name for every active doctor in vw_doctor, treating a null status as
    ''' inactive. It filters on MH_CODE only when MHCode is non-empty. The query has no ORDER BY, so
    ''' rows come back in whatever order the database returns them. Returns Nothing on error.
    ''' </summary>
    Public Function GetAllDoctors(ByVal sUserCode As String, Optional ByVal MHCode As String = "", Optional ByVal OPIP As String = "", Optional ByVal Callfrom As String = "") As DataTable
        Dim obj As New AppSettings
        Dim dt As New DataTable
        Dim cn As New OleDb.OleDbConnection
        Dim cmd As New OleDb.OleDbCommand()
        Dim sSql As String = ""
        Try
            cn.ConnectionString = obj.GetConnectionString
            cn.Open()
            cmd.Connection = cn

            sSql = " select  vw_doctor.DO_CODE, vw_doctor.DOC_NAME "
            sSql = sSql & " from vw_doctor  where   nvl(vw_doctor.DOC_STATUS,'N')='Y'  "
            If MHCode <> "" Then
                sSql = sSql & "AND vw_doctor.MH_CODE=? "
                cmd.Parameters.AddWithValue("?", MHCode)
            End If

            cmd.CommandText = sSql
            Using dr = cmd.ExecuteReader()
                dt.Load(dr)
            End Using
            cn.Close()
            Return dt
        Catch ex As Exception
            obj.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , " & "Exception: " & ex.Message & " " & "Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            cn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the e-claim key/value rows for the hospital code held in the session key "HoCode",
    ''' so it needs a live request with session state. A missing key binds an empty string. PARAMID
    ''' is upper-cased, so callers can look keys up in upper case whatever case is stored. Returns
    ''' Nothing on error.
    ''' </summary>
    Public Function GetEClaimSettings() As DataTable
        Dim obj As New AppSettings
        Dim dt As New DataTable
        Dim cn As New OleDb.OleDbConnection
        Dim cmd As New OleDb.OleDbCommand()
        Dim sSql As String = ""
        Try
            cn.ConnectionString = obj.GetConnectionString
            cn.Open()
            cmd.Connection = cn
            sSql = " SELECT UPPER(PARAMID) PARAMID, PARAMVALUE  FROM ECLAIMSETTINGS where ESC_mhcode=? "
            cmd.Parameters.AddWithValue("?", Convert.ToString(HttpContext.Current.Session("HoCode")))
            cmd.CommandText = sSql
            Using dr = cmd.ExecuteReader()
                dt.Load(dr)
            End Using
            cn.Close()
            Return dt
        Catch ex As Exception
            obj.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , " & "Exception: " & ex.Message & " " & "Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            cn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns active OPD entries ordered by description, optionally narrowed to one hospital code
    ''' and one OPD code, each bound trimmed. Returns Nothing on error.
    ''' </summary>
    Public Function GetOPDTypes(Optional ByVal sHospitalCode As String = "", Optional ByVal sOPDCode As String = "") As DataTable
        Dim obj As New AppSettings
        Dim dt As New DataTable
        Dim cn As New OleDb.OleDbConnection
        Dim cmd As New OleDb.OleDbCommand()
        Dim sSql As String = ""
        Try
            cn.ConnectionString = obj.GetConnectionString
            cn.Open()
            cmd.Connection = cn
            sSql = " SELECT  "
            sSql = sSql & " OPDC_CODE, OPDC_DESC, OPDC_ALIAS,  OPC_MHCODE "
            sSql = sSql & " FROM OPDMASTER "
            sSql = sSql & " where OPDC_STATUS='Y'"
            If sHospitalCode.Trim.Length > 0 Then
                sSql = sSql & " and OPC_MHCODE=? "
                cmd.Parameters.AddWithValue("?", sHospitalCode.Trim)
            End If
            If sOPDCode.Length > 0 Then
                sSql = sSql & " and OPDC_CODE=? "
                cmd.Parameters.AddWithValue("?", sOPDCode.Trim)
            End If
            sSql = sSql & "  ORDER BY OPDC_DESC  "
            cmd.CommandText = sSql
            Using dr = cmd.ExecuteReader()
                dt.Load(dr)
            End Using
            cn.Close()
            Return dt
        Catch ex As Exception
            obj.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , " & "Exception: " & ex.Message & " " & "Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            cn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns active nationalities ordered by name. sFilter is a substring match on the name and
    ''' NationCode an exact match on the code, and both are upper-cased before binding. drop "T",
    ''' the default, caps the result at 30 rows, while any other value returns all matches. Returns
    ''' Nothing on error.
    ''' </summary>
    Public Function GetNationality(Optional ByVal sFilter As String = "", Optional ByVal drop As String = "T", Optional ByVal NationCode As String = "") As DataTable
        Dim obj As New AppSettings
        Dim dt As New DataTable
        Dim cn As New OleDb.OleDbConnection
        Dim cmd As New OleDb.OleDbCommand()
        Dim sSql As String = ""
        Try
            cn.ConnectionString = obj.GetConnectionString
            cn.Open()
            cmd.Connection = cn
            sSql = "   SELECT NC_CODE, NCC_NATION, NCC_ALIAS "
            sSql = sSql & "    FROM NATIONALITY "
            sSql = sSql & "  WHERE NCC_ACTIVE = 'Y' "
            If sFilter.Trim.Length > 0 Then
                ' The wildcards are concatenated in SQL, so the filter text itself stays a bound
                ' value. For example, "ind" binds "IND" and matches names containing IND.
                sSql = sSql & " And NCC_NATION like '%' || ? || '%'"
                cmd.Parameters.AddWithValue("?", sFilter.ToUpper)
            End If
            If NationCode.Trim.Length > 0 Then
                sSql = sSql & " And NC_CODE =?"
                cmd.Parameters.AddWithValue("?", NationCode.ToUpper)
            End If
            sSql = sSql & "  ORDER BY NCC_NATION  "
            ' The ordered query has to be wrapped because Oracle assigns ROWNUM before ORDER BY in
            ' the same query. The outer query therefore takes the first 30 rows after sorting, not
            ' 30 arbitrary rows.
            If drop = "T" Then sSql = "SELECT * FROM (" & sSql & ") WHERE ROWNUM <= 30"
            cmd.CommandText = sSql
            Using dr = cmd.ExecuteReader()
                dt.Load(dr)
            End Using
            cn.Close()
            Return dt
        Catch ex As Exception
            obj.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , " & "Exception: " & ex.Message & " " & "Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            cn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Active districts matching the filter, always capped at the first 30 by name. Returns
    ''' Nothing on error.
    ''' </summary>
    Public Function GetDistrict(Optional ByVal sFilter As String = "") As DataTable
        Dim obj As New AppSettings
        Dim dt As New DataTable
        Dim cn As New OleDb.OleDbConnection
        Dim cmd As New OleDb.OleDbCommand()
        Dim sSql As String = ""
        Try
            cn.ConnectionString = obj.GetConnectionString
            cn.Open()
            cmd.Connection = cn
            ' The columns are aliased, so callers read DistrictCode, District, DistAlias and
            ' StateCode rather than the table's column names.
            sSql = "SELECT DT_CODE DistrictCode,DT_DESC District,DT_ALIAS DistAlias,ST_CODE StateCode "
            sSql = sSql & " FROM DISTRICT  "
            sSql = sSql & " WHERE DTC_STATUS = 'Y' "
            If sFilter.Trim.Length > 0 Then
                sSql = sSql & " And DT_DESC like '%' || ? || '%'  "
                cmd.Parameters.AddWithValue("?", sFilter.ToUpper)
            End If
            sSql = sSql & "ORDER BY DT_DESC ASC"
            sSql = "SELECT * FROM (" & sSql & ") WHERE ROWNUM <= 30"
            cmd.CommandText = sSql
            Using dr = cmd.ExecuteReader()
                dt.Load(dr)
            End Using
            cn.Close()
            Return dt
        Catch ex As Exception
            obj.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , " & "Exception: " & ex.Message & " " & "Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            cn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Active regions. drop "T" caps the result at the first 30 by name. Returns Nothing on
    ''' error.
    ''' </summary>
    Public Function GetRegion(Optional ByVal sFilter As String = "", Optional ByVal drop As String = "T") As DataTable
        Dim obj As New AppSettings
        Dim dt As New DataTable
        Dim cn As New OleDb.OleDbConnection
        Dim cmd As New OleDb.OleDbCommand()
        Dim sSql As String = ""
        Try
            cn.ConnectionString = obj.GetConnectionString
            cn.Open()
            cmd.Connection = cn
            sSql = "SELECT RG_CODE,RGC_DESC,RGC_ALIAS,RGC_PIN"
            sSql = sSql & " FROM REGION"
            sSql = sSql & " WHERE RGC_STATUS = 'Y' "
            If sFilter.Trim.Length > 0 Then
                ' Same bound substring match as in GetNationality, with the filter upper-cased
                ' before binding.
                sSql = sSql & " And RGC_DESC like '%' || ? || '%'"
                cmd.Parameters.AddWithValue("?", sFilter.ToUpper)
            End If
            sSql = sSql & "ORDER BY REGION.RGC_DESC ASC"
            If drop = "T" Then sSql = "SELECT * FROM (" & sSql & ") WHERE ROWNUM <= 30"
            cmd.CommandText = sSql
            Using dr = cmd.ExecuteReader()
                dt.Load(dr)
            End Using
            cn.Close()
            Return dt
        Catch ex As Exception
            obj.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , " & "Exception: " & ex.Message & " " & "Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            cn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns active states ordered by name, optionally narrowed by a name substring and a country
    ''' code. No row cap is added, so every match is returned. Returns Nothing on error.
    ''' </summary>
    Public Function GetState(Optional ByVal sFilter As String = "", Optional ByVal drop As String = "T", Optional ByVal NC_CODE As String = "") As DataTable
        Dim obj As New AppSettings
        Dim dt As New DataTable
        Dim cn As New OleDb.OleDbConnection
        Dim cmd As New OleDb.OleDbCommand()
        Dim sSql As String = ""
        Try
            cn.ConnectionString = obj.GetConnectionString
            cn.Open()
            cmd.Connection = cn
            sSql = "SELECT ST_CODE,ST_DESC,ST_ALIAS,NC_CODE"
            sSql = sSql & " FROM STATE"
            sSql = sSql & " WHERE STC_STATUS = 'Y' "
            If sFilter.Trim.Length > 0 Then
                sSql = sSql & " And ST_DESC like '%' || ? || '%'"
                cmd.Parameters.AddWithValue("?", sFilter.ToUpper)
            End If
            If NC_CODE.Trim.Length > 0 Then
                ' Both sides are upper-cased, so a stored "ab" and a passed "AB" match each other.
                sSql = sSql & " And upper(NC_CODE) =?"
                cmd.Parameters.AddWithValue("?", NC_CODE.ToUpper)
            End If
            sSql = sSql & "ORDER BY STATE.ST_DESC ASC"
            cmd.CommandText = sSql
            Using dr = cmd.ExecuteReader()
                dt.Load(dr)
            End Using
            cn.Close()
            Return dt
        Catch ex As Exception
            obj.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , " & "Exception: " & ex.Message & " " & "Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            cn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Active organisations matching the filter, always capped at the first 30 by name. Returns
    ''' Nothing on error.
    ''' </summary>
    Public Function GetOrganisation(Optional ByVal sFilter As String = "") As DataTable
        Dim obj As New AppSettings
        Dim dt As New DataTable
        Dim cn As New OleDb.OleDbConnection
        Dim cmd As New OleDb.OleDbCommand()
        Dim sSql As String = ""
        Try
            cn.ConnectionString = obj.GetConnectionString
            cn.Open()
            cmd.Connection = cn
            ' The columns are aliased, so callers read OrganisationCode, Organisation and
            ' OrganisationAlias.
            sSql = "SELECT OR_CODE OrganisationCode, ORC_DESC Organisation,ORC_ALIAS OrganisationAlias"
            sSql = sSql & " FROM ORGANISATION"
            sSql = sSql & " WHERE ORC_STATUS ='Y'  "
            If sFilter.Trim.Length > 0 Then
                sSql = sSql & " And ORC_DESC like '%' || ? || '%'"
                cmd.Parameters.AddWithValue("?", sFilter.ToUpper)
            End If
            sSql = sSql & " ORDER BY ORC_DESC"
            sSql = "SELECT * FROM (" & sSql & ") WHERE ROWNUM <= 30"
            cmd.CommandText = sSql
            Using dr = cmd.ExecuteReader()
                dt.Load(dr)
            End Using
            cn.Close()
            Return dt
        Catch ex As Exception
            obj.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , " & "Exception: " & ex.Message & " " & "Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            cn.Dispose()
        End Try
    End Function
#End Region
End Class
