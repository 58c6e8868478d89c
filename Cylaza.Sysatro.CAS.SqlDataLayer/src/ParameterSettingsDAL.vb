' Reads and writes the configuration rows kept in the ipparam and hospital tables, and loads the
' active entries of the procedure-category, visit-type, outlet, scheme and salutation tables for
' lookup lists. Each public method builds its own AppSettings, opens a fresh OLE DB connection
' from its connection string, runs its SQL, and copies the result into a new DataTable with
' DataTable.Load. The command and connection are always disposed in Finally. Errors are never
' rethrown: they are written through AppSettings.SaveTextToFile, and the caller gets Nothing
' (reads) or False (SaveData). SaveData writes back most of the columns that RetrieveparamData and
' RetrieveHospital read, keyed by the same mh_code, and records an Applog row in the same
' transaction.
Imports System.Data
Imports Cylaza.Sysatro.CAS.Core
Imports System.Web
Imports System.Reflection
Imports System.Configuration
Imports System.IO
Imports System.Data.OleDb
Public Class ParameterSettingsDAL
    ''' <summary>
    ''' Each method overwrites this field with AppSettings.GetClinicalUser() before opening its
    ''' connection, so it holds the value fetched by the most recent call on this instance, and
    ''' calls running at the same time on one instance share it.
    ''' </summary>
    Private sClinicalUser As String = ""
    ''' <summary>
    ''' Returns the ipparam rows whose mh_code equals Mhcode, or an empty table if none match, or
    ''' Nothing if anything throws. Many columns are wrapped in NVL so callers get a default instead
    ''' of DBNull; for example, a null IPN_MINHRFORFULLDAYRENT comes back as 2, a null IPN_REIPHOURS
    ''' as 24, and a null ipc_svrtaxformedicine as 'Y'. The gatepass, hosprefix and expdate columns
    ''' are literals produced by the query, not stored values.
    ''' </summary>
    Public Function RetrieveparamData(ByVal Mhcode As String) As DataTable

        ' A new AppSettings per call supplies the clinical user, the connection string and the
        ' error log, so no connection or settings object is kept between calls.
        Dim AppSettings As AppSettings = New AppSettings
        Dim oData As DataTable
        Dim odbcCmd As OleDbCommand
        Dim conn As New OleDbConnection
        odbcCmd = New OleDbCommand
        oData = New DataTable
        Dim sSql As String = ""
        Try
            ' The clinical user is fetched inside Try, so a failure here is logged and turns into
            ' a Nothing result like any query error.
            sClinicalUser = AppSettings.GetClinicalUser()
            ' The connection string must be assigned before Open, because Open uses whatever
            ' string is set at that moment.
            conn.ConnectionString = AppSettings.GetConnectionString
            conn.Open()
            odbcCmd.Connection = conn
            ' The SELECT list is assembled piece by piece with +=; every fragment after the first
            ' ends with a comma and trailing spaces so the pieces join into valid column lists.
            ' Callers read the columns by these names and aliases, for example ipn_days, which is
            ' returned as 0 when null.
            sSql = " SELECT ipparam.ipc_billsep, ipparam.ipn_cash, ipparam.ipn_credit, "
            sSql += "       ipparam.ipn_compli, ipparam.ipn_recp, ipparam.ipn_arno, "
            sSql += "       ipparam.ipn_pettyno, ipparam.ipn_part, ipparam.ipc_advrec, "
            sSql += "       ipparam.ipn_advform, ipparam.ipn_advfor, ipparam.ipn_advback, "
            sSql += "       ipparam.ipc_vscode, ipparam.ipc_nucode, ipparam.ipc_medccode, "
            sSql += "       ipparam.ipc_ther, ipparam.ipc_oper, ipparam.ipc_anest, "
            sSql += "       ipparam.ipc_anshour, ipparam.ipc_medicine, ipparam.ipc_pharmacy, "
            sSql += "       ipparam.ipc_phcode, ipparam.ipc_bill, ipparam.ipc_telephone, "
            sSql += "       ipparam.ipc_tlcode, ipparam.ipc_fixhead, ipparam.ipn_billform, "
            sSql += "       ipparam.ipn_forward, ipparam.ipn_backward, ipparam.ou_code, "
            sSql += "       ipparam.ipc_surgery, ipparam.ipc_preprbill, ipc_recordpr, "
            sSql += "       ipparam.ipc_codentry, ipparam.ipc_bed, ipc_asst_reqd, NVL(ipparam.ipn_days,0) As ipn_days, "
            sSql += "       ipc_allhead, ipc_modidate, ipn_recport, ipn_recform, ipc_partreceipt, "
            sSql += "       ipc_partbilladv, ipc_advdesc, ipparam.ip_key, ipparam.preprint, "
            sSql += "       ipparam.ipc_barcodeport, ipparam.ipc_barcodeprint, ipparam.ipc_canteen, "
            sSql += "       ipparam.ipc_canteencode, ipparam.ipc_ipno, ipd_lastipnumber, "
            sSql += "       disfixhead, ipc_docvisit_fee_in_bill, ipc_doc_vs_code, "
            sSql += "       approximate_form, srv_dateedit, ipc_cathead, sharesc_code, "
            sSql += "       ipc_housekeeping, ipc_partph, ipc_partbl, ipc_modifyrate_visit, "
            sSql += "       ipc_docbill, ipparam.ip_passreq, "
            sSql += "       NVL (ipscheme_procedurename, 'N') ipscheme_procedurename, "
            ' The literal 'N' aliased as gatepass gives every returned row that column with the
            ' value 'N', regardless of table content.
            sSql += "       NVL (ipc_pastry, 'N') ipc_pastry,IPN_BEDSKFW,IPN_BEDSKBK,ipc_staffscheme,'N' gatepass, "
            sSql += "         nvl(ipc_ipmedret_aft_discharge,'N') ipc_ipmedret_aft_discharge, "
            sSql += "       nvl(ipc_svrtaxformedicine,'Y') ipc_svrtaxformedicine,nvl(IPN_CRDECROUND,0)IPN_CRDECROUND, "
            sSql += "         IPC_CASHTYPE,IPC_CREDITTYPE,IPC_COMPLITYPE,nvl(ipn_netdecround,0)ipn_netdecround, "
            sSql += "         nvl(IPC_NEXTDAYRENT_INAPPROX    ,'Y')  IPC_NEXTDAYRENT_INAPPROX, "
            sSql += "         nvl(ipc_modifyrate_service,'N') ipc_modifyrate_service,'' hosprefix , "
            sSql += "         nvl(ipc_rndtype,'N') ipc_rndtype, nvl(ipc_round,0) ipc_round,nvl(ipc_iprecord,'F') ipc_iprecord, "
            ' The expdate and mh_code columns come from this fragment; mh_code is included so the
            ' caller can see which key the row belongs to.
            sSql += "       ipparam.ipc_preprintrecpt,nvl(IPN_IDLETIME,0)IPN_IDLETIME,IPC_CURRENCYCONVERSION,IPC_ACCEPTDISCOUNTCATEGORY,'' expdate,mh_code, "
            sSql += "         IPC_GENDERWISEROOMALLOCATION,NVL(IPC_HALFDAYROOMRENT,'N')IPC_HALFDAYROOMRENT,NVL(IPN_MINHRFORHALFDAYRENT,0)IPN_MINHRFORHALFDAYRENT, "
            sSql += "         NVL(IPN_MINHRFORFULLDAYRENT,2)IPN_MINHRFORFULLDAYRENT,ip_key,NVL(IPC_HALFDAYROOMRENT,'N')IPC_HALFDAYROOMRENT,NVL(IPN_MINHRFORHALFDAYRENT,0)IPN_MINHRFORHALFDAYRENT, "
            sSql += "         NVL(IPN_MINHRFORFULLDAYRENT,2)IPN_MINHRFORFULLDAYRENT,IPC_NEWBORN_SACODE,nvl(ipc_deathdetls_discentry    ,'Y')ipc_deathdetls_discentry,IPPARAM.IPC_THER,    "
            sSql += "         IPPARAM.IPC_OPER, IPPARAM.IPC_anest, IPPARAM.ipc_chief, IPPARAM.ipc_1stasst, IPPARAM.ipc_2ndasst, IPPARAM.ipc_3rdasst,  IPPARAM.ipc_anest2, IPPARAM.ipc_guest, "
            sSql += "          IPPARAM.IPC_anshour, IPPARAM.IPC_surgery,IPPARAM.IPC_IDPROOFREQ, ipc_asst_reqd,ipc_anaes_final,ipc_oper_final,ipc_tlcode,ipc_telephone,IPC_CHECKOUTPATH,"
            sSql += "             IPC_TELEENABLE, IPPARAM.IPC_ALLOCSETTLEMENTPOPUP, IPC_ALLOC_DEFADVSEL, "
            sSql += "         nvl(IPC_CHECKVISIT_ADMISSION,0) IPC_CHECKVISIT_ADMISSION,nvl(IPN_CASHALERTLIMIT,0)IPN_CASHALERTLIMIT,nvl(IPN_CASHBLOCKLIMIT,0)IPN_CASHBLOCKLIMIT,  "
            sSql += " nvl(IPC_REIPAPPROVAL,'N') IPC_REIPAPPROVAL , nvl(IPN_REIPHOURS,24) IPN_REIPHOURS,Ipparam.Ipn_Backdays,Ipparam.Ipc_Taxwithslab "
            ' The single ? is a positional OLE DB placeholder; it is bound by the one parameter
            ' added next, not by name.
            sSql = sSql & "  FROM ipparam where mh_code = ? "
            odbcCmd.CommandText = sSql
            ' If(Mhcode, String.Empty) replaces a Nothing argument with an empty string, so the
            ' parameter always carries a string value rather than Nothing.
            odbcCmd.Parameters.AddWithValue("?", If(Mhcode, String.Empty))
            ' Load consumes every row from the reader into oData; the Using block closes the
            ' reader before the connection is closed below.
            Using MsgDr As OleDbDataReader = odbcCmd.ExecuteReader
                oData.Load(MsgDr)

            End Using
            ' Closing before Return is harmless alongside the Finally block, which still runs
            ' after Return and disposes both objects.
            conn.Close()
            Return oData

        Catch ex As Exception
            ' The log text combines the declaring type and method name (taken by reflection at run
            ' time), the exception message and the current request's RawUrl; the exception object
            ' itself is passed as the second argument.
            AppSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Nothing, not an empty table, marks a failure, so callers must test for Nothing
            ' before reading rows or columns.
            Return Nothing
        Finally
            ' Finally runs on both the success and the failure path, after the Return value has
            ' been chosen.
            odbcCmd.Dispose()
            conn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns code, description and alias of every PROCATEGORY row whose PCC_STATUS is 'Y', sorted
    ''' by description in ascending order; Nothing on error.
    ''' </summary>
    Public Function RetrieveProcategory() As DataTable

        Dim AppSettings As AppSettings = New AppSettings
        Dim oData As DataTable
        Dim odbcCmd As OleDbCommand
        Dim conn As New OleDbConnection
        odbcCmd = New OleDbCommand
        oData = New DataTable
        Dim sSql As String = ""
        Try
            sClinicalUser = AppSettings.GetClinicalUser()
            conn.ConnectionString = AppSettings.GetConnectionString
            conn.Open()
            odbcCmd.Connection = conn
            ' Only rows flagged 'Y' are listed, so inactive categories never appear in the result
            ' even if other data still refers to them.
            sSql = "  SELECT PROCATEGORY.PC_CODE , PROCATEGORY.PCC_DESC , PROCATEGORY.PCC_ALIAS FROM PROCATEGORY WHERE (  PROCATEGORY.PCC_STATUS = 'Y'  ) "
            sSql += " ORDER BY PROCATEGORY.PCC_DESC ASC   "
            odbcCmd.CommandText = sSql
            Using MsgDr As OleDbDataReader = odbcCmd.ExecuteReader
                oData.Load(MsgDr)

            End Using
            conn.Close()
            Return oData

        Catch ex As Exception
            AppSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            odbcCmd.Dispose()
            conn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns VS_CODE and VSC_DESC of every VISITYPE row with VSC_STATUS 'Y', ordered by
    ''' description; Nothing on error. The query has no parameters, so the command's parameter
    ''' collection stays empty.
    ''' </summary>
    Public Function RetrieveAutovisitype() As DataTable

        Dim AppSettings As AppSettings = New AppSettings
        Dim oData As DataTable
        Dim odbcCmd As OleDbCommand
        Dim conn As New OleDbConnection
        odbcCmd = New OleDbCommand
        oData = New DataTable
        Dim sSql As String = ""
        Try
            sClinicalUser = AppSettings.GetClinicalUser()
            conn.ConnectionString = AppSettings.GetConnectionString
            conn.Open()
            odbcCmd.Connection = conn

            ' The whole statement is a single literal, so the result's column order is VS_CODE
            ' then VSC_DESC.
            sSql = " select VS_CODE, VSC_DESC from VISITYPE where VSC_STATUS='Y'  ORDER BY VSC_DESC ASC "
            odbcCmd.CommandText = sSql
            Using MsgDr As OleDbDataReader = odbcCmd.ExecuteReader
                oData.Load(MsgDr)

            End Using
            conn.Close()
            Return oData

        Catch ex As Exception
            AppSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            odbcCmd.Dispose()
            conn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns the active OUTLET rows (OUC_STATUS 'Y') ordered by description; Nothing on error.
    ''' </summary>
    Public Function RetrieveOutlet() As DataTable

        Dim AppSettings As AppSettings = New AppSettings
        Dim oData As DataTable
        Dim odbcCmd As OleDbCommand
        Dim conn As New OleDbConnection
        odbcCmd = New OleDbCommand
        oData = New DataTable
        Dim sSql As String = ""
        Try
            sClinicalUser = AppSettings.GetClinicalUser()
            conn.ConnectionString = AppSettings.GetConnectionString
            conn.Open()
            odbcCmd.Connection = conn

            ' Column order here is description, alias, then code, which differs from the
            ' code-first order of the other lookup queries; code that reads columns by position
            ' must allow for this.
            sSql = " SELECT  OUTLET.OUC_DESC , OUTLET.OUC_ALIAS , OUTLET.OU_CODE FROM OUTLET WHERE ( OUTLET.OUC_STATUS = 'Y' )  ORDER BY OUTLET.OUC_DESC ASC "
            odbcCmd.CommandText = sSql
            Using MsgDr As OleDbDataReader = odbcCmd.ExecuteReader
                oData.Load(MsgDr)

            End Using
            conn.Close()
            Return oData

        Catch ex As Exception
            AppSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            odbcCmd.Dispose()
            conn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns code, description and alias of every SCHEMEMAST row with SCC_STATUS 'Y'; Nothing on
    ''' error.
    ''' </summary>
    Public Function RetrieveScheme() As DataTable

        Dim AppSettings As AppSettings = New AppSettings
        Dim oData As DataTable
        Dim odbcCmd As OleDbCommand
        Dim conn As New OleDbConnection
        odbcCmd = New OleDbCommand
        oData = New DataTable
        Dim sSql As String = ""
        Try
            sClinicalUser = AppSettings.GetClinicalUser()
            conn.ConnectionString = AppSettings.GetConnectionString
            conn.Open()
            odbcCmd.Connection = conn

            ' There is no ORDER BY here, so the row order is whatever the database returns, unlike
            ' the sorted lists from the other lookup methods.
            sSql = "SELECT SCHEMEMAST.SC_CODE, SCHEMEMAST.SCC_DESC, SCHEMEMAST.SCC_ALIAS FROM SCHEMEMAST WHERE ( SCHEMEMAST.SCC_STATUS = 'Y' ) "
            odbcCmd.CommandText = sSql
            Using MsgDr As OleDbDataReader = odbcCmd.ExecuteReader
                oData.Load(MsgDr)

            End Using
            conn.Close()
            Return oData

        Catch ex As Exception
            AppSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            odbcCmd.Dispose()
            conn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the active SALUTATION rows (SAC_STATUS 'Y') with code, description, SAC_SEX and
    ''' alias; Nothing on error.
    ''' </summary>
    Public Function RetrieveSalutation() As DataTable

        Dim AppSettings As AppSettings = New AppSettings
        Dim oData As DataTable
        Dim odbcCmd As OleDbCommand
        Dim conn As New OleDbConnection
        odbcCmd = New OleDbCommand
        oData = New DataTable
        Dim sSql As String = ""
        Try
            sClinicalUser = AppSettings.GetClinicalUser()
            conn.ConnectionString = AppSettings.GetConnectionString
            conn.Open()
            odbcCmd.Connection = conn
            sSql = " SELECT  SALUTATION.SA_CODE , SALUTATION.SAC_DESC , SALUTATION.SAC_SEX , SALUTATION.SAC_ALIAS FROM SALUTATION WHERE ( SALUTATION.SAC_STATUS = 'Y' ) "
            ' Rows are sorted by SAC_ALIAS rather than by description, so lists built from this
            ' table follow alias order.
            sSql = sSql & " ORDER BY SALUTATION.SAC_ALIAS ASC"
            odbcCmd.CommandText = sSql
            Using MsgDr As OleDbDataReader = odbcCmd.ExecuteReader
                oData.Load(MsgDr)

            End Using
            conn.Close()
            Return oData

        Catch ex As Exception
            AppSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            odbcCmd.Dispose()
            conn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns tax percentage, registration, credit-card expiry and rounding columns from the
    ''' hospital table; Nothing on error. The statement has no WHERE clause, so every hospital row
    ''' is returned.
    ''' </summary>
    Public Function RetrieveHospital(ByVal Mhcode As String) As DataTable

        Dim AppSettings As AppSettings = New AppSettings
        Dim oData As DataTable
        Dim odbcCmd As OleDbCommand
        Dim conn As New OleDbConnection
        odbcCmd = New OleDbCommand
        oData = New DataTable
        Dim sSql As String = ""
        Try
            sClinicalUser = AppSettings.GetClinicalUser()
            conn.ConnectionString = AppSettings.GetConnectionString
            conn.Open()
            odbcCmd.Connection = conn
            ' The three percentage columns pass through NVL(...,0), so a null percentage reaches
            ' the caller as 0; the rounding, registration and expiry columns are returned as
            ' stored and may be DBNull.
            sSql = " select hospital.ho_code, nvl(hospital.HOD_SERVICETAXPER,0) HOD_SERVICETAXPER , hospital.hoc_serviceregno, nvl(hospital.HOD_EDCESSAXPER,0) HOD_EDCESSAXPER , nvl(hospital.HOD_SHEDCESSAXPER,0) HOD_SHEDCESSAXPER , hospital.hon_servicetaxdecrnd , hospital.hoc_creditcardexpdt , "
            sSql = sSql & "hospital.hon_edcesstaxdecrnd, hospital.hon_shedcesstaxdecrnd  from hospital "
            odbcCmd.CommandText = sSql
            Using MsgDr As OleDbDataReader = odbcCmd.ExecuteReader
                oData.Load(MsgDr)

            End Using
            conn.Close()
            Return oData

        Catch ex As Exception
            AppSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            odbcCmd.Dispose()
            conn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Writes the settings in SaveDto as three statements on one connection and one transaction: an
    ''' UPDATE of the ipparam row for SaveDto.MH_CODE, an UPDATE of the hospital tax and rounding
    ''' columns, and an INSERT into Applog. The method returns True only after all three succeed and
    ''' the transaction commits. Any exception rolls back whatever already ran, is logged, and
    ''' returns False.
    ''' </summary>
    Public Function SaveData(ByVal SaveDto As ParameterSettingsDto) As Boolean
        ' tran starts as Nothing so the Catch block can tell whether BeginTransaction was reached
        ' before the failure; an error in Open leaves it Nothing and skips the rollback.
        Dim tran As OleDbTransaction = Nothing
        Dim AppSettings As AppSettings = New AppSettings
        Dim oDbF As ClassDbFunctions
        Dim oData As DataTable
        Dim conn As New OleDbConnection
        Dim odbcCmd As New OleDbCommand
        oDbF = New ClassDbFunctions
        oData = New DataTable

        Dim sSql As String = ""
        Try
            ' The user, connection string and Open steps run inside Try, so a failure here is
            ' logged and gives False like a failed statement.
            sClinicalUser = AppSettings.GetClinicalUser()
            conn.ConnectionString = AppSettings.GetConnectionString
            conn.Open()
            odbcCmd.Connection = conn
            ' The transaction is started right after Open and before any statement, so all three
            ' statements below run inside it.
            tran = conn.BeginTransaction()
            ' Setting Transaction on the command is required by OLE DB: executing a command on a
            ' connection with a pending transaction without enlisting it throws.
            odbcCmd.Transaction = tran

            ' The SQL text and the parameter list are built in lockstep. Each fragment is followed
            ' by one AddWithValue per ? in that fragment, in the same left-to-right order, because
            ' OLE DB binds placeholders by position; the "?" names are not used for matching. For
            ' example, ipc_billsep, ipn_cash and ipn_credit take the first three parameters.
            ' Adding or removing a column therefore means adding or removing its parameter at
            ' exactly the matching spot.
            sSql = "update ipparam set ipc_billsep=?, ipn_cash=?, ipn_credit=?,  "
            ' String properties are wrapped in If(..., String.Empty) so a Nothing value is sent as
            ' an empty string; properties added without this wrapper, such as IPN_CASH, are sent
            ' as they are.
            odbcCmd.Parameters.AddWithValue("?", If(SaveDto.IPC_BILLSEP, String.Empty))
            odbcCmd.Parameters.AddWithValue("?", SaveDto.IPN_CASH)
            odbcCmd.Parameters.AddWithValue("?", SaveDto.IPN_CREDIT)
            sSql = sSql & "       ipn_compli=?, ipn_recp=?, ipn_arno=?,  "
            odbcCmd.Parameters.AddWithValue("?", SaveDto.IPN_COMPLI)
            odbcCmd.Parameters.AddWithValue("?", SaveDto.IPN_RECP)
            odbcCmd.Parameters.AddWithValue("?", SaveDto.IPN_ARNO)
            sSql = sSql & "       ipn_pettyno=?, ipn_part=?, ipc_advrec=?,  "
            odbcCmd.Parameters.AddWithValue("?", SaveDto.IPN_PETTYNO)
            odbcCmd.Parameters.AddWithValue("?", SaveDto.IPN_PART)
            odbcCmd.Parameters.AddWithValue("?", If(SaveDto.IPC_ADVREC, String.Empty))
            sSql = sSql & "       ipc_vscode=?, ipc_nucode=?, ipc_medccode=?,  "
            odbcCmd.Parameters.AddWithValue("?", If(SaveDto.IPC_VSCODE, String.Empty))
            odbcCmd.Parameters.AddWithValue("?", If(SaveDto.IPC_NUCODE, String.Empty))
            odbcCmd.Parameters.AddWithValue("?", If(SaveDto.IPC_MEDCCODE, String.Empty))
            sSql = sSql & "       ipc_ther=?, ipc_oper=?, ipc_anest=?,  "
            odbcCmd.Parameters.AddWithValue("?", If(SaveDto.IPC_THER, String.Empty))
            odbcCmd.Parameters.AddWithValue("?", If(SaveDto.IPC_OPER, String.Empty))
            odbcCmd.Parameters.AddWithValue("?", If(SaveDto.IPC_ANEST, String.Empty))
            sSql = sSql & "       ipc_anshour=?, ipc_medicine=?, ipc_pharmacy=?,  "
            odbcCmd.Parameters.AddWithValue("?", If(SaveDto.IPC_ANSHOUR, String.Empty))
            odbcCmd.Parameters.AddWithValue("?", If(SaveDto.IPC_MEDICINE, String.Empty))
            odbcCmd.Parameters.AddWithValue("?", If(SaveDto.IPC_PHARMACY, String.Empty))
            sSql = sSql & "       ipc_phcode=?, ipc_bill=?, ipc_telephone=?,  "
            odbcCmd.Parameters.AddWithValue("?", If(SaveDto.IPC_PHCODE, String.Empty))
            odbcCmd.Parameters.AddWithValue("?", If(SaveDto.IPC_BILL, String.Empty))
            odbcCmd.Parameters.AddWithValue("?", If(SaveDto.IPC_TELEPHONE, String.Empty))
            sSql = sSql & "       ipc_tlcode=?, ipc_fixhead=?, "
            odbcCmd.Parameters.AddWithValue("?", If(SaveDto.IPC_TLCODE, String.Empty))
            odbcCmd.Parameters.AddWithValue("?", If(SaveDto.IPC_FIXHEAD, String.Empty))
            ' ou_code is written from SaveDto.OU_CODE; the outlet list from RetrieveOutlet exposes
            ' the OU_CODE column.
            sSql = sSql & "       ou_code=?,  "
            odbcCmd.Parameters.AddWithValue("?", If(SaveDto.OU_CODE, String.Empty))
            sSql = sSql & "       ipc_surgery=?, ipc_recordpr=?,  "
            odbcCmd.Parameters.AddWithValue("?", If(SaveDto.IPC_SURGERY, String.Empty))
            odbcCmd.Parameters.AddWithValue("?", If(SaveDto.IPC_RECORDPR, String.Empty))
            sSql = sSql & "       ipc_codentry=?, ipc_bed=?, ipc_asst_reqd=?, ipn_days=?,  "
            odbcCmd.Parameters.AddWithValue("?", If(SaveDto.IPC_CODENTRY, String.Empty))
            odbcCmd.Parameters.AddWithValue("?", If(SaveDto.IPC_BED, String.Empty))
            odbcCmd.Parameters.AddWithValue("?", If(SaveDto.IPC_ASST_REQD, String.Empty))
            odbcCmd.Parameters.AddWithValue("?", SaveDto.IPN_DAYS)
            sSql = sSql & "       ipc_allhead=?, ipc_modidate=?, ipc_partreceipt=?,  "
            odbcCmd.Parameters.AddWithValue("?", If(SaveDto.IPC_ALLHEAD, String.Empty))
            odbcCmd.Parameters.AddWithValue("?", If(SaveDto.IPC_MODIDATE, String.Empty))
            odbcCmd.Parameters.AddWithValue("?", If(SaveDto.IPC_PARTRECEIPT, String.Empty))
            sSql = sSql & "       ipc_partbilladv=?, ipc_advdesc=?, "
            odbcCmd.Parameters.AddWithValue("?", If(SaveDto.IPC_PARTBILLADV, String.Empty))
            odbcCmd.Parameters.AddWithValue("?", If(SaveDto.IPC_ADVDESC, String.Empty))
            sSql = sSql & "       ipc_canteen=?,  "
            odbcCmd.Parameters.AddWithValue("?", If(SaveDto.IPC_CANTEEN, String.Empty))
            sSql = sSql & "       ipc_canteencode=?, ipc_ipno=?, ipd_lastipnumber=?,  "
            odbcCmd.Parameters.AddWithValue("?", If(SaveDto.IPC_CANTEENCODE, String.Empty))
            odbcCmd.Parameters.AddWithValue("?", If(SaveDto.IPC_IPNO, String.Empty))
            ' IPD_LASTIPNUMBER is passed without the If(...) wrapper, so its value goes to
            ' ipd_lastipnumber as given.
            odbcCmd.Parameters.AddWithValue("?", SaveDto.IPD_LASTIPNUMBER)
            sSql = sSql & "       disfixhead=?, ipc_docvisit_fee_in_bill=?, ipc_doc_vs_code=?,  "
            odbcCmd.Parameters.AddWithValue("?", If(SaveDto.DISFIXHEAD, String.Empty))
            odbcCmd.Parameters.AddWithValue("?", If(SaveDto.IPC_DOCVISIT_FEE_IN_BILL, String.Empty))
            odbcCmd.Parameters.AddWithValue("?", If(SaveDto.IPC_DOC_VS_CODE, String.Empty))
            sSql = sSql & "       srv_dateedit=?, ipc_cathead=?, sharesc_code=?,  "
            odbcCmd.Parameters.AddWithValue("?", If(SaveDto.SRV_DATEEDIT, String.Empty))
            odbcCmd.Parameters.AddWithValue("?", If(SaveDto.IPC_CATHEAD, String.Empty))
            odbcCmd.Parameters.AddWithValue("?", If(SaveDto.SHARESC_CODE, String.Empty))
            sSql = sSql & "       ipc_housekeeping=?, ipc_partph=?, ipc_partbl=?, ipc_modifyrate_visit=?,  "
            odbcCmd.Parameters.AddWithValue("?", If(SaveDto.IPC_HOUSEKEEPING, String.Empty))
            odbcCmd.Parameters.AddWithValue("?", If(SaveDto.IPC_PARTPH, String.Empty))
            odbcCmd.Parameters.AddWithValue("?", If(SaveDto.IPC_PARTBL, String.Empty))
            odbcCmd.Parameters.AddWithValue("?", If(SaveDto.IPC_MODIFYRATE_VISIT, String.Empty))
            sSql = sSql & "       ipc_docbill=?, ip_passreq=?,  "
            odbcCmd.Parameters.AddWithValue("?", If(SaveDto.IPC_DOCBILL, String.Empty))
            odbcCmd.Parameters.AddWithValue("?", If(SaveDto.IP_PASSREQ, String.Empty))
            sSql = sSql & "       ipscheme_procedurename=?,  "
            odbcCmd.Parameters.AddWithValue("?", If(SaveDto.IPSCHEME_PROCEDURENAME, String.Empty))
            sSql = sSql & "        ipc_pastry=?, ipc_staffscheme=?,  "
            odbcCmd.Parameters.AddWithValue("?", If(SaveDto.IPC_PASTRY, String.Empty))
            odbcCmd.Parameters.AddWithValue("?", If(SaveDto.IPC_STAFFSCHEME, String.Empty))
            sSql = sSql & "         ipc_ipmedret_aft_discharge=?,  "
            odbcCmd.Parameters.AddWithValue("?", If(SaveDto.IPC_IPMEDRET_AFT_DISCHARGE, String.Empty))
            ' IPN_CRDECROUND and, below, ipn_netdecround are bound from properties sent directly;
            ' RetrieveparamData returns 0 for these columns when they are null.
            sSql = sSql & "        ipc_svrtaxformedicine=?,IPN_CRDECROUND=?,  "
            odbcCmd.Parameters.AddWithValue("?", If(SaveDto.IPC_SVRTAXFORMEDICINE, String.Empty))
            odbcCmd.Parameters.AddWithValue("?", SaveDto.IPN_CRDECROUND)
            sSql = sSql & "         IPC_CASHTYPE=?,IPC_CREDITTYPE=?,IPC_COMPLITYPE=?,ipn_netdecround=?,  "
            odbcCmd.Parameters.AddWithValue("?", If(SaveDto.IPC_CASHTYPE, String.Empty))
            odbcCmd.Parameters.AddWithValue("?", If(SaveDto.IPC_CREDITTYPE, String.Empty))
            odbcCmd.Parameters.AddWithValue("?", If(SaveDto.IPC_COMPLITYPE, String.Empty))
            odbcCmd.Parameters.AddWithValue("?", SaveDto.IPN_NETDECROUND)
            sSql = sSql & "         IPC_NEXTDAYRENT_INAPPROX=?,  "
            odbcCmd.Parameters.AddWithValue("?", If(SaveDto.IPC_NEXTDAYRENT_INAPPROX, String.Empty))
            sSql = sSql & "         ipc_modifyrate_service =?,  "
            odbcCmd.Parameters.AddWithValue("?", If(SaveDto.IPC_MODIFYRATE_SERVICE, String.Empty))
            sSql = sSql & "         ipc_rndtype=?, ipc_round=?,ipc_iprecord=?,  "
            odbcCmd.Parameters.AddWithValue("?", If(SaveDto.IPC_RNDTYPE, String.Empty))
            odbcCmd.Parameters.AddWithValue("?", SaveDto.IPC_ROUND)
            odbcCmd.Parameters.AddWithValue("?", If(SaveDto.IPC_IPRECORD, String.Empty))
            sSql = sSql & "       ipc_preprintrecpt=?,IPN_IDLETIME=?,IPC_CURRENCYCONVERSION=?,IPC_ACCEPTDISCOUNTCATEGORY=?,  "
            odbcCmd.Parameters.AddWithValue("?", If(SaveDto.IPC_PREPRINTRECPT, String.Empty))
            odbcCmd.Parameters.AddWithValue("?", SaveDto.IPN_IDLETIME)
            odbcCmd.Parameters.AddWithValue("?", If(SaveDto.IPC_CURRENCYCONVERSION, String.Empty))
            odbcCmd.Parameters.AddWithValue("?", If(SaveDto.IPC_ACCEPTDISCOUNTCATEGORY, String.Empty))
            ' IPC_HALFDAYROOMRENT, IPN_MINHRFORHALFDAYRENT and IPN_MINHRFORFULLDAYRENT are the
            ' columns that RetrieveparamData reads with the defaults 'N', 0 and 2.
            sSql = sSql & "         IPC_GENDERWISEROOMALLOCATION=?,IPC_HALFDAYROOMRENT=?,IPN_MINHRFORHALFDAYRENT=?,  "
            odbcCmd.Parameters.AddWithValue("?", If(SaveDto.IPC_GENDERWISEROOMALLOCATION, String.Empty))
            odbcCmd.Parameters.AddWithValue("?", If(SaveDto.IPC_HALFDAYROOMRENT, String.Empty))
            odbcCmd.Parameters.AddWithValue("?", SaveDto.IPN_MINHRFORHALFDAYRENT)
            sSql = sSql & "        IPN_MINHRFORFULLDAYRENT=?,  "
            odbcCmd.Parameters.AddWithValue("?", SaveDto.IPN_MINHRFORFULLDAYRENT)
            sSql = sSql & "         IPC_NEWBORN_SACODE=?,ipc_deathdetls_discentry=?,  "
            odbcCmd.Parameters.AddWithValue("?", If(SaveDto.IPC_NEWBORN_SACODE, String.Empty))
            odbcCmd.Parameters.AddWithValue("?", If(SaveDto.IPC_DEATHDETLS_DISCENTRY, String.Empty))
            sSql = sSql & "          ipc_chief=?, ipc_1stasst=?, ipc_2ndasst=?, ipc_3rdasst=?,  ipc_anest2=?, ipc_guest=?,  "
            odbcCmd.Parameters.AddWithValue("?", If(SaveDto.IPC_CHIEF, String.Empty))
            odbcCmd.Parameters.AddWithValue("?", If(SaveDto.IPC_1STASST, String.Empty))
            odbcCmd.Parameters.AddWithValue("?", If(SaveDto.IPC_2NDASST, String.Empty))
            odbcCmd.Parameters.AddWithValue("?", If(SaveDto.IPC_3RDASST, String.Empty))
            odbcCmd.Parameters.AddWithValue("?", If(SaveDto.IPC_ANEST2, String.Empty))
            odbcCmd.Parameters.AddWithValue("?", If(SaveDto.IPC_GUEST, String.Empty))
            ' The last placeholder in this fragment, IPC_IDPROOFREQ, is bound from the property
            ' idproofreq, whose name differs from the column.
            sSql = sSql & "          ipc_anaes_final=?,ipc_oper_final=?,IPC_CHECKOUTPATH=?,IPC_TELEENABLE=?,IPC_IDPROOFREQ=?, "
            odbcCmd.Parameters.AddWithValue("?", If(SaveDto.IPC_ANAES_FINAL, String.Empty))
            odbcCmd.Parameters.AddWithValue("?", If(SaveDto.IPC_OPER_FINAL, String.Empty))
            odbcCmd.Parameters.AddWithValue("?", If(SaveDto.IPC_CHECKOUTPATH, String.Empty))
            odbcCmd.Parameters.AddWithValue("?", If(SaveDto.IPC_TELEENABLE, String.Empty))
            odbcCmd.Parameters.AddWithValue("?", If(SaveDto.idproofreq, String.Empty))
            sSql = sSql & "    IPC_ALLOCSETTLEMENTPOPUP=?,"
            odbcCmd.Parameters.AddWithValue("?", If(SaveDto.IPC_ALLOCSETTLEMENTPOPUP, String.Empty))
            sSql = sSql & "    IPC_ALLOC_DEFADVSEL=?,"
            odbcCmd.Parameters.AddWithValue("?", If(SaveDto.IPC_ALLOC_DEFADVSEL, String.Empty))
            ' These three columns are bound from properties named differently from the columns:
            ' doc_visitduradmission goes to IPC_CHECKVISIT_ADMISSION, IPC_AlertLimt goes to
            ' IPN_CASHALERTLIMIT and IPC_BlockLimt goes to IPN_CASHBLOCKLIMIT.
            sSql = sSql & "    IPC_CHECKVISIT_ADMISSION=?,IPN_CASHALERTLIMIT=?,IPN_CASHBLOCKLIMIT=?,"
            odbcCmd.Parameters.AddWithValue("?", If(SaveDto.doc_visitduradmission, String.Empty))
            odbcCmd.Parameters.AddWithValue("?", SaveDto.IPC_AlertLimt)
            odbcCmd.Parameters.AddWithValue("?", SaveDto.IPC_BlockLimt)
            ' IPC_REIPAPPROVAL, IPN_REIPHOURS and Ipn_Backdays take the next three positional
            ' parameters in that order.
            sSql = sSql & "    IPC_REIPAPPROVAL=?,IPN_REIPHOURS=?,Ipn_Backdays = ?, "
            odbcCmd.Parameters.AddWithValue("?", If(SaveDto.IPC_REIPAPPROVAL, String.Empty))
            odbcCmd.Parameters.AddWithValue("?", SaveDto.IPN_REIPHOURS)
            odbcCmd.Parameters.AddWithValue("?", SaveDto.Ipn_Backdays)
            ' This is the last SET item and has no trailing comma, so the WHERE fragment that
            ' follows yields valid SQL.
            sSql = sSql & "Ipc_TaxwithSlab = ? "
            odbcCmd.Parameters.AddWithValue("?", If(SaveDto.Ipc_Taxwithslab, String.Empty))
            ' The mh_code key is the final ? in the statement, so its parameter must stay the last
            ' one added, after every SET value.
            sSql = sSql & "   where mh_code = ? "
            odbcCmd.Parameters.AddWithValue("?", If(SaveDto.MH_CODE, String.Empty))
            odbcCmd.CommandText = sSql
            ' The affected-row count is not checked: if no ipparam row has this mh_code, nothing
            ' is updated, the method carries on, and it still returns True after the commit.
            odbcCmd.ExecuteNonQuery()
            ' The same command object is reused, so the ipparam parameters must be cleared;
            ' otherwise they would bind positionally to the hospital statement's placeholders.
            odbcCmd.Parameters.Clear()
            ' The hospital UPDATE has no WHERE clause, so these eight values are written to every
            ' row of the hospital table; RetrieveHospital likewise reads all rows.
            sSql = " update hospital set HOD_SERVICETAXPER=?, hoc_serviceregno=?, HOD_EDCESSAXPER=?, HOD_SHEDCESSAXPER=?, hoc_creditcardexpdt=?, "
            odbcCmd.Parameters.AddWithValue("?", SaveDto.HOD_SERVICETAXPER)
            odbcCmd.Parameters.AddWithValue("?", If(SaveDto.hoc_serviceregno, String.Empty))
            odbcCmd.Parameters.AddWithValue("?", SaveDto.HOD_EDCESSAXPER)
            odbcCmd.Parameters.AddWithValue("?", SaveDto.HOD_SHEDCESSAXPER)
            odbcCmd.Parameters.AddWithValue("?", If(SaveDto.hoc_creditcardexpdt, String.Empty))
            ' The three rounding values are added after the five values above, matching their
            ' placeholder order in the finished statement.
            sSql = sSql & "hon_servicetaxdecrnd=? , hon_edcesstaxdecrnd=?, hon_shedcesstaxdecrnd=? "
            odbcCmd.Parameters.AddWithValue("?", SaveDto.hon_servicetaxdecrnd)
            odbcCmd.Parameters.AddWithValue("?", SaveDto.hon_edcesstaxdecrnd)
            odbcCmd.Parameters.AddWithValue("?", SaveDto.hon_shedcesstaxdecrnd)
            odbcCmd.CommandText = sSql
            odbcCmd.ExecuteNonQuery()
            ' Clearing here leaves the Applog insert with no parameters, which fits because every
            ' value in that insert is written into the SQL text.
            odbcCmd.Parameters.Clear()

            sSql = " Insert Into Applog (Apc_Module,Apd_Date,Apc_Docno,Apd_Docdate,Apc_Type, "
            sSql += "Apc_Before,Apc_Action,Apc_After,Pt_No,Us_Code,Apc_Reason,Created_Us_Code, "
            sSql += "Apc_Mhcode,Apc_Machine,Apc_Osuser,Apc_Modulefrom) "
            sSql += "Values ('IP',Sysdate,Null,Sysdate,'Parameter Setting', "
            sSql += "Null, "
            sSql += "'M', "
            sSql += "Null, "
            sSql += "Null, "
            ' Session values are joined into the SQL text as quoted literals; a missing session
            ' key concatenates as an empty string, giving ''. The same UserCode goes into both
            ' Us_Code and Created_Us_Code.
            sSql = sSql & "'" & HttpContext.Current.Session("UserCode") & "', "
            sSql += "'Parameter Setting', "
            sSql = sSql & "'" & HttpContext.Current.Session("UserCode") & "', "
            ' Apc_Mhcode is filled from the session's HoCode, not from SaveDto.MH_CODE used by the
            ' ipparam update.
            sSql = sSql & "'" & HttpContext.Current.Session("HoCode") & "', "
            ' MachineName and UserName are those of the process running this code, that is the
            ' server side, not the browser user.
            sSql += "'" & System.Environment.MachineName & "', "
            sSql += "'" & System.Environment.UserName & "', "
            sSql += "'" & System.Reflection.Assembly.GetExecutingAssembly.GetName.Version.ToString(4) & "') "
            odbcCmd.CommandText = sSql
            odbcCmd.ExecuteNonQuery()

            ' Commit comes only after all three statements have run, so the ipparam change, the
            ' hospital change and the audit row become visible together.
            tran.Commit()
            conn.Close()
            Return True
        Catch ex As Exception
            ' Rollback undoes whichever of the three statements had already run, so a failed
            ' Applog insert also discards both updates.
            If tran IsNot Nothing Then
                If tran IsNot Nothing Then tran.Rollback()
            End If
            ' The error is logged after the rollback, with the same message format as the read
            ' methods.
            AppSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' False is the only failure signal; the exception is not rethrown, so callers cannot
            ' see why the save failed except through the log.
            Return False
        Finally
            ' Finally disposes the command and connection whether the method committed, rolled
            ' back, or failed before BeginTransaction.
            odbcCmd.Dispose()
            conn.Dispose()
        End Try
    End Function

End Class
