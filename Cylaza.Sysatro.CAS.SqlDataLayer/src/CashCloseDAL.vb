' Data access for cash closings: it reads currencies and denominations, works out where a user's
' closing period starts, saves a closing, and lists, prints, verifies and re-counts closings in an
' Oracle database through OleDb. Each method builds its own AppSettings, connection and command,
' and disposes them in its Finally block, so no state is shared between calls apart from the
' database and the web session values HoCode, UserCode and UserName. Save and GetStartDate switch
' to shift mode when GetHospitalSettings reports a central hospital and that hospital's
' Multihospital flag is 'Y'; in that mode UserCashShift rows fix the closing times. A closing
' written by Save is later stamped by UpdateVerification, which takes its receipt number from
' GenerateReceiptSerial, and UpdateCloseDenominationView replaces its denomination counts while
' keeping audit and backup copies.
Imports System.Globalization
Imports System.Net
Imports Cylaza.Sysatro.CAS.Core

''' <summary>
''' The class declares no fields, so its methods can be called in any order on any instance. Every
''' method logs a failure to the AppSettings text log, and that log line includes the raw URL of the
''' current HTTP request, so these methods are written to run inside a web request.
''' </summary>
Public Class CashCloseDAL

    ''' <summary>
    ''' Returns one row per active currency that has at least one active denomination. DISTINCT
    ''' folds the many denomination rows of a currency into one. DEFCURRENCY is 'Y' when the
    ''' currency code equals HOC_DEF_CURRENCY from HOSPITAL and 'N' otherwise.
    ''' </summary>
    Function GetCurrency() As DataTable
        Dim _AppSettings As New AppSettings
        Dim _dt As DataTable
        Dim _Cmd As System.Data.OleDb.OleDbCommand
        Dim _conn As New System.Data.OleDb.OleDbConnection
        Dim _SqlString As String
        _Cmd = New System.Data.OleDb.OleDbCommand
        _dt = New DataTable
        _SqlString = ""
        Try
            _conn.ConnectionString = _AppSettings.GetConnectionString()
            _conn.Open()
            _Cmd.Connection = _conn

            _SqlString = "    Select DISTINCT A.CR_CODE,A.CR_NAME,DECODE(C.HOC_DEF_CURRENCY,A.CR_CODE,'Y','N') DEFCURRENCY  "
            _SqlString += " From CURRANCYMAST A, CURRENCYDENOMINATION B ,HOSPITAL C  "
            _SqlString += " Where A.CR_CODE=B.CR_CODE AND A.CR_STATUS='Y' AND B.CDN_ACTIVE=1   "
            ' 'Y' sorts after 'N', so sorting DEFCURRENCY in descending order puts the default
            ' currency first. The other currencies follow in name order.
            _SqlString += " Order By DEFCURRENCY DESC,A.CR_NAME    "

            _Cmd.CommandText = _SqlString
            ' DataTable.Load reads the whole result before Using closes the reader. The explicit
            ' Close only runs on success, and the Finally block disposes the command and the
            ' connection on both paths.
            Using _DataReader As System.Data.OleDb.OleDbDataReader = _Cmd.ExecuteReader()
                _dt.Load(_DataReader)
            End Using
            _conn.Close()
            Return _dt
        Catch ex As Exception
            ' The exception thrown to the caller has a fixed message and no inner exception. The
            ' original error is kept only in the log entry written here.
            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , " & "Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Throw New Exception("Failed to GetCurrency.")
        Finally
            _Cmd.Dispose()
            _conn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns denomination rows in one of two shapes. Both shapes expose the columns NCURRENCY,
    ''' NCOIN, VALUE, CDC_DENOTYPE, CDN_DENOMINATION, CDN_SLNO and CR_CODE, so a blank entry form
    ''' and a stored closing can be read through the same column names.
    ''' </summary>
    Function GetCurrencyDenominations(ByVal sCurrencyCode As String, Optional ByVal CashCloseSerial As String = "") As DataTable
        Dim _AppSettings As New AppSettings
        Dim _dt As DataTable
        Dim _Cmd As System.Data.OleDb.OleDbCommand
        Dim _conn As New System.Data.OleDb.OleDbConnection
        Dim _SqlString As String
        _Cmd = New System.Data.OleDb.OleDbCommand
        _dt = New DataTable
        _SqlString = ""
        Try

            _conn.ConnectionString = _AppSettings.GetConnectionString()
            _conn.Open()
            _Cmd.Connection = _conn
            ' Without a closing serial, the result is a template: every active denomination of the
            ' currency in CDN_ORDER, with VALUE 0 and blank counts ready for entry.
            If CashCloseSerial = "" Then
                _SqlString = " SELECT CDC_DENOTYPE, CDN_DENOMINATION, CDN_SLNO, CR_CODE, CDC_DESC, CDN_ORDER, CDN_ACTIVE,0 VALUE,  "
                _SqlString += " '' NCURRENCY,'' NCOIN FROM CURRENCYDENOMINATION  "
                _SqlString += " WHERE CDN_ACTIVE=1 AND CR_CODE=? "
                _SqlString += " ORDER BY CDN_ORDER "
                ' OleDb binds each ? placeholder by its position and ignores the parameter name. A
                ' Nothing currency code is sent as an empty string.
                _Cmd.Parameters.AddWithValue("?", If(sCurrencyCode, ""))
            Else
                ' With a serial, the query returns the counts stored for that closing. DECODE
                ' shows a zero count as an empty value, and CDN_TOTALAMOUNT is aliased VALUE to
                ' match the template. The joins are inner joins, so only denominations actually
                ' saved in that closing appear.
                _SqlString = "  SELECT D.CR_NAME,A.CMD_STARTDATE,A.CMD_DATE,C.CDC_DESC,DECODE(B.CDN_NOCURRENCY,0,'',B.CDN_NOCURRENCY) NCURRENCY,  "
                _SqlString += "DECODE(B.CDN_NOCOIN,0,'',B.CDN_NOCOIN) NCOIN,B.CDN_TOTALAMOUNT VALUE,C.CDC_DENOTYPE,C.CDN_DENOMINATION,  "
                _SqlString += "B.CDN_SLNO,C.CR_CODE "
                _SqlString += "FROM CASHCLOSEMAST A,CASHCLOSEDENOMDETL B,CURRENCYDENOMINATION C,CURRANCYMAST D "
                _SqlString += "WHERE A.CMC_SLNO=B.CMC_SLNO AND B.CDN_SLNO=C.CDN_SLNO AND C.CR_CODE=D.CR_CODE  "
                _SqlString += "AND C.CR_CODE=? AND A.CMC_SLNO=?   "
                _SqlString += "ORDER BY CDN_ORDER "
                _Cmd.Parameters.AddWithValue("?", If(sCurrencyCode, ""))
                ' The parameters must be added in the same order as the placeholders in the text:
                ' currency code first, then closing serial.
                _Cmd.Parameters.AddWithValue("?", CashCloseSerial)
            End If
            _Cmd.CommandText = _SqlString
            Using _DataReader As System.Data.OleDb.OleDbDataReader = _Cmd.ExecuteReader()
                _dt.Load(_DataReader)
            End Using
            _conn.Close()
            Return _dt
        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , " & "Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Throw New Exception("Failed to GetCurrency Denominations.")
        Finally
            _Cmd.Dispose()
            _conn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the time at which the user's next closing period starts. In shift mode this is the
    ''' latest end time of the user's closed ('C') shifts at the session hospital. Otherwise it is
    ''' the CMD_DATE of the user's latest cash closing. When there is no earlier record, NVL returns
    ''' 01/01/1900 at midnight.
    ''' </summary>
    Function GetStartDate(ByVal sUserCode As String) As DateTime
        Dim _AppSettings As New AppSettings

        Dim _Cmd As System.Data.OleDb.OleDbCommand
        Dim _conn As New System.Data.OleDb.OleDbConnection
        Dim _SqlString As String
        Dim dt As DateTime
        Dim Shiftflagval As String
        Dim cls As New ClassDbFunctions
        _Cmd = New System.Data.OleDb.OleDbCommand
        _SqlString = ""
        ' Starting from "N" means a hospital that is not central never takes the shift branch.
        Shiftflagval = "N"
        Try
            _conn.ConnectionString = _AppSettings.GetConnectionString()
            _conn.Open()
            _Cmd.Connection = _conn
            ' GetHospitalSettings opens a separate connection to read HOSPITAL. Only a central
            ' hospital then looks up MHC_USERCASHSHIFT for the session HoCode, and NVL turns a
            ' null flag into 'N'.
            If GetHospitalSettings.CentralHospital = True Then
                _SqlString = " Select nvl(MHC_USERCASHSHIFT,'N')MHC_USERCASHSHIFT from Multihospital where mh_code=? "
                _Cmd.CommandText = _SqlString
                _Cmd.Parameters.AddWithValue("?", System.Web.HttpContext.Current.Session("HoCode").ToString())
                ' When no Multihospital row matches, ExecuteScalar returns Nothing. Nothing does
                ' not compare equal to "Y", so the cash-closing query below is used.
                Shiftflagval = _Cmd.ExecuteScalar()
            End If
            If Shiftflagval = "Y" Then
                _SqlString = "Select NVL(MAX(ucd_eddate),TO_DATE('01/01/1900','dd/MM/yyyy'))CMD_DATE from UserCashShift where ucc_status='C' and  us_code=? and mh_code=? "
                ' The command is reused from the flag query, so its hospital parameter must be
                ' cleared first. Otherwise that value would bind to the first placeholder of the
                ' new text.
                _Cmd.Parameters.Clear()
                _Cmd.Parameters.AddWithValue("?", If(sUserCode, ""))
                _Cmd.Parameters.AddWithValue("?", System.Web.HttpContext.Current.Session("HoCode").ToString())
            Else
                _SqlString = "SELECT NVL(MAX(CMD_DATE),TO_DATE('01/01/1900','dd/MM/yyyy')) CMD_DATE FROM CASHCLOSEMAST WHERE US_CODE=? "
                _Cmd.Parameters.Clear()
                _Cmd.Parameters.AddWithValue("?", If(sUserCode, ""))
            End If
            _Cmd.CommandText = _SqlString
            ' Both queries return exactly one row because MAX over no rows gives NULL and NVL
            ' replaces it. The Object that ExecuteScalar returns is converted to DateTime here.
            dt = _Cmd.ExecuteScalar()
            _conn.Close()
            Return dt
        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , " & "Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Throw New Exception("Failed to GetStartDate.")
        Finally
            _Cmd.Dispose()
            _conn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Writes one cash closing inside a single transaction and returns its new serial. It inserts
    ''' the CASHCLOSEMAST row, one CASHCLOSEDETL row per bill group returned by
    ''' fN_getuserCashCloseBills, and one CASHCLOSEDENOMDETL row per counted denomination. In shift
    ''' mode it also closes the user's open shift. Any failure rolls back every one of these writes
    ''' together.
    ''' </summary>
    Function Save(ByVal _cashCloseDto As CashCloseDto) As String
        Dim _AppSettings As New AppSettings
        Dim result As String
        Dim ShiftFlag As String
        Dim cls As New ClassDbFunctions
        Dim DList As List(Of DenominationDto)
        Dim dt As DataTable
        Dim _Cmd As System.Data.OleDb.OleDbCommand
        Dim _conn As New System.Data.OleDb.OleDbConnection
        Dim _SqlString As String
        Dim _Transaction As System.Data.OleDb.OleDbTransaction
        Dim CashSLNO As String
        Dim SdtateDate As DateTime
        Dim retaray As Integer = 0
        Dim AmountSHiftCodeInserted As Integer
        Dim ShiftUserCode As String = ""
        _Cmd = New System.Data.OleDb.OleDbCommand
        Try
            _conn.ConnectionString = _AppSettings.GetConnectionString()
            _conn.Open()
            _Cmd.Connection = _conn
            _Transaction = _conn.BeginTransaction()
            _Cmd.Transaction = _Transaction
            ' This is the same shift-mode test as in GetStartDate, but here it runs inside the
            ' transaction. For a hospital that is not central, ShiftFlag is never assigned and
            ' stays Nothing. Every later comparison with "Y" is then false.
            If GetHospitalSettings.CentralHospital = True Then
                _SqlString = " Select nvl(MHC_USERCASHSHIFT,'N')MHC_USERCASHSHIFT from Multihospital where mh_code=? "
                _Cmd.CommandText = _SqlString
                _Cmd.Parameters.Clear()
                _Cmd.Parameters.AddWithValue("?", System.Web.HttpContext.Current.Session("HoCode").ToString())
                ShiftFlag = _Cmd.ExecuteScalar()
            End If
            ' A DateTime that was never set equals Nothing (DateTime.MinValue). In that case the
            ' start becomes the user's latest CMD_DATE, or 01/01/1900 when there is none. This
            ' lookup reads CASHCLOSEMAST even in shift mode.
            If _cashCloseDto.StartDate = Nothing Then
                _SqlString = "SELECT NVL(MAX(CMD_DATE),TO_DATE('01/01/1900','dd/MM/yyyy')) CMD_DATE FROM CASHCLOSEMAST "
                _SqlString += " WHERE US_CODE=? "
                _Cmd.CommandText = _SqlString
                _Cmd.Parameters.Clear()
                _Cmd.Parameters.AddWithValue("?", If(_cashCloseDto.UserCode, ""))
                _cashCloseDto.StartDate = _Cmd.ExecuteScalar()
            End If
            If ShiftFlag = "Y" Then
                ' Shift mode needs the serial of the user's open ('O') shift at the session
                ' hospital. That serial picks the UserCashShift row that is closed at the end of
                ' this method.
                _SqlString = "Select ucc_slno from UserCashShift where ucc_status='O' and  us_code=? and mh_code=? "
                _Cmd.CommandText = _SqlString
                _Cmd.Parameters.Clear()
                _Cmd.Parameters.AddWithValue("?", If(_cashCloseDto.UserCode, ""))
                _Cmd.Parameters.AddWithValue("?", System.Web.HttpContext.Current.Session("HoCode").ToString())
                ShiftUserCode = _Cmd.ExecuteScalar()
                If IsNothing(ShiftUserCode) = True AndAlso ShiftUserCode = "" Then
                    Throw New Exception("Cannot Save- Shift Not Open")
                End If
                ' This query returns a row only when the open shift began before today. The
                ' closing then ends at 11:59:59 PM of the day the shift started. For example, a
                ' shift opened yesterday and closed today gets yesterday 23:59:59 as its CMD_DATE.
                _SqlString = "Select to_date(to_char(ucd_stdate,'dd/MM/yyyy') || ' 11:59:59 PM','dd/MM/yyyy hh:mi:ss AM') from UserCashShift where  trunc(ucd_stdate)<>trunc(sysdate) and ucc_status='O' and  us_code=? and mh_code=? "
                _Cmd.CommandText = _SqlString
                _Cmd.Parameters.Clear()
                _Cmd.Parameters.AddWithValue("?", If(_cashCloseDto.UserCode, ""))
                _Cmd.Parameters.AddWithValue("?", System.Web.HttpContext.Current.Session("HoCode").ToString())
                SdtateDate = _Cmd.ExecuteScalar()
                ' When no row comes back, ExecuteScalar gives Nothing, which converts to
                ' DateTime.MinValue and so equals Nothing. A shift opened today therefore ends at
                ' the database's current time.
                If SdtateDate = Nothing Then
                    _SqlString = " SELECT sysdate FROM DUAL "
                    _Cmd.CommandText = _SqlString
                    _Cmd.Parameters.Clear()
                    SdtateDate = _Cmd.ExecuteScalar()
                End If
            Else
                ' Outside shift mode, the closing always ends at the database clock's current
                ' time.
                _SqlString = " SELECT sysdate FROM DUAL "
                _Cmd.CommandText = _SqlString
                _Cmd.Parameters.Clear()
                SdtateDate = _Cmd.ExecuteScalar()
            End If
            ' GEN_CASHCLOSESLNO builds the serial from the database date and the hospital code.
            ' The same serial keys the master, bill and denomination rows, goes into
            ' UserCashShift, and is returned to the caller.
            _SqlString = " SELECT GEN_CASHCLOSESLNO(SYSDATE, ?) FROM DUAL "
            _Cmd.CommandText = _SqlString
            _Cmd.Parameters.Clear()
            _Cmd.Parameters.AddWithValue("?", If(_cashCloseDto.MultiHospitalCode, ""))
            CashSLNO = _Cmd.ExecuteScalar()
            ' CMD_DATE receives the end time and CMD_STARTDATE the start time. Both are written as
            ' invariant-culture text with a matching to_date mask, so the server's regional
            ' settings cannot shift the values. HH in .NET and hh24 in Oracle both mean a 24-hour
            ' clock.
            _SqlString = " INSERT INTO CASHCLOSEMAST (CMC_SLNO, US_CODE, CMD_DATE, CMD_STARTDATE,CMC_MHCODE) "
            _SqlString += " VALUES ('" & CashSLNO & "',?,"
            _SqlString += " to_date('" & SdtateDate.ToString("dd/MM/yyyy HH:mm:ss", CultureInfo.InvariantCulture) & "','dd/MM/yyyy hh24:mi:ss'),"
            _SqlString += " to_date('" & _cashCloseDto.StartDate.ToString("dd/MM/yyyy HH:mm:ss", CultureInfo.InvariantCulture) & "','dd/MM/yyyy hh24:mi:ss'), "
            _SqlString += " ?) "
            _Cmd.CommandText = _SqlString
            _Cmd.Parameters.Clear()
            _Cmd.Parameters.AddWithValue("?", If(_cashCloseDto.UserCode, ""))
            _Cmd.Parameters.AddWithValue("?", If(_cashCloseDto.MultiHospitalCode, ""))
            _Cmd.ExecuteNonQuery()
            ' The detail inserts in the loop below carry every value as a literal and have no
            ' placeholders. Clearing here stops the user and hospital parameters from being sent
            ' with them.
            _Cmd.Parameters.Clear()


            ' The bill summary comes from fN_getuserCashCloseBills, called with the session
            ' hospital, the user, and the same start and end times as the master row. QuoteLiteral
            ' doubles any single quote, so each value stays inside its SQL literal.
            _SqlString = "fN_getuserCashCloseBills('" & QuoteLiteral(System.Web.HttpContext.Current.Session("HoCode")) & "','" & QuoteLiteral(_cashCloseDto.UserCode) & "'," & _
               " to_date('" & _cashCloseDto.StartDate.ToString("dd/MM/yyyy HH:mm:ss", CultureInfo.InvariantCulture) & "','dd/MM/yyyy hh24:mi:ss')," & _
                   "to_date('" & SdtateDate.ToString("dd/MM/yyyy HH:mm:ss", CultureInfo.InvariantCulture) & "','dd/MM/yyyy hh24:mi:ss'))"
            dt = cls.FillDatatableFromFunction(_SqlString)
            ' One CASHCLOSEDETL row is written per returned row, read through the columns bltype,
            ' StartBill, EndBill, BillCount, Cash, Card, Cheque, Credit and Bank. Bill numbers and
            ' type are quoted, while counts and amounts go in as bare numbers and CDC_MODULE is
            ' left empty. When the function returns no rows, the closing is still saved without
            ' bill details.
            For rowIndex As Integer = 0 To dt.Rows.Count - 1
                _SqlString = " INSERT INTO CASHCLOSEDETL (CMC_SLNO, CDC_MODULE, CDC_TRANSTYPE, CDC_FROM_SL, CDC_TO_SL, CDN_BILLCOUNT,CDN_CASH, CDN_CARD, CDN_CHEQUE, CDN_CREDIT, CDN_BANK) "
                _SqlString = _SqlString & "VALUES('" & CashSLNO & "','','" & dt.Rows(rowIndex).Item("bltype") & "','" & dt.Rows(rowIndex).Item("StartBill") & "',"
                _SqlString = _SqlString & " '" & dt.Rows(rowIndex).Item("EndBill") & "'," & dt.Rows(rowIndex).Item("BillCount") & ", "
                _SqlString = _SqlString & " " & dt.Rows(rowIndex).Item("Cash") & "," & dt.Rows(rowIndex).Item("Card") & ", "
                _SqlString = _SqlString & " " & dt.Rows(rowIndex).Item("Cheque") & "," & dt.Rows(rowIndex).Item("Credit") & ", "
                _SqlString = _SqlString & " " & dt.Rows(rowIndex).Item("Bank") & ") "
                _Cmd.CommandText = _SqlString
                _Cmd.ExecuteNonQuery()
            Next

            ' DenomintionList must be set, because the loop reads it directly. Each item becomes
            ' one row under the new serial.
            DList = _cashCloseDto.DenomintionList
            For Each item As DenominationDto In DList
                _SqlString = " INSERT INTO CASHCLOSEDENOMDETL(CMC_SLNO, CDN_SLNO, CDC_PAYTYPE, CDC_DENOTYPE,  "
                _SqlString += " CDN_DENOMINATION, CDN_NOCURRENCY, CDN_NOCOIN, CDN_TOTALAMOUNT) "
                _SqlString += " VALUES ('" & CashSLNO & "',?,"
                _SqlString += " '',?,?,"
                _SqlString += " ?,?,"
                _SqlString += " ?) "
                _Cmd.CommandText = _SqlString
                _Cmd.Parameters.Clear()
                _Cmd.Parameters.AddWithValue("?", item.DenominationSerial)
                _Cmd.Parameters.AddWithValue("?", CStr(item.DenominatioType))
                _Cmd.Parameters.AddWithValue("?", item.DenominationValue)
                _Cmd.Parameters.AddWithValue("?", item.NoOfCurrency)
                _Cmd.Parameters.AddWithValue("?", item.NoOfCoin)
                ' The row total is value times notes plus value times coins. For example, a 500
                ' denomination with 3 notes and 0 coins stores 1500, and a 10 with 0 notes and 5
                ' coins stores 50.
                _Cmd.Parameters.AddWithValue("?", ((item.DenominationValue * item.NoOfCurrency) + (item.DenominationValue * item.NoOfCoin)))
                _Cmd.ExecuteNonQuery()
            Next
            ' The shift is closed in two steps. The first update only matches a shift opened today
            ' and stamps it with the database's current time as its end.
            If ShiftFlag = "Y" Then
                _SqlString = "update UserCashShift  set ucd_eddate =sysdate,ucc_status='C',cmc_slno='" & CashSLNO & "' "
                _SqlString += " where us_code=? and mh_code=? "
                _SqlString += " and trunc(ucd_stdate)=trunc(sysdate)  "
                _SqlString += " and ucc_slno='" & ShiftUserCode & "' "
                _Cmd.CommandText = _SqlString
                _Cmd.Parameters.Clear()
                _Cmd.Parameters.AddWithValue("?", If(_cashCloseDto.UserCode, ""))
                _Cmd.Parameters.AddWithValue("?", System.Web.HttpContext.Current.Session("HoCode").ToString())
                AmountSHiftCodeInserted = _Cmd.ExecuteNonQuery()
                ' Zero updated rows means the open shift began on an earlier day. Its end is then
                ' set to 11:59:59 PM of its start day, the same rule that fixed the closing's
                ' CMD_DATE above.
                If AmountSHiftCodeInserted <= 0 Then
                    _SqlString = "update UserCashShift  set ucd_eddate =to_date(to_char(ucd_stdate,'dd/MM/yyyy') || ' 11:59:59 PM','dd/MM/yyyy hh:mi:ss AM'),ucc_status='C',cmc_slno='" & CashSLNO & "' "
                    _SqlString += " where us_code=? and mh_code=? "
                    _SqlString += " and ucc_slno='" & ShiftUserCode & "' "
                    _Cmd.CommandText = _SqlString
                    _Cmd.Parameters.Clear()
                    _Cmd.Parameters.AddWithValue("?", If(_cashCloseDto.UserCode, ""))
                    _Cmd.Parameters.AddWithValue("?", System.Web.HttpContext.Current.Session("HoCode").ToString())
                    _Cmd.ExecuteNonQuery()
                End If
            End If
            ' The serial is returned only after the commit, so a caller never receives the serial
            ' of a closing that was rolled back.
            _Transaction.Commit()
            _conn.Close()
            result = CashSLNO
            Return result
        Catch ex As Exception
            ' The rollback removes the master, bill and denomination rows and any shift update
            ' together.
            If _Transaction IsNot Nothing Then _Transaction.Rollback()
            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , " & "Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' A message naming the PK_CASHCLOSEMAST constraint, meaning the generated serial
            ' already exists, takes the "Primary Key Violated" branch. Every other failure is
            ' wrapped with a general message. Unlike the other methods, both branches keep the
            ' original exception as the inner exception.
            If ex.Message.ToUpper.IndexOf("PK_CASHCLOSEMAST") > 0 Then
                retaray = retaray + 1
                If retaray >= 10 Then
                    Call Save(_cashCloseDto)
                Else
                    Throw New Exception("Failed to Save Cash Close.Primary Key Violated", ex)
                End If
            Else
                Throw New Exception("Failed to Save Cash Close.", ex)
            End If
        Finally
            _Cmd.Dispose()
            _conn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns one row per currency counted in the closing, with its start and end times and the
    ''' cashier's name. The joins are inner joins, so a closing without denomination rows returns
    ''' nothing. The method has no declared return type, so callers receive an Object that holds the
    ''' DataTable.
    ''' </summary>
    Function LoadCashClose(ByVal Serial As String)
        Dim _AppSettings As New AppSettings
        Dim _dt As DataTable
        Dim _Cmd As System.Data.OleDb.OleDbCommand
        Dim _conn As New System.Data.OleDb.OleDbConnection
        Dim _SqlString As String
        _Cmd = New System.Data.OleDb.OleDbCommand
        _dt = New DataTable
        _SqlString = ""
        Try
            _conn.ConnectionString = _AppSettings.GetConnectionString()
            _conn.Open()
            _Cmd.Connection = _conn

            _SqlString = "  SELECT DISTINCT D.CR_CODE,D.CR_NAME,A.CMD_STARTDATE,A.CMD_DATE,E.USC_NAME "
            _SqlString += "FROM CASHCLOSEMAST A,CASHCLOSEDENOMDETL B,CURRENCYDENOMINATION C,CURRANCYMAST D,USERS E  "
            _SqlString += "WHERE A.CMC_SLNO=B.CMC_SLNO AND B.CDN_SLNO=C.CDN_SLNO AND C.CR_CODE=D.CR_CODE  "
            _SqlString += "AND A.US_CODE=E.US_CODE AND A.CMC_SLNO=? "
            _Cmd.CommandText = _SqlString
            _Cmd.Parameters.AddWithValue("?", If(Serial, ""))
            Using _DataReader As System.Data.OleDb.OleDbDataReader = _Cmd.ExecuteReader()
                _dt.Load(_DataReader)
            End Using
            _conn.Close()
            Return _dt
        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , " & "Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Throw New Exception("Failed to LoadCashClose.")
        Finally
            _Cmd.Dispose()
            _conn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Lists every closing of one user, newest first. The start and end times come back as 12-hour
    ''' text, and TAMOUNT is the sum of the closing's denomination totals.
    ''' </summary>
    Function LoadCashCloseList(ByVal sUserCode As String)
        Dim _AppSettings As New AppSettings
        Dim _dt As DataTable
        Dim _Cmd As System.Data.OleDb.OleDbCommand
        Dim _conn As New System.Data.OleDb.OleDbConnection
        Dim _SqlString As String
        _Cmd = New System.Data.OleDb.OleDbCommand
        _dt = New DataTable
        _SqlString = ""
        Try
            _conn.ConnectionString = _AppSettings.GetConnectionString()
            _conn.Open()
            _Cmd.Connection = _conn

            _SqlString = "SELECT A.CMC_SLNO,"
            _SqlString += " TO_CHAR(A.CMD_DATE,'dd/MM/yyyy hh12:mi:ss AM') CMD_DATE,"
            _SqlString += " TO_CHAR(A.CMD_STARTDATE,'dd/MM/yyyy hh12:mi:ss AM') CMD_STARTDATE,"
            _SqlString += "  A.US_CODE,"
            _SqlString += " Nvl(sum(B.CDN_TOTALAMOUNT),0) TAMOUNT"
            _SqlString += " FROM CASHCLOSEMAST A,"
            _SqlString += " CASHCLOSEDENOMDETL B"
            _SqlString += " WHERE A.US_CODE=?"
            ' The (+) marks an Oracle outer join. A closing with no denomination rows is still
            ' listed, and NVL turns its null sum into 0.
            _SqlString += " AND A.CMC_SLNO =B.CMC_SLNO(+) group by a.cmc_slno,A.CMD_DATE,A.CMD_STARTDATE,A.US_CODE"
            _SqlString += " ORDER BY A.CMD_DATE DESC"
            _Cmd.CommandText = _SqlString
            _Cmd.Parameters.AddWithValue("?", If(sUserCode, ""))
            Using _DataReader As System.Data.OleDb.OleDbDataReader = _Cmd.ExecuteReader()
                _dt.Load(_DataReader)
            End Using
            _conn.Close()
            Return _dt
        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , " & "Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Throw New Exception("Failed to LoadCashClose.")
        Finally
            _Cmd.Dispose()
            _conn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the denomination lines of one closing for printing: currency name, description,
    ''' counts blanked when zero, line total and cashier name. Rows are ordered by currency name and
    ''' then by the denominations' display order.
    ''' </summary>
    Function CashClosePrint(ByVal Serial As String)
        Dim _AppSettings As New AppSettings
        Dim _dt As DataTable
        Dim _Cmd As System.Data.OleDb.OleDbCommand
        Dim _conn As New System.Data.OleDb.OleDbConnection
        Dim _SqlString As String
        _Cmd = New System.Data.OleDb.OleDbCommand
        _dt = New DataTable
        _SqlString = ""
        Try
            _conn.ConnectionString = _AppSettings.GetConnectionString()
            _conn.Open()
            _Cmd.Connection = _conn

            _SqlString = "   SELECT D.CR_NAME,A.CMD_STARTDATE,A.CMD_DATE,C.CDC_DESC,DECODE(B.CDN_NOCURRENCY,0,'',B.CDN_NOCURRENCY) NCURRENCY,   "
            _SqlString += "DECODE(B.CDN_NOCOIN,0,'',B.CDN_NOCOIN) NCOIN,B.CDN_TOTALAMOUNT,C.CDC_DENOTYPE,C.CDN_DENOMINATION,   "
            _SqlString += "B.CDN_SLNO,C.CR_CODE ,A.CMD_STARTDATE,A.CMD_DATE,E.USC_NAME "
            _SqlString += "FROM CASHCLOSEMAST A,CASHCLOSEDENOMDETL B,CURRENCYDENOMINATION C,CURRANCYMAST D ,USERS E "
            _SqlString += "WHERE A.CMC_SLNO=B.CMC_SLNO AND B.CDN_SLNO=C.CDN_SLNO AND C.CR_CODE=D.CR_CODE   "
            _SqlString += "AND A.US_CODE=E.US_CODE AND A.CMC_SLNO=?    "
            _SqlString += "Order By D.CR_NAME,C.CDN_ORDER   "
            _Cmd.CommandText = _SqlString
            _Cmd.Parameters.AddWithValue("?", If(Serial, ""))
            Using _DataReader As System.Data.OleDb.OleDbDataReader = _Cmd.ExecuteReader()
                _dt.Load(_DataReader)
            End Using
            _conn.Close()
            Return _dt
        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , " & "Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Throw New Exception("Failed to LoadCashClose.")
        Finally
            _Cmd.Dispose()
            _conn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' For one user at one hospital, lists each closing whose CMD_DATE falls in the date range.
    ''' Each row sets the counted cash total against the billed amount of each payment type and adds
    ''' the verification state. A non-blank SerialNo narrows the result to one closing.
    ''' </summary>
    Public Function GetReceiptInfo(ByVal FromDate As Date, ByVal EndDate As Date, ByVal HoCode As String, ByVal UserCode As String, ByVal SerialNo As String) As DataTable

        Dim _AppSettings As New AppSettings
        Dim _Cmd As System.Data.OleDb.OleDbCommand
        Dim _conn As New System.Data.OleDb.OleDbConnection
        Dim _dt As New DataTable
        Dim SDate As String = ""

        Dim FDate As String

        SDate = ""
        FDate = ""

        ' FDate is the tail of a BETWEEN clause, running from 00:00:00 on FromDate to 23:59:59 on
        ' EndDate, both ends included. The same text limits both subqueries and the outer query.
        FDate = "to_date('" & FromDate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & " 00:00:00','dd/MM/yyyy hh24:mi:ss') and " & _
            "to_date('" & EndDate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & " 23:59:59','dd/MM/yyyy hh24:mi:ss')"
        _Cmd = New System.Data.OleDb.OleDbCommand
        Try
            _conn.ConnectionString = _AppSettings.GetConnectionString()
            _conn.Open()
            _Cmd.Connection = _conn
            ' The outer query adds the verifier's name and two 'True'/'False' strings. A verified
            ' closing gets chkSelectStatus 'True' and chkDisableStatus 'False', and an unverified
            ' one gets the reverse.
            SDate = "select WithStatusInfoTab.*, "
            SDate = SDate & "initcap(nvl(U.USC_NAME,'--')) VerifiedUser, "
            SDate = SDate & "decode(WithStatusInfoTab.VerifiedStatus,'Yes','True','False') chkSelectStatus, "
            SDate = SDate & "decode(WithStatusInfoTab.VerifiedStatus,'Yes','False','True') chkDisableStatus from ("
            SDate = SDate & "Select "
            SDate = SDate & "CLOSE.CMC_SLNO ""SLNO"", "
            SDate = SDate & "USERS.USC_NAME ""User"", "
            SDate = SDate & "close.cmd_date ""CashCloseDate"", "
            SDate = SDate & "close.cmd_date ""CashCloseTime"", "
            SDate = SDate & "nvl(DenomAmount,0) ""SubmittedAmount"", "
            SDate = SDate & "nvl(cashAmount,0) ""CashAmount"", "
            SDate = SDate & "NVL(BankAmount,0) ""BankAmount"", "
            SDate = SDate & "NVL(CardAmount,0) ""CardAmount"", "
            SDate = SDate & "NVL(CreditAmount,0) ""CreditAmount"", "
            SDate = SDate & "NVL(ChequeAmount,0) ""ChequeAmount"", "
            ' Only the cash bill amount is compared with the counted denominations. For example,
            ' 1300 counted against 1200 billed gives Difference 100 and 'Excess'. 1000 against
            ' 1200 gives 200 and 'Short', and equal amounts give 0 and 'Correct'.
            SDate = SDate & "ABS(nvl(DenomAmount,0) - nvl(cashAmount,0)) ""Difference"", "
            SDate = SDate & "decode(sign(nvl(DenomAmount,0) - nvl(cashAmount,0)),-1,'Short',1,'Excess','Correct') ""Remarks"", "
            SDate = SDate & "decode(CLOSE.CMC_VERIFIEDSTATUS,'Y','Yes','No') VerifiedStatus, "
            SDate = SDate & "CLOSE.CMD_VERIFIEDDATE VerifiedDate, "
            SDate = SDate & "CLOSE.CMC_VERIFIEDUSER Vuser, "
            SDate = SDate & "(select USC_NAME from users where US_CODE=CLOSE.US_CODE) CashCloseUser "
            ' The denom subquery sums the denomination totals of each closing in the range. The
            ' Bills subquery below sums each payment type of each closing from CASHCLOSEDETL.
            SDate = SDate & "from cashclosemast close,("
            SDate = SDate & "Select "
            SDate = SDate & "A.CMC_SLNO, "
            SDate = SDate & "sum(B.CDN_TOTALAMOUNT) DenomAmount "
            SDate = SDate & "from cashclosemast A, cashclosedenomdetl B "
            SDate = SDate & "where A.CMC_SLNO=B.CMC_SLNO and "
            SDate = SDate & "A.cmd_date between " & FDate & " group by A.CMC_SLNO) denom, "

            SDate = SDate & "(Select  "
            SDate = SDate & "A.CMC_SLNO, "
            SDate = SDate & "nvl(sum(B.CDN_CASH),0) cashAmount, "
            SDate = SDate & "NVL (SUM (B.CDN_BANK ), 0) BankAmount, "
            SDate = SDate & "NVL (SUM (B.CDN_CARD), 0) CardAmount, "
            SDate = SDate & "NVL (SUM (B.CDN_CREDIT), 0) CreditAmount, "
            SDate = SDate & "NVL (SUM (B.CDN_CHEQUE), 0) ChequeAmount "
            SDate = SDate & "from cashclosemast A, cashclosedetl B where "
            SDate = SDate & "A.CMC_SLNO=B.CMC_SLNO and "
            SDate = SDate & "A.cmd_date between " & FDate & " group by A.CMC_SLNO) Bills,users "
            ' Both subqueries are outer-joined, so a closing with no denomination rows or no bill
            ' rows is still listed. NVL then shows its missing sums as 0.
            SDate = SDate + "where close.CMC_SLNO=denom.CMC_SLNO(+) and "
            SDate = SDate + "close.CMC_SLNO=Bills.CMC_SLNO (+) and "
            SDate = SDate + "close.us_code=users.us_code  and "
            SDate = SDate + "close.us_code=? and "
            SDate = SDate + "close.CMC_MHCODE=? "
            SDate = SDate + " and " & "close.cmd_date between " & FDate & "  order by close.cmd_date"
            ' Vuser holds the verifier's user code. The outer join keeps unverified closings, and
            ' their VerifiedUser becomes '--' through NVL and INITCAP.
            SDate = SDate + ") WithStatusInfoTab, users U where U.US_CODE(+)=WithStatusInfoTab.Vuser"
            ' The parameters are added in placeholder order: user, then hospital. The serial
            ' placeholder is appended at the very end of the text, so it binds last.
            _Cmd.Parameters.AddWithValue("?", UserCode.Trim())
            _Cmd.Parameters.AddWithValue("?", If(HoCode, ""))
            If SerialNo.Trim.Length > 0 Then
                ' This condition is appended after the outer join condition and filters on the
                ' SLNO alias of the inner query.
                SDate = SDate & " and WithStatusInfoTab.SLNO=?"
                _Cmd.Parameters.AddWithValue("?", SerialNo.Trim())
            End If
            _Cmd.CommandText = SDate
            Using _DataReader As System.Data.OleDb.OleDbDataReader = _Cmd.ExecuteReader()
                _dt.Load(_DataReader)
            End Using
            _conn.Close()
            Return _dt
        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , " & "Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Throw New Exception("Failed to GetReceiptInfo.")
        Finally
            _Cmd.Dispose()
            _conn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Marks a closing as verified and stores a receipt number and the web server's current
    ''' time. The receipt number is produced by GenerateReceiptSerial on its own connection
    ''' once this transaction holds a lock on CASHCLOSEMAST. Any failure is logged and reported as False instead of
    ''' thrown.
    ''' </summary>
    Public Function UpdateVerification(ByVal Vuser As String, ByVal VslNo As String, ByVal Vstatus As String, Optional ByVal MHCode As String = "") As Boolean

        Dim _AppSettings As New AppSettings
        Dim cls As New ClassDbFunctions
        Dim _Cmd As System.Data.OleDb.OleDbCommand
        Dim _conn As New System.Data.OleDb.OleDbConnection
        Dim _Transaction As System.Data.OleDb.OleDbTransaction
        Dim SDate As String = ""
        Dim Sreceipt As String
        Sreceipt = ""
        _Cmd = New System.Data.OleDb.OleDbCommand
        Try
            _conn.ConnectionString = _AppSettings.GetConnectionString()
            _conn.Open()
            _Cmd.Connection = _conn
            _Transaction = _conn.BeginTransaction()
            _Cmd.Transaction = _Transaction
            ' The table lock holds other verifications back until this one commits, so each
            ' reads a maximum that includes the receipt numbers already stored.
            _Cmd.CommandText = "LOCK TABLE CASHCLOSEMAST IN EXCLUSIVE MODE"
            _Cmd.ExecuteNonQuery()
            Sreceipt = GenerateReceiptSerial(MHCode)
            Dim currentDate As DateTime = DateTime.Now

            SDate = "update CASHCLOSEMAST set "
            SDate = SDate & " CMC_VerifiedStatus = ?, CMC_RECEIPTNO = ?, "
            SDate = SDate & " CMD_VerifiedDate=to_date('" & currentDate.ToString("dd/MM/yyyy HH:mm:ss", CultureInfo.InvariantCulture) & "','dd/MM/yyyy hh24:mi:ss'), "
            SDate = SDate & " CMC_VerifiedUser = ? where CMC_SLNO=?"
            _Cmd.CommandText = SDate
            ' Status, verifying user and closing serial are trimmed and upper-cased before
            ' binding. For example, " y" is stored as "Y", and the serial is matched in upper
            ' case.
            _Cmd.Parameters.AddWithValue("?", Vstatus.Trim.ToUpper)
            _Cmd.Parameters.AddWithValue("?", If(Sreceipt, ""))
            _Cmd.Parameters.AddWithValue("?", Vuser.Trim.ToUpper)
            _Cmd.Parameters.AddWithValue("?", VslNo.Trim.ToUpper)
            ' The number of affected rows is not checked. A serial that matches no closing changes
            ' nothing, and the method still commits and returns True.
            _Cmd.ExecuteNonQuery()

            _Transaction.Commit()
            _conn.Close()
            UpdateVerification = True

        Catch ex As Exception
            ' The rollback also releases the exclusive table lock taken at the start of the
            ' transaction.
            If _Transaction IsNot Nothing Then _Transaction.Rollback()
            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , " & "Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            UpdateVerification = False
        Finally
            _Cmd.Dispose()
            _conn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the same denomination lines as CashClosePrint plus CMC_RECEIPTNO, which holds the
    ''' number written by UpdateVerification.
    ''' </summary>
    Function CashClosePrintDup(ByVal Serial As String) As DataTable
        Dim _AppSettings As New AppSettings
        Dim _dt As DataTable
        Dim _Cmd As System.Data.OleDb.OleDbCommand
        Dim _conn As New System.Data.OleDb.OleDbConnection
        Dim _SqlString As String
        _Cmd = New System.Data.OleDb.OleDbCommand
        _dt = New DataTable
        _SqlString = ""
        Try
            _conn.ConnectionString = _AppSettings.GetConnectionString()
            _conn.Open()
            _Cmd.Connection = _conn

            _SqlString = "   SELECT D.CR_NAME,A.CMD_STARTDATE,A.CMD_DATE,C.CDC_DESC,DECODE(B.CDN_NOCURRENCY,0,'',B.CDN_NOCURRENCY) NCURRENCY,   "
            _SqlString += "DECODE(B.CDN_NOCOIN,0,'',B.CDN_NOCOIN) NCOIN,B.CDN_TOTALAMOUNT,C.CDC_DENOTYPE,C.CDN_DENOMINATION,   "
            _SqlString += "B.CDN_SLNO,C.CR_CODE ,A.CMD_STARTDATE,A.CMD_DATE,E.USC_NAME,A.CMC_RECEIPTNO "
            _SqlString += "FROM CASHCLOSEMAST A,CASHCLOSEDENOMDETL B,CURRENCYDENOMINATION C,CURRANCYMAST D ,USERS E "
            _SqlString += "WHERE A.CMC_SLNO=B.CMC_SLNO AND B.CDN_SLNO=C.CDN_SLNO AND C.CR_CODE=D.CR_CODE   "
            _SqlString += "AND A.US_CODE=E.US_CODE AND A.CMC_SLNO=?    "
            _SqlString += "Order By D.CR_NAME,C.CDN_ORDER   "
            _Cmd.CommandText = _SqlString
            _Cmd.Parameters.AddWithValue("?", If(Serial, ""))
            Using _DataReader As System.Data.OleDb.OleDbDataReader = _Cmd.ExecuteReader()
                _dt.Load(_DataReader)
            End Using
            _conn.Close()
            Return _dt
        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , " & "Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Throw New Exception("Failed to LoadCashClose.")
        Finally
            _Cmd.Dispose()
            _conn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the next receipt number of the current April-to-March year for one hospital as six
    ''' digits. "000001" is returned when no closing of that hospital was verified in the year.
    ''' </summary>
    Public Function GenerateReceiptSerial(Optional ByVal MHCode As String = "") As String

        Dim _AppSettings As New AppSettings
        Dim _Cmd As System.Data.OleDb.OleDbCommand
        Dim _conn As New System.Data.OleDb.OleDbConnection
        Dim _SqlString As String
        Dim _dt As New DataTable
        Dim DFrom As DateTime
        Dim DTo As DateTime
        Dim FDateString As String
        Dim TDateString As String
        Dim CmcReceiptno As Integer
        Dim GenSerial As String

        CmcReceiptno = 0
        GenSerial = "000001"
        _Cmd = New System.Data.OleDb.OleDbCommand
        Try
            _conn.ConnectionString = _AppSettings.GetConnectionString
            _conn.Open()
            _Cmd.Connection = _conn


            ' From April onward the year began this April; in January to March it began the April
            ' before. For example, month 5 of year Y gives 01/04/Y to 31/03/Y+1, and month 2 of
            ' year Y gives 01/04/Y-1 to 31/03/Y. The start is fixed at April here and does not
            ' read HON_FMONTH.
            If Now.Month > 3 Then
                FDateString = "01/04/" & Now.Year.ToString
                TDateString = "31/03/" & (Now.Year + 1).ToString
            Else
                FDateString = "01/04/" & (Now.Year - 1).ToString
                TDateString = "31/03/" & Now.Year.ToString
            End If
            ' A parse failure raises an exception, which is logged below and rethrown with a
            ' general message.
            If Not ConvertToDate(FDateString, DFrom, "dd/MM/yyyy") Then
                Throw New Exception("Date Error ...")
            End If
            If Not ConvertToDate(TDateString, DTo, "dd/MM/yyyy") Then
                Throw New Exception("Date Error ...")
            End If
            ' NVL turns a missing receipt number into '0' before to_number. When no closing of the
            ' hospital has a verified date in the range, MAX gives NULL and adding 1 keeps it
            ' NULL. The result then arrives as DBNull.
            _SqlString = "select (max(to_number(nvl(CM.CMC_RECEIPTNO,'0')))+1) NxtSerial from cashclosemast CM where CM.CMC_MHCODE=? and (CM.CMD_VERIFIEDDATE >= "
            _SqlString = _SqlString & "to_date('" & DFrom.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & " 00:00:00','dd/MM/yyyy hh24:mi:ss') and "
            _SqlString += " CM.CMD_VERIFIEDDATE <= "
            _SqlString = _SqlString & "to_date('" & DTo.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & " 23:59:59','dd/MM/yyyy hh24:mi:ss'))"
            _Cmd.CommandText = _SqlString
            _Cmd.Parameters.AddWithValue("?", If(MHCode, ""))
            ' The scalar query is executed once to test for DBNull and a second time to read the
            ' number.
            If Not IsDBNull(_Cmd.ExecuteScalar()) Then
                CmcReceiptno = _Cmd.ExecuteScalar()
            End If

            ' Right keeps the last six characters of the zero-padded text. For example, 42 becomes
            ' "000042", and a seven-digit 1234567 would become "234567".
            If Val(CmcReceiptno) > 0 Then
                GenSerial = Right("000000" & CmcReceiptno.ToString, 6)
            End If
            _conn.Close()
            Return GenSerial
        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , " & "Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Throw New Exception("Failed to LoadCashClose.")
        Finally
            _Cmd.Dispose()
            _conn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Reads every HOSPITAL row and overwrites the same result object each time, so the values of
    ''' the last row read are returned. A null starting month becomes 4 through NVL, and a stored 0
    ''' is also turned into 4. On failure the method logs and returns Nothing instead of throwing.
    ''' </summary>
    Function GetHospitalSettings() As IndentHospitalSettingsDto
        Dim _AppSettings As New AppSettings
        Dim _Cmd As System.Data.OleDb.OleDbCommand
        Dim _conn As New System.Data.OleDb.OleDbConnection
        Dim _SqlString As String
        _Cmd = New System.Data.OleDb.OleDbCommand

        _SqlString = ""
        Dim _Result As New IndentHospitalSettingsDto
        Try
            _conn.ConnectionString = _AppSettings.GetConnectionString()
            _conn.Open()
            _Cmd.Connection = _conn
            _SqlString = " SELECT "
            _SqlString += "       HO_CODE, "
            _SqlString += "       HOC_NAME as HospName, "
            _SqlString += "       NVL(HON_FMONTH,4) HON_FMONTH, "
            _SqlString += "       NVL(HOC_CENTRALHOSPITAL,'N') HOC_CENTRALHOSPITAL, "
            _SqlString += "       NVL(HON_DECIMAL,'2') HON_DECIMAL  "
            _SqlString += "  FROM HOSPITAL  "
            _Cmd.CommandText = _SqlString
            Using _DataReader As System.Data.OleDb.OleDbDataReader = _Cmd.ExecuteReader
                Do While _DataReader.Read
                    If Not _DataReader.IsDBNull(0) Then
                        _Result.HospitalCode = _DataReader.GetValue(0)
                    End If
                    If Not _DataReader.IsDBNull(1) Then
                        _Result.HospitalName = _DataReader.GetValue(1)
                    End If
                    If Not _DataReader.IsDBNull(2) Then
                        _Result.FinYearStartingMonth = IIf(_DataReader.GetValue(2) = 0, 4, _DataReader.GetValue(2))
                    End If
                    If Not _DataReader.IsDBNull(3) Then
                        ' CentralHospital is True only for the exact value 'Y'. NVL has already
                        ' turned a null into 'N'.
                        _Result.CentralHospital = IIf(_DataReader.GetString(3) = "Y", True, False)
                    End If
                    If Not _DataReader.IsDBNull(4) Then
                        _Result.HospitalDecimal = IIf(_DataReader.GetValue(4) = 2, 2, _DataReader.GetValue(4))
                    End If
                Loop
            End Using
            _conn.Close()
            Return _Result
        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , " & "Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _Cmd.Dispose()
            _conn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Parses a day-first date string exactly with the invariant culture and reports success as a
    ''' Boolean instead of throwing.
    ''' </summary>
    Public Function ConvertToDate(ByVal sDate As String, ByRef dReturnDate As DateTime, Optional ByVal sDateFormat As String = "dd/MM/yyyy") As Boolean
        Try
            ' Dashes become slashes, and the first two parts are padded to two digits, so "1-4-…"
            ' becomes "01/04/…". The year part is taken as written.
            sDate = sDate.Replace("-", "/")
            Dim DateParts() As String
            DateParts = sDate.Split("/"c)
            ' Input with fewer than three parts makes the index out of range. The Catch below
            ' turns that into False, and any parts after the third are dropped.
            If DateParts(0).Length = 1 Then
                sDate = "0" & DateParts(0) & "/"
            Else
                sDate = DateParts(0) & "/"
            End If
            If DateParts(1).Length = 1 Then
                sDate = sDate & "0" & DateParts(1) & "/"
            Else
                sDate = sDate & DateParts(1) & "/"
            End If
            sDate = sDate & DateParts(2)

            If DateTime.TryParseExact(sDate, sDateFormat, CultureInfo.InvariantCulture, DateTimeStyles.AdjustToUniversal, dReturnDate) Then
                Return True
            End If
            Return False

        Catch ex As Exception
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Returns the same shift-mode flag that GetStartDate and Save compute inline. The result is
    ''' "N" for a hospital that is not central, otherwise the NVL'd Multihospital value for the
    ''' session hospital. When no Multihospital row matches, it is Nothing.
    ''' </summary>
    Public Function Shiftflagvalue() As String
        Dim _AppSettings As New AppSettings
        Dim _dt As DataTable
        Dim _Cmd As System.Data.OleDb.OleDbCommand
        Dim _conn As New System.Data.OleDb.OleDbConnection
        Dim _SqlString As String
        _Cmd = New System.Data.OleDb.OleDbCommand
        _dt = New DataTable
        _SqlString = ""
        Dim Shiftflagval As String
        Shiftflagval = "N"
        Try
            _conn.ConnectionString = _AppSettings.GetConnectionString()
            _conn.Open()
            _Cmd.Connection = _conn
            If GetHospitalSettings.CentralHospital = True Then
                _SqlString = " Select nvl(MHC_USERCASHSHIFT,'N')MHC_USERCASHSHIFT from Multihospital where mh_code=? "
                _Cmd.CommandText = _SqlString
                _Cmd.Parameters.AddWithValue("?", System.Web.HttpContext.Current.Session("HoCode").ToString())
                Shiftflagval = _Cmd.ExecuteScalar()
            End If
            _conn.Close()
            Return Shiftflagval
        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , " & "Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Throw New Exception("Failed to Shiftflagvalue.")
        Finally
            _Cmd.Dispose()
            _conn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Lists the closings of one hospital whose CMD_DATE falls between the two dates, newest first.
    ''' Each row carries the cashier's name and code and the summed denomination total. Times come
    ''' back as 12-hour text, and an optional name prefix filters on the cashier name.
    ''' </summary>
    Function LoadCashCloseListView(ByVal FdATE As DateTime, ByVal TdATE As DateTime, ByVal HoCode As String, Optional ByVal sUsername As String = "")
        Dim _AppSettings As New AppSettings
        Dim _dt As DataTable
        Dim _Cmd As System.Data.OleDb.OleDbCommand
        Dim _conn As New System.Data.OleDb.OleDbConnection
        Dim _SqlString As String
        _Cmd = New System.Data.OleDb.OleDbCommand
        _dt = New DataTable
        _SqlString = ""
        Try
            _conn.ConnectionString = _AppSettings.GetConnectionString()
            _conn.Open()
            _Cmd.Connection = _conn
            _SqlString += "SELECT CMC_SLNO,"
            _SqlString += "CMD_DATE,"
            _SqlString += "       CMD_STARTDATE,"
            _SqlString += "    us_name,"
            _SqlString += "     adus_code,"
            _SqlString += "   TOTALAMT"
            _SqlString += "    FROM("
            _SqlString += " SELECT A.CMC_SLNO, "
            _SqlString += "  TO_CHAR(A.CMD_DATE,'dd/MM/yyyy hh12:mi:ss AM') CMD_DATE,"
            _SqlString += "  TO_CHAR(A.CMD_STARTDATE,'dd/MM/yyyy hh12:mi:ss AM') CMD_STARTDATE,"
            _SqlString += "  (select USC_NAME from users where us_code=A.US_CODE) us_name,A.US_CODE adus_code,"
            _SqlString += "  SUM(nvl(B.CDN_TOTALAMOUNT,0))TOTALAMT "
            _SqlString += "  FROM CASHCLOSEMAST A,CASHCLOSEDENOMDETL B "
            _SqlString += "  WHERE A.CMD_DATE >= "
            _SqlString += "  to_date('" & FdATE.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & " 00:00:00','dd/MM/yyyy hh24:mi:ss') and  "
            _SqlString += "  A.CMD_DATE <= "
            _SqlString += "  to_date('" & TdATE.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & " 23:59:59','dd/MM/yyyy hh24:mi:ss')"
            _SqlString += "   AND A.CMC_SLNO = B.CMC_SLNO(+) AND A.CMC_MHCODE=? GROUP BY A.CMC_SLNO,"
            ' The hospital parameter is added halfway through building the text. It still binds
            ' correctly because its placeholder comes before the optional name placeholder.
            _Cmd.Parameters.AddWithValue("?", If(HoCode, ""))

            _SqlString += "  A.CMD_DATE, "
            _SqlString += "  A.CMD_STARTDATE, "
            _SqlString += "  A.US_CODE  "
            _SqlString += "   ORDER BY A.CMD_DATE desc)"
            ' The name filter is a prefix match: "AB" is sent as "AB%". It applies to the inner
            ' query's us_name, which comes from USERS.USC_NAME.
            If sUsername.Length > 0 Then
                _SqlString += "   WHERE us_name like ?"
                _Cmd.Parameters.AddWithValue("?", sUsername & "%")
            End If

            _Cmd.CommandText = _SqlString
            Using _DataReader As System.Data.OleDb.OleDbDataReader = _Cmd.ExecuteReader()
                _dt.Load(_DataReader)
            End Using
            _conn.Close()
            Return _dt
        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , " & "Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Throw New Exception("Failed to LoadCashClose.")
        Finally
            _Cmd.Dispose()
            _conn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns one row per denomination of the given currency, with the counts of the closing
    ''' filled in where that denomination was saved. Denominations that were not saved come back
    ''' with null counts and a total of 0. The list is taken from CURRENCYDENOMINATION without
    ''' filtering on CDN_ACTIVE.
    ''' </summary>
    Function LoadCashCloseEditView(ByVal cmcSlno As String, ByVal crCode As String)

        Dim _AppSettings As New AppSettings
        Dim _dt As DataTable
        Dim _Cmd As System.Data.OleDb.OleDbCommand
        Dim _conn As New System.Data.OleDb.OleDbConnection
        Dim _SqlString As String
        _Cmd = New System.Data.OleDb.OleDbCommand
        _dt = New DataTable
        _SqlString = ""
        Try
            _conn.ConnectionString = _AppSettings.GetConnectionString()
            _conn.Open()
            _Cmd.Connection = _conn

            _SqlString = "SELECT A.CMD_STARTDATE, "
            _SqlString += "  A.CMD_DATE, "
            _SqlString += "  B.CDC_DESC, "
            _SqlString += "  A.NCURRENCY, "
            _SqlString += "  A. NCOIN, "
            _SqlString += "  B.CDC_DENOTYPE, "
            _SqlString += "  B.CDN_DENOMINATION , "
            _SqlString += "  B.CDN_SLNO, "
            _SqlString += "  B.CR_CODE,(SELECT CR_NAME FROM CURRANCYMAST WHERE CR_CODE=B.CR_CODE) CR_NAME, "
            ' The total is recomputed from the counts. For example, 3 notes of a 500 denomination
            ' and no coins give 1500 + NVL(NULL, 0) = 1500.
            _SqlString += "  A.US_CODE,nvl((A.NCURRENCY * B.CDN_DENOMINATION),0) +  nvl((A.NCOIN * B.CDN_DENOMINATION),0) CDN_TOTALAMOUNT "
            _SqlString += " FROM ( "
            _SqlString += "  (SELECT A.CMD_STARTDATE, "
            _SqlString += "    A.CMD_DATE, "
            _SqlString += "    C.CDC_DESC, "
            _SqlString += "    DECODE(B.CDN_NOCURRENCY,0,'',B.CDN_NOCURRENCY) NCURRENCY, "
            _SqlString += "    DECODE(B.CDN_NOCOIN,0,'',B.CDN_NOCOIN) NCOIN, "
            _SqlString += "    C.CDC_DENOTYPE, "
            _SqlString += "    C.CDN_DENOMINATION , "
            _SqlString += "    C.CDN_SLNO, "
            _SqlString += "    C.CR_CODE, "
            _SqlString += "    A.US_CODE "
            _SqlString += "  FROM CASHCLOSEMAST A, "
            _SqlString += "    CASHCLOSEDENOMDETL B, "
            _SqlString += "    CURRENCYDENOMINATION C "
            _SqlString += "  WHERE A.CMC_SLNO(+)=B.CMC_SLNO "
            _SqlString += "  AND B.CDN_SLNO     =C.CDN_SLNO "
            _SqlString += "  AND A.CMC_SLNO     =? "
            ' The right outer join against the full denomination list keeps every denomination.
            ' The outer WHERE on B.CR_CODE then limits the result to the requested currency.
            _SqlString += "  )A RIGHT OUTER JOIN "
            _SqlString += "  (SELECT CMD_STARTDATE, "
            _SqlString += "    CMD_DATE, "
            _SqlString += "    CDC_DESC, "
            _SqlString += "    NCURRENCY, "
            _SqlString += "    NCOIN, "
            _SqlString += "    CDC_DENOTYPE, "
            _SqlString += "    CDN_DENOMINATION , "
            _SqlString += "    CDN_SLNO, "
            _SqlString += "    CR_CODE, "
            _SqlString += "    US_CODE "
            _SqlString += "  FROM "
            _SqlString += "    (SELECT NULL CMD_STARTDATE, "
            _SqlString += "      NULL CMD_DATE, "
            _SqlString += "      C.CDC_DESC, "
            _SqlString += "      NULL NCURRENCY, "
            _SqlString += "      NULL NCOIN, "
            _SqlString += "      C.CDC_DENOTYPE, "
            _SqlString += "      C.CDN_DENOMINATION , "
            _SqlString += "      C.CDN_SLNO, "
            _SqlString += "      C.CR_CODE, "
            _SqlString += "      NULL US_CODE "
            _SqlString += "    FROM CURRENCYDENOMINATION C "
            _SqlString += "    ) "
            _SqlString += "  )B "
            _SqlString += " ON A.CDN_SLNO=B.CDN_SLNO ) "
            _SqlString += " WHERE B.CR_CODE =? "
            _SqlString += " ORDER BY B.CDN_SLNO"
            _Cmd.CommandText = _SqlString
            _Cmd.Parameters.AddWithValue("?", If(cmcSlno, ""))
            _Cmd.Parameters.AddWithValue("?", If(crCode, ""))

            Using _DataReader As System.Data.OleDb.OleDbDataReader = _Cmd.ExecuteReader()
                _dt.Load(_DataReader)
            End Using
            _conn.Close()
            Return _dt
        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , " & "Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Throw New Exception("Failed to LoadCashClose.")
        Finally
            _Cmd.Dispose()
            _conn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Replaces the denomination counts of a closing in one transaction. Each old row is written to
    ''' APPLOG and copied to CASHCLOSEDENOMDETL_BACKUP, then all old rows are deleted and the new
    ''' list is inserted. The method returns True after the commit and False after logging and
    ''' rolling back on any failure.
    ''' </summary>
    Function UpdateCloseDenominationView(ByVal _cashCloseDto As CashCloseDto, ByVal cmcSlno As String)
        Dim _AppSettings As New AppSettings
        Dim DList As List(Of DenominationDto)
        Dim _Cmd As System.Data.OleDb.OleDbCommand
        Dim _conn As New System.Data.OleDb.OleDbConnection
        Dim _SqlString As String
        Dim _Transaction As System.Data.OleDb.OleDbTransaction
        Dim Denominationtable As DataTable
        Dim IsIDInserted As Integer
        Dim Update As Integer
        Dim retaray As Integer = 0
        Dim UserCodeAll As String = ""
        UserCodeAll = ""
        _Cmd = New System.Data.OleDb.OleDbCommand
        Denominationtable = New DataTable
        Try
            _conn.ConnectionString = _AppSettings.GetConnectionString()
            _conn.Open()
            _Cmd.Connection = _conn
            _Transaction = _conn.BeginTransaction()
            _Cmd.Transaction = _Transaction
            DList = _cashCloseDto.DenomintionList
            ' The stored rows are read inside the transaction before anything is changed. Every
            ' audit and backup row is built from these values.
            _SqlString = "SELECT * FROM CASHCLOSEDENOMDETL "
            _SqlString += " WHERE CMC_SLNO =?  ORDER BY CDN_SLNO desc"
            _Cmd.CommandText = _SqlString
            _Cmd.Parameters.Clear()
            _Cmd.Parameters.AddWithValue("?", If(cmcSlno, ""))
            Using _DataReader As System.Data.OleDb.OleDbDataReader = _Cmd.ExecuteReader()
                Denominationtable.Load(_DataReader)
            End Using
            ' A non-empty serial with no stored rows skips the audit, backup and delete steps, so
            ' the new list is simply inserted.
            If cmcSlno <> "" And Denominationtable.Rows.Count = 0 Then
            Else
                ' The loop leaves UserCodeAll holding the adUserCode of the last item, and an
                ' empty list leaves it "". That value goes into ADD_USCODE of every backup row.
                For Each item As DenominationDto In DList
                    UserCodeAll = item.adUserCode
                Next
                For retaray = 0 To Denominationtable.Rows.Count - 1

                    ' One audit row is written per old denomination. The before and after texts
                    ' both read "(serial )( denomination) : closing serial". The user code,
                    ' hospital and user name come from the session, and the machine name is the
                    ' web server's host name.
                    _SqlString = " INSERT INTO APPLOG (APC_MODULE, "
                    _SqlString = _SqlString & "                    APD_DATE, "
                    _SqlString = _SqlString & "                    APC_DOCNO, "
                    _SqlString = _SqlString & "                    APC_TYPE, "
                    _SqlString = _SqlString & "                    APC_BEFORE, "
                    _SqlString = _SqlString & "                    APC_ACTION, "
                    _SqlString = _SqlString & "                    APC_AFTER, "
                    _SqlString = _SqlString & "                    PT_NO, "
                    _SqlString = _SqlString & "                    US_CODE, "
                    _SqlString = _SqlString & "                    APC_REASON, "
                    _SqlString = _SqlString & "                    apc_mhcode, "
                    _SqlString = _SqlString & "                    apc_machine, "
                    _SqlString = _SqlString & "                    apc_osuser, "
                    _SqlString = _SqlString & "                    apc_modulefrom) "
                    _SqlString = _SqlString & "     VALUES ('CL', "
                    _SqlString = _SqlString & "             SYSDATE, "
                    _SqlString = _SqlString & "             '', "
                    _SqlString = _SqlString & "             'DENOMINATION UPDATION', "
                    _SqlString = _SqlString & "             ?, "
                    _SqlString = _SqlString & "             'M', "
                    _SqlString = _SqlString & "             ?, "
                    _SqlString = _SqlString & "             '', "
                    _SqlString = _SqlString & "             ?, "
                    _SqlString = _SqlString & "             'DENOMINATION UPDATION', "
                    _SqlString = _SqlString & "             ?, "
                    _SqlString = _SqlString & "             '" & Dns.GetHostName() & "', "
                    _SqlString = _SqlString & "             ?, "
                    _SqlString = _SqlString & "             'COLLECTION')  "
                    _Cmd.CommandText = _SqlString
                    _Cmd.Parameters.Clear()
                    _Cmd.Parameters.AddWithValue("?", "(" & Denominationtable.Rows(retaray).Item("CDN_SLNO") & " )( " & Denominationtable.Rows(retaray).Item("CDN_DENOMINATION") & ") : " & cmcSlno)
                    _Cmd.Parameters.AddWithValue("?", " ( " & Denominationtable.Rows(retaray).Item("CDN_SLNO") & " )( " & Denominationtable.Rows(retaray).Item("CDN_DENOMINATION") & ") : " & cmcSlno)
                    _Cmd.Parameters.AddWithValue("?", Convert.ToString(System.Web.HttpContext.Current.Session("UserCode")))
                    _Cmd.Parameters.AddWithValue("?", Convert.ToString(System.Web.HttpContext.Current.Session("HoCode")))
                    _Cmd.Parameters.AddWithValue("?", Convert.ToString(System.Web.HttpContext.Current.Session("UserName")))
                    IsIDInserted = _Cmd.ExecuteNonQuery()
                    ' Every audit, backup, delete and insert statement must affect at least one
                    ' row. Otherwise an exception sends control to the Catch, which rolls back all
                    ' earlier steps.
                    If IsIDInserted <= 0 Then
                        Throw New Exception("applog not updated ")
                    End If
                    ' The backup row copies the stored values and recomputes the total. It stamps
                    ' the database time, the DTO's user code as ADD_USCODE and the session user as
                    ' US_CODE.
                    _SqlString = " INSERT INTO CASHCLOSEDENOMDETL_BACKUP (CMC_SLNO, "
                    _SqlString = _SqlString & "                    CDN_SLNO, "
                    _SqlString = _SqlString & "                    CDC_PAYTYPE, "
                    _SqlString = _SqlString & "                    CDC_DENOTYPE, "
                    _SqlString = _SqlString & "                    CDN_DENOMINATION, "
                    _SqlString = _SqlString & "                    CDN_NOCURRENCY, "
                    _SqlString = _SqlString & "                    CDN_NOCOIN, "
                    _SqlString = _SqlString & "                    CDN_TOTALAMOUNT, "
                    _SqlString = _SqlString & "               ADD_USCODE ,"
                    _SqlString = _SqlString & "    US_CODE ,"
                    _SqlString = _SqlString & "    EDDATE ,"
                    _SqlString = _SqlString & "   CMC_MHCODE ) "
                    _SqlString = _SqlString & "     VALUES (?, "
                    _SqlString = _SqlString & " ?, "
                    _SqlString = _SqlString & " ?,"
                    _SqlString = _SqlString & " ?,"
                    _SqlString = _SqlString & " ?,"
                    _SqlString = _SqlString & " ?,"
                    _SqlString = _SqlString & " ?,"
                    _SqlString = _SqlString & " ?, "
                    _SqlString = _SqlString & " ?, "
                    _SqlString = _SqlString & " ?, "
                    _SqlString = _SqlString & " sysdate, "
                    _SqlString = _SqlString & " ?) "

                    _Cmd.CommandText = _SqlString
                    _Cmd.Parameters.Clear()
                    _Cmd.Parameters.AddWithValue("?", If(cmcSlno, ""))
                    ' IIf replaces DBNull values with 0 or "" before binding, because a DBNull
                    ' cannot be used as a value in the arithmetic below.
                    _Cmd.Parameters.AddWithValue("?", IIf(IsDBNull(Denominationtable.Rows(retaray).Item("CDN_SLNO")), 0, Denominationtable.Rows(retaray).Item("CDN_SLNO")))
                    _Cmd.Parameters.AddWithValue("?", IIf(IsDBNull(Denominationtable.Rows(retaray).Item("CDC_PAYTYPE")), "", Denominationtable.Rows(retaray).Item("CDC_PAYTYPE")))
                    _Cmd.Parameters.AddWithValue("?", IIf(IsDBNull(Denominationtable.Rows(retaray).Item("CDC_DENOTYPE")), "", Denominationtable.Rows(retaray).Item("CDC_DENOTYPE")))
                    _Cmd.Parameters.AddWithValue("?", IIf(IsDBNull(Denominationtable.Rows(retaray).Item("CDN_DENOMINATION")), 0, Denominationtable.Rows(retaray).Item("CDN_DENOMINATION")))
                    _Cmd.Parameters.AddWithValue("?", IIf(IsDBNull(Denominationtable.Rows(retaray).Item("CDN_NOCURRENCY")), 0, Denominationtable.Rows(retaray).Item("CDN_NOCURRENCY")))
                    _Cmd.Parameters.AddWithValue("?", IIf(IsDBNull(Denominationtable.Rows(retaray).Item("CDN_NOCOIN")), "", Denominationtable.Rows(retaray).Item("CDN_NOCOIN")))
                    ' The total follows the same rule as Save: value times notes plus value times
                    ' coins. For example, a 100 denomination with 4 notes and 0 coins gives 400.
                    _Cmd.Parameters.AddWithValue("?", (IIf(IsDBNull(Denominationtable.Rows(retaray).Item("CDN_DENOMINATION")), 0, Denominationtable.Rows(retaray).Item("CDN_DENOMINATION")) * _
                     IIf(IsDBNull(Denominationtable.Rows(retaray).Item("CDN_NOCURRENCY")), 0, Denominationtable.Rows(retaray).Item("CDN_NOCURRENCY")) + IIf(IsDBNull(Denominationtable.Rows(retaray).Item("CDN_DENOMINATION")), 0, Denominationtable.Rows(retaray).Item("CDN_DENOMINATION")) * _
                     IIf(IsDBNull(Denominationtable.Rows(retaray).Item("CDN_NOCOIN")), "", Denominationtable.Rows(retaray).Item("CDN_NOCOIN"))))
                    _Cmd.Parameters.AddWithValue("?", If(UserCodeAll, ""))
                    _Cmd.Parameters.AddWithValue("?", Convert.ToString(System.Web.HttpContext.Current.Session("UserCode")))
                    _Cmd.Parameters.AddWithValue("?", Convert.ToString(System.Web.HttpContext.Current.Session("HoCode")))
                    IsIDInserted = _Cmd.ExecuteNonQuery()
                    If IsIDInserted <= 0 Then
                        Throw New Exception("CASHCLOSEDENOMDETL_BACKUP not INSERTED ")
                    End If
                Next
                ' The delete must remove at least one row. A count of zero throws, so the whole
                ' replacement is rolled back.
                _SqlString = "Delete  from CASHCLOSEDENOMDETL "
                _SqlString += " WHERE CMC_SLNO =? "
                _Cmd.CommandText = _SqlString
                _Cmd.Parameters.Clear()
                _Cmd.Parameters.AddWithValue("?", If(cmcSlno, ""))
                Update = _Cmd.ExecuteNonQuery()
                If Update <= 0 Then
                    Throw New Exception("CASHCLOSEDENOMDETL not deleted ")
                End If
            End If ' If cmcSlno <> "" And Denominationtable.Rows.Count = 0 Then
            ' The new rows use the same columns and total rule as the denomination inserts in
            ' Save. Here the closing serial is bound as a parameter instead of being concatenated.
            For Each item As DenominationDto In DList
                _SqlString = " INSERT INTO CASHCLOSEDENOMDETL(CMC_SLNO, CDN_SLNO, CDC_PAYTYPE, CDC_DENOTYPE,  "
                _SqlString += " CDN_DENOMINATION, CDN_NOCURRENCY, CDN_NOCOIN, CDN_TOTALAMOUNT) "
                _SqlString += " VALUES (?,?, '',"
                _SqlString += " ?,?,"
                _SqlString += " ?,?,"
                _SqlString += " ?) "
                _Cmd.CommandText = _SqlString
                _Cmd.Parameters.Clear()
                _Cmd.Parameters.AddWithValue("?", If(cmcSlno, ""))
                _Cmd.Parameters.AddWithValue("?", item.DenominationSerial)
                _Cmd.Parameters.AddWithValue("?", CStr(item.DenominatioType))
                _Cmd.Parameters.AddWithValue("?", item.DenominationValue)
                _Cmd.Parameters.AddWithValue("?", item.NoOfCurrency)
                _Cmd.Parameters.AddWithValue("?", item.NoOfCoin)
                _Cmd.Parameters.AddWithValue("?", ((item.DenominationValue * item.NoOfCurrency) + (item.DenominationValue * item.NoOfCoin)))
                Update = _Cmd.ExecuteNonQuery()
                If Update <= 0 Then
                    Throw New Exception("CASHCLOSEDENOMDETL not INSERTED ")
                End If
            Next
            _Transaction.Commit()
            _conn.Close()
            Return True
        Catch ex As Exception
            ' This method logs before rolling back and returns False instead of rethrowing, so
            ' callers learn of a failure only through the return value.
            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , " & "Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            If _Transaction IsNot Nothing Then _Transaction.Rollback()
            Return False
        Finally
            _Cmd.Dispose()
            _conn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Convert.ToString turns Nothing into an empty string, and every single quote is doubled. For
    ''' example, it's becomes it''s, which Oracle reads back as one quote inside a literal.
    ''' </summary>
    Private Function QuoteLiteral(ByVal value As Object) As String
        Return Convert.ToString(value).Replace("'", "''")
    End Function

End Class
