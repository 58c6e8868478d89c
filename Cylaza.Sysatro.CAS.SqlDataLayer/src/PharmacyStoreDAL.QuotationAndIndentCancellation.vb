' Cancels quotations and indents and provides small read-only lookups for the pharmacy store data
' layer. Each cancellation method opens its own connection and transaction, reads the document
' header, writes an APPLOG audit row built from that header, and then flags the document as
' cancelled. It commits only when every statement succeeds and rolls back otherwise. The lookup
' methods each run one query through the class-level _sqlCon, _OleDbCommand and _appSetting
' fields, opening them at the start and disposing the connection and command in Finally. Every
' method logs exceptions through SaveTextToFile and returns False, 0 or Nothing instead of
' rethrowing.
#Region " Imports "

Imports System
Imports System.Data
Imports System.Data.OleDb
Imports System.Web
Imports Cylaza.Sysatro.CAS.Core

#End Region

Partial Public Class PharmacyStoreDAL

#Region "Cancellation"

    ''' <summary>
    ''' Marks quotation QuotSlNo and its detail lines as cancelled and records the cancellation in
    ''' APPLOG, returning True only after the transaction commits. UsCode is logged as the acting
    ''' user, Reason as the reason and MHCode as apc_mhcode, while the quotation's own US_CODE goes
    ''' into CREATED_US_CODE.
    ''' </summary>
    Public Function UpdateCancelQuotation(ByVal QuotSlNo As String, ByVal Reason As String, UsCode As String, MHCode As String) As Boolean

        Dim _appSetting As New AppSettings
        Dim _sqlCon As OleDbConnection
        Dim _OleDbCommand As OleDbCommand = New OleDbCommand
        _sqlCon = New OleDbConnection
        Dim trans As OleDbTransaction
        Dim strQuery As String = ""
        Dim Odt As DataTable
        Dim UserHostName As String

        _sqlCon.ConnectionString = _appSetting.GetConnectionString()
        ' The connection is opened and the transaction begun before Try, so a failure to connect
        ' propagates to the caller instead of returning False.
        _sqlCon.Open()
        _OleDbCommand.Connection = _sqlCon
        trans = _sqlCon.BeginTransaction()
        ' The audit insert and both cancel updates share this command and transaction, so they are
        ' committed together or not at all.
        _OleDbCommand.Transaction = trans
        Try
            Odt = New DataTable
            ' Loads the header row plus the supplier name through a correlated subquery. If the
            ' serial number has no match, Odt stays empty and Rows(0) below throws, so the catch
            ' rolls back and returns False.
            strQuery = "Select QUOTATIONMAST.*,(select SUPPLIER.SUC_NAME from supplier where SUPPLIER.su_code=QUOTATIONMAST.SU_CODE) SupName from QUOTATIONMAST where QUC_SLNO=? "
            _OleDbCommand.CommandText = strQuery
            _OleDbCommand.Parameters.AddWithValue("?", QuotSlNo.Trim())
            Using dr As OleDbDataReader = _OleDbCommand.ExecuteReader()
                Odt.Load(dr)
            End Using
            ' The account name the process runs under is stored as apc_osuser, and the DNS host
            ' name below is stored as apc_machine.
            UserHostName = Environment.UserName

            ' The audit values mix inline literals from the header row with three positional ?
            ' markers. OLE DB binds parameters by order, so those added below must stay in the
            ' order US_CODE, APC_REASON, apc_mhcode.
            strQuery = " INSERT INTO APPLOG (APC_MODULE, "
            strQuery &= "                    APD_DATE, "
            strQuery &= "                    APC_DOCNO, "
            strQuery &= "                    APD_DOCDATE, "
            strQuery &= "                    APC_TYPE, "
            strQuery &= "                    APC_BEFORE, "
            strQuery &= "                    APC_ACTION, "
            strQuery &= "                    APC_AFTER, "
            strQuery &= "                    PT_NO, "
            strQuery &= "                    US_CODE, "
            strQuery &= "                    APC_REASON, "
            strQuery &= "                    CREATED_US_CODE, "
            strQuery &= "                    apc_mhcode, "
            strQuery &= "                    apc_machine, "
            strQuery &= "                    apc_osuser, "
            strQuery &= "                    apc_modulefrom) "
            strQuery &= "     VALUES ('PS', "
            strQuery &= "             SYSDATE, "
            strQuery &= "             '" & Odt.Rows(0).Item("QU_NO") & "', "
            ' QUD_Date is formatted as dd/MM/yyyy text and parsed back by to_date with the same
            ' mask, so the two masks must match.
            strQuery &= "             to_date('" & New ClassDbFunctions().GetDateString(Odt.Rows(0).Item("QUD_Date"), "dd/MM/yyyy") & "','dd/MM/yyyy'), "
            strQuery &= "             'QUOTATION', "
            ' APC_BEFORE and APC_AFTER carry the same text. For example, supplier A'B gives
            ' 'TEMPORARY  ( A''B ) ', because doubling the quote keeps the literal closed.
            strQuery &= "             'TEMPORARY  ( " & Convert.ToString(Odt.Rows(0).Item("SupName")).Replace("'", "''") & " ) ', "
            strQuery &= "             'C', "
            strQuery &= "             'TEMPORARY  ( " & Convert.ToString(Odt.Rows(0).Item("SupName")).Replace("'", "''") & " ) ', "
            ' PT_NO receives QU_NO again, the same value as APC_DOCNO.
            strQuery &= "             '" & Odt.Rows(0).Item("QU_NO") & "', "
            strQuery &= "             ?, "
            strQuery &= "             ?, "
            strQuery &= "             '" & Odt.Rows(0).Item("US_CODE") & "', "
            strQuery &= "             ?, "
            strQuery &= "                 '" & System.Net.Dns.GetHostName() & "',"
            strQuery &= "                 '" & UserHostName.Trim & "',"
            strQuery &= "             'Store Ver. " & _appSetting.GetVersionNumber.ToString & "'"
            strQuery &= "               )"
            _OleDbCommand.CommandText = strQuery
            ' Clearing drops the SELECT's serial-number parameter, which would otherwise bind to
            ' the first marker of this insert.
            _OleDbCommand.Parameters.Clear()
            _OleDbCommand.Parameters.AddWithValue("?", UsCode.Trim())
            ' Single quotes are removed from the reason rather than doubled, so it is stored
            ' without them.
            _OleDbCommand.Parameters.AddWithValue("?", Reason.Trim().Replace("'", ""))
            _OleDbCommand.Parameters.AddWithValue("?", MHCode.Trim())
            _OleDbCommand.ExecuteNonQuery()

            ' The identifiers are wrapped in Chr(34) double quotes, which makes Oracle treat them
            ' case-sensitively, so these names must keep their exact upper case.
            strQuery = " UPDATE " & Chr(34) & "QUOTATIONMAST" & Chr(34) & " SET " & Chr(34) & "QUC_CANCEL" & Chr(34) & " = 'Y' WHERE " & Chr(34) & "QUC_SLNO" & Chr(34) & " = ?  "
            _OleDbCommand.CommandText = strQuery
            _OleDbCommand.Parameters.Clear()
            _OleDbCommand.Parameters.AddWithValue("?", QuotSlNo.Trim())
            _OleDbCommand.ExecuteNonQuery()

            ' The detail lines get the same QUC_CANCEL flag under the same serial number, which
            ' keeps header and lines in step.
            strQuery = " UPDATE " & Chr(34) & "QUOTATIONDETL" & Chr(34) & " "
            strQuery &= "   SET " & Chr(34) & "QUC_CANCEL" & Chr(34) & " = 'Y' "
            strQuery &= " WHERE " & Chr(34) & "QUC_SLNO" & Chr(34) & " = ?  "
            _OleDbCommand.CommandText = strQuery
            _OleDbCommand.Parameters.Clear()
            _OleDbCommand.Parameters.AddWithValue("?", QuotSlNo.Trim())
            _OleDbCommand.ExecuteNonQuery()

            ' Commit runs only after the log insert and both updates have succeeded.
            trans.Commit()
            _sqlCon.Close()
            Return True
        Catch ex As Exception
            ' Rolling back undoes whichever of the three writes already ran. The error is then
            ' written to the text log with the request URL, and False is returned.
            trans.Rollback()
            _appSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            ' The connection is disposed on every exit path, including after the explicit Close on
            ' success.
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try
    End Function

    ''''''''''''''''''''''''''''''''''''''''''''''''''''''
    ' Added Code for Indent Module Change - Cancel Indent
    ''''''''''''''''''''''''''''''''''''''''''''''''''''''

    Public Function UpdateIndentCancellation(ByVal IndentSlno As String, ByVal UsCode As String, ByVal StCode As String) As Boolean

        ' Cancels indent IndentSlno in one transaction: it logs the change to APPLOG, sets
        ' INC_CANCEL to 'Y', and clears inc_slno on strmeddetl rows pointing at the indent. StCode
        ' names the store whose description forms the after side of the log entry, and UsCode is
        ' logged as the acting user. Returns True after commit and False after a rollback.
        Dim _appSetting As New AppSettings
        Dim _sqlCon As OleDbConnection
        Dim _OleDbCommand As OleDbCommand = New OleDbCommand
        _sqlCon = New OleDbConnection
        Dim trans As OleDbTransaction
        Dim strQuery As String = ""
        Dim OdT As DataTable
        Dim StoreName As Object
        Dim UserHostName As String

        _sqlCon.ConnectionString = _appSetting.GetConnectionString()
        _sqlCon.Open()
        _OleDbCommand.Connection = _sqlCon
        trans = _sqlCon.BeginTransaction()
        _OleDbCommand.Transaction = trans
        Try
            OdT = New DataTable
            ' DECODE maps INC_TYPE to a label; for example, 'O' becomes 'Stock In Outlet' and any
            ' unlisted code becomes 'None'. Store and outlet descriptions come from correlated
            ' subqueries, so a missing store or outlet yields NULL rather than dropping the row.
            strQuery = " SELECT INDENTMAST.*, "
            strQuery &= "       DECODE (indentmast.INC_TYPE, "
            strQuery &= "               'S', 'Specific', "
            strQuery &= "               'P', 'Pending Req', "
            strQuery &= "               'O', 'Stock In Outlet', "
            strQuery &= "               'T', 'Stock In Store', "
            strQuery &= "               'None') "
            strQuery &= "          TYPE, "
            strQuery &= "       (SELECT STORE.STC_DESC "
            strQuery &= "          FROM STORE "
            strQuery &= "         WHERE STORE.ST_CODE = INDENTMAST.ST_CODE) "
            strQuery &= "          STC_DESC,       (SELECT OUTLET.OUC_DESC "
            strQuery &= "          FROM outlet "
            strQuery &= "         WHERE OUTLET.Ou_code = INDENTMAST.OU_CODE) "
            strQuery &= "          OUC_DESC "
            strQuery &= "  FROM INDENTMAST "
            strQuery &= " WHERE INDENTMAST.INC_SLNO = ? "
            _OleDbCommand.CommandText = strQuery
            _OleDbCommand.Parameters.AddWithValue("?", IndentSlno.Trim())
            Using dr As OleDbDataReader = _OleDbCommand.ExecuteReader()
                OdT.Load(dr)
            End Using
            ' ExecuteScalar returns Nothing when StCode matches no store, and Convert.ToString
            ' later turns that into an empty string in the log text.
            strQuery = "select STORE.STC_DESC from store where STORE.ST_CODE=?"
            _OleDbCommand.CommandText = strQuery
            _OleDbCommand.Parameters.Clear()
            _OleDbCommand.Parameters.AddWithValue("?", StCode.Trim())
            StoreName = _OleDbCommand.ExecuteScalar()
            UserHostName = Environment.UserName

            ' Unlike the quotation log, this entry has no reason, mhcode, machine or OS user
            ' columns, and it has only one ? marker, which is bound to US_CODE from UsCode.
            strQuery = " INSERT INTO APPLOG (APC_MODULE, "
            strQuery &= "                    APD_DATE, "
            strQuery &= "                    APC_DOCNO, "
            strQuery &= "                    APD_DOCDATE, "
            strQuery &= "                    APC_TYPE, "
            strQuery &= "                    APC_BEFORE, "
            strQuery &= "                    APC_ACTION, "
            strQuery &= "                    APC_AFTER, "
            strQuery &= "                    PT_NO, "
            strQuery &= "                    US_CODE, "
            strQuery &= "                    CREATED_US_CODE,APC_MODULEFROM) "
            strQuery &= "     VALUES ('PS', "
            strQuery &= "             SYSDATE, "
            strQuery &= "             '" & OdT.Rows(0).Item("IN_NO") & "', "
            strQuery &= "              to_date('" & New ClassDbFunctions().GetDateString(OdT.Rows(0).Item("IND_DATE"), "dd/MM/yyyy") & "','dd/MM/yyyy'), "
            strQuery &= "             'Indent Preparation', "
            ' APC_BEFORE combines the type, the outlet and the indent's own store. For example,
            ' Specific, Main and Central give 'Specific  ( Main )  (Central) '. A NULL store is
            ' replaced by an empty string before its quotes are doubled.
            strQuery &= "             '" & OdT.Rows(0).Item("Type") & "  ( " & Convert.ToString(OdT.Rows(0).Item("OUC_DESC")).Replace("'", "''") & " )  (" & Convert.ToString(IIf(Not IsDBNull(OdT.Rows(0).Item("STC_DESC")), OdT.Rows(0).Item("STC_DESC"), "")).Replace("'", "''") & ") ', "
            strQuery &= "             'C', "
            ' APC_AFTER keeps the type and outlet but uses the store name looked up from StCode,
            ' so the entry records the before and after store descriptions side by side.
            strQuery &= "             '" & OdT.Rows(0).Item("Type") & " ( " & Convert.ToString(OdT.Rows(0).Item("OUC_DESC")).Replace("'", "''") & " )  ( " & Convert.ToString(StoreName).Replace("'", "''") & " ) ', "
            strQuery &= "             '" & OdT.Rows(0).Item("IN_NO") & "', "
            strQuery &= "             ?, "
            strQuery &= "             '" & OdT.Rows(0).Item("US_CODE") & "', "
            strQuery &= "             'Store Ver. " & _appSetting.GetVersionNumber.ToString & "'"
            strQuery &= "               )"
            _OleDbCommand.CommandText = strQuery
            _OleDbCommand.Parameters.Clear()
            _OleDbCommand.Parameters.AddWithValue("?", UsCode.Trim())
            _OleDbCommand.ExecuteNonQuery()

            strQuery = " UPDATE " & Chr(34) & "INDENTMAST" & Chr(34) & " "
            strQuery &= "   SET " & Chr(34) & "INC_CANCEL" & Chr(34) & " = 'Y' "
            strQuery &= " WHERE " & Chr(34) & "INC_SLNO" & Chr(34) & " = ? "
            _OleDbCommand.CommandText = strQuery
            _OleDbCommand.Parameters.Clear()
            _OleDbCommand.Parameters.AddWithValue("?", IndentSlno.Trim())
            _OleDbCommand.ExecuteNonQuery()

            ' Clearing inc_slno unlinks every strmeddetl row that referred to this indent; if no
            ' rows refer to it, the update changes nothing.
            strQuery = " update strmeddetl  set inc_slno = null  where  inc_slno=?"
            _OleDbCommand.CommandText = strQuery
            _OleDbCommand.Parameters.Clear()
            _OleDbCommand.Parameters.AddWithValue("?", IndentSlno.Trim())
            _OleDbCommand.ExecuteNonQuery()


            ' The log insert and both updates commit together here.
            trans.Commit()
            _sqlCon.Close()
            Return True
        Catch ex As Exception
            trans.Rollback()
            _appSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try
    End Function

