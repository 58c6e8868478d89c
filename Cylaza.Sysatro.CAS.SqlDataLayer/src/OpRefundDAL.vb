' Reads and updates records for refunds of outpatient advances through OLE DB. Each public method
' builds its own connection from the AppSettings connection string and runs one or a few
' positional-parameter queries or database functions. It then disposes the command and connection
' in Finally, so no connection is shared between calls. On any exception the method logs the
' method name, message and request raw URL through AppSettings.SaveTextToFile and returns Nothing
' instead of throwing, so callers must test for Nothing. Several methods read HoCode from the
' ASP.NET session or the current request, so they need a live HttpContext.
Imports System.Web
Imports System.data.OleDb
Public Class OpRefundDAL

    ''' <summary>
    ''' Returns opd_wdate from VW_OPPARAM for the hospital code held in the session, as text. No
    ''' matching row makes ExecuteScalar return Nothing, which the concatenation with "" turns into
    ''' an empty string.
    ''' </summary>
    Public Function GetRefDate() As String
        Dim config As AppSettings = New AppSettings()
        Dim cmd As System.Data.OleDb.OleDbCommand = New System.Data.OleDb.OleDbCommand()
        Dim con As System.Data.OleDb.OleDbConnection = New System.Data.OleDb.OleDbConnection()
        Dim sql As String = ""
        Dim RefNo As String = ""
        RefNo = ""
        Try
            con.ConnectionString = config.GetConnectionString()
            con.Open()
            cmd.Connection = con
            ' OLE DB binds "?" placeholders by position, not by the name given to AddWithValue, so
            ' parameters must be added in placeholder order; this holds for every query in this
            ' class.
            sql = " select  opd_wdate  from VW_OPPARAM where MH_CODE=?"
            cmd.CommandText = sql
            ' Appending "" turns a missing session entry into an empty string, so the query runs
            ' and simply finds no row.
            cmd.Parameters.AddWithValue("HoCode", HttpContext.Current.Session("HoCode") & "")
            RefNo = cmd.ExecuteScalar() & ""
            Return RefNo

        Catch ex As Exception
            config.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            con.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Asks the database function gen_advanceopref_no for the reference number of the given
    ''' hospital code and returns its result as text. An empty string means the function returned no
    ''' value, and Nothing means the call failed.
    ''' </summary>
    Public Function GetRefNo(ByVal HoCode As String) As String
        Dim config As AppSettings = New AppSettings()
        Dim cmd As System.Data.OleDb.OleDbCommand = New System.Data.OleDb.OleDbCommand()
        Dim con As System.Data.OleDb.OleDbConnection = New System.Data.OleDb.OleDbConnection()
        Dim sql As String = ""
        Dim RefNo As String = ""
        RefNo = ""
        Try
            con.ConnectionString = config.GetConnectionString()
            con.Open()
            cmd.Connection = con
            sql = "Select gen_advanceopref_no(?) from dual"
            cmd.CommandText = sql
            cmd.Parameters.AddWithValue("HoCode", HoCode & "")
            RefNo = cmd.ExecuteScalar() & ""
            Return RefNo

        Catch ex As Exception
            config.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            con.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Reads HON_FMONTH from the hospital table, with nvl supplying 4 when the column is null. The
    ''' query has no WHERE clause, so ExecuteScalar yields the first column of whichever row comes
    ''' back first.
    ''' </summary>
    Public Function GetHON_FMONTH() As Integer

        Dim config As AppSettings = New AppSettings()
        Dim cmd As System.Data.OleDb.OleDbCommand = New System.Data.OleDb.OleDbCommand()
        Dim con As System.Data.OleDb.OleDbConnection = New System.Data.OleDb.OleDbConnection()
        Dim sql As String = ""
        Dim Fmonth As Integer = 0
        Try
            con.ConnectionString = config.GetConnectionString()
            con.Open()
            cmd.Connection = con
            sql = " select nvl(HON_FMONTH,4) HON_FMONTH from hospital "
            cmd.CommandText = sql
            ' ExecuteScalar returns an Object that is implicitly converted to Integer. Because
            ' this function returns Integer, the Return Nothing in the Catch reaches the caller as
            ' 0, not Nothing.
            Fmonth = cmd.ExecuteScalar()
            Return Fmonth

        Catch ex As Exception
            config.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            con.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Passes an advance number, two date-time strings and a hospital code to the database function
    ''' find_opadvno and returns its result as text. Both dates must match the Oracle mask
    ''' 'dd/mm/yyyy hh:mi:ss'. In that mask hh is the 12-hour field, so an hour outside 1–12 makes
    ''' to_date fail and the method returns Nothing.
    ''' </summary>
    Public Function GetArnslno(ByVal advno As String, ByVal fromDate As String, ByVal toDate As String, ByVal hocode As String) As String
        Dim config As AppSettings = New AppSettings()
        Dim cmd As System.Data.OleDb.OleDbCommand = New System.Data.OleDb.OleDbCommand()
        Dim con As System.Data.OleDb.OleDbConnection = New System.Data.OleDb.OleDbConnection()
        Dim sql As String = ""
        Dim arslno As String = ""
        arslno = ""
        Try
            con.ConnectionString = config.GetConnectionString()
            con.Open()
            cmd.Connection = con
            sql = "Select find_opadvno(?,to_date(?,'dd/mm/yyyy hh:mi:ss'),to_date(?,'dd/mm/yyyy hh:mi:ss'),?) from dual"
            cmd.CommandText = sql
            cmd.Parameters.AddWithValue("advno", advno & "")
            cmd.Parameters.AddWithValue("fromDate", fromDate & "")
            cmd.Parameters.AddWithValue("toDate", toDate & "")
            cmd.Parameters.AddWithValue("hocode", hocode & "")
            arslno = cmd.ExecuteScalar() & ""
            Return arslno

        Catch ex As Exception
            config.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            con.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Loads patient, advance and hospital details for one non-cancelled advance at a hospital
    ''' where the column named by check is 'Y'. With arSlno given it picks that advance serial;
    ''' otherwise it picks advances dated on dtArdDate. It returns a DataTable, which may be empty,
    ''' or Nothing on any failure, including a rejected column name.
    ''' </summary>
    Public Function GetPatientInfo(ByVal advno As String, ByVal hocode As String, ByVal arSlno As String, ByVal dtArdDate As Date, ByVal check As String) As DataTable
        Dim config As AppSettings = New AppSettings()
        Dim cmd As System.Data.OleDb.OleDbCommand = New System.Data.OleDb.OleDbCommand()
        Dim con As System.Data.OleDb.OleDbConnection = New System.Data.OleDb.OleDbConnection()
        Dim sql As String = ""
        Dim dtInfo As New DataTable
        Try
            con.ConnectionString = config.GetConnectionString()
            con.Open()
            cmd.Connection = con
            ' The check value is placed into the SQL text as a column name, so it must look like
            ' an identifier: a letter or underscore, then letters, digits or _ . $ #.
            ' "OPADVANCE.ARC_X" passes, while "1X" or "A B" raises ArgumentException, which the
            ' Catch below logs before returning Nothing.
            If Not System.Text.RegularExpressions.Regex.IsMatch(check, "^[A-Za-z_][A-Za-z0-9_.$#]*$") Then
                Throw New ArgumentException("Invalid column name.", "check")
            End If
            ' The balance is the advance amount minus what has been settled and refunded, with
            ' nulls counted as 0. For example, 1000 − (300 + 200) gives 500.
            sql = " select OPADVANCE.PT_NO,OPADVANCE.AR_SLNO ,OPADVANCE.ARD_DATE  , ARN_AMOUNT , ( ARN_AMOUNT - ( nvl ( ARD_SETTLED , 0 ) + nvl ( ARN_REFUND , 0 ) ) ) balance " &
                   ",NVL(OPADVANCE.ARN_CASH,0)ARN_CASH,NVL(OPADVANCE.ARN_CHEQUE,0)ARN_CHEQUE,NVL(OPADVANCE.ARN_CARD,0)ARN_CARD" &
                   ",  arc_description , REPLACE(SAC_ALIAS||'. '|| patient.PTC_PTNAME,'..','.') PTC_NAME,PATIENT.PTC_PATIENTIMAGENAME PtPhoto" &
                   ",HOSPITAL.HOC_WEB_IMAGEPATH path," &
                   "  "
            sql = sql & " patient.ptn_yearage , patient.ptn_monthage , patient.ptn_dayage,patient.ptc_sex, " &
                        "Decode (PATIENT.PTC_SEX,'M','Male','F','Female','T','Transgender','O','Other','Other')ptc_gender" &
                        ",PATIENT.ptc_loadd1,PATIENT.ptc_loadd2,PATIENT.PTC_LOADD3 ,PATIENT.PTC_LOADD4  ,PATIENT.ptc_mobile "

            sql = sql & "from opadvance,patient, salutation,hospital "
            ' The (+) outer join keeps an advance row even when no hospital row matches its
            ' MH_CODE. In that case the image path column is null.
            sql = sql & "where OPADVANCE.PT_NO =PATIENT.PT_NO  and   salutation.sa_code = patient.sa_code and hospital.HO_CODE(+) = OPADVANCE.MH_CODE and "
            ' nvl treats a null ARC_CANCEL as 'N', so only rows explicitly flagged as cancelled
            ' are dropped.
            sql = sql & " nvl(opadvance.ARC_CANCEL,'N') = 'N'  and OPADVANCE.AR_NO  =?  and OPADVANCE.MH_CODE =? and " & check & " = 'Y' "
            ' These two values bind to the AR_NO and MH_CODE placeholders already in the text. The
            ' optional serial placeholder is appended after them below, so positions stay aligned.
            cmd.Parameters.AddWithValue("advno", advno & "")
            cmd.Parameters.AddWithValue("hocode", hocode & "")
            If arSlno <> "" Then
                sql = sql + " And Opadvance.Ar_Slno = ?"
                cmd.Parameters.AddWithValue("arSlno", arSlno & "")
            Else
                ' The date is written into the SQL as a literal in invariant dd/MM/yyyy form, so
                ' the server culture cannot change the day order. Trunc strips the time from
                ' Ard_Date, so an advance at any time on that day matches.
                sql = sql + " And Trunc(Ard_Date) = To_Date('" & dtArdDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy')"
            End If
            cmd.CommandText = sql
            ' Load reads every row before the Using block closes the reader, which must happen
            ' before the Finally disposes the connection.
            Using dr As OleDbDataReader = cmd.ExecuteReader()
                dtInfo.Load(dr)
            End Using
            Return dtInfo

        Catch ex As Exception
            config.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            con.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Calls the database function Gen_advoprefund_SlNo with the year as text and the hospital
    ''' code, and returns the generated serial as text. It returns an empty string when the function
    ''' gives no value and Nothing on error.
    ''' </summary>
    Public Function GetRefSlNo(ByVal Lyear As Integer, ByVal HoCode As String) As String
        Dim config As AppSettings = New AppSettings()
        Dim cmd As System.Data.OleDb.OleDbCommand = New System.Data.OleDb.OleDbCommand()
        Dim con As System.Data.OleDb.OleDbConnection = New System.Data.OleDb.OleDbConnection()
        Dim sql As String = ""
        Dim refslno As String = ""
        refslno = ""
        Try
            con.ConnectionString = config.GetConnectionString()
            con.Open()
            cmd.Connection = con
            sql = "Select Gen_advoprefund_SlNo(?,?) from dual"
            cmd.CommandText = sql
            cmd.Parameters.AddWithValue("Lyear", CStr(Lyear))
            cmd.Parameters.AddWithValue("HoCode", HoCode & "")
            refslno = cmd.ExecuteScalar() & ""
            Return refslno

        Catch ex As Exception
            config.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            con.Dispose()
        End Try

    End Function
    ''' <summary>
    ''' Lists refunds with patient, advance and user details, newest first. _filter is inserted as
    ''' raw SQL directly after a trailing "and". It must therefore be a complete, non-empty
    ''' condition; otherwise the text reads "and ORDER BY", the query fails, and the method returns
    ''' Nothing.
    ''' </summary>
    Public Function RefundSearch(ByVal _filter As String) As DataTable

        Dim config As AppSettings = New AppSettings()
        Dim cmd As System.Data.OleDb.OleDbCommand = New System.Data.OleDb.OleDbCommand()
        Dim con As System.Data.OleDb.OleDbConnection = New System.Data.OleDb.OleDbConnection()
        Dim sql As String = ""
        Dim dt As New DataTable
        Try
            con.ConnectionString = config.GetConnectionString()
            con.Open()
            cmd.Connection = con
            ' RFD_DATE comes back as 12-hour text with AM/PM, not as a date. Callers get a string
            ' column and cannot sort it chronologically as text.
            sql = "  SELECT REFUNDOPADVANCE.RFC_SLNO, REFUNDOPADVANCE.rf_no,   to_char(REFUNDOPADVANCE.RFD_DATE,'dd/MM/yyyy hh:mi:ss AM')RFD_DATE, REFUNDOPADVANCE.RFN_AMT,REFUNDOPADVANCE.rfc_cancel,  "
            ' Unlike GetPatientInfo, this Decode has no default, so sex codes other than M, F, O
            ' and T yield a null Gender.
            sql = sql & "initcap(SALUTATION.SAC_ALIAS) SAC_ALIAS, initcap(Patient.PTC_PTNAME) PTC_PTNAME,  Patient.PT_NO ,OPADVANCE.AR_NO,OPADVANCE.ARN_AMOUNT,users.usc_Name , DECODE(Patient.ptc_sex, 'M', 'Male', 'F', 'Female', 'O', 'Other', 'T', 'Transgender') Gender  FROM REFUNDOPADVANCE,OPADVANCE,Patient,SALUTATION,users   "
            sql = sql & "  WHERE REFUNDOPADVANCE.AR_SLNO= OPADVANCE.AR_SLNO and     OPADVANCE.PT_NO=Patient.PT_NO and     SALUTATION.SA_CODE = Patient.SA_CODE AND "
            ' The (+) outer join keeps refunds whose user code has no match in users, leaving
            ' usc_Name null.
            sql = sql & "       REFUNDOPADVANCE.us_code=users.us_code(+) and     "
            sql = sql & _filter
            ' Rows with the same refund date-time are ordered by rf_no, highest first.
            sql = sql & "       ORDER BY REFUNDOPADVANCE.RFD_DATE DESC, REFUNDOPADVANCE.rf_no DESC  "
            cmd.CommandText = sql
            Using dReader As System.Data.OleDb.OleDbDataReader = cmd.ExecuteReader()
                dt.Load(dReader)
            End Using
            Return dt

        Catch ex As Exception
            config.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            con.Dispose()

        End Try

    End Function

    ''' <summary>
    ''' Loads the full record of one refund by its serial RFC_SLNO and, if the record is found and
    ''' not yet printed, sets RFC_PRINTED to 'Y'. The read and the update run in one transaction and
    ''' commit together. The returned table still holds the flag as it was read: the first call
    ''' shows 'N', and later calls show 'Y'.
    ''' </summary>
    Public Function RefundDetails(ByVal Rfslno As String) As DataTable
        Dim config As AppSettings = New AppSettings()
        Dim cmd As System.Data.OleDb.OleDbCommand = New System.Data.OleDb.OleDbCommand()
        Dim con As System.Data.OleDb.OleDbConnection = New System.Data.OleDb.OleDbConnection()
        Dim dt As New DataTable
        Dim sql As String = ""
        Dim tr As OleDb.OleDbTransaction
        Try
            con.ConnectionString = config.GetConnectionString()
            con.Open()
            cmd.Connection = con
            ' The transaction must be attached to the command before any execution, because OLE DB
            ' rejects commands on a connection with a pending transaction unless they are
            ' enlisted.
            tr = con.BeginTransaction
            cmd.Transaction = tr
            sql = " select opadvance.ARD_DATE,opadvance.AR_NO,REFUNDOPADVANCE.RFN_AMT,REFUNDOPADVANCE.RFC_CACR,RFC_CHEQUNO,RFC_CHEQDATE,RFC_BANK, "

            sql = sql & " REFUNDOPADVANCE.CN_CODE,REFUNDOPADVANCE.RF_NO,REFUNDOPADVANCE.RFD_DATE,REFUNDOPADVANCE.RFC_SLNO,REFUNDOPADVANCE.AR_SLNO,  "

            sql = sql & " RFC_FINYEAR, RFC_CANCEL,REFUNDOPADVANCE.US_CODE,opadvance.AR_SLNO,opadvance.PT_NO,opadvance.ARN_AMOUNT,opadvance.ARC_TYPE, "

            sql = sql & " patient.PTC_PTNAME,( opadvance.ARN_AMOUNT - ( nvl ( opadvance.ARD_SETTLED , 0 ) + nvl ( opadvance.ARN_REFUND , 0 ) ) ) balance, "

            sql = sql & " ARC_DESCRIPTION,REFUNDOPADVANCE.bl_code,REFUNDOPADVANCE.mh_code, REPLACE(SAC_ALIAS||'. '|| patient.PTC_PTNAME,'..','.') PTC_NAME, "

            ' The age text uses years if nonzero, else months, else days, each with a unit and
            ' "/", followed by 'M' for male and 'F' for every other sex code. For example, 0 years
            ' and 5 months for a female gives "5M/F". All-zero ages give a single space before the
            ' letter.
            sql = sql & " (decode(nvl(ptN_YEARAGE,0),0,decode(nvl(ptN_MONTHAGE,0),0, decode(nvl(ptN_DAYAGE,0),0,' ',to_char(ptN_DAYAGE)||'D/') , "

            sql = sql & " to_char(ptN_MONTHAGE) ||'M/') ,to_char(ptN_YEARAGE) ||'Y/')|| decode(ptc_sex,'M','M','F') )Age, PATIENT.PTC_PATIENTIMAGENAME, "

            sql = sql & " PATIENT.PTC_PATIENTIMAGEPATH  path ,PATIENT.PTC_LOADD1 ,PATIENT.PTC_LOADD2, PATIENT.PTC_LOADD3 ,PATIENT.PTC_LOADD4,PATIENT.PTC_MOBILE, "

            sql = sql & " users.USC_ALIAS,patient.ptn_yearage , patient.ptn_monthage , patient.ptn_dayage,patient.ptc_sex,  "

            sql = sql & " Decode (PATIENT.PTC_SEX,'M','Male','F','Female','T','Transgender','O','Other','Other')ptc_gender, "

            sql = sql & " nvl(REFUNDOPADVANCE.RFC_PRINTED,'N')RFC_PRINTED,refundopadvance.Bkc_Code,Refundopadvance.Rfc_Description, "
            sql = sql & " (Nvl(Opadvance.Arn_Amount,0) - (Nvl(Opadvance.Ard_Settled,0) + Nvl(Opadvance.Arn_Refund,0))) Balance,Refundopadvance.Sw_Code,Opadvance.Ip_No "

            sql = sql & " from REFUNDOPADVANCE,opadvance,patient,SALUTATION,users  "
            ' users is inner-joined here, so a refund whose US_CODE has no users row returns no
            ' record at all. Salutation, by contrast, is outer-joined.
            sql = sql & " where REFUNDOPADVANCE.AR_SLNO=opadvance.AR_SLNO and   refundopadvance.us_code = users.us_code and  "
            sql = sql & " patient.pt_no=opadvance.pt_no and  ( PATIENT.SA_CODE = SALUTATION.SA_CODE(+) ) and RFC_SLNO=?  "
            cmd.CommandText = sql
            cmd.Parameters.AddWithValue("Rfslno", Rfslno & "")
            Using dr As OleDbDataReader = cmd.ExecuteReader()
                dt.Load(dr)
            End Using
            ' The flag is read from the first row only; RFC_SLNO is expected to identify a single
            ' refund.
            If Not IsNothing(dt) AndAlso dt.Rows.Count > 0 Then
                Dim RFC_PRINTED As String = dt.Rows(0)("RFC_PRINTED").ToString().Trim()
                If RFC_PRINTED = "N" Then
                    sql = " UPDATE REFUNDOPADVANCE SET RFC_PRINTED='Y' WHERE RFC_SLNO=?  "
                    cmd.CommandText = sql
                    ' The same command object is reused, so the old parameter must be cleared;
                    ' otherwise a second ? value would be bound and the placeholder count would
                    ' not match.
                    cmd.Parameters.Clear()
                    cmd.Parameters.AddWithValue("Rfslno", Rfslno & "")
                    cmd.ExecuteNonQuery()
                End If
            End If
            ' Commit makes the printed flag permanent; without it, disposing the connection would
            ' discard the update.
            tr.Commit()
            con.Close()
            ' Assigning to the function name sets the return value, which is returned after the
            ' Finally block disposes the command and connection.
            RefundDetails = dt
        Catch ex As Exception
            ' tr is still Nothing if the failure happened before BeginTransaction, for example
            ' while opening the connection, so Rollback is attempted only once a transaction
            ' exists.
            If tr IsNot Nothing Then
                If tr IsNot Nothing Then tr.Rollback()
            End If
            config.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            con.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns, as text, how many close records cover a refund serial. First it tries the user-wise
    ''' cash close for the refund's user. If that count is 0, or the refund is not found, it falls
    ''' back to counter day-close ranges for the given counter. "0" means neither range covers the
    ''' refund, and Nothing means the check failed.
    ''' </summary>
    Public Function GetOPdaycloseRefAdvance(ByVal rfcslno As String, ByVal counter As String) As String
        Dim config As AppSettings = New AppSettings()
        Dim cmd As System.Data.OleDb.OleDbCommand = New System.Data.OleDb.OleDbCommand()
        Dim con As System.Data.OleDb.OleDbConnection = New System.Data.OleDb.OleDbConnection()
        Dim sql As String = ""
        Dim Count As String = "0"
        Dim dt As New DataTable
        Dim Ocls As New ClassDbFunctions
        Try
            con.ConnectionString = config.GetConnectionString()
            con.Open()
            cmd.Connection = con
            ' The refund's user code and date define the cash-close period to search.
            sql = "Select Us_Code,Rfd_Date From Refundopadvance Where Rfc_Slno = ?"
            cmd.CommandText = sql
            cmd.Parameters.AddWithValue("rfcslno", rfcslno & "")
            Using dr As OleDbDataReader = cmd.ExecuteReader()
                dt.Load(dr)
            End Using
            If dt.Rows.Count > 0 Then
                sql = "Select Count(*) "
                sql = sql & "From Cashclosemast,Cashclosedetl "
                sql = sql & "Where Cashclosemast.Cmc_Slno    = Cashclosedetl.Cmc_Slno "
                sql = sql & "And Cashclosemast.Us_Code       = ? "
                ' The cash close must be dated on or after the refund day. The refund serial must
                ' lie between the from and to serials of a detail row of type 'OpadvRefub'.
                sql = sql & "And Cashclosemast.Cmd_Date     >=  To_Date( ?,'dd/mm/yyyy hh12:mi:ss AM')"
                sql = sql & "And Cashclosedetl.Cdc_Transtype = 'OpadvRefub' "
                sql = sql & "And ? Between Cashclosedetl.Cdc_From_Sl And Cashclosedetl.Cdc_To_Sl"
                cmd.CommandText = sql
                cmd.Parameters.Clear()
                cmd.Parameters.AddWithValue("Us_Code", dt.Rows(0)("Us_Code").ToString())
                ' The refund date is formatted as dd/MM/yyyy by GetDateString, so only the day
                ' part reaches the comparison.
                cmd.Parameters.AddWithValue("Rfd_Date", Ocls.GetDateString(CDate(dt.Rows(0)("Rfd_Date")), "dd/MM/yyyy") & "")
                cmd.Parameters.AddWithValue("rfcslno", rfcslno & "")
                ' COUNT(*) comes back as a number and is stored in the String variable through
                ' implicit conversion. The value then goes through CInt below.
                Count = cmd.ExecuteScalar()
            End If
            ' Any positive cash-close count skips the day-close check and is returned as it is.
            If CInt(Count) = 0 Then
                sql = "Select Count(*) From Opdayclose Where ? Between " & _
                  "Opdayclose.Dac_From_Advref And " & _
                  "Opdayclose.Dac_To_Advref And " & _
                  "Opdayclose.Cn_Code =? "
                cmd.CommandText = sql
                cmd.Parameters.Clear()
                ' Parameters are cleared and re-added because the serial appears in a new
                ' placeholder position, followed by the counter code.
                cmd.Parameters.AddWithValue("rfcslno", rfcslno & "")
                cmd.Parameters.AddWithValue("counter", counter & "")
                Count = cmd.ExecuteScalar()
            End If
            Return Count
        Catch ex As Exception
            config.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            con.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Makes the same coverage count as GetOPdaycloseRefAdvance, but picks one check up front
    ''' instead of falling back. The hospital's Mhc_Userwisecashclose flag, where null counts as
    ''' 'N', for the session HoCode decides the branch. With 'Y', only the user-wise cash close is
    ''' searched; otherwise only the counter day-close ranges are searched.
    ''' </summary>
    Public Function GetBLPHdayclose(ByVal rfcslno As String, ByVal counter As String) As String
        Dim config As AppSettings = New AppSettings()
        Dim cmd As System.Data.OleDb.OleDbCommand = New System.Data.OleDb.OleDbCommand()
        Dim con As System.Data.OleDb.OleDbConnection = New System.Data.OleDb.OleDbConnection()
        Dim sql As String = ""
        Dim Count As String = "0"
        Dim dt As New DataTable
        Dim Ocls As New ClassDbFunctions
        Try
            con.ConnectionString = config.GetConnectionString()
            con.Open()
            cmd.Connection = con
            sql = "Select Nvl(Mhc_Userwisecashclose,'N') Hoc_Userwisecashclose From Multihospital Where Mh_Code = ? "
            cmd.CommandText = sql
            cmd.Parameters.AddWithValue("HoCode", HttpContext.Current.Session("HoCode") & "")
            ' If no Multihospital row matches, ExecuteScalar returns Nothing, which is not "Y", so
            ' the counter day-close branch runs.
            Dim HocUserwise As String = cmd.ExecuteScalar()
            If HocUserwise = "Y" Then
                ' Trunc removes the time from Rfd_Date before it is formatted for the cash-close
                ' date comparison.
                sql = "Select Us_Code,Trunc(Rfd_Date) Rfd_Date From Refundopadvance Where Rfc_Slno = ?"
                cmd.CommandText = sql
                cmd.Parameters.Clear()
                cmd.Parameters.AddWithValue("rfcslno", rfcslno & "")
                Using dr As OleDbDataReader = cmd.ExecuteReader()
                    dt.Load(dr)
                End Using
                ' A refund serial with no Refundopadvance row leaves Count at "0" in the user-wise
                ' branch, and no day-close check follows.
                If dt.Rows.Count > 0 Then
                    sql = "Select Count(*) "
                    sql = sql & "From Cashclosemast, "
                    sql = sql & "  Cashclosedetl "
                    sql = sql & "Where Cashclosemast.Cmc_Slno    = Cashclosedetl.Cmc_Slno "
                    sql = sql & "And Cashclosemast.Us_Code       = ? "
                    sql = sql & "And Cashclosemast.Cmd_Date     >=  To_Date( ?,'dd/mm/yyyy hh12:mi:ss AM')"
                    sql = sql & "And Cashclosedetl.Cdc_Transtype = 'OpadvRefub' "
                    sql = sql & "And ? Between Cashclosedetl.Cdc_From_Sl And Cashclosedetl.Cdc_To_Sl"
                    ' Parameters are bound here before CommandText is set. The order does not
                    ' matter as long as both are in place before ExecuteScalar.
                    cmd.Parameters.Clear()
                    cmd.Parameters.AddWithValue("Us_Code", dt.Rows(0)("Us_Code").ToString())
                    cmd.Parameters.AddWithValue("Rfd_Date", Ocls.GetDateString(CDate(dt.Rows(0)("Rfd_Date")), "dd/MM/yyyy") & "")
                    cmd.Parameters.AddWithValue("rfcslno", rfcslno & "")
                    cmd.CommandText = sql
                    Count = cmd.ExecuteScalar()
                End If
            Else
                ' In the counter branch, the count covers day-close rows for the given counter
                ' whose advance-refund range includes the serial.
                sql = "Select Count(*) From Opdayclose Where ? Between " & _
                 "Opdayclose.Dac_From_Advref And " & _
                 "Opdayclose.Dac_To_Advref And " & _
                 "Opdayclose.Cn_Code =? "
                cmd.CommandText = sql
                cmd.Parameters.Clear()
                cmd.Parameters.AddWithValue("rfcslno", rfcslno & "")
                cmd.Parameters.AddWithValue("counter", counter & "")
                Count = cmd.ExecuteScalar()
            End If
            Return Count
        Catch ex As Exception
            config.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            con.Dispose()
        End Try
    End Function


End Class
