' Reads lookup lists for finance-interface screens from a database in Oracle's SQL dialect
' (DECODE, NVL, ROWNUM, (+) joins) through OleDb, and seeds one marking table. Every method opens
' its own connection from AppSettings.GetConnectionString, binds positional ? parameters, and
' loads a reader into a DataTable. The command and connection are disposed in Finally. All but
' GetMarkingScreen scope their rows by the hoCode value in the current web session, which they
' read themselves. Apart from that session value and the connection string, the methods share no
' state and may be called in any order. A failure is logged through AppSettings.SaveTextToFile and
' reported as Nothing, or as False from GetTaxOrStore, instead of being thrown.
#Region "Imports"
Imports System
Imports System.Linq
Imports Cylaza.Sysatro.CAS.Core
Imports System.Web
Imports System.Web.HttpContext
Imports System.Reflection

#End Region

Partial Public Class FAInterfaceDAL
#Region "Methods"


    ''' <summary>
    ''' Inserts into SalesTaxMark each (ST_CODE, TX_CODE) pair not yet marked for the session's
    ''' hoCode, stamping each new row with that code, and returns True, or False after logging an
    ''' error. tax and pstparam are listed with no join condition, so the candidates are their cross
    ''' product. For example, 3 stores and 4 tax codes give 12 pairs; if 5 are already marked for
    ''' this code, 7 rows are inserted. A second run over unchanged data inserts nothing.
    ''' </summary>
    Public Function GetTaxOrStore()
        Dim objAppSettings As New AppSettings

        Dim objTrans As OleDb.OleDbTransaction
        Dim objOleDbCommand As OleDb.OleDbCommand
        Dim objOleDBConnection As New OleDb.OleDbConnection
        objOleDbCommand = New OleDb.OleDbCommand

        Dim strQuery As String = ""

        Dim objDatatble As New DataTable

        Dim rowCount As Integer = 0

        Try
            objOleDBConnection.ConnectionString = objAppSettings.GetConnectionString
            objOleDBConnection.Open()
            objOleDbCommand.Connection = objOleDBConnection
            ' The insert runs inside an explicit transaction. Commit is reached only after
            ' ExecuteNonQuery succeeds, so any exception jumps to Catch with the transaction
            ' uncommitted.
            objTrans = objOleDBConnection.BeginTransaction
            objOleDbCommand.Transaction = objTrans

            strQuery = " insert into SalesTaxMark(ST_CODE,TX_CODE,mh_code)"

            ' OleDb binds ? markers by position and ignores the names passed to AddWithValue.
            ' Parameters must therefore be added in the order their markers occur in the finished
            ' text: first the mh_code value in this select list, then the one in the NOT IN
            ' subquery.
            strQuery += " select st_code,TX_CODE,? from tax,pstparam "
            ' Convert.ToString turns a missing hoCode session entry (Nothing) into an empty
            ' string, so the bound value is always a String. The same holds wherever this
            ' expression recurs below.
            objOleDbCommand.Parameters.AddWithValue("mh_code1", Convert.ToString(HttpContext.Current.Session("hoCode")))

            strQuery += " Where (St_Code,Tx_Code) Not In (Select St_Code,Tx_Code From Salestaxmark where mh_code = ?) "
            objOleDbCommand.Parameters.AddWithValue("mh_code2", Convert.ToString(HttpContext.Current.Session("hoCode")))

            strQuery += " Order By St_Code,Tx_Code "

            objOleDbCommand.CommandText = strQuery
            objOleDbCommand.ExecuteNonQuery()

            objTrans.Commit()
            objOleDBConnection.Close()

            Return True
        Catch objException As Exception
            ' Only the method label and the exception message are logged; the caller learns of the
            ' failure solely through the False result.
            objAppSettings.SaveTextToFile("FAInterfaceDAL GetTaxOrStore:" & objException.Message)
            Return False
        Finally
            ' Finally runs on both the success and failure paths, so the command and connection
            ' are released even when the insert or the commit throws.
            objOleDbCommand.Dispose()
            objOleDBConnection.Dispose()
        End Try


    End Function
    ''' <summary>
    ''' Returns POSTINGTYPE, MODULES_CODE, NACC_CODE and mh_code of the Transactiontype rows with
    ''' posting type 'C' for the session's hoCode. If no rows match, the result is an empty
    ''' DataTable, not Nothing. Nothing means an exception was logged, including the case where no
    ''' HttpContext is available.
    ''' </summary>
    Public Function GetDrowAccounts()
        Dim objAppSettings As New AppSettings
        Dim objOleDbCommand As OleDb.OleDbCommand
        Dim objOleDBConnection As New OleDb.OleDbConnection
        objOleDbCommand = New OleDb.OleDbCommand()
        Dim strQuery As String = ""
        Dim objOleDbDataTable As New DataTable
        Try
            objOleDBConnection.ConnectionString = objAppSettings.GetConnectionString()
            objOleDBConnection.Open()
            objOleDbCommand.Connection = objOleDBConnection
            strQuery = " select POSTINGTYPE, MODULES_CODE, NACC_CODE ,mh_code "
            strQuery += "  From Transactiontype Where Postingtype In ('C')"
            strQuery = strQuery & "  and mh_code =? "
            objOleDbCommand.Parameters.AddWithValue("mh_code", Convert.ToString(HttpContext.Current.Session("hoCode")))

            objOleDbCommand.CommandText = strQuery

            ' DataTable.Load reads the reader to the end. The Using block closes the reader before
            ' the connection is closed below.
            Using objOleDbDataReader As OleDb.OleDbDataReader = objOleDbCommand.ExecuteReader()

                objOleDbDataTable.Load(objOleDbDataReader)
            End Using
            objOleDBConnection.Close()
            Return objOleDbDataTable
        Catch objException As Exception
            ' The log line records the method name from reflection, the message and the exception
            ' source; the caller receives only Nothing.
            objAppSettings.SaveTextToFile("FAInterfaceDAL ; Method Name : " + MethodBase.GetCurrentMethod().Name + ", Exception Name: " + objException.Message() + " Exception Source : " + objException.Source)
            Return Nothing
        Finally
            objOleDbCommand.Dispose()
            objOleDBConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Builds one list of posting types with module code, account code, mh_code and a payment-type
    ''' label, from two branches. The first branch takes posting types of 4 or more characters whose
    ''' code matches a Bankpaymenttypes Bp_Code, labelled by Bpc_Paytypes. The second takes the
    ''' single-letter types R, Q and D, labelled Card, Cheque and DD.
    ''' </summary>
    Public Function GetBankAccounts()
        Dim objAppSettings As New AppSettings
        Dim objOleDbCommand As OleDb.OleDbCommand
        Dim objOleDBConnection As New OleDb.OleDbConnection
        objOleDbCommand = New OleDb.OleDbCommand()
        Dim strQuery As String = ""
        Dim objOleDbDataTable As New DataTable
        Try
            objOleDBConnection.ConnectionString = objAppSettings.GetConnectionString()
            objOleDBConnection.Open()
            objOleDbCommand.Connection = objOleDBConnection
            strQuery = " Select Postingtype, Modules_Code, Nacc_Code ,Mh_Code,Bpc_Paytypes From Bankpaymenttypes,Transactiontype "
            strQuery = strQuery & "  Where  Bp_Code= Postingtype And Length(Postingtype) >= 4 and mh_code =?"
            objOleDbCommand.Parameters.AddWithValue("mh_code1", Convert.ToString(HttpContext.Current.Session("hoCode")))
            ' UNION ALL keeps duplicate rows and sorts nothing. Result column names come from the
            ' first branch, so the second branch must list its columns in the same positions.
            strQuery = strQuery & "  Union All "
            ' TRIM before DECODE lets a code stored with trailing blanks, such as 'Q ', still map
            ' to 'Cheque'. The WHERE clause keeps only R, Q and D, so the DECODE is never handed
            ' another code.
            strQuery = strQuery & " Select Postingtype, Modules_Code, Nacc_Code ,Mh_Code,Decode(trim(Postingtype),'R','Card','Q','Cheque','D','DD') Bpc_Paytypes "
            strQuery = strQuery & " From Transactiontype Where (Postingtype In('R','Q','D')) and mh_code =? "
            ' This second value binds to the ? of the R/Q/D branch, because that marker comes
            ' after the first branch's marker in the text.
            objOleDbCommand.Parameters.AddWithValue("mh_code2", Convert.ToString(HttpContext.Current.Session("hoCode")))

            objOleDbCommand.CommandText = strQuery

            Using objOleDbDataReader As OleDb.OleDbDataReader = objOleDbCommand.ExecuteReader()
                objOleDbDataTable.Load(objOleDbDataReader)
            End Using
            objOleDBConnection.Close()
            Return objOleDbDataTable
        Catch objException As Exception
            objAppSettings.SaveTextToFile("FAInterfaceDAL ; Method Name : " + MethodBase.GetCurrentMethod().Name + ", Exception Name: " + objException.Message() + " Exception Source : " + objException.Source)
            Return Nothing
        Finally
            objOleDbCommand.Dispose()
            objOleDBConnection.Dispose()
        End Try


    End Function
    ''' <summary>
    ''' Returns distinct pairs of posting type and payment-type label from the same two sources as
    ''' GetBankAccounts, without the account columns. Here the decoded R/Q/D branch is written
    ''' first, so the first ? belongs to it. DISTINCT applies within each branch only: a pair
    ''' produced by both branches appears twice in the UNION ALL result.
    ''' </summary>
    Public Function GetBankPaymentType()
        Dim objAppSettings As New AppSettings
        Dim objOleDbCommand As OleDb.OleDbCommand
        Dim objOleDBConnection As New OleDb.OleDbConnection
        objOleDbCommand = New OleDb.OleDbCommand()
        Dim strQuery As String = ""
        Dim objOleDbDataTable As New DataTable
        Try
            objOleDBConnection.ConnectionString = objAppSettings.GetConnectionString()
            objOleDBConnection.Open()
            objOleDbCommand.Connection = objOleDBConnection
            ' The alias Bpc_Paytypes on the DECODE names the result column, so both branches line
            ' up under that column name.
            strQuery = " Select Distinct Postingtype,Decode(TRIM(Postingtype),'R','Card','Q','Cheque','D','DD')Bpc_Paytypes  From Transactiontype "
            strQuery = strQuery & "  Where (Postingtype In('R','Q','D')) and mh_code =?"
            objOleDbCommand.Parameters.AddWithValue("mh_code1", Convert.ToString(HttpContext.Current.Session("hoCode")))
            strQuery = strQuery & "  Union All "
            strQuery = strQuery & " Select Distinct Postingtype,Bpc_Paytypes From Bankpaymenttypes,Transactiontype "
            strQuery = strQuery & " Where  Bp_Code= Postingtype And Length(Postingtype) >= 4 and mh_code =? "
            objOleDbCommand.Parameters.AddWithValue("mh_code2", Convert.ToString(HttpContext.Current.Session("hoCode")))

            objOleDbCommand.CommandText = strQuery

            Using objOleDbDataReader As OleDb.OleDbDataReader = objOleDbCommand.ExecuteReader()
                objOleDbDataTable.Load(objOleDbDataReader)
            End Using
            objOleDBConnection.Close()
            Return objOleDbDataTable
        Catch objException As Exception
            objAppSettings.SaveTextToFile("FAInterfaceDAL ; Method Name : " + MethodBase.GetCurrentMethod().Name + ", Exception Name: " + objException.Message() + " Exception Source : " + objException.Source)
            Return Nothing
        Finally
            objOleDbCommand.Dispose()
            objOleDBConnection.Dispose()
        End Try


    End Function
    Public Function GetCreditPaymentType()
        Dim objAppSettings As New AppSettings
        Dim objOleDbCommand As OleDb.OleDbCommand
        Dim objOleDBConnection As New OleDb.OleDbConnection
        objOleDbCommand = New OleDb.OleDbCommand()
        Dim strQuery As String = ""
        Dim objOleDbDataTable As New DataTable
        Try
            objOleDBConnection.ConnectionString = objAppSettings.GetConnectionString()
            objOleDBConnection.Open()
            objOleDbCommand.Connection = objOleDBConnection
            strQuery = " select Distinct POSTINGTYPE,decode(TRIM(POSTINGTYPE),'I','Ip Credit','O','Op Credit','M','Compliment','L','Controll ACC') Bpc_Paytypes"

            strQuery = strQuery & "  From Transactiontype Where Postingtype In('I','O','M','L') and mh_code =?"
            objOleDbCommand.Parameters.AddWithValue("mh_code", Convert.ToString(HttpContext.Current.Session("hoCode")))

            objOleDbCommand.CommandText = strQuery

            Using objOleDbDataReader As OleDb.OleDbDataReader = objOleDbCommand.ExecuteReader()
                objOleDbDataTable.Load(objOleDbDataReader)
            End Using
            objOleDBConnection.Close()
            Return objOleDbDataTable
        Catch objException As Exception
            objAppSettings.SaveTextToFile("FAInterfaceDAL ; Method Name : " + MethodBase.GetCurrentMethod().Name + ", Exception Name: " + objException.Message() + " Exception Source : " + objException.Source)
            Return Nothing
        Finally
            objOleDbCommand.Dispose()
            objOleDBConnection.Dispose()
        End Try


    End Function
    ''' <summary>
    ''' Uses the same I/O/M/L filter as GetCreditPaymentType but without DISTINCT. It returns every
    ''' matching row, with its label in POSTINGTYPE1 beside the module code, account code and
    ''' mh_code.
    ''' </summary>
    Public Function GetCreditAccounts()
        Dim objAppSettings As New AppSettings
        Dim objOleDbCommand As OleDb.OleDbCommand
        Dim objOleDBConnection As New OleDb.OleDbConnection
        objOleDbCommand = New OleDb.OleDbCommand()
        Dim strQuery As String = ""
        Dim objOleDbDataTable As New DataTable
        Try
            objOleDBConnection.ConnectionString = objAppSettings.GetConnectionString()
            objOleDBConnection.Open()
            objOleDbCommand.Connection = objOleDBConnection
            ' Nvl(NACC_CODE,0) reports an unassigned account code as 0, so consumers of the table
            ' get 0 instead of DBNull in that column.
            strQuery = " select POSTINGTYPE,decode(TRIM(POSTINGTYPE),'I','Ip Credit','O','Op Credit','M','Compliment','L','Controll ACC')POSTINGTYPE1, MODULES_CODE, Nvl(NACC_CODE,0) NACC_CODE ,mh_code  "

            strQuery = strQuery & "  From Transactiontype Where Postingtype In('I','O','M','L') and mh_code =?"
            objOleDbCommand.Parameters.AddWithValue("mh_code", Convert.ToString(HttpContext.Current.Session("hoCode")))

            objOleDbCommand.CommandText = strQuery

            Using objOleDbDataReader As OleDb.OleDbDataReader = objOleDbCommand.ExecuteReader()
                objOleDbDataTable.Load(objOleDbDataReader)
            End Using
            objOleDBConnection.Close()
            Return objOleDbDataTable
        Catch objException As Exception
            objAppSettings.SaveTextToFile("FAInterfaceDAL ; Method Name : " + MethodBase.GetCurrentMethod().Name + ", Exception Name: " + objException.Message() + " Exception Source : " + objException.Source)
            Return Nothing
        Finally
            objOleDbCommand.Dispose()
            objOleDBConnection.Dispose()
        End Try


    End Function
    ''' <summary>
    ''' Lists NACC_CODE and CACC_DESC of active accounts for the session's hoCode, sorted by
    ''' description. NACC_ACTIVE must equal 1, and a null counts as 0, so it is excluded. A
    ''' non-empty SearchVal narrows the list by case-insensitive substring.
    ''' </summary>
    Public Function GetAccountMaster(Optional ByVal SearchVal As String = "") As DataTable
        Dim objAppSettings As New AppSettings
        Dim objOleDbCommand As OleDb.OleDbCommand
        Dim objOleDBConnection As New OleDb.OleDbConnection
        objOleDbCommand = New OleDb.OleDbCommand()
        Dim strQuery As String = ""
        Dim objOleDbDataTable As New DataTable
        Try
            objOleDBConnection.ConnectionString = objAppSettings.GetConnectionString()
            objOleDBConnection.Open()
            objOleDbCommand.Connection = objOleDBConnection


            strQuery = " select NACC_CODE,(CACC_DESC)CACC_DESC from acc_accounts where nvl(NACC_ACTIVE,0)=1 "
            strQuery = strQuery & " and mh_code =?"
            objOleDbCommand.Parameters.AddWithValue("mh_code", Convert.ToString(HttpContext.Current.Session("hoCode")))
            ' The search parameter is added only inside this branch, so the number of ? markers
            ' and bound values stays equal with or without a search.
            If SearchVal <> "" Then
                ' A search returns the first 50 matching rows by description (the cap is taken
                ' after the sort below). With no search value there is no cap.
                strQuery = strQuery & "  and UPPER(CACC_DESC) like ?   "
                ' Both sides are upper-cased and the value is wrapped in %, so SearchVal "cash"
                ' becomes "%CASH%" and matches "Petty Cash". A % or _ inside SearchVal is also
                ' treated by LIKE as a wildcard.
                objOleDbCommand.Parameters.AddWithValue("search", "%" & SearchVal.ToUpper & "%")
            End If
            strQuery = strQuery & "  order by  CACC_DESC asc "
            ' The outer SELECT is required because Oracle assigns ROWNUM before ORDER BY within
            ' one query level. Filtering ROWNUM one level up keeps the first 50 sorted rows, not
            ' 50 unsorted ones.
            If SearchVal <> "" Then strQuery = "SELECT * FROM (" & strQuery & ") WHERE ROWNUM <= 50"

            objOleDbCommand.CommandText = strQuery

            Using objOleDbDataReader As OleDb.OleDbDataReader = objOleDbCommand.ExecuteReader()
                objOleDbDataTable.Load(objOleDbDataReader)
            End Using
            objOleDBConnection.Close()
            Return objOleDbDataTable
        Catch objException As Exception
            objAppSettings.SaveTextToFile("FAInterfaceDAL ; Method Name : " + MethodBase.GetCurrentMethod().Name + ", Exception Name: " + objException.Message() + " Exception Source : " + objException.Source)
            Return Nothing
        Finally
            objOleDbCommand.Dispose()
            objOleDBConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns active procedures (PDC_STATUS 'Y') linked through PRODESCRIPTION_MULTI to the
    ''' session's hoCode, limited to the one outlet code held in OPPARAM_MULTI for that same hoCode.
    ''' Each row carries the outlet description and is ordered by procedure description.
    ''' </summary>
    Public Function GetProcedures(Optional ByVal SearchVal As String = "") As DataTable
        Dim objAppSettings As New AppSettings
        Dim objOleDbCommand As OleDb.OleDbCommand
        Dim objOleDBConnection As New OleDb.OleDbConnection
        objOleDbCommand = New OleDb.OleDbCommand()
        Dim strQuery As String = ""
        Dim objOleDbDataTable As New DataTable
        Try
            objOleDBConnection.ConnectionString = objAppSettings.GetConnectionString()
            objOleDBConnection.Open()
            objOleDbCommand.Connection = objOleDBConnection
            strQuery = "select PRODESCRIPTION.PD_CODE, "
            strQuery += "  PRODESCRIPTION.PDC_DESC, "
            strQuery += "  PRODESCRIPTION_MULTI.OU_CODE, "
            strQuery += "  OUTLET.OUC_DESC "
            strQuery += "from PRODESCRIPTION, "
            strQuery += "  PRODESCRIPTION_MULTI, "
            strQuery += "  OUTLET "
            strQuery += "where PRODESCRIPTION.PD_CODE     =PRODESCRIPTION_MULTI.PD_CODE "
            strQuery += "and PRODESCRIPTION_MULTI.MH_CODE = ? "
            objOleDbCommand.Parameters.AddWithValue("mh_code1", Convert.ToString(HttpContext.Current.Session("hoCode")))
            strQuery += "and PRODESCRIPTION.PDC_STATUS    = 'Y' "
            strQuery += "and PRODESCRIPTION_MULTI.OU_CODE = "
            ' This is a scalar subquery. With no OPPARAM_MULTI row for the code, the comparison is
            ' null and no rows return. With more than one row, Oracle raises an error, which is
            ' logged, and the method returns Nothing.
            strQuery += "  (select OPC_OUCODE from OPPARAM_MULTI where MH_CODE =? "
            ' The second value binds to the subquery's ?, which follows the
            ' PRODESCRIPTION_MULTI.MH_CODE marker in the text.
            objOleDbCommand.Parameters.AddWithValue("mh_code2", Convert.ToString(HttpContext.Current.Session("hoCode")))
            strQuery += "  ) "
            ' The (+) makes OUTLET the optional side of an outer join. A procedure whose outlet
            ' code has no OUTLET row is still returned, with OUC_DESC null.
            strQuery += "and PRODESCRIPTION_MULTI.OU_CODE  = OUTLET.OU_CODE(+)"
            strQuery += "order by PDC_DESC"

            objOleDbCommand.CommandText = strQuery

            Using objOleDbDataReader As OleDb.OleDbDataReader = objOleDbCommand.ExecuteReader()
                objOleDbDataTable.Load(objOleDbDataReader)
            End Using
            objOleDBConnection.Close()
            Return objOleDbDataTable
        Catch objException As Exception
            objAppSettings.SaveTextToFile("FAInterfaceDAL ; Method Name : " + MethodBase.GetCurrentMethod().Name + ", Exception Name: " + objException.Message() + " Exception Source : " + objException.Source)
            Return Nothing
        Finally
            objOleDbCommand.Dispose()
            objOleDBConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns the OPC_OUCODE column of every OPPARAM_MULTI row for the session's hoCode. This is
    ''' the same value GetProcedures compares against to choose its outlet, so a caller can see
    ''' which outlet that list is filtered to.
    ''' </summary>
    Public Function GetOutlet(Optional ByVal SearchVal As String = "") As DataTable
        Dim objAppSettings As New AppSettings
        Dim objOleDbCommand As OleDb.OleDbCommand
        Dim objOleDBConnection As New OleDb.OleDbConnection
        objOleDbCommand = New OleDb.OleDbCommand()
        Dim strQuery As String = ""
        Dim objOleDbDataTable As New DataTable
        Try
            objOleDBConnection.ConnectionString = objAppSettings.GetConnectionString()
            objOleDBConnection.Open()
            objOleDbCommand.Connection = objOleDBConnection
            strQuery = "select  OPC_OUCODE from OPPARAM_MULTI where MH_CODE =? "
            objOleDbCommand.Parameters.AddWithValue("mh_code", Convert.ToString(HttpContext.Current.Session("hoCode")))
            objOleDbCommand.CommandText = strQuery

            Using objOleDbDataReader As OleDb.OleDbDataReader = objOleDbCommand.ExecuteReader()
                objOleDbDataTable.Load(objOleDbDataReader)
            End Using
            objOleDBConnection.Close()
            Return objOleDbDataTable
        Catch objException As Exception
            objAppSettings.SaveTextToFile("FAInterfaceDAL ; Method Name : " + MethodBase.GetCurrentMethod().Name + ", Exception Name: " + objException.Message() + " Exception Source : " + objException.Source)
            Return Nothing
        Finally
            objOleDbCommand.Dispose()
            objOleDBConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns code, description and outlet code of bill counters with BCC_STATUS 'Y' for the
    ''' session's hoCode, ordered by description. If none match, the result is an empty table.
    ''' </summary>
    Public Function GetBillCounterMaster(Optional ByVal SearchVal As String = "") As DataTable
        Dim objAppSettings As New AppSettings
        Dim objOleDbCommand As OleDb.OleDbCommand
        Dim objOleDBConnection As New OleDb.OleDbConnection
        objOleDbCommand = New OleDb.OleDbCommand()
        Dim strQuery As String = ""
        Dim objOleDbDataTable As New DataTable
        Try
            objOleDBConnection.ConnectionString = objAppSettings.GetConnectionString()
            objOleDBConnection.Open()
            objOleDbCommand.Connection = objOleDBConnection
            strQuery = "select BILLCOUNTER.BC_CODE , "
            strQuery += "  BILLCOUNTER.BCC_DESC, "
            strQuery += "  BILLCOUNTER.OU_CODE "
            strQuery += "from BILLCOUNTER "
            strQuery += "where BILLCOUNTER.BCC_STATUS = 'Y' "
            strQuery += "and BILLCOUNTER.MH_CODE      = ? "
            objOleDbCommand.Parameters.AddWithValue("mh_code", Convert.ToString(HttpContext.Current.Session("hoCode")))
            strQuery += "order by BILLCOUNTER.BCC_DESC"

            objOleDbCommand.CommandText = strQuery

            Using objOleDbDataReader As OleDb.OleDbDataReader = objOleDbCommand.ExecuteReader()
                objOleDbDataTable.Load(objOleDbDataReader)
            End Using
            objOleDBConnection.Close()
            Return objOleDbDataTable
        Catch objException As Exception
            objAppSettings.SaveTextToFile("FAInterfaceDAL ; Method Name : " + MethodBase.GetCurrentMethod().Name + ", Exception Name: " + objException.Message() + " Exception Source : " + objException.Source)
            Return Nothing
        Finally
            objOleDbCommand.Dispose()
            objOleDBConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns stores from Pstparam for the session's hoCode, with their description and the two
    ''' purchase-tax flag columns, ordered by description. Pstparam keys the code by Psc_Mhcode, not
    ''' mh_code. A non-empty stcode narrows the result to that single store.
    ''' </summary>
    Public Function StoreMaster(Optional ByVal stcode As String = "") As DataTable
        Dim objAppSettings As New AppSettings
        Dim objOleDbCommand As OleDb.OleDbCommand
        Dim objOleDBConnection As New OleDb.OleDbConnection
        objOleDbCommand = New OleDb.OleDbCommand()
        Dim strQuery As String = ""
        Dim objOleDbDataTable As New DataTable
        Try
            objOleDBConnection.ConnectionString = objAppSettings.GetConnectionString()
            objOleDBConnection.Open()
            objOleDbCommand.Connection = objOleDBConnection
            strQuery = "Select St_Code,Psc_Desc, "
            strQuery += "  Psc_Ptaxseperation,Psc_Purchasetaxbased "
            strQuery += "  From Pstparam Where Psc_Mhcode  = ?"
            objOleDbCommand.Parameters.AddWithValue("mh_code", Convert.ToString(HttpContext.Current.Session("hoCode")))
            ' With stcode "" there is one ? and one bound value. With stcode "S1", a second ? is
            ' appended after the first and its value is added second, so the positional binding
            ' stays aligned.
            If stcode <> "" Then
                strQuery = strQuery + " And st_code=?"
                objOleDbCommand.Parameters.AddWithValue("st_code", stcode)
            End If
            ' ORDER BY is appended after the optional store filter so that it remains the last
            ' clause of the statement.
            strQuery += " order by psc_desc "

            objOleDbCommand.CommandText = strQuery

            Using objOleDbDataReader As OleDb.OleDbDataReader = objOleDbCommand.ExecuteReader()
                objOleDbDataTable.Load(objOleDbDataReader)
            End Using
            objOleDBConnection.Close()
            Return objOleDbDataTable
        Catch objException As Exception
            objAppSettings.SaveTextToFile("FAInterfaceDAL ; Method Name : " + MethodBase.GetCurrentMethod().Name + ", Exception Name: " + objException.Message() + " Exception Source : " + objException.Source)
            Return Nothing
        Finally
            objOleDbCommand.Dispose()
            objOleDBConnection.Dispose()
        End Try


    End Function
    ''' <summary>
    ''' Reads pac_gst from faparam for the HospitalCode passed in, not the session value. A caller
    ''' can therefore query a code other than the logged-in one.
    ''' </summary>
    Public Function GetMarkingScreen(ByVal HospitalCode As String) As DataTable
        Dim objAppSettings As New AppSettings
        Dim objOleDbCommand As OleDb.OleDbCommand
        Dim objOleDBConnection As New OleDb.OleDbConnection
        objOleDbCommand = New OleDb.OleDbCommand()
        Dim strQuery As String = ""
        Dim objOleDbDataTable As New DataTable
        Try
            objOleDBConnection.ConnectionString = objAppSettings.GetConnectionString()
            objOleDBConnection.Open()
            objOleDbCommand.Connection = objOleDBConnection
            ' NVL makes a null pac_gst read as 'Y'. If no faparam row exists for the code, the
            ' result is still an empty table, not a 'Y'.
            strQuery = "SELECT nvl(pac_gst,'Y')pac_gst from faparam "
            strQuery += "  Where mh_code  = ?"
            ' If(HospitalCode, "") replaces Nothing with an empty string, so AddWithValue always
            ' receives a String.
            objOleDbCommand.Parameters.AddWithValue("mh_code", If(HospitalCode, ""))

            objOleDbCommand.CommandText = strQuery

            Using objOleDbDataReader As OleDb.OleDbDataReader = objOleDbCommand.ExecuteReader()
                objOleDbDataTable.Load(objOleDbDataReader)
            End Using
            objOleDBConnection.Close()
            Return objOleDbDataTable
        Catch objException As Exception
            objAppSettings.SaveTextToFile("FAInterfaceDAL ; Method Name : " + MethodBase.GetCurrentMethod().Name + ", Exception Name: " + objException.Message() + " Exception Source : " + objException.Source)
            Return Nothing
        Finally
            objOleDbCommand.Dispose()
            objOleDBConnection.Dispose()
        End Try


    End Function
    ''' <summary>
    ''' Returns st_code and psc_desc of every Pstparam row for the session's hoCode, ordered by
    ''' description. It yields the same rows as StoreMaster called without stcode, but only the two
    ''' columns.
    ''' </summary>
    Public Function StoreVat(Optional ByVal stcode As String = "") As DataTable
        Dim objAppSettings As New AppSettings
        Dim objOleDbCommand As OleDb.OleDbCommand
        Dim objOleDBConnection As New OleDb.OleDbConnection
        objOleDbCommand = New OleDb.OleDbCommand()
        Dim strQuery As String = ""
        Dim objOleDbDataTable As New DataTable
        Try
            objOleDBConnection.ConnectionString = objAppSettings.GetConnectionString()
            objOleDBConnection.Open()
            objOleDbCommand.Connection = objOleDBConnection
            strQuery = " select st_code,psc_desc from pstparam where psc_mhcode = ? "
            objOleDbCommand.Parameters.AddWithValue("mh_code", Convert.ToString(HttpContext.Current.Session("hoCode")))
            strQuery += " order by psc_desc "

            objOleDbCommand.CommandText = strQuery

            Using objOleDbDataReader As OleDb.OleDbDataReader = objOleDbCommand.ExecuteReader()
                objOleDbDataTable.Load(objOleDbDataReader)
            End Using
            objOleDBConnection.Close()
            Return objOleDbDataTable
        Catch objException As Exception
            objAppSettings.SaveTextToFile("FAInterfaceDAL ; Method Name : " + MethodBase.GetCurrentMethod().Name + ", Exception Name: " + objException.Message() + " Exception Source : " + objException.Source)
            Return Nothing
        Finally
            objOleDbCommand.Dispose()
            objOleDBConnection.Dispose()
        End Try


    End Function
#End Region
End Class
