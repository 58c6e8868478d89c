' Keeps IPOPENCASH opening-cash records: reading the latest one and the full list, checking for an
' active entry per user and day, inserting, updating and cancelling. Every method opens its own
' OleDb connection from AppSettings, logs exceptions through SaveTextToFile and returns Nothing or
' False on failure. Cancelling only sets OPC_CANCEL, so rows are never deleted.
' validatesaveopeningcash skips cancelled rows, while FetchFullIPCash lists every row.
' SaveOpeningCash does not repeat the validation check, so a caller that wants only one active
' entry per user and day has to call validatesaveopeningcash first.
Option Explicit On

Imports Cylaza.Sysatro.CAS.Core

Public Class OpeningCashDAL
    ''' <summary>
    ''' Overwritten with AppSettings.GetClinicalUser at the start of both fetch methods and of
    ''' validatesaveopeningcash.
    ''' </summary>
    Dim sClinicalUser As String = ""


    ''' <summary>
    ''' Works in two steps on one command and one transaction. The database function
    ''' find_last_ipcash returns a serial number, and the matching IPOPENCASH row is then read by
    ''' OP_SLNO. If the function returns NULL, DBNull.ToString gives "", which Oracle reads as NULL,
    ''' so the second query matches nothing and an empty table comes back.
    ''' </summary>
    Public Function FetchLastIPCash() As DataTable

        Dim AS1 As New AppSettings
        Dim sqlCon As New OleDb.OleDbConnection
        Dim sqlCmd As New OleDb.OleDbCommand
        Dim sqlTrans As OleDb.OleDbTransaction
        Dim GenFunctions As New ClassDbFunctions
        Dim strQrySave As String = ""


        Try
            sClinicalUser = AS1.GetClinicalUser
            sqlCon.ConnectionString = AS1.GetConnectionString()
            sqlCon.Open()
            sqlCmd.Connection = sqlCon
            sqlTrans = sqlCon.BeginTransaction
            sqlCmd.Transaction = sqlTrans

            ' Selecting a function from dual always yields exactly one row, so the dt.Rows(0) read
            ' below has a row to read.
            strQrySave = " select find_last_ipcash ipcslno from  dual"

            sqlCmd.CommandText = strQrySave

            Dim dt As New DataTable
            Using sqlRead As OleDb.OleDbDataReader = sqlCmd.ExecuteReader
                dt.Load(sqlRead)

            End Using
            strQrySave = " SELECT  IPOPENCASH.OPN_AMOUNT , "
            strQrySave &= "          IPOPENCASH.OPC_CANCEL , "

            strQrySave &= "           IPOPENCASH.US_CODE , "
            strQrySave &= "           IPOPENCASH.OP_SLNO , "
            strQrySave &= "           IPOPENCASH.OPD_DATE , IPOPENCASH.CN_CODE,IPOPENCASH.OPC_MHCODE     "
            strQrySave &= "        FROM IPOPENCASH      "
            strQrySave &= "        WHERE ( IPOPENCASH.OP_SLNO = ? )    "

            sqlCmd.CommandText = strQrySave
            ' OleDb binds "?" placeholders by the order in which parameters are added, not by
            ' name. This first and only parameter therefore fills OP_SLNO.
            sqlCmd.Parameters.AddWithValue("?", dt.Rows(0)("ipcslno").ToString())

            Dim dto As New DataTable
            Using sqlRead As OleDb.OleDbDataReader = sqlCmd.ExecuteReader
                dto.Load(sqlRead)

            End Using
            ' The transaction only covers reads and is committed once both result sets are loaded.
            ' The connection is closed here and disposed again in Finally.
            sqlTrans.Commit()

            sqlCon.Close()
            Return dto

        Catch ex As Exception
            AS1.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            sqlCmd.Dispose()

            sqlCon.Dispose()
        End Try


    End Function
    ''' <summary>
    ''' The inner join with USERS adds USC_NAME and leaves out any record whose US_CODE has no USERS
    ''' row. Cancelled records are included, and the list is sorted newest OPD_DATE first.
    ''' </summary>
    Public Function FetchFullIPCash() As DataTable

        Dim AS1 As New AppSettings
        Dim sqlCon As New OleDb.OleDbConnection
        Dim sqlCmd As New OleDb.OleDbCommand
        Dim sqlTrans As OleDb.OleDbTransaction
        Dim GenFunctions As New ClassDbFunctions
        Dim strQrySave As String = ""


        Try
            sClinicalUser = AS1.GetClinicalUser
            sqlCon.ConnectionString = AS1.GetConnectionString()
            sqlCon.Open()
            sqlCmd.Connection = sqlCon
            sqlTrans = sqlCon.BeginTransaction
            sqlCmd.Transaction = sqlTrans


            strQrySave = " SELECT  IPOPENCASH.OP_SLNO, IPOPENCASH.OPD_DATE , IPOPENCASH.OPN_AMOUNT ,  "
            strQrySave &= "IPOPENCASH.OPC_CANCEL , IPOPENCASH.US_CODE, USERS.USC_NAME FROM IPOPENCASH, "
            strQrySave &= " users where IPOPENCASH.US_CODE=USERS.US_CODE order by opd_date desc  "
            sqlCmd.CommandText = strQrySave

            Dim dto As New DataTable
            Using sqlRead As OleDb.OleDbDataReader = sqlCmd.ExecuteReader
                dto.Load(sqlRead)

            End Using
            sqlTrans.Commit()

            sqlCon.Close()
            Return dto

        Catch ex As Exception
            AS1.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            sqlCmd.Dispose()

            sqlCon.Dispose()
        End Try


    End Function

    ''' <summary>
    ''' Returns the uncancelled rows for one user on one day; a non-empty table means an active
    ''' entry already exists. On an exception the handler logs it and the function ends without a
    ''' Return, so the caller receives Nothing.
    ''' </summary>
    Public Function validatesaveopeningcash(ByVal opdate As DateTime, ByVal uscode As String) As DataTable
        Dim sqlCmd As New OleDb.OleDbCommand
        Dim asp As New AppSettings
        Dim strSQL As String = ""
        Dim sqlCon As New OleDb.OleDbConnection
        Dim dt As New DataTable

        Try
            sClinicalUser = asp.GetClinicalUser
            sqlCon.ConnectionString = asp.GetConnectionString()
            sqlCon.Open()
            sqlCmd.Connection = sqlCon


            ' The time part of opdate is dropped by the format, and trunc drops it from OPD_DATE,
            ' so entries match on the calendar day alone. Any non-null OPC_CANCEL, such as the 'C'
            ' set by CancelOpeningCash, excludes a row.
            strSQL = "select * from IPOPENCASH where trunc(OPD_DATE)=to_date('" & opdate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/mm/yyyy')  AND US_CODE=? AND OPC_CANCEL IS NULL"

            sqlCmd.CommandText = strSQL
            ' A Nothing user code is sent as "", which Oracle treats as NULL. US_CODE = NULL
            ' matches no row, so the result is empty.
            sqlCmd.Parameters.AddWithValue("?", If(uscode, ""))
            Using sqlRd As OleDb.OleDbDataReader = sqlCmd.ExecuteReader
                dt.Load(sqlRd)
            End Using

            sqlCon.Close()
            Return dt

        Catch ex As Exception
            asp.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
        Finally
            sqlCmd.Dispose()
            sqlCon.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Runs two statements on one command without a transaction. First gen_ipcashslno produces the
    ''' new serial number from the current year (taken from sysdate) and mhcode, then the row is
    ''' inserted with that number. The year comes from the server clock, not from opdate, so an
    ''' entry back-dated into the previous year is numbered with the current year.
    ''' </summary>
    Public Function SaveOpeningCash(ByVal opamnt As Double, ByVal uscode As String, ByVal opslno As String, ByVal opdate As DateTime, ByVal cncode As String, ByVal mhcode As String) As Boolean
        Dim sqlCmd As New OleDb.OleDbCommand
        Dim sqlCon As New OleDb.OleDbConnection
        Dim asp As New AppSettings
        Dim strSQL As String = ""

        Try
            sqlCon.ConnectionString = asp.GetConnectionString()
            sqlCon.Open()
            sqlCmd.Connection = sqlCon

            strSQL = "select gen_ipcashslno(to_char(sysdate, 'YYYY'),?) slno from dual"

            sqlCmd.CommandText = strSQL
            sqlCmd.Parameters.AddWithValue("?", If(mhcode, ""))
            ' ExecuteScalar returns an Object, which is converted to String by the assignment.
            Dim strnewslno As String = sqlCmd.ExecuteScalar()



            strSQL = " INSERT INTO IPOPENCASH ( OPN_AMOUNT, US_CODE, OP_SLNO, OPD_DATE, CN_CODE, OPC_MHCODE ) "
            ' Only the date part of opdate is stored, through an inline literal. OPC_CANCEL is not
            ' in the column list, so the new row takes that column's default.
            strSQL &= "  VALUES ( ?, ?, ?,  to_date('" & opdate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy'), ?, ? ) "

            sqlCmd.CommandText = strSQL
            ' The mhcode parameter from the serial-number query is still on the command. Without
            ' this Clear it would bind to the first placeholder of the INSERT and shift every
            ' value by one.
            sqlCmd.Parameters.Clear()
            ' These five parameters must follow the placeholder order in VALUES: amount, user,
            ' serial number, clinic code, mhcode. The date sits between serial number and clinic
            ' code but is inlined, so it takes no parameter.
            sqlCmd.Parameters.AddWithValue("?", opamnt)
            sqlCmd.Parameters.AddWithValue("?", If(uscode, ""))
            sqlCmd.Parameters.AddWithValue("?", If(strnewslno, ""))
            sqlCmd.Parameters.AddWithValue("?", If(cncode, ""))
            sqlCmd.Parameters.AddWithValue("?", If(mhcode, ""))
            sqlCmd.ExecuteNonQuery()
            Return True

        Catch ex As Exception
            asp.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            sqlCmd.Dispose()
            sqlCon.Dispose()
        End Try


    End Function

    ''' <summary>
    ''' Changes the amount and the date of the row with the given serial number and leaves
    ''' OPC_CANCEL unchanged. The row count from ExecuteNonQuery is not checked, so True comes back
    ''' even when no row matched.
    ''' </summary>
    Public Function UpdateOpeningCash(ByVal opamnt As Double, ByVal opslno As String, ByVal opdate As DateTime) As Boolean
        Dim sqlCmd As New OleDb.OleDbCommand
        Dim sqlCon As New OleDb.OleDbConnection
        Dim asp As New AppSettings
        Dim strSQL As String = ""

        Try
            sqlCon.ConnectionString = asp.GetConnectionString()
            sqlCon.Open()
            sqlCmd.Connection = sqlCon


            strSQL = "update ipopencash set OPN_AMOUNT=?, OPD_DATE=to_date('" & opdate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy') where OP_SLNO=?"


            sqlCmd.CommandText = strSQL
            ' Parameter order follows the SQL text: the amount for OPN_AMOUNT first, then the
            ' serial number for the WHERE clause.
            sqlCmd.Parameters.AddWithValue("?", opamnt)
            sqlCmd.Parameters.AddWithValue("?", If(opslno, ""))
            sqlCmd.ExecuteNonQuery()
            Return True

        Catch ex As Exception
            asp.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            sqlCmd.Dispose()
            sqlCon.Dispose()
        End Try


    End Function

    ''' <summary>
    ''' Marks the row as cancelled by setting OPC_CANCEL to 'C' and keeps the row. A repeated call
    ''' sets the same value again and still returns True. After this, validatesaveopeningcash no
    ''' longer counts the row, while FetchFullIPCash and FetchLastIPCash still return it with its
    ''' flag.
    ''' </summary>
    Public Function CancelOpeningCash(ByVal opslno As String) As Boolean
        Dim sqlCmd As New OleDb.OleDbCommand
        Dim sqlCon As New OleDb.OleDbConnection
        Dim asp As New AppSettings
        Dim strSQL As String = ""

        Try
            sqlCon.ConnectionString = asp.GetConnectionString()
            sqlCon.Open()
            sqlCmd.Connection = sqlCon


            strSQL = "update ipopencash set OPC_CANCEL='C' where OP_SLNO=?"


            sqlCmd.CommandText = strSQL
            sqlCmd.Parameters.AddWithValue("?", If(opslno, ""))
            sqlCmd.ExecuteNonQuery()
            Return True

        Catch ex As Exception
            asp.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            sqlCmd.Dispose()
            sqlCon.Dispose()
        End Try


    End Function
End Class
