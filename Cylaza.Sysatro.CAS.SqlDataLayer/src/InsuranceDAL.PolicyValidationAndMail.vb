' Reads and writes the hospital data behind insurance policy checks, bed lookup, inpatient credit
' limits, and queued email and SMS messages. Each public method opens its own OleDb connection
' from AppSettings and disposes the command and connection in Finally. Queries use Oracle SQL with
' positional ? placeholders, so parameters must be added in the order their placeholders appear in
' the text. Several methods read CentralHospital and HoCode from the ASP.NET session to limit rows
' to the current hospital. Every Catch block logs HttpContext.Current.Request.RawUrl, so these
' methods expect a live web request. The two writing methods run their statements in a transaction
' and commit before reporting success.
Imports Cylaza.Sysatro.CAS.Core
Imports System.Data.OleDb
Imports System.Web

Partial Public Class InsuranceDAL


#Region "Public Function  "

    ''' <summary>
    ''' Collects the online validation URL plus the insurer's validation login, receiver and payer
    ''' ids, and two credit-limit flags into one PolicyValidationDto for the given insurance code.
    ''' </summary>
    Public Function GetDetailsForPolicyValidation(ByVal insuranceCode As String) As PolicyValidationDto
        Dim dbConnection As System.Data.OleDb.OleDbConnection = New System.Data.OleDb.OleDbConnection
        Dim dbCommand As System.Data.OleDb.OleDbCommand = New System.Data.OleDb.OleDbCommand()

        Dim appSettings As New AppSettings
        Dim sql As String = ""
        Dim dt As DataTable = New DataTable()

        Dim _retDto As New PolicyValidationDto
        Try

            dbConnection.ConnectionString = appSettings.GetConnectionString()
            dbConnection.Open()
            dbCommand.Connection = dbConnection

            'Master Tables   
            sql = "Select NVL(paramvalue,'NoUrl') From eclaimsettings Where paramid ='InsuranceValidationUrl'  "
            dbCommand.CommandText = sql
            ' NVL only covers a row whose paramvalue is null. When no InsuranceValidationUrl row
            ' exists, ExecuteScalar returns Nothing, so ValidationUrl is then Nothing rather than
            ' 'NoUrl'.
            _retDto.ValidationUrl = dbCommand.ExecuteScalar()

            sql = "select inc_onlinevalidusername , inc_onlinevalidpass,INC_RECEIVERID,INC_PAYERID "
            sql &= ",nvl(INC_ADVINCRLIMIT,'N') INC_ADVINCRLIMIT"
            sql &= ",nvl(INC_CRLIMITBILLBLOCK,'Y') INC_CRLIMITBILLBLOCK From insurancemaster Where in_code = ? "
            dbCommand.CommandText = sql
            ' OleDb binds the ? by position, not by the name given here. A Nothing code is sent as
            ' an empty string instead of a null reference.
            dbCommand.Parameters.AddWithValue("in_code", If(insuranceCode, ""))
            Using dbDataReader As System.Data.OleDb.OleDbDataReader = dbCommand.ExecuteReader()
                ' If several insurancemaster rows share the code, each row overwrites the previous
                ' values, so the last row read wins. With no row, the DTO keeps its initial
                ' values.
                While dbDataReader.Read
                    If (Not dbDataReader.IsDBNull(0)) Then
                        _retDto.UserName = dbDataReader.GetValue(0)
                    End If
                    If (Not dbDataReader.IsDBNull(1)) Then
                        _retDto.PassWord = dbDataReader.GetValue(1)
                    End If
                    If (Not dbDataReader.IsDBNull(2)) Then
                        _retDto.RecieverId = dbDataReader.GetValue(2)
                    End If
                    If (Not dbDataReader.IsDBNull(3)) Then
                        _retDto.PayerId = dbDataReader.GetValue(3)
                    End If
                    ' Columns 4 and 5 pass through NVL with defaults 'N' and 'Y', so a found row
                    ' never has DBNull there. The null checks only matter for the first four
                    ' columns.
                    If (Not dbDataReader.IsDBNull(4)) Then
                        _retDto.PTC_AdvInsCredtBLock = dbDataReader.GetValue(4)
                    End If
                    If (Not dbDataReader.IsDBNull(5)) Then
                        _retDto.PTC_CreditLMTBilBlock = dbDataReader.GetValue(5)
                    End If
                End While
            End Using

            Return _retDto
        Catch ex As Exception
            appSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Any failure, including a failed connection, yields Nothing, so callers must check
            ' before using the DTO.
            Return Nothing
        Finally
            dbCommand.Dispose()
            dbConnection.Dispose()

        End Try
    End Function

    ''' <summary>
    ''' Stores the uploaded card's FTP path and file name on the patinsurance row whose ins_slno
    ''' equals the DTO's InsuranceCode. It returns True once the update commits, even when no row
    ''' matched, because the affected row count is not examined.
    ''' </summary>
    Public Function AttachPolicyCard(ByVal _insDto As InsuranceDto) As Boolean
        Dim appSettings As AppSettings = New AppSettings()
        Dim dbConnection As System.Data.OleDb.OleDbConnection = New System.Data.OleDb.OleDbConnection
        Dim dbCommand As System.Data.OleDb.OleDbCommand = New System.Data.OleDb.OleDbCommand()
        ' Declared without a value, so it stays Nothing if opening the connection or
        ' BeginTransaction throws. The rollback guard in Catch relies on this.
        Dim dbTransaction As OleDb.OleDbTransaction
        Dim sql As String = ""
        Dim sql1 As String = ""
        Dim sql2 As String = ""
        Dim insurancecntr As Long = 0
        Dim retChk As Long = 0
        Dim appPath As String = ""
        Try
            With dbConnection
                .ConnectionString = appSettings.GetConnectionString()
                .Open()
            End With
            With dbCommand
                .Connection = dbConnection
            End With
            dbTransaction = dbConnection.BeginTransaction()
            dbCommand.Transaction = dbTransaction
            sql = " UPDATE patinsurance "
            sql += "   SET INS_CARDPATH = ?, INS_CARDFILENAME = ? "
            sql += " WHERE ins_slno = ? "
            dbCommand.CommandText = sql
            ' Parameter order must follow the placeholders: path, then file name, then the row
            ' key.
            dbCommand.Parameters.AddWithValue("INS_CARDPATH", If(_insDto.FtpCardFilePath, ""))
            dbCommand.Parameters.AddWithValue("INS_CARDFILENAME", If(_insDto.FtpCardFileName, ""))
            dbCommand.Parameters.AddWithValue("ins_slno", If(_insDto.InsuranceCode, ""))
            dbCommand.ExecuteNonQuery()

            dbTransaction.Commit()
            dbConnection.Close()
            Return True

        Catch ex As Exception
            ' After rolling back and logging, the function reaches End Function without a Return
            ' and so returns False.
            If dbTransaction IsNot Nothing Then dbTransaction.Rollback()

            appSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
        Finally
            dbCommand.Dispose()
            dbConnection.Dispose()
        End Try
    End Function

#End Region

    ''' <summary>
    ''' Returns one row of HOC_WEB_IMAGEPATH for each hospital row. There is no Catch, so query
    ''' errors reach the caller after Finally disposes the command and connection.
    ''' </summary>
    Public Function Getweblink() As DataTable
        Dim appSettings As New AppSettings
        Dim dbCommand As OleDb.OleDbCommand = New OleDb.OleDbCommand
        Dim dbConnection As OleDb.OleDbConnection = New OleDb.OleDbConnection
        Dim sql As String = ""
        Dim dt As DataTable = New DataTable()

        Try
            dbConnection.ConnectionString = appSettings.GetConnectionString()
            dbConnection.Open()
            dbCommand.Connection = dbConnection

            sql = "select HOC_WEB_IMAGEPATH from hospital"
            dbCommand.CommandText = sql
            Using dBReader As System.Data.OleDb.OleDbDataReader = dbCommand.ExecuteReader()
                dt.Load(dBReader)
            End Using
            dbConnection.Close()
            Return dt
        Finally
            dbCommand.Dispose()
            dbConnection.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Returns code, name, a joined address, phone and the HOC_PRELIMIT flag for each hospital row.
    ''' Errors propagate to the caller uncaught.
    ''' </summary>
    Public Function GetHospitalDetails() As DataTable
        Dim appSettings As New AppSettings
        Dim dbCommand As OleDb.OleDbCommand = New OleDb.OleDbCommand
        Dim dbConnection As OleDb.OleDbConnection = New OleDb.OleDbConnection
        Dim sql As String = ""
        Dim dt As DataTable = New DataTable()

        Try
            dbConnection.ConnectionString = appSettings.GetConnectionString()
            dbConnection.Open()
            dbCommand.Connection = dbConnection

            ' Oracle's || treats a null part as empty, so with hoc_add1 'X', a null hoc_add2 and
            ' hoc_add3 'Z' the Address is 'X--Z'. HOC_PRELIMIT reads 'N' when unset.
            sql = "select ho_code,hoc_name, hoc_add1||'-'||hoc_add2||'-'||hoc_add3 Address, hoc_phone ,NVL(HOC_PRELIMIT,'N') HOC_PRELIMIT  from hospital"
            dbCommand.CommandText = sql
            Using dBReader As System.Data.OleDb.OleDbDataReader = dbCommand.ExecuteReader()
                dt.Load(dBReader)
            End Using
            dbConnection.Close()
            Return dt
        Finally
            dbCommand.Dispose()
            dbConnection.Dispose()
        End Try
    End Function


    ''' <summary>
    ''' Lists bed codes and numbers, ordered by number. With a search word it matches numbers
    ''' containing that word in any case, so 'a1' matches 'WA12', and it filters by hospital only
    ''' when CentralHospital is 'Y'. With no word it always filters to the session's HoCode.
    ''' </summary>
    Public Function GetBedDatas(Optional ByVal sWord As String = "") As DataTable
        Dim appSettings As New AppSettings
        Dim dbConnection As OleDb.OleDbConnection = New OleDb.OleDbConnection
        Dim sql As String = ""
        Dim dbCommand As OleDb.OleDbCommand = New OleDb.OleDbCommand
        Dim CntrlHosp As Object
        Dim dt As DataTable = New DataTable()
        Dim billItems As DataTable
        Try
            dbConnection.ConnectionString = appSettings.GetConnectionString()
            dbConnection.Open()
            dbCommand.Connection = dbConnection
            CntrlHosp = HttpContext.Current.Session("CentralHospital")
            sql = "select bd_code,bdc_no from bed"

            ' VB compares Nothing as equal to "", so a null sWord takes the Else branch exactly
            ' like an empty one.
            If sWord <> "" AndAlso sWord IsNot Nothing Then
                sql &= "  where upper(BDC_NO) like '%' || ? || '%'"
                ' The word is upper-cased to match the upper() applied to BDC_NO. It is added
                ' before BDC_MHCODE because its ? comes first in the text.
                dbCommand.Parameters.AddWithValue("BDC_NO", sWord.ToUpper())
                If CntrlHosp = "Y" Then
                    sql = sql & "      AND bed.BDC_MHCODE = ? "
                    dbCommand.Parameters.AddWithValue("BDC_MHCODE", HttpContext.Current.Session("HoCode").ToString().Trim())
                End If
            Else
                sql = sql & " where bed.BDC_MHCODE = ? "
                ' Session HoCode must be present here. ToString on a missing entry throws, and
                ' Catch logs that failure and rethrows it as a bed-list error.
                dbCommand.Parameters.AddWithValue("BDC_MHCODE", HttpContext.Current.Session("HoCode").ToString().Trim())
            End If

            sql &= " order by bdc_no"
            dbCommand.CommandText = sql
            Using dbDataReader As OleDb.OleDbDataReader = dbCommand.ExecuteReader()
                dt.Load(dbDataReader)
            End Using
            dbConnection.Close()
            billItems = dt
            Return billItems

        Catch ex As Exception
            appSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Unlike the policy lookup, failures are rethrown wrapped, with the original exception
            ' kept as InnerException.
            Throw New Exception("Failed to get Bed list.", ex)
        Finally
            dbCommand.Dispose()
            dbConnection.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Returns an empty table when the patient has no admission with a null ipd_disc. Several rows
    ''' come back if several such admissions exist. The IP_NO and cu_code columns are the same two
    ''' keys that GetIPcreditLimitDatas takes.
    ''' </summary>
    Public Function GetRespectiveBedDatas(ByVal patientNo As String) As DataTable
        Dim appSettings As New AppSettings
        Dim dbConnection As OleDb.OleDbConnection = New OleDb.OleDbConnection
        Dim sql As String = ""
        Dim dbCommand As OleDb.OleDbCommand = New OleDb.OleDbCommand
        Dim CntrlHosp As Object
        Dim dt As DataTable = New DataTable()
        Dim billItems As DataTable
        Try
            dbConnection.ConnectionString = appSettings.GetConnectionString()
            dbConnection.Open()
            dbCommand.Connection = dbConnection
            CntrlHosp = HttpContext.Current.Session("CentralHospital")
            'Bed details of the bed the selected patient is currently admitted to
            sql = "select bed.bd_code,bed.bdc_no,ipadmiss.pt_no,ipadmiss.IP_NO,ipadmiss.cu_code"
            sql &= " from ipadmiss,bed "
            sql &= "where bed.bd_Code=ipadmiss.bd_Code "
            sql &= "and ipadmiss.ipd_disc is null "
            sql = sql & "and ipadmiss.pt_no = ? "
            ' pt_no is bound first to match its placeholder, ahead of the optional hospital code.
            dbCommand.Parameters.AddWithValue("pt_no", If(patientNo, ""))

            If CntrlHosp = "Y" Then
                sql = sql & "      AND bed.BDC_MHCODE = ? "
                dbCommand.Parameters.AddWithValue("BDC_MHCODE", HttpContext.Current.Session("HoCode").ToString().Trim())
            End If

            dbCommand.CommandText = sql
            Using dbDataReader As OleDb.OleDbDataReader = dbCommand.ExecuteReader()
                dt.Load(dbDataReader)
            End Using
            dbConnection.Close()
            billItems = dt
            Return billItems

        Catch ex As Exception
            appSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Throw New Exception("Failed to get Bed No.", ex)
        Finally
            dbCommand.Dispose()
            dbConnection.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Fetches the credit-limit rows recorded for one admission number and one customer code,
    ''' narrowed to the session hospital when CentralHospital is 'Y'. An empty table means no limit
    ''' row exists for that pair.
    ''' </summary>
    Public Function GetIPcreditLimitDatas(ByVal ip_no As String, ByVal cu_code As String) As DataTable
        Dim appSettings As New AppSettings
        Dim dbConnection As OleDb.OleDbConnection = New OleDb.OleDbConnection
        Dim sql As String = ""
        Dim dbCommand As OleDb.OleDbCommand = New OleDb.OleDbCommand
        Dim CntrlHosp As Object
        Dim dt As DataTable = New DataTable()
        Dim billItems As DataTable
        Try
            dbConnection.ConnectionString = appSettings.GetConnectionString()
            dbConnection.Open()
            dbCommand.Connection = dbConnection
            CntrlHosp = HttpContext.Current.Session("CentralHospital")
            sql = "select ip_no,cu_code,CREDIT_LIMIT"
            sql &= " from ipcreditlimit "
            sql = sql & "where ipcreditlimit.ip_no = ? "
            dbCommand.Parameters.AddWithValue("ip_no", If(ip_no, ""))
            sql = sql & "and ipcreditlimit.cu_code = ? "
            dbCommand.Parameters.AddWithValue("cu_code", If(cu_code, ""))

            ' The hospital code is bound last because its placeholder is appended after ip_no and
            ' cu_code.
            If CntrlHosp = "Y" Then
                sql = sql & "   AND ipcreditlimit.MH_CODE = ? "
                dbCommand.Parameters.AddWithValue("MH_CODE", HttpContext.Current.Session("HoCode").ToString().Trim())
            End If

            dbCommand.CommandText = sql
            Using dbDataReader As OleDb.OleDbDataReader = dbCommand.ExecuteReader()
                dt.Load(dbDataReader)
            End Using
            dbConnection.Close()
            billItems = dt
            Return billItems

        Catch ex As Exception
            appSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Throw New Exception("Failed to get Bed No.", ex)
        Finally
            dbCommand.Dispose()
            dbConnection.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Looks up who should be mailed about a surgery or procedure request, keyed by the request
    ''' serial number. Flag selects the source tables. Any other Flag value runs no query and
    ''' returns Nothing, since the function then ends without a Return.
    ''' </summary>
    Public Function GetMailDetailsByProcedureId(ByVal ProcSlNo As String, Optional ByVal Flag As String = "", Optional ByVal Surtype As String = "S") As DataTable
        Dim dbConnection As System.Data.OleDb.OleDbConnection = New System.Data.OleDb.OleDbConnection
        Dim dbCommand As System.Data.OleDb.OleDbCommand = New System.Data.OleDb.OleDbCommand()
        Dim appSettings As New AppSettings
        Dim sql As String = ""
        Dim dt As DataTable = New DataTable()
        Try
            dbConnection.ConnectionString = appSettings.GetConnectionString()
            dbConnection.Open()
            dbCommand.Connection = dbConnection
            Dim CntrlHosp As Object
            CntrlHosp = HttpContext.Current.Session("CentralHospital")
            If Flag = "SurgeryRequest" Then
                ' Surtype 'S' reads the booked doctor from THEATBOOK by TB_SLNO. Any other Surtype
                ' reads the requesting doctor from patsurreqmast by SR_SLNO.
                If Surtype = "S" Then
                    ' The empty UserMail and US_CODE columns keep the column names used by the
                    ' procedure branch, so callers can read them by name. This branch has no
                    ' USC_MOBILENO column.
                    sql &= "  SELECT LOWER(DO.DOC_EMAIL) DocMail,''UserMail,DO.DOC_MOBILE,'' US_CODE "
                    sql &= "   From THEATBOOK IPM,DOCTOR DO "
                    sql &= "   WHERE IPM.DO_CODE=DO.DO_CODE "
                    sql &= "   AND IPM.TB_SLNO = ? "
                    dbCommand.Parameters.AddWithValue("TB_SLNO", If(ProcSlNo, ""))
                    If CntrlHosp = "Y" Then
                        sql &= "   AND IPM.TBC_MHCODE = ? "
                        dbCommand.Parameters.AddWithValue("TBC_MHCODE", HttpContext.Current.Session("HoCode").ToString().Trim())
                    End If
                Else
                    sql &= "  SELECT LOWER(DO.DOC_EMAIL) DocMail,''UserMail,DO.DOC_MOBILE,'' US_CODE "
                    sql &= "   From patsurreqmast IPM,DOCTOR DO "
                    sql &= "   WHERE IPM.RQ_docode=DO.DO_CODE "
                    sql &= "   AND IPM.SR_SLNO = ? "
                    dbCommand.Parameters.AddWithValue("SR_SLNO", If(ProcSlNo, ""))
                    If CntrlHosp = "Y" Then
                        sql &= "   AND IPM.MH_CODE = ? "
                        dbCommand.Parameters.AddWithValue("MH_CODE", HttpContext.Current.Session("HoCode").ToString().Trim())
                    End If
                End If

                dbCommand.CommandText = sql
                Using dbDataReader As System.Data.OleDb.OleDbDataReader = dbCommand.ExecuteReader()
                    dt.Load(dbDataReader)
                End Using
                dbConnection.Close()
                Return dt
            ElseIf Flag = "ProcedureRequest" Then
                ' Inner joins to both DOCTOR and USERS, so a request whose doctor or user code has
                ' no matching row returns no row at all. Emails are lower-cased for comparison or
                ' display.
                sql &= "  SELECT LOWER(DO.DOC_EMAIL) DocMail,LOWER(US.USC_EMAIL) UserMail,DO.DOC_MOBILE,US.USC_MOBILENO,US.US_CODE "
                sql &= "   From INSPROCREQMST IPM,DOCTOR DO,USERS US "
                sql &= "   WHERE IPM.DO_CODE=DO.DO_CODE "
                sql &= "   AND IPM.US_CODE=US.US_CODE"
                sql &= "   AND IPM.INC_SLNO = ? "
                dbCommand.Parameters.AddWithValue("INC_SLNO", If(ProcSlNo, ""))
                If CntrlHosp = "Y" Then
                    sql &= "   AND IPM.INC_MHCODE = ? "
                    dbCommand.Parameters.AddWithValue("INC_MHCODE", HttpContext.Current.Session("HoCode").ToString().Trim())
                End If
                dbCommand.CommandText = sql
                Using dbDataReader As System.Data.OleDb.OleDbDataReader = dbCommand.ExecuteReader()
                    dt.Load(dbDataReader)
                End Using
                dbConnection.Close()
                Return dt
            End If

        Catch ex As Exception
            appSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Errors are logged and rethrown wrapped, so callers never receive a partial table.
            Throw New Exception("Failed to Get the Details.", ex)
        Finally
            dbCommand.Dispose()
            dbConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Queues one outgoing message inside a transaction: Flag 'M' adds an EMAILS row and Flag 'S'
    ''' adds an SMSCOMMON row. Any other Flag commits an empty transaction and still returns True.
    ''' Logged failures return False.
    ''' </summary>
    Public Function AddingProcedureSendMailDetails(ByVal patientNo As String, ByVal userCode As String, ByVal _SendDetails As SendMailsSmsDetails, ByVal Flag As String) As Boolean
        Dim dbConnection As System.Data.OleDb.OleDbConnection = New System.Data.OleDb.OleDbConnection
        Dim dbCommand As System.Data.OleDb.OleDbCommand = New System.Data.OleDb.OleDbCommand()
        Dim appSettings As AppSettings = New AppSettings()
        Dim oledbTran As OleDb.OleDbTransaction
        Dim sql As String = ""
        Dim dt As DataTable = New DataTable()
        Dim count As Integer
        Dim emailid As String
        ' The connection is opened before Try, so a connection failure reaches the caller as an
        ' exception instead of returning False.
        dbConnection.ConnectionString = appSettings.GetConnectionString()
        dbConnection.Open()
        dbCommand.Connection = dbConnection
        Try
            oledbTran = dbConnection.BeginTransaction()
            dbCommand.Transaction = oledbTran

            If Flag = "M" Then
                ' EMID is the largest existing EMID plus one, so with 41 as the largest the
                ' new mail gets 42. On an empty table MAX yields NULL, and the DBNull check
                ' turns that into 1. The table lock is held until commit or rollback, so
                ' concurrent sends read the largest EMID one after another.
                sql = "LOCK TABLE EMAILS IN EXCLUSIVE MODE"
                dbCommand.CommandText = sql
                dbCommand.ExecuteNonQuery()
                sql = "SELECT MAX(nvl(EMID,0))+1 FROM EMAILS "
                dbCommand.CommandText = sql
                If Not IsDBNull(dbCommand.ExecuteScalar()) Then
                    ' The scalar is run a second time to read the value. Both runs see the same
                    ' maximum, because the exclusive lock keeps other sessions from inserting in
                    ' between.
                    count = dbCommand.ExecuteScalar()
                Else
                    count = 1
                End If

                Dim Emailno As Integer
                Emailno = count

                sql = "SELECT HOC_EMAIL FROM HOSPITAL"
                dbCommand.CommandText = sql
                ' ExecuteScalar takes the first HOSPITAL row's address. If that value is null, or
                ' no row exists, emailid stays Nothing and the sender parameter below becomes an
                ' empty string.
                If Not IsDBNull(dbCommand.ExecuteScalar()) Then
                    emailid = dbCommand.ExecuteScalar()
                End If

                sql = ""
                ' EMBCC, ACTIVE and EMERROR are written as literal NULLs, which leaves ten ?
                ' placeholders. The ten parameters below must be added in this column order.
                sql &= "  INSERT INTO EMAILS (EMID,EMFROM,EMTO,EMCC,EMBCC,EMSUBJECT,EMBODY,EMSEND,ACTIVE,US_CODE,EMERROR,PT_NO,attach_file) "
                sql &= "  VALUES(?, "
                sql &= " ?, "
                sql &= " ?, "
                sql &= " ?, "
                sql &= "NULL,"
                sql &= " ?, "
                sql &= " ?, "
                sql &= " ?, "
                sql &= " NULL, "
                sql &= "?,"
                sql &= "NULL,"
                sql &= "?,?)"
                dbCommand.Parameters.AddWithValue("EMID", CStr(Emailno))
                dbCommand.Parameters.AddWithValue("EMFROM", If(emailid, ""))
                dbCommand.Parameters.AddWithValue("EMTO", If(_SendDetails.EmailTo, ""))
                dbCommand.Parameters.AddWithValue("EMCC", If(_SendDetails.EmailCc, ""))
                dbCommand.Parameters.AddWithValue("EMSUBJECT", If(_SendDetails.EmailSubject, ""))
                dbCommand.Parameters.AddWithValue("EMBODY", If(_SendDetails.EmailBody, ""))
                dbCommand.Parameters.AddWithValue("EMSEND", If(_SendDetails.EmailSend, ""))
                dbCommand.Parameters.AddWithValue("US_CODE", If(userCode, ""))
                dbCommand.Parameters.AddWithValue("PT_NO", If(patientNo, ""))
                dbCommand.Parameters.AddWithValue("attach_file", If(_SendDetails.Attachement, ""))

                dbCommand.CommandText = sql
                dbCommand.ExecuteNonQuery()
            ElseIf Flag = "S" Then
                sql &= "  INSERT INTO SMSCOMMON (MOBILENO,MESSAGE,SMSFLAG,CREDATE,REMARKS,SENTDATE,MH_CODE) "
                sql &= "  VALUES(?, "
                sql &= " ?, "
                sql &= " ?, "
                ' Each date parameter is day-month-year text produced by Format. The query appends
                ' a midnight time before TO_DATE parses it, so the stored dates carry no time of
                ' day.
                sql &= "  TO_DATE(? || '  00:00:00','dd/MM/yyyy hh24:mi:ss'),"
                sql &= " ?, "
                sql &= "TO_DATE(? || '  00:00:00','dd/MM/yyyy hh24:mi:ss'),"
                sql &= " ?) "
                dbCommand.Parameters.AddWithValue("MOBILENO", If(_SendDetails.MobileNo, ""))
                dbCommand.Parameters.AddWithValue("MESSAGE", If(_SendDetails.Message, ""))
                dbCommand.Parameters.AddWithValue("SMSFLAG", If(_SendDetails.SmsFlag, ""))
                dbCommand.Parameters.AddWithValue("CREDATE", Format(_SendDetails.CreatedDate, "dd-MM-yyyy"))
                dbCommand.Parameters.AddWithValue("REMARKS", If(_SendDetails.Remarks, ""))
                dbCommand.Parameters.AddWithValue("SENTDATE", Format(_SendDetails.SendDate, "dd-MM-yyyy"))
                ' CStr turns a missing HoCode session entry into Nothing, which If replaces with
                ' an empty string. So unlike the lookups, this insert does not throw when the
                ' hospital code is missing.
                dbCommand.Parameters.AddWithValue("MH_CODE", If(CStr(HttpContext.Current.Session("HoCode")), ""))

                dbCommand.CommandText = sql
                dbCommand.ExecuteNonQuery()
            End If

            ' Committing also releases the EMAILS table lock taken in the mail branch.
            oledbTran.Commit()
            dbConnection.Close()
            Return True

        Catch ex As Exception
            appSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' The insert is not committed on this path, and False tells the caller that the
            ' message was not queued.
            Return False
        Finally
            dbCommand.Dispose()
            dbConnection.Dispose()
        End Try
    End Function

End Class
