' Handles cash-close checks, collection cancellation, automation templates, column lookup and
' spreadsheet reading. Each method builds its own AppSettings and connection and disposes both in
' Finally. The database methods use GetConnectionString with positional ? parameters, and the
' sheet methods use GetConnectionStringExcel. No state is shared between calls. The two write
' methods run in one transaction that commits at the end and rolls back on error. Every method
' catches its exceptions, logs them through SaveTextToFile, which reads HttpContext.Current, and
' returns a fallback value instead of throwing.
Imports Cylaza.Sysatro.CAS.Core
Imports System.Data.OleDb
Imports System.Web
Imports System.Data.OracleClient
Imports System.Globalization
Imports System.Reflection

Partial Public Class CollectionDAL


    ''' <summary>
    ''' Counts the cash-close master rows for the user whose CMD_DATE is at or after the exact
    ''' moment given, time included. A failure also returns 0, so callers cannot tell an error from
    ''' "no close yet".
    ''' </summary>
    Public Function GetCashCloseStatus(ByVal uscode As String, ByVal dte As Date) As Integer
        Dim AppSettings As New AppSettings
        Dim con As OleDbConnection = New OleDbConnection
        Dim cmd As OleDbCommand = New OleDbCommand
        Dim iCount As Integer = 0
        Dim strQuery As String = ""
        Try
            strQuery = ""
            con.ConnectionString = AppSettings.GetConnectionString()
            con.Open()
            cmd.Connection = con
            strQuery = strQuery & "SELECT COUNT(*) "
            strQuery = strQuery & "FROM CASHCLOSEMAST "
            strQuery = strQuery & "WHERE CASHCLOSEMAST.US_CODE = ? "
            ' The 12-hour hh plus tt with InvariantCulture matches the hh12 and am mask, so
            ' 14:05:30 is sent as 02:05:30 PM and read back as 14:05:30 whatever the thread
            ' culture.
            strQuery = strQuery & "AND CASHCLOSEMAST.CMD_DATE >= to_date('" & dte.ToString("dd/MM/yyyy hh:mm:ss tt", CultureInfo.InvariantCulture) & "','dd/MM/yyyy hh12:mi:ss am') "
            cmd.CommandText = strQuery
            cmd.Parameters.AddWithValue("?", If(uscode, ""))
            ' The scalar count is converted to Integer implicitly on assignment.
            iCount = cmd.ExecuteScalar()
            con.Close()
            Return iCount
        Catch ex As Exception
            AppSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return 0
        Finally
            cmd.Dispose()
            con.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Only the "OP Billing" module changes anything. For any other modul value the empty
    ''' transaction is committed and True is returned. Any failure rolls back and returns False
    ''' instead of throwing.
    ''' </summary>
    Public Function CancelCollection(ByVal bmcslno As String, ByVal modul As String, ByVal reason As String) As Boolean
        Dim cmd As OleDbCommand = New OleDbCommand
        Dim con As OleDbConnection = New OleDbConnection
        Dim AppSettings As AppSettings = New AppSettings
        Dim Trans As OleDbTransaction = Nothing
        Dim icoun As Integer = 0
        Dim query As String
        Try
            con.ConnectionString = AppSettings.GetConnectionString()
            con.Open()
            cmd.Connection = con
            Trans = con.BeginTransaction
            cmd.Transaction = Trans
            ' Both updates run in the same transaction, so the visit master and visit detail rows
            ' are marked 'P' together or not at all. Receipts whose RPC_ENT is 'B' are left out of
            ' both.
            If modul = "OP Billing" Then
                query = "UPDATE VISITMAST "
                query = query & "SET VSC_CANCEL  = 'P' "
                query = query & "WHERE rpc_slno IN "
                query = query & "  (SELECT rpc_slno "
                query = query & "  FROM receiptmast "
                query = query & "  WHERE receiptmast.rpc_slno = ? "
                query = query & "  AND receiptmast.RPC_ENT   <>'B' "
                query = query & "  ) "
                cmd.CommandText = query
                cmd.Parameters.Clear()
                cmd.Parameters.AddWithValue("?", If(bmcslno, ""))
                ' The affected-row count is kept but not checked, so a receipt that matches no
                ' visits still ends in True.
                icoun = cmd.ExecuteNonQuery()

                ' The detail rows are found through the join from receipt to visit master on
                ' rpc_slno, not through the 'P' just written, so this step selects the same visits
                ' whatever the first update changed.
                query = "UPDATE VISITDETL "
                query = query & "SET VSC_CANCEL  = 'P' "
                query = query & "WHERE vsc_slno IN "
                query = query & "  (SELECT VISITMAST.VSC_SLNO "
                query = query & "  FROM VISITMAST, "
                query = query & "    receiptmast "
                query = query & "  WHERE receiptmast.rpc_slno=VISITMAST.rpc_slno "
                query = query & "  AND receiptmast.rpc_slno  = ? "
                query = query & "  AND receiptmast.RPC_ENT  <>'B' "
                query = query & "  )"
                cmd.CommandText = query
                cmd.Parameters.Clear()
                cmd.Parameters.AddWithValue("?", If(bmcslno, ""))
                icoun = cmd.ExecuteNonQuery()

            End If

            ' The connection is closed by Dispose in Finally, since there is no explicit Close on
            ' this path.
            Trans.Commit()
            Return True
        Catch ex As Exception
            If Trans IsNot Nothing Then Trans.Rollback()
            AppSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            cmd.Dispose()
            con.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Returns the string "True" when cancellation is allowed and a user message when it is not. It
    ''' returns Nothing if the query fails. Modules other than the two checked here always get
    ''' "True".
    ''' </summary>
    Public Function GetCancelCollectionEligibility(ByVal bmcslno As String, ByVal modul As String) As String
        Dim AppSettings As New AppSettings
        Dim con As OleDbConnection = New OleDbConnection
        Dim cmd As OleDbCommand = New OleDbCommand
        Dim iCount As Integer = 0
        Dim strQuery As String = ""
        Dim dt As New DataTable
        Try
            strQuery = ""
            con.ConnectionString = AppSettings.GetConnectionString()
            con.Open()
            cmd.Connection = con
            If modul = "Pharmacy Billing" Then
                ' A null BMC_DISPENSED is read as 'N', so only an explicit 'Y' blocks
                ' cancellation.
                strQuery = "SELECT nvl(BMC_DISPENSED,'N')dispensed FROM PBILLMAST WHERE PBILLMAST.BMC_SLNO = ? "
                cmd.CommandText = strQuery
                cmd.Parameters.AddWithValue("?", If(bmcslno, ""))
                Using dReader As OleDbDataReader = cmd.ExecuteReader()
                    dt.Load(dReader)
                End Using
                If Not IsNothing(dt) Then
                    ' No PBILLMAST row for the serial gives the generic retry message rather than
                    ' "True".
                    If dt.Rows.Count > 0 Then
                        If dt.Rows(0)("dispensed") = "Y" Then
                            Return "Cannot Cancel.Medicine dispensed."
                        End If
                    Else
                        Return "Something went wrong. Please try again later."
                    End If
                Else
                    Return "Something went wrong. Please try again later."
                End If
            ElseIf modul = "Billing" Then
                ' Any test result for the bill that already has a sample serial (SMC_SLNO not
                ' null) blocks cancellation. For example, a count of 1 returns the sample message.
                strQuery = "SELECT COUNT(1) FROM TESTRESULT WHERE BMC_SLNO= ? " & " AND SMC_SLNO IS NOT NULL "
                cmd.CommandText = strQuery
                cmd.Parameters.AddWithValue("?", If(bmcslno, ""))
                iCount = cmd.ExecuteScalar()
                If iCount > 0 Then
                    Return "Cannot Cancel,Sample collected."

                End If
            End If
            con.Close()
            Return "True"
        Catch ex As Exception
            AppSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            con.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns one row per unverified cash close of the user on that day, with CDN_CASH summed over
    ''' its detail rows and an empty Remarks column added. A null CMC_VERIFIEDSTATUS counts as
    ''' unverified. Inner joins drop a master with no detail rows or no matching user. On failure
    ''' the table is returned as it stands.
    ''' </summary>
    Public Function GetUserCashCloseDetails(ByVal uscode As String, ByVal dDate As Date) As DataTable
        Dim AppSettings As New AppSettings
        Dim con As OleDbConnection = New OleDbConnection
        Dim cmd As OleDbCommand = New OleDbCommand
        Dim lResults As New DataTable
        Dim dbFunctions As New ClassDbFunctions
        Dim strQry As String = ""
        Try
            con.ConnectionString = AppSettings.GetConnectionString()
            con.Open()
            cmd.Connection = con
            strQry = "select  CASHCLOSEMAST.CMC_SLNO,sum(CDN_CASH) CDN_CASH,CASHCLOSEMAST.US_CODE,usc_name,'' Remarks from CASHCLOSEMAST,CASHCLOSEDETL,users "
            strQry = strQry & " where CASHCLOSEMAST.CMC_SLNO=CASHCLOSEDETL.CMC_SLNO and  CASHCLOSEMAST.US_CODE=users.US_CODE and "
            strQry = strQry & " CASHCLOSEMAST.US_CODE=? and nvl(CASHCLOSEMAST.CMC_VERIFIEDSTATUS,'N')='N' and "
            ' Only the date part of dDate is used. The range runs from 00:00:00 to 23:59:59 of
            ' that day, so any time passed in selects the whole day.
            strQry = strQry & " CMD_DATE between to_date('" & dDate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & " 00:00:00','dd/mm/yyyy hh24:mi:ss') "
            strQry = strQry & " and to_date('" & dDate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & " 23:59:59','dd/mm/yyyy hh24:mi:ss') "
            strQry = strQry & " group by CASHCLOSEMAST.CMC_SLNO,CASHCLOSEMAST.US_CODE,usc_name"
            cmd.CommandText = strQry
            cmd.Parameters.AddWithValue("?", If(uscode, ""))
            Using dReader As OleDbDataReader = cmd.ExecuteReader()
                lResults.Load(dReader)
            End Using
            con.Close()
            Return lResults
        Catch ex As Exception
            AppSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return lResults
        Finally
            cmd.Dispose()
            con.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Replaces every AutomationTemplate row of sCuCode with the given list in one transaction. An
    ''' empty list deletes the rows and still returns True. The delete matches sCuCode, while each
    ''' inserted row takes the CU_CODE from its own item.
    ''' </summary>
    Public Function SaveAutomationTemplate(sCuCode As String, _templateDtolist As List(Of AutomationTemplateDto)) As Boolean
        Dim cmd As OleDbCommand = New OleDbCommand
        Dim con As OleDbConnection = New OleDbConnection
        Dim AppSettings As AppSettings = New AppSettings
        Dim Trans As OleDbTransaction = Nothing
        Dim TempId As Integer = 0
        Dim icoun As Integer = 0
        Dim query As String
        Try
            con.ConnectionString = AppSettings.GetConnectionString()
            con.Open()
            cmd.Connection = con
            Trans = con.BeginTransaction
            cmd.Transaction = Trans

            ' The exclusive lock lasts until commit or rollback, so concurrent saves run one after
            ' another, and the MAX+1 serials below cannot be read twice.
            query = " LOCK TABLE AutomationTemplate IN EXCLUSIVE MODE "
            cmd.CommandText = query
            cmd.Parameters.Clear()
            cmd.ExecuteNonQuery()

            query = " Delete FROM AutomationTemplate where CU_CODE=? "
            cmd.CommandText = query
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("?", If(sCuCode, ""))
            cmd.ExecuteNonQuery()

            ' Serials continue from the highest row left after the delete. If other codes' rows
            ' top out at 7 and three items are saved, they get 8, 9 and 10.
            For Each t In _templateDtolist
                query = " SELECT NVL(MAX(ATN_SLNO),0)+1 FROM AutomationTemplate "
                cmd.CommandText = query
                cmd.Parameters.Clear()
                ' MAX is read again for each item, so each read sees the row inserted on the pass
                ' before.
                TempId = cmd.ExecuteScalar()

                query = " insert into AutomationTemplate(ATN_SLNO, ATC_NAME, ATC_TYPE, ATC_FIELDNAME, ATN_ORDER, CU_CODE, US_CODE, ATD_ENTDATE, ATD_EDTDATE)values( "
                ' The seven placeholders are bound by position, so the AddWithValue calls below
                ' must follow the column order. Both dates come from sysdate on the server.
                query = query & "?,?,?,?,?,?,"
                query = query & "?,sysdate,sysdate)"
                cmd.CommandText = query
                cmd.Parameters.Clear()
                cmd.Parameters.AddWithValue("?", TempId)
                cmd.Parameters.AddWithValue("?", If(t.ATC_NAME, ""))
                cmd.Parameters.AddWithValue("?", If(t.ATC_TYPE, ""))
                cmd.Parameters.AddWithValue("?", If(t.ATC_FIELDNAME, ""))
                cmd.Parameters.AddWithValue("?", t.ATN_ORDER)
                cmd.Parameters.AddWithValue("?", If(t.CU_CODE, ""))
                cmd.Parameters.AddWithValue("?", If(t.US_CODE, ""))
                cmd.ExecuteNonQuery()
            Next
            Trans.Commit()

            Return True
        Catch ex As Exception
            If Trans IsNot Nothing Then Trans.Rollback()
            AppSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            cmd.Dispose()
            con.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Lists the columns of a table in the current schema from user_tab_columns, with the table
    ''' name upper-cased. A Nothing sTable or sWord raises inside the Try, so an empty table is
    ''' returned after logging.
    ''' </summary>
    Public Function GetTableColumnName(ByVal sTable As String, ByVal sWord As String) As DataTable
        Dim AppSettings As New AppSettings
        Dim con As OleDbConnection = New OleDbConnection
        Dim cmd As OleDbCommand = New OleDbCommand
        Dim lResults As New DataTable
        Dim dbFunctions As New ClassDbFunctions
        Dim strQry As String = ""
        Try
            con.ConnectionString = AppSettings.GetConnectionString()
            con.Open()
            cmd.Connection = con

            strQry = "select COLUMN_NAME, DATA_TYPE from user_tab_columns where table_name = ? "
            ' This parameter is added before the optional ones because it fills the first ? in the
            ' text.
            cmd.Parameters.AddWithValue("?", sTable.ToUpper)
            If sWord.Trim <> "" Then
                ' The upper-cased word is added twice because each ? is its own positional slot.
                ' Columns containing the word are ordered by where it first appears, then by name.
                ' For example, with DATE, DATE_OF_BIRTH (position 1) comes before ENT_DATE
                ' (position 5).
                strQry = strQry & " and upper(COLUMN_NAME) like '%' || ? || '%' "
                strQry = strQry & "  order by instr(COLUMN_NAME,?),COLUMN_NAME"
                cmd.Parameters.AddWithValue("?", sWord.ToUpper)
                cmd.Parameters.AddWithValue("?", sWord.ToUpper)
            Else
                strQry = strQry & "  order by COLUMN_NAME"
            End If

            cmd.CommandText = strQry
            Using dReader As OleDbDataReader = cmd.ExecuteReader()
                lResults.Load(dReader)
            End Using
            con.Close()
            Return lResults
        Catch ex As Exception
            AppSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return lResults
        Finally
            cmd.Dispose()
            con.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Loads the templates of one CU_CODE. Every row carries the constant columns saved = 1 and
    ''' Removed = 0, and ATN_SLNO is returned twice, as slno and TempId.
    ''' </summary>
    Public Function LoadAutomationTemplate(sCuCode As String) As DataTable
        Dim AppSettings As New AppSettings
        Dim con As OleDbConnection = New OleDbConnection
        Dim cmd As OleDbCommand = New OleDbCommand
        Dim lResults As New DataTable
        Dim dbFunctions As New ClassDbFunctions
        Dim strQry As String = ""
        Try
            con.ConnectionString = AppSettings.GetConnectionString()
            con.Open()
            cmd.Connection = con


            ' The quoted aliases keep their exact case, and "order" must be quoted because ORDER
            ' is a reserved word in SQL.
            strQry = "select ATN_SLNO slno,ATN_SLNO TempId, ATC_NAME ""Name"", ATC_TYPE ""Type"", ATC_FIELDNAME ""Field"", ATN_ORDER ""order"", CU_CODE, US_CODE, ATD_ENTDATE,"
            strQry = strQry & " ATD_EDTDATE,1 saved,0 Removed FROM AutomationTemplate "
            strQry = strQry & " where CU_CODE = ? "
            ' A null or zero ATN_ORDER is sorted as 99, with ties broken by ATN_SLNO. For example,
            ' orders 2, null and 1 come back as 1, 2, then the null one.
            strQry = strQry & " order by  decode(nvl(ATN_ORDER,0),0,99,ATN_ORDER),ATN_SLNO"

            cmd.CommandText = strQry
            cmd.Parameters.AddWithValue("?", If(sCuCode, ""))
            Using dReader As OleDbDataReader = cmd.ExecuteReader()
                lResults.Load(dReader)
            End Using
            con.Close()
            Return lResults
        Catch ex As Exception
            AppSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return lResults
        Finally
            cmd.Dispose()
            con.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Reads every row of one sheet from a spreadsheet file. The connection string comes from
    ''' GetConnectionStringExcel(FileType), with its [Path] token replaced by the file name.
    ''' </summary>
    Public Function GetSheetData(ByVal Filename As String, FileType As String, SheetName As String, Optional sFilter As String = "") As DataTable
        Dim AppSettings As New AppSettings
        Dim con As OleDbConnection = New OleDbConnection
        Dim cmd As OleDbCommand = New OleDbCommand
        Dim lResults As New DataTable
        Dim strQuery As String = ""
        Try
            con.ConnectionString = AppSettings.GetConnectionStringExcel(FileType).Replace("[Path]", Filename)
            con.Open()
            cmd.Connection = con

            ' SheetName and sFilter are appended with no separator, so sFilter must begin with its
            ' own space and clause. The sheet name must already be in the provider's table syntax,
            ' such as a name from GetSheetName.
            strQuery = "SELECT * FROM " & SheetName & sFilter
            cmd.CommandText = strQuery
            Using dReader As OleDbDataReader = cmd.ExecuteReader()
                lResults.Load(dReader)
            End Using
            ' The connection is closed only by Dispose in Finally, which runs after the loaded
            ' table has been returned.
            Return lResults
        Catch ex As Exception
            AppSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return lResults
        Finally
            cmd.Dispose()
            con.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the provider's Tables schema, one row per sheet or named range, with its name in
    ''' TABLE_NAME. On failure it returns an empty table that has no columns.
    ''' </summary>
    Public Function GetSheetName(ByVal Filename As String, FileType As String) As DataTable
        Dim AppSettings As New AppSettings
        Dim con As OleDbConnection = New OleDbConnection
        Dim cmd As OleDbCommand = New OleDbCommand
        Dim lResults As New DataTable
        Dim strQuery As String = ""
        Try
            con.ConnectionString = AppSettings.GetConnectionStringExcel(FileType).Replace("[Path]", Filename)
            con.Open()
            cmd.Connection = con

            ' Passing Nothing as the restrictions returns all tables. The filled DataTable stays
            ' usable after the connection is disposed in Finally.
            Dim dTable As DataTable = con.GetOleDbSchemaTable(OleDbSchemaGuid.Tables, Nothing)
            Return dTable

        Catch ex As Exception
            AppSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return lResults
        Finally
            cmd.Dispose()
            con.Dispose()
        End Try
    End Function

End Class
