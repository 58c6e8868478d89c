' Read-only lookup queries for settings screens: counters with their payment-type flags, patient
' types, department lists, dynamic form entries for one patient visit, procedure rates, and a
' financial-year label. Each query method builds an OleDb connection from
' AppSettings.GetConnectionString and assembles SQL text with positional ? placeholders. It binds
' any values with AddWithValue in the order the placeholders appear, loads the reader into a new
' DataTable, and disposes the command and connection in Finally. On failure each method logs
' through AppSettings.SaveTextToFile; most then return Nothing, but GetDepartment throws and
' GetFinancialYear returns an empty string.
Imports System.Data.OleDb
Imports System.Web
Imports Cylaza.Sysatro.CAS.Core
Partial Public Class SettingsDAL

    ''' <summary>
    ''' Returns active counters only, since a null status is read as 'N'. Each payment-type flag
    ''' defaults to 'N' when null, so callers can test the flags for 'Y' without handling DBNull.
    ''' </summary>
    Public Function GetCounterPaymentType(Optional ByVal sFilter As String = "") As DataTable
        Dim objAppSettings As New AppSettings
        Dim oConnection As OleDbConnection = New OleDbConnection
        Dim oCommand As OleDbCommand = New OleDbCommand
        Dim data As DataTable = New DataTable
        Dim sSql As String = ""
        Try
            oConnection.ConnectionString = objAppSettings.GetConnectionString
            oConnection.Open()
            oCommand.Connection = oConnection


            sSql = "SELECT CN_CODE COUNTERCODE,"
            sSql += "CNC_DESC COUNTERNAME,"
            sSql += "CNC_ALIAS COUNTERALIAS,"
            sSql += "NVL (CNC_CASHTYPE, 'N') CASHTYPE,"
            sSql += "NVL (CNC_CREDITTYPE, 'N') CREDITTYPE,"
            sSql += "NVL (CNC_COMPLITYPE, 'N') COMPLITYPE,"
            sSql += "NVL (CNC_OPCREDITTYPE, 'N') OPCREDITTYPE"
            sSql += " FROM(OPCOUNTER)"
            sSql += " WHERE NVL (CNC_STATUS, 'N') = 'Y' "

            ' A blank or whitespace-only filter adds no condition, so every active counter is
            ' returned. Otherwise the filter is upper-cased before binding and wrapped in %
            ' wildcards by the SQL concatenation, so it matches only descriptions whose stored
            ' text contains that upper-case form; "cash" becomes a search for CASH anywhere in
            ' CNC_DESC. A Nothing filter throws on Trim and ends in the Catch.
            If sFilter.Trim.Length > 0 Then
                sSql = sSql & " And CNC_DESC like '%' || ? || '%'"
                oCommand.Parameters.AddWithValue("Filter", sFilter.ToUpper)
            End If

            oCommand.CommandText = sSql

            ' Load reads the whole result into the table, and the Using block closes the reader
            ' before the connection is closed.
            Using oDataReader As OleDbDataReader = oCommand.ExecuteReader
                data.Load(oDataReader)
            End Using
            oConnection.Close()
            Return data

        Catch ex As Exception
            ' The log entry joins class name, method name, exception message and the current
            ' request URL, so this path expects HttpContext.Current to hold a live request.
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")

            Return Nothing
        Finally
            ' Finally disposes both objects on every path, so the connection is released even when
            ' Open or ExecuteReader fails before the explicit Close.
            oCommand.Dispose()
            oConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Lists active patient types ordered by description, optionally narrowed to one code, a
    ''' description substring, or both. OleDb binds ? placeholders by position rather than by the
    ''' names passed to AddWithValue, so PtCode must be added before Filter to match their order in
    ''' the SQL text.
    ''' </summary>
    Public Function Getpatienttype(Optional ByVal sFilter As String = "", Optional ByVal sPtCode As String = "") As DataTable
        Dim objAppSettings As New AppSettings
        Dim oConnection As OleDbConnection = New OleDbConnection
        Dim oCommand As OleDbCommand = New OleDbCommand
        Dim data As DataTable = New DataTable
        Dim sSql As String = ""
        Try
            oConnection.ConnectionString = objAppSettings.GetConnectionString
            oConnection.Open()
            oCommand.Connection = oConnection
            sSql = " SELECT PT_CODE, PTC_DESC, PTC_ALIAS,PTC_TYPE"
            sSql += " FROM PATTYPE"
            sSql += " WHERE NVL(PTC_STATUS,'N')='Y' "
            ' In Visual Basic a Nothing string compares equal to "", so both an empty and a
            ' missing code skip this condition.
            If sPtCode <> "" Then
                sSql = sSql & " And PT_CODE = ?"
                oCommand.Parameters.AddWithValue("PtCode", sPtCode)
            End If
            If sFilter.Trim.Length > 0 Then
                sSql = sSql & " And PTC_DESC like '%' || ? || '%'"
                oCommand.Parameters.AddWithValue("Filter", sFilter.ToUpper)
            End If

            sSql = sSql & " ORDER BY PTC_DESC "
            oCommand.CommandText = sSql

            Using oDataReader As OleDbDataReader = oCommand.ExecuteReader
                data.Load(oDataReader)
            End Using
            oConnection.Close()
            Return data

        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")

            Return Nothing
        Finally
            oCommand.Dispose()
            oConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Same active patient-type list as Getpatienttype without the code filter; a filter of "a"
    ''' binds "A" and returns types whose description contains A, sorted by description.
    ''' </summary>
    Public Function Getpatienttypeforedit(Optional ByVal sFilter As String = "") As DataTable
        Dim objAppSettings As New AppSettings
        Dim oConnection As OleDbConnection = New OleDbConnection
        Dim oCommand As OleDbCommand = New OleDbCommand
        Dim data As DataTable = New DataTable
        Dim sSql As String = ""
        Try
            oConnection.ConnectionString = objAppSettings.GetConnectionString
            oConnection.Open()
            oCommand.Connection = oConnection
            sSql = " SELECT PT_CODE, PTC_DESC, PTC_ALIAS,PTC_TYPE"
            sSql += " FROM PATTYPE"
            sSql += " WHERE NVL(PTC_STATUS,'N')='Y' "

            If sFilter.Trim.Length > 0 Then
                sSql = sSql & " And PTC_DESC like '%' || ? || '%'"
                oCommand.Parameters.AddWithValue("Filter", sFilter.ToUpper)
            End If
            sSql = sSql & "ORDER BY PTC_DESC "
            oCommand.CommandText = sSql

            Using oDataReader As OleDbDataReader = oCommand.ExecuteReader
                data.Load(oDataReader)
            End Using
            oConnection.Close()
            Return data

        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")

            Return Nothing
        Finally
            oCommand.Dispose()
            oConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Builds a financial-year label from the starting month that GetHospitalSettings returns. With
    ''' a starting month of 1 the label is the four-digit calendar year, converted implicitly from
    ''' Integer to String. Otherwise two two-digit years are joined: a date on or after the starting
    ''' month opens a year ending in the next calendar year, and an earlier date belongs to the year
    ''' that began in the previous one.
    ''' </summary>
    Public Function GetFinancialYear(dDate As Date) As String
        Dim objAppSettings As New AppSettings
        Try
            Dim sFinancialYear As String = ""
            Dim objSettingsDto As New HospitalSettingsDto
            objSettingsDto = GetHospitalSettings("")
            If objSettingsDto.FinYearStartingMonth = 1 Then
                sFinancialYear = dDate.Year
            Else
                ' With a starting month of 4, a month-5 date in a year written 24 gives "24" &
                ' "25" = "2425", and a month-2 date in that same year gives "23" & "24" = "2324".
                ' InvariantCulture keeps the "yy" output as plain digits whatever the thread
                ' culture.
                If dDate.Month >= objSettingsDto.FinYearStartingMonth Then
                    sFinancialYear = dDate.ToString("yy", System.Globalization.CultureInfo.InvariantCulture) & dDate.AddYears(1).ToString("yy", System.Globalization.CultureInfo.InvariantCulture)
                Else
                    sFinancialYear = dDate.AddYears(-1).ToString("yy", System.Globalization.CultureInfo.InvariantCulture) & dDate.ToString("yy", System.Globalization.CultureInfo.InvariantCulture)
                End If
            End If
            Return sFinancialYear
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Failure is signalled by an empty string, not Nothing, so callers should test for "".
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' Lists saved form entries for one patient and one form code, newest first, with the entering
    ''' user's name and the form's name and single-entry flag. The inner join to USERS leaves out
    ''' any entry whose ICC_USCODE has no matching user.
    ''' </summary>
    Public Function GetDynFormEntryList(ByVal PatientNo As String, ByVal VisitSlNo As String, ByVal FormCode As String, Optional ByVal OPIP As String = "") As DataTable
        Dim objAppSettings As New AppSettings
        Dim oConnection As OleDbConnection = New OleDbConnection
        Dim oCommand As OleDbCommand = New OleDbCommand
        Dim data As DataTable = New DataTable
        Dim sSql As String = ""
        Try
            oConnection.ConnectionString = objAppSettings.GetConnectionString
            oConnection.Open()
            oCommand.Connection = oConnection

            sSql = " SELECT ICN_SLNO, "
            sSql += "       PT_NO,      "
            sSql += "       A.CK_CODE, "
            sSql += "       ICD_ENTDATE ENTRYDATE, "
            sSql += "       ICC_USCODE,B.USC_NAME USERNAME, "
            sSql += "       ICD_EDTDATE, "
            sSql += "       VSC_SLNO,  IP_NO,C.CKL_NAME,nvl(C.CKC_SINGLEENTRY,'N') CKC_SINGLEENTRY  "
            sSql += "  FROM IPCHECKLISTMST A, USERS B,checklistmaster C "
            sSql += " WHERE B.US_CODE = A.ICC_USCODE  "
            sSql = sSql + " AND A.CK_CODE =C.CK_CODE AND A.CK_CODE = ?  "
            ' Parameters are appended in the same order as their placeholders: form code, patient
            ' number, then the visit number when a visit branch applies. Each value is trimmed, so
            ' a Nothing argument throws and ends in the Catch.
            oCommand.Parameters.AddWithValue("FormCode", FormCode.Trim())
            sSql = sSql + " AND PT_NO = ?  "
            oCommand.Parameters.AddWithValue("PatientNo", PatientNo.Trim())
            ' OPIP chooses the column VisitSlNo is matched against: "IP" compares IP_NO and "OP"
            ' compares VSC_SLNO. Any other value, including the default "", adds no visit
            ' condition and ignores VisitSlNo, so every entry of that form for the patient is
            ' returned.
            If OPIP = "IP" Then
                sSql = sSql + " AND IP_no = ? "
                oCommand.Parameters.AddWithValue("VisitSlNo", VisitSlNo.Trim())
            ElseIf OPIP = "OP" Then
                sSql = sSql + " AND VSC_SLNO = ? "
                oCommand.Parameters.AddWithValue("VisitSlNo", VisitSlNo.Trim())
            End If

            sSql = sSql & "ORDER BY ICD_ENTDATE DESC "

            oCommand.CommandText = sSql

            Using oDataReader As OleDbDataReader = oCommand.ExecuteReader
                data.Load(oDataReader)
            End Using
            oConnection.Close()

            Return data

        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")

            Return Nothing
        Finally
            oCommand.Dispose()
            oConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns each department reached by at least one doctor through one of its specialities, with
    ''' no status filter and a null status reported as 'N'. The joins give one row per doctor, so
    ''' GROUP BY collapses them: a department reached by three doctors across two specialities
    ''' yields three joined rows and one result row.
    ''' </summary>
    Public Function GetDoctorDepartment() As DataTable
        Dim objAppSettings As New AppSettings
        Dim oConnection As OleDbConnection = New OleDbConnection
        Dim oCommand As OleDbCommand = New OleDbCommand
        Dim data As DataTable = New DataTable
        Dim sSql As String = ""
        Try
            oConnection.ConnectionString = objAppSettings.GetConnectionString
            oConnection.Open()
            oCommand.Connection = oConnection

            sSql = " SELECT DEPARTMENT.DP_CODE, "
            sSql += "  DEPARTMENT.DPC_DESC,NVL(DEPARTMENT.DPC_STATUS,'N')DPC_STATUS "
            sSql += " FROM DEPARTMENT "
            sSql += " JOIN SPECIALITY "
            sSql += " ON SPECIALITY.DP_CODE= DEPARTMENT.DP_CODE "
            sSql += " JOIN DOCTOR "
            sSql += " ON DOCTOR.SP_CODE = SPECIALITY.SP_CODE "
            sSql += " GROUP BY DEPARTMENT.DP_CODE, "
            sSql += "  DEPARTMENT.DPC_DESC,DPC_STATUS "
            sSql += " ORDER BY DEPARTMENT.DPC_DESC"

            oCommand.CommandText = sSql

            Using oDataReader As OleDbDataReader = oCommand.ExecuteReader
                data.Load(oDataReader)
            End Using
            oConnection.Close()

            Return data

        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")

            Return Nothing
        Finally
            oCommand.Dispose()
            oConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Lists active departments by name. After logging, this method throws a wrapped exception, so
    ''' its callers receive an exception rather than Nothing.
    ''' </summary>
    Public Function GetDepartment() As DataTable
        Dim objAppSettings As New AppSettings
        Dim oConnection As OleDbConnection = New OleDbConnection
        Dim oCommand As OleDbCommand = New OleDbCommand
        Dim data As DataTable = New DataTable
        Dim sSql As String = ""
        Try
            oConnection.ConnectionString = objAppSettings.GetConnectionString
            oConnection.Open()
            oCommand.Connection = oConnection
            sSql = " SELECT DEPARTMENT.DPC_DESC DepartmentName,DEPARTMENT.DP_CODE DEPARTMENTCODE"
            sSql += " FROM DEPARTMENT "
            ' There is no NVL here, but a null status fails the = 'Y' test anyway, so the result
            ' matches the NVL form used elsewhere.
            sSql += " WHERE DEPARTMENT.DPC_STATUS = 'Y' order by  DEPARTMENT.DPC_DESC ASC"
            oCommand.CommandText = sSql
            Using oDataReader As OleDbDataReader = oCommand.ExecuteReader
                data.Load(oDataReader)
            End Using
            oConnection.Close()
            Return data

        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Throw New Exception("Failed to get  department.", ex)
        Finally
            oCommand.Dispose()
            oConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns active procedures in active categories with a rate chosen by visit kind and scheme
    ''' flag, always limited through VW_PRODESCRIPTION to the hospital code in Session("HoCode").
    ''' Four SQL shapes are built: IP with scheme, OP with scheme, IP without scheme, and a general
    ''' rate for anything else. Every branch names RCC_DESC and scc_desc, using '' where it has
    ''' none, so the shared ORDER BY resolves in all four.
    ''' </summary>
    Public Function GetPRrocedureRateFD(Optional ByVal sFilter As String = "", Optional ByVal _incon As String = "", Optional ByVal IPOP As String = "", Optional ByVal Scheme As String = "") As DataTable
        Dim objAppSettings As New AppSettings
        Dim oConnection As OleDbConnection = New OleDbConnection
        Dim oCommand As OleDbCommand = New OleDbCommand
        Dim data As DataTable = New DataTable
        Dim sSql As String = ""
        Try
            oConnection.ConnectionString = objAppSettings.GetConnectionString
            oConnection.Open()
            oCommand.Connection = oConnection

            ' The scheme tests come first, so IP with Scheme "Y" never reaches the plain IP
            ' branch. IPOP is trimmed for the IP tests but not for the OP test, so " OP" with
            ' Scheme "Y" falls through to the general-rate branch.
            If IPOP.Trim() = "IP" And Scheme.Trim() = "Y" Then

                sSql = sSql + "SELECT PRODESCRIPTION.PD_CODE, "
                sSql = sSql + "  Initcap(PRODESCRIPTION.PDC_DESC) PDC_DESC, "
                sSql = sSql + "  Initcap(PRODESCRIPTION.PDC_ALIAS) PDC_ALIAS, "
                sSql = sSql + "  PROCATEGORY.PCC_DESC, "
                sSql = sSql + "  PRODESCRIPTION.CLINICALPROCCODE, "
                sSql = sSql + "  PRODESCRIPTION.PDN_AMOUNT, "
                sSql = sSql + "  PRODESCRIPTION.PC_CODE, "
                sSql = sSql + "  PRODESCRIPTION.CPT_CODE, "
                sSql = sSql + "  Initcap(ROOMCATEGORY.RCC_DESC)RCC_DESC, "
                sSql = sSql + "  Initcap(schememast.scc_desc)scc_desc, "
                ' When the scheme row's status is 'Y', the discount percentage is taken off the IP
                ' rate: a rate of 1000 with SCN_DISCOUNTPER 10 gives 1000 - 1000*10/100 = 900.
                ' Otherwise the undiscounted rate is returned, and nulls in either column count as
                ' 0.
                sSql = sSql + "   CASE "
                sSql = sSql + "  WHEN schemeip.sc_status='Y' THEN "
                sSql = sSql + "  NVL(schemeip.scn_iprate, 0)-(NVL(schemeip.scn_iprate, 0)*NVL(schemeip.SCN_DISCOUNTPER, 0)/100) "
                sSql = sSql + "  ELSE "
                sSql = sSql + "  NVL(schemeip.scn_iprate, 0) "
                sSql = sSql + "  END "
                sSql = sSql + "   AS "
                sSql = sSql + "  PDN_RATE"
                sSql = sSql + "  FROM PROCATEGORY, "
                sSql = sSql + "  PRODESCRIPTION, "
                sSql = sSql + "  progroup, "
                sSql = sSql + "  ROOMCATEGORY, "
                sSql = sSql + "  SchemeIP, "
                sSql = sSql + "  Schememast,VW_PRODESCRIPTION "
                sSql = sSql + "  WHERE PRODESCRIPTION.PG_CODE = PROGROUP.PG_CODE "
                sSql = sSql + "  AND PROCATEGORY.PC_CODE      =PROGROUP.PC_CODE "
                sSql = sSql + "  AND SchemeIP.RC_CODE         =ROOMCATEGORY.RC_CODE(+) "
                sSql = sSql + "  AND PRODESCRIPTION.PD_CODE   =SchemeIP.PD_CODE(+) "
                sSql = sSql + "  AND SchemeIP.sc_code         =Schememast.sc_code(+) "
                sSql = sSql + "    AND VW_PRODESCRIPTION.PD_CODE=PRODESCRIPTION.PD_CODE"
                sSql = sSql + "    AND vw_prodescription.mh_code=?"
                ' Both placeholders take the same session hospital code, so it is added twice to
                ' fill the two positional slots in order. A missing session value becomes ""
                ' through the If operator.
                oCommand.Parameters.AddWithValue("HoCode", If(CStr(HttpContext.Current.Session("HoCode")), ""))
                sSql = sSql + "    AND SchemeIP.SCC_MHCODE=?"
                oCommand.Parameters.AddWithValue("HoCode", If(CStr(HttpContext.Current.Session("HoCode")), ""))
                sSql = sSql + "  AND PRODESCRIPTION.PDC_STATUS='Y' "
                sSql = sSql + "  AND PROCATEGORY.PCC_STATUS   ='Y'"

            ElseIf IPOP = "OP" And Scheme.Trim() = "Y" Then
                sSql = sSql + "SELECT PRODESCRIPTION.PD_CODE, "
                sSql = sSql + "  Initcap(PRODESCRIPTION.PDC_DESC) PDC_DESC, "
                sSql = sSql + "  Initcap(PRODESCRIPTION.PDC_ALIAS) PDC_ALIAS, "
                sSql = sSql + "  PROCATEGORY.PCC_DESC, "
                sSql = sSql + "  PRODESCRIPTION.CLINICALPROCCODE, "
                sSql = sSql + "  PRODESCRIPTION.PDN_AMOUNT, "
                sSql = sSql + "  PRODESCRIPTION.PC_CODE, "
                sSql = sSql + "  PRODESCRIPTION.CPT_CODE, "
                sSql = sSql + "  ''RCC_DESC, "
                sSql = sSql + "  Initcap(schememast.scc_desc)scc_desc, "
                ' Same discount rule as the IP scheme branch, applied to the OP rate; RCC_DESC is
                ' '' because this query joins no room category.
                sSql = sSql + "   CASE "
                sSql = sSql + "   WHEN schemeOP.sc_status='Y' THEN "
                sSql = sSql + "  NVL(schemeOP.scn_oprate,0)-(NVL(schemeOP.scn_oprate,0)*NVL(schemeOP.SCN_DISCOUNTPER,0)/100) "
                sSql = sSql + "   ELSE "
                sSql = sSql + "  NVL(schemeOP.scn_oprate,0) "
                sSql = sSql + "  END "
                sSql = sSql + "   AS "
                sSql = sSql + "  PDN_RATE "
                sSql = sSql + "  FROM PROCATEGORY, "
                sSql = sSql + "  PRODESCRIPTION, "
                sSql = sSql + "  progroup, "
                sSql = sSql + "  schemeOP, "
                sSql = sSql + "  Schememast,VW_PRODESCRIPTION "
                sSql = sSql + "  WHERE PRODESCRIPTION.PG_CODE = PROGROUP.PG_CODE "
                sSql = sSql + "  AND PROCATEGORY.PC_CODE      =PROGROUP.PC_CODE "
                sSql = sSql + "  AND PRODESCRIPTION.PD_CODE   =SchemeOP.PD_CODE(+) "
                sSql = sSql + "  AND SchemeOP.sc_code         =Schememast.sc_code(+) "
                sSql = sSql + "    AND VW_PRODESCRIPTION.PD_CODE=PRODESCRIPTION.PD_CODE"

                sSql = sSql + "    AND vw_prodescription.mh_code=?"
                oCommand.Parameters.AddWithValue("HoCode", If(CStr(HttpContext.Current.Session("HoCode")), ""))
                sSql = sSql + "    AND SchemeOP.scc_mhcode=?"
                oCommand.Parameters.AddWithValue("HoCode", If(CStr(HttpContext.Current.Session("HoCode")), ""))
                sSql = sSql + "  AND PRODESCRIPTION.PDC_STATUS='Y' "
                sSql = sSql + "  AND PROCATEGORY.PCC_STATUS   ='Y'"

            ElseIf IPOP.Trim() = "IP" Then
                sSql = sSql + "SELECT PRODESCRIPTION.PD_CODE, "
                sSql = sSql + "  Initcap(PRODESCRIPTION.PDC_DESC) PDC_DESC, "
                sSql = sSql + "  Initcap(PRODESCRIPTION.PDC_ALIAS) PDC_ALIAS, "
                sSql = sSql + "  PROCATEGORY.PCC_DESC, "
                sSql = sSql + "  PRODESCRIPTION.CLINICALPROCCODE, "
                sSql = sSql + "  PRODESCRIPTION.PC_CODE, "
                sSql = sSql + "  PRODESCRIPTION.CPT_CODE, "
                ' Without a scheme, procedures flagged PDC_HOUR = 'Y' take the hourly rate and
                ' others take the amount less its discount amount, for example 500 - 50 = 450,
                ' with nulls counted as 0.
                sSql = sSql + "  CASE "
                sSql = sSql + "    WHEN PRODESCRIPTION.PDC_HOUR='Y' "
                sSql = sSql + "    THEN NVL(PRDESCDETL.PDN_HOURRATE,0) "
                sSql = sSql + "     ELSE NVL(PRDESCDETL.PDN_AMOUNT,0)-NVL(PRDESCDETL.PDN_DISCAMOUNT,0) "
                sSql = sSql + "  END AS PDN_RATE, "
                sSql = sSql + "  Initcap(ROOMCATEGORY.RCC_DESC)RCC_DESC, "
                sSql = sSql + "  '' scc_desc"
                sSql = sSql + "    FROM PROCATEGORY, "
                sSql = sSql + "  PRODESCRIPTION, "
                sSql = sSql + "  progroup, "
                sSql = sSql + "  PRDESCDETL, "
                sSql = sSql + "  ROOMCATEGORY,VW_PRODESCRIPTION "
                sSql = sSql + "  WHERE PRODESCRIPTION.PG_CODE = PROGROUP.PG_CODE "
                sSql = sSql + "  AND PROCATEGORY.PC_CODE      =PROGROUP.PC_CODE "
                sSql = sSql + "  AND PRDESCDETL.PD_CODE(+)    =PRODESCRIPTION.PD_CODE "
                sSql = sSql + "  AND PRDESCDETL.RC_CODE       =ROOMCATEGORY.RC_CODE(+) "
                sSql = sSql + "    AND VW_PRODESCRIPTION.PD_CODE=PRODESCRIPTION.PD_CODE"

                sSql = sSql + "    AND vw_prodescription.mh_code=?"
                oCommand.Parameters.AddWithValue("HoCode", If(CStr(HttpContext.Current.Session("HoCode")), ""))
                sSql = sSql + "    AND PRDESCDETL.PDC_MHCODE=?"
                oCommand.Parameters.AddWithValue("HoCode", If(CStr(HttpContext.Current.Session("HoCode")), ""))
                sSql = sSql + "  AND PRODESCRIPTION.PDC_STATUS='Y' "
                sSql = sSql + "  AND PROCATEGORY.PCC_STATUS   ='Y'"
            Else
                ' The rate comes straight from VW_PRODESCRIPTION for the session hospital. This
                ' branch has a single placeholder, so only one parameter is added.
                sSql = " SELECT PRODESCRIPTION.PD_CODE, "
                sSql = sSql + "  Initcap(PRODESCRIPTION.PDC_DESC) PDC_DESC, "
                sSql = sSql + "  Initcap(PRODESCRIPTION.PDC_ALIAS) PDC_ALIAS, "
                sSql = sSql + "       PROCATEGORY.PCC_DESC, "
                sSql = sSql + "       PRODESCRIPTION.CLINICALPROCCODE, "
                sSql = sSql + "       vw_prodescription.PDN_AMOUNT, "
                sSql = sSql + "       NVL(vw_prodescription.PDN_RATE,0)PDN_RATE, "
                sSql = sSql + "       PRODESCRIPTION.PC_CODE, "
                sSql = sSql + "       PRODESCRIPTION.CPT_CODE,''RCC_DESC,'' scc_desc"
                sSql = sSql + "  FROM PROCATEGORY, PRODESCRIPTION,progroup,VW_PRODESCRIPTION "
                sSql = sSql + "   WHERE PRODESCRIPTION.PG_CODE = PROGROUP.PG_CODE  and PROCATEGORY.PC_CODE=PROGROUP.PC_CODE and PRODESCRIPTION.PDC_STATUS='Y' AND PROCATEGORY.PCC_STATUS='Y'  "
                sSql = sSql + "    AND VW_PRODESCRIPTION.PD_CODE=PRODESCRIPTION.PD_CODE"
                sSql = sSql + "    AND vw_prodescription.mh_code=?"
                oCommand.Parameters.AddWithValue("HoCode", If(CStr(HttpContext.Current.Session("HoCode")), ""))
            End If
            ' sFilter is appended as text after upper-casing rather than bound, so it must be a
            ' complete condition beginning with its own connector such as AND. Upper-casing also
            ' changes any literal inside it.
            If sFilter.Trim.Length > 0 Then
                sSql = sSql & sFilter.ToUpper
            End If
            ' _incon is expected to end with a comma, because everything from its last comma
            ' onward is removed: "'A','B'," becomes "'A','B'" for the IN list, but "'A','B'" would
            ' become "'A'". A non-empty value with no comma makes LastIndexOf return -1, so Remove
            ' throws and the method returns Nothing through the Catch.
            If _incon.Trim.Length > 0 Then
                _incon = _incon.Remove(_incon.LastIndexOf(","))
                sSql = sSql + " AND  PROCATEGORY.PCC_TYPE IN(" + _incon + " )"
            End If

            ' The ORDER BY is added after both optional fragments so that they stay inside the
            ' WHERE clause.
            sSql = sSql + " ORDER BY PRODESCRIPTION.PDC_DESC,scc_desc,RCC_DESC"
            oCommand.CommandText = sSql
            Using oDataReader As OleDbDataReader = oCommand.ExecuteReader
                data.Load(oDataReader)
            End Using
            oConnection.Close()
            Return data

        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oCommand.Dispose()
            oConnection.Dispose()
        End Try
    End Function

End Class
