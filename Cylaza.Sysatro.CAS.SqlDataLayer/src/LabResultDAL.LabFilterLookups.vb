' Read-only lookup queries for the lab result screens. Each method opens its own OleDb connection
' from AppSettings, builds one SQL string, fills a DataTable or reads a scalar, then closes and
' disposes the command and connection in Finally. Optional arguments add a clause only when they
' are non-empty. Values go in as positional ? parameters, while _filter strings are spliced into
' the SQL text as given, so callers must pass valid SQL fragments. Any failure is logged through
' AppSettings.SaveTextToFile with the request URL and the method returns Nothing, so callers must
' test for Nothing before use. Several methods first read HOSPITAL.HOC_CENTRALHOSPITAL to choose
' between per-hospital data (MULTIHOSPITAL, USERCLINICS) and single-site data.
Imports System
Imports System.Data
Imports System.Data.SqlClient
Imports System.Data.OleDb
Imports System.Reflection
Imports System.Web
Imports Cylaza.Sysatro.CAS.CoreComponents

Partial Public Class LabResultDAL


    ''' <summary>
    ''' Returns the lab outlet code as a string. When HOSPITAL's central flag is "Y" it reads
    ''' LABOUTLET from the active MULTIHOSPITAL row for MH_Code; otherwise it reads it from HOSPITAL
    ''' itself, so MH_Code only matters in central mode. An empty string means no matching row,
    ''' while Nothing means an error was logged.
    ''' </summary>
    Function GetLabOutLet(Optional ByVal MH_Code As String = "") As String

        Dim appSet As New AppSettings
        Dim oleCon As New OleDb.OleDbConnection
        Dim cmd As New OleDb.OleDbCommand
        Dim dt As New DataTable
        Dim strSql As String = ""
        Dim strRes As String
        Dim strCentral As String = ""

        strRes = ""
        Try
            oleCon.ConnectionString = appSet.GetConnectionString()
            oleCon.Open()
            ' The clinical user from AppSettings is stored in sClinicalUser, which is not declared
            ' in this method; nothing here reads it afterwards.
            sClinicalUser = appSet.GetClinicalUser()
            cmd.Connection = oleCon


            strSql = "SELECT HOSPITAL.HOC_CENTRALHOSPITAL FROM HOSPITAL"
            cmd.CommandText = strSql
            Dim retval As Object
            ' Takes the first column of the first HOSPITAL row. If the table is empty, retval is
            ' Nothing, the ToString call below throws, and the Catch returns Nothing.
            retval = cmd.ExecuteScalar()

            ' Only an exact "Y" after trimming selects the multi-hospital lookup; any other value
            ' falls back to HOSPITAL.LABOUTLET.
            If retval.ToString().Trim() = "Y" Then
                strSql = "SELECT LABOUTLET FROM MULTIHOSPITAL WHERE MHC_STATUS='Y' AND MH_CODE=?"
                cmd.CommandText = strSql
                ' OleDb binds by position, so this single value fills the one ? whatever name it
                ' is given.
                cmd.Parameters.AddWithValue("MH_CODE", MH_Code.Trim())
            Else
                strSql = " SELECT HOSPITAL.LABOUTLET FROM HOSPITAL"
                cmd.CommandText = strSql
            End If


            ' Concatenating with "" turns a Nothing scalar (no active MULTIHOSPITAL row for the
            ' code) into an empty string.
            strRes = cmd.ExecuteScalar() & ""
            oleCon.Close()

            Return strRes
        Catch ex As Exception
            appSet.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            oleCon.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Lists procedures from VW_PRODESCRIPTION with a title-cased description, code and group. A
    ''' non-blank _filter is placed raw right after WHERE and may use the alias PD. MH_CODE is then
    ''' attached with WHERE or AND, depending on whether a filter came first. Example: _filter
    ''' "PD.PG_CODE='X'" with MH_CODE "01" gives "... WHERE PD.PG_CODE='X' AND  PD.MH_CODE=?" with
    ''' "01" bound to the ?.
    ''' </summary>
    Function GetProcedure(Optional ByVal MH_CODE As String = "", Optional ByVal _filter As String = "") As DataTable

        Dim appSet As New AppSettings
        Dim oleCon As New OleDb.OleDbConnection
        Dim cmd As New OleDb.OleDbCommand
        Dim dt As New DataTable

        Dim strSql As String = ""
        Dim LISCode As String = ""


        Try
            oleCon.ConnectionString = appSet.GetConnectionString()
            oleCon.Open()
            sClinicalUser = appSet.GetClinicalUser()
            cmd.Connection = oleCon

            strSql = "SELECT initcap(PDC_DESC) PDC_DESC,PD_CODE,PG_CODE FROM VW_PRODESCRIPTION PD  "

            If (_filter.Trim.Length > 0) Then
                strSql = strSql & " WHERE "
                strSql = strSql & _filter.Trim
            End If

            If (MH_CODE.Trim.Length > 0) Then


                ' Without a filter, the MH_CODE test has to open the WHERE clause itself; with
                ' one, it is ANDed onto the filter.
                If (_filter.Trim.Length <= 0) Then
                    strSql = strSql & " WHERE "
                    strSql = strSql & " PD.MH_CODE=?"

                Else
                    strSql = strSql & " AND  PD.MH_CODE=?"

                End If
                cmd.Parameters.AddWithValue("MH_CODE", MH_CODE.Trim)

            End If

            cmd.CommandText = strSql
            Using DR As OleDb.OleDbDataReader = cmd.ExecuteReader()
                dt.Load(DR)
            End Using

            oleCon.Close()
            Return dt
        Catch ex As Exception
            appSet.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            oleCon.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns active hospitals (MHC_STATUS 'Y') with a title-cased description and four address
    ''' lines, sorted by that description. _filter is ANDed on as raw SQL and carries no parameters.
    ''' </summary>
    Function GetMultiHospitals(Optional ByVal _filter As String = "") As DataTable

        Dim appSet As New AppSettings
        Dim oleCon As New OleDb.OleDbConnection
        Dim cmd As New OleDb.OleDbCommand
        Dim dt As New DataTable

        Dim strSql As String = ""
        Dim LISCode As String = ""


        Try
            oleCon.ConnectionString = appSet.GetConnectionString()
            oleCon.Open()
            sClinicalUser = appSet.GetClinicalUser()
            cmd.Connection = oleCon


            strSql = "select MH_CODE,INITCAP(MHC_DESC) MHC_DESC,MHC_ADD1,MHC_ADD2,MHC_ADD3,MHC_ADD4  from multihospital where MHC_STATUS='Y'"


            If (_filter.Trim.Length > 0) Then
                strSql = strSql & " AND "

                strSql = strSql & _filter.Trim
            End If

            strSql = strSql & " order by MHC_DESC"
            cmd.CommandText = strSql
            Using DR As OleDb.OleDbDataReader = cmd.ExecuteReader()
                dt.Load(DR)
            End Using

            oleCon.Close()
            Return dt
        Catch ex As Exception
            appSet.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            oleCon.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns active patient types with a title-cased description. A non-blank ptcode narrows the
    ''' rows to that exact code after trimming.
    ''' </summary>
    Function GetPatientType(Optional ByVal ptcode As String = "") As DataTable

        Dim appSet As New AppSettings
        Dim oleCon As New OleDb.OleDbConnection
        Dim cmd As New OleDb.OleDbCommand
        Dim dt As New DataTable

        Dim strSql As String = ""

        Try
            oleCon.ConnectionString = appSet.GetConnectionString()
            oleCon.Open()
            cmd.Connection = oleCon

            strSql = " select initcap(PTC_DESC) PTC_DESC,PT_CODE from PATTYPE where  PTC_STATUS='Y'"

            If (ptcode.Trim.Length > 0) Then
                strSql = strSql & " and  PT_CODE=?  "
                cmd.Parameters.AddWithValue("PT_CODE", ptcode.Trim())
            End If

            cmd.CommandText = strSql
            Using DR As OleDb.OleDbDataReader = cmd.ExecuteReader()
                dt.Load(DR)
            End Using

            oleCon.Close()
            Return dt
        Catch ex As Exception
            appSet.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            ' Close runs here as well, so the connection is also closed on the error path before
            ' it is disposed.
            oleCon.Close()
            cmd.Dispose()
            oleCon.Dispose()
            appSet = Nothing
        End Try

    End Function
    ''' <summary>
    ''' Returns customers that are active both in CUSTOMER and in their CUSTOMER_MULTI link,
    ''' optionally for one MH_CODE. CUC_INSURANCE defaults to 'N' through NVL when null. The MH_CODE
    ''' clause and its ? come before the raw _filter, which is appended with And, and rows are
    ''' ordered by customer name.
    ''' </summary>
    Function GetCustomerMulti(Optional ByVal _filter As String = "", Optional ByVal MH_CODE As String = "") As DataTable

        Dim appSet As New AppSettings
        Dim oleCon As New OleDb.OleDbConnection
        Dim cmd As New OleDb.OleDbCommand
        Dim dt As New DataTable
        Dim strSql As String = ""

        Try
            oleCon.ConnectionString = appSet.GetConnectionString()
            oleCon.Open()

            cmd.Connection = oleCon
            ' The comma join on CU_CODE yields one row per customer-hospital link. Without
            ' MH_CODE, a customer linked to several hospitals therefore appears once per link.
            strSql = "SELECT CUSTOMER.CU_CODE, CUSTOMER.CUC_NAME,	CUSTOMER.CUC_ALIAS,NVL(CUSTOMER.CUC_INSURANCE ,'N')   CUC_INSURANCE FROM CUSTOMER, CUSTOMER_MULTI  WHERE  CUSTOMER.CU_CODE = CUSTOMER_MULTI.CU_CODE  AND   ( CUSTOMER.CUC_STATUS = 'Y' ) AND ( CUSTOMER_MULTI.CUC_STATUS = 'Y' ) "
            If (MH_CODE.Trim.Length > 0) Then
                strSql = strSql & " AND CUSTOMER_MULTI.MH_CODE = ?  "
                cmd.Parameters.AddWithValue("MH_CODE", MH_CODE.Trim())
            End If
            If _filter.Length > 0 Then
                strSql = strSql & " And " & _filter.Trim
            End If

            strSql = strSql & " ORDER BY CUSTOMER.CUC_NAME ASC "
            cmd.CommandText = strSql
            Using DR As OleDb.OleDbDataReader = cmd.ExecuteReader()
                dt.Load(DR)
            End Using
            oleCon.Close()
            Return dt
        Catch ex As Exception
            appSet.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oleCon.Close()
            cmd.Dispose()
            oleCon.Dispose()
            appSet = Nothing
        End Try

    End Function
    ''' <summary>
    ''' Doctor counterpart of GetCustomerMulti. It returns doctors active in both DOCTOR and
    ''' DOCTOR_MULTI, optionally limited to one MH_CODE, with the raw _filter ANDed after it and
    ''' rows ordered by doctor name. When MH_CODE is blank, a doctor linked to several hospitals is
    ''' repeated once per link.
    ''' </summary>
    Function GetDocotrMulti(Optional ByVal _filter As String = "", Optional ByVal MH_CODE As String = "") As DataTable

        Dim appSet As New AppSettings
        Dim oleCon As New OleDb.OleDbConnection
        Dim cmd As New OleDb.OleDbCommand
        Dim dt As New DataTable
        Dim strSql As String = ""

        Try
            oleCon.ConnectionString = appSet.GetConnectionString()
            oleCon.Open()

            cmd.Connection = oleCon
            strSql = "SELECT DOCTOR.DO_CODE, DOCTOR.DOC_NAME DOC_NAME, DOCTOR.DOC_ALIAS, DOCTOR.DT_CODE	FROM DOCTOR,doctor_multi   WHERE   DOCTOR.DO_CODE = DOCTOR_MULTI.DO_CODE  AND   ( DOCTOR.DOC_STATUS = 'Y' ) AND ( DOCTOR_MULTI.DOC_STATUS = 'Y' ) "
            If (MH_CODE.Trim.Length > 0) Then
                strSql = strSql & " AND DOCTOR_MULTI.MH_CODE = ?  "
                cmd.Parameters.AddWithValue("MH_CODE", MH_CODE.Trim())
            End If
            If _filter.Length > 0 Then
                strSql = strSql & " And " & _filter.Trim
            End If
            strSql = strSql & " ORDER BY DOCTOR.DOC_NAME ASC "
            cmd.CommandText = strSql
            Using DR As OleDb.OleDbDataReader = cmd.ExecuteReader()
                dt.Load(DR)
            End Using

            oleCon.Close()
            Return dt
        Catch ex As Exception
            appSet.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oleCon.Close()
            cmd.Dispose()
            oleCon.Dispose()
            appSet = Nothing
        End Try
    End Function


    ''' <summary>
    ''' Returns a one-row, one-column table (PG_CODES) holding every active lab procedure group code
    ''' (PGC_STATUS 'Y', pgc_result 'L'). The codes form one quoted, comma-separated string in the
    ''' shape an IN (...) list takes.
    ''' </summary>
    Function GetLabProGroup(Optional ByVal _filter As String = "") As DataTable

        Dim appSet As New AppSettings
        Dim oleCon As New OleDb.OleDbConnection
        Dim cmd As New OleDb.OleDbCommand
        Dim dt As New DataTable
        Dim strSql As String = ""

        Try
            oleCon.ConnectionString = appSet.GetConnectionString()
            oleCon.Open()

            cmd.Connection = oleCon

            ' XMLAGG concatenates one element per code, whose text is the code followed by quote,
            ' comma, quote. extract('//text()') returns the quotes as XML entities, which
            ' unescape_reference turns back into quotes. Trace for codes A and B: "A','B','" gets
            ' a leading quote and becomes "'A','B','". rtrim then removes the trailing quote and
            ' the trailing comma, leaving "'A','B'". With no matching groups the value comes back
            ' empty.
            strSql = "select rtrim(rtrim('''' ||utl_i18n.unescape_reference(rtrim(xmlagg(XMLELEMENT(E,PG_CODE||''',''')).extract('//text()'))),''''),',') as PG_CODES "
            strSql = strSql & "  FROM progroup "
            strSql = strSql & " WHERE PGC_STATUS = 'Y' AND pgc_result = 'L'"

            ' The raw filter only narrows which codes are aggregated; an aggregate without GROUP
            ' BY still returns exactly one row.
            If _filter.Length > 0 Then
                strSql = strSql & " And " & _filter.Trim
            End If


            cmd.CommandText = strSql
            Using DR As OleDb.OleDbDataReader = cmd.ExecuteReader()
                dt.Load(DR)
            End Using

            oleCon.Close()
            Return dt
        Catch ex As Exception
            appSet.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oleCon.Close()
            cmd.Dispose()
            oleCon.Dispose()
            appSet = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Returns lab tests (procedures whose group has pgc_result 'L') from VW_PRODESCRIPTION,
    ''' optionally for one MH_CODE and narrowed by a raw _filter. The result is capped at the first
    ''' 50 by description.
    ''' </summary>
    Function GetLabTest(Optional ByVal _filter As String = "", Optional ByVal MH_CODE As String = "") As DataTable

        Dim appSet As New AppSettings
        Dim oleCon As New OleDb.OleDbConnection
        Dim cmd As New OleDb.OleDbCommand
        Dim dt As New DataTable
        Dim strSql As String = ""

        Try
            oleCon.ConnectionString = appSet.GetConnectionString()
            oleCon.Open()

            cmd.Connection = oleCon

            strSql = "  SELECT * FROM ( "
            strSql = strSql & "  SELECT VW_PRODESCRIPTION.pd_code, VW_PRODESCRIPTION.PDC_DESC "
            strSql = strSql & "  FROM VW_PRODESCRIPTION, progroup "
            strSql = strSql & "        WHERE "
            strSql = strSql & "   progroup.pg_code = VW_PRODESCRIPTION.pg_code"
            strSql = strSql & "   AND progroup.pgc_result = 'L'"

            If (MH_CODE.Trim.Length > 0) Then

                strSql = strSql & " AND VW_PRODESCRIPTION.MH_CODE = ?  "
                cmd.Parameters.AddWithValue("MH_CODE", MH_CODE.Trim())

            End If


            If _filter.Length > 0 Then
                strSql = strSql & " And " & _filter.Trim
            End If

            ' ORDER BY sits inside the subquery and ROWNUM outside it because ROWNUM is assigned
            ' before ordering at the same query level. Testing ROWNUM in the same query would keep
            ' 50 arbitrary rows and only then sort them.
            strSql = strSql & " ORDER BY  VW_PRODESCRIPTION.PDC_DESC  ASC )"
            strSql = strSql & "   WHERE rownum<=50"

            cmd.CommandText = strSql
            Using DR As OleDb.OleDbDataReader = cmd.ExecuteReader()
                dt.Load(DR)
            End Using

            oleCon.Close()
            Return dt
        Catch ex As Exception
            appSet.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oleCon.Close()
            cmd.Dispose()
            oleCon.Dispose()
            appSet = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns active procedure groups for one module. "LR" takes groups with pgc_result 'L'; "RD"
    ''' takes groups whose PROCATEGORY row has pcc_type 'R'. Any other ModuleCode leaves strSql
    ''' empty, so ExecuteReader fails and the method returns Nothing. A non-empty uscode restricts
    ''' the groups to those granted in USERGROUP_PGS to the user's group key for the same module.
    ''' The constant column sall is always 'Y'.
    ''' </summary>
    Function GetProcedureGroups(ByVal ModuleCode As String, Optional ByVal uscode As String = "") As DataTable
        Dim appSet As New AppSettings
        Dim oleCon As New OleDb.OleDbConnection
        Dim cmd As New OleDb.OleDbCommand
        Dim dt As New DataTable

        Dim strSql As String = ""
        Dim LISCode As String = ""


        Try
            oleCon.ConnectionString = appSet.GetConnectionString()
            oleCon.Open()
            sClinicalUser = appSet.GetClinicalUser()
            cmd.Connection = oleCon

            If ModuleCode = "LR" Then
                strSql = "SELECT PROGROUP.PG_CODE, "
                strSql = strSql & "PROGROUP.PGC_DESC, "
                strSql = strSql & "PROGROUP.PC_CODE, "
                strSql = strSql & "'Y' sall "
                strSql = strSql & "FROM PROGROUP "
                If (uscode <> "") Then
                    strSql = strSql & " ,USERGROUP_PGS "
                End If
                strSql = strSql & "WHERE PROGROUP.PGC_STATUS = 'Y' AND PROGROUP.pgc_result = 'L' "
                If (uscode <> "") Then
                    Dim CentralHoospitalvalue As Object

                    Dim CentralHospital As String = "SELECT HOC_CENTRALHOSPITAL FROM HOSPITAL "

                    ' The central flag is read through the shared command before any parameter is
                    ' added, so this scalar query runs with an empty parameter list.
                    cmd.CommandText = CentralHospital
                    ' Convert.ToString maps a missing row (Nothing) to "", so an empty HOSPITAL
                    ' table counts as not central.
                    CentralHoospitalvalue = Convert.ToString(cmd.ExecuteScalar())

                    ' Non-central sites take the group key from USERS. Central sites take it from
                    ' USERCLINICS for this user and the hospital code in Session("HoCode"), so
                    ' granted groups can differ per hospital. Parameters are added in the same
                    ' order as their ? markers.
                    If CentralHoospitalvalue <> "Y" Then
                        strSql = strSql & " AND PROGROUP.PG_CODE = USERGROUP_PGS.PG_CODE AND USERGROUP_PGS.GRP_KEY = (SELECT GRP_KEY FROM USERS WHERE US_CODE=?) and USERGROUP_PGS.CMODULE='LR' "
                        cmd.Parameters.AddWithValue("US_CODE", uscode)
                    Else
                        strSql = strSql & " AND PROGROUP.PG_CODE = USERGROUP_PGS.PG_CODE AND USERGROUP_PGS.GRP_KEY = (SELECT GRP_KEY FROM USERCLINICS WHERE US_CODE=? AND MH_CODE=?) and USERGROUP_PGS.CMODULE='LR' "
                        cmd.Parameters.AddWithValue("US_CODE", uscode)
                        ' A missing session value is sent as an empty string through the &
                        ' concatenation.
                        cmd.Parameters.AddWithValue("MH_CODE", HttpContext.Current.Session("HoCode") & "")
                    End If
                End If
                strSql = strSql & "ORDER BY PROGROUP.PGC_DESC ASC "
            ElseIf ModuleCode = "RD" Then
                strSql = "SELECT PROGROUP.PG_CODE, "
                strSql = strSql & "PROGROUP.PGC_DESC, "
                strSql = strSql & "PROGROUP.PC_CODE, "
                strSql = strSql & "'Y' sall "
                strSql = strSql & " FROM PROGROUP, procategory "
                If (uscode <> "") Then
                    strSql = strSql & " ,USERGROUP_PGS "
                End If
                strSql = strSql & "WHERE progroup.pc_code = procategory.pc_code and  PROGROUP.PGC_STATUS = 'Y' AND procategory.pcc_type = 'R' "
                If (uscode <> "") Then
                    Dim CentralHoospitalvalue As Object
                    Dim CentralHospital As String = "SELECT HOC_CENTRALHOSPITAL FROM HOSPITAL "
                    cmd.CommandText = CentralHospital
                    CentralHoospitalvalue = Convert.ToString(cmd.ExecuteScalar())
                    If CentralHoospitalvalue <> "Y" Then
                        strSql = strSql & " AND PROGROUP.PG_CODE = USERGROUP_PGS.PG_CODE AND USERGROUP_PGS.GRP_KEY = (SELECT GRP_KEY FROM USERS WHERE US_CODE=?) and USERGROUP_PGS.CMODULE='RD' "
                        cmd.Parameters.AddWithValue("US_CODE", uscode)
                    Else
                        strSql = strSql & " AND PROGROUP.PG_CODE = USERGROUP_PGS.PG_CODE AND USERGROUP_PGS.GRP_KEY = (SELECT GRP_KEY FROM USERCLINICS WHERE US_CODE=? AND MH_CODE=?) and USERGROUP_PGS.CMODULE='RD' "
                        cmd.Parameters.AddWithValue("US_CODE", uscode)
                        cmd.Parameters.AddWithValue("MH_CODE", HttpContext.Current.Session("HoCode") & "")
                    End If
                End If
                strSql = strSql & "ORDER BY PROGROUP.PGC_DESC ASC "
            End If

            cmd.CommandText = strSql

            Using DR As OleDb.OleDbDataReader = cmd.ExecuteReader()
                dt.Load(DR)
            End Using

            oleCon.Close()
            Return dt
        Catch ex As Exception
            appSet.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            oleCon.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns active patient types as code and raw description, sorted by description. A non-empty
    ''' Searchval is uppercased and wrapped in %, so the LIKE matches it anywhere in ptc_desc; for
    ''' example, "cash" becomes "%CASH%".
    ''' </summary>
    Function GetPatientTypes(Optional ByVal Searchval As String = "") As DataTable

        Dim appSet As New AppSettings
        Dim oleCon As New OleDb.OleDbConnection
        Dim cmd As New OleDb.OleDbCommand
        Dim dt As New DataTable
        Dim strSql As String = ""
        Dim LISCode As String = ""


        Try
            oleCon.ConnectionString = appSet.GetConnectionString()
            oleCon.Open()
            cmd.Connection = oleCon

            strSql = "select pt_code, ptc_desc " & _
                    "from pattype " & _
                    "where ptc_status='Y'  "
            If Searchval.Length > 0 Then
                strSql = strSql & " AND ptc_desc like ?"
                cmd.Parameters.AddWithValue("PTC_DESC", "%" & Searchval.ToUpper & "%")
            End If
            strSql = strSql & " order by ptc_desc"
            cmd.CommandText = strSql
            Using DR As OleDb.OleDbDataReader = cmd.ExecuteReader()
                dt.Load(DR)
            End Using

            oleCon.Close()
            Return dt
        Catch ex As Exception
            appSet.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            oleCon.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns active work groups, with optional exact filters on hospital code and outlet code and
    ''' a contains-search on the description, each value uppercased. The three optional clauses
    ''' append their ? markers and parameters in the same order, as OleDb's positional binding
    ''' requires. For example, MHcode "h1" with only Searchval "x" binds "H1" then "%X%".
    ''' </summary>
    Function GetWorkGroups(Optional ByVal MHcode As String = "", Optional ByVal OutLetCode As String = "", Optional ByVal Searchval As String = "") As DataTable

        Dim appSet As New AppSettings
        Dim oleCon As New OleDb.OleDbConnection
        Dim cmd As New OleDb.OleDbCommand
        Dim dt As New DataTable
        Dim strSql As String = ""
        Dim LISCode As String = ""


        Try
            oleCon.ConnectionString = appSet.GetConnectionString()
            oleCon.Open()
            cmd.Connection = oleCon

            strSql = "SELECT  WG_CODE, WGC_DESC FROM WORKGROUPMAST WHERE  WGC_STATUS = 'Y' "
            If (MHcode.Length > 0) Then
                strSql = strSql & " AND MH_CODE = ?"
                cmd.Parameters.AddWithValue("MH_CODE", MHcode.ToUpper)
            End If
            If (OutLetCode.Length > 0) Then
                strSql = strSql & " AND OU_CODE = ?"
                cmd.Parameters.AddWithValue("OU_CODE", OutLetCode.ToUpper)
            End If
            If Searchval.Length > 0 Then
                strSql = strSql & " AND WGC_DESC like ?"
                cmd.Parameters.AddWithValue("WGC_DESC", "%" & Searchval.ToUpper & "%")
            End If
            strSql = strSql & " ORDER BY WGC_DESC"

            cmd.CommandText = strSql
            Using DR As OleDb.OleDbDataReader = cmd.ExecuteReader()
                dt.Load(DR)
            End Using

            oleCon.Close()
            Return dt
        Catch ex As Exception
            appSet.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            oleCon.Dispose()
        End Try
    End Function

End Class
