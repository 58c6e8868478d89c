' Reads the configuration and lookup tables that the mobile and portal API exposes: portal fee
' settings, mobile app flags, salutations, hospitals and departments. Every method follows the
' same pattern: open a fresh OleDb connection from the configured connection string, build one SQL
' statement, load the whole result into a new DataTable, and close the connection. The hospital
' and department methods narrow their joins by an optional doctor, department or hospital code, an
' optional name search, and an optional ASC or DESC sort. On any exception the method writes the
' method name, the message and the current request URL to the log, then returns Nothing.
Imports System
Imports System.Web.HttpContext
Imports System.Web.HttpServerUtility
Imports System.Data
Imports System.Data.SqlClient
Imports Cylaza.Sysatro.CAS.Core.Common
Imports Cylaza.Sysatro.CAS.DataLayer.Interfaces
Imports Cylaza.Sysatro.CAS.DataEntities

Partial Public Class PortalUserDAL

    ''' <summary>
    ''' Returns every row of PORTALSETTINGS, since there is no WHERE clause. NVL substitutes 0 for a
    ''' null fee and 'N' for a null code or flag, so callers never get DBNull in those columns.
    ''' </summary>
    Function GetMobPortalParameterforAPI() As DataTable


        ' Each method creates its own AppSettings, connection and command, so no state is shared
        ' between calls.
        Dim objAppSettings As New AppSettings()
        Dim objConnection As New System.Data.OleDb.OleDbConnection
        Dim objCommand As New System.Data.OleDb.OleDbCommand
        Dim sql As String = ""
        Dim dt As New DataTable
        Try
            ' The connection must be opened and attached to the command before ExecuteReader runs.
            objConnection.ConnectionString = objAppSettings.GetConnectionString
            objConnection.Open()
            objCommand.Connection = objConnection

            sql = sql + "SELECT NVL(PORTALSETTINGS.PSN_ADVFEE,0)PSN_ADVFEE, "
            sql = sql + "  NVL(PORTALSETTINGS.PSN_CONFEE,0)PSN_CONFEE, "
            sql = sql + "  NVL(PORTALSETTINGS.PSN_REGFEE,0)PSN_REGFEE, "
            sql = sql + "  NVL(PORTALSETTINGS.PSC_ADVCODE,'N')PSC_ADVCODE, "
            sql = sql + "  NVL(PORTALSETTINGS.PSC_CONCODE,'N')PSC_CONCODE, "
            sql = sql + "  NVL(PORTALSETTINGS.PSC_REGCODE,'N')PSC_REGCODE, "
            sql = sql + "  NVL(PORTALSETTINGS.PSC_ALLOWREGISTRATION,'N')PSC_ALLOWREGISTRATION, "

            ' added for mobile OTP flow
            sql = sql + "  NVL(PORTALSETTINGS.PSN_APPGRACEDAY,0)PSN_APPGRACEDAY,NVL(PSC_OTPGENERATIONREQ,'N')PSC_OTPGENERATIONREQ "
            ' The trailing space at the end of each fragment keeps the concatenated column list
            ' and the FROM keyword apart.
            sql = sql + "FROM PORTALSETTINGS "

            objCommand.CommandText = sql
            ' DataTable.Load drains the reader and builds the table's columns from the result set,
            ' so the column names callers use are the SQL aliases above.
            Using dr As System.Data.OleDb.OleDbDataReader = objCommand.ExecuteReader
                dt.Load(dr)
            End Using
            ' Close runs only on success. The Finally block disposes the command and connection on
            ' both paths, so a connection opened before an exception is still released.
            objConnection.Close()
            Return dt
        Catch ex As Exception
            ' Logs enough to locate the failure (class, method, message and request RawUrl), then
            ' returns Nothing. Callers must check for Nothing rather than for an empty table.
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            objCommand.Dispose()
            objConnection.Dispose()
        End Try

    End Function
    ''' <summary>
    ''' Loads the settings row or rows for one app id from mobappsettings. The default "PatientApp"
    ''' applies when the caller omits the argument. Columns wrapped in NVL get a default when null,
    ''' and the rest may come back as DBNull.
    ''' </summary>
    Function GetMobileAppSettings(Optional ByVal sType As String = "PatientApp") As DataTable
        Dim objAppSettings As New AppSettings()
        Dim objConnection As New System.Data.OleDb.OleDbConnection
        Dim objCommand As New System.Data.OleDb.OleDbCommand
        Dim sql As String = ""
        Dim dt As New DataTable
        Try
            objConnection.ConnectionString = objAppSettings.GetConnectionString
            objConnection.Open()
            objCommand.Connection = objConnection
            ' Some flags default to 'Y' (on) and others to 'N' (off) when null. Changing an NVL
            ' default changes app behaviour for every row with no stored value.
            sql = " Select Msc_applogintype,Msc_appForceUpdatereq,MSC_updateAvailable,NVL(MSC_SIGNUPMRDMANDATORY,'N') MSC_SIGNUPMRDMANDATORY,"
            sql = sql & " MSC_APPTCANCELAVAILABLE,MSN_DATELIMIT,MSC_MARKARRIVAL, msc_hosturl, MSC_PAYMENTGATEWAYURL,MSN_FBSLNO,MSC_DESCRIPTION , "
            sql = sql & " MSC_MEMBEROTPREQ,MSC_PAYMENTGATEWAYURL,MSC_HOSTIPADDRESS,MSC_WEBSITE,MSC_TCLINK,MSC_POLICYLINK,NVL(MSC_PASSPROTECTED,'N') MSC_PASSPROTECTED ,"
            sql = sql & " MSC_PASSWORDHINT,MSC_INVESTIGATIONRESULTTYPE,msc_showbookingid,msc_defaultcountrycode,NVL(MSC_PACSENABLED,'N') MSC_PACSENABLED,"
            sql = sql & " NVL(MSC_TELECONSULTENABLED,'N')MSC_TELECONSULTENABLED,NVL(MSC_ENABLEBILLSSCREEN,'N') MSC_ENABLEBILLSSCREEN,MSC_AppointmentHint,"
            sql = sql & " MSC_NewuserregHint,MSC_LoginScreenLabel1, MSC_LoginScreenLabel2, NVL(MSC_ShowTimewithtoken,'N') MSC_ShowTimewithtoken ,"
            sql = sql & " MSC_NEWSTABTITLE,MSC_EnableDoctorRating,NVL(MSC_MRDMANDATORY,'N') MSC_MRDMANDATORY,MSC_EXISTINGPATREGHINT,MSC_LoginScreenLabel3,MSC_CALLCENTEREMAIL, "
            sql = sql & " MSC_ENABLEEMAILAPPOINTMENT, NVL(MSC_CONSULTHISTORYENABLED,'Y') MSC_CONSULTHISTORYENABLED,"
            sql = sql & " NVL(MSC_PRESCRIPTIONENABLED,'Y') MSC_PRESCRIPTIONENABLED, NVL(MSC_INVESTIGATIONENABLED,'Y') MSC_INVESTIGATIONENABLED,"
            ' The line continuation only splits the string; the alias MSC_IMMUNIZATIONENABLED
            ' still follows its NVL expression.
            sql = sql & " NVL(MSC_APPOINMENTENABLED,'Y') MSC_APPOINMENTENABLED ,NVL(MSC_IMMUNIZATIONENABLED,'Y') " & _
                        " MSC_IMMUNIZATIONENABLED,"
            sql = sql & " NVL(MSC_TREATMENTSUMMARYENABLED,'Y') MSC_TREATMENTSUMMARYENABLED, NVL(MSC_FEEDBACKFORMENABLED,'Y') MSC_FEEDBACKFORMENABLED,"
            sql = sql & " NVL(MSC_DOCUMENTSENABLED,'Y') MSC_DOCUMENTSENABLED,MSC_TOKENTRACKING,MSC_EMERGENCYLABEL,msc_chatbotSendURL,Msc_Msgurl,"
            sql = sql & " nvl(msc_IPINVESTIGATIONENABLED,'N') MSC_IPINVESTIGATIONENABLED,NVL(MSC_MULTIPLEAPPOINMENTENABLED,'Y') MSC_MULTIPLEAPPOINMENTENABLED, "
            sql = sql & " NVL(MSC_ENABLETOKENUMBER,'Y') MSC_ENABLETOKENUMBER , NVL(MSC_SIGNUPEMAILMANDATORY,'Y') MSC_SIGNUPEMAILMANDATORY, NVL(MSC_SHOWDISCHARGESUMMARY,'Y') MSC_SHOWDISCHARGESUMMARY"
            sql = sql & " ,NVL(MSC_SHOWVITALS,'Y') MSC_SHOWVITALS, NVL(MSC_ENABLEDOCTORLEAVELIST,'N') MSC_ENABLEDOCTORLEAVELIST, MSC_DOCTORLISTURL"
            sql = sql & " ,NVL(MSC_HIDEAPPOINTMENT,'N') MSC_HIDEAPPOINTMENT"
            sql = sql & " ,NVL(MSC_HEALTHPACKAGENABLE,'N') MSC_HEALTHPACKAGENABLE"
            sql = sql & " ,NVL(MSC_SHOWAPPOINTMENTRECIEPT,'N') MSC_SHOWAPPOINTMENTRECIEPT"
            ' OleDb binds parameters by position to each "?", so this single placeholder takes the
            ' one parameter added next.
            sql = sql & " From mobappsettings where MSC_APPID=? "
            ' If(sType, "") turns a Nothing argument into an empty string, so the value passed is
            ' never null. The parameter may be added before CommandText is set because binding
            ' happens at execution.
            objCommand.Parameters.AddWithValue("?", If(sType, ""))


            objCommand.CommandText = sql
            Using dr As System.Data.OleDb.OleDbDataReader = objCommand.ExecuteReader
                dt.Load(dr)
            End Using
            objConnection.Close()
            Return dt
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            objCommand.Dispose()
            objConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns only salutations whose status is 'Y', sorted by description. NVL maps a null status
    ''' to 'N', so rows with no status are left out.
    ''' </summary>
    Function GetSalutationListForAPI() As DataTable

        Dim objAppSettings As New AppSettings
        Dim objConnection As New System.Data.OleDb.OleDbConnection
        Dim objCommand As New System.Data.OleDb.OleDbCommand
        Dim sql As String = ""
        Dim dt As New DataTable

        Try
            objConnection.ConnectionString = objAppSettings.GetConnectionString
            objConnection.Open()
            objCommand.Connection = objConnection
            ' sa_code, sac_desc, sac_alias and sac_sex become the DataTable column names callers
            ' read.
            sql = " Select sa_code,sac_desc,sac_alias,sac_sex From salutation where NVL(sac_status,'N') = 'Y' Order By sac_desc asc "
            objCommand.CommandText = sql
            Using dr As System.Data.OleDb.OleDbDataReader = objCommand.ExecuteReader
                dt.Load(dr)
            End Using
            objConnection.Close()
            Return dt
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            objCommand.Dispose()
            objConnection.Dispose()
        End Try

    End Function
    ''' <summary>
    ''' Lists hospitals that have at least one doctor, optionally restricted to one doctor code, one
    ''' department code, or both, with optional sorting by hospital name.
    ''' </summary>
    Function GetHospitalListForAPI(ByVal sDoCode As String, ByVal sDepCode As String, ByVal sSort As String) As DataTable

        Dim objAppSettings As New AppSettings
        Dim objConnection As New System.Data.OleDb.OleDbConnection
        Dim objCommand As New System.Data.OleDb.OleDbCommand
        Dim sql As String = ""
        Dim dt As New DataTable
        Try
            objConnection.ConnectionString = objAppSettings.GetConnectionString
            objConnection.Open()
            objCommand.Connection = objConnection

            ' DISTINCT is needed because the join yields one row per doctor, speciality and
            ' hospital combination. Without it, a hospital with many matching doctors would
            ' repeat.
            sql = sql + "select distinct multihospital.mhc_desc hospitalname,multihospital.MH_CODE hospitalcode, "
            sql = sql + "  multihospital.mhc_alias hospitalshortname,multihospital.mhc_add1 hospitaladdress,"
            sql = sql + " multihospital.MHC_IMAGEPATH,multihospital.MHC_Longitude,multihospital.MHC_LATITUDE,multihospital.MHC_RADIUS  "
            ' The implicit joins chain doctor to doctor_multi for the hospital, and doctor to
            ' speciality to department, so a department filter applies through the doctor's
            ' speciality.
            sql = sql + " from doctor,doctor_multi,multihospital,speciality,department "
            sql = sql + "  Where doctor.do_code = doctor_multi.do_code and "
            sql = sql + "  doctor_multi.mh_code = multihospital.mh_code and  "
            sql = sql + "  DOCTOR.SP_CODE= speciality.sp_code and  "
            sql = sql + "  speciality.dp_code = department.dp_code "
            ' In VB, a Nothing string compares equal to "", so a Nothing code takes the empty
            ' path. Example: sDoCode " D01 " and sDepCode "" add "and doctor.do_code = 'D01'"
            ' after Trim. A code of O'Neil is embedded as 'O''Neil' because single quotes are
            ' doubled.
            If sDoCode <> "" And sDepCode = "" Then
                sql = sql & "  and doctor.do_code = '" & sDoCode.Trim.Replace("'", "''") & "' "
            ElseIf sDoCode = "" And sDepCode <> "" Then
                sql = sql & " and department.dp_code = '" & sDepCode.Trim.Replace("'", "''") & "' "
            ElseIf sDoCode = "" And sDepCode = "" Then

            ElseIf sDoCode <> "" And sDepCode <> "" Then
                ' With both codes given, both conditions are ANDed, so a hospital appears only if
                ' that doctor works there under a speciality of that department.
                sql = sql & "and  doctor.do_code = '" & sDoCode.Trim.Replace("'", "''") & "' and  department.dp_code = '" & sDepCode.Trim.Replace("'", "''") & "' "
            End If
            ' The sort is appended only when it trims and upper-cases to ASC or DESC. Any other
            ' value, including empty, leaves the order up to the database. Example: "desc" yields
            ' "order by hospitalname desc".
            If sSort <> "" AndAlso (sSort.Trim.ToUpper = "ASC" OrElse sSort.Trim.ToUpper = "DESC") Then
                sql = sql + " order by hospitalname " & sSort & " "
            End If

            objCommand.CommandText = sql
            Using dr As System.Data.OleDb.OleDbDataReader = objCommand.ExecuteReader
                dt.Load(dr)
            End Using
            objConnection.Close()
            Return dt
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            objCommand.Dispose()
            objConnection.Dispose()
        End Try

    End Function
    ''' <summary>
    ''' Same hospital join and code filters as GetHospitalListForAPI, plus an optional name search.
    ''' This version does not select the longitude, latitude and radius columns.
    ''' </summary>
    Function GetHospitalListSearchForAPI(ByVal sDoCode As String, ByVal sDepCode As String, ByVal sSort As String, ByVal query As String) As DataTable

        Dim objAppSettings As New AppSettings
        Dim objConnection As New System.Data.OleDb.OleDbConnection
        Dim objCommand As New System.Data.OleDb.OleDbCommand
        Dim sql As String = ""
        Dim dt As New DataTable
        Try
            objConnection.ConnectionString = objAppSettings.GetConnectionString
            objConnection.Open()
            objCommand.Connection = objConnection

            sql += "select distinct multihospital.mhc_desc hospitalname,multihospital.MH_CODE hospitalcode, "
            sql += "  multihospital.mhc_alias hospitalshortname,multihospital.mhc_add1 hospitaladdress, multihospital.MHC_IMAGEPATH  "
            sql += " from doctor,doctor_multi,multihospital,speciality,department "
            sql += "  Where doctor.do_code = doctor_multi.do_code and "
            sql += "  doctor_multi.mh_code = multihospital.mh_code and  "
            sql += "  DOCTOR.SP_CODE= speciality.sp_code and  "
            sql += "  speciality.dp_code = department.dp_code "
            If sDoCode <> "" And sDepCode = "" Then
                sql = sql & "  and doctor.do_code = '" & sDoCode.Trim.Replace("'", "''") & "' "
            ElseIf sDoCode = "" And sDepCode <> "" Then
                sql = sql & " and department.dp_code = '" & sDepCode.Trim.Replace("'", "''") & "' "
            ElseIf sDoCode = "" And sDepCode = "" Then
                ' When both codes are empty, nothing is added and every hospital reachable through
                ' a doctor is returned.
                sql = sql & " "
            ElseIf sDoCode <> "" And sDepCode <> "" Then
                sql = sql & "and  doctor.do_code = '" & sDoCode.Trim.Replace("'", "''") & "' and  department.dp_code = '" & sDepCode.Trim.Replace("'", "''") & "' "
            End If

            ' The search clause is added only for a non-empty query. It is placed after the code
            ' filters and before ORDER BY so that the clauses stay in valid SQL order.
            If query <> "" Then
                sql += "  and  multihospital.mhc_desc like ?"
                ' The query is wrapped in % on both sides as a bound parameter, so "City" matches
                ' any name containing City. Any % or _ typed by the caller still acts as a LIKE
                ' wildcard.
                objCommand.Parameters.AddWithValue("?", "%" & query & "%")
            End If

            ' Same ASC/DESC check as the unfiltered list. The value is appended as the caller sent
            ' it, with its original casing.
            If sSort <> "" AndAlso (sSort.Trim.ToUpper = "ASC" OrElse sSort.Trim.ToUpper = "DESC") Then
                sql = sql & " order by hospitalname " & sSort & ""
            End If
            objCommand.CommandText = sql
            Using dr As System.Data.OleDb.OleDbDataReader = objCommand.ExecuteReader
                dt.Load(dr)
            End Using
            objConnection.Close()
            ' An empty result is returned as Nothing, the same as on failure, so callers must
            ' check for Nothing rather than for zero rows.
            If dt.Rows.Count > 0 Then
                Return dt
            Else

                Return Nothing
            End If
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            objCommand.Dispose()
            objConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Deptgroup "N", the default, lists active, web-enabled departments that have an active
    ''' doctor. Any other value lists appointment-enabled rows from Nmcdepartments instead.
    ''' </summary>
    Function GetDepartmentListForAPI(ByVal hospitalCode As String, ByVal doctorCode As String, ByVal sort As String, Optional ByVal Deptgroup As String = "N") As DataTable

        Dim objAppSettings As New AppSettings
        Dim objConnection As New System.Data.OleDb.OleDbConnection
        Dim objCommand As New System.Data.OleDb.OleDbCommand
        Dim sql As String = ""
        Dim dt As New DataTable
        Try
            objConnection.ConnectionString = objAppSettings.GetConnectionString
            objConnection.Open()
            objCommand.Connection = objConnection

            ' The comparison is exact and case-sensitive, so "n" takes the Nmcdepartments branch.
            If Deptgroup = "N" Then
                ' Joins through VW_DOCTOR so that the doctor status and hospital code filters
                ' below can use that view's columns.
                sql = " SELECT DISTINCT DEPARTMENT.DP_CODE, DEPARTMENT.DPC_DESC, DEPARTMENT.DPC_ALIAS,DEPARTMENT.DPC_IMAGEPATH "
                sql = sql + " FROM DEPARTMENT  INNER JOIN SPECIALITY ON SPECIALITY.DP_CODE = DEPARTMENT.DP_CODE"
                sql = sql + " INNER JOIN DOCTOR on DOCTOR.SP_CODE = SPECIALITY.SP_CODE "
                sql = sql + "  INNER JOIN VW_DOCTOR on VW_DOCTOR.DO_CODE = DOCTOR.DO_CODE"
                sql = sql + "  WHERE DPC_STATUS='Y'"
                sql = sql + "AND VW_DOCTOR.DOC_STATUS='Y' AND DPC_ENABLEWEBAPP = 'Y'"


                ' Each filter is independent here. Either, both or neither may apply, unlike the
                ' four-branch filtering in the other methods.
                If hospitalCode <> "" Then
                    sql = sql & "  AND VW_DOCTOR.MH_CODE ='" & hospitalCode.Trim.Replace("'", "''") & "' "
                End If
                If doctorCode <> "" Then
                    sql = sql & " and VW_DOCTOR.do_code = '" & doctorCode.Trim.Replace("'", "''") & "' "
                End If
                ' ORDER BY is written first and the sort direction is appended after it. Example:
                ' sort "DESC" yields "ORDER by DEPARTMENT.DPC_DESC DESC", and an empty sort leaves
                ' the database default, ascending.
                sql = sql + " ORDER  by DEPARTMENT.DPC_DESC "
                ' This check must be kept: the sort text goes straight into the SQL, so only ASC
                ' or DESC may reach it.
                If sort <> "" AndAlso (sort.Trim.ToUpper = "ASC" OrElse sort.Trim.ToUpper = "DESC") Then
                    sql = sql + sort
                End If
            Else
                ' Aliases the columns to the first branch's names so callers can read DP_CODE,
                ' DPC_DESC, DPC_ALIAS and DPC_IMAGEPATH either way. This branch also returns
                ' NMN_ORDER, and hospitalCode and doctorCode play no part in it.
                sql = " SELECT DISTINCT NMCDEPARTMENTS.NM_DPCODE DP_CODE, "
                sql = sql + " NMCDEPARTMENTS.NMC_DEPTNAME DPC_DESC,NMCDEPARTMENTS.NMN_ORDER, "
                ' DPC_IMAGEPATH is selected as the literal '', which Oracle treats as NULL.
                sql = sql + " NMCDEPARTMENTS.NM_DPCODE DPC_ALIAS,'' DPC_IMAGEPATH FROM Nmcdepartments "
                sql = sql + " WHERE Nmcdepartments.NMC_ENABLEAPPOINTMENT = 'Y'   "
                ' Rows are ordered by NMN_ORDER first, so the configured order wins over the name.
                sql = sql + " ORDER  by NMCDEPARTMENTS.NMN_ORDER, NMCDEPARTMENTS.NMC_DEPTNAME "
                ' The direction attaches only to the last ORDER BY key. Example: "DESC" gives
                ' "ORDER by NMCDEPARTMENTS.NMN_ORDER, NMCDEPARTMENTS.NMC_DEPTNAME DESC", which
                ' sorts names descending within each order value while NMN_ORDER stays ascending.
                If sort <> "" AndAlso (sort.Trim.ToUpper = "ASC" OrElse sort.Trim.ToUpper = "DESC") Then
                    sql = sql + sort
                End If


            End If

            objCommand.CommandText = sql
            Using dr As System.Data.OleDb.OleDbDataReader = objCommand.ExecuteReader
                dt.Load(dr)
            End Using
            objConnection.Close()
            Return dt
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            objCommand.Dispose()
            objConnection.Dispose()
        End Try

    End Function
    ''' <summary>
    ''' Searches web-enabled departments reached through doctor, speciality and doctor_multi,
    ''' optionally limited to one hospital and/or doctor and to names containing the query. No rows
    ''' gives Nothing, as in the hospital search.
    ''' </summary>
    Function GetDepartmentListSearchForAPI(ByVal hospitalCode As String, ByVal doctorCode As String, ByVal sort As String, ByVal query As String) As DataTable

        Dim objAppSettings As New AppSettings
        Dim objConnection As New System.Data.OleDb.OleDbConnection
        Dim objCommand As New System.Data.OleDb.OleDbCommand
        Dim sql As String = ""
        Dim dt As New DataTable
        Try
            objConnection.ConnectionString = objAppSettings.GetConnectionString
            objConnection.Open()
            objCommand.Connection = objConnection

            ' Unlike GetDepartmentListForAPI, this query filters on DPC_ENABLEWEBAPP only. It
            ' applies no department or doctor status condition and reads the hospital from
            ' doctor_multi.
            sql += "SELECT distinct d.dp_code, "
            sql += "  d.dpc_desc, "
            sql += "  d.dpc_alias , d.DPC_IMAGEPATH "
            sql += "FROM department d, "
            sql += "  multihospital mh, "
            sql += "  doctor_multi do, "
            sql += "  doctor doc , "
            sql += "  speciality spe "
            sql += "WHERE doc.sp_code = spe.sp_code "
            sql += "AND spe.dp_code   = d.dp_code "
            sql += "AND do.do_code   = doc.do_code "
            ' DISTINCT collapses the rows repeated by each doctor and hospital pairing into one
            ' row per department.
            sql += "AND mh.mh_code    = do.mh_code  AND d.DPC_ENABLEWEBAPP = 'Y' "

            ' Same four-way split as the hospital methods. Example: hospitalCode "H1" with
            ' doctorCode "" adds "and mh.mh_code = 'H1'".
            If hospitalCode <> "" And doctorCode = "" Then
                sql = sql & " and  mh.mh_code = '" & hospitalCode.Trim.Replace("'", "''") & "' "
            ElseIf hospitalCode = "" And doctorCode <> "" Then
                sql = sql & " and do.do_code = '" & doctorCode.Trim.Replace("'", "''") & "' "
            ElseIf hospitalCode = "" And doctorCode = "" Then
                sql = sql & " "
            ElseIf hospitalCode <> "" And doctorCode <> "" Then
                sql = sql & " and mh.mh_code = '" & hospitalCode.Trim.Replace("'", "''") & "' and  do.do_code = '" & doctorCode.Trim.Replace("'", "''") & "'"
            End If

            ' The search clause is added only for a non-empty query. The bound value is %query%,
            ' so "card" matches any department description containing card.
            If query <> "" Then
                sql += "  and  d.dpc_desc like  ?"
                objCommand.Parameters.AddWithValue("?", "%" & query & "%")
            End If

            ' The sort direction is appended after "order by d.dpc_desc" only when it trims and
            ' upper-cases to ASC or DESC.
            If sort <> "" AndAlso (sort.Trim.ToUpper = "ASC" OrElse sort.Trim.ToUpper = "DESC") Then
                sql = sql & " order by d.dpc_desc " & sort & ""
            End If

            objCommand.CommandText = sql
            Using dr As System.Data.OleDb.OleDbDataReader = objCommand.ExecuteReader
                dt.Load(dr)
            End Using
            objConnection.Close()
            ' Zero rows is reported as Nothing rather than an empty table, matching
            ' GetHospitalListSearchForAPI.
            If dt.Rows.Count > 0 Then
                Return dt
            Else

                Return Nothing
            End If
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            objCommand.Dispose()
            objConnection.Dispose()
        End Try

    End Function

End Class