#End Region


#Region "Lookups"
    'Purpose to check duplication of Invoice entry
    Public Function ConfirmInvoiceDuplication(ByVal FinYr As String, ByVal Supplier As String, ByVal InvoiceNo As String, ByVal Type As String, ByVal Active As String) As Integer

        ' Counts PURMAST purchases with the same financial year, supplier, bill number and type
        ' whose cancel flag equals Active, where a NULL flag counts as 'N'. For example, Active
        ' 'N' counts live invoices, so a result above 0 means the invoice is already entered. An
        ' error also returns 0, the same result as no match.
        Dim Recordcount As Integer
        Dim Record As Integer
        Dim strSql As String = ""

        Recordcount = 0

        Try
            ' Uses the class-level connection and command rather than local ones and disposes both
            ' in Finally.
            _sqlCon.ConnectionString = _appSetting.GetConnectionString()
            _sqlCon.Open()
            _OleDbCommand.Connection = _sqlCon

            strSql = " SELECT Count(PUC_SLNO) "
            strSql &= "FROM PURMAST "
            strSql &= "WHERE PURMAST.PUC_FINYEAR = ? "
            strSql &= "AND PURMAST.SU_CODE = ? "
            strSql &= "AND PURMAST.PUC_BILLNO = ? "
            strSql &= "AND PURMAST.PUC_TYPE=? "
            strSql &= "AND NVL (PURMAST.PUC_CANCEL, 'N') = ? "

            _OleDbCommand.CommandText = strSql
            ' Clearing keeps any parameters left on the shared command from shifting the
            ' positional binding. The five values are then added in the same order as their
            ' WHERE-clause markers.
            _OleDbCommand.Parameters.Clear()
            _OleDbCommand.Parameters.AddWithValue("?", Trim(FinYr))
            _OleDbCommand.Parameters.AddWithValue("?", Trim(Supplier))
            _OleDbCommand.Parameters.AddWithValue("?", Trim(InvoiceNo))
            _OleDbCommand.Parameters.AddWithValue("?", Trim(Type))
            _OleDbCommand.Parameters.AddWithValue("?", Trim(Active))
            ' COUNT always returns one row, so ExecuteScalar yields a number, which is converted
            ' implicitly to Integer.
            Record = _OleDbCommand.ExecuteScalar
            Recordcount = Record
            Return Recordcount

        Catch ex As Exception
            _appSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return 0
        Finally
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Returns PHC_TINNUMBER from PHAPARAM for outlet ouCode, or Nothing when no row matches or an
    ''' error occurs. ouCode is untyped and is bound as its string form.
    ''' </summary>
    Public Function GetPHCTinNumber(ByVal ouCode) As String

        Dim MyDatatable As DataTable
        Dim strQuery As String = ""
        Dim PHCTinNumber As Object
        Dim strHospital As String
        MyDatatable = New DataTable

        Try
            _sqlCon.ConnectionString = _appSetting.GetConnectionString()
            _sqlCon.Open()
            _OleDbCommand.Connection = _sqlCon

            strQuery = " select PHC_TINNUMBER from PHAPARAM where ou_code = ?"
            _OleDbCommand.CommandText = strQuery
            _OleDbCommand.Parameters.Clear()
            _OleDbCommand.Parameters.AddWithValue("?", Convert.ToString(ouCode))
            PHCTinNumber = _OleDbCommand.ExecuteScalar()
            strHospital = PHCTinNumber

            Return strHospital

        Catch ex As Exception
            _appSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing

        Finally
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Reads the four PHC_DLNO columns and PHD_DLDATE from the pharmacy row for outlet ouCode. The
    ''' table is empty when no row matches, and Nothing is returned on error.
    ''' </summary>
    Public Function GetPHCDrivingLiscence(ByVal ouCode) As DataTable
        Dim MyDatatable As DataTable
        Dim strQuery As String = ""
        MyDatatable = New DataTable
        Try
            _sqlCon.ConnectionString = _appSetting.GetConnectionString()
            _sqlCon.Open()
            _OleDbCommand.Connection = _sqlCon

            strQuery = " select PHC_DLNO1,PHC_DLNO2,PHC_DLNO3,PHC_DLNO4,PHD_DLDATE from pharmacy where ou_code= ?"
            _OleDbCommand.CommandText = strQuery
            _OleDbCommand.Parameters.Clear()
            _OleDbCommand.Parameters.AddWithValue("?", Convert.ToString(ouCode))
            Using data As OleDbDataReader = _OleDbCommand.ExecuteReader
                MyDatatable.Load(data)
            End Using
            Return MyDatatable

        Catch ex As Exception
            _appSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing

        Finally
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Reads CURRANCY from HOSPITAL in initcap form, so 'INDIAN RUPEE' becomes 'Indian Rupee'. The
    ''' query has no filter, so the table holds one row per hospital row.
    ''' </summary>
    Public Function GetHospitalDefaultCurrency() As DataTable
        Dim MyDatatable As DataTable
        Dim strQuery As String = ""
        MyDatatable = New DataTable
        Try
            _sqlCon.ConnectionString = _appSetting.GetConnectionString()
            _sqlCon.Open()
            _OleDbCommand.Connection = _sqlCon

            strQuery = "select initcap(CURRANCY) CURRANCY  from hospital"
            _OleDbCommand.CommandText = strQuery
            Using data As OleDbDataReader = _OleDbCommand.ExecuteReader
                MyDatatable.Load(data)
            End Using
            Return MyDatatable

        Catch ex As Exception
            _appSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Returns up to 50 items stocked in store stcode, with description, alias and code, sorted by
    ''' description. sFilter is appended verbatim after AND, so it must be a complete SQL condition
    ''' with no ? markers, since only stcode is bound.
    ''' </summary>
    Public Function GetItemforGRNCommonSearch(ByVal stcode As String, Optional ByVal sFilter As String = "") As DataTable

        Dim Odt As DataTable
        Dim strQuery As String = ""
        Odt = New DataTable

        Try
            _sqlCon.ConnectionString = _appSetting.GetConnectionString()
            _sqlCon.Open()
            _OleDbCommand.Connection = _sqlCon

            strQuery = " SELECT MEDDESC.ITC_DESC , MEDDESC.ITC_ALIAS, medstore.it_code "
            strQuery &= "FROM MEDDESC,MEDSTORE  "
            strQuery &= "WHERE MEDDESC.IT_CODE = MEDSTORE.IT_CODE AND  "
            strQuery &= "MEDSTORE.ST_CODE =? "
            If sFilter.Length > 0 Then
                strQuery &= " AND " & sFilter.Trim
            End If
            strQuery &= "ORDER BY ITC_DESC ASC "
            ' Sorting inside the subquery and applying ROWNUM outside returns the first 50 rows in
            ' description order. Putting ROWNUM in the same query as ORDER BY would pick 50 rows
            ' before sorting them.
            strQuery = "SELECT * FROM (" & strQuery & ") WHERE ROWNUM <= 50"

            _OleDbCommand.CommandText = strQuery
            _OleDbCommand.Parameters.Clear()
            _OleDbCommand.Parameters.AddWithValue("?", stcode.Trim())
            Using dr As OleDbDataReader = _OleDbCommand.ExecuteReader
                Odt.Load(dr)
            End Using
            Return Odt

        Catch ex As Exception
            _appSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing

        Finally
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Performs the same store item search as above but returns only alias and code, ordered by
    ''' alias; the same rules apply to sFilter and the 50-row cap.
    ''' </summary>
    Public Function GetItemCodeforGRNCommonSearch(ByVal stcode As String, Optional ByVal sFilter As String = "") As DataTable
        Dim Odt As DataTable
        Dim strQuery As String = ""
        Odt = New DataTable
        Try
            _sqlCon.ConnectionString = _appSetting.GetConnectionString()
            _sqlCon.Open()
            _OleDbCommand.Connection = _sqlCon

            strQuery = " SELECT MEDDESC.ITC_ALIAS ,medstore.it_code "
            strQuery &= "FROM MEDDESC,MEDSTORE  "
            strQuery &= "WHERE MEDDESC.IT_CODE = MEDSTORE.IT_CODE AND  "
            strQuery &= "MEDSTORE.ST_CODE =? "
            If sFilter.Length > 0 Then
                strQuery &= " AND " & sFilter.Trim
            End If
            strQuery &= "ORDER BY ITC_ALIAS ASC"
            strQuery = "SELECT * FROM (" & strQuery & ") WHERE ROWNUM <= 50"
            _OleDbCommand.CommandText = strQuery
            _OleDbCommand.Parameters.Clear()
            _OleDbCommand.Parameters.AddWithValue("?", stcode.Trim())
            Using dr As OleDbDataReader = _OleDbCommand.ExecuteReader
                Odt.Load(dr)
            End Using
            Return Odt

        Catch ex As Exception
            _appSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing

        Finally
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try
    End Function


#End Region

End Class
