' Looks up patient registration data in an Oracle database through OleDb: whether a patient is
' admitted, block messages, recent consultation fees, advance bookings for one day, and a date
' shifted back by a number of days. Each method opens its own connection from
' AppSettings.GetConnectionString and binds positional "?" parameters in the same order as their
' placeholders appear in the SQL. It returns a DataTable or a single value, and the Finally block
' disposes the command and connection. On failure each method logs the method name and the current
' request's raw URL through SaveTextToFile, then rethrows wrapped as "Failed ". Because
' HttpContext.Current is read for the session and the log, these methods must run inside an
' ASP.NET request.
Imports Cylaza.Sysatro.CAS.Core

Partial Public Class RegistrationDAL

#Region "Check Patient Admitted "

    ''' <summary>
    ''' Returns the Oracle function FIND_ADMIT_IPNO's result for this patient and the session's
    ''' HoCode, or 'N' when the function yields NULL, so the caller gets a non-null string.
    ''' </summary>
    Public Function CheckPatientAdmittedStatus(ByVal Pt_No As String) As String
        Dim _AppSettings As New AppSettings
        Dim _Dbcommand As New System.Data.OleDb.OleDbCommand
        Dim _DbConnection As New System.Data.OleDb.OleDbConnection()
        Dim _sql As String = ""
        Dim cnt As String = "0"

        Try
            _DbConnection.ConnectionString = _AppSettings.GetConnectionString()
            _DbConnection.Open()
            _Dbcommand.Connection = _DbConnection
            ' Selecting from dual lets a stored function run as a one-row scalar query, and nvl
            ' turns a NULL result into 'N'.
            _sql = "Select nvl(FIND_ADMIT_IPNO (?,?),'N') status from dual "
            ' OleDb binds "?" by position and ignores the names, so the patient number must be
            ' added before HoCode. A Nothing patient number becomes an empty string, which Oracle
            ' treats as NULL.
            _Dbcommand.Parameters.AddWithValue("?", If(Pt_No, ""))
            ' A missing HoCode session entry gives Nothing, which becomes an empty string here
            ' rather than failing the call.
            _Dbcommand.Parameters.AddWithValue("?", If(CStr(System.Web.HttpContext.Current.Session("HoCode")), ""))

            _Dbcommand.CommandText = _sql
            ' ExecuteScalar returns the first column of the first row, which is the status value.
            cnt = CStr(_Dbcommand.ExecuteScalar())
            Return cnt

        Catch ex As Exception
            ' Builds the log text from reflection and the request URL, so logging itself needs a
            ' live HttpContext.
            _AppSettings.SaveTextToFile("Method : " & _
                  System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & _
                  " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & _
                  " , Exception: " & ex.Message + " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl() _
                   & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' The original exception is kept as InnerException, so callers can see the database
            ' error behind "Failed ".
            Throw New Exception("Failed ", ex)

        Finally
            ' Runs on both the return path and the exception path, so the connection is released
            ' either way.
            _Dbcommand.Dispose()
            _DbConnection.Dispose()
        End Try

    End Function

#End Region


#Region "CheckPatientMessage"


    ''' <summary>
    ''' Returns one row per block entry for the patient, with columns descr and ptc_stop. The table
    ''' is empty when the patient has none, and the inner join drops entries whose us_code has no
    ''' matching user.
    ''' </summary>
    Public Function CheckPatientMessage(ByVal ptno As String) As System.Data.DataTable
        Dim _AppSettings As New AppSettings
        Dim _Dbcommand As New System.Data.OleDb.OleDbCommand
        Dim _DbConnection As New System.Data.OleDb.OleDbConnection()
        Dim _dbFunctions As New ClassDbFunctions
        Dim _dtblMaster As New DataTable
        Dim _sql As String = ""

        Try
            _DbConnection.ConnectionString = _AppSettings.GetConnectionString()
            _DbConnection.Open()
            _Dbcommand.Connection = _DbConnection
            ' Line feeds (chr(10)) in the description become HTML line breaks, and the entering
            ' user's name is appended after " - ". For example, 'line1\nline2' by user X becomes
            ' 'line1<br />line2 - X'. A NULL ptc_stop reads as 'N'.
            _sql = " select REPLACE(ptc_desc,chr(10),'<br />') || ' - ' || usc_name descr, nvl(ptc_stop ,'N')ptc_stop  "
            _sql = _sql & "from blockpatient , users  "
            _sql = _sql & "where users.us_code =blockpatient.us_code and pt_no =?  "
            ' A Nothing patient number binds as an empty string, which Oracle treats as NULL, so
            ' no rows match.
            _Dbcommand.Parameters.AddWithValue("?", If(ptno, ""))
            _Dbcommand.CommandText = _sql

            Using _drObject As System.Data.OleDb.OleDbDataReader = _Dbcommand.ExecuteReader()
                ' DataTable.Load consumes the reader, and the Using block closes the reader before
                ' the connection is closed.
                _dtblMaster.Load(_drObject)
            End Using

            _DbConnection.Close()
            Return _dtblMaster
        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " & _
               System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & _
               " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & _
               " , Exception: " & ex.Message + " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl() _
                & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Throw New Exception("Failed ", ex)
        Finally
            _Dbcommand.Dispose()
            _DbConnection.Dispose()
        End Try

    End Function


#End Region


#Region "Latest fees details"


    ''' <summary>
    ''' Merges outpatient visits, inpatient visits and advance bookings for one patient into a
    ''' single table. The window starts at visitlastdate 00:00:00 and ends at visitregdate 23:59:59,
    ''' so visitlastdate is the lower bound. For example, 01/03 and 15/03 cover both days in full.
    ''' </summary>
    Public Function GetLatFeeDetails(ByVal visitregdate As Date, ByVal visitlastdate As Date, ByVal ptno As String, ByVal mhcode As String) As DataTable
        Dim _AppSettings As New AppSettings
        Dim _Dbcommand As New System.Data.OleDb.OleDbCommand
        Dim _DbConnection As New System.Data.OleDb.OleDbConnection()
        Dim _dbFunctions As New ClassDbFunctions
        Dim _dtblMaster As New DataTable
        Dim _sql As String = ""

        Try
            _DbConnection.ConnectionString = _AppSettings.GetConnectionString()
            _DbConnection.Open()
            _Dbcommand.Connection = _DbConnection

            ' Vsc_Fees is 'Y' when the visit's own flag is 'Y'. Otherwise, for Vsc_Ent 'A' it is
            ' Vsc_Advbkfee (NULL read as 'N'), and for any other entry type it is Vsc_Fees as
            ' stored. For example, Vsc_Fees 'N', Vsc_Ent 'A' and Vsc_Advbkfee NULL give 'N'. Fee
            ' sums the 'CN' receipt lines linked by Rpc_Slno, or 0 when there are none.
            _sql = "Select Visitdetl.Vsd_Date Visitdate, To_Char(Visitdetl.Vsd_Date,'dd/mm/yyyy')Vsd_Date,Doctor.Doc_Name, Doctor.Do_code, Department.Dpc_Desc,  Department.Dp_Code , Decode(Visitdetl.Vsc_Fees, 'Y', 'Y' , Decode(Visitdetl.Vsc_Ent, 'A', Nvl(Visitdetl.Vsc_Advbkfee , 'N'),Visitdetl.Vsc_Fees)) Vsc_Fees, Nvl(( "
            _sql = _sql & "Select Sum(Rpn_Netamt) "
            _sql = _sql & "From Receiptdetl "
            _sql = _sql & "Where Receiptdetl.Rpc_Code='CN' "
            _sql = _sql & "And Receiptdetl.Rpc_Slno = Visitmast.Rpc_Slno),0) Fee, Nvl(( "
            _sql = _sql & "Select Sum(Rpn_Netamt) "
            _sql = _sql & "From Receiptdetl "
            _sql = _sql & "Where Receiptdetl.Rpc_Code='RN' "
            ' Renewelfee sums the 'RN' receipt lines the same way. Visittype 'OP' marks the row's
            ' source, and a NULL refund flag reads as 'N'.
            _sql = _sql & "And Receiptdetl.Rpc_Slno = Visitmast.Rpc_Slno),0) Renewelfee,'OP' Visittype, Nvl(Visitdetl.Vsd_Refund,'N') Refund "
            _sql = _sql & "From Visitmast,Visitdetl,Doctor,Speciality,Department "
            _sql = _sql & "Where Department.Dp_Code = Speciality.Dp_Code "
            _sql = _sql & "And Speciality.Sp_Code = Doctor.Sp_Code "
            _sql = _sql & "And Visitmast.Vsc_Slno = Visitdetl.Vsc_Slno "
            _sql = _sql & "And Doctor.Do_Code = Visitdetl.Do_Code "
            _sql = _sql & "And Visitdetl.Vsc_Cancel Is Null "
            ' The outpatient branch needs two parameters, patient then unit, added right after
            ' their placeholders so the positional order holds.
            _sql = _sql & "And ( Visitdetl.Pt_No = ?) "
            _Dbcommand.Parameters.AddWithValue("?", If(ptno, ""))
            ' Only this first branch filters by mhcode; the inpatient and advance-booking branches
            ' match the patient across all units.
            _sql = _sql & "And ( Visitdetl.Mh_Code = ?) "
            _Dbcommand.Parameters.AddWithValue("?", If(mhcode, ""))
            ' Dates are written into the SQL as invariant dd/MM/yyyy text, so the server's culture
            ' cannot reorder day and month. Any time part of the .NET Date is dropped and replaced
            ' by the fixed 00:00:00 or 23:59:59.
            _sql = _sql & "And Visitdetl.Vsd_Date >= To_Date('" & visitlastdate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
            _sql = _sql & "And Visitdetl.Vsd_Date <= To_Date('" & visitregdate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
            ' UNION ALL keeps duplicates and takes column names from the first branch. The
            ' inpatient Vsn_Rate and the booking Rpn_Netamt therefore arrive under the Fee column,
            ' so each branch must keep the same column count and order.
            _sql = _sql & "Union All "
            ' Inpatient rows always report fees as paid ('Y'), no renewal fee and no refund. Trunc
            ' removes the time so Visitdate holds only the day.
            _sql = _sql & "Select Trunc(Patvisit.Vsd_Date) Visitdate, To_Char(Patvisit.Vsd_Date,'dd/mm/yyyy')Vsd_Date, Doctor.Doc_Name,Doctor.Do_code,  Department.Dpc_Desc ,Department.Dp_Code , 'Y' Vsc_Fees, Patvisit.Vsn_Rate,0 Renewelfee,'IP' Visittype,'N' Refund "
            _sql = _sql & "From Patvisit, Doctor ,Speciality,Department "
            _sql = _sql & "Where Department.Dp_Code = Speciality.Dp_Code "
            _sql = _sql & "And Speciality.Sp_Code = Doctor.Sp_Code "
            _sql = _sql & "And ( Doctor.Do_Code = Patvisit.Do_Code ) "
            _sql = _sql & "And ( Patvisit.Vsc_Cancel Is Null ) "
            _sql = _sql & "And ( Patvisit.Pt_No = ?) "
            ' Third positional parameter: the patient number again, for the inpatient branch.
            _Dbcommand.Parameters.AddWithValue("?", If(ptno, ""))
            _sql = _sql & "And Patvisit.Vsd_Date >= To_Date('" & visitlastdate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
            _sql = _sql & "And Patvisit.Vsd_Date <= To_Date('" & visitregdate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
            _sql = _sql & "Union All "
            ' Advance-booking rows take the doctor from the receipt line and the amount from
            ' Rpn_Netamt, so one booking whose receipt has several lines yields several rows.
            _sql = _sql & "Select Advbookblck.Add_Date Visitdate,To_Char(Advbookblck.Add_Date,'dd/mm/yyyy') Vsd_Date,Doctor.Doc_Name,Doctor.Do_code,Department.Dpc_Desc,Department.Dp_Code ,'Y' Vsc_Fees,Receiptdetl.Rpn_Netamt,0 Renewelfee,'AB' Visittype,'N' Refund "
            _sql = _sql & "From Advbookblck,Receiptdetl,Doctor,Speciality,Department "
            _sql = _sql & "Where Advbookblck.Rpc_Slno = Receiptdetl.Rpc_Slno "
            _sql = _sql & "And Department.Dp_Code = Speciality.Dp_Code "
            _sql = _sql & "And Speciality.Sp_Code = Doctor.Sp_Code "
            _sql = _sql & "And Doctor.Do_Code = Receiptdetl.Do_Code "
            ' A NULL cancel flag on the booking or the receipt counts as not cancelled.
            _sql = _sql & "And Nvl(Advbookblck.Adc_Cancel,'N') = 'N' "
            _sql = _sql & "And Nvl(Receiptdetl.Rpc_Cancel,'N') = 'N' "
            _sql = _sql & "And Advbookblck.Pt_No = ? "
            ' Fourth and last positional parameter: the patient number for the booking branch.
            _Dbcommand.Parameters.AddWithValue("?", If(ptno, ""))
            _sql = _sql & "And Advbookblck.Add_Date >= To_Date('" & visitlastdate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
            _sql = _sql & "And Advbookblck.Add_Date <= To_Date('" & visitregdate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
            ' ORDER BY applies to the whole union and sorts newest first by the first branch's
            ' Visitdate alias. Outpatient dates keep their time of day, while inpatient dates are
            ' truncated.
            _sql = _sql & "Order By Visitdate Desc "

            _Dbcommand.CommandText = _sql

            Using _drObject As System.Data.OleDb.OleDbDataReader = _Dbcommand.ExecuteReader()
                _dtblMaster.Load(_drObject)
            End Using

            _DbConnection.Close()
            Return _dtblMaster
        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " & _
                  System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & _
                  " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & _
                  " , Exception: " & ex.Message + " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl() _
                   & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Throw New Exception("Failed ", ex)
        Finally
            _Dbcommand.Dispose()
            _DbConnection.Dispose()
        End Try
    End Function
#End Region


#Region "GetAdvanceBookedPatientList"
    ''' <summary>
    ''' Lists the non-cancelled advance bookings on the calendar day of visitfromDate for unit
    ''' mhcode, keeping only bookings that already carry a patient number. The (+) outer joins keep
    ''' a booking even when its doctor, speciality or department row is missing. The csession join
    ''' is inner, so a booking needs a valid session code.
    ''' </summary>
    Public Function GetAdvanceBookedPatientList(ByVal visitfromDate As Date, ByVal mhcode As String, Optional ByVal bkslno As String = "", Optional ByVal DoCode As String = "", Optional ByVal PatientNo As String = "") As DataTable
        Dim _AppSettings As New AppSettings
        Dim _Dbcommand As New System.Data.OleDb.OleDbCommand
        Dim _DbConnection As New System.Data.OleDb.OleDbConnection()
        Dim _dbFunctions As New ClassDbFunctions
        Dim _dtblMaster As New DataTable
        Dim _sql As String = ""
        Try
            _DbConnection.ConnectionString = _AppSettings.GetConnectionString()
            _DbConnection.Open()
            _Dbcommand.Connection = _DbConnection

            _sql = " SELECT PTD_DATE,To_Char(PTD_DATETIME,'HH24:mi') PTD_DATETIME, "
            _sql = _sql & "        advbookblck.DO_CODE ,Doctor.doc_name,   "
            _sql = _sql & "        advbookblck.CS_CODE, CSESSION.CSC_DESC  ,  "
            _sql = _sql & "        PTC_NAME, "
            _sql = _sql & "        PTC_ADD1 , "
            _sql = _sql & "        DON_TOKEN, "
            _sql = _sql & "        PT_NO, "
            _sql = _sql & "        nvl(ptc_mark,'N') ptc_mark, "
            _sql = _sql & "        APN_SERIALNO,DEPARTMENT.DP_CODE ,DEPARTMENT.DPC_DESC, PTC_CONTACT,ADVBOOKBLCK.BK_SLNO ,     "
            ' statuss is 'Pending' when ptc_mark is 'N' or NULL and 'Arrived' when it is 'Y'. Any
            ' other mark falls through the CASE and gives NULL.
            _sql = _sql & "    case   when NVL (ptc_mark, 'N') ='N'  then 'Pending'   "
            _sql = _sql & "       when NVL (ptc_mark, 'N') ='Y'  then 'Arrived'  "
            ' A NULL ADC_CONSULTFEE reads as 'N'.
            _sql = _sql & "         end as statuss ,advbookblck.PTC_REMARKS,nvl(advbookblck.ADC_CONSULTFEE,'N') ADC_CONSULTFEE, advbookblck.RPC_SLNO, "
            _sql = _sql & "  advbookblck.ADV_FROM "
            _sql = _sql & " FROM advbookblck,csession,Doctor,speciality,department "
            _sql = _sql & "where  nvl(advbookblck.adc_cancel,'N') = 'N' and advbookblck.cs_code=CSESSION.CS_CODE and  advbookblck.do_code=Doctor.do_code(+) and  SPECIALITY.SP_CODE(+) =DOCTOR.SP_CODE and DEPARTMENT.DP_CODE (+)=SPECIALITY.DP_CODE and "
            ' The range runs from midnight to 23:59:59 of the same date, so PTD_DATE values with a
            ' time of day still match.
            _sql = _sql & "         ptd_date between TO_DATE('" & visitfromDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "', 'dd/mm/yyyy')"
            _sql = _sql & "         and TO_DATE('" & visitfromDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59', 'dd/MM/yyyy hh24:mi:ss')"
            _sql = _sql & "      and  mh_code=? and pt_no is not null "
            ' mhcode is always the first positional parameter, and each optional filter below adds
            ' its placeholder and value together so the order stays aligned.
            _Dbcommand.Parameters.AddWithValue("?", If(mhcode, ""))
            ' The optional arguments are trimmed directly, so callers must pass a string, not
            ' Nothing. For example, bkslno "" with DoCode "D1" binds mhcode, then "D1".
            If bkslno.Trim.Length > 0 Then
                _sql = _sql & "      and  ADVBOOKBLCK.BK_SLNO=? "
                _Dbcommand.Parameters.AddWithValue("?", bkslno)
            End If
            If DoCode.Trim().Length > 0 Then
                _sql = _sql & "      and  ADVBOOKBLCK.DO_CODE=?  "
                _Dbcommand.Parameters.AddWithValue("?", DoCode)
            End If
            If PatientNo.Trim().Length > 0 Then
                _sql = _sql & "      and  ADVBOOKBLCK.PT_NO=?  "
                _Dbcommand.Parameters.AddWithValue("?", PatientNo)
            End If
            ' Orders rows by doctor, then session, then token, which groups each doctor's session
            ' queue.
            _sql = _sql & "order by DO_CODE ,        "
            _sql = _sql & "        CS_CODE  ,don_token "
            _Dbcommand.CommandText = _sql

            Using _drObject As System.Data.OleDb.OleDbDataReader = _Dbcommand.ExecuteReader()
                _dtblMaster.Load(_drObject)
            End Using

            _DbConnection.Close()
            Return _dtblMaster
        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " & _
                    System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & _
                    " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & _
                    " , Exception: " & ex.Message + " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl() _
                     & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Throw New Exception("Failed ", ex)
        Finally
            _Dbcommand.Dispose()
            _DbConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Works like GetAdvanceBookedPatientList, but keeps only bookings with no patient number yet,
    ''' filters only by unit and an optional booking serial, and adds a display name PATNAME.
    ''' </summary>
    Public Function GetAdvanceBookedPatientListNewPatient(ByVal visitfromDate As Date, ByVal mhcode As String, Optional ByVal bkslno As String = "") As DataTable
        Dim _AppSettings As New AppSettings
        Dim _Dbcommand As New System.Data.OleDb.OleDbCommand
        Dim _DbConnection As New System.Data.OleDb.OleDbConnection()
        Dim _dbFunctions As New ClassDbFunctions
        Dim _dtblMaster As New DataTable
        Dim _sql As String = ""
        Try
            _DbConnection.ConnectionString = _AppSettings.GetConnectionString()
            _DbConnection.Open()
            _Dbcommand.Connection = _DbConnection

            _sql = " SELECT PTD_DATE,To_Char(PTD_DATETIME,'HH24:mi') PTD_DATETIME, "
            _sql = _sql & "        advbookblck.DO_CODE ,Doctor.doc_name,   "
            _sql = _sql & "        advbookblck.CS_CODE, CSESSION.CSC_DESC  ,  "
            _sql = _sql & "        PTC_NAME, "
            _sql = _sql & "        PTC_ADD1 , "
            _sql = _sql & "        DON_TOKEN, "
            _sql = _sql & "        PT_NO, "
            _sql = _sql & "        nvl(ptc_mark,'N') ptc_mark, "
            _sql = _sql & "        APN_SERIALNO,DEPARTMENT.DP_CODE ,DEPARTMENT.DPC_DESC , PTC_CONTACT, ADVBOOKBLCK.BK_SLNO, "
            _sql = _sql & "    case   when NVL (ptc_mark, 'N') ='N'  then 'Pending'   "
            _sql = _sql & "       when NVL (ptc_mark, 'N') ='Y'  then 'Arrived'  "
            ' PATNAME removes periods from the salutation alias, appends ". " and the name, then
            ' applies initcap. For example, 'Mr.' and 'ABC DEF' give 'Mr. Abc Def'. A missing
            ' salutation leaves '. Abc Def', because Oracle concatenation treats NULL as empty.
            _sql = _sql & "         end as statuss ,initcap(replace(sac_alias,'.','')|| '. ' ||PTC_NAME) PATNAME ,ADVBOOKBLCK.PTC_REMARKS,nvl(ADVBOOKBLCK.ADC_CONSULTFEE,'N') ADC_CONSULTFEE , "
            _sql = _sql & " ADVBOOKBLCK.RPC_SLNO, ADVBOOKBLCK.ADV_FROM  "
            _sql = _sql & " FROM advbookblck,csession,Doctor,speciality,department,salutation "
            _sql = _sql & "where nvl(advbookblck.adc_cancel,'N') = 'N' and advbookblck.cs_code=CSESSION.CS_CODE and  advbookblck.do_code=Doctor.do_code(+) AND SPECIALITY.SP_CODE (+)=DOCTOR.SP_CODE AND DEPARTMENT.DP_CODE (+)=SPECIALITY.DP_CODE  and "
            ' The salutation join is an outer join, so bookings without a sa_code are still
            ' returned.
            _sql = _sql & "  advbookblck.sa_code=salutation.sa_code(+) and "
            _sql = _sql & "         ptd_date between TO_DATE('" & visitfromDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "', 'dd/mm/yyyy')"
            _sql = _sql & "         and TO_DATE('" & visitfromDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59', 'dd/MM/yyyy hh24:mi:ss')"
            ' PT_NO IS NULL selects bookings not yet linked to a registered patient, the reverse
            ' of the filter in GetAdvanceBookedPatientList.
            _sql = _sql & "      and  mh_code=? and PT_NO is null "
            _Dbcommand.Parameters.AddWithValue("?", If(mhcode, ""))
            ' bkslno is trimmed directly, so it must not be Nothing. When given, it becomes the
            ' second positional parameter.
            If bkslno.Trim.Length > 0 Then
                _sql = _sql & "      and  ADVBOOKBLCK.BK_SLNO=? "
                _Dbcommand.Parameters.AddWithValue("?", bkslno)
            End If
            _sql = _sql & "order by DO_CODE ,        "
            _sql = _sql & "        CS_CODE  ,don_token "
            _Dbcommand.CommandText = _sql

            Using _drObject As System.Data.OleDb.OleDbDataReader = _Dbcommand.ExecuteReader()
                _dtblMaster.Load(_drObject)
            End Using

            _DbConnection.Close()
            Return _dtblMaster
        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " & _
                    System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & _
                    " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & _
                    " , Exception: " & ex.Message + " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl() _
                     & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Throw New Exception("Failed ", ex)
        Finally
            _Dbcommand.Dispose()
            _DbConnection.Dispose()
        End Try
    End Function
#End Region

#Region "GetLastFeedate"


    ''' <summary>
    ''' Asks Oracle to subtract opnlastvisit days from regdate, using Oracle date arithmetic where a
    ''' number counts as days. For example, regdate 31/03 with opnlastvisit 10 returns 21/03 at
    ''' midnight, and any time part of regdate is dropped by the dd/mm/yyyy literal.
    ''' </summary>
    Public Function GetLastFeedate(ByVal regdate As Date, ByVal opnlastvisit As Integer) As Date
        Dim _AppSettings As New AppSettings
        Dim _Dbcommand As New System.Data.OleDb.OleDbCommand
        Dim _DbConnection As New System.Data.OleDb.OleDbConnection()
        Dim _sql As String = ""
        Dim newframeDate As Date
        Dim finaldate As Date

        Try
            _DbConnection.ConnectionString = _AppSettings.GetConnectionString()
            _DbConnection.Open()
            _Dbcommand.Connection = _DbConnection
            ' opnlastvisit is an Integer written straight into the SQL text, so only whole days
            ' are subtracted.
            _sql = " SELECT TO_DATE ('" & regdate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "', 'dd/mm/yyyy') - " & opnlastvisit & " new_date "
            _sql = _sql & "FROM DUAL "
            _Dbcommand.CommandText = _sql
            ' ExecuteScalar returns the computed date, and CDate converts it to a .NET Date.
            newframeDate = CDate(_Dbcommand.ExecuteScalar())
            finaldate = newframeDate
            Return finaldate
        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " & _
                  System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & _
                  " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & _
                  " , Exception: " & ex.Message + " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl() _
                   & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Throw New Exception("Failed ", ex)
        Finally
            _Dbcommand.Dispose()
            _DbConnection.Dispose()
        End Try
    End Function
#End Region

End Class
