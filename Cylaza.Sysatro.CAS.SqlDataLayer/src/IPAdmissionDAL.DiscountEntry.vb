' Reads and cancels discount receipts and the discharge-bill figures around them, using
' Oracle-style SQL sent over OleDb. Every method opens its own connection from
' AppSettings.GetConnectionString, builds the SQL text, binds values to positional "?" markers and
' loads the rows into a DataTable or reads a single value. The only writes are deletediscount and
' deletedis, which run their statements in one local transaction so that a failure rolls all of
' them back. Every method logs failures through AppSettings.SaveTextToFile, which reads
' HttpContext.Current.Request, so the logging itself needs a live web request. Failure results
' differ: some methods return an empty or partly filled table, and others return Nothing, "" or
' False.
Imports System
Imports System.Data
Imports System.Data.Common
Imports System.Data.OleDb
Imports Cylaza.Sysatro.CAS.Core
Imports System.Web
Imports System.Transactions
Partial Public Class IPAdmissionDAL

    ''' <summary>
    ''' Returns the net amount, the amount received, the combined tax-plus-cess collected and the
    ''' close flag of one uncancelled bill, matched by bill number, bill date and cash/credit type.
    ''' </summary>
    Public Function billpaid(billno As String, bmddate As Date, Type As String) As System.Data.DataTable
        Dim mySqlString As String = ""
        Dim dt As New DataTable
        Dim cmd As New OleDb.OleDbCommand
        Dim cn As New OleDb.OleDbConnection
        Dim appset As New AppSettings
        Dim oConn As OleDb.OleDbConnection = New OleDb.OleDbConnection()
        Try
            oConn.ConnectionString = appset.GetConnectionString()
            oConn.Open()
            cmd.Connection = oConn
            ' NVL turns a null amount into 0, so the columns stay numeric for callers. For
            ' example, a bill with no DMN_NETAMT reads as 0.
            mySqlString += "SELECT NVL (DMN_NETAMT,0)DMN_NETAMT, "
            mySqlString += "  NVL (dmn_recvd, 0)dmn_recvd, "
            ' The leading "+" is a unary plus. The column adds sales tax collected to cess
            ' collected, with a null part counted as 0. For example, a tax of 18 and a null cess
            ' give 18.
            mySqlString += "  + NVL (DMN_SALESTAXCHCOLL, 0) + NVL (DMN_CESSCHCOLL, 0)SALESTAXCHCOLL,dmc_close "
            mySqlString += "FROM disbillmast, "
            mySqlString += "  ipadmiss, "
            ' This inline view returns one constant row, so the cross join adds no columns and
            ' does not multiply rows. If the hospital table has no rows, the whole query returns
            ' nothing.
            mySqlString += "  (SELECT 1 FROM hospital WHERE ROWNUM = 1) hospital , "
            mySqlString += "  salutation "
            mySqlString += "WHERE IPADMISS.DMC_SLNO         =DISBILLMAST.DMC_SLNO "
            mySqlString += "AND dm_no                       = ? "
            ' OleDb binds "?" by position, not by name. This value fills the dm_no marker because
            ' it is the first parameter added.
            cmd.Parameters.AddWithValue("?", If(billno, ""))
            mySqlString += "AND disbillmast.dmd_date between   "
            ' The date is written into the SQL as text in invariant dd/MM/yyyy format, and the
            ' time of day is dropped. Any moment on day d becomes the range d 00:00:00 through d
            ' 23:59:59, so the whole day is covered. Being literal text, it does not shift the
            ' positions of the two bound parameters.
            mySqlString += " to_date('" + bmddate.Date.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) + " 00:00:00','dd/MM/yyyy hh24:mi:ss')"
            mySqlString += " and to_date('" + bmddate.Date.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) + " 23:59:59','dd/MM/yyyy hh24:mi:ss')"
            mySqlString += "AND dmc_cancel                 IS NULL "
            mySqlString += "AND disbillmast.dmc_cacr        = ? "
            ' This is the second positional value, and it fills the dmc_cacr marker.
            cmd.Parameters.AddWithValue("?", If(Type, ""))
            mySqlString += "AND IPADMISS.SA_CODE            = SALUTATION.SA_CODE "
            cmd.CommandText = mySqlString
            Using dr = cmd.ExecuteReader()
                dt.Load(dr)
            End Using
            oConn.Close()
            Return dt
        Catch ex As Exception
            ' The log line names this class and method and adds the request's RawUrl. If
            ' HttpContext.Current is Nothing, this line throws and the exception escapes the
            ' method.
            appset.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " " & _
                    ", " & "Exception: " + ex.Message + " " & _
                    "Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl() + " " & _
                    "- " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' On failure the caller gets the same DataTable back. It can be empty or partly
            ' loaded, depending on where the error happened.
            Return dt
        Finally
            ' Disposing in Finally releases the command and the connection even when Close was
            ' skipped by an exception.
            cmd.Dispose()
            oConn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Totals the uncancelled receipts of one bill serial (dmc_slno), leaving out type 'A'. It
    ''' returns the discount total, the net collected amount and the tax and cess collected.
    ''' </summary>
    Public Function getdiscount(dmcslno As String) As DataTable
        Dim cmd As New OleDbCommand
        Dim appset As New AppSettings
        Dim cn As New OleDb.OleDbConnection
        Dim mystring As String = ""
        Dim datatab As New DataTable
        Try
            cn.ConnectionString = appset.GetConnectionString()
            cn.Open()
            cmd.Connection = cn
            mystring = "  SELECT SUM (IPRECEIPT.IRN_DISCOUNT)IRN_DISCOUNT, "
            mystring += "         SUM (IPRECEIPT.IRN_AMOUNT) "
            mystring += "       + SUM (IRN_CHEQUE) "
            mystring += "       + SUM (IRN_CARD) "
            ' collectedAmt is the money taken in minus the money paid back. For example, cash
            ' 1000, cheque 500 and card 0, with balance 100, refund cheque 0 and refund card null,
            ' gives 1500 − 100 = 1400.
            mystring += "       - SUM (IRN_BALANCE + IRN_REFCHEQ + NVL (IRN_REFCARD, 0))collectedAmt, "
            ' These two sums have no alias, so their column names are whatever the provider
            ' reports for the expression. Reading them by position avoids depending on that name.
            mystring += "       SUM (NVL (IRN_SALETAXCOLL, 0)), "
            mystring += "       SUM (NVL (IRN_CESSCOLL, 0)) "
            mystring += "  FROM IPRECEIPT "
            ' Because "<>" is never true for null, rows with a null dmc_type drop out along with
            ' type 'A'. With no GROUP BY, the aggregate returns one row even when nothing matches,
            ' and that row's sums are null.
            mystring += " WHERE dmc_slno = ? AND dmc_type <> 'A' AND irc_cancel IS NULL "
            cmd.Parameters.AddWithValue("?", If(dmcslno, ""))

            cmd.CommandText = mystring
            Using dr = cmd.ExecuteReader
                datatab.Load(dr)
            End Using
            cn.Close()
            Return datatab
        Catch ex As Exception
            appset.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " " & _
              ", " & "Exception: " + ex.Message + " " & _
              "Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl() + " " & _
              "- " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Here failure returns Nothing, not an empty table, so callers must check for Nothing
            ' before reading rows.
            Return Nothing
        Finally
            cmd.Dispose()
            cn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Lists discount-screen receipts together with the patient, user and bill details, narrowed by
    ''' a filter supplied by the caller.
    ''' </summary>
    Public Function getadvsearch(_filter As String) As DataTable
        Dim cmd As New OleDbCommand
        Dim appset As New AppSettings
        Dim cn As New OleDb.OleDbConnection
        Dim mystring As String = ""
        Dim datatab As New DataTable
        Try
            cn.ConnectionString = appset.GetConnectionString()
            cn.Open()
            cmd.Connection = cn
            mystring = "   SELECT IPRECEIPT.IR_NO, "
            mystring += "         IPRECEIPT.IRC_SLNO, "
            mystring += "         IPRECEIPT.IRD_DATE, "
            mystring += "         IPRECEIPT.DMC_SLNO, "
            ' IRN_AMOUNT here is the sum of seven payment and refund columns on one row. None of
            ' them is wrapped in NVL, so a single null part makes the row's total null.
            mystring += "         (  IPRECEIPT.IRN_AMOUNT "
            mystring += "          + IPRECEIPT.IRN_CHEQUE "
            mystring += "          + IPRECEIPT.IRN_CARD "
            mystring += "          + IPRECEIPT.IRN_NEFT "
            mystring += "          + IPRECEIPT.IRN_BALANCE "
            mystring += "          + IPRECEIPT.IRN_REFCHEQ "
            mystring += "          + IPRECEIPT.IRN_REFCARD) "
            mystring += "            IRN_AMOUNT, "
            mystring += "         IPRECEIPT.IRN_DISCOUNT, "
            mystring += "         IPRECEIPT.IRC_CANCEL, "
            mystring += "         IPRECEIPT.IRC_DESC, "
            mystring += "         IPRECEIPT.PT_NO, "
            ' This builds a display name from the salutation alias and the patient name. INITCAP
            ' capitalises the first letter of each word, so alias MR and name ABC DEF give "Mr.Abc
            ' Def".
            mystring += "         INITCAP( SALUTATION.SAC_ALIAS || '.' || PATIENT.ptc_ptname) ptc_ptname, "
            mystring += "         IPRECEIPT.DMC_TYPE, "
            mystring += "         users.usc_name , "
            mystring += "         DISBILLMAST.DM_NO, "
            mystring += "         disbillmast.dmd_date, "
            mystring += "         DISBILLMAST.DMC_CACR, "
            mystring += "         DISBILLMAST.DMN_RECVD , "
            mystring += "         DISBILLMAST.DMN_NETAMT, "
            mystring += "       DISBILLMAST.DMC_SLNO, "
            mystring += "       DISBILLMAST.DMC_PATIENT "
            mystring += "    FROM IPRECEIPT, PATIENT, users ,DISBILLMAST ,SALUTATION"
            mystring += "   WHERE     PATIENT.PT_NO = IPRECEIPT.PT_NO "
            mystring += "         AND (IPRECEIPT.us_code = users.us_code) "
            mystring += "         and IPRECEIPT.DMC_SLNO = DISBILLMAST.DMC_SLNO  AND SALUTATION.SA_CODE  = PATIENT.SA_CODE "
            ' The text ends with "and" and no trailing space, so the filter that follows completes
            ' this condition.
            mystring += "         AND IRC_SCREEN = 'DISCOUNT' and"

            ' The fragment is added as raw SQL between "and" and "ORDER BY" with no separators. It
            ' must be a complete boolean condition and supply its own leading and trailing spaces.
            ' An empty fragment leaves the statement ending in "and".
            mystring += _filter
            ' Receipts are sorted newest date first. Receipts on the same date are sorted by
            ' receipt number in ascending order.
            mystring += "ORDER BY IPRECEIPT.IRD_DATE DESC, IPRECEIPT.IR_NO ASC "
            cmd.CommandText = mystring
            Using dr = cmd.ExecuteReader
                datatab.Load(dr)
            End Using
            Return datatab
        Catch ex As Exception
            appset.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " " & _
              ", " & "Exception: " + ex.Message + " " & _
              "Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl() + " " & _
              "- " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' On failure the caller gets the table back, not Nothing, unlike getdiscount and
            ' getirno.
            Return datatab
        Finally
            cmd.Dispose()
            cn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Loads one discount-screen receipt by its serial (IRC_SLNO), with patient, bill and user
    ''' details, so it can be shown again.
    ''' </summary>
    Public Function getirno(slno As String) As DataTable
        Dim cmd As New OleDbCommand
        Dim appset As New AppSettings
        Dim cn As New OleDb.OleDbConnection
        Dim mystring As String = ""
        Dim datatab As New DataTable
        Try
            cn.ConnectionString = appset.GetConnectionString()
            cn.Open()
            cmd.Connection = cn
            ' The column named dmd_date holds the database's current time, not the bill date. The
            ' bill's own DMD_DATE comes back under the alias Billdate.
            mystring = "   SELECT  sysdate dmd_date, "
            mystring += "            DISBILLMAST.dm_no, "
            mystring += "           DISBILLMAST.DMC_CACR,             "
            mystring += "             IPRECEIPT.IRN_DISCOUNT ,     "
            mystring += "           IPRECEIPT.DA_CODE, "
            mystring += "             IPRECEIPT.IRN_AMOUNT ,   "
            mystring += "          IPRECEIPT.IRN_CHEQUE ,     "
            mystring += "          IPRECEIPT.IRC_CHQNO ,      "
            mystring += "          IPRECEIPT.IRD_CHQDATE ,     "
            mystring += "          IPRECEIPT.IRC_ACCNO ,      "
            mystring += "          IPRECEIPT.IRC_BANK ,        "
            mystring += "          IPRECEIPT.IRN_CARD ,         "
            mystring += "          IPRECEIPT.IRC_CARDNO ,     "
            mystring += "          IPRECEIPT.IRC_CARDNAME , "
            mystring += "          IPRECEIPT.IRN_BALANCE ,   "
            mystring += "          IPRECEIPT.IRN_REFCHEQ ,      "
            mystring += "          IPRECEIPT.IRC_REFCHQNO ,        "
            mystring += "          IPRECEIPT.IRD_REFCHQDT ,        "
            mystring += "          IPRECEIPT.IRC_REFACCNO ,    "
            mystring += "          IPRECEIPT.IRC_REFBANK ,              "
            mystring += "          IPRECEIPT.IRN_COLLECTED ,      "
            mystring += "          IPRECEIPT.IRN_OUTSTAND ,       "
            mystring += "          IPRECEIPT.IR_NO ,     "
            mystring += "          IPRECEIPT.PT_NO ,     "
            mystring += "           IPRECEIPT.IRC_CANCEL ,        "
            mystring += "            IPRECEIPT.IRC_SLNO ,     "
            mystring += "           IPRECEIPT.IRC_DESC ,        "
            mystring += "            IPRECEIPT.IRD_DATE ,     "
            mystring += "            IPRECEIPT.IRN_ADJPAID ,  "
            mystring += "          IPRECEIPT.IRN_ADJRECV , "
            mystring += "          IPRECEIPT.US_CODE ,     "
            mystring += "           IPRECEIPT.IRC_PATIENT ,     "
            mystring += "           PATIENT.PTC_PTNAME ,       "
            ' A scalar subquery fills sacalias. It gives null when no salutation matches and does
            ' not remove the receipt row.
            mystring += "           PATIENT.SA_CODE ,     (select sac_alias from salutation where sa_code=patient.sa_code) sacalias ,"
            mystring += "           IPRECEIPT.IRN_TOTAL ,      "
            mystring += "           IPRECEIPT.CN_CODE ,    "
            mystring += "          IPRECEIPT.IPC_ENT     , "
            mystring += "             IPRECEIPT.dmc_slno, "
            ' These constant columns make the table carry balance, credit, tax, cess and advance
            ' fields that start at zero after loading.
            mystring += "             0.00 balance, "
            mystring += "             ipreceipt.irc_close,IPRECEIPT.irc_finyear, 0 DMN_CREDIT, 0 DMN_CRRECVD, "
            mystring += "            IPRECEIPT.IRN_SALETAX, "
            mystring += "            IPRECEIPT.IRN_CESS, "
            mystring += "            IPRECEIPT.IRN_SALETAXCOLL, "
            mystring += "            IPRECEIPT.IRN_CESSCOLL, "
            mystring += "            0.00 taxcollamt , "
            mystring += "           0.00 cesscollamt, "
            mystring += "            0.00 advsettled, "
            mystring += "            IPRECEIPT.IPC_MHCODE,IPRECEIPT.DC_CODE ,IRC_SCREEN ,DISBILLMAST.DMD_DATE Billdate ,users.usc_name,users.usc_alias               "
            mystring += "     FROM IPRECEIPT , "
            mystring += "          PATIENT   ,   "
            mystring += "         DISBILLMAST,USERS      "
            ' These are inner joins, so a receipt without a matching patient, bill or user row
            ' returns no rows at all.
            mystring += "    WHERE ( PATIENT.PT_NO = IPRECEIPT.PT_NO ) and  "
            mystring += "    IPRECEIPT.dmc_slno = DISBILLMAST.DMC_SLNO  and  "
            mystring += "   ipreceipt.us_code=users.us_code and "
            mystring += "          ( ( IPRECEIPT.IRC_SLNO = ? ) ) and IPRECEIPT.IRC_SCREEN = 'DISCOUNT' "
            cmd.Parameters.AddWithValue("?", If(slno, ""))
            cmd.CommandText = mystring
            Using dr = cmd.ExecuteReader
                datatab.Load(dr)
            End Using
            cn.Close()
            Return datatab
        Catch ex As Exception
            appset.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " " & _
              ", " & "Exception: " + ex.Message + " " & _
              "Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl() + " " & _
              "- " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Failure returns Nothing, so callers must tell it apart from an empty result.
            Return Nothing
        Finally
            cmd.Dispose()
            cn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns the payable, advance, credit and received amounts of one bill, matched by dmc_slno,
    ''' with every null read as 0.
    ''' </summary>
    Public Function getbillnumber(dmslno As String) As DataTable
        Dim mySqlString As String = ""
        Dim dt As New DataTable
        Dim cmd As New OleDb.OleDbCommand
        Dim appset As New AppSettings
        Dim cn As New OleDb.OleDbConnection
        Try
            cn.ConnectionString = appset.GetConnectionString()
            cn.Open()
            cmd.Connection = cn

            ' ADVCH repeats DMN_ADVANCECH under a second column name. Both carry the same NVL'd
            ' value.
            mySqlString = " SELECT  NVL(DMN_finalPTPAYABLE,0) DMN_finalPTPAYABLE ,NVL(DMN_ADVANCECH,0) DMN_ADVANCECH,NVL(DMN_CREDIT,0) DMN_CREDIT,  NVL (DMN_ADVANCECH, 0) ADVCH ,NVL(DMN_RECVD,0) DMN_RECVD "
            mySqlString += "  FROM disbillmast "
            mySqlString += " WHERE dmc_slno = ? "
            cmd.Parameters.AddWithValue("?", If(dmslno, ""))
            cmd.CommandText = mySqlString
            Using dr = cmd.ExecuteReader()
                dt.Load(dr)
            End Using
            cn.Close()
            Return dt
        Catch ex As Exception
            appset.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " " & _
                ", " & "Exception: " + ex.Message + " " & _
                "Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl() + " " & _
                "- " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' On failure the table is returned, not Nothing.
            Return dt
        Finally
            cmd.Dispose()
            cn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Calls the database function F_CHK_DUE for a patient number and an MhCode, and returns its
    ''' result as a string.
    ''' </summary>
    Public Function getdueamt(patno As String, MhCode As String) As String
        Dim mySqlString As String = ""
        Dim cmd As New OleDb.OleDbCommand
        Dim appset As New AppSettings
        Dim cn As New OleDb.OleDbConnection
        Try
            cn.ConnectionString = appset.GetConnectionString()
            cn.Open()
            cmd.Connection = cn
            ' Selecting from dual runs the function exactly once and returns its result as one row
            ' with one column. The two markers are bound in order: patient number first, then
            ' MhCode.
            mySqlString = " select   F_CHK_DUE(?,?)from dual "
            cmd.Parameters.AddWithValue("?", If(patno, ""))
            cmd.Parameters.AddWithValue("?", If(MhCode, ""))

            cmd.CommandText = mySqlString
            Dim ageing As String = ""
            ' ExecuteScalar returns the first column of the first row as an Object. Storing it in
            ' a String relies on VB's implicit conversion.
            ageing = cmd.ExecuteScalar()
            Return ageing
        Catch ex As Exception
            appset.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " " & _
                ", " & "Exception: " + ex.Message + " " & _
                "Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl() + " " & _
                "- " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' An empty string stands for failure, so it cannot be told apart from a function that
            ' really returned an empty value.
            Return ""
        Finally
            cmd.Dispose()
            cn.Dispose()
        End Try
    End Function


    ''' <summary>
    ''' Writes one APPLOG audit row from the DTO inside a transaction. It does not change IPRECEIPT.
    ''' </summary>
    Public Function deletediscount(_ApplogDTO As Core.ApplogDto) As String
        Dim mystring As String = ""
        Dim newtran As Boolean = False
        Dim cmd As New OleDbCommand
        Dim trn As OleDb.OleDbTransaction
        Dim appset As New AppSettings
        Dim cn As New OleDb.OleDbConnection
        Try
            cn.ConnectionString = appset.GetConnectionString()
            cn.Open()
            cmd.Connection = cn
            ' trn stays Nothing if Open or BeginTransaction fails. That is why the Catch and
            ' Finally blocks test it before using it.
            trn = cn.BeginTransaction
            cmd.Transaction = trn
            With _ApplogDTO
                mystring = " INSERT INTO APPLOG ( APC_MODULE , APD_DATE , APC_DOCNO , APD_DOCDATE , APC_TYPE ,  "
                mystring += "APC_BEFORE , APC_ACTION , APC_AFTER , PT_NO , US_CODE , APC_REASON , CREATED_US_CODE  "
                mystring += ", apc_mhcode  ) VALUES ( ? , SYSDATE ,  "
                ' The document-date string must match the mask dd/mm/yyyy hh12:mi:ss AM. If it
                ' does not, the insert fails and the transaction rolls back.
                mystring += "? ,to_date( ?,'dd/mm/yyyy hh12:mi:ss AM'), ? , ? , ? , ? ,  "
                mystring += "? , ? , ? , ? , ?  )  "
                ' The twelve values are added in the same order as the twelve markers, because
                ' OleDb matches them by position. APD_DATE needs no value since it uses SYSDATE.
                cmd.Parameters.AddWithValue("?", If(.APC_MODULE, ""))
                cmd.Parameters.AddWithValue("?", If(.APC_DOCNO, ""))
                ' CStr turns APD_DOCDATE into text, and that text is what gets parsed against the
                ' to_date mask.
                cmd.Parameters.AddWithValue("?", If(CStr(.APD_DOCDATE), ""))
                cmd.Parameters.AddWithValue("?", If(.APC_TYPE, ""))
                cmd.Parameters.AddWithValue("?", If(.APC_BEFORE, ""))
                cmd.Parameters.AddWithValue("?", If(.APC_ACTION, ""))
                cmd.Parameters.AddWithValue("?", If(.APC_AFTER, ""))
                cmd.Parameters.AddWithValue("?", If(.PT_NO, ""))
                cmd.Parameters.AddWithValue("?", If(.US_CODE, ""))
                cmd.Parameters.AddWithValue("?", If(.APC_REASON, ""))
                cmd.Parameters.AddWithValue("?", If(.CREATED_US_CODE, ""))
                cmd.Parameters.AddWithValue("?", If(.apc_mhcode, ""))
            End With

            cmd.CommandText = mystring
            cmd.ExecuteNonQuery()
            trn.Commit()
            cn.Close()

        Catch ex As Exception
            ' Rolling back undoes the insert when ExecuteNonQuery or Commit throws, so no partial
            ' audit row is left.
            If trn IsNot Nothing Then trn.Rollback()
            appset.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " " & _
                ", " & "Exception: " + ex.Message + " " & _
                "Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl() + " " & _
                "- " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
        Finally
            If trn IsNot Nothing Then trn.Dispose()
            cmd.Dispose()
            cn.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Cancels one receipt, reopens the other live receipts of the same bill and records an audit
    ''' row. All three statements share one transaction, and the method returns True only when all
    ''' of them commit.
    ''' </summary>
    Public Function deletedis(applog As Core.ApplogDto, ircslno As String, dmcslno As String) As Boolean
        Dim mystring As String = ""
        Dim cmd As New OleDbCommand
        Dim trn As OleDb.OleDbTransaction
        Dim appset As New AppSettings
        Dim cn As New OleDb.OleDbConnection
        Try
            cn.ConnectionString = appset.GetConnectionString()
            cn.Open()
            cmd.Connection = cn
            trn = cn.BeginTransaction
            cmd.Transaction = trn
            ' The receipt is marked 'C' in IRC_CANCEL, which the other queries here treat as
            ' cancelled through their "IS NULL" tests.
            mystring = " UPDATE IPRECEIPT "
            mystring += "   SET IRC_CANCEL = 'C' "
            mystring += " WHERE IRC_SLNO = ? "
            cmd.Parameters.AddWithValue("?", If(ircslno, ""))
            cmd.CommandText = mystring
            cmd.ExecuteNonQuery()
            ' The same command is reused for every statement. Clearing its parameters stops the
            ' earlier positional values from being bound to the next statement's markers.
            cmd.Parameters.Clear()
            ' Every uncancelled receipt of the bill, except the one just cancelled, gets irc_close
            ' = 'N'. The cancelled receipt is excluded by both "irc_slno <> ?" and "irc_cancel IS
            ' NULL".
            mystring = " UPDATE ipreceipt "
            mystring += "   SET irc_close = 'N' "
            mystring += " WHERE     dmc_slno = ? "
            cmd.Parameters.AddWithValue("?", If(dmcslno, ""))
            ' The markers are filled in order: dmc_slno first, then the receipt serial.
            mystring += "       AND irc_slno <> ? "
            cmd.Parameters.AddWithValue("?", If(ircslno, ""))
            mystring += "       AND irc_cancel IS NULL "
            cmd.CommandText = mystring
            cmd.ExecuteNonQuery()
            cmd.Parameters.Clear()

            With applog
                mystring = " INSERT INTO APPLOG (APC_MODULE, "
                mystring += "                    APD_DATE, "
                mystring += "                    APC_DOCNO, "
                mystring += "                    APD_DOCDATE, "
                mystring += "                    APC_TYPE, "
                mystring += "                    APC_BEFORE, "
                mystring += "                    APC_ACTION, "
                mystring += "                    APC_AFTER, "
                mystring += "                    PT_NO, "
                mystring += "                    US_CODE, "
                mystring += "                    APC_REASON, "
                mystring += "                    CREATED_US_CODE, "
                mystring += "                    APC_MHCODE) "
                mystring += "     VALUES (?, "
                cmd.Parameters.AddWithValue("?", If(applog.APC_MODULE, ""))
                ' APD_DATE is placed into the SQL as text, not bound as a parameter, so its value
                ' must be a valid SQL expression for a date.
                mystring += "             " & applog.APD_DATE & ", "
                mystring += "             ?, "
                cmd.Parameters.AddWithValue("?", If(applog.APC_DOCNO, ""))
                ' Convert.ToDateTime parses APD_DOCDATE and the time of day is dropped. A value it
                ' cannot parse throws, which rolls back both updates.
                mystring += "             TO_DATE('" & Convert.ToDateTime(applog.APD_DOCDATE).Date.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy'), "
                mystring += "             ?, "
                cmd.Parameters.AddWithValue("?", If(applog.APC_TYPE, ""))
                mystring += "             ?, "
                cmd.Parameters.AddWithValue("?", If(applog.APC_BEFORE, ""))
                mystring += "             ?, "
                cmd.Parameters.AddWithValue("?", If(applog.APC_ACTION, ""))
                mystring += "             ?, "
                cmd.Parameters.AddWithValue("?", If(applog.APC_AFTER, ""))
                mystring += "             ?, "
                cmd.Parameters.AddWithValue("?", If(applog.PT_NO, ""))
                mystring += "             ?, "
                cmd.Parameters.AddWithValue("?", If(applog.US_CODE, ""))
                mystring += "             ?, "
                cmd.Parameters.AddWithValue("?", If(applog.APC_REASON, ""))
                mystring += "             ?, "
                cmd.Parameters.AddWithValue("?", If(applog.CREATED_US_CODE, ""))
                mystring += "             ?) "
                cmd.Parameters.AddWithValue("?", If(applog.apc_mhcode, ""))

            End With
            cmd.CommandText = mystring
            cmd.ExecuteNonQuery()
            ' Committing here makes the cancellation, the reopening and the audit row visible
            ' together.
            trn.Commit()
            cn.Close()
            Return True
        Catch ex As Exception
            ' A failure at any step undoes every statement run so far, and the method then returns
            ' False.
            If trn IsNot Nothing Then trn.Rollback()
            appset.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " " & _
                ", " & "Exception: " + ex.Message + " " & _
                "Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl() + " " & _
                "- " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            cmd.Dispose()
            cn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns every salutation code with its description and alias, unfiltered.
    ''' </summary>
    Public Function GetSalutation() As DataTable
        Dim cmd As New OleDbCommand
        Dim cn As New OleDb.OleDbConnection
        Dim mystring As String = ""
        Dim datatab As New DataTable
        Dim appset As New AppSettings
        Try
            cn.ConnectionString = appset.GetConnectionString()
            cn.Open()
            cmd.Connection = cn
            mystring = " select   SALUTATION.SA_CODE,SALUTATION.SAC_DESC,SALUTATION.SAC_ALIAS from salutation "

            cmd.CommandText = mystring
            Using dr = cmd.ExecuteReader
                datatab.Load(dr)
            End Using
            Return datatab
        Catch ex As Exception
            appset.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " " & _
              ", " & "Exception: " + ex.Message + " " & _
              "Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl() + " " & _
              "- " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Failure returns Nothing, not an empty table.
            Return Nothing
        Finally
            cmd.Dispose()
            cn.Dispose()
        End Try
    End Function

End Class
