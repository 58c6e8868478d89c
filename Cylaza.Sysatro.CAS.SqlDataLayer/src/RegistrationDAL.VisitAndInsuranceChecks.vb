' Each method is a database lookup for patient registration: visit checks, visit keys and status,
' insurance organisations, insurers tied to a TPA code, schemes, renewal dates and admission
' counts. Every method follows the same steps: open its own OleDb connection from
' AppSettings.GetConnectionString, run one or two commands, and return a scalar, string, date or
' loaded DataTable. No state is shared between calls. Placeholders are question marks, which OleDb
' binds by position, so the order of AddWithValue calls must match the order of the question marks
' in the SQL text, whatever names the parameters carry.
Imports Cylaza.Sysatro.CAS.Core
Imports System.Configuration
Imports System.Data.OleDb
Partial Public Class RegistrationDAL

    ''' <summary>
    ''' Counts the visit detail rows for one patient, doctor, cs_code, hospital and visit date that
    ''' have a serial number other than a single space and are not cancelled. A result of 0 means no
    ''' such visit exists.
    ''' </summary>
    Public Function CheckVisit(ByVal ptno As String, ByVal docode As String, ByVal cscode As String, ByVal vsddate As Date, ByVal mhcode As String) As Integer
        Dim oAppSettings As New AppSettings
        Dim oSqlConnection As New OleDbConnection
        Dim oSqlCommand As New OleDbCommand
        Dim sSqlCommand As String = ""
        Dim nCounts As Integer = 0
        Try


            oSqlConnection.ConnectionString = oAppSettings.GetConnectionString
            oSqlConnection.Open()
            oSqlCommand.Connection = oSqlConnection
            sSqlCommand = " select count ( *) counts from visitdetl where pt_no =? and do_code =? and  "
            ' The date is written into the SQL as text rather than bound, using the invariant
            ' culture so it matches the dd/MM/yyyy mask. There is no TRUNC here, so vsd_Date is
            ' compared with midnight of that day.
            sSqlCommand = sSqlCommand & "cs_code =? and vsd_Date =to_date('" & vsddate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','" & "dd/MM/yyyy') and vsc_slno <> ' '  "
            ' nvl maps a null cancel flag to 'N', so rows with no flag are counted and only rows
            ' flagged 'C' are left out.
            sSqlCommand = sSqlCommand & "and mh_code =? and nvl(vsc_cancel,'N') <> 'C' "
            oSqlCommand.CommandText = sSqlCommand
            ' Four values fill the four question marks in order: pt_no, do_code, cs_code, then
            ' mh_code. The date sits between cs_code and mh_code in the text but is not a
            ' parameter, so it does not shift the order.
            oSqlCommand.Parameters.AddWithValue("@ptno", ptno)
            oSqlCommand.Parameters.AddWithValue("@docode", docode)
            oSqlCommand.Parameters.AddWithValue("@cscode", cscode)
            oSqlCommand.Parameters.AddWithValue("@mhcode", mhcode)
            ' ExecuteScalar returns an Object, which is converted to Integer when it is assigned
            ' to nCounts.
            nCounts = oSqlCommand.ExecuteScalar
            oSqlConnection.Close()

            Return nCounts


        Catch ex As Exception
            ' Every method logs failures the same way: one line with the class and method names,
            ' the message and the raw URL of the current HTTP request. The exception is then
            ' rethrown wrapped as the inner exception of a new one with the text "Failed ".
            oAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl() & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Throw New Exception("Failed ", ex)
        Finally
            ' Finally disposes the command and connection on both success and failure, so the
            ' connection is released even when the query throws.
            oSqlCommand.Dispose()
            oSqlConnection.Dispose()
        End Try


    End Function

    ''' <summary>
    ''' Returns the code, description and alias of active organisations whose description contains
    ''' the filter, ordered by description.
    ''' </summary>
    Public Function GetInsuranceOrganisation(Optional ByVal sFilter As String = "") As DataTable
        Dim oAppSettings As New AppSettings
        Dim oSqlConnection As New OleDbConnection
        Dim oSqlCommand As New OleDbCommand
        Dim oDatatable As New DataTable
        Dim sSqlCommand As String = ""
        Try
            oSqlConnection.ConnectionString = oAppSettings.GetConnectionString
            oSqlConnection.Open()
            oSqlCommand.Connection = oSqlConnection

            sSqlCommand = "SELECT OR_CODE ORGANISATIONCODE,"
            sSqlCommand += "ORC_DESC ORGANISATION,"
            sSqlCommand += "ORC_ALIAS ORGANISATIONALIAS"
            sSqlCommand += " FROM ORGANISATION"
            sSqlCommand += " WHERE ORC_STATUS = 'Y' "
            ' The filter is always bound, even when it is the default empty string. Oracle treats
            ' a zero-length string as null, so the pattern becomes '%%', which matches any
            ' non-null description.
            sSqlCommand = sSqlCommand + " And ORC_DESC like '%' || ? || '%'"
            ' The filter is upper-cased before binding, and the LIKE compares it with ORC_DESC
            ' exactly as stored.
            oSqlCommand.Parameters.AddWithValue("@filter", sFilter.ToUpper)
            sSqlCommand += "ORDER BY ORC_DESC"

            oSqlCommand.CommandText = sSqlCommand
            Using oSqlDR As OleDbDataReader = oSqlCommand.ExecuteReader()
                oDatatable.Load(oSqlDR)
            End Using
            oSqlConnection.Close()
            Return oDatatable
        Catch ex As Exception
            oAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl() & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Throw New Exception("Failed ", ex)
        Finally
            oSqlCommand.Dispose()
            oSqlConnection.Dispose()
        End Try

    End Function
    ''' <summary>
    ''' Returns the serial number and VSC_FROM (null read as 'N') of today's visit keys for a
    ''' patient at one hospital, limited to keys whose bill has not been generated.
    ''' </summary>
    Public Function Getvisitkeydetails(ByVal PatientNo As String, ByVal HospitalCode As String) As DataTable
        Dim oAppSettings As New AppSettings
        Dim oSqlConnection As New OleDbConnection
        Dim oSqlCommand As New OleDbCommand
        Dim oClsDbFunctions As New ClassDbFunctions
        Dim oDataTable As New DataTable
        Dim sSqlCommand As String = ""
        Try
            oSqlConnection.ConnectionString = oAppSettings.GetConnectionString
            oSqlConnection.Open()
            oSqlCommand.Connection = oSqlConnection
            sSqlCommand = " SELECT vsc_slno,NVL (VISITKEY.VSC_FROM, 'N')VSC_FROM "
            sSqlCommand += "  FROM visitkey "
            ' A null vsd_billgenerated counts as 'N', so keys with no flag set are still returned.
            sSqlCommand += " WHERE     NVL (vsd_billgenerated, 'N') = 'N' "
            sSqlCommand = sSqlCommand & "       AND pt_no = ? "
            ' Both sides are truncated to the day, so a visit at any time today matches. Today's
            ' date is inlined as text built by ClassDbFunctions.GetDateString with the dd/MM/yyyy
            ' mask.
            sSqlCommand = sSqlCommand & "       AND TRUNC (vsd_date) = TRUNC (to_date('" & oClsDbFunctions.GetDateString(Date.Today, "dd/MM/yyyy") & "','dd/MM/YYYY')) "
            sSqlCommand = sSqlCommand & "       AND vsc_mhcode = ? "

            oSqlCommand.CommandText = sSqlCommand
            ' The binding order is patient number first, then hospital code, matching the two
            ' question marks around the inlined date.
            oSqlCommand.Parameters.AddWithValue("@ptno", PatientNo)
            oSqlCommand.Parameters.AddWithValue("@mhcode", HospitalCode)
            Using oSqlDR As OleDbDataReader = oSqlCommand.ExecuteReader()
                oDataTable.Load(oSqlDR)
            End Using
            oSqlConnection.Close()
            Return oDataTable


        Catch ex As Exception
            oAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl() & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Throw New Exception("Failed ", ex)
        Finally
            oSqlCommand.Dispose()
            oSqlConnection.Dispose()
        End Try


    End Function

    ''' <summary>
    ''' Makes two database calls on one connection and command. First it gets a serial from
    ''' GEN_VSCSLNO for the current year and hospital. Then it passes a serial built from that value
    ''' to chk_patvisitstatus and returns that function's result as text.
    ''' </summary>
    Public Function Checkvisitstatus(ByVal docode As String, ByVal ptno As String, ByVal hocode As String) As String
        Dim oAppSettings As New AppSettings
        Dim oSqlConnection As New OleDbConnection
        Dim oSqlCommand As New OleDbCommand
        Dim oUserInfoDTOList As New List(Of UserGroupDto)
        Dim sSqlCommand As String = ""
        Dim centralhocode As String = ""
        Dim sstatyear As String

        Try
            oSqlConnection.ConnectionString = oAppSettings.GetConnectionString
            oSqlConnection.Open()
            oSqlCommand.Connection = oSqlConnection

            ' The year comes from the server clock as DateTime.Today.Year and is inlined into the
            ' SQL. Only the hospital code is bound.
            sSqlCommand = " Select  GEN_VSCSLNO(" & DateTime.Today.Year & ",?) from dual "
            oSqlCommand.CommandText = sSqlCommand
            oSqlCommand.Parameters.AddWithValue("@hocode", hocode)
            Dim visitkey As String = oSqlCommand.ExecuteScalar
            ' The first two characters of the returned key are replaced by the hospital code. For
            ' example, hocode "H1" with a key "ab1234" gives "H11234".
            sstatyear = hocode & visitkey.Substring(2)

            If sstatyear = "" Then
                sstatyear = DateTime.Today.Year & "000001"
            End If
            ' The arguments in order are the doctor code, patient number, built serial, a literal
            ' 0 and the hospital code.
            sSqlCommand = " select chk_patvisitstatus(?,?,?,0,?) from dual "

            oSqlCommand.CommandText = sSqlCommand
            ' The command object is reused, so the earlier hocode parameter must be cleared.
            ' Otherwise it would stay in the first position and shift every value in this
            ' positional call.
            oSqlCommand.Parameters.Clear()
            oSqlCommand.Parameters.AddWithValue("@docode", docode)
            oSqlCommand.Parameters.AddWithValue("@ptno", ptno)
            oSqlCommand.Parameters.AddWithValue("@slno", sstatyear)
            oSqlCommand.Parameters.AddWithValue("@hocode", hocode)
            ' Appending "" makes a null result come back as an empty string.
            centralhocode = oSqlCommand.ExecuteScalar & ""

            oSqlConnection.Close()
            Return centralhocode
        Catch ex As Exception
            oAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl() & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Throw New Exception("Failed ", ex)
        Finally
            oSqlCommand.Dispose()
            oSqlConnection.Dispose()
        End Try

    End Function
    ''' <summary>
    ''' Returns the active insurers linked to a TPA code through active TPADETL rows, each with its
    ''' active customer, online-validation flag, copay split and member-id format. It can be
    ''' narrowed by a description filter and is ordered by description.
    ''' </summary>
    Public Function GetTPAbasedInsurance(ByVal tpacode As String, ByVal filter As String, Optional ByVal mhcode As String = "") As DataTable
        Dim oAppSettings As New AppSettings
        Dim oSqlConnection As New OleDbConnection
        Dim oSqlCommand As New OleDbCommand
        Dim oClsDbFunctions As New ClassDbFunctions
        Dim oDatatable As New DataTable
        Dim sSqlCommand As String = ""
        Try
            oSqlConnection.ConnectionString = oAppSettings.GetConnectionString
            oSqlConnection.Open()
            oSqlCommand.Connection = oSqlConnection
            ' ExecuteScalar reads the central-hospital flag from the first HOSPITAL row.
            ' Convert.ToString turns a null result into an empty string, which counts as not "Y".
            Dim centralhc = "SELECT HOC_CENTRALHOSPITAL FROM HOSPITAL"
            oSqlCommand.CommandText = centralhc
            Dim chc = Convert.ToString(oSqlCommand.ExecuteScalar())
            ' When the Multi key is absent from appSettings, it is treated as "N".
            Dim multi = ConfigurationManager.AppSettings("Multi")
            If IsNothing(multi) Then
                multi = "N"
            End If

            If chc = "Y" And multi = "Y" Then
                sSqlCommand = "SELECT  ins.IN_CODE CODE,ins.INC_DESC NAME,NVL(ins.INC_ONLINEVALIDATION,'N') Validnreq ,cus.CUC_NAME,  cus.CU_CODE"
                sSqlCommand += " FROM insurancemaster ins,CUSTOMER cus"
                sSqlCommand += " WHERE  "
                sSqlCommand += " ins.INC_STATUS='Y' "
                If filter <> "" Then
                    sSqlCommand = sSqlCommand & "     AND Upper(ins.INC_DESC)  LIKE '%" & filter.Trim.ToUpper & "%' "
                End If
                sSqlCommand += "         AND ins.IN_CODE IN (SELECT IN_CODE "
                sSqlCommand += "                           FROM TPADETL "
                sSqlCommand += "                          WHERE TP_CODE = '" & tpacode & "') "
                sSqlCommand += "         AND cus.CU_CODE=cus.cu_code "
                sSqlCommand += "         AND cus.CUC_STATUS='Y' "
                sSqlCommand += " ORDER BY NAME "
            Else


                sSqlCommand = "SELECT  IN_CODE CODE,INC_DESC NAME,NVL(INC_ONLINEVALIDATION,'N') Validnreq ,CUSTOMER.CUC_NAME,  CUSTOMER.CU_CODE"
                sSqlCommand += " FROM insurancemaster,CUSTOMER "
                sSqlCommand += " WHERE  "
                sSqlCommand += " INC_STATUS='Y' "
                If filter <> "" Then
                    sSqlCommand = sSqlCommand & " AND Upper(INC_DESC)  LIKE '%" & filter.Trim.ToUpper & "%' "
                End If
                sSqlCommand += "         AND IN_CODE  IN (SELECT IN_CODE "
                sSqlCommand += "                           FROM TPADETL "
                sSqlCommand += "                          WHERE TP_CODE = '" & tpacode & "') "
                sSqlCommand += "         AND CUSTOMER.CU_CODE=INSURANCEMASTER.cu_code "
                sSqlCommand += "         AND CUSTOMER.CUC_STATUS='Y' "
                sSqlCommand += " ORDER BY NAME "

            End If


            ' The query that runs is this one, chosen by the central-hospital flag alone. It
            ' replaces whatever text was built above, and only the parameters added below are
            ' bound.
            If chc = "Y" Then
                sSqlCommand = " SELECT INSURANCEMASTER.in_CODE, INSURANCEMASTER.inC_DESC , NVL (INSURANCEMASTER.INC_ONLINEVALIDATION, 'N') onlvalidtn,INSURANCEMASTER.INC_COPAYDED_SPLIT,INSURANCEMASTER.INC_MEMIDFORMAT,CUSTOMER.CUC_NAME,  CUSTOMER.CU_CODE "
                sSqlCommand += "    FROM INSURANCEMASTER, TPADETL,CUSTOMER "
                sSqlCommand += "   WHERE     INSURANCEMASTER.IN_CODE = TPADETL.IN_CODE "
                sSqlCommand += "         AND INSURANCEMASTER.inC_status = 'Y' "
                sSqlCommand += "         AND TPADETL.TP_CODE = ? "
                ' The TPA code is always added first because its placeholder comes before the
                ' optional filter placeholder, so the filter, when present, binds second.
                oSqlCommand.Parameters.AddWithValue("@tpacode", tpacode)
                sSqlCommand += "         AND TPADETL.TPA_STATUS = 'Y' "
                sSqlCommand += "         AND CUSTOMER.CU_CODE=INSURANCEMASTER.cu_code "
                sSqlCommand += "         AND CUSTOMER.CUC_STATUS='Y' "
                ' A blank or whitespace-only filter leaves out both the LIKE clause and its
                ' parameter, so the question mark count still matches the parameter count.
                If filter.Trim.Length > 0 Then
                    sSqlCommand = sSqlCommand & " And INSURANCEMASTER.inC_DESC like '%' || ? || '%'"
                    oSqlCommand.Parameters.AddWithValue("@filter", filter.ToUpper)
                End If
                sSqlCommand += "ORDER BY INSURANCEMASTER.inC_DESC "
            Else
                sSqlCommand = " SELECT INSURANCEMASTER.in_CODE, INSURANCEMASTER.inC_DESC , NVL (INSURANCEMASTER.INC_ONLINEVALIDATION, 'N') onlvalidtn,INSURANCEMASTER.INC_COPAYDED_SPLIT,INSURANCEMASTER.INC_MEMIDFORMAT,CUSTOMER.CUC_NAME,  CUSTOMER.CU_CODE "
                sSqlCommand += "    FROM INSURANCEMASTER, TPADETL,CUSTOMER "
                sSqlCommand += "   WHERE     INSURANCEMASTER.IN_CODE = TPADETL.IN_CODE "
                sSqlCommand += "         AND INSURANCEMASTER.inC_status = 'Y' "
                sSqlCommand += "         AND TPADETL.TP_CODE = ? "
                oSqlCommand.Parameters.AddWithValue("@tpacode", tpacode)
                sSqlCommand += "         AND TPADETL.TPA_STATUS = 'Y' "
                sSqlCommand += "         AND CUSTOMER.CU_CODE=INSURANCEMASTER.cu_code "
                sSqlCommand += "         AND CUSTOMER.CUC_STATUS='Y' "
                If filter.Trim.Length > 0 Then
                    sSqlCommand = sSqlCommand & " And INSURANCEMASTER.inC_DESC like '%' || ? || '%'"
                    oSqlCommand.Parameters.AddWithValue("@filter", filter.ToUpper)
                End If
                sSqlCommand += "ORDER BY INSURANCEMASTER.inC_DESC "
            End If
            oSqlCommand.CommandText = sSqlCommand
            Using oSqlDR As OleDbDataReader = oSqlCommand.ExecuteReader()
                oDatatable.Load(oSqlDR)
            End Using
            oSqlConnection.Close()
            Return oDatatable
        Catch ex As Exception
            oAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl() & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Throw New Exception("Failed ", ex)
        Finally
            oSqlCommand.Dispose()
            oSqlConnection.Dispose()
        End Try

    End Function
    ''' <summary>
    ''' Returns the date twelve months after insurefrom, computed by Oracle add_months. A start on
    ''' the last day of a month lands on the last day of the month a year on.
    ''' </summary>
    Public Function Checkinsurancevalidity(ByVal insurefrom As Date) As Date
        Dim oAppSettings As New AppSettings
        Dim oSqlConnection As New OleDbConnection
        Dim oSqlCommand As New OleDbCommand
        Dim renewaldt As New Date
        Dim sSqlCommand As String = ""
        Try
            oSqlConnection.ConnectionString = oAppSettings.GetConnectionString
            oSqlConnection.Open()
            oSqlCommand.Connection = oSqlConnection
            ' insurefrom is turned into text with the invariant culture in the dd/mm/yyyy form
            ' that to_date reads, so the two formats always agree.
            sSqlCommand = " select add_months ( to_date('" & insurefrom.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/mm/YYYY') , 12 ) from dual  "
            oSqlCommand.CommandText = sSqlCommand
            ' The scalar is turned into text and then converted to Date on assignment, so the
            ' result depends on that text being readable as a date.
            renewaldt = oSqlCommand.ExecuteScalar & ""
            oSqlConnection.Close()
            Return renewaldt
        Catch ex As Exception
            oAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl() & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Throw New Exception("Failed ", ex)
        Finally
            oSqlCommand.Dispose()
            oSqlConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns the distinct code and description of active schemes, optionally narrowed to
    ''' descriptions containing the upper-cased filter and capped at nRows rows.
    ''' </summary>
    Public Function GetAllScheme(ByVal filter As String, Optional ByVal nRows As Integer = 0) As DataTable
        Dim oAppSettings As New AppSettings
        Dim oSqlConnection As New OleDbConnection
        Dim oSqlCommand As New OleDbCommand
        Dim oClsDbFunctions As New ClassDbFunctions
        Dim oDatatable As New DataTable
        Dim sSqlCommand As String = ""
        Try
            oSqlConnection.ConnectionString = oAppSettings.GetConnectionString
            oSqlConnection.Open()
            oSqlCommand.Connection = oSqlConnection
            sSqlCommand = " select distinct SCHEMEMAST.SC_CODE ,SCHEMEMAST.SCC_DESC  from schememast  "
            sSqlCommand += "where SCHEMEMAST.SCC_STATUS ='Y' "
            ' A blank filter leaves out both the clause and the parameter, so the statement has
            ' either zero or one placeholder.
            If filter.Trim.Length > 0 Then
                sSqlCommand = sSqlCommand & " And SCHEMEMAST.SCC_DESC like '%' || ? || '%' "
                oSqlCommand.Parameters.AddWithValue("@filter", filter.ToUpper)
            End If
            sSqlCommand += " ORDER BY SCHEMEMAST.SCC_DESC"
            ' The row limit wraps the ordered query, so Rownum is applied after ORDER BY. With
            ' nRows 20 the result is the first 20 schemes by description. Zero or a negative value
            ' means no limit.
            If nRows > 0 Then
                sSqlCommand = "select * from (" & sSqlCommand & ") where Rownum <= " & nRows
            End If
            oSqlCommand.CommandText = sSqlCommand
            Using oSqlDR As OleDbDataReader = oSqlCommand.ExecuteReader()
                oDatatable.Load(oSqlDR)
            End Using
            oSqlConnection.Close()
            Return oDatatable
        Catch ex As Exception
            oAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl() & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Throw New Exception("Failed ", ex)
        Finally
            oSqlCommand.Dispose()
            oSqlConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Computes a renewal date in Oracle: the registration date plus month months, plus day days.
    ''' For example, month "12" and day "-1" give one day short of a year after regdate.
    ''' </summary>
    Public Function Nextrenewaldate(ByVal regdate As String, ByVal day As String, ByVal month As String) As Date
        Dim oAppSettings As New AppSettings
        Dim oSqlConnection As New OleDbConnection
        Dim oSqlCommand As New OleDbCommand
        Dim renewaldt As New Date
        Dim sSqlCommand As String = ""
        Try
            oSqlConnection.ConnectionString = oAppSettings.GetConnectionString
            oSqlConnection.Open()
            oSqlCommand.Connection = oSqlConnection
            ' regdate must be text in day/month/four-digit-year form for the to_date mask.
            sSqlCommand = " select add_months ( to_date(?,'dd/mm/YYYY') ,? ) +? from dual "
            oSqlCommand.CommandText = sSqlCommand
            ' The binding order is date, months, then days, matching the question marks left to
            ' right. This differs from the parameter order of the method signature.
            oSqlCommand.Parameters.AddWithValue("@regdate", regdate)
            oSqlCommand.Parameters.AddWithValue("@month", month)
            oSqlCommand.Parameters.AddWithValue("@day", day)
            ' The Oracle date is turned into text and then converted to Date on assignment.
            renewaldt = oSqlCommand.ExecuteScalar & ""
            oSqlConnection.Close()
            Return renewaldt
        Catch ex As Exception
            oAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl() & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Throw New Exception("Failed ", ex)
        Finally
            oSqlCommand.Dispose()
            oSqlConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns, as a string, how many ipadmiss rows exist for the patient. "0" means the patient
    ''' has no admission rows.
    ''' </summary>
    Public Function Findipno(ByVal ptno As String) As String
        Dim oAppSettings As New AppSettings
        Dim oSqlConnection As New OleDbConnection
        Dim oSqlCommand As New OleDbCommand
        Dim oUserInfoDTOList As New List(Of UserGroupDto)
        Dim sSqlCommand As String = ""
        Dim ipn As String = ""
        Try

            oSqlConnection.ConnectionString = oAppSettings.GetConnectionString
            oSqlConnection.Open()
            oSqlCommand.Connection = oSqlConnection
            sSqlCommand = "select count(*)counts from ipadmiss where IPADMISS.PT_NO  =?  "
            oSqlCommand.CommandText = sSqlCommand
            oSqlCommand.Parameters.AddWithValue("@ptno", ptno)
            ' Appending "" turns the numeric count into its text form.
            ipn = oSqlCommand.ExecuteScalar & ""


            oSqlConnection.Close()
            Return ipn
        Catch ex As Exception
            oAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl() & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Throw New Exception("Failed ", ex)
        Finally
            oSqlCommand.Dispose()
            oSqlConnection.Dispose()
        End Try

    End Function


End Class
