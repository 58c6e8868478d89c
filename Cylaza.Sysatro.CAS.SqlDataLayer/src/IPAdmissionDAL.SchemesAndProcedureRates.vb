' Reads inpatient admission data for schemes and procedure rates: bed and package counts,
' occupied-bed details, patient insurance policies, procedure and scheme rates and discounts,
' common scheme procedures and encounter types. Every method opens its own OleDbConnection, builds
' SQL text with "?" placeholders and adds one parameter per placeholder in the same order, because
' OLE DB binds parameters by position and not by name. Null string arguments are sent as empty
' strings through If(x, ""). The methods share no state and can be called in any order. On an
' exception each method writes a log entry and returns a fallback, and the Finally block disposes
' the command and connection on every path.
Imports System.Data.OleDb
Partial Public Class IPAdmissionDAL


    ''' <summary>
    ''' Counts the package room rows for a package whose room type is shared by a bed, optionally
    ''' narrowed to one bed, and returns the count as an Integer.
    ''' </summary>
    Public Function GetCountPackageByBedStatus(ByVal pkcode As String, ByVal bdcode As String) As Integer
        Dim AppSettings As New AppSettings
        Dim SqlConnection As New OleDbConnection
        Dim SqlCommand As New OleDbCommand
        Dim strSql As String = ""
        Dim clientuser As String = ""
        ' Holds the count as a string, so the object from ExecuteScalar converts to text here and
        ' back to Integer on return; for example, a count of 3 becomes "3" and then 3.
        Dim iCount As String = "0"
        Try
            SqlConnection.ConnectionString = AppSettings.GetConnectionString
            SqlConnection.Open()
            clientuser = AppSettings.GetClinicalUser()
            SqlCommand.Connection = SqlConnection

            ' The comma join with the rt_code equality counts one row for each pairing of a
            ' package room type with a bed of that room type, so a room type with four beds adds
            ' four to the count when no bed is given.
            strSql = "  select count ( PACKAGEDETAIL_Room.RT_CODE ) from PACKAGEDETAIL_Room ,  " _
  + " bed where PACKAGEDETAIL_Room.rt_code =bed.rt_code and PACKAGEDETAIL_Room.pk_code = ?"
            SqlCommand.Parameters.AddWithValue("?", If(pkcode, ""))
            ' In VB string comparison Nothing equals "", so both a null and an empty bdcode skip
            ' the bed filter, and the second placeholder and parameter are then left out together.
            If bdcode <> "" Then
                strSql = strSql + " and bed.bd_code = ?   "
                SqlCommand.Parameters.AddWithValue("?", bdcode)
            End If
            SqlCommand.CommandText = strSql
            iCount = SqlCommand.ExecuteScalar
            Return iCount
        Catch ex As Exception
            ' Builds the log message from the class name, the method name, the exception message
            ' and the current web request's raw URL, so it needs HttpContext.Current to be set
            ' while it runs.
            AppSettings.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " + ex.Message + " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl + " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' On failure this returns 0, which is the same value a query with no matching rows
            ' gives.
            Return 0
        Finally
            ' Finally runs after the Return statements too, so the command and connection are
            ' released whether the query succeeds or fails.
            SqlCommand.Dispose()
            SqlConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns a one-column table with the IP number stored for a patient number.
    ''' </summary>
    Public Function GetIpNoForPermntIpNo(ByVal ptno As String) As DataTable
        Dim AppSettings As New AppSettings
        Dim SqlConnection As New OleDbConnection
        Dim SqlCommand As New OleDbCommand
        Dim clsdb As New ClassDbFunctions
        Dim dt As New DataTable
        Dim strSql As String = ""
        Try
            SqlConnection.ConnectionString = AppSettings.GetConnectionString
            SqlConnection.Open()
            SqlCommand.Connection = SqlConnection

            ' nvl turns a missing IP number into the text '0', so a known patient without a number
            ' gives one row holding "0", while an unknown patient number gives an empty table.
            strSql = " select nvl(PTC_IPNUMBER,'0') PTC_IPNUMBER  from patient where pt_no = ? "
            SqlCommand.Parameters.AddWithValue("?", If(ptno, ""))
            SqlCommand.CommandText = strSql
            ' The Using block closes the reader once DataTable.Load has copied every row, so the
            ' returned table does not depend on the connection.
            Using dr As OleDbDataReader = SqlCommand.ExecuteReader()
                dt.Load(dr)
            End Using
            SqlConnection.Close()
            Return dt
        Catch ex As Exception
            AppSettings.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " + ex.Message + " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl + " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Nothing signals a failure, and callers must tell it apart from an empty table, which
            ' means no patient matched.
            Return Nothing
        Finally
            SqlCommand.Dispose()
            SqlConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns the location and current patient for one occupied bed in one hospital: room
    ''' category, room type, nursing station and the patient's number and name.
    ''' </summary>
    Public Function GetOccupiedBedDetails(ByVal bedcode As String, ByVal mhcode As String) As DataTable
        Dim AppSettings As New AppSettings
        Dim SqlConnection As New OleDbConnection
        Dim SqlCommand As New OleDbCommand
        Dim dt As New DataTable
        Dim strSql As String = ""
        Try
            SqlConnection.ConnectionString = AppSettings.GetConnectionString
            SqlConnection.Open()
            SqlCommand.Connection = SqlConnection

            strSql = " select bed.bd_code,roomtype.rc_code ,roomcategory.RCC_DESC,roomcategory.RCC_ALIAS, roomtype.rt_code, "
            strSql += "roomtype.RTC_ALIAS,roomtype.RTC_DESC,bed.ns_code,NURSTATION.NSC_ALIAS,NURSTATION.nsc_desc,ipadmiss.pt_no,ipadmiss.PTC_PTNAME   "
            strSql += "from bed , roomtype,roomcategory,nurstation,ipadmiss  where  "
            ' The (+) outer joins keep a row when the bed has no matching room type, room category
            ' or nursing station, and the columns from the missing table come back null.
            strSql += "bed.rt_code =roomtype.rt_code(+)  "
            strSql += "and roomtype.rc_code=ROOMCATEGORY.rc_code(+) "
            strSql += "and bed.ns_code=nurstation.ns_code(+)  and  ipadmiss.bd_code = BED.bd_code(+) "
            ' Only beds flagged 'O' qualify, so a free bed code gives an empty table.
            strSql += "and bed.bdc_occup='O' "
            strSql = strSql + "AND BED.BDC_MHCODE = ? "
            SqlCommand.Parameters.AddWithValue("?", If(mhcode, ""))
            ' IPD_DISC being null limits the rows to admissions with no discharge recorded; the
            ' hospital code parameter is added before the bed code because its placeholder comes
            ' first in the text.
            strSql = strSql + "and bed.bd_code= ? AND IPADMISS.IPD_DISC is null "
            SqlCommand.Parameters.AddWithValue("?", If(bedcode, ""))
            strSql += "ORDER BY BED.BDC_NO ASC  "
            SqlCommand.CommandText = strSql
            Using dr As OleDbDataReader = SqlCommand.ExecuteReader()
                dt.Load(dr)
            End Using
            SqlConnection.Close()
            Return dt
        Catch ex As Exception
            AppSettings.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " + ex.Message + " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl + " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            SqlCommand.Dispose()
            SqlConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns a patient's insurance rows joined with the insurance, policy, scheme and optional
    ''' TPA masters, including deductible and co-payment settings and payer and receiver
    ''' identifiers.
    ''' </summary>
    Public Function GetInsurances(ByVal PatientNo As String, ByVal insslno As String, ByVal ValidOnly As Boolean) As DataTable
        Dim AppSettings As New AppSettings
        Dim SqlConnection As New OleDbConnection
        Dim SqlCommand As New OleDbCommand
        Dim dt As New DataTable
        Dim strSql As String = ""
        Dim sqltext As String = ""
        Dim strresult As String = ""
        Dim clientuser As String = ""
        Try
            SqlConnection.ConnectionString = AppSettings.GetConnectionString
            SqlConnection.Open()
            clientuser = AppSettings.GetClinicalUser()
            SqlCommand.Connection = SqlConnection
            strSql = " SELECT PT_NO PATIENTNO, INSURANCEMASTER.INC_DESC INSURANCENAME,POLICYMASTER.POC_NAME POLICYNAME,POLICYMASTER.PO_CODE PO_CODE,INS_POLICYNO POLICYNUMBER,  "
            strSql += "IND_PFDATE FROMDATE , IND_PTO TODATE, INS_SLNO INSURANCESERIALNO,  "
            strSql += "POLICYMASTER.SC_CODE SCHEMECODE, SCHEMEMAST.SCC_DESC SCHEMEDISCRIPTION,  "
            strSql += "OP_DEDUCTAMT OPDEDUCTAMT, OP_COPAYMENTPER OPCOPAYMENTPER,OPN_DEDUCTPER DEDUCTPER, PH_COPAYMENTPER PHCOPAYMENTPER,OP_CONCOPAYMENTPER OPCONSULTCOPAYMENTPER,  "
            strSql += "OP_COPAYFORALL OPCOPAYFORALL, OP_COPERBASEDON OPCOPERBASEDON, "
            strSql += "TPAMASTER.TPC_RECEIVERID  TPARECEIVERID,INSURANCEMASTER.INC_PAYERID INSURANCEPAYERID, PATINSURANCE.IND_MAXLIMIT IND_MAXLIMIT, "
            strSql += "INSURANCEMASTER.INC_RECEIVERID INSURANCERECEIVERID, POLICYMASTER.POC_PAYERID POLICYPAYERID, NVL(PATINSURANCE.INC_MEMBERID ,' ') INSURANCEMEMBERID,INS_CARDFILENAME,PATINSURANCE.IN_CODE "
            strSql += "FROM PATINSURANCE,INSURANCEMASTER,POLICYMASTER,SCHEMEMAST , TPAMASTER "
            strSql += "WHERE   "
            strSql += "PATINSURANCE.IN_CODE=INSURANCEMASTER.IN_CODE AND   "
            strSql += "PATINSURANCE.IN_CODE = POLICYMASTER.IN_CODE AND   "
            strSql += "PATINSURANCE.PO_CODE = POLICYMASTER.PO_CODE AND  "
            ' The TPA join is outer, so a policy with no TPA still returns a row with a null
            ' receiver id, while the insurance, policy and scheme joins are inner and drop rows
            ' that have no master entry.
            strSql += "PATINSURANCE.TP_CODE = TPAMASTER.TP_CODE (+)  AND "
            strSql += "POLICYMASTER.SC_CODE= SCHEMEMAST.SC_CODE AND   "
            strSql = strSql + "PATINSURANCE.PT_NO = ? "
            ' With ValidOnly set, only policies whose end date is today or later remain;
            ' trunc(sysdate) drops the time part, so a policy ending today still counts.
            If ValidOnly = True Then
                strSql = strSql + " and IND_PTO >= trunc(sysdate) "
            End If
            ' The HOSPITAL flag is read on the same command before the main text is assigned,
            ' while the parameter collection is still empty, so the lookup runs with no bound
            ' parameters.
            sqltext = "SELECT HOC_CENTRALHOSPITAL FROM HOSPITAL"
            SqlCommand.CommandText = sqltext
            ' Convert.ToString turns Nothing or DBNull into "", so only the exact value "Y" adds
            ' the hospital filter.
            If Convert.ToString(SqlCommand.ExecuteScalar) = "Y" Then
                strSql = strSql + "   AND PATINSURANCE.PTC_MHCODE= ? "
                ' The hospital code comes from the session key "HoCode"; if the key is missing,
                ' ToString throws and the method returns Nothing through the Catch.
                SqlCommand.Parameters.AddWithValue("?", System.Web.HttpContext.Current.Session("HoCode").ToString().Trim())
            End If
            ' A null or empty serial number returns every matching policy of the patient;
            ' otherwise the result is limited to that serial.
            If insslno <> "" Then
                strSql = strSql + " AND PATINSURANCE.INS_SLNO= ?    "
                SqlCommand.Parameters.AddWithValue("?", insslno)
            End If
            strSql = strSql + "  order by INS_SLNO asc "
            ' The patient number is inserted at position 0 because its placeholder comes first in
            ' the text. For a central hospital with a serial given, the final order is patient
            ' number, hospital code, serial, which matches the three "?" marks from left to right.
            SqlCommand.Parameters.Insert(0, New OleDbParameter("?", If(PatientNo, "")))
            SqlCommand.CommandText = strSql
            Using dr As OleDbDataReader = SqlCommand.ExecuteReader()
                dt.Load(dr)
            End Using
            SqlConnection.Close()
            Return dt
        Catch ex As Exception
            AppSettings.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " + ex.Message + " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl + " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            SqlCommand.Dispose()
            SqlConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns the active procedure with its description, alias, rate and category for one hospital
    ''' and procedure code.
    ''' </summary>
    Public Function GetProcedureRates(ByVal mhcode As String, ByVal pdcode As String) As DataTable
        Dim AppSettings As New AppSettings
        Dim SqlConnection As New OleDbConnection
        Dim SqlCommand As New OleDbCommand
        Dim dsRate As New DataTable
        Dim strSql As String = ""
        Dim clientuser As String = ""
        Try
            clientuser = AppSettings.GetClinicalUser()
            SqlConnection.ConnectionString = AppSettings.GetConnectionString
            SqlConnection.Open()
            SqlCommand.Connection = SqlConnection


            strSql = strSql + "SELECT VW_PRODESCRIPTION.PD_CODE , " _
            + "  VW_PRODESCRIPTION.PDC_DESC , " _
            + "  VW_PRODESCRIPTION.PDC_ALIAS , " _
            + " NVL(VW_PRODESCRIPTION.PDN_RATE,0)PDN_RATE, " _
            + "  PROCATEGORY.PC_CODE, " _
            + "  'N' insured " _
            + "FROM VW_PRODESCRIPTION , " _
            + "  PROGROUP, " _
            + "  PROCATEGORY " _
            + "WHERE ( VW_PRODESCRIPTION.PDC_STATUS = 'Y' ) " _
            + "AND(VW_PRODESCRIPTION.MH_CODE        = ?) " _
            + "AND(VW_PRODESCRIPTION.PD_CODE        = ?) " _
            + "AND (PROGROUP.PG_CODE                = VW_PRODESCRIPTION.PG_CODE ) " _
            + "AND (PROCATEGORY.PC_CODE             = PROGROUP.PC_CODE ) " _
            + "ORDER BY VW_PRODESCRIPTION.PDC_DESC ASC "
            ' The hospital code goes in before the procedure code to match the placeholder order
            ' in the WHERE clause.
            SqlCommand.Parameters.AddWithValue("?", If(mhcode, ""))
            SqlCommand.Parameters.AddWithValue("?", If(pdcode, ""))

            SqlCommand.CommandText = strSql
            Using dr As OleDbDataReader = SqlCommand.ExecuteReader()
                dsRate.Load(dr)
            End Using
            SqlConnection.Close()
            Return dsRate
        Catch ex As Exception
            AppSettings.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " + ex.Message + " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl + " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            SqlCommand.Dispose()
            SqlConnection.Dispose()
        End Try

    End Function
    ''' <summary>
    ''' Counts the active scheme rows for a scheme, procedure, room category and hospital, and
    ''' returns the count as a string, for example "1" when one row exists.
    ''' </summary>
    Public Function checkscheme(ByVal sccode As String, ByVal pdcode As String, ByVal rccode As String, ByVal mhcode As String) As String
        Dim AppSettings As New AppSettings
        Dim SqlConnection As New OleDbConnection
        Dim SqlCommand As New OleDbCommand
        Dim strSql As String = ""
        Dim clientuser As String = ""
        ' On failure the method returns Nothing instead of "0", so callers can tell an error apart
        ' from a count of zero.
        Dim iCount As String = "0"
        Try
            SqlConnection.ConnectionString = AppSettings.GetConnectionString
            SqlConnection.Open()
            clientuser = AppSettings.GetClinicalUser()
            SqlCommand.Connection = SqlConnection

            strSql += "SELECT COUNT(*) "
            strSql += "FROM schemeip "
            strSql = strSql + "WHERE sc_code         = ? "
            SqlCommand.Parameters.AddWithValue("?", If(sccode, ""))
            strSql = strSql + "AND pd_code           = ? "
            SqlCommand.Parameters.AddWithValue("?", If(pdcode, ""))
            strSql = strSql + "AND rc_code           = ? "
            SqlCommand.Parameters.AddWithValue("?", If(rccode, ""))
            ' NVL treats a null SC_STATUS as 'Y', so rows with no status set are counted as
            ' active.
            strSql += "AND NVL(SC_STATUS,'Y')='Y' "
            strSql = strSql + "AND SCC_MHCODE        = ? "
            SqlCommand.Parameters.AddWithValue("?", If(mhcode, ""))
            SqlCommand.CommandText = strSql
            iCount = SqlCommand.ExecuteScalar
            Return iCount
        Catch ex As Exception
            AppSettings.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " + ex.Message + " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl + " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            SqlCommand.Dispose()
            SqlConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns the scheme rate from the database function GET_SCHEMERATE for a scheme, bill type,
    ''' room category, procedure and hospital, as a string.
    ''' </summary>
    Public Function GetSchemeRate(ByVal sccode As String, ByVal billtype As String, ByVal rccode As String, ByVal pdcode As String, ByVal mhcode As String) As String
        Dim strSql As String = ""
        Dim sReturn As String = ""
        Dim sqlConnection As New OleDbConnection
        Dim AppSettings As New AppSettings
        Dim sqlCommand As New OleDbCommand
        Dim sqlTran As OleDbTransaction

        Try
            sqlConnection.ConnectionString = AppSettings.GetConnectionString
            sqlConnection.Open()
            sqlCommand.Connection = sqlConnection
            ' A command run on a connection that has an open local transaction must be given that
            ' transaction, otherwise ADO.NET refuses to execute it, so the transaction is set on
            ' the command before any query.
            sqlTran = sqlConnection.BeginTransaction
            sqlCommand.Transaction = sqlTran
            ' The function is called through a SELECT from DUAL, and nvl turns a null result into
            ' 0.
            strSql = "SELECT nvl(GET_SCHEMERATE(?,?,?,?,?),0) FROM DUAL"
            ' The five arguments are added in the order of the function's parameters: scheme, bill
            ' type, room category, procedure, hospital.
            sqlCommand.Parameters.AddWithValue("?", If(sccode, ""))
            sqlCommand.Parameters.AddWithValue("?", If(billtype, ""))
            sqlCommand.Parameters.AddWithValue("?", If(rccode, ""))
            sqlCommand.Parameters.AddWithValue("?", If(pdcode, ""))
            sqlCommand.Parameters.AddWithValue("?", If(mhcode, ""))
            sqlCommand.CommandText = strSql
            ' The scalar query runs once for the DBNull check and again to read the value; sReturn
            ' stays "" only when the result is DBNull.
            If Not IsDBNull(sqlCommand.ExecuteScalar) Then
                sReturn = sqlCommand.ExecuteScalar
            End If
            Return sReturn
        Catch ex As Exception
            AppSettings.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " + ex.Message + " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl + " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            sqlCommand.Dispose()
            sqlConnection.Dispose()
        End Try

    End Function
    ''' <summary>
    ''' Returns the scheme discount from GET_SCHEMEdiscount for the same five arguments in the same
    ''' order as GetSchemeRate, with 0 when the function yields null and Nothing on failure.
    ''' </summary>
    Public Function GetSchemeDiscount(ByVal sccode As String, ByVal billtype As String, ByVal rccode As String, ByVal pdcode As String, ByVal mhcode As String) As String
        Dim strSql As String = ""
        Dim sReturn As String = ""
        Dim sqlConnection As New OleDbConnection
        Dim AppSettings As New AppSettings
        Dim sqlCommand As New OleDbCommand
        Dim sqlTran As OleDbTransaction

        Try
            sqlConnection.ConnectionString = AppSettings.GetConnectionString
            sqlConnection.Open()
            sqlCommand.Connection = sqlConnection
            sqlTran = sqlConnection.BeginTransaction
            sqlCommand.Transaction = sqlTran
            strSql = "SELECT nvl(GET_SCHEMEdiscount(?,?,?,?,?),0) FROM DUAL"
            sqlCommand.Parameters.AddWithValue("?", If(sccode, ""))
            sqlCommand.Parameters.AddWithValue("?", If(billtype, ""))
            sqlCommand.Parameters.AddWithValue("?", If(rccode, ""))
            sqlCommand.Parameters.AddWithValue("?", If(pdcode, ""))
            sqlCommand.Parameters.AddWithValue("?", If(mhcode, ""))
            sqlCommand.CommandText = strSql
            If Not IsDBNull(sqlCommand.ExecuteScalar) Then
                sReturn = sqlCommand.ExecuteScalar
            End If
            Return sReturn
        Catch ex As Exception
            AppSettings.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " + ex.Message + " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl + " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            sqlCommand.Dispose()
            sqlConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns the service rate that FIND_SERVICE_RATE gives for a procedure, room category and
    ''' hospital, with 0 when the function yields null.
    ''' </summary>
    Public Function getProcServiceRate(ByVal pdcode As String, ByVal rccode As String, ByVal mhcode As String) As String
        Dim sqlCommand As New OleDbCommand
        Dim sqlConnection As New OleDbConnection
        Dim AppSettings As New AppSettings
        Dim sRev As String
        Try
            sqlConnection.ConnectionString = AppSettings.GetConnectionString
            sqlConnection.Open()
            sqlCommand.Connection = sqlConnection
            Dim strSql = "select nvl(FIND_SERVICE_RATE(?,?,?),0) from dual"
            sqlCommand.Parameters.AddWithValue("?", If(pdcode, ""))
            sqlCommand.Parameters.AddWithValue("?", If(rccode, ""))
            sqlCommand.Parameters.AddWithValue("?", If(mhcode, ""))
            sqlCommand.CommandText = strSql
            ' The scalar result is converted to a String when assigned; because nvl never lets
            ' null through, the conversion never meets DBNull.
            sRev = sqlCommand.ExecuteScalar
            Return sRev
        Catch ex As Exception
            AppSettings.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " + ex.Message + " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl + " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            sqlCommand.Dispose()
            sqlConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns every column of the common inpatient procedures listed for a scheme, leaving out
    ''' those marked for birth registration.
    ''' </summary>
    Public Function GetIPCommonProcedureforScheme(ByVal sccode As String) As DataTable
        Dim AppSettings As New AppSettings
        Dim SqlConnection As New OleDbConnection
        Dim SqlCommand As New OleDbCommand
        Dim dt As New DataTable
        Dim strSql As String = ""
        Try
            SqlConnection.ConnectionString = AppSettings.GetConnectionString
            SqlConnection.Open()
            strSql += "SELECT * "
            strSql += "FROM COMMONIPPROCEDURES "
            ' Only rows whose cMC_BIRTHREGONLY is exactly 'N' qualify, so rows with a null flag
            ' are left out as well.
            strSql += "WHERE cMC_BIRTHREGONLY = 'N' "
            strSql += "AND PD_CODE           IN "
            strSql = strSql + "(SELECT PD_Code FROM COMMONIPPROCSCHEMEDETL WHERE SC_CODE = ? ) "
            SqlCommand.Parameters.AddWithValue("?", If(sccode, ""))
            ' The connection is assigned after the parameter is added; it only has to be set
            ' before ExecuteReader runs.
            SqlCommand.Connection = SqlConnection
            SqlCommand.CommandText = strSql
            Using dr As OleDbDataReader = SqlCommand.ExecuteReader()
                dt.Load(dr)
            End Using
            SqlConnection.Close()
            Return dt
        Catch ex As Exception
            AppSettings.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " + ex.Message + " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl + " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            SqlCommand.Dispose()
            SqlConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns active encounter types of a given type for the IP or BT modules, optionally filtered
    ''' by a description search and by the emergency flag.
    ''' </summary>
    Public Function GetEncounterType(ByVal Type As String, ByVal searchval As String, Optional ByVal Emergency As String = "N") As DataTable
        Dim AppSettings As New AppSettings
        Dim SqlConnection As New OleDbConnection
        Dim SqlCommand As New OleDbCommand
        Dim dtEncounterType As New DataTable
        Dim strSql As String = ""

        Try
            SqlConnection.ConnectionString = AppSettings.GetConnectionString
            SqlConnection.Open()
            strSql = "   Select EC_CODE,ECC_DESC,ECC_ER "
            strSql += "    From encountertype     "
            strSql = strSql + "    Where ecc_type = ? and ecc_module in('IP','BT')"
            SqlCommand.Parameters.AddWithValue("?", If(Type, ""))
            ' NVL counts a null ecc_status as active, so encounter types with no status set are
            ' listed.
            strSql += "     and    NVL(ecc_status,'Y') = 'Y'  "
            ' searchval is trimmed without a null check, so Nothing throws here and the Catch
            ' returns Nothing; an empty or blank value skips the search filter.
            If searchval.Trim().Length > 0 Then
                strSql = strSql + " And UPPER(ECC_DESC) like ?"
                ' The search is a case-insensitive substring match: "card" becomes "%CARD%" and is
                ' compared with UPPER(ECC_DESC).
                SqlCommand.Parameters.AddWithValue("?", "%" + searchval.ToUpper() + "%")
            End If
            ' Only the exact value "Y" limits the list to emergency types; the default "N" or any
            ' other value leaves emergency and non-emergency types in.
            If Emergency = "Y" Then
                strSql = strSql + " And ECC_ER ='Y'"
            End If
            strSql += "     ORDER BY EC_CODE,ECC_DESC ASC "
            SqlCommand.Connection = SqlConnection
            SqlCommand.CommandText = strSql
            Using dr As OleDbDataReader = SqlCommand.ExecuteReader()
                dtEncounterType.Load(dr)
            End Using
            SqlConnection.Close()
            Return dtEncounterType
        Catch ex As Exception
            AppSettings.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " + ex.Message + " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl + " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            SqlCommand.Dispose()
            SqlConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Looks up one encounter type by code within the given type and the IP or BT modules.
    ''' </summary>
    Public Function GetEncounterStartType(ByVal Type As String, ByVal EC_CODE As String) As DataTable
        Dim AppSettings As New AppSettings
        Dim SqlConnection As New OleDbConnection
        Dim SqlCommand As New OleDbCommand
        Dim dtEncounterType As New DataTable
        Dim strSql As String = ""

        Try
            SqlConnection.ConnectionString = AppSettings.GetConnectionString
            SqlConnection.Open()
            strSql = "   Select EC_CODE,ECC_DESC,ECC_ER "
            strSql += "    From encountertype     "
            strSql = strSql + "    Where ecc_type = ? and ecc_module in('IP','BT')"
            SqlCommand.Parameters.AddWithValue("?", If(Type, ""))
            ' Unlike GetEncounterType, this compares ecc_status directly with 'Y', so a type whose
            ' status is null gives an empty table here even though GetEncounterType lists it.
            strSql = strSql + "     and    ecc_status = 'Y' and EC_CODE = ?"
            SqlCommand.Parameters.AddWithValue("?", If(EC_CODE, ""))
            strSql += "     ORDER BY EC_CODE,ECC_DESC ASC "
            SqlCommand.Connection = SqlConnection
            SqlCommand.CommandText = strSql
            Using dr As OleDbDataReader = SqlCommand.ExecuteReader()
                dtEncounterType.Load(dr)
            End Using
            SqlConnection.Close()
            Return dtEncounterType
        Catch ex As Exception
            AppSettings.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " + ex.Message + " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl + " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            SqlCommand.Dispose()
            SqlConnection.Dispose()
        End Try
    End Function
End Class
