' Reads and writes MLC entries and looks up the registration data around them: discharge history,
' scheme rates, online-appointment fees, token times, MLC types and doctors. Each public function
' opens its own OleDb connection from AppSettings.GetConnectionString and runs Oracle-dialect SQL
' (Nvl, (+) outer joins, dual, to_date) with positional "?" parameters. It then disposes the
' command and connection in Finally. The hospital code and user code come from the web Session,
' and error logging reads the current request's URL, so these methods expect to run inside a web
' request. On failure, some methods return Nothing or a default value and others log and rethrow a
' wrapped exception. SaveMlcEntry is the only writer and runs inside a transaction.
Imports Cylaza.Sysatro.CAS.Core
Imports System.Data.OleDb
Imports System.Globalization

Partial Public Class RegistrationDAL


    ''' <summary>
    ''' Returns one row per discharged admission of the patient, with the most recent discharge
    ''' first. Doctor and DISBILLMAST are inner-joined, so an admission with no matching bill or
    ''' doctor row is left out. On any error it logs and returns Nothing, so callers must handle
    ''' Nothing as well as an empty table.
    ''' </summary>
    Public Function GetDischargeDetails(ptNo As String) As DataTable

        Dim AppSettings As New AppSettings
        Dim ocon As New OleDbConnection
        Dim oCmd As New OleDbCommand
        Dim strQuery As String = ""
        Dim _DT As New DataTable
        Try

            ocon.ConnectionString = AppSettings.GetConnectionString
            ocon.Open()
            oCmd.Connection = ocon

            strQuery += "Select IPADMISS.Ip_No,IPADMISS.Ipd_Date,IPADMISS.Ipd_Disc,Initcap(Doc_Name) Doc_Name ,  "
            strQuery += " Schememast.scc_desc,Schememast.sc_code,DISBILLMAST.Cu_Code,CUSTOMER.CUC_NAME, "
            ' The bill's cash/credit flag takes precedence and the admission's PTC_TYPE is the
            ' fallback. For example, DMC_CACR null and PTC_TYPE 'R' gives 'Credit'. 'U' is tested
            ' only on the bill's own flag, and any other value, including null on both, gives 'OP
            ' Credit'.
            strQuery += " case    when Nvl(DISBILLMAST.DMC_CACR,IPADMISS.PTC_TYPE)  ='C'  then 'Cash'  "
            strQuery += " when Nvl(DISBILLMAST.DMC_CACR,IPADMISS.PTC_TYPE)  ='R'  then 'Credit'        "
            strQuery += " when Nvl(DISBILLMAST.DMC_CACR,IPADMISS.PTC_TYPE)  ='M'  then 'Complementary'    "
            strQuery += " when DISBILLMAST.DMC_CACR  ='U'  then 'UnSettled'         else 'OP Credit'    end as DMC_CACR  "
            strQuery += " From Ipadmiss,Doctor ,schememast,disbillmast,Customer"
            strQuery += " Where Ipadmiss.Do_Code = Doctor.Do_Code And Ipadmiss.Pt_No = ? "
            ' The Oracle (+) marker makes schememast and Customer optional joins, so their columns
            ' come back null when the admission has no scheme or the bill has no customer.
            strQuery += " AND IPADMISS.SC_CODE=schememast.sc_code(+)  "
            strQuery += " and Customer.Cu_Code(+) = DISBILLMAST.Cu_Code "
            strQuery += " AND IPADMISS.Pt_No = DISBILLMAST.Pt_No "
            ' Matching DMC_SLNO ties each admission to the one bill serial recorded on it, so an
            ' admission with several bills still yields a single row.
            strQuery += " AND IPADMISS.Ip_No = DISBILLMAST.Ip_No And IPADMISS.DMC_SLNO = disbillmast.DMC_SLNO "
            strQuery += " And Ipd_Disc Is Not Null Order By Ipd_Disc Desc"
            oCmd.CommandText = strQuery
            ' OleDb binds "?" placeholders by position, not by name, so parameters must be added
            ' in the order they appear in the text. Prefixing with "" turns Nothing into an empty
            ' string.
            oCmd.Parameters.AddWithValue("?", "" & ptNo)

            Using odr = oCmd.ExecuteReader
                _DT.Load(odr)
            End Using


            Return _DT

        Catch ex As Exception
            AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oCmd.Dispose()
            ocon.Dispose()
        End Try


    End Function

    ''' <summary>
    ''' Returns the OP rate, discount percent and two code columns from Schemeop for one scheme,
    ''' department code and hospital code. Only rows whose Sc_Status is 'Y' are returned, and a null
    ''' status counts as 'N'. Nvl defaults the rate to 0 and the discount to the text '0'. Errors
    ''' are logged and rethrown as "Failed", unlike GetDischargeDetails, which returns Nothing.
    ''' </summary>
    Public Function GetRegOrRenewalFromScheme(scCode As String, pdCode As String, mhCode As String) As DataTable

        Dim AppSettings As New AppSettings
        Dim ocon As New OleDbConnection
        Dim oCmd As New OleDbCommand


        Dim MLCList As New List(Of UserGroupDto)
        Dim _DT As New DataTable
        Dim StrSQL As String = ""
        Try
            ' The inner Try logs and wraps the error, while the outer Finally disposes the command
            ' and connection whether the method returns or throws.
            Try
                ocon.ConnectionString = AppSettings.GetConnectionString
                ocon.Open()
                oCmd.Connection = ocon

                StrSQL = " Select Nvl(Scn_Oprate,0) Oprate,Nvl(Scn_Discountper,'0') Discountper,Scc_Dacode,Scc_Dccode "
                StrSQL += " From Schemeop "
                StrSQL += " Where Sc_Code = ? And Pd_Code = ?"
                StrSQL += " And Scc_Mhcode = ? And Nvl(Sc_Status,'N') = 'Y' "

                oCmd.CommandText = StrSQL
                oCmd.Parameters.AddWithValue("?", "" & scCode)
                oCmd.Parameters.AddWithValue("?", "" & pdCode)
                oCmd.Parameters.AddWithValue("?", "" & mhCode)
                Using orDr As OleDbDataReader = oCmd.ExecuteReader
                    _DT.Load(orDr)
                End Using
                ocon.Close()

                Return _DT

            Catch ex As Exception
                AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
                Throw New Exception("Failed ", ex)

            End Try
        Finally
            oCmd.Dispose()
            ocon.Dispose()
        End Try


    End Function

    ''' <summary>
    ''' Returns the gross amount of an uncancelled receipt line of the given RPC_CODE tied to an
    ''' online booking for this hospital code and booking serial. It tries two ways of linking
    ''' receipt to booking and returns 0.0 when neither finds a non-zero amount or when an error
    ''' occurs.
    ''' </summary>
    Public Function CheckFeeFromOnineAppointment(ByVal mhcode As String, ByVal bk_slno As String, ByVal Type As String) As Double

        Dim AppSettings As New AppSettings
        Dim ocon As New OleDbConnection
        Dim oCmd As New OleDbCommand
        Dim feeamt As Double = 0.0
        Dim StrSQL As String = ""
        Try
            Try
                ocon.ConnectionString = AppSettings.GetConnectionString
                ocon.Open()
                oCmd.Connection = ocon
                StrSQL = " select receiptdetl.RPN_GROAMT from receiptmast,receiptdetl,advbookblck where "
                ' First link: the receipt's RPC_PGTRANSID must equal the booking's non-null
                ' opc_key.
                StrSQL = StrSQL & " receiptmast.rpc_slno=receiptdetl.rpc_slno and receiptmast.RPC_PGTRANSID=advbookblck.opc_key and advbookblck.opc_key is not null "
                StrSQL = StrSQL & " and nvl(receiptmast.RPC_CANCEL,'N')='N' and receiptdetl.RPC_CODE=?"
                ' bk_slno goes through Val and is embedded as a number, not bound as a parameter.
                ' Val reads leading digits, so "12A" becomes 12 and "abc" becomes 0.
                StrSQL = StrSQL & " and advbookblck.lh_code=? and advbookblck.bk_slno=" & Val(bk_slno) & " "
                oCmd.CommandText = StrSQL
                oCmd.Parameters.AddWithValue("?", "" & Type)
                oCmd.Parameters.AddWithValue("?", "" & mhcode)
                ' ExecuteScalar gives the first column of the first row. No row (Nothing) or a
                ' null amount (DBNull) concatenates to "", and Val turns that into 0, which
                ' triggers the second lookup.
                feeamt = Val(oCmd.ExecuteScalar & "")
                ' A genuine zero amount also reaches this branch, because 0 cannot be told apart
                ' from "not found".
                If feeamt = 0.0 Then
                    StrSQL = " select receiptdetl.RPN_GROAMT from receiptmast,receiptdetl,advbookblck where "
                    ' Second link: the receipt serial must equal the booking's rpc_slno, and the
                    ' booking's ADC_PGTRANSID must be non-null.
                    StrSQL = StrSQL & " receiptmast.rpc_slno=receiptdetl.rpc_slno and advbookblck.ADC_PGTRANSID is not null  and receiptmast.rpc_slno=advbookblck.rpc_slno "
                    StrSQL = StrSQL & " and nvl(receiptmast.RPC_CANCEL,'N')='N' and receiptdetl.RPC_CODE=?"
                    StrSQL = StrSQL & " and advbookblck.lh_code=? and advbookblck.bk_slno=" & Val(bk_slno) & " "
                    oCmd.CommandText = StrSQL
                    ' Clearing is required because the command is reused. Without it, four
                    ' parameters would be bound to the two placeholders.
                    oCmd.Parameters.Clear()
                    oCmd.Parameters.AddWithValue("?", "" & Type)
                    oCmd.Parameters.AddWithValue("?", "" & mhcode)
                    feeamt = Val(oCmd.ExecuteScalar & "")
                End If
                ocon.Close()
                Return feeamt

            Catch ex As Exception
                AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
                Return feeamt

            End Try
        Finally
            oCmd.Dispose()
            ocon.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Estimates the clock time of a visit's token as the session start plus (token − 1) slots of
    ''' SSN_DURATION minutes, formatted as 'HH:MI AM'. The doctor-specific DOD_CON_STARTDT takes
    ''' precedence over the common session's CSN_STIME.
    ''' </summary>
    Public Function GetApproximateTimeOfToken(ByVal PtNo As String, ByVal VscSlno As String) As String

        Dim AppSettings As New AppSettings
        Dim ocon As New OleDbConnection
        Dim oCmd As New OleDbCommand
        Dim timeslot As String = ""
        Dim StrSQL As String = ""
        Try
            Try
                ocon.ConnectionString = AppSettings.GetConnectionString
                ocon.Open()
                oCmd.Connection = ocon
                ' Oracle date arithmetic is in days, so minutes are divided by 1440. For example,
                ' start 10:00, duration 10 and token 4 give 10:00 + 30/1440 days, which is "10:30
                ' AM". Token 1 gets the start time itself.
                StrSQL = "select (CASE  WHEN SSN_DURATION IS NOT NULL THEN TO_CHAR ((NVL(DOCSESSION.DOD_CON_STARTDT,CSESSION.CSN_STIME) + (SSN_DURATION * (vsn_token-1) / 1440)) , 'HH:MI AM')"
                StrSQL += " ELSE  NULL  END) TIMESLOT  from visitdetl,DOCSESSION,CSESSION where DOCSESSION.do_code = visitdetl.do_code"
                StrSQL += " and CSESSION.cs_code=DOCSESSION.cs_code"
                StrSQL += " and CSESSION.cs_code=visitdetl.cs_code "
                StrSQL += " And DOCSESSION.SSC_MHCODE = ?  "
                StrSQL += " and pt_no=? and vsc_slno=? "
                oCmd.CommandText = StrSQL
                ' The hospital code is taken from the Session key "HOCODE", not from a parameter
                ' of this method.
                oCmd.Parameters.AddWithValue("?", "" & System.Web.HttpContext.Current.Session("HOCODE"))
                oCmd.Parameters.AddWithValue("?", "" & PtNo)
                oCmd.Parameters.AddWithValue("?", "" & VscSlno)
                ' A null TIMESLOT (no duration set) comes back as DBNull and becomes "". When no
                ' row matches, ExecuteScalar returns Nothing, ToString throws, and the Catch
                ' returns the still-empty timeslot.
                timeslot = "" & oCmd.ExecuteScalar.ToString & ""

                ocon.Close()
                Return timeslot

            Catch ex As Exception
                AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
                Return timeslot

            End Try
        Finally
            oCmd.Dispose()
            ocon.Dispose()
        End Try


    End Function

    ''' <summary>
    ''' Returns active MLC types (code and description) ordered by description. A non-blank filter
    ''' narrows them to descriptions containing it, ignoring case. For example, "road" produces
    ''' UPPER(MLC_DESC) like '%ROAD%'. A filter of only spaces counts as no filter. Errors are
    ''' logged and rethrown.
    ''' </summary>
    Public Function GetMlcty(Optional filter As String = "") As DataTable

        Dim AppSettings As New AppSettings
        Dim ocon As New OleDbConnection
        Dim oCmd As New OleDbCommand
        Dim aClass As New ClassDbFunctions
        Dim _DT As New DataTable
        Dim strsql As String = ""
        Try

            ocon.ConnectionString = AppSettings.GetConnectionString
            ocon.Open()
            oCmd.Connection = ocon

            strsql = "SELECT ML_CODE,MLC_DESC FROM MLCTYPE  " &
                    "WHERE MLCTYPE.MLC_STATUS = 'Y' "
            If filter.Trim().Length > 0 Then
                ' The filter is bound as a parameter and concatenated with '%' on the database
                ' side, so any % or _ the user types acts as a LIKE wildcard.
                strsql += " AND Upper(MLCTYPE.MLC_DESC) like '%' || ? || '%'"
                ' The parameter is added only when its placeholder is appended, which keeps the
                ' counts of "?" and parameters equal.
                oCmd.Parameters.AddWithValue("?", filter.ToUpper)
            End If
            strsql += "ORDER BY MLCTYPE.MLC_DESC"

            oCmd.CommandText = strsql
            Using odr = oCmd.ExecuteReader
                _DT.Load(odr)
            End Using
            ocon.Close()

            Return _DT
        Catch ex As Exception
            AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Throw New Exception("Failed ", ex)

        Finally
            oCmd.Dispose()
            ocon.Dispose()
        End Try


    End Function

    ''' <summary>
    ''' Returns active doctors (DocName, DoCode) who are also active in DOCTOR_MULTI for the
    ''' Session's hospital code, sorted by name. On error it logs and returns Nothing.
    ''' </summary>
    Public Function GetDoctors(Optional ByVal sFilterConditions As String = "") As DataTable

        Dim AppSettings As New AppSettings
        Dim ocon As New OleDbConnection
        Dim oCmd As New OleDbCommand
        Dim _DT As New DataTable
        Dim strsql As String = ""
        Try

            ocon.ConnectionString = AppSettings.GetConnectionString
            ocon.Open()
            oCmd.Connection = ocon

            strsql = "  SELECT doctor.doc_name DocName,doctor.do_code DoCode"
            strsql += "    FROM doctor, DOCTOR_MULTI "
            strsql += "   WHERE     doctor.doc_status = 'Y' "
            strsql += "         AND DOCTOR_MULTI.DO_CODE = doctor.do_code "
            strsql += "         AND DOCTOR_MULTI.MH_CODE = ?"
            ' The parameter is added right after its placeholder. Any extra condition appended
            ' below must not contain "?", because only this one value is bound.
            oCmd.Parameters.AddWithValue("?", "" & System.Web.HttpContext.Current.Session("hoCode"))
            strsql += "         AND DOCTOR_MULTI.DOC_STATUS = 'Y' "
            If Not String.IsNullOrEmpty(sFilterConditions) Then
                ' sFilterConditions is inserted as raw SQL after AND, so it must be a complete
                ' condition on columns of doctor or DOCTOR_MULTI.
                strsql += " AND " & sFilterConditions
            End If
            strsql += "ORDER BY DOCTOR.DOC_NAME "

            oCmd.CommandText = strsql
            Using odr = oCmd.ExecuteReader
                _DT.Load(odr)
            End Using

            Return _DT
        Catch ex As Exception
            AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oCmd.Dispose()
            ocon.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Returns, as text, whatever the database function mlcentry_LSTNO yields for the Session's
    ''' hospital code, selected from dual. A null result becomes "". Errors are logged and rethrown.
    ''' </summary>
    Public Function GetMLCNo() As String

        Dim AppSettings As New AppSettings
        Dim ocon As New OleDbConnection
        Dim oCmd As New OleDbCommand
        Dim mlcNumber As String
        Dim MLCList As New List(Of UserGroupDto)
        Dim StrSQL As String = ""
        Dim MLCsampGrid As String = ""

        Try
            ocon.ConnectionString = AppSettings.GetConnectionString
            ocon.Open()
            oCmd.Connection = ocon

            StrSQL = " select mlcentry_LSTNO(?) MLCNo from dual "
            oCmd.CommandText = StrSQL
            oCmd.Parameters.AddWithValue("?", "" & System.Web.HttpContext.Current.Session("HoCode"))
            MLCsampGrid = oCmd.ExecuteScalar & ""

            ocon.Close()
            mlcNumber = MLCsampGrid
            Return mlcNumber

        Catch ex As Exception
            AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Throw New Exception("Failed ", ex)

        Finally
            oCmd.Dispose()
            ocon.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Saves one MLC entry. Mode "E" updates the row with the given ML_SLNO and writes an APPLOG
    ''' audit row. Any other Mode, including an empty one, inserts a new row with the caller's
    ''' ML_SLNO. All statements share one transaction, so an update and its audit row commit or roll
    ''' back together. The method returns True on success and otherwise rolls back and throws.
    ''' </summary>
    Public Function SaveMlcEntry(_MLCEntryDto As MLCEntryDto, Mode As String) As Boolean

        Dim AppSettings As New AppSettings
        Dim _SettingsDAL As New SettingsDAL
        Dim ocon As New OleDbConnection
        Dim oCmd As New OleDbCommand
        Dim oTran As OleDbTransaction
        Dim strQuery As String = ""
        Dim strCon As String = ""
        Dim strMlcEntry As String = ""

        Try
            ocon.ConnectionString = AppSettings.GetConnectionString
            ocon.Open()
            ' sClinicalUser is a class-level field, so this call sets state shared with the rest
            ' of RegistrationDAL, not a local value.
            sClinicalUser = AppSettings.GetClinicalUser()

            oCmd.Connection = ocon
            ' The transaction must be assigned to the command before any ExecuteNonQuery. OleDb
            ' rejects commands on a connection with a pending transaction unless they carry it.
            oTran = ocon.BeginTransaction
            oCmd.Transaction = oTran


            If Mode <> "E" Then
                strMlcEntry = "INSERT INTO MLCENTRY "
                strMlcEntry += " (ML_SLNO,PT_NO, MLD_ARRIVAL, MLC_PLACE,MLC_MHCODE,"
                strMlcEntry += " MLC_BROUGHT, DO_CODE, ML_CODE, US_CODE)"
                strMlcEntry += " VALUES (?,  ? ,"
                strMlcEntry += "to_date(?,'dd/MM/yyyy hh24:mi:ss') ,"
                strMlcEntry += "  ?"
                strMlcEntry += ", ?,"
                strMlcEntry += " ?,? , ? , ?) "

                oCmd.CommandText = strMlcEntry
                oCmd.Parameters.AddWithValue("?", "" & _MLCEntryDto.ML_SLNO)
                oCmd.Parameters.AddWithValue("?", "" & _MLCEntryDto.PtNo)
                ' The arrival time is formatted with InvariantCulture in 24-hour form to match the
                ' to_date mask 'dd/MM/yyyy hh24:mi:ss', so the server's culture cannot change how
                ' the date is read. For example, 2:07:09 PM is sent as 14:07:09.
                oCmd.Parameters.AddWithValue("?", _MLCEntryDto.MLD_ARRIVAL.ToString("dd/MM/yyyy HH:mm:ss", CultureInfo.InvariantCulture))
                oCmd.Parameters.AddWithValue("?", "" & _MLCEntryDto.MLC_PLACE)
                ' mhcode fills MLC_MHCODE from the DTO, whereas the update path below leaves
                ' MLC_MHCODE unchanged.
                oCmd.Parameters.AddWithValue("?", "" & _MLCEntryDto.mhcode)
                oCmd.Parameters.AddWithValue("?", "" & _MLCEntryDto.MLC_BROUGHT)
                oCmd.Parameters.AddWithValue("?", "" & _MLCEntryDto.DO_CODE)
                oCmd.Parameters.AddWithValue("?", "" & _MLCEntryDto.ML_CODE)
                oCmd.Parameters.AddWithValue("?", "" & _MLCEntryDto.US_CODE)
                oCmd.ExecuteNonQuery()

            Else
                strMlcEntry = "UPDATE MLCENTRY"
                strMlcEntry += " SET MLC_PLACE = ?, "
                strMlcEntry += " MLC_BROUGHT = ?, "
                strMlcEntry += " MLD_ARRIVAL = to_date(?,'dd/MM/yyyy hh24:mi:ss') ,"
                strMlcEntry += "DO_CODE=?, ML_CODE = ?, US_CODE = ?"
                strMlcEntry += " WHERE ML_SLNO = ?"

                oCmd.CommandText = strMlcEntry
                oCmd.Parameters.AddWithValue("?", "" & _MLCEntryDto.MLC_PLACE)
                oCmd.Parameters.AddWithValue("?", "" & _MLCEntryDto.MLC_BROUGHT)
                oCmd.Parameters.AddWithValue("?", _MLCEntryDto.MLD_ARRIVAL.ToString("dd/MM/yyyy HH:mm:ss", CultureInfo.InvariantCulture))
                ' In the update, DO_CODE and ML_SLNO are trimmed before binding, so padded codes
                ' still match. The insert path binds them as given.
                oCmd.Parameters.AddWithValue("?", Trim(_MLCEntryDto.DO_CODE))
                oCmd.Parameters.AddWithValue("?", "" & _MLCEntryDto.ML_CODE)
                oCmd.Parameters.AddWithValue("?", "" & _MLCEntryDto.US_CODE)
                oCmd.Parameters.AddWithValue("?", Trim(_MLCEntryDto.ML_SLNO))
                oCmd.ExecuteNonQuery()

                strMlcEntry = ""
                ' The audit row records module 'OP', the document number (ML_SLNO), type 'MLC
                ' Entry', action 'M', the patient, and the Session's USERCODE (twice) and HOCODE.
                ' Only edits are audited, not inserts.
                strMlcEntry = " INSERT INTO APPLOG ( APC_MODULE , APD_DATE , APC_DOCNO , APD_DOCDATE , APC_TYPE , APC_BEFORE , APC_ACTION , APC_AFTER , PT_NO ,  "
                strMlcEntry += "US_CODE , APC_REASON , CREATED_US_CODE , APC_MHCODE ) VALUES ( 'OP' , SYSDATE , ? , "
                strMlcEntry += " SYSDATE ,'MLC Entry' , "
                strMlcEntry += " 'MLC ENTRY'  ,'M', '' , ? , "
                strMlcEntry += " ?, '' , ? ,"
                strMlcEntry += " ? )  "

                oCmd.CommandText = strMlcEntry
                ' The update left seven parameters on the command. They must be cleared so that
                ' the five audit values bind to the five placeholders.
                oCmd.Parameters.Clear()
                oCmd.Parameters.AddWithValue("?", "" & _MLCEntryDto.ML_SLNO)
                oCmd.Parameters.AddWithValue("?", "" & _MLCEntryDto.PtNo)
                oCmd.Parameters.AddWithValue("?", "" & System.Web.HttpContext.Current.Session("USERCODE"))
                oCmd.Parameters.AddWithValue("?", "" & System.Web.HttpContext.Current.Session("USERCODE"))
                oCmd.Parameters.AddWithValue("?", "" & System.Web.HttpContext.Current.Session("HOCODE"))
                oCmd.ExecuteNonQuery()

            End If

            oTran.Commit()
            ocon.Close()
            Return True
        Catch ex As Exception
            ' oTran is still Nothing if opening the connection or starting the transaction failed,
            ' so this check avoids calling Rollback on it.
            If oTran IsNot Nothing Then oTran.Rollback()
            AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Throw New Exception("Failed to Save MLC Entry SaveMlcEntry", ex)
        Finally
            oCmd.Dispose()
            ocon.Dispose()
        End Try


    End Function

    ''' <summary>
    ''' Returns MLC entries with patient name and salutation, doctor name, the entering user's real
    ''' name (or login name when that is null) and the MLC type description, newest arrival first.
    ''' Users is an outer join, so entries whose user is missing are still listed. On error it logs
    ''' and returns Nothing.
    ''' </summary>
    Public Function MLCSearch(_Filter As String) As DataTable

        Dim AppSettings As New AppSettings
        Dim ocon As New OleDbConnection
        Dim oCmd As New OleDbCommand
        Dim _DT As New DataTable
        Dim StrSql As String = ""
        Try

            ocon.ConnectionString = AppSettings.GetConnectionString
            ocon.Open()
            oCmd.Connection = ocon
            StrSql = "Select ML_SLNO, MLCENTRY.PT_NO,  MLC_PLACE,MLC_BROUGHT, MLCENTRY.DO_CODE,DOC_NAME, ML_CODE, MLC_MHCODE,to_char(MLD_ARRIVAL,'dd/mm/yyyy HH:MI:SS') MLD_ARRIVAL ,"
            ' MLC_DESC comes from a correlated subquery run per row, so it is null when ML_CODE
            ' has no MLCTYPE row instead of dropping the entry.
            StrSql += "   SALUTATION.SAC_ALIAS,initcap(PTC_PTNAME) PTC_PTNAME,MLCENTRY.US_CODE,NVL(USERS.USC_REALNAME,USERS.USC_NAME) USERNAME ,(SELECT MLC_DESC FROM MLCTYPE where ml_code =  MLCENTRY.ML_CODE )MLC_DESC "
            StrSql += "   FROM MLCENTRY,users,SALUTATION,PATIENT,DOCTOR "
            StrSql += "    WHERE  PATIENT.PT_NO = MLCENTRY.PT_NO    "
            StrSql += "    AND  PATIENT.sa_code = salutation.sa_code   AND MLCENTRY.do_code = Doctor.do_code  "
            StrSql += "   AND MLCENTRY.US_CODE=USERS.US_CODE(+) AND "
            ' The query text ends with "AND", so _Filter must be a non-empty, complete SQL
            ' condition. An empty filter leaves "AND ORDER BY", the query fails, and the method
            ' returns Nothing.
            StrSql += _Filter
            StrSql += "    ORDER BY MLCENTRY.MLD_ARRIVAL desc   "

            oCmd.CommandText = StrSql

            Using odr = oCmd.ExecuteReader
                _DT.Load(odr)
            End Using

            Return _DT
        Catch ex As Exception
            AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oCmd.Dispose()
            ocon.Dispose()
        End Try


    End Function


End Class
