' Reads lookup and check data for the theater screens from an Oracle database over OLE DB. It
' covers users, cancel reasons, a cancel-remark setting, possible duplicate patients, surgery
' positions, doctors by department and equipment templates. Each public method opens its own
' connection from AppSettings.GetConnectionString and builds SQL with positional ? placeholders,
' binding values with AddWithValue in the order the placeholders appear. It then loads a reader
' into a DataTable or reads a scalar, and closes and disposes in Finally. Errors are logged
' through SaveTextToFile and end in Nothing or False instead of an exception. GetUsers and
' GetDoctorByDepartment first read HOC_CENTRALHOSPITAL and use a multi-site query when it is Y.
Imports System.Data.OleDb
Imports System.Web
Imports Cylaza.Sysatro.CAS.Core

Partial Public Class TheaterDAL

    ''' <summary>
    ''' Returns active users (US_CODE, USC_NAME) whose name contains Word, ignoring case and
    ''' surrounding blanks; a blank Word returns every active user in scope. A Nothing Word makes
    ''' Word.Trim throw, which is logged and yields Nothing.
    ''' </summary>
    Public Function GetUsers(Word As String) As DataTable
        Dim objClassApplicationSettings As New AppSettings
        Dim odbCon As New OleDbConnection()
        Dim odbCmd As New OleDbCommand()
        Dim odt As New DataTable
        Dim strSql As String = ""

        Try
            odbCon.ConnectionString = objClassApplicationSettings.GetConnectionString()
            odbCon.Open()
            odbCmd.Connection = odbCon
            ' HOSPITAL is read without a WHERE, so the flag comes from the first row returned;
            ' with no row ExecuteScalar gives Nothing, Convert.ToString turns it into "", and the
            ' single-site branch runs.
            strSql = "select HOC_CENTRALHOSPITAL from hospital "

            odbCmd.CommandText = strSql
            Dim dbvalue As Object = Convert.ToString(odbCmd.ExecuteScalar())
            If dbvalue = "Y" Then
                ' For a central hospital, users are limited to those linked in USERCLINICS to the
                ' site in Session("HoCode"); that value must be bound before the optional name
                ' filter because OLE DB binds by position, not by name.
                strSql = " SELECT USERS.US_CODE, USERS.USC_NAME "
                strSql &= "  FROM users, userclinics "
                strSql &= " WHERE     USERS.US_CODE = USERCLINICS.US_CODE "
                strSql &= "       AND userclinics.mh_code = ? "
                odbCmd.Parameters.AddWithValue("?", CStr(HttpContext.Current.Session("HoCode")) & "")

                If Word.Trim.Length > 0 Then
                    ' Upper-casing both sides makes the match case-insensitive, e.g. Word " smi "
                    ' binds "SMI" and matches a USC_NAME of "Smith" as "SMITH"; the '%' || ? ||
                    ' '%' concatenation wraps the bound value in wildcards on the server.
                    strSql &= " and upper(USERS.USC_NAME) like '%' || ? || '%'"
                    odbCmd.Parameters.AddWithValue("?", Word.Trim.ToUpper)
                End If
                strSql &= "       AND USERS.USC_STATUS = 'Y' "
            Else
                strSql = " SELECT USERS.US_CODE, USERS.USC_NAME "
                strSql &= "  FROM users "
                strSql &= " WHERE     USERS.USC_STATUS = 'Y'  "
                If Word.Trim.Length > 0 Then
                    strSql &= "  and upper(USERS.USC_NAME) like '%' || ? || '%'"
                    odbCmd.Parameters.AddWithValue("?", Word.Trim.ToUpper)
                End If
            End If


            ' The command object is reused after the flag query; that query had no parameters, so
            ' Parameters holds only the values added for this second statement.
            odbCmd.CommandText = strSql

            Using odrDtr As OleDbDataReader = odbCmd.ExecuteReader()
                odt.Load(odrDtr)
            End Using
            odbCon.Close()
            Return odt
        Catch ex As Exception
            ' The log entry includes HttpContext.Current.Request.RawUrl, so this Catch expects to
            ' run inside an HTTP request; the partly filled table is dropped and Nothing is
            ' returned.
            objClassApplicationSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , " & "Exception: " & ex.Message() & " " & "Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            ' Finally runs even after a Return in Try or Catch, and closing an already closed
            ' connection has no effect, so the earlier Close and this one can both run.
            odbCon.Close()
            odbCmd.Dispose()
            odbCon.Dispose()
            objClassApplicationSettings = Nothing
        End Try

    End Function
    ''' <summary>
    ''' Returns MHC_CANCELREMFROMMASTER for the site MhCode, with NVL turning a null column into
    ''' "N". A Nothing MhCode throws at Trim and, like a database error, is logged and returns
    ''' Nothing.
    ''' </summary>
    Public Function getRemarkAutomated(ByVal MhCode As String) As String
        Dim objClassApplicationSettings As New AppSettings
        Dim odbCon As New OleDbConnection()
        Dim odbCmd As New OleDbCommand()
        Dim odt As New DataTable
        Dim strSql As String = ""

        Try
            odbCon.ConnectionString = objClassApplicationSettings.GetConnectionString()
            odbCon.Open()
            odbCmd.Connection = odbCon
            strSql = " SELECT NVL (multihospital.MHC_CANCELREMFROMMASTER, 'N') "
            strSql &= "          MHC_CANCELREMFROMMASTER "
            strSql &= "  FROM multihospital "
            strSql &= " WHERE MULTIHOSPITAL.MH_CODE = ? "
            odbCmd.Parameters.AddWithValue("?", MhCode.Trim)
            odbCmd.CommandText = strSql
            ' ExecuteScalar reads only the first column of the first row returned, so more than
            ' one row for the same MH_CODE does not fail.
            Return CStr(odbCmd.ExecuteScalar)
        Catch ex As Exception
            objClassApplicationSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , " & "Exception: " & ex.Message() & " " & "Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            odbCon.Close()
            odbCmd.Dispose()
            odbCon.Dispose()
            objClassApplicationSettings = Nothing
        End Try

    End Function
    ''' <summary>
    ''' Lists active cancel reason descriptions of type ReasonType, optionally narrowed by a
    ''' case-insensitive substring match on Word; ReasonType is trimmed before binding, so " X " and
    ''' "X" select the same rows.
    ''' </summary>
    Public Function GetCancelReason(ReasonType As String, Word As String) As DataTable
        Dim objClassApplicationSettings As New AppSettings
        Dim odbCon As New OleDbConnection()
        Dim odbCmd As New OleDbCommand()
        Dim odt As New DataTable
        Dim strSql As String = ""

        Try
            odbCon.ConnectionString = objClassApplicationSettings.GetConnectionString()
            odbCon.Open()
            odbCmd.Connection = odbCon

            strSql = " SELECT CANCELREASON.RSC_DESC "
            strSql &= "  FROM CANCELREASON "
            strSql &= " WHERE     CANCELREASON.RSC_STATUS = 'Y' "
            strSql &= "       AND CANCELREASON.RSC_TYPE = ? "
            odbCmd.Parameters.AddWithValue("?", ReasonType.Trim())
            ' The type value is always bound first and the text filter second, matching the order
            ' of the ? marks in the SQL.
            If Word.Trim.Length > 0 Then
                strSql &= "       AND UPPER (CANCELREASON.RSC_DESC) LIKE '%' || ? || '%' "
                odbCmd.Parameters.AddWithValue("?", Word.Trim.ToUpper)
            End If


            odbCmd.CommandText = strSql

            Using odrDtr As OleDbDataReader = odbCmd.ExecuteReader()
                odt.Load(odrDtr)
            End Using
            odbCon.Close()
            Return odt
        Catch ex As Exception
            objClassApplicationSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , " & "Exception: " & ex.Message() & " " & "Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            odbCon.Close()
            odbCmd.Dispose()
            odbCon.Dispose()
            objClassApplicationSettings = Nothing
        End Try

    End Function
    ''' <summary>
    ''' Looks for existing patients matching PatientDto: the name contained in FIRSTNAME or
    ''' PTC_PTNAME, the same date of birth and the same sex code. An empty table means no match was
    ''' found, while Nothing means the lookup failed.
    ''' </summary>
    Public Function ValidateDuplicatePatient(PatientDto As PatientDto) As DataTable
        Dim objClassApplicationSettings As New AppSettings
        Dim odbCon As New OleDbConnection()
        Dim odbCmd As New OleDbCommand()
        Dim dt As New DataTable
        Dim strSql As String = ""
        Try
            odbCon.ConnectionString = objClassApplicationSettings.GetConnectionString()
            odbCon.Open()
            odbCmd.Connection = odbCon
            strSql = "SELECT "
            strSql += "  PT_NO, "
            strSql += "  PTC_PTNAME, "
            strSql += "  PTD_DOB, "
            strSql += "  PTC_SEX, "
            strSql += "  ( "
            strSql += "    CASE "
            ' The CASE maps F to FEMALE and M to MALE; any other code, or null, has no ELSE branch
            ' and gives a null GENDER.
            strSql += "      WHEN PTC_SEX = 'F' "
            strSql += "      THEN 'FEMALE' "
            strSql += "      WHEN PTC_SEX = 'M' "
            strSql += "      THEN 'MALE' "
            ' NVL falls back to PTC_LOADD1 when PTC_PRADD1 is null, and the result keeps the
            ' column name PTC_PRADD1, so callers read one column either way.
            strSql += "    END ) GENDER,PTD_DOB,NVL(PTC_PRADD1,PTC_LOADD1) PTC_PRADD1 "
            strSql += "FROM "
            strSql += "  PATIENT "
            strSql += "WHERE "
            strSql += "  (UPPER(FIRSTNAME) LIKE '%' || ? || '%' OR UPPER(PTC_PTNAME) LIKE '%' || ? || '%' ) "
            ' The name is bound twice because each ? is its own positional parameter, one for the
            ' FIRSTNAME test and one for PTC_PTNAME. The name is not trimmed, so any leading or
            ' trailing blanks are part of the pattern, and a Nothing PtFullName throws here and is
            ' logged.
            odbCmd.Parameters.AddWithValue("?", PatientDto.PtFullName.ToUpper)
            odbCmd.Parameters.AddWithValue("?", PatientDto.PtFullName.ToUpper)
            strSql += "AND PTD_DOB = TO_DATE(?, 'dd/MM/yyyy') "
            ' The birth date is passed to GetDateString with the same dd/MM/yyyy pattern as the
            ' TO_DATE mask, so the text and the mask agree on day, month and year order; a Nothing
            ' result is replaced by an empty string.
            odbCmd.Parameters.AddWithValue("?", If((New ClassDbFunctions).GetDateString(PatientDto.PtDOB, "dd/MM/yyyy"), ""))
            strSql += "AND PTC_SEX = ?"
            ' PtGender is compared directly with PTC_SEX, so it must hold the stored code (such as
            ' F or M seen in the CASE above), not the GENDER text; Nothing becomes an empty
            ' string.
            odbCmd.Parameters.AddWithValue("?", If(PatientDto.PtGender, ""))

            odbCmd.CommandText = strSql
            Using objDr As OleDbDataReader = odbCmd.ExecuteReader()
                dt.Load(objDr)
            End Using
            odbCon.Close()
            Return dt
        Catch ex As Exception
            objClassApplicationSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , " & "Exception: " & ex.Message() & " " & "Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            odbCon.Close()
            odbCmd.Dispose()
            odbCon.Dispose()
            objClassApplicationSettings = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Returns SS_CODE and SSC_DESC of active surgery positions in no set order;
    ''' NVL(SSC_STATUS,'Y') counts a null status as active, the opposite default from
    ''' GetEquipmentTemplateMaster.
    ''' </summary>
    Public Function GetSurgeryPositions() As DataTable
        Dim objClassApplicationSettings As New AppSettings
        Dim odbCon As New OleDbConnection()
        Dim odbCmd As New OleDbCommand()
        Dim odt As New DataTable
        Dim strSql As String = ""
        Try
            odbCon.ConnectionString = objClassApplicationSettings.GetConnectionString()
            odbCon.Open()
            odbCmd.Connection = odbCon
            strSql = "SELECT "
            strSql += "  SS_CODE, "
            strSql += "  SSC_DESC "
            strSql += "FROM "
            strSql += "  SURGERYPOSITION "
            strSql += "WHERE "
            strSql += "  NVL(SSC_STATUS,'Y')='Y'"

            odbCmd.CommandText = strSql

            Using odrDtr As OleDbDataReader = odbCmd.ExecuteReader()
                odt.Load(odrDtr)
            End Using
            odbCon.Close()
            Return odt
        Catch ex As Exception
            objClassApplicationSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , " & "Exception: " & ex.Message() & " " & "Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            odbCon.Close()
            odbCmd.Dispose()
            odbCon.Dispose()
            objClassApplicationSettings = Nothing
        End Try

    End Function
    ''' <summary>
    ''' True when at least one PATSURGERY row carries this booking's TB_SLNO. Any error is logged
    ''' and also returns False, so a failed lookup looks the same as a booking with no surgery row.
    ''' </summary>
    Public Function IsSurgeryCompleted(TheatBookingID As String) As Boolean
        Dim objClassApplicationSettings As New AppSettings
        Dim odbCon As New OleDbConnection()
        Dim odbCmd As New OleDbCommand()
        Dim odt As New DataTable
        Dim strSql As String = ""
        Try
            odbCon.ConnectionString = objClassApplicationSettings.GetConnectionString()
            odbCon.Open()
            odbCmd.Connection = odbCon

            strSql = "select tb_slno from patsurgery where tb_slno=?"
            odbCmd.Parameters.AddWithValue("?", If(TheatBookingID, ""))
            odbCmd.CommandText = strSql
            Using dr As OleDbDataReader = odbCmd.ExecuteReader()
                odt.Load(dr)
            End Using
            odbCon.Close()
            If Not IsNothing(odt) And odt.Rows.Count > 0 Then
                Return True
            End If
            Return False
        Catch ex As Exception
            objClassApplicationSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , " & "Exception: " & ex.Message() & " " & "Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")

            Return False
        Finally
            odbCon.Close()
            odbCmd.Dispose()
            odbCon.Dispose()
            objClassApplicationSettings = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Lists doctors in departments whose DPC_DPTYPE equals DeptType, sorted by display name.
    ''' SelDocCode excludes doctors already chosen and SearchVal narrows by name, and each is
    ''' skipped when empty. On a central hospital the status and site come from DOCTOR_MULTI for
    ''' HoCode; otherwise DOC_STATUS is used and HoCode is ignored.
    ''' </summary>
    Public Function GetDoctorByDepartment(DeptType As String, HoCode As String, Optional SelDocCode As String = "", Optional SearchVal As String = "") As DataTable
        Dim odtDoctors As New DataTable
        Dim objClassApplicationSettings As New AppSettings
        Dim odbCmd As New OleDbCommand
        Dim odbCon As New OleDbConnection()
        Dim strSql As String = ""

        Try

            odbCon.ConnectionString = objClassApplicationSettings.GetConnectionString()
            odbCon.Open()
            odbCmd.Connection = odbCon

            strSql = "SELECT HOC_CENTRALHOSPITAL FROM HOSPITAL"
            odbCmd.CommandText = strSql

            Dim dbvalue As Object = Convert.ToString(odbCmd.ExecuteScalar())

            If dbvalue = "Y" Then
                strSql = "SELECT DOCTOR.DO_CODE, "
                ' SALUTATION is outer-joined with (+), so a doctor without a salutation row still
                ' appears and NVL supplies 'Dr.'; with INITCAP a stored name XYZ with no alias
                ' shows as "Dr. Xyz".
                strSql &= "  INITCAP(NVL(SALUTATION.SAC_ALIAS,'Dr.')) "
                strSql &= "  ||' ' "
                strSql &= "  || INITCAP(DOCTOR.DOC_NAME) DOC_NAME, "
                strSql &= "  INITCAP(SPECIALITY.SPC_DESC) SPECIALITY, "
                strSql &= "  DOCTOR.DOC_MOBILE, "

                strSql &= "  department.DPC_DPTYPE "
                strSql &= "FROM doctor, DOCTOR_MULTI, "
                strSql &= "  speciality, "
                strSql &= "  department, "
                strSql &= "  SALUTATION "
                strSql &= "WHERE   "

                ' In this branch DOCTOR_MULTI supplies both the active flag and the site code, so
                ' the same doctor can be listed for one site and left out for another.
                strSql &= "          DOCTOR.DO_CODE=DOCTOR_MULTI.DO_CODE "
                strSql &= "          AND doctor.sp_code     = speciality.sp_code "
                strSql &= "AND speciality.dp_code   = department.dp_code "
                strSql &= "AND DOCTOR.SA_CODE       = SALUTATION.SA_CODE(+) "
                strSql &= "AND department.DPC_DPTYPE=? "
                odbCmd.Parameters.AddWithValue("?", If(DeptType, ""))
                strSql &= "AND DOCTOR_MULTI.DOC_STATUS           ='Y'"
                strSql &= "          AND DOCTOR_MULTI.MH_CODE=? "
                odbCmd.Parameters.AddWithValue("?", If(HoCode, ""))
                If SelDocCode <> "" Then
                    ' AddCodeListParameters adds its values at this point, after DeptType and
                    ' HoCode and before SearchVal, which is where its placeholders sit in the SQL;
                    ' calling it after the search filter would shift every later value.
                    strSql &= "AND DOCTOR.DO_CODE  NOT IN (" & AddCodeListParameters(odbCmd, SelDocCode) & ") "
                End If
                If SearchVal <> "" Then
                    ' SearchVal is bound as given, without the Trim and ToUpper that the other
                    ' searches in this class apply.
                    strSql &= " AND (DOC_NAME LIKE '%' || ? || '%')"
                    odbCmd.Parameters.AddWithValue("?", SearchVal)
                End If
                strSql &= "  ORDER BY  DOC_NAME ASC "
            Else


                strSql = "SELECT DOCTOR.DO_CODE, "
                strSql &= "  INITCAP(NVL(SALUTATION.SAC_ALIAS,'Dr.')) "
                strSql &= "  ||' ' "
                strSql &= "  || INITCAP(DOCTOR.DOC_NAME) DOC_NAME, "
                strSql &= "  INITCAP(SPECIALITY.SPC_DESC) SPECIALITY, "
                strSql &= "  DOCTOR.DOC_MOBILE, "

                strSql &= "  department.DPC_DPTYPE "
                strSql &= "FROM doctor, "
                strSql &= "  speciality, "
                strSql &= "  department, "
                strSql &= "  SALUTATION "
                strSql &= "WHERE doctor.sp_code     = speciality.sp_code "
                strSql &= "AND speciality.dp_code   = department.dp_code "
                strSql &= "AND DOCTOR.SA_CODE       = SALUTATION.SA_CODE(+) "
                strSql &= "AND department.DPC_DPTYPE=? "
                odbCmd.Parameters.AddWithValue("?", If(DeptType, ""))
                strSql &= "AND DOC_STATUS           ='Y'"
                If SelDocCode <> "" Then
                    strSql &= "AND DOCTOR.DO_CODE  NOT IN (" & AddCodeListParameters(odbCmd, SelDocCode) & ") "
                End If
                If SearchVal <> "" Then
                    strSql &= " AND (DOC_NAME LIKE '%' || ? || '%')"
                    odbCmd.Parameters.AddWithValue("?", SearchVal)
                End If
                strSql &= "  ORDER BY  DOC_NAME ASC "
            End If

            odbCmd.CommandText = strSql

            Using odrDoc As OleDbDataReader = odbCmd.ExecuteReader()
                odtDoctors.Load(odrDoc)
            End Using

            ' The connection is not closed before this Return; the Dispose call in Finally closes
            ' it.
            Return odtDoctors
        Catch ex As Exception
            objClassApplicationSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , " & "Exception: " & ex.Message() & " " & "Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            odbCmd.Dispose()
            odbCon.Dispose()
        End Try

    End Function
    ''' <summary>
    ''' Returns active equipment templates sorted by ETC_DESC; NVL(ETC_STATUS,'N') treats a null
    ''' status as inactive. It returns Nothing both when no template exists and when the query
    ''' fails, so callers get Nothing rather than an empty table.
    ''' </summary>
    Public Function GetEquipmentTemplateMaster() As DataTable
        Dim objClassApplicationSettings As New AppSettings
        Dim odbCon As New OleDbConnection()
        Dim odbCmd As New OleDbCommand()
        Dim odt As New DataTable
        Dim strSql As String = ""
        Try
            odbCon.ConnectionString = objClassApplicationSettings.GetConnectionString()
            odbCon.Open()
            odbCmd.Connection = odbCon
            strSql = "SELECT ETN_SLNO,ETC_DESC FROM EQUIPTEMPLATEMAST WHERE NVL(ETC_STATUS,'N')='Y' ORDER BY ETC_DESC ASC"

            odbCmd.CommandText = strSql

            Using odrDtr As OleDbDataReader = odbCmd.ExecuteReader()
                odt.Load(odrDtr)
            End Using
            odbCon.Close()
            If Not IsNothing(odt) And odt.Rows.Count > 0 Then
                Return odt
            Else
                Return Nothing
            End If

        Catch ex As Exception
            objClassApplicationSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , " & "Exception: " & ex.Message() & " " & "Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            odbCon.Close()
            odbCmd.Dispose()
            odbCon.Dispose()
            objClassApplicationSettings = Nothing
        End Try

    End Function
    ''' <summary>
    ''' Lists the equipment in template TempId together with its type, or returns Nothing when the
    ''' template has no rows or the query fails.
    ''' </summary>
    Public Function GetEquipmentTemplateDetails(ByVal TempId As Integer) As DataTable
        Dim objClassApplicationSettings As New AppSettings
        Dim odbCon As New OleDbConnection()
        Dim odbCmd As New OleDbCommand()
        Dim odt As New DataTable
        Dim strSql As String = ""

        Try
            odbCon.ConnectionString = objClassApplicationSettings.GetConnectionString()
            odbCon.Open()
            odbCmd.Connection = odbCon
            strSql = "SELECT EQUIPTEMPLATEDETL.EQ_CODE, "
            strSql &= "  EQ_NAME, "
            strSql &= "  EQ_TYPE, "
            ' row_number gives 1, 2, 3 in EQ_NAME order, so equipment named Clamp, Drill and Saw
            ' get priorities 1, 2 and 3; Saved and Removed are constant 0 columns present in every
            ' row.
            strSql &= "  row_number() over (order by EQ_NAME ASC)  Priority, "
            strSql &= "  0 Saved, "
            strSql &= "  0 Removed "
            strSql &= "FROM EQUIPTEMPLATEDETL, "
            strSql &= "  EQUIPMENTS, "
            strSql &= "  EQUIPMENT_TYPES "
            strSql &= "WHERE EQUIPTEMPLATEDETL.EQ_CODE = EQUIPMENTS.EQ_CODE "
            strSql &= "AND EQUIPMENTS.EQ_TYPE_CODE     = EQUIPMENT_TYPES.EQ_TYPE_CODE "
            ' TempId is written into the SQL text as its decimal digits instead of a ? parameter,
            ' so 12 produces "ETN_SLNO =12" and no parameter is added.
            strSql &= "AND ETN_SLNO                    =" & TempId & ""


            odbCmd.CommandText = strSql

            Using odrDtr As OleDbDataReader = odbCmd.ExecuteReader()
                odt.Load(odrDtr)
            End Using
            odbCon.Close()
            If Not IsNothing(odt) And odt.Rows.Count > 0 Then
                Return odt
            Else
                Return Nothing
            End If

        Catch ex As Exception
            objClassApplicationSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , " & "Exception: " & ex.Message() & " " & "Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            odbCon.Close()
            odbCmd.Dispose()
            odbCon.Dispose()
            objClassApplicationSettings = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Splits Codes on the three-character separator ',' (quote, comma, quote), adds one positional
    ''' parameter per piece and returns the matching "?,?,..." list for an IN clause; "D1','D2','D3"
    ''' adds D1, D2, D3 and returns "?,?,?", while text without the separator gives one "?".
    ''' StringSplitOptions.None keeps empty pieces, so "D1','" adds D1 and an empty string.
    ''' </summary>
    Private Function AddCodeListParameters(odbCmd As OleDbCommand, Codes As String) As String
        Dim placeholders As New System.Collections.Generic.List(Of String)
        For Each code As String In Codes.Split(New String() {"','"}, StringSplitOptions.None)
            placeholders.Add("?")
            odbCmd.Parameters.AddWithValue("?", code)
        Next
        Return String.Join(",", placeholders)
    End Function

End Class
