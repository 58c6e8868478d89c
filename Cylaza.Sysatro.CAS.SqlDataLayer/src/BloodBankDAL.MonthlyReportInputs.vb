' Reads and writes the data behind a blood bank's monthly report, for one hospital identified by
' an MH_CODE value. Saved report HTML lives in COMMONHTMLRPTOUTPUT: CheckMIexist counts the rows
' for a month, InsertMinputs adds one, and GetExistingMIs reads them back with the saving user's
' name. The donor, infection and component readers work in two steps. First they look up the
' month's MSN_SERIAL in BBMONTHLYSTOCKMASTER, and then they read the matching summary detail table
' by that serial. GetStockPeriod lists the months that have such a master row, and
' GetDiscradedStock counts discarded units by parsing remark text. Methods share no state: each
' call builds its own AppSettings, connection and command, logs any exception and returns 0, False
' or Nothing instead of rethrowing.
Imports Cylaza.Sysatro.CAS.Core
Imports System.Data.SqlClient
Imports System.Data.OleDb
Imports System.Data.OracleClient
Imports System.Web

Partial Public Class BloodBankDAL

#Region "M0 Inputs"

    ''' <summary>
    ''' Returns the number of saved report rows for the hospital, month and year. Only MHCODE is
    ''' bound as a parameter; month and year are written into the SQL text.
    ''' </summary>
    Public Function CheckMIexist(ByVal M As Integer, ByVal Y As Integer, ByVal MHCODE As String) As Integer
        Dim ASP As New AppSettings
        Dim Command As New OleDbCommand
        Dim Connection As New OleDbConnection
        Dim SQLid As String = ""
        Dim cnt As Integer = 0
        Try
            Connection.ConnectionString = ASP.GetConnectionString()
            Connection.Open()
            Command.Connection = Connection
            SQLid = "select count(*) cnt from COMMONHTMLRPTOUTPUT where MH_CODE=? and CMN_MONTH=" & M & " and CMN_Year=" & Y
            ' OleDb binds parameters by position to each ?, so the name given here is only a
            ' label. A Nothing code is sent as an empty string.
            Command.Parameters.AddWithValue("MH_CODE", If(MHCODE, String.Empty))
            Command.CommandText = SQLid
            ' The scalar comes back as an Object and is converted implicitly to Integer.
            cnt = Command.ExecuteScalar
            Return cnt
        Catch ex As Exception
            ' The log text reads HttpContext.Current.Request.RawUrl, so this Catch block relies on
            ' running inside an HTTP request. A failure returns 0, which is the same value as no
            ' matching rows.
            ASP.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name() & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return 0
        Finally
            ' Runs on both the success and the failure path. Disposing the connection also closes
            ' it.
            Command.Dispose()
            Connection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Adds one saved report row, with a key computed and written inside one transaction. Opening
    ''' the connection and starting the transaction happen before the Try, so failures there reach
    ''' the caller unlogged and without a False result.
    ''' </summary>
    Public Function InsertMinputs(ByVal _BBMIdto As BBMInputDto, ByVal MHCODE As String) As Boolean
        Dim ASP As New AppSettings
        Dim Connection As New OleDb.OleDbConnection()
        Dim Command As New OleDb.OleDbCommand()
        Dim Trans As OleDbTransaction
        Connection.ConnectionString = ASP.GetConnectionString()
        Connection.Open()
        Command.Connection = Connection
        Trans = Connection.BeginTransaction()
        ' OleDb requires a command on a connection with a pending transaction to carry that
        ' transaction, or execution throws.
        Command.Transaction = Trans
        Dim SQL As String = ""
        Dim XPID As String = ""
        Dim nxtid As Integer = 0
        Try
            ' nvl turns the MAX of an empty table into 0, so the first row gets code 1. If the
            ' current maximum is 41, the new CMN_CODE is 42.
            SQL = "select nvl(max(CMN_CODE),0) NxtID from COMMONHTMLRPTOUTPUT"
            Command.CommandText = SQL
            nxtid = Command.ExecuteScalar
            SQL = "insert into COMMONHTMLRPTOUTPUT(CMN_CODE,CMODULE,  CMC_HTMLDATA,  CMC_CANCEL, US_CODE, MH_CODE, CMN_MONTH, CMN_YEAR) values("
            ' + binds tighter than &, so the addition happens first: nxtid 41 yields the text "42,
            ' ?, ? , ?, ".
            SQL += nxtid + 1 & ", ?, ? , ?, "
            ' The month and year from the DTO are written straight into the VALUES list after the
            ' five placeholders.
            SQL += "?, ?, " & _BBMIdto.FORMONTH & ", " & _BBMIdto.FORYEAR & ")"

            ' These five Add calls must stay in this exact order: CMODULE, CMC_HTMLDATA,
            ' CMC_CANCEL, US_CODE, MH_CODE. Positional OleDb binding maps them to the ? marks left
            ' to right.
            Command.Parameters.AddWithValue("modulecode", If(_BBMIdto.MODULECODE, String.Empty))
            ' The HTML is bound as LongVarChar so long text can be stored. Unlike the other fields
            ' it gets no empty-string default, so a Nothing HTMLDATA throws here and the insert is
            ' rolled back.
            Dim aParameter As New OleDbParameter("htmldata", OleDbType.LongVarChar)
            aParameter.Value = _BBMIdto.HTMLDATA.Trim.ToString
            Command.Parameters.Add(aParameter)
            Command.Parameters.AddWithValue("cancelled", If(_BBMIdto.CANCELLED, String.Empty))
            Command.Parameters.AddWithValue("usercode", If(_BBMIdto.USER, String.Empty))
            ' The stored hospital code comes from the DTO's MHCODE property.
            Command.Parameters.AddWithValue("mhcode", If(_BBMIdto.MHCODE, String.Empty))
            Command.CommandText = SQL
            Command.ExecuteNonQuery()
            SQL = ""
            ' Committing makes both the key read and the insert final together.
            Trans.Commit()
            Connection.Close()

            Return True

        Catch ex As Exception
            ASP.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name() & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' The insert is undone and the caller sees False. The exception is only logged.
            Trans.Rollback()
            Return False
        Finally
            Command.Dispose()
            Connection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns saved report rows for a hospital. Each of year, month and report ID narrows the
    ''' result only when it is greater than zero. For example, _Month 0 with a positive _Year
    ''' returns every month of that year. This method uses OracleClient and
    ''' GetConnectionStringForFunc rather than the OleDb connection used elsewhere.
    ''' </summary>
    Public Function GetExistingMIs(ByVal _Month As Integer, ByVal _Year As Integer, ByVal reportID As Integer, ByVal MHCODE As String) As DataTable
        Dim ASP As New AppSettings
        Dim V_DT As New DataTable
        Dim Connection As New OracleClient.OracleConnection
        Dim Command As New OracleClient.OracleCommand
        Dim _sql As String = ""

        Try
            Connection.ConnectionString = ASP.GetConnectionStringForFunc()
            Connection.Open()
            Command.Connection = Connection

            ' OracleClient uses the named :MHCODE placeholder. The comma join with USERS is an
            ' inner join, so report rows whose US_CODE has no user row are not returned.
            _sql = "select USERS.USC_NAME, COMMONHTMLRPTOUTPUT.* from COMMONHTMLRPTOUTPUT, USERS WHERE COMMONHTMLRPTOUTPUT.MH_CODE=:MHCODE and COMMONHTMLRPTOUTPUT.US_CODE=USERS.US_CODE "
            Command.Parameters.AddWithValue("MHCODE", If(MHCODE, String.Empty))
            If _Year > 0 Then
                _sql = _sql & " and COMMONHTMLRPTOUTPUT.CMN_Year=" & _Year
            End If
            If _Month > 0 Then
                _sql = _sql & " and COMMONHTMLRPTOUTPUT.CMN_MONTH=" & _Month
            End If
            If reportID > 0 Then
                _sql = _sql & " and COMMONHTMLRPTOUTPUT.CMN_CODE=" & reportID
            End If
            Command.CommandText = _sql
            Using DReader = Command.ExecuteReader
                ' Load copies every row and column into V_DT. Leaving the Using block closes the
                ' reader before the connection is disposed.
                V_DT.Load(DReader)
            End Using
            Return V_DT
        Catch ex As Exception
            ASP.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name() & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            Command.Dispose()
            Connection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns the per-donor-type donor counts for the month. The month's stock serial is resolved
    ''' first and reused as the key into BBMONTDONORSUMDETL. The same two-step pattern appears in
    ''' the infection and component readers below.
    ''' </summary>
    Public Function GetDonorDetailsForMonthlyReport(ByVal _Month As Integer, ByVal _Year As Integer, ByVal _MHCODE As String) As DataTable
        Dim _ASP As New AppSettings
        Dim dt As New DataTable
        Dim conn As New OleDbConnection
        Dim cmd As New OleDbCommand
        Dim sqlQuery As String = ""
        Dim MonthlyStockSerialNumber As Integer
        Try
            conn.ConnectionString = _ASP.GetConnectionString()
            conn.Open()
            cmd.Connection = conn

            ' The outer nvl over a scalar subquery from dual makes the query return one row,
            ' giving 0 when no master row matches. TO_CHAR(..., 'mm') gives text such as '03',
            ' which Oracle converts to a number when comparing it with the integer month 3.
            sqlQuery = " select nvl((SELECT nvl( MSN_SERIAL ,0) MSN_SERIAL "
            sqlQuery += "FROM BBMONTHLYSTOCKMASTER "
            sqlQuery += "WHERE TO_CHAR (MSD_DATE, 'mm') = " & _Month
            sqlQuery += " AND TO_CHAR (MSD_DATE, 'yyyy') = " & _Year
            sqlQuery += " and MH_CODE=?),0) MSN_SERIAL from dual "
            ' This single parameter stays on cmd for the detail query too, whose only ? is its
            ' MH_CODE condition. That is how the hospital code is bound both times.
            cmd.Parameters.AddWithValue("MH_CODE", If(_MHCODE, String.Empty))
            cmd.CommandText = sqlQuery
            MonthlyStockSerialNumber = cmd.ExecuteScalar
            ' A serial of 0 means no master row exists for that month and hospital.
            If MonthlyStockSerialNumber > 0 Then
                sqlQuery = " SELECT MDC_TYPECODE, "
                sqlQuery += "BLOODDONORTYPES.BDTC_NAME, "
                sqlQuery += "MDN_FMDONORVIACAMP, "
                sqlQuery += "MDN_MLDONORVIACAMP, "
                sqlQuery += "MDN_FMDONORVIABB, "
                sqlQuery += "MDN_MLDONORVIABB "
                sqlQuery += "FROM BBMONTDONORSUMDETL, BLOODDONORTYPES "
                sqlQuery += "WHERE     BBMONTDONORSUMDETL.MDC_TYPECODE = BLOODDONORTYPES.BDTC_CODE "
                sqlQuery += "AND MH_CODE = ? "
                sqlQuery += "AND MSN_SERIAL = " & MonthlyStockSerialNumber
            Else
                ' The thrown exception is caught below, logged, and turned into Nothing. A month
                ' with no stock data therefore looks the same to callers as a database error.
                Throw New Exception("Error")
            End If
            cmd.CommandText = sqlQuery
            Using dr = cmd.ExecuteReader
                dt.Load(dr)
            End Using
            Return dt
        Catch ex As Exception
            _ASP.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name() & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            conn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Same two-step lookup as the donor reader, over BBMONTINFECTIONTESTSUMDETL. _infection must
    ''' be one of the five exact names in the Select Case, or the call fails.
    ''' </summary>
    Public Function GetInfectionDetailsForMonthlyReport(ByVal _Month As Integer, ByVal _Year As Integer, ByVal _infection As String, ByVal _MHCODE As String) As DataTable
        Dim _ASP As New AppSettings
        Dim TD As String
        Dim dt As New DataTable
        Dim conn As New OleDbConnection
        Dim cmd As New OleDbCommand
        Dim sqlQuery As String = ""
        Dim MonthlyStockSerialNumber As Integer
        TD = ""
        Try
            conn.ConnectionString = _ASP.GetConnectionString()
            conn.Open()
            cmd.Connection = conn

            ' Any name not listed here, Nothing included, leaves TD empty.
            Select Case _infection
                Case "HIV" : TD = "S.BST_ANTIHIV"
                Case "HEPATITIS-B" : TD = "S.BST_HBSAG"
                Case "HEPATITIS-C" : TD = "S.BST_HCV"
                Case "VDRL" : TD = "S.BST_VDRL"
                Case "MALARIA" : TD = "S.BST_MP"
            End Select

            ' Len of Nothing is 0 in VB, so a missing infection name is rejected here along with
            ' any unrecognised one.
            If Len(_infection) <= 0 OrElse Len(TD) <= 0 Then
                Throw New Exception("Insufficient base information")
            End If

            sqlQuery = " select nvl((SELECT nvl( MSN_SERIAL ,0) MSN_SERIAL "
            sqlQuery += "FROM BBMONTHLYSTOCKMASTER "
            sqlQuery += "WHERE TO_CHAR (MSD_DATE, 'mm') = " & _Month
            sqlQuery += " AND TO_CHAR (MSD_DATE, 'yyyy') = " & _Year
            sqlQuery += " and MH_CODE=?),0) MSN_SERIAL from dual  "
            cmd.Parameters.AddWithValue("MH_CODE", If(_MHCODE, String.Empty))
            cmd.CommandText = sqlQuery
            MonthlyStockSerialNumber = cmd.ExecuteScalar
            ' As in the donor reader, the MH_CODE parameter already added is reused by the detail
            ' query's single ?.
            If MonthlyStockSerialNumber > 0 Then
                sqlQuery = "SELECT MIC_INFECTION, "
                sqlQuery += "BLOODDONORTYPES.BDTC_NAME, "
                sqlQuery += "MIC_TYPECODE, "
                sqlQuery += "MDN_FEMALEDONORS, "
                sqlQuery += "MDN_MALEDONORS, "
                sqlQuery += "MDN_FEMALEINFECTED, "
                sqlQuery += "MDN_MALEINFECTED "
                sqlQuery += "FROM BBMONTINFECTIONTESTSUMDETL, BLOODDONORTYPES "
                sqlQuery += "WHERE BBMONTINFECTIONTESTSUMDETL.MIC_TYPECODE = BLOODDONORTYPES.BDTC_CODE "
                sqlQuery += "AND MH_CODE = ? "
                sqlQuery += "AND MSN_SERIAL = " & MonthlyStockSerialNumber
            Else
                ' No master row for the month gives Nothing to the caller through the Catch block.
                Throw New Exception("Error")
            End If
            cmd.CommandText = sqlQuery
            Using dr = cmd.ExecuteReader
                dt.Load(dr)
            End Using

            Return dt
        Catch ex As Exception
            _ASP.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name() & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            conn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Same two-step lookup as the donor reader, returning collected, issued and current-stock
    ''' counts per blood component from BBMONTCOMPONENTSUMDETL.
    ''' </summary>
    Public Function GetComponentStockDetailsForMonthlyReport(ByVal _Month As Integer, ByVal _Year As Integer, ByVal _MHCODE As String) As DataTable
        Dim _ASP As New AppSettings
        Dim dt As New DataTable
        Dim conn As New OleDbConnection
        Dim cmd As New OleDbCommand
        Dim sqlQuery As String = ""
        Dim MonthlyStockSerialNumber As Integer
        Try
            conn.ConnectionString = _ASP.GetConnectionString()
            conn.Open()
            cmd.Connection = conn

            sqlQuery = " select nvl((SELECT nvl( MSN_SERIAL ,0) MSN_SERIAL "
            sqlQuery += "FROM BBMONTHLYSTOCKMASTER "
            sqlQuery += "WHERE TO_CHAR (MSD_DATE, 'mm') = " & _Month
            sqlQuery += " AND TO_CHAR (MSD_DATE, 'yyyy') = " & _Year
            sqlQuery += " and MH_CODE=?),0) MSN_SERIAL from dual "
            cmd.Parameters.AddWithValue("MH_CODE", If(_MHCODE, String.Empty))
            cmd.CommandText = sqlQuery
            MonthlyStockSerialNumber = cmd.ExecuteScalar
            If MonthlyStockSerialNumber > 0 Then
                sqlQuery = " SELECT MSN_SERIAL, "
                sqlQuery += "BBMONTCOMPONENTSUMDETL.BC_CODE, "
                sqlQuery += "BLOODCOMPONENT.BCC_COMPONENTNAME, "
                sqlQuery += "MCN_COLLECTED, "
                sqlQuery += "MCN_ISSUED, "
                sqlQuery += "MCN_CURRENTSTOCK, "
                sqlQuery += "MH_CODE "
                sqlQuery += "FROM BBMONTCOMPONENTSUMDETL, BLOODCOMPONENT "
                sqlQuery += "WHERE     BLOODCOMPONENT.BC_CODE = BBMONTCOMPONENTSUMDETL.BC_CODE "
                sqlQuery += "AND MH_CODE = ? "
                sqlQuery += "AND MSN_SERIAL = " & MonthlyStockSerialNumber
            Else
                ' A zero serial ends in Nothing through the logging Catch block.
                Throw New Exception("Error")
            End If
            cmd.CommandText = sqlQuery
            Using dr = cmd.ExecuteReader
                dt.Load(dr)
            End Using
            Return dt
        Catch ex As Exception
            _ASP.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name() & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            conn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Counts discarded units per storage rack and reason. Both are parsed out of BCSD_REMARKS, and
    ''' no stock serial is used. Rows qualify by issued status and by the month and year read from
    ''' the remark text.
    ''' </summary>
    Public Function GetDiscradedStock(ByVal _Month As Integer, ByVal _Year As Integer, ByVal _MHCODE As String) As DataTable
        Dim _ASP As New AppSettings
        Dim dt As New DataTable
        Dim conn As New OleDbConnection
        Dim cmd As New OleDbCommand
        Dim sqlQuery As String = ""
        Try
            conn.ConnectionString = _ASP.GetConnectionString()
            conn.Open()
            cmd.Connection = conn

            ' REASON is the remark text before the first "ON" (matched case-insensitively through
            ' UPPER), trimmed. If "ON" starts at position 9, REASON is characters 1 to 8.
            sqlQuery = "SELECT BLOODBANKRACKS.BBRC_RACKNAME STORAGEUNIT, "
            sqlQuery += "COUNT (*) UNITSDISCARDED, "
            sqlQuery += "TRIM ( "
            sqlQuery += "SUBSTR ( "
            sqlQuery += "BLOODCOMPONENTSTOCKDETAIL.BCSD_REMARKS, "
            sqlQuery += "1, "
            sqlQuery += "(INSTR (UPPER (BLOODCOMPONENTSTOCKDETAIL.BCSD_REMARKS), 'ON') "
            sqlQuery += "- 1))) "
            sqlQuery += "REASON "
            sqlQuery += "FROM BLOODCOMPONENTSTOCKDETAIL, BLOODBANKRACKS    "
            sqlQuery += "WHERE BLOODCOMPONENTSTOCKDETAIL.BCSD_RACKID = BLOODBANKRACKS.BBRC_RACKID "
            sqlQuery += "AND BLOODCOMPONENTSTOCKDETAIL.BCSD_ISSUEDSTATUS IN ('E', 'D', 'U') "
            ' The only ? in this query, bound by the parameter added just after it.
            sqlQuery += "AND BLOODCOMPONENTSTOCKDETAIL.MH_CODE=? "
            cmd.Parameters.AddWithValue("MH_CODE", If(_MHCODE, String.Empty))
            ' Month and year are read at fixed offsets after the first '/'. If that '/' is at
            ' position 14, the month is characters 15 to 16 and the year 18 to 21. The month is
            ' zero-padded by Right: 3 becomes "03", and 11 becomes "011" and then "11".
            sqlQuery += "AND SUBSTR(BLOODCOMPONENTSTOCKDETAIL.BCSD_REMARKS,TRIM(INSTR(UPPER( BLOODCOMPONENTSTOCKDETAIL.BCSD_REMARKS),'/'))+1,2)='" & Right("0" + _Month.ToString, 2) & "' "
            sqlQuery += " AND SUBSTR(BLOODCOMPONENTSTOCKDETAIL.BCSD_REMARKS,TRIM(INSTR(UPPER( BLOODCOMPONENTSTOCKDETAIL.BCSD_REMARKS),'/'))+4,4)='" & _Year & "' "
            ' The GROUP BY repeats the REASON expression because Oracle does not accept a select
            ' alias here. COUNT(*) then counts units per rack and reason.
            sqlQuery += " GROUP BY TRIM ( "
            sqlQuery += "SUBSTR ( "
            sqlQuery += "BLOODCOMPONENTSTOCKDETAIL.BCSD_REMARKS, "
            sqlQuery += "1, "
            sqlQuery += "(INSTR (UPPER (BLOODCOMPONENTSTOCKDETAIL.BCSD_REMARKS), 'ON') "
            sqlQuery += "- 1))), "
            sqlQuery += "BLOODBANKRACKS.BBRC_RACKNAME "
            sqlQuery += "ORDER BY STORAGEUNIT, REASON "
            cmd.CommandText = sqlQuery
            Using dr = cmd.ExecuteReader
                dt.Load(dr)
            End Using
            Return dt
        Catch ex As Exception
            _ASP.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name() & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            conn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Lists every month with a stock master row for the hospital, newest first, for use as a
    ''' period choice. Each row carries a display name plus numeric month, year and combined
    ''' month-year values.
    ''' </summary>
    Public Function GetStockPeriod(ByVal _MHCODE As String) As DataTable
        Dim _ASP As New AppSettings
        Dim dt As New DataTable
        Dim conn As New OleDbConnection
        Dim cmd As New OleDbCommand
        Dim sqlQuery As String = ""
        Try
            conn.ConnectionString = _ASP.GetConnectionString()
            conn.Open()
            cmd.Connection = conn
            ' TO_CHAR with 'Month' pads the name with spaces to the longest month name, which is
            ' why it is trimmed before the comma and year are appended. The name's language
            ' follows the database session settings.
            sqlQuery = "SELECT trim(TO_CHAR (MSD_DATE, 'Month'))||', ' || TO_CHAR (MSD_DATE, 'yyyy') StockMonthName, "
            sqlQuery += "TO_NUMBER (TO_CHAR (MSD_DATE, 'mm')) StockMonth, "
            sqlQuery += "TO_NUMBER (TO_CHAR (MSD_DATE, 'yyyy')) StockYear, "
            ' Converting 'mmyyyy' to a number drops a leading zero. Month 3 therefore gives a
            ' five-digit value, while months 10 to 12 give six digits.
            sqlQuery += "TO_NUMBER (TO_CHAR (MSD_DATE, 'mmyyyy')) StockMonthYear "
            sqlQuery += "FROM BBMONTHLYSTOCKMASTER  where BBMONTHLYSTOCKMASTER.MH_CODE=? "
            cmd.Parameters.AddWithValue("MH_CODE", If(_MHCODE, String.Empty))
            ' Oracle accepts the select aliases in ORDER BY, so the sort is numeric by year and
            ' then month, both descending.
            sqlQuery += "ORDER BY StockYear DESC, StockMonth DESC "
            cmd.CommandText = sqlQuery
            Using dr = cmd.ExecuteReader
                dt.Load(dr)
            End Using
            Return dt
        Catch ex As Exception
            _ASP.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name() & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            conn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns the code and description of every hospital in MULTIHOSPITAL, sorted by description,
    ''' with no filter.
    ''' </summary>
    Public Function GetHospitals() As DataTable
        Dim _ASP As New AppSettings
        Dim dt As DataTable
        Dim conn As New OleDbConnection
        Dim cmd As New OleDbCommand
        Dim sqlQuery As String = ""
        cmd = New OleDbCommand
        conn = New OleDbConnection
        dt = New DataTable
        Try
            conn.ConnectionString = _ASP.GetConnectionString()
            conn.Open()
            cmd.Connection = conn
            ' Form Query
            sqlQuery = " select MH_CODE, MHC_DESC   from MULTIHOSPITAL   order by MHC_DESC"

            cmd.CommandText = sqlQuery
            Using dr = cmd.ExecuteReader
                dt.Load(dr)
            End Using

            Return dt
        Catch Ex As Exception
            _ASP.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name() & " , Exception: " & Ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, Ex, "", "")
            Return Nothing
        Finally
            ' Closing before disposing ends the connection on both the success and failure paths.
            conn.Close()
            cmd.Dispose()
            conn.Dispose()
        End Try
    End Function

#End Region

End Class
