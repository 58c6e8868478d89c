' Saves finance account mappings for tax and pharmacy, customers, banks, inpatient and surgery
' charges, lab tests and suppliers into their mark tables. Each public method gets the connection
' string from AppSettings, opens its own OleDb connection, runs the whole list under one
' transaction, and commits once after the last item. Each item writes one row per target table
' keyed by its codes: tax rows are chosen by a count query, and the other tables use an update and
' then an insert when no row changed. On any exception the method logs through
' AppSettings.SaveTextToFile and returns False. Two shared helpers turn field values into
' parameter values, and the account helper maps the text "null" to a database NULL.
Imports System.Data
Imports System.Data.OleDb
Imports Cylaza.Sysatro.CAS.Core
Partial Public Class FAInterfaceDAL

    ''' <summary>
    ''' Upserts one SalesTaxMark row per item, keyed by tx_code, MH_CODE and st_code, and writes ten
    ''' sales and sales-return account codes plus the user code; returns True only when every item
    ''' was written and committed.
    ''' </summary>
    Public Function SaveTaxPharmacy(ByVal FAInterfaceTaxPhList As List(Of FLIteamSalePh)) As Boolean
        ' AppSettings supplies both the connection string and the log writer used in the Catch
        ' block.
        Dim cSettings As AppSettings = New AppSettings()
        Dim mySqlConnection As New OleDb.OleDbConnection   'SQL Connection Object
        Dim myOleDbTransaction As OleDb.OleDbTransaction   'SQL Transaction
        Dim myCommand As New OleDb.OleDbCommand
        Dim sSql As String = ""
        Dim iCount As Integer = 0
        Try
            mySqlConnection.ConnectionString = cSettings.GetConnectionString() 'Open Connection
            mySqlConnection.Open()
            myCommand.Connection = mySqlConnection
            ' A single transaction covers the whole list, so the rows of one call are committed
            ' together by the Commit after the loop; an empty list commits nothing and still
            ' returns True.
            myOleDbTransaction = mySqlConnection.BeginTransaction()
            myCommand.Transaction = myOleDbTransaction

            For Each _FAInterfaceTaxPh As FLIteamSalePh In FAInterfaceTaxPhList
                With _FAInterfaceTaxPh
                    ' Counts existing rows for the key triple to decide between update and insert,
                    ' so a key seen for the first time is inserted once and later saves update it.
                    sSql = " Select Count(*) From SalesTaxMark Where tx_code=? and MH_CODE= ? And st_code=? "
                    myCommand.CommandText = sSql
                    myCommand.Parameters.Clear()
                    ' OleDb binds each ? marker by position, not by parameter name, so these three
                    ' must stay in tx_code, MH_CODE, st_code order to match the query text.
                    myCommand.Parameters.Add("@tx_code", OleDbType.VarWChar).Value = GetMappingTextValue(.tx_code)
                    myCommand.Parameters.Add("@mh_code", OleDbType.VarWChar).Value = GetMappingTextValue(.mh_code)
                    myCommand.Parameters.Add("@st_code", OleDbType.VarWChar).Value = GetMappingTextValue(.st_code)
                    ' ExecuteScalar returns an Object that is converted to Integer here; a count
                    ' of 1 for an existing key takes the update branch, and a count of 0 takes the
                    ' insert branch.
                    iCount = myCommand.ExecuteScalar

                    ' Any count above zero updates every row that matches the key; the three key
                    ' columns themselves are never changed by the update.
                    If iCount > 0 Then
                        sSql = " Update SalesTaxMark SET Nacc_Codesalescgst=?, "
                        sSql = sSql & " NACC_CODESALESSGST =? ,"
                        sSql = sSql & " Nacc_Codesalescess=?, "
                        sSql = sSql & " Nacc_Codesales=?, "
                        sSql = sSql & " Nacc_Codesalesdis=?,"
                        sSql = sSql & " Nacc_Codesalesret=?,"
                        sSql = sSql & " NACC_CODESALESRETCESS=?,"
                        sSql = sSql & " Nacc_Codesalesretdis=?,"
                        sSql = sSql & " Nacc_Codesalesretcgst=?,"
                        sSql = sSql & " NACC_CODESALESRETSGST=?,"
                        sSql = sSql & " usercode=? "
                        ' The WHERE order is St_Code, MH_CODE, tx_code, and the last three
                        ' parameters below follow that same order because of positional binding.
                        sSql = sSql & " WHERE St_Code=? AND MH_CODE=? and tx_code=? "
                        myCommand.CommandText = sSql
                        myCommand.Parameters.Clear()
                        ' The account fields here go through GetMappingTextValue, so a blank
                        ' account is stored as an empty string rather than NULL, which differs
                        ' from the other save methods in this class.
                        myCommand.Parameters.Add("@Nacc_Codesalescgst", OleDbType.VarWChar).Value = GetMappingTextValue(CStr(.Nacc_Codesalescgst))
                        myCommand.Parameters.Add("@NACC_CODESALESSGST", OleDbType.VarWChar).Value = GetMappingTextValue(CStr(.NACC_CODESALESSGST))
                        myCommand.Parameters.Add("@Nacc_Codesalescess", OleDbType.VarWChar).Value = GetMappingTextValue(CStr(.Nacc_Codesalescess))
                        myCommand.Parameters.Add("@Nacc_Codesales", OleDbType.VarWChar).Value = GetMappingTextValue(CStr(.Nacc_Codesales))
                        myCommand.Parameters.Add("@Nacc_Codesalesdis", OleDbType.VarWChar).Value = GetMappingTextValue(CStr(.Nacc_Codesalesdis))
                        myCommand.Parameters.Add("@Nacc_Codesalesret", OleDbType.VarWChar).Value = GetMappingTextValue(CStr(.Nacc_Codesalesret))
                        myCommand.Parameters.Add("@NACC_CODESALESRETCESS", OleDbType.VarWChar).Value = GetMappingTextValue(CStr(.NACC_CODESALESRETCESS))
                        myCommand.Parameters.Add("@Nacc_Codesalesretdis", OleDbType.VarWChar).Value = GetMappingTextValue(CStr(.Nacc_Codesalesretdis))
                        myCommand.Parameters.Add("@Nacc_Codesalesretcgst", OleDbType.VarWChar).Value = GetMappingTextValue(CStr(.Nacc_Codesalesretcgst))
                        myCommand.Parameters.Add("@NACC_CODESALESRETSGST", OleDbType.VarWChar).Value = GetMappingTextValue(CStr(.NACC_CODESALESRETSGST))
                        myCommand.Parameters.Add("@usercode", OleDbType.VarWChar).Value = GetMappingTextValue(.UserCode)
                        myCommand.Parameters.Add("@st_code", OleDbType.VarWChar).Value = GetMappingTextValue(.st_code)
                        myCommand.Parameters.Add("@mh_code", OleDbType.VarWChar).Value = GetMappingTextValue(.mh_code)
                        myCommand.Parameters.Add("@tx_code", OleDbType.VarWChar).Value = GetMappingTextValue(.tx_code)
                        myCommand.ExecuteNonQuery()
                    Else
                        ' Fourteen columns, with the key columns mixed among the account columns;
                        ' the parameter list below must keep this exact column order.
                        sSql = " INSERT INTO SalesTaxMark (St_Code,tx_code,Nacc_Codesalescgst,NACC_CODESALESSGST,MH_CODE,Nacc_Codesalescess, "
                        sSql = sSql & " Nacc_Codesales,Nacc_Codesalesdis,Nacc_Codesalesret,NACC_CODESALESRETCESS,Nacc_Codesalesretdis, "
                        sSql = sSql & " Nacc_Codesalesretcgst,NACC_CODESALESRETSGST,usercode ) "
                        sSql = sSql & " VALUES (?,?,?,?,"
                        sSql = sSql & " ?,?,?,?, "
                        sSql = sSql & " ?,?,?,?, "
                        sSql = sSql & " ?,?)"
                        myCommand.CommandText = sSql
                        myCommand.Parameters.Clear()
                        ' The parameters run St_Code, tx_code, the CGST and SGST accounts, then
                        ' MH_CODE, matching the column list position by position rather than the
                        ' update's order.
                        myCommand.Parameters.Add("@st_code", OleDbType.VarWChar).Value = GetMappingTextValue(.st_code)
                        myCommand.Parameters.Add("@tx_code", OleDbType.VarWChar).Value = GetMappingTextValue(.tx_code)
                        myCommand.Parameters.Add("@Nacc_Codesalescgst", OleDbType.VarWChar).Value = GetMappingTextValue(CStr(.Nacc_Codesalescgst))
                        myCommand.Parameters.Add("@NACC_CODESALESSGST", OleDbType.VarWChar).Value = GetMappingTextValue(CStr(.NACC_CODESALESSGST))
                        myCommand.Parameters.Add("@mh_code", OleDbType.VarWChar).Value = GetMappingTextValue(.mh_code)
                        myCommand.Parameters.Add("@Nacc_Codesalescess", OleDbType.VarWChar).Value = GetMappingTextValue(CStr(.Nacc_Codesalescess))
                        myCommand.Parameters.Add("@Nacc_Codesales", OleDbType.VarWChar).Value = GetMappingTextValue(CStr(.Nacc_Codesales))
                        myCommand.Parameters.Add("@Nacc_Codesalesdis", OleDbType.VarWChar).Value = GetMappingTextValue(CStr(.Nacc_Codesalesdis))
                        myCommand.Parameters.Add("@Nacc_Codesalesret", OleDbType.VarWChar).Value = GetMappingTextValue(CStr(.Nacc_Codesalesret))
                        myCommand.Parameters.Add("@NACC_CODESALESRETCESS", OleDbType.VarWChar).Value = GetMappingTextValue(CStr(.NACC_CODESALESRETCESS))
                        myCommand.Parameters.Add("@Nacc_Codesalesretdis", OleDbType.VarWChar).Value = GetMappingTextValue(CStr(.Nacc_Codesalesretdis))
                        myCommand.Parameters.Add("@Nacc_Codesalesretcgst", OleDbType.VarWChar).Value = GetMappingTextValue(CStr(.Nacc_Codesalesretcgst))
                        myCommand.Parameters.Add("@NACC_CODESALESRETSGST", OleDbType.VarWChar).Value = GetMappingTextValue(CStr(.NACC_CODESALESRETSGST))
                        myCommand.Parameters.Add("@usercode", OleDbType.VarWChar).Value = GetMappingTextValue(.user_code)
                        myCommand.ExecuteNonQuery()

                    End If
                End With
            Next

            ' Commit is reached only after every item has succeeded; an exception on any item
            ' jumps to the Catch block, so the transaction is never committed.
            myOleDbTransaction.Commit()
            mySqlConnection.Close()
            Return True
        Catch Ex As Exception
            ' The log entry is built from the declaring type name, the method name, the exception
            ' message and the raw URL of the current web request, and the exception object is
            ' passed along too.
            cSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & Ex.Message _
                                     & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl() & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, Ex)
            ' False tells the caller that nothing from this call was committed, because Commit is
            ' never reached on this path.
            Return False
        Finally
            ' The Finally block runs on both the success path and the failure path, disposing the
            ' command and then the connection.
            myCommand.Dispose()
            mySqlConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Upserts one CUSTOMERMARK row per item, keyed by CU_CODE from MainCode and MH_CODE from
    ''' HospitalCode; only AccountCode1 is written to the table, as NACC_CODE.
    ''' </summary>
    Public Function SaveCustomerMapping(ByVal _FaAccMapList As List(Of FAAccountMapDto)) As Boolean
        Dim cSettings As AppSettings = New AppSettings()
        Dim mySqlConnection As New OleDb.OleDbConnection   'SQL Connection Object
        Dim myOleDbTransaction As OleDb.OleDbTransaction   'SQL Transaction
        Dim myCommand As New OleDb.OleDbCommand
        Dim sSql As String = ""
        Dim DT As New DataTable
        Dim insertcount As Integer = 0
        Try
            mySqlConnection.ConnectionString = cSettings.GetConnectionString() 'Open Connection
            mySqlConnection.Open()
            myCommand.Connection = mySqlConnection
            myOleDbTransaction = mySqlConnection.BeginTransaction()
            myCommand.Transaction = myOleDbTransaction

            For Each _FAAccountMap As FAAccountMapDto In _FaAccMapList
                With _FAAccountMap
                    ' A blank code becomes the text "null", which GetMappingAccountValue later
                    ' sends as DBNull. In VB a Nothing string compares equal to "", so Nothing
                    ' also becomes "null"; for example, AccountCode1 = "" is stored as NULL in
                    ' NACC_CODE.
                    If .AccountCode1 = "" Then : .AccountCode1 = "null" : End If
                    If .AccountCode2 = "" Then : .AccountCode2 = "null" : End If
                    If .AccountCode3 = "" Then : .AccountCode3 = "null" : End If
                    If .AccountCode4 = "" Then : .AccountCode4 = "null" : End If
                    ' The update runs first, and its affected-row count decides whether an insert
                    ' is needed, so no separate existence query is made.
                    sSql = " UPDATE CUSTOMERMARK SET NACC_CODE=? WHERE CU_CODE=? AND MH_CODE=? "
                    myCommand.CommandText = sSql
                    myCommand.Parameters.Clear()
                    myCommand.Parameters.Add("@NACC_CODE", OleDbType.VarWChar).Value = GetMappingAccountValue(.AccountCode1)
                    myCommand.Parameters.Add("@CU_CODE", OleDbType.VarWChar).Value = GetMappingTextValue(.MainCode)
                    myCommand.Parameters.Add("@MH_CODE", OleDbType.VarWChar).Value = GetMappingTextValue(.HospitalCode)
                    insertcount = myCommand.ExecuteNonQuery()
                    ' Zero rows means no mapping exists for this customer and hospital yet. If two
                    ' rows matched, both were updated and no insert happens.
                    If insertcount = 0 Then
                        sSql = " INSERT INTO CUSTOMERMARK(CU_CODE, MH_CODE, NACC_CODE) "
                        sSql = sSql & "VALUES (?,?,?) "
                        myCommand.CommandText = sSql
                        myCommand.Parameters.Clear()
                        myCommand.Parameters.Add("@CU_CODE", OleDbType.VarWChar).Value = GetMappingTextValue(.MainCode)
                        myCommand.Parameters.Add("@MH_CODE", OleDbType.VarWChar).Value = GetMappingTextValue(.HospitalCode)
                        myCommand.Parameters.Add("@NACC_CODE", OleDbType.VarWChar).Value = GetMappingAccountValue(.AccountCode1)
                        insertcount = myCommand.ExecuteNonQuery()
                    End If
                End With
            Next
            myOleDbTransaction.Commit()
            mySqlConnection.Close()
            Return True
        Catch Ex As Exception
            ' Unlike SaveTaxPharmacy, this log entry holds only a fixed label and the exception
            ' message.
            cSettings.SaveTextToFile("FAInterfaceDAL SaveCustomerMapping:" & Ex.Message)
            Return False
        Finally
            myCommand.Dispose()
            mySqlConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Upserts one BANKMARK row per item, keyed by BKC_CODE from MainCode and MH_CODE from
    ''' HospitalCode, then also writes the same AccountCode1 into BANKMAST.
    ''' </summary>
    Public Function SaveBankMapping(ByVal _FaAccMapList As List(Of FAAccountMapDto)) As Boolean
        Dim cSettings As AppSettings = New AppSettings()
        Dim mySqlConnection As New OleDb.OleDbConnection   'SQL Connection Object
        Dim myOleDbTransaction As OleDb.OleDbTransaction   'SQL Transaction
        Dim myCommand As New OleDb.OleDbCommand
        Dim sSql As String = ""
        Dim DT As New DataTable
        Dim insertcount As Integer = 0
        Try
            mySqlConnection.ConnectionString = cSettings.GetConnectionString() 'Open Connection
            mySqlConnection.Open()
            myCommand.Connection = mySqlConnection
            myOleDbTransaction = mySqlConnection.BeginTransaction()
            myCommand.Transaction = myOleDbTransaction

            For Each _FAAccountMap As FAAccountMapDto In _FaAccMapList
                With _FAAccountMap
                    If .AccountCode1 = "" Then : .AccountCode1 = "null" : End If
                    If .AccountCode2 = "" Then : .AccountCode2 = "null" : End If
                    If .AccountCode3 = "" Then : .AccountCode3 = "null" : End If
                    If .AccountCode4 = "" Then : .AccountCode4 = "null" : End If
                    ' Only AccountCode1 is written to BKN_NACCCODE; the other three codes are
                    ' normalised but not sent to the database.
                    sSql = " UPDATE BANKMARK SET BKN_NACCCODE=? WHERE BKC_CODE=? AND MH_CODE=? "
                    myCommand.CommandText = sSql
                    myCommand.Parameters.Clear()
                    myCommand.Parameters.Add("@BKN_NACCCODE", OleDbType.VarWChar).Value = GetMappingAccountValue(.AccountCode1)
                    myCommand.Parameters.Add("@BKC_CODE", OleDbType.VarWChar).Value = GetMappingTextValue(.MainCode)
                    myCommand.Parameters.Add("@MH_CODE", OleDbType.VarWChar).Value = GetMappingTextValue(.HospitalCode)
                    insertcount = myCommand.ExecuteNonQuery()
                    ' The BANKMARK insert depends only on this update's count; the BANKMAST update
                    ' below runs either way.
                    If insertcount = 0 Then
                        sSql = " INSERT INTO BANKMARK(BKC_CODE, MH_CODE, BKN_NACCCODE) "
                        sSql = sSql & "VALUES (?,?,?) "
                        myCommand.CommandText = sSql
                        myCommand.Parameters.Clear()
                        myCommand.Parameters.Add("@BKC_CODE", OleDbType.VarWChar).Value = GetMappingTextValue(.MainCode)
                        myCommand.Parameters.Add("@MH_CODE", OleDbType.VarWChar).Value = GetMappingTextValue(.HospitalCode)
                        myCommand.Parameters.Add("@BKN_NACCCODE", OleDbType.VarWChar).Value = GetMappingAccountValue(.AccountCode1)
                        insertcount = myCommand.ExecuteNonQuery()
                    End If


                    ' BANKMAST is keyed by BKC_CODE alone, with no hospital, so every item updates
                    ' it. If the list holds bank B1 for two hospitals, the BANKMAST row ends with
                    ' the later item's account. If no BANKMAST row matches, nothing is inserted
                    ' there.
                    sSql = " UPDATE BANKMAST SET BKN_NACCCODE=? WHERE BKC_CODE=? "
                    myCommand.CommandText = sSql
                    myCommand.Parameters.Clear()
                    myCommand.Parameters.Add("@BKN_NACCCODE", OleDbType.VarWChar).Value = GetMappingAccountValue(.AccountCode1)
                    myCommand.Parameters.Add("@BKC_CODE", OleDbType.VarWChar).Value = GetMappingTextValue(.MainCode)
                    insertcount = myCommand.ExecuteNonQuery()



                End With
            Next
            myOleDbTransaction.Commit()
            mySqlConnection.Close()
            Return True
        Catch Ex As Exception
            cSettings.SaveTextToFile("FAInterfaceDAL SaveBankMapping:" & Ex.Message)
            Return False
        Finally
            myCommand.Dispose()
            mySqlConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Saves inpatient and surgery charge mappings for a PC_CODE and hospital into IPMARK and
    ''' OPSURGERYMARK. Updates run first on both tables; each table gets an insert only when
    ''' its own update changed nothing.
    ''' </summary>
    Public Function SaveIPMapping(ByVal _FaAccMapList As List(Of FAAccountMapDto)) As Boolean
        Dim cSettings As AppSettings = New AppSettings()
        Dim mySqlConnection As New OleDb.OleDbConnection   'SQL Connection Object
        Dim myOleDbTransaction As OleDb.OleDbTransaction   'SQL Transaction
        Dim myCommand As New OleDb.OleDbCommand
        Dim sSql As String = ""
        Dim DT, OpDT As New DataTable
        Dim ipcount As Integer = 0
        Dim insertcount As Integer = 0
        Try
            mySqlConnection.ConnectionString = cSettings.GetConnectionString() 'Open Connection
            mySqlConnection.Open()
            myCommand.Connection = mySqlConnection
            myOleDbTransaction = mySqlConnection.BeginTransaction()
            myCommand.Transaction = myOleDbTransaction

            For Each _FAAccountMap As FAAccountMapDto In _FaAccMapList
                With _FAAccountMap
                    If .AccountCode1 = "" Then : .AccountCode1 = "null" : End If
                    If .AccountCode2 = "" Then : .AccountCode2 = "null" : End If
                    If .AccountCode3 = "" Then : .AccountCode3 = "null" : End If
                    If .AccountCode4 = "" Then : .AccountCode4 = "null" : End If
                    ' IPMARK takes AccountCode1 and AccountCode2, and OPSURGERYMARK below takes
                    ' AccountCode3 and AccountCode4, both under the same PC_CODE and MH_CODE key.
                    sSql = " UPDATE IPMARK SET ACIP=?,ACIP_DIS=? WHERE PC_CODE=?  AND MH_CODE=? "
                    myCommand.CommandText = sSql
                    myCommand.Parameters.Clear()
                    myCommand.Parameters.Add("@ACIP", OleDbType.VarWChar).Value = GetMappingAccountValue(.AccountCode1)
                    myCommand.Parameters.Add("@ACIP_DIS", OleDbType.VarWChar).Value = GetMappingAccountValue(.AccountCode2)
                    myCommand.Parameters.Add("@PC_CODE", OleDbType.VarWChar).Value = GetMappingTextValue(.MainCode)
                    myCommand.Parameters.Add("@MH_CODE", OleDbType.VarWChar).Value = GetMappingTextValue(.HospitalCode)
                    ' The IPMARK count is kept in its own variable because insertcount is reused
                    ' for the OPSURGERYMARK update that follows.
                    ipcount = myCommand.ExecuteNonQuery()

                    ' This update runs even when the IPMARK update matched nothing, and its
                    ' row count is kept apart from the IPMARK count.
                    sSql = " UPDATE OPSURGERYMARK SET NACC_CODE=?,DIS_NACC_CODE=? WHERE PC_CODE=?  AND  MH_CODE=? "
                    myCommand.CommandText = sSql
                    myCommand.Parameters.Clear()
                    myCommand.Parameters.Add("@NACC_CODE", OleDbType.VarWChar).Value = GetMappingAccountValue(.AccountCode3)
                    myCommand.Parameters.Add("@DIS_NACC_CODE", OleDbType.VarWChar).Value = GetMappingAccountValue(.AccountCode4)
                    myCommand.Parameters.Add("@PC_CODE", OleDbType.VarWChar).Value = GetMappingTextValue(.MainCode)
                    myCommand.Parameters.Add("@MH_CODE", OleDbType.VarWChar).Value = GetMappingTextValue(.HospitalCode)
                    insertcount = myCommand.ExecuteNonQuery()


                    ' ipcount holds the IPMARK update count and insertcount the OPSURGERYMARK
                    ' update count. Each table gets an insert only when its own update had no
                    ' matching row.
                    If ipcount = 0 Then
                        sSql = " INSERT INTO IPMARK(PC_CODE, MH_CODE, ACIP, ACIP_DIS) "
                        sSql = sSql & "VALUES (?,?,?,?) "
                        myCommand.CommandText = sSql
                        myCommand.Parameters.Clear()
                        myCommand.Parameters.Add("@PC_CODE", OleDbType.VarWChar).Value = GetMappingTextValue(.MainCode)
                        myCommand.Parameters.Add("@MH_CODE", OleDbType.VarWChar).Value = GetMappingTextValue(.HospitalCode)
                        myCommand.Parameters.Add("@ACIP", OleDbType.VarWChar).Value = GetMappingAccountValue(.AccountCode1)
                        myCommand.Parameters.Add("@ACIP_DIS", OleDbType.VarWChar).Value = GetMappingAccountValue(.AccountCode2)
                        ipcount = myCommand.ExecuteNonQuery()
                    End If
                    ' For example, if IPMARK already has the row but OPSURGERYMARK does not,
                    ' ipcount is 1 and insertcount is 0, so only the OPSURGERYMARK insert runs.
                    If insertcount = 0 Then
                        ' Adds the OPSURGERYMARK row under the same PC_CODE and MH_CODE.
                        sSql = " INSERT INTO OPSURGERYMARK(PC_CODE, MH_CODE, NACC_CODE, DIS_NACC_CODE) "
                        sSql = sSql & "VALUES (?,?,?,?) "
                        myCommand.CommandText = sSql
                        myCommand.Parameters.Clear()
                        myCommand.Parameters.Add("@PC_CODE", OleDbType.VarWChar).Value = GetMappingTextValue(.MainCode)
                        myCommand.Parameters.Add("@MH_CODE", OleDbType.VarWChar).Value = GetMappingTextValue(.HospitalCode)
                        myCommand.Parameters.Add("@NACC_CODE", OleDbType.VarWChar).Value = GetMappingAccountValue(.AccountCode3)
                        myCommand.Parameters.Add("@DIS_NACC_CODE", OleDbType.VarWChar).Value = GetMappingAccountValue(.AccountCode4)
                        insertcount = myCommand.ExecuteNonQuery()
                    End If

                End With
            Next
            ' Both tables for every item are committed together here, so a failure on any table
            ' for any item leaves nothing committed.
            myOleDbTransaction.Commit()
            mySqlConnection.Close()
            Return True
        Catch Ex As Exception
            cSettings.SaveTextToFile("FAInterfaceDAL SaveIPMapping:" & Ex.Message)
            Return False
        Finally
            myCommand.Dispose()
            mySqlConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Upserts one LABMARK row per item, keyed by PC_CODE from MainCode, OU_CODE from SubCode and
    ''' MH_CODE from HospitalCode. It stores four accounts: AccountCode1 and 2 as the OP charge and
    ''' its discount, and AccountCode3 and 4 as the IP charge and its discount.
    ''' </summary>
    Public Function SaveLabMapping(ByVal _FaAccMapList As List(Of FAAccountMapDto)) As Boolean
        Dim cSettings As AppSettings = New AppSettings()
        Dim mySqlConnection As New OleDb.OleDbConnection   'SQL Connection Object
        Dim myOleDbTransaction As OleDb.OleDbTransaction   'SQL Transaction
        Dim myCommand As New OleDb.OleDbCommand
        Dim sSql As String = ""
        Dim DT As New DataTable
        Dim insertcount As Integer = 0
        Try
            mySqlConnection.ConnectionString = cSettings.GetConnectionString() 'Open Connection
            mySqlConnection.Open()
            myCommand.Connection = mySqlConnection
            myOleDbTransaction = mySqlConnection.BeginTransaction()
            myCommand.Transaction = myOleDbTransaction

            For Each _FAAccountMap As FAAccountMapDto In _FaAccMapList
                With _FAAccountMap
                    If .AccountCode1 = "" Then : .AccountCode1 = "null" : End If
                    If .AccountCode2 = "" Then : .AccountCode2 = "null" : End If
                    If .AccountCode3 = "" Then : .AccountCode3 = "null" : End If
                    If .AccountCode4 = "" Then : .AccountCode4 = "null" : End If
                    ' Unlike the other mapping methods, the key here has three parts, so the same
                    ' PC_CODE and hospital can hold separate rows for each OU_CODE.
                    sSql = " UPDATE LABMARK SET ACOP=?,ACOP_DIS=?,ACIP=?,ACIP_DIS=? WHERE PC_CODE=? AND OU_CODE=? AND MH_CODE=? "
                    myCommand.CommandText = sSql
                    myCommand.Parameters.Clear()
                    myCommand.Parameters.Add("@ACOP", OleDbType.VarWChar).Value = GetMappingAccountValue(.AccountCode1)
                    myCommand.Parameters.Add("@ACOP_DIS", OleDbType.VarWChar).Value = GetMappingAccountValue(.AccountCode2)
                    myCommand.Parameters.Add("@ACIP", OleDbType.VarWChar).Value = GetMappingAccountValue(.AccountCode3)
                    myCommand.Parameters.Add("@ACIP_DIS", OleDbType.VarWChar).Value = GetMappingAccountValue(.AccountCode4)
                    myCommand.Parameters.Add("@PC_CODE", OleDbType.VarWChar).Value = GetMappingTextValue(.MainCode)
                    myCommand.Parameters.Add("@OU_CODE", OleDbType.VarWChar).Value = GetMappingTextValue(.SubCode)
                    myCommand.Parameters.Add("@MH_CODE", OleDbType.VarWChar).Value = GetMappingTextValue(.HospitalCode)
                    insertcount = myCommand.ExecuteNonQuery()
                    If insertcount = 0 Then
                        ' The insert lists the key columns first and then the accounts, which
                        ' differs from the update's parameter order, so the parameters below
                        ' follow this column list.
                        sSql = " INSERT INTO LABMARK(PC_CODE, OU_CODE,MH_CODE,ACOP,  ACOP_DIS, ACIP,ACIP_DIS) "
                        sSql = sSql & "VALUES (?,?,?,?,?,?,?) "
                        myCommand.CommandText = sSql
                        myCommand.Parameters.Clear()
                        myCommand.Parameters.Add("@PC_CODE", OleDbType.VarWChar).Value = GetMappingTextValue(.MainCode)
                        myCommand.Parameters.Add("@OU_CODE", OleDbType.VarWChar).Value = GetMappingTextValue(.SubCode)
                        myCommand.Parameters.Add("@MH_CODE", OleDbType.VarWChar).Value = GetMappingTextValue(.HospitalCode)
                        myCommand.Parameters.Add("@ACOP", OleDbType.VarWChar).Value = GetMappingAccountValue(.AccountCode1)
                        myCommand.Parameters.Add("@ACOP_DIS", OleDbType.VarWChar).Value = GetMappingAccountValue(.AccountCode2)
                        myCommand.Parameters.Add("@ACIP", OleDbType.VarWChar).Value = GetMappingAccountValue(.AccountCode3)
                        myCommand.Parameters.Add("@ACIP_DIS", OleDbType.VarWChar).Value = GetMappingAccountValue(.AccountCode4)
                        insertcount = myCommand.ExecuteNonQuery()
                    End If
                End With
            Next
            myOleDbTransaction.Commit()
            mySqlConnection.Close()
            Return True
        Catch Ex As Exception
            cSettings.SaveTextToFile("FAInterfaceDAL SaveLabMapping:" & Ex.Message)
            Return False
        Finally
            myCommand.Dispose()
            mySqlConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Upserts one SUPPLIERMARK row per item, keyed by SU_CODE from MainCode and MH_CODE from
    ''' HospitalCode, and stores only AccountCode1 as NACC_CODE.
    ''' </summary>
    Public Function SaveSupplierMapping(ByVal _FaAccMapList As List(Of FAAccountMapDto)) As Boolean
        Dim cSettings As AppSettings = New AppSettings()
        Dim mySqlConnection As New OleDb.OleDbConnection   'SQL Connection Object
        Dim myOleDbTransaction As OleDb.OleDbTransaction   'SQL Transaction
        Dim myCommand As New OleDb.OleDbCommand
        Dim sSql As String = ""
        Dim DT As New DataTable
        Dim insertcount As Integer = 0
        Try
            mySqlConnection.ConnectionString = cSettings.GetConnectionString() 'Open Connection
            mySqlConnection.Open()
            myCommand.Connection = mySqlConnection
            myOleDbTransaction = mySqlConnection.BeginTransaction()
            myCommand.Transaction = myOleDbTransaction

            For Each _FAAccountMap As FAAccountMapDto In _FaAccMapList
                With _FAAccountMap
                    If .AccountCode1 = "" Then : .AccountCode1 = "null" : End If
                    If .AccountCode2 = "" Then : .AccountCode2 = "null" : End If
                    If .AccountCode3 = "" Then : .AccountCode3 = "null" : End If
                    If .AccountCode4 = "" Then : .AccountCode4 = "null" : End If
                    sSql = "UPDATE SUPPLIERMARK "
                    sSql = sSql & "SET NACC_CODE = ? "
                    sSql = sSql & "WHERE SU_CODE = ? "
                    sSql = sSql & "AND MH_CODE   = ?"
                    myCommand.CommandText = sSql
                    myCommand.Parameters.Clear()
                    myCommand.Parameters.Add("@NACC_CODE", OleDbType.VarWChar).Value = GetMappingAccountValue(.AccountCode1)
                    myCommand.Parameters.Add("@SU_CODE", OleDbType.VarWChar).Value = GetMappingTextValue(.MainCode)
                    myCommand.Parameters.Add("@MH_CODE", OleDbType.VarWChar).Value = GetMappingTextValue(.HospitalCode)
                    insertcount = myCommand.ExecuteNonQuery()
                    If insertcount = 0 Then
                        ' The column order is MH_CODE, NACC_CODE, SU_CODE, and the positional
                        ' parameters below must follow it, not the update's order.
                        sSql = " INSERT INTO SUPPLIERMARK(MH_CODE, NACC_CODE, SU_CODE ) "
                        sSql = sSql & "VALUES (?, ?, ?) "
                        myCommand.CommandText = sSql
                        myCommand.Parameters.Clear()
                        myCommand.Parameters.Add("@MH_CODE", OleDbType.VarWChar).Value = GetMappingTextValue(.HospitalCode)
                        myCommand.Parameters.Add("@NACC_CODE", OleDbType.VarWChar).Value = GetMappingAccountValue(.AccountCode1)
                        myCommand.Parameters.Add("@SU_CODE", OleDbType.VarWChar).Value = GetMappingTextValue(.MainCode)
                        insertcount = myCommand.ExecuteNonQuery()
                    End If
                End With
            Next
            myOleDbTransaction.Commit()
            mySqlConnection.Close()
            Return True
        Catch Ex As Exception
            cSettings.SaveTextToFile("FAInterfaceDAL SaveSupplierMapping:" & Ex.Message)
            Return False
        Finally
            myCommand.Dispose()
            mySqlConnection.Dispose()
        End Try
    End Function

    'Text value for a parameter; Nothing is sent as an empty string
    Private Shared Function GetMappingTextValue(ByVal sValue As String) As Object
        ' Any non-Nothing string passes through unchanged, including "" and the text "null", so
        ' key columns set through this helper never receive a database NULL from it.
        If sValue Is Nothing Then Return ""
        Return sValue
    End Function

    'Account code for a parameter; "null" is sent as a database NULL
    Private Shared Function GetMappingAccountValue(ByVal sValue As String) As Object
        ' Any other string passes through unchanged. In the mapping methods "" never arrives here,
        ' because blanks were already turned into "null"; for example, "A100" is sent as "A100",
        ' while "" becomes "null" and then DBNull.
        If sValue Is Nothing OrElse sValue = "null" Then Return DBNull.Value
        Return sValue
    End Function

End Class
