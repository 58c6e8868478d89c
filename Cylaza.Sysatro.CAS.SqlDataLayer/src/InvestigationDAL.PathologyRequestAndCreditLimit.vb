' Reads and writes the clinic's procedure and pathology data in an Oracle database through OleDb,
' and asks database functions for patient and customer credit limits. Each method opens its own
' connection from AppSettings.GetConnectionString, builds SQL with positional "?" placeholders,
' binds values in the same order the placeholders appear, and disposes the command and connection
' in Finally. Several methods copy AppSettings.GetClinicalUser into the class-level sClinicalUser
' field. The hospital code comes from the ASP.NET session and error logging reads the current
' request URL, so every method needs a live HttpContext. Failures are logged through
' SaveTextToFile rather than thrown.
#Region " Imports "

Imports System
Imports System.Data
Imports System.Math
Imports System.Data.OleDb
Imports Cylaza.Sysatro.CAS.Core
Imports System.Web
Imports System.Globalization
#End Region

Partial Public Class InvestigationDAL


#Region "Ambulance "

#Region "Pharmacy Entry"

    ''' <summary>
    ''' Returns the outpatient (PAT_TYPE 'O') pathology rows for one patient, visit and procedure at
    ''' the hospital whose code is in session key "HOCODE". A PACode of 0 leaves PA_CODE unfiltered.
    ''' On error the exception is logged and the function ends without a Return, so the caller gets
    ''' Nothing.
    ''' </summary>
    Public Function GetPathologyRequest(ByVal PatientNo As String, ByVal VisitOrIpNo As String, ByVal Pdcode As String, ByVal docode As String, Optional ByVal PACode As Int32 = 0) As DataTable
        Dim _AppSettings As New AppSettings
        Dim _OleDbCommand As OleDb.OleDbCommand
        Dim _OleDbConnection As New OleDb.OleDbConnection
        _OleDbCommand = New OleDb.OleDbCommand
        Dim sCmd As String = "", sClinicalUserName As String = ""
        Dim dtPathRequest As DataTable
        Dim dr As OleDbDataReader
        dtPathRequest = New DataTable
        Try
            sClinicalUserName = _AppSettings.GetClinicalUser()
            _OleDbConnection.ConnectionString = _AppSettings.GetConnectionString()
            _OleDbConnection.Open()
            _OleDbCommand.Connection = _OleDbConnection
            sCmd = "select * from " & sClinicalUserName & " PATHOLOGY" & " WHERE "
            sCmd = sCmd & " PT_NO=? AND VSC_SLNO=?"
            sCmd = sCmd & "  AND PD_CODE=? AND PAT_MHCODE=?"
            sCmd = sCmd & " AND PAT_TYPE='O'"
            ' OleDb binds parameters by position, not by name, so these four AddWithValue calls
            ' must stay in the same order as the four "?" marks above. Appending "" turns a
            ' Nothing argument or session value into an empty string.
            _OleDbCommand.Parameters.AddWithValue("?", PatientNo & "")
            _OleDbCommand.Parameters.AddWithValue("?", VisitOrIpNo & "")
            _OleDbCommand.Parameters.AddWithValue("?", Pdcode & "")
            _OleDbCommand.Parameters.AddWithValue("?", HttpContext.Current.Session("HOCODE") & "")

            ' The optional filter is appended after the fixed placeholders, so its parameter is
            ' added last. With PACode 7 the command has five parameters; with 0 it has four.
            If PACode <> 0 Then
                sCmd = sCmd & " AND  PA_CODE=?"
                _OleDbCommand.Parameters.AddWithValue("?", PACode)
            End If

            _OleDbCommand.CommandText = sCmd
            dr = _OleDbCommand.ExecuteReader
            ' Load copies every row before the Using block closes the reader, so the table stays
            ' usable after the connection is disposed.
            Using dr
                dtPathRequest.Load(dr)
            End Using
            Return dtPathRequest
        Catch ex As Exception
            ' The log line names the method and includes the request's raw URL, which needs
            ' HttpContext.Current.Request to exist.
            _AppSettings.SaveTextToFile("Method : " + System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name _
                                        & " : " + Reflection.MethodInfo.GetCurrentMethod().Name + " , Exception: " _
                                        & ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
        Finally
            _OleDbCommand.Dispose()
            _OleDbConnection.Dispose()
        End Try
    End Function
#End Region

#End Region

    ''' <summary>
    ''' Lists each billing of one procedure for one patient, newest bill first, so row 0 holds the
    ''' latest billing. Each row carries the procedure's repeat duration (0 when null, via nvl) and
    ''' the bill time as text. Returns Nothing on error.
    ''' </summary>
    Function CheckProcedureTimePeriod(ByVal pdcode As String, ByRef DocCode As String, ByVal PatientNo As String, Optional ByVal VisitNo As String = "", Optional ByVal PkCode As String = "") As DataTable
        Dim sCmd As String = ""
        Dim _AppSettings As New AppSettings
        Dim _OleDbConnection As New OleDb.OleDbConnection
        Dim _OleDbCommand As New OleDb.OleDbCommand
        Dim dt As New DataTable
        Dim _ClassDbFunctions As New ClassDbFunctions
        Dim sClinicalUserName As String = ""
        Dim dtProcedureTimeperiod As New DataTable
        Try
            _OleDbConnection.ConnectionString = _AppSettings.GetConnectionString()
            _OleDbConnection.Open()
            sClinicalUser = _AppSettings.GetClinicalUser
            _OleDbCommand.Connection = _OleDbConnection
            ' The bill date is formatted as 12-hour text with AM/PM, so callers get a string
            ' rather than a date in Billdate.
            sCmd = " Select nvl(PDN_REPEATDURATION,0) PDN_REPEATDURATION ,to_char(BILLDETL.BMD_DATE,'dd/MM/yyyy hh:mi:ss AM') Billdate "
            sCmd = sCmd + ",PRODESCRIPTION.PD_CODE,PRODESCRIPTION.PDC_DESC "
            sCmd = sCmd + " " + " From" + " " + "PRODESCRIPTION,BILLMAST,BILLDETL  "
            sCmd = sCmd + " Where billmast.bmc_slno = billdetl.bmc_slno "
            sCmd = sCmd + " and billdetl.pd_code = prodescription.pd_code"
            sCmd = sCmd + " and BILLMAST.PT_NO =? "
            sCmd = sCmd + " and BILLDETL.PD_CODE =? order by BILLDETL.BMD_DATE desc "
            ' The parameters follow the text order: patient number for BILLMAST.PT_NO, then
            ' procedure code for BILLDETL.PD_CODE.
            _OleDbCommand.Parameters.AddWithValue("?", PatientNo & "")
            _OleDbCommand.Parameters.AddWithValue("?", pdcode & "")
            _OleDbCommand.CommandText = sCmd
            Using dr As OleDbDataReader = _OleDbCommand.ExecuteReader()
                dtProcedureTimeperiod.Load(dr)
            End Using
            Return dtProcedureTimeperiod
        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " + System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name _
                                        & " : " + Reflection.MethodInfo.GetCurrentMethod().Name + " , Exception: " _
                                        & ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _OleDbCommand.Dispose()
            _OleDbConnection.Dispose()
        End Try
    End Function


    'Added for Billwise procedure
    Function GetBilledProceFavList(ByVal Fr_Date As Date, ByVal To_Date As Date, Optional ByVal DoCode As String = "", Optional ByVal chkIncludeMed As Boolean = True, Optional ByVal HoCode As String = "") As DataTable
        ' Returns one row of counts for a doctor: the active procedures in the doctor's
        ' DRPROCEDURE list in total, as outpatient ('O') and as inpatient ('I'), plus the number
        ' of distinct procedure codes the doctor billed between Fr_Date and To_Date. Returns
        ' Nothing on error.
        Dim _AppSettings As New AppSettings
        Dim _OleDbConnection As New OleDb.OleDbConnection
        Dim _OleDbCommand As New OleDb.OleDbCommand
        Dim dt As New DataTable
        Dim sCmd As String = ""
        Dim sCmdCond As String = ""
        Dim _ClassDbFunctions As New ClassDbFunctions
        Try
            _OleDbConnection.ConnectionString = _AppSettings.GetConnectionString()
            _OleDbConnection.Open()
            sClinicalUser = _AppSettings.GetClinicalUser
            _OleDbCommand.Connection = _OleDbConnection
            'The 1st part of the Query is used to get the Total AvailED PROCEDURE List Count
            'and the 2nd part of the Query is used to get the only BILLED Procedure List Count
            'Bill Wise Procedure,Total Availed List and Billed List Count
            sCmd = "  select sum(Tot) TotalCount,sum(OP) opCount,sum(IP) IpCount,sum(BilledCount) BilledCount from ("
            ' Each UNION ALL branch fills one count column and sets the others to 0. The outer SUM
            ' then folds the four rows into a single row. For example, 10 in the list, 6 'O', 4
            ' 'I' and 3 billed gives TotalCount 10, opCount 6, IpCount 4, BilledCount 3.
            sCmd = sCmd + "    select count(drprocedure.PD_CODE) Tot ,0 OP,0 IP ,0 BilledCount from DRPROCEDURE,prodescription " _
           & " where drprocedure.pd_code=prodescription.pd_code and  prodescription.pdc_status= 'Y' and DO_CODE=? union all"
            sCmd = sCmd + "    select 0 Tot ,count( drprocedure.PD_CODE) OP, 0 IP,0 BilledCount from DRPROCEDURE,prodescription where drprocedure.pd_code=prodescription.pd_code and  prodescription.pdc_status= 'Y' and DPC_CONSULTTYPE='O' and DO_CODE=? union all "
            sCmd = sCmd + "    select 0 Tot,0 OP, count(drprocedure.PD_CODE) IP,0 BilledCount from DRPROCEDURE,prodescription where drprocedure.pd_code=prodescription.pd_code and  prodescription.pdc_status= 'Y' and  DPC_CONSULTTYPE='I'  and DO_CODE=? union all "
            ' Every clause appended after this point, including the optional ones, extends only
            ' this last branch. The date range and hospital filters therefore limit BilledCount
            ' and leave the list counts untouched.
            sCmd = sCmd + "    Select  0 Tot,0 OP, 0 IP, count(distinct PD_CODE)  BilledCount "
            sCmd = sCmd + "    from billdetl ,billmast where  billmast.BMC_SLNO=billdetl.BMC_SLNO  and do_code =? "
            _OleDbCommand.Parameters.AddWithValue("?", DoCode & "")
            _OleDbCommand.Parameters.AddWithValue("?", DoCode & "")
            _OleDbCommand.Parameters.AddWithValue("?", DoCode & "")
            _OleDbCommand.Parameters.AddWithValue("?", DoCode & "")
            ' When chkIncludeMed is True, codes already in the doctor's list are left out, so
            ' BilledCount counts only billed procedures that are not yet in the list. This fifth
            ' parameter is the trimmed code, unlike the four before it.
            If chkIncludeMed Then
                sCmd = sCmd + " AND  PD_CODE not in(select PD_CODE from DRPROCEDURE where DO_CODE =?)"
                _OleDbCommand.Parameters.AddWithValue("?", DoCode.Trim())
            End If
            ' The range runs from 00:00:00 on Fr_Date to 23:59:59 on To_Date. When both are the
            ' same day, that whole day is counted. The dates are written as dd/MM/yyyy text with
            ' the invariant culture so the TO_DATE mask matches whatever the server's culture is.
            sCmd = sCmd + "AND billmast.BMD_DATE BETWEEN TO_DATE('" & Fr_Date.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & " 00:00:00'" & "," _
                & "'dd/MM/yyyy hh24:mi:ss') " & " AND TO_DATE('" & To_Date.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & " 23:59:59','dd/MM/yyyy hh24:mi:ss')   "

            ' A HoCode of "0" skips the hospital filter. The default "" is not "0", so it adds the
            ' filter and binds an empty code.
            If HoCode <> "0" Then
                sCmd = sCmd + " AND billmast.MH_CODE = ?"
                _OleDbCommand.Parameters.AddWithValue("?", HoCode & "")
            End If

            ' This closes the parenthesis opened by the outer "select sum(...) from (" and must
            ' come after all optional clauses.
            sCmd = sCmd + " ) "
            _OleDbCommand.CommandText = sCmd
            Dim dr As OleDbDataReader
            dr = _OleDbCommand.ExecuteReader()
            Using dr
                dt.Load(dr)
            End Using
            _OleDbConnection.Close()
            Return dt
        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " + System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name _
                                        & " : " + Reflection.MethodInfo.GetCurrentMethod().Name + " , Exception: " _
                                        & ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _OleDbCommand.Dispose()
            _OleDbConnection.Dispose()
        End Try
    End Function



    ''' <summary>
    ''' Inside one transaction, adds to the doctor's DRPROCEDURE list every distinct procedure the
    ''' doctor billed at the DTO's hospital between FromDate and ToDate that is not already listed
    ''' for that doctor and consult type. Returns True after commit. On error it rolls back, logs,
    ''' and returns the default False.
    ''' </summary>
    Function SaveBillWiseProcedureFav(ByVal _InvestigationDto As InvestigationDto) As Boolean
        Dim _AppSettings As New AppSettings
        Dim _OleDbConnection As New OleDb.OleDbConnection
        Dim _OleDbCommand As New OleDb.OleDbCommand
        Dim _ClassDbFunctions As New ClassDbFunctions
        Dim dt As New DataTable
        Dim _SavingTrans As OleDbTransaction = Nothing
        Dim intAval As Integer = 0
        Dim _bool As Boolean
        Dim sCmd As String = ""
        Dim sSpCode As String = ""
        Dim sDpCode As String = ""
        Dim sDoCode As String = ""
        Try
            sClinicalUser = _AppSettings.GetClinicalUser
            _OleDbConnection.ConnectionString = _AppSettings.GetConnectionString()
            _OleDbConnection.Open()
            _OleDbCommand.Connection = _OleDbConnection
            ' The command joins the transaction before its first execution. OleDb requires a
            ' command on a connection with an open transaction to carry that transaction.
            _SavingTrans = _OleDbConnection.BeginTransaction()
            _OleDbCommand.Transaction = _SavingTrans

            ' Looks up the doctor's department and speciality through the speciality's department,
            ' so the new list rows can be stamped with them.
            sCmd = "SELECT DOCTOR.DO_CODE,DEPARTMENT.DP_CODE,SPECIALITY.SP_CODE FROM DOCTOR,DEPARTMENT,SPECIALITY "
            sCmd = sCmd + " where DOCTOR.DO_CODE(+)=?"
            sCmd = sCmd + " AND DOCTOR.SP_CODE=SPECIALITY.SP_CODE"
            sCmd = sCmd + " AND SPECIALITY.DP_CODE=DEPARTMENT.DP_CODE"
            _OleDbCommand.Parameters.AddWithValue("?", _InvestigationDto.DoctorCode & "")
            _OleDbCommand.CommandText = sCmd
            Using dr As OleDbDataReader = _OleDbCommand.ExecuteReader()
                dt.Load(dr)
            End Using
            ' If the doctor has no matching row or a column is null, the code stays "", and the
            ' insert writes empty codes for it.
            If dt.Rows.Count > 0 Then

                If Not IsDBNull(dt.Rows(0)("DO_CODE")) Then
                    sDoCode = dt.Rows(0)("DO_CODE")
                End If

                If Not IsDBNull(dt.Rows(0)("DP_CODE")) Then
                    sDpCode = dt.Rows(0)("DP_CODE")
                End If

                If Not IsDBNull(dt.Rows(0)("SP_CODE")) Then
                    sSpCode = dt.Rows(0)("SP_CODE")
                End If

            End If

            ' This is an INSERT ... SELECT, so all qualifying procedures are written in one
            ' statement, with PROCBILLING set to 'Y' and DPC_CONSULTTYPE set to the literal 'O'.
            sCmd = " insert into drprocedure(PD_CODE, DO_CODE,DP_CODE,SP_CODE,PROCBILLING,DPC_CONSULTTYPE,DPC_MHCODE)  "
            sCmd = sCmd + " select distinct PD_CODE ,? docode, ? dpcode, ? Spcode, "
            sCmd = sCmd + " 'Y' PHBILL,'O' ConsultType ,? HoCode  from billdetl ,billmast where  billmast.BMC_SLNO=billdetl.BMC_SLNO  and do_code =?  "
            ' The duplicate check compares against the DTO's ConsultType, while the rows being
            ' inserted always carry 'O'.
            sCmd = sCmd + " AND  PD_CODE not in (select PD_CODE  from drprocedure  where do_code = ? and DPC_CONSULTTYPE= ?) "
            sCmd = sCmd + " AND billmast.MH_CODE = ?"
            sCmd = sCmd + " AND billmast.BMD_DATE BETWEEN TO_DATE('" & _InvestigationDto.FromDate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & " 00:00:00'" & "," _
                & "'dd/MM/yyyy hh24:mi:ss') " & " AND TO_DATE('" & _InvestigationDto.ToDate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & " 23:59:59','dd/MM/yyyy hh24:mi:ss')   "
            ' The lookup's parameter is still attached, so it is cleared before the insert's eight
            ' parameters are bound. In text order they are doctor, department, speciality,
            ' hospital, billing doctor, list doctor, consult type and hospital.
            _OleDbCommand.Parameters.Clear()
            _OleDbCommand.Parameters.AddWithValue("?", sDoCode & "")
            _OleDbCommand.Parameters.AddWithValue("?", sDpCode & "")
            _OleDbCommand.Parameters.AddWithValue("?", sSpCode & "")
            _OleDbCommand.Parameters.AddWithValue("?", _InvestigationDto.MultiHospitalCode & "")
            _OleDbCommand.Parameters.AddWithValue("?", _InvestigationDto.DoctorCode & "")
            _OleDbCommand.Parameters.AddWithValue("?", _InvestigationDto.DoctorCode & "")
            _OleDbCommand.Parameters.AddWithValue("?", _InvestigationDto.ConsultType & "")
            _OleDbCommand.Parameters.AddWithValue("?", _InvestigationDto.MultiHospitalCode & "")
            _OleDbCommand.CommandText = sCmd
            _OleDbCommand.ExecuteNonQuery()
            ' The commit happens only after ExecuteNonQuery succeeds. Any exception before this
            ' point reaches the Catch while the transaction is still open.
            _SavingTrans.Commit()
            _OleDbConnection.Close()
            _bool = True
            Return _bool
        Catch ex As Exception
            ' Rollback runs only if BeginTransaction succeeded. A failure while opening the
            ' connection leaves _SavingTrans as Nothing.
            If _SavingTrans IsNot Nothing Then
                If _SavingTrans IsNot Nothing Then _SavingTrans.Rollback()
            End If
            _AppSettings.SaveTextToFile("Method : " + System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name _
                                        & " : " + Reflection.MethodInfo.GetCurrentMethod().Name + " , Exception: " _
                                        & ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            _bool = False
        Finally
            _OleDbCommand.Dispose()
            _OleDbConnection.Dispose()
        End Try
    End Function

#Region "Temp Code"


    ''' <summary>
    ''' Asks the database function Fn_Getptdailycrlimit about a patient's daily credit for a
    ''' customer, visit date, amount and the session hospital. It returns the second comma-separated
    ''' field of the result text.
    ''' </summary>
    Function GetPatientCreditLimit(ByVal PatientNo As String, ByVal CuCode As String, ByVal Visitdate As Date, ByVal creditAmount As Double) As String
        Dim _AppSettings As New AppSettings
        Dim dt As New DataTable
        Dim dtTotalOutputs As New DataTable
        Dim dtAvailVolume As New DataTable
        Dim _ClassDbFunctions As New ClassDbFunctions
        Dim _OleDbCommand As New OleDb.OleDbCommand
        Dim _OleDbConnection As New OleDb.OleDbConnection
        Dim sCmd As String = ""
        Try
            _OleDbConnection.ConnectionString = _AppSettings.GetConnectionString()
            _OleDbConnection.Open()
            _OleDbCommand.Connection = _OleDbConnection
            ' The visit date goes into the SQL text as dd/MM/yyyy, which the 'dd/mm/yyyy' mask
            ' reads back. The other four values bind to the "?" marks in order.
            sCmd = "Select Fn_Getptdailycrlimit(?,?,to_date('" + Visitdate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) + "','dd/mm/yyyy'),?,?) From Dual"
            _OleDbCommand.Parameters.AddWithValue("?", PatientNo & "")
            _OleDbCommand.Parameters.AddWithValue("?", CuCode & "")
            _OleDbCommand.Parameters.AddWithValue("?", creditAmount)
            _OleDbCommand.Parameters.AddWithValue("?", HttpContext.Current.Session("HoCode") & "")
            _OleDbCommand.CommandText = sCmd
            Dim Return1 As String
            ' ExecuteScalar reads the first column of the first row. If it returns Nothing,
            ' ToString throws and the Catch handles the error.
            Return1 = _OleDbCommand.ExecuteScalar.ToString
            Dim ReturnVal As String()
            ' Split(",") breaks the result into fields. For a result "a,b,c", ReturnVal(1) is "b".
            ' A result with no comma has only one field, so the index throws and the Catch handles
            ' the error.
            ReturnVal = Return1.Split(",")
            Return ReturnVal(1)
        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " + System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name _
                                        & " : " + Reflection.MethodInfo.GetCurrentMethod().Name + " , Exception: " _
                                        & ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' The function returns a String, so VB converts this Boolean False to the text
            ' "False".
            Return False
        Finally
            _OleDbCommand.Dispose()
            _OleDbConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Asks the database function Fn_Getcustomercrlimit about a customer's credit limit for a visit
    ''' date, amount and the session hospital. It returns the fourth comma-separated field as a
    ''' number.
    ''' </summary>
    Function GetCustomerCreditLimit(ByVal CustomerCode As String, ByVal Visitdate As Date, ByVal PatientNo As String, ByVal creditAmount As Double) As Double
        Dim _AppSettings As New AppSettings
        Dim dt As New DataTable
        Dim dtTotalOutputs As New DataTable
        Dim dtAvailVolume As New DataTable
        Dim _ClassDbFunctions As New ClassDbFunctions
        Dim _OleDbCommand As New OleDb.OleDbCommand
        Dim _OleDbConnection As New OleDb.OleDbConnection
        Dim sCmd As String = ""
        Try
            _OleDbConnection.ConnectionString = _AppSettings.GetConnectionString()
            _OleDbConnection.Open()
            _OleDbCommand.Connection = _OleDbConnection
            ' The patient number parameter is not bound. Only the customer code, amount and
            ' hospital fill the three "?" marks, in that order.
            sCmd = "Select Fn_Getcustomercrlimit(?,to_date('" + Visitdate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) + "','dd/mm/yyyy'),?,?) From Dual"
            _OleDbCommand.Parameters.AddWithValue("?", CustomerCode & "")
            _OleDbCommand.Parameters.AddWithValue("?", creditAmount)
            _OleDbCommand.Parameters.AddWithValue("?", HttpContext.Current.Session("HoCode") & "")
            _OleDbCommand.CommandText = sCmd
            Dim Return1 As String
            Return1 = _OleDbCommand.ExecuteScalar.ToString
            Dim ReturnVal As String()
            ReturnVal = Return1.Split(",")
            ' Val reads the leading number in the text and gives 0 when none is found. For
            ' "a,b,c,1500.75", ReturnVal(3) is "1500.75" and the result is 1500.75. A result with
            ' fewer than four fields throws in the indexer.
            Return Val(ReturnVal(3))
        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " + System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name _
                                        & " : " + Reflection.MethodInfo.GetCurrentMethod().Name + " , Exception: " _
                                        & ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' The return type is Double, so False becomes 0.
            Return False
        Finally
            _OleDbCommand.Dispose()
            _OleDbConnection.Dispose()
        End Try
    End Function
#End Region

    ''' <summary>
    ''' Finds the customer code for a patient's visit with a given doctor. It looks first through
    ''' the insurance company master and, if that gives nothing, through the TPA master. It returns
    ''' "" when neither matches and Nothing on error.
    ''' </summary>
    Function GetCustomer(ByVal VisitSlNo As String, ByVal PatientNo As String, ByVal DoctorCode As String) As String
        Dim _AppSettings As New AppSettings
        Dim _OleDbConnection As New OleDb.OleDbConnection
        Dim _OleDbCommand As New OleDb.OleDbCommand
        Dim _VisitDto As New VisitDto
        Dim sCustomer As String
        Dim sCmd As String = ""
        Try
            sClinicalUser = _AppSettings.GetClinicalUser
            _OleDbConnection.ConnectionString = _AppSettings.GetConnectionString()
            _OleDbConnection.Open()
            _OleDbCommand.Connection = _OleDbConnection
            sCmd = " Select C.cu_code from"
            sCmd = sCmd + " visitmast A, visitdetl B,Insurancemaster C,patinsurance D where  "
            sCmd = sCmd + "A.VSC_SLNO=B.VSC_SLNO and "
            sCmd = sCmd + "C.IN_CODE=D.IN_CODE and "
            sCmd = sCmd + "D.INS_SLNO=A.INS_SLNO and "
            sCmd = sCmd + "A.VSC_SLNO=? and "
            sCmd = sCmd + "A.PT_NO=?  "
            sCmd = sCmd + " AND B.DO_CODE=?"
            _OleDbCommand.Parameters.AddWithValue("?", VisitSlNo & "")
            _OleDbCommand.Parameters.AddWithValue("?", PatientNo & "")
            _OleDbCommand.Parameters.AddWithValue("?", DoctorCode & "")
            _OleDbCommand.CommandText = sCmd
            ' ExecuteScalar returns only the first row's cu_code. Appending "" turns a missing row
            ' into an empty string, which the next check relies on.
            sCustomer = _OleDbCommand.ExecuteScalar & ""
            ' The second query differs only in joining Tpamaster on TP_CODE instead of
            ' Insurancemaster on IN_CODE. The parameters are cleared and bound again in the same
            ' order.
            If sCustomer.Trim = "" Then
                sCmd = " Select C.cu_code from"
                sCmd = sCmd + " visitmast A, visitdetl B,Tpamaster C,patinsurance D where  "
                sCmd = sCmd + "A.VSC_SLNO=B.VSC_SLNO and "
                sCmd = sCmd + "C.TP_CODE=D.TP_CODE and "
                sCmd = sCmd + "D.INS_SLNO=A.INS_SLNO and "
                sCmd = sCmd + "A.VSC_SLNO=? and "
                sCmd = sCmd + "A.PT_NO=?  "
                sCmd = sCmd + " AND B.DO_CODE=?"
                _OleDbCommand.Parameters.Clear()
                _OleDbCommand.Parameters.AddWithValue("?", VisitSlNo & "")
                _OleDbCommand.Parameters.AddWithValue("?", PatientNo & "")
                _OleDbCommand.Parameters.AddWithValue("?", DoctorCode & "")
                _OleDbCommand.CommandText = sCmd
                sCustomer = _OleDbCommand.ExecuteScalar & ""
            End If
            _OleDbConnection.Close()
            Return sCustomer
        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " + System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name _
                                        & " : " + Reflection.MethodInfo.GetCurrentMethod().Name + " , Exception: " _
                                        & ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _OleDbCommand.Dispose()
            _OleDbConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Lists the distinct active procedure groups that contain at least one procedure. Results can
    ''' be narrowed to procedures of one clinical type and to group names containing a search word.
    ''' Returns Nothing on error.
    ''' </summary>
    Function GetGroupwiseProcedures(ByVal Type As String, Optional ByVal sWord As String = "") As DataTable
        Dim _AppSettings As New AppSettings
        Dim _OleDbConnection As New OleDb.OleDbConnection
        Dim sCmd As String = ""
        Dim dt As New DataTable
        Dim objCmd As New OleDb.OleDbCommand
        Try

            _OleDbConnection.ConnectionString = _AppSettings.GetConnectionString()
            _OleDbConnection.Open()
            sClinicalUser = _AppSettings.GetClinicalUser
            objCmd.Connection = _OleDbConnection

            sCmd = " SELECT distinct A.PG_CODE,A.PGC_DESC FROM PROGROUP A,PRODESCRIPTION B WHERE "
            sCmd = sCmd + " A.PGC_STATUS = 'Y' AND A.PG_CODE = B.PG_CODE "

            ' Passing "ALL" turns off the clinical type filter. Any other value, including "", is
            ' matched against CLINICALPROCCODE.
            If Type <> "ALL" Then
                sCmd = sCmd + " AND B.CLINICALPROCCODE = ? "
                objCmd.Parameters.AddWithValue("?", Type & "")
            End If

            ' Both the column and the word are uppercased and the word is wrapped in %, so the
            ' match is a case-insensitive contains: "ent" becomes "%ENT%". Because this filter is
            ' added after the type filter, its parameter binds second when both are present.
            If sWord.Length > 0 Then
                sCmd = sCmd + " AND UPPER (A.PGC_DESC) LIKE ? "
                objCmd.Parameters.AddWithValue("?", "%" + sWord.ToUpper + "%")
            End If

            objCmd.CommandText = sCmd
            Using dr As OleDbDataReader = objCmd.ExecuteReader
                dt.Load(dr)
            End Using
            _OleDbConnection.Close()
            Return dt
        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " + System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name _
                                        & " : " + Reflection.MethodInfo.GetCurrentMethod().Name + " , Exception: " _
                                        & ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            objCmd.Dispose()
            _OleDbConnection.Dispose()
        End Try
    End Function

End Class
