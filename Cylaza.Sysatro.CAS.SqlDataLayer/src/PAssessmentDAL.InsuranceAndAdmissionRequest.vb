' Read-only lookups for the patient assessment, insurance and admission-request data, each method
' opening its own OleDb connection from the AppSettings connection string and returning either one
' string or a DataTable. The methods share no state and can be called in any order. SQL values are
' bound through positional ? placeholders, so in every query the parameters are added in the same
' order as the placeholders appear. On any exception a method logs the method name, the message
' and the current request's raw URL through SaveTextToFile and returns Nothing, so callers have to
' tell Nothing (failure) apart from an empty result.
Imports System.Data.OleDb
Imports System.Reflection.MethodBase
Imports System.Web.HttpContext

Partial Public Class PAssessmentDAL


    ''' <summary>
    ''' Returns the PTC_DESC of the patient type whose PT_CODE equals the trimmed code.
    ''' ExecuteScalar gives the first column of the first row and Nothing when no row matches. A
    ''' NULL description cannot be converted by CStr, so it ends in the catch block and the method
    ''' returns Nothing.
    ''' </summary>
    Public Function GetPatientType(Optional ByVal ptcode As String = "") As String
        Dim _AppSettings As New AppSettings
        Dim _Dt As DataTable
        Dim _SqlCmd As OleDbCommand
        Dim _SqlConn As New OleDbConnection
        _SqlCmd = New OleDbCommand
        _Dt = New DataTable
        Dim _StrSql As String = ""
        Try
            _SqlConn.ConnectionString = _AppSettings.GetConnectionString
            _SqlConn.Open()

            _SqlCmd.Connection = _SqlConn


            _StrSql = " select PATTYPE.PTC_DESC from PATTYPE  "
            _StrSql = _StrSql + " WHERE PATTYPE.PT_CODE=?  "
            _SqlCmd.Parameters.AddWithValue("@PT_CODE", ptcode.Trim)

            _SqlCmd.CommandText = _StrSql

            Dim _Retval As String

            _Retval = CStr(_SqlCmd.ExecuteScalar)


            Return _Retval

        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " & GetCurrentMethod.DeclaringType.Name & " : " & GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & Current.Request.RawUrl & " - " & GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            ' The Finally block releases the command and connection on both the success path and
            ' the failure path.
            _SqlConn.Close()
            _SqlCmd.Dispose()
            _SqlConn.Dispose()
            _AppSettings = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Reads HOSPITAL.HOC_HMSSPATH. With a non-blank hospital code it filters on HO_CODE. With a
    ''' blank code there is no WHERE clause, and ExecuteScalar returns the path from whichever row
    ''' the database yields first.
    ''' </summary>
    Public Function GetBillHistoryUrl(Optional ByVal HoCode As String = "") As String
        Dim _AppSettings As New AppSettings
        Dim _Dt As DataTable
        Dim _SqlCmd As OleDbCommand
        Dim _SqlConn As New OleDbConnection
        _SqlCmd = New OleDbCommand
        _Dt = New DataTable
        Dim _StrSql As String = ""
        Try
            _SqlConn.ConnectionString = _AppSettings.GetConnectionString
            _SqlConn.Open()

            _SqlCmd.Connection = _SqlConn


            _StrSql = " select HOSPITAL.HOC_HMSSPATH  FROM HOSPITAL"
            ' The placeholder and its parameter are added together, so the parameter count always
            ' matches the SQL text.
            If HoCode.Trim.Length > 0 Then
                _StrSql = _StrSql + " WHERE HOSPITAL.HO_CODE =?  "
                _SqlCmd.Parameters.AddWithValue("@HO_CODE", HoCode.Trim)
            End If

            _SqlCmd.CommandText = _StrSql

            Dim _Retval As String

            _Retval = CStr(_SqlCmd.ExecuteScalar)

            _SqlConn.Close()

            Return _Retval

        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " & GetCurrentMethod.DeclaringType.Name & " : " & GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & Current.Request.RawUrl & " - " & GetCurrentMethod.DeclaringType.Name, ex, "", "")
            _SqlConn.Close()
            Return Nothing
        End Try


    End Function

    ''' <summary>
    ''' Returns PTC_GUARDIAN for the trimmed patient number, or an empty string when the column is
    ''' NULL. A blank number leaves the query unfiltered, so the first PATIENT row's guardian comes
    ''' back.
    ''' </summary>
    Public Function GetpatietGuardian(ByVal PTNO As String) As String
        Dim _AppSettings As New AppSettings
        Dim _Dt As DataTable
        Dim _SqlCmd As OleDbCommand
        Dim _SqlConn As New OleDbConnection
        _SqlCmd = New OleDbCommand
        _Dt = New DataTable
        Dim retval As String = ""
        Dim _StrSql As String = ""
        Try
            _SqlConn.ConnectionString = _AppSettings.GetConnectionString
            _SqlConn.Open()

            _SqlCmd.Connection = _SqlConn


            _StrSql = "  select PTC_GUARDIAN FROM PATIENT"
            If PTNO.Trim.Length > 0 Then
                _StrSql = _StrSql + " WHERE PT_NO =?  "
                _SqlCmd.Parameters.AddWithValue("@PT_NO", PTNO.Trim)
            End If

            _SqlCmd.CommandText = _StrSql

            ' ExecuteScalar gives DBNull for a NULL column. That case is caught here, because CStr
            ' cannot convert DBNull.
            If Not IsDBNull(_SqlCmd.ExecuteScalar) Then
                retval = CStr(_SqlCmd.ExecuteScalar)
            Else
                retval = ""
            End If


            _SqlConn.Close()
            _SqlCmd.Dispose()
            Return retval

        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " & GetCurrentMethod.DeclaringType.Name & " : " & GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & Current.Request.RawUrl & " - " & GetCurrentMethod.DeclaringType.Name, ex, "", "")
            _SqlConn.Close()
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Runs two lookups on one command. It first reads the visit request serial PAC_VRQ_SLNO for
    ''' the assessment code, then loads the doctor code and name for that visit request. If the
    ''' assessment has no row or its serial is NULL, the second query is skipped and an empty
    ''' DataTable with no columns is returned.
    ''' </summary>
    Public Function GetAdmnReqDetails(ByVal AssNo As String) As DataTable
        Dim _AppSettings As New AppSettings
        Dim _Dt As DataTable
        Dim _SqlCmd As OleDbCommand
        Dim _SqlConn As New OleDbConnection
        _SqlCmd = New OleDbCommand
        _Dt = New DataTable
        Dim retval As String = ""
        Dim _StrSql As String = ""
        Try
            _SqlConn.ConnectionString = _AppSettings.GetConnectionString
            _SqlConn.Open()

            _SqlCmd.Connection = _SqlConn


            _StrSql = "  select PAC_VRQ_SLNO FROM PATIENTASSESSMENT"
            _StrSql = _StrSql + " WHERE PAN_CODE =?  "
            _SqlCmd.Parameters.AddWithValue("@PAN_CODE", AssNo.Trim)

            _SqlCmd.CommandText = _StrSql

            Dim _Scalar As Object = _SqlCmd.ExecuteScalar
            If _Scalar IsNot Nothing AndAlso Not IsDBNull(_Scalar) Then
                retval = CStr(_Scalar)
                ' The doctor join keeps only visit requests whose VRC_CANCEL is not 'Y'; NVL
                ' treats a NULL flag as 'N', that is, not cancelled.
                _StrSql = "  select V.DO_CODE,D.DOC_NAME FROM visitreqmast V,doctor D"
                _StrSql = _StrSql + " WHERE V.DO_CODE=D.DO_CODE AND VRQ_SLNO =? and nvl(VRC_CANCEL,'N')<>'Y' "
                ' The command is reused, so the first query's parameter has to be cleared.
                ' Otherwise the old value would still bind to the single positional placeholder
                ' and the new serial would be a surplus second parameter.
                _SqlCmd.Parameters.Clear()
                _SqlCmd.Parameters.AddWithValue("@VRQ_SLNO", retval.Trim)

                _SqlCmd.CommandText = _StrSql
                Using _SqlRdr As OleDbDataReader = _SqlCmd.ExecuteReader


                    ' Load takes its columns from the reader, which gives the table two columns:
                    ' DO_CODE and DOC_NAME.
                    _Dt.Load(_SqlRdr)
                End Using
            End If

            _SqlConn.Close()

            Return _Dt

        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " & GetCurrentMethod.DeclaringType.Name & " : " & GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & Current.Request.RawUrl & " - " & GetCurrentMethod.DeclaringType.Name, ex, "", "")
            _SqlConn.Close()
            Return Nothing
        End Try
    End Function



    ''' <summary>
    ''' Lists a patient's insurance policies for one hospital code (mhCode) as the UNION ALL of two
    ''' queries. The first covers policies with no TPA code, linked to POLICYMASTER by insurer and
    ''' policy code. The second covers TPA-linked policies, linked by TPA and policy code. An
    ''' optional raw SQL condition (_filter) is added to both halves. Rows come back with the newest
    ''' INS_SLNO first.
    ''' </summary>
    Public Function GetInsurenceDetails(ByVal Pt_No As String, ByVal mhCode As String, Optional ByVal _filter As String = "") As DataTable
        Dim _AppSettings As New AppSettings
        Dim _Dt As DataTable
        Dim _SqlCmd As OleDbCommand
        Dim _SqlConn As New OleDbConnection
        _SqlCmd = New OleDbCommand
        _Dt = New DataTable
        Dim _StrSql As String = ""
        Try
            _SqlConn.ConnectionString = _AppSettings.GetConnectionString
            _SqlConn.Open()

            _SqlCmd.Connection = _SqlConn


            ' Both halves of the UNION ALL must list the same number of columns in the same order.
            ' In this half, literal '' columns stand in for TP_CODE and TPA_NAME so the rows line
            ' up with the TPA half.
            _StrSql = "SELECT DISTINCT PATINSURANCE.INS_SLNO , "
            _StrSql += "  '' TP_CODE , "
            _StrSql += "  PATINSURANCE.IN_CODE , "
            _StrSql += "  PATINSURANCE.PO_CODE , "
            _StrSql += "  PATINSURANCE.INS_POLICYNO , "
            _StrSql += "  PATINSURANCE.POC_TYPE , "
            _StrSql += "  PATINSURANCE.IND_PFDATE , "
            _StrSql += "  TO_CHAR(PATINSURANCE.IND_PTO,'dd/MM/yyyy')IND_PTO , "

            _StrSql += "  INSURANCEMASTER.INC_DESC , "
            _StrSql += "  INSURANCEMASTER.cu_code, "
            _StrSql += "  NVL(PATINSURANCE.IP_COPERBASEDON,'N')IP_COPERBASEDON , "
            ' NVL gives defaults when values are missing: 'N' for the based-on flags and '0' for
            ' the copayment percentages. Callers therefore never see NULL in these four columns.
            _StrSql += "  NVL(PATINSURANCE.PHIP_COPAYMENTPER,'0')PHIP_COPAYMENTPER, "
            _StrSql += "  NVL(PATINSURANCE.OP_COPERBASEDON,'N')OP_COPERBASEDON , "
            _StrSql += "  NVL(PATINSURANCE.PH_COPAYMENTPER,'0')PH_COPAYMENTPER, "

            _StrSql += "  schememast.scc_desc, "
            _StrSql += "  CUSTOMER.cuc_name, "
            _StrSql += "  '' TPA_NAME, "
            _StrSql += "  POLICYMASTER.POC_NAME, "
            _StrSql += "  POLICYMASTER.SC_CODE, "
            _StrSql += "  CASE "
            ' STAT compares dates only, ignoring the time of day. A policy whose IND_PTO date is
            ' yesterday shows 'Expired'; one ending today or later shows 'Active'.
            _StrSql += "  WHEN TRUNC(PATINSURANCE.IND_PTO) < TRUNC(sysdate) "
            _StrSql += "    THEN 'Expired' "
            _StrSql += "    ELSE 'Active' "
            _StrSql += "  END STAT "
            _StrSql += "FROM patinsurance, "
            _StrSql += "  insurancemaster, "
            _StrSql += "  POLICYMASTER, "
            _StrSql += "  CUSTOMER, "
            _StrSql += "  SCHEMEMAST "
            _StrSql += "WHERE INSURANCEMASTER.IN_CODE =PATINSURANCE.IN_CODE "
            _StrSql += "AND POLICYMASTER.IN_CODE      =PATINSURANCE.IN_CODE "
            _StrSql += "AND POLICYMASTER.PO_CODE      =PATINSURANCE.PO_CODE "
            ' The (+) makes CUSTOMER an outer join, so insurers without a customer code still
            ' appear, with cuc_name NULL.
            _StrSql += "AND INSURANCEMASTER.cu_code   =CUSTOMER.cu_code(+) "
            _StrSql += "AND POLICYMASTER.SC_CODE      = schememast.SC_CODE "
            _StrSql += "AND patinsurance.tp_code     IS NULL "
            ' The filter is inserted verbatim with no parameters of its own. It must not contain ?
            ' placeholders, must end with whitespace before the following AND, and may refer only
            ' to tables that are in the FROM lists of both halves.
            If _filter.Trim.Length > 0 Then
                _StrSql += "AND " + _filter
            End If
            _StrSql += "AND PATINSURANCE.PT_NO  = ? "
            _StrSql += "AND PATINSURANCE.PTC_MHCODE  =? "
            _StrSql += "AND policymaster.mh_code     =? "
            ' These three values bind to the first half's three placeholders. mhCode is bound
            ' twice because the patient row and the policy master row must both carry the same
            ' hospital code. A Nothing argument is sent as an empty string.
            _SqlCmd.Parameters.AddWithValue("@PT_NO1", If(Pt_No, String.Empty))
            _SqlCmd.Parameters.AddWithValue("@PTC_MHCODE1", If(mhCode, String.Empty))
            _SqlCmd.Parameters.AddWithValue("@MH_CODE1", If(mhCode, String.Empty))


            _StrSql += "UNION ALL "

            _StrSql += "SELECT DISTINCT PATINSURANCE.INS_SLNO , "
            _StrSql += "  PATINSURANCE.TP_CODE , "
            _StrSql += "  PATINSURANCE.IN_CODE , "
            _StrSql += "  PATINSURANCE.PO_CODE , "
            _StrSql += "  PATINSURANCE.INS_POLICYNO , "
            _StrSql += "  PATINSURANCE.POC_TYPE , "
            _StrSql += "  PATINSURANCE.IND_PFDATE , "
            _StrSql += "  TO_CHAR(PATINSURANCE.IND_PTO,'dd/MM/yyyy')IND_PTO , "

            _StrSql += "  INSURANCEMASTER.INC_DESC , "
            _StrSql += "  NVL(TPAMASTER.cu_code,INSURANCEMASTER.cu_code)cu_code, "
            _StrSql += "  NVL(PATINSURANCE.IP_COPERBASEDON,'N')IP_COPERBASEDON , "
            _StrSql += "  NVL(PATINSURANCE.PHIP_COPAYMENTPER,'0')PHIP_COPAYMENTPER, "
            _StrSql += "  NVL(PATINSURANCE.OP_COPERBASEDON,'N')OP_COPERBASEDON , "
            _StrSql += "  NVL(PATINSURANCE.PH_COPAYMENTPER,'0')PH_COPAYMENTPER, "
            _StrSql += "  schememast.scc_desc, "
            _StrSql += "  CUSTOMER.cuc_name, "
            _StrSql += "  TPAMASTER.TPA_NAME, "
            _StrSql += "  POLICYMASTER.POC_NAME, "
            _StrSql += "  POLICYMASTER.SC_CODE, "
            _StrSql += "  CASE "
            _StrSql += "  WHEN TRUNC(PATINSURANCE.IND_PTO) < TRUNC(sysdate) "
            _StrSql += "    THEN 'Expired' "
            _StrSql += "    ELSE 'Active' "
            _StrSql += "  END stat "
            _StrSql += "FROM patinsurance, "
            _StrSql += "  insurancemaster, "
            _StrSql += "  TPAMASTER , "
            _StrSql += "  POLICYMASTER, "
            _StrSql += "  schememast, "
            _StrSql += "  CUSTOMER "
            _StrSql += "WHERE INSURANCEMASTER.IN_CODE =PATINSURANCE.IN_CODE "
            _StrSql += "AND (POLICYMASTER.tp_CODE     =PATINSURANCE.tp_CODE "
            _StrSql += "AND POLICYMASTER.PO_CODE      =PATINSURANCE.PO_CODE ) "
            _StrSql += "AND TPAMASTER.TP_CODE         =PATINSURANCE.TP_CODE "
            _StrSql += "AND POLICYMASTER.SC_CODE      = schememast.SC_CODE "
            _StrSql += "AND  NVL(TPAMASTER.cu_code,INSURANCEMASTER.cu_code) = CUSTOMER.cu_code "
            _StrSql += "AND PATINSURANCE.PT_NO        = ? "
            _StrSql += "AND PATINSURANCE.PTC_MHCODE   =? "
            _StrSql += "AND policymaster.mh_code      =? "
            ' These three parameters follow the first three in the collection, matching the order
            ' of all six placeholders in the combined SQL text.
            _SqlCmd.Parameters.AddWithValue("@PT_NO2", If(Pt_No, String.Empty))
            _SqlCmd.Parameters.AddWithValue("@PTC_MHCODE2", If(mhCode, String.Empty))
            _SqlCmd.Parameters.AddWithValue("@MH_CODE2", If(mhCode, String.Empty))
            If _filter.Trim.Length > 0 Then
                _StrSql += "AND " + _filter
            End If
            ' ORDER BY 1 applies to the whole UNION ALL result and sorts on the first column,
            ' INS_SLNO, from highest to lowest.
            _StrSql += "  ORDER BY 1 DESC"

            _SqlCmd.CommandText = _StrSql
            Using _SqlRdr As OleDbDataReader = _SqlCmd.ExecuteReader


                _Dt.Load(_SqlRdr)
            End Using

            _SqlConn.Close()

            Return _Dt

        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " & GetCurrentMethod.DeclaringType.Name & " : " & GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & Current.Request.RawUrl & " - " & GetCurrentMethod.DeclaringType.Name, ex, "", "")
            _SqlConn.Close()
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Loads the active schemes (SCC_STATUS='Y') from SCHEMEMAST, with two optional narrowing
    ''' steps. The first is a raw SQL fragment. The second is a case-insensitive substring search on
    ''' the scheme description.
    ''' </summary>
    Public Function GetInsurenceSchemes(Optional ByVal _filter As String = "", Optional ByVal _FilterCondition As String = "") As DataTable
        Dim _AppSettings As New AppSettings
        Dim _Dt As DataTable
        Dim _SqlCmd As OleDbCommand
        Dim _SqlConn As New OleDbConnection
        _SqlCmd = New OleDbCommand
        _Dt = New DataTable
        Dim _StrSql As String = ""
        Try
            _SqlConn.ConnectionString = _AppSettings.GetConnectionString
            _SqlConn.Open()

            _SqlCmd.Connection = _SqlConn


            _StrSql = "      select * from SCHEMEMAST where SCC_STATUS='Y' "
            If _FilterCondition.Trim.Length > 0 Then
                ' The fragment is appended directly after the status condition with no separator.
                ' It must start with its own connective such as AND, and since Trim removes its
                ' leading space, the base query's trailing space is what separates the two.
                _StrSql += _FilterCondition.Trim
            End If
            If _filter.Trim.Length > 0 Then
                ' The search text is trimmed and upper-cased and then wrapped in % wildcards by
                ' the database. For example, " gold" becomes 'GOLD' and matches 'SILVER GOLD
                ' PLAN'.
                _StrSql = _StrSql & " and upper(SCC_DESC) like '%' || ? || '%' "
                _SqlCmd.Parameters.AddWithValue("@SCC_DESC", _filter.Trim.ToUpper)
            End If

            _SqlCmd.CommandText = _StrSql
            Using _SqlRdr As OleDbDataReader = _SqlCmd.ExecuteReader


                _Dt.Load(_SqlRdr)
            End Using

            _SqlConn.Close()

            Return _Dt

        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " & GetCurrentMethod.DeclaringType.Name & " : " & GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & Current.Request.RawUrl & " - " & GetCurrentMethod.DeclaringType.Name, ex, "", "")
            _SqlConn.Close()
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Searches procedure descriptions for one room code and hospital code and returns at most 100
    ''' rows with a computed RATE. When a scheme code is given, scheme-specific inpatient rates take
    ''' part in the price. Without one, only the room-level amount and the procedure's base rate are
    ''' used. The description search is an upper-cased substring match; the search text is not
    ''' trimmed.
    ''' </summary>
    Public Function GetInvestigation(Optional ByVal sFilterConditions As String = "", Optional ByVal sRoomCode As String = "", Optional ByVal Sc_Code As String = "", Optional ByVal MH_CODE As String = "") As DataTable
        Dim _AppSettings As New AppSettings
        Dim _Dt As DataTable
        Dim _SqlCmd As OleDbCommand
        Dim _SqlConn As New OleDbConnection
        _SqlCmd = New OleDbCommand
        _Dt = New DataTable
        Dim _StrSql As String = ""
        Try
            _SqlConn.ConnectionString = _AppSettings.GetConnectionString
            _SqlConn.Open()

            _SqlCmd.Connection = _SqlConn


            If Sc_Code.Trim.Length > 0 Then
                _StrSql = "SELECT PRODESCRIPTION.PD_CODE, "
                _StrSql += "         PRODESCRIPTION.PDC_DESC, "
                _StrSql += "         PRODESCRIPTION.PDC_ALIAS, DECODE ( "
                _StrSql += "          NVL ( "
                ' The scheme rate is used when it is non-zero; otherwise the room amount
                ' PDN_AMOUNT is used. If that result is also 0, the outer DECODE falls back to
                ' PRODESCRIPTION.PDN_RATE. For example, a NULL scheme rate with an amount of 250
                ' gives 250, and a zero or missing scheme rate with a zero amount gives PDN_RATE.
                _StrSql += "             DECODE (NVL (SCHEMEIP.SCN_IPRATE, 0), "
                _StrSql += "                     0, NVL (PRDESCDETL.PDN_AMOUNT, 0), "
                _StrSql += "                     NVL (SCHEMEIP.SCN_IPRATE, 0)), "
                _StrSql += "             0), "
                _StrSql += "          0, PRODESCRIPTION.PDN_RATE, "
                _StrSql += "          NVL ( "
                _StrSql += "             DECODE (NVL (SCHEMEIP.SCN_IPRATE, 0), "
                _StrSql += "                     0, NVL (PRDESCDETL.PDN_AMOUNT, 0), "
                _StrSql += "                     NVL (SCHEMEIP.SCN_IPRATE, 0)), "
                _StrSql += "             0)) "
                _StrSql += "          Rate "
                _StrSql += "  FROM PRDESCDETL, SCHEMEIP, PRODESCRIPTION "
                _StrSql += " WHERE     PRODESCRIPTION.PD_CODE = PRDESCDETL.PD_CODE "
                ' Every SCHEMEIP condition carries (+), including the scheme and hospital code
                ' filters. Procedures with no scheme row therefore stay in the result, with a NULL
                ' scheme rate that NVL turns into 0.
                _StrSql += "      AND PRDESCDETL.PD_CODE = SCHEMEIP.PD_CODE(+) "
                _StrSql += "      AND PRDESCDETL.RC_CODE= SCHEMEIP.RC_CODE(+) "
                _StrSql += "       AND PRDESCDETL.RC_CODE = ? "
                _StrSql += "       AND PRDESCDETL.PDC_MHCODE = ? "
                _StrSql += "       AND SCHEMEIP.SC_CODE(+) = ? "
                _StrSql += "       AND SCHEMEIP.SCC_MHCODE(+) = ? "
                _StrSql += "          AND UPPER (PRODESCRIPTION.PDC_DESC) LIKE '%' || ? || '%' "
                _StrSql += "              ORDER BY PDC_DESC "
                ' Five values are bound in the same order as the five placeholders: room,
                ' hospital, scheme, scheme hospital and search text.
                _SqlCmd.Parameters.AddWithValue("@RC_CODE", If(sRoomCode, String.Empty))
                _SqlCmd.Parameters.AddWithValue("@PDC_MHCODE", MH_CODE.Trim)
                _SqlCmd.Parameters.AddWithValue("@SC_CODE", Sc_Code.Trim)
                _SqlCmd.Parameters.AddWithValue("@SCC_MHCODE", MH_CODE.Trim)
                _SqlCmd.Parameters.AddWithValue("@PDC_DESC", sFilterConditions.ToUpper)
            Else
                _StrSql = "   SELECT PRODESCRIPTION.PD_CODE, "
                _StrSql += "         PRODESCRIPTION.PDC_DESC, "
                _StrSql += "         PRODESCRIPTION.PDC_ALIAS, "
                _StrSql += "         DECODE ( "
                ' The two correlated subqueries each fetch the room amount. When that amount is 0,
                ' the procedure's base PDN_RATE is used instead. Only this branch also requires
                ' PDC_STATUS = 'Y'.
                _StrSql += "            (SELECT PDN_AMOUNT "
                _StrSql += "               FROM PRDESCDETL "
                _StrSql += "              WHERE PD_CODE = PRODESCRIPTION.PD_CODE "
                _StrSql += "                    AND PRDESCDETL.RC_CODE = ?  and  PDC_MHCODE=?), "
                _StrSql += "            0, PRODESCRIPTION.PDN_RATE, "
                _StrSql += "            (SELECT PDN_AMOUNT "
                _StrSql += "               FROM PRDESCDETL "
                _StrSql += "              WHERE PD_CODE = PRODESCRIPTION.PD_CODE "
                _StrSql += "                    AND PRDESCDETL.RC_CODE = ?  and  PDC_MHCODE=?))"
                _StrSql += "            RATE "
                _StrSql += "    FROM PRODESCRIPTION, PRDESCDETL "
                _StrSql += "   WHERE     PRODESCRIPTION.PD_CODE = PRDESCDETL.PD_CODE "
                _StrSql += "         AND PRODESCRIPTION.PDC_STATUS = 'Y' "
                _StrSql += "         AND PRDESCDETL.RC_CODE = ? and   PDC_MHCODE=? "
                _StrSql += "         AND UPPER (PRODESCRIPTION.PDC_DESC) LIKE '%' || ? || '%' "
                _StrSql += "ORDER BY PDC_DESC "
                ' Room and hospital code are bound three times: twice for the subqueries in the
                ' select list and once for the outer WHERE clause. The search text comes last,
                ' matching the order of the placeholders in the text.
                _SqlCmd.Parameters.AddWithValue("@RC_CODE1", If(sRoomCode, String.Empty))
                _SqlCmd.Parameters.AddWithValue("@PDC_MHCODE1", MH_CODE.Trim)
                _SqlCmd.Parameters.AddWithValue("@RC_CODE2", If(sRoomCode, String.Empty))
                _SqlCmd.Parameters.AddWithValue("@PDC_MHCODE2", MH_CODE.Trim)
                _SqlCmd.Parameters.AddWithValue("@RC_CODE3", If(sRoomCode, String.Empty))
                _SqlCmd.Parameters.AddWithValue("@PDC_MHCODE3", MH_CODE.Trim)
                _SqlCmd.Parameters.AddWithValue("@PDC_DESC", sFilterConditions.ToUpper)
            End If
            ' Wrapping the query puts the ROWNUM limit after the inner ORDER BY, so the result is
            ' the first 100 matches by description. Filtering ROWNUM in the same query would cut
            ' the rows before they were sorted.
            _StrSql = "SELECT * FROM (" & _StrSql & ") WHERE ROWNUM < 101"

            _SqlCmd.CommandText = _StrSql
            Using _SqlRdr As OleDbDataReader = _SqlCmd.ExecuteReader

                _Dt.Load(_SqlRdr)
            End Using

            _SqlConn.Close()

            Return _Dt

        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " & GetCurrentMethod.DeclaringType.Name & " : " & GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & Current.Request.RawUrl & " - " & GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            ' Disposing the connection also closes it, which is why this method has no explicit
            ' Close.
            _SqlCmd.Dispose()
            _SqlConn.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Returns up to 50 active surgeries that are linked to the given hospital code through
    ''' surmast_multi and whose code or description contains the search value. The results are
    ''' ordered by description.
    ''' </summary>
    Public Function GetAllSurgery(Optional ByVal SearchVal As String = "", Optional ByVal MH_CODE As String = "") As DataTable
        Dim _Dt As New DataTable
        Dim _AppSettings As New AppSettings
        Dim _SqlCmd As New OleDbCommand
        Dim _SqlConn As New OleDbConnection
        Dim _StrSql As String = ""
        Try
            _SqlConn.ConnectionString = _AppSettings.GetConnectionString
            _SqlConn.Open()

            _SqlCmd.Connection = _SqlConn


            _StrSql = "SELECT  SURMAST.SR_CODE, SURMAST.SRC_DESC "
            _StrSql += "  FROM  SURMAST,surmast_multi "
            _StrSql += " WHERE "
            ' The search value is used twice, once against SR_CODE and once against SRC_DESC.
            ' Neither side is upper-cased, so the match is case-sensitive under the database's
            ' default comparison.
            _StrSql += " SURMAST.SRC_STATUS='Y' and surmast_multi.SR_CODE=SURMAST.SR_CODE and surmast_multi.SRC_MHCODE=? AND " +
                        " (SURMAST.SR_CODE LIKE '%' || ? || '%' OR SURMAST.SRC_DESC LIKE '%' || ? || '%')"
            _StrSql += "  ORDER BY  SURMAST.SRC_DESC ASC "
            ' As in the investigation search, the row limit is applied outside the ordered query,
            ' so the 50 rows returned are the first 50 alphabetically.
            _StrSql = "SELECT * FROM (" & _StrSql & ") WHERE ROWNUM <= 50"
            ' The parameters are added in placeholder order: hospital code, then the search value
            ' for the code, then the search value for the description. A Nothing search value
            ' becomes an empty string, and '%' || '' || '%' then matches every non-NULL code.
            _SqlCmd.Parameters.AddWithValue("@SRC_MHCODE", MH_CODE.Trim)
            _SqlCmd.Parameters.AddWithValue("@SR_CODE", If(SearchVal, String.Empty))
            _SqlCmd.Parameters.AddWithValue("@SRC_DESC", If(SearchVal, String.Empty))

            _SqlCmd.CommandText = _StrSql
            Using _SqlRdr As OleDbDataReader = _SqlCmd.ExecuteReader

                _Dt.Load(_SqlRdr)
            End Using

            Return _Dt
        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " & GetCurrentMethod.DeclaringType.Name & " : " & GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & Current.Request.RawUrl & " - " & GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _SqlCmd.Dispose()
            _SqlConn.Dispose()
        End Try
    End Function

End Class
