' Reads ledger-account mapping lists and lookup lists for a finance interface from an Oracle
' database over OleDb, each method returning one DataTable filled from a single reader. Every
' method opens its own connection from AppSettings, builds its SQL text piece by piece, binds
' values to positional "?" placeholders, and disposes the command and connection in Finally. The
' mapping methods share a filter pattern: an empty alltype applies a pending or mapped test on the
' ledger account code, and a non-empty keyword adds a case-insensitive LIKE. The mapping methods
' log and rethrow wrapped errors, while the last two log and return Nothing.
Imports System.Data.SqlClient
Imports System.Data.OleDb
Partial Public Class FAInterfaceDAL


    ''' <summary>
    ''' Lists surgery categories with their department and ledger mapping for one hospital. A
    ''' category with no OPSURGERYMARK row for that hospital comes back with null mark columns. A
    ''' Nothing HospitalCode is sent as NULL, which matches no mark row.
    ''' </summary>
    Public Function GetOPSurgeryMapping(ByVal HospitalCode As String, ByVal bPendingOnly As Boolean, Optional ByVal alltype As String = "", Optional ByVal strSearchKeywd As String = Nothing) As DataTable
        Dim objSettings As New AppSettings
        Dim cmd As System.Data.OleDb.OleDbCommand
        Dim conn As New System.Data.OleDb.OleDbConnection
        cmd = New System.Data.OleDb.OleDbCommand
        Dim dt As DataTable
        Dim dtNew As New DataTable
        Dim strQuery As String = ""
        Try
            ' Create the connection to the db
            conn.ConnectionString = objSettings.GetConnectionString()

            ' If the connetcion object is closed then open it
            conn.Open()
            ' The connection and command are built in the same steps in every method of this
            ' class, so a change to the connection handling needs to be repeated in each method.
            cmd.Connection = conn

            ' The (+) marks are Oracle outer joins: every PROCATEGORY row is kept, and the mark,
            ' account and department columns come back null when nothing matches.
            strQuery = "SELECT A.PC_CODE, "
            strQuery = strQuery & "  A.PCC_DESC, "
            strQuery = strQuery & "  A.PCC_ALIAS, "
            strQuery = strQuery & "  B.CACC_DESC, "
            strQuery = strQuery & "  C.DP_CODE, "
            strQuery = strQuery & "  C.DPC_DESC, "
            strQuery = strQuery & "  C.DPC_STATUS, "
            strQuery = strQuery & "  D.MH_CODE, "
            strQuery = strQuery & "  D.NACC_CODE "
            strQuery = strQuery & "FROM PROCATEGORY A, "
            strQuery = strQuery & "  ACC_ACCOUNTS B, "
            strQuery = strQuery & "  OPSURGERYMARK D, "
            strQuery = strQuery & "  DEPARTMENT C "
            strQuery = strQuery & "WHERE a.PC_CODE = D.PC_CODE(+) "
            strQuery = strQuery & "AND D.NACC_CODE = B.NACC_CODE(+) "
            strQuery = strQuery & "AND D.DP_CODE   = C.DP_CODE(+) "
            ' Keeping (+) on D.MH_CODE puts the hospital test inside the outer join; as a plain
            ' filter it would drop every category that has no mark for this hospital.
            strQuery = strQuery & "AND D.MH_CODE(+)   = ? "
            ' OleDb binds placeholders by position, not by name, so each AddWithValue must follow
            ' the order its "?" appears in the text: hospital first, then the two keyword values.
            ' Example: with HospitalCode Nothing and bPendingOnly True, no mark row joins, every
            ' D.NACC_CODE is null, and every category is listed as pending.
            cmd.Parameters.AddWithValue("?", If(CObj(HospitalCode), DBNull.Value))
            ' Any non-empty alltype skips this filter and bPendingOnly is ignored. Otherwise
            ' pending means no ledger account yet, marked or not.
            If alltype = "" Then
                If bPendingOnly Then
                    strQuery = strQuery & " and D.NACC_CODE is null "
                Else
                    strQuery = strQuery & " and D.NACC_CODE is not null "
                End If
            End If

            ' In VB, Nothing compared with "" is True, so a Nothing keyword and an empty one both
            ' skip this block; And evaluates both sides, but neither side throws.
            If Not IsNothing(strSearchKeywd) And Not strSearchKeywd = "" Then
                ' Both sides are uppercased, so the match ignores case. For an unmarked category,
                ' C.DPC_DESC is null, so only the category's own description can match.
                strQuery = strQuery & "AND (UPPER(A.PCC_DESC) LIKE UPPER(?) "
                cmd.Parameters.AddWithValue("?", "%" & strSearchKeywd & "%")
                strQuery = strQuery & "OR UPPER(C.DPC_DESC) LIKE UPPER(?)) "
                cmd.Parameters.AddWithValue("?", "%" & strSearchKeywd & "%")
            End If
            strQuery = strQuery & "ORDER BY A.PCC_DESC "

            cmd.CommandText = strQuery
            ' Load reads every row before the Using block disposes the reader, which happens
            ' before the connection is closed.
            Using OleDbdr As System.Data.OleDb.OleDbDataReader = cmd.ExecuteReader
                dtNew.Load(OleDbdr)
            End Using

            conn.Close()

            dt = dtNew

            Return dt
        Catch ex As Exception
            ' The original exception is kept as the inner exception, so callers still see the
            ' cause after the message is logged.
            objSettings.SaveTextToFile("FAInterfaceDAL GetOPSurgeryMapping:" & ex.Message(), Nothing, "", "")
            Throw New Exception("Failed on GetOPSurgeryMapping", ex)
        Finally
            ' Finally disposes on both the success and failure paths, so a failing query does not
            ' leave the connection open.
            cmd.Dispose()
            conn.Dispose()
        End Try

    End Function



    ''' <summary>
    ''' Lists active procedures for one hospital with their department, ledger account and discount
    ''' account, combining existing marks with department pairings not yet marked, then narrows the
    ''' result by procedure, outlet, pending state and keyword.
    ''' </summary>
    Public Function GetOPMapping(ByVal HospitalCode As String, ByVal bPendingOnly As Boolean, Optional ByVal alltype As String = "", Optional ByVal strSearchKeywd As String = Nothing, Optional ByVal strOutletCode As String = "", Optional ByVal strProcCode As String = "") As DataTable
        Dim objSettings As New AppSettings
        Dim cmd As System.Data.OleDb.OleDbCommand
        Dim conn As New System.Data.OleDb.OleDbConnection
        cmd = New System.Data.OleDb.OleDbCommand
        Dim dt As DataTable
        Dim dtNew As New DataTable
        Dim strQuery As String = ""
        Dim dtNew1 As New DataTable
        Dim strOutlet As String = ""
        Try
            ' Create the connection to the db
            conn.ConnectionString = objSettings.GetConnectionString()

            ' If the connetcion object is closed then open it
            conn.Open()
            cmd.Connection = conn

            strQuery = "select  OPC_OUCODE from OPPARAM_MULTI where MH_CODE =? "
            ' Needs a web request with a session, because HttpContext.Current is Nothing outside
            ' one; a missing hoCode entry is sent as NULL.
            cmd.Parameters.AddWithValue("?", If(System.Web.HttpContext.Current.Session("hoCode"), DBNull.Value))
            cmd.CommandText = strQuery
            strOutlet = CStr(cmd.ExecuteScalar)
            ' The command is reused for the main query, so the parameter bound here must be
            ' removed, or it would bind to the main query's first "?" and shift every later value.
            cmd.Parameters.Clear()

            ' The outer select wraps a UNION ALL, so the optional filters added below apply to
            ' rows from both branches through the shared column names.
            strQuery = "select PD_CODE,   PDC_DESC,   PDC_STATUS,   OU_CODE,   DP_CODE,   NACC_CODE,   MODULES_CODE, "
            strQuery = strQuery & "CACC_DESC,CACC_DESC_DISC,   DPC_DESC ,  DIS_NACC_CODE from ("

            ' First branch: each active procedure with a PRODESCRIPTION_MULTI row for the
            ' hospital, outer-joined to its mark rows for the same hospital. C resolves the ledger
            ' account and F resolves the discount account, returned as CACC_DESC_DISC.
            strQuery = strQuery & "select A.PD_CODE, "
            strQuery = strQuery & "  A.PDC_DESC, "
            strQuery = strQuery & "  A.PDC_STATUS, "
            strQuery = strQuery & "  B.OU_CODE, "
            strQuery = strQuery & "  D.DP_CODE, "
            strQuery = strQuery & "  E.NACC_CODE, "
            strQuery = strQuery & "  E.MODULES_CODE, "
            strQuery = strQuery & "  C.CACC_DESC, "
            strQuery = strQuery & " F.CACC_DESC CACC_DESC_DISC,"
            strQuery = strQuery & "  D.DPC_DESC ,"
            strQuery = strQuery & "  E.DIS_NACC_CODE "
            strQuery = strQuery & "from PRODESCRIPTION A, "
            strQuery = strQuery & "  PRODESCRIPTION_MULTI B, "
            strQuery = strQuery & "  ACC_ACCOUNTS C ,ACC_ACCOUNTS F, "
            strQuery = strQuery & "  DEPARTMENT D, "
            strQuery = strQuery & "  PRODESCRIPTIONMARK E "

            strQuery = strQuery & " where  A.PD_CODE     = B.PD_CODE  "
            strQuery = strQuery & "and B.mh_code=? "
            cmd.Parameters.AddWithValue("?", If(CObj(HospitalCode), DBNull.Value))
            strQuery = strQuery & "and b.pd_code=E.pd_code(+) "
            strQuery = strQuery & "and B.mh_code=E.MH_CODE(+) "
            strQuery = strQuery & "and E.dp_code=D.dp_code(+) "
            strQuery = strQuery & "and E.NACC_CODE=C.nacc_code(+) "
            strQuery = strQuery & " and E.DIS_NACC_CODE = F.NACC_CODE(+)"
            ' Because this test sits inside the outer join, an inactive department blanks the
            ' department columns instead of dropping the procedure row.
            strQuery = strQuery & "and D.DPC_STATUS (+)  ='" & "Y" & "' "
            strQuery = strQuery & "and A.PDC_STATUS  ='" & "Y" & "' "

            strQuery = strQuery & "Union all "
            ' Second branch: pairs each active procedure with every department that has no mark
            ' for that procedure, department and outlet, giving null NACC_CODE and 0
            ' DIS_NACC_CODE. Example: P1 at outlet O1 with departments X and Y, marked only for X,
            ' yields P1/X from the first branch and P1/Y here.
            strQuery = strQuery & " select A.PD_CODE,   A.PDC_DESC,   A.PDC_STATUS,   B.OU_CODE,  "
            strQuery = strQuery & " D.DP_CODE,   null NACC_CODE,   null  MODULES_CODE, "
            strQuery = strQuery & " '' CACC_DESC,'' CACC_DESC_DISC,   D.DPC_DESC ,  0 DIS_NACC_CODE from  PRODESCRIPTION A,   PRODESCRIPTION_MULTI B,   "

            strQuery = strQuery & " DEPARTMENT D Where A.PD_CODE     = B.PD_CODE  and B.mh_code=? "
            ' This is a second hospital value for the second branch. The full bind order is
            ' hospital, hospital, then procedure, outlet, keyword, keyword, each only when its
            ' filter is added.
            cmd.Parameters.AddWithValue("?", If(CObj(HospitalCode), DBNull.Value))

            ' The exclusion subquery matches on procedure, department and outlet, not on hospital.
            strQuery = strQuery & " and D.dp_code not in(select dp_code from prodescriptionmark where pd_code = A.pd_code "
            strQuery = strQuery & "and dp_code = d.dp_code and ou_code = B.ou_code)"

            strQuery = strQuery & " and D.DPC_STATUS (+)  ='" & "Y" & "' "
            strQuery = strQuery & " and A.PDC_STATUS  ='" & "Y" & "' ) "
            ' The 1=1 condition lets each optional filter below begin with "and", whichever
            ' filters are present.
            strQuery = strQuery & " Where 1=1 "

            If strProcCode <> "" Then
                strQuery = strQuery & " and PD_CODE     =? "
                cmd.Parameters.AddWithValue("?", strProcCode)
            End If
            If strOutletCode <> "" Then
                strQuery = strQuery & "and OU_CODE     =? "
                cmd.Parameters.AddWithValue("?", strOutletCode)
            End If
            ' With alltype empty, pending keeps rows whose NACC_CODE is null, which includes every
            ' second-branch row; mapped keeps only first-branch rows that have an account.
            If alltype = "" Then
                If bPendingOnly Then
                    strQuery = strQuery & " and NACC_CODE is null "
                Else
                    strQuery = strQuery & " and NACC_CODE is not null "
                End If
            End If
            ' The keyword matches either the procedure description or the department description.
            If Not IsNothing(strSearchKeywd) And Not strSearchKeywd = "" Then
                strQuery = strQuery & "and (upper(PDC_DESC) like upper(?) "
                cmd.Parameters.AddWithValue("?", "%" & strSearchKeywd & "%")
                strQuery = strQuery & "or upper(DPC_DESC) like upper(?)) "
                cmd.Parameters.AddWithValue("?", "%" & strSearchKeywd & "%")
            End If
            strQuery = strQuery & "order by DPC_DESC"

            cmd.CommandText = strQuery
            Using OleDbdr As System.Data.OleDb.OleDbDataReader = cmd.ExecuteReader
                dtNew.Load(OleDbdr)
            End Using
            conn.Close()
            dt = dtNew

            Return dt
        Catch ex As Exception
            objSettings.SaveTextToFile("FAInterfaceDAL GetOPMapping:" & ex.Message(), Nothing, "", "")
            Throw New Exception("Failed on GetOPMapping", ex)
        Finally
            cmd.Dispose()
            conn.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Rows are driven by DISCATEGORYMARK: the (+) is on the A side and C.MH_CODE = ? has none, so
    ''' only mark rows for this hospital come back. A.DCC_STATUS = 'Y' without (+) also removes rows
    ''' whose category is absent or inactive, so the pending filter lists mark rows that have no
    ''' ledger account.
    ''' </summary>
    Public Function GetDiscountCategoryMapping(ByVal HospitalCode As String, ByVal bPendingOnly As Boolean, Optional ByVal alltype As String = "", Optional ByVal strSearchKeywd As String = Nothing) As DataTable
        Dim objSettings As New AppSettings
        Dim cmd As System.Data.OleDb.OleDbCommand
        Dim conn As New System.Data.OleDb.OleDbConnection
        cmd = New System.Data.OleDb.OleDbCommand
        Dim dt As DataTable
        Dim dtNew As New DataTable
        Dim strQuery As String = ""
        Try
            ' Create the connection to the db
            conn.ConnectionString = objSettings.GetConnectionString()

            ' If the connetcion object is closed then open it
            conn.Open()
            cmd.Connection = conn

            strQuery = "select A.DC_CODE, "
            strQuery = strQuery & "  A.DCC_DESC, "
            strQuery = strQuery & "  A.US_CODE, "
            strQuery = strQuery & "  C.NACC_CODE, "
            strQuery = strQuery & "  B.CACC_DESC "
            strQuery = strQuery & "from DISCOUNTCATEGORY A, "
            strQuery = strQuery & "  ACC_ACCOUNTS B, "
            strQuery = strQuery & "  DISCATEGORYMARK C "
            strQuery = strQuery & "where C.DC_CODE  = A.DC_CODE(+) "
            strQuery = strQuery & "and C.NACC_CODE  = B.NACC_CODE(+) "
            strQuery = strQuery & "and A.DCC_STATUS = 'Y' "
            strQuery = strQuery & "and C.MH_CODE    = ? "
            ' A Nothing HospitalCode becomes NULL, and C.MH_CODE = NULL is never true, so the
            ' result is empty.
            cmd.Parameters.AddWithValue("?", If(CObj(HospitalCode), DBNull.Value))
            If alltype = "" Then
                If bPendingOnly Then
                    strQuery = strQuery & " and C.NACC_CODE is null "
                Else
                    strQuery = strQuery & " and C.NACC_CODE is not null "
                End If
            End If
            If Not IsNothing(strSearchKeywd) And Not strSearchKeywd = "" Then
                ' Only the category description is searched here, using the same case-insensitive
                ' contains match as the other methods.
                strQuery = strQuery & "and upper(A.DCC_DESC) like upper(?) "
                cmd.Parameters.AddWithValue("?", "%" & strSearchKeywd & "%")
            End If
            strQuery = strQuery & "order by A.DCC_DESC"

            cmd.CommandText = strQuery
            Using OleDbdr As System.Data.OleDb.OleDbDataReader = cmd.ExecuteReader
                dtNew.Load(OleDbdr)
            End Using

            conn.Close()

            dt = dtNew

            Return dt
        Catch ex As Exception
            objSettings.SaveTextToFile("FAInterfaceDAL GetDiscountCategoryMarking:" & ex.Message(), Nothing, "", "")
            Throw New Exception("Failed on GetDiscountCategoryMarking", ex)
        Finally
            cmd.Dispose()
            conn.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Lists petty-cash heads with their ledger account for one hospital. A head with no
    ''' PETTYCASHMARK row for that hospital returns with null mark columns.
    ''' </summary>
    Public Function GetPettyCashHeadMapping(ByVal HospitalCode As String, ByVal bPendingOnly As Boolean, Optional ByVal alltype As String = "", Optional ByVal strSearchKeywd As String = Nothing) As DataTable
        Dim objSettings As New AppSettings
        Dim cmd As System.Data.OleDb.OleDbCommand
        Dim conn As New System.Data.OleDb.OleDbConnection
        cmd = New System.Data.OleDb.OleDbCommand
        Dim dt As DataTable
        Dim dtNew As New DataTable
        Dim strQuery As String = ""
        Try
            ' Create the connection to the db
            conn.ConnectionString = objSettings.GetConnectionString()

            ' If the connetcion object is closed then open it
            conn.Open()
            cmd.Connection = conn

            strQuery = "select A.PTC_CODE, "
            strQuery = strQuery & "  A.PTC_DESCRIPTION, "
            strQuery = strQuery & "  A.US_CODE, "
            strQuery = strQuery & "  B.CACC_DESC, "
            strQuery = strQuery & "  C.MH_CODE, "
            strQuery = strQuery & "  C.NACC_CODE "
            strQuery = strQuery & "from PETTYCASHHEADMAST A, "
            strQuery = strQuery & "  ACC_ACCOUNTS B, "
            strQuery = strQuery & "  PETTYCASHMARK C "
            strQuery = strQuery & "where A.PTC_CODE = C.PTC_CODE(+) "
            strQuery = strQuery & "and C.NACC_CODE  = B.NACC_CODE(+) "
            ' With (+) here, a head without a mark for this hospital survives. Pending then lists
            ' those heads plus marked heads lacking an account, mapped lists only marked heads
            ' with an account, and a non-empty alltype lists all heads.
            strQuery = strQuery & "and C.MH_CODE(+)    = ? "
            cmd.Parameters.AddWithValue("?", If(CObj(HospitalCode), DBNull.Value))
            If alltype = "" Then
                If bPendingOnly Then
                    strQuery = strQuery & " and C.NACC_CODE is null "
                Else
                    strQuery = strQuery & " and C.NACC_CODE is not null "
                End If
            End If
            If Not IsNothing(strSearchKeywd) And Not strSearchKeywd = "" Then
                ' The keyword is matched against the head description only.
                strQuery = strQuery & "and upper(A.PTC_DESCRIPTION) like upper(?) "
                cmd.Parameters.AddWithValue("?", "%" & strSearchKeywd & "%")
            End If
            strQuery = strQuery & "order by A.PTC_DESCRIPTION"

            cmd.CommandText = strQuery
            Using OleDbdr As System.Data.OleDb.OleDbDataReader = cmd.ExecuteReader
                dtNew.Load(OleDbdr)
            End Using

            conn.Close()

            dt = dtNew

            Return dt
        Catch ex As Exception
            objSettings.SaveTextToFile("FAInterfaceDAL GetPettyCashHeadMapping:" & ex.Message(), Nothing, "", "")
            Throw New Exception("Failed on GetPettyCashHeadMapping", ex)
        Finally
            cmd.Dispose()
            conn.Dispose()
        End Try

    End Function


    ''' <summary>
    ''' Returns active customers linked to the hospital through CUSTOMER_MULTI whose name contains
    ''' SearchVal, ignoring case, ordered by name.
    ''' </summary>
    Public Function GetCustomerMaster(ByVal HospitalCode As String, Optional ByVal SearchVal As String = "") As DataTable
        Dim objSettings As New AppSettings
        Dim cmd As System.Data.OleDb.OleDbCommand
        Dim conn As New System.Data.OleDb.OleDbConnection
        cmd = New System.Data.OleDb.OleDbCommand
        Dim dt As DataTable
        Dim dtNew As New DataTable
        Dim strQuery As String = ""
        Try
            ' Create the connection to the db
            conn.ConnectionString = objSettings.GetConnectionString()

            ' If the connetcion object is closed then open it
            conn.Open()
            cmd.Connection = conn

            strQuery = "SELECT CUSTOMER.CU_CODE, "
            strQuery = strQuery & "  CUSTOMER.CUC_NAME, "
            strQuery = strQuery & "  CUSTOMER.CUC_ALIAS "
            strQuery = strQuery & "FROM CUSTOMER, "
            strQuery = strQuery & "  CUSTOMER_MULTI "
            strQuery = strQuery & "WHERE CUSTOMER.CU_CODE          =CUSTOMER_MULTI.CU_CODE "
            ' NVL turns a null status into 'N', so a customer with no status is excluded.
            strQuery = strQuery & "AND NVL(CUSTOMER.CUC_STATUS,'N')='Y' "
            strQuery = strQuery & "AND CUSTOMER_MULTI.MH_CODE      =? "
            cmd.Parameters.AddWithValue("?", If(CObj(HospitalCode), DBNull.Value))
            strQuery = strQuery & "  and upper(CUSTOMER.CUC_NAME) like ?   "
            ' The value is uppercased here to match upper(CUC_NAME). The default "" gives "%%",
            ' which matches any non-null name; a Nothing SearchVal throws here, which leads to the
            ' Nothing return below.
            cmd.Parameters.AddWithValue("?", "%" & SearchVal.ToUpper() & "%")
            strQuery = strQuery & "ORDER BY CUSTOMER.CUC_NAME ASC"
            cmd.CommandText = strQuery
            Using OleDbdr As System.Data.OleDb.OleDbDataReader = cmd.ExecuteReader
                dtNew.Load(OleDbdr)
            End Using
            conn.Close()

            dt = dtNew
            Return dt
        Catch ex As Exception
            objSettings.SaveTextToFile("FAInterfaceDAL ; Method Name : " + System.Reflection.MethodInfo.GetCurrentMethod().Name & ", Exception Name: " & ex.Message & " Exception Source : " & ex.Source, Nothing, "", "")
            ' Callers must test for Nothing, because a failure is only logged and not raised.
            Return Nothing
        Finally
            cmd.Dispose()
            conn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Lists active ledger accounts for the hospital held in the web session, ordered by
    ''' description.
    ''' </summary>
    Public Function FillDataAccountMaster(Optional ByVal SearchVal As String = "") As DataTable
        Dim objSettings As New AppSettings
        Dim cmd As System.Data.OleDb.OleDbCommand
        Dim conn As New System.Data.OleDb.OleDbConnection
        cmd = New System.Data.OleDb.OleDbCommand
        Dim dt As DataTable
        Dim dtNew As New DataTable
        Dim strQuery As String = ""
        Try
            conn.ConnectionString = objSettings.GetConnectionString()
            conn.Open()
            cmd.Connection = conn
            ' NVL treats a null NACC_ACTIVE as 0, so only accounts explicitly set to 1 are listed.
            strQuery = " select NACC_CODE,CACC_DESC CACC_DESC from acc_accounts where nvl(NACC_ACTIVE,0)=1 "
            strQuery = strQuery & " and mh_code =? "
            ' The hospital comes from the session, not from a parameter, so this method needs a
            ' live request; a missing hoCode entry binds NULL and returns no rows.
            cmd.Parameters.AddWithValue("?", If(System.Web.HttpContext.Current.Session("hoCode"), DBNull.Value))
            strQuery = strQuery & "  order by  CACC_DESC asc "
            cmd.CommandText = strQuery
            Using OleDbdr As System.Data.OleDb.OleDbDataReader = cmd.ExecuteReader
                dtNew.Load(OleDbdr)
            End Using
            conn.Close()
            dt = dtNew
            Return dt
        Catch ex As Exception
            objSettings.SaveTextToFile("FAInterfaceDAL ; Method Name : " + System.Reflection.MethodInfo.GetCurrentMethod().Name & ", Exception Name: " & ex.Message & " Exception Source : " & ex.Source, Nothing, "", "")
            ' As in GetCustomerMaster, failure returns Nothing after logging, so the caller must
            ' handle a missing table.
            Return Nothing
        Finally
            cmd.Dispose()
            conn.Dispose()
        End Try
    End Function

End Class
