' Provides the read-only database lookups behind ward bill entry: active banks, bank payment types
' and swipe machines, default swipe machine and payment gateway choices, receipt numbers and
' receipt serials from database functions, the database date, concession authorities and
' categories, and one bill's payment figures. Every method opens its own OleDb connection from
' AppSettings, runs one or two SQL statements, and releases the command and connection in Finally,
' so no state is shared between calls and they can be called in any order. Several queries filter
' on the hospital code held in the web session under "HoCode", so they need a live HttpContext
' with that value set. On any exception the method writes the method name, message and request URL
' through SaveTextToFile and returns Nothing, which callers can tell apart from an empty table or
' an empty string.
#Region "Imports"

Imports System.Web
Imports System.Data.SqlClient

Imports Cylaza.Sysatro.CAS.Core
Imports System.Xml.Serialization
Imports System.Data.OleDb


#End Region
Partial Public Class IPAdmissionDAL

#Region "Get Bankdetails for wardbillentry bank option"


    ''' <summary>
    ''' This function reads the Bankdetails from BANK MAST
    ''' </summary>
    Public Function GetBankDetails() As DataTable

        ' Returns a DataTable with the code and description of each active bank for the hospital
        ' in the current session, or Nothing if the query fails.
        Dim appSettingDetails As New AppSettings
        Dim DtBank As New DataTable
        Dim cmd As New OleDb.OleDbCommand
        Dim sqlConnection As New OleDb.OleDbConnection
        Dim strQuery As String = ""

        Try
            ' The connection string comes from AppSettings on every call, so these methods keep no
            ' connection between calls.
            sqlConnection.ConnectionString = appSettingDetails.GetConnectionString()
            sqlConnection.Open()
            cmd.Connection = sqlConnection

            ' Nvl(Bkc_Status,'N') makes a null status count as inactive, so only rows explicitly
            ' marked 'Y' are returned. If the session has no "HoCode", ToString throws and the
            ' catch block returns Nothing.
            strQuery = "Select Bkc_Code,Bkc_Desc From Bankmast " & _
                       "Where Nvl(Bkc_Status,'N') = 'Y' And BKC_MHCODE='" & HttpContext.Current.Session("HoCode").ToString.Trim().Replace("'", "''") & "'"
            cmd.CommandText = strQuery
            ' Load reads the whole result into the DataTable before Finally closes the connection,
            ' so the returned table stays usable after this method exits.
            Using oledbDataReader As OleDb.OleDbDataReader = cmd.ExecuteReader()
                DtBank.Load(oledbDataReader)
            End Using
            Return DtBank
        Catch ex As Exception
            ' The log entry reads HttpContext.Current.Request, so error logging also depends on
            ' running inside a web request.
            appSettingDetails.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & _
                  " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & _
                  " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & _
                  System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")

            ' Assigning to the function name sets the return value, so the method returns Nothing
            ' once Finally has run.
            GetBankDetails = Nothing
        Finally
            ' Finally runs even after the Return inside Try, so the command and connection are
            ' disposed on success and on failure alike.
            cmd.Dispose()
            sqlConnection.Dispose()
        End Try
    End Function

#End Region


#Region "Get GetBankpayments for wardbillentry bank option"


    ''' <summary>
    ''' This function reads the bank payment types from BANKPAYMENTTYPES
    ''' </summary>
    Public Function GetBankPaymentDetails() As DataTable

        ' Returns the active bank payment types whose transaction type is 'B'. Unlike the bank and
        ' swipe machine lookups, this query has no hospital filter.
        Dim appSettingDetails As New AppSettings
        Dim DtBankPayment As New DataTable
        Dim cmd As New OleDb.OleDbCommand
        Dim sqlConnection As New OleDb.OleDbConnection
        Dim strQuery As String = ""

        Try
            sqlConnection.ConnectionString = appSettingDetails.GetConnectionString()
            sqlConnection.Open()
            cmd.Connection = sqlConnection

            strQuery += "SELECT bp_code, "
            strQuery += "  bpc_paytypes, "
            strQuery += "  bpc_transtype "
            strQuery += "FROM bankpaymenttypes "
            ' A null Bpc_Status is treated as 'N', so rows without a status are left out.
            strQuery += "WHERE bpc_transtype='B' and Nvl(Bpc_Status,'N')='Y' "
            cmd.CommandText = strQuery
            Using oledbDataReader As OleDb.OleDbDataReader = cmd.ExecuteReader()
                DtBankPayment.Load(oledbDataReader)
            End Using
            Return DtBankPayment
        Catch ex As Exception
            appSettingDetails.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & _
                  " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & _
                  " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & _
                  System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")

            Return Nothing
        Finally
            cmd.Dispose()
            sqlConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the active swipe machines for the session hospital. Its Sw_Code column holds a
    ''' composite "bank,swipe" key, and Bkc_Code and Swc_Desc are returned as separate columns.
    ''' </summary>
    Public Function GetSwipemachines() As DataTable

        Dim appSettingDetails As New AppSettings
        Dim DtSW As New DataTable
        Dim cmd As New OleDb.OleDbCommand
        Dim sqlConnection As New OleDb.OleDbConnection
        Dim strQuery As String = ""

        Try
            sqlConnection.ConnectionString = appSettingDetails.GetConnectionString()
            sqlConnection.Open()
            cmd.Connection = sqlConnection

            ' The Sw_Code column is rebuilt as trimmed bank code, a comma, then trimmed swipe
            ' code. For example, bank ' B01 ' and swipe 'S7 ' give 'B01,S7'. The raw Sw_Code value
            ' is not returned on its own.
            strQuery = "Select RTRIM(LTRIM(Bkc_Code))||','||RTRIM(LTRIM(Sw_Code)) Sw_Code, Bkc_Code,Swc_Desc From Swipemachines " & _
                       "Where Nvl(Swc_Status,'N') = 'Y' And Mh_Code = '" & Replace(CStr(HttpContext.Current.Session("HoCode")), "'", "''") & "'"
            'Added combination of bank code and swipe code.
            cmd.CommandText = strQuery
            Using oledbDataReader As OleDb.OleDbDataReader = cmd.ExecuteReader()
                DtSW.Load(oledbDataReader)
            End Using
            Return DtSW
        Catch ex As Exception
            appSettingDetails.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & _
                  " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & _
                  " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & _
                  System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")

            Return Nothing
        Finally
            cmd.Dispose()
            sqlConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Resolves a swipe machine to the same "bank,swipe" form that GetSwipemachines lists. With an
    ''' empty swcode it falls back to the hospital's default machine. It returns an empty string
    ''' when nothing matches and Nothing on error.
    ''' </summary>
    Public Function GetSwipemachinesdefault(ByVal swcode As String) As String

        Dim appSettingDetails As New AppSettings
        Dim sqlConnection As New OleDb.OleDbConnection
        Dim cmd As New OleDb.OleDbCommand
        Dim strQuery As String = ""
        Dim swdefault As String = ""
        Dim bkcode As String = ""

        Try
            sqlConnection.ConnectionString = appSettingDetails.GetConnectionString()
            sqlConnection.Open()
            cmd.Connection = sqlConnection
            ' An empty swcode means no machine was chosen, so the default is read from
            ' Multihospital for the session hospital.
            If swcode = "" Then
                strQuery = "Select Nvl(Mhc_Defswipemachine,'') Mhc_Defswipemachine From Multihospital Where Mh_Code = '" & HttpContext.Current.Session("HoCode").ToString.Replace("'", "''") & "' "
                cmd.CommandText = strQuery
                ' ExecuteScalar gives Nothing when no row matches, and concatenating with "" turns
                ' that into an empty string, so the comparison below is reliable.
                swdefault = cmd.ExecuteScalar() & ""
                If swdefault <> "" Then
                    strQuery = "Select Nvl(Bkc_Code,'') Bkc_Code From Swipemachines Where Sw_Code = '" & Replace(swdefault, "'", "''") & "' And Mh_Code = '" & HttpContext.Current.Session("HoCode").ToString.Replace("'", "''") & "' "
                    cmd.CommandText = strQuery
                    bkcode = cmd.ExecuteScalar() & ""
                    ' The default is kept only if its machine is found with a bank code. For
                    ' example, default 'S7' with bank 'B01' becomes 'B01,S7', while a default
                    ' whose machine row is missing gives "".
                    If bkcode <> "" Then swdefault = bkcode & "," & swdefault Else swdefault = ""

                End If
            Else
                ' An explicit swipe code is looked up for the session hospital and returned as the
                ' trimmed composite. An unknown code gives "".
                strQuery = "Select Rtrim(Ltrim(Bkc_Code))||','||Rtrim(Ltrim(Sw_Code)) Sw_Code From Swipemachines Where Sw_Code = '" & Replace(swcode, "'", "''") & "' And Mh_Code = '" & HttpContext.Current.Session("HoCode").ToString.Replace("'", "''") & "' "
                'Added combination of bank code and swipe code.
                cmd.CommandText = strQuery
                swdefault = cmd.ExecuteScalar() & ""
            End If

            Return swdefault
        Catch ex As Exception
            appSettingDetails.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & _
                  " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & _
                  " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & _
                  System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")

            ' Returning Nothing rather than "" lets callers tell a failed lookup from a machine
            ' that was simply not found.
            Return Nothing
        Finally
            cmd.Dispose()
            sqlConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the session hospital's default swipe machine code exactly as stored, without the
    ''' bank prefix that GetSwipemachinesdefault adds.
    ''' </summary>
    Public Function GetDefaultSwipemachine() As String

        Dim cmd As New OleDb.OleDbCommand
        Dim sqlConnection As New OleDb.OleDbConnection
        Dim appSettings As New AppSettings
        Dim sqlConn As New OleDb.OleDbConnection
        Dim strQuery As String = ""
        Dim defseq As String = ""
        Try
            sqlConnection.ConnectionString = appSettings.GetConnectionString()
            sqlConnection.Open()
            cmd.Connection = sqlConnection
            ' Nvl replaces a null default with a single space, so a hospital with no default
            ' yields " ", not an empty string.
            strQuery = "Select Nvl(mhc_defswipemachine,' ')mhc_defswipemachine  From Multihospital Where Mh_Code = '" & HttpContext.Current.Session("HoCode").ToString.Replace("'", "''") & "' "
            cmd.CommandText = strQuery
            cmd.CommandText = strQuery
            ' The scalar is converted with CStr, so a missing Multihospital row leaves defseq as
            ' whatever CStr returns for Nothing.
            defseq = CStr(cmd.ExecuteScalar())
            sqlConn.Close()
            Return defseq
        Catch ex As Exception
            appSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & _
                   " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & _
                   " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & _
                   System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")

            Return Nothing
        Finally
            cmd.Dispose()
            sqlConnection.Dispose()
        End Try
    End Function

#End Region

#Region "POS PAYMENT Starts"

    ''' <summary>
    ''' Returns the name and serial number of each payment gateway that has type 'D' and is active.
    ''' There is no hospital filter.
    ''' </summary>
    Public Function GetPOSPaymentSystem() As DataTable 'Gets the list of payment systems like HDFC, HSBC etc.

        Dim appSettingDetails As New AppSettings
        Dim DtPayment As New DataTable
        Dim cmd As New OleDb.OleDbCommand
        Dim sqlConnection As New OleDb.OleDbConnection
        Dim strQuery As String = ""

        Try
            sqlConnection.ConnectionString = appSettingDetails.GetConnectionString()
            sqlConnection.Open()
            cmd.Connection = sqlConnection
            ' Both conditions must hold, so an active gateway of any other type, or an inactive
            ' 'D' gateway, is left out.
            strQuery = "Select PGC_PAYGATEWAYNAME,PG_SLNO   from PAYMENTGATEWAYMAST where PGC_TYPE ='D' and PGC_ACTIVE='Y' "
            cmd.CommandText = strQuery
            Using oledbDataReader As OleDb.OleDbDataReader = cmd.ExecuteReader()
                DtPayment.Load(oledbDataReader)
            End Using
            Return DtPayment
        Catch ex As Exception
            appSettingDetails.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & _
                  " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & _
                  " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & _
                  System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")

            Return Nothing
        Finally
            cmd.Dispose()
            sqlConnection.Dispose()
        End Try
    End Function


    ''' <summary>
    ''' Checks that a gateway serial number is an active 'D' gateway. It echoes the number back if
    ''' so, returns "" if not, and returns Nothing on error.
    ''' </summary>
    Public Function GetPOSPaymentSystemDefault(ByVal pgSlNo As String) As String


        Dim appSettingDetails As New AppSettings
        Dim sqlConnection As New OleDb.OleDbConnection
        Dim cmd As New OleDb.OleDbCommand
        Dim strQuery As String = ""
        Dim swdefault As String = ""

        Try
            sqlConnection.ConnectionString = appSettingDetails.GetConnectionString()
            sqlConnection.Open()
            cmd.Connection = sqlConnection
            ' Uses the same filter as GetPOSPaymentSystem. For example, pgSlNo '3' returns '3'
            ' only when gateway 3 is active with type 'D', and otherwise returns "".
            strQuery = "Select PG_SLNO   from PAYMENTGATEWAYMAST where PGC_TYPE ='D' and PGC_ACTIVE='Y' and PG_SLNO='" & Replace(pgSlNo, "'", "''") & "' "
            cmd.CommandText = strQuery
            swdefault = cmd.ExecuteScalar() & ""
            Return swdefault

        Catch ex As Exception
            appSettingDetails.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & _
                  " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & _
                  " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & _
                  System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")

            Return Nothing
        Finally
            cmd.Dispose()
            sqlConnection.Dispose()
        End Try
    End Function

#End Region
#Region " POS PAYMENT ENDS"


    ''' <summary>
    ''' generates the receipt no. while inserting
    ''' </summary>
    Public Function getreceipt(ByVal N As String, ByVal counter As String) As String
        ' Asks the database function GEN_RECEIPT_NO_JJ for a receipt number built from N and
        ' counter, and returns it as a string, or Nothing on error.
        Dim str As String = ""
        Dim cmd As New OleDb.OleDbCommand
        Dim str1 As String = ""
        Dim sqlConnection As New OleDb.OleDbConnection
        Dim appSettings As New AppSettings

        Try

            sqlConnection.ConnectionString = appSettings.GetConnectionString
            sqlConnection.Open()
            cmd.Connection = sqlConnection
            ' Both arguments are passed as quoted string literals with single quotes doubled. The
            ' function is evaluated once through a SELECT from DUAL.
            str = " SELECT GEN_RECEIPT_NO_JJ('" & Replace(N, "'", "''") & "','" & Replace(counter, "'", "''") & "') FROM DUAL "

            cmd.CommandText = str
            ' The receipt number is produced inside the database, so whatever sequencing it
            ' follows is decided by that function, not by this method.
            str1 = CStr(cmd.ExecuteScalar())

            Return str1

        Catch ex As Exception
            appSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & _
                 " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & _
                 " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & _
                 System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")

            Return Nothing
        Finally
            cmd.Dispose()
            sqlConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Gets the current date
    ''' </summary>
    Public Function getdates(ByVal mhcode As String) As String
        ' Returns the database server's current date and time as a string, so callers get the
        ' server clock, not the web server's. The mhcode argument is not used in the query.
        Dim str As String = ""
        Dim str1 As String = ""
        Dim sqlConnection As New OleDb.OleDbConnection
        Dim appSettings As New AppSettings
        Dim cmd As New OleDb.OleDbCommand
        Try
            sqlConnection.ConnectionString = appSettings.GetConnectionString
            sqlConnection.Open()
            cmd.Connection = sqlConnection
            ' sysdate is evaluated on the database server.
            str = " select sysdate from dual"

            cmd.CommandText = str
            ' CStr converts the returned date using the current culture's conversion rules, so the
            ' text format is not fixed by this method.
            str1 = CStr(cmd.ExecuteScalar())

            Return str1

        Catch ex As Exception
            appSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & _
                     " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & _
                     " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & _
                     System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")

            Return Nothing
        Finally
            cmd.Dispose()
            sqlConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' returns the receipt sl no in furture variaber this can be changed based upon own implementation
    ''' </summary>
    Public Function getrepslno(ByVal year As String, ByVal mhcode As String) As String
        ' Gets a receipt serial number from the database function GEN_RECP_SLNO for the given year
        ' and hospital code, returned as a string, or Nothing on error.
        Dim str As String = ""
        Dim str1 As String = ""
        Dim sqlConnection As New OleDb.OleDbConnection
        Dim appSettings As New AppSettings
        Dim cmd As New OleDb.OleDbCommand
        Try
            sqlConnection.ConnectionString = appSettings.GetConnectionString
            sqlConnection.Open()
            cmd.Connection = sqlConnection
            ' Year and hospital code reach the function as string literals, with single quotes
            ' doubled.
            str = " select GEN_RECP_SLNO('" & Replace(year, "'", "''") & "','" & Replace(mhcode, "'", "''") & "') from dual "

            cmd.CommandText = str
            str1 = CStr(cmd.ExecuteScalar())

            Return str1

        Catch ex As Exception
            appSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & _
                   " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & _
                   " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & _
                   System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")

            Return Nothing
        Finally
            cmd.Dispose()
            sqlConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' This function gets the auth list for the credit fields
    ''' </summary>
    Public Function getconauth() As DataTable
        ' Returns the code, description and alias of each active discount authority, sorted by
        ' description, to fill the concession authority list.
        Dim str As String = ""
        Dim dt As New DataTable
        Dim cmd As New OleDb.OleDbCommand
        Dim sqlConnection As New OleDb.OleDbConnection
        Dim appSettings As New AppSettings
        Dim sqlConn As New OleDb.OleDbConnection
        Try
            sqlConn.ConnectionString = appSettings.GetConnectionString
            sqlConn.Open()
            cmd.Connection = sqlConn

            ' Only rows with DAC_STATUS = 'Y' are returned. Unlike the Nvl checks above, a null
            ' status fails this comparison, so those rows are also left out.
            str = "   SELECT DISCOUNTAUTHORITY.DA_CODE, "
            str += "         DISCOUNTAUTHORITY.DAC_DESC, "
            str += "         DISCOUNTAUTHORITY.DAC_ALIAS "
            str += "    FROM DISCOUNTAUTHORITY "
            str += "   WHERE DISCOUNTAUTHORITY.DAC_STATUS = 'Y' "
            str += "ORDER BY DISCOUNTAUTHORITY.DAC_DESC ASC "

            cmd.CommandText = str

            ' The rows are read fully into dt before the connection is closed and disposed.
            Using oleReadercat As OleDbDataReader = cmd.ExecuteReader()
                dt.Load(oleReadercat)
            End Using

            sqlConn.Close()
            Return dt

        Catch ex As Exception
            appSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & _
                  " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & _
                  " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & _
                  System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")

            Return Nothing
        Finally
            cmd.Dispose()
            sqlConn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' This function gets the discount category list
    ''' </summary>
    Public Function getconcategory() As DataTable
        ' Returns the code, description and alias of each active discount category, sorted by
        ' description, for the concession category list.
        Dim str As String = ""
        Dim dt As New DataTable
        Dim cmd As New OleDb.OleDbCommand
        Dim appSettings As New AppSettings
        Dim sqlConn As New OleDb.OleDbConnection
        Try
            sqlConn.ConnectionString = appSettings.GetConnectionString
            sqlConn.Open()
            cmd.Connection = sqlConn

            ' This mirrors getconauth, with DCC_STATUS = 'Y' as the only filter and ascending sort
            ' by description.
            str = "  SELECT DISCOUNTCATEGORY.DC_CODE, "
            str += "         DISCOUNTCATEGORY.DCC_DESC, "
            str += "         DISCOUNTCATEGORY.DCC_ALIAS "
            str += "    FROM DISCOUNTCATEGORY "
            str += "   WHERE DISCOUNTCATEGORY.DCC_STATUS = 'Y' "
            str += "ORDER BY DISCOUNTCATEGORY.DCC_DESC ASC "
            cmd.CommandText = str
            Using oleReadercat As OleDbDataReader = cmd.ExecuteReader()
                dt.Load(oleReadercat)
            End Using
            sqlConn.Close()
            Return dt
        Catch ex As Exception
            appSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & _
                  " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & _
                  " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & _
                  System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")

            Return Nothing
        Finally
            cmd.Dispose()
            sqlConn.Dispose()
        End Try

    End Function

    Public Function getbillno(ByVal billno As String, ByVal bmddate As DateTime, ByVal Type As String, Optional ByVal sMode As String = "") As DataTable
        ' Loads the payment figures, admission details and salutation for one uncancelled bill,
        ' identified by bill number, bill date and the dmc_cacr type. It returns an empty table if
        ' no bill matches and Nothing on error.
        Dim str As String = ""
        Dim dt As New DataTable
        Dim cmd As New OleDb.OleDbCommand
        Dim appSettings As New AppSettings
        Dim sqlConn As New OleDb.OleDbConnection
        Try
            sqlConn.ConnectionString = appSettings.GetConnectionString
            sqlConn.Open()
            cmd.Connection = sqlConn

            str = "  SELECT disbillmast.dmc_slno,   "
            str += "       DMN_NETAMT, "
            str += "       NVL (DMN_finalPTPAYABLE, 0) "
            ' When sMode is empty, the DMN_finalPTPAYABLE column includes the advance. For
            ' example, final payable 1000 and advance 200 give 1200 when sMode is "", and 1000 for
            ' any other sMode.
            str += IIf(sMode = "", "+ NVL (DMN_ADVANCECH, 0)", "")
            str += " DMN_finalPTPAYABLE,   "
            ' These NVL expressions have no alias, so their DataTable column names are whatever
            ' the provider reports for the expression text.
            str += "         NVL (dmn_recvd, 0), "
            str += "         NVL (DMN_CHRECVD, 0) ,  "
            str += "       + NVL (DMN_SALESTAXCHCOLL, 0) "
            str += "       + NVL (DMN_CESSCHCOLL, 0), "
            str += "       disbillmast.ip_no,   "
            str += "       dmc_close, "
            str += "       NVL (DMN_CREDIT, 0)DMN_CREDIT,   "
            str += "       NVL (DMN_CRRECVD, 0),   "
            str += "       NVL (DMN_ADVANCECH, 0) ADVCH, "
            str += "       NVL (DMN_SALESTAXCH, 0), "
            str += "       NVL (DMN_CESSCH, 0), "
            ' Patient name, salutation code and patient number come from the admission that shares
            ' this bill's DMC_SLNO.
            str += "        IPADMISS.ptc_ptname ,salutation. sa_code , ipadmiss.pt_no,    "
            str += "       hoc_due,SALUTATION.SAC_ALIAS ,SALUTATION.SAC_DESC    "
            ' ipadmiss and salutation are inner joins, so a bill with no matching admission or
            ' salutation returns no row. hospital is outer-joined below.
            str += "  FROM disbillmast,ipadmiss, hospital , salutation "
            str += " WHERE       "
            str += " IPADMISS.DMC_SLNO  =DISBILLMAST.DMC_SLNO     "
            str += " and     dm_no = '" & Replace(billno, "'", "''") & "' "
            str += "       AND disbillmast.dmd_date between "
            ' Both bounds use bmddate.Date formatted with the invariant culture to match the
            ' 'dd/MM/yyyy' mask. Any time on that day, such as 14:30, becomes the range 00:00:00
            ' to 23:59:59 of the same day.
            str += "       to_date('" & bmddate.Date.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00','dd/MM/yyyy hh24:mi:ss')"
            str += "       and to_date('" & bmddate.Date.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59','dd/MM/yyyy hh24:mi:ss')"
            ' Cancelled bills carry a value in dmc_cancel, so only bills where it is null are
            ' returned.
            str += "       AND dmc_cancel IS NULL "
            str += "       AND disbillmast.dmc_cacr = '" & Replace(Type, "'", "''") & "' "
            str += "       and IPADMISS.SA_CODE = SALUTATION.SA_CODE    "
            ' The Oracle (+) marks hospital as the optional side, so bills still return when no
            ' hospital row matches MH_CODE, with hoc_due left null.
            str += "       and hospital.HO_CODE(+) = disbillmast.MH_CODE "


            cmd.CommandText = str
            ' The whole result is loaded before the connection is closed and Finally disposes it.
            Using oleReadercat As OleDbDataReader = cmd.ExecuteReader()
                dt.Load(oleReadercat)
            End Using
            sqlConn.Close()
            Return dt

        Catch ex As Exception
            appSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & _
                  " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & _
                  " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & _
                  System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")

            ' Like the other methods, this returns Nothing on failure, so an error is not
            ' mistaken for no bill.
            Return Nothing
        Finally
            cmd.Dispose()
            sqlConn.Dispose()
        End Try
    End Function

#End Region
End Class
