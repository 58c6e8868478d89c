' Reads and writes bills, advances and receipts, their lookup lists and settings, and generated
' serial numbers. Every public method builds its own AppSettings, opens its own OLE DB connection
' and runs one or a few SQL statements. It then returns a DataTable, a scalar string or a Boolean,
' so no connection or state carries over between calls. Values are bound through AddParameter as
' positional '?' marks, while dates are formatted with InvariantCulture and written into the SQL
' as TO_DATE text. Each method catches its own errors, logs them through
' AppSettings.SaveTextToFile along with HttpContext.Current.Request.RawUrl, and returns Nothing,
' False, "" or "False" instead, so it needs a live HTTP request. TRANSBLCKIPLOG rows are written
' by Inserttracklog, removed by Deletetracklog and looked up by Checksystem and
' CheckTransactionBlock, and only deleteIPreceipt groups its statements in a transaction.
Imports Microsoft.VisualBasic
Imports System
Imports System.Data
Imports System.Web
Imports System.Web.Security
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.WebControls.WebControl
Imports System.Web.UI.HtmlControls
Imports System.Data.OleDb
Imports Cylaza.Sysatro.CAS.Core
Imports System.Linq
''' <summary>
''' Has no fields, so instances carry nothing between calls and methods can be called in any order.
''' Each method owns the command and connection it creates and disposes both in its Finally block,
''' whichever path it leaves by.
''' </summary>
Public Class ReceiptEntryDAL

    '**  adds a positional parameter to the command
    Private Shared Sub AddParameter(ByVal cmd As System.Data.OleDb.OleDbCommand, ByVal value As Object)
        ' Nothing and DBNull both become an empty string before binding, so a missing session
        ' entry or an unset DTO property never reaches the provider as a null reference. For
        ' example, AddParameter(cmd, Nothing) binds "".
        If value Is Nothing OrElse IsDBNull(value) Then
            value = ""
        End If
        ' OLE DB ignores the "?" name and matches parameters to the '?' marks strictly by the
        ' order they were added. Callers must therefore add exactly one value per mark, in text
        ' order, even when the same value fills two marks.
        cmd.Parameters.AddWithValue("?", value)
    End Sub

    ''' <summary>
    ''' Returns True only when TRANSBLCKIPLOG has no row with module 'IP', screen 'IPRD' and the
    ''' given trc_pkslno. Any matching row gives False, and so does any error while querying, so
    ''' False alone does not separate an existing entry from a failure.
    ''' </summary>
    Public Function Checksystem(ByVal dmcslno As String) As Boolean

        '**  creates an instance of the AppSettings Class time
        Dim str_Conn As New AppSettings

        '**  delare a DB Connectin object
        Dim dbconn As New System.Data.OleDb.OleDbConnection

        '**  delare a SqlCommand Object
        Dim cmd As New System.Data.OleDb.OleDbCommand

        '**  delare a variablep for holding procedure's return value
        Dim tblRecinfo As New DataTable

        Dim strSQLQuery As String = ""

        Try

            '**  open database connection
            dbconn.ConnectionString = str_Conn.GetConnectionString()

            ' The connection is opened before it is attached to the command. If Open throws, the
            ' Catch logs the error and the Finally still disposes both objects.
            dbconn.Open()
            cmd.Connection = dbconn

            strSQLQuery = " SELECT trc_MACHINE, "
            strSQLQuery += "       trc_OSUSER, "
            strSQLQuery += "       trc_EDUSCODE, "
            ' None of the selected columns is read afterwards; only whether a row comes back
            ' decides the result, so the NVL expression needs no alias.
            strSQLQuery += "       NVL (trc_notrelease, 'N') "
            strSQLQuery += "  FROM transblckIPlog "
            strSQLQuery += " WHERE     trc_module = 'IP' "
            strSQLQuery += "       AND trc_screen = 'IPRD' "
            ' The serial is bound, not concatenated; the single AddParameter below fills this one
            ' mark.
            strSQLQuery += "       AND trc_pkslno = ? "
            cmd.CommandText = strSQLQuery
            AddParameter(cmd, dmcslno)

            '**  execute the command
            Using myDataReader1 As OleDbDataReader = cmd.ExecuteReader

                '**  load data into data table
                tblRecinfo.Load(myDataReader1)

            End Using

            ' Even one row means an entry already exists for this serial, so the check answers
            ' False.
            If tblRecinfo.Rows.Count > 0 Then
                Return False
            Else

                Return True
            End If



        Catch ex As Exception

            '**  Save Error Log
            str_Conn.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")

            ' An error gives the same False as an existing entry, so a caller that treats False as
            ' blocked also blocks when the database cannot be reached.
            Return False

        Finally

            '**  release memory
            cmd.Dispose()
            ' Finally runs after the Return value inside Try is fixed, so disposal happens on
            ' every path. Disposing also closes the connection, which is why this method never
            ' calls Close itself.
            dbconn.Dispose()

        End Try

    End Function

    ''' <summary>
    ''' Returns the value FN_GETFINYEAR gives for the database's current date as a string, or
    ''' Nothing after logging if the call or the conversion fails.
    ''' </summary>
    Public Function GEN_FINYEAR() As String

        '**  creates an instance of the AppSettings Class time
        Dim str_Conn As New AppSettings

        '**  delare a DB Connectin object
        Dim dbconn As New System.Data.OleDb.OleDbConnection

        '**  delare a SqlCommand Object
        Dim cmd As New System.Data.OleDb.OleDbCommand
        ' Filled from ExecuteScalar's Object result by an implicit conversion. A DBNull value
        ' cannot become a String and throws here, which the Catch turns into Nothing.
        Dim retinfo As String

        Dim strSQLQuery As String = ""

        Try

            '**  open database connection
            dbconn.ConnectionString = str_Conn.GetConnectionString()

            dbconn.Open()
            cmd.Connection = dbconn


            ' sysdate is read on the database server, so the result follows the database clock
            ' rather than the web server's. Selecting from dual always yields exactly one row.
            strSQLQuery = "select FN_GETFINYEAR(sysdate) from dual"
            cmd.CommandText = strSQLQuery


            '**  execute the command
            retinfo = cmd.ExecuteScalar()

            ' Close before Return duplicates the Dispose in Finally. Disposing a connection that
            ' is already closed does nothing more, so the pair can stay as it is.
            dbconn.Close()

            Return retinfo

        Catch ex As Exception

            '**  Save Error Log
            str_Conn.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")

            Return Nothing

        Finally

            '**  release memory
            cmd.Dispose()
            dbconn.Dispose()

        End Try

    End Function

    ''' <summary>
    ''' Returns the serial produced by GEN_RECP_SLNO for the database's current year and the given
    ''' mhcode, or Nothing after logging on error. The numbering itself happens inside that database
    ''' function, and no transaction surrounds the call here.
    ''' </summary>
    Public Function GEN_IRCSLNO(ByVal mhcode As String) As String

        '**  creates an instance of the AppSettings Class time
        Dim str_Conn As New AppSettings

        '**  delare a DB Connectin object
        Dim dbconn As New System.Data.OleDb.OleDbConnection

        '**  delare a SqlCommand Object
        Dim cmd As New System.Data.OleDb.OleDbCommand
        Dim retinfo As String

        Dim strSQLQuery As String = ""

        Try

            '**  open database connection
            dbconn.ConnectionString = str_Conn.GetConnectionString()

            dbconn.Open()
            cmd.Connection = dbconn


            ' TO_CHAR(SYSDATE, 'YYYY') supplies the year as four-digit text from the database
            ' clock, so only mhcode is bound and one AddParameter follows.
            strSQLQuery = "select GEN_RECP_SLNO(TO_CHAR(SYSDATE, 'YYYY') ,?) from dual"
            cmd.CommandText = strSQLQuery
            AddParameter(cmd, mhcode)


            '**  execute the command
            retinfo = cmd.ExecuteScalar()

            dbconn.Close()

            Return retinfo

        Catch ex As Exception

            '**  Save Error Log
            str_Conn.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")

            ' A failure returns Nothing rather than "". In VB, Nothing = "" still compares True,
            ' but calling .Length or .Trim on the result would throw.
            Return Nothing

        Finally

            '**  release memory
            cmd.Dispose()
            dbconn.Dispose()

        End Try

    End Function

    ''' <summary>
    ''' Returns the value of GEN_RECEIPT_NO_JJ for the given ipcncode, or Nothing after logging on
    ''' any error.
    ''' </summary>
    Public Function GEN_RECEIPT_NO(ByVal ipcncode As String) As String

        '**  creates an instance of the AppSettings Class time
        Dim str_Conn As New AppSettings

        '**  delare a DB Connectin object
        Dim dbconn As New System.Data.OleDb.OleDbConnection

        '**  delare a SqlCommand Object
        Dim cmd As New System.Data.OleDb.OleDbCommand
        Dim retinfo As String

        Dim strSQLQuery As String = ""

        Try

            '**  open database connection
            dbconn.ConnectionString = str_Conn.GetConnectionString()

            dbconn.Open()
            cmd.Connection = dbconn


            ' The first argument is a fixed literal in the SQL text. Only the second is a
            ' placeholder, bound to ipcncode below.
            strSQLQuery = "select GEN_RECEIPT_NO_JJ('',?) from dual"
            cmd.CommandText = strSQLQuery
            AddParameter(cmd, ipcncode)


            '**  execute the command
            retinfo = cmd.ExecuteScalar()

            dbconn.Close()

            Return retinfo

        Catch ex As Exception

            '**  Save Error Log
            str_Conn.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")

            Return Nothing

        Finally

            '**  release memory
            cmd.Dispose()
            dbconn.Dispose()

        End Try

    End Function

    ''' <summary>
    ''' Lists non-cancelled DISBILLMAST rows dated on or between the two days, newest first, each
    ''' joined to its IPADMISS row by ip_no. Each row carries a display name, a text label for
    ''' dmc_cacr and the total discount from that bill's receipts.
    ''' </summary>
    Public Function GetIpAdmiss(ByVal fromdate As DateTime, ByVal todate As DateTime) As DataTable

        '**  creates an instance of the AppSettings Class time
        Dim str_Conn As New AppSettings

        '**  delare a DB Connectin object
        Dim dbconn As New System.Data.OleDb.OleDbConnection

        '**  delare a SqlCommand Object
        Dim cmd As New System.Data.OleDb.OleDbCommand

        '**  delare a variablep for holding procedure's return value
        Dim dtifpat As New DataTable

        Dim strSQLQuery As String = ""

        Try

            '**  open database connection
            dbconn.ConnectionString = str_Conn.GetConnectionString()

            dbconn.Open()
            cmd.Connection = dbconn


            ' The name column is initcap of the salutation alias for the admission's sa_code, a
            ' dot and the patient name. When no salutation row matches, the alias is NULL and ||
            ' treats it as empty, leaving '.' followed by the name.
            strSQLQuery = " SELECT IPADMISS.IPD_DISC, DISBILLMAST.IP_NO, DISBILLMAST.PT_NO,DISBILLMAST.DM_NO,initcap((select salutation.sac_alias from salutation where salutation.sa_code = ipadmiss.sa_code ) || '.' || ipadmiss.ptc_ptname ) PTC_PTNAME,    "
            strSQLQuery += " DISBILLMAST.DMD_DATE, DISBILLMAST.DMC_SLNO,DISBILLMAST.dmc_cancel,DISBILLMAST.DMN_NETAMT,DISBILLMAST.dmc_cacr , "
            ' dmc_cacr 'C' becomes 'Cash' and 'R' becomes 'Credit'. Every other value, including
            ' NULL, fails both WHEN tests and becomes 'PartBill'.
            strSQLQuery += " case when DISBILLMAST.dmc_cacr='C' then 'Cash'  "
            strSQLQuery += " when DISBILLMAST.dmc_cacr='R'  then 'Credit' "
            strSQLQuery += " else 'PartBill' end dmccacr ,"
            ' Discount sums IRN_DISCOUNT over receipts with the same dmc_slno, excluding type 'A'
            ' and cancelled receipts. The outer Nvl turns the NULL of an empty SUM into 0.
            ' Example: two live receipts with discounts 50 and NULL give 50, and a bill with no
            ' receipts gives 0.
            strSQLQuery += "  Nvl((select sum ( nvl ( IRN_DISCOUNT , 0 ) ) IrnDiscount  from IPRECEIPT  "
            strSQLQuery += " where dmc_slno = DISBILLMAST.dmc_slno and dmc_type <> 'A' and irc_cancel is null ),0 ) Discount "
            ' Both bounds are written into the SQL text. todate's time is dropped and replaced by
            ' 23:59:59, and fromdate's by 00:00:00, so whole days are selected whatever the times
            ' passed in. InvariantCulture keeps '/' and ':' as the separators, so the text matches
            ' the 'dd/MM/yyyy hh24:mi:ss' mask under any server culture.
            strSQLQuery += "  FROM DISBILLMAST, IPADMISS WHERE ( DISBILLMAST.ip_no = IPADMISS.ip_no ) and (DISBILLMAST.dmd_date) <= TO_DATE('" & todate.ToString("dd/MM/yyyy 23:59:59", System.Globalization.CultureInfo.InvariantCulture) & "', 'dd/MM/yyyy hh24:mi:ss') and (DISBILLMAST.dmd_date) >= TO_DATE('" & fromdate.ToString("dd/MM/yyyy 00:00:00", System.Globalization.CultureInfo.InvariantCulture) & "', 'dd/MM/yyyy hh24:mi:ss')  "
            ' Cancelled bills are left out here, and DMD_DATE DESC puts the latest bill first.
            strSQLQuery += "  AND DISBILLMAST.DMC_CANCEL IS NULL ORDER BY  DISBILLMAST.DMD_DATE DESC"
            cmd.CommandText = strSQLQuery

            '**  execute the command
            Using myDataReader1 As OleDbDataReader = cmd.ExecuteReader

                '**  load data into data table
                dtifpat.Load(myDataReader1)

            End Using
            ' The table is returned after Close because DataTable.Load copied every row while the
            ' reader was still open.
            dbconn.Close()
            Return dtifpat

        Catch ex As Exception

            '**  Save Error Log
            str_Conn.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")

            Return Nothing

        Finally

            '**  release memory
            cmd.Dispose()
            dbconn.Dispose()

        End Try

    End Function

    ''' <summary>
    ''' Lists IPADVANCE rows whose ARD_DATE falls on or between the two days, newest first, joined
    ''' to IPADMISS for the patient number and display name. Cancelled advances are not filtered
    ''' out; their ARC_cancel value comes back with them.
    ''' </summary>
    Public Function GetIpAdvance(ByVal fromdate As DateTime, ByVal todate As DateTime) As DataTable

        '**  creates an instance of the AppSettings Class time
        Dim str_Conn As New AppSettings

        '**  delare a DB Connectin object
        Dim dbconn As New System.Data.OleDb.OleDbConnection

        '**  delare a SqlCommand Object
        Dim cmd As New System.Data.OleDb.OleDbCommand

        '**  delare a variablep for holding procedure's return value
        Dim dtifpat As New DataTable

        Dim strSQLQuery As String = ""

        Try

            '**  open database connection
            dbconn.ConnectionString = str_Conn.GetConnectionString()

            dbconn.Open()
            cmd.Connection = dbconn


            strSQLQuery = "   SELECT  IPADVANCE.IP_NO,IPADMISS.PT_NO,IPADVANCE.AR_NO, initcap((select salutation.sac_alias from salutation where salutation.sa_code = ipadmiss.sa_code ) || '.' || ipadmiss.ptc_ptname ) PTC_PTNAME, IPADVANCE.ARD_DATE,IPADVANCE.AR_SLNO, IPADVANCE.ARC_cancel,    "
            strSQLQuery += "IPADVANCE.ARN_AMOUNT,IPADVANCE.ARC_TYPE, "
            ' ARC_TYPE 'C' maps to 'Cash' and 'Q' to 'Cheque/DD'. Any other value, including NULL,
            ' maps to 'Credit Card'.
            strSQLQuery += " case when IPADVANCE.ARC_TYPE='C' then 'Cash'  "
            strSQLQuery += " when IPADVANCE.ARC_TYPE='Q'  then 'Cheque/DD' "
            strSQLQuery += " else 'Credit Card' end ARCTYPE "
            ' Uses the same whole-day window as GetIpAdmiss: todate is pinned to 23:59:59 and
            ' fromdate to 00:00:00, in invariant dd/MM/yyyy form.
            strSQLQuery += " FROM IPADVANCE, IPADMISS   WHERE ( IPADVANCE.ip_no = IPADMISS.ip_no )  and IPADVANCE.ARD_DATE<=TO_DATE('" & todate.ToString("dd/MM/yyyy 23:59:59", System.Globalization.CultureInfo.InvariantCulture) & "', 'dd/MM/yyyy hh24:mi:ss') and IPADVANCE.ARD_DATE>=TO_DATE('" & fromdate.ToString("dd/MM/yyyy 00:00:00", System.Globalization.CultureInfo.InvariantCulture) & "', 'dd/MM/yyyy hh24:mi:ss')   order by  IPADVANCE.ARD_DATE desc "
            cmd.CommandText = strSQLQuery

            '**  execute the command
            Using myDataReader1 As OleDbDataReader = cmd.ExecuteReader

                '**  load data into data table
                dtifpat.Load(myDataReader1)

            End Using
            dbconn.Close()

            Return dtifpat

        Catch ex As Exception

            '**  Save Error Log
            str_Conn.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")

            Return Nothing

        Finally

            '**  release memory
            cmd.Dispose()
            dbconn.Dispose()

        End Try

    End Function

    ''' <summary>
    ''' Returns one mhcode's receipts dated within the two days, built from two UNION ALL branches.
    ''' The first branch takes bill number and date from DISBILLMAST; the second, for type 'A',
    ''' takes them from IPADVANCE. Result column names come from the first branch, so in advance
    ''' rows DM_NO holds Ar_No and DMD_DATE holds ArD_DATE.
    ''' </summary>
    Public Function GetIpReceipt(ByVal mhcode As String, ByVal fromdate As DateTime, ByVal todate As DateTime) As DataTable

        '**  creates an instance of the AppSettings Class time
        Dim str_Conn As New AppSettings

        '**  delare a DB Connectin object
        Dim dbconn As New System.Data.OleDb.OleDbConnection

        '**  delare a SqlCommand Object
        Dim cmd As New System.Data.OleDb.OleDbCommand

        '**  delare a variablep for holding procedure's return value
        Dim dtiprecp As New DataTable

        Dim strSQLQuery As String = ""

        Try

            '**  open database connection
            dbconn.ConnectionString = str_Conn.GetConnectionString()

            dbconn.Open()
            cmd.Connection = dbconn

            strSQLQuery = " SELECT IPRECEIPT.IR_NO,IPRECEIPT.IRC_SLNO,IPRECEIPT.IRD_DATE,IPRECEIPT.DMC_SLNO,"
            ' Adds the seven payment columns as stored, so a NULL in any one makes this SQL sum
            ' NULL. With all seven present, 500 cash, 200 card and zeros elsewhere give 700.
            strSQLQuery += "DISBILLMAST.DM_NO,(IPRECEIPT.IRN_AMOUNT + IPRECEIPT.IRN_CHEQUE + IPRECEIPT.IRN_CARD + IPRECEIPT.IRN_NEFT +  "
            strSQLQuery += "IPRECEIPT.IRN_BALANCE + IPRECEIPT.IRN_REFCHEQ + IPRECEIPT.IRN_REFCARD) IRN_AMOUNT,IPRECEIPT.IRC_CANCEL,   "
            strSQLQuery += "IPRECEIPT.IRC_DESC, IPRECEIPT.PT_NO, initcap ((select salutation.sac_alias from salutation where salutation.sa_code = patient.sa_code) || '.' || patient.ptc_ptname) ptc_ptname, IPRECEIPT.DMC_TYPE, users.usc_name,"
            strSQLQuery += "USERS.US_CODE, DISBILLMAST.DMD_DATE "
            strSQLQuery += "FROM IPRECEIPT, PATIENT, users, DISBILLMAST "
            strSQLQuery += "where PATIENT.PT_NO = IPRECEIPT.PT_NO And  IPRECEIPT.us_code = users.us_code "
            ' First of the two mhcode marks; the second sits in the advance branch, which is why
            ' the same value is bound twice below.
            strSQLQuery += "and IPRECEIPT.ipc_mhcode = ? And IPRECEIPT.DMC_SLNO= DISBILLMAST.DMC_SLNO "
            ' A receipt with Dmc_type 'A' appears only in the second branch. Any other non-NULL
            ' type appears only in this one, joined to DISBILLMAST on DMC_SLNO.
            strSQLQuery += "and IPRECEIPT.Dmc_type <> 'A' "

            ' Same whole-day window on ird_date as the other list methods, written as text, so it
            ' takes no placeholder.
            strSQLQuery += "and ird_date>=TO_DATE('" & fromdate.ToString("dd/MM/yyyy 00:00:00 ", System.Globalization.CultureInfo.InvariantCulture) & "', 'dd/MM/yyyy hh24:mi:ss') "
            strSQLQuery += "and ird_date<=TO_DATE('" & todate.ToString("dd/MM/yyyy 23:59:59", System.Globalization.CultureInfo.InvariantCulture) & "', 'dd/MM/yyyy hh24:mi:ss') "

            ' This branch alone drops receipts whose Nvl-ed payment total is zero or below; the
            ' advance branch has no such filter.
            strSQLQuery += "and nvl( (Nvl(IPRECEIPT.IRN_AMOUNT,0) + Nvl(IPRECEIPT.IRN_CHEQUE,0) + Nvl(IPRECEIPT.IRN_CARD,0) + Nvl(IPRECEIPT.IRN_NEFT,0) + "
            strSQLQuery += "Nvl(IPRECEIPT.IRN_BALANCE,0) + Nvl(IPRECEIPT.IRN_REFCHEQ,0) + Nvl(IPRECEIPT.IRN_REFCARD,0)),0) > 0"


            strSQLQuery += "Union All "
            ' Advance branch: an 'A' receipt's DMC_SLNO is matched to Ipadvance.Ar_Slno. The name
            ' here is the plain patient name, without salutation or initcap.
            strSQLQuery += "SELECT IPRECEIPT.IR_NO,IPRECEIPT.IRC_SLNO,IPRECEIPT.IRD_DATE,IPRECEIPT.DMC_SLNO,"
            strSQLQuery += "IPadvance.Ar_No,(IPRECEIPT.IRN_AMOUNT + IPRECEIPT.IRN_CHEQUE + IPRECEIPT.IRN_CARD + IPRECEIPT.IRN_NEFT +  "
            strSQLQuery += "IPRECEIPT.IRN_BALANCE + IPRECEIPT.IRN_REFCHEQ + IPRECEIPT.IRN_REFCARD) IRN_AMOUNT,IPRECEIPT.IRC_CANCEL,   "
            strSQLQuery += "IPRECEIPT.IRC_DESC, IPRECEIPT.PT_NO, PATIENT.ptc_ptname, IPRECEIPT.DMC_TYPE, users.usc_name,"
            strSQLQuery += "USERS.US_CODE, IPadvance.ArD_DATE "
            strSQLQuery += "FROM IPRECEIPT, PATIENT, users, Ipadvance "
            strSQLQuery += "where PATIENT.PT_NO = IPRECEIPT.PT_NO And IPRECEIPT.us_code = users.us_code "
            strSQLQuery += "and IPRECEIPT.ipc_mhcode = ? And IPRECEIPT.DMC_SLNO= Ipadvance.Ar_Slno  "
            strSQLQuery += "and IPRECEIPT.Dmc_type = 'A' "

            strSQLQuery += "and ird_date>=TO_DATE('" & fromdate.ToString("dd/MM/yyyy 00:00:00 ", System.Globalization.CultureInfo.InvariantCulture) & "', 'dd/MM/yyyy hh24:mi:ss') "
            strSQLQuery += "and ird_date<=TO_DATE('" & todate.ToString("dd/MM/yyyy 23:59:59", System.Globalization.CultureInfo.InvariantCulture) & "', 'dd/MM/yyyy hh24:mi:ss') "
            ' The positions refer to the combined result: column 3 is IRD_DATE, latest first, and
            ' ties are ordered by column 1, IR_NO, ascending.
            strSQLQuery += "ORDER BY 3 desc ,1  asc"
            cmd.CommandText = strSQLQuery
            ' Bound twice, once per branch, in the order the two marks appear in the text.
            AddParameter(cmd, mhcode)
            AddParameter(cmd, mhcode)
            '**  execute the command
            Using myDataReader3 As OleDbDataReader = cmd.ExecuteReader

                '**  load data into data table
                dtiprecp.Load(myDataReader3)

            End Using
            dbconn.Close()

            Return dtiprecp

        Catch ex As Exception

            '**  Save Error Log
            str_Conn.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")

            Return Nothing

        Finally

            '**  release memory
            cmd.Dispose()
            dbconn.Dispose()

        End Try

    End Function

    ''' <summary>
    ''' Looks up a bill by dm_no on one calendar day, restricted to a dmc_cacr value, to
    ''' non-cancelled rows and to the MH_CODE held in Session("HoCode"). Amounts come back with Nvl
    ''' defaults of 0, and cu_code defaults to '0'.
    ''' </summary>
    Public Function Getdatacash(ByVal bilno As String, ByVal type As String, ByVal billdate As DateTime) As DataTable

        '**  creates an instance of the AppSettings Class time
        Dim str_Conn As New AppSettings

        '**  delare a DB Connectin object
        Dim dbconn As New System.Data.OleDb.OleDbConnection

        '**  delare a SqlCommand Object
        Dim cmd As New System.Data.OleDb.OleDbCommand

        '**  delare a variablep for holding procedure's return value
        Dim dtcash As New DataTable

        Dim strSQLQuery As String = ""

        Try

            '**  open database connection
            dbconn.ConnectionString = str_Conn.GetConnectionString()

            dbconn.Open()
            cmd.Connection = dbconn


            ' The fourth column adds dmn_recvd and the two collected-charge columns but has no
            ' alias. Its DataTable column name is therefore whatever the provider reports for the
            ' expression, and reading it by position avoids depending on that name. Example: 1000
            ' received with 50 and 10 collected gives 1060.
            strSQLQuery = " select dmc_slno , nvl ( DMN_NETAMT , 0 ) dmnnetamnt, nvl ( DMN_finalPTPAYABLE , 0 ) finalpayable , NVL ( dmn_recvd , 0 ) + NVL ( DMN_SALESTAXCHCOLL , 0 ) + NVL ( DMN_CESSCHCOLL , 0 )  ,  "
            strSQLQuery += "ip_no , dmc_close , nvl ( cu_code , '0' ) cucude , nvl ( DMN_ADVANCECH , 0 ) advancech , nvl ( DMN_SALESTAXCH , 0 ) salestaxch , nvl ( DMN_CESSCH , 0 ) cessch,NVL(DMN_FINALCREDIT,0) DMN_CREDIT, "
            strSQLQuery += "NVL(DMN_ADVANCECR,0) AdvanceCr from disbillmast where dm_no =? and  "
            ' Both ends of BETWEEN use billdate, giving 00:00:00 to 23:59:59 of that day. This
            ' text takes no placeholder, so the three bound values line up with dm_no, dmc_cacr
            ' and MH_CODE in that order.
            strSQLQuery += "dmd_date between  TO_DATE('" & billdate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00', 'dd/MM/yyyy hh24:mi:ss') and TO_DATE('" & billdate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59', 'dd/MM/yyyy hh24:mi:ss') "
            strSQLQuery += " and dmc_cacr =? AND DISBILLMAST.DMC_CANCEL   IS NULL  "
            strSQLQuery += " and MH_CODE=?"
            cmd.CommandText = strSQLQuery
            AddParameter(cmd, bilno)
            AddParameter(cmd, type)
            ' Passed without ToString, so a missing HoCode becomes Nothing and AddParameter binds
            ' "". GetBankDetails and GetSwipMachine, which call ToString, would throw instead.
            AddParameter(cmd, HttpContext.Current.Session("HoCode"))

            '**  execute the command
            Using myDataReader3 As OleDbDataReader = cmd.ExecuteReader

                '**  load data into data table
                dtcash.Load(myDataReader3)

            End Using
            dbconn.Close()

            Return dtcash

        Catch ex As Exception

            '**  Save Error Log
            str_Conn.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")

            Return Nothing

        Finally

            '**  release memory
            cmd.Dispose()
            dbconn.Dispose()

        End Try

    End Function

    ''' <summary>
    ''' Returns the IPADMISS row for one ip_no with name, sa_code, salutation alias, patient number
    ''' and mobile. An unknown ip_no gives an empty table, not Nothing.
    ''' </summary>
    Public Function GetPatDetcash(ByVal ipno As String) As DataTable

        '**  creates an instance of the AppSettings Class time
        Dim str_Conn As New AppSettings

        '**  delare a DB Connectin object
        Dim dbconn As New System.Data.OleDb.OleDbConnection

        '**  delare a SqlCommand Object
        Dim cmd As New System.Data.OleDb.OleDbCommand

        '**  delare a variablep for holding procedure's return value
        Dim dtcash As New DataTable

        Dim strSQLQuery As String = ""

        Try

            '**  open database connection
            dbconn.ConnectionString = str_Conn.GetConnectionString()

            dbconn.Open()
            cmd.Connection = dbconn


            ' The scalar subquery may find at most one salutation per sa_code. A second match
            ' raises a database error, which is logged and turns the result into Nothing.
            strSQLQuery = " select ptc_ptname , sa_code ,(select sac_alias from salutation where  "
            strSQLQuery += "sa_code= ipadmiss.sa_code) sacalias, pt_no,PTC_MOBILE from ipadmiss where ip_no =? "
            cmd.CommandText = strSQLQuery
            AddParameter(cmd, ipno)

            '**  execute the command
            Using myDataReader3 As OleDbDataReader = cmd.ExecuteReader

                '**  load data into data table
                dtcash.Load(myDataReader3)

            End Using
            dbconn.Close()

            Return dtcash

        Catch ex As Exception

            '**  Save Error Log
            str_Conn.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")

            Return Nothing

        Finally

            '**  release memory
            cmd.Dispose()
            dbconn.Dispose()

        End Try

    End Function

    ''' <summary>
    ''' Totals the non-cancelled receipts of types other than 'A' posted to one dmc_slno: discount,
    ''' net received, collected sales tax and collected cess.
    ''' </summary>
    Public Function GetDmslnocash(ByVal dmcslno As String) As DataTable

        '**  creates an instance of the AppSettings Class time
        Dim str_Conn As New AppSettings

        '**  delare a DB Connectin object
        Dim dbconn As New System.Data.OleDb.OleDbConnection

        '**  delare a SqlCommand Object
        Dim cmd As New System.Data.OleDb.OleDbCommand

        '**  delare a variablep for holding procedure's return value
        Dim dtcash As New DataTable

        Dim strSQLQuery As String = ""

        Try

            '**  open database connection
            dbconn.ConnectionString = str_Conn.GetConnectionString()

            dbconn.Open()
            cmd.Connection = dbconn


            ' rcvdAmnt is the sum of cash, cheque, card and NEFT minus the sum of balance and the
            ' two refund columns. Example: receipts with 1000 cash and 500 card, one of them
            ' carrying a balance of 100, give 1000 + 500 - 100 = 1400.
            strSQLQuery = " select sum ( nvl ( IRN_DISCOUNT , 0 ) ) IrnDiscount , sum ( nvl ( IRN_AMOUNT , 0 ) ) + sum ( nvl ( IRN_CHEQUE , 0 ) )  "
            strSQLQuery += "+ sum ( nvl ( IRN_CARD , 0 ) ) + sum ( nvl ( IRN_NEFT , 0 ) ) - sum ( nvl ( IRN_BALANCE , 0 ) + nvl ( IRN_REFCHEQ , 0 ) + nvl ( IRN_REFCARD , 0 ) ) rcvdAmnt ,  "
            ' An aggregate without GROUP BY always returns exactly one row. When no receipt
            ' matches, each SUM is NULL rather than 0, so the caller gets a single row of DBNull
            ' values.
            strSQLQuery += "sum ( NVL ( IRN_SALETAXCOLL , 0 ) ) salestaxcol , SUM ( NVL ( IRN_CESSCOLL , 0 ) ) cesscol from IPRECEIPT where dmc_slno =? and dmc_type <> 'A' and irc_cancel is null  "
            cmd.CommandText = strSQLQuery
            AddParameter(cmd, dmcslno)

            '**  execute the command
            Using myDataReader3 As OleDbDataReader = cmd.ExecuteReader

                '**  load data into data table
                dtcash.Load(myDataReader3)

            End Using
            dbconn.Close()

            Return dtcash

        Catch ex As Exception

            '**  Save Error Log
            str_Conn.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")

            Return Nothing

        Finally

            '**  release memory
            cmd.Dispose()
            dbconn.Dispose()

        End Try

    End Function

    ''' <summary>
    ''' Returns DISCOUNTAUTHORITY rows with DAC_STATUS 'Y', sorted by description, as code,
    ''' description and alias. A NULL status is not equal to 'Y', so those rows are excluded too.
    ''' </summary>
    Public Function GetAuthority() As DataTable

        '**  creates an instance of the AppSettings Class time
        Dim str_Conn As New AppSettings

        '**  delare a DB Connectin object
        Dim dbconn As New System.Data.OleDb.OleDbConnection

        '**  delare a SqlCommand Object
        Dim cmd As New System.Data.OleDb.OleDbCommand

        '**  delare a variablep for holding procedure's return value
        Dim dtauth As New DataTable

        Dim strSQLQuery As String = ""

        Try

            '**  open database connection
            dbconn.ConnectionString = str_Conn.GetConnectionString()

            dbconn.Open()
            cmd.Connection = dbconn


            strSQLQuery = " SELECT DISCOUNTAUTHORITY.DA_CODE, DISCOUNTAUTHORITY.DAC_DESC, DISCOUNTAUTHORITY.DAC_ALIAS FROM DISCOUNTAUTHORITY  "
            strSQLQuery += "WHERE DISCOUNTAUTHORITY.DAC_STATUS = 'Y' ORDER BY DISCOUNTAUTHORITY.DAC_DESC ASC   "
            cmd.CommandText = strSQLQuery

            '**  execute the command
            Using myDataReader4 As OleDbDataReader = cmd.ExecuteReader

                '**  load data into data table
                dtauth.Load(myDataReader4)

            End Using
            dbconn.Close()

            Return dtauth

        Catch ex As Exception

            '**  Save Error Log
            str_Conn.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")

            Return Nothing

        Finally

            '**  release memory
            cmd.Dispose()
            dbconn.Dispose()

        End Try

    End Function

    ''' <summary>
    ''' Same pattern as GetAuthority for DISCOUNTCATEGORY: only rows with DCC_STATUS 'Y', sorted by
    ''' DCC_DESC.
    ''' </summary>
    Public Function GetCategory() As DataTable

        '**  creates an instance of the AppSettings Class time
        Dim str_Conn As New AppSettings

        '**  delare a DB Connectin object
        Dim dbconn As New System.Data.OleDb.OleDbConnection

        '**  delare a SqlCommand Object
        Dim cmd As New System.Data.OleDb.OleDbCommand

        '**  delare a variablep for holding procedure's return value
        Dim dtcat As New DataTable

        Dim strSQLQuery As String = ""

        Try

            '**  open database connection
            dbconn.ConnectionString = str_Conn.GetConnectionString()

            dbconn.Open()
            cmd.Connection = dbconn


            strSQLQuery = " SELECT DISCOUNTCATEGORY.DC_CODE, DISCOUNTCATEGORY.DCC_DESC, DISCOUNTCATEGORY.DCC_ALIAS FROM DISCOUNTCATEGORY WHERE  "
            strSQLQuery += "DISCOUNTCATEGORY.DCC_STATUS = 'Y' ORDER BY DISCOUNTCATEGORY.DCC_DESC ASC    "
            cmd.CommandText = strSQLQuery

            '**  execute the command
            Using myDataReader4 As OleDbDataReader = cmd.ExecuteReader

                '**  load data into data table
                dtcat.Load(myDataReader4)

            End Using
            dbconn.Close()

            Return dtcat

        Catch ex As Exception

            '**  Save Error Log
            str_Conn.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")

            Return Nothing

        Finally

            '**  release memory
            cmd.Dispose()
            dbconn.Dispose()

        End Try

    End Function

    ''' <summary>
    ''' Returns BANKMAST rows with BKC_STATUS 'Y' for the BKC_MHCODE taken from Session("HoCode").
    ''' </summary>
    Public Function GetBankDetails() As DataTable

        '**  creates an instance of the AppSettings Class time
        Dim str_Conn As New AppSettings

        '**  delare a DB Connectin object
        Dim dbconn As New System.Data.OleDb.OleDbConnection

        '**  delare a SqlCommand Object
        Dim cmd As New System.Data.OleDb.OleDbCommand

        '**  delare a variablep for holding procedure's return value
        Dim dtcat As New DataTable

        Dim strSQLQuery As String = ""

        Try

            '**  open database connection
            dbconn.ConnectionString = str_Conn.GetConnectionString()

            dbconn.Open()
            cmd.Connection = dbconn


            strSQLQuery = " select BKC_CODE, BKC_DESC from BANKMAST where BKC_STATUS='Y' and BKC_MHCODE=? "
            cmd.CommandText = strSQLQuery
            ' ToString on a missing session entry throws NullReferenceException, which the Catch
            ' logs and turns into Nothing. Trim removes padding, so a session value with spaces
            ' still compares equal.
            AddParameter(cmd, HttpContext.Current.Session("HoCode").ToString().Trim())

            '**  execute the command
            Using myDataReader4 As OleDbDataReader = cmd.ExecuteReader

                '**  load data into data table
                dtcat.Load(myDataReader4)

            End Using
            dbconn.Close()

            Return dtcat

        Catch ex As Exception

            '**  Save Error Log
            str_Conn.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")

            Return Nothing

        Finally

            '**  release memory
            cmd.Dispose()
            dbconn.Dispose()

        End Try

    End Function

    ''' <summary>
    ''' Returns active swipe machines for the session's HoCode, each with a combined
    ''' bank-and-machine key, description, map code and bank code.
    ''' </summary>
    Public Function GetSwipMachine() As DataTable

        '**  creates an instance of the AppSettings Class time
        Dim str_Conn As New AppSettings

        '**  delare a DB Connectin object
        Dim dbconn As New System.Data.OleDb.OleDbConnection

        '**  delare a SqlCommand Object
        Dim cmd As New System.Data.OleDb.OleDbCommand

        '**  delare a variablep for holding procedure's return value
        Dim dtcat As New DataTable

        Dim strSQLQuery As String = ""

        Try

            '**  open database connection
            dbconn.ConnectionString = str_Conn.GetConnectionString()

            dbconn.Open()
            cmd.Connection = dbconn


            ' SW_CODE is the bank code, a comma and the machine code, each trimmed on both sides:
            ' ' B1 ' and 'S2' become 'B1,S2'. SearchResult builds its SW_CODE in the same
            ' comma-joined shape from IRC_SWBKCODE and SW_CODE.
            strSQLQuery += "SELECT RTRIM(LTRIM(Bkc_Code))||','||RTRIM(LTRIM(Sw_Code)) SW_CODE, "
            strSQLQuery += "  SWC_DESC, "
            strSQLQuery += "  SWC_MAPCODE, "
            strSQLQuery += "  BKC_CODE "
            strSQLQuery += "FROM SWIPEMACHINES "
            ' Nvl maps a NULL status to 'N', so only rows explicitly marked 'Y' are listed.
            strSQLQuery += "WHERE NVL(SWC_STATUS,'N')='Y' "
            strSQLQuery += "AND MH_CODE     =? "
            cmd.CommandText = strSQLQuery
            AddParameter(cmd, HttpContext.Current.Session("HoCode").ToString().Trim())

            '**  execute the command
            Using myDataReader4 As OleDbDataReader = cmd.ExecuteReader

                '**  load data into data table
                dtcat.Load(myDataReader4)

            End Using
            dbconn.Close()

            Return dtcat

        Catch ex As Exception

            '**  Save Error Log
            str_Conn.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")

            Return Nothing

        Finally

            '**  release memory
            cmd.Dispose()
            dbconn.Dispose()

        End Try

    End Function

    ''' <summary>
    ''' Returns active bank payment types with bpc_transtype 'B'. A non-empty bp_code narrows the
    ''' list to that code; the default "" returns all of them.
    ''' </summary>
    Public Function GetBankPaymenttype(Optional ByVal bp_code As String = "") As DataTable

        '**  creates an instance of the AppSettings Class time
        Dim str_Conn As New AppSettings

        '**  delare a DB Connectin object
        Dim dbconn As New System.Data.OleDb.OleDbConnection

        '**  delare a SqlCommand Object
        Dim cmd As New System.Data.OleDb.OleDbCommand

        '**  delare a variablep for holding procedure's return value
        Dim dtcat As New DataTable

        Dim strSQLQuery As String = ""

        Try

            '**  open database connection
            dbconn.ConnectionString = str_Conn.GetConnectionString()

            dbconn.Open()
            cmd.Connection = dbconn
            strSQLQuery += "SELECT bp_code, "
            strSQLQuery += "  bpc_paytypes, "
            strSQLQuery += "  bpc_transtype "
            strSQLQuery += "FROM bankpaymenttypes "
            strSQLQuery += "WHERE bpc_transtype='B' and Nvl(Bpc_Status,'N')='Y' "
            ' The mark and its parameter are added together, so the count of parameters always
            ' equals the count of '?' marks, whether or not the filter applies. Nothing also
            ' compares equal to "" in VB, so passing Nothing returns the full list.
            If bp_code <> "" Then
                strSQLQuery += " and bp_code = ? "
                AddParameter(cmd, bp_code)
            End If

            cmd.CommandText = strSQLQuery

            '**  execute the command
            Using myDataReader4 As OleDbDataReader = cmd.ExecuteReader

                '**  load data into data table
                dtcat.Load(myDataReader4)

            End Using
            dbconn.Close()

            Return dtcat

        Catch ex As Exception

            '**  Save Error Log
            str_Conn.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")

            Return Nothing

        Finally

            '**  release memory
            cmd.Dispose()
            dbconn.Dispose()

        End Try

    End Function

    ''' <summary>
    ''' Finds non-cancelled advances for one ar_no that have no dmc_slno yet and are dated on or
    ''' after billdate's day.
    ''' </summary>
    Public Function GetdataAdv(ByVal bilno As String, ByVal type As String, ByVal billdate As DateTime) As DataTable

        '**  creates an instance of the AppSettings Class time
        Dim str_Conn As New AppSettings

        '**  delare a DB Connectin object
        Dim dbconn As New System.Data.OleDb.OleDbConnection

        '**  delare a SqlCommand Object
        Dim cmd As New System.Data.OleDb.OleDbCommand

        '**  delare a variablep for holding procedure's return value
        Dim dtadv As New DataTable

        Dim strSQLQuery As String = ""

        Try

            '**  open database connection
            dbconn.ConnectionString = str_Conn.GetConnectionString()

            dbconn.Open()
            cmd.Connection = dbconn


            strSQLQuery = " select ar_slno , nvl ( arn_amount , 0 ) TOTAMOUNT , nvl ( arn_refund , 0 ) REFUNDAMNT, "
            ' nvl(DMC_SLNO,'N') = 'N' keeps advances with a NULL DMC_SLNO, and any stored
            ' literally as 'N'. Once an advance carries a real dmc_slno, this lookup no longer
            ' returns it.
            strSQLQuery += "ip_no from ipadvance where ar_no =? and nvl ( DMC_SLNO , 'N' ) ='N' and "
            ' trunc drops the time from ard_date, and the bound is billdate's day at midnight.
            ' This is an open lower bound, not the single-day match used in Getdatacash, so an
            ' advance dated later that day or on any later day is included.
            strSQLQuery += " trunc(ard_date) >= TO_DATE('" & billdate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "', 'dd/MM/yyyy') and arc_cancel is null  "
            cmd.CommandText = strSQLQuery
            AddParameter(cmd, bilno)

            '**  execute the command
            Using myDataReader3 As OleDbDataReader = cmd.ExecuteReader

                '**  load data into data table
                dtadv.Load(myDataReader3)

            End Using
            dbconn.Close()

            Return dtadv

        Catch ex As Exception

            '**  Save Error Log
            str_Conn.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")

            Return Nothing

        Finally

            '**  release memory
            cmd.Dispose()
            dbconn.Dispose()

        End Try

    End Function

    ''' <summary>
    ''' Loads one advance by ar_slno with number, amount, date, refund and ip_no. Unlike GetdataAdv,
    ''' it applies no cancel or dmc_slno filter.
    ''' </summary>
    Public Function GetdataAdvsrch(ByVal arslno As String) As DataTable

        '**  creates an instance of the AppSettings Class time
        Dim str_Conn As New AppSettings

        '**  delare a DB Connectin object
        Dim dbconn As New System.Data.OleDb.OleDbConnection

        '**  delare a SqlCommand Object
        Dim cmd As New System.Data.OleDb.OleDbCommand

        '**  delare a variablep for holding procedure's return value
        Dim dtadv As New DataTable

        Dim strSQLQuery As String = ""

        Try

            '**  open database connection
            dbconn.ConnectionString = str_Conn.GetConnectionString()

            dbconn.Open()
            cmd.Connection = dbconn


            strSQLQuery = " select ar_slno, ar_no , nvl ( arn_amount , 0 ) TOTAMOUNT , ard_date, nvl ( arn_refund , 0 ) REFUNDAMNT, "
            strSQLQuery += "ip_no from ipadvance where ar_slno =?"
            cmd.CommandText = strSQLQuery
            AddParameter(cmd, arslno)

            '**  execute the command
            Using myDataReader3 As OleDbDataReader = cmd.ExecuteReader

                '**  load data into data table
                dtadv.Load(myDataReader3)

            End Using
            dbconn.Close()

            Return dtadv

        Catch ex As Exception

            '**  Save Error Log
            str_Conn.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")

            Return Nothing

        Finally

            '**  release memory
            cmd.Dispose()
            dbconn.Dispose()

        End Try

    End Function

    ''' <summary>
    ''' Returns the same columns as Getdatacash but selects by dmc_slno alone. With no date, type,
    ''' hospital or cancel filter, it also returns cancelled bills.
    ''' </summary>
    Public Function Getdatacashsrch(ByVal dmcslno As String) As DataTable

        '**  creates an instance of the AppSettings Class time
        Dim str_Conn As New AppSettings

        '**  delare a DB Connectin object
        Dim dbconn As New System.Data.OleDb.OleDbConnection

        '**  delare a SqlCommand Object
        Dim cmd As New System.Data.OleDb.OleDbCommand

        '**  delare a variablep for holding procedure's return value
        Dim dtcash As New DataTable

        Dim strSQLQuery As String = ""

        Try

            '**  open database connection
            dbconn.ConnectionString = str_Conn.GetConnectionString()

            dbconn.Open()
            cmd.Connection = dbconn


            strSQLQuery = " select dmc_slno , nvl ( DMN_NETAMT , 0 ) dmnnetamnt, nvl ( DMN_finalPTPAYABLE , 0 ) finalpayable , NVL ( dmn_recvd , 0 ) + NVL ( DMN_SALESTAXCHCOLL , 0 ) + NVL ( DMN_CESSCHCOLL , 0 )  ,  "
            strSQLQuery += "ip_no , dmc_close , nvl ( cu_code , '0' ) cucude , nvl ( DMN_ADVANCECH , 0 ) advancech , nvl ( DMN_SALESTAXCH , 0 ) salestaxch , nvl ( DMN_CESSCH , 0 ) cessch,NVL(DMN_FINALCREDIT,0) DMN_CREDIT, "
            strSQLQuery += "NVL(DMN_ADVANCECR,0) AdvanceCr from disbillmast where   "
            strSQLQuery += "dmc_slno =  ? "
            cmd.CommandText = strSQLQuery
            AddParameter(cmd, dmcslno)

            '**  execute the command
            Using myDataReader3 As OleDbDataReader = cmd.ExecuteReader

                '**  load data into data table
                dtcash.Load(myDataReader3)

            End Using
            dbconn.Close()

            Return dtcash

        Catch ex As Exception

            '**  Save Error Log
            str_Conn.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")

            Return Nothing

        Finally

            '**  release memory
            cmd.Dispose()
            dbconn.Dispose()

        End Try

    End Function

    ''' <summary>
    ''' Cancels one receipt in a single transaction, after checking the user's shift. Declared
    ''' without As, it returns Object: the string "True" after commit, or "False" after any error,
    ''' which is rolled back. When Chk_UserShift returns text other than "0" or "", it returns that
    ''' text and changes nothing.
    ''' </summary>
    Public Function deleteIPreceipt(ByVal ircslno As String, ByVal lmtMode As String, Optional ByVal sReason As String = "")
        '**  creates an instance of the AppSettings Class time
        Dim str_Conn As New AppSettings

        '**  delare a DB Connectin object
        Dim dbconn As New System.Data.OleDb.OleDbConnection
        ' Stays Nothing until BeginTransaction succeeds, which is why the Catch checks it before
        ' rolling back.
        Dim trans1 As OleDbTransaction

        '**  delare a SqlCommand Object
        Dim cmd As New System.Data.OleDb.OleDbCommand

        '**  delare a variablep for holding procedure's return value
        Dim dtchk As New DataTable

        Dim strSQLQuery As String = ""
        Dim RetUserShift As String = ""
        ' Receives the Ip_No of the receipt's bill and is passed as the first argument of
        ' Proc_Collcash_Upd.
        Dim RetUsCode As String
        Dim str_Conn1 As New ClassDbFunctions
        Dim dmcslno As String
        Dim irdate As DateTime
        Dim recptno As String
        Dim patno As String
        Dim pamt As Double
        Try

            '**  open database connection
            dbconn.ConnectionString = str_Conn.GetConnectionString()

            dbconn.Open()
            cmd.Connection = dbconn
            ' The transaction is attached to the single command reused for every statement below.
            ' OLE DB requires a command on a connection with a pending local transaction to carry
            ' that transaction, otherwise execution throws InvalidOperationException.
            trans1 = dbconn.BeginTransaction
            cmd.Transaction = trans1

            ' Today's date comes from the web server clock and is written in as text. UserCode and
            ' HoCode come from the session and are bound in that order.
            strSQLQuery = "SELECT Chk_UserShift(to_date('" & DateTime.Now.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy'),?,?  ) From Dual "

            cmd.CommandText = strSQLQuery
            AddParameter(cmd, HttpContext.Current.Session("UserCode"))
            AddParameter(cmd, HttpContext.Current.Session("HoCode"))

            '**  execute the command
            RetUserShift = cmd.ExecuteScalar

            ' "0" is the only result that lets the cancellation go ahead. A NULL result cannot
            ' convert to String, so it ends in the Catch with "False".
            If RetUserShift = "0" Then

                dtchk = New DataTable

                strSQLQuery = "Select Nvl(Irn_Amount,0) Irn_Amount,Nvl(Irn_Balance,0) Irn_Balance,Ip_No,Ir_No,Ird_Date,Ipreceipt.Pt_No,Disbillmast.Dmc_Slno "
                strSQLQuery += "From Ipreceipt,Disbillmast "
                strSQLQuery += "Where Ipreceipt.Dmc_Slno = Disbillmast.Dmc_Slno And Irc_Slno = ?"
                cmd.CommandText = strSQLQuery
                ' Cleared before rebinding; otherwise the shift-check values would stay first in
                ' the collection and shift every placeholder.
                cmd.Parameters.Clear()
                AddParameter(cmd, ircslno)

                Using myDatareader As OleDbDataReader = cmd.ExecuteReader

                    dtchk.Load(myDatareader)

                End Using
                ' If no receipt row matches, pamt stays 0 and the cash-collection call below is
                ' skipped.
                If dtchk.Rows.Count > 0 Then
                    ' Mode "B" takes the full Irn_Amount, and any other mode takes Irn_Balance.
                    ' The mode therefore decides both the figure used and the argument layout of
                    ' Proc_Collcash_Upd.
                    If lmtMode = "B" Then
                        pamt = dtchk.Rows(0).Item("Irn_Amount")
                    Else
                        pamt = dtchk.Rows(0).Item("Irn_Balance")
                    End If
                    RetUsCode = dtchk.Rows(0).Item("Ip_No")
                    recptno = dtchk.Rows(0).Item("Ir_No")
                    patno = dtchk.Rows(0).Item("Pt_No")
                    irdate = dtchk.Rows(0).Item("Ird_Date")
                    dmcslno = dtchk.Rows(0).Item("Dmc_Slno")
                End If

                If pamt > 0 Then
                    If lmtMode = "B" Then
                        ' Mode "B" passes Ip_No, 0, the mode and the amount. Example: Irn_Amount
                        ' 750 gives Begin Proc_Collcash_Upd(?,0,?,750);End; with Ip_No and "B"
                        ' bound. InvariantCulture writes 750.5 with a point, never a comma.
                        strSQLQuery = "Begin Proc_Collcash_Upd(?,0,?," & pamt.ToString(System.Globalization.CultureInfo.InvariantCulture) & ");End;"
                        cmd.CommandText = strSQLQuery
                        cmd.Parameters.Clear()
                        AddParameter(cmd, RetUsCode)
                        AddParameter(cmd, lmtMode)
                        cmd.ExecuteNonQuery()
                    Else
                        ' Other modes put the amount second and fix the last two arguments to 'B'
                        ' and 0. Example: Irn_Balance 120 gives Begin
                        ' Proc_Collcash_Upd(?,120,'B',0);End; with only Ip_No bound.
                        strSQLQuery = "Begin Proc_Collcash_Upd(?," & pamt.ToString(System.Globalization.CultureInfo.InvariantCulture) & ",'B',0);End;"
                        cmd.CommandText = strSQLQuery
                        cmd.Parameters.Clear()
                        AddParameter(cmd, RetUsCode)
                        cmd.ExecuteNonQuery()
                    End If
                End If


                ' Only prepared here; CommandText is assigned after the If block, and the
                ' statement runs there before the release-request update and the audit insert.
                strSQLQuery = " update ipreceipt set IPRECEIPT.IRC_CANCEL='C' where IPRECEIPT.IRC_SLNO=? "
                cmd.Parameters.Clear()
                AddParameter(cmd, ircslno)


            ElseIf RetUserShift = "0" = False And RetUserShift.Length > 0 Then
                ' Nothing has been written yet, and closing the connection ends the pending
                ' transaction without committing it.
                dbconn.Close()
                Return RetUserShift
            End If


            cmd.CommandText = strSQLQuery
            '**  execute the command
            cmd.ExecuteNonQuery()

            ' Cancels the release requests tied to the same bill. GetIPPATIENTRELEASEREQcount
            ' counts only rows whose IRC_CANCEL is NULL or 'N', so these rows stop counting there.
            strSQLQuery = "Update Ippatientreleasereq Set Irc_Cancel = 'C' Where Dmc_Slno = ?"
            cmd.CommandText = strSQLQuery
            cmd.Parameters.Clear()
            AddParameter(cmd, dmcslno)
            cmd.ExecuteNonQuery()

            ' The audit row holds the receipt number, the receipt date, type 'IP RECEIPT ENTRY',
            ' action 'C', and 'CANCEL RECEIPT FOR ' followed by the patient number. Then come the
            ' patient number, the session user and the reason. patno fills two marks, so it is
            ' bound twice.
            strSQLQuery = "Insert Into Applog (Apc_Module,Apd_Date,Apc_Docno,Apd_Docdate,Apc_Type, "
            strSQLQuery += "Apc_Before,Apc_Action,Apc_After,Pt_No,Us_Code,Apc_Reason) "
            strSQLQuery += "Values ('IP',Sysdate,?, "
            ' The receipt date goes through ClassDbFunctions.GetDateString with a 12-hour pattern
            ' ending in AM/PM. The text it returns must match the 'dd/mm/yyyy hh12:mi:ss AM' mask,
            ' or TO_DATE fails and the whole cancellation rolls back.
            strSQLQuery += "To_Date( '" & str_Conn1.GetDateString(irdate, "dd/MM/yyyy hh:mm:ss tt") & "','dd/mm/yyyy hh12:mi:ss AM'),"
            strSQLQuery += "'IP RECEIPT ENTRY','','C','CANCEL RECEIPT FOR ' || ?, "
            strSQLQuery += "?,?, "
            strSQLQuery += "?) "
            cmd.CommandText = strSQLQuery
            cmd.Parameters.Clear()
            AddParameter(cmd, recptno)
            AddParameter(cmd, patno)
            AddParameter(cmd, patno)
            AddParameter(cmd, HttpContext.Current.Session("UserCode").ToString)
            AddParameter(cmd, sReason)
            '**  execute the command
            cmd.ExecuteNonQuery()


            ' Commit is reached only after every statement has succeeded. An exception at any step
            ' goes to the Catch, where the cash update, receipt cancel and request cancel are
            ' rolled back together.
            trans1.Commit()
            dbconn.Close()
            Dim cancelflag As String = "True"
            Return cancelflag

        Catch ex As Exception
            ' Rolls back only when a transaction was begun; if Open or BeginTransaction failed,
            ' trans1 is still Nothing.
            If trans1 IsNot Nothing Then trans1.Rollback()
            '**  Save Error Log
            str_Conn.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Dim cancelflag As String = "False"
            Return cancelflag

        Finally

            '**  release memory
            cmd.Dispose()
            dbconn.Dispose()

        End Try

    End Function

    ''' <summary>
    ''' Loads the full IPRECEIPT row for one IRC_SLNO, with bill, admission, doctor, counter,
    ''' patient, salutation and user details. Dates, sex and age come back already formatted as
    ''' text.
    ''' </summary>
    Public Function SearchResult(ByVal ircslno As String) As DataTable

        '**  creates an instance of the AppSettings Class time
        Dim str_Conn As New AppSettings

        '**  delare a DB Connectin object
        Dim dbconn As New System.Data.OleDb.OleDbConnection

        '**  delare a SqlCommand Object
        Dim cmd As New System.Data.OleDb.OleDbCommand

        '**  delare a variablep for holding procedure's return value
        Dim dtsrchresult As New DataTable

        Dim strSQLQuery As String = ""

        Try

            '**  open database connection
            dbconn.ConnectionString = str_Conn.GetConnectionString()

            dbconn.Open()
            cmd.Connection = dbconn

            ' Uses the bill's dmd_date, or DMD_PREPAREDDT when dmd_date is NULL, formatted as
            ' dd/MM/yyyy with a 12-hour clock and AM/PM. The caller receives text, not a date.
            strSQLQuery = "  SELECT  To_char(NVL(( select dmd_date from disbillmast where disbillmast.dmc_slno = IPRECEIPT.dmc_slno ),( select DMD_PREPAREDDT from disbillmast where disbillmast.dmc_slno = IPRECEIPT.dmc_slno )),'dd/MM/yyyy hh:mi:ss AM') dmd_date, "
            strSQLQuery += "            dmc_type, "
            strSQLQuery += "           (SELECT dm_no FROM disbillmast  WHERE disbillmast.dmc_slno = IPRECEIPT.dmc_slno) dm_no, "
            strSQLQuery += "            IPRECEIPT.IRN_DISCOUNT ,     "
            ' For type 'A', IP_NO comes from IPADVANCE by matching the receipt's DMC_SLNO to
            ' AR_SLNO, with MAX reducing several matches to one value. Every other type takes
            ' IP_NO from DISBILLMAST.
            strSQLQuery += "           CASE WHEN  IPRECEIPT.DMC_TYPE='A' THEN (SELECT MAX(IPADVANCE.IP_NO) FROM IPADVANCE,IPRECEIPT A "
            strSQLQuery += "           WHERE IPADVANCE.AR_SLNO=A.DMC_SLNO AND IPRECEIPT.DMC_TYPE='A' AND A.DMC_SLNO = IPRECEIPT.DMC_SLNO) "
            strSQLQuery += "           ELSE (select ip_no from disbillmast where disbillmast.dmc_slno = ipreceipt.dmc_slno ) END IP_NO, "
            strSQLQuery += "           IPRECEIPT.DA_CODE, "
            strSQLQuery += "           IPRECEIPT.IRC_DESC ,        "
            strSQLQuery += "             IPRECEIPT.IRN_AMOUNT ,   "
            strSQLQuery += "          IPRECEIPT.IRN_CHEQUE ,     "
            strSQLQuery += "          IPRECEIPT.IRC_CHQNO ,      "
            strSQLQuery += "          IPRECEIPT.IRD_CHQDATE ,     "
            strSQLQuery += "          IPRECEIPT.IRC_ACCNO ,      "
            strSQLQuery += "          IPRECEIPT.IRC_BANK ,        "
            strSQLQuery += "          IPRECEIPT.IRN_CARD ,         "
            strSQLQuery += "          IPRECEIPT.IRC_CARDNO ,     "
            strSQLQuery += "          IPRECEIPT.IRC_CARDNAME , "
            strSQLQuery += "          IPRECEIPT.IRN_BALANCE ,   "
            strSQLQuery += "          IPRECEIPT.IRN_REFCHEQ ,      "
            strSQLQuery += "          IPRECEIPT.IRC_REFCHQNO ,        "
            strSQLQuery += "          to_char(IPRECEIPT.IRD_REFCHQDT,'dd/MM/yyyy') IRD_REFCHQDT,        "
            strSQLQuery += "          IPRECEIPT.IRC_REFACCNO ,    "
            strSQLQuery += "          IPRECEIPT.IRC_REFBANK ,              "
            strSQLQuery += "          IPRECEIPT.IRN_COLLECTED ,      "
            strSQLQuery += "          IPRECEIPT.IRN_OUTSTAND ,       "
            strSQLQuery += "          IPRECEIPT.IR_NO ,     "
            strSQLQuery += "          IPRECEIPT.PT_NO ,     "
            strSQLQuery += "           IPRECEIPT.IRC_CANCEL ,        "
            strSQLQuery += "            IPRECEIPT.IRC_SLNO ,     "
            strSQLQuery += "         to_char(IRD_DATE,'dd/MM/yyyy hh:mi:ss AM') IRD_DATE ,     "
            strSQLQuery += "            IPRECEIPT.IRN_ADJPAID ,  "
            strSQLQuery += "          IPRECEIPT.IRN_ADJRECV , "
            strSQLQuery += "          IPRECEIPT.US_CODE ,     "
            strSQLQuery += "           IPRECEIPT.IRC_PATIENT ,     "
            strSQLQuery += "           PATIENT.PTC_PTNAME ,       "
            strSQLQuery += "          salutation. SAC_ALIAS, "
            strSQLQuery += "           PATIENT.SA_CODE ,          "
            strSQLQuery += "           IPRECEIPT.IRN_TOTAL ,      "
            strSQLQuery += "           IPRECEIPT.CN_CODE ,    "
            strSQLQuery += "     (select cnc_desc from ipcounter where cn_code=ipreceipt.cn_code) cnname,  "
            strSQLQuery += "          IPRECEIPT.IPC_ENT     , "
            strSQLQuery += "             IPRECEIPT.dmc_slno, "
            ' Constant 0.00 columns, so the table has these columns with zero in every row.
            strSQLQuery += "             0.00 balance,0.00 collamt,0.00 voucherdis,0.00 patientpay,0.00 credit, "
            strSQLQuery += "             ipreceipt.irc_close,IPRECEIPT.irc_finyear, "
            strSQLQuery += "             patient.pt_code, PATIENT.PTC_LOADD1,PATIENT.PTC_LOADD2,PATIENT.PTC_LOADD3,PATIENT.PTC_LOADD4, "
            ' Any ptc_sex other than 'F', including NULL, is shown as 'Male'.
            strSQLQuery += "             decode(ptc_sex,'F','Female','Male') as ptc_sex, "
            ' Age shows the largest non-zero unit: years if PTN_YEARAGE is non-zero, otherwise
            ' months if PTN_MONTHAGE is, otherwise days. All three NULL or zero gives '0 Days'.
            ' Example: 0 years, 3 months and 12 days gives '3 Months'.
            strSQLQuery += "            decode(nvl(PTN_YEARAGE,0),0,DECODE(nvl(PTN_MONTHAGE,0),0,to_char(nvl(PTN_DAYAGE,0))||' Days',to_char(PTN_MONTHAGE)||' Months'), to_char(PTN_YEARAGE)||' Years') as ptc_age, "
            strSQLQuery += "            IPRECEIPT.IRN_REFCARD  ,    "
            strSQLQuery += "            IPRECEIPT.IRC_REFCARDNO  , "
            strSQLQuery += "             IPRECEIPT.IRC_REFCARDNAME, "
            strSQLQuery += "            IPRECEIPT.IRD_REFCARDEXPDT, "
            strSQLQuery += "         IPRECEIPT.IRC_CCAUTHCODE, "
            strSQLQuery += "            IPRECEIPT.IRD_CARDEXPDT , "
            strSQLQuery += "         IPRECEIPT.IRC_REFCCAUTHCODE, "
            strSQLQuery += "            IPRECEIPT.IRN_SALETAX, "
            strSQLQuery += "            IPRECEIPT.IRN_CESS, "
            strSQLQuery += "            IPRECEIPT.IRN_SALETAXCOLL, "
            strSQLQuery += "            IPRECEIPT.IRN_CESSCOLL, "
            ' More constant zero columns, alongside the stored tax and cess figures above.
            strSQLQuery += "            0.00 taxcollamt , "
            strSQLQuery += "           0.00 cesscollamt,IPRECEIPT.IPC_MHCODE,IPRECEIPT.DC_CODE, "
            strSQLQuery += "            IPRECEIPT.IRN_NEFT,IPRECEIPT.IRC_NEFTREFNO,IPRECEIPT.IRD_NEFTDATE, "
            strSQLQuery += "            IPRECEIPT.IRC_NEFTBANK,IPRECEIPT.IRC_HOSBKCCODE,IPRECEIPT.IRC_CARDAPPCODE,IPRECEIPT.IRC_PAN,   "
            ' Bank code and machine code joined by a comma, the shape GetSwipMachine returns as
            ' SW_CODE. IRC_BANKTRANSTYPE below is built the same way from the transaction type and
            ' BP_CODE.
            strSQLQuery += "         (IPRECEIPT.IRC_SWBKCODE || ',' || IPRECEIPT.SW_CODE)SW_CODE, "
            strSQLQuery += "         IPRECEIPT.BP_CODE ,"
            strSQLQuery += "           (SELECT doctor.doc_name"
            strSQLQuery += "          FROM disbillmast, doctor "
            ' The doctor-name subquery may return at most one row per bill; more would raise a
            ' database error and the method would return Nothing.
            strSQLQuery += "          WHERE disbillmast.dmc_slno = ipreceipt.dmc_slno and disbillmast.do_code=doctor.do_code)doc_name,"
            strSQLQuery += "          users.usc_name,PATIENT.PTC_MOBILE,(IPRECEIPT.IRC_BANKTRANSTYPE || ',' || IPRECEIPT.BP_CODE) IRC_BANKTRANSTYPE, "
            strSQLQuery += "      PATIENT.PTC_MOBILE,PATIENT.PTC_EMAIL,IPRECEIPT.IRC_SWBKCODE IRC_SWBKCODE "
            strSQLQuery += "     FROM IPRECEIPT , "
            strSQLQuery += "          PATIENT ,salutation,USERS "
            strSQLQuery += "    WHERE ( PATIENT.PT_NO = IPRECEIPT.PT_NO ) and  "
            strSQLQuery += "          ( ( IPRECEIPT.IRC_SLNO = ? ) ) and "
            ' Salutation is an inner join, so a patient whose sa_code has no salutation row yields
            ' an empty table. USERS uses the (+) outer join, so a receipt without a matching user
            ' still comes back, with usc_name NULL.
            strSQLQuery += "           PATIENT.sa_code=salutation.sa_code "
            strSQLQuery += "      and IPRECEIPT.US_CODE=USERS.US_CODE(+)"
            cmd.CommandText = strSQLQuery
            AddParameter(cmd, ircslno)

            '**  execute the command
            Using myDataReade4 As OleDbDataReader = cmd.ExecuteReader

                '**  load data into data table
                dtsrchresult.Load(myDataReade4)

            End Using
            dbconn.Close()

            Return dtsrchresult

        Catch ex As Exception

            '**  Save Error Log
            str_Conn.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")

            Return Nothing

        Finally

            '**  release memory
            cmd.Dispose()
            dbconn.Dispose()

        End Try

    End Function

    ''' <summary>
    ''' Reads ipc_pastrydueinfo from IPPARAM for one mh_code. No row gives Nothing. A NULL value
    ''' cannot convert to String, so it ends in the Catch, which returns "".
    ''' </summary>
    Public Function Getpastrydueinfo(ByVal mhcode As String) As String

        '**  creates an instance of the AppSettings Class time
        Dim str_Conn As New AppSettings

        '**  delare a DB Connectin object
        Dim dbconn As New System.Data.OleDb.OleDbConnection

        '**  delare a SqlCommand Object
        Dim cmd As New System.Data.OleDb.OleDbCommand
        Dim retpastrydueinfo As String

        '**  delare a variablep for holding procedure's return value
        Dim pastrydueinfo As String = ""
        Dim strSQLQuery As String = ""

        Try

            '**  open database connection
            dbconn.ConnectionString = str_Conn.GetConnectionString()

            dbconn.Open()
            cmd.Connection = dbconn


            strSQLQuery = " SELECT ipc_pastrydueinfo FROM IPPARAM WHERE mh_code = ? "
            cmd.CommandText = strSQLQuery
            AddParameter(cmd, mhcode)

            '**  execute the command
            pastrydueinfo = cmd.ExecuteScalar()
            dbconn.Close()

            retpastrydueinfo = pastrydueinfo

            Return retpastrydueinfo

        Catch ex As Exception

            '**  Save Error Log
            str_Conn.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            retpastrydueinfo = ""
            Return retpastrydueinfo

        Finally

            '**  release memory
            cmd.Dispose()
            dbconn.Dispose()

        End Try

    End Function

    ''' <summary>
    ''' Works like Getpastrydueinfo, but Nvl turns a NULL flag into 'N'. A missing IPPARAM row still
    ''' yields Nothing, and errors yield "".
    ''' </summary>
    Public Function Getipc_dispassissuereq(ByVal mhcode As String) As String

        '**  creates an instance of the AppSettings Class time
        Dim str_Conn As New AppSettings

        '**  delare a DB Connectin object
        Dim dbconn As New System.Data.OleDb.OleDbConnection

        '**  delare a SqlCommand Object
        Dim cmd As New System.Data.OleDb.OleDbCommand
        Dim retipc_dispassissuereq As String

        '**  delare a variablep for holding procedure's return value
        Dim ipc_dispassissuereq As String = ""
        Dim strSQLQuery As String = ""

        Try

            '**  open database connection
            dbconn.ConnectionString = str_Conn.GetConnectionString()

            dbconn.Open()
            cmd.Connection = dbconn


            strSQLQuery = " SELECT nvl(ipc_dispassissuereq,'N') FROM IPPARAM WHERE mh_code = ? "
            cmd.CommandText = strSQLQuery
            AddParameter(cmd, mhcode)

            '**  execute the command
            ipc_dispassissuereq = cmd.ExecuteScalar()
            dbconn.Close()

            retipc_dispassissuereq = ipc_dispassissuereq

            Return retipc_dispassissuereq

        Catch ex As Exception

            '**  Save Error Log
            str_Conn.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            retipc_dispassissuereq = ""
            Return retipc_dispassissuereq

        Finally

            '**  release memory
            cmd.Dispose()
            dbconn.Dispose()

        End Try

    End Function
    ''' <summary>
    ''' Reads CREDITAMOUNT from VW_PASTRYDUEAMT for one IP_NO and MH_CODE, bound in that order, and
    ''' returns it as a string. No row gives Nothing; a NULL amount or any error gives "".
    ''' </summary>
    Public Function Getpastrydueamnt(ByVal ipno As String, ByVal mhcode As String) As String

        '**  creates an instance of the AppSettings Class time
        Dim str_Conn As New AppSettings

        '**  delare a DB Connectin object
        Dim dbconn As New System.Data.OleDb.OleDbConnection

        '**  delare a SqlCommand Object
        Dim cmd As New System.Data.OleDb.OleDbCommand
        Dim retpastrydueamnt As String

        '**  delare a variablep for holding procedure's return value
        Dim pastrydueamnt As String = ""
        Dim strSQLQuery As String = ""

        Try

            '**  open database connection
            dbconn.ConnectionString = str_Conn.GetConnectionString()

            dbconn.Open()
            cmd.Connection = dbconn


            strSQLQuery = " SELECT CREDITAMOUNT FROM VW_PASTRYDUEAMT WHERE IP_NO = ? AND MH_CODE = ? "

            cmd.CommandText = strSQLQuery
            AddParameter(cmd, ipno)
            AddParameter(cmd, mhcode)

            '**  execute the command
            pastrydueamnt = cmd.ExecuteScalar()
            dbconn.Close()

            retpastrydueamnt = pastrydueamnt

            Return retpastrydueamnt

        Catch ex As Exception

            '**  Save Error Log
            str_Conn.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            retpastrydueamnt = ""
            Return retpastrydueamnt

        Finally

            '**  release memory
            cmd.Dispose()
            dbconn.Dispose()

        End Try

    End Function
    ''' <summary>
    ''' Returns terminal, OS user, SID and SERIAL# from v$session, filtered by
    ''' SYS_CONTEXT('USERENV','SID'). The values describe the session behind this method's own
    ''' connection, not one held by the caller. The account must be able to read v$session, or the
    ''' query fails and Nothing is returned.
    ''' </summary>
    Public Function Getvsession() As DataTable

        '**  creates an instance of the AppSettings Class time
        Dim str_Conn As New AppSettings

        '**  delare a DB Connectin object
        Dim dbconn As New System.Data.OleDb.OleDbConnection

        '**  delare a SqlCommand Object
        Dim cmd As New System.Data.OleDb.OleDbCommand

        '**  delare a variablep for holding procedure's return value
        Dim dtcat As New DataTable

        Dim strSQLQuery As String = ""

        Try

            '**  open database connection
            dbconn.ConnectionString = str_Conn.GetConnectionString()

            dbconn.Open()
            cmd.Connection = dbconn

            strSQLQuery = " SELECT terminal, "
            strSQLQuery += "       osuser, "
            strSQLQuery += "       SID, "
            strSQLQuery += "       SERIAL# "
            strSQLQuery += "  FROM v$session "
            strSQLQuery += " WHERE SID IN (SELECT SYS_CONTEXT ('USERENV', 'SID') FROM DUAL) "

            cmd.CommandText = strSQLQuery

            '**  execute the command
            Using myDataReader4 As OleDbDataReader = cmd.ExecuteReader

                '**  load data into data table
                dtcat.Load(myDataReader4)

            End Using
            dbconn.Close()

            Return dtcat

        Catch ex As Exception

            '**  Save Error Log
            str_Conn.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")

            Return Nothing

        Finally

            '**  release memory
            cmd.Dispose()
            dbconn.Dispose()

        End Try

    End Function

    ''' <summary>
    ''' Writes one TRANSBLCKIPLOG row: module 'IP', the DTO's trn_type as screen, its serial,
    ''' machine, OS user, editing user, database SID and serial, web session id and the database
    ''' SYSDATE. Checksystem and CheckTransactionBlock look for such rows on screen 'IPRD', and
    ''' Deletetracklog removes them.
    ''' </summary>
    Public Function Inserttracklog(ByVal obj_rcptnty As Core.ReceiptEntryDto) As Boolean

        '**  creates an instance of the AppSettings Class time
        Dim str_Conn As New AppSettings

        '**  delare a DB Connectin object
        Dim dbconn As New System.Data.OleDb.OleDbConnection

        '**  delare a SqlCommand Object
        Dim cmd As New System.Data.OleDb.OleDbCommand

        '**  delare a variablep for holding procedure's return value
        Dim dtcat As New DataTable

        Dim strSQLQuery As String = ""

        Try

            '**  open database connection
            dbconn.ConnectionString = str_Conn.GetConnectionString()

            dbconn.Open()
            cmd.Connection = dbconn


            strSQLQuery = " INSERT INTO TRANSBLCKIPLOG (trc_module, "
            strSQLQuery += "                            trc_screen, "
            strSQLQuery += "                            trc_pkslno, "
            strSQLQuery += "                            trc_MACHINE, "
            strSQLQuery += "                            trc_OSUSER, "
            strSQLQuery += "                            trc_EDUSCODE, "
            strSQLQuery += "                            trd_date, "
            strSQLQuery += "                            trn_orasid, "
            strSQLQuery += "                            trn_oraserial, "
            strSQLQuery += "                            trc_websessionid) "
            strSQLQuery += "     VALUES ('IP', "
            ' Eight marks in column order. SYSDATE sits between the fifth and the sixth, so the
            ' AddParameter calls skip trd_date and continue with trn_orasid.
            strSQLQuery += "             ?, "
            strSQLQuery += "             ?, "
            strSQLQuery += "             ?, "
            strSQLQuery += "             ?, "
            strSQLQuery += "             ?, "
            strSQLQuery += "             SYSDATE, "
            strSQLQuery += "             ?, "
            strSQLQuery += "             ?, "
            strSQLQuery += "             ?) "

            cmd.CommandText = strSQLQuery
            AddParameter(cmd, obj_rcptnty.trn_type)
            AddParameter(cmd, obj_rcptnty.trc_pkslno)
            AddParameter(cmd, obj_rcptnty.trc_MACHINE)
            AddParameter(cmd, obj_rcptnty.trc_OSUSER)
            AddParameter(cmd, obj_rcptnty.trc_EDUSCODE)
            AddParameter(cmd, obj_rcptnty.trn_orasid)
            AddParameter(cmd, obj_rcptnty.trn_oraserial)
            AddParameter(cmd, obj_rcptnty.trc_websessionid)

            '**  execute the command
            cmd.ExecuteNonQuery()

            dbconn.Close()

            Return True


        Catch ex As Exception

            '**  Save Error Log
            str_Conn.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")

            ' Returning Nothing from a Boolean function yields False, so an error reports False.
            Return Nothing

        Finally

            '**  release memory
            cmd.Dispose()
            dbconn.Dispose()

        End Try

    End Function
    ''' <summary>
    ''' Deletes the TRANSBLCKIPLOG rows matching screen, serial and web session id. Because the
    ''' session id is part of the match, rows written by another web session for the same serial
    ''' stay. Returns True even when no row matched.
    ''' </summary>
    Public Function Deletetracklog(ByVal obj_rcptnty As Core.ReceiptEntryDto) As Boolean

        '**  creates an instance of the AppSettings Class time
        Dim str_Conn As New AppSettings

        '**  delare a DB Connectin object
        Dim dbconn As New System.Data.OleDb.OleDbConnection

        '**  delare a SqlCommand Object
        Dim cmd As New System.Data.OleDb.OleDbCommand

        '**  delare a variablep for holding procedure's return value
        Dim dtcat As New DataTable

        Dim strSQLQuery As String = ""

        Try

            '**  open database connection
            dbconn.ConnectionString = str_Conn.GetConnectionString()

            dbconn.Open()
            cmd.Connection = dbconn


            strSQLQuery = " DELETE FROM TRANSBLCKIPLOG "
            strSQLQuery += "      WHERE     trc_module = 'IP' "
            strSQLQuery += "            AND trc_screen = ? "
            strSQLQuery += "            AND trc_pkslno = ? "
            strSQLQuery += "            AND trc_websessionid = ? "
            cmd.CommandText = strSQLQuery
            AddParameter(cmd, obj_rcptnty.trn_type)
            AddParameter(cmd, obj_rcptnty.trc_pkslno)
            AddParameter(cmd, obj_rcptnty.trc_websessionid)

            '**  execute the command
            cmd.ExecuteNonQuery()
            dbconn.Close()

            Return True


        Catch ex As Exception

            '**  Save Error Log
            str_Conn.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")

            Return False

        Finally

            '**  release memory
            cmd.Dispose()
            dbconn.Dispose()

        End Try

    End Function
    ''' <summary>
    ''' Counts cash-close detail rows for usCode whose transaction type is one of the three listed
    ''' and whose serial range covers ircSlno. The master row must be dated on or after irdDate's
    ''' day. The count returns as a digit string such as "0", or "" on error.
    ''' </summary>
    Public Function ChkcashclosedoneY(ByVal usCode As String, ByVal ircSlno As String, ByVal irdDate As DateTime) As String

        '**  creates an instance of the AppSettings Class time
        Dim str_Conn As New AppSettings

        '**  delare a DB Connectin object
        Dim dbconn As New System.Data.OleDb.OleDbConnection

        '**  delare a SqlCommand Object
        Dim cmd As New System.Data.OleDb.OleDbCommand
        Dim retChkcashclosedoneY As String

        '**  delare a variablep for holding procedure's return value
        Dim strChkcashclosedoneY As String = ""
        Dim strSQLQuery As String = ""

        Try

            '**  open database connection
            dbconn.ConnectionString = str_Conn.GetConnectionString()

            dbconn.Open()
            cmd.Connection = dbconn
            strSQLQuery = "Select Count(*) From Cashclosemast, Cashclosedetl "
            strSQLQuery += "Where Cashclosemast.Cmc_Slno = Cashclosedetl.Cmc_Slno "
            strSQLQuery += "And Cashclosemast.Us_Code = ? "
            ' Only the day part of irdDate is used, and the test is >=, so closes on later days
            ' also count.
            strSQLQuery += "And Cashclosemast.Cmd_Date >= To_Date('" & irdDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "', 'dd/mm/yyyy') "
            strSQLQuery += "And Cashclosedetl.Cdc_Transtype In ('IP Receipt','IP Bill Previous Day','IpadvRefubd') "
            ' BETWEEN includes both ends of the range. usCode and ircSlno are bound in that order
            ' to match the two marks.
            strSQLQuery += "And (? Between Cashclosedetl.Cdc_From_Sl And Cashclosedetl.Cdc_To_Sl) "
            cmd.CommandText = strSQLQuery
            AddParameter(cmd, usCode)
            AddParameter(cmd, ircSlno)

            '**  execute the command
            strChkcashclosedoneY = cmd.ExecuteScalar()
            dbconn.Close()
            retChkcashclosedoneY = strChkcashclosedoneY
            Return retChkcashclosedoneY

        Catch ex As Exception

            '**  Save Error Log
            str_Conn.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            retChkcashclosedoneY = ""
            Return retChkcashclosedoneY

        Finally

            '**  release memory
            cmd.Dispose()
            dbconn.Dispose()

        End Try

    End Function
    ''' <summary>
    ''' Counts IPDAYCLOSE rows for counter cncode whose DAC_FROM_RP to DAC_TO_RP range, both ends
    ''' included, contains IRCSLNO. The serial is bound first because its mark comes first in the
    ''' text. COUNT always returns one row, so the result is a digit string such as "0", or "" on
    ''' error.
    ''' </summary>
    Public Function ChkcashclosedoneN(ByVal cncode As String, ByVal IRCSLNO As String) As String

        '**  creates an instance of the AppSettings Class time
        Dim str_Conn As New AppSettings

        '**  delare a DB Connectin object
        Dim dbconn As New System.Data.OleDb.OleDbConnection

        '**  delare a SqlCommand Object
        Dim cmd As New System.Data.OleDb.OleDbCommand
        Dim retChkcashclosedoneN As String

        '**  delare a variablep for holding procedure's return value
        Dim strChkcashclosedoneN As String = ""
        Dim strSQLQuery As String = ""

        Try

            '**  open database connection
            dbconn.ConnectionString = str_Conn.GetConnectionString()

            dbconn.Open()
            cmd.Connection = dbconn
            strSQLQuery = ""
            strSQLQuery += "SELECT COUNT(*) "
            strSQLQuery += "FROM IPDAYCLOSE "
            strSQLQuery += "WHERE ? BETWEEN IPDAYCLOSE.DAC_FROM_RP AND IPDAYCLOSE.DAC_TO_RP "
            strSQLQuery += "AND CN_CODE =?"
            cmd.CommandText = strSQLQuery
            AddParameter(cmd, IRCSLNO)
            AddParameter(cmd, cncode)

            '**  execute the command
            strChkcashclosedoneN = cmd.ExecuteScalar()
            dbconn.Close()
            retChkcashclosedoneN = strChkcashclosedoneN
            Return retChkcashclosedoneN

        Catch ex As Exception

            '**  Save Error Log
            str_Conn.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            retChkcashclosedoneN = ""
            Return retChkcashclosedoneN

        Finally

            '**  release memory
            cmd.Dispose()
            dbconn.Dispose()

        End Try

    End Function
    ''' <summary>
    ''' Reads Mhc_Userwisecashclose for one Multihospital row, with NULL defaulting to 'N'. No row
    ''' gives Nothing, and errors give "".
    ''' </summary>
    Public Function Getcashclosehospital(ByVal mhcode As String) As String

        '**  creates an instance of the AppSettings Class time
        Dim str_Conn As New AppSettings

        '**  delare a DB Connectin object
        Dim dbconn As New System.Data.OleDb.OleDbConnection

        '**  delare a SqlCommand Object
        Dim cmd As New System.Data.OleDb.OleDbCommand

        Dim retHoc_userwisecashclose As String

        '**  delare a variablep for holding procedure's return value
        Dim Hoc_userwisecashclose As String = ""
        Dim strSQLQuery As String = ""

        Try

            '**  open database connection
            dbconn.ConnectionString = str_Conn.GetConnectionString()

            dbconn.Open()
            cmd.Connection = dbconn
            strSQLQuery = "Select Nvl(Mhc_Userwisecashclose,'N') Hoc_Userwisecashclose From Multihospital Where Mh_Code = ? "
            cmd.CommandText = strSQLQuery
            AddParameter(cmd, mhcode)

            '**  execute the command
            Hoc_userwisecashclose = cmd.ExecuteScalar()
            dbconn.Close()

            retHoc_userwisecashclose = Hoc_userwisecashclose

            Return retHoc_userwisecashclose

        Catch ex As Exception

            '**  Save Error Log
            str_Conn.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            retHoc_userwisecashclose = ""
            Return retHoc_userwisecashclose

        Finally

            '**  release memory
            cmd.Dispose()
            dbconn.Dispose()

        End Try

    End Function

    ''' <summary>
    ''' Counts the release requests for one IP_NO whose IRC_CANCEL is NULL or 'N', so rows set to
    ''' 'C', for example by deleteIPreceipt, are left out. The count returns as a string, or "" on
    ''' error.
    ''' </summary>
    Public Function GetIPPATIENTRELEASEREQcount(ByVal ipno As String) As String

        '**  creates an instance of the AppSettings Class time
        Dim str_Conn As New AppSettings

        '**  delare a DB Connectin object
        Dim dbconn As New System.Data.OleDb.OleDbConnection

        '**  delare a SqlCommand Object
        Dim cmd As New System.Data.OleDb.OleDbCommand

        Dim retIrccount As String

        '**  delare a variablep for holding procedure's return value
        Dim Irccount As String = ""
        Dim strSQLQuery As String = ""

        Try

            '**  open database connection
            dbconn.ConnectionString = str_Conn.GetConnectionString()

            dbconn.Open()
            cmd.Connection = dbconn
            strSQLQuery += "SELECT COUNT(*) "
            strSQLQuery += "FROM IPPATIENTRELEASEREQ "
            strSQLQuery += "WHERE IP_NO             = ? "
            strSQLQuery += "AND NVL(IRC_CANCEL,'N') = 'N'"
            cmd.CommandText = strSQLQuery
            AddParameter(cmd, ipno)

            '**  execute the command
            Irccount = cmd.ExecuteScalar()
            dbconn.Close()

            retIrccount = Irccount

            Return retIrccount

        Catch ex As Exception

            '**  Save Error Log
            str_Conn.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            retIrccount = ""
            Return retIrccount

        Finally

            '**  release memory
            cmd.Dispose()
            dbconn.Dispose()

        End Try

    End Function

    ''' <summary>
    ''' Creates one IPPATIENTRELEASEREQ row. It first asks f_ippatientreleasereq for a new serial,
    ''' then inserts that serial with the patient, admission, name, date, user, bill, hospital and
    ''' remarks. The two statements run as separate executions with no transaction around them.
    ''' </summary>
    Public Function Sendreq(ByVal obj_rcptnty As ReceiptEntryDto, ByVal ipno As String, ByVal rmrks As String, ByVal ptname As String) As Boolean

        '**  creates an instance of the AppSettings Class time
        Dim str_Conn As New AppSettings

        '**  delare a DB Connectin object
        Dim dbconn As New System.Data.OleDb.OleDbConnection

        '**  delare a SqlCommand Object
        Dim cmd As New System.Data.OleDb.OleDbCommand

        '**  delare a variablep for holding procedure's return value
        Dim dtcat As New DataTable
        Dim retSendreq As Boolean
        Dim IPC_SLNO As String = ""

        Dim strSQLQuery As String = ""

        Try

            '**  open database connection
            dbconn.ConnectionString = str_Conn.GetConnectionString()

            dbconn.Open()
            cmd.Connection = dbconn


            ' The year comes from the web server clock and is quoted into the SQL as text. Only
            ' IPC_MHCODE is bound here.
            strSQLQuery = strSQLQuery & "select f_ippatientreleasereq('" & Date.Now.Year & "',?) from dual "
            cmd.CommandText = strSQLQuery
            AddParameter(cmd, obj_rcptnty.IPC_MHCODE)
            IPC_SLNO = cmd.ExecuteScalar()

            ' In VB, an IPC_SLNO of Nothing also equals "", so an empty or missing serial skips
            ' the insert, yet the method still returns True.
            If IPC_SLNO <> "" Then

                strSQLQuery = " INSERT INTO IPPATIENTRELEASEREQ( IPC_SLNO, PT_NO, IP_NO, PTC_NAME, "
                strSQLQuery += "IRD_DATE, IRC_USCODE, DMC_SLNO, MH_CODE, IRC_REMARKS)  "
                strSQLQuery += "VALUES ( ?, ?, ?, ?, "
                ' IRD_DATE goes through Convert.ToDateTime and is written in invariant 12-hour
                ' form to match the 'hh:mi:ss AM' mask; 14:05:09 becomes 02:05:09 PM. The eight
                ' marks are then bound in column order.
                strSQLQuery += " TO_DATE ('" & System.Convert.ToDateTime(obj_rcptnty.IRD_DATE).ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) & "', 'dd/MM/yyyy hh:mi:ss AM') , ?, "
                strSQLQuery += "?, ?, ?) "
                cmd.CommandText = strSQLQuery
                cmd.Parameters.Clear()
                AddParameter(cmd, IPC_SLNO)
                AddParameter(cmd, obj_rcptnty.PT_NO)
                AddParameter(cmd, ipno)
                AddParameter(cmd, ptname)
                AddParameter(cmd, obj_rcptnty.US_CODE)
                AddParameter(cmd, obj_rcptnty.DMC_SLNO)
                AddParameter(cmd, obj_rcptnty.IPC_MHCODE)
                AddParameter(cmd, rmrks)

                cmd.ExecuteNonQuery()

            End If
            dbconn.Close()
            retSendreq = True
            Return retSendreq

        Catch ex As Exception

            '**  Save Error Log
            str_Conn.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")

            retSendreq = False
            Return retSendreq

        Finally

            '**  release memory
            cmd.Dispose()
            dbconn.Dispose()

        End Try

    End Function
    ''' <summary>
    ''' Reads HOC_CREDITCARDEXPDT, with NULL taken as 'N'. The query has no WHERE clause, so
    ''' ExecuteScalar keeps the first column of whichever HOSPITAL row comes back first. No row
    ''' gives Nothing, and errors give "".
    ''' </summary>
    Public Function CheckCreditcardExpdt() As String

        '**  creates an instance of the AppSettings Class time
        Dim str_Conn As New AppSettings

        '**  delare a DB Connectin object
        Dim dbconn As New System.Data.OleDb.OleDbConnection

        '**  delare a SqlCommand Object
        Dim cmd As New System.Data.OleDb.OleDbCommand
        Dim retCreditcardExpdt As String

        '**  delare a variablep for holding procedure's return value
        Dim CreditcardExpdt As String = ""
        Dim strSQLQuery As String = ""

        Try

            '**  open database connection
            dbconn.ConnectionString = str_Conn.GetConnectionString()

            dbconn.Open()
            cmd.Connection = dbconn
            strSQLQuery = ""
            strSQLQuery += "SELECT NVL(HOC_CREDITCARDEXPDT,'N') FROM HOSPITAL "
            cmd.CommandText = strSQLQuery

            '**  execute the command
            CreditcardExpdt = cmd.ExecuteScalar()
            dbconn.Close()
            retCreditcardExpdt = CreditcardExpdt

            Return retCreditcardExpdt

        Catch ex As Exception

            '**  Save Error Log
            str_Conn.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            retCreditcardExpdt = ""
            Return retCreditcardExpdt

        Finally

            '**  release memory
            cmd.Dispose()
            dbconn.Dispose()

        End Try

    End Function
    ''' <summary>
    ''' Reports whether a serial has entries on screen 'IPRD'. If a row's user code matches USERS,
    ''' it returns a message naming the machine and user. If rows exist but none match, it returns a
    ''' generic message; if there are no rows, the literal text "null". Errors return Nothing.
    ''' </summary>
    Public Function CheckTransactionBlock(ByVal dmcslno As String) As String

        '**  creates an instance of the AppSettings Class time
        Dim str_Conn As New AppSettings

        '**  delare a DB Connectin object
        Dim dbconn As New System.Data.OleDb.OleDbConnection

        '**  delare a SqlCommand Object
        Dim cmd As New System.Data.OleDb.OleDbCommand

        '**  delare a variablep for holding procedure's return value
        Dim tblTerminal As New DataTable
        Dim tblScreen As New DataTable
        Dim strResult As String

        Dim strSQLQuery As String = ""

        Try

            '**  open database connection
            dbconn.ConnectionString = str_Conn.GetConnectionString()

            dbconn.Open()
            cmd.Connection = dbconn


            strSQLQuery = " SELECT TRANSBLCKIPLOG.trc_MACHINE, TRANSBLCKIPLOG.trc_OSUSER, TRANSBLCKIPLOG.trc_EDUSCODE,USERS.USC_NAME FROM TRANSBLCKIPLOG,USERS WHERE TRANSBLCKIPLOG.trc_module = 'IP' AND TRANSBLCKIPLOG.trc_screen = 'IPRD' AND TRANSBLCKIPLOG.trc_pkslno = ?  "
            strSQLQuery += " AND USERS.US_CODE=TRANSBLCKIPLOG.trc_EDUSCODE  "
            cmd.CommandText = strSQLQuery
            AddParameter(cmd, dmcslno)

            '**  execute the command
            Using myDataReader1 As OleDbDataReader = cmd.ExecuteReader

                '**  load data into data table
                tblTerminal.Load(myDataReader1)

            End Using

            If tblTerminal.Rows.Count > 0 Then

                ' When several joined rows exist, only the first is reported. TRC_MACHINE comes
                ' from the lock row and USC_NAME from USERS.
                strResult = "This Bill is taken in Machine :" & tblTerminal.Rows(0).Item("TRC_MACHINE").ToString() & ", Editing user :" & tblTerminal.Rows(0).Item("USC_NAME").ToString() & "!"

            Else

                ' Repeats the filter without the USERS join, which finds rows whose trc_EDUSCODE
                ' has no USERS match; the inner join above drops those rows.
                strSQLQuery = "SELECT COUNT (trc_module) cnt FROM TRANSBLCKIPLOG WHERE trc_module = 'IP' AND trc_screen = 'IPRD' AND trc_pkslno = ?"

                cmd.CommandText = strSQLQuery
                ' Cleared so the serial is bound exactly once, for this query's single mark.
                cmd.Parameters.Clear()
                AddParameter(cmd, dmcslno)

                '**  execute the command
                Using myDataReader2 As OleDbDataReader = cmd.ExecuteReader

                    '**  load data into data table
                    tblScreen.Load(myDataReader2)

                End Using

                ' COUNT always returns one row, so Rows(0) exists even when nothing matches.
                If Convert.ToDouble(tblScreen.Rows(0).Item("cnt").ToString()) > 0 Then

                    strResult = "This Bill is  Opened for edit in another Machine!"

                Else

                    ' This is the four-letter string "null", not Nothing. Because a successful
                    ' call never returns Nothing, a caller must compare against this text to tell
                    ' that no entry exists.
                    strResult = "null"

                End If

            End If

            ' strResult is set on every path that reaches here, so Convert.ToString returns it
            ' unchanged.
            Return System.Convert.ToString(strResult)

        Catch ex As Exception

            '**  Save Error Log
            str_Conn.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")

            Return Nothing

        Finally

            '**  release memory
            cmd.Dispose()
            dbconn.Dispose()

        End Try

    End Function
End Class
